/*
 * Thin SQL Server access over clsGlobal.connectString: getDataSetBySql fills a DataSet from a
 * query, and executeBySql runs a statement with retries through executeBySqlDisconnected. Each
 * call opens its own connection and uses clsGlobal.sqlServerCommandTimeout. Failures are logged
 * with the SQL and reported as an empty DataSet or false rather than thrown.
 */
using System;
using System.Data;


namespace evraTor
{
    public class clsDB
    {
        /// <summary>
        /// Returns an empty DataSet with no tables on any error, so callers test Tables.Count
        /// rather than null.
        /// </summary>
        public System.Data.DataSet getDataSetBySql(string queryString)
        {
            DataSet dsReturn = new DataSet();
            try
            {
                using (System.Data.SqlClient.SqlConnection myConnection = new System.Data.SqlClient.SqlConnection(clsGlobal.connectString))
                {
                    System.Data.SqlClient.SqlDataAdapter myCommand = new System.Data.SqlClient.SqlDataAdapter(queryString, myConnection);
                    myCommand.SelectCommand.CommandTimeout = clsGlobal.sqlServerCommandTimeout ;
                    // Fill opens the closed connection itself and closes it afterwards.
                    myCommand.Fill(dsReturn);
                    myConnection.Close();
                }
            }
            catch (System.Exception err)
            {
                clsGlobal.logErr("ERROR getDataSetBySql sql=" + queryString, err.Message);
            }
            return dsReturn;
        }
        public bool executeBySql(string queryString)
        {
            bool bReturn = false;
            try
            {
                int iRecAffected = (int)eSqlServerReturnCodes.unknown;
                // Tries up to retryCountOnSavingTrn times, stopping at the first success; with a
                // count of 3 and two failures, the third attempt decides the result. A count of 0
                // runs nothing and returns false.
                for (int iAtt = 0; iAtt < clsGlobal.retryCountOnSavingTrn; iAtt++)
                {
                    bReturn = executeBySqlDisconnected(queryString, out iRecAffected);
                    if (bReturn) break;
                }
            }
            catch (Exception err2)
            {
                bReturn = false;
                clsGlobal.logErr("ERROR clsDB.executeBySql sql=" + queryString, err2.Message);
            }
            return bReturn;
        }

        /// <summary>
        /// Same retries as the other overload, also reporting the rows affected by the last
        /// attempt; the count stays eSqlServerReturnCodes.unknown when no attempt runs and is 0
        /// after a failed attempt.
        /// </summary>
        public bool executeBySql(string queryString, out int oRecAffected)
        {
            bool bReturn = false;
            int iRecAffected = (int)eSqlServerReturnCodes.unknown;
            try
            {
                for (int iAtt = 0; iAtt < clsGlobal.retryCountOnSavingTrn ; iAtt++)
                {
                    bReturn = executeBySqlDisconnected(queryString, out iRecAffected);
                    if (bReturn) break;
                }
            }
            catch (Exception err2)
            {
                bReturn = false;
                clsGlobal.logErr("ERROR clsDB.executeBySql sql=" + queryString, err2.Message);
            }
            oRecAffected = iRecAffected;
            return bReturn;
        }

        /// <summary>
        /// Makes one attempt on a fresh connection; oRecAffected is the ExecuteNonQuery count, or 0
        /// when it throws.
        /// </summary>
        private bool executeBySqlDisconnected(string queryString, out int oRecAffected)
        {
            bool bReturn = false;
            int affRecs = 0;
            try
            {
                using (System.Data.SqlClient.SqlConnection myConnection = new System.Data.SqlClient.SqlConnection(clsGlobal.connectString))
                {
                    myConnection.Open();
                    System.Data.SqlClient.SqlCommand myCommand = new System.Data.SqlClient.SqlCommand();
                    myCommand.CommandText = queryString;
                    myCommand.CommandType = CommandType.Text;
                    myCommand.CommandTimeout = clsGlobal.sqlServerCommandTimeout;
                    myCommand.Connection = myConnection;
                    affRecs = myCommand.ExecuteNonQuery();
                }
                bReturn = true;
            }
            catch (System.Exception genEx)
            {
                bReturn = false;
                clsGlobal.logErr("ERROR clsDB.executeBySqlDisconnected sql=" + queryString, genEx.Message);
            }
            oRecAffected = affRecs;
            return bReturn;
        }
    }
}
