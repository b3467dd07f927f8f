using System;
using System.IO;
using System.Data;

namespace evraTor
{

    class clsAdminQueue
    {
        private int ID;
        public int iD
        {
            set { ID = value; }
            get { return ID; }
        }

        public int ExecOrder;
        public int ActionID;
        public int TypeID;
        public string CmdText = string.Empty;
        public int PcID;
        public int StatusID;
        public int RequesterID;
        public DateTime ExpirationDate;
        public DateTime CreationDate;
        public DateTime LastUpdateDate;
        public string info = string.Empty;
        public bool WaitOnCompletion;
        public string CmdArguments = string.Empty;
        public string ExecutePath = string.Empty;
        public string SourcePath = string.Empty;
        public string UserName = string.Empty;
        public string UserPassword = string.Empty;
        public string SourceIP = string.Empty;
        public string SourcePort = string.Empty;
        public string ShortInfo = string.Empty;

        public int GraceMinutes;
        public int RetryCount;
        public bool RestartBeforeExecute;
        public string WinP = string.Empty;
        public string WinU = string.Empty;
        public string WinDomainName = string.Empty;

        public bool AutoLogin;
        public bool RunOnStartup;
        public bool RunWithUI;


        public string info1 = string.Empty;

        public bool FileNotInDir;

        DataRow drCurrent;
        DataSet acDataSet;
        /// <summary>
        /// The query is built from oID directly. If clsDB failed, it returns a DataSet with no
        /// tables, so neither branch runs, drCurrent stays null and writeToUIQueue later returns
        /// false without writing. On a match every field is copied with the clsGlobal converters,
        /// with dates falling back to DateTime.Now and flags to false.
        /// </summary>
        public void init(int oID)
        {
            string sSql = "select top 1 * from AdminQueue where ID=" + oID.ToString();
            clsDB oDB = new clsDB();
            acDataSet = oDB.getDataSetBySql(sSql);

            if (acDataSet.Tables.Count > 0)
            {
                if (acDataSet.Tables[0].Rows.Count > 0)
                {
                    drCurrent = acDataSet.Tables[0].Rows[0];

                    ID = clsGlobal.oTi(drCurrent["ID"]);
                    ExecOrder = clsGlobal.oTi(drCurrent["ExecOrder"]);
                    ActionID = clsGlobal.oTi(drCurrent["ActionID"]);
                    TypeID = clsGlobal.oTi(drCurrent["TypeID"]);
                    CmdText = clsGlobal.oTs(drCurrent["CmdText"]);

                    PcID = clsGlobal.oTi(drCurrent["PcID"]);
                    StatusID = clsGlobal.oTi(drCurrent["StatusID"]); 
                    RequesterID = clsGlobal.oTi(drCurrent["RequesterID"]);
                    ExpirationDate = clsGlobal.oTd(drCurrent["ExpirationDate"],DateTime.Now);
                    CreationDate = clsGlobal.oTd(drCurrent["CreationDate"], DateTime.Now);
                    LastUpdateDate = clsGlobal.oTd(drCurrent["LastUpdateDate"], DateTime.Now);
                    info = clsGlobal.oTs(drCurrent["info"]);
                    WaitOnCompletion = clsGlobal.oTb(drCurrent["WaitOnCompletion"], false);
                    CmdArguments = clsGlobal.oTs(drCurrent["CmdArguments"]);
                    ExecutePath = clsGlobal.oTs(drCurrent["ExecutePath"]);
                    SourcePath = clsGlobal.oTs(drCurrent["SourcePath"]);
                    UserName = clsGlobal.oTs(drCurrent["UserName"]);
                    UserPassword = clsGlobal.oTs(drCurrent["UserPassword"]);
                    SourceIP = clsGlobal.oTs(drCurrent["SourceIP"]);
                    SourcePort = clsGlobal.oTs(drCurrent["SourcePort"]);
                    ShortInfo = clsGlobal.oTs(drCurrent["ShortInfo"]);
                    GraceMinutes = clsGlobal.oTi(drCurrent["GraceMinutes"]);
                    RetryCount = clsGlobal.oTi(drCurrent["RetryCount"]);
                    RestartBeforeExecute = clsGlobal.oTb(drCurrent["RestartBeforeExecute"], false);
                    WinP = clsGlobal.oTs(drCurrent["WinP"]);
                    WinU = clsGlobal.oTs(drCurrent["WinU"]);
                    WinDomainName = clsGlobal.oTs(drCurrent["WinDomainName"]);
                    AutoLogin = clsGlobal.oTb(drCurrent["AutoLogin"], false);
                    RunOnStartup = clsGlobal.oTb(drCurrent["RunOnStartup"], false);
                    RunWithUI = clsGlobal.oTb(drCurrent["RunWithUI"], false);

                    FileNotInDir = clsGlobal.oTb(drCurrent["FileNotInDir"], false);
                }
                else
                {
                    // When nothing matches, a fresh row is appended so the table keeps its schema
                    // for the later XML write; ID is not set here and stays 0, which
                    // writeToUIQueue then puts into the row.
                    drCurrent = acDataSet.Tables[0].NewRow();
                    drCurrent["CreationDate"] = DateTime.Now;
                    acDataSet.Tables[0].Rows.Add(drCurrent);
                }
            }
        }

        /// <summary>
        /// Queues a start of clsGlobal.targetAppName + ".exe" from clsGlobal.appPath on this PC
        /// with a UI, expiring 30 minutes from now with 2 grace minutes and 2 retries, and returns
        /// whether the queue file was written. Fields not set here, such as RunOnStartup,
        /// FileNotInDir, ShortInfo and info1, keep what init gave them.
        /// </summary>
        public bool startApplication()
        {
            bool bReturn = false;
            try
            {
                evraTor.clsAdminQueue acQ = new evraTor.clsAdminQueue();
                // -1 is the ID looked up; the fields below are then overwritten, so only the row
                // and DataSet from init carry over.
                acQ.init(-1);
                acQ.ExecOrder = 3;
                acQ.ActionID = (int) evraTor.DataQueueActionTypes.ComputerStartApplication;
                acQ.TypeID = (int) evraTor.DataQueueTypes.SoftwareRoutine;
                acQ.CmdText = clsGlobal.targetAppName + ".exe";
                acQ.PcID = clsGlobal.myPcID;
                acQ.StatusID = (int) evraTor.DataQueueStatusTypes.New;
                acQ.RequesterID = 0;
                acQ.ExpirationDate = System.DateTime.Now.AddMinutes(30);
                acQ.CreationDate = System.DateTime.Now;
                acQ.LastUpdateDate = System.DateTime.Now;
                acQ.WaitOnCompletion = false;
                acQ.CmdArguments = "/us:LogOff /pw:LogOff";
                acQ.ExecutePath = clsGlobal.appPath;
                acQ.SourcePath = string.Empty;
                acQ.UserName = string.Empty;
                acQ.UserPassword = string.Empty;
                acQ.SourceIP = string.Empty;
                acQ.SourcePort = string.Empty;
                acQ.GraceMinutes = 2;
                acQ.RetryCount = 2;
                acQ.RestartBeforeExecute = false;
                acQ.WinP = string.Empty;
                acQ.WinU = string.Empty;
                acQ.WinDomainName = string.Empty;

                acQ.AutoLogin = false;
                acQ.RunWithUI = true;

                // Runs on acQ, so this instance's own row is left untouched.
                bReturn = acQ.writeToUIQueue();

            }
            catch (Exception errLogOnQ)
            {
                bReturn = false;
                clsGlobal.logErr("ERROR clsAdminQueue startApplication", errLogOnQ.Message);
            }
            return bReturn;
        }
        /// <summary>
        /// Writes the current field values into drCurrent, then saves a copy of the whole DataSet
        /// as XML to a newly named file. Returns true only after the file is written, and false
        /// when init left no row or any step throws, in which case the error is logged.
        /// </summary>
        private bool writeToUIQueue()
        {
            bool bReturn = false;
            try
            {
                string sFile = "serviceUI" + DateTime.Now.Ticks.ToString() + ".toDo";
                sFile = clsGlobal.queuePathUI + "\\" + sFile;
                // Logged through logErr on every call, not only on failure.
                clsGlobal.logErr("Write file to UI queue", sFile);

                if (!System.IO.Directory.Exists(clsGlobal.queuePathUI))
                {
                    System.IO.Directory.CreateDirectory(clsGlobal.queuePathUI);
                }
                

                if (drCurrent != null)
                {
                    drCurrent.BeginEdit();

                    drCurrent["ID"] = ID;
                    drCurrent["ExecOrder"] = ExecOrder;
                    drCurrent["ActionID"] = ActionID;
                    drCurrent["TypeID"] = TypeID;
                    // String fields go through clsGlobal.sTn before storage; info is not written
                    // back here, only info1 to its own column, and CreationDate keeps the value
                    // set by init.
                    drCurrent["CmdText"] = clsGlobal.sTn(CmdText);
                    drCurrent["PcID"] = PcID;
                    drCurrent["StatusID"] = StatusID;        
                    drCurrent["RequesterID"] = RequesterID;
                    drCurrent["ExpirationDate"] = ExpirationDate;
                    // LastUpdateDate is stamped with the write time, not taken from the field.
                    drCurrent["LastUpdateDate"] = System.DateTime.Now;
                    drCurrent["info1"] = clsGlobal.sTn(info1);
                    drCurrent["WaitOnCompletion"] = WaitOnCompletion;
                    drCurrent["CmdArguments"] = clsGlobal.sTn(CmdArguments);
                    drCurrent["ExecutePath"] = clsGlobal.sTn(ExecutePath);
                    drCurrent["SourcePath"] = clsGlobal.sTn(SourcePath);
                    drCurrent["UserName"] = clsGlobal.sTn(UserName);
                    drCurrent["UserPassword"] = clsGlobal.sTn(UserPassword);
                    drCurrent["SourceIP"] = clsGlobal.sTn(SourceIP);
                    drCurrent["SourcePort"] = clsGlobal.sTn(SourcePort);
                    drCurrent["ShortInfo"] = clsGlobal.sTn(ShortInfo);
                    drCurrent["GraceMinutes"] = GraceMinutes;
                    drCurrent["RetryCount"] = RetryCount;
                    drCurrent["RestartBeforeExecute"] = RestartBeforeExecute;
                    drCurrent["WinP"] = clsGlobal.sTn(WinP);
                    drCurrent["WinU"] = clsGlobal.sTn(WinU);
                    drCurrent["WinDomainName"] = clsGlobal.sTn(WinDomainName); 
                    drCurrent["AutoLogin"] = AutoLogin;
                    drCurrent["RunOnStartup"] = RunOnStartup;
                    drCurrent["RunWithUI"] = RunWithUI;
                    drCurrent["FileNotInDir"] = FileNotInDir;

                    drCurrent.EndEdit();

                    // The copy drops Info, Info2 and Info3 before writing while the in-memory row
                    // keeps them; Columns.Remove throws if a column is absent, which lands in the
                    // catch and returns false.
                    DataSet dsToSave = acDataSet.Copy();
                    if (dsToSave.Tables.Count > 0)
                    {
                        dsToSave.Tables[0].Columns.Remove("Info");
                        dsToSave.Tables[0].Columns.Remove("Info2");
                        dsToSave.Tables[0].Columns.Remove("Info3");
                    }
                   
                    // WriteXml with a path writes the data without schema for every row in the
                    // table, which after init is one row.
                    dsToSave.WriteXml(sFile);
                    
                    bReturn = true;
                }
            }
            catch (Exception errAddAq)
            {
                clsGlobal.logErr("ERROR clsAdminQueue writeToUIQueue", errAddAq.Message);
                bReturn = false;
            }
            return bReturn;
        }

      
    }
}
