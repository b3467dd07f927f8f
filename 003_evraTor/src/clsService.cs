/*
 * Runs as a Windows service that keeps a main and a backup network group redundant through a
 * shared NetGroups table. A System.Timers.Timer, started by OnStart or by debugStart outside the
 * service host, drives all work through serviceTimerEvent. Each tick handles first-run
 * initialization through initService and a periodic Alive log. It then takes either the main-group
 * path, which refreshes the heartbeat through clsGlobal.myNetGroup, or the backup path. The backup
 * refreshes its own row and counts missed main heartbeats in checkRedundancy; after enough misses
 * and a good ping it claims the main's row with takeOverMainGroup. While it holds that row,
 * updateHeartBeatOfMainByBackup detects the main taking it back, and returnToBackupMode tears the
 * group down; state is shared through clsGlobal flags such as isBackupGroup and backupTookOver and
 * through this instance's fields.
 */
using System;
using System.ComponentModel;
using System.Data;
using System.Threading;
using System.ServiceProcess;
using System.Timers;

namespace evraTor
{
    /// <summary>
    /// Nothing runs until OnStart or debugStart has created and started serviceTimer; the
    /// constructor only sets the first-tick state.
    /// </summary>
    public class clsService : ServiceBase
    {
        /// <summary>
        /// Created in the constructor, replaced by each attempt in initService's retry loop, and
        /// set to null by returnToBackupMode.
        /// </summary>
        clsNetGroup netGroup;
        /// <summary>
        /// Each tick disables this timer and re-enables it with a new interval.
        /// </summary>
        private System.Timers.Timer serviceTimer;
        /// <summary>
        /// Threshold compared against clsGlobal.DateDiff for the periodic Alive log.
        /// </summary>
        int tenMinInSec;
        DateTime aliveBeginDate;
        /// <summary>
        /// Stays true until initService succeeds, so initialization is retried on every tick until
        /// then.
        /// </summary>
        bool firstTime;
        /// <summary>
        /// Last HeartBeatDate read for the main group by checkHeartBeat; it is the baseline for the
        /// next comparison.
        /// </summary>
        DateTime lastHeartBeatDate;
        /// <summary>
        /// Number of consecutive failed heartbeat checks; checkRedundancy resets it to 0 on the
        /// first good reading.
        /// </summary>
        int heartBeatCountDynamic;
        DataSet dsNetGroupDataSet;

        /// <summary>
        /// lastHeartBeatDate starts one day above DateTime.MinValue, so it differs from the
        /// MinValue that checkHeartBeat reads when no row matches.
        /// </summary>
        public clsService()
        {
            netGroup = new clsNetGroup();
            tenMinInSec = 600;
            aliveBeginDate = System.DateTime.Now;
            firstTime = true;
            lastHeartBeatDate = (DateTime.MinValue).AddDays(1);
            
            InitializeComponent();
        }

        protected override void OnStart(string[] args)
        {
            try
            {
                clsGlobal.evLog.write("OnStart service");

                this.serviceTimer = new System.Timers.Timer();
                this.serviceTimer.Elapsed += new System.Timers.ElapsedEventHandler(this.serviceTimerEvent);
                // The first tick comes after 15 seconds; later ticks use the interval set by
                // serviceTimerEvent (60 s for a main group, 30 s for a backup).
                this.serviceTimer.Interval = 15000;                
                this.serviceTimer.Start();

                clsGlobal.logErr("EvraTor START now=" + DateTime.Now.ToLongDateString(), "");
            }

            catch (Exception err)
            {
                clsGlobal.evLog.write("ERROR OnStart exception=" + err.Message);
                clsGlobal.logErr("ERROR clsService OnStart", err.Message);
            }
        }

        /// <summary>
        /// Same timer setup as OnStart but without the event-log writes, for running the tick logic
        /// outside the service host.
        /// </summary>
        public void debugStart()
        {
            try
            {
                this.serviceTimer = new System.Timers.Timer();
                this.serviceTimer.Elapsed += new System.Timers.ElapsedEventHandler(this.serviceTimerEvent);
                this.serviceTimer.Interval = 15000;                
                this.serviceTimer.Start();                
            }

            catch (Exception err)
            {
                clsGlobal.logErr("ERROR clsService debugStart", err.Message);
            }

        }

        public void serviceTimerEvent(object source, ElapsedEventArgs e)
        {
            try
            {
                // Disabling the timer first keeps a slow database call from letting a second
                // Elapsed overlap this one; every path below, the catch included, enables it
                // again.
                this.serviceTimer.Enabled = false;
                bool bInitOk = false;

                if (firstTime)
                {
                    // For a backup, initService(false) only reloads parameters and reports whether
                    // myNetGroupID is set; for a main group it also starts the UDP listener and
                    // polling.
                    bInitOk = initService(false);

                    if(bInitOk)
                    {
                        firstTime = false;
                        clsGlobal.logErr(@"<*******************initService*******************>", "");
                    }
                    else
                    {
                        // firstTime stays true, so the next tick calls initService again, after 60
                        // or 30 seconds depending on the group role.
                        firstTime = true;
                        clsGlobal.logErr("ERROR in initService will try initService again in 60 sec", "");
                    }
                }

                // Logs Alive once DateDiff from the last Alive exceeds tenMinInSec (600), then
                // restarts that interval from now.
                if (clsGlobal.DateDiff(aliveBeginDate, System.DateTime.Now) > tenMinInSec)
                {
                    clsGlobal.logErr("Alive", "");
                    aliveBeginDate = System.DateTime.Now;
                }
                                
                if (!clsGlobal.isBackupGroup)
                {
                    if (clsGlobal.myNetGroup != null)
                    {
                        // takeOverBackupGroup runs only after this group's own heartbeat update
                        // succeeds; with myNetGroup null nothing is written, but the timer still
                        // re-arms.
                        bool bHeartBeatUpdateOk = clsGlobal.myNetGroup.updateHeartBeat();

                        if (bHeartBeatUpdateOk)
                        {
                            clsGlobal.myNetGroup.takeOverBackupGroup();
                        }
                    }

                    this.serviceTimer.Interval = 60000;
                    this.serviceTimer.Enabled = true;
                }
                else//I am backup group
                {
                    // A takeover needs both a failed redundancy check and a good third-party ping,
                    // so a backup that cannot reach the network does not claim the main's row.
                    if (!clsGlobal.backupTookOver)
                    {
                            updateBackupHeartBeat();

                            bool bIsLastHeartBeatOK = this.checkRedundancy();

                            if (!bIsLastHeartBeatOK)
                            {
                                if (clsGlobal.IsPingOK())
                                {
                                    takeOverMainGroup();
                                    // Only once the backup owns the main's row: forceFullInit makes
                                    // initService skip its backup-only early return, so the UDP
                                    // listener and polling start here. If that fails, the backup
                                    // gives up the group again.
                                    if (clsGlobal.backupTookOver)
                                    {
                                        bInitOk = initService(true);

                                        if (!bInitOk)
                                        {
                                            returnToBackupMode();
                                        }
                                    }
                                }
                                else
                                {
                                    clsGlobal.logErr("*******clsService CAN NOT TakeOverMainGroup, third party ping fails*******", "");
                                }
                            }
                    }
                    else
                    {                    
                        // The backup already owns the main's row and keeps its heartbeat fresh; an
                        // update that matches no row means the main has taken the row back, and
                        // the backup steps down.
                        bool bMainRecoveredBeforeBackupFailed = updateHeartBeatOfMainByBackup();

                        if (bMainRecoveredBeforeBackupFailed)
                        {
                            returnToBackupMode();
                        }
                    }

                    this.serviceTimer.Interval = 30000;
                    this.serviceTimer.Enabled = true;
                }

            }

            catch (Exception err)
            {
                // Re-enables the timer after any exception so the loop keeps going; the interval
                // stays at its last value, which is 15 s before the first full pass.
                this.serviceTimer.Enabled = true;
                clsGlobal.logErr("ERROR evraTor serviceTimerEvent", err.Message);
                clsGlobal.logErr("StackTrace serviceTimerEvent", err.StackTrace);
            }
        }

        //Return: was main recovered before backup took over?
        public bool updateHeartBeatOfMainByBackup()
        {
            // The where clause matches the main group's row only while CurrentPcID and
            // CurrentMngByGroupID still name this PC and group, so 0 rows affected means another
            // owner has written them. An execution failure or exception leaves the result false,
            // so the backup keeps the group rather than stepping down on a database error.
            bool bMainRecoveredBeforeBackupFailed = false;

            try
            {
                int rowsAffected = -1;
                // SET NOCOUNT OFF has SQL Server report the affected-row count that rowsAffected
                // depends on.
                string sqlCommand = "SET NOCOUNT OFF update NetGroups set HeartBeatDate = '{0}' where id = {1} and CurrentPcID = {2} and CurrentMngByGroupID = {3}";

                string sql = string.Format(sqlCommand, System.DateTime.Now.ToString("yyyyMMdd HH:mm:ss"), clsGlobal.mainGroupID, clsGlobal.myPcID, clsGlobal.myNetGroupID);
                bool bExecOk = clsGlobal.cDB.executeBySql(sql, out rowsAffected);

                if (!bExecOk)
                {
                    clsGlobal.logErr("ERROR clsService updateHeartBeatOfMainByBackup executeBySql Sql=" + sql, "");                                         
                }
                else
                {
                    if (rowsAffected < 1)//Main is holding the group
                    {                        
                        if (clsGlobal.isBackupGroup)//I am backup
                        {
                            bMainRecoveredBeforeBackupFailed = true;
                        }
                        else
                        {
                            clsGlobal.logErr("ERROR clsService MAIN group should not get to updateHeartBeatOfMainByBackup", "");                        
                        }
                    }                    
                }
            }
            catch (Exception err)
            {
                clsGlobal.logErr("ERROR clsService updateHeartBeat", err.Message);
            }

            return bMainRecoveredBeforeBackupFailed;
        }

        /// <summary>
        /// The update filters only on the main group's id, so it overwrites whatever owner the row
        /// has. Only when it succeeds does the method set backupTookOver, shut down the main app,
        /// delete this PC's shutdown request and start the application. If it fails, backupTookOver
        /// stays false, serviceTimerEvent skips initService, and the next tick checks the main's
        /// heartbeat again.
        /// </summary>
        public void takeOverMainGroup()
        {
            try
            {
                clsGlobal.logErr("*******clsService TakeOverMainGroup*******", "");
                string sqlCommand = "update NetGroups set HeartBeatDate = '{0}', CurrentPcID = {1}, CurrentMngByGroupID={2} where id = {3}";

                string sql = string.Format(sqlCommand, System.DateTime.Now.ToString("yyyyMMdd HH:mm:ss"), clsGlobal.myPcID, clsGlobal.myNetGroupID, clsGlobal.mainGroupID);
                bool bExecOk = clsGlobal.cDB.executeBySql(sql);

                if (!bExecOk)
                {
                    clsGlobal.logErr("ERROR clsService takeOverMainGroup executeBySql Sql=" + sql, "");
                }
                else
                {   
                    clsGlobal.backupTookOver = true;

                    clsGlobal.shutDownMainApp();
                    clsGlobal.deleteRequestForShutDown(clsGlobal.myPcID);

                    clsAdminQueue adQ = new clsAdminQueue();
                    adQ.startApplication();
                }

            }
            catch (Exception err)
            {
                clsGlobal.logErr("ERROR clsService takeOverMainGroup", err.Message);
            }
        }


        /// <summary>
        /// Example with heartBeatCountErrorBeforeSwitch at 3 and 30 s ticks: three missed readings
        /// in a row make the third call return false. The count is not reset when false is
        /// returned, so every later tick also returns false until a good reading. An exception
        /// caught here returns true.
        /// </summary>
        public bool checkRedundancy()
        {
            try
            {                
                bool bHeartBeatOK = checkHeartBeat();

                if (!bHeartBeatOK)
                {
                    heartBeatCountDynamic++;
                }
                else
                {
                    heartBeatCountDynamic = 0;
                }

                if (heartBeatCountDynamic >= clsGlobal.heartBeatCountErrorBeforeSwitch)
                {
                    return false;
                }
            }
            catch (Exception err)
            {
                clsGlobal.logErr("ERROR clsService checkRedundancy", err.Message);
            }

            return true;
        }

        //Return: bIsLastHeartBeatOK
        private bool checkHeartBeat()
        {
            try
            {                
                // This local hides the field and stays DateTime.MinValue unless the query returns
                // a row.
                DateTime lastHeartBeatDate = DateTime.MinValue;
                              
                clsDB cDB = new clsDB();

                // The query matches only while the main PC and main group still own the row, so
                // after a takeover it returns no rows.
                string sqlCommand = "select HeartBeatDate from NetGroups where id = {1} and CurrentPcID = {2} and CurrentMngByGroupID = {3}";
                string sql = string.Format(sqlCommand, System.DateTime.Now.ToString("yyyyMMdd HH:mm:ss"), clsGlobal.mainGroupID, clsGlobal.mainPCID, clsGlobal.mainGroupID);
                dsNetGroupDataSet = cDB.getDataSetBySql(sql);

                if (dsNetGroupDataSet.Tables.Count > 0)
                {
                    // A date is read only when this service is a backup; otherwise the local stays
                    // MinValue.
                    if ((dsNetGroupDataSet.Tables[0].Rows.Count > 0) && (clsGlobal.isBackupGroup))//AND NOT Overriden by MAIN
                    {
                        lastHeartBeatDate = clsGlobal.oTd(dsNetGroupDataSet.Tables[0].Rows[0]["HeartBeatDate"]);                    
                    }
                }
                else
                {
                    clsGlobal.logErr("ERROR clsService checkHeartBeat no result - sql =" + sql, "");                    
                }

                // A DateDiff from the previous reading below 1 means the main's HeartBeatDate has
                // not moved forward, or no row matched, and the tick counts as a miss. Example:
                // previous 10:00:00 and a new reading of 10:00:00 gives 0, so false; 10:00:30
                // gives a positive difference, so true. Either way the field takes the new reading
                // for the next tick.
                if (clsGlobal.DateDiff(this.lastHeartBeatDate, lastHeartBeatDate) < 1)
                {
                    this.lastHeartBeatDate = lastHeartBeatDate;
                    return false;
                }
                else
                {
                    this.lastHeartBeatDate = lastHeartBeatDate;
                }
            }
            catch (Exception err)
            {
                // An exception falls through to return true, so a query error counts as a live
                // heartbeat.
                clsGlobal.logErr("ERROR clsService checkHeartBeat", err.Message);
            }

            return true;
        }

        /// <summary>
        /// Refreshes the HeartBeatDate of this backup's own row (id = myNetGroupID) on each standby
        /// tick; a failure is only logged.
        /// </summary>
        public void updateBackupHeartBeat()
        {
            try
            {
                int rowsAffected = -1;
                string sql = string.Format("update NetGroups set HeartBeatDate = '{0}' where id = {1}", System.DateTime.Now.ToString("yyyyMMdd HH:mm:ss"), clsGlobal.myNetGroupID);

                bool bExecOk = clsGlobal.cDB.executeBySql(sql, out rowsAffected);

                if (!bExecOk)
                {
                    clsGlobal.logErr("ERROR clsService updateBackupHeartBeat executeBySql Sql=" + sql, "");
                }
            }
            catch (Exception err)
            {
                clsGlobal.logErr("ERROR clsService updateBackupHeartBeat", err.Message);
            }
        }

        /// <summary>
        /// Clears backupTookOver first, so the next tick resumes the standby path even if the
        /// teardown below throws. The group is torn down only when netGroup was initialized with an
        /// ID above 0. Nulling netGroup and clsGlobal.myNetGroup means a later takeover builds a
        /// fresh instance in initService.
        /// </summary>
        private void returnToBackupMode()
        {
            try
            {
                clsGlobal.logErr("*******clsService ReturnToBackupMode*******", "");
                clsGlobal.backupTookOver = false;

                if (clsGlobal.myNetGroupID > 0)
                {
                    clsGlobal.udpListener.stopUdpListen();
                }

                if ((clsGlobal.myNetGroupID > 0) && (netGroup != null) && (netGroup.ID > 0))
                {
                    netGroup.stopCommunication();
                    netGroup.stopNetGroupTimer();
                    netGroup = null;

                    clsGlobal.myNetGroup = null;

                    clsGlobal.deleteRequestForShutDown(clsGlobal.mainPCID);
                }

            }
            catch (Exception err)
            {
                clsGlobal.logErr("ERROR evraTor returnToBackupMode", err.Message);
            }
        }

        /// <summary>
        /// A failed parameter reload is logged but does not stop initialization; the result depends
        /// only on whether myNetGroupID is nonzero at the end, even after an exception.
        /// </summary>
        private bool initService(bool forceFullInit)
        {
            try
            {
                bool bParamsLoaded = clsGlobal.reloadParams();

                if (!bParamsLoaded)
                {
                    clsGlobal.logErr("ERROR evraTor OnStart clsGlobal.reloadParams", "");
                }

                // Without forceFullInit a backup stops after loading parameters, so it neither
                // listens nor polls while standing by.
                if (clsGlobal.isBackupGroup && !forceFullInit)
                {
                    if (clsGlobal.myNetGroupID == 0)
                    {
                        return false;
                    }

                    return true;
                }

                if (clsGlobal.myNetGroupID > 0)
                {
                    clsGlobal.udpListener.startUdpListen();
                }

                if (clsGlobal.doPollingOnStartup)
                {
                    if (clsGlobal.myNetGroupID > 0)
                    {
                        // Up to three fresh clsNetGroup instances are tried; the loop stops at the
                        // first successful init, and bParamsLoaded is reused for that result.
                        for (int i = 0; i < 3; i++)//Because sometimes when computer is starting for the first time, initial polling fails
                        {                                                       
                            netGroup = new clsNetGroup();
                            bParamsLoaded = netGroup.init(clsGlobal.mainGroupID);
                            if (bParamsLoaded) break;
                        }

                        netGroup.startCommunication();

                        //Do start polling
                        clsGlobal.myNetGroup.doGetPendings(1000, false);                        
                    }
                    else
                    {
                        clsGlobal.logErr("ERROR initService netGroupID=" + clsGlobal.myNetGroupID.ToString(), "");
                    }
                }
            }
            catch (Exception err)
            {
                clsGlobal.evLog.write("ERROR initService exception=" + err.Message);
                clsGlobal.logErr("ERROR clsService initService", err.Message);
            }

            // The caller treats false as a reason to retry on the first tick or to call
            // returnToBackupMode after a takeover.
            if (clsGlobal.myNetGroupID == 0)
            {
                return false;
            }

            return true;
        }

        protected override void OnStop()
        {
            try
            {
                // Both the Windows event log and logErr record the stop before teardown starts.
                clsGlobal.evLog.write("OnStop service");
                clsGlobal.logErr("EvraTor STOP now=" + DateTime.Now.ToLongDateString(), "");

                // The service timer and the UDP listener stop too; netGroup is null after
                // returnToBackupMode.
                this.serviceTimer.Stop();
                clsGlobal.udpListener.stopUdpListen();
                if (netGroup != null) netGroup.stopCommunication();
            }
            catch (Exception err)
            {
                clsGlobal.evLog.write("ERROR OnStop exception=" + err.Message);
                clsGlobal.logErr("ERROR clsService OnStop", err.Message);
            }
        }


        /// <summary>
        /// Pause, continue, shutdown and custom commands are only written to the event log; the
        /// timer and group state are left unchanged.
        /// </summary>
        protected override void OnPause()
        {
            clsGlobal.evLog.write("Pause");
        }

        protected override void OnContinue()
        {
            clsGlobal.evLog.write("Continue");
        }

        protected override void OnShutdown()
        {
            clsGlobal.evLog.write("Shutdown");
        }

        protected override void OnCustomCommand(int command)
        {
            clsGlobal.evLog.write("CustomCommand: " + command.ToString());
        }

        /// <summary>
        /// Disposes the designer container when it exists, then lets ServiceBase release its own
        /// resources.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }

            base.Dispose(disposing);
        }

        private System.ComponentModel.IContainer components = null;

        /// <summary>
        /// Called once from the constructor; it sets the name the service registers under,
        /// "evraTor", and lets the Service Control Manager send pause and continue.
        /// </summary>
        private void InitializeComponent()
        {
            this.ServiceName = "evraTor";
            this.CanPauseAndContinue = true;

        }

      
    }
}
