-- evraTor database schema (T-SQL): every table and column the service reads or writes.
-- Run by the SQL Server stand-in at start (stubs/sqlserver: tdsserver.py --init schema.sql);
-- it drops and recreates the tables. comSync<n> is the command queue of net group n.

DROP TABLE IF EXISTS PC;
CREATE TABLE PC (
    ID int NOT NULL PRIMARY KEY,
    pc_name nvarchar(100) NOT NULL,
    extInfo nvarchar(4000) NULL
);

DROP TABLE IF EXISTS NetGroups;
CREATE TABLE NetGroups (
    ID int NOT NULL PRIMARY KEY,
    PCID int NOT NULL,
    isBackup int NOT NULL DEFAULT 0,
    mainGroupID int NULL,
    udpListenPort int NULL,
    HeartBeatDate datetime NULL,
    CurrentPcID int NULL,
    CurrentMngByGroupID int NULL
);

DROP TABLE IF EXISTS Network;
CREATE TABLE Network (
    ID int NOT NULL PRIMARY KEY,
    Port_Type nvarchar(10) NOT NULL,
    Phone nvarchar(50) NULL,
    Port int NULL,
    Protocol int NOT NULL DEFAULT 0,
    TimeoutPol int NULL,
    Timeout int NULL,
    Waiting int NULL,
    NetGroupID int NOT NULL,
    Redundant int NOT NULL DEFAULT 0,
    AlarmBus int NOT NULL DEFAULT 0,
    NetworkReflex int NOT NULL DEFAULT 0,
    Bus2ID int NOT NULL DEFAULT 0,
    BusNumber int NOT NULL DEFAULT 0,
    Active int NOT NULL DEFAULT 1,
    sendCommandInterval int NULL,
    pollCountBeforeSendCommand int NULL,
    sendCommandCountBeforePoll int NULL,
    commShortTimeOut int NULL,
    commOpenConnTimeout int NULL,
    doCleanBuffBeforeWriting int NULL,
    comToTcpType int NULL,
    doSendCommand int NOT NULL DEFAULT 1,
    doPolling int NOT NULL DEFAULT 1,
    PollOrder int NOT NULL DEFAULT 0
);

DROP TABLE IF EXISTS Controller;
CREATE TABLE Controller (
    ID int NOT NULL PRIMARY KEY,
    ID_NET int NOT NULL,
    Active int NOT NULL DEFAULT 1,
    ActiveExternal int NULL,
    PausePolling int NOT NULL DEFAULT 0,
    Address int NOT NULL,
    Type int NOT NULL,
    PollingOK int NOT NULL DEFAULT 1,
    doio int NOT NULL DEFAULT 0,
    numPollingOnOneio int NOT NULL DEFAULT 1,
    PollingPosition int NOT NULL DEFAULT 1,
    pollOrder int NOT NULL DEFAULT 0,
    FirmwareVersion nvarchar(50) NULL,
    HardwareVersion nvarchar(50) NULL,
    Future1 nvarchar(50) NULL
);

DROP TABLE IF EXISTS CRDHLD;
CREATE TABLE CRDHLD (
    ID int NOT NULL PRIMARY KEY,
    WaitForApproval bit NULL
);

DROP TABLE IF EXISTS comSync1;
CREATE TABLE comSync1 (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    DateCreated datetime NOT NULL,
    LastUpdateDate datetime NOT NULL,
    NetGroupID int NOT NULL,
    NetID int NOT NULL,
    CtlID int NOT NULL DEFAULT 0,
    CtlTableNum int NOT NULL DEFAULT 0,
    CtlTableIndex int NOT NULL DEFAULT 0,
    ObjDBType int NOT NULL DEFAULT 0,
    ObjDBID int NOT NULL DEFAULT 0,
    CmdType int NOT NULL,
    CmdValue int NOT NULL,
    CmdText nvarchar(4000) NULL,
    PendingKey nvarchar(100) NULL,
    ObjStatus int NOT NULL DEFAULT 1,
    LastResult nvarchar(1000) NULL,
    Dirty int NOT NULL DEFAULT 1,
    UserID int NOT NULL DEFAULT 0,
    WSID int NOT NULL DEFAULT 0,
    RetryCounter int NOT NULL DEFAULT 0,
    Priority int NOT NULL DEFAULT 0
);

DROP TABLE IF EXISTS Param;
CREATE TABLE Param (
    ID int NOT NULL PRIMARY KEY,
    Descr nvarchar(255) NULL,
    Value nvarchar(4000) NULL
);

DROP TABLE IF EXISTS AdminQueue;
CREATE TABLE AdminQueue (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    ExecOrder int NULL,
    ActionID int NULL,
    TypeID int NULL,
    CmdText nvarchar(1000) NULL,
    PcID int NULL,
    StatusID int NULL,
    RequesterID int NULL,
    ExpirationDate datetime NULL,
    CreationDate datetime NULL,
    LastUpdateDate datetime NULL,
    Info nvarchar(4000) NULL,
    Info1 nvarchar(4000) NULL,
    Info2 nvarchar(4000) NULL,
    Info3 nvarchar(4000) NULL,
    WaitOnCompletion bit NULL,
    CmdArguments nvarchar(1000) NULL,
    ExecutePath nvarchar(1000) NULL,
    SourcePath nvarchar(1000) NULL,
    UserName nvarchar(100) NULL,
    UserPassword nvarchar(100) NULL,
    SourceIP nvarchar(50) NULL,
    SourcePort nvarchar(10) NULL,
    ShortInfo nvarchar(255) NULL,
    GraceMinutes int NULL,
    RetryCount int NULL,
    RestartBeforeExecute bit NULL,
    WinP nvarchar(100) NULL,
    WinU nvarchar(100) NULL,
    WinDomainName nvarchar(100) NULL,
    AutoLogin bit NULL,
    RunOnStartup bit NULL,
    RunWithUI bit NULL,
    FileNotInDir bit NULL
);
