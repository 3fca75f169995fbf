/*
 * Keeps a per-PC queue of remote administration steps in the AdminQueue table and maps one row to
 * public fields. init loads a row, by ID or by PcID plus ExecOrder, into the fields and keeps that
 * row in a DataSet. update copies the fields back and saves them through a SqlDataAdapter.
 * createRemoteUpdateRecords rebuilds a PC's queue as five ordered steps from settings on frmMain,
 * and loadData reads those steps back into the form. executeRemoteUpdate and cancelRemoteUpdate
 * rewrite only requester, status and retry columns with direct SQL, either for one row ID or for
 * every row of one PC.
 */
using System;
using System.Windows.Forms;
using System.Data;
using System.Data.SqlClient;

namespace ixteNia
{
    class clsAdminQueue
    {
        /// <summary>
        /// init sets ID before it queries, so an unmatched ID such as -1 stays in this field and
        /// update writes it back into the new row.
        /// </summary>
        private int ID = 0;
        public int iD
        {
            set { ID = value; }
            get { return ID; }
        }

        /// <summary>
        /// Position of the step within its PC's queue; createRemoteUpdateRecords numbers the steps
        /// 1 to 5, and loadData switches on this value to know which form fields a row feeds.
        /// </summary>
        public int ExecOrder;
        public int ActionID;
        public int TypeID = 0;

        // string with parameters
        public string CmdText = String.Empty;

        //pc related to action to execute
        public int PcID = 0;

        //what to do with actions
        public int StatusID;

        /// <summary>
        /// createRemoteUpdateRecords stores 0 here; executeRemoteUpdate and a reactivating
        /// cancelRemoteUpdate set the column to clsGlobal.myPcID, and a cancel puts it back to 0.
        /// </summary>
        public int RequesterID = 0;

        public DateTime ExpirationDate;

        public DateTime CreationDate;
        public DateTime LastUpdateDate;

        // info text
        // used to store "reconciliation" info for controllers
        // or users to skip during user's scan
        // on pc
        public string info = String.Empty;

        // info1 text
        // now used to store additional parameters
        // such as (for now) autologin
        public string info1 = String.Empty;

        public Boolean WaitOnCompletion;

        //parameters for action to execute

        public string CmdArguments = String.Empty;
        public string ExecutePath = String.Empty;
        public string SourcePath = String.Empty;

        //user name and password for remote file-sharing
        public string UserName = String.Empty;
        public string UserPassword = String.Empty;

        public string SourceIP = String.Empty;
        public string SourcePort = String.Empty;

        public string ShortInfo = string.Empty;

        //timing constrains

        public int GraceMinutes;
        public int RetryCount = 0;

        public bool RestartBeforeExecute = false;

        //local windows authentication, it does not enable local autologin
        public string WinP = string.Empty;
        public string WinU = string.Empty;
        public string WinDomainName = string.Empty;

        // I use AutoLogin as windows autologin
        // (allow you to enable/disable windows autologin for specific action)
        public bool AutoLogin = false;
        public bool RunOnStartup = false;
        public bool RunWithUI = false;

        public bool FileNotInDir = false;

        /// <summary>
        /// init fills drCurrent and acDataSet and update reads them, so update does nothing unless
        /// init ran first and its query returned a table; loadData also replaces acDataSet.
        /// </summary>
        private DataRow drCurrent = null;
        private DataSet acDataSet;

        /// <summary>
        /// With oID set, selects by ID and ignores the other two arguments; otherwise selects by
        /// PcID and ExecOrder, so both of those should then have values. A matching row fills every
        /// field. No match adds a blank row stamped with CreationDate, which update later inserts.
        /// createRemoteUpdateRecords passes -1 to reach that new-row path and expects no row to
        /// have ID -1.
        /// </summary>
        public void init(int? oID, int? oPcID, int? oOrder)
        {
            string sqlStr = string.Empty;

            if (oID.HasValue)
            {
                ID = Convert.ToInt32(oID);
                sqlStr = "select top 1 * from AdminQueue where ID=" + ID.ToString();
            }
            else
            {
                sqlStr = "select top 1 * from AdminQueue where PcID=" + oPcID.ToString() + " And ExecOrder=" + oOrder.ToString();
            }

            clsDB acDB = new clsDB();
            acDataSet = acDB.getDataSetBySql(sqlStr);

            if (acDataSet.Tables.Count > 0)
            {
                if (acDataSet.Tables[0].Rows.Count > 0)
                {
                    drCurrent = acDataSet.Tables[0].Rows[0];

                    ID = clsGlobal.oTi(drCurrent["ID"]);

                    ExecOrder = clsGlobal.oTi(drCurrent["ExecOrder"]);
                    ActionID = clsGlobal.oTi(drCurrent["ActionID"]);
                    TypeID = clsGlobal.oTi(drCurrent["TypeID"]);
                    CmdText = clsGlobal.oTs(drCurrent["CmdText"]);
                    PcID = clsGlobal.oTi(drCurrent["PcID"]);
                    StatusID = clsGlobal.oTi(drCurrent["StatusID"]);
                    RequesterID = clsGlobal.oTi(drCurrent["RequesterID"]);

                    ExpirationDate = clsGlobal.oTd(drCurrent["ExpirationDate"], DateTime.Now);
                    CreationDate = clsGlobal.oTd(drCurrent["CreationDate"], DateTime.Now);
                    LastUpdateDate = clsGlobal.oTd(drCurrent["LastUpdateDate"], DateTime.Now);
                    info = clsGlobal.oTs(drCurrent["info"]);
                    info1 = clsGlobal.oTs(drCurrent["info1"]);

                    WaitOnCompletion = clsGlobal.oTb(drCurrent["WaitOnCompletion"], false);
                    CmdArguments = clsGlobal.oTs(drCurrent["CmdArguments"]);
                    ExecutePath = clsGlobal.oTs(drCurrent["ExecutePath"]);
                    SourcePath = clsGlobal.oTs(drCurrent["SourcePath"]);
                    UserName = clsGlobal.oTs(drCurrent["UserName"]);
                    UserPassword = clsGlobal.oTs(drCurrent["UserPassword"]);
                    SourceIP = clsGlobal.oTs(drCurrent["SourceIP"]);
                    SourcePort = clsGlobal.oTs(drCurrent["SourcePort"]);
                    ShortInfo = clsGlobal.oTs(drCurrent["ShortInfo"]);

                    GraceMinutes = clsGlobal.oTi(drCurrent["GraceMinutes"]);
                    RetryCount = clsGlobal.oTi(drCurrent["RetryCount"]);
                    RestartBeforeExecute = clsGlobal.oTb(drCurrent["RestartBeforeExecute"], false);

                    WinP = clsGlobal.oTs(drCurrent["WinP"]);
                    WinU = clsGlobal.oTs(drCurrent["WinU"]);
                    WinDomainName = clsGlobal.oTs(drCurrent["WinDomainName"]);

                    AutoLogin = clsGlobal.oTb(drCurrent["AutoLogin"], false);
                    RunOnStartup = clsGlobal.oTb(drCurrent["RunOnStartup"], false);
                    RunWithUI = clsGlobal.oTb(drCurrent["RunWithUI"], false);
                    FileNotInDir = clsGlobal.oTb(drCurrent["FileNotInDir"], false);
                }
                else
                {
                    // The row is added to the table in the Added state, so the adapter in update
                    // sends an INSERT for it rather than an UPDATE.
                    drCurrent = acDataSet.Tables[0].NewRow();

                    drCurrent["CreationDate"] = DateTime.Now;

                    acDataSet.Tables[0].Rows.Add(drCurrent);
                }
            }
        }

        /// <summary>
        /// Copies the fields into drCurrent and saves the DataSet. CreationDate is not copied, so a
        /// new row keeps the time init stamped and a loaded row keeps its stored value.
        /// LastUpdateDate is always refreshed to the current time.
        /// </summary>
        public void update()
        {
            if (drCurrent != null)
            {
                drCurrent.BeginEdit();

                drCurrent["ID"] = ID;

                drCurrent["ExecOrder"] = ExecOrder;
                drCurrent["ActionID"] = ActionID;
                drCurrent["TypeID"] = TypeID;
                drCurrent["CmdText"] = clsGlobal.sTn(CmdText);
                drCurrent["PcID"] = PcID;
                drCurrent["StatusID"] = StatusID;
                drCurrent["RequesterID"] = RequesterID;

                drCurrent["ExpirationDate"] = ExpirationDate;

                //update last-update field
                drCurrent["LastUpdateDate"] = DateTime.Now;

                // init() reads info1 too, so saving a loaded row keeps its flags unless the caller
                // changed them.
                drCurrent["info1"] = clsGlobal.sTn(info1);

                drCurrent["WaitOnCompletion"] = WaitOnCompletion;
                drCurrent["CmdArguments"] = clsGlobal.sTn(CmdArguments);
                drCurrent["ExecutePath"] = clsGlobal.sTn(ExecutePath);
                drCurrent["SourcePath"] = clsGlobal.sTn(SourcePath);
                drCurrent["UserName"] = clsGlobal.sTn(UserName);
                drCurrent["UserPassword"] = clsGlobal.sTn(UserPassword);
                drCurrent["SourceIP"] = clsGlobal.sTn(SourceIP);
                drCurrent["SourcePort"] = clsGlobal.sTn(SourcePort);
                drCurrent["ShortInfo"] = clsGlobal.sTn(ShortInfo);

                drCurrent["GraceMinutes"] = GraceMinutes;
                drCurrent["RetryCount"] = RetryCount;
                drCurrent["RestartBeforeExecute"] = RestartBeforeExecute;

                drCurrent["WinP"] = clsGlobal.sTn(WinP);
                drCurrent["WinU"] = clsGlobal.sTn(WinU);
                drCurrent["WinDomainName"] = clsGlobal.sTn(WinDomainName);

                drCurrent["AutoLogin"] = AutoLogin;
                drCurrent["RunOnStartup"] = RunOnStartup;
                drCurrent["RunWithUI"] = RunWithUI;

                drCurrent["FileNotInDir"] = FileNotInDir;

                drCurrent.EndEdit();

                // The adapter's select is meant to match no row; it gives SqlCommandBuilder the
                // AdminQueue schema so it can build INSERT, UPDATE and DELETE commands. Update
                // then sends each changed row of acDataSet according to its row state.
                using (SqlConnection acConnection = new SqlConnection(clsGlobal.connectString))
                {
                    SqlDataAdapter acDataAdapter = new SqlDataAdapter("select * from AdminQueue where id=-1", acConnection);
                    SqlCommandBuilder cb = new SqlCommandBuilder(acDataAdapter);

                    acDataAdapter.Update(acDataSet);
                }
            }
        }

        /// <summary>
        /// Replaces the PC's queue by deleting all its rows and then inserting steps 1 to 5 in
        /// ExecOrder. Each step is Idle, has RequesterID 0 and retry count 2, and expires 30
        /// minutes after it is built. The Windows credentials, restart flag and autologin flag from
        /// oForm are copied onto every step; only step 1 carries the setup file and the FTP source.
        /// Returns false on PcID 0, on a failed delete or on any exception, and rows saved before
        /// an exception stay in the table.
        /// </summary>
        public bool createRemoteUpdateRecords(int oPcID, frmMain oForm)
        {
            bool ret = false;

            try
            {
                int cPcID = oPcID;

                // Only 0 is rejected here; a negative id goes on to the delete.
                if (cPcID == 0)
                {
                    clsGlobal.logErr("ERROR createRemoteUpdateRecords PcID=0", "PC ID=" + oPcID);
                    return false;
                }

                //1) deletes previous administration queue records for this pc
                clsDB acDB = new clsDB();

                // Deleting first means that after a successful run each ExecOrder from 1 to 5 has
                // one row for this PC, which init's PcID/ExecOrder lookup and loadData's switch
                // depend on.
                string iQuery = "Delete from AdminQueue where PcID=" + cPcID;
                bool iRes = acDB.executeBySql(iQuery);

                if (!iRes)
                {
                    clsGlobal.logErr("ERROR createRemoteUpdateRecords error deleting previous records", "PC ID=" + oPcID);
                    return false;
                }

                //2) if it's all ok i create new records

                //Copy Setup file on Target Pc
                clsAdminQueue adm1 = new clsAdminQueue();

                adm1.init(-1, null, null);
                adm1.ExecOrder = 1;
                adm1.ActionID = Convert.ToInt32(clsGlobal.Action.Install);
                adm1.TypeID = 1;

                adm1.CmdText = oForm.SetupFileName;

                adm1.PcID = cPcID;
                adm1.StatusID = Convert.ToInt32(clsGlobal.Status.Idle);
                adm1.RequesterID = 0;
                adm1.ExpirationDate = DateTime.Now.AddMinutes(30);

                adm1.CreationDate = DateTime.Now;
                adm1.LastUpdateDate = DateTime.Now;

                adm1.WaitOnCompletion = true;

                //NB try to use "/log" if not present
                adm1.CmdArguments = oForm.SetupArguments;
                // With SetupArguments "/LOG /dir=x", this check finds "/log" without regard to
                // case and leaves the text unchanged; the next check then gives "/LOG /dir=x
                // /silent".
                adm1.CmdArguments = addStringIfmissing(adm1.CmdArguments, "/log");

                //NB force the app to be closed when execute setup app
                adm1.CmdArguments = addStringIfmissing(adm1.CmdArguments, "/silent");

                adm1.ExecutePath = String.Empty;

                adm1.SourcePath = String.Empty;

                adm1.UserName = clsGlobal.oTs(oForm.FtpUserName);
                adm1.UserPassword = clsGlobal.oTs(oForm.FtpPassword);

                adm1.SourceIP = oForm.FtpIP;
                adm1.SourcePort = oForm.FtpPort;

                adm1.GraceMinutes = 4;
                adm1.RetryCount = 2;

                adm1.RestartBeforeExecute = oForm.EnablePcRestart;

                adm1.WinP = oForm.WinPassword;
                adm1.WinU = oForm.WinUserName;
                adm1.WinDomainName = oForm.WinDomainName;

                adm1.AutoLogin = oForm.EnableAutoLogin;

                // info1 holds ;name; flags and ;name=value; pairs. With passive disabled and
                // LogLastLinesNumber "50" it becomes ";passive;;log=50;", which loadData parses
                // back with paramInString and paramValueFromString. The log value must be a whole
                // number for loadData to read it back.
                if (oForm.DisableFtpPassive)
                {
                    adm1.info1 = ";passive;";
                }

                if (oForm.LogLastLinesNumber.Length > 0)
                {
                    adm1.info1 = adm1.info1 + ";log=" + oForm.LogLastLinesNumber.Trim() + ";";
                }

                // Each step is saved as soon as it is filled, so the rows are inserted in
                // ExecOrder order.
                adm1.update();

                // Step 2 runs a fixed batch file without waiting and carries no FTP source or
                // file-sharing credentials; loadData does not read it back.
                clsAdminQueue adm2 = new clsAdminQueue();

                adm2.init(-1, null, null);
                adm2.ExecOrder = 2;
                adm2.ActionID = Convert.ToInt32(clsGlobal.Action.RunApp);
                adm2.TypeID = 1;

                adm2.CmdText = "InstallMngServiceSvc.bat";

                adm2.PcID = cPcID;
                adm2.StatusID = Convert.ToInt32(clsGlobal.Status.Idle);
                adm2.RequesterID = 0;
                adm2.ExpirationDate = DateTime.Now.AddMinutes(30);

                adm2.CreationDate = DateTime.Now;
                adm2.LastUpdateDate = DateTime.Now;

                adm2.WaitOnCompletion = false;

                adm2.CmdArguments = String.Empty;
                adm2.ExecutePath = String.Empty;
                adm2.SourcePath = String.Empty;

                adm2.UserName = String.Empty;
                adm2.UserPassword = String.Empty;

                adm2.SourceIP = String.Empty;
                adm2.SourcePort = String.Empty;

                adm2.GraceMinutes = 2;
                adm2.RetryCount = 2;
                adm2.RestartBeforeExecute = oForm.EnablePcRestart;

                adm2.WinP = oForm.WinPassword;
                adm2.WinU = oForm.WinUserName;
                adm2.WinDomainName = oForm.WinDomainName;

                adm2.AutoLogin = oForm.EnableAutoLogin;

                adm2.RunWithUI = false;

                adm2.update();

                // Step 3 starts the application named on the form with RunWithUI set; loadData
                // reads its command and arguments back into the form.
                clsAdminQueue adm3 = new clsAdminQueue();

                adm3.init(-1, null, null);
                adm3.ExecOrder = 3;
                adm3.ActionID = Convert.ToInt32(clsGlobal.Action.RunApp);
                adm3.TypeID = 1;

                //AppName to start after setup complete
                adm3.CmdText = oForm.AppNameToStart;

                adm3.PcID = cPcID;
                adm3.StatusID = Convert.ToInt32(clsGlobal.Status.Idle);
                adm3.RequesterID = 0;
                adm3.ExpirationDate = DateTime.Now.AddMinutes(30);

                adm3.CreationDate = DateTime.Now;
                adm3.LastUpdateDate = DateTime.Now;

                adm3.WaitOnCompletion = false;

                adm3.CmdArguments = oForm.AppArgumentsToStart;
                adm3.ExecutePath = String.Empty;
                adm3.SourcePath = String.Empty;

                adm3.UserName = String.Empty;
                adm3.UserPassword = String.Empty;

                adm3.SourceIP = String.Empty;
                adm3.SourcePort = String.Empty;

                adm3.GraceMinutes = 2;
                adm3.RetryCount = 2;
                adm3.RestartBeforeExecute = oForm.EnablePcRestart;

                adm3.WinP = oForm.WinPassword;
                adm3.WinU = oForm.WinUserName;
                adm3.WinDomainName = oForm.WinDomainName;

                adm3.AutoLogin = oForm.EnableAutoLogin;

                adm3.RunWithUI = true;

                adm3.update();

                // Step 4 is a LockPc action with no command. The ;lock; flag in info1 is what
                // loadData turns back into EnableLockPc; without it, info1 stays empty.
                clsAdminQueue adm4 = new clsAdminQueue();

                adm4.init(-1, null, null);
                adm4.ExecOrder = 4;
                adm4.ActionID = Convert.ToInt32(clsGlobal.Action.LockPc);
                adm4.TypeID = 1;
                adm4.CmdText = String.Empty;
                adm4.PcID = cPcID;
                adm4.StatusID = Convert.ToInt32(clsGlobal.Status.Idle);
                adm4.RequesterID = 0;
                adm4.ExpirationDate = DateTime.Now.AddMinutes(30);

                adm4.CreationDate = DateTime.Now;
                adm4.LastUpdateDate = DateTime.Now;

                adm4.WaitOnCompletion = false;

                adm4.CmdArguments = String.Empty;
                adm4.ExecutePath = String.Empty;
                adm4.SourcePath = String.Empty;

                adm4.UserName = String.Empty;
                adm4.UserPassword = String.Empty;

                adm4.SourceIP = String.Empty;
                adm4.SourcePort = String.Empty;

                adm4.GraceMinutes = 2;
                adm4.RetryCount = 2;
                adm4.RestartBeforeExecute = oForm.EnablePcRestart;

                adm4.WinP = oForm.WinPassword;
                adm4.WinU = oForm.WinUserName;
                adm4.WinDomainName = oForm.WinDomainName;

                adm4.AutoLogin = oForm.EnableAutoLogin;

                if (oForm.EnableLockPc)
                {
                    adm4.info1 = ";lock;";
                }

                adm4.update();

                // Step 5 runs a second fixed batch file with RunWithUI set; like step 2, it is not
                // read back by loadData.
                clsAdminQueue adm5 = new clsAdminQueue();

                adm5.init(-1, null, null);
                adm5.ExecOrder = 5;
                adm5.ActionID = Convert.ToInt32(clsGlobal.Action.RunApp);
                adm5.TypeID = 1;
                adm5.CmdText = "InstallMngServiceUI.bat";
                adm5.PcID = cPcID;
                adm5.StatusID = Convert.ToInt32(clsGlobal.Status.Idle);
                adm5.RequesterID = 0;
                adm5.ExpirationDate = DateTime.Now.AddMinutes(30);

                adm5.CreationDate = DateTime.Now;
                adm5.LastUpdateDate = DateTime.Now;

                adm5.WaitOnCompletion = false;

                adm5.CmdArguments = String.Empty;
                adm5.ExecutePath = String.Empty;
                adm5.SourcePath = String.Empty;

                adm5.UserName = String.Empty;
                adm5.UserPassword = String.Empty;

                adm5.SourceIP = String.Empty;
                adm5.SourcePort = String.Empty;

                adm5.GraceMinutes = 2;
                adm5.RetryCount = 2;
                adm5.RestartBeforeExecute = oForm.EnablePcRestart;

                adm5.WinP = oForm.WinPassword;
                adm5.WinU = oForm.WinUserName;
                adm5.WinDomainName = oForm.WinDomainName;

                adm5.AutoLogin = oForm.EnableAutoLogin;

                adm5.RunWithUI = true;

                adm5.update();

                ret = true;
            }
            catch (Exception iEx)
            {
                ret = false;
                clsGlobal.logErr("ERROR createRemoteUpdateRecords", iEx.Message);
            }

            return ret;
        }

        /// <summary>
        /// Appends oAddStr after a space unless it already occurs anywhere in oStr, compared
        /// without case. The test is a substring test, so "/logfile" already counts as containing
        /// "/log". An empty oStr gives " /log". Trim affects only the test, not the returned text.
        /// </summary>
        private string addStringIfmissing(string oStr, string oAddStr)
        {
            string ret;

            if (oStr.Trim().ToUpper().IndexOf(oAddStr.ToUpper()) < 0)
            {
                ret = oStr + " " + oAddStr;
            }
            else
            {
                ret = oStr;
            }

            return ret;
        }

        /// <summary>
        /// Marks queued steps for execution by setting requesterID to this PC's own id, StatusID to
        /// 2 and RetryCount to 2, and by clearing ShortInfo, Info and Info2. With oAdminID only
        /// that row changes; otherwise every row of the PC changes. oPcID must be positive in both
        /// cases. Logs and returns false on a non-positive id, a failed statement or an exception.
        /// </summary>
        public bool executeRemoteUpdate(int oPcID, int? oAdminID = null)
        {
            bool ret = false;

            try
            {
                int cPcID = oPcID;
                if (cPcID > 0)
                {
                    //NB since with version 1.10 we introduce control status
                    // also if the pc itself "executed" the queue handling,
                    // the admin app reset the queue, to allow the user to control (pause) the operation
                    string iQuery = string.Empty;

                    clsDB acDB = new clsDB();

                    if (oAdminID.HasValue)
                    {
                        iQuery = "Update AdminQueue Set requesterID=" + clsGlobal.myPcID + ", StatusID=2 , RetryCount=2 , ShortInfo=NULL , Info=NULL, Info2=NULL where ID=" + oAdminID;
                    }
                    else
                    {
                        iQuery = "Update AdminQueue Set requesterID=" + clsGlobal.myPcID + ", StatusID=2 , RetryCount=2 , ShortInfo=NULL , Info=NULL, Info2=NULL where PcID=" + cPcID;
                    }

                    bool iRes = acDB.executeBySql(iQuery);

                    if (!iRes)
                    {
                        clsGlobal.logErr("ERROR executeRemoteUpdate error updating previous records", "Pc ID=" + cPcID);
                        return false;
                    }

                    ret = true;
                }
                else
                {
                    ret = false;
                    clsGlobal.logErr("ERROR executeRemoteUpdate","PcID=0");
                }
            }
            catch (Exception iEx)
            {
                ret = false;
                clsGlobal.logErr("ERROR executeRemoteUpdate", iEx.Message);
            }

            return ret;
        }

        /// <summary>
        /// Reads the PC's queue ordered by ExecOrder and fills the form: setup fields from step 1,
        /// application fields from step 3 and the lock flag from step 4. Steps 2 and 5 hold fixed
        /// values and are skipped. Returns true only when step 1 or step 3 was found, so a queue
        /// holding only step 4 returns false. An empty queue resets the form to defaults (port 21,
        /// 25 log lines) and returns false. Any exception, including an unreadable log value, is
        /// logged and returns false.
        /// </summary>
        public bool loadData(int oPcID, frmMain oForm)
        {
            bool ret = false;

            try
            {
                int cPcID = oPcID;
                
                clsDB acDB = new clsDB();

                string iQuery = "select * from AdminQueue where PcID=" + cPcID + " order by ExecOrder";
                
                acDataSet = acDB.getDataSetBySql(iQuery);

                if (acDataSet.Tables.Count > 0)
                {
                    if (acDataSet.Tables[0].Rows.Count > 0)
                    {

                        foreach (DataRow iRow in acDataSet.Tables[0].Rows)
                        {
                            switch (clsGlobal.oTi(iRow["ExecOrder"]))
                            {
                                case 1:
                                    oForm.SetupFileName = clsGlobal.oTs(iRow["CmdText"]);
                                    oForm.SetupArguments = clsGlobal.oTs(iRow["CmdArguments"]);
                                    oForm.FtpIP = clsGlobal.oTs(iRow["SourceIP"]);
                                    oForm.FtpPort = clsGlobal.oTs(iRow["SourcePort"]);
                                    // An empty stored port falls back to 21.
                                    if (clsGlobal.oTs(iRow["SourcePort"]).Length < 1) { oForm.FtpPort = "21"; }

                                    oForm.FtpUserName = clsGlobal.oTs(iRow["UserName"]);
                                    oForm.FtpPassword = clsGlobal.oTs(iRow["UserPassword"]);

                                    oForm.WinPassword = clsGlobal.oTs(iRow["WinP"]);
                                    oForm.WinUserName = clsGlobal.oTs(iRow["WinU"]);
                                    oForm.WinDomainName = clsGlobal.oTs(iRow["WinDomainName"]);

                                    oForm.EnablePcRestart = clsGlobal.oTb(iRow["RestartBeforeExecute"], false);
                                    oForm.EnableAutoLogin = clsGlobal.oTb(iRow["AutoLogin"], false);
                                    oForm.DisableFtpPassive = paramInString("passive", clsGlobal.oTs(iRow["info1"]));
                                    // Without a ;log= entry the default of 25 is used, so the form
                                    // shows "25".
                                    oForm.LogLastLinesNumber = paramValueFromString(clsGlobal.oTs(iRow["info1"]), "log", 25).ToString();

                                    ret = true;
                                    break;

                                case 3:
                                    oForm.AppNameToStart = clsGlobal.oTs(iRow["CmdText"]);
                                    oForm.AppArgumentsToStart = clsGlobal.oTs(iRow["CmdArguments"]);
                                    ret = true;
                                    break;

                                case 4:
                                    oForm.EnableLockPc = paramInString("lock",clsGlobal.oTs(iRow["info1"]));
                                    break;
                            }
                        }

                    }
                    else
                    {
                        oForm.SetupFileName = String.Empty;
                        oForm.SetupArguments = String.Empty;
                        oForm.FtpIP = String.Empty;
                        oForm.FtpPort = "21";
                        oForm.FtpUserName = String.Empty;
                        oForm.FtpPassword = String.Empty;
                        oForm.WinPassword = String.Empty;
                        oForm.WinUserName = String.Empty;
                        oForm.WinDomainName = String.Empty;
                        oForm.EnablePcRestart = false;
                        oForm.EnableAutoLogin = false;
                        oForm.DisableFtpPassive = false;
                        oForm.LogLastLinesNumber = "25";
                        oForm.AppNameToStart = String.Empty;
                        oForm.AppArgumentsToStart = String.Empty;
                        oForm.EnableLockPc = false;
                    }
                }
            }
            catch (Exception iEx)
            {
                ret = false;
                clsGlobal.logErr("ERROR loadData", iEx.Message);
            }

            return ret;
        }

        /// <summary>
        /// Looks for the exact token ;oParam; with case-sensitive matching: "lock" matches ";lock;"
        /// but not ";lock=1;" or ";LOCK;".
        /// </summary>
        private bool paramInString(string oParam, string oInfo)
        {
            if (oInfo.IndexOf(";" + oParam + ";") > -1)
            { return true; }
            else
            { return false; }
        }

        /// <summary>
        /// Finds ;oParam= and parses the text up to the next semicolon as an integer, or returns
        /// oDefValue when the key is absent. For ";passive;;log=50;" and "log", the key starts at
        /// 9, the value at 14 and the next ';' at 16, so Substring(14, 2) gives "50" and 50 is
        /// returned. The value must end with ';' and be numeric; otherwise Substring or
        /// Convert.ToInt32 throws to the caller.
        /// </summary>
        static private int paramValueFromString(string oStr, string oParam, int oDefValue)
        {
            Int32 retval;

            int iBPos = oStr.IndexOf(";" + oParam + "=");
            
            if (iBPos > -1)
            {
                iBPos = iBPos + (";" + oParam + "=").Length;
                int iEPos = oStr.IndexOf(';', iBPos);

                retval = Convert.ToInt32(oStr.Substring(iBPos, iEPos - iBPos).Trim());
            }
            else
            {
                retval = oDefValue;
            }

            return retval;

        }
        /// <summary>
        /// With oCancel true, sets requesterID to 0, the value createRemoteUpdateRecords gives new
        /// steps. With false, sets it back to this PC's id as executeRemoteUpdate does. Status and
        /// retry columns are left alone in both cases. oAdminID limits the change to one row;
        /// otherwise every row of the PC changes. Only PcID 0 is rejected here, unlike the positive
        /// check in executeRemoteUpdate.
        /// </summary>
        public bool cancelRemoteUpdate(int oPcID, Boolean oCancel, int? oAdminID = null)
        {
            int cPcID = oPcID;
            bool ret = false;

            try
            {
                if (cPcID == 0)
                {
                    clsGlobal.logErr("ERROR cancelRemoteUpdate PcID=0", "PC ID=" + cPcID);
                    return false;
                }

                clsDB acDB = new clsDB();

                string iQuery = string.Empty;

                if (oCancel)
                {
                    if (oAdminID.HasValue)
                    {
                        iQuery = "Update AdminQueue Set requesterID=0 where ID=" + oAdminID;
                    }
                    else
                    {
                        iQuery = "Update AdminQueue Set requesterID=0 where PcID=" + cPcID;
                    }
                }
                else//reactivate
                {
                    if (oAdminID.HasValue)
                    {
                        iQuery = "Update AdminQueue Set requesterID=" + clsGlobal.myPcID + " where ID=" + oAdminID;
                    }
                    else
                    {
                        iQuery = "Update AdminQueue Set requesterID=" + clsGlobal.myPcID + " where PcID=" + cPcID;
                    }
                }

                bool iRes = acDB.executeBySql(iQuery);

                if (!iRes)
                {
                    clsGlobal.logErr("ERROR cancelRemoteUpdate error updating previous records", "PC ID=" + cPcID);
                    return false;
                }

                ret = true;
            }
            catch (Exception iEx)
            {
                ret = false;
                clsGlobal.logErr("ERROR cancelRemoteUpdate PC ID=" + cPcID, iEx.Message);
            }

            return ret;
        }
    }
}
