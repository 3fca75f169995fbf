/*
 * Loads the next pending AdminQueue row for this PC from SQL Server, carries out the requested
 * action, and writes the status, retry count and recent log lines back to that same row. init must
 * run before execute. It fills the private fields from the row, builds the execute, source and FTP
 * paths, and keeps the DataSet and DataRow that update later saves through a SqlCommandBuilder.
 * execute decides whether to stop, to restart the PC with auto-logon first, or to call
 * executeByActionID. That method installs a new version, starts an app, or hands work to the UI
 * process through XML queue files; the install downloads by FTP or from a shared folder, shuts
 * down the running app, runs the setup and checks its log. Most steps log through clsGlobal.logErr
 * and report failure as false instead of throwing. clsGlobal.stopExecuting tells later steps to
 * stop once a PC restart has been started.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Data.SqlClient;
using System.ServiceProcess;
using System.Threading;
using Microsoft.Win32;
using secMngService;

namespace secMngService
{
    /// <summary>
    /// One instance carries the state of a single AdminQueue row from init to execute. Most fields
    /// mirror a column of that row, and the str...FullName fields are paths derived from them in
    /// init.
    /// </summary>
    class clsAction
    {
        private int ID = 0;
        private int ExecOrder = 0;
        private int ActionID = 0;
        private int TypeID = 0;
        private string CmdText = string.Empty;
        private int PcID = 0;
        /// <summary>
        /// Starts as the status read from the row. updateExecutionProgressAndStatus overwrites it,
        /// and execute branches on the value loaded by init.
        /// </summary>
        private int StatusID = 0;
        private int RequesterID = 0;
        private DateTime ExpirationDate = DateTime.Now;
        private DateTime CreationDate = DateTime.Now;
        private DateTime LastUpdateDate = DateTime.Now;
        /// <summary>
        /// When true, startProcess waits for the started process to exit. init's query also picks
        /// Active or Failed rows only when this column is 'True'.
        /// </summary>
        private bool WaitOnCompletion = true;
        private string CmdArguments = string.Empty;
        private string ExecutePath = string.Empty;
        private string TargetPath = string.Empty;
        private string SourcePath = string.Empty;
        private string UserName = string.Empty;
        private string UserPassword = string.Empty;
        private string SourceIP = string.Empty;
        private string SourcePort = string.Empty;
        private string ShortInfo = string.Empty;
        private string Info = string.Empty;
        private string Info2 = string.Empty;
        /// <summary>
        /// Parsed by paramInString and paramValueFromString as a semicolon-separated list of bare
        /// flags and name=value pairs, for example ";lock;", ";passive;" or ";log=23;".
        /// </summary>
        private string Info1 = string.Empty;
        /// <summary>
        /// Zero or less means waitUntilProcessComplete waits without a time limit.
        /// </summary>
        private int GraceMinutes = 0;
        private int RetryCount = 0;
        private bool RestartBeforeExecute = false;
        private bool AutoLogin = false;
        private bool RunOnStartup = false;
        private bool RunWithUI = false;
        private bool FileNotInDir = false;
        private string WinP = string.Empty;
        private string WinU = string.Empty;
        private string WinDomainName = string.Empty;

        /// <summary>
        /// The loaded AdminQueue row. It stays null when no row matched, and update then writes
        /// nothing.
        /// </summary>
        private DataRow drCurrent = null;
        /// <summary>
        /// Holds drCurrent's table. update hands the whole DataSet to the adapter, and
        /// writeToUIQueue copies it.
        /// </summary>
        private DataSet acDataSet = null;

        /// <summary>
        /// Shared-folder file to copy: SourcePath joined with CmdText, or CmdText alone when
        /// SourcePath is empty.
        /// </summary>
        private string strSourceFullName = string.Empty;
        /// <summary>
        /// Local file that is downloaded or copied to and then run. It falls back to
        /// clsGlobal.appPath when ExecutePath is empty.
        /// </summary>
        private string strExecFullName = string.Empty;
        private string strSourceFtpFullName = string.Empty;


        #region properties
        /// <summary>
        /// Setting this changes the action that getActionName reports and executeByActionID runs,
        /// without reloading the row.
        /// </summary>
        public int actionID
        {
            get { return ActionID; }
            set { ActionID = value; }
        }

        public int id
        {
            get { return ID; }
        }

        public int retryCount
        {
            get { return RetryCount; }
        }

        /// <summary>
        /// Maps ActionID to the name of the matching clsGlobal.Action member for the six listed
        /// actions; any other ID gives an empty string.
        /// </summary>
        public string getActionName
        {
            get
            {
                string strAction = string.Empty;
                switch (ActionID)
                {
                    case (int)clsGlobal.Action.InstallNewVersion: strAction = clsGlobal.Action.InstallNewVersion.ToString(); break;
                    case (int)clsGlobal.Action.AppStart: strAction = clsGlobal.Action.AppStart.ToString(); break;
                    case (int)clsGlobal.Action.ShutDown: strAction = clsGlobal.Action.ShutDown.ToString(); break;
                    case (int)clsGlobal.Action.AppRestart: strAction = clsGlobal.Action.AppRestart.ToString(); break;
                    case (int)clsGlobal.Action.PcRestart: strAction = clsGlobal.Action.PcRestart.ToString(); break;
                    case (int)clsGlobal.Action.PcLock: strAction = clsGlobal.Action.PcLock.ToString(); break;
                }
                return strAction;
            }
        }
        #endregion properties

        /// <summary>
        /// Returns false only when reloadParams fails or an exception is caught. A non-SQL-Server
        /// database, or a queue with no matching row, both return true and leave the fields at
        /// their defaults.
        /// </summary>
        public bool init()
        {
            bool ret = false;
            try
            {
                bool ok = clsGlobal.reloadParams();
                if (!ok)
                {
                    return false;
                }
                // This early return also skips setting clsGlobal.currentActionID.
                if (clsGlobal.dbTypeID != Convert.ToInt32(clsGlobal.DBType.SqlServer))
                {
                    return true;
                }
                clsDB gcDB = new clsDB();

                string strBySql = @"select top 1 * from AdminQueue " +
                                   @"where RequesterID > 0 " +
                                   @"And PcID=" + clsGlobal.pcID.ToString() + @" " +
                                   @"And (statusID=" + Convert.ToInt32(clsGlobal.Status.ToDo) + " " +
                                   @"Or (statusID=" + Convert.ToInt32(clsGlobal.Status.Active) + " " +
                                   @"And WaitOnCompletion = 'True') " +
                                   @"Or (statusID=" + Convert.ToInt32(clsGlobal.Status.Failed) + " " +
                                   @"And WaitOnCompletion = 'True')) " +
                                   @"order by ExecOrder";
                acDataSet = gcDB.getDataSetBySql(strBySql);
                // An empty result leaves drCurrent null, which makes update a no-op for this
                // instance.
                if (acDataSet.Tables.Count > 0 && acDataSet.Tables[0].Rows.Count > 0)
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
                    ExpirationDate = clsGlobal.oTd(drCurrent["ExpirationDate"]);
                    CreationDate = clsGlobal.oTd(drCurrent["CreationDate"]);
                    LastUpdateDate = clsGlobal.oTd(drCurrent["LastUpdateDate"]);
                    Info1 = clsGlobal.oTs(drCurrent["Info1"]);
                    WaitOnCompletion = clsGlobal.oTb(drCurrent["WaitOnCompletion"], true);
                    CmdArguments = clsGlobal.oTs(drCurrent["CmdArguments"]);
                    // getTargetPath returns clsGlobal.targetAppPath only for InstallNewVersion and
                    // an empty string for other actions.
                    TargetPath = getTargetPath(ActionID);
                    ExecutePath = clsGlobal.oTs(drCurrent["ExecutePath"]);
                    SourcePath = clsGlobal.oTs(drCurrent["SourcePath"]);
                    UserName = clsGlobal.oTs(drCurrent["UserName"]);
                    UserPassword = clsGlobal.oTs(drCurrent["UserPassword"]);
                    SourceIP = clsGlobal.oTs(drCurrent["SourceIP"]);
                    SourcePort = clsGlobal.oTs(drCurrent["SourcePort"]);
                    ShortInfo = clsGlobal.oTs(drCurrent["ShortInfo"]);
                    GraceMinutes = clsGlobal.oTi(drCurrent["GraceMinutes"]);
                    RetryCount = clsGlobal.oTi(drCurrent["RetryCount"]);
                    RestartBeforeExecute = clsGlobal.oTb(drCurrent["restartBeforeExecute"], false);
                    AutoLogin = clsGlobal.oTb(drCurrent["AutoLogin"], false);
                    RunOnStartup = clsGlobal.oTb(drCurrent["RunOnStartup"], false);
                    RunWithUI = clsGlobal.oTb(drCurrent["RunWithUI"], false);
                    FileNotInDir = clsGlobal.oTb(drCurrent["FileNotInDir"], false);
                    WinP = clsGlobal.oTs(drCurrent["WinP"]);
                    WinU = clsGlobal.oTs(drCurrent["WinU"]);
                    WinDomainName = clsGlobal.oTs(drCurrent["WinDomainName"]);

                    // Only an install gets a default folder. For example, targetAppPath "C:\App"
                    // with an empty ExecutePath gives "C:\App\installNewVersion".
                    if (ExecutePath.Length == 0)
                    {
                        if (TargetPath == null) { TargetPath = ""; }
                        if (TargetPath.Length > 0)
                        {
                            ExecutePath = TargetPath + @"\installNewVersion";
                        }
                    }

                    // Example: ExecutePath "C:\App\installNewVersion" and CmdText "setup.exe" give
                    // "C:\App\installNewVersion\setup.exe". With no ExecutePath the file is looked
                    // up beside the application in clsGlobal.appPath.
                    strExecFullName = (ExecutePath.Length > 0) ? ExecutePath + @"\" + CmdText : clsGlobal.appPath + "\\" + CmdText;
                    strSourceFullName = (SourcePath.Length > 0) ? SourcePath + @"\" + CmdText : CmdText;

                    int nPort = 0;
                    // A value that does not parse leaves nPort at 0, so no port is added to the
                    // URL.
                    if (SourcePort.Trim().Length > 0) { Int32.TryParse(SourcePort, out nPort); }
                    string strPort = string.Empty;
                    // Port 21 is the FTP default and is left out of the URL, as is any value of 0
                    // or less.
                    if (nPort > 0 && nPort != 21)
                    {
                        strPort = ":" + nPort.ToString();
                    }
                    strSourceFtpFullName = ((SourceIP.IndexOf("ftp://") > -1) ? SourceIP + strPort + "/" + strSourceFullName
                                                                : "ftp://" + SourceIP + strPort + "/" + strSourceFullName);
                }

                // Stays 0 when no row was loaded, because ID keeps its initial value.
                clsGlobal.currentActionID = ID;
                ret = true;
            }
            catch (Exception oException)
            {
                clsGlobal.logErr("ERROR clsAction.init", oException.Message);
                ret = false;
            }
            return ret;
        }

        public void execute()
        {
            // A Failed row only reaches here when WaitOnCompletion is 'True'. It is left
            // untouched, so the queue stays stopped until the row is changed elsewhere.
            if (StatusID == Convert.ToInt32(clsGlobal.Status.Failed))
            {
                clsGlobal.logErr("Stop to execute actions because action failed and WaitOnCompletion is true", strExecFullName + " " + CmdArguments);
                return;
            }

            // startProcess marks a row Active after launching its process. A row still Active here
            // was interrupted, and it is retried while RetryCount is 0 or more.
            if (StatusID == Convert.ToInt32(clsGlobal.Status.Active))
            {
                if (RetryCount >= 0)
                {
                    clsGlobal.logErr("Try to execute action after failure(marked as active) - WaitOnCompletion is true", strExecFullName + " " + CmdArguments);
                }
                else
                {
                    clsGlobal.logErr("Stop to execute actions because action failed (marked as active) and WaitOnCompletion is true", strExecFullName + " " + CmdArguments);
                    return;
                }
            }
            // AppStart with RunOnStartup restarts the PC itself inside executeByActionID, so the
            // restart-before-execute step is skipped for it.
            if (!(RunOnStartup && ActionID == Convert.ToInt32(clsGlobal.Action.AppStart)))
            {
                if (RetryCount == 0)
                {
                    if (RestartBeforeExecute)
                    {
                        clsGlobal.logErr("RetryCount=0 should restart pc", strExecFullName + " " + CmdArguments);
                        // With a restart requested, the running app is asked to close and closed,
                        // and a shutdown request is left in place before the PC goes down.
                        shutDownRunningApp();
                        createRequestToShutDown();
                    }
                    restartAndAutoLogin(clsGlobal.Status.ToDo);
                }
                // restartPc sets stopExecuting, so nothing more runs while the PC is restarting.
                if (clsGlobal.stopExecuting) { return; }
            }

            bool ok = executeByActionID();

            // A restart started inside executeByActionID, for example by AppStart with
            // RunOnStartup, already wrote the status, and it must not be overwritten here.
            if (clsGlobal.stopExecuting) { return; }

            if (ok)
            {
                updateExecutionProgressAndStatus(clsGlobal.Status.Done);
            }
            else
            {
                if (RetryCount >= 0)
                {
                    updateExecutionProgressAndStatus(clsGlobal.Status.ToDo);
                }
                else
                {
                    updateExecutionProgressAndStatus(clsGlobal.Status.Failed);
                }
            }
        }

        /// <summary>
        /// The status is stored before the restart so the row reflects it when the PC comes back.
        /// Without RestartBeforeExecute the method only logs, and the caller carries on in the same
        /// session.
        /// </summary>
        private void restartAndAutoLogin(clsGlobal.Status oActionStatus)
        {
            updateExecutionProgressAndStatus(oActionStatus);
            if (RestartBeforeExecute)
            {
                regAutoLogon();
                restartPc();
            }
            else
            {
                clsGlobal.logErr("Should restart pc - but marked not to", strExecFullName + " " + CmdArguments);
            }
        }

        private bool writeToUIQueue()
        {
            bool ret = false;
            try
            {
                string fileName = @"serviceUI" + System.DateTime.Now.Ticks.ToString() + @".toDo";
                fileName = clsGlobal.queuePathUI + @"\" + fileName;
                clsGlobal.logErr("Write file to UI queue", fileName);

                if (!Directory.Exists(clsGlobal.queuePathUI)) { Directory.CreateDirectory(clsGlobal.queuePathUI); }
                // Works on a copy so removing the Info and Info2 log columns does not change
                // acDataSet, which update still saves with all its columns.
                DataSet acDataSetUI = acDataSet.Copy();
                if (acDataSetUI.Tables.Count > 0)
                {
                    acDataSetUI.Tables[0].Columns.Remove("Info");
                    acDataSetUI.Tables[0].Columns.Remove("Info2");
                }
                acDataSetUI.WriteXml(fileName);
                // Registers the UI executable in the machine Run key so it starts at the next
                // logon and can read the queue file.
                runOnStartupByRegistry(true);
                ret = true;
            }
            catch (Exception exp)
            {
                clsGlobal.logErr("ERROR writeToUIQueue", exp.Message);
                ret = false;
            }
            return ret;
        }

        private bool writeToServiceQueue(string msg)
        {
            bool ret = false;
            try
            {
                string fileName = @"service" + System.DateTime.Now.Ticks.ToString() + @".toDo";
                fileName = clsGlobal.queuePathService + @"\" + fileName;
                clsGlobal.logErr("Write file to service queue", fileName);

                if (!Directory.Exists(clsGlobal.queuePathService)) { Directory.CreateDirectory(clsGlobal.queuePathService); }
                using (StreamWriter fw = new StreamWriter(fileName))
                {
                    fw.WriteLine(msg);
                }
                ret = true;
            }
            catch (Exception exp)
            {
                clsGlobal.logErr("ERROR writeToServiceQueue msg=" + msg, exp.Message);
                ret = false;
            }
            return ret;
        }

        private bool lockPc()
        {
            bool ret = false;
            try
            {
                clsGlobal.logErr("Lock PC", "");
                clsApi.LockPc();
                ret = true;
            }
            catch (Exception exp)
            {
                clsGlobal.logErr("ERROR lockPc", exp.Message);
                ret = false;
            }
            return ret;
        }

        /// <summary>
        /// Sets stopExecuting before starting a forced immediate reboot, so the callers' checks end
        /// the current run.
        /// </summary>
        private void restartPc()
        {
            clsGlobal.logErr("**Restart PC**", "");
            clsGlobal.stopExecuting = true;
            Process restartPC = Process.Start("shutdown", "-r -f -t 00");   // force restart after 0 second
            // Blocks for 180000 ms, which is three minutes. If the process is still alive after
            // that, the reboot did not happen and the row is marked Failed.
            Thread.Sleep(180000);
            updateExecutionProgressAndStatus(clsGlobal.Status.Failed);
        }

        private void createShortCut(bool serviceUI)
        {
            string strStartup = clsApi.getStartUpFolder();
            if (strStartup.Trim().Length == 0)
            {
                clsGlobal.logErr("ERROR ShortCut", "startup path is empty");
                return;
            }

            string strLnkName = string.Empty;
            if (serviceUI)
            {
                strLnkName = strStartup + @"\secMngServiceUI";
            }
            else
            {
                strLnkName = strStartup + @"\secStartup_" + clsGlobal.targetAppName;
            }
            clsGlobal.logErr("create ShortCut", strLnkName + ".lnk");
            IWshRuntimeLibrary.WshShellClass wshShell = new IWshRuntimeLibrary.WshShellClass();
            IWshRuntimeLibrary.IWshShortcut shortCut = (IWshRuntimeLibrary.IWshShortcut)wshShell.CreateShortcut(strLnkName + ".lnk");
            string strTargetPath = string.Empty;
            if (serviceUI)
            {
                strTargetPath = clsGlobal.targetAppPath + "\\" + "secMngServiceUI.exe";
            }
            else
            {
                strTargetPath = clsGlobal.targetAppPath + "\\" + clsGlobal.targetAppName + ".exe";
            }
            shortCut.TargetPath = strTargetPath;
            shortCut.WorkingDirectory = clsGlobal.targetAppPath;
            shortCut.Arguments = CmdArguments;
            shortCut.Save();
        }

        /// <summary>
        /// Writes a value to the machine's Run key for either the UI executable or the target app.
        /// The value name is the program name and the value data is its full path under
        /// clsGlobal.targetAppPath. Returns false when the write throws.
        /// </summary>
        private bool runOnStartupByRegistry(bool serviceUI)
        {
            bool ret = false;
            try
            {
                string strSecStartupName = string.Empty;
                if (serviceUI)
                {
                    strSecStartupName = "secMngServiceUI";
                }
                else
                {
                    strSecStartupName = clsGlobal.targetAppName;
                }

                string strTargetPath = string.Empty;
                if (serviceUI)
                {
                    strTargetPath = clsGlobal.targetAppPath + "\\" + "secMngServiceUI.exe";
                }
                else
                {
                    strTargetPath = clsGlobal.targetAppPath + "\\" + clsGlobal.targetAppName + ".exe";
                }

                // Can only be empty for the target app, when clsGlobal.targetAppName is empty.
                if (strSecStartupName.Length == 0)
                {
                    clsGlobal.logErr("Error runOnStartupByRegistry", "startup name is empty");
                    return false;
                }

                clsRegistry oRegistry = new clsRegistry((int)clsRegistry.RegistryType.LocalMachine_SoftwareMicrosoftWindowsCurrentVersionRun);
                oRegistry.key = strSecStartupName;
                oRegistry.value = strTargetPath;
                oRegistry.write();

                ret = true;
                clsGlobal.logErr("create runOnStartup for", strSecStartupName);
            }
            catch (Exception exp)
            {
                clsGlobal.logErr("ERROR runOnStartupByRegistry", exp.Message);
            }
            return ret;
        }

        private bool regAutoLogon()
        {
            // Without a Windows user name nothing is written, and the restart that follows happens
            // without auto-logon.
            if (WinU.Trim().Length == 0) { return false; }
            // When AutoLogin is off, a "deleteAutoLogon" message is queued for the service. The
            // values below are still written.
            if (!AutoLogin)
            {
                writeToServiceQueue("deleteAutoLogon");
            }

            clsRegistry oRegistry = new clsRegistry((int)clsRegistry.RegistryType.LocalMachine_SoftwareMicrosoftWindowsNTCurrentVersionWinlogon);
            // The password goes to the LSA secret that Winlogon reads, and no clear text stays here.
            clsApi.storeAutoLogonPassword(WinP);
            // Any clear-text DefaultPassword value is removed. The username, AutoAdminLogon set to
            // 1 and the domain make Winlogon sign in that account at the next boot.
            oRegistry.key = "DefaultPassword";
            oRegistry.delete();
            oRegistry.key = "DefaultUsername";
            oRegistry.value = WinU;
            oRegistry.write();
            oRegistry.key = "AutoAdminLogon";
            oRegistry.value = 1;
            oRegistry.write();
            oRegistry.key = "DefaultDomainName";
            oRegistry.value = WinDomainName;
            oRegistry.write();
            return true;
        }

        private bool executeByActionID()
        {
            bool ret = false;
            try
            {
                switch (ActionID)
                {
                    case (int)clsGlobal.Action.InstallNewVersion:
                        // 1.delete logs from previous setup, 2. download setup file, 3. shutdown current app, 4. execute setup file
                        deleteLogFile();
                        // The download or copy must succeed and the file must pass
                        // checkBeforeExecuteIsOk before anything running is shut down.
                        ret = copyFileFromSource();
                        if (!ret) { return false; }
                        if (!checkBeforeExecuteIsOk()) { return false; }
                        
                        // shutDownRunningApp returns true unless it throws, even when the app had
                        // to be killed.
                        ret = shutDownRunningApp();
                        if (ret) { 
                            // write current app path to registry before setup - in case app was deleted by setup
                            clsRegistry ocRegistry = new clsRegistry((int)clsRegistry.RegistryType.LocalMachine_SoftwareMicrosoftWindowsCurrentVersionUninstallSetupShort32BitR1);
                            ocRegistry.key = "Inno Setup: App Path";
                            ocRegistry.value = clsGlobal.targetAppPath;
                            ocRegistry.write();

                            // The setup is started through startProcess, which waits for it when
                            // WaitOnCompletion is set.
                            ret = startProcess(); 
                        }
                        if (ret) {
                            // The install counts as successful only if the setup log contains the
                            // end marker. The shutdown request for the main app is removed only
                            // then.
                            ret = isInstallLogOk();
                            if (ret) { deleteReqestForShutDown(); }
                        }
                        
                        return ret;
                    case (int)clsGlobal.Action.AppStart:
                        if (!checkBeforeExecuteIsOk()) { return false; }

                        // The shutdown request is removed unless CmdText is the target app's own
                        // executable, compared ignoring case.
                        if ((clsGlobal.targetAppName + ".exe").ToUpper() != CmdText.Trim().ToUpper())
                        {
                            deleteReqestForShutDown();
                        }
                        // RunOnStartup does not start the program now. It registers it in the Run
                        // key, stores Done, and restarts when RestartBeforeExecute is set.
                        if (RunOnStartup)
                        {
                            runOnStartupByRegistry(false);
                            restartAndAutoLogin(clsGlobal.Status.Done);
                            ret = true;
                        }
                        else
                        {
                            // RunWithUI hands the row to the UI process as a queue file. When that
                            // process is not running, the row is stored as Done and the PC may
                            // restart so that the Run entry starts it.
                            if (RunWithUI)
                            {
                                ret = writeToUIQueue();
                                if (!IsProcessExist("secMngServiceUI"))
                                {
                                    restartAndAutoLogin(clsGlobal.Status.Done);
                                }
                            }
                            else
                            {
                                ret = startProcess();
                            }
                        }
                        return ret;
                    case (int)clsGlobal.Action.ShutDown:
                        return ret;
                    case (int)clsGlobal.Action.AppRestart:
                        return ret;

                    case (int)clsGlobal.Action.PcRestart:
                        return ret;
                    case (int)clsGlobal.Action.PcLock:
                        // PcLock does work only when Info1 contains ";lock;", using the same
                        // UI-queue path as AppStart with RunWithUI. Without the flag it reports
                        // success and does nothing.
                        if (paramInString("lock"))
                        {
                            ret = writeToUIQueue();
                            if (!IsProcessExist("secMngServiceUI"))
                            {
                                restartAndAutoLogin(clsGlobal.Status.Done);
                            }
                        }
                        else
                        {
                            ret = true;
                        }
                        return ret;
                    default: return ret;                        
                }
            }
            catch (Exception exp)
            {
                // Any exception in a step turns into a false result, so execute handles it like a
                // failed action with retry counting.
                ret = false;
                clsGlobal.logErr("ERROR executeByActionID", exp.Message);
                clsGlobal.logErr("StackTrace", exp.StackTrace);
            }
            return ret;
        }

        /// <summary>
        /// The flag needs a semicolon on both sides. "begin;lock;end" contains lock, but a flag at
        /// the very start or end without a semicolon, or ";log=23;", does not match "log".
        /// </summary>
        private bool paramInString(string oParam)
        {
            // example: oParam="log" -> "begin;log;aa=11;log=23;end"
            if (Info1.IndexOf(";" + oParam + ";") > -1)
            {
                return true;
            }
            return false;
        }

        private int paramValueFromString(string oParam, int oDefValue)
        {
            // example: oParam="log" -> "begin;log=23;end"
            int nPos = Info1.IndexOf(";" + oParam + "=");
            if (nPos > -1)
            {
                // Trace for "begin;log=23;end": ";log=" is found at 5, and 5 + 3 + 2 = 10 points
                // at "2". The next ';' is at 12, so the substring is "23". A missing closing ';'
                // reads to the end of Info1.
                nPos = nPos + oParam.Length + 2;
                int nPosEnd = Info1.IndexOf(';', nPos);
                if (nPosEnd < 0) nPosEnd = Info1.Length;
                // Convert.ToInt32 throws for a value that is not a number, and this method does
                // not catch it.
                return Convert.ToInt32(Info1.Substring(nPos, nPosEnd - nPos).Trim());
            }
            return oDefValue;
        }

        /// <summary>
        /// The shutdown request lives in a clsParam record keyed 1000000 + PcID, for example
        /// 1000042 for PcID 42, the same key createRequestToShutDown writes. Returns false if
        /// clsParam throws.
        /// </summary>
        private bool deleteReqestForShutDown()
        {
            bool ret = false;
            try
            {
                clsParam clsParam = new clsParam();
                clsParam.init(1000000 + PcID);
                clsParam.delete();
                ret = true;
                clsGlobal.logErr("delete Shut down request to main app for PcID=" + PcID.ToString(),"");
            }
            catch (Exception se)
            {
                clsGlobal.logErr("ERROR deleteReqestForShutDown", se.Message);
            }
            return ret;
        }

        private void deleteLogFile()
        {
            try
            {
                string logPath = string.Empty;
                // Uses the same path that isInstallLogOk and updateExecutionProgressAndStatus
                // read.
                logPath = clsGlobal.appPath + "\\Log";
                if (Directory.Exists(logPath))
                {
                    logPath = logPath + "\\setupShortLog.txt";
                    if (File.Exists(logPath))
                    { 
                        File.Delete(logPath);
                    }
                }
            }
            catch (Exception se)
            {
                clsGlobal.logErr("ERROR deleteLogFile", se.Message);
            }
        }

        /// <summary>
        /// Writes a shutdown request only when the target app is running, then waits up to 300
        /// seconds for it to exit and kills it if it does not. After that it kills any "spread"
        /// process and every other executable from the target folder.
        /// </summary>
        private bool shutDownRunningApp()
        {
            bool ret = false;
            try
            {
                if (IsProcessExist(clsGlobal.targetAppName))
                {
                    createRequestToShutDown();
                }

                string strMainAppName = clsGlobal.targetAppName;

                clsGlobal.logErr("Shut down previous process before new install", strMainAppName);
                ret = waitExeToShutDown(strMainAppName);
                if (!ret)
                {
                    clsGlobal.IsProcessExistThenKill(strMainAppName, true);
                }

                clsGlobal.IsProcessExistThenKill("spread", false);
                killAllRunningExeInFolder();
                ret = true;
            }
            catch (Exception se)
            {
                clsGlobal.logErr("ERROR Shut down previous process", se.Message);
            }
            return ret;
        }

        /// <summary>
        /// Kills each process named after an .exe in clsGlobal.targetAppPath, except this service
        /// and its UI. Returns false if listing the folder or a kill throws, and the log names the
        /// executable reached at that point.
        /// </summary>
        private bool killAllRunningExeInFolder()
        {
            bool ret = false;
            string exeName = string.Empty;
            try
            {
                string[] fileEntries = Directory.GetFiles(clsGlobal.targetAppPath, "*.exe");

                foreach (string fileName in fileEntries)
                {
                    exeName = Path.GetFileName(fileName);
                    // Process names carry no extension, so ".exe" is stripped before matching.
                    exeName = exeName.Replace(".exe", "");
                    if (exeName.ToUpper() != "secMngService".ToUpper() && 
                        exeName.ToUpper() != "secMngServiceUI".ToUpper())
                    {
                        clsGlobal.IsProcessExistThenKill(exeName, false);
                    }
                }
                ret = true;
            }
            catch (Exception se)
            {
                clsGlobal.logErr("ERROR killAllRunningExeInFolder file=" + exeName, se.Message);
            }
            return ret;
        }

        /// <summary>
        /// Writes the shutdown request into the clsParam record keyed 1000000 + PcID. The
        /// description is clsGlobal.getMyName() and the value is the numeric RequestType.ShutDown
        /// as a string. The running main app is expected to read this record.
        /// </summary>
        private bool createRequestToShutDown()
        {
            bool ret = false;
            try
            {
                clsParam clsParam = new clsParam();
                clsParam.init(1000000 + PcID);
                clsParam.descr = clsGlobal.getMyName();
                clsParam.value = Convert.ToString((uint)clsGlobal.RequestType.ShutDown);
                clsParam.update();
                ret = true;
                clsGlobal.logErr("Shut down request to main app was inserted to PcID=" + PcID.ToString(), "");
            }
            catch (Exception se)
            {
                clsGlobal.logErr("ERROR createRequestToShutDown", se.Message);
            }
            return ret;
        }

        /// <summary>
        /// True only when the Log folder and setupShortLog.txt exist and some line contains the
        /// "#$Setup End$#" marker. A missing folder, a missing file or no marker all give false.
        /// </summary>
        private bool isInstallLogOk()
        {
            bool ret = false;
            string logPath = string.Empty;
            logPath = clsGlobal.appPath + "\\Log";
            if (Directory.Exists(logPath))
            {
                logPath = logPath + "\\setupShortLog.txt";
                if (File.Exists(logPath))
                {
                    using (StreamReader sr = File.OpenText(logPath))
                    {
                        string line = string.Empty;
                        while ((line = sr.ReadLine()) != null)
                        {
                            if (line.Length > 0 && line.IndexOf("#$Setup End$#") > -1)
                            {
                                ret = true;
                                break;
                            }
                        }
                    }
                }
            }
            else
            {
                return false;
            }
            return ret;
        }

        /// <summary>
        /// is process exist
        /// </summary>
        bool IsProcessExist(string exeName)
        {
            foreach (Process p in System.Diagnostics.Process.GetProcesses())
            {
                if (clsGlobal.isProcessOf(p, exeName))
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Returns false only when the launch fails. Otherwise the result comes from
        /// waitUntilProcessComplete, or is true when WaitOnCompletion is off.
        /// </summary>
        private bool startProcess()
        {
            ProcessStartInfo psi;
            Process process = null;
            bool ret = true;

            // in case current app is installing - mark status as done to prevent this actionID from re execute
            if (CmdText.ToUpper() == "InstallMngServiceSvc.bat".ToUpper())
            {
                // The status is written before launch because this batch may replace the running
                // service. For the same reason it skips the Active update below, so Done is not
                // overwritten.
                updateExecutionProgressAndStatus(clsGlobal.Status.Done);
            }

            psi = new ProcessStartInfo();
            ret = executeProcess(ref psi, ref process);
            if (!ret)
            {
                return ret;
            }
            if (CmdText.ToUpper() != "InstallMngServiceSvc.bat".ToUpper())
            {
                // Active marks the row as started, which execute treats as an interrupted run if
                // the row is loaded again.
                updateExecutionProgressAndStatus(clsGlobal.Status.Active);
            }

            if (WaitOnCompletion)
            {
                ret = waitUntilProcessComplete(process, psi);
            }
            // This 3-second pause runs whether or not the process was waited for.
            Thread.Sleep(3000);
            if (process != null) process.Dispose();

            return ret;
        }

        /// <summary>
        /// Fills the caller's ProcessStartInfo and Process through ref. The process runs hidden
        /// through the shell, with its working folder set to clsGlobal.appPath rather than
        /// ExecutePath.
        /// </summary>
        private bool executeProcess(ref ProcessStartInfo psi, ref Process process)
        {
            bool ret = false;
            try
            {
                clsGlobal.logErr("Execute process", strExecFullName + " " + CmdArguments);
                psi.FileName = strExecFullName;
                psi.Arguments = CmdArguments;
                psi.UseShellExecute = true;
                psi.WindowStyle = System.Diagnostics.ProcessWindowStyle.Hidden;
                psi.WorkingDirectory = clsGlobal.appPath;

                process = System.Diagnostics.Process.Start(psi);
                ret = true;
            }
            catch (Exception se)
            {
                clsGlobal.logErr("ERROR executeProcess", se.Message);
            }
            return ret;
        }

        /// <summary>
        /// Polls every 500 ms until the process exits. Returns true once it has exited, and false
        /// only when something throws.
        /// </summary>
        private bool waitUntilProcessComplete(Process process, ProcessStartInfo pi)
        {
            bool ret = false;
            try
            {
                DateTime dtStart = DateTime.Now;
                DateTime dtLastUpdate = DateTime.Now;
                while (!process.HasExited)
                {
                    Thread.Sleep(500);
                    // About every 5 units of clsGlobal.DateDiff, a status-less update refreshes
                    // the log columns and LastUpdateDate, so the row shows the process is still
                    // running.
                    if (clsGlobal.DateDiff(dtLastUpdate, DateTime.Now) > 5)
                    {
                        updateExecutionProgressAndStatus(null);
                        dtLastUpdate = DateTime.Now;
                    }
                    // The limit is GraceMinutes * 60 in DateDiff units; GraceMinutes 10 gives 600.
                    // The process is then closed or killed, and the loop ends with true.
                    if (GraceMinutes > 0 && clsGlobal.DateDiff(dtStart, DateTime.Now) > GraceMinutes * 60)
                    {
                        clsGlobal.logErr("Terminate process", pi.FileName + " " + pi.Arguments);
                        terminateProcessWithUi(process);
                    }
                }
                ret = true;
            }
            catch (Exception se)
            {
                clsGlobal.logErr("ERROR waitUntilProcessComplete", se.Message);
            }
            return ret;
        }

        /// <summary>
        /// Returns true once no matching process is left. It returns false when one is still
        /// running after 300 DateDiff units, or when an exception is logged.
        /// </summary>
        private bool waitExeToShutDown(string exeName)
        {
            bool ret = false;
            int limitToWaitInSeconds = 300;
            try
            {
                DateTime dtStart = DateTime.Now;
                while (IsProcessExist(exeName))
                {
                    Thread.Sleep(500);
                    if (clsGlobal.DateDiff(dtStart, DateTime.Now) > limitToWaitInSeconds)
                    {
                        return false;
                    }
                }
                ret = true;
            }
            catch (Exception se)
            {
                clsGlobal.logErr("ERROR waitExeToShutDown", se.Message);
            }
            return ret;
        }

        /// <summary>
        /// FileNotInDir skips all checks, for commands that are not a file in the execute folder.
        /// Otherwise the file must exist and be longer than zero bytes. Every check that fails is
        /// logged.
        /// </summary>
        private bool checkBeforeExecuteIsOk()
        {
            if (FileNotInDir) { return true; }

            bool ret = true;
            if (strExecFullName.Length == 0)
            {
                clsGlobal.logErr("No execute path", "");
                ret = false;
            }
            if (!File.Exists(strExecFullName))
            {
                clsGlobal.logErr("File not found", strExecFullName);
                ret = false;
            }
            else
            {
                FileInfo fileInfo = new FileInfo(strExecFullName);
                if (fileInfo.Length <= 0)
                {
                    clsGlobal.logErr("File zero lenght", strExecFullName);
                    ret = false;
                }
            }
            return ret;
        }
        #region copy file
        private bool copyFileFromSource()
        {
            bool ret = false;
            // Any TypeID other than Ftp or SharedFolder returns false, so the install stops before
            // shutting anything down.
            switch (TypeID)
            {
                case (int)clsGlobal.FileLocationType.Ftp:
                    clsGlobal.logErr("Start Ftp From", strSourceFtpFullName);
                    ret = ftpFile();
                    clsGlobal.logErr("End Ftp To", strExecFullName);
                    break;
                case (int)clsGlobal.FileLocationType.SharedFolder:
                    clsGlobal.logErr("Start Copy From", strSourceFullName);
                    ret = copyFileFromSharedFolder();
                    clsGlobal.logErr("End Copy To", strExecFullName);
                    break;
            }
            return ret;
        }

        private bool ftpFile()
        {
            bool ret = false;
            FileStream fs = null;
            FtpWebResponse response = null;
            Stream fileStream = null;
            try
            {
                // Create directory
                if (!Directory.Exists(ExecutePath))
                {
                    Directory.CreateDirectory(ExecutePath);
                }
                if (!Directory.Exists(ExecutePath))
                {
                    clsGlobal.logErr("No target path", ExecutePath);
                    return false;
                }

                FtpWebRequest request;
                long srcFileSize = 0;
                // The FTP size command is tried first and the directory listing second. A negative
                // result from both leaves a negative srcFileSize.
                srcFileSize = getSourceFileSize1();
                if (srcFileSize < 0)
                {
                    srcFileSize = getSourceFileSize2();
                }

                long curFileSize = 0;
                if (File.Exists(strExecFullName))
                {
                    FileInfo fileInfo = new FileInfo(strExecFullName);
                    curFileSize = fileInfo.Length;
                    // Empty, or longer than the file on the server (replaced by a shorter one): start over.
                    if (curFileSize == 0 || (curFileSize > srcFileSize && srcFileSize > 0))
                    {
                        File.Delete(strExecFullName);
                        fs = new FileStream(strExecFullName, FileMode.Create);
                    }
                    else
                    {
                        if (curFileSize == srcFileSize)
                        {
                            clsGlobal.logErr("ftpFile - file size on server equals the size on local disk - do not transfer file.", strExecFullName);
                            return true;
                        }
                        fs = new FileStream(strExecFullName, FileMode.Append);
                    }
                }
                else
                {
                    fs = new FileStream(strExecFullName, FileMode.Create);
                }

                request = (FtpWebRequest)System.Net.WebRequest.Create(new System.Uri(strSourceFtpFullName));
                request.Method = System.Net.WebRequestMethods.Ftp.DownloadFile;
                request.UseBinary = true;
                // ";passive;" in Info1 turns passive mode off; otherwise the FtpWebRequest default
                // is kept.
                if (paramInString("passive")) { request.UsePassive = false; }
                // Without a user name the request uses the FtpWebRequest default credentials.
                if (UserName.Length > 0) { request.Credentials = new NetworkCredential(UserName, UserPassword); }
                request.ContentOffset = curFileSize;

                response = (FtpWebResponse)request.GetResponse();
                fileStream = response.GetResponseStream();
                int bufferSize = 2048;
                int readCount;
                byte[] buffer = new byte[bufferSize];

                // Copies the response in 2048-byte chunks until Read returns 0, which marks the
                // end of the download.
                readCount = fileStream.Read(buffer, 0, bufferSize);
                while (readCount > 0)
                {
                    fs.Write(buffer, 0, readCount);
                    readCount = fileStream.Read(buffer, 0, bufferSize);
                }

                fileStream.Close();
                fs.Close();
                response.Close();
                ret = true;
            }
            catch (System.Exception exp)
            {
                clsGlobal.logErr("Ftp Error", exp.Message);
                ret = false;
                // A failed request or a broken transfer must not keep the local file open for the retry.
                if (fileStream != null) fileStream.Close();
                if (fs != null) fs.Close();
                if (response != null) response.Close();
            }
            return ret;
        }

        /// <summary>
        /// Asks the server for the file size. Returns -1 when the server reports the file as
        /// unavailable, and -2 for any other WebException, so either result makes ftpFile try the
        /// listing.
        /// </summary>
        private long getSourceFileSize1()
        {
            FtpWebRequest request;
            request = (FtpWebRequest)System.Net.WebRequest.Create(new System.Uri(strSourceFtpFullName));
            request.Method = System.Net.WebRequestMethods.Ftp.GetFileSize;
            request.UseBinary = true;
            if (paramInString("passive")) { request.UsePassive = false; }
            if (UserName.Length > 0) { request.Credentials = new NetworkCredential(UserName, UserPassword); }

            try
            {
                using (FtpWebResponse response = (FtpWebResponse)request.GetResponse())
                {
                    return response.ContentLength;
                }
            }
            catch (System.Net.WebException exp)
            {
                clsGlobal.logErr("Get ftp file size1", exp.Message);
                FtpWebResponse responseError = exp.Response as FtpWebResponse;
                // No answer at all (timeout, unknown host, refused connection): no response.
                if (responseError == null) return -2;
                clsGlobal.logErr("Get ftp file size1 FtpWebResponse", responseError.StatusDescription);
                if (responseError.StatusCode == FtpStatusCode.ActionNotTakenFileUnavailable)
                {
                    return -1;
                }
                return -2;
            }
        }
        /// <summary>
        /// Reads the file size from the first line of a directory listing. Fields are split on
        /// spaces with empty ones skipped, and the fifth is taken; "-rw-r--r-- 1 owner group
        /// 1048576 ..." gives 1048576.
        /// </summary>
        private long getSourceFileSize2()
        {
            long ret = 0;
            FtpWebRequest request;
            request = (FtpWebRequest)System.Net.WebRequest.Create(new System.Uri(strSourceFtpFullName));
            request.Method = System.Net.WebRequestMethods.Ftp.ListDirectoryDetails;
            request.UseBinary = true;
            if (paramInString("passive")) { request.UsePassive = false; }
            if (UserName.Length > 0) { request.Credentials = new NetworkCredential(UserName, UserPassword); }

            try
            {
                FtpWebResponse response = (FtpWebResponse)request.GetResponse();
                Stream fileStream = response.GetResponseStream();
                List<string> filesDateSize = new List<string>();
                StreamReader sr = new StreamReader(fileStream);
                while (!sr.EndOfStream)
                {
                    filesDateSize.Add(sr.ReadLine());
                }
                sr.Close();
                // An empty listing has no size field.
                string[] strLine = (filesDateSize.Count > 0 ? filesDateSize[0] : "").Split(' ');
                int j = 0;

                for (int i = 0; i < strLine.Length; i++)
                {
                    if (strLine[i].Trim().Length > 0)
                    {
                        j = j + 1;
                        if (j == 5) //index of file size
                        {
                            // Sizes past 2 GB need a long; a field that is no number gives -1.
                            return long.TryParse(strLine[i].Trim(), out ret) ? ret : -1;
                        }
                    }
                }
                return -1;
            }
            catch (System.Net.WebException exp)
            {
                clsGlobal.logErr("Get ftp file size2", exp.Message);
                FtpWebResponse responseError = exp.Response as FtpWebResponse;
                // -1 stands for a file the server reports as unavailable, and -2 for no response
                // or any other FTP error.
                if (responseError == null) return -2;
                clsGlobal.logErr("Get ftp file size2 FtpWebResponse", responseError.StatusDescription);

                if (responseError.StatusCode == FtpStatusCode.ActionNotTakenFileUnavailable)
                {
                    return -1;
                }
            }
            return -2;
        }
        /// <summary>
        /// Needs a SourcePath and an existing source file. It creates ExecutePath when missing,
        /// then copies over any existing strExecFullName.
        /// </summary>
        private bool copyFileFromSharedFolder()
        {
            if (SourcePath.Length == 0)
            {
                clsGlobal.logErr("No source path", "");
                return false;
            }

            if (!File.Exists(strSourceFullName))
            {
                clsGlobal.logErr("No file path", strSourceFullName);
                return false;
            }

            // Create directory
            if (!Directory.Exists(ExecutePath))
            {
                Directory.CreateDirectory(ExecutePath);
            }
            if (!Directory.Exists(ExecutePath))
            {
                clsGlobal.logErr("No target path", ExecutePath);
                return false;
            }

            File.Copy(strSourceFullName, strExecFullName, true);

            return true;
        }
        #endregion copy file

        #region kill process

        /// <summary>
        /// Asks the process to close its main window, then waits up to 60 DateDiff units before
        /// killing it. After a kill it pauses 2 seconds.
        /// </summary>
        private void terminateProcessWithUi(Process process)
        {
            process.CloseMainWindow();
            DateTime dtStart = DateTime.Now;
            while (!process.HasExited)
            {
                Thread.Sleep(500);
                if (clsGlobal.DateDiff(dtStart, DateTime.Now) > 60)
                {
                    break;
                }
            }
            if (!process.HasExited)
            {
                process.Kill();
                Thread.Sleep(2000);
            }
        }
        #endregion kill process

        public void updateExecutionProgressAndStatus(clsGlobal.Status? status)
        {
            if (status != null)
            {
                clsGlobal.logErr("Status", status.ToString());
                StatusID = Convert.ToInt32(status);
                if (StatusID == Convert.ToInt32(clsGlobal.Status.Done))
                {
                    RetryCount = -1;
                }
                else if (StatusID == Convert.ToInt32(clsGlobal.Status.ToDo))
                {
                    RetryCount--;
                }
            }

            string strLogErrFileName = clsGlobal.getLogErrFileName();

            // The number of log lines comes from ";log=N" in Info1 and defaults to 25.
            int numOfLines = paramValueFromString("log", 25);
            Info = getTextLastLines(strLogErrFileName, numOfLines);
            // Only installs add the short setup log and the installer log from
            // clsGlobal.getInstallLogFileName. Other actions keep the ShortInfo and Info2 they
            // were loaded with.
            if (actionID == Convert.ToInt32(clsGlobal.Action.InstallNewVersion))
            {
                string strShortLogName = clsGlobal.appPath + @"\Log\setupShortLog.txt";
                ShortInfo = getTextLastLines(strShortLogName, numOfLines);
                string fileName = clsGlobal.getInstallLogFileName(strShortLogName);
                Info2 = getTextLastLines(fileName, numOfLines);
            }

            update();
        }

        /// <summary>
        /// Keeps only the last oNumOfLines lines by shifting a fixed array left and putting each
        /// new line at the end. For 3 lines a, b, c, d the array ends as b, c, d. Empty lines are
        /// dropped from the result, and a missing file or any exception gives an empty string.
        /// </summary>
        private string getTextLastLines(string oLogErrFileName, int oNumOfLines)
        {
            string ret = string.Empty;
            try
            {
                string sLine = string.Empty;
                string[] arrayText = new string[oNumOfLines];

                if (File.Exists(oLogErrFileName))
                {
                    // FileShare.ReadWrite lets this read a log that another writer still has open.
                    using (FileStream fileStream = new FileStream(oLogErrFileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
                    using (StreamReader streamReader = new StreamReader(fileStream))
                    {
                        while (!streamReader.EndOfStream)
                        {
                            sLine = streamReader.ReadLine();
                            int a = 0;
                            for (a = 0; a < arrayText.Length - 1; a++)
                            {
                                arrayText[a] = arrayText[a + 1];
                            }
                            arrayText[a] = sLine;
                        }
                    }

                    for (int i = 0; i < arrayText.Length; i++)
                    {
                        if (arrayText[i]!= null && arrayText[i].Length > 0)
                        {
                            ret = ret + arrayText[i] + Environment.NewLine;
                        }
                     }
                }
            }
            catch (System.Exception exp)
            {
                clsGlobal.logErr("ERROR getTextLastLines", exp.Message);
            }
            return ret;
        }

        private System.Data.SqlTypes.SqlChars getTextFromFile(string strFullLogName)
        {
            char[] textAll = new char[1048576];
            System.Data.SqlTypes.SqlChars textSql = new System.Data.SqlTypes.SqlChars(textAll);
            string sLine = string.Empty;
            if (File.Exists(strFullLogName))
            {
                using (StreamReader sr = File.OpenText(strFullLogName))
                {
                    int nPos = 0;
                    while ((sLine = sr.ReadLine()) != null)
                    {
                        textSql.Write(nPos, sLine.ToCharArray(), 0, sLine.Length);
                        nPos += sLine.Length;
                        if (nPos > 1048576)
                        {
                            break;
                        }
                        textSql.Write(nPos, Environment.NewLine.ToCharArray(), 0, Environment.NewLine.Length);
                        nPos += Environment.NewLine.Length;
                        if (nPos > 1048576)
                        {
                            break;
                        }
                    }
                }
            }
            return textSql;
        }

        private string getProgressFromFile(string strFullFileName)
        {
            string p = string.Empty;
            string lastLine = string.Empty;
            if (File.Exists(strFullFileName))
            {
                using (StreamReader sr = File.OpenText(strFullFileName))
                {
                    while ((p = sr.ReadLine()) != null)
                    {
                        lastLine = p;
                    }
                }
            }
            return lastLine;
        }

        private void update()
        {
            // With no loaded row there is nothing to save, so status changes stay in the fields
            // only.
            if (drCurrent != null)
            {
                drCurrent.BeginEdit();
                drCurrent["StatusID"] = StatusID;
                drCurrent["ShortInfo"] = clsGlobal.sTn(ShortInfo);
                drCurrent["Info"] = clsGlobal.sTn(Info);
                drCurrent["Info2"] = clsGlobal.sTn(Info2);
                drCurrent["RetryCount"] = RetryCount;
                drCurrent["LastUpdateDate"] = DateTime.Now;
                drCurrent.EndEdit();

                using (SqlConnection cnn = new SqlConnection(clsGlobal.connectString))
                {
                    // The query only provides table metadata to SqlCommandBuilder, which generates
                    // the UPDATE used to save the edited row of acDataSet.
                    SqlDataAdapter daAction = new SqlDataAdapter("select * from AdminQueue where id=-1", cnn);
                    // Generate update command
                    SqlCommandBuilder cb = new SqlCommandBuilder(daAction);
                    // Call Update
                    daAction.Update(acDataSet);
                }
            }
        }

        /// <summary>
        /// Only InstallNewVersion has a target folder, clsGlobal.targetAppPath, which init uses as
        /// the default base for ExecutePath. Every other action gives an empty string.
        /// </summary>
        private string getTargetPath(int actionID)
        {
            string strTargetPath = string.Empty;
            switch (ActionID)
            {
                case (int)clsGlobal.Action.InstallNewVersion: 
                    strTargetPath = clsGlobal.targetAppPath;
                    break;
                case (int)clsGlobal.Action.AppStart:
                    break;
                case (int)clsGlobal.Action.ShutDown:
                    break;
                case (int)clsGlobal.Action.AppRestart:
                    break;
                case (int)clsGlobal.Action.PcRestart:
                    break;
            }
            return strTargetPath;
        }
    }
}
