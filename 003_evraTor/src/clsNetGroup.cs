/*
 * Runs one network group: it loads the group's buses from the database into the shared
 * clsGlobal.netCol, starts their communication, and on a repeating timer pulls pending rows from
 * the group's comSync{id} table and hands each row to the bus it names. Requests to move a bus to
 * its bus2, or back, are queued in the static switch collections and carried out at the start of
 * each pending-command pass, between batches. init must run first: it clears the shared
 * collections, sets clsGlobal.myNetGroup, resets leftover comSync rows and starts the timer. The
 * timer does nothing until startCommunication sets communicationStarted. The heartbeat and
 * takeover methods use the NetGroups row to decide which PC manages the group.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Threading;
using System.Net.NetworkInformation;
using System.ServiceProcess;
using System.Timers;
using System.Net.Sockets;
using Microsoft.Win32;

namespace evraTor
{
    /// <summary>
    /// The timer state is kept per instance, but the switch queues are static and so shared by
    /// every instance; init clears them, so calling init again drops any queued switches.
    /// </summary>
    public class clsNetGroup
    {
        #region Instance Members
        /// <summary>
        /// Held by removeNetFromGroup, addNetToGroup and both bus switches when they add to or
        /// remove from clsGlobal.netCol; ContainsKey is checked again inside it.
        /// </summary>
        private object groupLock = new object();
        /// <summary>
        /// Held while addToColSwitchBus2 adds to switchToBus2Col, while a pass drains
        /// switchToBus2Col, and while due entries are removed from switchToBus1Col.
        /// </summary>
        private object groupLockSwitchCol = new object();

        //wait commands definitions
        public static Dictionary<int,int> switchToBus2Col  = new Dictionary<int,int>();
        /// <summary>
        /// Keyed by bus2ID; each entry is a bus now running on bus2 and is due to go back when
        /// returnNow is set or SwapBackToBus1DelayInSec has passed since startBus2Date.
        /// </summary>
        public static Dictionary<int, clsNetForBus2Info> switchToBus1Col = new Dictionary<int, clsNetForBus2Info>();
        /// <summary>
        /// Scratch map of due entries (bus2ID to bus1ID), filled while switchToBus1Col is
        /// enumerated and used afterwards, because removing from a Dictionary during its own
        /// foreach throws.
        /// </summary>
        public static Dictionary<int, int> switchToBus1ColToDelete = new Dictionary<int, int>(); 


        //wait commands definitions

        private DateTime lastComCheck;
        /// <summary>
        /// startCommunication only adds to it, once per net with IdConnect above 0; nothing in this
        /// class resets it.
        /// </summary>
        public int maxIdConnect;//max IdConnect within netCol

        /// <summary>
        /// Read from NetGroups.PCID; updateHeartBeat only refreshes the row while its CurrentPcID
        /// still equals this value.
        /// </summary>
        private int id; //netGroup ID
        private int pcID; //pc id to make sure i am the right group pc;
        /// <summary>
        /// init sets it to id for a main group and to the MainGroupID column for a backup;
        /// shortInit sets it only for a backup, so a main group loaded by shortInit keeps 0.
        /// </summary>
        private int mainGroupID; //ME ID when backup is activated
        /// <summary>
        /// Reused in turn for the NetGroups row and the network list; each method reads it only
        /// right after filling it.
        /// </summary>
        private DataSet dsNetGroupDataSet;
        /// <summary>
        /// True only while startCommunication walks the nets, so code running inside a net's
        /// startCommunication can tell the group start apart from later calls.
        /// </summary>
        public bool onGroupInit;//each net callsA REturnProc after initPortData, I need  to know if this is init sending or regular return proc 
        /// <summary>
        /// Config value in seconds, kept between 1 and 10000 by clsGlobal.betweenValues; the
        /// default "30" gives a 30000 ms timer interval, and the top value 10000 gives 10,000,000
        /// ms, which still fits an int.
        /// </summary>
        private int getPendingsIntervalInSeconds = clsGlobal.betweenValues(clsGlobal.oTi(clsGlobal.getFromAppConfig("getPendingsIntervalInSeconds","30")),1,10000);//get pendings timer interval

        /// <summary>
        /// A System.Timers.Timer raises Elapsed on a thread-pool thread, so the callback disables
        /// it while a pass runs and enables it again with the next interval.
        /// </summary>
        private System.Timers.Timer netGroupTimer;
        /// <summary>
        /// Set by doGetPendings when a request arrives during a pass; the pass's finally then
        /// shortens the next wait to 300 ms.
        /// </summary>
        private bool doTimerAgain = false;
        /// <summary>
        /// While set, the timer polls every 2000 ms until a pass that found rows is followed by a
        /// pass that finds none.
        /// </summary>
        private bool gotUdpRequest = false;
        /// <summary>
        /// Remembers that a pass found rows while gotUdpRequest was set, so the next empty pass can
        /// end the fast polling.
        /// </summary>
        private bool recFoundBefore = false;
        /// <summary>
        /// Re-entry guard: a tick that starts while it is set logs and returns without touching the
        /// timer.
        /// </summary>
        private bool inNetGroupTimerFunc;
        

        /// <summary>
        /// False until startCommunication has started every net; cleared by init and
        /// stopCommunication, so ticks return at once.
        /// </summary>
        private bool communicationStarted;
        /// <summary>
        /// True when NetGroups.isBackup is nonzero, as read by init or shortInit.
        /// </summary>
        private bool isBackupGroup;

        public bool IsBackupGroup
        {
            get { return isBackupGroup; }
        }
        #endregion

        #region Properties
        public int ID
        {
            get { return id; }
        }
        #endregion


        #region misc class functions
        //start timer
        private void startNetGroupTimer()
        {
            // Creates a new Timer each time it runs; init calls it from its finally, so the timer
            // starts even when init fails, and the first pass comes one full interval later, for
            // example 30 s with the default setting.
            try
            {
                netGroupTimer = new System.Timers.Timer();
                netGroupTimer.Elapsed += new ElapsedEventHandler(netGroupTimerFunction);
                netGroupTimer.Interval = getPendingsIntervalInSeconds * 1000;
                netGroupTimer.Enabled = true;
            }
            catch (Exception ex)
            {
                clsGlobal.logErr("ERROR clsNetGroup startNetGroupTimer",ex.Message);
            }
        }
        /// <summary>
        /// Only disables the timer, so a pass that is already running finishes; before init has
        /// created the timer the call throws, and the catch logs it.
        /// </summary>
        public void stopNetGroupTimer()
        {
            clsGlobal.logErr("StopNetGroupTimer group id=" + id.ToString(), "");
            try
            {
                netGroupTimer.Enabled = false;
            }
            catch (Exception ex)
            {
                clsGlobal.logErr("ERROR clsNetGroup stopNetGroupTimer",ex.Message);
            }
        }

        /// <summary>
        /// One pending-command pass: a bus health check at most every 30, then fetch and dispatch
        /// of pending rows for every bus, then the choice of the next interval.
        /// </summary>
        private void netGroupTimerFunction(object source, ElapsedEventArgs e)
        {
            bool batchRuns = false;
            try
            {
                // The do/while(false) runs once; its early returns still pass through finally.
                do
                {
                    // The timer stays enabled, so before startCommunication, and after
                    // stopCommunication, every tick ends here.
                    if (!communicationStarted) return;

                    // Catches a tick that was already queued, or a slow pass still running, when
                    // the next Elapsed fires.
                    if (inNetGroupTimerFunc)
                    {
                        clsGlobal.logErr("ERROR ********InNetGroupTimer********","");
                        return;
                    }

                    doTimerAgain = false;
                    // Setting the flag and disabling the timer before any work keeps a long pass
                    // from being overlapped by further ticks.
                    inNetGroupTimerFunc = true;
                    batchRuns = true;
                    netGroupTimer.Enabled = false;

                    //%%%%%Send Pendings
                    
                    if (clsGlobal.DateDiff(lastComCheck,DateTime.Now) >= 30)
                    {
                        // The time is stored before the check runs, so a check that throws is not
                        // tried again on every tick.
                        lastComCheck = DateTime.Now;
                        checkNetCommunication();
                    }

                    // -1 asks for pending rows of all buses; recFound is the number of rows
                    // fetched, at most clsGlobal.selectTopNumberOfPendingRecordsToSend.
                    int recFound = 0;
                    getWaitingCommandsToSend(-1, out recFound);


                    //&&&&Send Pendings

                    //%%%%set interval
                    if (gotUdpRequest)
                    {
                        // Example in UDP mode: a pass finds 5 rows, so recFoundBefore becomes true
                        // and the interval is 2000; the next pass finds 0, so both flags clear and
                        // the interval goes back to 30000 by default. A pass that finds 0 before
                        // any rows were found keeps 2000.
                        if (!recFoundBefore && recFound > 0)
                            recFoundBefore = true;

                        if (recFoundBefore && recFound == 0)
                        {
                            recFoundBefore = false;
                            gotUdpRequest = false;
                            netGroupTimer.Interval = getPendingsIntervalInSeconds * 1000;
                        }
                        else
                            netGroupTimer.Interval = 2000;
                    }
                    else
                        if (recFound == clsGlobal.selectTopNumberOfPendingRecordsToSend)
                            netGroupTimer.Interval = clsGlobal.getPendingsOnLoadIntervalInSeconds * 1000;
                        else
                            netGroupTimer.Interval = getPendingsIntervalInSeconds * 1000;
                    // Outside UDP mode a full batch, with recFound equal to the top limit, may
                    // leave rows behind, so the load interval getPendingsOnLoadIntervalInSeconds
                    // is used; a smaller batch uses the normal interval. Enabling again starts the
                    // countdown of the new value.
                    netGroupTimer.Enabled = true;
                    //&&&&set interval

                } while (false);
            }
            catch (Exception ex)
            {
                // The timer is enabled again after an error so polling goes on, with whatever
                // interval was last set.
                netGroupTimer.Enabled = true;
                clsGlobal.logErr("ERROR clsNetGroup netGroupTimerFunction", ex.Message);
            }
            finally
            {
                // Only the tick that ran the batch clears its flag; a dropped tick leaves it set.
                if (batchRuns) inNetGroupTimerFunc = false;
                // Runs after Enabled has been set true, so this 300 ms replaces the chosen
                // interval and, on an enabled System.Timers.Timer, restarts the countdown.
                if (doTimerAgain)
                    netGroupTimer.Interval = 300;
            }
        }

        /// <summary>
        /// Returns true only for a main group whose heartbeat update matched no NetGroups row,
        /// meaning CurrentPcID or CurrentMngByGroupID no longer point at this PC and group; a
        /// failed query or a backup group returns false.
        /// </summary>
        public bool updateHeartBeat()
        {
            bool takeOverOtherGroup = false;
            try
            {
                int updatedRec = -1;
                // SET NOCOUNT OFF keeps the affected-row count reported, and the check on
                // updatedRec below depends on it.
                string sql = @"SET NOCOUNT OFF update NetGroups set HeartBeatDate = '{0}' where id = {1} and CurrentPcID = {2} and CurrentMngByGroupID = {3}";
                // The date part has no separators (yyyyMMdd), a form SQL Server reads the same
                // under any language setting.
                sql = string.Format(sql, DateTime.Now.ToString("yyyyMMdd HH:mm:ss"),id,pcID,mainGroupID);
                bool suc = clsGlobal.cDB.executeBySql(sql, out updatedRec);
                if (!suc)
                {
                    clsGlobal.logErr("ERROR clsNetGroup updateHeartBeat executeBySql Sql=" + sql, "");
                    return takeOverOtherGroup;
                }
                // updatedRec starts at -1, so a successful call that reports no count is treated
                // the same as zero matched rows.
                if (updatedRec < 1)
                {
                    // Ids that were never set give false; this covers a main group loaded only by
                    // shortInit, whose mainGroupID stays 0.
                    if (pcID < 1 || mainGroupID < 1)
                        return false;
                    if (!isBackupGroup)
                        takeOverOtherGroup = true;
                    else
                        clsGlobal.logErr("ERROR clsNetGroup updateHeartBeat backup should not get to updateHeartBeat", "");
                }
            }
            catch (Exception ex)
            {
                clsGlobal.logErr("ERROR clsNetGroup updateHeartBeat", ex.Message);
            }
            return takeOverOtherGroup;
        }

        /// <summary>
        /// Asks for the next pass after oInterval ms, for example 500. If a pass is running, only
        /// doTimerAgain is set and that pass's finally picks 300 ms; before init the timer is null
        /// and the catch logs the error.
        /// </summary>
        public void doGetPendings(int oInterval,bool oFromUdp)
        {
            try
            {
                if (oFromUdp)
                    gotUdpRequest = true;
                if (inNetGroupTimerFunc)
                {
                    doTimerAgain = true;
                    return;
                }

                netGroupTimer.Interval = oInterval;
            }
            catch (Exception ex)
            {
                clsGlobal.logErr("ERROR clsNetGroup doGetPendings", ex.Message);
            }
        }
        /// <summary>
        /// Reads only isBackup, PCID and MainGroupID for oId, and touches neither netCol, the
        /// switch queues nor the timer; returns false when no NetGroups row exists.
        /// </summary>
        public bool shortInit(int oId)
        {
            id = oId;
            bool suc = false;
            try
            {
                clsDB cDB = new clsDB();
                string sql = "select isBackup, PCID, MainGroupID from NetGroups where ID = " + id.ToString();
                dsNetGroupDataSet = cDB.getDataSetBySql(sql);
                if (dsNetGroupDataSet.Tables.Count > 0)
                    if (dsNetGroupDataSet.Tables[0].Rows.Count > 0)
                    {
                        pcID = clsGlobal.oTi(dsNetGroupDataSet.Tables[0].Rows[0]["PCID"]);
                        isBackupGroup = clsGlobal.oTi(dsNetGroupDataSet.Tables[0].Rows[0]["isBackup"]) != 0;
                        if (isBackupGroup)
                            mainGroupID = clsGlobal.oTi(dsNetGroupDataSet.Tables[0].Rows[0]["MainGroupID"]);
                        suc = true;
                    }
            }
            catch (Exception ex)
            {
                clsGlobal.logErr("ERROR clsNetGroup shortInit ID=" + oId.ToString(), ex.Message);
            }
            return suc;
        }
        /// <summary>
        /// Loads the group from scratch and returns false if ids are missing, a net fails to load
        /// or an exception occurs; the timer is started in every case by the finally.
        /// </summary>
        public bool init(int oId)
        {
            id = oId;
            bool suc = true;

            try
            {
                // Both switch queues and the shared net collection are emptied first, so nothing
                // from an earlier load survives.
                switchToBus2Col.Clear();
                switchToBus1Col.Clear();
                clsGlobal.netCol.Clear();


                communicationStarted = false;
                inNetGroupTimerFunc = false;
                lastComCheck = DateTime.Now;
                // Registers this instance as the group other code reaches through
                // clsGlobal.myNetGroup.
                clsGlobal.myNetGroup = this;
                clsDB cDB = new clsDB();
                string sql = "select NetGroups.* from NetGroups where id = " + id.ToString();
                dsNetGroupDataSet = cDB.getDataSetBySql(sql);
                if (dsNetGroupDataSet.Tables.Count > 0)
                    if (dsNetGroupDataSet.Tables[0].Rows.Count > 0)
                    {
                        pcID = clsGlobal.oTi(dsNetGroupDataSet.Tables[0].Rows[0]["PCID"]);
                        isBackupGroup = clsGlobal.oTi(dsNetGroupDataSet.Tables[0].Rows[0]["isBackup"])!=0;
                        if (isBackupGroup)
                            mainGroupID = clsGlobal.oTi(dsNetGroupDataSet.Tables[0].Rows[0]["mainGroupID"]);
                        else
                            mainGroupID = id;
                    }
                // With no NetGroups row, pcID keeps its old value, 0 on a new instance, so init
                // stops here; the finally still starts the timer.
                if (pcID < 1 || mainGroupID < 1)
                {
                    clsGlobal.logErr("ERROR clsNetGroup init pcID=" + pcID.ToString() + " mainGroupID=" + mainGroupID.ToString(), "");
                    return false;
                }
                //load the active networks of this group
                sql = "select Network.*, n.Active bus2Active from Network left join  Network n on Network.bus2ID =  n.id where ((Network.busNumber=1 and Network.alarmBus = 1) or Network.id in (select distinct ID_NET from controller where active = 1)) And Network.NetGroupID = " + id.ToString() + " order by Network.PollOrder";
                // The candidates are alarm buses numbered 1 and buses with an active controller in
                // this group, in PollOrder; the self-join adds bus2Active, the Active flag of the
                // row's bus2.
                dsNetGroupDataSet = cDB.getDataSetBySql(sql);
                if (dsNetGroupDataSet.Tables.Count > 0)
                    if (dsNetGroupDataSet.Tables[0].Rows.Count > 0)
                    {
                        foreach (DataRow dr in dsNetGroupDataSet.Tables[0].Rows)
                        {
                            

                            bool swapWithBus2Now = false;
                            // A bus with BusNumber 0 that is not active, has a bus2, and whose
                            // bus2 is not active either is still loaded and then marked active.
                            if(clsGlobal.oTi(dr["Active"]) != 1 && clsGlobal.oTi(dr["Bus2ID"]) > 0 && clsGlobal.oTi(dr["BusNumber"]) == 0 && clsGlobal.oTi(dr["bus2Active"]) == 0)
                            {
                                swapWithBus2Now = true;
                            }

                            // MODEM port types are never loaded; other rows load when they are
                            // active, fall under the case above, or are alarm buses.
                            if (clsGlobal.oTs(dr["Port_type"]) != "MODEM")
                                if (clsGlobal.oTi(dr["Active"]) == 1 || swapWithBus2Now ||clsGlobal.oTi(dr["AlarmBus"]) == 1)
                                {
                                    int netToAdd = clsGlobal.oTi(dr["ID"]);
                                    clsNet cNet = new clsNet();
                                    suc = cNet.init(netToAdd);
                                    if (suc)
                                    {
                                        if (swapWithBus2Now)
                                        {
                                            // In that case setActive runs after a successful init
                                            // and before the net is added.
                                            cNet.setActive();
                                        }
                                        // netCol is keyed by Network ID; the bus switches later
                                        // keep this key even while the bus2 is in use.
                                        clsGlobal.netCol.Add(netToAdd, cNet);
                                    }
                                    else
                                    {
                                        clsGlobal.logErr("ERROR clsNetGroup clsNet.init netID=" + netToAdd.ToString(), "");
                                        suc = false;
                                    }
                                }
                        }
                        // Retry rows are queued only after netCol is filled, so each row can find
                        // its loaded bus, and only when at least one network row came back.
                        getWaitingRetryCommandsToSend();
                    }
                // Runs even when no network rows were found, so inactive bus1 lines with a bus2
                // are queued to return.
                fillSwitchBus1Col();

                //del leftovers;
                sql = string.Format(@"Delete from ComSync{0} where netID not in (select ID from network where NetGroupID = {0})",id);
                string delSql;
                bool delSuc;
                // Removes comSync rows whose net no longer belongs to this group.
                delSuc = clsGlobal.cDB.executeBySql(sql);
                if (!delSuc)
                    clsGlobal.logErr("ERROR clsNetGroup init executeBySql sql=" + sql, "");

                // Removes rows for controllers no longer on this group's nets; net-level rows,
                // where ctlID is 0, are kept.
                delSql = string.Format(@"Delete from ComSync{0} where ctlID <> 0 And ctlID not in (select controller.ID from controller inner join network on controller.ID_NET = network.ID where network.NetGroupID = {0})",id);
                delSuc = clsGlobal.cDB.executeBySql(delSql);
                if (!delSuc)
                    clsGlobal.logErr("ERROR clsNetGroup init executeBySql sql=" + delSql, "");

                // InJob rows, including those left by markCommandInJob, return to pending, so they
                // are tried again after this start.
                delSql = string.Format(@"update comSync{0} set ObjStatus  =  {1}  where ObjStatus = {2}",id,clsGlobal.objStatus_Pending,(int)clsWaitingCommands.ObjStatus.InJob);
                delSuc = clsGlobal.cDB.executeBySql(delSql);
                if (!delSuc)
                    clsGlobal.logErr("ERROR clsNetGroup init executeBySql sql=" + delSql, "");

                // Clears ActiveExternal for this group's controllers; the pending query skips a
                // controller whose ActiveExternal is set, except for rows with CmdValue 49.
                delSql = string.Format(@"update controller set ActiveExternal =  null where not(ActiveExternal is null) and ID_NET in (select id from Network where netGroupID = {0})",id);
                delSuc = clsGlobal.cDB.executeBySql(delSql);
                if (!delSuc)
                    clsGlobal.logErr("ERROR clsNetGroup init executeBySql sql=" + delSql, "");
                //&&&del leftovers;

            }
            catch (Exception ex)
            {
                // Any exception during loading or cleanup makes init report failure, and the timer
                // is still started below.
                suc = false;
                clsGlobal.logErr("ERROR clsNetGroup init ID=" + oId.ToString(), ex.Message);
            }
            finally
            {
                // The timer starts even on the early return for missing ids, but does nothing
                // until communicationStarted is set.
                startNetGroupTimer();
            }
            return suc;
        }

        /// <summary>
        /// Queues every inactive, non-MODEM bus of this group with BusNumber equal to
        /// clsGlobal.busNumber0 and a bus2, with returnNow set, so the first pass switches each one
        /// to bus1.
        /// </summary>
        private void fillSwitchBus1Col()
        {
            try
            {
                clsDB cDB = new clsDB();
                string sql = string.Format(@"Select * from Network Where (NetgroupID={0}) and (bus2ID > 0) and (BusNumber = {1}) and ([Active] = 0) and (Port_Type <> 'MODEM')", id, clsGlobal.busNumber0.ToString());
                DataSet dsTemp = cDB.getDataSetBySql(sql);
                if (dsTemp.Tables.Count > 0)
                    if (dsTemp.Tables[0].Rows.Count > 0)
                        foreach (DataRow dr in dsTemp.Tables[0].Rows)
                        {
                            addToColSwitchBus1Now(clsGlobal.oTi(dr["ID"]),clsGlobal.oTi(dr["bus2ID"]));
                        }
            }
            catch (Exception ex)
            {
                clsGlobal.logErr("ERROR clsNetGroup fillSwitchBus1Col groupID=" + id.ToString(), ex.Message);
            }
        }

        /// <summary>
        /// Static and unlocked; keyed by bus2ID, a new entry replaces any earlier one for the same
        /// bus2, and returnNow makes it due on the next pass.
        /// </summary>
        private static void addToColSwitchBus1Now(int oNetID, int oBus2ID)
        {
            try
            {
                clsNetForBus2Info cNetForBus2 = new clsNetForBus2Info();
                cNetForBus2.bus1ID = oNetID;
                cNetForBus2.bus2ID = oBus2ID;
                cNetForBus2.startBus2Date = DateTime.Now;
                cNetForBus2.returnNow = true;
                if (switchToBus1Col.ContainsKey(cNetForBus2.bus2ID))
                    switchToBus1Col.Remove(cNetForBus2.bus2ID);
                switchToBus1Col.Add(cNetForBus2.bus2ID, cNetForBus2);
            }
            catch (Exception ex)
            {
                clsGlobal.logErr("ERROR clsNetGroup addToColSwitchBus1Now bus1ID=" + oNetID.ToString(), ex.Message);
            }
        }

        /// <summary>
        /// Loads rows with dirty &gt; 0 that wait for retry, oldest first within each priority,
        /// into each loaded bus's retry queue with clsGlobal.noCommResult; a row whose bus is not
        /// loaded is set to InJob, which the next init resets to pending.
        /// </summary>
        public bool getWaitingRetryCommandsToSend()
        {
            bool suc = true;
            try
            {
                clsDB cDB = new clsDB();
                string sql = string.Format(@"select * from comSync{0} where dirty > 0  and ObjStatus  = {1} order by priority,LastUpdateDate", id, clsGlobal.objStatus_FailedWaitingForRetry);
                DataSet dsTemp = cDB.getDataSetBySql(sql);
                if (dsTemp.Tables.Count > 0)
                    if (dsTemp.Tables[0].Rows.Count > 0)
                        foreach (DataRow dr in dsTemp.Tables[0].Rows)
                        {
                            // netID is read before init so a failed row can still be logged with
                            // its net.
                            int netID = clsGlobal.oTi(dr["netID"]);
                            clsWaitingCommands cWaitCmd = new clsWaitingCommands();
                            suc = cWaitCmd.init(dr);
                            if (suc)
                            {
                                if (clsGlobal.netCol.ContainsKey(netID))
                                {
                                    clsGlobal.netCol[netID].addCommandToRetryQueue(cWaitCmd, clsGlobal.noCommResult);

                                }
                                else
                                {
                                    markCommandInJob(cWaitCmd);
                                }

                            }
                            else
                            {
                                clsGlobal.logErr("ERROR clsNetGroup getWaitingRetryCommandsToSend cWaitCmd.init netID=" + netID.ToString(), "");
                                suc = false;
                            }
                        } //foreach ds row

            }
            catch (Exception ex)
            {
                clsGlobal.logErr("ERROR clsNetGroup getWaitingRetryCommandsToSend ID=" + id.ToString(), ex.Message);
            }
            return suc;
        }

        

        /// <summary>
        /// Each call first applies queued bus2 switches, then the due returns to bus1, and only
        /// then fetches pending rows; recFound is the number of rows fetched, even when some fail
        /// to load.
        /// </summary>
        public bool getWaitingCommandsToSend(int oNetID,out int recFound)
        {
            if (clsGlobal.sendCommandsToDebugMonitor)
                clsGlobal.logErr("<------------------getWaitingCommandsToSend--------------->", "");
            recFound = 0;
            bool suc = true;
            try
            {
                #region process switchStuff
                //deal with switch bus2
                lock (groupLockSwitchCol)
                {
                    // The whole drain runs under the lock, so addToColSwitchBus2 waits until it
                    // ends; each switchToBus2 call also records a new entry in switchToBus1Col.
                    foreach(KeyValuePair<int,int> switchToBus2Vals in switchToBus2Col)
                    {
                        switchToBus2(switchToBus2Vals.Key,switchToBus2Vals.Value);
                    }
                    switchToBus2Col.Clear();
                }
                //deal with switch bus1
                foreach (KeyValuePair<int, clsNetForBus2Info> switchToBus1Vals in switchToBus1Col)
                {
                    // Entries made by switchToBus2 in this same pass have returnNow false and a
                    // start time of now, so they are not due; for example, with a delay of 600 an
                    // entry becomes due once more than 600 has passed.
                    if (switchToBus1Vals.Value.returnNow || clsGlobal.DateDiff(switchToBus1Vals.Value.startBus2Date, DateTime.Now) > clsGlobal.SwapBackToBus1DelayInSec)
                    {
                        switchToBus1(switchToBus1Vals.Value.bus1ID, switchToBus1Vals.Value.bus2ID);
                        switchToBus1ColToDelete.Add(switchToBus1Vals.Value.bus2ID, switchToBus1Vals.Value.bus1ID);
                    }
                }
                // Due entries are removed only after the scan, from the scratch map, because the
                // foreach above cannot change switchToBus1Col.
                lock (groupLockSwitchCol)
                {
                    foreach (KeyValuePair<int, int> switchToBus1ColToDeleteval in switchToBus1ColToDelete)
                    {
                        switchToBus1Col.Remove(switchToBus1ColToDeleteval.Key);
                    }
                    switchToBus1ColToDelete.Clear();
                }
                #endregion


                clsDB cDB = new clsDB();
                // The limit goes straight into the SQL text, for example 50 gives "select top 50".
                string top = clsGlobal.selectTopNumberOfPendingRecordsToSend.ToString();
                string sql = "";
                // A row passes when it is dirty, pending and for the requested net (any net when
                // oNetID is -1), is not joined to a CRDHLD row with WaitForApproval set (the join
                // applies only to ObjDBType 15 or 16), and is net-level or for an active
                // controller whose ActiveExternal is null, unless CmdValue is 49; ID breaks ties
                // so the order is stable.
                sql = "select top {0} comSync{1}.*, " + 
                        " Controller.Active, Controller.ActiveExternal," + 
                        " CRDHLD.WaitForApproval " +
                        " from comSync{1} " +
                        " left join Controller on comSync{1}.CtlID = Controller.ID " +
                        " left join CRDHLD on " +
                        " comSync{1}.objdbid = CRDHLD.ID and (comSync{1}.ObjDBType = 15 or comSync{1}.ObjDBType = 16) " +
                        " where (WaitForApprovaL IS NULL OR WaitForApprovaL = 0) AND  ( comSync{1}.dirty > 0  and ObjStatus  = {2} and (netID = {3} OR -1 = {3})) " +
                        " and (ctlID = 0 or (Active = 1 and (ActiveExternal is null OR CmdValue = 49))) order by comSync{1}.priority, comSync{1}.LastUpdateDate, comSync{1}.ID";
                sql= string.Format(sql,top, id,clsGlobal.objStatus_Pending,oNetID);

                DataSet dsTemp = cDB.getDataSetBySql(sql);
                if (dsTemp.Tables.Count > 0)
                    if (dsTemp.Tables[0].Rows.Count > 0)
                    {
                        recFound = dsTemp.Tables[0].Rows.Count;
                    foreach (DataRow dr in dsTemp.Tables[0].Rows)
                        {

                            clsWaitingCommands cWaitCmd = new clsWaitingCommands();
                            suc = cWaitCmd.init(dr);
                            if (suc)
                            {
                                //process maintenance commands
                                if (cWaitCmd.CmdType == (int)clsWaitingCommands.CommandTypes.Maintenance)
                                {
                                    // Maintenance rows are carried out by the group itself and
                                    // never queued on a net.
                                    handleMaintenanceCommands(cWaitCmd);
                                }
                                // command not for controller
                                else
                                    if (cWaitCmd.CtlID == 0)
                                    {
                                        // A baud-rate row goes to its bus through changeBaudRate
                                        // rather than the normal queue.
                                        if (cWaitCmd.CmdValue == (short)clsWaitingCommands.CommandValues.BaudRate)
                                        {
                                            if (clsGlobal.netCol.ContainsKey(cWaitCmd.NetID))
                                            {
                                                clsGlobal.netCol[cWaitCmd.NetID].changeBaudRate(cWaitCmd);
                                            }
                                            else
                                            {
                                                markCommandInJob(cWaitCmd);
                                            }
                                        }
                                        else
                                        {
                                            //jump on all net broadcasts together
                                            long newIdValue = -1000000;
                                            // A broadcast is queued broadcastCountToSend times:
                                            // with 3, copies with Ids -1000001 and -1000002 come
                                            // first and the DB row itself comes last. With a count
                                            // of 0 nothing is queued and the row stays pending.
                                            // When the bus is not loaded, only the first
                                            // markCommandInJob changes the row.
                                            for (int cnt = 0; cnt < clsGlobal.broadcastCountToSend; cnt++)
                                            {
                                                if (clsGlobal.netCol.ContainsKey(cWaitCmd.NetID))
                                                {
                                                    if (cnt == clsGlobal.broadcastCountToSend - 1)
                                                        clsGlobal.netCol[cWaitCmd.NetID].addNetColWaitingCommands(cWaitCmd, true);
                                                    else
                                                    {
                                                        // A copy carries only the text, value, type, pending
                                                        // key and priority, and FromDB false; its negative
                                                        // Id matches no comSync row.
                                                        clsWaitingCommands wc = new clsWaitingCommands();
                                                        newIdValue--;
                                                        wc.Id = (int)newIdValue;
                                                        wc.FromDB = false;
                                                        wc.CmdText = cWaitCmd.CmdText;
                                                        wc.CmdValue = cWaitCmd.CmdValue;
                                                        wc.CmdType = cWaitCmd.CmdType;
                                                        wc.PendingKey = cWaitCmd.PendingKey;
                                                        wc.Priority = cWaitCmd.Priority;
                                                        clsGlobal.netCol[cWaitCmd.NetID].addNetColWaitingCommands(wc, true);

                                                    }
                                                }
                                                else
                                                {
                                                    markCommandInJob(cWaitCmd);
                                                }
                                            } //foret each potential broadcast
                                        }
                                    }
                                    else
                                        if (clsGlobal.netCol.ContainsKey(cWaitCmd.NetID))
                                            clsGlobal.netCol[cWaitCmd.NetID].addNetColWaitingCommands(cWaitCmd, true);
                                        else
                                        {
                                            // A controller row whose bus is not loaded is set
                                            // aside as InJob.
                                            markCommandInJob(cWaitCmd);
                                        }

                                // After each row, checkTimer is called on the row's bus if it is
                                // loaded, including after maintenance rows.
                                if (clsGlobal.netCol.ContainsKey(cWaitCmd.NetID))
                                    clsGlobal.netCol[cWaitCmd.NetID].checkTimer();
                                    
                            } //init success
                            else
                            {
                                // Logs the raw netID of the row that failed to load; suc then
                                // reports failure, unless a later row loads and sets it back to
                                // true.
                                clsGlobal.logErr("ERROR clsNetGroup getWaitingCommandsToSend cWaitCmd.init netID=" + dr["netID"].ToString(), "");
                                suc = false;
                            }

                        } //foreach ds row

                    } //recs in ds

            }
            catch (Exception ex)
            {
                clsGlobal.logErr("ERROR clsNetGroup getWaitingCommandsToSend ID=" + id.ToString(), ex.Message);
            }
            return suc;
        }


        /// <summary>
        /// Sets a pending command to status 2 (InJob) with "Net not active" when its bus is not
        /// loaded. init sets status-2 rows back to pending on the next start.
        /// </summary>
        private void markCommandInJob(clsWaitingCommands cWaitCmd)
        {
            try
            {
                // The ObjStatus condition changes only rows that are still pending, so repeated
                // calls for the same row, or calls for copies with negative Ids, update nothing.
                string sql = @"update comSync{0} set ObjStatus  =  {1} , LastResult='Net not active' where id = {2} and ObjStatus  =  {3}  ";
                sql = string.Format(sql, id, (int)clsWaitingCommands.ObjStatus.InJob, cWaitCmd.Id,clsGlobal.objStatus_Pending);
                bool suc = clsGlobal.cDB.executeBySql(sql);
                if (!suc)
                    clsGlobal.logErr("ERROR clsNetGroup markCommandInJob executeBySql comSync.ID=" + cWaitCmd.Id.ToString(), "");
            }
            catch (Exception ex)
            {
                clsGlobal.logErr("ERROR clsNetGroup markCommandInJob Exeption",ex.Message);
            }
        }

        /// <summary>
        /// ReloadNetwork answers 0 on success and 1 on failure; the other two commands answer 0 for
        /// any text. They index netCol directly, so a net that is not loaded throws
        /// KeyNotFoundException, which is logged, and no answer is written.
        /// </summary>
        private void handleMaintenanceCommands(clsWaitingCommands oCwaitCmd)
        {
            try
            {
                if (oCwaitCmd.CmdValue == (short)clsWaitingCommands.CommandValues.ReloadNetwork)
                {
                    bool suc = reloadNetwork(oCwaitCmd.NetID);
                    oCwaitCmd.updateCommandAnswer(suc ? 0 : 1);
                }
                else if (oCwaitCmd.CmdValue == (short)clsWaitingCommands.CommandValues.StopStartPolling)
                {
                    if (oCwaitCmd.CmdText == "01")
                    {
                        clsGlobal.netCol[oCwaitCmd.NetID].startPolling();
                    }
                    else if (oCwaitCmd.CmdText == "02")
                    {
                        clsGlobal.netCol[oCwaitCmd.NetID].stopPolling();
                    }
                    oCwaitCmd.updateCommandAnswer(0);
                }
                else if (oCwaitCmd.CmdValue == (short)clsWaitingCommands.CommandValues.SwitchBus2Bus1)
                {
                    if (oCwaitCmd.CmdText == "01")
                    {
                        // "01" queues an immediate return to bus1 under the net's bus2ID. Called
                        // during a pass, doGetPendings only sets doTimerAgain, so the next pass
                        // comes after 300 ms.
                        addToColSwitchBus1Now(oCwaitCmd.NetID, clsGlobal.netCol[oCwaitCmd.NetID].bus2ID);
                        doGetPendings(500,false);
                    }
                    else if (oCwaitCmd.CmdText == "02")
                    {
                        // "02" queues a switch to bus2 only when the loaded net has a bus2;
                        // addToColSwitchBus2 then asks for the next pass itself.
                        if (clsGlobal.netCol[oCwaitCmd.NetID].bus2ID > 0)
                            addToColSwitchBus2(oCwaitCmd.NetID, clsGlobal.netCol[oCwaitCmd.NetID].bus2ID);
                    }
                    oCwaitCmd.updateCommandAnswer(0);
                }

            }
            catch (Exception ex)
            {
                clsGlobal.logErr("ERROR clsNetGroup handleMaintenanceCommands Exeption", ex.Message);
            }
        }

        /// <summary>
        /// onGroupInit is true while each net's startCommunication runs; communicationStarted is
        /// set only after every net has started, which lets timer ticks work. An exception leaves
        /// onGroupInit true and returns false.
        /// </summary>
        public bool startCommunication()
        {
            bool suc = true;
            try
            {
                onGroupInit = true;
                foreach (KeyValuePair<int,clsNet> entry in clsGlobal.netCol)
                {
                    entry.Value.startCommunication();
                    if (entry.Value.IdConnect > 0)
                        maxIdConnect++;
                }
                communicationStarted = true;
                onGroupInit = false;
            }
            catch (Exception ex)
            {
                clsGlobal.logErr("ERROR clsNetGroup startPolling", ex.Message);
                suc = false;
            }
            return suc;
        }

        /// <summary>
        /// Reloads each net that has been silent for more than 60 since LastNetComDate while
        /// polling is on with an interval under 60000; nets that poll every 60000 or more are left
        /// alone.
        /// </summary>
        public bool checkNetCommunication()
        {
            bool suc = true;
            try
            {
                List<int> netToReload = new List<int>();
                foreach (KeyValuePair<int, clsNet> entry in clsGlobal.netCol)
                {
                    if (clsGlobal.DateDiff(entry.Value.LastNetComDate, DateTime.Now) > 60 && entry.Value.PollingInterval < 60000 && entry.Value.PollingIsOn)
                        netToReload.Add(entry.Key);
                }

                // Keys are collected first because reloadNetwork removes and re-adds netCol
                // entries (a bus2 stands under its bus1's key). Doing that inside the foreach
                // would break the enumeration.
                for (int cnt = 0; cnt < netToReload.Count; cnt++)
                {
                    clsGlobal.logErr("ERROR clsNetGroup checkNetCommunication ********reloadNet******** id=" + netToReload[cnt], "");
                    reloadNetwork(netToReload[cnt]);
                }
            }
            catch (Exception ex)
            {
                clsGlobal.logErr("ERROR clsNetGroup checkNetCommunication", ex.Message);
                suc = false;
            }
            return suc;
        }
        /// <summary>
        /// communicationStarted is cleared first so timer ticks return early; the timer itself
        /// keeps running.
        /// </summary>
        public bool stopCommunication()
        {
            clsGlobal.logErr("stopCommunication group id=" + id.ToString(), "");
            bool suc = true;
            try
            {
                communicationStarted = false;
                foreach (KeyValuePair<int, clsNet> entry in clsGlobal.netCol)
                {
                    entry.Value.stopCommunication();
                }
            }
            catch (Exception ex)
            {
                clsGlobal.logErr("ERROR clsNetGroup stopPolling", ex.Message);
                suc = false;
            }
            return suc;
        }

        /// <summary>
        /// The net is stopped before it is removed, and ContainsKey is checked again under the
        /// lock; an unknown net gives true.
        /// </summary>
        public bool removeNetFromGroup(int oNetID)
        {
            bool suc = true;
            try
            {
                if (clsGlobal.netCol.ContainsKey(oNetID))
                {
                    clsGlobal.netCol[oNetID].stopCommunication();
                    lock (groupLock)
                    {
                        if (clsGlobal.netCol.ContainsKey(oNetID))
                            clsGlobal.netCol.Remove(oNetID);
                    }
                }
            }
            catch (Exception ex)
            {
                suc = false;
                clsGlobal.logErr("ERROR clsNetGroup removeNetFromGroup ID=" + oNetID.ToString(), ex.Message);
            }
            return suc;
        }

        /// <summary>
        /// {1} is the group id that names the table and {0} the net, so only this group's comSync
        /// table changes.
        /// </summary>
        public bool deleteRowsFromComSync(int oNetID)
        {
            bool suc = true;
            try
            {
                string sql = string.Format(@"Delete from ComSync{1} where NetID = {0}",oNetID,id);
                suc = clsGlobal.cDB.executeBySql(sql);
                if (!suc)
                    clsGlobal.logErr("ERROR clsNetGroup removeRowsFromComSync executeBySql ID=" + oNetID.ToString(), "");
            }
            catch (Exception ex)
            {
                suc = false;
                clsGlobal.logErr("ERROR clsNetGroup removeRowsFromComSync ID=" + oNetID.ToString(), ex.Message);
            }
            return suc;
        }

        /// <summary>
        /// Moves all of this group's comSync rows from oOldNetID to oNewNetID; statuses are left as
        /// they are.
        /// </summary>
        public bool updateRowsOfComSync(int oOldNetID, int oNewNetID)
        {
            bool suc = true;
            try
            {
                string sql = string.Format(@"update ComSync{1} set NetID = {2} where NetID = {0}", oOldNetID, id, oNewNetID);
                suc = clsGlobal.cDB.executeBySql(sql);
                if (!suc)
                    clsGlobal.logErr("ERROR clsNetGroup updateRowsOfComSync executeBySql oldNetID=" + oOldNetID.ToString()
                                        + " newNetID=" + oNewNetID.ToString() ,"");
            }
            catch (Exception ex)
            {
                suc = false;
                clsGlobal.logErr("ERROR clsNetGroup updateRowsOfComSync oldNetID=" + oOldNetID.ToString(), ex.Message);
            }
            return suc;
        }

        /// <summary>
        /// A bus is added only if it belongs to this group and has an active controller or is an
        /// alarm bus, as init loads them. Otherwise nothing is added and the method returns true.
        /// </summary>
        public bool addNetToGroup(int oNetID)
        {
            bool suc = true;
            try
            {
                clsDB cDB = new clsDB();
                string sql = string.Format(@"select top 1 * from Network where ID={0} and NetgroupID={1} and ((Network.busNumber=1 and Network.alarmBus = 1) or Network.id in (select distinct ID_NET from controller where active = 1))"
                                        , oNetID.ToString(), id.ToString());
                DataSet dsTemp = cDB.getDataSetBySql(sql);

                if (dsTemp.Tables.Count > 0)
                    if (dsTemp.Tables[0].Rows.Count > 0)
                    {
                        clsNet cNet = new clsNet();
                        suc = cNet.init(oNetID);

                        if (suc)
                        {
                            lock (groupLock)
                            {
                                // Add throws if the net is already loaded, which the catch turns
                                // into false; reloadNetwork removes the net first to avoid that.
                                clsGlobal.netCol.Add(oNetID, cNet);
                            }                            
                            // Clears ActiveExternal for this net's controllers, as init does for
                            // the whole group, so their rows pass the pending query.
                            string delSql = string.Format(@"update controller set ActiveExternal =  null where not(ActiveExternal is null) and ID_NET = {0}", oNetID);
                            bool delSuc = clsGlobal.cDB.executeBySql(delSql);
                            if (!delSuc)
                                clsGlobal.logErr("ERROR clsNetGroup addNetToGroup executeBySql sql=" + delSql, "");
                            // markNetCommandsToDo runs before startCommunication, on the instance
                            // stored in netCol.
                            clsGlobal.netCol[oNetID].markNetCommandsToDo();
                            clsGlobal.netCol[oNetID].startCommunication();
                        }
                        else
                        {
                            clsGlobal.logErr("ERROR clsNetGroup addNetToGroup clsNet.init netID=" + oNetID.ToString(), "");
                            suc = false;
                        }
                    }

            }
            catch (Exception ex)
            {
                suc = false;
                clsGlobal.logErr("ERROR clsNetGroup addNetToGroup ID=" + oNetID.ToString(), ex.Message);
            }
            return suc;
        }

        /// <summary>
        /// Returns addNetToGroup's result, since the result of removeNetFromGroup is overwritten. A
        /// net that no longer qualifies is removed and not added back, and the call still returns
        /// true.
        /// </summary>
        public bool reloadNetwork(int oNetID)
        {
            bool suc = true;
            try
            {
                if (clsGlobal.netCol.ContainsKey(oNetID) && clsGlobal.sendCommandsToDebugMonitor)
                {
                    clsGlobal.netCol[oNetID].DebugNetPrint("Reload network (before)");
                }

                suc = removeNetFromGroup(oNetID);

                suc = addNetToGroup(oNetID);

                if (clsGlobal.netCol.ContainsKey(oNetID) && clsGlobal.sendCommandsToDebugMonitor)
                {
                    clsGlobal.netCol[oNetID].DebugNetPrint("Reload network (after)");
                }


            }
            catch (Exception ex)
            {
                suc = false;
                clsGlobal.logErr("ERROR clsNetGroup reloadNetwork ID=" + oNetID.ToString(), ex.Message);
            }
            return suc;

        }

        /// <summary>
        /// On a successful update it clears clsGlobal.backupTookOver, shuts down the backup
        /// application, deletes the shutdown request for clsGlobal.mainPCID and starts the
        /// application through clsAdminQueue; on failure it only logs.
        /// </summary>
        public void takeOverBackupGroup()
        {
            try
            {
                clsGlobal.logErr("*******clsNetGroup TakeOverBackupGroup*******","");
                //update the database
                string sql = @"update NetGroups set HeartBeatDate = '{0}', CurrentPcID = {1}, CurrentMngByGroupID = {2} where id = {3}";
                // {3} is mainGroupID, so the row written is the main group's, with CurrentPcID set
                // to this PC and CurrentMngByGroupID to the main group; for a main group,
                // mainGroupID equals id.
                sql = string.Format(sql, DateTime.Now.ToString("yyyyMMdd HH:mm:ss"), pcID, mainGroupID,mainGroupID);
                bool suc = clsGlobal.cDB.executeBySql(sql);
                if (!suc)
                {
                    clsGlobal.logErr("ERROR clsNetGroup takeOverBackupGroup executeBySql Sql=" + sql, "");
                }
                else
                {
                    clsGlobal.backupTookOver = false;
                    clsGlobal.shutDownBackupApp();
                    clsGlobal.deleteRequestForShutDown(clsGlobal.mainPCID);                    
                    clsAdminQueue admq = new clsAdminQueue();
                    admq.startApplication();
                }
            }
            catch (Exception ex)
            {
                clsGlobal.logErr("ERROR clsNetGroup takeOverBackupGroup",ex.Message);
            }
        }

        
        /// <summary>
        /// The bus2 net is stored under the bus1 key oNetID, so later code, including switchToBus1,
        /// reaches it by the bus1 ID.
        /// </summary>
        private void switchToBus2(int oNetID, int oBus2ID)
        {
            try
            {
                clsGlobal.logErr("*******SwitchToBus2 bus1ID=" + oNetID.ToString() + " bus2ID=" + oBus2ID.ToString() + "*******","");

                //stop bus1
                if (clsGlobal.netCol.ContainsKey(oNetID))
                {
                    clsGlobal.netCol[oNetID].stopCommunication();
                    clsGlobal.netCol[oNetID].setNotActive();
                    lock (groupLock)
                        if (clsGlobal.netCol.ContainsKey(oNetID))
                            clsGlobal.netCol.Remove(oNetID);
                }
                else
                {
                    clsGlobal.logErr("ERROR clsNetGroup.SwitchToBus2 clsGlobal.netCol does not contain netID=" + oNetID.ToString(), "");
                }

                //update comSync status of the bus1 commands
                string sql = @"update comSync{0} set objStatus = {1} where netID = {2} and objStatus <> {3} ";
                // Rows of the bus, keyed by the bus1 net ID, go back to pending except
                // SentButInsertFailed rows, so the bus2 net picks them up.
                sql = string.Format(sql,id, clsGlobal.objStatus_Pending, oNetID,clsGlobal.objStatus_SentButInsertFailed);
                bool suc = clsGlobal.cDB.executeBySql(sql);
                if (!suc)
                    clsGlobal.logErr("ERROR clsNetGroup switchToBus2 executeBySql sql=" + sql, "");                

                //prepare for communication on bus2
                clsNet cNet = new clsNet();
                bool initOK = cNet.init(oBus2ID);
                if (initOK)
                {
                    lock (groupLock)
                        clsGlobal.netCol.Add(oNetID, cNet);
                    clsGlobal.netCol[oNetID].setActive();
                    clsGlobal.netCol[oNetID].startCommunication();
                    clsGlobal.netCol[oNetID].logSwapToBus2();
                }
                else
                {
                    clsGlobal.logErr("ERROR clsNetGroup.SwitchToBus2 clsNet.init netID=" + oBus2ID.ToString(), "");
                    suc = false;
                }
                // The bus2 period is recorded with returnNow false, so the return to bus1 comes
                // after SwapBackToBus1DelayInSec; the entry is added even when bus2 init failed.
                if(switchToBus1Col.ContainsKey(oBus2ID))
                    switchToBus1Col.Remove(oBus2ID);
                clsNetForBus2Info cNetForBus2 = new clsNetForBus2Info{bus1ID=oNetID,bus2ID=oBus2ID,startBus2Date=DateTime.Now,returnNow=false};
                switchToBus1Col.Add(oBus2ID, cNetForBus2);

            }
            catch (Exception ex)
            {
                clsGlobal.logErr("ERROR clsNetGroup SwithToBus2 NetID=" + oNetID.ToString() + " oBus2ID=" + oBus2ID.ToString(), ex.Message);
            }
        }
        /// <summary>
        /// netCol[oNetID] holds the bus2 net at this point; it is stopped, marked not active and
        /// removed, and then a fresh net for the bus1 ID is loaded. oBus2ID appears only in the
        /// logs.
        /// </summary>
        private void switchToBus1(int oNetID, int oBus2ID)
        {
            try
            {
                clsGlobal.logErr("*******switchToBus1 bus1ID=" + oNetID.ToString() + " bus2ID=" + oBus2ID.ToString() + "*******","");

                //stop bus1 PollingInterval
                if (clsGlobal.netCol.ContainsKey(oNetID))
                {
                    clsGlobal.netCol[oNetID].stopCommunication();
                    clsGlobal.netCol[oNetID].setNotActive();
                    lock (groupLock)
                        if (clsGlobal.netCol.ContainsKey(oNetID))
                            clsGlobal.netCol.Remove(oNetID);
                }
                else
                {
                    clsGlobal.logErr("ERROR clsNetGroup.swithToBus1 clsGlobal.netCol does not contain netID=" + oNetID.ToString(), "");
                }

                //update comSync status of the bus2 commands
                string sql = @"update comSync{0} set objStatus = {1} where netID = {2} and objStatus <> {3} ";
                // Same reset as in switchToBus2: rows for the bus1 ID return to pending unless
                // they are SentButInsertFailed.
                sql = string.Format(sql, id, clsGlobal.objStatus_Pending, oNetID, clsGlobal.objStatus_SentButInsertFailed);
                bool suc = clsGlobal.cDB.executeBySql(sql);
                if (!suc)
                    clsGlobal.logErr("ERROR clsNetGroup swithToBus1 executeBySql sql=" + sql, "");          


                //start bus1 PollingInterval
                clsNet cNet = new clsNet();
                bool initOK = cNet.init(oNetID);
                if (initOK)
                {
                    lock (groupLock)
                        clsGlobal.netCol.Add(oNetID, cNet);
                    clsGlobal.netCol[oNetID].setActive();

                    clsGlobal.netCol[oNetID].startCommunication();
                    clsGlobal.netCol[oNetID].logSwapToBus1();
                }
                else
                {
                    clsGlobal.logErr("ERROR clsNetGroup.SwithToBus1 clsNet.init netID=" + oNetID.ToString(), "");
                    suc = false;
                }

            }
            catch (Exception ex)
            {
                clsGlobal.logErr("ERROR clsNetGroup SwithToBus1 NetID=" + oNetID.ToString() + " oBus2ID=" + oBus2ID.ToString(), ex.Message);
            }
        }

        /// <summary>
        /// A later request for the same bus replaces an earlier one, and the 500 ms pass request
        /// lets the switch happen soon, or after 300 ms if a pass is running.
        /// </summary>
        public void addToColSwitchBus2(int oNetID,int oBus2ID)
        {
            try
            {
                lock (groupLockSwitchCol)
                {
                    if (switchToBus2Col.ContainsKey(oNetID))
                        switchToBus2Col.Remove(oNetID);
                    switchToBus2Col.Add(oNetID, oBus2ID);
                }

                doGetPendings(500,false);
            }
            catch (Exception ex)
            {
                clsGlobal.logErr("ERROR clsNetGroup addToSwitchBus2Col NetID=" + oNetID.ToString() + " oBus2ID=" + oBus2ID.ToString(), ex.Message);
            }
        }

        #endregion
    }

}
