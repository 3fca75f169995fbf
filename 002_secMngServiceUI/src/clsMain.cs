/*
 * Runs the program's periodic loop. init removes older copies of this program, loads settings and
 * starts a timer. Each tick logs a heartbeat at most every ten minutes, reloads settings, runs the
 * secMngService watchdog, and then asks clsAction for a queued action to execute. The timer is
 * disabled during a tick, so slow work and sleeps do not overlap with the next tick. It is
 * re-enabled with 30 s after an action or error, and otherwise with the configured interval. The
 * watchdog updates secMngService from newSecMngService when that copy is newer, reinstalls it when
 * it is missing, and starts it.
 */
using System;
using System.Linq;
using System.IO;
using System.Diagnostics;
using System.Timers;
using System.Reflection;

namespace secMngServiceUI
{
    class clsMain
    {
        private System.Timers.Timer queueTimer;
        private int tenMinInSec = 600;
        /// <summary>
        /// Start of the heartbeat window, separate from clsGlobal.runOnceBeginDate, which governs
        /// the watchdog.
        /// </summary>
        private DateTime aliveBeginDate = DateTime.Now;

        /// <summary>
        /// reloadParams must run before the timer is created, because the interval is parsed from
        /// adminQueueInterval, for example "90000" as 90 s.
        /// </summary>
        public void init()
        {
            clsGlobal.IsProcessExistThenKill("secMngServiceUI");
            clsGlobal.reloadParams();

            clsGlobal.logErr("Start ", "secMngServiceUI");
            clsGlobal.logErr("QueuePath ", clsGlobal.queuePath);

            String ver = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString();
            clsGlobal.logErr("secMngSrviceUI ver", ver);

            queueTimer = new System.Timers.Timer();
            queueTimer.Elapsed += new ElapsedEventHandler(queueEvent);
            queueTimer.Interval = Convert.ToDouble(clsGlobal.adminQueueInterval);
            queueTimer.Start();
        }

        public void queueEvent(Object source, ElapsedEventArgs e)
        {
            try
            {
                // A heartbeat line is written once more than 600 s have passed since the last one.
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

                clsGlobal.reloadParams();
                
                // The timer would otherwise keep raising Elapsed on pool threads while this tick
                // is still working.
                queueTimer.Enabled = false;
                
                runEvery();

                // With execution stopped, the timer resumes with whatever interval it already had.
                if (clsGlobal.stopExecuting == true)
                {
                    queueTimer.Enabled = true;
                    return;
                }


                clsAction oAction = new clsAction();
                oAction.init();
                if (oAction.actionFound)
                {
                    clsGlobal.logErr("Execute Action from file Begin", "file=" + oAction.FullFileOfActionToExecute);
                    oAction.execute();
                    clsGlobal.logErr("Execute Action from file End", "file=" + oAction.FullFileOfActionToExecute);
                    // After an action, the next tick comes in 30 s so further queued actions are
                    // picked up soon.
                    queueTimer.Interval = Convert.ToDouble(30000);
                }
                else
                {
                    queueTimer.Interval = Convert.ToDouble(clsGlobal.adminQueueInterval);
                }

                queueTimer.Enabled = true;
            }
            catch (Exception ex2)
            {
                // After an error, the next tick is retried in 30 s.
                queueTimer.Interval = Convert.ToDouble(30000);
                queueTimer.Enabled = true;
                clsGlobal.logErr("ERROR queueEvent", ex2.Message);
            }
        }

        /// <summary>
        /// Runs at most once per window of more than 600 s.
        /// </summary>
        private void runEvery()
        {
            //RUN ONLY ONCE EVERY 10 MINUTE
            if (clsGlobal.DateDiff(clsGlobal.runOnceBeginDate, DateTime.Now) <= tenMinInSec)
            {
                return;
            }

            clsGlobal.runOnceBeginDate = DateTime.Now;

            try
            {
                int serviceStatus = clsGlobal.isServiceRunning("secMngService");
                if (serviceStatus == 1)
                {
                    // A Running status counts only if a secMngService process is also found.
                    // Otherwise the service is handled as stopped.
                    if (!clsGlobal.IsProcessExist("secMngService"))
                    {
                        serviceStatus = 0;
                    }
                    
                    if (serviceStatus == 1)
                    {
                        return;
                    }
                }
                //RUN ONLY EVERY 10 MINUTE*2 = 20 MINUTE
                clsGlobal.runEveryCount = clsGlobal.runEveryCount + 1;
                // The first failing pass only counts and returns. The second acts and resets the
                // count, so action comes roughly every twenty minutes while the service stays
                // down.
                if (clsGlobal.runEveryCount == 2)
                {
                    clsGlobal.runEveryCount = 0;
                }
                else
                {
                    return;
                }

                if (serviceStatus == 0) //PAUSED OR TERMINATED
                {
                    String currentAppPath = clsGlobal.appPath + @"\secMngService.exe";
                    String newAppPath = clsGlobal.appPath + @"\newSecMngService\secMngService.exe";

                    // The order is uninstall, copy the staged exe over the current one, then
                    // reinstall. The sleeps give the unwaited InstallUtil runs time to finish
                    // before the next step.
                    if (this.isNewerVersion(currentAppPath,newAppPath))
                    {
                         //uninstall service
                        clsGlobal.serviceUnInstall("secMngService");

                        //wait 3 sec
                        System.Threading.Thread.Sleep(3000);

                        //copy file from /newApp
                        {
                            System.IO.File.Copy(newAppPath, currentAppPath, true);
                        }

                        //wait 3 sec
                        System.Threading.Thread.Sleep(3000);

                        //reinstall
                        clsGlobal.serviceInstall("secMngService");

                        //wait 2 sec
                        System.Threading.Thread.Sleep(2000);
                    }


                    //start again
                    clsGlobal.logErr("Try to start service", "secMngService");
                    clsGlobal.serviceStart("secMngService");
                }

                if (serviceStatus == -1) //NOT INSTALLED!
                {
                    //install and start
                    clsGlobal.logErr("Try to install service", "secMngService");

                    String currentAppPath = clsGlobal.appPath + @"\secMngService.exe";
                    String newAppPath = clsGlobal.appPath + @"\newSecMngService\secMngService.exe";

                    // When the current exe is missing, the staged one is copied in to be installed.
                    if ((!System.IO.File.Exists(currentAppPath) && System.IO.File.Exists(newAppPath)) || this.isNewerVersion(currentAppPath, newAppPath))
                    {
                        //copy file from /newApp
                        {
                            System.IO.File.Copy(newAppPath, currentAppPath, true);
                        }
                    }

                    clsGlobal.serviceInstall("secMngService");

                    //wait 3 sec
                    System.Threading.Thread.Sleep(3000);
                    clsGlobal.serviceStart("secMngService");

                    //wait 2 sec
                    System.Threading.Thread.Sleep(2000);
                }

            }
            catch (Exception ex)
            {
                clsGlobal.logErr("ERROR runOnce start/install service", ex.Message);
            }
        }

        /// <summary>
        /// Returns true only when both files exist and the staged product version is strictly
        /// greater. Equal versions give false, so an identical staged copy is not reinstalled. A
        /// read error is logged and also gives false.
        /// </summary>
        private bool isNewerVersion(String oldfName, String newfName)
        {
            bool bRes = false;
            try
            {
                if (System.IO.File.Exists(oldfName))
                {
                    System.Diagnostics.FileVersionInfo oldVI = System.Diagnostics.FileVersionInfo.GetVersionInfo(oldfName);

                    if (System.IO.File.Exists(newfName))
                    {
                        System.Diagnostics.FileVersionInfo newVI = System.Diagnostics.FileVersionInfo.GetVersionInfo(newfName);

                        // Part by part, so that no part runs into the next (1.0.1.0 is newer than 1.0.0.10).
                        Version newFileVersion = new Version(newVI.ProductMajorPart, newVI.ProductMinorPart, newVI.ProductBuildPart, newVI.ProductPrivatePart);
                        Version oldFileVersion = new Version(oldVI.ProductMajorPart, oldVI.ProductMinorPart, oldVI.ProductBuildPart, oldVI.ProductPrivatePart);
                        if (newFileVersion > oldFileVersion)
                        {
                            bRes = true;
                        }
                    }
                }

            }
            catch (Exception ex)
            {
                clsGlobal.logErr("ERROR isNewerVersion", ex.Message);
                return false;
            }

            return bRes;
        }
    }
}
