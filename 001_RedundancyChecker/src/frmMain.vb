' Watches a server application by sending it a handshake message and waiting for an answer, and
' after enough failed checks in a row it stops that application and starts a secondary executable.
' Load moves into the application folder, opens the daily log and the ini settings, and Shown then
' builds the messaging object from those settings and calls RestartTest. RestartTest repeats
' Amadeus5Alive, which sends the handshake through AskServer, waits, and then reads the public
' ReceiveAnswer flag. When the checks fail, pings to the server or the third-party address decide
' whether CloseCurrentServer runs and the secondary program starts.
Imports System.Net.NetworkInformation

Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' RestartTest looks for this prefix in Label1's text to decide whether to log the start
    ''' message again.
    ''' </summary>
    Const STARTING_REDUNDANCY As String = "Starting RedundancyChecker "
    Const CLOSING_REDUNDANCY As String = "Closing RedundancyChecker "
    Const REDUNDANCY_CHECKER_INI_FILE As String = "\RedundancyChecker.ini"
    ''' <summary>
    ''' Holds no date or extension, yet AddLogPre expects the log's full name to contain the
    ''' ddMMyyyy date, or it reopens the log on every call.
    ''' </summary>
    Const REDUNDANCY_CHECKER_LOG_FILE As String = "\RedundancyChecker"
    Dim weldavikErrContext As String
    ''' <summary>
    ''' Prefix that each error handler joins with its own method name to build weldavikErrContext.
    ''' </summary>
    Dim messageWELDAVIKErrContext As String
    Dim objLogFile As WELDAVIKLogFile
    Dim objSpread As WELDAVIKSpread
    Dim objUtils As WELDAVIKUtils
    ''' <summary>
    ''' Amadeus5Alive clears this flag before each handshake and reads it after the wait; nothing in
    ''' this form sets it to True, so the answer can only arrive through this public field.
    ''' </summary>
    Public ReceiveAnswer As Boolean
    Public objIni As Ini

    ''' <summary>
    ''' Writes one log line and first rolls to a new log file when the current file's name lacks
    ''' today's date.
    ''' </summary>
    Private Sub AddLogPre(ByVal aString As String)
        Try
            ' For example, if the log was opened on one day and a message arrives after midnight,
            ' the name lacks the new date, so the old file is closed and a new one is opened.
            If objLogFile.FullFileName.Contains(Format(Now, "ddMMyyyy")) = False Then
                'close the current log
                Dim aMsg As String
                aMsg = Now & " closing log of the day and opening a new one ..."
                Label1.Text = aMsg
                WELDAVIKUtils.OutputDebugStringPre("RedundancyChecker:" & aMsg & Chr(13) & Chr(10))
                WELDAVIKUtils.AddLog(aMsg)
                objLogFile.CloseFile()
                objLogFile = Nothing
                objLogFile = New WELDAVIKLogFile(Environment.CurrentDirectory & REDUNDANCY_CHECKER_LOG_FILE)
                ' The utilities object was built around the old log object, so it is rebuilt
                ' around the new one.
                objUtils = Nothing
                objUtils = New WELDAVIKUtils(objLogFile)
                aMsg = Now & " starting log of the day ..."
                Label1.Text = aMsg
                WELDAVIKUtils.OutputDebugStringPre("RedundancyChecker:" & aMsg & Chr(13) & Chr(10))
                WELDAVIKUtils.AddLog(aMsg)
            End If
            ' Written after any rollover, so the message goes into the new day's file.
            WELDAVIKUtils.AddLog(aString)
        Catch ex As Exception
            weldavikErrContext = messageWELDAVIKErrContext & Reflection.MethodBase.GetCurrentMethod().Name
            WELDAVIKUtils.WriteErrorToLog(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString & "Fatal Error:" & ex.Message & weldavikErrContext)
        End Try

    End Sub

    Private Sub btnStop_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnStop.Click
        Try
            ' Form_Unload ends the process, so nothing after this call runs on success.
            Form_Unload()
        Catch ex As Exception
            weldavikErrContext = messageWELDAVIKErrContext & Reflection.MethodBase.GetCurrentMethod().Name
            WELDAVIKUtils.WriteErrorToLog(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString & " Fatal Error: " & ex.Message & " - " & weldavikErrContext)
        End Try
    End Sub

    Private Sub frmMain_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim AppVersion As String
        Dim aVersionObj As System.Version
        Try
            'switch to application path
            ChDrive(My.Application.Info.DirectoryPath)
            ' The ini and log paths below are built from Environment.CurrentDirectory, so it must
            ' point at the application folder first.
            ChDir(My.Application.Info.DirectoryPath)

            'initialize the objects
            objLogFile = New WELDAVIKLogFile(Environment.CurrentDirectory & REDUNDANCY_CHECKER_LOG_FILE)
            objUtils = New WELDAVIKUtils(objLogFile)

            objIni = New Ini(Environment.CurrentDirectory & REDUNDANCY_CHECKER_INI_FILE)
            'append Version number in title bar
            aVersionObj = My.Application.Info.Version
            AppVersion = aVersionObj.Major.ToString & "." & aVersionObj.Minor.ToString & "." & aVersionObj.Build.ToString
            aVersionObj = Nothing
            Me.Text = Me.Text & " Version " & AppVersion
            ' Interval is in milliseconds; RestartTest divides the same value by 1000 for its
            ' pause between checks.
            TimerSpread.Interval = objIni.Interval
            AddLogPre(STARTING_REDUNDANCY)
        Catch ex As Exception
            weldavikErrContext = messageWELDAVIKErrContext & Reflection.MethodBase.GetCurrentMethod().Name
            WELDAVIKUtils.WriteErrorToLog(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString & "Fatal Error:" & ex.Message & weldavikErrContext)
        End Try

    End Sub

    Private Sub Form_Unload()
        Try
            AddLogPre(CLOSING_REDUNDANCY)
            objLogFile.CloseFile()
            End
        Catch ex As Exception
            weldavikErrContext = messageWELDAVIKErrContext & Reflection.MethodBase.GetCurrentMethod().Name
            WELDAVIKUtils.WriteErrorToLog(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString & " Fatal Error: " & ex.Message & " - " & weldavikErrContext)
        End Try
    End Sub

    ''' <summary>
    ''' Runs on the UI thread from Shown or Start and returns only through Form_Unload or an
    ''' exception.
    ''' </summary>
    Private Sub RestartTest()
        Try
            Dim LostConnectionCount As Long
            Dim PingSucceeded As Boolean
StartTest:
            SyncLock New Object
                If Label1.Text.Contains(STARTING_REDUNDANCY) = False Then
                    AddLogPre(STARTING_REDUNDANCY)
                End If

                LostConnectionCount = 0
                ' Any successful check resets the count, so only NumRetry failures in a row leave
                ' the loop. With NumRetry 3, the pattern fail, fail, success restarts at zero.
                ' With NumRetry 0, the loop exits after one pass even when that pass succeeds.
                Do
                    If Amadeus5Alive() Then
                        LostConnectionCount = 0
                    Else
                        'emit sound to warn user
                        Beep()
                        Beep()
                        LostConnectionCount = LostConnectionCount + 1
                        AddLogPre("Fail to communicate with " & objIni.ServerName & " " & LostConnectionCount & " time(s)")
                    End If
                    WELDAVIKUtils.Pause(objIni.Interval / 1000)
                Loop While (LostConnectionCount < objIni.NumRetry)
            End SyncLock

            'check 3rd party with PingOptions
            If IsPingSucceed(objIni.ServerIP) Then
                PingSucceeded = True
                AddLogPre("Ping ServerIP " & objIni.ServerIP & " => " & PingSucceeded)

            Else
                If IsPingSucceed(objIni.ThirdPartyIP) Then
                    PingSucceeded = True
                    AddLogPre("Ping ThirdPartyIP " & objIni.ThirdPartyIP & " => " & PingSucceeded)
                Else
                    'if 3rd party fail, then assume always server fail also
                    'do nothing
                    AddLogPre("Do nothing as 3rd party ping fail and server ping fail also ")
                    ' Both pings failed, so monitoring starts again with a fresh count.
                    GoTo StartTest
                End If
            End If

            ' Only reached after a successful ping, because a double ping failure jumps back to
            ' StartTest.
            If PingSucceeded Then
                CloseCurrentServer()
                AddLogPre("Starting Secondary Server " & objIni.PathExe)
                ' Shell does not wait for the program, so control returns at once.
                Shell(objIni.PathExe, AppWinStyle.MinimizedFocus, False)
                ' When both addresses are the same, monitoring starts again before unloading, and
                ' the nested call itself ends in Form_Unload.
                If objIni.ThirdPartyIP = objIni.ServerIP Then
                    RestartTest()
                End If
                Form_Unload()
            End If
        Catch ex As Exception
            weldavikErrContext = messageWELDAVIKErrContext & Reflection.MethodBase.GetCurrentMethod().Name
            WELDAVIKUtils.WriteErrorToLog(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString & " Fatal Error: " & ex.Message & " - " & weldavikErrContext)
        End Try

    End Sub

    ''' <summary>
    ''' Returns True only when the handshake was sent. On a failed Init or an exception it returns
    ''' the Boolean default of False.
    ''' </summary>
    Private Function AskServer() As Boolean

        Try
            AddLogPre(ASKING_SERVER)
            If objSpread.SpreadInit = False Then
                If objSpread.Init() = False Then
                    Return False
                End If
            End If
            ' A True result means the send worked, not that the server answered.
            AskServer = objSpread.Spread_Send("HandShake", "Ah", False)

        Catch ex As Exception
            weldavikErrContext = messageWELDAVIKErrContext & Reflection.MethodBase.GetCurrentMethod().Name
            WELDAVIKUtils.WriteErrorToLog(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString & " Fatal Error: " & ex.Message & " - " & weldavikErrContext)
        End Try

    End Function

    ''' <summary>
    ''' Asks the server to quit through a message, then after five seconds kills its task by name.
    ''' An empty ApplicationName skips the kill.
    ''' </summary>
    Private Sub CloseCurrentServer()
        Try
            AddLogPre("Close current server ")

            If objSpread.SpreadInit Then
                objSpread.Spread_Send("OpenScreen", "QuitApp", False)

            End If

            If objIni.ApplicationName = "" Then
            Else
                WELDAVIKUtils.Pause(5)
                If WELDAVIKUtils.KillTask(objIni.ApplicationName) = False Then
                    AddLogPre("Cannot kill task '" & objIni.ApplicationName & "'!")
                    ' When the kill fails the process ends here, so RestartTest never starts the
                    ' secondary program.
                    Form_Unload()
                End If
                WELDAVIKUtils.Pause(2)
            End If
        Catch ex As Exception
            weldavikErrContext = messageWELDAVIKErrContext & Reflection.MethodBase.GetCurrentMethod().Name
            WELDAVIKUtils.WriteErrorToLog(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString & " Fatal Error: " & ex.Message & " - " & weldavikErrContext)
        End Try
    End Sub

    ''' <summary>
    ''' Alive only when the handshake was sent and ReceiveAnswer became True during the TimeOut
    ''' wait.
    ''' </summary>
    Private Function Amadeus5Alive() As Boolean
        Try
            ReceiveAnswer = False
            If AskServer() Then
                ' TimeOut is divided by 1000. A TimeOut of 3000 passes 3; / is floating division,
                ' and Pause takes whole seconds, so 1500 gives 1.5, which is rounded to 2.
                WELDAVIKUtils.Pause(objIni.TimeOut / 1000)
            Else
                ' Re-initialising after each failure gives the next check a fresh connection.
                objSpread.Init()
                Return False
            End If
            'check if time out the Amadeus5 is not responding
            If ReceiveAnswer Then
                AddLogPre(ANSWER_RECEIVED)
                Return True
            Else
                objSpread.Init()
                Return False
            End If

        Catch ex As Exception
            weldavikErrContext = messageWELDAVIKErrContext & Reflection.MethodBase.GetCurrentMethod().Name
            WELDAVIKUtils.WriteErrorToLog(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString & " Fatal Error: " & ex.Message & " - " & weldavikErrContext)
        End Try
    End Function
    Private Function IsPingSucceed(ByVal ComputerIPAddress As String) As Boolean

        Try
            ' A timeout or an unreachable host returns a non-success status. An exception leaves
            ' the result at False.
            Dim pingSender As New Ping()
            Dim options As New PingOptions()

            ' Use the default Ttl value which is 128,
            ' but change the fragmentation behavior.
            options.DontFragment = True

            ' New Byte(31) gives 32 bytes, because VB array bounds are inclusive. PingTimeOut is
            ' passed as milliseconds.
            Dim reply As PingReply = pingSender.Send(ComputerIPAddress, objIni.PingTimeOut, New Byte(31) {}, options)
            IsPingSucceed = (reply.Status = IPStatus.Success)
            pingSender.Dispose()
        Catch ex As Exception
            weldavikErrContext = messageWELDAVIKErrContext & Reflection.MethodBase.GetCurrentMethod().Name
            WELDAVIKUtils.WriteErrorToLog(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString & "Fatal Error:" & ex.Message & weldavikErrContext)
        End Try

    End Function

    ''' <summary>
    ''' Polls the messaging object and passes each received message to CheckAnswer.
    ''' </summary>
    Private Sub TimerSpread_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerSpread.Tick
        Try
            ' Set first, because the catch blocks in this handler do not build the context
            ' themselves.
            weldavikErrContext = messageWELDAVIKErrContext & Reflection.MethodBase.GetCurrentMethod().Name
            Dim ReceivedMsgs As ArrayList = Nothing

            If objSpread.TimerProc(ReceivedMsgs) Then
                ' ReceivedMsgs starts as Nothing, so a True result without a list is skipped.
                If ReceivedMsgs Is Nothing = False Then
                    For Each ReceivedMsg As String In ReceivedMsgs

                        SyncLock New Object
                            ' Each message has its own Try, so one failing message does not stop
                            ' the rest of the list.
                            Try
                                objSpread.CheckAnswer(ReceivedMsg)
                            Catch ex As Exception
                                WELDAVIKUtils.WriteErrorToLog(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString & " Fatal Error: " & ex.Message & " - " & weldavikErrContext)
                            End Try

                        End SyncLock

                    Next
                End If
            End If
        Catch ex As Exception
            WELDAVIKUtils.WriteErrorToLog(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString & " Fatal Error: " & ex.Message & " - " & weldavikErrContext)
        End Try

    End Sub

    ''' <summary>
    ''' Starts the same monitoring loop that Shown starts.
    ''' </summary>
    Private Sub btnStart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnStart.Click
        Try
            RestartTest()
        Catch ex As Exception
            weldavikErrContext = messageWELDAVIKErrContext & Reflection.MethodBase.GetCurrentMethod().Name
            WELDAVIKUtils.WriteErrorToLog(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString & "Fatal Error:" & ex.Message & weldavikErrContext)
        End Try
    End Sub

    Private Sub frmMain_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        Try
            ' Disabled because Shown already starts monitoring.
            btnStart.Enabled = False
            objSpread = Nothing
            ' Needs objIni, so Load must already have run; Shown follows Load in WinForms.
            objSpread = New WELDAVIKSpread(objIni)
            RestartTest()
        Catch ex As Exception
            weldavikErrContext = messageWELDAVIKErrContext & Reflection.MethodBase.GetCurrentMethod().Name
            WELDAVIKUtils.WriteErrorToLog(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString & "Fatal Error:" & ex.Message & weldavikErrContext)
        End Try

    End Sub

    Private Sub frmMain_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Try
            ' Form_Unload logs the close and ends the process inside this event.
            Form_Unload()
        Catch ex As Exception
            weldavikErrContext = messageWELDAVIKErrContext & Reflection.MethodBase.GetCurrentMethod().Name
            WELDAVIKUtils.WriteErrorToLog(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString & "Fatal Error:" & ex.Message & weldavikErrContext)
        End Try
    End Sub
End Class
