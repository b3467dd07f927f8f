' Connects the program to a local Spread daemon, starting the daemon executable first when needed,
' joins one group, and exchanges XML command messages through calls into libtspd.dll. Init runs
' BootSpread and then JoinMailboxes, which connects with a time-stamped private name and joins the
' group, retrying each step once after a pause; only on success is the timer on frmMain switched
' on. TimerProc polls the mailbox and drains every waiting message through p_receive, which hands
' text starting with "@@" to AddToCollection to rebuild fragmented messages in RecvBuf.
' Spread_Send wraps a command and parameter in a perform element and multicasts it to the group
' named by the Ini's ServerName. The fields mbox, SpreadInit and spreadResult carry state between
' these calls, so p_receive and AddToCollection must run back to back.
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Xml

Public Class WELDAVIKSpread
    Const DUE_TIME_SECONDS As Long = 10000000
    Dim KeepAliveDelegate As TimerCallback
    Dim KeepAliveTimer As System.Threading.Timer
    Private objIni As Ini
    ''' <summary>
    ''' Mailbox handle that SP_connect fills through its ByRef argument; every later Spread call
    ''' (join, poll, receive, multicast, leave, disconnect) passes it back.
    ''' </summary>
    Public mbox As Integer
    Dim weldavikErrContext As String
    Dim messageWELDAVIKErrContext As String
    ''' <summary>
    ''' Set True at the start of Init, and cleared when the join fails, when polling hits an
    ''' unrecoverable error, and in DesInit; TimerProc and mySpreadSend check it before using mbox.
    ''' </summary>
    Public SpreadInit As Boolean
    Private m_lTimerID As Long
    Private isLocalhost As Boolean

    'Spread Const
    Private Const MY_ID As String = "RedChk"
    Private Const LOCAL_HOST As String = "localhost"
    Private Const MY_JOIN_GROUP = "RedChk"

    ''' <summary>
    ''' Joined with LOCAL_HOST as "4803@localhost" to form the daemon address passed to SP_connect.
    ''' </summary>
    Private Const DEFAULT_SPREAD_PORT = 4803

    'Spread Private const
    Private Const MAX_PRIVATE_NAME As Integer = 10
    Private Const MAX_MESSAGE_LENGTH As Integer = 140000
    Private Const MAX_GROUP_NAME As Integer = 32
    Private Const SP_MAJOR_VERSION As Byte = 3
    Private Const SP_MINOR_VERSION As Byte = 16
    Private Const SP_PATCH_VERSION As Byte = 0
    ''' <summary>
    ''' ValidateSpreadReturnValue treats this SP_connect result, and no other, as success.
    ''' </summary>
    Private Const ACCEPT_SESSION As Integer = 1
    Private Const MAX_AUTH_NAME = 30
    Private Const MAX_AUTH_METHODS = 3

    'Spread ErrorCode
    Private Const MyServiceType As Long = &H100000
    ''' <summary>
    ''' Negative result codes compared against the values returned by SP_connect, SP_join,
    ''' SP_multicast and SP_poll.
    ''' </summary>
    Private Const ILLEGAL_SPREAD As Integer = (-1)
    Private Const COULD_NOT_CONNECT As Integer = (-2)
    Private Const REJECT_QUOTA As Integer = (-3)
    Private Const REJECT_NO_NAME As Integer = (-4)
    Private Const REJECT_ILLEGAL_NAME As Integer = (-5)
    Private Const REJECT_NOT_UNIQUE As Integer = (-6)
    Private Const REJECT_VERSION As Integer = (-7)
    Private Const CONNECTION_CLOSED As Integer = (-8)
    Private Const REJECT_AUTH As Integer = (-9)
    Private Const ILLEGAL_SESSION As Integer = (-11)
    Private Const ILLEGAL_SERVICE As Integer = (-12)
    Private Const ILLEGAL_MESSAGE As Integer = (-13)
    Private Const ILLEGAL_GROUP As Integer = (-14)
    Private Const BUFFER_TOO_SHORT As Integer = (-15)
    Private Const GROUPS_TOO_SHORT As Integer = (-16)
    Private Const MESSAGE_TOO_LONG As Integer = (-17)

    Dim myComputerName As String
    Private App_id As String
    ''' <summary>
    ''' When True, JoinMailboxes returns False without trying to connect.
    ''' </summary>
    Private duringDesinit As Boolean


    ''' <summary>
    ''' Structure arrays start as Nothing, so Initialize must run before txt is used; it allocates
    ''' MAX_GROUP_NAME + 1 slots because VB array bounds are inclusive.
    ''' </summary>
    Public Structure sbuf
        <VBFixedArray(MAX_GROUP_NAME)> Public txt() As String
        Public Sub Initialize()
            ReDim txt(MAX_GROUP_NAME)
        End Sub
    End Structure

    ''' <summary>
    ''' Callers pass the first element of a byte array to the ByRef Byte parameters as the start of
    ''' the buffer the library writes into; String parameters of a Declare without a charset are
    ''' marshaled as ANSI.
    ''' </summary>
    Declare Function SP_connect Lib "libtspd.dll" (ByVal spread_name As String, ByVal private_name As String, ByVal Priority As Integer, ByVal group_membership As Integer, ByRef mbox As Integer, ByRef private_group As Byte) As Integer
    Declare Function SP_poll Lib "libtspd.dll" (ByVal mbox As Integer) As Integer
    Declare Function SP_receive Lib "libtspd.dll" (ByVal mbox As Integer, ByRef service_type As Integer, ByRef sender As Byte, ByVal max_groups As Integer, ByRef num_groups As Integer, ByRef Groups As Byte, ByRef mess_type As Short, ByRef endian_mismatch As Integer, ByVal max_mess_len As Integer, ByRef mess As Byte) As Integer
    Declare Function SP_multicast Lib "libtspd.dll" (ByVal mbox As Integer, ByVal service_type As Integer, ByVal Group As String, ByVal mess_type As Short, ByVal mess_len As Integer, ByVal mess As String) As Integer
    Declare Function SP_join Lib "libtspd.dll" (ByVal mbox As Integer, ByVal Group As String) As Integer
    Declare Function SP_disconnect Lib "libtspd.dll" (ByVal mbox As Integer) As Integer
    Declare Function SP_leave Lib "libtspd.dll" (ByVal mbox As Integer, ByVal Group As String) As Integer

    ''' <summary>
    ''' RecvBuf holds the partly rebuilt payload of each fragmented message, keyed by the id found
    ''' between the two "@@" markers; ColSubnet is read only by inSubnetCol.
    ''' </summary>
    Private RecvBuf As New Microsoft.VisualBasic.Collection
    Private ColSubnet As New Microsoft.VisualBasic.Collection
    Private spreadResult As Integer
    Public Declare Function GetComputerNameA Lib "Kernel32" (ByVal lpBuffer As String, ByRef nSize As Integer) As Integer
    Public Declare Sub OutputDebugString Lib "Kernel32" Alias "OutputDebugStringA" (ByVal lpBuffer As String)

    ''' <summary>
    ''' Builds the "&lt;assembly&gt;_Version_&lt;version&gt;_&lt;type&gt;_" prefix that every
    ''' handler uses for log context, then connects. Init catches and reports its own exceptions, so
    ''' this catch covers only the setup before that call, and an instance can exist with SpreadInit
    ''' False.
    ''' </summary>
    Public Sub New(ByVal objIni As Ini)
        Try
            messageWELDAVIKErrContext = My.Application.Info.AssemblyName & "_Version_" & My.Application.Info.Version.ToString & "_" & Me.ToString & "_"
            Me.objIni = objIni
            Init()
        Catch ex As Exception
            weldavikErrContext = messageWELDAVIKErrContext & System.Reflection.MethodInfo.GetCurrentMethod.Name
            WriteErrorToLog(Marshal.GetHRForException(ex).ToString & " Fatal Error: " & ex.Message & " - " & weldavikErrContext)
            WriteErrorToLog("Spread constructor failed!")
        End Try
    End Sub

    ''' <summary>
    ''' Reads one message into fixed buffers and returns its text. It returns "" when an exception
    ''' is caught and when AddToCollection is still waiting for more fragments. Buffers are one
    ''' element larger than their constants because VB array bounds are inclusive; Target_Group has
    ''' room for the two groups allowed by max_groups.
    ''' </summary>
    Public Function p_receive() As String
        Dim buf(MAX_MESSAGE_LENGTH) As Byte
        Dim Target_Group(2 * MAX_GROUP_NAME) As Byte
        Dim sender(MAX_GROUP_NAME) As Byte
        Dim mess_type As Integer
        Dim endian_mismatch As Long
        Dim num_groups As Long
        Dim strAppoggio As String
        p_receive = ""
        Try

            ' On success the result is the message length in bytes, and it stays in spreadResult
            ' for the Substring below and for AddToCollection. A negative result, or a decoded
            ' text shorter than two characters, makes a Substring call throw, so the catch logs
            ' the error and "" is returned.
            spreadResult = SP_receive(mbox, MyServiceType, sender(0), 2, num_groups, Target_Group(0), mess_type, endian_mismatch, MAX_MESSAGE_LENGTH, buf(0))
            strAppoggio = ""
            Byte2Str(buf, strAppoggio)

            ' Text starting with "@@" is one fragment of a larger message; anything else is a
            ' complete message.
            If strAppoggio.Substring(0, 2) = "@@" Then
                p_receive = AddToCollection(strAppoggio)
            Else
                ' The text is cut to spreadResult, the byte count SP_receive returned, so
                ' anything decoded past the message end is dropped.
                p_receive = strAppoggio.Substring(0, spreadResult)
            End If

        Catch ex As Exception
            weldavikErrContext = messageWELDAVIKErrContext & System.Reflection.MethodInfo.GetCurrentMethod.Name
            WriteErrorToLog(Marshal.GetHRForException(ex).ToString & " Fatal Error: " & ex.Message & " - " & weldavikErrContext)
        End Try
    End Function

    ''' <summary>
    ''' Returns True only after both the connect and the join are validated. A caught exception
    ''' leaves the Boolean result at its default of False.
    ''' </summary>
    Public Function JoinMailboxes() As Boolean
        Try
            If duringDesinit Then
                JoinMailboxes = False
                Exit Function
            End If

            Dim private_group(MAX_GROUP_NAME + 2) As Byte

            ' The name is rebuilt from the clock on each attempt, so the retry after Pause(5)
            ' presents a different name when it falls in a later second.
            spreadResult = SP_connect(DEFAULT_SPREAD_PORT & "@" & LOCAL_HOST, Format(Now(), "HH:mm:ss") & MY_ID, 0, 0, mbox, private_group(0))
            If spreadResult <> ACCEPT_SESSION Then
                Pause(5)
                spreadResult = SP_connect(DEFAULT_SPREAD_PORT & "@" & LOCAL_HOST, Format(Now(), "HH:mm:ss") & MY_ID, 0, 0, mbox, private_group(0))
            End If

            If Not ValidateSpreadReturnValue(spreadResult, "SP_connect") Then
                JoinMailboxes = False
                Exit Function
            End If


            ' SP_join counts as successful only when it returns 0 (see ValidateSpreadReturnValue);
            ' any negative result gets one retry after a pause.
            spreadResult = SP_join(mbox, MY_JOIN_GROUP)
            If spreadResult < 0 Then
                Pause(5)
                spreadResult = SP_join(mbox, MY_JOIN_GROUP)
            End If

            If Not ValidateSpreadReturnValue(spreadResult, "SP_join") Then
                JoinMailboxes = False
                Exit Function
            End If

            JoinMailboxes = True
        Catch ex As Exception
            weldavikErrContext = messageWELDAVIKErrContext & System.Reflection.MethodInfo.GetCurrentMethod.Name
            WriteErrorToLog(Marshal.GetHRForException(ex).ToString & " Fatal Error: " & ex.Message & " - " & weldavikErrContext)
        End Try
    End Function

    ''' <summary>
    ''' Clears SpreadInit before leaving the group, so a second call returns at once and TimerProc
    ''' and mySpreadSend stop using mbox. The results of leave and disconnect are not checked.
    ''' </summary>
    Public Sub DesInit()
        Try
            If SpreadInit = False Then Exit Sub
            SpreadInit = False

            spreadResult = SP_leave(mbox, MY_JOIN_GROUP)
            spreadResult = SP_disconnect(mbox)

        Catch ex As Exception
            weldavikErrContext = messageWELDAVIKErrContext & System.Reflection.MethodInfo.GetCurrentMethod.Name
            WriteErrorToLog(Marshal.GetHRForException(ex).ToString & " Fatal Error: " & ex.Message & " - " & weldavikErrContext)
        End Try
    End Sub
    ''' <summary>
    ''' Caches the machine name after the first successful lookup. The 255-space buffer is cut at
    ''' the first null character the API writes. If no null is found, InStr gives 0 and Left(-1)
    ''' throws, so the cache stays empty and the method returns Nothing.
    ''' </summary>
    Public Function GetComputerName() As String
        Dim buffer As String = Space(255)
        Try

            If myComputerName Is Nothing OrElse myComputerName = "" Then
                GetComputerNameA(buffer, 255)
                myComputerName = Left(buffer, InStr(buffer, vbNullChar) - 1)
            End If

        Catch ex As Exception
            weldavikErrContext = messageWELDAVIKErrContext & System.Reflection.MethodInfo.GetCurrentMethod.Name
            WriteErrorToLog(Marshal.GetHRForException(ex).ToString & " Fatal Error: " & ex.Message & " - " & weldavikErrContext)
        End Try
        GetComputerName = myComputerName
    End Function
    ''' <summary>
    ''' Returns True only when mySpreadSend validated the multicast and returned the sent text;
    ''' every failure path there returns Nothing.
    ''' </summary>
    Public Function Spread_Send(myCmd As String, myParam As String, Optional ByVal async As Boolean = False) As Boolean
        Dim res As String
        Try

            res = mySpreadSend("", "", "", myCmd, myParam, async)

            If res Is Nothing Then
                Spread_Send = False
            Else
                Spread_Send = True
            End If

        Catch ex As Exception
            MessageBox.Show("Fails in Spread_Send")
        End Try
    End Function
    ''' <summary>
    ''' Keeps frmMain.TimerSpread off while the daemon is started and the connection is made, and
    ''' turns it back on only after the join succeeds. A failed join leaves both the timer and
    ''' SpreadInit off. If an exception is caught, the method returns its default of False.
    ''' </summary>
    Public Function Init() As Boolean
        Try

            frmMain.TimerSpread.Enabled = False
            SpreadInit = True
            BootSpread()
            If Not JoinMailboxes() Then
                SpreadInit = False
                Init = False
                Exit Function
            End If

            frmMain.TimerSpread.Enabled = True

            Init = True
        Catch ex As Exception
            MessageBox.Show("Spread connection failed!")
        End Try
    End Function
    ''' <summary>
    ''' Left-pads with "0" until the text reaches Length characters; a Length of 0 means 2.
    ''' Zero("7") gives "07", Zero("5", 3) gives "005", and text already long enough is returned
    ''' unchanged. Once padding starts, nString holds a String, so later Len calls count characters.
    ''' </summary>
    Public Function Zero(ByVal s As Object, Optional ByVal Length As Integer = 0) As String
        Dim nString As Object
        Try
            If Length = 0 Then Length = 2
            nString = s
            While Len(nString) < Length
                nString = "0" & nString.ToString
            End While
            Zero = nString.ToString

        Catch ex As Exception
            weldavikErrContext = messageWELDAVIKErrContext & System.Reflection.MethodInfo.GetCurrentMethod.Name
            WriteErrorToLog(Marshal.GetHRForException(ex).ToString & " Fatal Error: " & ex.Message & " - " & weldavikErrContext)
            Zero = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds a new list on each call while SpreadInit is True. SP_poll returns a positive value
    ''' while data is waiting, so the loop keeps calling p_receive until the poll falls to 0. An
    ''' empty result from p_receive ends the call with False, even when earlier messages from this
    ''' call are already in the list.
    ''' </summary>
    Public Function TimerProc(ByRef outReceivedMsgsList As ArrayList) As Boolean
        'TRUE SE IN QUEUE C'E` ALMENO 1 MESSAGGIO
        Dim returnMsg As String = ""
        Dim listRet As Boolean = False
        Try
            If SpreadInit Then
                outReceivedMsgsList = New ArrayList
                spreadResult = SP_poll(mbox)

                If spreadResult > 0 Then
                    Do
                        returnMsg = p_receive()
                        If returnMsg = "" Then
                            'no message
                            Return (False)
                        Else
                            outReceivedMsgsList.Add(returnMsg)
                            listRet = True

                            spreadResult = SP_poll(mbox)
                        End If
                    Loop While spreadResult > 0
                ElseIf spreadResult = CONNECTION_CLOSED Or spreadResult = ILLEGAL_SESSION Then
                    Dim dbgMessage As String = Now & " RedundancyChecker:SP_poll return " & spreadResult & System.Environment.NewLine
                    OutputDebugString(dbgMessage)
                    If Not JoinMailboxes() Then
                        SpreadInit = False
                        Return (False)
                    End If
                ElseIf spreadResult <> 0 Then
                    Dim dbgMessage As String = Now & " RedundancyChecker:SP_poll return " & spreadResult & System.Environment.NewLine
                    OutputDebugString(dbgMessage)
                    Pause(1)
                    SpreadInit = False
                    Return False
                Else
                    'no message!
                    Return (listRet)
                End If
            Else
                Return (False)
            End If

            Return (listRet)
        Catch ex As Exception
            weldavikErrContext = messageWELDAVIKErrContext & System.Reflection.MethodInfo.GetCurrentMethod.Name
            WriteErrorToLog(Marshal.GetHRForException(ex).ToString & "Fatal Error:" & ex.Message & weldavikErrContext)
            Return (False)
        End Try
    End Function

    ''' <summary>
    ''' Parses msg as XML and compares the text of the first cmd element under any perform element
    ''' with a fixed phrase; a match also sets frmMain.ReceiveAnswer. Malformed XML, or a missing
    ''' node (which makes InnerText throw), ends up in the catch, and the result stays False.
    ''' </summary>
    Public Function CheckAnswer(ByVal msg As String) As Boolean
        Dim doc As XmlDocument
        Dim outerNode As XmlNode
        Try
            doc = New XmlDocument()
            doc.LoadXml(msg)
            outerNode = doc.SelectSingleNode("//perform/cmd")
            If outerNode.InnerText = "it's a cool app" Then
                frmMain.ReceiveAnswer = True
                CheckAnswer = True
            Else
                CheckAnswer = False
            End If
        Catch ex As Exception
            weldavikErrContext = messageWELDAVIKErrContext & System.Reflection.MethodInfo.GetCurrentMethod.Name
            WriteErrorToLog(Marshal.GetHRForException(ex).ToString & " Fatal Error: " & ex.Message & " - " & weldavikErrContext)
        End Try
    End Function

#Region "Private Functions"
    ''' <summary>
    ''' Starts the daemon only when both spread.exe and NoConsole.exe are in the current directory
    ''' and no "spread" process is running; it is launched through noconsole. Shell is called with
    ''' Wait False, so it returns at once, and Pause(2) runs every time to give the daemon time
    ''' before JoinMailboxes connects.
    ''' </summary>
    Private Sub BootSpread()
        Dim myFileSpread As String
        Dim myFileConsole As String
        Try
            myFileSpread = Environment.CurrentDirectory & "\spread.exe"
            myFileConsole = Environment.CurrentDirectory & "\NoConsole.exe"

            If IsFileExists(myFileSpread) AndAlso IsFileExists(myFileConsole) Then
                If Not IsProcessAlreadyLoaded("spread") Then
                    Shell(Environment.CurrentDirectory & "\noconsole spread.exe", AppWinStyle.MinimizedNoFocus, False)
                End If
            End If
            Pause(2)
        Catch ex As Exception
            weldavikErrContext = messageWELDAVIKErrContext & System.Reflection.MethodInfo.GetCurrentMethod.Name
            WriteErrorToLog(Marshal.GetHRForException(ex).ToString & " Fatal Error: " & ex.Message & " - " & weldavikErrContext)
        End Try
    End Sub
    ''' <summary>
    ''' Sends one command to the group named by objIni.ServerName and returns the exact text sent,
    ''' or Nothing when Spread is not initialised, the group name is empty, the multicast fails or
    ''' an exception is caught.
    ''' </summary>
    Private Function mySpreadSend(ByVal myIP As String, ByVal myport As String, ByVal myType As String, ByVal myCmd As String, ByVal myParam As String, Optional ByVal async As Boolean = False, Optional ByVal PauseBetweenSends As Integer = 0) As String
        Dim Group As String
        Dim mess As String
        Dim r As Long
        Dim nSend As Long

        Try
            weldavikErrContext = messageWELDAVIKErrContext & System.Reflection.MethodInfo.GetCurrentMethod.Name

            Group = objIni.ServerName
            If Not SpreadInit OrElse Group = "" Then
                WriteErrorToLog("0 - Spread not initialized or the group destination is empty!" & weldavikErrContext)
                Return Nothing
            End If

            ' The param element is never left empty: with myCmd "X" and myParam "", the message
            ' becomes "<perform><cmd>X</cmd><param>Ah</param></perform>".
            If myParam = "" Then myParam = "Ah"
            mess = "<perform><cmd>" & myCmd & "</cmd><param>" & myParam & "</param></perform>"

            ' The length passed to SP_multicast is the byte count from getLen, not the number of
            ' characters.
            nSend = getLen(mess)
            r = SP_multicast(mbox, 32, Group, 0, nSend, mess)
            If Not ValidateSpreadReturnValue(r, "SP_multicast") Then Return Nothing

            Return mess
        Catch ex As Exception
            WriteErrorToLog(Marshal.GetHRForException(ex).ToString & " Fatal Error: " & ex.Message & " - " & weldavikErrContext)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Interprets a Spread result according to which call produced it, logging a message for each
    ''' failure. Success is any positive value for SP_multicast (0 is logged as a zero-length send),
    ''' exactly ACCEPT_SESSION for SP_connect, and exactly 0 for SP_join. A function name not listed
    ''' here leaves the result at its default of False.
    ''' </summary>
    Private Function ValidateSpreadReturnValue(ByVal r As Integer, ByVal SpreadFunction As String) As Boolean
        Dim ReturnMessage As String
        Try
            weldavikErrContext = messageWELDAVIKErrContext & System.Reflection.MethodInfo.GetCurrentMethod.Name

            Select Case SpreadFunction
                Case "SP_multicast"
                    ReturnMessage = "SP_multicast Error:"
                    Select Case r
                        Case 0
                            WriteErrorToLog("0" & ReturnMessage & " sending message of zero length!" & weldavikErrContext)
                            ValidateSpreadReturnValue = False
                        Case Is > 0
                            ValidateSpreadReturnValue = True
                        Case Is < 0
                            Select Case r
                                Case ILLEGAL_SESSION
                                    WriteErrorToLog("0" & ReturnMessage & " The mbox given to multicast on was illegal!" & weldavikErrContext)
                                    ValidateSpreadReturnValue = False
                                Case ILLEGAL_MESSAGE
                                    WriteErrorToLog("0" & ReturnMessage & " The message had an illegal structure!" & weldavikErrContext)
                                    ValidateSpreadReturnValue = False
                                Case CONNECTION_CLOSED
                                    WriteErrorToLog("0" & ReturnMessage & " A message error occurred and the send could not be completed!" & weldavikErrContext)
                                    ValidateSpreadReturnValue = False
                                Case Else
                                    WriteErrorToLog("0" & ReturnMessage & " Unrecognized returned value!" & weldavikErrContext)
                                    ValidateSpreadReturnValue = False
                            End Select
                    End Select
                Case "SP_connect"
                    ReturnMessage = "SP_connect Error:"
                    Select Case r
                        Case ACCEPT_SESSION
                            ValidateSpreadReturnValue = True
                        Case ILLEGAL_SPREAD
                            WriteErrorToLog("0" & ReturnMessage & "The spread_name given to connect to was illegal!" & weldavikErrContext)
                            ValidateSpreadReturnValue = False
                        Case COULD_NOT_CONNECT
                            WriteErrorToLog("0" & ReturnMessage & " Lower level socket calls failed to allow a connection to the specified spread daemon right now!" & weldavikErrContext)
                            ValidateSpreadReturnValue = False
                        Case CONNECTION_CLOSED
                            WriteErrorToLog("0" & ReturnMessage & " During communication to establish the connection errors occurred and the setup could not be completed!" & weldavikErrContext)
                            ValidateSpreadReturnValue = False
                        Case REJECT_VERSION
                            WriteErrorToLog("0" & ReturnMessage & " The daemon or library has a version mismatchl!" & weldavikErrContext)
                            ValidateSpreadReturnValue = False
                        Case REJECT_NO_NAME
                            WriteErrorToLog("0" & ReturnMessage & " The daemon or library has a version mismatch!" & weldavikErrContext)
                            ValidateSpreadReturnValue = False
                        Case REJECT_ILLEGAL_NAME
                            WriteErrorToLog("0" & ReturnMessage & " Name provided violated some requirement (length or used an illegal character)!" & weldavikErrContext)
                            ValidateSpreadReturnValue = False
                        Case REJECT_NOT_UNIQUE
                            WriteErrorToLog("0" & ReturnMessage & " Name provided is not unique on this daemon!" & weldavikErrContext)
                            ValidateSpreadReturnValue = False
                        Case Else
                            WriteErrorToLog("0" & ReturnMessage & " Unrecognized returned value!" & weldavikErrContext)
                            ValidateSpreadReturnValue = False
                    End Select
                Case "SP_join"
                    ReturnMessage = "SP_join Error:"
                    Select Case r
                        Case 0
                            ValidateSpreadReturnValue = True
                        Case ILLEGAL_GROUP
                            WriteErrorToLog("0" & ReturnMessage & "The group given to join was illegal!" & weldavikErrContext)
                            ValidateSpreadReturnValue = False
                        Case ILLEGAL_SESSION
                            WriteErrorToLog("0" & ReturnMessage & " The session specified by mbox is illegal!Usually because it is not active" & weldavikErrContext)
                            ValidateSpreadReturnValue = False
                        Case CONNECTION_CLOSED
                            WriteErrorToLog("0" & ReturnMessage & " During communication errors occurred and the join could not be initiated!" & weldavikErrContext)
                            ValidateSpreadReturnValue = False
                        Case Else
                            WriteErrorToLog("0" & ReturnMessage & " Unrecognized returned value!" & weldavikErrContext)
                            ValidateSpreadReturnValue = False
                    End Select
            End Select
        Catch ex As Exception
            WriteErrorToLog(Marshal.GetHRForException(ex).ToString & " Fatal Error: " & ex.Message & " - " & weldavikErrContext)
            ValidateSpreadReturnValue = False
        End Try
    End Function
    ''' <summary>
    ''' Scans the 1-based ColSubnet collection for an item equal to Subnet, skipping items that are
    ''' not strings. It returns False when there is no match or when an exception is caught.
    ''' </summary>
    Private Function inSubnetCol(ByVal Subnet As String) As Boolean
        Dim i As Integer
        Try
            For i = 1 To ColSubnet.Count
                If TypeOf ColSubnet.Item(i) Is String Then
                    If ColSubnet.Item(i).ToString = Subnet Then inSubnetCol = True : Exit For
                End If
            Next
        Catch ex As Exception
            weldavikErrContext = messageWELDAVIKErrContext & System.Reflection.MethodInfo.GetCurrentMethod.Name
            WriteErrorToLog(Marshal.GetHRForException(ex).ToString & "Fatal Error:" & ex.Message & weldavikErrContext)
        End Try
    End Function


    ''' <summary>
    ''' Builds the string one Chr per byte up to the first zero byte, with Chr mapping each byte
    ''' through the ANSI code page. If that text contains "Refresh_aaXML" and the zero came before
    ''' the last index, the whole buffer, including the bytes after the zero, is decoded again with
    ''' Encoding.Default and replaces it.
    ''' </summary>
    Private Sub Byte2Str(ByVal arrByte As Byte(), ByRef convertedString As String)
        Dim i As Integer
        Dim i2 As Integer
        Try
            weldavikErrContext = messageWELDAVIKErrContext & System.Reflection.MethodInfo.GetCurrentMethod.Name

            convertedString = ""
            For i = 0 To arrByte.Length
                If arrByte(i) = 0 Then
                    i2 = i
                    Exit For
                End If
                convertedString = convertedString & Chr(arrByte(i))
            Next
            If convertedString.Contains("Refresh_aaXML") AndAlso i2 < arrByte.Length - 1 Then
                convertedString = System.Text.Encoding.Default.GetString(arrByte)
            End If

        Catch ex As Exception
            WriteErrorToLog(Marshal.GetHRForException(ex).ToString & " Fatal Error: " & ex.Message & " - " & weldavikErrContext)
        End Try
    End Sub

    Private Function AddToCollection(ByVal mess As String) As String
        Dim part1 As String = ""
        Dim part2 As String = ""
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim totmsgs As Integer
        Dim start As Integer

        start = InStr(3, mess, "@@")
        i = InStr(start + 2, mess, "$$")
        If i > 0 Then

            j = InStr(start + 2, mess, "/")
            ' The strings taken by Mid are converted implicitly to Integer when assigned to
            ' totmsgs and k.
            totmsgs = Mid(mess, j + 1, i - j - 1)
            k = Mid(mess, start + 2, j - (start + 2))

            part1 = Mid(mess, 3, start - 3)
            On Error GoTo err0
            ' Looking up a key that is missing throws, and the handler turns that into an empty
            ' starting payload for a message's first fragment.
            part2 = RecvBuf(part1).ToString
            GoTo noErr0
err0:
            part2 = ""
noErr0:
            ' The payload length comes from the class field spreadResult, the byte count of the
            ' last SP_receive, so this must run straight after p_receive. With i = 10 and
            ' spreadResult = 14 it copies spreadResult - (i + 1) = 3 characters starting at
            ' i + 2 = 12.
            part2 = part2 & Mid(mess, (i + 2), spreadResult - (i + 1))
        End If
        ' The last fragment returns the joined text and removes the entry. A Collection item
        ' cannot be replaced in place, so any fragment after the first removes the old entry and
        ' adds the longer text back under the same key.
        If k = totmsgs Then
            AddToCollection = part2
            RecvBuf.Remove(part1)
        Else
            If k > 1 Then
                RecvBuf.Remove(part1)
            End If
            RecvBuf.Add(part2, part1, , )
            AddToCollection = ""
        End If
    End Function
    ''' <summary>
    ''' Counts the bytes the message will take: 1 for each character whose Asc value is in 0..255,
    ''' and 2 for any other. For plain ASCII text such as "&lt;perform&gt;" this equals Len, which
    ''' is 9. A caught exception returns the default of 0.
    ''' </summary>
    Private Function getLen(ByVal strMsg As String) As Long
        Try
            Dim Quanti As Long
            Quanti = 0
            Dim i As Integer
            Dim byteCode As Long

            For i = 1 To Len(strMsg)
                byteCode = Asc(Mid(strMsg, i, 1))
                If (byteCode < 0) Or (byteCode > 255) Then
                    Quanti = Quanti + 2
                Else
                    Quanti = Quanti + 1
                End If
            Next i
            getLen = Quanti
        Catch ex As Exception
            weldavikErrContext = messageWELDAVIKErrContext & System.Reflection.MethodInfo.GetCurrentMethod.Name
            WriteErrorToLog(Marshal.GetHRForException(ex).ToString & " Fatal Error: " & ex.Message & " - " & weldavikErrContext)
        End Try
    End Function
#End Region

End Class
