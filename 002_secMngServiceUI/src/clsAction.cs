using System;
using System.Data;
using System.Data.SqlClient;
using System.Linq;
using System.IO;
using System.Diagnostics;
using System.Threading;

namespace secMngServiceUI
{
    class clsAction
    {
        private int ID = 0;
        private int ExecOrder = 0;
        private int ActionID;
        private int TypeID;
        private string CmdText = String.Empty;
        /// <summary>
        /// Stays true when the queue file has no WaitOnCompletion column, and init also passes true
        /// as the default to oTb.
        /// </summary>
        private bool WaitOnCompletion = true;
        private string CmdArguments = String.Empty;
        private int PcID;
        private int StatusID;
        private int RequesterID;
        private DateTime ExpirationDate;
        private DateTime CreationDate;
        private DateTime LastUpdateDate;
        private string ExecutePath = String.Empty;
        private string TargetPath = String.Empty;
        private string SourcePath = String.Empty;
        private string UserName = String.Empty;
        private string UserPassword = String.Empty;
        private string SourceIP = String.Empty;
        private string SourcePort= String.Empty;
        private string ShortInfo = String.Empty;
        private DataRow drCurrent;
        private DataSet acDataSet;
        private int GraceMinutes;
        private int RetryCount;
        private bool RestartBeforeExecute;
        private bool AutoLogin;
        private bool RunOnStartup;
        /// <summary>
        /// When true, CmdText is handed to the shell as it stands and the file checks in
        /// checkBeforeExecuteIsOk are skipped; otherwise the built path strExecFullName is used.
        /// </summary>
        private bool FileNotInDir;
        private string WinP = String.Empty;
        private string WinU = String.Empty;
        private string WinDomainName = String.Empty;

        /// <summary>
        /// These three are derived in init from the row values and are empty until init has found a
        /// row.
        /// </summary>
        private string strSourceFullName = String.Empty; 
        private string strExecFullName = String.Empty; 
        private string strSourceFtpFullName = String.Empty;

        /// <summary>
        /// The file name alone is used for the result name; the full path is used to move the file.
        /// Empty means no queue file was picked, and both execute and getAction's catch check for
        /// that before moving anything.
        /// </summary>
        public string FileOfActionToExecute = String.Empty;
        public string FullFileOfActionToExecute = String.Empty;

        public bool actionFound = false; 


        public void execute()
        {
            // For this command the queue file is moved to the done folder marked Succeeded before
            // anything runs, so its real outcome is never recorded. Every other command is moved
            // after execution with its actual result.
            if (FullFileOfActionToExecute.Length > 0 && CmdText.ToUpper() == "InstallMngServiceUI.bat".ToUpper())
            {
                renameTheFileToExecute(true);
            }
            bool res = executeByActionID();  //Boolean execution each case
            if (FullFileOfActionToExecute.Length > 0 && CmdText.ToUpper() != "InstallMngServiceUI.bat".ToUpper())
            {
                renameTheFileToExecute(res);
            }
        }


        private void renameTheFileToExecute(bool res)
        {
            try
            {
                // With no queue folder nothing is moved and only a log line is written; any
                // exception in the move is also only logged, never thrown to execute.
                if (Directory.Exists(clsGlobal.queuePath))
                {
                    if (!Directory.Exists(clsGlobal.queuePathDone))
                    {
                        Directory.CreateDirectory(clsGlobal.queuePathDone);
                    }

                    string resultText = string.Empty;
                    if (res)
                    {
                        resultText = "Succeeded";
                    }
                    else
                    {
                        resultText = "Failed";
                    }
                    string resultOfToDoFile = clsGlobal.queuePathDone + "\\" + FileOfActionToExecute.ToUpper().Replace(".TODO", "").ToLower()
                                                + "_" + resultText
                                                + ".Done";
                    // File.Move throws when the target exists, so an earlier result file with the
                    // same name and outcome is removed first.
                    if (File.Exists(resultOfToDoFile))
                    {
                        File.Delete(resultOfToDoFile);
                    }
                    clsGlobal.logErr("rename: ", FullFileOfActionToExecute + " -> " + resultOfToDoFile);
                    File.Move(FullFileOfActionToExecute, resultOfToDoFile);
                }
                else 
                {  
                    clsGlobal.logErr("ERROR can not rename file, queue path not found", clsGlobal.queuePath);
                }
            }
            catch (Exception ex)
            {
                clsGlobal.logErr("ERROR renameTheFileToExecute", ex.Message);
            }             
        }


        /// <summary>
        /// Fills the caller's ProcessStartInfo and returns the started Process through the ref
        /// parameter. It returns true when Process.Start did not throw. With shell execution
        /// Process.Start can still return null, which startProcess checks before waiting.
        /// </summary>
        private bool executeProcess(ref ProcessStartInfo psi, ref Process process)
        {
            bool result = false;
            try
            {
                if (FileNotInDir)
                {
                    psi.FileName = CmdText;
                }
                else
                {
                    psi.FileName = strExecFullName;
                }
                psi.Arguments = CmdArguments;
                psi.UseShellExecute = true;
                psi.WindowStyle = ProcessWindowStyle.Normal;
                // The working directory is always appPath, even when the program itself lives
                // under ExecutePath.
                psi.WorkingDirectory = clsGlobal.appPath;

                clsGlobal.logErr("Execute process", psi.FileName + " " + psi.Arguments);
                
                process = Process.Start(psi);
                result = true;
            }
            catch (Exception ex)
            {
                clsGlobal.logErr("ERROR executeProcess", ex.Message);
            }
            return result;
        }


        /// <summary>
        /// Returns whether the launch succeeded, not the program's exit code. When WaitOnCompletion
        /// is false, the call returns without waiting for the program.
        /// </summary>
        private bool startProcess()
        {
            ProcessStartInfo psi;
            Process process = null;
            bool bProcessRes = true;

            psi = new ProcessStartInfo();
            bProcessRes = executeProcess(ref psi, ref process);
            if (process != null)
            {
                // With WaitOnCompletion the action ends when its program does.
                if (WaitOnCompletion) process.WaitForExit();
                process.Dispose();
            }

            // The 3-second pause runs after every attempt, including a failed launch, and it
            // delays the queue file's move by the same time.
            Thread.Sleep(3000);
            return bProcessRes;
        }


        /// <summary>
        /// Otherwise every check runs and logs its own failure. An empty path fails both the length
        /// test and File.Exists, so it produces two log lines. A zero-length file also counts as
        /// not ready.
        /// </summary>
        private bool checkBeforeExecuteIsOk()
        {
            if (FileNotInDir)
            {
                return true;
            }

            bool result = true;

            if (strExecFullName.Length == 0)
            {
                clsGlobal.logErr("No execute path", "");
                result = false;
            }

            if (!File.Exists(strExecFullName))
            {
                clsGlobal.logErr("File not found", strExecFullName);
                result = false;
            }
            else
            {
                FileInfo fi = new System.IO.FileInfo(strExecFullName);
                if (fi.Length <= 0)
                {
                    clsGlobal.logErr("File zero lenght", strExecFullName);
                    result = false;
                }
            }
            return result;
        }
        


        /// <summary>
        /// Only the first row of the first table is used. Any column missing from the file leaves
        /// that field at its default, so old queue files with fewer columns still load. The return
        /// value is actionFound from getAction.
        /// </summary>
        public bool init()
        {
            actionFound = getAction();
            if (actionFound && acDataSet.Tables.Count > 0 && acDataSet.Tables[0].Rows.Count > 0)
            {
                drCurrent = acDataSet.Tables[0].Rows[0];

                if (drCurrent.Table.Columns.Contains("ID")) { ID = clsGlobal.oTi(drCurrent["ID"]); }
                if (drCurrent.Table.Columns.Contains("ExecOrder")) { ExecOrder = clsGlobal.oTi(drCurrent["ExecOrder"]); }
                if (drCurrent.Table.Columns.Contains("ActionID")) { ActionID = clsGlobal.oTi(drCurrent["ActionID"]); }
                if (drCurrent.Table.Columns.Contains("TypeID")) { TypeID = clsGlobal.oTi(drCurrent["TypeID"]); }
                if (drCurrent.Table.Columns.Contains("CmdText")) { CmdText = clsGlobal.oTs(drCurrent["CmdText"]); }
                if (drCurrent.Table.Columns.Contains("PcID")) { PcID = clsGlobal.oTi(drCurrent["PcID"]); }
                if (drCurrent.Table.Columns.Contains("StatusID")) { StatusID = clsGlobal.oTi(drCurrent["StatusID"]); }
                if (drCurrent.Table.Columns.Contains("RequesterID")) { RequesterID = clsGlobal.oTi(drCurrent["RequesterID"]); }
                if (drCurrent.Table.Columns.Contains("ExpirationDate")) { ExpirationDate = clsGlobal.oTd(drCurrent["ExpirationDate"]); }
                if (drCurrent.Table.Columns.Contains("CreationDate")) { CreationDate = clsGlobal.oTd(drCurrent["CreationDate"]); }
                if (drCurrent.Table.Columns.Contains("LastUpdateDate")) { LastUpdateDate = clsGlobal.oTd(drCurrent["LastUpdateDate"]); }
                if (drCurrent.Table.Columns.Contains("WaitOnCompletion")) { WaitOnCompletion = clsGlobal.oTb(drCurrent["WaitOnCompletion"], true); }
                if (drCurrent.Table.Columns.Contains("CmdArguments")) { CmdArguments = clsGlobal.oTs(drCurrent["CmdArguments"]); }
                // This has to come after ActionID is read above, because getTargetPath selects on
                // that value.
                TargetPath = getTargetPath(ActionID);
                if (drCurrent.Table.Columns.Contains("ExecutePath")) { ExecutePath = clsGlobal.oTs(drCurrent["ExecutePath"]); }
                if (drCurrent.Table.Columns.Contains("SourcePath")) { SourcePath = clsGlobal.oTs(drCurrent["SourcePath"]); }
                if (drCurrent.Table.Columns.Contains("UserName")) { UserName = clsGlobal.oTs(drCurrent["UserName"]); }
                if (drCurrent.Table.Columns.Contains("UserPassword")) { UserPassword = clsGlobal.oTs(drCurrent["UserPassword"]); }
                if (drCurrent.Table.Columns.Contains("SourceIP")) { SourceIP = clsGlobal.oTs(drCurrent["SourceIP"]); }
                if (drCurrent.Table.Columns.Contains("SourcePort")) { SourcePort = clsGlobal.oTs(drCurrent["SourcePort"]); }
                if (drCurrent.Table.Columns.Contains("ShortInfo")) { ShortInfo = clsGlobal.oTs(drCurrent["ShortInfo"]); }
                if (drCurrent.Table.Columns.Contains("GraceMinutes")) { GraceMinutes = clsGlobal.oTi(drCurrent["GraceMinutes"]); }
                if (drCurrent.Table.Columns.Contains("RetryCount")) { RetryCount = clsGlobal.oTi(drCurrent["RetryCount"]); }
                if (drCurrent.Table.Columns.Contains("restartBeforeExecute")) { RestartBeforeExecute = clsGlobal.oTb(drCurrent["restartBeforeExecute"], false); }
                if (drCurrent.Table.Columns.Contains("AutoLogin")) { AutoLogin = clsGlobal.oTb(drCurrent["AutoLogin"], false); }
                if (drCurrent.Table.Columns.Contains("RunOnStartup")) { RunOnStartup = clsGlobal.oTb(drCurrent["RunOnStartup"], false); }
                if (drCurrent.Table.Columns.Contains("FileNotInDir")) { FileNotInDir = clsGlobal.oTb(drCurrent["FileNotInDir"], false); }
                if (drCurrent.Table.Columns.Contains("WinP")) { WinP = clsGlobal.oTs(drCurrent["WinP"]); }
                if (drCurrent.Table.Columns.Contains("WinU")) { WinU = clsGlobal.oTs(drCurrent["WinU"]); }
                if (drCurrent.Table.Columns.Contains("WinDomainName")) { WinDomainName = clsGlobal.oTs(drCurrent["WinDomainName"]); }

                // Example: with no ExecutePath and an install ActionID, TargetPath is appPath, so
                // the program is expected at appPath\installNewVersion\CmdText. With neither path
                // set it is appPath\CmdText.
                if (ExecutePath.Length == 0)
                {
                    if (TargetPath == null) { TargetPath = string.Empty; }
                    if (TargetPath.Length != 0)
                    {
                        ExecutePath = TargetPath + @"\installNewVersion";
                    }
                }
                if (ExecutePath.Length != 0)
                {
                    strExecFullName = ExecutePath + "\\" + CmdText;
                }
                else
                {
                    strExecFullName = clsGlobal.appPath + "\\" + CmdText;
                }

                strSourceFullName = SourcePath;
                if (strSourceFullName.Length > 0)
                {
                    strSourceFullName = SourcePath + "\\" + CmdText;
                }
                else
                {
                    strSourceFullName = CmdText;
                }
                strSourceFtpFullName = "ftp://" + SourceIP + "/" + strSourceFullName;               
            }


            
            return actionFound;
        }


        /// <summary>
        /// Returns true only when a queue file was found and parsed. An empty queue gives false
        /// with nothing logged. A missing queue folder is created; false is returned only if it
        /// still does not exist afterwards.
        /// </summary>
        private bool getAction()
        {
            bool res = false;
            try
            {
                if (!Directory.Exists(clsGlobal.queuePath))
                {
                    clsGlobal.logErr("ERROR queue path not found", clsGlobal.queuePath);
                    Directory.CreateDirectory(clsGlobal.queuePath);
                    clsGlobal.logErr("creating queue path", clsGlobal.queuePath);                   
                    if (!Directory.Exists(clsGlobal.queuePath))
                    {
                        return false;
                    }
                }

                DirectoryInfo TheFolder = new DirectoryInfo(clsGlobal.queuePath);
                if (TheFolder.GetFiles("serviceUI*.toDo").Any())
                {                
                    // Ordering by LastAccessTime makes the file with the earliest access time run
                    // first, so several queued files are handled one per call in that order.
                    string nextFileName = TheFolder.GetFiles("serviceUI*.toDo")
                        .OrderBy(f => f.LastAccessTime)
                          .First().Name;

                    if (nextFileName.Length > 0)
                    {
                        FileOfActionToExecute = nextFileName;
                        FullFileOfActionToExecute = clsGlobal.queuePath + "\\" + nextFileName;

                        DataSet ds = new DataSet();
                        // A file that is not a readable DataSet XML throws here and lands in the
                        // catch below, with FullFileOfActionToExecute already set so it can be
                        // moved as failed.
                        ds.ReadXml(FullFileOfActionToExecute);
                        acDataSet = ds;
                        res = true; //table found
                    }
                    else
                    {
                        res = false; //table not found
                    }
                }
            }
            catch (Exception ex)
            {
                clsGlobal.logErr("ERROR getAction", ex.Message);
                // A file that cannot be read goes to filesDone as failed, so the files behind it run.
                if (FullFileOfActionToExecute.Length > 0) renameTheFileToExecute(false);
                res = false;
            }

            return res;
        }






        /// <summary>
        /// Only the install action gets a target path, appPath. Every other listed type, and any
        /// unlisted value, gets an empty string, which init treats like a missing path.
        /// </summary>
        private string getTargetPath(int actionID)
        {
            string tp = String.Empty;
            switch (ActionID)
            {
                case (int)clsGlobal.actionType.install:
                    tp = clsGlobal.appPath; 
                    break;

                case (int)clsGlobal.actionType.sql:
                    break;

                case (int)clsGlobal.actionType.deploy:
                    break;

                case (int)clsGlobal.actionType.logConglomerator:
                    break;

                case (int)clsGlobal.actionType.command:
                    break;
            }
            return tp;
        }


        /// <summary>
        /// Returns true unless clsApi.LockPc throws; the exception is logged and turned into false.
        /// </summary>
        private bool lockPc() 
        {
            bool res = false;
            try
            {
                clsGlobal.logErr("Lock PC", "");
                clsApi.LockPc();
                res = true;
            }
            catch (Exception ex)
            {
                clsGlobal.logErr("ERROR lockPc", ex.Message);
                res = false;
            }
            return res;
        }


        /// <summary>
        /// ActionID is compared against the cmdType values. runExe first stops a running copy of
        /// the program and then starts it; installMng starts it without stopping anything.
        /// downloadFile, doshell, stopSQLServer and any unknown value return false, so their queue
        /// files are moved with a Failed result.
        /// </summary>
        private bool executeByActionID()
        {
            bool res = false;
            string appToExecute = string.Empty;

            if (FileNotInDir)
            {
                appToExecute = CmdText; 
            }
            else
            {
                appToExecute = strExecFullName;
            }

            switch (ActionID)
            {
                case (int)clsGlobal.cmdType.runExe:
                    {
                        clsGlobal.logErr("Execute Action info", "Cmd=" + appToExecute + " " + CmdArguments);
                        if (!checkBeforeExecuteIsOk())
                        {
                            return false;
                        }

                        res = shutDownRunningApp();
                        if (res)
                        {
                            res = startProcess();
                        }
                        return res;                        
                    }
                case (int)clsGlobal.cmdType.installMng:
                    {
                        clsGlobal.logErr("Execute Action info", "Cmd=" + appToExecute + " " + CmdArguments);
                        if (!checkBeforeExecuteIsOk())
                        {
                            return false;
                        }

                        res = startProcess();
                        return res;
                    }
                case (int)clsGlobal.cmdType.downloadFile:
                    {
                        return res;
                    }
                case (int)clsGlobal.cmdType.doshell:
                    {
                        return res;
                    }
                case (int)clsGlobal.cmdType.stopSQLServer:
                    {
                        return res;
                    }
                case (int)clsGlobal.cmdType.lockPc:
                    {
                        res = lockPc();
                        return res;
                    }
                default:
                    break;
            }
            return res;
        }


        /// <summary>
        /// The process name is CmdText up to ".exe", matched case-insensitively, for example
        /// "Tool.EXE" gives "Tool". Without ".exe", IndexOf returns -1 and Substring throws. That
        /// is caught and false is returned, so runExe does not start the program.
        /// </summary>
        private bool shutDownRunningApp()
        {
            bool res = false; 
            
            try
            {
                int idot = CmdText.ToUpper().IndexOf(".EXE");
                string exeName = CmdText.Substring(0, idot);
                res = waitExeToShutDown(exeName);
                if (!res)
                {
                    // The wait timed out, so any process with this name is killed. res is set to
                    // true afterwards whatever the kill did, so the new program is started in
                    // either case.
                    clsGlobal.IsProcessExistThenKill(exeName);
                }
                res = true;
                clsGlobal.logErr("Shut down previous process before new install", exeName);
            }
            catch (Exception ex)
            {
                clsGlobal.logErr("ERROR Shut down previous process", ex.Message);
            }
            return res;
        }


        /// <summary>
        /// Polls every 500 ms while a process with this name exists. It returns true as soon as
        /// none is found, including on the first check, and false once DateDiff from the start
        /// exceeds 180. It also returns false if anything throws.
        /// </summary>
        private bool waitExeToShutDown(string exeName)
        {
            bool res = false;
            int limitToWaitInSeconds = 60 * 3;  //3 minutes
            try
            {
                DateTime StartTS = DateTime.Now;
           
                while (clsGlobal.IsProcessExist(exeName))                 
                {
                    System.Threading.Thread.Sleep(500);
                    if (clsGlobal.DateDiff(StartTS, DateTime.Now) > limitToWaitInSeconds)                       
                    {
                        return false; 
                    }                   
                } 
                res = true; 
            }
            catch (Exception ex)
            {
                clsGlobal.logErr("ERROR waitExeToShutDown", ex.Message);
            }
            return res;
        }
    }



}
