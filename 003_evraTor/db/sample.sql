-- evraTor sample installation (T-SQL), run after schema.sql by the SQL Server stand-in:
--   tdsserver.py --init schema.sql --init sample.sql -v HOSTNAME=<this host name>
-- $(HOSTNAME) is this machine's host name. PC rows 1 and 2 both name it: main group 1 (UDP 11100)
-- runs as PC 1 and its backup group 2 (UDP 11101) as PC 2, so each side's shutdown request in Param
-- (1000000 + PC id) is its own row. Group 1 has one TCP
-- network (the controller stand-in on 127.0.0.1:5020) with two active controllers, slaves 1
-- and 2, and three commands in comSync1: two pending, one done.

INSERT INTO PC (ID, pc_name, extInfo) VALUES (1, '$(HOSTNAME)', Null);
INSERT INTO PC (ID, pc_name, extInfo) VALUES (2, '$(HOSTNAME)', Null);

INSERT INTO NetGroups (ID, PCID, isBackup, mainGroupID, udpListenPort, HeartBeatDate, CurrentPcID, CurrentMngByGroupID)
VALUES (1, 1, 0, 0, 11100, '20250101 00:00:00', 1, 1);
INSERT INTO NetGroups (ID, PCID, isBackup, mainGroupID, udpListenPort, HeartBeatDate, CurrentPcID, CurrentMngByGroupID)
VALUES (2, 2, 1, 1, 11101, '20250101 00:00:00', 2, 2);

INSERT INTO Network (ID, Port_Type, Phone, Port, Protocol, TimeoutPol, Timeout, Waiting, NetGroupID, Active,
    sendCommandInterval, pollCountBeforeSendCommand, sendCommandCountBeforePoll, commShortTimeOut,
    commOpenConnTimeout, doCleanBuffBeforeWriting, comToTcpType, doSendCommand, doPolling, PollOrder)
VALUES (1, 'TCP', '127.0.0.1:5020', 0, 0, 1000, 1000, 200, 1, 1, 100, 2, 2, 200, 1000, 0, 2, 1, 1, 1);

INSERT INTO Controller (ID, ID_NET, Active, ActiveExternal, PausePolling, Address, Type, PollingOK, doio, numPollingOnOneio, PollingPosition, pollOrder)
VALUES (1, 1, 1, Null, 0, 0, 1, 1, 1, 3, 1, 1);
INSERT INTO Controller (ID, ID_NET, Active, ActiveExternal, PausePolling, Address, Type, PollingOK, doio, numPollingOnOneio, PollingPosition, pollOrder)
VALUES (2, 1, 1, Null, 0, 1, 1, 1, 0, 1, 1, 2);

INSERT INTO comSync1 (DateCreated, LastUpdateDate, NetGroupID, NetID, CtlID, CmdType, CmdValue, CmdText, PendingKey, ObjStatus, LastResult, Dirty, Priority)
VALUES ('20250101 08:00:00', '20250101 08:00:00', 1, 1, 1, 1, 50, '', '', 1, Null, 1, 1);
INSERT INTO comSync1 (DateCreated, LastUpdateDate, NetGroupID, NetID, CtlID, CmdType, CmdValue, CmdText, PendingKey, ObjStatus, LastResult, Dirty, Priority)
VALUES ('20250101 08:00:01', '20250101 08:00:01', 1, 1, 2, 4, 115, '', '', 1, Null, 1, 2);
INSERT INTO comSync1 (DateCreated, LastUpdateDate, NetGroupID, NetID, CtlID, CmdType, CmdValue, CmdText, PendingKey, ObjStatus, LastResult, Dirty, Priority)
VALUES ('20250101 07:00:00', '20250101 07:30:00', 1, 1, 1, 1, 30, '0001', '', 3, 'OK', 0, 1);
