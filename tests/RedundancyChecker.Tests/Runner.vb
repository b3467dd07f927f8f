Imports System.Diagnostics
Imports System.Reflection

''' <summary>
''' Runs RedundancyChecker.exe as its own process: a new temp folder with a copy of the program and
''' its ini, a bash script under xvfb-run in that folder, the day's logs read back afterwards.
''' </summary>
Module Runner
    ReadOnly Root As String = Meta("Root")
    ReadOnly Exe As String = Meta("Exe")
    ReadOnly Out As String = Path.GetDirectoryName(Exe)

    ' Settings every run starts from; a test's own lines come after and win.
    Const BaseIni As String = "[RedundancyChecker]" & vbLf & "ServerName=Amadeus5" & vbLf & "ServerIP=127.0.0.1" & vbLf &
        "ThirdPartyIP=127.0.0.1" & vbLf & "ApplicationName=rcsrv" & vbLf & "Interval=1000" & vbLf & "NumRetry=99" & vbLf &
        "TimeOut=3000" & vbLf & "PingTimeOut=500" & vbLf

    ' In a script: "rc" starts the copy in the background, its clock ten times fast (libfaketime;
    ' T sets a start time); "daemon" starts the Spread daemon, "server [-silent]" the monitored
    ' server (pid in s, output in server.txt); "waitlog TEXT [N]" waits up to 30 s for N lines
    ' holding TEXT in the logs.
    Const Prelude As String = "trap 'kill $(jobs -p) 2>/dev/null' EXIT" & vbLf &
        "cp ""$OUT""/RedundancyChecker.exe* ""$OUT""/*.dll ""$OUT""/*.so ." & vbLf &
        "rc() { LD_PRELOAD=$(echo /usr/lib/*/faketime/libfaketime.so.1) FAKETIME=""${T:-+0} x10"" mono ""$EXE"" & }" & vbLf &
        "daemon() { ""$OUT/spread.exe"" >/dev/null & sleep 0.3; }" & vbLf &
        "server() { ""$OUT/spreadserver"" ""$@"" >>server.txt 2>&1 & s=$!; }" & vbLf &
        "waitlog() { for i in $(seq 600); do [ $(cat *.log 2>/dev/null | grep -cF -- ""$1"") -ge ${2:-1} ] && return 0; sleep 0.05; done; echo ""no $1""; return 1; }" & vbLf

    Function Meta(ByVal Name As String) As String
        For Each a As AssemblyMetadataAttribute In GetType(Runner).Assembly.GetCustomAttributes(GetType(AssemblyMetadataAttribute), False)
            If a.Key = Name Then Return a.Value
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Runs Script; returns its output, with the folder in Dir ($OUT in Ini is the exe's folder).
    ''' With OwnNetwork, in a network namespace of its own (the script brings its loopback up).
    ''' </summary>
    Function Run(ByVal Ini As String, ByVal Script As String, Optional ByRef Dir As String = Nothing, Optional ByVal OwnNetwork As Boolean = False) As String
        Dir = Path.Combine(Path.GetTempPath(), "rctest" & Guid.NewGuid.ToString("N").Substring(0, 8))
        Directory.CreateDirectory(Dir)
        File.WriteAllText(Path.Combine(Dir, "RedundancyChecker.ini"), BaseIni & Ini.Replace("$OUT", Out))
        File.WriteAllText(Path.Combine(Dir, "run.sh"), Prelude & Script)
        Dim psi As New ProcessStartInfo(If(OwnNetwork, "unshare", "timeout"), If(OwnNetwork, "-n timeout ", "") & "-k 5 120 xvfb-run -a -n " & New Random().Next(100, 900) & " -s ""-screen 0 800x600x24"" bash run.sh")
        psi.WorkingDirectory = Dir
        psi.UseShellExecute = False
        psi.RedirectStandardOutput = True
        psi.RedirectStandardError = True
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        psi.EnvironmentVariables("EXE") = Path.Combine(Dir, Path.GetFileName(Exe))
        psi.EnvironmentVariables("OUT") = Out
        psi.EnvironmentVariables("STUBS") = Path.Combine(Root, "stubs")
        psi.EnvironmentVariables("PATH") = Path.Combine(Root, "stubs/taskkill") & ":" & Environment.GetEnvironmentVariable("PATH")
        Using p As Process = Process.Start(psi)
            Dim Err = p.StandardError.ReadToEndAsync()
            Dim Output As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            File.WriteAllText(Path.Combine(Dir, "out.txt"), Output & Err.Result)
            Return Output & Err.Result
        End Using
    End Function

    ''' <summary>All logs of a run, oldest day's file first.</summary>
    Function Logs(ByVal Dir As String) As String
        Dim Files As String() = Directory.GetFiles(Dir, "RedundancyChecker*.log")
        Array.Sort(Files)
        Return String.Join("", Files.Select(Function(f) File.ReadAllText(f)))
    End Function

    ''' <summary>Where Text occurs in Log, in order.</summary>
    Function Places(ByVal Log As String, ByVal Text As String) As List(Of Integer)
        Places = New List(Of Integer)
        Dim i As Integer = Log.IndexOf(Text)
        While i >= 0
            Places.Add(i)
            i = Log.IndexOf(Text, i + 1)
        End While
    End Function
End Module
