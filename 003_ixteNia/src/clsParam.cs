/*
 * Maps one row of the Param table, found by ID, to the descr and value properties, and writes it
 * back or deletes it. init loads the row into a DataSet and keeps it in drCurrent. update and
 * delete change that row and save the DataSet through a SqlDataAdapter, so neither does anything
 * unless init ran first and its query returned a table.
 */
using System;
using System.Windows.Forms;
using System.Data;
using System.Data.SqlClient;

namespace ixteNia
{
    class clsParam
    {
        private int ID = 0;
        public int iD
        {
            set { ID = value; }
            get { return ID; }
        }

        private string DescrStr = String.Empty;
        public string descr
        {
            set { DescrStr = value; }
            get { return DescrStr; }
        }

        private string ValueStr = String.Empty;
        public string value
        {
            set { ValueStr = value; }
            get { return ValueStr; }
        }

        private DataRow drCurrent = null;
        private DataSet acDataSet;

        /// <summary>
        /// If no row has this ID, a blank row is added, so update later inserts it with the
        /// requested ID, descr and value.
        /// </summary>
        public void init(int oID)
        {
            ID = oID;

            clsDB acDB = new clsDB();

            string sqlStr = "select top 1 * from Param where ID=" + ID.ToString();

            acDataSet = acDB.getDataSetBySql(sqlStr);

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

        public void update()
        {
            if (drCurrent != null)
            {
                drCurrent.BeginEdit();

                drCurrent["ID"] = ID;
                drCurrent["Descr"] = clsGlobal.sTn(DescrStr);
                drCurrent["Value"] = clsGlobal.sTn(ValueStr);

                drCurrent.EndEdit();

                using (SqlConnection acConnection = new SqlConnection(clsGlobal.connectString))
                {
                    // The select is meant to match no row; it supplies the schema
                    // SqlCommandBuilder needs to build the INSERT, UPDATE and DELETE commands for
                    // the changed rows.
                    SqlDataAdapter acDataAdapter = new SqlDataAdapter("select * from Param where id=-1", acConnection);
                    SqlCommandBuilder cb = new SqlCommandBuilder(acDataAdapter);

                    acDataAdapter.Update(acDataSet);
                }
            }
        }

        public void delete()
        {
            // Skips when init left no row or when the row's stored ID is not positive. Delete only
            // marks the row; the adapter's Update then sends the DELETE.
            if (drCurrent != null && (clsGlobal.oTi(drCurrent["ID"]) > 0))
            {
                drCurrent.Delete();
                
                using (SqlConnection acConnection = new SqlConnection(clsGlobal.connectString))
                {
                    SqlDataAdapter acDataAdapter = new SqlDataAdapter("select * from Param where id=-1", acConnection);
                    SqlCommandBuilder cb = new SqlCommandBuilder(acDataAdapter);

                    acDataAdapter.Update(acDataSet);
                }
            }
        }
    }
}
