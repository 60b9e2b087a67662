Option Compare Text
Option Strict Off
Option Explicit On

' Stand-in for the Help 2 registration service (HxDS), the Windows COM server that CyreNia
' registers help namespaces with. It has only the members the program calls. Every registration
' lives in HxDS.registrations.txt beside HxDS.dll, one tab-separated record a line:
'   namespace  name  collection file  description
'   title      namespace  unique ID  language ID  title file  index file
'   filter     namespace  description  query string
'   plugin     namespace  parent namespace  parent contents file  contents file
'   merge      namespace
' Names are matched case-insensitively; paths are stored as given.

''' <summary>
''' The file of registrations, and the rules that the registration objects share.
''' </summary>
Friend Module Registrations
    Private ReadOnly FilePath As String = IO.Path.Combine(IO.Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly().Location), "HxDS.registrations.txt")

    Friend Function Read() As List(Of String())
        Dim records As New List(Of String())
        If IO.File.Exists(FilePath) Then
            For Each line As String In IO.File.ReadAllLines(FilePath)
                If line <> "" Then records.Add(line.Split(ControlChars.Tab))
            Next
        End If
        Return records
    End Function

    Friend Sub Write(ByVal records As List(Of String()))
        IO.File.WriteAllLines(FilePath, records.ConvertAll(Function(record) String.Join(ControlChars.Tab, record)))
    End Sub

    ''' <summary>
    ''' True when a record starts with the fields of key.
    ''' </summary>
    Friend Function Matches(ByVal record As String(), ByVal key As String()) As Boolean
        If record.Length < key.Length Then Return False
        For i As Integer = 0 To key.Length - 1
            If record(i) <> key(i) Then Return False
        Next
        Return True
    End Function

    Friend Function IsRegistered(ByVal records As List(Of String()), ByVal ParamArray key As String()) As Boolean
        Return records.Exists(Function(record) Matches(record, key))
    End Function

    ''' <summary>
    ''' Adds the record in place of any that shares its first keyLength fields.
    ''' </summary>
    Friend Sub Put(ByVal records As List(Of String()), ByVal record As String(), ByVal keyLength As Integer)
        Dim key As String() = record.Take(keyLength).ToArray()
        records.RemoveAll(Function(other) Matches(other, key))
        records.Add(record)
    End Sub

    Friend Sub Drop(ByVal records As List(Of String()), ByVal ParamArray key As String())
        If records.RemoveAll(Function(record) Matches(record, key)) = 0 Then
            Throw New ArgumentException(String.Join(" ", key) & " is not registered")
        End If
    End Sub

    Friend Sub RequireNamespace(ByVal records As List(Of String()), ByVal name As String)
        If Not IsRegistered(records, "namespace", name) Then Throw New ArgumentException(name & " is not a registered namespace")
    End Sub

    Friend Sub RequireFile(ByVal dosPath As String)
        If Not IO.File.Exists(dosPath) Then Throw New IO.FileNotFoundException("File not found: " & dosPath)
    End Sub
End Module

''' <summary>
''' One session: CreateTransaction reads the registrations into the session, the registration
''' objects change that copy, CommitTransaction writes it back and RevertTransaction drops it.
''' </summary>
Public Class HxRegisterSession
    Private mRecords As List(Of String())

    ''' <summary>
    ''' Starts a new transaction whatever id is passed, and returns the new one.
    ''' </summary>
    Public Function CreateTransaction(ByVal transactionId As String) As String
        mRecords = Registrations.Read()
        Return Guid.NewGuid().ToString()
    End Function

    ''' <summary>
    ''' 0 gives the register object, 1 the filters object, 2 the plug-in object.
    ''' </summary>
    Public Function GetRegistrationObject(ByVal kind As Integer) As Object
        Select Case kind
            Case 0
                Return New HxRegister(mRecords)
            Case 1
                Return New HxFilters(mRecords)
            Case 2
                Return New HxPlugIn(mRecords)
        End Select
        Throw New ArgumentOutOfRangeException("kind")
    End Function

    Public Sub CommitTransaction()
        Registrations.Write(mRecords)
        mRecords = Nothing
    End Sub

    Public Sub RevertTransaction()
        mRecords = Nothing
    End Sub
End Class

Public Class HxRegister
    Private ReadOnly mRecords As List(Of String())

    Friend Sub New(ByVal records As List(Of String()))
        mRecords = records
    End Sub

    Public Sub RegisterNamespace(ByVal name As String, ByVal collectionFile As String, ByVal description As String)
        RequireFile(collectionFile)
        Put(mRecords, {"namespace", name, collectionFile, description}, 2)
    End Sub

    Public Function IsNamespace(ByVal name As String) As Boolean
        Return IsRegistered(mRecords, "namespace", name)
    End Function

    ''' <summary>
    ''' Also drops every title, filter and plug-in registered under the namespace, and the
    ''' plug-ins into it.
    ''' </summary>
    Public Sub RemoveNamespace(ByVal name As String)
        Drop(mRecords, "namespace", name)
        mRecords.RemoveAll(Function(record) record(0) <> "merge" AndAlso (record(1) = name OrElse (record(0) = "plugin" AndAlso record(2) = name)))
    End Sub

    Public Sub RegisterHelpFile(ByVal namespaceName As String, ByVal uniqueId As String, ByVal langId As Integer, ByVal titleFile As String)
        RegisterHelpFileSet(namespaceName, uniqueId, langId, titleFile, "")
    End Sub

    ''' <summary>
    ''' The parts after the index file are left unset by the program and are not kept.
    ''' </summary>
    Public Sub RegisterHelpFileSet(ByVal namespaceName As String, ByVal uniqueId As String, ByVal langId As Integer, ByVal titleFile As String, ByVal indexFile As String, ByVal ParamArray unsetParts As Object())
        RequireNamespace(mRecords, namespaceName)
        RequireFile(titleFile)
        If indexFile <> "" Then RequireFile(indexFile)
        Put(mRecords, {"title", namespaceName, uniqueId, CStr(langId), titleFile, indexFile}, 4)
    End Sub

    ''' <summary>
    ''' Does nothing when the title is not registered.
    ''' </summary>
    Public Sub RemoveHelpFile(ByVal namespaceName As String, ByVal uniqueId As String, ByVal langId As Integer)
        mRecords.RemoveAll(Function(record) Matches(record, {"title", namespaceName, uniqueId, CStr(langId)}))
    End Sub
End Class

Public Class HxFilters
    Private ReadOnly mRecords As List(Of String())
    Private mNamespace As String

    Friend Sub New(ByVal records As List(Of String()))
        mRecords = records
    End Sub

    Public Sub SetNamespace(ByVal name As String)
        mNamespace = name
    End Sub

    Public Sub RegisterFilter(ByVal description As String, ByVal queryString As String)
        RequireNamespace(mRecords, mNamespace)
        Put(mRecords, {"filter", mNamespace, description, queryString}, 3)
    End Sub

    Public Sub RemoveFilter(ByVal description As String)
        Drop(mRecords, "filter", mNamespace, description)
    End Sub
End Class

Public Class HxPlugIn
    Private ReadOnly mRecords As List(Of String())

    Friend Sub New(ByVal records As List(Of String()))
        mRecords = records
    End Sub

    Public Sub RegisterHelpPlugIn(ByVal parentNamespace As String, ByVal parentContentsFile As String, ByVal namespaceName As String, ByVal contentsFile As String, ByVal ParamArray unsetParts As Object())
        RequireNamespace(mRecords, parentNamespace)
        RequireNamespace(mRecords, namespaceName)
        Put(mRecords, {"plugin", namespaceName, parentNamespace, parentContentsFile, contentsFile}, 3)
    End Sub

    Public Sub RemoveHelpPlugIn(ByVal parentNamespace As String, ByVal parentContentsFile As String, ByVal namespaceName As String, ByVal contentsFile As String, ByVal ParamArray unsetParts As Object())
        Drop(mRecords, "plugin", namespaceName, parentNamespace)
    End Sub
End Class

''' <summary>
''' A session on one registered namespace, named by its "ms-help://" url, for merging its index.
''' </summary>
Public Class HxSession
    Private Const UrlPrefix As String = "ms-help://"
    Private mNamespace As String

    Public Sub Initialize(ByVal url As String, ByVal options As Integer)
        If Not url.StartsWith(UrlPrefix) Then Throw New ArgumentException(url & " is not an " & UrlPrefix & " url")
        mNamespace = url.Substring(UrlPrefix.Length)
        RequireNamespace(Registrations.Read(), mNamespace)
    End Sub

    Public ReadOnly Property Collection() As Object
        Get
            Return New HxCollection(mNamespace)
        End Get
    End Property
End Class

Public Class HxCollection
    Private ReadOnly mNamespace As String

    Friend Sub New(ByVal namespaceName As String)
        mNamespace = namespaceName
    End Sub

    ''' <summary>
    ''' Records that the namespace's index was merged.
    ''' </summary>
    Public Sub MergeIndex()
        Dim records As List(Of String()) = Registrations.Read()
        records.Add({"merge", mNamespace})
        Registrations.Write(records)
    End Sub
End Class
