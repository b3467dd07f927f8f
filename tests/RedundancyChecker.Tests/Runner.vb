Imports System.Diagnostics
Imports System.Reflection

''' <summary>
''' Runs RedundancyChecker.exe as its own process: a new temp folder with its ini, a bash script
''' under xvfb-run in that folder, the day's logs read back afterwards.
''' </summary>
Module Runner
    ReadOnly Root As String = Meta("Root")
    ReadOnly Exe As String = Meta("Exe")

    ' Settings every run starts from; a test's own lines come after and win.
    Const BaseIni As String = "[RedundancyChecker]" & vbLf & "ServerName=Amadeus5" & vbLf & "ServerIP=127.0.0.1" & vbLf &
        "ThirdPartyIP=127.0.0.1" & vbLf & "Interval=1" & vbLf & "NumRetry=99" & vbLf & "TimeOut=1000" & vbLf & "PingTimeOut=500" & vbLf

    ' In a script: "rc" starts the program in the background, its clock ten times fast (faketime;
    ' T sets a start time), "waitlog TEXT" waits up to 30 s for TEXT in the logs.
    Const Prelude As String = "trap 'kill $(jobs -p) 2>/dev/null' EXIT" & vbLf &
        "rc() { faketime -f ""${T:-+0} x10"" mono ""$EXE"" & }" & vbLf &
        "waitlog() { for i in $(seq 150); do grep -qF -- ""$1"" *.log 2>/dev/null && return 0; sleep 0.2; done; echo ""no $1""; return 1; }" & vbLf

    Function Meta(ByVal Name As String) As String
        For Each a As AssemblyMetadataAttribute In GetType(Runner).Assembly.GetCustomAttributes(GetType(AssemblyMetadataAttribute), False)
            If a.Key = Name Then Return a.Value
        Next
        Return ""
    End Function

    ''' <summary>Runs Script; returns its output, with the folder in Dir.</summary>
    Function Run(ByVal Ini As String, ByVal Script As String, Optional ByRef Dir As String = Nothing) As String
        Dir = Path.Combine(Path.GetTempPath(), "rctest" & Guid.NewGuid.ToString("N").Substring(0, 8))
        Directory.CreateDirectory(Dir)
        File.WriteAllText(Path.Combine(Dir, "RedundancyChecker.ini"), BaseIni & Ini)
        File.WriteAllText(Path.Combine(Dir, "run.sh"), Prelude & Script)
        Dim psi As New ProcessStartInfo("timeout", "-k 5 120 xvfb-run -a -s ""-screen 0 800x600x24"" bash run.sh")
        psi.WorkingDirectory = Dir
        psi.UseShellExecute = False
        psi.RedirectStandardOutput = True
        psi.RedirectStandardError = True
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        psi.EnvironmentVariables("EXE") = Exe
        psi.EnvironmentVariables("STUBS") = Path.Combine(Root, "stubs")
        psi.EnvironmentVariables("PATH") = Path.Combine(Root, "stubs/taskkill") & ":" & Environment.GetEnvironmentVariable("PATH")
        Using p As Process = Process.Start(psi)
            Dim Err = p.StandardError.ReadToEndAsync()
            Dim Out As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return Out & Err.Result
        End Using
    End Function

    ''' <summary>All logs of a run, oldest day's file first.</summary>
    Function Logs(ByVal Dir As String) As String
        Dim Files As String() = Directory.GetFiles(Dir, "RedundancyChecker*.log")
        Array.Sort(Files)
        Return String.Join("", Files.Select(Function(f) File.ReadAllText(f)))
    End Function
End Module
