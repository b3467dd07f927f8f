using System;
using System.Data;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.ServiceProcess;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using evraTor;
using Xunit;

// the service-level jobs: start/stop under mono-service, UDP requests, main/backup redundancy, the installer
public class ServiceTests : IDisposable
{
    readonly StandIns s = new StandIns();
    clsService svc;

    public void Dispose()
    {
        // OnStop is protected, so it is called by reflection; only a service started in this
        // process needs it.
        if (svc != null) typeof(clsService).GetMethod("OnStop", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(svc, null);
        s.Dispose();
        StandIns.SetConfig("getPendingsIntervalInSeconds", "30");   // App.config's values, for the tests after
        StandIns.SetConfig("heartBeatCountErrorBeforeSwitch", "3");
    }

    /// <summary>
    /// Binds port 0 to get a free port from the system, then releases it for the service to take.
    /// </summary>
    static int FreeUdpPort() { using (var u = new UdpClient(0)) return ((IPEndPoint)u.Client.LocalEndPoint).Port; }

    // one tick of the service timer, as it fires; the timer is left off so only the test ticks
    void Tick()
    {
        svc.serviceTimerEvent(null, null);
        ((System.Timers.Timer)typeof(clsService).GetField("serviceTimer", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(svc)).Enabled = false;
    }

    int Count(string sql) { return Convert.ToInt32(s.Scalar(sql)); }

    void Udp(int port, string text, string from = "127.0.0.1") { using (var u = new UdpClient(new IPEndPoint(IPAddress.Parse(from), 0))) u.Send(Encoding.ASCII.GetBytes(text), text.Length, "127.0.0.1", port); }

    /// <summary>
    /// /proc/net/udp lists local ports as four uppercase hex digits after a colon, so 11101 appears
    /// as ":2B5D ".
    /// </summary>
    static bool Listens(int port) { return File.ReadAllText("/proc/net/udp").Contains(":" + port.ToString("X4") + " "); }

    [Fact]
    public void MonoServiceStartsTheGroupPausesContinuesAndStops()
    {
        s.StartController("--slaves 1,2 --udp-port 0");
        int udp = FreeUdpPort();
        s.Execute("update NetGroups set udpListenPort=@p where ID=1", "@p", udp);
        // Every controller is set to 0, so the check after stopping shows the service wrote 1 or 2
        // back for each one.
        s.Execute("update Controller set PollingPosition=0");
        string bin = Path.Combine(s.Dir, "bin"), events = Path.Combine(s.Dir, "eventlog"), lockFile = Path.Combine(s.Dir, "evraTor.lock");
        Directory.CreateDirectory(bin);
        foreach (string f in new[] { "evraTor.exe", "evraTor.exe.config", "libmodbusm.so" })
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, f), Path.Combine(bin, f));
        string config = Path.Combine(bin, "evraTor.exe.config");
        // Points the copied config's applicationPath at this test's application folder.
        File.WriteAllText(config, Regex.Replace(File.ReadAllText(config), "(key=\"applicationPath\" value=)\"[^\"]*\"", "$1\"" + s.AppDir + "\""));
        // -d sets the working folder and -l names the lock file that receives the service's
        // process ID; mono-service returns once the service is launched, so WaitForExit does not
        // wait for the service itself.
        var psi = new ProcessStartInfo("mono-service", "-d:" + bin + " -l:" + lockFile + " " + Path.Combine(bin, "evraTor.exe")) { UseShellExecute = false };
        psi.EnvironmentVariables["MONO_IOMAP"] = "all";
        // Turns event log entries into files under the events folder, which eventLog reads.
        psi.EnvironmentVariables["MONO_EVENTLOG_TYPE"] = "local:" + events;
        Process.Start(psi).WaitForExit();
        StandIns.Until(() => File.Exists(lockFile), "lock", 10);
        var service = Process.GetProcessById(int.Parse(File.ReadAllText(lockFile).Trim()));
        try
        {
            Func<string> log = () => string.Join("\n", Directory.Exists(Path.Combine(s.AppDir, "Log")) ? Directory.GetFiles(Path.Combine(s.AppDir, "Log"), "evraTorLog1_*.txt").Select(File.ReadAllText) : new string[0]);
            Func<string> eventLog = () => string.Join("\n", Directory.Exists(events) ? Directory.GetFiles(events, "*.log", SearchOption.AllDirectories).Select(File.ReadAllText) : new string[0]);
            StandIns.Until(() => log().Contains("<*******************initService*******************>"), "initService", 40);
            // "read slave=2" in the controller's output shows the service is polling the bus.
            StandIns.Until(() => { lock (s.ControllerOutput) return s.ControllerOutput.ToString().Contains("read slave=2"); }, "polling", 10);
            StandIns.Until(() => Listens(udp), "UDP listener", 10);
            Assert.Contains("OnStart service", eventLog());
            // The test expects USR1 and USR2 to pause and continue the service, and TERM below to
            // stop it.
            foreach (string sig in new[] { "USR1", "USR2" }) Process.Start("kill", "-" + sig + " " + service.Id).WaitForExit();
            StandIns.Until(() => eventLog().Contains("Pause") && eventLog().Contains("Continue"), "pause/continue", 10);
            Process.Start("kill", "-TERM " + service.Id).WaitForExit();
            // The lock file going away marks the end of the stop.
            StandIns.Until(() => !File.Exists(lockFile), "stop", 15);
            Assert.Contains("EvraTor STOP", log());
            Assert.Contains("OnStop service", eventLog());
            Assert.Equal(0, Count("select count(*) from Controller where PollingPosition not in (1, 2)"));
        }
        finally { if (!service.HasExited) service.Kill(); }
    }

    [Fact]
    public void UdpDoSyncFetchesPendingCommandsAtOnceAndTestUdpStoresTheMessage()
    {
        s.StartController("--slaves 1,2 --udp-port 0");
        int udp = FreeUdpPort();
        s.Execute("update NetGroups set udpListenPort=@p where ID=1", "@p", udp);
        s.Execute("update PC set pc_name='203.0.113.9' where ID=2");   // PC 2 is another machine
        // Ten minutes between fetches, so during this test only %doSync% can make the service
        // fetch the new row at once.
        StandIns.SetConfig("getPendingsIntervalInSeconds", "600");
        svc = new clsService();
        svc.debugStart();
        Tick();
        Func<int> pending = () => Count("select count(*) from comSync1 where ObjStatus = 1");
        // Waits until the sample's pending rows are done, so the count below starts from the
        // inserted row alone.
        StandIns.Until(() => pending() == 0, "the sample's pending rows at start", 20);
        // One pending command with ObjStatus 1, for group 1's net 1.
        s.Execute("insert into comSync1 (DateCreated, LastUpdateDate, NetGroupID, NetID, CtlID, CmdType, CmdValue, CmdText, PendingKey, ObjStatus, Dirty, Priority) " +
                  "values (@d, @d, 1, 1, 1, 1, 50, '', '', 1, 1, 1)", "@d", DateTime.Now);
        Udp(udp, "%doSync%", "127.0.0.2");   // from no PC of the installation: ignored
        Thread.Sleep(2500);
        Assert.Equal(1, pending());   // the next fetch is ten minutes away
        Udp(udp, "%doSync%");
        StandIns.Until(() => pending() == 0, "%doSync%", 10);
        Thread.Sleep(1100);           // one request a second
        Udp(udp, "%testUdp% not from PC 2 PCID=2;");
        Thread.Sleep(1100);
        Udp(udp, "%testUdp% from the test PCID=1;");
        // extInfo is DBNull until written, so the wait ends once it reads as a string.
        StandIns.Until(() => s.Scalar("select extInfo from PC where ID=1") is string, "%testUdp%", 10);
        Assert.Equal("%testUdp% from the test PCID=1;", s.Scalar("select extInfo from PC where ID=1"));
        Assert.Equal(DBNull.Value, s.Scalar("select extInfo from PC where ID=2"));
    }

    [Fact]
    public void BackupTakesOverASilentMainAndReturnsWhenTheMainReclaimsItsGroup()
    {
        s.StartController("--slaves 1,2 --udp-port 0");
        int udp = FreeUdpPort();
        s.Execute("update NetGroups set udpListenPort=@p where ID=2", "@p", udp);
        StandIns.SetConfig("myNetGroupID", "2");
        StandIns.SetConfig("heartBeatCountErrorBeforeSwitch", "2");
        svc = new clsService();
        svc.debugStart();
        // Each tick sees a newer HeartBeatDate, so no error is counted.
        for (int i = 1; i <= 3; i++)   // the main beats between the backup's ticks
        {
            s.Execute("update NetGroups set HeartBeatDate=@d where ID=1", "@d", DateTime.Now.AddMinutes(i));
            Tick();
        }
        Tick();                        // one stale reading
        Assert.False(clsGlobal.backupTookOver);
        // Kept to show that the failed takeover leaves the same group in place.
        var standby = clsGlobal.myNetGroup;
        // Row 2 already holds PC 2 and group 2, so the takeover's update of row 1 to that pair
        // breaks the unique index and fails.
        s.Execute("create unique index owner on NetGroups (CurrentPcID, CurrentMngByGroupID)");   // row 2 holds PC 2, group 2
        Tick();                        // the second: ping 127.0.0.1, but the takeover's update fails: nothing starts
        s.Execute("drop index owner");
        Assert.False(clsGlobal.backupTookOver);
        Assert.Same(standby, clsGlobal.myNetGroup);
        // With the index dropped, the same update now succeeds.
        Tick();                        // the third: take over
        Assert.True(clsGlobal.backupTookOver);
        Assert.Equal(2, Count("select CurrentPcID from NetGroups where ID=1"));
        Assert.Equal(2, Count("select CurrentMngByGroupID from NetGroups where ID=1"));
        Assert.Equal("1", s.Scalar("select Value from Param where ID=1000001"));
        string toDo = Directory.GetFiles(Path.Combine(s.AppDir, "serviceUIQueueIn"), "*.toDo").Single();
        var ds = new DataSet();
        ds.ReadXml(toDo);
        // The single request file asks to start MainApp.exe.
        Assert.Equal("MainApp.exe", ds.Tables[0].Rows[0]["CmdText"]);
        // "read slave=1" shows the backup now polls the main group's net.
        StandIns.Until(() => { lock (s.ControllerOutput) return s.ControllerOutput.ToString().Contains("read slave=1"); }, "polling the main's net", 10);
        StandIns.Until(() => Listens(udp), "UDP listener", 10);

        // the main comes back: its takeOverBackupGroup writes itself into its row
        s.Execute("update NetGroups set CurrentPcID=1, CurrentMngByGroupID=1 where ID=1");
        // The backup sees its takeover undone: the flag is cleared, its group is dropped, the
        // Param request is deleted and the UDP listener closes.
        Tick();
        Assert.False(clsGlobal.backupTookOver);
        Assert.Null(clsGlobal.myNetGroup);
        Assert.Equal(0, Count("select count(*) from Param where ID=1000001"));
        StandIns.Until(() => !Listens(udp), "UDP listener stopped", 10);
        Tick(); Tick(); Tick();        // the main stays silent (a new reading, two stale): taken over again, listening again
        Assert.True(clsGlobal.backupTookOver);
        StandIns.Until(() => Listens(udp), "UDP listener again", 10);
    }

    [Fact]
    public void ProjectInstallerInstallsAnAutomaticLocalSystemServiceNamedEvraTor()
    {
        // Reads the installers the project installer holds, without installing anything.
        var installers = new ProjectInstaller().Installers;
        Assert.Equal(ServiceAccount.LocalSystem, installers.OfType<ServiceProcessInstaller>().Single().Account);
        var service = installers.OfType<ServiceInstaller>().Single();
        Assert.Equal("evraTor", service.ServiceName);
        Assert.Equal(ServiceStartMode.Automatic, service.StartType);
    }
}
