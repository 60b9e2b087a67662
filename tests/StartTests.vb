Option Compare Text
Option Strict Off
Option Explicit On

''' <summary>
''' Starting the program, and its two settings.
''' </summary>
Public Class StartTests
    ''' <summary>
    ''' This text is expected when the argument is not an .HxC file, and three tests check for it.
    ''' </summary>
    Private Const Refusal As String = "Fatal Error: cyreNia can only be used with .HxC files"

    <Fact>
    Public Sub RefusesAFileThatIsNotHxC()
        Using folder As New ProgramFolder
            Dim result = folder.Run("notes.txt")
            Assert.Contains(Refusal, result.Output)
            Assert.Equal(255, result.ExitCode)
        End Using
    End Sub

    <Fact>
    Public Sub AlwaysSucceedExitsZeroOnFailure()
        Using folder As New ProgramFolder
            ' An empty log file path is written alongside alwaysSucceed, so the refusal is still
            ' printed but the exit code is 0 instead of 255.
            folder.Settings("", "true")
            Dim result = folder.Run("notes.txt")
            Assert.Contains(Refusal, result.Output)
            Assert.Equal(0, result.ExitCode)
            ' The setting holds alone, with no log file path in the file.
            folder.Settings(Nothing, "true")
            Assert.Equal(0, folder.Run("notes.txt").ExitCode)
        End Using
    End Sub

    <Fact>
    Public Sub LogFilePathExpandsVariablesAndGetsThePrintedLines()
        Using folder As New ProgramFolder
            ' Run sets this variable only in the child process's environment, so finding the log
            ' at the expanded path shows the program expanded it.
            folder.Settings("%CYRENIA_LOG_FOLDER%/session.log", Nothing)
            folder.Run("notes.txt", "CYRENIA_LOG_FOLDER", folder.Path)
            Dim log As String = IO.File.ReadAllText(folder.File("session.log"))
            ' Under Mono, folder.File joins with a forward slash, which matches the slash in the
            ' setting.
            Assert.Contains("Info: Logging to " & folder.File("session.log"), log)
            Assert.Contains(Refusal, log)
        End Using
    End Sub
End Class
