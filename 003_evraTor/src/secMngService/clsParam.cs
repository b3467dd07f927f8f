/*
 * Loads one Param row by ID into descr and value, and writes changes back through a
 * SqlDataAdapter. init must run first: it keeps the DataSet and row that update and delete push to
 * the database, and a missing row becomes a new one that update inserts.
 */
using System;
using System.Data;

namespace secMngService
{
    class clsParam
    {
        private int ID;
        public int iD
        {
            set { ID = value; }
            get { return ID; }
        }
        private string DescrStr = string.Empty;
        public string descr
        {
            set { DescrStr = value; }
            get { return DescrStr; }
        }
        private string ValueStr = string.Empty;
        public string value
        {
            set { ValueStr = value; }
            get { return ValueStr; }
        }
        private DataRow drCurrent;
        private DataSet acDataSet;

        /// <summary>
        /// ID is set to oID before the query, so a new row appended when nothing matches is saved
        /// under oID by update. If the query failed, drCurrent stays null and update and delete do
        /// nothing.
        /// </summary>
        public void init(int oID)
        {
            ID = oID;
            evraTor.clsDB oDB = new evraTor.clsDB();
            string sSql = "select top 1 * from Param where ID=" + ID.ToString();
            acDataSet = oDB.getDataSetBySql(sSql);
            if (acDataSet.Tables.Count > 0)
            {
                if (acDataSet.Tables[0].Rows.Count > 0)
                {
                    drCurrent = acDataSet.Tables[0].Rows[0];

                    ID = evraTor.clsGlobal.oTi(drCurrent["ID"]);
                    DescrStr = evraTor.clsGlobal.oTs(drCurrent["Descr"]);
                    ValueStr = evraTor.clsGlobal.oTs(drCurrent["Value"]);
                }
                else
                {
                    drCurrent = acDataSet.Tables[0].NewRow();
                    acDataSet.Tables[0].Rows.Add(drCurrent);
                }
            }
        }

        /// <summary>
        /// Only rows with an ID above 0 are deleted; Delete marks the row, and the adapter's Update
        /// sends the DELETE.
        /// </summary>
        public void delete()
        {
            if (drCurrent != null)
            {
                if (evraTor.clsGlobal.oTi(drCurrent["ID"]) > 0)
                {
                    drCurrent.Delete();
                    using (System.Data.SqlClient.SqlConnection myConnection = new System.Data.SqlClient.SqlConnection(evraTor.clsGlobal.connectString))
                    {
                        // The id=-1 select serves for its schema: SqlCommandBuilder derives the
                        // INSERT, UPDATE and DELETE commands from it, and Update picks one per row
                        // state.
                        System.Data.SqlClient.SqlDataAdapter daMain = new System.Data.SqlClient.SqlDataAdapter("select * from Param where id=-1", myConnection);
                        System.Data.SqlClient.SqlCommandBuilder cmdBMain = new System.Data.SqlClient.SqlCommandBuilder(daMain);
                        daMain.Update(acDataSet);
                    }
                }
            }
        }

        /// <summary>
        /// Copies the fields into the row and saves it: a row appended by init is inserted, and a
        /// loaded one is updated.
        /// </summary>
        public void update()
        {
            if (drCurrent != null)
            {
                drCurrent.BeginEdit();

                drCurrent["ID"] = ID;
                drCurrent["Descr"] = evraTor.clsGlobal.sTn(DescrStr);
                drCurrent["Value"] = evraTor.clsGlobal.sTn(ValueStr);

                drCurrent.EndEdit();
                using (System.Data.SqlClient.SqlConnection myConnection = new System.Data.SqlClient.SqlConnection(evraTor.clsGlobal.connectString))
                {
                    System.Data.SqlClient.SqlDataAdapter daMain = new System.Data.SqlClient.SqlDataAdapter("select * from Param where id=-1", myConnection);
                    System.Data.SqlClient.SqlCommandBuilder cmdBMain = new System.Data.SqlClient.SqlCommandBuilder(daMain);
                    daMain.Update(acDataSet);
                }
            }
        }
    }
}
