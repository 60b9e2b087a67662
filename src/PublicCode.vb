' Reads the log path and the alwaysSucceed flag from the application config, then sends trace
' output to the console and, if a path is set, to a log file. It then parses the command line into
' one dash switch group and an .HxC file name. ReadHxC on clsHH2Register is called first, and only
' when it returns True is Remove or Register called. The process exit code is 0 on success or when
' alwaysSucceed is set, and -1 otherwise.
Option Compare Text
Option Strict Off
Option Explicit On

Imports System
Imports System.Diagnostics
Imports System.Windows.Forms

Friend Module PublicCode

   Public Function Main() As Int32
      ' log file location from config file
      Dim blnAlwaysSucceed As Boolean
      Dim blnResult As Boolean
      Dim blnRemove As Boolean
      Dim intSlashPos As Int32
      Dim intNextSpacePos As Int32
      Dim objHH2Register As New clsHH2Register
      Dim strCommand As String
      Dim strSwitch As String
      Dim strFileName As String
      Dim strLogFile As String = ""
      Dim configReader As Object

      Try
         Try
            configReader = New System.Configuration.AppSettingsReader
            Try
               ' This has its own Try so that a missing log path leaves it empty and alwaysSucceed
               ' is still read; if alwaysSucceed fails, the outer Catch sets it to False.
               strLogFile = CStr(configReader.GetValue("cyreNia.logFilePath", GetType(String)))
            Catch ex As Exception
               strLogFile = ""
            End Try
            blnAlwaysSucceed = CBool(configReader.GetValue("cyreNia.alwaysSucceed", GetType(Boolean)))
         Catch ex As Exception
            ' assume that it just means the value isn't in the config file
            blnAlwaysSucceed = False
         End Try

         ' try to set up the log file
         Try
            ' this listener writes to the standard output stream
            Dim myTextListener As New TextWriterTraceListener(System.Console.Out)
            Trace.Listeners.Add(myTextListener)

            If Not strLogFile = "" Then
               ' strLogFile may contain environment variables - if it does expand them
               Dim environmentVariable As String
               Dim workString As String
               ' The loop runs while at least two % signs exist. For example, "%TEMP%\c.log" gives
               ' workString "TEMP%\c.log" and variable "TEMP", and the whole "%TEMP%" token is
               ' replaced by its value.
               While strLogFile.IndexOf("%") > -1 And Not strLogFile.IndexOf("%") = strLogFile.LastIndexOf("%")
                  workString = strLogFile.Substring(strLogFile.IndexOf("%") + 1)
                  environmentVariable = workString.Substring(0, workString.IndexOf("%"))
                  strLogFile = strLogFile.Replace("%" & environmentVariable & "%", Environment.GetEnvironmentVariable(environmentVariable))
               End While
               ' add the text writer trace listener to the Trace listeners
               Dim myTarget As New TextWriterTraceListener(strLogFile)
               Trace.Listeners.Add(myTarget)
               ' AutoFlush writes each trace line to the log file straight away, so nothing is
               ' lost if the process stops early.
               Trace.AutoFlush = True
            End If

         Catch ex As Exception
            Trace.WriteLine("Failed: Unable to create log file:" & strLogFile)
            Trace.WriteLine(ex.Message)
         End Try

         Trace.WriteLine("Obvinex MS Help 2.0 Help Register version " + Application.ProductVersion)
         Trace.Write("Info: Begin session at ")
         Trace.Write(Date.Now.ToLongDateString)
         Trace.Write(" ")
         Trace.WriteLine(Date.Now.ToLongTimeString)

         ' Padding with spaces lets " -" match a switch at the very start, and gives the last
         ' token a trailing space to end on.
         strCommand = " " & Command() & " "
         Trace.WriteLineIf(Not strLogFile = "", "Info: Logging to " & strLogFile)
         Trace.WriteLineIf(blnAlwaysSucceed, "Info: alwaysSucceed set")

         If Not Trim(strCommand) = "" Then
            Trace.WriteLine("Command line: cyreNia " + strCommand)
            ' First the switches
            intSlashPos = InStr(strCommand, " -")

            If intSlashPos > 0 Then
               blnRemove = False
               intNextSpacePos = InStr(intSlashPos + 1, strCommand, " ")
               If intNextSpacePos = 0 Then intNextSpacePos = strCommand.Length
               ' InStr is 1-based and Substring is 0-based, so the substring starts at the dash.
               ' For " -nt a.hxc ", intSlashPos=1 and intNextSpacePos=5, and Substring(1, 3) gives
               ' "-nt". Only the first switch group is read.
               strSwitch = strCommand.Substring(intSlashPos, intNextSpacePos - intSlashPos - 1)

               ' Letters are matched anywhere in the group, ignoring case. Any of n, p, f or t
               ' selects Remove; m only sets MergeIndex and keeps Register.
               If InStr(strSwitch, "n", CompareMethod.Text) > 0 Then
                  objHH2Register.RemoveNamespace = True
                  blnRemove = True
               End If
               If InStr(strSwitch, "p", CompareMethod.Text) > 0 Then
                  objHH2Register.RemovePlugIns = True
                  blnRemove = True
               End If
               If InStr(strSwitch, "f", CompareMethod.Text) > 0 Then
                  objHH2Register.RemoveFilters = True
                  blnRemove = True
               End If
               If InStr(strSwitch, "t", CompareMethod.Text) > 0 Then
                  objHH2Register.RemoveTitle = True
                  blnRemove = True
               End If
               ' merge index is the opposite of replace only
               If InStr(strSwitch, "m", CompareMethod.Text) > 0 Then
                  objHH2Register.MergeIndex = True
               End If

               ' Remove the current switch from strCommand, keeping the spaces around it
               strCommand = Left(strCommand, intSlashPos) & Mid(strCommand, intNextSpacePos)

            End If

            ' Get the file name
            strFileName = Trim(Replace(strCommand, ControlChars.Quote, ""))

            ' make sure we got the .hxc extension
            If LCase(Right(strFileName, 3)) <> "hxc" Then
               ' Only the last three characters are compared, ignoring case, after quotes have
               ' been stripped and the name trimmed.
               Trace.WriteLine("Fatal Error: cyreNia can only be used with .HxC files")
            Else

               ' A False result here skips both Remove and Register, and it also becomes the exit
               ' status.
               blnResult = objHH2Register.ReadHxC(strFileName)

               If blnResult Then
                  If blnRemove = True Then
                     blnResult = objHH2Register.Remove
                  Else
                     blnResult = objHH2Register.Register
                  End If
               Else
                  Trace.WriteLine("Fatal Error: No valid registration details found in " & strFileName)
               End If

            End If
            Trace.WriteLine("Info: cyreNia end session")
            Trace.WriteLine("")
         Else
            ' A command line that is empty or only spaces counts as a failure unless alwaysSucceed
            ' is set.
            blnResult = False
         End If

         objHH2Register = Nothing
      Catch ex As Exception
         ' Any exception escaping the steps above turns the run into a failure, and only its
         ' message is traced.
         blnResult = False
         Trace.WriteLine(ex.Message)      ' Just write out the exception message to the error log    
      End Try

      ' alwaysSucceed makes every run return 0, whatever the registration outcome.
      If blnResult = True Or blnAlwaysSucceed = True Then
         Return 0
      Else
         Return -1
      End If

   End Function

End Module
