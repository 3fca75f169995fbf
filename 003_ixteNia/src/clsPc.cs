/*
 * Loads one row of the PC table by ID or by name and fills WinForms controls with PCs and their
 * AdminQueue entries. fillListDataGridView runs in two modes: a first load binds a fresh query
 * result to the grid and rewrites its Status and Action codes as names, while an update re-queries
 * and copies values into the existing grid rows by matching keys. Both modes then colour the
 * Status and App status cells. When clsGlobal.showCustomColumn is set, App status is built from
 * the host names connected to the database and from version rows kept in AdminQueue under negative
 * PC IDs. The update mode reads columns set up by an earlier first load, so a call with oUpdate
 * false must come before any call with oUpdate true.
 */
using System;
using System.Data;
using System.Linq;
using System.Windows.Forms;

namespace ixteNia
{
    class clsPc
    {
        int ID;
        String pcName = string.Empty;
        String ipAddress = string.Empty;
        /// <summary>
        /// Holds the matched PC row, or a blank row appended to the result table when no PC matches
        /// the lookup.
        /// </summary>
        DataRow drCurrent;
        /// <summary>
        /// Shared by every init and fill method; each call replaces it with its own query result.
        /// </summary>
        DataSet acDataSet;
        public int iD
        {
            get { return ID; }
            set { ID = value; }
        }
        public String PcName
        {
            get { return pcName; }
            set { pcName = value; }
        }
        public String IpAddress
        {
            get
            {
                return ipAddress;
            }

            set
            {
                ipAddress = value;
            }
        }
        /// <summary>
        /// Looks up a PC by ID and copies its name and IP address into the fields. When no row
        /// matches, a blank row is added and the name and address keep whatever values they had
        /// before. When the query yields no table, drCurrent is left unchanged.
        /// </summary>
        public void init(int oID)
        {
            ID = oID;
            clsDB acDB = new clsDB();
            string sqlStr = "select top 1 * from PC where ID=" + ID.ToString();
            acDataSet = acDB.getDataSetBySql(sqlStr);
            if (acDataSet.Tables.Count > 0)
            {
                if (acDataSet.Tables[0].Rows.Count > 0)
                {
                    drCurrent = acDataSet.Tables[0].Rows[0];
                    pcName = clsGlobal.oTs(drCurrent["PC_Name"]);
                    ipAddress = clsGlobal.oTs(drCurrent["IPaddress"]);
                }
                else
                {
                    drCurrent = acDataSet.Tables[0].NewRow();
                    acDataSet.Tables[0].Rows.Add(drCurrent);
                }
            }
        }
        /// <summary>
        /// Looks up a PC by name and copies its ID and IP address into the fields. The name is
        /// stored before the query, so it is kept even when no row matches; in that case ID keeps
        /// its previous value, which is 0 on a fresh object.
        /// </summary>
        public void init(string oPcName)
        {
            this.pcName = oPcName;
            clsDB acDB = new clsDB();
            // Doubling each single quote keeps a name such as O'Hara inside the SQL string
            // literal. Only the query uses the trimmed name; pcName keeps the untrimmed argument.
            string sqlStr = "select top 1 * from PC where PC_Name='" + oPcName.Trim().Replace("'", "''") + "'";
            acDataSet = acDB.getDataSetBySql(sqlStr);
            if (acDataSet.Tables.Count > 0)
            {
                if (acDataSet.Tables[0].Rows.Count > 0)
                {
                    drCurrent = acDataSet.Tables[0].Rows[0];
                    ID = clsGlobal.oTi(drCurrent["ID"]);
                    ipAddress = clsGlobal.oTs(drCurrent["IPaddress"]);
                }
                else
                {
                    drCurrent = acDataSet.Tables[0].NewRow();
                    acDataSet.Tables[0].Rows.Add(drCurrent);
                }
            }
        }
        /// <summary>
        /// Clears the list and adds one item per PC, in name order. Without updateStatus the items
        /// are plain, unchecked names. With it, each item's text becomes the name, three spaces and
        /// the queue's short info.
        /// </summary>
        public void fillCheckedListBox(CheckedListBox oListBox, bool updateStatus)
        {
            oListBox.Items.Clear();
            clsDB acDB = new clsDB();
            string sqlStr = "select * from PC order by PC_Name";
            acDataSet = acDB.getDataSetBySql(sqlStr);
            if (acDataSet.Tables.Count > 0)
            {
                foreach (DataRow dr in acDataSet.Tables[0].Rows)
                {
                    string pcNameStr = clsGlobal.oTs(dr["PC_Name"]);
                    if (!updateStatus)
                    {
                        oListBox.Items.Add(pcNameStr, false);
                    }
                    else
                    {
                        // Each PC costs two further queries here: a name lookup to get its ID,
                        // then the queue lookup for that ID.
                        int pcID = 0;
                        clsPc acPc = new clsPc();
                        acPc.init(pcNameStr);
                        pcID = acPc.iD;
                        clsAdminQueue acAdminQueue = new clsAdminQueue();
                        acAdminQueue.init(null, pcID, 1);
                        string info = acAdminQueue.ShortInfo;
                        oListBox.Items.Add(pcNameStr + "   " + info);
                    }
                }
            }
        }

        /// <summary>
        /// Any exception in either mode is logged with its message and then swallowed, so the grid
        /// may be left partly filled.
        /// </summary>
        internal void fillListDataGridView(DataGridView oPcListDataGridView, bool oUpdate)
        {
            try
            {
                if (!oUpdate)
                {
                    // Unbinding first makes a first load start from an empty grid rather than from
                    // the previous table's columns.
                    oPcListDataGridView.DataSource = null;
                    oPcListDataGridView.Refresh();
                }
                string sqlStr = string.Empty;
                clsDB acDB = new clsDB();
                // The default query keeps rows whose ActionID is 1, plus PCs with no queue entry
                // at all, whose null ActionID comes from the left join. The showAllRows query
                // keeps every queue row, adds an Action column and sorts each PC's rows by
                // execOrder.
                if (!clsGlobal.showAllRows)
                {
                    // StatusID stays numeric for the colouring pass, while its varchar copy in
                    // Status can later be overwritten with a status name.
                    sqlStr = "select PC.ID,PC.PC_Name as 'PC name',AdminQueue.ID AdminID,AdminQueue.StatusID"
         + ",CAST(AdminQueue.StatusID AS varchar(10)) as 'Status'"
         + ",AdminQueue.shortInfo as 'Info'"
         + ",AdminQueue.Info as 'Installer'"
         + ",AdminQueue.Info2 as 'Detailed info'"
         + ",AdminQueue.Info3 as 'App status',AdminQueue.execOrder "
         + "from PC left join AdminQueue on AdminQueue.PcID=PC.ID "
         + "where (ActionID=1 or ActionID is null) order by PC_Name";
                }
                else
                {
                    sqlStr = "select PC.ID,PC.PC_Name as 'PC name',AdminQueue.ID AdminID"
           + ",CAST(AdminQueue.ActionID AS varchar(10)) as 'Action',AdminQueue.StatusID"
           + ",CAST(AdminQueue.StatusID AS varchar(10)) as 'Status'"
           + ",AdminQueue.shortInfo as 'Info'"
           + ",AdminQueue.Info as 'Installer'"
           + ",AdminQueue.Info2 as 'Detailed info'"
           + ",AdminQueue.Info3 as 'App status'"
           + ",AdminQueue.execOrder "
           + "from PC left join AdminQueue on AdminQueue.PcID=PC.ID "
           + "order by PC_Name,execOrder";
                }
                acDataSet = acDB.getDataSetBySql(sqlStr);
                if (acDataSet.Tables.Count > 0)
                {
                    if (!oUpdate)
                    {
                        // Hidden columns remain in the table because the update mode matches rows
                        // on ID and AdminID, and the colouring pass reads StatusID.
                        oPcListDataGridView.DataSource = acDataSet.Tables[0];
                        oPcListDataGridView.Columns["ID"].Visible = false;
                        oPcListDataGridView.Columns["StatusID"].Visible = false;
                        oPcListDataGridView.Columns["App status"].Visible = clsGlobal.showCustomColumn;
                        oPcListDataGridView.Columns["AdminID"].Visible = false;
                        oPcListDataGridView.Columns["execOrder"].Visible = false;
                        // The Action column exists only in the showAllRows query.
                        if (clsGlobal.showAllRows)
                        {
                            oPcListDataGridView.Columns["Action"].Visible = clsGlobal.showAllRows;
                        }
                        // Rewriting the codes in the bound table turns Status 0 and Action 1 into
                        // enum names that the grid then shows.
                        foreach (DataRow dr in acDataSet.Tables[0].Rows)
                        {
                            if (clsGlobal.showAllRows)
                            {
                                dr["Action"] = getActionName(clsGlobal.oTi(dr["Action"]), clsGlobal.oTi(dr["execOrder"]));
                            }
                            dr["Status"] = getStatusName(clsGlobal.oTi(dr["Status"]));
                        }
                    }
                    else
                    {
                        // In update mode the grid stays bound to the table from the first load.
                        // The new result is used only as a source of values, so grid rows with no
                        // match keep their old values and new database rows are not added.
                        DataSet acPCDataSet = null;
                        DataSet acVersionDataSet = null;
                        if (clsGlobal.showAllRows)
                        {
                            oPcListDataGridView.Columns["Action"].Visible = clsGlobal.showAllRows;
                        }
                        oPcListDataGridView.Columns["App status"].Visible = clsGlobal.showCustomColumn;
                        // Both lookups are fetched once per refresh and reused for every row,
                        // rather than queried per PC.
                        if (clsGlobal.showCustomColumn)
                        {
                            acPCDataSet = getPcsConnectedToDB();
                            acVersionDataSet = getPcsVersion();
                        }
                        for (int i = 0; i < oPcListDataGridView.Rows.Count; i++)
                        {
                            // With showAllRows a PC can span several grid rows, so AdminID
                            // identifies a row; otherwise the PC ID does.
                            int pcOrAdminID = 0;
                            if (clsGlobal.showAllRows)
                            {
                                pcOrAdminID = clsGlobal.oTi(oPcListDataGridView.Rows[i].Cells["AdminID"].Value);
                            }
                            else
                            {
                                pcOrAdminID = clsGlobal.oTi(oPcListDataGridView.Rows[i].Cells["ID"].Value);
                            }
                            foreach (DataRow dr in acDataSet.Tables[0].Rows)
                            {
                                int dbPcOrAdminID = 0;
                                if (clsGlobal.showAllRows)
                                {
                                    // A PC with no queue rows has a DBNull AdminID after the left
                                    // join; it reads as 0 and matches no grid row.
                                    dbPcOrAdminID = clsGlobal.oTi(dr["AdminID"]);
                                }
                                else
                                {
                                    dbPcOrAdminID = Convert.ToInt32(dr["ID"]);
                                }
                                // Requiring a key above 0 keeps keys that read as 0 from matching
                                // one another.
                                if (dbPcOrAdminID == pcOrAdminID && dbPcOrAdminID > 0)
                                {
                                    // Every result column is copied into the cell of the same
                                    // name. Action and Status are translated to names. App status
                                    // is recomputed only when the custom column is shown, and
                                    // otherwise its cell keeps the old value.
                                    foreach (DataColumn dc in acDataSet.Tables[0].Columns)
                                    {
                                        if (dc.ColumnName == "Action")
                                        {
                                            oPcListDataGridView.Rows[i].Cells[dc.ColumnName].Value = getActionName(clsGlobal.oTi(dr[dc.ColumnName]), clsGlobal.oTi(dr["execOrder"]));
                                        }
                                        else if (dc.ColumnName == "Status")
                                        {
                                            oPcListDataGridView.Rows[i].Cells[dc.ColumnName].Value = getStatusName(clsGlobal.oTi(dr[dc.ColumnName]));
                                        }
                                        else if (dc.ColumnName == "App status")
                                        {
                                            if (clsGlobal.showCustomColumn)
                                            {
                                                oPcListDataGridView.Rows[i].Cells[dc.ColumnName].Value = isInDataSet(acPCDataSet, clsGlobal.oTs(dr["PC Name"]), acVersionDataSet, clsGlobal.oTi(dr["ID"]));
                                            }
                                        }
                                        else
                                        {
                                            oPcListDataGridView.Rows[i].Cells[dc.ColumnName].Value = dr[dc.ColumnName];
                                        }
                                    }
                                    // Only the first matching result row is copied into a grid
                                    // row.
                                    break;
                                }
                            }
                        }
                    }
                    #region "set colors"

                    for (int i = 0; i < oPcListDataGridView.Rows.Count; i++)
                    {
                        System.Drawing.Color acColor = System.Drawing.Color.White;
                        // A StatusID that matches none of the listed cases leaves the cell white.
                        switch ((clsGlobal.Status)clsGlobal.oTi(oPcListDataGridView.Rows[i].Cells["StatusID"].Value))
                        {
                            case clsGlobal.Status.Idle:
                                acColor = System.Drawing.Color.White;
                                break;
                            case clsGlobal.Status.ToDo:
                                acColor = System.Drawing.Color.Orange;
                                break;
                            case clsGlobal.Status.Active:
                                acColor = System.Drawing.Color.Yellow;
                                break;
                            case clsGlobal.Status.Done:
                                acColor = System.Drawing.Color.Green;
                                break;
                            case clsGlobal.Status.Failed:
                                acColor = System.Drawing.Color.Red;
                                break;
                        }
                        oPcListDataGridView.Rows[i].Cells["Status"].Style.BackColor = acColor;
                        // A cell text longer than one character, such as "V " or "V 2.1", turns
                        // the cell green. "X" or an empty cell turns it red.
                        if (clsGlobal.oTs(oPcListDataGridView.Rows[i].Cells["App status"].Value).Length > 1)
                        {
                            oPcListDataGridView.Rows[i].Cells["App status"].Style.BackColor = System.Drawing.Color.Green;
                        }
                        else
                        {
                            oPcListDataGridView.Rows[i].Cells["App status"].Style.BackColor = System.Drawing.Color.Red;
                        }
                    }
                }
                #endregion
            }
            catch (Exception ex)
            {
                clsGlobal.logErr("ERROR fillListDataGridView", ex.Message);
            }
        }

        /// <summary>
        /// Returns "V " plus the PC's version text when oValue appears in the first column of
        /// oDataSet, and "X" otherwise. Host names are trimmed and upper-cased before the
        /// comparison, while oValue is only upper-cased. A missing version data set, an ID of 0 or
        /// less, or no version row all yield just "V ".
        /// </summary>
        private string isInDataSet(DataSet oDataSet, string oValue, DataSet oVersionDataSet, int oPcID)
        {
            // Without a database name or when the query failed there is no data set: "X".
            if (oDataSet != null && oDataSet.Tables.Count > 0)
            {
                foreach (DataRow dr in oDataSet.Tables[0].Rows)
                {
                    if (clsGlobal.oTs(dr[0]).Trim().ToUpper() == oValue.ToUpper())
                    {
                        string info1str = string.Empty;
                        if (oVersionDataSet != null && oVersionDataSet.Tables.Count > 0)
                        {   // Info 1 contains version info
                            if (oPcID > 0)
                            {
                                foreach (DataRow dr2 in oVersionDataSet.Tables[0].Rows)
                                {
                                    // Version rows store a PC's ID as -(ID + 1000000), so PC 42 is
                                    // looked up as pcID -1000042.
                                    if (clsGlobal.oTi(dr2["pcID"]) == (oPcID + 1000000) * -1)
                                    {
                                        info1str = clsGlobal.oTs(dr2["info1"]);
                                        break;
                                    }
                                }
                            }
                        }
                        return "V " + info1str;
                    }
                }
            }
            return "X";
        }

        /// <summary>
        /// Lists the distinct, non-empty host names of sessions attached to the database named by
        /// clsGlobal.getDbName whose trimmed, upper-cased program name equals the literal in the
        /// query. It returns null when the name is empty or when the query throws, and the error is
        /// logged.
        /// </summary>
        private DataSet getPcsConnectedToDB()
        {
            DataSet acDataSet = null;
            try
            {
                string dbNameStr = clsGlobal.getDbName();
                if (dbNameStr.Length > 0)
                {
                    // The database name is upper-cased and has its quotes doubled so it compares
                    // with the upper-cased DB_NAME inside a SQL literal.
                    string sqlStr = "SELECT distinct hostname from master.dbo.sysprocesses with (nolock) where \r\n                                dbid > 0 and upper(DB_NAME(dbid))='" + dbNameStr.ToUpper().Replace("'", "''") + "' and len(hostname)>0 and upper(rtrim(ltrim(program_name)))='ACCESSCONTROL'";
                    clsDB acDB = new clsDB();
                    acDataSet = acDB.getDataSetBySql(sqlStr);
                    return acDataSet;
                }
            }
            catch (Exception ex)
            {
                clsGlobal.logErr("ERROR getIsConnectedToDB", ex.Message);
            }
            return acDataSet;
        }

        /// <summary>
        /// Fetches the version rows that isInDataSet reads: queue rows with a negative pcID and
        /// ActionID -1. It returns null after logging when the query throws.
        /// </summary>
        private DataSet getPcsVersion()
        {
            DataSet acDataSet = null;
            try
            {
                string sqlStr = "SELECT distinct pcID,info1 from "
                    + "AdminQueue where pcID<0 and ActionID=-1";
                clsDB acDB = new clsDB();
                acDataSet = acDB.getDataSetBySql(sqlStr);
                return acDataSet;
            }
            catch (Exception ex)
            {
                clsGlobal.logErr("ERROR getPcsVersion", ex.Message);
            }
            return acDataSet;
        }

        /// <summary>
        /// Maps a status code to its clsGlobal.Status name, or to an empty string for any code
        /// outside the five listed cases.
        /// </summary>
        private string getStatusName(int oStatusID)
        {
            switch ((clsGlobal.Status)oStatusID)
            {
                case clsGlobal.Status.Idle:
                    return clsGlobal.Status.Idle.ToString();
                case clsGlobal.Status.ToDo:
                    return clsGlobal.Status.ToDo.ToString();
                case clsGlobal.Status.Active:
                    return clsGlobal.Status.Active.ToString();
                case clsGlobal.Status.Done:
                    return clsGlobal.Status.Done.ToString();
                case clsGlobal.Status.Failed:
                    return clsGlobal.Status.Failed.ToString();
                default:
                    return string.Empty;
            }
        }
        /// <summary>
        /// Maps an action code to its clsGlobal.Action name, or to an empty string for unlisted
        /// codes. RunApp rows are told apart by execOrder: 3 gives "RunApp", 5 gives
        /// "InstallSvcUI", and any other order, such as 4, gives "InstallSvc".
        /// </summary>
        private string getActionName(int oActionID, int oOrder)
        {
            switch ((clsGlobal.Action)oActionID)
            {
                case clsGlobal.Action.Install:
                    return clsGlobal.Action.Install.ToString();
                case clsGlobal.Action.RunApp:
                    if (oOrder == 3)
                    {
                        return clsGlobal.Action.RunApp.ToString();
                    }
                    else
                    {
                        if (oOrder == 5)
                        {
                            return "InstallSvcUI";

                        }
                        else
                        {
                            return "InstallSvc";
                        }
                    }
                case clsGlobal.Action.LockPc:
                    return clsGlobal.Action.LockPc.ToString();
                default:
                    return string.Empty;
            }
        }
    }
}
