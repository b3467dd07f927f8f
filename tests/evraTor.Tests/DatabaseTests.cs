using System;
using System.IO;
using evraTor;
using Xunit;

// the database jobs of the service, against the SQL Server stand-in over the sample installation
public class DatabaseTests : IDisposable
{
    readonly StandIns s = new StandIns();

    public void Dispose() { s.Dispose(); }

    /// <summary>
    /// Reads every file under the application's Log folder into one string, so a check finds an
    /// entry whichever log file it went to.
    /// </summary>
    string log() { return string.Concat(Array.ConvertAll(Directory.GetFiles(Path.Combine(s.AppDir, "Log")), File.ReadAllText)); }

    [Fact]
    public void ReloadParamsLoadsTheGroupFromTheIniAndTheDatabase()
    {
        StandIns.SetConfig("myNetGroupID", "2");
        Assert.True(clsGlobal.reloadParams());
        Assert.Equal(2, clsGlobal.myNetGroupID);
        Assert.Equal(11101, clsGlobal.udpPortToListenOn);
        Assert.True(clsGlobal.isBackupGroup);
        Assert.Equal(1, clsGlobal.mainGroupID);
        Assert.Equal(2, clsGlobal.myPcID);
        Assert.Equal(1, clsGlobal.mainPCID);
        Assert.Equal(64, clsGlobal.systemProtocol);
        Assert.Contains("127.0.0.1," + s.SqlPort, clsGlobal.connectString);

        // the main group knows its backup's PC; a group whose PC is another machine is refused
        StandIns.SetConfig("myNetGroupID", "1");
        Assert.True(clsGlobal.reloadParams());
        Assert.Equal(1, clsGlobal.mainGroupID);
        Assert.Equal(2, clsGlobal.backupPCID);
        s.Execute("update PC set pc_name=@n where ID=1", "@n", "otherhost");
        // PC 1's new name no longer matches this machine, so reloadParams ends with myNetGroupID
        // 0; its return value is not checked.
        clsGlobal.reloadParams();
        Assert.Equal(0, clsGlobal.myNetGroupID);
    }

    [Fact]
    public void HeartBeatIsWrittenWhileTheRowIsOwnedAndReportsATakenRow()
    {
        Assert.True(clsGlobal.reloadParams());
        s.Execute("update Controller set Active=0");   // a group without nets: no bus is opened
        var group = new clsNetGroup();
        Assert.True(group.init(1));
        // Stopped so that the only heartbeat writes are the test's own calls.
        group.stopNetGroupTimer();
        // False means the row still names this PC and group; the call also writes today's
        // HeartBeatDate.
        Assert.False(group.updateHeartBeat());
        Assert.Equal(DateTime.Today, ((DateTime)s.Scalar("select HeartBeatDate from NetGroups where ID=1")).Date);
        s.Execute("update NetGroups set CurrentPcID=2, CurrentMngByGroupID=2 where ID=1");
        // True once another PC and group own row 1.
        Assert.True(group.updateHeartBeat());
    }

    [Fact]
    public void BackupTakesTheMainGroupAndSeesTheMainReclaimIt()
    {
        StandIns.SetConfig("myNetGroupID", "2");
        Assert.True(clsGlobal.reloadParams());
        var service = new clsService();
        service.takeOverMainGroup();
        Assert.True(clsGlobal.backupTookOver);
        // 22 is CurrentPcID 2 times 10 plus CurrentMngByGroupID 2: the backup wrote itself into
        // the main group's row.
        Assert.Equal(22L, Convert.ToInt64(s.Scalar("select CurrentPcID*10+CurrentMngByGroupID from NetGroups where ID=1")));
        Assert.Equal("1", s.Scalar("select Value from Param where ID=1000001"));
        Assert.Single(Directory.GetFiles(Path.Combine(s.AppDir, "serviceUIQueueIn"), "*.toDo"));
        // False while the backup holds the row; true after the main writes PC 1 and group 1 back.
        Assert.False(service.updateHeartBeatOfMainByBackup());
        s.Execute("update NetGroups set CurrentPcID=1, CurrentMngByGroupID=1 where ID=1");
        Assert.True(service.updateHeartBeatOfMainByBackup());
        // Resets the static flag so later tests do not start as taken over.
        clsGlobal.backupTookOver = false;
    }

    [Fact]
    public void ShutdownRequestIsWrittenAndDeletedThroughTheCommandBuilder()
    {
        Assert.True(clsGlobal.reloadParams());
        clsGlobal.shutDownMainApp();
        Assert.Equal("1", s.Scalar("select Value from Param where ID=1000001"));
        Assert.Equal(Environment.MachineName, s.Scalar("select Descr from Param where ID=1000001"));
        s.Execute("update Param set Value='0' where ID=1000001");
        // Run again after Value was reset to 0, the existing row goes back to 1, so a present row
        // is updated and not only inserted.
        clsGlobal.shutDownMainApp();
        Assert.Equal("1", s.Scalar("select Value from Param where ID=1000001"));
        Assert.True(clsGlobal.deleteRequestForShutDown(1));
        // A count of 0 shows the request was the only Param row.
        Assert.Equal(0L, Convert.ToInt64(s.Scalar("select count(*) from Param")));
    }

    [Fact]
    public void CommandRowMovesThroughItsStatuses()
    {
        Assert.True(clsGlobal.reloadParams());
        // as clsNet.updateBaudRateRow inserts and updates the baud-rate row, then as the group sends it
        var cmd = new clsWaitingCommands { UserRequestID = -1, WsRequestID = -1, ObjectStatus = 1, PendingKey = "Set'Baudrate", CmdText = "0200",
            CmdValue = 127, CmdType = 3, NetID = 1, NetGroupID = 1, LastUpdateDate = DateTime.Now, CreateDate = DateTime.Now, Priority = 6, Dirty = 1 };
        Assert.True(cmd.insert());
        string row = "select ObjStatus*1000+Dirty*100+RetryCounter from comSync1 where CmdValue=127";
        // 1100 is ObjStatus 1 times 1000, plus Dirty 1 times 100, plus RetryCounter 0.
        Assert.Equal(1100L, Convert.ToInt64(s.Scalar(row)));
        Assert.Equal("Set'Baudrate", s.Scalar("select PendingKey from comSync1 where CmdValue=127"));
        cmd = new clsWaitingCommands();
        // Reloads the inserted row by the values it was written with: 127, 3 and 1.
        Assert.True(cmd.init(127, 3, 1));
        cmd.CmdText = "0300";
        Assert.True(cmd.updateCommand());
        // 1200 means the status is still 1, Dirty is now 2 after updateCommand, and there are no
        // retries.
        Assert.Equal(1200L, Convert.ToInt64(s.Scalar(row)));
        Assert.True(cmd.init(127, 3, 1));
        Assert.True(cmd.updateCommandAnswer((int)clsGlobal.ModBusCommResult.MBUS_TIMEOUT));
        // 4201 means a timeout answer sets status 4, keeps Dirty 2 and counts one retry.
        Assert.Equal(4201L, Convert.ToInt64(s.Scalar(row)));
        Assert.True(cmd.updateCommandAnswer(0));
        // 3000 means an answer of 0 gives status 3 and clears both Dirty and the retry count.
        Assert.Equal(3000L, Convert.ToInt64(s.Scalar(row)));
    }

    [Fact]
    public void BadStatementIsLoggedNotThrown()
    {
        Assert.True(clsGlobal.reloadParams());
        // Both calls report failure through their result, false or the given default, and log the
        // statement instead of throwing.
        Assert.False(clsGlobal.cDB.executeBySql("update NoSuchTable set x=1"));
        Assert.Equal("dflt", clsGlobal.getValFromDB("select x from NoSuchTable", "dflt"));
        Assert.Contains("ERROR clsDB.executeBySqlDisconnected sql=update NoSuchTable", log());
        Assert.Contains("ERROR getDataSetBySql sql=select x from NoSuchTable", log());
    }
}
