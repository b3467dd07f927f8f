/*
 * Holds the process-wide settings, paths, database helpers and logging for a service instance
 * bound to one net group, all as static members of clsGlobal. reloadParams fills most of this
 * state in order. It reads app.config settings and clamps each with betweenValues. It then finds
 * the main application's name from a *.nam file in appPath and reads that application's .ini for
 * the SQL connection string and other keys. Finally it queries the NetGroups and PC tables to set
 * the main or backup role and the PC IDs. Field initializers only give defaults, and the path
 * fields are rebuilt with the net-group number, so checkDirs and the log file names give different
 * results before and after reloadParams runs. logErr writes a daily log file under a lock and
 * moves to a new file when the current one grows too large; the shutdown helpers write and delete
 * request records keyed by PC ID through secMngService.clsParam.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.IO;
using System.Reflection;
using System.Net;
using System.Net.Sockets;
using System.Configuration;
using System.Diagnostics;
using System.Security.Principal;
using System.Data.Sql;
 

namespace evraTor
{
    /// <summary>
    /// Every member is static, so the whole process shares one copy; reloadParams writes fields
    /// such as connectString, myNetGroupID and the path strings with no lock around them.
    /// </summary>
    public static class clsGlobal
    {
        /// <summary>
        /// shutDownMainApp and shutDownBackupApp store ShutDown as an unsigned number turned into
        /// text, i.e. "1"; no method here uses Restart.
        /// </summary>
        public enum RequestType
        {
            ShutDown = 1,  //bit# 0
            Restart = 2,  //bit# 1
        }
 
        /// <summary>
        /// Fallback sink: logErr writes here when writing its own log file throws, and logStart
        /// also sends the startup settings here.
        /// </summary>
        public static clsEventLog evLog = new clsEventLog();
        /// <summary>
        /// When not empty, names the size-overflow log file for the current day that logErr keeps
        /// appending to; cleared whenever the day's base file name changes.
        /// </summary>
        public static string extendedFileName = string.Empty;
        /// <summary>
        /// Counts logErr writes since the last size check. It runs 1, 2, ... 1000, and on the
        /// 1001st write it resets to 1, so the file size is checked on the first write and then
        /// once per 1000 writes.
        /// </summary>
        public static int errLineNum = 0;

        /// <summary>
        /// Both names are pulled from the connection string's Initial Catalog and Data Source
        /// entries by getToken, so they hold "NE" when the entry is missing.
        /// </summary>
        public static string strDBName = string.Empty;
        public static string strServerName =string.Empty;
        public static bool isSql2000 = false;
        /// <summary>
        /// Set from the ini DBType key; stays 0 when the key is absent, a value that matches no
        /// DBType member.
        /// </summary>
        public static int dbTypeID = 0;
        /// <summary>
        /// Starts as the folder of the running assembly; reloadParams replaces it with the
        /// app.config applicationPath when that value has at least 3 characters, and every other
        /// path below is built from it.
        /// </summary>
        public static string appPath = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
        /// <summary>
        /// These defaults carry no net-group number; reloadParams rebuilds them as
        /// appPath\PolEvt&lt;group&gt;\Messages\..., so checkDirs creates different folders before
        /// and after that call.
        /// </summary>
        public static string appPathPolling = appPath + @"\PolEvt";
        public static string appPathMsg = appPathPolling + @"\Messages";
        public static string appPathMsgIO = appPathMsg + @"\IOstatus";
        public static string appPathQueryAnswer = appPathMsg + @"\QueryAnswer";
        public static string appPathAlrmBus2 = appPathMsg + @"\AlarmsBus2";
        /// <summary>
        /// The file name, without ".nam", of a *.nam file found in appPath; reloadParams builds
        /// iniFileName from it.
        /// </summary>
        public static string targetAppName=string.Empty;
        public static string iniFileName= string.Empty;
        /// <summary>
        /// Built by reloadParams from the ini SQL_Connect value; executeNonQuery opens a fresh
        /// connection with it on every call.
        /// </summary>
        public static string connectString= string.Empty;
        public static string appName = Assembly.GetExecutingAssembly().GetName().Name;
        /// <summary>
        /// This default has no group number, while logErr builds "evraTorLog&lt;group&gt;_..."
        /// names; so the first logErr call before reloadParams sees a new name and resets
        /// extendedFileName and errLineNum.
        /// </summary>
        public static string logfileName = appPath + @"\Log\evraTorLog_" +
                                    DateTime.Now.Year.ToString() + "_" +
                                    DateTime.Now.Month.ToString() + "_" +
                                    DateTime.Now.Day.ToString() + ".txt";
        public static string queuePathUI = appPath + @"\serviceUIQueueIn";
        /// <summary>
        /// reloadParams replaces this with the ini wx value plus one when that key is present.
        /// </summary>
        public static short systemProtocol = 64;
        public static string NetTypeTCP = "TCP";
        public static string NetTypeCOM = "COM";
        public static Dictionary<int, clsNet> netCol = new Dictionary<int, clsNet>();

        /// <summary>
        /// Both DataSets stay null until reloadParams loads them from clsMaintMsg and
        /// clsQueryResultMsg.
        /// </summary>
        public static DataSet maintMsgDs;
        public static DataSet queryMsgDs;

        public static SqlConnection DBconnection;
        public static clsDB cDB = new clsDB();
        /// <summary>
        /// reloadParams clamps this to 1..600 seconds; the default is 60.
        /// </summary>
        public static int sqlServerCommandTimeout=60;
        /// <summary>
        /// reloadParams clamps this to 0..10.
        /// </summary>
        public static int retryCountOnSavingTrn =3;
        
        /// <summary>
        /// reloadParams clamps this to 1..10000; the default is 500.
        /// </summary>
        public static int tibboSettingReceiveAnswerTimeout=500;
        /// <summary>
        /// These four flags are read as integers and capped at 1, so any configured number of 1 or
        /// more means true and 0 or less means false.
        /// </summary>
        public static bool resetComToTcpConverterOnConnect=false;
        public static bool setBaudRateOnConnect=false;
        
        public static bool resetComToTcpConverterOnError=true;
        public static bool setBaudRateOnError=true;

        /// <summary>
        /// reloadParams clamps this to 1..10.
        /// </summary>
        public static int broadcastCountToSend = 3;

        // comSync ObjStatus values (see clsWaitingCommands.ObjStatus) and the other codes
        // clsNetGroup writes into its SQL. SentButInsertFailed is written by nothing, so the
        // "objStatus <> SentButInsertFailed" filters match every row.
        public const int objStatus_Pending = 1;
        public const int objStatus_FailedWaitingForRetry = 4;
        public const int objStatus_SentButInsertFailed = 5;
        public const int busNumber0 = 0;
        // Result given to addCommandToRetryQueue for rows reloaded for retry: not a code
        // wrongCommandAnswer accepts, so the row is queued.
        public const int noCommResult = 0;

        public enum ComToTcpType
        {
            tibbo = 1,  
            lantronix = 2,  
        };

        /// <summary>
        /// -1 marks an invalid call and the other errors start at 256; wrongCommandAnswer treats
        /// eight of these codes as a bad answer rather than a communication failure.
        /// </summary>
        public enum ModBusCommResult
        {
            MBUS_INVALIDCALL = -1,

            MBUS_INVALIDH = 256,	    // Invalid modbus network handle
            MBUS_INPROGRESS = 257,	// Operation in progress
            MBUS_INVALIDADDR = 258,	// Invalid controller address
            MBUS_INVALIDID = 259,		// Invalid transaction ID in response
            MBUS_INVALIDLEN = 260,		// Invalid length in response
            MBUS_INVALIDCMD = 261,		// Invalid Modbus command
            MBUS_OUTOFMEM = 262,		// Invalid memory
            MBUS_TIMEOUT = 263,		// Receive timeout
            MBUS_INVALIDPROTO = 264,	// Invalid protocol ID in response
            MBUS_CHECKSUM = 265,		// Modbus data checksum error
            MBUS_NOTCONNECTED = 266,	// Not connected to server/controller
            MBUS_INVALRSP = 267,		// Invalid response received
            MBUS_WRITEFAIL = 268,		// Write failure
            MBUS_SVRNOTCONN = 269,	// Server not connected
            MBUS_UNINIT = 270,	// Server not connected
            MBUS_DEMOEXPIRED = 271, // Trial period expired-registration required
            MBUS_NOTSUPPORTED = 272,// Unsupported command

            MBUS_INVCTRADDR	= 273,	//Invalid controller address
            MBUS_INVRESPCODE = 274,	//Invalid response code
            MBUS_BADENCRYPT	= 275	//Bad encryption key
        };
        /// <summary>
        /// reloadParams clamps this to 4800..115200; values in between are kept as given and are
        /// not rounded to a standard rate.
        /// </summary>
        public static int commBaudRate = 38400;
        /// <summary>
        /// Set to true only when the ini DoPolling value converts to exactly 1.
        /// </summary>
        public static bool doPollingOnStartup = false;
        /// <summary>
        /// Returns true only for text that parses as a positive Int32. "0", "-5", "1.5", null and
        /// numbers beyond the Int32 range all give false, because a failed TryParse leaves number
        /// at 0.
        /// </summary>
        public static bool isNumeric(string oStrNum)
        {
            int number=0;
            Int32.TryParse(oStrNum, out number);
            return number > 0;

        }



        /// <summary>
        /// Parses RedundancyPingTestAddress as a URI and pings only its host, waiting up to 3000
        /// ms. Any failure, including an address that is not an absolute URI, is logged and returns
        /// false.
        /// </summary>
        public static bool IsPingOK()
        {
            bool res = false;
            try
            {
                Uri myUri = new Uri(RedundancyPingTestAddress);
                var host = myUri.Host;
                var ping = new System.Net.NetworkInformation.Ping();
                var result = ping.Send(host, 3000);
                if (result.Status == System.Net.NetworkInformation.IPStatus.Success)
                {
                    return true;
                }

            }
            catch (Exception err)
            {
                logErr("ERROR IsPingOK", err.Message);
            }
            return res;
        }

        /// <summary>
        /// Padding never shortens the text: zero("123", 2) returns "123". An oLength of 0 means 2.
        /// </summary>
        public static string zero(string oStr, int oLength)
        {

            if (oLength == 0) { oLength = 2; }
            return oStr.PadLeft(oLength, '0');// for 2 digits: 7 -> "07" but 11 -> "11"
        }

        /// <summary>
        /// Gives uppercase hex with no leading zeros, e.g. 255 gives "FF"; a negative number gives
        /// its two's-complement form, e.g. -1 gives "FFFFFFFF".
        /// </summary>
        public static string hex(int oNum)
        {
            return oNum.ToString("X");
        }

        /// <summary>
        /// The result is the absolute value, so argument order does not matter, and fractions are
        /// kept, e.g. 1500 ms apart gives 1.5.
        /// </summary>
        public static double DateDiff(DateTime fromDate, DateTime toDate)
        {
            //result in seconds
            return Math.Abs(toDate.Subtract(fromDate).TotalSeconds);
        }


        /// <summary>
        /// Same as DateDiff but in days; 36 hours apart gives 1.5.
        /// </summary>
        public static double DateDiffDays(DateTime fromDate, DateTime toDate)
        {
            //result in day
            return Math.Abs(toDate.Subtract(fromDate).TotalDays);
        }

        /// <summary>
        /// Opens a new connection per call and runs the SQL with a fixed 300-second timeout. Any
        /// error, including an empty connectString, is logged with the SQL text and returns false.
        /// The using block disposes the connection even when execution throws; the explicit Close
        /// runs only on success.
        /// </summary>
        public static bool executeNonQuery(string oStrSql)
        {
            bool res = true;
            try
            {
                using (SqlConnection conn = new SqlConnection(connectString))
                {
                    conn.Open();
                    SqlCommand cmm = new SqlCommand(oStrSql, conn)
                    {
                       CommandTimeout = 300
                    };
                    cmm.ExecuteNonQuery();
                    conn.Close();

                }
            }
            catch (Exception err)
            {
                res = false;
                logErr("ERROR executeNonQuery sql: " + oStrSql, err.Message);
            }
            return res;
        }




        /// <summary>
        /// oToken must already be upper case, because it is searched in an upper-cased copy;
        /// callers pass ToUpper() values. The first match anywhere in the string is used, then the
        /// text between the next '=' and the following ';' is returned, trimmed. Example: "Data
        /// Source=srv1;Initial Catalog=db;" with "DATA SOURCE" gives "srv1". Returns "NE" when the
        /// token, '=' or ';' is missing, and an empty string for an empty value such as "Server
        /// SPN=;".
        /// </summary>
        public static string getToken(string oConnectString, string oToken)
        {
            int index = oConnectString.ToUpper().IndexOf(oToken);
            if (index > -1)
            {
                int index2 = oConnectString.IndexOf("=", index);
                if (index2 > -1)
                {
                    int index3 = oConnectString.IndexOf(";", index2);
                    if (index3 > -1)
                    {
                        // The length index3 - index2 takes in the ';' itself, which the Replace
                        // then removes; doubled quotes are also stripped.
                        return oConnectString.Substring(index2 + 1, index3 - index2).Replace(";", String.Empty).Trim().Replace("\"\"", string.Empty);
                    }
                }
            }
            return "NE";
        }

        /// <summary>
        /// Removes from the token start through the next ';' inclusive, e.g. "Provider=X;Data
        /// Source=srv1;" with "PROVIDER" gives "Data Source=srv1;". The string is returned
        /// unchanged when the token is absent or has no ';' after it, which is why reloadParams
        /// first appends a ';' to the connection string.
        /// </summary>
        public static string removeToken(string oConnectString, string oToken)
        {
            int index = oConnectString.ToUpper().IndexOf(oToken);
            if (index > -1)
            {
                int index2 = oConnectString.IndexOf(";", index);
                if (index2 > -1)
                {
                    return oConnectString.Remove(index, index2 - index + 1);
                }
            }
            return oConnectString;
        }

        /// <summary>
        /// Takes the first non-empty line that contains key anywhere, case-insensitively. It strips
        /// the key with a case-sensitive Replace and returns what follows the first '='. A matching
        /// line with no '=' is returned whole, minus the key, because IndexOf gives -1 and
        /// Substring(0) keeps everything. A missing file or no match gives an empty string. Unlike
        /// the private overload, read errors are not caught here.
        /// </summary>
        public static string getMainAppIniStr(string oFileName, string key)
        {
            if (!File.Exists(oFileName))
            {
                logErr("ERROR ini file not found", oFileName);
                return string.Empty;

            }

            using (TextReader tr = File.OpenText(oFileName))
            {
                string str = string.Empty;
                string textLine;
                int i;
                while ((textLine = tr.ReadLine()) != null)
                {
                    if (textLine.Length > 0)
                    {
                        if (textLine.ToUpper().IndexOf(key.ToUpper()) > -1)
                        {
                            str = textLine.Replace(key, "");
                            i = str.IndexOf("=");
                            str = str.Substring(i + 1);
                            break;
                        }
                    }
                }
                return str;
            }

        }

       
        /// <summary>
        /// Turns an empty string into DBNull.Value so it is stored as a database NULL; null itself
        /// is returned as null, not as DBNull.
        /// </summary>
        public static object sTn(string s)
        {
            if (s == "") { return DBNull.Value; } else { return s; }
        }

        /// <summary>
        /// DBNull gives 0, and null also gives 0 through Convert. A non-numeric or empty string
        /// throws FormatException, which is why reloadParams turns "" into "0" before some calls
        /// and relies on its catch for the rest.
        /// </summary>
        public static int oTi(object o)
        {
            if (o == DBNull.Value) { return 0; } else { return Convert.ToInt32(o); }
        }
        /// <summary>
        /// DBNull maps to DateTime.MinValue; the overload below lets the caller choose that value.
        /// </summary>
        public static DateTime oTd(object o)
        {
            if (o == DBNull.Value) { return DateTime.MinValue; } else { return Convert.ToDateTime(o); }

        }
        public static DateTime oTd(object o,DateTime defValue )
        {
            if (o == DBNull.Value) { return defValue; } else { return Convert.ToDateTime(o); }

        }
        /// <summary>
        /// DBNull gives 0; values outside the Int16 range throw OverflowException.
        /// </summary>
        public static Int16 oTsh(object o)
        {
            if (o == DBNull.Value) { return 0; } else { return Convert.ToInt16(o); }
        }

        /// <summary>
        /// DBNull gives 0; values outside 0..255 throw OverflowException.
        /// </summary>
        public static byte oTb(object o)
        {
            if (o == DBNull.Value) { return 0; } else { return Convert.ToByte(o); }
        }

        /// <summary>
        /// DBNull and null both give an empty string.
        /// </summary>
        public static string oTs(object o)
        {
            if (o == DBNull.Value) { return string.Empty; } else { return Convert.ToString(o);}
        }

        /// <summary>
        /// Each word is written as two space-separated byte pairs, e.g. {0x000F, 0x1234} with
        /// oLength 2 gives "00 0F 12 34". An oLength of 0 or less gives "", and an oLength greater
        /// than the array length throws IndexOutOfRangeException.
        /// </summary>
        public static string arrayToHexString(UInt16[] myData, Int16 oLength)
        {
            string strRes = "";
            for (int ii = 0; ii < oLength; ii++)
            {
                string strNum = zero(hex(myData[ii]),4);// strNum will always have 4 chars , but it can start with 0's e.g.: 0000
                strRes = String.Concat(strRes, strNum.Substring(0, 2), " ", strNum.Substring(2,2), " ");// for each 16-bit ushort we add exactly 5 chars at the end to the string
            }
            return strRes.TrimEnd(' '); // remove the trailing space
        }

        /// <summary>
        /// This is the reverse of arrayToHexString: spaces are dropped anywhere in the string, then
        /// every 4 hex digits become one word.
        /// </summary>
        public static UInt16[] hexStringToArray(string oString)
        {
            //"0000000F0001 00020004000700080014"
            //this function returns an  Uint16[8];
            //[0]=0000 , [1]=000F, [2]=0001, [3]=0002, [4]=0004, [5]=0007, [6]=0008, [7]=0014, 
            string strHex = oString.Trim().Replace(" ", "");
            // The array size is the digit count divided by 4, rounded down. With 1 to 3 leftover
            // digits, e.g. 5 digits, the last Substring(i, 4) throws ArgumentOutOfRangeException.
            UInt16[] resArr = new UInt16[strHex.Length / 4];

            int pos = 0;
            //first we isolate all chars in strHex in 4-char chunks, and then convert them to 16-bit UNSIGNED Int
            for (int i = 0; i < strHex.Length; i = i + 4)
            {
                resArr[pos++] = Convert.ToUInt16(strHex.Substring(i, 4), 16);
            }
            return resArr;
        }


        /// <summary>
        /// Writes one log entry. The optional Trace output happens outside the lock, and all file
        /// work is serialized by thisLogLock so concurrent callers never interleave. The file is
        /// "Log\evraTorLog&lt;group&gt;_&lt;year&gt;_&lt;month&gt;_&lt;day&gt;.txt" with no zero
        /// padding. When it grows past about 2 MB, entries move to a file that also carries the
        /// hour and minute. Any exception while writing is reported to the event log instead of
        /// being thrown.
        /// </summary>
        public static void logErr(string strMain, string strSecondary)
        {
            try
            {
                if (sendCommandsToDebugMonitor)
                {
                    Trace.WriteLine(DateTime.Now.ToString()+ " netGroupID("+myNetGroupID+"): **logErr** = " + strMain + " - " + strSecondary);
                }

                lock (thisLogLock)
                {
                    string strFileNameDate = string.Empty;
                    // The Log folder is created on demand, so logging works before checkDirs runs.
                    if (!Directory.Exists(appPath + "\\Log"))
                    { Directory.CreateDirectory(appPath + "\\Log"); }

                    strFileNameDate = appPath + "\\Log";

                    strFileNameDate = strFileNameDate + @"\evraTorLog" + myNetGroupID.ToString()+"_"+
                                               DateTime.Now.Year.ToString() + "_" +
                                               DateTime.Now.Month.ToString() + "_" +
                                               DateTime.Now.Day.ToString() + ".txt";

                    // A name different from the remembered one means a new day or a new group
                    // number, so the overflow file and the write counter start over.
                    if (logfileName != strFileNameDate)
                    {
                        //new file
                        logfileName = strFileNameDate;
                        extendedFileName = string.Empty;
                        errLineNum = 0;
                    }
                    else
                    {//still the same day
                         if(extendedFileName!=string.Empty)
                         {strFileNameDate=extendedFileName;}

                    }

                    // A missing file is created with a version header line, and the counter
                    // restarts so the next write triggers a size check.
                    if (!File.Exists(strFileNameDate))
                    { errLineNum = 0; createFileAndAppend(strMain, strSecondary, strFileNameDate); return; }
                    else
                    {
                        errLineNum++;
                        // errLineNum equals 1 on the first write to an existing file and again
                        // after every 1000 writes; only then is the file size read.
                        if (errLineNum > 1000 || errLineNum==1)
                        {
                            errLineNum = 1;
                            FileInfo f = new FileInfo(strFileNameDate);
                            long fileSize = f.Length;
                            // Above about 2 MB, writing moves to a file stamped with hour and
                            // minute, e.g. "evraTorLog1_2024_5_3_14_7.txt". A second
                            // rollover in the same minute reuses and appends to that file.
                            if (fileSize > 2000000)
                            {
                                extendedFileName = appPath + @"\Log\evraTorLog" + myNetGroupID.ToString()+"_" +
                                               DateTime.Now.Year.ToString() + "_" +
                                               DateTime.Now.Month.ToString() + "_" +
                                               DateTime.Now.Day.ToString() + "_"+
                                               DateTime.Now.Hour.ToString() + "_" +
                                               DateTime.Now.Minute.ToString() + ".txt";
                                strFileNameDate=extendedFileName;
                                // If the minute-stamped file already exists, control falls through
                                // and the entry is appended to it.
                                if (!File.Exists(strFileNameDate)) { createFileAndAppend(strMain, strSecondary, strFileNameDate); return; }
                                

                            }
                        }
                        {
                            // The second argument true opens the file in append mode, so existing
                            // entries are kept.
                            using (StreamWriter sw = new StreamWriter(strFileNameDate, true))
                            {
                                // Time parts are not zero-padded, so 14:07:03.005 is written as
                                // "14:7:3:5".
                                string strRowData = DateTime.Now.ToShortDateString() + " " +
                                  DateTime.Now.Hour.ToString() + ":" +
                                  DateTime.Now.Minute.ToString() + ":" +
                                  DateTime.Now.Second.ToString() + ":" +
                                  DateTime.Now.Millisecond.ToString() + " " +
                                  strMain + "  " +
                                  strSecondary;
                                sw.WriteLine(strRowData);
                            }
                        }

                    }
                }
            }
            catch (Exception err)
            {
                // Neither the file nor the Trace output receives this entry; only the event log
                // gets the message and the exception text.
                evLog.write("Error in logErr function - was about to write: mainStr = " + strMain + "  secondStr = " + strSecondary + "  myError=" + err.Message);
            }

        }

        /// <summary>
        /// StreamWriter without the append flag overwrites any file of that name. It writes a
        /// header with the assembly version and then the entry, using DateTime.ToString rather than
        /// logErr's hand-built time format.
        /// </summary>
        public static void createFileAndAppend(string oStrMain, string oStrSecondary, string oFileName)
        {
            using (StreamWriter sw = new StreamWriter(oFileName))
            {
                string strRowData = DateTime.Now.ToString() + " Create log evraTorLog ver:" + System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString();
                sw.WriteLine(strRowData);
                strRowData = DateTime.Now.ToString() + " " +
                                      oStrMain + "  " + oStrSecondary;
                sw.WriteLine(strRowData);

            }
        }

        /// <summary>
        /// thisLogLock serializes logErr's file access, and thisConfigLock serializes writes of the
        /// exe config in saveToAppConfig.
        /// </summary>
        private static object thisLogLock = new object();
        private static object thisConfigLock = new object();
        public static object thisConnectLock = new object();

        public static clsNetGroup myNetGroup;
        /// <summary>
        /// reloadParams clamps this to 1..10000; the default is 500.
        /// </summary>
        public static int selectTopNumberOfPendingRecordsToSend = 500;
        /// <summary>
        /// reloadParams clamps this to 1..1000 seconds.
        /// </summary>
        public static int getPendingsOnLoadIntervalInSeconds = 5;
        /// <summary>
        /// reloadParams reads this from NetGroups.udpListenPort for this group and clamps it to
        /// 1..10000000; 11100 is kept only when no row is found.
        /// </summary>
        public static int udpPortToListenOn = 11100;
        public static clsUdpListener udpListener = new clsUdpListener();
        public static DateTime LastUdpCallDate = DateTime.MinValue;
        /// <summary>
        /// reloadParams clamps this to 1..1000.
        /// </summary>
        public static int heartBeatCountErrorBeforeSwitch = 3;
        /// <summary>
        /// Must be an absolute URI, because IsPingOK parses it with Uri and pings only the host
        /// part.
        /// </summary>
        public static string RedundancyPingTestAddress = "http://www.google.com";
        /// <summary>
        /// reloadParams clamps this to 1..1000 seconds.
        /// </summary>
        public static int SwapBackToBus1DelayInSec = 300;
        /// <summary>
        /// True when NetGroups.isBackup for this group reads back as the text "1".
        /// </summary>
        public static bool isBackupGroup = false;
        public static bool backupTookOver = false;

        /// <summary>
        /// Reads iniFileName and matches only lines that begin with the key after leading spaces,
        /// case-insensitively, so "xDBType=..." does not match "DBType". A matching line with no
        /// '=' does not stop the search, but if no later line matches, that line minus the key is
        /// returned. The Replace is case-sensitive and removes every copy of the key, including any
        /// inside the value. Errors are logged and return what was found so far.
        /// </summary>
        private static string getMainAppIniStr(string str)
        {
            string resultStr = string.Empty;
            try
            {

                if (!File.Exists(iniFileName))
                {
                    logErr("ERROR ini file not found", iniFileName);
                    return string.Empty;

                }

                using (TextReader tr = File.OpenText(iniFileName))
                {
                    string textLine;

                    while ((textLine = tr.ReadLine()) != null)
                    {

                        if (textLine.Length > 0)
                        {
                            if (textLine.TrimStart().ToUpper().IndexOf(str.ToUpper()) == 0)
                            {
                                resultStr = textLine.Replace(str, "");
                                int i = resultStr.IndexOf("=");
                                if (i != -1)
                                {
                                    resultStr = resultStr.Substring(i + 1);
                                    break;
                                }

                            }
                        }
                    }
                }
            }
            catch (Exception err)
            {
                logErr("ERROR clsGlobal getMainAppIniStr str=" + str, err.Message);
            }
            return resultStr;
        }

        /// <summary>
        /// A missing key and an empty value both return oDefault, so no setting can be set to empty
        /// through app.config; read errors are logged and also return oDefault.
        /// </summary>
        public static string getFromAppConfig(string oKey, string oDefault)
        {
            string val = string.Empty;
            try
            {
                val = ConfigurationManager.AppSettings[oKey];
                if (val != null)
                {
                    if (val.Length > 0)
                    { return val; } else { return oDefault; }
                }
                else
                {
                    return oDefault;
                }

            }
            catch (Exception err)
            {
                logErr("ERROR clsGlobal getFromAppConfig key=" + oKey, err.Message);
                return oDefault;
            }
            
        }

        /// <summary>
        /// Settings[oKey] is null for an absent key, so the assignment throws, the error is logged
        /// and false is returned. ConfigurationSaveMode.Modified writes only changed settings. The
        /// log call sits outside the lock so logErr's own lock is never held at the same time.
        /// </summary>
        public static bool saveToAppConfig(string oKey, string oValue)
        {
            bool res = false;
            try
            {
                lock (thisConfigLock)
                {
                    // Saves into the exe config file, so the value holds after restart. The key
                    // must already exist in the file.
                    Configuration xmlDoc = ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None);
                    xmlDoc.AppSettings.Settings[oKey].Value = oValue;
                    xmlDoc.Save(ConfigurationSaveMode.Modified);
                }
                logErr("Config file parametes was saved: ", " Key=" + oKey + " Value=" + oValue);

                res = true;
            }
            catch (Exception err)
            {
                logErr("ERROR clsGlobal saveToAppConfig key="+oKey+" value="+oValue, err.Message);
                res = false;
            }
            return res;
        }


        /// <summary>
        /// Returns the first column of the first row as text through oTs, so a DBNull value comes
        /// back as "" rather than oDefault. oDefault is used only when there are no rows or the
        /// query throws. A new clsDB is created on every call.
        /// </summary>
        public static string getValFromDB(string oSql, string oDefault)
        {
            string res = oDefault;
            try
            {
                clsDB oDb = new clsDB();
                DataSet oDs = oDb.getDataSetBySql(oSql);
                if (oDs.Tables.Count > 0 && oDs.Tables[0].Rows.Count > 0)
                { res = oTs( oDs.Tables[0].Rows[0][0]);}

                

            }
            catch (Exception err)
            {
                logErr("ERROR clsGlobal getValFromDB sql="+oSql, err.Message);
               
            }
            return res;
        }


        

       /// <summary>
       /// The order matters: app.config values first, then appPath and the paths built from it,
       /// then the .nam lookup that names the ini file, then the ini keys including the connection
       /// string, and only then the database queries that use it. Returns false when no .nam file
       /// is found or any step throws, and an exception also sets myNetGroupID to 0. It returns
       /// true even when the host-name check clears myNetGroupID or the DB type is Mdb.
       /// </summary>
       public static bool reloadParams()
        {
            bool res = false;
            string iniKey = string.Empty;
            try
            {
                // The DNS host name is compared later with PC.pc_name for this group.
                myPcName = System.Net.Dns.GetHostName();
                string str = getFromAppConfig("applicationPath","");
                // A value shorter than 3 characters keeps the assembly folder as appPath.
                if (str.Length < 3)
                {
                    logErr("ERROR reloadParams applicationPath is empty, appPath", str);
                }
                else
                {
                    appPath = str;
                }
                // A non-numeric config value makes oTi throw, which sends control to the catch
                // below and leaves myNetGroupID at 0.
                sqlServerCommandTimeout = betweenValues(oTi(getFromAppConfig("sqlServerCommandTimeout", "60")), 1, 600);
                retryCountOnSavingTrn = betweenValues(oTi(getFromAppConfig("retryCountOnSavingTrn", "3")), 0, 10);
                tibboSettingReceiveAnswerTimeout = betweenValues(oTi(getFromAppConfig("tibboSettingReceiveAnswerTimeout", "500")), 1, 10000);

                resetComToTcpConverterOnConnect = betweenValues(oTi(getFromAppConfig("resetComToTcpConverterOnConnect", "0")),0,1)==1;
                setBaudRateOnConnect = betweenValues(oTi(getFromAppConfig("setBaudRateOnConnect", "0")), 0, 1) == 1;

                resetComToTcpConverterOnError = betweenValues(oTi(getFromAppConfig("resetComToTcpConverterOnError", "1")), 0, 1) == 1;
                setBaudRateOnError = betweenValues(oTi(getFromAppConfig("setBaudRateOnError", "1")), 0, 1) == 1;

                broadcastCountToSend = betweenValues(oTi(getFromAppConfig("broadcastCountToSend", "3")), 1, 10);
                commBaudRate = betweenValues(oTi(getFromAppConfig("commBaudRate", "38400")), 4800,115200);
                

                // A max of -1 means no upper limit; 0 or a negative value becomes 1, so group 1 is
                // used by default.
                myNetGroupID = betweenValues(oTi(getFromAppConfig("myNetGroupID", "1")), 1, -1);
                sendCommandsToDebugMonitor = betweenValues(oTi(getFromAppConfig("sendCommandsToDebugMonitor", "0")), 0, 1) == 1;
                sendCommandsToEachNetFile = betweenValues(oTi(getFromAppConfig("sendCommandsToEachNetFile", "0")), 0, 1) == 1;
                sendCommandsOfPollingToEachNetFile = betweenValues(oTi(getFromAppConfig("sendCommandsOfPollingToEachNetFile", "0")), 0, 1) == 1;

                selectTopNumberOfPendingRecordsToSend = betweenValues(oTi(getFromAppConfig("selectTopNumberOfPendingRecordsToSend", "500")), 1, 10000);
                getPendingsOnLoadIntervalInSeconds = betweenValues(oTi(getFromAppConfig("getPendingsOnLoadIntervalInSeconds", "5")), 1,1000);

                heartBeatCountErrorBeforeSwitch = betweenValues(oTi(getFromAppConfig("heartBeatCountErrorBeforeSwitch", "3")), 1,1000);
                RedundancyPingTestAddress = oTs(getFromAppConfig("RedundancyPingTestAddress", "http://www.google.com"));

                SwapBackToBus1DelayInSec = betweenValues(oTi(getFromAppConfig("SwapBackToBus1DelayInSec", "300")), 1, 1000);

                // Example: group 2 gives appPath\PolEvt2\Messages\IOstatus and the matching
                // QueryAnswer and AlarmsBus2 folders.
                appPathPolling = appPath + @"\PolEvt"+myNetGroupID.ToString();
                appPathMsg = appPathPolling + @"\Messages";
                appPathMsgIO = appPathMsg + @"\IOstatus";
                appPathQueryAnswer = appPathMsg + @"\QueryAnswer";
                appPathAlrmBus2 = appPathMsg + @"\AlarmsBus2";

                appName = Assembly.GetExecutingAssembly().GetName().Name;
                // Built in the same format as logErr's name, so the next logErr call sees no
                // change and keeps the current file.
                logfileName = appPath + @"\Log\evraTorLog" +
                                                 myNetGroupID.ToString() + "_" +
                                            DateTime.Now.Year.ToString() + "_" +
                                            DateTime.Now.Month.ToString() + "_" +
                                            DateTime.Now.Day.ToString() + ".txt";
                queuePathUI = appPath + @"\serviceUIQueueIn";

                // With several .nam files, the last name returned wins. With none on a repeated
                // call, targetAppName keeps its earlier value and the check below still passes.
                string[] dirs = Directory.GetFiles(appPath, "*.nam");

                foreach (string dir in dirs)
                {
                    targetAppName = Path.GetFileName(dir);
                    targetAppName = targetAppName.Replace(".nam", "");
                }
                if (targetAppName.Length == 0)
                {
                    logErr("ERROR reloadParams file .nam not found in Dir", appPath);
                    return false;
                }
                iniFileName = appPath + @"\" + targetAppName + ".ini";

                iniKey = "SQL_Connect";
                connectString = getMainAppIniStr(iniKey);// we read the sql connect string from the main application's ini file

                // The trailing ';' lets removeToken drop, and getToken read, the last entry of the
                // string.
                if (connectString.Length > 0 && connectString.Substring(connectString.Length - 1, 1) != ";") { connectString = connectString + ";"; }
                if (connectString.Length > 0)
                {
                    //ignore provider, security info, and SPN - the app must execute using the security of the process that is started
                    connectString = removeToken(connectString, "PROVIDER");
                    string tokenValue = getToken(connectString, "Integrated Security".ToUpper());
                    if (tokenValue == string.Empty)
                    {
                        connectString = removeToken(connectString, "Integrated Security".ToUpper());
                    }

                    tokenValue = getToken(connectString, "Server SPN".ToUpper());
                    if (tokenValue == string.Empty)
                    {
                        connectString = removeToken(connectString, "Server SPN".ToUpper());
                    }
                    // Appending pooling=false turns off ADO.NET connection pooling, so each
                    // SqlConnection opens its own physical connection.
                    if (connectString.Trim().Length > 0) { connectString = connectString + "pooling=false;"; }
                }

                iniKey = "DBType";
                string dbTypeValue = getMainAppIniStr(iniKey);
                // A non-numeric DBType value throws here and ends the load through the catch.
                if (dbTypeValue.Length > 0) { dbTypeID = System.Convert.ToInt32(dbTypeValue); }

                // Either value is "NE" when its entry is missing from the connection string.
                strServerName = getToken(connectString, "Data Source".ToUpper());
                strDBName = getToken(connectString, "Initial Catalog".ToUpper());

                iniKey = "wx";
                string wxValue = getMainAppIniStr(iniKey);
                // Example: wx=5 gives systemProtocol 6.
                if (wxValue.Trim().Length > 0) { systemProtocol = oTsh(oTsh(wxValue) + 1); }

                iniKey = "DoPolling";
                string doPollingValue = getMainAppIniStr(iniKey);
                // Only a value of 1 enables polling on startup; other numbers leave it false, and
                // text that is not a number throws.
                if (doPollingValue.Trim().Length > 0)
                {doPollingOnStartup = oTi(doPollingValue)==1;}

                clsMaintMsg maintMsg = new clsMaintMsg();
                maintMsgDs = maintMsg.getDataSet();

                clsQueryResultMsg queryResultMsg= new clsQueryResultMsg ();
                queryMsgDs = queryResultMsg.getDataSet();

                string sqlUdpPort = string.Format("select udpListenPort from NetGroups where ID={0}", myNetGroupID);
                // A DBNull port comes back as "", which oTi cannot convert, so the load fails
                // through the catch.
                udpPortToListenOn = betweenValues(oTi(getValFromDB(sqlUdpPort, "11100")),1,10000000);
                
 
                
                //now set up the status of the Net
                string sqlIsBackup = string.Format("select  isBackup from NetGroups where ID={0}", myNetGroupID);
                isBackupGroup = getValFromDB(sqlIsBackup, "0") == "1";
                // A backup group reads the group it backs up from its own row. A main group is its
                // own main and looks up the PC of the row whose mainGroupID points to it, taking
                // the first such row; "" from a NULL column is mapped to "0" first.
                if (isBackupGroup)
                {//we have to read the mainGroupID
                    string sqlMainGroup= string.Format("select  mainGroupID from NetGroups where ID={0}", myNetGroupID);
                    string mainGroupValue = getValFromDB(sqlMainGroup, "0");
                    if (mainGroupValue == "") { mainGroupValue = "0"; }
                    mainGroupID = oTi(mainGroupValue);
                }
                else
                {
                    mainGroupID = myNetGroupID;
                    string sqlBackupGroup = string.Format("select  PCID  from NetGroups where mainGroupID={0}", mainGroupID);
                    string backupPcValue = getValFromDB(sqlBackupGroup, "0");
                    if (backupPcValue == "") { backupPcValue = "0"; }
                    backupPCID = oTi(backupPcValue);
                }
                // set the PCID for each group
                string sqlMyPcId= string.Format("select  PCID from NetGroups where ID={0}", myNetGroupID);
                // For a main group, myPcID and mainPCID come from the same row and are equal.
                myPcID = oTi(getValFromDB(sqlMyPcId, "0"));

                string sqlMainPcId = string.Format("select  PCID from NetGroups where ID={0}", mainGroupID);
                mainPCID = oTi(getValFromDB(sqlMainPcId, "0"));
               
                //check the local pc name is the one that should host this netgroup
                string sqlPcName= string.Format("select top 1 pc_name from NetGroups inner join PC on NetGroups.PCID = PC.ID where NetGroups.ID={0}", myNetGroupID);
                string pcName = getValFromDB(sqlPcName, "");
                // The comparison is trimmed and case-insensitive. When no row is found, pcName is
                // "", which never matches a non-empty host name, so the group is also disabled.
                if (pcName.Trim().ToUpper().CompareTo(myPcName.ToUpper()) != 0)
                {
                    logErr("ERROR reloadParams, This pc name is not the one that should handle the netgroup, in DB it is="+pcName, "");
                    myNetGroupID = 0;
                };

                 logErr("Config file parametes was loaded  - application path=", appPath);
                 res = true;

                 // Mdb is only logged; res stays true.
                 if (dbTypeID == (int)DBType.Mdb)
                 {
                     logErr("ERROR reloadParams application does not support MDB", str);

                 }
                 logStart();
            }
            catch (Exception err)
            {
                myNetGroupID = 0;
                logErr("ERROR reloadParams iniKey=" + iniKey, err.Message);
            }
            return res;


        }

      /// <summary>
      /// Writes the resolved settings to the log file and the event log. An undefined dbTypeID such
      /// as 0 prints as the number itself, because casting it to DBType gives no name.
      /// </summary>
      public static void logStart()
       {
        try
          {
            logErr("Service path: ", Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location));
            logErr("Application path from ini:", appPath + "  targetAppName:" + targetAppName);
            logErr("ConnectionString:", connectString);
            logErr("DBType:", ((DBType)dbTypeID).ToString());
            logErr("MyNetGroupID:", myNetGroupID.ToString());
            logErr("evraTorLog ver:", System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString());

            evLog.write("Service path: " + Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location));
            evLog.write("Application path from ini:" + appPath + "  targetAppName:" + targetAppName);
            evLog.write("ConnectionString:" + connectString);
            evLog.write("DBType:" + ((DBType)dbTypeID).ToString());
            evLog.write("MyNetGroupID:" + myNetGroupID.ToString());
            string strRowData = "evraTorLog ver:" + System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString();
            evLog.write(strRowData);

        }
        catch (Exception err)
        {
            logErr("ERROR logStart", err.Message);

        }
       }
        /// <summary>
        /// Takes the major version before the first '.', e.g. "8.00.2039" gives 8 and true, and
        /// "10.50.1600" gives 10 and false. No dot, a dot at position 0, or null is treated as "8"
        /// and gives true. A non-numeric major version throws in oTi, is logged, and also returns
        /// true.
        /// </summary>
        public static bool getIsSql2000(string oVer)
        {
            bool oRes = true;
            try
            {
                string newVer = oTs(oVer);
                int ind = newVer.IndexOf(@".");
                if (ind > 0)
                {
                    newVer = newVer.Substring(0, ind);
                }
                else
                {
                    newVer = "8";
                }
                oRes = oTi(newVer) < 9;
            }
            catch (Exception err)
            {
                logErr("ERROR isSql2000", err.Message);
            }
            return oRes;
        }




        /// <summary>
        /// Always writes to Trace. When sendCommandsToEachNetFile is set, the message also goes to
        /// the net's own log, and oNet must then be non-null.
        /// </summary>
        public static void debugPrint(string msg, clsNet oNet)
        {
            
                System.Diagnostics.Trace.WriteLine(DateTime.Now.ToString() + " netGroupID(" + myNetGroupID + "): " + msg);

                if (sendCommandsToEachNetFile)
                {
                    oNet.netlog(msg);
                }
      }


        /// <summary>
        /// The int is cast to the enum, so any number outside these six MEGA4 values returns false.
        /// </summary>
        public static bool isMega(int oCtlType)
        {
            switch ((clsController.ControllerType)oCtlType)
            {
                case clsController.ControllerType.MEGA4_Access:
                case clsController.ControllerType.MEGA4_Parking:
                case clsController.ControllerType.MEGA4_Lift:
                case clsController.ControllerType.MEGA4_D4_Access:
                case clsController.ControllerType.MEGA4_D4_Parking:
                case clsController.ControllerType.MEGA4_D4_Lift:
                    return true;
                default:
                    return false;
            }
        }

       /// <summary>
       /// Clamps to the range with both ends included, e.g. (700, 1, 600) gives 600 and (0, 1, 1)
       /// gives 1. A max of -1 removes the upper limit. The minimum is checked first, so it wins
       /// when min is greater than max.
       /// </summary>
       public static int betweenValues(int oValue,int oMinValue,int oMaxValue)
        {
            if(oValue <= oMinValue){return oMinValue;}
            if(oMaxValue ==-1){return oValue;}
            if(oValue>=oMaxValue){return oMaxValue;}
            return oValue;
        }

       /// <summary>
       /// Only these eight codes count as a wrong answer. Every other value returns false,
       /// including 0, MBUS_TIMEOUT and MBUS_NOTCONNECTED.
       /// </summary>
       public static bool wrongCommandAnswer(int oLastCommResult)
       {
           switch ((clsGlobal.ModBusCommResult)oLastCommResult)
           {
               case ModBusCommResult.MBUS_INVALIDCALL:
                   return true;
               case ModBusCommResult.MBUS_INVALIDADDR:
                   return true;
               case ModBusCommResult.MBUS_INVALIDID:
                   return true;
               case ModBusCommResult.MBUS_INVALIDLEN:
                   return true;
               case ModBusCommResult.MBUS_INVALIDCMD:
                   return true;
               case ModBusCommResult.MBUS_INVALRSP:
                   return true;
               case ModBusCommResult.MBUS_DEMOEXPIRED:
                   return true;
               case ModBusCommResult.MBUS_NOTSUPPORTED:
                   return true;
               default:
                   return false;
           }

       }


        /// <summary>
        /// Uses the paths set by reloadParams. CreateDirectory also creates any missing parents,
        /// and the first failure stops the remaining creations and is logged.
        /// </summary>
        public static void checkDirs()
        {
            //evraTor\PolEvt
            try
            {
                if (!Directory.Exists(appPathPolling))
                { Directory.CreateDirectory(appPathPolling); }
                if (!Directory.Exists(appPathMsg))
                {
                    Directory.CreateDirectory(appPathMsg);
                }
                if (!Directory.Exists(appPathAlrmBus2))
                {
                    Directory.CreateDirectory(appPathAlrmBus2);
                }
                if (!Directory.Exists(appPathMsgIO))
                {
                    Directory.CreateDirectory(appPathMsgIO);
                }
                if (!Directory.Exists(appPathQueryAnswer))
                {
                    Directory.CreateDirectory(appPathQueryAnswer);
                }
            }
            catch (Exception err)
            {
                logErr("ERROR clsGlobal checkDirs", err.Message);
            }
       }

        /// <summary>
        /// Environment.MachineName is the NetBIOS name, which can differ from the DNS host name
        /// reloadParams checks against the database.
        /// </summary>
        public static string getMyName()
        {
            return Environment.MachineName;
        }


        /// <summary>
        /// 0 is what reloadParams leaves after an exception or when this PC is not the host stored
        /// for the group.
        /// </summary>
        public static int myNetGroupID = 0;
        /// <summary>
        /// The PC and group IDs come from the NetGroups table in reloadParams and stay 0 when no
        /// value is found.
        /// </summary>
        public static int myPcID = 0;
        public static int mainGroupID = 0;
        public static int mainPCID = 0;
        public static int backupPCID = 0;

        /// <summary>
        /// reloadParams reads these three flags as 0/1 integers from app.config.
        /// </summary>
        public static bool sendCommandsToDebugMonitor = false;
        public static bool sendCommandsToEachNetFile = false;
        public static bool sendCommandsOfPollingToEachNetFile = false;

        public static string myPcName = string.Empty;

        /// <summary>
        /// Writes the shutdown request for the main group's PC, with this machine's name as descr
        /// and "1" as value. With mainPCID still 0 the key is 1000000. Errors are logged and not
        /// rethrown.
        /// </summary>
        public static void shutDownMainApp()
        {
            try
            {
                logErr("*******clsGlobal shutDownMainApp*******", "");
                secMngService.clsParam oParam = new secMngService.clsParam();
                // The request record ID is 1000000 plus the target PC's ID, e.g. PCID 3 uses
                // 1000003. deleteRequestForShutDown uses the same key.
                oParam.init((1000000 + mainPCID));
                //update value into AccessParam
                oParam.descr = getMyName(); 
                // Converting the enum to UInt32 gives 1, so the stored text is "1".
                oParam.value = Convert.ToString(Convert.ToUInt32(clsGlobal.RequestType.ShutDown));
                oParam.update();


            }
            catch (Exception err)
            {
                logErr("ERROR clsGlobal shutDownMainApp mainPCID=" + mainPCID.ToString(), err.Message);

            }

        }

        /// <summary>
        /// Works like shutDownMainApp, but the request key is 1000000 plus backupPCID.
        /// </summary>
        public static void shutDownBackupApp()
        {
            try
            {
                logErr("*******clsGlobal shutDownBackupApp*******", "");
                secMngService.clsParam oParam = new secMngService.clsParam();
                oParam.init((1000000 + backupPCID));
                //update value into AccessParam
                oParam.descr = getMyName();
                oParam.value = Convert.ToString(Convert.ToUInt32(clsGlobal.RequestType.ShutDown));
                oParam.update();
            }
            catch (Exception err)
            {
                logErr("ERROR clsGlobal shutDownBackupApp backupPCID=" + backupPCID.ToString(), err.Message);

            }

        }

        /// <summary>
        /// Removes the request record under the same 1000000 + PCID key the shutdown methods write;
        /// returns true unless init or delete throws.
        /// </summary>
        public static bool deleteRequestForShutDown(int oPCID)
        {
            bool res = false;
            try
            {
                secMngService.clsParam oParam = new secMngService.clsParam();
                oParam.init((1000000 + oPCID));
                //delete Access Param

                oParam.delete();
                res = true;
                logErr("Delete Shut down request to main app for PcID=" + oPCID.ToString(), "");

            }
            catch (Exception err)
            {
                logErr("ERROR clsGlobal deleteRequestForShutDown", err.Message);

            }
            return res;
        }

        /// <summary>
        /// DBNull gives def. The strings "True" and "False" parse in any case, but a string such as
        /// "1" throws FormatException; numeric values give true when non-zero.
        /// </summary>
        public static bool oTb(object o,bool def)
        {
            if (o == DBNull.Value) { return def; } else { return Convert.ToBoolean(o); }
        }

       /// <summary>
       /// reloadParams only logs an error for Mdb and goes on loading.
       /// </summary>
       public enum DBType
        {
            Mdb = 1,
            SqlServer = 2,    
        };

       public enum BusType
       {
           isBus1 = 0, 
           isBus2 = 1, 
       };
    }//class
}//namespace
