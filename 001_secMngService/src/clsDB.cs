/*
 * Runs one SQL query against clsGlobal.connectString and returns the filled DataSet. Any failure
 * is logged and swallowed, so the caller gets an empty DataSet with no tables and must check
 * Tables.Count before it reads rows.
 */
using System;
using System.Data;
using System.Data.SqlClient;

namespace secMngService
{
    class clsDB
    {
        public DataSet getDataSetBySql(string queryString)
        {
            DataSet ds = new DataSet();
            try
            {
                using (SqlConnection konekcija = new SqlConnection(clsGlobal.connectString))
                {
                    SqlDataAdapter adapter = new SqlDataAdapter(queryString, konekcija);
                    adapter.Fill(ds);
                    konekcija.Close();
                }
            }
            catch (Exception ex)
            {
                clsGlobal.logErr("ERROR getDataSetBySql", ex.Message);
            }
            return ds;
        }
    }
}
