/*
 * Reads and writes one row of the Param table through a DataSet that is kept between calls. init
 * must come first: it loads the row with the given ID into the properties, or adds a blank row
 * when there is none, so that a later update inserts it. update copies the properties back into
 * that row and delete marks it as deleted. Both then save the DataSet through an adapter whose
 * commands SqlCommandBuilder builds from a select on Param.
 */
using System;
using System.Data;
using System.Data.SqlClient;

namespace secMngService
{
    class clsParam
    {
        private int ID;
        private string DescrStr = string.Empty;
        private string ValueStr = string.Empty;
        /// <summary>
        /// Stays null when init was not called or its query returned no table. update and delete
        /// then do nothing.
        /// </summary>
        private DataRow drCurrent;
        private DataSet acDataSet;

        public int iD
        {
            get { return this.ID; }
            set { ID = value; }
        }
        public string descr
        {
            get { return this.DescrStr; }
            set { DescrStr = value; }
        }
        public string value
        {
            get { return ValueStr; }
            set { ValueStr = value; }
        }
        public void init(int oID)
        {
            ID = oID;
            clsDB oDB = new clsDB();
            string strQ = "select top 1 * from Param where ID=" + ID.ToString();
            acDataSet = oDB.getDataSetBySql(strQ);
            if (acDataSet.Tables.Count > 0)
            {
                if (acDataSet.Tables[0].Rows.Count > 0)
                {
                    drCurrent = acDataSet.Tables[0].Rows[0];
                    ID = clsGlobal.oTi(drCurrent["ID"]);
                    DescrStr = clsGlobal.oTs(drCurrent["Descr"]);
                    ValueStr = clsGlobal.oTs(drCurrent["Value"]);
                }
                else
                {
                    drCurrent = acDataSet.Tables[0].NewRow();
                    acDataSet.Tables[0].Rows.Add(drCurrent);
                }
            }
        }
        public void delete()
        {
            // Only a row whose stored ID is above 0 is deleted. A blank row added by init has no
            // stored ID yet.
            if (drCurrent != null && clsGlobal.oTi(drCurrent["ID"]) > 0)
            {
                drCurrent.Delete();
                using (SqlConnection aoConnection = new SqlConnection(clsGlobal.connectString))
                {
                    // The query returns no rows. It only gives SqlCommandBuilder the table schema
                    // it needs to build the commands that Update runs.
                    SqlDataAdapter aoDataAdapter = new SqlDataAdapter("select * from Param where id=-1", aoConnection);
                    SqlCommandBuilder odaCB = new SqlCommandBuilder(aoDataAdapter);
                    aoDataAdapter.Update(acDataSet);
                }
            }
        }
        public void update()
        {
            if (drCurrent != null)
            {
                drCurrent.BeginEdit();
                drCurrent["ID"] = ID;
                // Empty strings are written as NULL through sTn.
                drCurrent["Descr"] = clsGlobal.sTn(DescrStr);
                drCurrent["Value"] = clsGlobal.sTn(ValueStr);
                drCurrent.EndEdit();
                using (SqlConnection aoConnection = new SqlConnection(clsGlobal.connectString))
                {
                    SqlDataAdapter aoDataAdapter = new SqlDataAdapter("select * from Param where id=-1", aoConnection);
                    SqlCommandBuilder odaCB = new SqlCommandBuilder(aoDataAdapter);
                    aoDataAdapter.Update(acDataSet);
                }
            }
        }
    }
}
