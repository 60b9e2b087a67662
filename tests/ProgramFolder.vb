Option Compare Text
Option Strict Off
Option Explicit On

''' <summary>
''' A fresh folder holding the built CyreNia.exe (and HxDS.dll, unless left out), in which the
''' program runs under Mono as its users start it. Deleted on Dispose.
''' </summary>
Friend Class ProgramFolder
    Implements IDisposable

    Private Shared ReadOnly BuildFolder As String = AppDomain.CurrentDomain.BaseDirectory
    Public ReadOnly Path As String = IO.Path.Combine(IO.Path.GetTempPath(), "cyreNiaTest" & Guid.NewGuid().ToString("N"))

    Public Sub New(Optional ByVal withService As Boolean = True)
        IO.Directory.CreateDirectory(Path)
        IO.File.Copy(IO.Path.Combine(BuildFolder, "CyreNia.exe"), File("CyreNia.exe"))
        If withService Then IO.File.Copy(IO.Path.Combine(BuildFolder, "HxDS.dll"), File("HxDS.dll"))
        For Each example As String In IO.Directory.GetFiles(IO.Path.Combine(BuildFolder, "example"))
            IO.File.Copy(example, File(IO.Path.GetFileName(example)))
        Next
    End Sub

    Public Function File(ByVal name As String) As String
        Return IO.Path.Combine(Path, name)
    End Function

    ''' <summary>
    ''' Writes CyreNia.exe.config with the settings given; Nothing leaves that key out.
    ''' </summary>
    Public Sub Settings(ByVal logFilePath As String, ByVal alwaysSucceed As String)
        IO.File.WriteAllText(File("CyreNia.exe.config"), "<configuration><appSettings>" &
            If(logFilePath Is Nothing, "", "<add key=""cyreNia.logFilePath"" value=""" & logFilePath & """ />") &
            If(alwaysSucceed Is Nothing, "", "<add key=""cyreNia.alwaysSucceed"" value=""" & alwaysSucceed & """ />") &
            "</appSettings></configuration>")
    End Sub

    ''' <summary>
    ''' Writes a collection file holding one ToolData element for each name and value pair; the
    ''' names are given without their "cyreNia_" prefix.
    ''' </summary>
    Public Sub HxC(ByVal name As String, ByVal ParamArray toolData As String())
        Dim xml As String = "<HelpCollection>"
        For i As Integer = 0 To toolData.Length - 1 Step 2
            xml &= "<ToolData Name=""cyreNia_" & toolData(i) & """ Value=""" & toolData(i + 1) & """/>"
        Next
        IO.File.WriteAllText(File(name), xml & "</HelpCollection>")
    End Sub

    ''' <summary>
    ''' Runs "mono CyreNia.exe arguments" here, with MONO_IOMAP=all and any extra variable given.
    ''' </summary>
    Public Function Run(ByVal arguments As String, Optional ByVal variable As String = Nothing, Optional ByVal value As String = Nothing) As (ExitCode As Integer, Output As String)
        Dim start As New ProcessStartInfo("mono", "CyreNia.exe " & arguments) With {
            .WorkingDirectory = Path, .UseShellExecute = False, .RedirectStandardOutput = True}
        start.EnvironmentVariables("MONO_IOMAP") = "all"
        If variable IsNot Nothing Then start.EnvironmentVariables(variable) = value
        Using program As Process = Process.Start(start)
            Dim output As String = program.StandardOutput.ReadToEnd()
            program.WaitForExit()
            Return (program.ExitCode, output)
        End Using
    End Function

    ''' <summary>
    ''' How many lines of the stand-in's file of registrations begin with these fields.
    ''' </summary>
    Public Function Registered(ByVal ParamArray fields As String()) As Integer
        If Not IO.File.Exists(File("HxDS.registrations.txt")) Then Return 0
        Dim key As String = String.Join(ControlChars.Tab, fields)
        Return IO.File.ReadAllLines(File("HxDS.registrations.txt")).Count(Function(line) line = key Or line.StartsWith(key & ControlChars.Tab))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        IO.Directory.Delete(Path, True)
    End Sub
End Class
