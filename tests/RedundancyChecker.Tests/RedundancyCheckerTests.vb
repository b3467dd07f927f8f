''' <summary>
''' Each test runs the program end to end through Runner's Run, which makes a fresh temp folder with
''' the base ini plus the test's own lines, runs the script under xvfb-run and fills Dir by
''' reference with that folder. Assertions then read the returned output, and the day's logs through
''' Logs and Places. Scripts call the prelude helpers rc, daemon, server and waitlog, and the
''' program's clock runs ten times fast, so Interval and the timeouts pass in a tenth of the real
''' time.
''' </summary>
Public Class RedundancyCheckerTests
    ' Stop button of frmMain, in client coordinates.
    Const ClickStop As String = "xdotool mousemove --window $w 65 61 click 1" & vbLf
    ''' <summary>
    ''' The --sync flag waits until the window exists and leaves its id in w, so ClickStop works
    ''' only after FindWindow has run.
    ''' </summary>
    Const FindWindow As String = "w=$(xdotool search --sync --name 'Redundancy Checker Dot Net Version')" & vbLf

    <Fact>
    Public Sub WindowOpensWithVersionAndLogsStart()
        Dim Dir As String = Nothing
        ' Started from another folder, it still reads its ini and writes its log in its own folder.
        Dim Out As String = Run("", "mkdir w; cd w; rc; cd .." & vbLf & FindWindow & "xdotool getwindowname $w" & vbLf & "waitlog 'Starting RedundancyChecker'", Dir)
        Assert.Contains("Redundancy Checker Dot Net Version 1.0.0", Out)
        ' The file name is built the same way WELDAVIKLogFile builds it, from the folder Run
        ' filled in.
        Assert.Contains("Starting RedundancyChecker", File.ReadAllText(Path.Combine(Dir, "RedundancyChecker" & Format(Now, "ddMMyyyy") & ".log")))
    End Sub

    <Fact>
    Public Sub StopLogsClosingAndExitsWithZero()
        Dim Dir As String = Nothing
        ' rc starts mono with &, so $! is the program's own pid, and wait returns its exit status.
        Dim Out As String = Run("", "rc; p=$!" & vbLf & FindWindow & "waitlog 'Starting RedundancyChecker'" & vbLf & ClickStop & "wait $p; echo rc=$?", Dir)
        Assert.Contains("rc=0", Out)
        Assert.Contains("Closing RedundancyChecker", Logs(Dir))
    End Sub

    <Fact>
    Public Sub FirstWriteOfANewDayRollsTheLogOver()
        Dim Dir As String = Nothing
        ' With T set to 23:58:30 and the clock ten times fast, midnight comes after 90 fake
        ' seconds, about 9 real ones, so the day's first write goes to the next file.
        Run("", "T='@2026-01-01 23:58:30' rc" & vbLf & "waitlog 'starting log of the day'", Dir)
        Dim OldDay As String = File.ReadAllText(Path.Combine(Dir, "RedundancyChecker01012026.log"))
        Assert.Contains("Starting RedundancyChecker", OldDay)
        Assert.Contains("closing log of the day", OldDay)
        Assert.Contains("starting log of the day", File.ReadAllText(Path.Combine(Dir, "RedundancyChecker02012026.log")))
    End Sub

    <Fact>
    Public Sub WithoutDaemonEachCheckFailsAndIsCounted()
        Dim Dir As String = Nothing
        ' No daemon is started, so every check fails and the count grows.
        Run("", "rc" & vbLf & "waitlog '2 time(s)'", Dir)
        Dim Log As String = Logs(Dir)
        ' IndexOf returns -1 when the first message is missing, which fails the range, so this
        ' proves "1 time(s)" exists and comes before "2 time(s)".
        Assert.InRange(Log.IndexOf("Fail to communicate with Amadeus5 1 time(s)"), 0, Log.IndexOf("Fail to communicate with Amadeus5 2 time(s)"))
    End Sub

    <Fact>
    Public Sub EachRoundAsksTheServerAndGetsItsAnswer()
        Dim Dir As String = Nothing
        Run("", "daemon; server; rc" & vbLf & "waitlog 'Answer Received' 2", Dir)
        Dim Log As String = Logs(Dir)
        Assert.Matches("Asking server \n.*Answer Received \n.*Asking server \n.*Answer Received", Log)
        ' The next round starts Interval (1000 ms) after the answer.
        Dim Gap As Match = Regex.Match(Log, "(\S+) Answer Received \n\S+ (\S+) Asking server")
        ' Group 1 is the time on the answer line and group 2 the time on the next asking line, so
        ' their difference is the pause.
        Assert.InRange((TimeSpan.Parse(Gap.Groups(2).Value) - TimeSpan.Parse(Gap.Groups(1).Value)).TotalSeconds, 1, 2)
        Assert.DoesNotContain("Fail to communicate", Log)
    End Sub

    <Fact>
    Public Sub MissedAnswerBeepsTwiceAndIsCountedUntilAnAnswerComes()
        Dim Dir As String = Nothing
        ' Before the second USR1, the script waits for one answer more than it has counted so far
        ' (n+1), so a fresh answer lands between the two misses.
        Dim Out As String = Run("Interval=3000" & vbLf, "daemon; server; rc" & vbLf & "waitlog 'Answer Received'" & vbLf &
            "kill -USR1 $s; waitlog '1 time(s)'; kill -USR2 $s" & vbLf &
            "n=$(cat *.log | grep -c 'Answer Received'); waitlog 'Answer Received' $((n+1))" & vbLf &
            "kill -USR1 $s; waitlog '1 time(s)' 2", Dir)
        Dim Log As String = Logs(Dir)
        Dim Fails As List(Of Integer) = Places(Log, "Fail to communicate with Amadeus5 1 time(s)")
        Assert.Equal(2, Fails.Count)
        ' The count never reaches 2, so the answer in between starts the count over.
        Assert.DoesNotContain("2 time(s)", Log)
        Assert.InRange(Log.IndexOf("Answer Received", Fails(0)), Fails(0), Fails(1))
        ' Beep writes one BEL character each time, and two misses with two beeps each give 4.
        Assert.Equal(4, Out.Count(Function(c) c = ChrW(7)))
    End Sub

    <Fact>
    Public Sub FailoverEndsTheServerStartsTheBackupAndExits()
        Dim Dir As String = Nothing
        Dim Out As String = Run("NumRetry=1" & vbLf & "ThirdPartyIP=127.0.0.2" & vbLf & "PathExe=$OUT/spreadserver" & vbLf,
            "daemon; server -silent; rc; p=$!" & vbLf & "wait $p; echo rc=$?; wait $s; echo server=$?" & vbLf &
            "sleep 0.5; echo backup=$(pgrep -x rcsrv); Taskkill /F /IM rcsrv >/dev/null", Dir)
        Dim Log As String = Logs(Dir)
        Assert.Contains("rc=0", Out)
        ' 137 is 128 plus 9, the shell's status for a process ended by SIGKILL.
        Assert.Contains("server=137", Out)
        ' rcsrv is the ApplicationName from the base ini, and Taskkill is found through
        ' stubs/taskkill on PATH.
        Assert.Matches("backup=\d+", Out)
        Assert.Contains("<cmd>OpenScreen</cmd><param>QuitApp</param>", File.ReadAllText(Path.Combine(Dir, "server.txt")))
        Assert.Matches("Ping ServerIP 127.0.0.1 => True\s*\n.*Close current server \n(.*\n)*.*Starting Secondary Server .*/spreadserver\s*\n.*Closing RedundancyChecker", Log)
    End Sub

    <Fact>
    Public Sub BothPingsFailingStartsMonitoringAgain()
        Dim Dir As String = Nothing
        ' Only 127.0.0.1 stays routed, so both pinged addresses are unreachable.
        Run("NumRetry=1" & vbLf & "ServerIP=127.0.0.2" & vbLf & "ThirdPartyIP=127.0.0.3" & vbLf,
            "ip link set lo up; ip route del local 127.0.0.0/8 dev lo table local" & vbLf &
            "rc" & vbLf & "waitlog 'Do nothing as 3rd party ping fail'; waitlog '1 time(s)' 2", Dir, OwnNetwork:=True)
        Dim Log As String = Logs(Dir)
        Assert.DoesNotContain("Close current server", Log)
        ' After both pings fail, the log shows a new start and a count that begins again at 1.
        Assert.Matches("1 time\(s\)\s*\n(.*\n)*.*Do nothing as 3rd party ping fail and server ping fail also \n.*Starting RedundancyChecker \n(.*\n)*.*Fail to communicate with Amadeus5 1 time\(s\)", Log)
    End Sub

    <Fact>
    Public Sub BootSpreadStartsTheDaemonFromTheProgramFolder()
        Dim Dir As String = Nothing
        ' No daemon is started here; spread.exe and noconsole are copied into the run folder, and
        ' readlink shows which spread binary is running.
        Dim Out As String = Run("", "cp ""$OUT/spread.exe"" ""$STUBS/spread/noconsole"" .; cp noconsole NoConsole.exe" & vbLf &
            "server; rc" & vbLf & "waitlog 'Answer Received'" & vbLf &
            "for q in $(pgrep spread); do echo daemon=$(readlink /proc/$q/exe); done; Taskkill /F /IM spread >/dev/null", Dir)
        Assert.Contains("daemon=" & Path.Combine(Dir, "spread.exe"), Out)
    End Sub

    <Fact>
    Public Sub PollTimerReconnectsWhenTheDaemonRestarts()
        Dim Dir As String = Nothing
        ' The daemon is killed and started again while the program runs, and the script then waits
        ' for one more answer than it has counted.
        Dim Out As String = Run("", "daemon; d=$!; server; rc; p=$!" & vbLf & FindWindow & "waitlog 'Answer Received'" & vbLf &
            "kill $d; wait $d; daemon" & vbLf & "n=$(cat *.log | grep -c 'Answer Received'); waitlog 'Answer Received' $((n+1))" & vbLf &
            ClickStop & "wait $p", Dir)
        Assert.Contains("SP_poll return -8", Out)
        Assert.DoesNotContain("SP_multicast Error", Logs(Dir))
    End Sub
End Class
