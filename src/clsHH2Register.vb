' Registers a compiled help collection with the HxDS help system through late-bound COM calls, and
' can also remove that registration, using settings read from an HxC-style XML file. ReadHxC fills
' the fields and the filter and plug-in tables from ToolData elements. The write-only flags then
' choose which parts Remove undoes and whether an index merge follows. Register and Remove both
' call SetDefaults first, then run each step in its own HxRegisterSession transaction, committing
' on success and reverting on failure, so one failed step does not stop the later ones. Register
' works from namespace to help file to filters to plug-ins, Remove works in the opposite order,
' and both end with DoMergeIndex when MergeIndex is set.
Option Compare Text
Option Explicit On

Friend Module HH2Register
Friend Class clsHH2Register
	''' <summary>
	''' ToolData names that ReadHxC recognises. Each element's Name attribute is compared with these
	''' after LCase on both sides, and Option Compare Text also makes string comparison
	''' case-insensitive, so "CYRENIA_LANGID" matches. A ToolData element with a name not listed
	''' here is ignored.
	''' </summary>
	Private Const TOOLDATA_NAME_HelpFileName As String = "cyreNia_HelpFileName"
	Private Const TOOLDATA_NAME_LangId As String = "cyreNia_LangId"
	Private Const TOOLDATA_NAME_File_HxS As String = "cyreNia_File_HxS"
	Private Const TOOLDATA_NAME_File_HxI As String = "cyreNia_File_HxI"
	Private Const TOOLDATA_NAME_File_HxQ As String = "cyreNia_File_HxQ"
	Private Const TOOLDATA_NAME_File_HxR As String = "cyreNia_File_HxR"
	Private Const TOOLDATA_NAME_File_Samples As String = "cyreNia_File_Samples"
	Private Const TOOLDATA_NAME_NamespaceName As String = "cyreNia_NamespaceName"
	Private Const TOOLDATA_NAME_File_Collection As String = "cyreNia_File_Collection"
	Private Const TOOLDATA_NAME_Description As String = "cyreNia_Description"
	Private Const TOOLDATA_NAME_HelpNamespace_Parent As String = "cyreNia_HelpNamespace_Parent"
	Private Const TOOLDATA_NAME_File_HxT As String = "cyreNia_File_HxT"
	Private Const TOOLDATA_NAME_File_HxA As String = "cyreNia_File_HxA"
	Private Const TOOLDATA_NAME_File_ParentHxT As String = "cyreNia_File_ParentHxT"
	Private Const TOOLDATA_NAME_Filter_Description As String = "cyreNia_Filter_Description"
	Private Const TOOLDATA_NAME_Filter_QueryString As String = "cyreNia_Filter_QueryString"
	''' <summary>
	''' Indices passed to HxRegisterSession.GetRegistrationObject to choose the registration
	''' interface: 0 for the general register object (namespaces, help files, IsNamespace), 1 for
	''' filters and 2 for plug-ins.
	''' </summary>
	Private Const HxRegisterSession_IHxRegister As Integer = 0
	Private Const HxRegisterSession_IHxFilters As Integer = 1
	Private Const HxRegisterSession_IHxPlugIn As Integer = 2
	
	''' <summary>
	''' These flags are set only through the write-only properties below and are False by default.
	''' Only Remove reads the four Remove flags, and each one gates a single removal step.
	''' MergeIndex is read by both Register and Remove.
	''' </summary>
	Private mblnRemoveNamespace As Boolean
	Private mblnRemovePlugIns As Boolean
	Private mblnRemoveFilters As Boolean
	Private mblnRemoveTitle As Boolean
	Private mblnMergeIndex As Boolean
	
	''' <summary>
	''' ReadHxC fills these settings and SetDefaults completes them. The namespace, collection,
	''' description, unique ID and language ID feed the HxDS calls. Each file field holds the
	''' DOSPath of its ToolData value after it passes through a DocWrapper, except mstrContentsFile,
	''' which keeps the raw value.
	''' </summary>
	Private mstrNamespace As String
	Private mstrCollection As String
	Private mstrDescription As String
	Private mstrUniqueID As String
	Private mstrTitleFile As String
	Private mstrIndexFile As String
	Private mstrHxQFile As String
	Private mstrHxRFile As String
	Private mstrSamplesFile As String
	Private mstrContentsFile As String
	
	''' <summary>
	''' Passed with the namespace and unique ID to RegisterHelpFile, RegisterHelpFileSet and
	''' RemoveHelpFile. It stays 0 unless a LangId ToolData entry is read.
	''' </summary>
	Private mlngLangId As Integer
	Private mstrAttributesFile As String
	
	''' <summary>
	''' mcolFilters maps filter description to query string, and mcolPlugIns maps parent namespace
	''' to the parent contents (HxT) value. ReadHxC clears and refills both, and Register and Remove
	''' use one transaction per entry. Hashtable enumeration is not guaranteed to follow the order
	''' in which entries were read.
	''' </summary>
	Private mcolFilters As Hashtable
	Private mcolPlugIns As Hashtable
	
	''' <summary>
	''' Everything starts empty or off. Without a successful ReadHxC, the namespace and title steps
	''' are skipped and the filter and plug-in loops do nothing.
	''' </summary>
	Public Sub New()
		MyBase.New()
		
		mblnRemoveNamespace = False
		mblnRemovePlugIns = False
		mblnRemoveFilters = False
		mblnRemoveTitle = False
		mblnMergeIndex = False
		
		mstrNamespace = ""
		mstrCollection = ""
		mstrDescription = ""
		mstrUniqueID = ""
		mstrTitleFile = ""
		mstrIndexFile = ""
		mstrHxQFile = ""
		mstrHxRFile = ""
		mstrSamplesFile = ""
		mstrContentsFile = ""
		
		mlngLangId = 0
		mstrAttributesFile = ""
		
		mcolFilters = New Hashtable
		mcolPlugIns = New Hashtable
	End Sub
	
	''' <summary>
	''' These flags can be set but not read back. Set them before calling Remove, or before Register
	''' when MergeIndex is wanted.
	''' </summary>
	Friend WriteOnly Property RemoveNamespace() As Boolean
		Set(ByVal value As Boolean)
			mblnRemoveNamespace = value
		End Set
	End Property
	
	Friend WriteOnly Property RemovePlugIns() As Boolean
		Set(ByVal value As Boolean)
			mblnRemovePlugIns = value
		End Set
	End Property
	
	Friend WriteOnly Property RemoveFilters() As Boolean
		Set(ByVal value As Boolean)
			mblnRemoveFilters = value
		End Set
	End Property
	
	Friend WriteOnly Property RemoveTitle() As Boolean
		Set(ByVal value As Boolean)
			mblnRemoveTitle = value
		End Set
	End Property
	
	Friend WriteOnly Property MergeIndex() As Boolean
		Set(ByVal value As Boolean)
			mblnMergeIndex = value
		End Set
	End Property
	
	''' <summary>
	''' Runs the registration steps in dependency order: namespace, help file, filters, then
	''' plug-ins. Each step gets its own session and transaction, and an index merge can follow. A
	''' failed step is traced and makes the result False, but the later steps still run. A step
	''' skipped because its input is empty does not count as a failure, so True means that no
	''' attempted step failed.
	''' </summary>
	Friend Function Register() As Boolean
        Dim strTransactionId As String = ""
        Dim blnSuccess As Boolean = True
        Dim objHxRegisterSession As Object = Nothing
        Dim objHxRegister As Object = Nothing
        Dim objHxFilters As Object = Nothing
        Dim objHxPlugIn As Object = Nothing
        Dim strAction As String
        Dim enumFilters As IDictionaryEnumerator
        Dim enumPlugIns As IDictionaryEnumerator

        System.Diagnostics.Trace.WriteLine("Register started")
        ' Title file and unique ID must be derived before any step below uses them.
        Call SetDefaults()

        Try
            ' Creating and discarding a session only checks that the HxDS COM component can be
            ' created. If it cannot, the method returns False at once without attempting any step.
            strAction = "Accessing hxds.dll"
            objHxRegisterSession = CreateObject("HxDS.HxRegisterSession")
            objHxRegisterSession = Nothing
        Catch ex As System.Exception
            System.Diagnostics.Trace.WriteLine("Failed: " & strAction)
            System.Diagnostics.Trace.WriteLine(ex.Message)
            blnSuccess = False
            objHxRegisterSession = Nothing
            Return blnSuccess
        End Try


        Try
            ' strAction names the current step for the Failed and Succeeded trace lines. It is set
            ' before each risky call so that the catch block reports which step threw.
            strAction = "Register namespace: " & mstrNamespace
            ' VB's And evaluates both sides. A namespace needs both a name and a collection file;
            ' if either is missing, this step is skipped silently and still counts as success.
            If mstrNamespace <> "" And mstrCollection <> "" Then
                objHxRegisterSession = CreateObject("HxDS.HxRegisterSession")
                ' The id starts empty. A non-empty id afterwards is what the catch block checks
                ' before calling RevertTransaction, so an exception thrown before a transaction
                ' exists triggers no revert.
                strTransactionId = objHxRegisterSession.CreateTransaction(strTransactionId)

                objHxRegister = objHxRegisterSession.GetRegistrationObject(HxRegisterSession_IHxRegister)
                objHxRegister.RegisterNamespace(mstrNamespace, mstrCollection, mstrDescription)

                ' Commit happens only after the register call returns. An exception from
                ' RegisterNamespace reaches the catch block with the transaction still open, and
                ' the catch block reverts it.
                objHxRegisterSession.CommitTransaction()

                System.Diagnostics.Trace.WriteLine("Succeeded: " & strAction)
            End If


        Catch ex As System.Exception
            System.Diagnostics.Trace.WriteLine("Failed: " & strAction)
            System.Diagnostics.Trace.WriteLine(ex.Message)

            If strTransactionId <> "" Then
                objHxRegisterSession.RevertTransaction()
            End If

            blnSuccess = False
        Finally
            ' Clearing the id here keeps the next step's revert check from acting on this step's
            ' transaction.
            objHxRegisterSession = Nothing
            objHxRegister = Nothing
            strTransactionId = ""
        End Try


        Try
            strAction = "Register help file: " & mstrTitleFile
            If mstrTitleFile <> "" Then
                objHxRegisterSession = CreateObject("HxDS.HxRegisterSession")
                strTransactionId = objHxRegisterSession.CreateTransaction(strTransactionId)

                objHxRegister = objHxRegisterSession.GetRegistrationObject(HxRegisterSession_IHxRegister)

                ' Any registration under the same namespace, unique ID and language is removed
                ' first, inside the same transaction, so the register call that follows acts as a
                ' replacement. If either call throws, the revert covers both.
                objHxRegister.RemoveHelpFile(mstrNamespace, mstrUniqueID, mlngLangId)

                ' With an index (HxI) file, the title and index are registered together as a file
                ' set, with the remaining arguments passed as empty strings and zeros.
                If mstrIndexFile = "" Then
                    objHxRegister.RegisterHelpFile(mstrNamespace, mstrUniqueID, mlngLangId, mstrTitleFile)
                Else
                    objHxRegister.RegisterHelpFileSet(mstrNamespace, mstrUniqueID, mlngLangId, mstrTitleFile, mstrIndexFile, "", "", 0, 0, 0, 0)
                End If

                objHxRegisterSession.CommitTransaction()

                System.Diagnostics.Trace.WriteLine("Succeeded: " & strAction)
            End If


        Catch ex As System.Exception
            System.Diagnostics.Trace.WriteLine("Failed: " & strAction)
            System.Diagnostics.Trace.WriteLine(ex.Message)

            If strTransactionId <> "" Then
                objHxRegisterSession.RevertTransaction()
            End If

            blnSuccess = False
        Finally
            objHxRegisterSession = Nothing
            objHxRegister = Nothing
            strTransactionId = ""
        End Try


        Try
            strAction = "Register filters"
            ' Each filter gets a separate transaction, so one failing filter is reverted and
            ' traced without undoing filters already committed. The outer Try catches only
            ' failures of the enumeration itself.
            If mcolFilters.Count > 0 Then

                enumFilters = mcolFilters.GetEnumerator
                Do While enumFilters.MoveNext

                    Try
                        strAction = "Register filter: " & CType(enumFilters.Key, String)
                        objHxRegisterSession = CreateObject("HxDS.HxRegisterSession")
                        strTransactionId = objHxRegisterSession.CreateTransaction(strTransactionId)

                        objHxRegister = objHxRegisterSession.GetRegistrationObject(HxRegisterSession_IHxRegister)
                        ' Filters are registered against this collection's namespace, so that
                        ' namespace must already exist. If it does not, the open transaction is
                        ' reverted and the filter counts as a failure. SetNamespace is called
                        ' before RegisterFilter so the filter goes to this namespace.
                        If objHxRegister.IsNamespace(mstrNamespace) Then

                            objHxFilters = objHxRegisterSession.GetRegistrationObject(HxRegisterSession_IHxFilters)

                            Call objHxFilters.SetNamespace(mstrNamespace)

                            Call objHxFilters.RegisterFilter(CType(enumFilters.Key, String), CType(enumFilters.Value, String))

                            objHxRegisterSession.CommitTransaction()

                            System.Diagnostics.Trace.WriteLine("Succeeded: " & strAction)
                        Else
                            If strTransactionId <> "" Then
                                objHxRegisterSession.RevertTransaction()
                            End If

                            System.Diagnostics.Trace.WriteLine("Failed: " & strAction)
                            System.Diagnostics.Trace.WriteLine(mstrNamespace & " is not a namespace")
                            blnSuccess = False
                            strTransactionId = ""
                        End If
                    Catch ex As System.Exception
                        System.Diagnostics.Trace.WriteLine("Failed: " & strAction)
                        System.Diagnostics.Trace.WriteLine(ex.Message)

                        If strTransactionId <> "" Then
                            objHxRegisterSession.RevertTransaction()
                        End If

                        blnSuccess = False
                    Finally
                        objHxRegisterSession = Nothing
                        objHxRegister = Nothing
                        objHxFilters = Nothing
                        strTransactionId = ""
                    End Try

                Loop
            End If

        Catch ex As System.Exception
            ' This is reached only if enumerating the table fails, because errors for each entry
            ' are caught inside the loop.
            System.Diagnostics.Trace.WriteLine("Failed: " & strAction)
            System.Diagnostics.Trace.WriteLine(ex.Message)

            blnSuccess = False
        Finally
            enumFilters = Nothing
        End Try


        Try
            strAction = "Plug-into namepaces"
            ' Each entry plugs this collection's namespace into a parent namespace (the key),
            ' using the parent contents value (the entry value) and this collection's contents
            ' file.
            If mcolPlugIns.Count > 0 Then
                enumPlugIns = mcolPlugIns.GetEnumerator
                Do While enumPlugIns.MoveNext

                    strAction = "Plug into namespace: " & CType(enumPlugIns.Key, String)

                    Try
                        objHxRegisterSession = CreateObject("HxDS.HxRegisterSession")
                        strTransactionId = objHxRegisterSession.CreateTransaction(strTransactionId)

                        objHxRegister = objHxRegisterSession.GetRegistrationObject(HxRegisterSession_IHxRegister)
                        ' Both namespaces must exist, and And calls IsNamespace twice either way.
                        ' On failure, the trace names the missing namespace, checking this
                        ' collection's own namespace first.
                        If objHxRegister.IsNamespace(enumPlugIns.Key) And objHxRegister.IsNamespace(mstrNamespace) Then

                            objHxPlugIn = objHxRegisterSession.GetRegistrationObject(HxRegisterSession_IHxPlugIn)
                            Call objHxPlugIn.RegisterHelpPlugIn(CType(enumPlugIns.Key, String), CType(enumPlugIns.Value, String), mstrNamespace, mstrContentsFile, "", 0)

                            objHxRegisterSession.CommitTransaction()

                            System.Diagnostics.Trace.WriteLine("Succeeded: " & strAction)
                        Else
                            If strTransactionId <> "" Then
                                objHxRegisterSession.RevertTransaction()
                            End If

                            System.Diagnostics.Trace.WriteLine("Failed: " & strAction)
                            If Not objHxRegister.IsNamespace(mstrNamespace) Then
                                System.Diagnostics.Trace.WriteLine(mstrNamespace & " is not a namespace")
                            Else
                                System.Diagnostics.Trace.WriteLine(CType(enumPlugIns.Key, String) & " is not a namespace")
                            End If
                            blnSuccess = False
                            strTransactionId = ""
                        End If
                    Catch ex As System.Exception
                        System.Diagnostics.Trace.WriteLine("Failed: " & strAction)
                        System.Diagnostics.Trace.WriteLine(ex.Message)

                        If strTransactionId <> "" Then
                            objHxRegisterSession.RevertTransaction()
                        End If

                        blnSuccess = False
                    Finally
                        objHxRegisterSession = Nothing
                        objHxRegister = Nothing
                        objHxPlugIn = Nothing
                        strTransactionId = ""
                    End Try

                Loop
            End If

        Catch ex As System.Exception
            System.Diagnostics.Trace.WriteLine("Failed: " & strAction)
            System.Diagnostics.Trace.WriteLine(ex.Message)

            blnSuccess = False
        Finally
            enumPlugIns = Nothing
        End Try

        ' The merge runs after all registration steps whatever their outcome. Its return value is
        ' ignored and never changes Register's result.
        If mblnMergeIndex Then
            Call DoMergeIndex(True)
        End If

        System.Diagnostics.Trace.WriteLine("Register completed")

        Register = blnSuccess
	End Function
	
    Friend Function DoMergeIndex(ByVal blnIsRegister As Boolean) As Boolean
        Dim objHxSession As Object
        Dim strAction As String
        Dim enumPlugIns As IDictionaryEnumerator

        Try
            Try
                strAction = "Perform Help Update"
                ' After Remove the collection's own namespace may already be gone, so it is merged
                ' only in register mode.
                If blnIsRegister Then
                    If mstrNamespace <> "" Then
                        System.Diagnostics.Trace.WriteLine("Starting Help Update: " & mstrNamespace)
                        strAction = "Perform Help Update: " & mstrNamespace
                        ' Flushing before the slow MergeIndex call makes the "Please wait..." line
                        ' appear before the wait instead of after it.
                        System.Diagnostics.Trace.WriteLine("Please wait...")
                        System.Diagnostics.Trace.Flush()
                        Try
                            objHxSession = CreateObject("HxDS.HxSession")
                            Call objHxSession.Initialize("ms-help://" & mstrNamespace, 0)
                            Call objHxSession.Collection.MergeIndex()
                            System.Diagnostics.Trace.WriteLine("Succeeded: " & strAction)
                        Catch ex As System.Exception
                            System.Diagnostics.Trace.WriteLine("Warning: " & strAction)
                            System.Diagnostics.Trace.WriteLine(ex.Message)
                        Finally
                            objHxSession = Nothing
                        End Try
                    End If
                End If

                'Update (Merge) status for PlugIn's:
                If mcolPlugIns.Count > 0 Then
                    enumPlugIns = mcolPlugIns.GetEnumerator
                    Do While enumPlugIns.MoveNext
                        System.Diagnostics.Trace.WriteLine("Starting Help Update: " & CType(enumPlugIns.Key, String))
                        strAction = "Perform Help Update: " & CType(enumPlugIns.Key, String)
                        System.Diagnostics.Trace.WriteLine("Please wait...")
                        System.Diagnostics.Trace.Flush()
                        Try
                            objHxSession = CreateObject("HxDS.HxSession")
                            Call objHxSession.Initialize("ms-help://" & CType(enumPlugIns.Key, String), 0)
                            Call objHxSession.Collection.MergeIndex()
                            System.Diagnostics.Trace.WriteLine("Succeeded: " & strAction)
                        Catch ex As System.Exception
                            System.Diagnostics.Trace.WriteLine("Warning: " & strAction)
                            System.Diagnostics.Trace.WriteLine(ex.Message)
                        Finally
                            objHxSession = Nothing
                        End Try
                    Loop
                End If

            Catch ex As System.Exception
                System.Diagnostics.Trace.WriteLine("Warning: " & strAction)
                System.Diagnostics.Trace.WriteLine(ex.Message)
            End Try

        Finally
            ' Drops the COM reference and the enumerator on every exit path.
            objHxSession = Nothing
            enumPlugIns = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Undoes the registration in the reverse order of Register: plug-ins, filters, title, then
    ''' namespace. This way nothing still refers to the namespace when it is removed. Each step runs
    ''' only when its Remove flag is set and its data is present, and each uses its own transaction.
    ''' Failures are traced and set the result to False but do not stop later steps.
    ''' </summary>
    Friend Function Remove() As Boolean
        Dim strTransactionId As String = ""
        Dim blnSuccess As Boolean = True
        Dim objHxRegisterSession As Object = Nothing
        Dim objHxRegister As Object = Nothing
        Dim objHxFilters As Object = Nothing
        Dim objHxPlugIn As Object = Nothing
        Dim strAction As String
        Dim enumFilters As IDictionaryEnumerator
        Dim enumPlugIns As IDictionaryEnumerator

        System.Diagnostics.Trace.WriteLine("Remove started")
        Call SetDefaults()

        Try
            strAction = "Accessing hxds.dll"
            objHxRegisterSession = CreateObject("HxDS.HxRegisterSession")
            objHxRegisterSession = Nothing
        Catch ex As System.Exception
            System.Diagnostics.Trace.WriteLine("Failed: " & strAction)
            System.Diagnostics.Trace.WriteLine(ex.Message)
            objHxRegisterSession = Nothing
            blnSuccess = False
            Return blnSuccess
        End Try


        ' Plug-ins are removed first because they refer to both this namespace and the parent.
        ' RemoveHelpPlugIn receives the same parent, parent contents, namespace and contents
        ' values that RegisterHelpPlugIn used.
        If mblnRemovePlugIns Then
            Try
                strAction = "Unplug from namespaces"
                If mcolPlugIns.Count > 0 Then
                    enumPlugIns = mcolPlugIns.GetEnumerator
                    Do While enumPlugIns.MoveNext

                        Try
                            strAction = "Unplug from namespace: " & CType(enumPlugIns.Key, String)
                            objHxRegisterSession = CreateObject("HxDS.HxRegisterSession")
                            strTransactionId = objHxRegisterSession.CreateTransaction(strTransactionId)

                            objHxRegister = objHxRegisterSession.GetRegistrationObject(HxRegisterSession_IHxRegister)

                            If objHxRegister.IsNamespace(mstrNamespace) _
                             And objHxRegister.IsNamespace(CType(enumPlugIns.Key, String)) Then

                                objHxPlugIn = objHxRegisterSession.GetRegistrationObject(HxRegisterSession_IHxPlugIn)
                                Call objHxPlugIn.RemoveHelpPlugIn(CType(enumPlugIns.Key, String), CType(enumPlugIns.Value, String), mstrNamespace, mstrContentsFile, "")

                                objHxRegisterSession.CommitTransaction()

                                System.Diagnostics.Trace.WriteLine("Succeeded: " & strAction)
                            Else
                                If strTransactionId <> "" Then
                                    objHxRegisterSession.RevertTransaction()
                                End If

                                System.Diagnostics.Trace.WriteLine("Failed: " & strAction)
                                If Not objHxRegister.IsNamespace(mstrNamespace) Then
                                    System.Diagnostics.Trace.WriteLine(mstrNamespace & " is not a namespace")
                                Else
                                    System.Diagnostics.Trace.WriteLine(CType(enumPlugIns.Key, String) & " is not a namespace")
                                End If
                                blnSuccess = False
                                strTransactionId = ""
                            End If
                        Catch ex As System.Exception
                            System.Diagnostics.Trace.WriteLine("Failed: " & strAction)
                            System.Diagnostics.Trace.WriteLine(ex.Message)

                            If strTransactionId <> "" Then
                                objHxRegisterSession.RevertTransaction()
                            End If

                            blnSuccess = False
                        Finally
                            objHxRegisterSession = Nothing
                            objHxRegister = Nothing
                            objHxPlugIn = Nothing
                            strTransactionId = ""
                        End Try

                    Loop
                End If

            Catch ex As System.Exception
                System.Diagnostics.Trace.WriteLine("Failed: " & strAction)
                System.Diagnostics.Trace.WriteLine(ex.Message)

                blnSuccess = False
            Finally
                enumPlugIns = Nothing
            End Try
        End If


        ' RemoveFilter takes only the description key; the stored query string is not needed to
        ' remove the filter.
        If mblnRemoveFilters Then
            Try
                strAction = "Remove filters"
                If mcolFilters.Count > 0 Then

                    enumFilters = mcolFilters.GetEnumerator
                    Do While enumFilters.MoveNext

                        Try
                            strAction = "Remove filter: " & CType(enumFilters.Key, String)
                            objHxRegisterSession = CreateObject("HxDS.HxRegisterSession")
                            strTransactionId = objHxRegisterSession.CreateTransaction(strTransactionId)

                            objHxRegister = objHxRegisterSession.GetRegistrationObject(HxRegisterSession_IHxRegister)
                            If objHxRegister.IsNamespace(mstrNamespace) Then

                                objHxFilters = objHxRegisterSession.GetRegistrationObject(HxRegisterSession_IHxFilters)

                                Call objHxFilters.SetNamespace(mstrNamespace)

                                Call objHxFilters.RemoveFilter(CType(enumFilters.Key, String))

                                objHxRegisterSession.CommitTransaction()

                                System.Diagnostics.Trace.WriteLine("Succeeded: " & strAction)
                            Else
                                If strTransactionId <> "" Then
                                    objHxRegisterSession.RevertTransaction()
                                End If

                                System.Diagnostics.Trace.WriteLine("Failed: " & strAction)
                                System.Diagnostics.Trace.WriteLine(mstrNamespace & " is not a namespace")
                                blnSuccess = False
                                strTransactionId = ""
                            End If

                        Catch ex As System.Exception
                            System.Diagnostics.Trace.WriteLine("Failed: " & strAction)
                            System.Diagnostics.Trace.WriteLine(ex.Message)

                            If strTransactionId <> "" Then
                                objHxRegisterSession.RevertTransaction()
                            End If

                            blnSuccess = False
                        Finally
                            objHxRegisterSession = Nothing
                            objHxRegister = Nothing
                            objHxFilters = Nothing
                            strTransactionId = ""
                        End Try
                    Loop
                End If

            Catch ex As System.Exception
                System.Diagnostics.Trace.WriteLine("Failed: " & strAction)
                System.Diagnostics.Trace.WriteLine(ex.Message)

                blnSuccess = False
                strTransactionId = ""
            Finally
                enumFilters = Nothing
            End Try
        End If

        ' This step needs a unique ID, which SetDefaults derives from the title file when none was
        ' read. If the namespace is missing, the step is reported as a failure rather than
        ' skipped.
        If mblnRemoveTitle Then
            Try
                strAction = "Remove title: " & mstrUniqueID
                If mstrUniqueID <> "" Then
                    objHxRegisterSession = CreateObject("HxDS.HxRegisterSession")
                    strTransactionId = objHxRegisterSession.CreateTransaction(strTransactionId)

                    objHxRegister = objHxRegisterSession.GetRegistrationObject(HxRegisterSession_IHxRegister)
                    If objHxRegister.IsNamespace(mstrNamespace) Then

                        objHxRegister.RemoveHelpFile(mstrNamespace, mstrUniqueID, mlngLangId)

                        objHxRegisterSession.CommitTransaction()

                        System.Diagnostics.Trace.WriteLine("Succeeded: " & strAction)
                    Else
                        If strTransactionId <> "" Then
                            objHxRegisterSession.RevertTransaction()
                        End If

                        System.Diagnostics.Trace.WriteLine("Failed: " & strAction)
                        System.Diagnostics.Trace.WriteLine(mstrNamespace & " is not a namespace")
                        blnSuccess = False
                        strTransactionId = ""
                    End If
                End If

            Catch ex As System.Exception
                System.Diagnostics.Trace.WriteLine("Failed: " & strAction)
                System.Diagnostics.Trace.WriteLine(ex.Message)

                If strTransactionId <> "" Then
                    objHxRegisterSession.RevertTransaction()
                End If

                blnSuccess = False
            Finally
                objHxRegisterSession = Nothing
                objHxRegister = Nothing
                strTransactionId = ""
            End Try
        End If


        ' The namespace is removed last, after everything registered into it. A namespace that is
        ' not registered counts as a failure.
        If mblnRemoveNamespace Then
            Try
                strAction = "Remove namespace: " & mstrNamespace
                If mstrNamespace <> "" Then
                    objHxRegisterSession = CreateObject("HxDS.HxRegisterSession")
                    strTransactionId = objHxRegisterSession.CreateTransaction(strTransactionId)

                    objHxRegister = objHxRegisterSession.GetRegistrationObject(HxRegisterSession_IHxRegister)
                    If objHxRegister.IsNamespace(mstrNamespace) Then

                        objHxRegister.RemoveNamespace(mstrNamespace)

                        objHxRegisterSession.CommitTransaction()

                        System.Diagnostics.Trace.WriteLine("Succeeded: " & strAction)
                    Else
                        If strTransactionId <> "" Then
                            objHxRegisterSession.RevertTransaction()
                        End If

                        System.Diagnostics.Trace.WriteLine("Failed: " & strAction)
                        System.Diagnostics.Trace.WriteLine(mstrNamespace & " is not a namespace")
                        blnSuccess = False
                        strTransactionId = ""
                    End If
                End If

            Catch ex As System.Exception
                System.Diagnostics.Trace.WriteLine("Failed: " & strAction)
                System.Diagnostics.Trace.WriteLine(ex.Message)

                If strTransactionId <> "" Then
                    objHxRegisterSession.RevertTransaction()
                End If

                blnSuccess = False
            Finally
                objHxRegisterSession = Nothing
                objHxRegister = Nothing
                strTransactionId = ""
            End Try
        End If

        ' False skips merging this collection's own namespace, which may just have been removed,
        ' and merges only the plug-in parents.
        If mblnMergeIndex Then
            Call DoMergeIndex(False)
        End If

        System.Diagnostics.Trace.WriteLine("Remove completed")

        Remove = blnSuccess
    End Function


    ''' <summary>
    ''' Loads settings from an XML help collection file. It returns True only if at least one
    ''' ToolData element was found under a root element named HelpCollection or cyreNia. Filters and
    ''' plug-ins are cleared and rebuilt, but the scalar fields are overwritten only by entries
    ''' present in the file, so earlier values otherwise remain. Any SystemException, such as a
    ''' missing file, malformed XML or a non-numeric LangId, is traced and gives False, possibly
    ''' after some fields were already set.
    ''' </summary>
    Friend Function ReadHxC(ByRef strDOSPathHxC As String) As Boolean
        Dim docXML As New Xml.XmlDocument()
        Dim xniRoot As Xml.XmlNode
        Dim xniHelpCollection As Xml.XmlNode
        Dim xatAttribute As Xml.XmlAttribute
        Dim docHxC As DocWrapper.clsDocWrapperLite
        Dim docLink As DocWrapper.clsDocWrapperLite
        Dim docProgram As DocWrapper.clsDocWrapperLite
        Dim strName As String
        Dim strValue As String
        Dim strDescription As String = ""
        Dim strQueryString As String = ""
        Dim blnFoundDescription As Boolean = False
        Dim blnFoundQueryString As Boolean = False
        Dim strPlugInNamespace As String = ""
        Dim strPlugInContents As String = ""
        Dim blnFoundPlugInNamespace As Boolean = False
        Dim blnFoundPlugInContents As Boolean = False
        Dim blnHasToolData As Boolean
        Dim strFileSource As String
        Dim objStreamReader As IO.StreamReader
        Dim intStartPos As Integer, intEndPos As Integer

        docProgram = New DocWrapper.clsDocWrapperLite
        blnHasToolData = False

        Try
            Try

                ' docProgram wraps the running assembly's own path and is given as the reference
                ' when the HxC path is assigned. docLink then serves as the reference for every
                ' file value below, and its DOSPath is the file that is opened.
                docProgram.DOSPath = System.Reflection.Assembly.GetExecutingAssembly().Location
                docLink = New DocWrapper.clsDocWrapperLite

                docLink(docProgram) = strDOSPathHxC

                System.Diagnostics.Trace.WriteLine("Reading: " & docLink.DOSPath)

                objStreamReader = New IO.StreamReader(docLink.DOSPath)
                strFileSource = objStreamReader.ReadToEnd()
                objStreamReader.Close()
                ' Cuts the DOCTYPE declaration out, from "<!DOCTYPE" through the first ">" after
                ' it, matching case-insensitively. For "ab<!DOCTYPE x>cd" the start is 3 and the
                ' end is 14, so Left 2 gives "ab" and Right 16-14=2 gives "cd", and "abcd" is what
                ' gets loaded.
                intStartPos = InStr(strFileSource, "<!DOCTYPE", CompareMethod.Text)
                If intStartPos > 0 Then
                    intEndPos = InStr(intStartPos, strFileSource, ">", CompareMethod.Text)
                    strFileSource = Left(strFileSource, intStartPos - 1) & Right(strFileSource, Len(strFileSource) - intEndPos)
                End If

                ' With no resolver set, loading fetches no external entities or DTDs.
                docXML.XmlResolver = Nothing
                Call docXML.LoadXml(strFileSource)

                ' Both tables are cleared before reading, so repeated calls do not pile up entries
                ' from earlier files.
                mcolFilters.Clear()
                mcolPlugIns.Clear()

                For Each xniRoot In docXML.ChildNodes
                    If LCase(xniRoot.Name) = "helpcollection" Or LCase(xniRoot.Name) = "cyrenia" Then
                        For Each xniHelpCollection In xniRoot.ChildNodes
                            If LCase(xniHelpCollection.Name) = "tooldata" Then
                                blnHasToolData = True
                                ' Name and value are reset for each element, so an element missing
                                ' Name or Value never reuses the previous element's attributes.
                                ' With an empty name no case matches, and the element only counts
                                ' toward the ToolData result.
                                strName = ""
                                strValue = ""

                                For Each xatAttribute In xniHelpCollection.Attributes
                                    Select Case LCase(xatAttribute.Name)
                                        Case "name"
                                            strName = xatAttribute.Value
                                        Case "value"
                                            strValue = xatAttribute.Value
                                    End Select
                                Next

                                ' When a name appears twice, the last value wins. File entries go
                                ' through a new DocWrapper referenced to docLink, and its DOSPath
                                ' is stored. Namespace, description, unique ID and the HxT
                                ' contents are stored as given.
                                Select Case LCase(strName)
                                    Case LCase(TOOLDATA_NAME_NamespaceName)
                                        mstrNamespace = strValue
                                    Case LCase(TOOLDATA_NAME_File_Collection)
                                        docHxC = New DocWrapper.clsDocWrapperLite
                                        docHxC(docLink) = strValue
                                        mstrCollection = docHxC.DOSPath
                                    Case LCase(TOOLDATA_NAME_Description)
                                        mstrDescription = strValue
                                    Case LCase(TOOLDATA_NAME_HelpFileName)
                                        mstrUniqueID = strValue
                                    Case LCase(TOOLDATA_NAME_File_HxS)
                                        docHxC = New DocWrapper.clsDocWrapperLite
                                        docHxC(docLink) = strValue
                                        mstrTitleFile = docHxC.DOSPath
                                    Case LCase(TOOLDATA_NAME_File_HxI)
                                        docHxC = New DocWrapper.clsDocWrapperLite
                                        docHxC(docLink) = strValue
                                        mstrIndexFile = docHxC.DOSPath
                                    Case LCase(TOOLDATA_NAME_File_HxQ)
                                        docHxC = New DocWrapper.clsDocWrapperLite
                                        docHxC(docLink) = strValue
                                        mstrHxQFile = docHxC.DOSPath
                                    Case LCase(TOOLDATA_NAME_File_HxR)
                                        docHxC = New DocWrapper.clsDocWrapperLite
                                        docHxC(docLink) = strValue
                                        mstrHxRFile = docHxC.DOSPath
                                    Case LCase(TOOLDATA_NAME_File_Samples)
                                        docHxC = New DocWrapper.clsDocWrapperLite
                                        docHxC(docLink) = strValue
                                        mstrSamplesFile = docHxC.DOSPath
                                    Case LCase(TOOLDATA_NAME_LangId)
                                        ' CInt throws on a non-numeric value, which ends the whole
                                        ' read with False.
                                        mlngLangId = CInt(strValue)
                                    Case LCase(TOOLDATA_NAME_Filter_Description)
                                        strDescription = strValue
                                        blnFoundDescription = True
                                    Case LCase(TOOLDATA_NAME_Filter_QueryString)
                                        strQueryString = strValue
                                        blnFoundQueryString = True
                                    Case LCase(TOOLDATA_NAME_File_HxT)
                                        mstrContentsFile = strValue
                                    Case LCase(TOOLDATA_NAME_File_HxA)
                                        docHxC = New DocWrapper.clsDocWrapperLite
                                        docHxC(docLink) = strValue
                                        mstrAttributesFile = docHxC.DOSPath
                                    Case LCase(TOOLDATA_NAME_HelpNamespace_Parent)
                                        strPlugInNamespace = strValue
                                        blnFoundPlugInNamespace = True
                                    Case LCase(TOOLDATA_NAME_File_ParentHxT)
                                        strPlugInContents = strValue
                                        blnFoundPlugInContents = True
                                End Select

                                ' A filter's description and query string arrive as separate
                                ' elements in either order. Once both have been seen, they form
                                ' one entry keyed by description, and the pair state resets. For
                                ' example, Description "Visual Basic" then QueryString
                                ' "DevLang=VB" adds "Visual Basic" mapped to "DevLang=VB", and a
                                ' later pair with the same description replaces it. If two
                                ' descriptions arrive before a query string, the second overwrites
                                ' the first.
                                If blnFoundDescription And blnFoundQueryString Then
                                    mcolFilters(strDescription) = strQueryString
                                    strDescription = ""
                                    strQueryString = ""
                                    blnFoundDescription = False
                                    blnFoundQueryString = False
                                End If

                                ' A plug-in's parent namespace and parent HxT pair up the same
                                ' way, keyed by parent namespace, so each parent namespace holds
                                ' at most one entry.
                                If blnFoundPlugInNamespace And blnFoundPlugInContents Then
                                    mcolPlugIns(strPlugInNamespace) = strPlugInContents
                                    strPlugInNamespace = ""
                                    strPlugInContents = ""
                                    blnFoundPlugInNamespace = False
                                    blnFoundPlugInContents = False
                                End If

                            End If
                        Next
                    End If
                Next

                ReadHxC = blnHasToolData

            Catch ex As SystemException
                ReadHxC = False
                System.Diagnostics.Trace.WriteLine(ex.Message)
            End Try
        Finally
            docXML = Nothing
            docHxC = Nothing
            docLink = Nothing
            docProgram = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Fills in defaults only when a namespace is set. It is called at the start of Register and
    ''' Remove, after ReadHxC has set the fields. The title file defaults to the collection file,
    ''' and the unique ID is then taken from the title file, so these two checks must stay in this
    ''' order.
    ''' </summary>
    Private Sub SetDefaults()

        If mstrNamespace <> "" And mstrTitleFile = "" Then
            mstrTitleFile = mstrCollection
        End If
        If mstrNamespace <> "" And mstrUniqueID = "" Then
            ' The unique ID is the title file path up to its first ".": "C:\Docs\Help.HxS" gives
            ' "C:\Docs\Help". A dot earlier in the path ends it there; with no dot it is the whole
            ' path, and with no title file it stays empty.
            mstrUniqueID = Left(mstrTitleFile, InStr(1, mstrTitleFile & ".", ".") - 1)
        End If

    End Sub

End Class
End Module
