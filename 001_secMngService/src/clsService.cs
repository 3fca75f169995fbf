/*
 * Windows service whose timer drives all of its work. The constructor loads the settings, records
 * the install path and version through clsRegistry, and starts the timer. Each tick writes an
 * alive line at most every ten minutes and runs the one-time update step. Then, unless
 * stopExecuting is set, it handles a queued command file and a pending clsAction and sets the next
 * interval. The timer is switched off while a tick does this work and switched back on afterwards.
 * After an error it retries in one minute.
 */
using System;
using System.ComponentModel;
using System.Data;
using System.ServiceProcess;
using System.Text.RegularExpressions;
using System.Timers;
using System.Reflection;
using System.Diagnostics;
using System.IO;
using System.Linq;

namespace secMngService
{
    public class clsService : System.ServiceProcess.ServiceBase
    {
        private System.ComponentModel.IContainer components;
        private clsLog log = new clsLog();
        private System.Timers.Timer serviceTimer;
        /// <summary>
        /// The same 600 seconds set both the spacing of the alive lines and how long a queue file
        /// must stay unchanged.
        /// </summary>
        private int tenMinInSec = 10 * 60;
        DateTime aliveBeginDate = DateTime.Now;

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Component Designer generated code
        /// <summary> 
        /// Required method for Designer support - do not modify 
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            // secService
            this.ServiceName = "secMngService";
            this.CanPauseAndContinue = true;
            this.CanShutdown = true;
        }
        #endregion

        /// <summary>
        /// Exceptions are only logged. A failure before Start leaves the service running with no
        /// timer.
        /// </summary>
        public clsService()
        {
            InitializeComponent();
            try
            {
                loadParams();
                clsRegistry oRegistry = new clsRegistry();
                oRegistry.key = "path";
                oRegistry.value = clsGlobal.appPath;
                oRegistry.write();

                oRegistry.key = "version";
                oRegistry.value = Assembly.GetExecutingAssembly().GetName().Version.ToString();
                oRegistry.write();

                serviceTimer = new System.Timers.Timer();
                serviceTimer.Elapsed += new ElapsedEventHandler(this.TimerEvent);
                serviceTimer.Interval = Convert.ToDouble(clsGlobal.adminQueueInterval);
                serviceTimer.Start();
            }
            catch (Exception ex)
            {
                clsGlobal.logErr("ERROR clsService init", ex.Message);
            }
        }
        private void loadParams()
        {
            try
            {
                clsGlobal.reloadParams();
                log.write("Start in:" + clsGlobal.appPath + "  targetAppName:" + clsGlobal.targetAppName);
                // Masks password and pwd values before they are logged, so "Pwd=abc;" is written
                // as "Pwd=*****;".
                log.write("ConnectionString:" + Regex.Replace(clsGlobal.connectString, @"(?i)(password|pwd)\s*=[^;]*", "$1=*****"));
                log.write("PcID:" + clsGlobal.pcID);
                log.write("DBType:" + ((clsGlobal.DBType)clsGlobal.dbTypeID).ToString());
                string strLog = "secMngServiceLog ver:" + Assembly.GetExecutingAssembly().GetName().Version.ToString();
                log.write(strLog);
            }
            catch (Exception ex)
            {
                clsGlobal.logErr("ERROR loadParams", ex.Message);
            }
        }
        public void TimerEvent(object source, ElapsedEventArgs e)
        {
            try
            {
                if (clsGlobal.DateDiff(aliveBeginDate, DateTime.Now) > tenMinInSec)
                {
                    if (clsGlobal.stopExecuting)
                    {
                        clsGlobal.logErr("Alive", "Stop execute=" + clsGlobal.stopExecuting.ToString());
                    }
                    else
                    {
                        clsGlobal.logErr("Alive", "");
                    }
                    aliveBeginDate = DateTime.Now;
                }

                // Runs before the stopExecuting check, so the update step happens even while
                // execution is stopped.
                runOnce();

                if (clsGlobal.stopExecuting) return;

                // No new tick is started while this one is handling the queue and the action.
                serviceTimer.Enabled = false;
                checkQueueActions();
                clsAction oAction = new clsAction();
                bool resActive = oAction.init();
                if (resActive)
                {
                    if (oAction.actionID > 0)
                    {
                        clsGlobal.logErr("-Execute Action Begin name=" + oAction.getActionName, "ID=" + oAction.id.ToString() + "  RetryCount=" + oAction.retryCount, 0);
                      
                        oAction.execute();
                        clsGlobal.logErr("-Execute Action End name=" + oAction.getActionName, "ID=" + oAction.id.ToString() + "  RetryCount=" + oAction.retryCount, 0);
                        // After an action has run, the next tick comes in one minute. When init
                        // reports true but finds no action, the configured interval applies. When
                        // init reports false, the interval is left as it was.
                        serviceTimer.Interval = 1 * 60 * 1000;
                    }
                    else
                    {
                        serviceTimer.Interval = Convert.ToDouble(clsGlobal.adminQueueInterval);
                    }
                }
                serviceTimer.Enabled = true;
            }
            catch (Exception ex)
            {
                // Any failure makes sure the timer runs again, one minute later.
                serviceTimer.Interval = 1 * 60 * 1000;
                serviceTimer.Enabled = true;
                clsGlobal.logErr("ERROR TimerEvent", ex.Message);
                clsGlobal.logErr("StackTrace", ex.StackTrace);
            }
        }
        /// <summary>
        /// Returns true when a queue file was found, even when it is still too new to run.
        /// </summary>
        private bool checkQueueActions()
        {
            //service*.toDo
            bool res = false;
            try
            {
                if (!Directory.Exists(clsGlobal.queuePathService))
                {
                    clsGlobal.logErr("ERROR service queue path not found", clsGlobal.queuePathService);
                    Directory.CreateDirectory(clsGlobal.queuePathService);
                    clsGlobal.logErr("creating service queue path", clsGlobal.queuePathService);
                    if (!Directory.Exists(clsGlobal.queuePathService))
                    {
                        return false;
                    }
                }
                DirectoryInfo di = new DirectoryInfo(clsGlobal.queuePathService);
                if (di.GetFiles("service*.toDo").Any())
                {
                    // The file that was accessed least recently is handled first, one file per
                    // tick.
                    var fileToExec = di.GetFiles("service*.toDo")
                    .OrderBy(f => f.LastAccessTime)
                    .First();
                    string oName = fileToExec.Name;
                    if (oName.Length > 0)
                    {
                        string fileFullName = clsGlobal.queuePathService + @"\" + oName;
                        string oCommand = string.Empty;
                        // The command is the first non-empty line. When every line is empty,
                        // oCommand ends up null.
                        using (StreamReader sr = File.OpenText(fileFullName))
                        {
                            while ((oCommand = sr.ReadLine()) != null)
                            {
                                if (oCommand.Length > 0) break;
                            }
                        }
                        DateTime lastModifiTime = System.IO.File.GetLastWriteTime(fileFullName);
                        // The file must be unchanged for 600 seconds (ten minutes) before it is
                        // run. A file without a command fails like an unknown command.
                        if (clsGlobal.DateDiff(lastModifiTime, DateTime.Now) > tenMinInSec)
                        {
                            //commands:
                            //deleteAutoLogon
                            bool resExec = performActionFromQueue(oCommand);
                            // Handled files leave the queue folder, so none runs twice. A file
                            // that is too new stays and is checked again on a later tick.
                            clsGlobal.renameTheFileToExecute(resExec, oName, fileFullName);
                        }
                        res = true;
                    }
                    else
                    {
                        res = false;
                    }
                }
            }
            catch (Exception ex)
            {
                clsGlobal.logErr("ERROR checkQueueActions", ex.Message);
                res = false;
            }
            return res;
        }
        /// <summary>
        /// The match is exact and case-sensitive. Any other text, or null, returns false, so the
        /// file is marked Failed.
        /// </summary>
        private bool performActionFromQueue(string oCommand)
        {
            bool res = false;
            try
            {
                switch (oCommand)
                {
                    case "deleteAutoLogon":
                        res = clsGlobal.deleteAutoLogon();
                        break;
                    default:
                        break;
                }
                return res;
            }
            catch (Exception ex)
            {
                clsGlobal.logErr("ERROR performActionFromQueue", ex.Message);
                return false;
            }
        }
        private void runOnce()
        {
            if (clsGlobal.runOnce)
            {
                return;//run only once
            }
            // The flag is set before the work, so a kill or copy that throws is not tried again on
            // later ticks.
            clsGlobal.runOnce = true;
            // Ends running ixteNia processes first, because Windows does not let a running
            // executable be overwritten.
            clsGlobal.IsProcessExistThenKill("ixteNia", false);
            //app update
            if (File.Exists(clsGlobal.appPath + @"\newSecMngService\ixteNia.exe"))
            {
                // Replaces the copy in the app folder with the newer one when it is there. The
                // process is not started again here.
                File.Copy(clsGlobal.appPath + @"\newSecMngService\ixteNia.exe", clsGlobal.appPath + @"\ixteNia.exe", true);
            }
        }

        protected override void OnStart(string[] args)
        {
            log.write("Start");
            // Reads the settings again. The constructor has already loaded them once and started
            // the timer.
            loadParams();

        }
        protected override void OnStop()
        {
            log.write("Stop");
        }
        protected override void OnPause()
        {
            log.write("Pause");
        }
        protected override void OnContinue()
        {
            log.write("Continue");
        }
        protected override void OnShutdown()
        {
            log.write("Shutdown");
        }
        protected override void OnCustomCommand(int command)
        {
            log.write("CustomCommand: " + command);
        }
    }
}
