/*
 * Holds one queued command row from a comSync table whose name ends in a group number. It loads
 * that row either from a DataRow or by querying on value, type and network. It turns the row's hex
 * text into 16-bit words or printable bytes, and writes the outcome back to the database. A caller
 * first runs an init overload, which resets the in-memory flags and fills every field. After
 * sending, it calls updateCommandAnswer, which routes to delete, updateOK or updateNotOK.
 * updateCommand re-queues the row and insert adds a new one. The dirty value read at init acts as
 * a guard: the result updates only change a row whose Dirty column still equals it.
 */
using System;
using System.Data;

namespace evraTor
{
    /// <summary>
    /// Each field mirrors a column of the row, except fromDB, deleted, atBaudRate,
    /// changeBaudRatePermanently and the two polling flags, which no SQL statement here reads or
    /// writes.
    /// </summary>
    public class clsWaitingCommands
    {
        //Enums
        public  enum CommandTypes
        { 
        Update=1,
        Delete=2,
        Command=3,
        Query=4,
        Maintenance=5
        }
        public enum CommandValues
        { 
        ReloadNetwork=1001,
        StopStartPolling=1002,
        SwitchBus2Bus1=1003,
        BaudRate=0x7F
        }
        public enum ObjStatus
        {
            ToDo=1,
            InJob=2,
            Done=3,
            Error=4
        }
        /// <summary>
        /// Set to true by both init overloads. updateNotOK only looks the row up again when this is
        /// true, and otherwise just logs.
        /// </summary>
        private bool fromDB = true;
        private int id;
        private DateTime createDate;
        private DateTime lastUpdateDate;
        private int ctlTblType;
        private int ctlTblIndex;
        private int netGroupID;
        private int ctlID;
        private int netID;
        private int objDBType;
        private int objDBID;
        private int cmdType;
        private string cmdText;
        private short cmdValue;
        private int objStatus;
        /// <summary>
        /// Holds the Dirty value from the last load. updateOK and updateNotOK put it in their WHERE
        /// clause, so they match no row once the database value has moved on.
        /// </summary>
        private int dirty;
        private string lastResult;
        private int userRequestID;
        private int  wsRequestID;
        /// <summary>
        /// In the database this becomes 0 on success, -1 when retrying is stopped, and one more on
        /// each ordinary failure.
        /// </summary>
        private int retryCounter;
        private int atBaudRate=0;//bus1 9600 else 19200
        private bool changeBaudRatePermanently=false;
        private bool stopThePolling=false;
        private bool startThePolling=false;
        /// <summary>
        /// The value "Batch" together with objDBID 0 makes a successful answer delete the row
        /// instead of marking it done.
        /// </summary>
        private string pendingKey=string.Empty;
        private int priority;
        /// <summary>
        /// Set by updateNotOK when its update matched no row and checkIfRowExists then found no row
        /// with this id.
        /// </summary>
        private bool deleted=false;

        #region getBaudRateCommandText,  newBaudRate
        /// <summary>
        /// Reads the first two characters of cmdText as a rate code. For example, "0200" gives "02"
        /// and then 19200. Text shorter than two characters, or a code outside 00 to 05, gives
        /// 9600.
        /// </summary>
        public int NewBaudRate
        {
            get 
            {
                if (cmdText.Length < 2)
                    return 9600;

                switch (cmdText.Substring(0, 2))
                {   
                    case "00":
                        return 4800;
                    case "01":
                        return 9600;
                    case "02":
                        return 19200;
                    case "03":
                        return 38400;
                    case "04":
                        return 57600;
                    case "05":
                        return 115200;
                    default:
                        return 9600;
                }                
            }
        }
        /// <summary>
        /// Inverse of NewBaudRate: the two-character rate code followed by "00". For example, 38400
        /// gives "0300", which NewBaudRate maps back to 38400. An unknown rate returns only "01",
        /// which NewBaudRate reads as 9600 and CmdTextLength counts as 0 words.
        /// </summary>
        public string getBaudRateCommandText(int oBaudRate)
        {
            switch (oBaudRate)
            {
                case 4800:
                    return "0000";
                case 9600:
                    return "0100";
                case 19200:
                    return "0200";
                case 38400:
                    return "0300";
                case 57600:
                    return "0400";
                case 115200:
                    return "0500";
                default:
                    return "01";
            }
        }
        #endregion

      

        #region properties
        public bool StopThePolling
        {
            get { return stopThePolling; }
            set { stopThePolling = value; }
        }
        public bool StartThePolling
        {
            get { return startThePolling; }
            set { startThePolling = value; }
        }
        public bool ChangeBaudRatePermanently
        {
            get { return changeBaudRatePermanently; }
            set { changeBaudRatePermanently = value; }
        }
        public bool Deleted
        {
            get { return deleted; }
            set { deleted = value; }
        }
        public bool FromDB
        {
            get { return fromDB; }
            set { fromDB = value; }
        }
        public DateTime LastUpdateDate
        {
            get { return lastUpdateDate; }
            set { lastUpdateDate = value; }
        }
        public int AtBaudRate
        {
            get { return atBaudRate; }
            set { atBaudRate = value; }
        }
        public string LastResult
        {
            get { return lastResult; }
            set { lastResult = value; }
        }
        public int Id
        {
            get { return id; }
            set { id = value; }
        }
        public int ObjectStatus
        {
            get { return objStatus; }
            set { objStatus = value; } 
        }
        public int Dirty
        {
            get { return dirty; }
            set { dirty = value; }
        }
        public int CtlID
        {
            get { return ctlID; }
            set { ctlID = value; }
        }
        public int NetID
        {
            get { return netID; }
            set { netID = value; }
        }
        public int ObjDBType
        {
            get { return objDBType; }
        }
        public short CmdValue
        {
            get { return cmdValue; }
            set { cmdValue = value; }
        }
        public string CmdText
        {
            get { return cmdText; }
            set { cmdText = value; }
        }
        public string PendingKey
        {
            get { return pendingKey; }
            set { pendingKey = value; }
        }
        public int UserRequestID
        {
            get { return userRequestID; }
            set { userRequestID = value; }
        }
        public int WsRequestID
        {
            get { return wsRequestID; }
            set { wsRequestID = value; }
        }
        public int RetryCounter
        {
            get { return retryCounter; }
            set { retryCounter = value; }
        }

        public int Priority
        {
            get { return priority; }
            set { priority = value; }
        }
        public int NetGroupID
        {
            get { return netGroupID; }
            set { netGroupID = value; }
        }

        public DateTime CreateDate
        {
            get { return createDate; }
            set { createDate = value; }
        }
        /// <summary>
        /// Splits cmdText into two-character pairs separated by spaces. The loop runs twice per
        /// whole word, so "0200ABCD" gives 2 words, 4 pairs and "02 00 AB CD " with a trailing
        /// space. Characters past the last full four-character word are not printed. On any
        /// exception it logs the id and returns the raw text.
        /// </summary>
        public string CmdTextToPrint
        {
            get 
            {
                try
                {
                    string res=string.Empty;
                    for (int i= 0 ; i< CmdTextLength*2; i++)
                    {
                        res= res + cmdText.Substring(i * 2, 2)+" " ;                                             
                    }
                    return res;
                }
                catch(Exception Ex)
                {
                    clsGlobal.logErr("ERROR clsWaitingCommands CmdTextToPrint ID=" + id.ToString() , Ex.Message);
                    return cmdText;
                }                
            }
        }

        public int CmdType
        {
            get { return cmdType; }
            set { cmdType = value; }
        }
        /// <summary>
        /// Counts whole four-hex-digit words by integer division. For example, 10 characters give
        /// 2, and fewer than 4 give 0.
        /// </summary>
        public short CmdTextLength
        {
            get 
            {
                return Convert.ToInt16(cmdText.Length / 4);
            }
        }
        /// <summary>
        /// Gives a fixed length for the same seven cmdValue codes that QueryCmd knows, and 0 for
        /// any other code.
        /// </summary>
        public short QueryCmdLength
        {
            get
            {
                switch (cmdValue)
                {
                    case 0x0B:
                        return 19;
                    case 0x31:
                        return 3;
                    case 0x73: //115
                        return 4;
                    case 0x71: //113
                        return 5;
                    case 0xFD: //253
                        return 3;
                    case 0xFE: //254
                        return 3;
                    case 0xFF: //255
                        return 3;
                    default:
                        return 0;
                }
            }
        }
        /// <summary>
        /// Each known code maps to 0x0300 plus the code plus one. For example, 0x31 gives 0x0300 +
        /// 0x31 + 1 = 0x0332, and 0xFF gives 0x0400. Any other code gives 0.
        /// </summary>
        public short QueryCmd
        {
            get
            {
                switch (cmdValue)
                {
                    case 0x0B:
                        return 0x030C; // 780
                    case 0x31:
                        return 0x0332; //818
                    case 0x73: //115
                        return 0x0374; //884   
                    case 0x71: //113
                        return 0x0372; //882
                    case 0xFD: //253
                        return 0x03FE; //1022
                    case 0xFE: //254
                        return 0x03FF; //1023
                    case 0xFF: //255
                        return 0x0400; //1024
                }
                return 0;
            }
        }
        #endregion
        #region CmdTextToDecimal, hex2Dec, init, update

        /// <summary>
        /// Cuts cmdText into four-character chunks and parses each as base-16 into a short. For
        /// example, "0100FFFF" gives [256, -1], since Convert.ToInt16 reads FFFF as the
        /// two's-complement value. Trailing characters short of a full chunk are ignored.
        /// </summary>
        public short[] CmdTextToDecimal
        {
            get
            {
                try
                {
                    // The array length and the loop bound use the same integer division, so every
                    // slot is filled before the array is returned.
                    short[] res = new short[cmdText.Length / 4];
                    int loc = 0;
                    for (int i = 0; i < cmdText.Length / 4; i++)
                    {
                        res[i]=hex2Dec(cmdText.Substring(loc, 4));
                        loc += 4;
                    }
                    return res;
                }
                catch(Exception Ex)
                {
                    // A non-hex chunk makes Convert throw. The caller then gets an empty array
                    // rather than a partly filled one.
                    clsGlobal.logErr("ERROR clsWaitingCommands CmdTextToDecimal ID=" + id.ToString() , Ex.Message);
                    return new short[0];
                }                
            }
        }

        /// <summary>
        /// Throws FormatException on a non-hex character. Callers catch it.
        /// </summary>
        private short hex2Dec(string oHexStr)
        {
                return Convert.ToInt16(oHexStr, 16);
        }

        /// <summary>
        /// A null becomes an empty string, and each single quote is doubled so the text stays
        /// inside its quoted SQL literal. For example, ab'c becomes ab''c.
        /// </summary>
        private static string sqlStr(string oStr)
        {
            return oStr == null ? string.Empty : oStr.Replace("'", "''");
        }

        /// <summary>
        /// The flags are reset before any column is read, so a reused instance does not carry over
        /// polling or baud-rate state. A missing column or a failed conversion returns false. In
        /// that case, fields read before the failure hold the new row's values and later fields
        /// keep their old ones.
        /// </summary>
        public bool init(DataRow drWaitingCommands)
        {
            bool res = false;
            try
            {
                deleted = false; //changeBaudRatePermanently==true alredy changed  
                atBaudRate = 0; //doesn't matter till changeBaudRatePermanently is true
                fromDB = true;
                changeBaudRatePermanently=false;
                stopThePolling = false;
                startThePolling = false;
                id = clsGlobal.oTi(drWaitingCommands["ID"]);
                createDate = clsGlobal.oTd(drWaitingCommands["DateCreated"]);
                lastUpdateDate = clsGlobal.oTd(drWaitingCommands["lastUpdateDate"]);
                ctlTblType = clsGlobal.oTi(drWaitingCommands["ctlTableNum"]);
                ctlTblIndex = clsGlobal.oTi(drWaitingCommands["ctlTableIndex"]);
                netGroupID = clsGlobal.oTi(drWaitingCommands["netGroupID"]);
                cmdValue = clsGlobal.oTsh(drWaitingCommands["cmdValue"]);
                ctlID = clsGlobal.oTi(drWaitingCommands["ctlID"]);
                netID = clsGlobal.oTi(drWaitingCommands["netID"]);
                objDBType = clsGlobal.oTi(drWaitingCommands["ObjDBType"]);
                objDBID = clsGlobal.oTi(drWaitingCommands["ObjDBID"]);
                cmdType = clsGlobal.oTi(drWaitingCommands["cmdType"]);
                cmdText = clsGlobal.oTs(drWaitingCommands["cmdText"]);
                objStatus = clsGlobal.oTi(drWaitingCommands["objStatus"]);
                dirty = clsGlobal.oTi(drWaitingCommands["dirty"]);
                lastResult = clsGlobal.oTs(drWaitingCommands["lastResult"]);
                userRequestID = clsGlobal.oTi(drWaitingCommands["userID"]);
                wsRequestID = clsGlobal.oTi(drWaitingCommands["wsID"]);
                retryCounter = clsGlobal.oTi(drWaitingCommands["retryCounter"]);
                pendingKey = clsGlobal.oTs(drWaitingCommands["pendingKey"]);
                priority= clsGlobal.oTi(drWaitingCommands["priority"]);
                res = true;
            }
            catch (Exception ex)
            {
                res = false;
                clsGlobal.logErr("ERROR clsWaitingCommands init ID=" + id.ToString(), ex.Message);
            }
            return res;
        }

        /// <summary>
        /// Resets the same flags, then loads the first row in comSync{mainGroupID} that matches
        /// value, type and network. It returns false when nothing matches, and then leaves every
        /// column-backed field unchanged.
        /// </summary>
        public bool init(int oCmdValue,int oCmdType, int oNetID)
        {
            bool res = false;
            try
            {
                deleted = false; //changeBaudRatePermanently==true alredy changed  
                atBaudRate = 0; //doesn't matter till changeBaudRatePermanently is true
                fromDB = true;
                changeBaudRatePermanently=false;
                stopThePolling = false;
                startThePolling = false;
                clsDB cDB=new clsDB();
                // {0} is used twice, for the table suffix and for NetGroupID. So the loaded
                // netGroupID equals mainGroupID, and the later updates that use netGroupID as the
                // table suffix hit the same table.
                string sql = "select top 1 * from comSync{0} where cmdValue={1} and cmdType={2} and NetID={3} and NetGroupID={0}";
                   
                sql = string.Format(sql, clsGlobal.mainGroupID, oCmdValue, oCmdType, oNetID);
                DataSet ds = cDB.getDataSetBySql(sql);
                // An empty DataSet or an empty first table both leave res false without logging.
                if (ds.Tables.Count > 0)
                {
                    if (ds.Tables[0].Rows.Count > 0)
                    {
                        DataRow drWaitingCommands =ds.Tables[0].Rows[0];
                        id = clsGlobal.oTi(drWaitingCommands["ID"]);
                        createDate = clsGlobal.oTd(drWaitingCommands["DateCreated"]);
                        lastUpdateDate = clsGlobal.oTd(drWaitingCommands["lastUpdateDate"]);
                        ctlTblType = clsGlobal.oTi(drWaitingCommands["ctlTableNum"]);
                        ctlTblIndex = clsGlobal.oTi(drWaitingCommands["ctlTableIndex"]);
                        netGroupID = clsGlobal.oTi(drWaitingCommands["netGroupID"]);
                        cmdValue = clsGlobal.oTsh(drWaitingCommands["cmdValue"]);
                        ctlID = clsGlobal.oTi(drWaitingCommands["ctlID"]);
                        netID = clsGlobal.oTi(drWaitingCommands["netID"]);
                        objDBType = clsGlobal.oTi(drWaitingCommands["ObjDBType"]);
                        objDBID = clsGlobal.oTi(drWaitingCommands["ObjDBID"]);
                        cmdType = clsGlobal.oTi(drWaitingCommands["cmdType"]);
                        cmdText = clsGlobal.oTs(drWaitingCommands["cmdText"]);
                        objStatus = clsGlobal.oTi(drWaitingCommands["objStatus"]);
                        dirty = clsGlobal.oTi(drWaitingCommands["dirty"]);
                        lastResult = clsGlobal.oTs(drWaitingCommands["lastResult"]);
                        userRequestID = clsGlobal.oTi(drWaitingCommands["userID"]);
                        wsRequestID = clsGlobal.oTi(drWaitingCommands["wsID"]);
                        retryCounter = clsGlobal.oTi(drWaitingCommands["retryCounter"]);
                        pendingKey = clsGlobal.oTs(drWaitingCommands["pendingKey"]);
                        priority = clsGlobal.oTi(drWaitingCommands["priority"]);
                        res = true;
                    }
                }                
            }
            catch (Exception ex)
            {
                res = false;
                clsGlobal.logErr("ERROR clsWaitingCommands init ID=" + id.ToString(), ex.Message);
            }
            return res;
        }

        /// <summary>
        /// Looks the id up in comSync{mainGroupID}, not comSync{netGroupID}. A query error returns
        /// false just as a missing row does.
        /// </summary>
        public bool checkIfRowExists()
        {
            bool res = false;
            try
            {
                clsDB cDB = new clsDB();                
                string sql = string.Format("select id from comSync{0} where ID={1} ",clsGlobal.mainGroupID,id);
                DataSet ds = cDB.getDataSetBySql(sql);
                if (ds.Tables.Count > 0)
                {
                    if (ds.Tables[0].Rows.Count > 0)
                    {                        
                        res = true;
                    }
                }
            }
            catch (Exception ex)
            {
                res = false;
                clsGlobal.logErr("ERROR clsWaitingCommands checkIfRowExists ID=" + id.ToString(), ex.Message);
            }
            return res;
        }
        /// <summary>
        /// Rewrites every column-backed field to the row with this ID. It also sets ObjStatus to 1,
        /// clears LastResult and increments Dirty in the database. The local dirty field is not
        /// changed, so a later updateOK or updateNotOK on this instance matches no row until init
        /// reloads it. RetryCounter is not written.
        /// </summary>
        public bool updateCommand()
        {
            bool res = false;
            try
            {
                string updateSql = "Update [ComSync" + netGroupID + "] " +
                   "Set [LastUpdateDate]= '" + DateTime.Now.ToString("yyyyMMdd HH:mm:ss") +
                   "', [NetGroupID]= " + netGroupID +
                   ",[NetID]= " + netID +
                   ", [CtlID]= " + ctlID +
                   ",[CtlTableNum]= " + ctlTblType +
                   ",[CtlTableIndex]= " + ctlTblIndex +
                   ",[ObjDBType]=" + objDBType +
                   ",[ObjDBID]= " + objDBID +
                   ", [CmdType]=" + cmdType +
                   ",[CmdValue]=" + cmdValue +
                   ", [CmdText]= '" + sqlStr(cmdText) +
                   "',[PendingKey]='" + sqlStr(pendingKey) +
                   "',[ObjStatus]=1, [LastResult]='',[Dirty]=[Dirty]+1,[UserID]=" + userRequestID + " ,[WSID]=" + wsRequestID +  
                   ", [Priority]= " + priority +
                   " WHERE ID = " + id;
                // Returns from inside the try so the catch can log with the id. The final return
                // is reached only after an exception.
                res = update(updateSql);
                return res;
            }
            catch (Exception ex)
            {
                clsGlobal.logErr("ERROR clsWaitingCommands updateCommand  ID=" + id.ToString(), ex.Message);
                res = false;
            }
            return res;
        }

        /// <summary>
        /// A sentRes of 0 is the success path. Any other value is handed to updateNotOK as the
        /// result code.
        /// </summary>
        public bool updateCommandAnswer(int sentRes)
        {
            bool res = false;
            try
            {               
                if (sentRes == 0)
                {
                    if (objDBID==0 && pendingKey=="Batch") //dummy record in waitingCommands - to trigger sql query result
                    {
                        res = delete();
                    }
                    else
                        res = updateOK();
                }
                else
                {
                    res = updateNotOK(sentRes);
                }
                return res;
            }
            catch (Exception ex)
            {
                res = false;
                clsGlobal.logErr("ERROR clsWaitingCommands updateCommandAnswer  ID=" + id.ToString(), ex.Message);
            }
            return res;
        }

        /// <summary>
        /// Placeholder {2} serves both as the table suffix and as the NetGroupID column. LastResult
        /// receives the unquoted word Null, so the column gets SQL NULL rather than the text. The
        /// ID column is not supplied, and the new row's ID is not read back into the id field.
        /// </summary>
        public bool insert()
        {
            bool res = false;
            try
            {
                string insertSql = "INSERT INTO [ComSync{2}]"+

                   "([DateCreated]"+
                   ",[LastUpdateDate]"+
                   ",[NetGroupID]"+
                   ",[NetID]"+
                   ",[CtlID]"+
                   ",[CtlTableNum]"+
                   ",[CtlTableIndex]"+
                   ",[ObjDBType]"+
                   ",[ObjDBID]"+
                   ",[CmdType]"+
                   ",[CmdValue]"+
                   ",[CmdText]"+
                   ",[PendingKey]"+
                   ",[ObjStatus]"+
                   ",[LastResult]"+
                   ",[Dirty]"+
                   ",[UserID]"+
                   ",[WSID]"+
                   ",[RetryCounter]"+
                   ",[Priority])"+
                    "VALUES"+
                   "('{0}','{1}',{2},{3} ,{4} ,{5} ,{6} ,{7},{8} ,{9},{10},'{11}','{12}',{13},{14},{15},{16} ,{17} ,{18},{19})"; 
           
                insertSql = string.Format(insertSql, createDate.ToString("yyyyMMdd HH:mm:ss"), lastUpdateDate.ToString("yyyyMMdd HH:mm:ss"),
                  netGroupID,
                  netID, ctlID, ctlTblType, ctlTblIndex, objDBType, objDBID, cmdType, cmdValue, sqlStr(cmdText), sqlStr(pendingKey), objStatus, "Null",
                  dirty, userRequestID, wsRequestID, retryCounter,priority );                
                res = update(insertSql);
                return res;
            }
            catch (Exception ex)
            {
                res = false;
                clsGlobal.logErr("ERROR clsWaitingCommands insert  ID=" + id.ToString(), ex.Message);
            }
            return res;
        }

        /// <summary>
        /// The placeholders are swapped relative to the argument order: {1} is the table suffix
        /// (netGroupID) and {0} is the id.
        /// </summary>
        private bool delete()
        {
            string deleteSql = string.Format("Delete from comSync{1} where ID={0}", id, netGroupID);
            bool res = update(deleteSql);
            return res;
        }


        /// <summary>
        /// Marks the row Done and zeroes both dirty and retryCounter, storing the current
        /// lastResult. The dirty check means that if the row was re-queued after this instance
        /// loaded it, nothing is changed and the newer request stays pending.
        /// </summary>
        private  bool updateOK()
        {
            string sqlUpdateOk = "Update comSync{5} set lastResult='{0}', dirty=0, retryCounter=0,objStatus={1}, LastUpdateDate='{2}' where ID={3} and dirty={4}";
            string preparedSql = string.Format(sqlUpdateOk, sqlStr(lastResult), (int)ObjStatus.Done,DateTime.Now.ToString("yyyyMMdd HH:mm:ss"),id,dirty,netGroupID);
            bool res =  update(preparedSql);            
            return res;
        }

        /// <summary>
        /// clsGlobal.wrongCommandAnswer picks the path. When it is true, the row is closed as Done
        /// with retryCounter -1, dirty reset and " error - stopRetry" appended to lastResult.
        /// Otherwise the row is set to Error with one more retry, and dirty is left as it is.
        /// </summary>
        private bool updateNotOK(int oCommResult)
        {
            string preparedSql = string.Empty;       
            if (clsGlobal.wrongCommandAnswer(oCommResult))
            {
                string sqlUpdateNotOk = "Update comSync{5} set lastResult='{0}', dirty=0, retryCounter=-1,objStatus={1}, LastUpdateDate='{2}' where ID={3} and dirty={4}";
                preparedSql = string.Format(sqlUpdateNotOk, sqlStr(lastResult + " error - stopRetry"), (int)ObjStatus.Done, DateTime.Now.ToString("yyyyMMdd HH:mm:ss"), id, dirty, netGroupID);
            }
            else
            {
                string sqlUpdateNotOk = "Update comSync{5} set lastResult='{0}', retryCounter=retryCounter+1, objStatus={1}, LastUpdateDate='{2}' where ID={3} and dirty={4}";
                preparedSql = string.Format(sqlUpdateNotOk, sqlStr(lastResult), (int)ObjStatus.Error, DateTime.Now.ToString("yyyyMMdd HH:mm:ss"), id, dirty, netGroupID);
            }            
            // Starts at -1 so the value is negative if the overload below fails before
            // executeBySql sets it.
            int recAffected=-1;
            bool res = update(preparedSql,out recAffected);
            if (!res)
            {
                clsGlobal.logErr("ERROR clsWaitingCommands updateNotOK executeBySql Sql="+preparedSql ,"");
            }
            else if(recAffected <1)
            {
                if (FromDB)
                {
                    bool exist = checkIfRowExists();
                    if (!exist)
                    {
                        Deleted = true; 
                    } 
                }
                else
                {
                    clsGlobal.logErr("ERROR clsWaitingCommands updateNotOK we should not get here - dummy commands should not reach this function","");                
                }
            }
            return res;
        }

        /// <summary>
        /// Returns whatever clsGlobal.cDB.executeBySql reports. An exception is logged with the id
        /// and gives false.
        /// </summary>
        private bool update(string oSql)
        {
            bool res = false;
            try
            {
                res = clsGlobal.cDB.executeBySql(oSql);
                if (!res)
                {
                    clsGlobal.logErr("ERROR clsWaitingCommands update - failed to update res=", res.ToString());
                }
                return res;
            }
            catch (Exception ex)
            {
                res = false;
                clsGlobal.logErr("ERROR clsWaitingCommands update ID=" + id.ToString(), ex.Message);
            }
            return res;
        }

        /// <summary>
        /// The out value is always assigned before returning. It stays -1 when executeBySql throws.
        /// </summary>
        private bool update(string oSql, out int oRecAffected)
        {
            bool res = false;
            int recAffected = -1;
            try
            {
                res = clsGlobal.cDB.executeBySql(oSql,out recAffected);
                if (!res)
                {
                    clsGlobal.logErr("ERROR clsWaitingCommands update - failed to update res=", res.ToString());
                }
                
            }
            catch (Exception ex)
            {
                res = false;
                clsGlobal.logErr("ERROR clsWaitingCommands update ID=" + id.ToString(), ex.Message);
            }
            oRecAffected = recAffected;
            return res;
        }
        #endregion
        #region GetDateTimeCmdText()



        /// <summary>
        /// Packs the current local time into three words of four hex digits each. The first word is
        /// hour then minute, for example 14*256+5 = 3589 = 0x0E05. The second is ((day of week +
        /// 1)*32 + day of month) then month. The third is years since 2000 then second.
        /// </summary>
        public string GetDateTimeCmdText()
        {
            try
            {
                DateTime dt = DateTime.Now;
                int min = dt.Hour * 256 + dt.Minute;
                // Day of month needs at most 5 bits (31), so multiplying the day-of-week value by
                // 32 keeps both in one byte. The largest case is 7*32+31 = 255.
                int hun = ((int)dt.DayOfWeek +1)*32 * 256 + dt.Day * 256 + dt.Month;
                int des = (dt.Year - 2000) * 256 + dt.Second;
                string res = clsGlobal.zero(clsGlobal.hex(min), 4);
                res += clsGlobal.zero(clsGlobal.hex(hun), 4);
                res += clsGlobal.zero(clsGlobal.hex(des), 4);
                return res;
            }
            catch (Exception Ex)
            {
                // On failure the log entry gets no id, and a fixed two-character string is
                // returned instead of the 12-character text.
                clsGlobal.logErr("ERROR clsWaitingCommands GetDateTimeCmdText", Ex.Message);
                return "32";
            }
        }
        #endregion
    }
}
