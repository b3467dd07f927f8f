''' <summary>
''' Settings of RedundancyChecker.ini: one "Key=Value" per line (section headers and lines starting
''' with ";" are skipped). A missing file or key leaves the member empty or 0.
''' </summary>
Public Class Ini
    Public ReadOnly ServerName As String = ""
    Public ReadOnly ServerIP As String = ""
    Public ReadOnly ThirdPartyIP As String = ""
    Public ReadOnly PathExe As String = ""
    Public ReadOnly ApplicationName As String = ""
    ' Interval: the form timer's interval and the pause between checks, in milliseconds.
    Public ReadOnly Interval As Integer
    Public ReadOnly NumRetry As Integer
    ' TimeOut and PingTimeOut are in milliseconds.
    Public ReadOnly TimeOut As Integer
    Public ReadOnly PingTimeOut As Integer

    Sub New(ByVal FileName As String)
        Dim Values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Try
            If IO.File.Exists(FileName) Then
                For Each aLine As String In IO.File.ReadAllLines(FileName)
                    Dim i As Integer = aLine.IndexOf("="c)
                    If i > 0 AndAlso Not aLine.TrimStart.StartsWith(";") Then
                        Values(aLine.Substring(0, i).Trim) = aLine.Substring(i + 1).Trim
                    End If
                Next
            End If
        Catch ex As Exception
            WELDAVIKUtils.WriteErrorToLog("Cannot read " & FileName & ": " & ex.Message)
        End Try
        If Values.ContainsKey("ServerName") Then ServerName = Values("ServerName")
        If Values.ContainsKey("ServerIP") Then ServerIP = Values("ServerIP")
        If Values.ContainsKey("ThirdPartyIP") Then ThirdPartyIP = Values("ThirdPartyIP")
        If Values.ContainsKey("PathExe") Then PathExe = Values("PathExe")
        If Values.ContainsKey("ApplicationName") Then ApplicationName = Values("ApplicationName")
        If Values.ContainsKey("Interval") Then Interval = CInt(Val(Values("Interval")))
        If Values.ContainsKey("NumRetry") Then NumRetry = CInt(Val(Values("NumRetry")))
        If Values.ContainsKey("TimeOut") Then TimeOut = CInt(Val(Values("TimeOut")))
        If Values.ContainsKey("PingTimeOut") Then PingTimeOut = CInt(Val(Values("PingTimeOut")))
    End Sub
End Class
