Public Class RedundancyCheckerTests
    ' Stop button of frmMain, in client coordinates.
    Const ClickStop As String = "xdotool mousemove --window $w 65 61 click 1" & vbLf
    Const FindWindow As String = "w=$(xdotool search --sync --name 'Redundancy Checker Dot Net Version')" & vbLf

    <Fact>
    Public Sub WindowOpensWithVersionAndLogsStart()
        Dim Dir As String = Nothing
        Dim Out As String = Run("", "rc" & vbLf & FindWindow & "xdotool getwindowname $w" & vbLf & "waitlog 'Starting RedundancyChecker'", Dir)
        Assert.Contains("Redundancy Checker Dot Net Version 1.0.0", Out)
        Assert.Contains("Starting RedundancyChecker", File.ReadAllText(Path.Combine(Dir, "RedundancyChecker" & Format(Now, "ddMMyyyy") & ".log")))
    End Sub

    <Fact>
    Public Sub StopLogsClosingAndExitsWithZero()
        Dim Dir As String = Nothing
        Dim Out As String = Run("", "rc; p=$!" & vbLf & FindWindow & "waitlog 'Starting RedundancyChecker'" & vbLf & ClickStop & "wait $p; echo rc=$?", Dir)
        Assert.Contains("rc=0", Out)
        Assert.Contains("Closing RedundancyChecker", Logs(Dir))
    End Sub

    <Fact>
    Public Sub FirstWriteOfANewDayRollsTheLogOver()
        Dim Dir As String = Nothing
        Run("", "T='@2026-01-01 23:59:00' rc" & vbLf & "waitlog 'starting log of the day'", Dir)
        Dim OldDay As String = File.ReadAllText(Path.Combine(Dir, "RedundancyChecker01012026.log"))
        Assert.Contains("Starting RedundancyChecker", OldDay)
        Assert.Contains("closing log of the day", OldDay)
        Assert.Contains("starting log of the day", File.ReadAllText(Path.Combine(Dir, "RedundancyChecker02012026.log")))
    End Sub

    <Fact>
    Public Sub WithoutDaemonEachCheckFailsAndIsCounted()
        Dim Dir As String = Nothing
        Run("", "rc" & vbLf & "waitlog '2 time(s)'", Dir)
        Dim Log As String = Logs(Dir)
        Assert.InRange(Log.IndexOf("Fail to communicate with Amadeus5 1 time(s)"), 0, Log.IndexOf("Fail to communicate with Amadeus5 2 time(s)"))
    End Sub
End Class
