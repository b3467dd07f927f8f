using System;
using System.Configuration;
using System.Data;
using System.Data.SqlClient;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.Text;
using System.Threading;

// Starts the stand-ins a test needs: the SQL Server stand-in (stubs/sqlserver) on a free loopback
// port over a temp SQLite file with 003_evraTor/db/schema.sql and sample.sql, and a temp main-application
// folder (a copy of 003_evraTor/sample/MainApp whose SQL_Connect names that port), which applicationPath
// points at; StartController adds the bus stand-in (stubs/controller). Dispose ends them all.
public sealed class StandIns : IDisposable
{
    public static readonly string Root = FindRoot();
    public readonly string Dir = Path.Combine(Path.GetTempPath(), "evraTor_" + Guid.NewGuid().ToString("N"));
    public readonly string AppDir;
    public readonly int SqlPort;
    public readonly string ConnectString;
    public Process Controller;
    public int ControllerPort;
    public readonly StringBuilder ControllerOutput = new StringBuilder(), SqlOutput = new StringBuilder();
    Process sql;
    readonly string oldAppPath = evraTor.clsGlobal.appPath, oldConnect = evraTor.clsGlobal.connectString;

    public StandIns()
    {
        AppDir = Path.Combine(Dir, "MainApp");
        Directory.CreateDirectory(AppDir);
        SqlPort = FreePort();
        ConnectString = "Data Source=127.0.0.1," + SqlPort + ";Initial Catalog=evraTor;User ID=evraTor;Password=evraTor;Encrypt=False";
        string sample = Path.Combine(Root, "003_evraTor", "sample", "MainApp");
        foreach (string f in Directory.GetFiles(sample))
            File.WriteAllText(Path.Combine(AppDir, Path.GetFileName(f)), File.ReadAllText(f).Replace("127.0.0.1,1433", "127.0.0.1," + SqlPort));
        string db = Path.Combine(Root, "003_evraTor", "db");
        sql = Start(Path.Combine(Root, "stubs", "sqlserver", "tdsserver.py"), "--port " + SqlPort + " --db \"" + Path.Combine(Dir, "evraTor.db") +
            "\" --init \"" + Path.Combine(db, "schema.sql") + "\" --init \"" + Path.Combine(db, "sample.sql") + "\" -v HOSTNAME=" + Dns.GetHostName(), SqlOutput);
        WaitFor(SqlPort, sql);
        SetConfig("applicationPath", AppDir);
        SetConfig("myNetGroupID", "1");
    }

    // sets what clsGlobal.getFromAppConfig reads in this process: the settings Mono's configuration
    // system keeps for the test's copy of App.config (AppSettings hands out a read-only copy of them)
    public static void SetConfig(string key, string value)
    {
        object system = typeof(ConfigurationManager).GetField("configSystem", BindingFlags.NonPublic | BindingFlags.Static).GetValue(null);
        var cfg = (Configuration)system.GetType().GetProperty("Configuration", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(system);
        if (cfg.AppSettings.Settings[key] == null) cfg.AppSettings.Settings.Add(key, value);
        else cfg.AppSettings.Settings[key].Value = value;
    }

    // the controller stand-in on a free port (args e.g. "--slaves 1,2 --udp-port 0"); Network row netId's Phone names it
    public Process StartController(string args, int netId = 1)
    {
        ControllerPort = FreePort();
        Controller = Start(Path.Combine(Root, "stubs", "controller", "controller.py"), "--port " + ControllerPort + " " + args, ControllerOutput);
        WaitFor(ControllerPort, Controller);
        Execute("update Network set Phone=@p where ID=@id", "@p", "127.0.0.1:" + ControllerPort, "@id", netId);
        return Controller;
    }

    // a command line for the controller (trn, event, reg, silent, back)
    public void ControllerCommand(string line) { Controller.StandardInput.WriteLine(line); Controller.StandardInput.Flush(); }

    // sqlText with its parameters given as name, value pairs, on a connection of its own
    public int Execute(string sqlText, params object[] nameValues) { return Run(sqlText, nameValues, cmd => cmd.ExecuteNonQuery()); }

    public object Scalar(string sqlText, params object[] nameValues) { return Run(sqlText, nameValues, cmd => cmd.ExecuteScalar()); }

    T Run<T>(string sqlText, object[] nameValues, Func<SqlCommand, T> run)
    {
        using (var c = new SqlConnection(ConnectString))
        using (var cmd = new SqlCommand(sqlText, c))
        {
            for (int i = 0; i < nameValues.Length; i += 2) cmd.Parameters.AddWithValue((string)nameValues[i], nameValues[i + 1]);
            c.Open();
            return run(cmd);
        }
    }

    // the rows of the XML messages in a folder (one row a file), of one event type or all
    public static DataRow[] Messages(string folder, int type = -1)
    {
        return Directory.GetFiles(folder, "*.xml").Select(f => { var ds = new DataSet(); ds.ReadXml(f); return ds.Tables[0].Rows[0]; })
            .Where(r => type < 0 || Convert.ToInt32(r["EventType"]) == type).ToArray();
    }

    // waits for done; a file read while the code writes it counts as not done yet
    public static void Until(Func<bool> done, string what, int seconds = 15)
    {
        for (var end = DateTime.Now.AddSeconds(seconds); ; Thread.Sleep(100))
        {
            try { if (done()) return; }
            catch (Exception e) when (e is IOException || e is System.Xml.XmlException) { what += " " + e.Message; }
            if (DateTime.Now > end) throw new TimeoutException(what);
        }
    }

    public void Dispose()
    {
        foreach (var p in new[] { Controller, sql })
            if (p != null) { try { if (!p.HasExited) p.Kill(); p.WaitForExit(5000); } catch (Exception) { } }
        // later tests find no path or server of this one in clsGlobal (a dead port costs SqlClient 15 s a try)
        evraTor.clsGlobal.appPath = oldAppPath;
        evraTor.clsGlobal.connectString = oldConnect;
        try { Directory.Delete(Dir, true); } catch (Exception) { }
    }

    static string FindRoot()
    {
        var d = new DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory);
        while (!Directory.Exists(Path.Combine(d.FullName, "stubs", "sqlserver"))) d = d.Parent;
        return d.FullName;
    }

    static int FreePort()
    {
        var l = new TcpListener(IPAddress.Loopback, 0);
        l.Start();
        int port = ((IPEndPoint)l.LocalEndpoint).Port;
        l.Stop();
        return port;
    }

    static Process Start(string script, string args, StringBuilder output)
    {
        var psi = new ProcessStartInfo("python3", "-u \"" + script + "\" " + args)
        { UseShellExecute = false, RedirectStandardInput = true, RedirectStandardOutput = true, RedirectStandardError = true };
        var p = new Process { StartInfo = psi };
        DataReceivedEventHandler h = (s, e) => { if (output != null && e.Data != null) lock (output) output.AppendLine(e.Data); };
        p.OutputDataReceived += h;
        p.ErrorDataReceived += h;
        p.Start();
        p.BeginOutputReadLine();
        p.BeginErrorReadLine();
        return p;
    }

    static void WaitFor(int port, Process p)
    {
        for (int i = 0; i < 200; i++)
        {
            if (p.HasExited) { p.WaitForExit(); throw new Exception(p.StartInfo.Arguments + " exited with " + p.ExitCode); }
            try { using (var c = new TcpClient()) { c.Connect(IPAddress.Loopback, port); return; } }
            catch (SocketException) { Thread.Sleep(50); }
        }
        throw new TimeoutException(p.StartInfo.Arguments);
    }
}
