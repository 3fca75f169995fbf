/*
 * Runs SQL text against the database named by clsGlobal.connectString, with a fresh connection for
 * each call. Queries come back as a DataSet and commands as a success flag. Neither method throws:
 * failures are logged through clsGlobal.logErr and become an empty DataSet or false.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Windows.Forms;

namespace ixteNia
{
    class clsDB
    {
        public DataSet getDataSetBySql(string queryString)
        {
            try
            {
                DataSet ds = new DataSet();
                using (SqlConnection connection =
                    new SqlConnection(clsGlobal.connectString))
                {
                    SqlDataAdapter adapter = new SqlDataAdapter(queryString, connection);
                    // Fill opens and closes the connection itself, so no Open call is needed here.
                    adapter.Fill(ds);
                }

                return ds;
            }
            catch (Exception ex)
            {
                clsGlobal.logErr("ERROR getDataSetBySql", ex.Message);
                // On failure the DataSet has no tables, so callers must check Tables.Count before
                // indexing.
                return new DataSet();
            }
        }

        public bool executeBySql(string queryString)
        {
            bool ret = false;
            try
            {
                using (SqlConnection connection =
                    new SqlConnection(clsGlobal.connectString))
                {
                    connection.Open();

                    SqlCommand cmd = new SqlCommand(); ;
                    cmd.CommandText = queryString;
                    cmd.CommandType = CommandType.Text;
                    // Sixty seconds, double the ADO.NET default of thirty, before a long-running
                    // statement fails.
                    cmd.CommandTimeout = 60;
                    cmd.Connection = connection;
                    cmd.ExecuteNonQuery();
                }

                // Reached only when ExecuteNonQuery completes; the affected-row count is
                // discarded.
                ret = true;
            }
            catch (Exception ex)
            {
                ret = false;
                clsGlobal.logErr("ERROR executeBySql", ex.Message);
            }
            return ret;
        }

    }
}
