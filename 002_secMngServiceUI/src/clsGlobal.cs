/*
 * Holds the process-wide state and helpers that the timer loop in clsMain shares. It derives its
 * paths from the executable's folder and keeps the polling interval and target app name that
 * reloadParams refreshes on each tick. The target name is read first, because the INI lookup
 * builds its file name from it. Logging appends to one text file per day and swallows its own
 * errors. Service helpers query, start, install and uninstall a service, using a process check and
 * mono-service instead when running on Unix. The remaining helpers convert database nulls and
 * compare times in seconds.
 */
using System;
using System.IO;
using System.Configuration;
using System.Reflection;
using System.Windows.Forms;
using System.ServiceProcess;

namespace secMngServiceUI
{
    static class clsGlobal
    {
        public static bool runOnce = false;
        /// <summary>
        /// Start of the current watchdog window in clsMain.runEvery. It is set when the type
        /// initializes, so the first watchdog pass happens only after more than ten minutes.
        /// </summary>
        public static DateTime runOnceBeginDate = DateTime.Now;

        /// <summary>
        /// When true, queueEvent still runs the watchdog but skips queued actions.
        /// </summary>
        public static bool stopExecuting = false;
        public static String adminQueueInterval = String.Empty;
        public static String appPath = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location);
        public static String appName = System.Reflection.Assembly.GetExecutingAssembly().GetName().Name; 
        /// <summary>
        /// File name, without extension, of a *.nam file in the app folder. It also names the INI
        /// file that getMainAppIniStr reads.
        /// </summary>
        public static String targetAppName = string.Empty;
        public static String queuePath = appPath + @"\serviceUIQueueIn";
        public static String queuePathDone = queuePath + @"\filesDone";
        /// <summary>
        /// Counts watchdog passes that found the service not running, so that only every second
        /// such pass acts.
        /// </summary>
        public static int runEveryCount = 0;

        /// <summary>
        /// Writes "time  main -- secondary" to Log\secMngServiceUILog_Y_M_D.txt, creating the
        /// folder if needed. Month and day are not zero-padded, so month 3 gives "_3". Every
        /// exception is swallowed, so a failed log write never reaches the caller.
        /// </summary>
        public static void logErr(String strMain, String strSecondary)
        {
            try
            {
                String logPath = String.Empty;
                logPath = appPath + @"\Log";

                if (!Directory.Exists(logPath))
                {
                    Directory.CreateDirectory(logPath);
                }
                logPath = logPath + @"\secMngServiceUILog_" +  DateTime.Now.Year.ToString() 
                    + "_" + DateTime.Now.Month.ToString()
                    + "_" + DateTime.Now.Day.ToString() + ".txt";

                // An existing file only gets the entry appended. A new file first gets a timestamp
                // line and the assembly version as a header.
                if (File.Exists(logPath))
                {
                    using (StreamWriter w = new StreamWriter(logPath, true))
                    {
                        String formattedLine = String.Empty;
                        formattedLine = DateTime.Now.ToString() + "  " + strMain + " -- " + strSecondary;
                        w.WriteLine(formattedLine);
                    }
                }
                else
                {
                    using (StreamWriter w = new StreamWriter(logPath))
                    {
                        String formattedLine = String.Empty;

                        formattedLine = DateTime.Now.ToString();
                        w.WriteLine(formattedLine);

                        formattedLine = "secMngServiceUI ver:" + System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString();
                        w.WriteLine(formattedLine);

                        formattedLine = DateTime.Now.ToString() + "  " + strMain + " -- " + strSecondary;
                        w.WriteLine(formattedLine);
                    }
                }
            }

            catch
            {
            }
        }
        /// <summary>
        /// Refreshes targetAppName and adminQueueInterval. The interval is taken from the
        /// TimerIntervalUI app setting first, used as-is. Failing that, the INI value in seconds is
        /// converted to milliseconds. Failing that, 90000 ms is used.
        /// </summary>
        public static void reloadParams()
        {
            try
            {
                
                // With several *.nam files, the last one enumerated wins. With none, the previous
                // targetAppName stays.
                string[] names = Directory.GetFiles(appPath, "*.nam");
                foreach (var name in names)
                {
                    //app name
                    targetAppName = Path.GetFileName(name);
                    // Replace removes ".nam" wherever it appears in the file name, not only at the
                    // end.
                    targetAppName = targetAppName.Replace(".nam", "");
                }

                //1. App.config
                adminQueueInterval = ConfigurationManager.AppSettings["TimerIntervalUI"];

                //2. INI file 
                {
                    if (adminQueueInterval == null || adminQueueInterval.Trim().Length == 0)
                    {
                        // This must come after the *.nam scan, because getMainAppIniStr builds the
                        // INI path from targetAppName.
                        string tmp = getMainAppIniStr("mngServiceUITimerIntervalSeconds");
                        if (tmp.Trim().Length > 0)
                        {
                            int seconds = 0;
                            if (isNumeric(tmp, out seconds))
                            {
                                // Values are clamped to a 60 s minimum. For example, "45" becomes
                                // 60 and then "60000", while "120" gives "120000".
                                if (seconds < 60)
                                    seconds = 60;
                                adminQueueInterval = (seconds * 1000).ToString();
                            }
                            else
                            {
                                // Unparsable, zero or negative values fall back to 90 s.
                                adminQueueInterval = "90000";
                            }

                        }
                        else
                        {
                            adminQueueInterval = "90000";
                        }
                    }
                }
             
            }
            catch (Exception ex)
            {
                // An exception keeps any interval already set and only fills in the default when
                // it is empty, so init always has a value to parse.
                if (adminQueueInterval == null || adminQueueInterval.Length == 0)
                {
                    adminQueueInterval = "90000";
                }
                clsGlobal.logErr("ERROR reloadParams", ex.Message);
            }
        }
        /// <summary>
        /// Accepts only positive integers. "0", "-5" and text that int.TryParse rejects all return
        /// false with 0.
        /// </summary>
        private static Boolean isNumeric(String oStrNum, out int oResNum)
        {
            int res = 0;

            int.TryParse(oStrNum, out res);

            if (res > 0)
            {
                oResNum = res;
                return true;
            }
            else
            {
                oResNum = 0;
                return false;
            }
        }
        /// <summary>
        /// Finds the first line of &lt;targetAppName&gt;.ini that contains the key, compared
        /// case-insensitively, and returns the text after its first '='. It returns empty when the
        /// file is missing (after logging) or the key is absent.
        /// </summary>
        private static String getMainAppIniStr(String str)
        {
            string ini = appPath + @"\" + targetAppName + ".ini";
            if (!File.Exists(ini))
            {
                clsGlobal.logErr("ERROR ini file not found", ini);
                return string.Empty;
            }
            using (StreamReader r = File.OpenText(ini))
            {
                String tmpstr = String.Empty;
                String lineStr;
                while ((lineStr = r.ReadLine()) != null)
                {
                    if (lineStr.Length > 0 && lineStr.ToUpper().IndexOf(str.ToUpper()) > -1)
                    {
                        // Replace is case-sensitive, so the key is removed only when its case
                        // matches, but the value is still taken after the first '='. For example,
                        // "key=120" gives "120". A line with no '=' makes IndexOf return -1, and
                        // the whole remainder is returned. Surrounding spaces stay, which
                        // int.TryParse tolerates.
                        tmpstr = lineStr.Replace(str, "");
                        int at = tmpstr.IndexOf("=");
                        tmpstr = tmpstr.Substring(at + 1);
                        break;
                    }

                }
                return tmpstr;
            }
        }
        
        /// <summary>
        /// oTi, oTs, oTd and oTb map DBNull to 0, an empty string, DateTime.MinValue or the
        /// caller's default, and convert anything else with Convert. sTn goes the other way,
        /// turning "" into DBNull.
        /// </summary>
        public static int oTi(Object o)
        {
            if (o == DBNull.Value)
            {
                return 0;
            }
            return Convert.ToInt32(o);
        }
        public static String oTs(Object o)
        {
            if (o == DBNull.Value)
            {
                return String.Empty;
            }
            return Convert.ToString(o);
        }
        public static Object sTn(String s)
        {
            if (s == "")
            {
                return DBNull.Value;
            }
            return s;
        }
        public static DateTime oTd(Object o)
        {
            if (o == DBNull.Value)
            {
                return System.DateTime.MinValue;
            }
            return Convert.ToDateTime(o);
        }
        public static Boolean oTb(Object o, Boolean def)
        {
            if (o == DBNull.Value)
            {
                return def;
            }
            return Convert.ToBoolean(o);
        }
        /// <summary>
        /// Kills every process running exeName except the current one, so a newly started instance
        /// removes older copies. Each kill waits for the process to exit, then pauses another 2 s
        /// before the scan continues.
        /// </summary>
        public static void IsProcessExistThenKill(String exeName)
        {
            int currentProcessId = System.Diagnostics.Process.GetCurrentProcess().Id;
            System.Diagnostics.Process[] pName = System.Diagnostics.Process.GetProcesses();
            foreach (System.Diagnostics.Process p in pName)
            {
                if (isProcessOf(p, exeName))
                {
                    if (p.Id != currentProcessId)
                    {
                        clsGlobal.logErr("Kill", p.ProcessName);
                        p.Kill();
                        p.WaitForExit();
                        System.Threading.Thread.Sleep(2000);
                    }
                }
            }

        }

        /// <summary>
        /// True when p runs exeName, with or without ".exe". Mono names every program it runs
        /// mono-sgen: there the exe is found in /proc/&lt;pid&gt;/cmdline. A process that has ended
        /// since the list was taken gives false.
        /// </summary>
        public static Boolean isProcessOf(System.Diagnostics.Process p, String exeName)
        {
            try
            {
                // Windows process names carry no extension, so the first comparison is the usual
                // match. /proc is read only for processes whose names start with "mono", and any
                // failure there lands in the catch.
                return p.ProcessName.ToUpper().Equals(exeName.ToUpper()) || p.ProcessName.ToUpper().Equals((exeName + ".exe").ToUpper())
                    || (p.ProcessName.StartsWith("mono") && Array.Exists(File.ReadAllText("/proc/" + p.Id + "/cmdline").Split('\0'), a => Path.GetFileName(a).ToUpper() == (exeName + ".exe").ToUpper()));
            }
            catch (Exception)
            {
                return false;
            }
        }

        public static String getMyName()
        {
            return Environment.MachineName;
        }

        /// <summary>
        /// Absolute difference in seconds, rounded to the nearest integer, so argument order does
        /// not matter. For example, 601.4 s gives 601, which exceeds the 600 s threshold in
        /// clsMain.
        /// </summary>
        public static int DateDiff(DateTime fromDate, DateTime toDate)
        {
            return Math.Abs(Convert.ToInt32(toDate.Subtract(fromDate).TotalSeconds));
           
        }
       
        public enum Action
        {
            InstallNewVersion = 1,
            Start = 2,
            ShutDown = 3,
            AppRestart = 4,
            PcRestart = 5,
            PcLock = 6,
        }
        public enum Type
        {
            Ftp = 1,
            SharedFolder = 2,
        }

        /// <summary>
        /// Members without explicit values count on from 1, so sql is 2 and logConglomerator is 4.
        /// Likewise in cmdType, lockPc is 6.
        /// </summary>
        public enum actionType
        {
            install = 1,
            sql,
            deploy,
            logConglomerator,
            command,
        }
        public enum cmdType
        {
            runExe = 1,
            installMng,
            downloadFile,
            doshell,
            stopSQLServer,
            lockPc,
        }

        public enum Status
        {
            Idle = 1,
            ToDo = 2,
            Active = 3,
            Done = 4,
            Failed = 5
        }

        /// <summary>
        /// Returns 1 for Running and 0 for every other state. It returns -1 when the status cannot
        /// be read, for example when no service of that name is installed, and runEvery treats -1
        /// as not installed.
        /// </summary>
        public static int isServiceRunning(String oService)
        {
            try
            {
                // Mono's ServiceController reads no status: there the service runs in mono-service.
                if (Environment.OSVersion.Platform == PlatformID.Unix)
                {
                    // On Unix this yields only 1 or 0, so runEvery's install branch is not taken
                    // there.
                    return IsProcessExist(oService) ? 1 : 0;
                }
                using (ServiceController myservice = new ServiceController(oService))
                switch (myservice.Status)
                {
                    case ServiceControllerStatus.Running:
                        return 1;
                    case ServiceControllerStatus.Stopped:
                        return 0;
                    case ServiceControllerStatus.Paused:
                        return 0;
                    case ServiceControllerStatus.StopPending:
                        return 0;
                    case ServiceControllerStatus.StartPending:
                        return 0;
                    default:
                        return 0;
                }
            }
            catch (Exception)
            {
                return -1;
            }
        }

        /// <summary>
        /// Returns true once the start request is issued, not once the service is running.
        /// Failures, such as starting an already running service, are logged and give false.
        /// </summary>
        public static Boolean serviceStart(String oService)
        {
            Boolean bRes = false;
            try
            {
                if (Environment.OSVersion.Platform == PlatformID.Unix)
                {
                    // The service's host on Mono, with the lock file that start.sh uses; mono-service
                    // refuses to start while the file that a stopped service left is there.
                    String lockFile = Path.GetTempPath() + oService + ".lock";
                    // File.Delete does not throw when the file is absent, so a clean start passes
                    // this line.
                    File.Delete(lockFile);
                    // -l names the lock file and -d sets the working directory to the app folder.
                    System.Diagnostics.Process.Start("mono-service", "-l:" + lockFile + " -d:" + appPath + " " + oService + ".exe");
                }
                else
                {
                    ServiceController myservice = new ServiceController(oService);
                    myservice.Start();
                }
                
               
                bRes = true;
            }
            catch (Exception ex)
            {
                clsGlobal.logErr("ERROR serviceStart", ex.Message);
            }
            return bRes;
           
        }

        /// <summary>
        /// Returns at the first process matching isProcessOf. It is used as the Unix status check
        /// and as a cross-check of a Running status.
        /// </summary>
        public static Boolean IsProcessExist(String exeName)
        {
            System.Diagnostics.Process[] pName = System.Diagnostics.Process.GetProcesses();
            foreach (System.Diagnostics.Process p in pName)
            {
                if (isProcessOf(p, exeName))
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Starts InstallUtil.exe from the app folder on &lt;name&gt;.exe without waiting for it to
        /// finish. That is why callers sleep after calling it. Errors starting the tool are only
        /// logged.
        /// </summary>
        public static void serviceInstall(String oService)
        {
            try
            {
                System.Diagnostics.ProcessStartInfo info = new System.Diagnostics.ProcessStartInfo()
                {
                    FileName = appPath + @"\InstallUtil.exe",
                    Arguments = oService + @".exe",
                    UseShellExecute = true,
                    WindowStyle = System.Diagnostics.ProcessWindowStyle.Normal,
                    WorkingDirectory = appPath
                };
                System.Diagnostics.Process.Start(info);
            }
             catch (Exception ex)
            {
                clsGlobal.logErr("ERROR serviceInstall", ex.Message);
            }
        }

        /// <summary>
        /// Same as serviceInstall, but with the /u switch, which makes InstallUtil uninstall.
        /// </summary>
        public static void serviceUnInstall(String oService)
        {
            try
            {
                System.Diagnostics.ProcessStartInfo info = new System.Diagnostics.ProcessStartInfo()
                {
                    FileName = appPath + @"\InstallUtil.exe",
                    Arguments = @" /u " + oService + @".exe",
                    UseShellExecute = true,
                    WindowStyle = System.Diagnostics.ProcessWindowStyle.Normal,
                    WorkingDirectory = appPath
                };
                System.Diagnostics.Process.Start(info);
            }
            catch (Exception ex)
            {
                clsGlobal.logErr("ERROR serviceUnInstall", ex.Message);
            }


        }
    }
}
