using System;
using System.Data;
using System.Threading;

namespace evraTor
{
    /// <summary>
    /// Turns controller answers into the XML message files the main application picks up, and
    /// closes the comSync rows of the commands that were answered. Every method runs inside the
    /// native callback or a timer, so none of them throws: errors go to clsGlobal.logErr.
    ///
    /// Transaction layout: one transaction in the answer to a transaction poll (0x82/0xC2), or
    /// one alarm-bus event once clsNet has shifted out its 0x56 header and address. Words
    /// (16 bit, high byte first where a word holds two bytes):
    ///   0      high byte EventType (EventTypes; 0 = no transaction, nothing is written),
    ///          low byte TransactionCode
    ///   1      transaction index (the alarm-bus acknowledgement echoes it)
    ///   2..4   event date and time, as clsWaitingCommands.GetDateTimeCmdText builds it:
    ///          hour,minute | (weekday+1)*32+day,month | year-2000,second
    ///   5      high byte FromReaderNum, low byte FromInputNum
    ///   6      high byte AccessDeniedReason, low byte flags: bit0 AccessGranted,
    ///          bit1 KeypadAlarmCode, bit2 SuccesiveUnsuccefullTrials, bit3 fromInputAnalog,
    ///          bit4 AlarmDelayed
    ///   7..8   CardNumber, high word first
    ///   9      high byte EventWeeklyProgramNumber, low byte ReflexNumber
    ///   10     high byte CardNewAPBLevel, low byte InputGroupNumber
    ///   11     high byte AlarmType (AlarmTypes, 0 = none), low byte TableErrorNumber
    ///   12     high byte FromSatelliteNum, low byte ActionCode
    ///   13     high byte DataType (DataTypes, 0 = none), low byte DataLength (words)
    ///   14..   DataLength data words: CardUnknownNumber (CardUnknown), EscortCardCode
    ///          (Escort8/10/12) or an IO status as laid out below (IOStatus)
    ///
    /// IO status layout: the 19 words of the IO poll (0x0C) and of the IO status query (0x0B):
    ///   0..15  inputs 1..16: 0 normal, 1 active, 2 line cut, 3 line short
    ///   16..17 outputs 1..32, one bit each (word 16 bit 0 = output 1)
    ///   18     flags: bit0 power down, bit1 battery low, bit2 battery empty, bit3 sabotage
    /// </summary>
    class clsLog
    {
        public const int TrnHeader = 0, TrnIndex = 1, TrnDate = 2, TrnSource = 5, TrnFlags = 6,
            TrnCard = 7, TrnProgram = 9, TrnGroup = 10, TrnAlarm = 11, TrnSatellite = 12,
            TrnDataInfo = 13, TrnData = 14;
        public const int IoInputs = 16, IoOutputs = 16, IoOutputWords = 2, IoFlags = 18, IoWords = 19;

        private static int fileCounter = 0;

        public void updatePolEvents(DataSet ds, ushort[] data, clsController ctl, bool eventMode)
        {
            try
            {
                clsPolMsgReceived msg = new clsPolMsgReceived();
                msg.NetID = ctl.NetID;
                msg.Tag = eventMode ? "EVT" + ctl.Id.ToString() : ctl.PollTypeStr;
                msg.TagIndex = ctl.PollTypeInt;
                int index = 0;
                if (!eventMode && ctl.PollTypeInt == (int)clsController.PollType.IoPolling)
                {
                    msg.EventType = EventTypes.DataCollection;
                    msg.EventDate = DateTime.Now;
                    msg.DataType = DataTypes.IOStatus;
                    msg.DataLength = IoWords;
                    setIoStatus(msg, data, 0, IoWords);
                }
                else
                {
                    if (data[TrnHeader] >> 8 == 0) { return; } // no transaction
                    msg.EventType = (EventTypes)(data[TrnHeader] >> 8);
                    msg.TransactionCode = data[TrnHeader] & 0xFF;
                    index = data[TrnIndex];
                    msg.EventDate = decodeDate(data, TrnDate);
                    msg.FromReaderNum = data[TrnSource] >> 8;
                    msg.FromInputNum = data[TrnSource] & 0xFF;
                    msg.AccessDeniedReason = data[TrnFlags] >> 8;
                    msg.AccessGranted = (data[TrnFlags] & 1) != 0;
                    msg.KeypadAlarmCode = (data[TrnFlags] & 2) != 0;
                    msg.SuccesiveUnsuccefullTrials = (data[TrnFlags] & 4) != 0;
                    msg.fromInputAnalog = (data[TrnFlags] & 8) != 0;
                    msg.AlarmDelayed = (data[TrnFlags] & 16) != 0;
                    msg.CardNumber = ((long)data[TrnCard] << 16) + data[TrnCard + 1];
                    msg.EventWeeklyProgramNumber = data[TrnProgram] >> 8;
                    msg.ReflexNumber = data[TrnProgram] & 0xFF;
                    msg.CardNewAPBLevel = data[TrnGroup] >> 8;
                    msg.InputGroupNumber = data[TrnGroup] & 0xFF;
                    msg.AlarmType = (AlarmTypes)(data[TrnAlarm] >> 8);
                    msg.TableErrorNumber = (data[TrnAlarm] & 0xFF).ToString();
                    msg.FromSatelliteNum = data[TrnSatellite] >> 8;
                    msg.ActionCode = data[TrnSatellite] & 0xFF;
                    msg.DataType = (DataTypes)(data[TrnDataInfo] >> 8);
                    msg.DataLength = data[TrnDataInfo] & 0xFF;
                    string words = hexWords(data, TrnData, msg.DataLength);
                    if (msg.DataType == DataTypes.CardUnknown) { msg.CardUnknownNumber = words; }
                    if (msg.DataType == DataTypes.Escort8 || msg.DataType == DataTypes.Escort10 || msg.DataType == DataTypes.Escort12) { msg.EscortCardCode = words; }
                    if (msg.DataType == DataTypes.IOStatus) { setIoStatus(msg, data, TrnData, msg.DataLength); }
                }

                lock (ds)
                {
                    DataTable t = ds.Tables[0];
                    t.Clear();
                    t.Rows.Add((int)msg.EventType, msg.EventDate.ToString("yyyyMMdd HH:mm:ss"), msg.FromReaderNum, msg.FromInputNum,
                        msg.AccessGranted ? 1 : 0, msg.KeypadAlarmCode ? 1 : 0, msg.SuccesiveUnsuccefullTrials ? 1 : 0, msg.TransactionCode,
                        msg.CardNumber, msg.EventWeeklyProgramNumber, msg.ReflexNumber, msg.CardNewAPBLevel, msg.InputGroupNumber,
                        msg.AccessDeniedReason, msg.TableErrorNumber, (int)msg.AlarmType, msg.fromInputAnalog ? 1 : 0, msg.AlarmDelayed ? 1 : 0,
                        msg.DataLength, (int)msg.DataType, msg.CardUnknownNumber, msg.InputStatus, msg.OutputStatus, msg.Tag, msg.TagIndex,
                        msg.EscortCardCode, msg.FromSatelliteNum, msg.ActionCode, msg.NetID, index);
                    writeFile(ds, clsGlobal.appPathPolling, t.TableName, ctl.Id);
                }
            }
            catch (Exception err)
            {
                clsGlobal.logErr("ERROR clsLog updatePolEvents ctlID=" + (ctl == null ? "" : ctl.Id.ToString()), err.Message);
            }
        }

        public void updateCommandAnswer(ushort[] data, clsController ctl, int commResult, clsWaitingCommands cmd)
        {
            closeCommand(cmd, commResult, commResult == 0 ? "OK" : ((clsGlobal.ModBusCommResult)commResult).ToString());
        }

        public void updateQueryAnswerEvents(ushort[] data, clsController ctl, clsQueryResultMsg.MsgTypes answer, int commResult, clsWaitingCommands cmd)
        {
            string text = string.Empty;
            try
            {
                if (commResult == 0)
                {
                    switch (answer)
                    {
                        case clsQueryResultMsg.MsgTypes.GetTimeDateAnswer:
                            text = decodeDate(data, 0).ToString("yyyyMMdd HH:mm:ss");
                            break;
                        case clsQueryResultMsg.MsgTypes.GetFirmwareVersionAnswer:
                            text = data[0] + "." + data[1] + "." + data[2] + "." + data[3];
                            ctl.updateFirmWareVersion(text);
                            break;
                        case clsQueryResultMsg.MsgTypes.GetHardwareVersionAnswer:
                            text = clsGlobal.arrayToHexString(data, 5);
                            ctl.updateHardwareVersion(text);
                            break;
                        case clsQueryResultMsg.MsgTypes.GetDigitalInputStatusAnswer:
                            text = Analyse0B(data);
                            break;
                        default:
                            // memory occupation: a TPLE counts used and free records in one word
                            // each, a Mega counts used records in two words; the last word is the
                            // percentage used
                            if (clsGlobal.isMega(ctl.Type))
                            { text = "Used=" + (((long)data[0] << 16) + data[1]) + " Occupation=" + data[2] + "%"; }
                            else
                            { text = "Used=" + data[0] + " Free=" + data[1] + " Occupation=" + data[2] + "%"; }
                            break;
                    }
                }
                DataSet ds = clsGlobal.queryMsgDs.Clone();
                ds.Tables[0].Rows.Add((int)answer, DateTime.Now.ToString("yyyyMMdd HH:mm:ss"), ctl.Id,
                    clsGlobal.arrayToHexString(data, cmd.QueryCmdLength), text, ctl.LastQueryUniqueID, commResult);
                writeFile(ds, clsGlobal.appPathQueryAnswer, "QRY", ctl.Id);
            }
            catch (Exception err)
            {
                clsGlobal.logErr("ERROR clsLog updateQueryAnswerEvents answer=" + answer.ToString(), err.Message);
            }
            closeCommand(cmd, commResult, commResult == 0 ? text : ((clsGlobal.ModBusCommResult)commResult).ToString());
        }

        /// <summary>
        /// Judges an IO status (layout above): "OK", or each fault found, e.g.
        /// "DigitalLineCut:3 BatteryLow".
        /// </summary>
        public string Analyse0B(ushort[] data)
        {
            string res = string.Empty;
            try
            {
                for (int i = 0; i < IoInputs; i++)
                {
                    if (data[i] == 2) { res += " " + AlarmTypes.DigitalLineCut + ":" + (i + 1); }
                    if (data[i] == 3) { res += " " + AlarmTypes.DigitalLineShort + ":" + (i + 1); }
                }
                if ((data[IoFlags] & 1) != 0) { res += " " + AlarmTypes.PowerDown; }
                if ((data[IoFlags] & 2) != 0) { res += " " + AlarmTypes.BatteryLow; }
                if ((data[IoFlags] & 4) != 0) { res += " " + AlarmTypes.BatteryEmpty; }
                if ((data[IoFlags] & 8) != 0) { res += " " + AlarmTypes.Sabotage; }
            }
            catch (Exception err)
            {
                clsGlobal.logErr("ERROR clsLog Analyse0B", err.Message);
            }
            return res.Length == 0 ? "OK" : res.Trim();
        }

        public void updateMaintenanceMessage(int ctlID, int netID, ushort[] data, clsMaintMsg.MsgTypes type, int result, string txt1, string txt2, int objID)
        {
            try
            {
                string folder = clsGlobal.appPathMsg;
                int length = usedLength(data);
                if (type == clsMaintMsg.MsgTypes.IOstatus0B) { folder = clsGlobal.appPathMsgIO; length = IoWords; }
                if (type == clsMaintMsg.MsgTypes.AlarmOnBus2) { folder = clsGlobal.appPathAlrmBus2; }
                DataSet ds = clsGlobal.maintMsgDs.Clone();
                ds.Tables[0].Rows.Add((int)type, DateTime.Now.ToString("yyyyMMdd HH:mm:ss"), ctlID, result,
                    clsGlobal.arrayToHexString(data, (short)length), txt1, txt2, objID, "NetID=" + netID.ToString());
                writeFile(ds, folder, "MSG", ctlID);
            }
            catch (Exception err)
            {
                clsGlobal.logErr("ERROR clsLog updateMaintenanceMessage ctlID=" + ctlID.ToString() + " type=" + type.ToString(), err.Message);
            }
        }

        /// <summary>
        /// Inverse of clsWaitingCommands.GetDateTimeCmdText, from three words at oOffset.
        /// </summary>
        public static DateTime decodeDate(ushort[] data, int oOffset)
        {
            return new DateTime(2000 + (data[oOffset + 2] >> 8), data[oOffset + 1] & 0xFF, (data[oOffset + 1] >> 8) & 0x1F,
                data[oOffset] >> 8, data[oOffset] & 0xFF, data[oOffset + 2] & 0xFF);
        }

        private void setIoStatus(clsPolMsgReceived msg, ushort[] data, int oOffset, int oLength)
        {
            msg.InputStatus = hexWords(data, oOffset, Math.Min(oLength, IoInputs));
            msg.OutputStatus = hexWords(data, oOffset + IoOutputs, Math.Min(oLength - IoOutputs, IoOutputWords));
        }

        private static string hexWords(ushort[] data, int oOffset, int oLength)
        {
            if (oLength <= 0) { return string.Empty; }
            ushort[] part = new ushort[oLength];
            Array.Copy(data, oOffset, part, 0, oLength);
            return clsGlobal.arrayToHexString(part, (short)oLength);
        }

        private static int usedLength(ushort[] data)
        {
            int length = data.Length;
            while (length > 0 && data[length - 1] == 0) { length--; }
            return length;
        }

        private void closeCommand(clsWaitingCommands cmd, int commResult, string lastResult)
        {
            try
            {
                // in-memory commands (acknowledgements, broadcast copies) have no comSync row
                if (cmd.FromDB)
                {
                    cmd.LastResult = lastResult;
                    cmd.updateCommandAnswer(commResult);
                }
            }
            catch (Exception err)
            {
                clsGlobal.logErr("ERROR clsLog updateCommandAnswer cmdID=" + (cmd == null ? "" : cmd.Id.ToString()), err.Message);
            }
        }

        /// <summary>
        /// One file per message: prefix, controller, time and a process-wide counter, e.g.
        /// POL5_20240307140530123_17.xml.
        /// </summary>
        private static void writeFile(DataSet ds, string oFolder, string oPrefix, int oCtlID)
        {
            string fileName = oFolder + @"\" + oPrefix + oCtlID.ToString() + "_" + DateTime.Now.ToString("yyyyMMddHHmmssfff") + "_" +
                Interlocked.Increment(ref fileCounter).ToString() + ".xml";
            ds.WriteXml(fileName);
        }
    }
}
