using System;
using System.Net;
using evraTor;
using Xunit;

// the database jobs of the service, against the SQL Server stand-in over the sample installation
public class DatabaseTests : IDisposable
{
    readonly StandIns s = new StandIns();

    public void Dispose() { s.Dispose(); }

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
    }
}
