using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text.RegularExpressions;
using System.Threading;
using evraTor;
using Xunit;

// The bus jobs: the group started as clsService.initService starts it, against the SQL Server
// stand-in (sample installation) and the controller stand-in, through libmodbusm.so.
public class BusTests : IDisposable
{
    readonly StandIns s = new StandIns();
    readonly Dictionary<string, string> saved = new Dictionary<string, string>();
    clsNetGroup group;

    public void Dispose()
    {
        if (group != null) { group.stopCommunication(); group.stopNetGroupTimer(); }
        foreach (var kv in saved) StandIns.SetConfig(kv.Key, kv.Value);
        s.Dispose();
    }

    // settings (name, value pairs), then initService's steps: reloadParams, the group's init, its nets
    void start(params string[] settings)
    {
        for (int i = 0; i < settings.Length; i += 2)
        {
            if (!saved.ContainsKey(settings[i])) saved[settings[i]] = clsGlobal.getFromAppConfig(settings[i], "");
            StandIns.SetConfig(settings[i], settings[i + 1]);
        }
        Assert.True(clsGlobal.reloadParams());
        group = new clsNetGroup();
        Assert.True(group.init(clsGlobal.mainGroupID));
        group.startCommunication();
        clsGlobal.myNetGroup.doGetPendings(1000, false);
    }

    string bus { get { lock (s.ControllerOutput) return s.ControllerOutput.ToString(); } }

    // registers the controller stand-in was read at by slave, in order (hex, as it logs them)
    List<int> reads(int slave)
    {
        return Regex.Matches(bus, "read slave=" + slave + " reg=0x([0-9A-F]+) ").Cast<Match>().Select(m => Convert.ToInt32(m.Groups[1].Value, 16)).ToList();
    }

    bool answered(int id) { return s.Scalar("select Dirty from comSync1 where ID=@id", "@id", id).Equals(0); }

    int status(int id) { return Convert.ToInt32(s.Scalar("select ObjStatus from comSync1 where ID=@id", "@id", id)); }

    // a pending comSync1 row on net 1; returns its ID
    int command(int ctl, int type, int value, string text, int priority = 1, int objType = 0, string key = "", int net = 1)
    {
        s.Execute("insert into comSync1 (DateCreated, LastUpdateDate, NetGroupID, NetID, CtlID, CmdType, CmdValue, CmdText, PendingKey, ObjStatus, Dirty, Priority, ObjDBType) " +
            "values (@d, @d, 1, @net, @ctl, @type, @value, @text, @key, 1, 1, @prio, @obj)", "@d", DateTime.Now, "@net", net, "@ctl", ctl, "@type", type,
            "@value", value, "@text", text, "@key", key, "@prio", priority, "@obj", objType);
        return Convert.ToInt32(s.Scalar("select max(ID) from comSync1"));
    }

    [Fact]
    public void PollingCommandsAndQueriesRunOnTheSampleBus()
    {
        s.StartController("--slaves 1,2 --udp-port 0 -c \"trn 1 access 2 123456\" -c \"trn 2 alarm 3 5\"");
        int io = command(1, 4, 0x0B, "", 3, -1), hw = command(1, 4, 0x71, "", 3);
        int batch = command(1, 3, 30, "0001", 5, 0, "Batch"), bcast = command(0, 3, 31, "0002", 4);
        start("getPendingsIntervalInSeconds", "1");

        StandIns.Until(() => StandIns.Messages(clsGlobal.appPathPolling).Length >= 3 && new[] { 1, 2, io, hw, bcast }.All(i => status(i) == 3)
            && s.Scalar("select count(*) from comSync1 where ID=@id", "@id", batch).Equals(0), "transactions and commands");
        StandIns.Until(() => reads(1).Count(r => r == 0x0B) >= 2, "IO polls");
        stopAndCheckPollingPositions();
        string log = bus;

        // commands in priority order (the sample's 50 and firmware query first), 50 with the current
        // time, the broadcast broadcastCountToSend times, the Batch row deleted once done
        var order = new[] { "reg=50 ", "reg=0x373 ", "reg=0x30B ", "reg=31 ", "reg=30 " }.Select(k => log.IndexOf(k)).ToArray();
        Assert.True(order.All(o => o > 0) && order.SequenceEqual(order.OrderBy(o => o)), log);
        var clock = Regex.Match(log, "write slave=1 reg=50 data=(\\w+) (\\w+) (\\w+)").Groups;
        var sent = clsLog.decodeDate(Enumerable.Range(1, 3).Select(g => Convert.ToUInt16(clock[g].Value, 16)).ToArray(), 0);
        Assert.InRange((DateTime.Now - sent).TotalSeconds, 0, 30);
        Assert.Equal(clsGlobal.broadcastCountToSend, Regex.Matches(log, "write slave=0 reg=31 ").Count);
        // queries: answer files, versions in Controller, the IO query with ObjDBType -1 as an IOstatus message
        Assert.Equal(new[] { 780, 882, 884 }, StandIns.Messages(clsGlobal.appPathQueryAnswer).Select(r => Convert.ToInt32(r["EventType"])).OrderBy(e => e));
        Assert.Equal("1.2.3.4", s.Scalar("select FirmwareVersion from Controller where ID=2"));
        Assert.Equal("00 01 00 02 00 03 00 04 00 05", s.Scalar("select HardwareVersion from Controller where ID=1"));
        Assert.Equal("OK", StandIns.Messages(clsGlobal.appPathMsgIO, 10).Single()["Txt1"]);

        // POL files
        var pol = StandIns.Messages(clsGlobal.appPathPolling);
        Assert.Contains(pol, r => r["Tag"].Equals("CTR1") && Convert.ToInt64(r["CardNumber"]) == 123456 && r["AccessGranted"].Equals("1"));
        Assert.Contains(pol, r => r["Tag"].Equals("CTR2") && Convert.ToInt32(r["AlarmType"]) == 5 && Convert.ToInt32(r["FromInputNum"]) == 3);
        Assert.Contains(pol, r => r["Tag"].Equals("IO1") && Convert.ToInt32(r["EventType"]) == (int)EventTypes.DataCollection);
        // transaction polls alternate, the first after PollingPosition 1 being 0xC2 (0xC1 on the wire);
        // slave 1 (doio, numPollingOnOneio 3) has an IO poll after every third; slave 2 (no doio) none
        var r1 = reads(1).Where(r => r < 0x300).ToList();
        Assert.Equal(0xC1, r1[0]);
        for (int i = 0; i < r1.Count; i++) Assert.Equal(i % 4 == 3 ? 0x0B : (i - i / 4) % 2 == 0 ? 0xC1 : 0x81, r1[i]);
        Assert.DoesNotContain(0x0B, reads(2));
    }

    // stops the nets: the positions saved are those of the last transaction polls (0x82 -> 1, 0xC2 -> 2)
    void stopAndCheckPollingPositions()
    {
        group.stopCommunication();
        Thread.Sleep(1000); // the last poll may still be on its way to the controller
        foreach (int ctl in new[] { 1, 2 })
            Assert.Equal(reads(ctl).Last(r => r == 0x81 || r == 0xC1) == 0x81 ? 1 : 2, Convert.ToInt32(s.Scalar("select PollingPosition from Controller where ID=@id", "@id", ctl)));
    }

    int opened { get { return Regex.Matches(bus, "tcp \\S+ open").Count; } }

    [Fact]
    public void SilentBusIsSupervisedAndMaintenanceCommandsAreAnswered()
    {
        s.StartController("--slaves 1,2 --udp-port 0");
        s.Execute("update Network set TimeoutPol=300, Timeout=300");
        start("getPendingsIntervalInSeconds", "1", "commErrEventAfterInSeconds", "2", "tryFixNetworkInErrorEveryInSeconds", "1",
            "onCommErrCheckPollingEveryInSeconds", "1", "pollingRetryNumber", "0");
        StandIns.Until(() => reads(1).Count > 2, "polling");
        int conns = opened;

        // a silent bus: the command fails and waits for its retry, each controller's lost link is
        // reported once after commErrEventAfterInSeconds, and the net reconnects
        s.ControllerCommand("silent");
        int cmd = command(1, 3, 30, "0001");
        StandIns.Until(() => status(cmd) == 4 && StandIns.Messages(clsGlobal.appPathMsg, 4).Length == 2 && opened > conns, "error loop");
        Assert.True(Convert.ToInt32(s.Scalar("select RetryCounter from comSync1 where ID=@id", "@id", cmd)) >= 1);
        // answering again: the link is reported back and the retry succeeds
        s.ControllerCommand("back");
        StandIns.Until(() => StandIns.Messages(clsGlobal.appPathMsg, 2).Length == 2 && status(cmd) == 3, "loop ok");
        Assert.Equal(2, StandIns.Messages(clsGlobal.appPathMsg, 4).Length);

        // 1002 stops and starts polling, 1001 reloads the net (a new connection)
        int stop = command(0, 5, 1002, "02");
        StandIns.Until(() => status(stop) == 3, "1002 02");
        Thread.Sleep(1000);
        int polls = reads(1).Count;
        Thread.Sleep(1000);
        Assert.Equal(polls, reads(1).Count);
        int go = command(0, 5, 1002, "01");
        StandIns.Until(() => status(go) == 3 && reads(1).Count > polls + 2, "1002 01");
        conns = opened;
        int reload = command(0, 5, 1001, "");
        StandIns.Until(() => status(reload) == 3 && opened > conns && reads(1).Count > polls + 6, "1001");
    }

    int active(int net) { return Convert.ToInt32(s.Scalar("select Active from Network where ID=@id", "@id", net)); }

    static DateTime date(DataRow r) { return DateTime.ParseExact((string)r["EventDate"], "yyyyMMdd HH:mm:ss", null); }

    [Fact]
    public void FailingBusSwitchesToItsRedundantBusAndBack()
    {
        s.StartController("--slaves 1,2 --udp-port 0");
        // bus 2 of net 1: the controller stand-in; bus 1 fails (nothing listens on its port)
        s.Execute("insert into Network (ID, Port_Type, Phone, Port, Protocol, TimeoutPol, Timeout, Waiting, NetGroupID, Active, BusNumber, Redundant, " +
            "sendCommandInterval, pollCountBeforeSendCommand, sendCommandCountBeforePoll, commShortTimeOut, commOpenConnTimeout, doSendCommand, doPolling) " +
            "select 2, Port_Type, Phone, Port, Protocol, TimeoutPol, Timeout, Waiting, NetGroupID, 0, 1, 1, sendCommandInterval, " +
            "pollCountBeforeSendCommand, sendCommandCountBeforePoll, commShortTimeOut, commOpenConnTimeout, doSendCommand, doPolling from Network where ID=1");
        s.Execute("update Network set Bus2ID=2, Phone='127.0.0.1:1' where ID=1");
        start("getPendingsIntervalInSeconds", "1", "SwapBackToBus1DelayInSec", "2");
        string msg = clsGlobal.appPathMsg;
        StandIns.Until(() => StandIns.Messages(msg, 12).Length == 1 && reads(1).Count > 0, "switch to bus 2");
        Assert.Equal(new[] { 0, 1 }, new[] { active(1), active(2) });
        Assert.Equal(new object[] { "1", "2" }, new[] { StandIns.Messages(msg, 12)[0]["Txt1"], StandIns.Messages(msg, 12)[0]["Txt2"] });

        // bus 1 repaired: back to it after SwapBackToBus1DelayInSec, and it stays
        s.Execute("update Network set Phone=@p where ID=1", "@p", "127.0.0.1:" + s.ControllerPort);
        StandIns.Until(() => StandIns.Messages(msg, 11).Length == 1, "back to bus 1");
        Assert.True((date(StandIns.Messages(msg, 11)[0]) - date(StandIns.Messages(msg, 12)[0])).TotalSeconds >= 2);
        int polls = reads(1).Count;
        StandIns.Until(() => reads(1).Count > polls + 4, "polling on bus 1");
        Assert.Equal(new[] { 1, 0, 1, 1 }, new[] { active(1), active(2), StandIns.Messages(msg, 11).Length, StandIns.Messages(msg, 12).Length });

        // 1003 switches to bus 2 ("02") and back to bus 1 ("01") on command; each row is answered (Dirty 0;
        // the switch itself sets the net's rows back to ObjStatus 1)
        clsGlobal.SwapBackToBus1DelayInSec = 1000;
        int to2 = command(0, 5, 1003, "02");
        StandIns.Until(() => answered(to2) && StandIns.Messages(msg, 12).Length == 2 && active(2) == 1, "1003 02");
        int to1 = command(0, 5, 1003, "01");
        StandIns.Until(() => answered(to1) && StandIns.Messages(msg, 11).Length == 2 && active(1) == 1 && active(2) == 0, "1003 01");

        // bus 2, under bus 1's key, silent for over a minute: the health check reloads that key, not bus 2
        int again = command(0, 5, 1003, "02");
        StandIns.Until(() => answered(again) && StandIns.Messages(msg, 12).Length == 3 && active(2) == 1, "1003 02 again");
        var lastCom = typeof(clsNet).GetField("lastNetComDate", BindingFlags.NonPublic | BindingFlags.Instance);
        StandIns.Until(() => { lastCom.SetValue(clsGlobal.netCol[1], DateTime.Now.AddMinutes(-2)); group.checkNetCommunication(); return clsGlobal.netCol[1].Id == 1; }, "reload");
        Assert.False(clsGlobal.netCol.ContainsKey(2));
    }

    [Fact]
    public void AlarmBusEventsAreAcknowledgedAndBaudRateChangeSweepsAllRates()
    {
        // net 1 behind a converter that takes UDP commands (comToTcpType 1) on 127.0.0.2, whose UDP port
        // (65535, fixed) no other stand-in holds; its second bus, net 3, is an alarm bus
        s.StartController("--host 127.0.0.1,127.0.0.2 --slaves 1,2,3 --event-repeat 1");
        s.Execute("update Network set Phone=@p where ID=1", "@p", "127.0.0.2:" + s.ControllerPort);
        s.Execute("insert into Network (ID, Port_Type, Phone, Protocol, TimeoutPol, Timeout, Waiting, NetGroupID, BusNumber, AlarmBus, sendCommandInterval, comToTcpType) " +
            "select 3, Port_Type, Phone, Protocol, TimeoutPol, Timeout, Waiting, NetGroupID, 1, 1, sendCommandInterval, 2 from Network where ID=1");
        s.Execute("update Network set Bus2ID=3, comToTcpType=1 where ID=1");
        s.Execute("delete from comSync1");
        int baud = command(0, 3, 127, "0200", 1);
        string oldBaud = clsGlobal.getFromAppConfig("commBaudRate", "38400");
        try
        {
            start("getPendingsIntervalInSeconds", "1");
            StandIns.Until(() => status(baud) == 3 && Regex.IsMatch(bus, "converter PBR4[^$]*read slave=1 reg"), "baud rate", 20);
            // the alarm bus has no controllers of its own: reloaded (1001), it is loaded again and goes on
            int reload = command(0, 5, 1001, "", net: 3);
            StandIns.Until(() => status(reload) == 3, "1001 on the alarm bus");
            Assert.True(clsGlobal.netCol.ContainsKey(3));
            s.ControllerCommand("event 3 alarm 1 2");      // slave 3 is no controller of the net
            s.ControllerCommand("event 1 alarm 3 2");
            s.ControllerCommand("event 2 access 1 4711");
            StandIns.Until(() => Regex.Matches(bus, "write slave=\\d reg=87 ").Count == 2, "acknowledgements");
            Thread.Sleep(1500);
            // the alarm bus never polls: stopping it saves no polling position; bus 1 saves its own
            s.Execute("update Controller set PollingPosition=0");
            clsGlobal.netCol[3].stopCommunication();
            Assert.Equal(0, Convert.ToInt32(s.Scalar("select max(PollingPosition) from Controller")));
            stopAndCheckPollingPositions();
            string log = bus;

            // events pushed on the alarm bus: one EVT file each, acknowledged with 87 (0xFF00 + index), not pushed
            // again; one from an unknown address is left alone
            var evt = StandIns.Messages(clsGlobal.appPathPolling).Where(r => r.Table.TableName == "EVT").ToArray();
            Assert.Equal(2, evt.Length);
            Assert.Contains(evt, r => r["Tag"].Equals("EVT1") && r["AlarmType"].Equals("2") && r["FromInputNum"].Equals("3"));
            Assert.Contains(evt, r => r["Tag"].Equals("EVT2") && Convert.ToInt64(r["CardNumber"]) == 4711);
            Assert.Contains("write slave=1 reg=87 data=FF01", log);
            Assert.Contains("write slave=2 reg=87 data=FF01", log);
            Assert.Equal(2, Regex.Matches(log, "event slave=[12]").Count);
            Assert.True(Regex.Matches(log, "event slave=3").Count > 1 && !log.Contains("write slave=3"));

            // 127: the rate broadcast at each of the six rates (converter set to each first, polling
            // stopped), then the permanent rate on the converter, polling again, and the rate saved
            var sweep = Regex.Matches(log, "converter (\\w+)|write slave=(\\d) reg=127 data=(\\w+)|read slave=1 reg").Cast<Match>().Select(m => m.Value.Replace("converter ", "")).ToList();
            int n = clsGlobal.broadcastCountToSend;
            var expected = new List<string>();
            for (int code = 2; code <= 7; code++)
                for (int i = 0; i < n; i++) expected.AddRange(new[] { "PBR" + code, "write slave=0 reg=127 data=0200" });
            expected.AddRange(new[] { "L", "SBR4", "PBR4", "read slave=1 reg" });
            int first = sweep.IndexOf("PBR2");
            Assert.Equal(expected, sweep.Skip(first).Take(expected.Count));
            Assert.Equal(19200, clsGlobal.commBaudRate);
            Assert.Contains("slave 2 baud 19200", log);
        }
        finally { clsGlobal.saveToAppConfig("commBaudRate", oldBaud); }
    }
}
