/*
 * Holds one decoded controller transaction in public fields, and builds an empty DataSet whose
 * columns match, one for one and in order, the row clsLog.updatePolEvents adds to the first table
 * of the set it is given. That row is passed by position, so the column order here and the
 * argument order there must change together: adding, dropping or moving a column on one side
 * shifts every later value into the wrong column. updatePolEvents also uses the table name, EVT or
 * POL, as the prefix of the XML file it writes.
 */
using System;
using System.Data;

namespace evraTor
{
    class clsPolMsgReceived
    {
        public EventTypes EventType;
        /// <summary>
        /// Stays MinValue until it is set; updatePolEvents sets it on both of its paths, from words
        /// 2..4 of a transaction or from the clock for an IO poll.
        /// </summary>
        public DateTime EventDate = DateTime.MinValue;
        public int FromReaderNum;
        public int FromInputNum;
        public bool AccessGranted;
        public bool KeypadAlarmCode;
        public bool SuccesiveUnsuccefullTrials;
        public int TransactionCode;
        /// <summary>
        /// Built from two 16-bit words, high first: 0x0001 then 0x0002 gives 65538. A long holds
        /// the whole unsigned 32-bit range, which an int would overflow once the high word reaches
        /// 0x8000.
        /// </summary>
        public long CardNumber;
        public int EventWeeklyProgramNumber;
        public int ReflexNumber;
        public int CardNewAPBLevel;
        public int InputGroupNumber;
        public int AccessDeniedReason;
        /// <summary>
        /// Decimal text of the low byte of word 11, so 0x0807 gives "7"; the column is typed String
        /// to match.
        /// </summary>
        public string TableErrorNumber;
        public AlarmTypes AlarmType;
        public bool fromInputAnalog;
        public bool AlarmDelayed;
        /// <summary>
        /// Counts 16-bit words, not bytes; an IO poll sets it to 19.
        /// </summary>
        public int DataLength;
        public DataTypes DataType;
        public string CardUnknownNumber;
        public string InputStatus;
        public string OutputStatus;
        public string Tag;
        public int TagIndex;
        public string EscortCardCode;
        public int FromSatelliteNum;
        public int ActionCode;
        public long NetID;

        /// <summary>
        /// oEventMode only chooses the table name, and both tables get the same columns. If
        /// building fails, the error is logged and null is returned, so callers must check for
        /// null.
        /// </summary>
        public System.Data.DataSet getDataSet(bool oEventMode)
        {
            DataSet dsReturn = null;
            try
            {
                dsReturn = new DataSet("NewTrn");
                DataTable POLTable = null;
                if (oEventMode)
                {
                    POLTable = dsReturn.Tables.Add("EVT");
                }
                else
                {
                    POLTable = dsReturn.Tables.Add("POL");
                }
                POLTable.Columns.Add("EventType", typeof(Int32));
                POLTable.Columns.Add("EventDate", typeof(String));
                POLTable.Columns.Add("FromReaderNum", typeof(Int32));
                POLTable.Columns.Add("FromInputNum", typeof(Int32));
                POLTable.Columns.Add("AccessGranted", typeof(Int32));
                POLTable.Columns.Add("KeypadAlarmCode", typeof(Int32));
                POLTable.Columns.Add("SuccesiveUnsuccefullTrials", typeof(Int32));
                POLTable.Columns.Add("TransactionCode", typeof(Int32));
                POLTable.Columns.Add("CardNumber", typeof(Int64));
                POLTable.Columns.Add("EventWeeklyProgramNumber", typeof(Int32));
                POLTable.Columns.Add("ReflexNumber", typeof(Int32));
                POLTable.Columns.Add("CardNewAPBLevel", typeof(Int32));
                POLTable.Columns.Add("InputGroupNumber", typeof(Int32));
                POLTable.Columns.Add("AccessDeniedReason", typeof(Int32));
                POLTable.Columns.Add("TableErrorNumber", typeof(String));
                POLTable.Columns.Add("AlarmType", typeof(Int32));
                POLTable.Columns.Add("fromInputAnalog", typeof(Int32));
                POLTable.Columns.Add("AlarmDelayed", typeof(Int32));
                POLTable.Columns.Add("DataLength", typeof(Int32));
                POLTable.Columns.Add("DataType", typeof(Int32));
                POLTable.Columns.Add("CardUnknownNumber", typeof(String));
                POLTable.Columns.Add("InputStatus", typeof(String));
                POLTable.Columns.Add("OutputStatus", typeof(String));
                POLTable.Columns.Add("Tag", typeof(String));
                POLTable.Columns.Add("TagIndex", typeof(Int32));
                POLTable.Columns.Add("EscortCardCode", typeof(String));
                POLTable.Columns.Add("FromSatelliteNum", typeof(System.Int32));
                POLTable.Columns.Add("ActionCode", typeof(System.Int32));
                POLTable.Columns.Add("NetID", typeof(Int64));
                // No field backs this column. updatePolEvents passes the transaction index from
                // word 1 as its last value, or 0 for an IO poll.
                POLTable.Columns.Add("Index", typeof(Int32));

                // Attribute mapping makes WriteXml write each row as one element named after the
                // table, with every column as an attribute, inside a root element named NewTrn.
                foreach (DataColumn dc in POLTable.Columns)
                {
                    dc.ColumnMapping = System.Data.MappingType.Attribute;
                }
            }
            catch (Exception err)
            {
                clsGlobal.logErr("ERROR clsPolMsgReceived.getDataSet", err.Message);
                dsReturn = null;
            }
            return dsReturn;
        }
    }
}
