using System;
using System.Configuration;
using System.Data;
using System.IO;
using System.Linq;
using System.Reflection;
using evraTor;
using Xunit;

// clsGlobal is static: the tests share one class so they never run at the same time.
public class EvraTorTests : IDisposable
{
    /// <summary>
    /// A new GUID per instance keeps each test's folders apart.
    /// </summary>
    readonly string dir = Path.Combine(Path.GetTempPath(), "evraTorTests_" + Guid.NewGuid().ToString("N"));

    public EvraTorTests()
    {
        // the folders reloadParams sets for group 1, then created as clsNet.init does
        clsGlobal.appPath = dir;
        clsGlobal.appPathPolling = dir + @"\PolEvt1";
        clsGlobal.appPathMsg = clsGlobal.appPathPolling + @"\Messages";
        clsGlobal.appPathMsgIO = clsGlobal.appPathMsg + @"\IOstatus";
        clsGlobal.appPathQueryAnswer = clsGlobal.appPathMsg + @"\QueryAnswer";
        clsGlobal.appPathAlrmBus2 = clsGlobal.appPathMsg + @"\AlarmsBus2";
        clsGlobal.maintMsgDs = new clsMaintMsg().getDataSet();
        clsGlobal.queryMsgDs = new clsQueryResultMsg().getDataSet();
        // Creates the folder tree set above, so clsLog has somewhere to write its files.
        clsGlobal.checkDirs();
    }

    public void Dispose() { Directory.Delete(dir, true); }

    // an answer buffer as clsNet hands it on (220 words, cleared before each answer)
    static ushort[] words(params ushort[] w) { return w.Concat(new ushort[220 - w.Length]).ToArray(); }

    // a controller after pol() sent a transaction poll (pol itself needs the database and the bus)
    static clsController trnPolledController()
    {
        var ctl = new clsController();
        // Both fields are private; with them set, updatePolEvents treats the answer as a
        // transaction poll and tags its rows "CTR5", as the check on Tag shows.
        typeof(clsController).GetField("currentPollTypeInt", BindingFlags.NonPublic | BindingFlags.Instance).SetValue(ctl, (int)clsController.PollType.TrnPolling);
        typeof(clsController).GetField("currentPollTypeStr", BindingFlags.NonPublic | BindingFlags.Instance).SetValue(ctl, "CTR5");
        return ctl;
    }

    [Fact]
    public void AnUpdatedCommandTakesTheRetryPlaceOfItsOlderCopy()
    {
        var net = new clsNet();
        var retry = typeof(clsNet).GetField("waitingCommandsColRetry", BindingFlags.NonPublic | BindingFlags.Instance);
        // Needed before addCommandToRetryQueue, which works on this collection.
        retry.SetValue(net, new KeyedCol());   // as clsNet.init makes it
        var updated = new clsWaitingCommands { Id = 7, LastUpdateDate = DateTime.Now };
        // Same Id 7 as updated, but one minute older.
        net.addCommandToRetryQueue(new clsWaitingCommands { Id = 7, LastUpdateDate = updated.LastUpdateDate.AddMinutes(-1) }, clsGlobal.noCommResult);
        net.addCommandToRetryQueue(updated, clsGlobal.noCommResult);
        // The queue holds exactly one command and it is the newer instance, so the older copy with
        // the same Id was replaced rather than kept beside it.
        Assert.Same(updated, ((KeyedCol)retry.GetValue(net)).Single());
    }

    [Fact]
    public void TransactionAnswerBecomesOnePolRowAndAnEmptyAnswerNothing()
    {
        var log = new clsLog();
        var ctl = trnPolledController();
        var ds = new clsPolMsgReceived().getDataSet(false);
        var data = new ushort[220];
        log.updatePolEvents(ds, data, ctl, false);
        // An all-zero answer writes no POL file.
        Assert.Empty(Directory.GetFiles(clsGlobal.appPathPolling, "*.xml"));

        // access granted, code 5, index 7, Thursday 7 March 2024 14:05:30, reader 2 input 3,
        // card 123456, unknown-card data 2 words
        data = words(0x0105, 7, 0x0E05, (5 * 32 + 7) << 8 | 3, 24 << 8 | 30, 0x0203, 0x0001, 0x0001, 0xE240, 0, 0, 0, 0, 0x0102, 0x1234, 0x5678);
        log.updatePolEvents(ds, data, ctl, false);
        // The same answer fed twice gives two files, so rows are not merged by content.
        log.updatePolEvents(ds, data, ctl, false);

        var r = StandIns.Messages(clsGlobal.appPathPolling);
        Assert.Equal(2, r.Length);
        Assert.Equal("POL", r[0].Table.TableName);
        Assert.Equal((int)EventTypes.AccessRequest, Convert.ToInt32(r[0]["EventType"]));
        Assert.Equal("20240307 14:05:30", r[0]["EventDate"]);
        Assert.Equal(5, Convert.ToInt32(r[0]["TransactionCode"]));
        Assert.Equal(7, Convert.ToInt32(r[0]["Index"]));
        Assert.Equal(2, Convert.ToInt32(r[0]["FromReaderNum"]));
        Assert.Equal(3, Convert.ToInt32(r[0]["FromInputNum"]));
        Assert.Equal(1, Convert.ToInt32(r[0]["AccessGranted"]));
        Assert.Equal(123456L, Convert.ToInt64(r[0]["CardNumber"]));
        Assert.Equal((int)DataTypes.CardUnknown, Convert.ToInt32(r[0]["DataType"]));
        // The two words after 0x0102 print as spaced hex bytes, high byte first: 0x1234 and 0x5678
        // give "12 34 56 78".
        Assert.Equal("12 34 56 78", r[0]["CardUnknownNumber"]);
        Assert.Equal("CTR5", r[0]["Tag"]);
    }

    [Fact]
    public void QueryAnswersAreDecodedIntoQueryAnswerFiles()
    {
        var log = new clsLog();
        var ctl = new clsController { LastQueryUniqueID = 42 };
        var cmd = new clsWaitingCommands { FromDB = false, CmdValue = 0x31 };
        // the clock words the service itself sends with command 50
        ushort[] clock = clsGlobal.hexStringToArray(cmd.GetDateTimeCmdText());
        log.updateQueryAnswerEvents(words(clock), ctl, clsQueryResultMsg.MsgTypes.RequestSensorStatus0E, 0, cmd);
        cmd.CmdValue = 0x73;
        log.updateQueryAnswerEvents(words(4, 2, 0, 17), ctl, clsQueryResultMsg.MsgTypes.LightsAndRelaysConfig, 0, cmd);
        cmd.CmdValue = 0x71;
        log.updateQueryAnswerEvents(words(1, 2, 3, 4, 0xABCD), ctl, clsQueryResultMsg.MsgTypes.SENSINPUTCONFIG, 0, cmd);

        // Keyed by EventType, which is the register QueryCmd gives for each command value: 0x31
        // gives 818, 0x73 gives 884 and 0x71 gives 882.
        var r = StandIns.Messages(clsGlobal.appPathQueryAnswer).ToDictionary(x => Convert.ToInt32(x["EventType"]));
        Assert.Equal(3, r.Count);
        var clockAnswer = DateTime.ParseExact((string)r[818]["Answer"], "yyyyMMdd HH:mm:ss", null);
        Assert.InRange((DateTime.Now - clockAnswer).TotalSeconds, 0, 5);
        // UniqueID is copied from the controller's LastQueryUniqueID.
        Assert.Equal(42, Convert.ToInt32(r[818]["UniqueID"]));
        // The four words are joined with dots.
        Assert.Equal("4.2.0.17", r[884]["Answer"]);
        // Each word becomes two hex bytes, high byte first; only the five given words appear, not
        // the zero padding of the 220-word buffer.
        Assert.Equal("00 01 00 02 00 03 00 04 AB CD", r[882]["Answer"]);
        Assert.Equal("00 01 00 02 00 03 00 04 AB CD", r[882]["Data"]);
    }

    [Fact]
    public void MaintenanceMessagesLandInTheirFolders()
    {
        var log = new clsLog();
        var io = new ushort[220];
        io[2] = 2;      // input 3 line cut
        io[18] = 2;     // battery low
        // Index 2 is input 3 and index 18 the battery; the findings are joined with a space, and
        // an all-zero buffer gives "OK".
        string judged = log.Analyse0B(io);
        Assert.Equal("DigitalLineCut:3 BatteryLow", judged);
        log.updateMaintenanceMessage(5, 2, io, clsMaintMsg.MsgTypes.IOstatus0B, 0, judged, "", 0);
        log.updateMaintenanceMessage(5, 2, new ushort[220], clsMaintMsg.MsgTypes.TPLErrorLoop, 263, "", "", 0);
        Assert.Equal("OK", log.Analyse0B(new ushort[220]));

        var ioRow = StandIns.Messages(clsGlobal.appPathMsgIO).Single();
        Assert.Equal((int)clsMaintMsg.MsgTypes.IOstatus0B, Convert.ToInt32(ioRow["EventType"]));
        Assert.Equal(judged, ioRow["Txt1"]);
        // The second argument, 2, shows up as NetID=2.
        Assert.Equal("NetID=2", ioRow["Comment"]);
        // GetFiles does not look into subfolders, so the IOstatus file under Messages is not
        // counted here and only the TPLErrorLoop file is found.
        var msgRow = StandIns.Messages(clsGlobal.appPathMsg).Single();
        Assert.Equal((int)clsMaintMsg.MsgTypes.TPLErrorLoop, Convert.ToInt32(msgRow["EventType"]));
        // Result carries the fifth argument, 263.
        Assert.Equal(263, Convert.ToInt32(msgRow["Result"]));
    }

    [Fact]
    public void QueryCmdGivesTheRegistersTheAnswersAreMatchedBy()
    {
        var cmd = new clsWaitingCommands();
        var expected = new[] { (0x0B, 780), (0x31, 818), (0x73, 884), (0x71, 882), (0xFD, 1022), (0xFE, 1023), (0xFF, 1024) };
        foreach (var (value, register) in expected)
        {
            cmd.CmdValue = (short)value;
            Assert.Equal(register, cmd.QueryCmd);
            // Each register is also a MsgTypes value, which is how an answer is matched to its
            // message type.
            Assert.True(Enum.IsDefined(typeof(clsQueryResultMsg.MsgTypes), (int)cmd.QueryCmd));
        }
    }

    [Fact]
    public void SaveToAppConfigPersistsTheValue()
    {
        // the test AppDomain's config file is a copy of evraTor.exe.config
        string file = AppDomain.CurrentDomain.SetupInformation.ConfigurationFile;
        // The file's text is kept so the finally block can write it back and later tests read an
        // unchanged config.
        string before = File.ReadAllText(file);
        try
        {
            Assert.True(clsGlobal.saveToAppConfig("commBaudRate", "19200"));
            // A fresh read from disk, not the cached settings, shows the value reached the file.
            var reread = ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None);
            Assert.Equal("19200", reread.AppSettings.Settings["commBaudRate"].Value);
            // Another entry of the file is still present after the save, so saving one key kept
            // the rest of the file.
            Assert.Contains("_PollMODBUS@8", File.ReadAllText(file));
        }
        finally { File.WriteAllText(file, before); }
    }
}
