/*
 * Defines message type codes and builds an empty DataSet named NewTrn whose Events table holds the
 * columns of one event record.
 */
using System;
using System.Data;

namespace evraTor
{
    class clsMaintMsg
    {
        /// <summary>
        /// Values are explicit and skip 3, so the codes stay fixed regardless of member order.
        /// </summary>
        public enum MsgTypes
        {
            TPLWriteDone = 1,
            TPLLoopOK = 2,
            TPLErrorLoop = 4,
            NeedPolling = 5,
            GotEvent = 6,
            AlarmOnBus2 = 7,
            LogError = 8,
            NetworkReflex = 9,
            IOstatus0B = 10,
            SwitchToBus1 = 11,
            SwitchToBus2 = 12,
            StartEventModeOnBus2 = 13
        }


        /// <summary>
        /// Returns a new schema-only DataSet on each call, or null if building it throws, so
        /// callers must check for null.
        /// </summary>
        public System.Data.DataSet getDataSet()
        {
            DataSet dsReturn = null;
            try
            {
                dsReturn = new DataSet("NewTrn");
                DataTable POLTable = dsReturn.Tables.Add("Events");
                POLTable.Columns.Add("EventType", typeof(Int32));
                POLTable.Columns.Add("EventDate", typeof(String));
                POLTable.Columns.Add("CtlID", typeof(Int32));
                POLTable.Columns.Add("Result", typeof(Int32));
                POLTable.Columns.Add("Data", typeof(String));
                POLTable.Columns.Add("Txt1", typeof(String));
                POLTable.Columns.Add("Txt2", typeof(String));
                POLTable.Columns.Add("ObjID", typeof(Int32));
                POLTable.Columns.Add("Comment", typeof(String));

                // Attribute mapping makes WriteXml emit each Events row as one element with its
                // columns as attributes, e.g. <Events EventType="1" CtlID="5" />.
                foreach (DataColumn dc in POLTable.Columns)
                {
                    dc.ColumnMapping = System.Data.MappingType.Attribute;
                }
            }
            catch (Exception err)
            {
                clsGlobal.logErr("ERROR clsMaintMsg.getDataSet", err.Message);
                dsReturn = null;
            }
            return dsReturn;
        }
    }
}
