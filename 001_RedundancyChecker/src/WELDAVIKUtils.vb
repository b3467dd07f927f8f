' Shared helpers for a Windows Forms program that force-end processes by image name, check whether
' processes or files exist, pause while keeping the UI responsive, and report messages to a status
' label, the debugger output and a log file. Each method catches its own exceptions and sends an
' error line to WriteErrorToLog, which writes through the shared objLogFile. That field must be
' set through the constructor before any logging happens. Error lines join the HRESULT, the
' exception message, messageWELDAVIKErrContext and the failing method's name.
Imports System.Runtime.InteropServices

Public Class WELDAVIKUtils
    Public Const ASKING_SERVER As String = "Asking server "
    Public Const ANSWER_RECEIVED As String = "Answer Received "

#Region "Variables"
    Public Shared objLogFile As WELDAVIKLogFile
    Public Shared weldavikErrContext As String
    Public Shared messageWELDAVIKErrContext As String


#End Region

    ''' <summary>
    ''' Storing the writer in a shared field means that creating one instance sets up logging for
    ''' every shared method.
    ''' </summary>
    Sub New(ByVal objLogFile As WELDAVIKLogFile)
        Try
            WELDAVIKUtils.objLogFile = objLogFile
        Catch ex As Exception
            weldavikErrContext = messageWELDAVIKErrContext & System.Reflection.MethodInfo.GetCurrentMethod.Name
            WriteErrorToLog(Marshal.GetHRForException(ex).ToString & " Fatal Error: " & ex.Message & " - " & weldavikErrContext)
        End Try
    End Sub
    ''' <summary>
    ''' Runs up to five rounds, each force-killing the named image and any "spread" process and then
    ''' pausing one second. A process that survives every round ends the loop after about five
    ''' seconds, and the method returns False. If an exception occurs, the function keeps its
    ''' default of False.
    ''' </summary>
    Public Shared Function KillTask(ByVal ApplicationName As String) As Boolean
        Try
            Dim TaskName As String
            Dim TaskRetries As Integer

            ' GetProcessesByName expects the name without an extension, so "app.exe" becomes
            ' "app", while Taskkill below receives the full image name.
            TaskName = System.IO.Path.GetFileNameWithoutExtension(ApplicationName)
            While TaskRetries < 5 AndAlso (IsProcessAlreadyLoaded(TaskName) OrElse
                  IsProcessAlreadyLoaded("spread"))
                If IsProcessAlreadyLoaded(TaskName) Then
                    ' Embedded quotes are removed so the image name can be wrapped in a single
                    ' pair of quotes for the command line.
                    Shell("Taskkill /F /IM """ & ApplicationName.Replace("""", "") & """")
                End If

                If IsProcessAlreadyLoaded("spread") Then
                    Shell("Taskkill /F /IM spread.exe")
                End If

                WELDAVIKUtils.Pause(1)
                TaskRetries += 1
            End While

            ' Success depends only on the named task; a "spread" process that is still running
            ' does not affect the result.
            KillTask = Not (IsProcessAlreadyLoaded(TaskName))

        Catch ex As Exception
            weldavikErrContext = messageWELDAVIKErrContext & System.Reflection.MethodInfo.GetCurrentMethod.Name
            WriteErrorToLog(Marshal.GetHRForException(ex).ToString & " Fatal Error: " & ex.Message & " - " & weldavikErrContext)
        End Try
    End Function
#Region "Wrappers to System.Diagnostics"
    'Return [true] if the Process named ["ProcessName"] is already loaded.
    '----------------------------------------------------------------------
    Public Shared Function IsProcessAlreadyLoaded(ByVal ProcessName As String) As Boolean
        Try
            Dim procs() As Process = Process.GetProcessesByName(ProcessName)
            ' Any running instance counts; on an exception the function returns its default of
            ' False.
            IsProcessAlreadyLoaded = procs.Length > 0
        Catch ex As Exception
            weldavikErrContext = messageWELDAVIKErrContext & System.Reflection.MethodInfo.GetCurrentMethod.Name
            WriteErrorToLog(Marshal.GetHRForException(ex).ToString & " Fatal Error: " & ex.Message & " - " & weldavikErrContext)
        End Try
    End Function
#End Region

#Region "OutputDebugString"

    'Write Message to Debugger/DebugView.
    '---------------------------------------------------------------------
    Public Declare Sub OutputDebugString Lib "Kernel32" Alias "OutputDebugStringA" (ByVal lpBuffer As String)

    Public Shared Sub OutputDebugStringPre(ByVal aString As String)
        Try
            ' The declaration uses the ANSI entry point, so the string is marshalled as ANSI text.
            Call OutputDebugString(aString)
        Catch ex As Exception
            weldavikErrContext = messageWELDAVIKErrContext & System.Reflection.MethodInfo.GetCurrentMethod.Name
            WriteErrorToLog(Marshal.GetHRForException(ex).ToString & " Fatal Error: " & ex.Message & " - " & weldavikErrContext)
        End Try
    End Sub
#End Region
#Region "Check if File/Folder Exist "
    Public Shared Function IsFileExists(FileName As String) As Boolean
        Try
            Dim fi As New IO.FileInfo(FileName)
            ' FileInfo.Exists is False for a directory path. An invalid path raises an exception
            ' that is logged, and the function returns False.
            IsFileExists = fi.Exists
        Catch ex As Exception
            weldavikErrContext = messageWELDAVIKErrContext & System.Reflection.MethodInfo.GetCurrentMethod.Name
            WriteErrorToLog(Marshal.GetHRForException(ex).ToString & " Fatal Error: " & ex.Message & " - " & weldavikErrContext)
        End Try
    End Function
#End Region

    Public Shared Sub Pause(ByVal Seconds As Long)
        Try
            'Seconds delay
            Dim StartTime As Date = Now

            ' The loop compares against the wall clock. DoEvents keeps the form pumping messages,
            ' and the 5 ms sleep keeps the loop from spinning the CPU.
            Do Until Now >= StartTime.AddSeconds(Seconds)
                Application.DoEvents()
                System.Threading.Thread.Sleep(5)
            Loop
        Catch ex As Exception
            weldavikErrContext = messageWELDAVIKErrContext & System.Reflection.MethodInfo.GetCurrentMethod.Name
            WriteErrorToLog(Marshal.GetHRForException(ex).ToString & " Fatal Error: " & ex.Message & " - " & weldavikErrContext)
        End Try
    End Sub

#Region "Log & Paths Module"

    Public Shared Sub AddLog(ByVal st As String)
        Try
            ' The timestamp is added once, so the label, the debugger and the file all receive
            ' identical text.
            st = Now & " " & st
            frmMain.Label1.Text = st
            OutputDebugString("RedundancyChecker:" & st & ControlChars.NewLine)
            objLogFile.WriteLineToTextFile(st)
        Catch ex As Exception
            weldavikErrContext = messageWELDAVIKErrContext & System.Reflection.MethodInfo.GetCurrentMethod.Name
            WriteErrorToLog(Marshal.GetHRForException(ex).ToString & " Fatal Error: " & ex.Message & " - " & weldavikErrContext)
        End Try
    End Sub


    Public Shared Sub WriteErrorToLog(ByVal ErrorText As String)
        Try
            objLogFile.WriteLineToTextFile(ErrorText)
        Catch ex As Exception
            ' The fallback writes through the same objLogFile. If that write also throws, the
            ' exception propagates to the caller.
            objLogFile.WriteLineToTextFile(Marshal.GetHRForException(ex).ToString & " Fatal Error: " & ex.Message & " - " & weldavikErrContext)
        End Try
    End Sub

#End Region


End Class
