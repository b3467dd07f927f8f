/*
 * Drives one controller on a bus network. init loads its row from the Controller table and builds
 * a repeating poll schedule. pol, sendCtlCommand and queryCtlRequest then each build a Modbus
 * message for the controller's slave id and send it through clsModBusDll on a connection id the
 * caller supplies. All three set the timeout through mySetTimeOut and copy their result into the
 * shared clsNet's LastPolRes or LastSendRes. Success flags are cleared before sending and set from
 * outside through their properties, which decides whether pol advances or repeats. The update
 * methods write version and polling-position data back to the table.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data;

namespace evraTor
{
    public class clsController
    {
        /// <summary>
        /// Each model has an explicit number. Nothing in this class maps type to this enum, and
        /// Type returns the raw integer read from the Type column.
        /// </summary>
        public enum ControllerType
        {
            TPL4_Access = 1,
            TPL4_Alarm = 2,
            TPL4_Alarm_15_16 = 3,
            TPL4_Parking = 4,
            TPL_Parking_16_relays = 5,
            TPL4_Lift = 6,

            TPL4_D4_Access = 7,
            TPL4_D4_Alarm = 8,
            TPL4_D4_Alarm_16_8 = 9,
            TPL4_D4_Parking = 10,
            TPL4_D4_Parking_16_relays = 11,
            TPL4_D4_Lift = 12,

            OPEN_NSL4 = 13,
            DS200 = 14,


            MEGA4_Access = 15,
            MEGA4_Parking = 16,
            MEGA4_Lift = 17,

            MEGA4_D4_Access = 18,
            MEGA4_D4_Parking = 19,
            MEGA4_D4_Lift = 20,


            TPL4_DR_Access = 21,
            TPL4_DR_Parking = 22,
            TPL4_DR_Lift = 23,

            TPL4_D4_DR_Access = 24,
            TPL4_D4_DR_Parking = 25,
            TPL4_D4_DR_Lift = 26
        }

        /// <summary>
        /// The integer form is what pol stores in currentPollTypeInt: 1 for the alternating
        /// 0x82/0xc2 polls and 0 for the 0x0c poll.
        /// </summary>
        public enum PollType
        {
            IoPolling = 0,
            TrnPolling = 1
        }

        private int id;
        /// <summary>
        /// Holds the database Address plus one. It is the Modbus slave id for every poll and query,
        /// and for commands whose CtlID is nonzero.
        /// </summary>
        private byte address;
        private int type;
        private int netID;
        private DataRow drControllerCurrent;
        private DataSet dsControllerDataSet;
        /// <summary>
        /// lastPolCmd alternates between 0x82 and 0xc2 across transaction polls. currentPolCmd is
        /// what pol actually sends, and it stays unchanged while a poll is being repeated.
        /// </summary>
        private short lastPolCmd;
        private short currentPolCmd;
        /// <summary>
        /// doio adds one 0x0c poll to the schedule; numPollingOnOneio is how many alternating polls
        /// come before it.
        /// </summary>
        private bool doio = true;
        private int numPollingOnOneio;
        /// <summary>
        /// polCommandIndex walks polCmdList, where 1 means an alternating poll and 0 the 0x0c poll.
        /// pol wraps the index to 0 once it passes the end.
        /// </summary>
        private int polCommandIndex;
        private List<short> polCmdList = new List<short>();
        private bool lastPollOk = true;
        private bool lastSendCommandOk = true;
        private clsNet ctlNet;
        /// <summary>
        /// Labels such as "CTR7" and "IO7" for id 7, exposed through PollTypeStr for the poll in
        /// progress.
        /// </summary>
        string pollTypeCTR;
        string pollTypeIO;
        string currentPollTypeStr;
        int currentPollTypeInt;
        int lastPolRetryCount;
        DateTime lastCommErrEventStarted;
        DateTime lastErrStarted;
        DateTime lastPolErrStarted;
        DateTime lastPollOkDate;
        bool commErrEventInserted;

        int lastCommResult;
        int lastQueryUniqueID;
        bool active;
        Boolean pausePolling;

        int retryCount;
        bool inRetry;
        /// <summary>
        /// Fixed at 220 entries and zeroed by init. The setter replaces the array reference, so
        /// after a set its length depends on the caller.
        /// </summary>
        UInt16[] last0BDataReceived = new UInt16[220];


        public bool PausePolling
        {
            get
            {
                return pausePolling;
            }
        }

        public bool Active
        {
            get
            {
                return active;
            }
        }


        public int Type
        {
            get
            {
                return type;
            }
        }


        public int Address
        {
            get
            {
                return address;
            }
        }

        public int LastQueryUniqueID
        {
            get
            {
                return lastQueryUniqueID;
            }
            set
            {
                lastQueryUniqueID = value;
            }
        }


        public UInt16[] Last0BDataReceived
        {
            get
            {
                return last0BDataReceived;
            }
            set
            {
                last0BDataReceived = value;
            }
        }


        public int LastCommResult
        {
            get
            {
                return lastCommResult;
            }
            set
            {
                lastCommResult = value;
            }
        }


        public int RetryCount
        {
            get
            {
                return retryCount;
            }
            set
            {
                retryCount = value;
            }
        }


        public bool CommErrEventInserted
        {
            get
            {
                return commErrEventInserted;
            }
            set
            {
                commErrEventInserted = value;
            }
        }


        public bool InRetry
        {
            get
            {
                return inRetry;
            }
            set
            {
                inRetry = value;
            }
        }

        public DateTime LastPollOkDate
        {
            get
            {
                return lastPollOkDate;
            }
        }

        public DateTime LastErrStarted
        {
            get
            {
                return lastErrStarted;
            }
            set
            {
                lastErrStarted = value;
            }
        }

        public DateTime LastPolErrStarted
        {
            get
            {
                return lastPolErrStarted;
            }
            set
            {
                lastPolErrStarted = value;
            }
        }

        public int LastPolRetryCount
        {
            get
            {
                return lastPolRetryCount;
            }
            set
            {
                lastPolRetryCount = value;
            }
        }

        public DateTime LastCommErrEventStarted
        {
            get
            {
                return lastCommErrEventStarted;
            }
            set
            {
                lastCommErrEventStarted = value;
            }
        }

        public int PollTypeInt
        {
            get
            {
                return currentPollTypeInt;
            }
        }

        public int NetID
        {
            get
            {
                return netID;
            }
        }

        public string PollTypeStr
        {
            get
            {
                return currentPollTypeStr;
            }
        }

        public bool LastSendCommandOk
        {
            get
            {
                return lastSendCommandOk;
            }
            set
            {
                lastSendCommandOk = value;
            }
        }

        public bool LastPollOk
        {
            get
            {
                return lastPollOk;
            }
            // The timestamp is taken on every set, true or false, so LastPollOkDate records when
            // an outcome was last reported, not when the last success happened.
            set
            {
                lastPollOk = value;
                lastPollOkDate = DateTime.Now;//save the polling time
            }
        }


        public int Id
        {
            get
            {
                return id;
            }
        }


        /// <summary>
        /// Must run before the other calls: it fills the id and labels, resets every retry and
        /// error field, then loads the Controller row. It returns false only when an exception is
        /// caught. An id with no row still returns true, but gets an empty new row and an empty
        /// poll schedule.
        /// </summary>
        public Boolean init(int oId, clsNet oCtlNet)
        {

            Boolean ok = true;
            id = oId;
            pollTypeCTR = "CTR" + id.ToString();
            pollTypeIO = "IO" + id.ToString();
            Array.Clear(last0BDataReceived, 0, last0BDataReceived.Length);
            lastQueryUniqueID = 0;
            active = false;
            retryCount = 0;
            inRetry = false;


            lastPolRetryCount = 0;
            try
            {
                pausePolling = false;
                commErrEventInserted = false;
                lastErrStarted = DateTime.MinValue;
                lastPolErrStarted = DateTime.MinValue;
                lastCommErrEventStarted = DateTime.MinValue;
                lastPollOkDate = DateTime.MinValue;
                lastPollOk = true;
                LastSendCommandOk = true;

                ctlNet = oCtlNet;
                clsDB cCtlDB = new clsDB();
                String lSql = "select top 1 * from Controller where ID=" + id.ToString();
                dsControllerDataSet = cCtlDB.getDataSetBySql(lSql);
                if (dsControllerDataSet.Tables.Count > 0)
                {
                    if (dsControllerDataSet.Tables[0].Rows.Count > 0)
                    {
                        drControllerCurrent = dsControllerDataSet.Tables[0].Rows[0];
                        active = clsGlobal.oTi(drControllerCurrent["Active"]) == 1;
                        pausePolling = clsGlobal.oTi(drControllerCurrent["PausePolling"]) == 1;
                        // The stored address gets one added, so 4 in the table becomes slave id 5.
                        // A result above 255 makes Convert.ToByte throw, which the catch turns
                        // into a false return.
                        address = Convert.ToByte(clsGlobal.oTb(drControllerCurrent["Address"]) + 1);
                        type = clsGlobal.oTi(drControllerCurrent["Type"]);
                        netID = clsGlobal.oTi(drControllerCurrent["ID_NET"]);
                        commErrEventInserted = clsGlobal.oTi(drControllerCurrent["PollingOK"]) == 0;

                        doio = clsGlobal.betweenValues(clsGlobal.oTi(drControllerCurrent["doio"]), 0, 1) == 1;
                        numPollingOnOneio = clsGlobal.betweenValues(clsGlobal.oTi(drControllerCurrent["numPollingOnOneio"]), 1, 1000);
                        // PollingPosition 1 restores 0x82 and any other value restores 0xc2. Since
                        // pol flips lastPolCmd before sending, the first poll after a saved 1
                        // sends 0xc2, continuing the alternation that savePollingPosition
                        // recorded.
                        lastPolCmd = clsGlobal.oTsh(drControllerCurrent["PollingPosition"]) == 1 ? clsGlobal.oTsh(0x82) : clsGlobal.oTsh(0xc2);

                        // With numPollingOnOneio 3 and doio set, the list becomes [1,1,1,0]: three
                        // alternating polls, then one 0x0c poll per cycle.
                        for (int i = 0; i < numPollingOnOneio; i++)
                        {
                            polCmdList.Add(1);
                        }
                        if (doio)
                        {
                            polCmdList.Add(0);
                        }

                    }
                    else//controller is new
                    {
                        // A missing controller gets a blank row added to the local DataSet only.
                        // Nothing here writes that row back, and polCmdList stays empty.
                        drControllerCurrent = dsControllerDataSet.Tables[0].NewRow();
                        dsControllerDataSet.Tables[0].Rows.Add(drControllerCurrent);
                    }
                }
            }
            catch (Exception lEx)
            {
                clsGlobal.logErr("ERROR clsController init ctlID=" + oId.ToString(), lEx.Message);

                ok = false;
            }
            return ok;
        }


        /// <summary>
        /// Writes a command to the controller with Modbus function 16. Returns 0, the native error
        /// code, or -1 when an exception is caught. Here lastSendCommandOk becomes true only on the
        /// empty-data path; every other path leaves it false.
        /// </summary>
        public int sendCtlCommand(int oIdConnect, int oCommandTimeOut, clsWaitingCommands oCmd, out clsModBusDll.ModbusMsg oMsgToSendCtl, bool oIsRetryCmd)
        {
            lastSendCommandOk = false;
            clsModBusDll.ModbusMsg lMsgToSendCtl;
            lMsgToSendCtl.Address = 0;
            lMsgToSendCtl.CmdId = 0;
            lMsgToSendCtl.Length = 0;
            lMsgToSendCtl.SlaveId = 0;
            lMsgToSendCtl.BaudRate = 0;

            int lRes = -1;
            try
            {
                // Only for TCP nets using the tibbo converter type: a nonzero AtBaudRate first
                // switches the converter to that baud rate, before the message is built.
                if (oCmd.AtBaudRate != 0 && ctlNet.PortType == clsGlobal.NetTypeTCP && ctlNet.ComToTcpType == (int)clsGlobal.ComToTcpType.tibbo)
                {
                    clsTibbo cTibbo = new clsTibbo();
                    cTibbo.init(ctlNet.IpAddress, oCmd.AtBaudRate, ctlNet);
                    cTibbo.setTempBaudRate();
                }
                // Address carries the command value plus one; the 87 check and the debug output
                // subtract the one back. For example, CmdValue 87 gives Address 88.
                lMsgToSendCtl.Address = Convert.ToInt16(oCmd.CmdValue + 1);
                if (oCmd.CmdValue == 50)
                {
                    //set time need to be updated
                    oCmd.CmdText = oCmd.GetDateTimeCmdText();
                }
                lMsgToSendCtl.CmdId = 16;
                lMsgToSendCtl.Length = oCmd.CmdTextLength;
                // Text longer than four characters per register is padded with '0' to 4 +
                // Length*4, and the length is re-read. For example, Length 2 with 9 characters
                // pads to 12. Text already at 12 or more is left as is, since PadRight never
                // shortens.
                if (oCmd.CmdText.Length > lMsgToSendCtl.Length * 4)
                {
                    oCmd.CmdText = oCmd.CmdText.PadRight(4 + lMsgToSendCtl.Length * 4, '0');
                    lMsgToSendCtl.Length = oCmd.CmdTextLength;
                }

                // CtlID 0 sends to slave id 0, the Modbus broadcast address, instead of this
                // controller's address.
                lMsgToSendCtl.SlaveId = (oCmd.CtlID == 0) ? (byte)0 : address;
                lMsgToSendCtl.BaudRate = oCmd.AtBaudRate;

                // Assigned before any return so the out parameter is set on every early exit; the
                // final assignment covers the exception path.
                oMsgToSendCtl = lMsgToSendCtl;


                short[] lCmdText = oCmd.CmdTextToDecimal;


                // Empty data means no bus traffic. The command is reported as answered through
                // clsLog with a zeroed 220-value buffer and -1, and 0 is returned as success. This
                // check also keeps lCmdText[0] below in range.
                if (lCmdText.Length < 1)
                {
                    lastSendCommandOk = true;


                    clsLog cLog = new clsLog();
                    UInt16[] ldata = new UInt16[220];
                    Array.Clear(ldata, 0, ldata.Length);
                    cLog.updateCommandAnswer(ldata, ctlNet.CtlInCommunication, -1, oCmd);

                    return 0;
                }
                else
                {
                    int lTimeOut;
                    // Command 87 always uses a timeout of 50 instead of oCommandTimeOut.
                    if (lMsgToSendCtl.Address - 1 == 87)
                    {
                        lTimeOut = 50;
                    }
                    else
                    {
                        lTimeOut = oCommandTimeOut;
                    }

                    if (clsGlobal.sendCommandsToDebugMonitor)
                    {
                        clsGlobal.debugPrint("TXc IdCon=" + oIdConnect + (oIsRetryCmd ? " *Retry* " : "") + "cID=" + id.ToString() +
                                        " cmdID=" + oCmd.Id + " retryCount=" + oCmd.RetryCounter +
                                        " cmd=" + clsGlobal.zero(clsGlobal.hex(lMsgToSendCtl.Address - 1), 2) + " data=" + oCmd.CmdTextToPrint, ctlNet);
                    }

                    // LastSendRes is set to -1 first, so if the call throws, the net keeps -1
                    // rather than the previous result.
                    lRes = -1;
                    ctlNet.LastSendRes = -1;
                    ctlNet.LastSendRes = mySetTimeOut(oIdConnect, lTimeOut);
                    lRes = ctlNet.LastSendRes;

                    if (lRes != 0)
                    {
                        clsGlobal.logErr("ERROR clsController sendCtlCommand mySetTimeOut ctlID=" + Id.ToString() + " NetID=" + netID.ToString() + " res=" + lRes.ToString(), "");

                        this.lastSendCommandOk = false;
                        return lRes;
                    }


                    lRes = -1;
                    ctlNet.LastSendRes = -1;
                    // Passing the first element by ref hands the native call the start of the
                    // register array.
                    ctlNet.LastSendRes = clsModBusDll.WriteMODBUS(oIdConnect, ref lMsgToSendCtl, ref lCmdText[0]);
                    lRes = ctlNet.LastSendRes;

                    if (lRes != 0)
                    {
                        clsGlobal.logErr("ERROR clsController WriteMODBUS ctlID=" + Id.ToString() + " NetID=" + netID.ToString() + " res=" + lRes.ToString(), "");
                        this.lastSendCommandOk = false;
                        return lRes;
                    }
                }
            }
            catch (Exception l)
            {
                lastSendCommandOk = false;
                clsGlobal.logErr("ERROR clsController sendCtlCommand ctlID=" + Id.ToString() + " cmdID=" + oCmd.Id, l.Message);
            }
            oMsgToSendCtl = lMsgToSendCtl;//save in object
            return lRes;
        }

        /// <summary>
        /// Sends SetTimeout to the connection only when the value changes, which avoids a native
        /// call for every message. The value is kept on the net, whose connection all its
        /// controllers share, and only once it was set, so a failed set is tried again.
        /// </summary>
        private int mySetTimeOut(int oIdConn, int oTimeOut)
        {
            int lRes = 0;
            try
            {
                if (ctlNet.SentTimeOut != oTimeOut)
                {
                    lRes = clsModBusDll.SetTimeout(oIdConn, oTimeOut);
                    if (lRes != 0)
                    {
                        clsGlobal.logErr("ERROR clsController mySetTimeOut ctlID=" + Id.ToString() + " NetID=" + netID.ToString() + " timeOut=" + oTimeOut.ToString() +
                            " res=" + lRes.ToString(), "");
                    }
                    else
                    {
                        ctlNet.SentTimeOut = oTimeOut;
                    }
                }
            }
            catch (Exception l)
            {
                clsGlobal.logErr("ERROR clsController mySetTimeOut ctlID=" + Id.ToString(), l.Message);
            }
            return lRes;
        }

        /// <summary>
        /// Sends one Modbus function 4 poll for a single register and returns 0, the native error
        /// code, or -1 after an exception. The schedule advances only when lastPollOk is true.
        /// After a failure, or until a caller sets LastPollOk, the next call resends currentPolCmd
        /// with the same poll type.
        /// </summary>
        public int pol(int oIdConnect, int oPollingTimeOut)
        {
            int lRes = -1;
            try
            {
                if (lastPollOk)
                {
                    // With an empty schedule, the indexer below throws; the catch logs it and pol
                    // returns -1.
                    if (polCommandIndex >= polCmdList.Count)
                    {
                        polCommandIndex = 0;
                    }

                    if (polCmdList[polCommandIndex] == 1)
                    {
                        // Flips between 0x82 and 0xc2 each time a 1 entry comes up, so consecutive
                        // transaction polls never send the same command twice.
                        if (lastPolCmd == 0x82)
                        {
                            lastPolCmd = 0xc2;
                        }
                        else
                        {
                            lastPolCmd = 0x82;
                        }
                        currentPolCmd = lastPolCmd;
                        currentPollTypeStr = pollTypeCTR;
                        currentPollTypeInt = (int)clsController.PollType.TrnPolling;
                    }
                    else//should be 0
                    {
                        // Any entry other than 1 takes this branch.
                        currentPolCmd = 0x0c;
                        currentPollTypeStr = pollTypeIO;
                        currentPollTypeInt = (int)clsController.PollType.IoPolling;
                    }
                    polCommandIndex++;
                }
                clsModBusDll.ModbusMsg lMsgToPol;

                lMsgToPol.Address = currentPolCmd;
                lMsgToPol.CmdId = 0x04;
                lMsgToPol.Length = 0x01;
                lMsgToPol.SlaveId = address;
                lMsgToPol.BaudRate = 0;

                if (clsGlobal.sendCommandsToDebugMonitor && clsGlobal.sendCommandsOfPollingToEachNetFile)
                {
                    clsGlobal.debugPrint("TXp IdCon= " + oIdConnect + " cID=" + id.ToString() + (retryCount > 0 ? " **Retry**" + retryCount.ToString() + " " : " ") + clsGlobal.zero(clsGlobal.hex(lMsgToPol.Address - 1), 2), ctlNet);
                }
                // Cleared before sending, and nothing in pol sets it true again. Success must be
                // reported through LastPollOk before the schedule moves on.
                lastPollOk = false;
                ctlNet.LastPolRes = -1;
                ctlNet.LastPolRes = mySetTimeOut(oIdConnect, oPollingTimeOut);
                lRes = ctlNet.LastPolRes;
                if (lRes != 0)
                {
                    clsGlobal.logErr("ERROR clsController pol mySetTimeOut ctlID=" + Id.ToString() + " NetID=" + netID.ToString() +
                        " res=" + lRes.ToString(), "");
                    lastPollOk = false;
                    return lRes;
                }

                lRes = -1;
                ctlNet.LastPolRes = -1;
                ctlNet.LastPolRes = clsModBusDll.PollMODBUS(oIdConnect, ref lMsgToPol);
                lRes = ctlNet.LastPolRes;
                if (lRes != 0)
                {
                    clsGlobal.logErr("ERROR clsController PollMODBUS ctlID=" + Id.ToString() + " NetID=" + netID.ToString() +
                        " res=" + lRes.ToString(), "");
                    lastPollOk = false;
                    return lRes;
                }
            }
            catch (Exception l)
            {
                lastPollOk = false;
                clsGlobal.logErr("ERROR clsController pol ctlID=" + Id.ToString(), l.Message);
            }
            return lRes;

        }

        /// <summary>
        /// Reads QueryCmdLength registers at QueryCmd with function 4, using the polling timeout.
        /// Returns 0, the native error code, or -1 after an exception.
        /// </summary>
        public int queryCtlRequest(int oIdConnect, clsWaitingCommands oCmd, int oPolTimeOut, out clsModBusDll.ModbusMsg oMsgToSendCtl,bool oIsRetryCmd)
        {
            int lRes = -1;
            clsModBusDll.ModbusMsg lMsg;
            lMsg.Address = 0;
            lMsg.CmdId = 0;
            lMsg.Length = 0;
            lMsg.SlaveId = 0;
            lMsg.BaudRate = 0;
            try
            {
                lastSendCommandOk = false;
                lMsg.Address = oCmd.QueryCmd;
                lMsg.CmdId = 0x04;
                lMsg.Length = oCmd.QueryCmdLength;
                lMsg.SlaveId = address;
                lMsg.BaudRate = 0;

                oMsgToSendCtl=lMsg;

                if (clsGlobal.sendCommandsToDebugMonitor)
                {
                    clsGlobal.debugPrint("TXq IdCon=" + oIdConnect + (oIsRetryCmd ? " *Retry* " : "") +"cID=" + id.ToString() +
                        " cmdID=" + oCmd.Id + " retryCount=" + oCmd.RetryCounter +
                        " cmd=" + clsGlobal.zero(clsGlobal.hex(lMsg.Address - 1), 2) + " data=" + oCmd.CmdTextToPrint, ctlNet);
                }
                lRes = -1;
                ctlNet.LastSendRes = -1;
                ctlNet.LastSendRes = mySetTimeOut(oIdConnect, oPolTimeOut);
                lRes = ctlNet.LastSendRes;
                if (lRes != 0)
                {
                    clsGlobal.logErr("ERROR clsController queryCtlRequest mySetTimeOut ctlID=" + Id.ToString() + " NetID=" + netID.ToString() +
                        " res=" + lRes.ToString(), "");

                    this.lastSendCommandOk = false;
                    LastQueryUniqueID = 0;
                    return lRes;
                }

                // Set before PollMODBUS, so the query id and this controller are recorded on the
                // net ahead of any reply. Both error returns reset LastQueryUniqueID to 0, while
                // ctlNet.LastQueryCtl is left pointing here.
                LastQueryUniqueID = oCmd.Id;
                ctlNet.LastQueryCtl = this;
                lRes = -1;
                ctlNet.LastSendRes = -1;
                ctlNet.LastSendRes=clsModBusDll.PollMODBUS(oIdConnect,ref lMsg);
                lRes = ctlNet.LastSendRes;
                if (lRes != 0)
                {
                    clsGlobal.logErr("ERROR clsController queryCtlRequest PollMODBUS ctlID=" + Id.ToString() + " NetID=" + netID.ToString() +
                        " res=" + lRes.ToString(), "");
                    this.lastSendCommandOk = false;
                    LastQueryUniqueID = 0;
                    return lRes;
                }
            }
            catch (Exception l)
            {
                lastSendCommandOk = false;
                clsGlobal.logErr("ERROR clsController queryCtlRequest ctlID=" + Id.ToString() + " cmdID=" + oCmd.Id, l.Message);
            }

            oMsgToSendCtl=lMsg;
            return lRes;
        }

        /// <summary>
        /// Doubles single quotes so the value fits inside a quoted SQL literal. Null passes
        /// through, and string.Format then writes it as an empty string.
        /// </summary>
        private static string sqlText(string oValue)
        {
            return oValue == null ? null : oValue.Replace("'", "''");
        }

        /// <summary>
        /// Returns the result of executeBySql, or false after an exception, which is logged.
        /// </summary>
        public Boolean updateFirmWareVersion(string oFirmVer)
        {
            Boolean lOk = false;
            try
            {
                //update the firmware 
                String lSqlupdateFirmware = string.Format("update controller set FirmwareVersion  =  '{0}' where ID={1}", sqlText(oFirmVer), id);
                lOk = clsGlobal.cDB.executeBySql(lSqlupdateFirmware);

                if (lOk == false)
                {
                    clsGlobal.logErr("ERROR clsController updateFirmWareVersion ctlID ="
                        + id.ToString() + " failed to update FirmWareVersion=", oFirmVer);
                }

                return lOk;
            }
            catch (Exception l)
            {
                clsGlobal.logErr("ERROR clsController updateFirmWareVersion ctlID=" + Id.ToString(), l.Message);
            }

            return lOk;
        }

        public Boolean updateHardwareVersion(string oHardWareVer)
        {
            Boolean lOk = false;
            try
            {
                String lFuture1 = string.Empty;
                // Future1 gets characters 18 to 28 only when the text is longer than 28; a
                // 30-character version, for example, fills it with 11 characters. Shorter text
                // writes an empty Future1. A null version throws, and the method returns false.
                if (oHardWareVer.Length > 28)
                {
                    lFuture1 = oHardWareVer.Substring(18, 11);
                }
                //update the hareware
                String lSqlupdateHardware = string.Format("update controller set HardwareVersion  =  '{0}',Future1 = '{1}' where ID={2}", sqlText(oHardWareVer), sqlText(lFuture1), id);
                lOk = clsGlobal.cDB.executeBySql(lSqlupdateHardware);

                if (lOk == false)
                {
                    clsGlobal.logErr("ERROR clsController HardwareVersion ctlID ="
                        + id.ToString() + " failed to update HardwareVersion=", oHardWareVer);
                }
                return lOk;
            }
            catch (Exception l)
            {
                clsGlobal.logErr("ERROR clsController updateHardwareVersion ctlID=" + Id.ToString(), l.Message);
            }

            return lOk;
        }

        public Boolean savePollingPosition()
        {
            Boolean lOk = false;
            try
            {
                //save the polling position
                String lSqlupdatePolingPosition = string.Format("update controller set PollingPosition  =  {0} where ID={1}", (lastPolCmd == 0x82 ? 1 : 2), id);
                lOk = clsGlobal.cDB.executeBySql(lSqlupdatePolingPosition);

                if (lOk == false)
                {
                    clsGlobal.logErr("ERROR clsController savePollingPosition ctlID ="
                        + id.ToString() + " failed to update savePollingPosition =", lastPolCmd.ToString());
                }

                return lOk;
            }
            catch (Exception l)
            {
                clsGlobal.logErr("ERROR clsController savePollingPosition ctlID=" + Id.ToString(), l.Message);
            }

            return lOk;
        }
    }
}
