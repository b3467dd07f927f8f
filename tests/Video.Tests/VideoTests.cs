/*
 * Drives the service two ways: it runs MilestoneService.exe under mono and reads its standard
 * output and the cams.xml it writes, or it loads a provider plug-in in a separate AppDomain and
 * calls INVRProvider directly. The description files are written into a per-test temporary folder
 * by Describe. Run passes their paths to the child through VIDEOOS_SYSTEM and HCNETSDK_DVR, and
 * Registered sets the one its provider needs inside the host domain. Recording is checked by
 * reading the description file back, since start and stop rewrite it. xUnit creates a new instance
 * for each test, so each test gets its own folder, which Dispose deletes.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Xml.Linq;
using VideoPlusInterface;
using Xunit;

// MilestoneService.exe and its plug-ins over the VideoOS.Platform and CHCNetSDK stand-ins, each fed a
// description file made here and named by environment variables: one class, so tests run one at a time.
public class VideoTests : IDisposable
{
    /// <summary>
    /// Lines are nested by indentation. The listing test expects Front, Yard and Hall but not
    /// Ghost, so the camera under the XPOTHER server is left out, and Front, which sits inside
    /// folder Lobby, is listed once.
    /// </summary>
    const string SystemText = "user admin secret\nserver RS1 XPE\n  folder Lobby\n    camera Front\n      preset Home\n      preset Gate\n"
        + "  camera Yard\n    microphone YardMic\nserver RS2 XPCORS\n  camera Hall\nserver Other XPOTHER\n  camera Ghost\n";
    /// <summary>
    /// Listing this DVR gives channels 1 and 2 for the two analog inputs, and 32 + n for each
    /// enabled IP entry n, so ip 1 becomes 33 and ip 3 becomes 35. Disabled ip 2 (34) is skipped.
    /// </summary>
    const string Dvr = "address 127.0.0.1 8000\nuser admin 12345\nanalog 2\nip 1 10.1.1.21 enabled\nip 2 10.1.1.22 disabled\nip 3 10.1.1.23 enabled\n";

    /// <summary>
    /// TrimEnd followed by adding '/' leaves exactly one trailing slash, whether or not the base
    /// directory already had one.
    /// </summary>
    static readonly string Bin = AppDomain.CurrentDomain.BaseDirectory.TrimEnd('/') + "/";
    /// <summary>
    /// A new GUID per instance keeps the files of separate tests apart.
    /// </summary>
    readonly string dir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "video-" + Guid.NewGuid())).FullName;

    public void Dispose()
    {
        Directory.Delete(dir, true);
    }

    string Describe(string name, string text)
    {
        string path = Path.Combine(dir, name);
        File.WriteAllText(path, text);
        return path;
    }

    // Starts MilestoneService.exe in dir (file names on its command line may hold no '/'); a message
    // box is traced to standard output, then the run is ended.
    string Run(string args, bool messageBox = false)
    {
        // For message boxes the run gets a virtual display from xvfb-run, and mono traces calls to
        // MessageBox.Show, which writes lines containing "MessageBox:Show" to standard output.
        string mono = messageBox ? "xvfb-run -a mono --trace=M:System.Windows.Forms.MessageBox:Show " : "mono ";
        // The 60-second timeout ends a run that would otherwise wait forever, such as one left
        // showing a modal box.
        var psi = new ProcessStartInfo("timeout", "60 " + mono + Path.Combine(Bin, "MilestoneService.exe") + " " + args)
        { WorkingDirectory = dir, UseShellExecute = false, RedirectStandardOutput = true, RedirectStandardInput = true };
        // MONO_IOMAP=all lets mono resolve Windows-style paths and file-name case used by the
        // service.
        psi.EnvironmentVariables["MONO_IOMAP"] = "all";
        psi.EnvironmentVariables["VIDEOOS_SYSTEM"] = Path.Combine(dir, "system.txt");
        psi.EnvironmentVariables["HCNETSDK_DVR"] = Path.Combine(dir, "dvr.txt");
        using (Process p = Process.Start(psi))
        {
            string output = "", line;
            // Reading stops at end of output or at the first trace line of a message box, since a
            // modal box keeps the process alive.
            while ((line = p.StandardOutput.ReadLine()) != null && !line.Contains("MessageBox:Show"))
                output += line + "\n";
            // line is non-null only when the trace line was seen.
            if (line != null)
                kill(p.Id, 15); // SIGTERM: timeout hands it on to the whole run
            p.WaitForExit();
            // At end of output line is null and adds nothing. Otherwise the trace line, carrying
            // the box's text, is appended for the caller to check.
            return output + line;
        }
    }

    [DllImport("libc")]
    static extern int kill(int pid, int signal);

    // Runs body in a domain based, like MilestoneService.exe's, on its folder with a trailing '/' (the
    // runner's has none), so that Program.CreateProviderInstance finds the plug-ins; file is Data().
    static void InHostDomain(string file, CrossAppDomainDelegate body)
    {
        AppDomain domain = AppDomain.CreateDomain("host", null, new AppDomainSetup { ApplicationBase = Bin });
        try
        {
            // The path travels as domain data because body runs in the new domain, where Data()
            // reads it back.
            domain.SetData("file", file);
            domain.DoCallBack(body);
        }
        finally
        {
            // Unloading in finally drops the plug-in assemblies loaded by body, even when an
            // assertion fails.
            AppDomain.Unload(domain);
        }
    }

    static string Data()
    {
        return (string)AppDomain.CurrentDomain.GetData("file");
    }

    // In the host domain: the plug-in loaded as the program loads it, over the description file Data(),
    // initialized and registered with the server.
    static INVRProvider Registered(string provider, string address, string password, string authentication = "basic")
    {
        // The stub provider reads its DVR from HCNETSDK_DVR; any other provider reads the system
        // from VIDEOOS_SYSTEM.
        Environment.SetEnvironmentVariable(provider == "stub" ? "HCNETSDK_DVR" : "VIDEOOS_SYSTEM", Data());
        Type program = Type.GetType("MilestoneService.Program, MilestoneService");
        // The provider name is passed upper-cased, the form seen in plug-in file names, e.g.
        // nosuch gives VPlusNOSUCHImp.dll in UnknownProviderShowsTheMissingDll.
        var nvr = (INVRProvider)program.GetMethod("CreateProviderInstance").Invoke(null, new object[] { provider.ToUpper() });
        nvr.Initialize();
        nvr.RegisterServer(address, "admin", password, "D", authentication);
        return nvr;
    }

    [Fact]
    public void MilestoneListsEachCameraOnceWithItsPresets()
    {
        Describe("system.txt", SystemText);
        // cams.xml is written into dir because it is the process's working directory.
        Run("/ip 127.0.0.1 /user admin /password secret /ListCameras cams.xml /domain D /provider milestone /authentication basic");
        var cameras = XDocument.Load(Path.Combine(dir, "cams.xml")).Root.Elements("Camera").ToList();
        Assert.Equal(new[] { "Front", "Yard", "Hall" }, cameras.Select(c => (string)c.Attribute("Name")));
        Assert.Equal(new[] { "Home", "Gate" }, cameras[0].Elements("Preset").Select(p => (string)p.Attribute("Name")));
        // Yard has a microphone but no presets, so its Camera element has no children.
        Assert.Empty(cameras[1].Elements());
    }

    [Fact]
    public void MilestoneSignInNeedsAUserOfTheServer()
    {
        Describe("system.txt", SystemText);
        string output = Run("/ip 127.0.0.1 /user admin /password wrong /ListCameras cams.xml /domain D /provider milestone /authentication basic");
        // The expected text matches the service's output word for word.
        Assert.Contains("Failed to connected to 127.0.0.1", output);
        // A failed sign-in must leave no camera file behind.
        Assert.False(File.Exists(Path.Combine(dir, "cams.xml")));
        InHostDomain(Path.Combine(dir, "system.txt"), () =>
        {
            // With the right password, both authentication types let the provider log in.
            foreach (string authentication in new[] { "Basic", "Windows" })
                Assert.True(Registered("milestone", "127.0.0.1", "secret", authentication).Login(), authentication);
        });
    }

    [Fact]
    public void MissingSwitchIsNamed()
    {
        string output = Run("/ip 127.0.0.1 /user admin /ListCameras cams.xml /domain D /provider milestone /authentication basic");
        // The output is only the message naming the first missing switch.
        Assert.Equal("Missing parameter:password", output.Trim());
    }

    [Fact]
    public void UnknownProviderShowsTheMissingDll()
    {
        string output = Run("/ip 127.0.0.1 /user admin /password x /ListCameras cams.xml /domain D /provider nosuch /authentication basic",
            true);
        Assert.Contains("Cannot find the dll file \"VPlusNOSUCHImp.dll\" corresponding to the DVR.", output);
    }

    [Fact]
    public void MilestoneHostCallsReachTheServer()
    {
        InHostDomain(Describe("system.txt", SystemText), () =>
        {
            INVRProvider provider = Registered("milestone", "127.0.0.1", "secret");
            Assert.True(provider.Login());
            provider.FetchCamerasFromServer();
            // Camera IDs are the keys of CameraNames and display names are its values.
            string front = Id(provider, "Front"), yard = Id(provider, "Yard");
            Assert.True(provider.HasMicrophone(yard));
            Assert.False(provider.HasMicrophone(front));
            Assert.True(provider.HasPresets(front));
            Assert.False(provider.HasPresets(yard));
            Assert.Equal(new[] { "Home", "Gate" }, provider.GetCameraPresets(front).Values);
            provider.StartRecording(front);
            // Starting recording marks the camera's line with " recording", and stopping restores
            // the file exactly.
            Assert.Contains("    camera Front recording\n", File.ReadAllText(Data()));
            provider.StopRecording(front);
            Assert.Equal(SystemText, File.ReadAllText(Data()));
            Assert.NotNull(provider.GenerateVideoPanel());
            Assert.True(provider.Logout());
            // After logout the Milestone provider throws on recording, unlike the stub provider,
            // which does nothing (see StubRecordsTheCamerasChannelOnlyWhileLoggedIn).
            Assert.Throws<InvalidOperationException>(() => provider.StartRecording(front));
        });
    }

    static string Id(INVRProvider provider, string name)
    {
        // Single throws if no camera, or more than one, has this name.
        return provider.CameraNames.Single(c => c.Value == name).Key;
    }

    [Fact]
    public void StubListsAnalogAndEnabledIpChannels()
    {
        Describe("dvr.txt", Dvr);
        Run("/ip 127.0.0.1:8000 /user admin /password 12345 /ListCameras cams.xml /domain D /provider stub /authentication basic");
        var cameras = XDocument.Load(Path.Combine(dir, "cams.xml")).Root.Elements("Camera").ToList();
        Assert.Equal(new[] { "1=Camera1", "2=Camera2", "33=10.1.1.21", "35=10.1.1.23" },
            cameras.Select(c => c.Attribute("ID").Value + "=" + c.Attribute("Name").Value));
        // Every channel, analog or IP, lists presets 1 to 16.
        Assert.All(cameras, c => Assert.Equal(Enumerable.Range(1, 16).Select(i => i.ToString()), c.Elements("Preset").Select(p => p.Attribute("ID").Value)));
    }

    [Fact]
    public void StubSignInNeedsTheDvrPassword()
    {
        Describe("dvr.txt", Dvr);
        string output = Run("/ip 127.0.0.1:8000 /user admin /password wrong /ListCameras cams.xml /domain D /provider stub /authentication basic");
        Assert.Contains("Failed to connected to 127.0.0.1:8000", output);
        Assert.False(File.Exists(Path.Combine(dir, "cams.xml")));
    }

    [Fact]
    public void StubRecordsTheCamerasChannelOnlyWhileLoggedIn()
    {
        InHostDomain(Describe("dvr.txt", Dvr), () =>
        {
            INVRProvider provider = Registered("stub", "127.0.0.1:8000", "12345");
            // Before Login, recording neither throws nor changes the file.
            provider.StartRecording("35");
            Assert.Equal(Dvr, File.ReadAllText(Data()));
            Assert.True(provider.Login());
            provider.FetchCamerasFromServer();
            string camera = Id(provider, "10.1.1.23");
            provider.StartRecording(camera);
            // The appended line names channel 35, the number listed for ip 3.
            Assert.EndsWith("recording 35\n", File.ReadAllText(Data()));
            provider.StopRecording(camera);
            Assert.Equal(Dvr, File.ReadAllText(Data()));
            Assert.True(provider.HasMicrophone(camera));
            Assert.NotNull(provider.GenerateVideoPanel());
            Assert.True(provider.Logout());
            // After logout recording again has no effect on the file.
            provider.StartRecording(camera);
            Assert.Equal(Dvr, File.ReadAllText(Data()));
        });
    }

    [Fact]
    public void StubAddressGivesThePort()
    {
        InHostDomain(Describe("dvr.txt", Dvr), () =>
        {
            // No DVR listens on port 8001, so Login fails. Registering again replaces the address.
            INVRProvider provider = Registered("stub", "127.0.0.1:8001", "12345");
            Assert.False(provider.Login());
            provider.RegisterServer("127.0.0.1:8000", "admin", "12345", "D", "basic");
            Assert.True(provider.Login());
            // A port that is not a number makes RegisterServer itself throw FormatException.
            Assert.Throws<FormatException>(() => provider.RegisterServer("127.0.0.1:http", "admin", "12345", "D", "basic"));
        });
    }
}
