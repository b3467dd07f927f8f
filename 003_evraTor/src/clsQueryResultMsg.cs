/*
 * Builds an empty DataSet named NewTrn holding one Events table of seven typed columns, all mapped
 * to XML attributes. It also lists the message and register codes used to tell query answers
 * apart. An error while building is logged and yields null instead of a DataSet.
 */
using System;
using System.Data;

namespace evraTor
{
    class clsQueryResultMsg
    {
        /// <summary>
        /// Several names share a value: GetTimeDateAnswer and RequestSensorStatus0E are both 818,
        /// and GetDigitalInputStatusAnswer and IOstatus0D are both 780. Converting such a value
        /// back to a name with ToString may give either one.
        /// </summary>
        public enum MsgTypes { 
            GetTimeDateAnswer = 818, 
            GetFirmwareVersionAnswer = 884,
            GetHardwareVersionAnswer= 882,
            GetMemoryOccupationAnswerTPLE = 1022,
            GetMemoryOccupationAnswerMega = 1023,
            GetMemoryOccupationAnswer = 1024,
            GetDigitalInputStatusAnswer = 780,

            // Registers the requests are sent to (ModbusMsg.Address), which the answers are
            // told apart by: the IO poll, the two transaction-poll registers clsController.pol
            // alternates, and the query registers clsWaitingCommands.QueryCmd gives.
            requestIOstatus0C = 0x0C,
            requestSensorStatus0E = 0x82,
            requestSensorConfig = 0xC2,
            IOstatus0D = 780,
            RequestSensorStatus0E = 818,
            SENSINPUTCONFIG = 882,
            LightsAndRelaysConfig = 884,
            FeatureConfiguration = 1022,
            AlarmThresholdsConfig = 1023,
            Query = 1024
        }

        public DataSet getDataSet()
        {
            try
            {
                DataSet dsResult = new DataSet("NewTrn");
                DataTable eventTable = dsResult.Tables.Add("Events");
                eventTable.Columns.Add("EventType", typeof(int));
                eventTable.Columns.Add("EventDate", typeof(string));
                eventTable.Columns.Add("CtlID", typeof(int));
                eventTable.Columns.Add("Data", typeof(string));
                eventTable.Columns.Add("Answer", typeof(string));
                eventTable.Columns.Add("UniqueID", typeof(int));
                eventTable.Columns.Add("Result", typeof(int));


                foreach (DataColumn col in eventTable.Columns)
                {
                    // Attribute mapping makes WriteXml write each row as one Events element with
                    // its values as attributes instead of child elements.
                    col.ColumnMapping = MappingType.Attribute;
                }

                return dsResult;
            }
            catch (Exception ex)
            {
                clsGlobal.logErr("ERROR clsQueryResultMsg.getDataSet", ex.Message);
                return null;
            }
        }

    }
}
