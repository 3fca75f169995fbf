/*
 * Process-wide state and helpers for the service: settings loaded by reloadParams, the daily text
 * log, converters for DataRow values, process and queue-file utilities, and the auto logon reset.
 * reloadParams must run before anything that reads the database. It fills targetAppName,
 * connectString, the timer interval, pcID and dbTypeID from the target application's .nam and .ini
 * files, the app settings and the PC table. Every field is static and shared by all callers, and
 * logErrProc stamps each line with currentActionID, so a line shows whichever action ID was set
 * last.
 */
using System;
using System.IO;
using System.Data.OleDb;
using Microsoft.Win32;
using System.Reflection;
using System.Collections.Generic;
using System.Diagnostics;
using System.Data.SqlClient;

namespace secMngService
{
    static class clsGlobal
    {
        /// <summary>
        /// loadParams casts dbTypeID to this enum for its log line, so the unset value 0 has no
        /// name and prints as "0".
        /// </summary>
        public enum DBType
        {
            Mdb = 1, SqlServer = 2
        }
        /// <summary>
        /// Values start at 1 and the later members count up from it, so AppStart is 2 and PcLock is
        /// 6. Status and RequestType follow the same rule, for example Failed is 5.
        /// </summary>
        public enum Action
        {
            InstallNewVersion = 1, AppStart, ShutDown, AppRestart, PcRestart, PcLock
        }
        public enum Status
        {
            Idle = 1, ToDo, Active, Done, Failed
        }
        public enum RequestType
        {
            ShutDown = 1, Restart
        }
        public enum FileLocationType
        {
            Ftp = 1, SharedFolder
        }

        /// <summary>
        /// Stays 0 unless the target .ini file has a DBType line.
        /// </summary>
        public static int dbTypeID = 0;
        public static bool stopExecuting = false;
        public static string connectString = string.Empty;
        public static string adminQueueInterval = string.Empty;
        public static int pcID = 0;
        public static string targetAppPath = string.Empty;
        public static string targetAppName = string.Empty;
        /// <summary>
        /// The directory of the running assembly. The log folder, the .nam lookup and both queue
        /// folders are all built from it.
        /// </summary>
        public static string appPath = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location);
        public static string appName = System.Reflection.Assembly.GetExecutingAssembly().GetName().Name;
        public static string queuePathUI = clsGlobal.appPath + @"\serviceUIQueueIn";
        public static string queuePathService = clsGlobal.appPath + @"\serviceQueueIn";
        /// <summary>
        /// Queue files that have been handled are moved here by renameTheFileToExecute.
        /// </summary>
        public static string queuePathServiceDone = queuePathService + @"\filesDone";
        public static int currentActionID = 0;
        /// <summary>
        /// Set by clsService.runOnce on the first timer tick, so the kill and copy step runs once
        /// for each process lifetime.
        /// </summary>
        public static bool runOnce = false;
        /// <summary>
        /// Writes strMain without the three-space prefix that the two-argument overload adds.
        /// </summary>
        public static void logErr(string strMain, string strSecondary, int indent)
        {
            logErrProc(strMain, strSecondary);
        }
        public static void logErr(string strMain, string strSecondary)
        {
            logErrProc("   " + strMain, strSecondary);
        }
        /// <summary>
        /// Creates the Log folder when it is missing and returns the file name for the current day.
        /// Month and day are not zero-padded, so values below 10 take a single digit.
        /// </summary>
        public static string getLogErrFileName()
        {
            string logPath = string.Empty;
            logPath = appPath + "\\Log";
            if (!Directory.Exists(logPath))
            {
                Directory.CreateDirectory(logPath);
            }
            logPath = logPath + "\\secMngServiceLog_" + DateTime.Now.Year.ToString() + "_" + DateTime.Now.Month.ToString() + "_" + DateTime.Now.Day.ToString() + ".txt";
            return logPath;
        }
        /// <summary>
        /// Appends one line to the day's log. The first write of a day also starts the file with a
        /// timestamp and a version header. All exceptions are swallowed, so logging never throws
        /// into its callers.
        /// </summary>
        private static void logErrProc(string strMain, string strSecondary)
        {
            try
            {
                string logPath = string.Empty;
                logPath = getLogErrFileName();
                if (File.Exists(logPath))
                {
                    using (StreamWriter sw = new StreamWriter(logPath, true))
                    {
                        string s = string.Empty;
                        s = DateTime.Now.ToString() + "  ActionID="+currentActionID.ToString()+" " + strMain + " -- " + strSecondary;
                        sw.WriteLine(s);
                    }
                }
                else
                {
                    using (StreamWriter sw = new StreamWriter(logPath))
                    {
                        string s = string.Empty;
                        DateTime sNow = DateTime.Now;
                        s = sNow.ToString();
                        sw.WriteLine(s);

                        s = "secMngServiceLog ver:" + Assembly.GetExecutingAssembly().GetName().Version.ToString();
                        sw.WriteLine(s);
                        s = DateTime.Now.ToString() + "  ActionID=" + currentActionID.ToString() + " " + strMain + " -- " + strSecondary;
                        sw.WriteLine(s);
                    }
                }
            }
            catch
            { }
        }
        /// <summary>
        /// Returns true only when every step gets through. If a step throws, the values set before
        /// it stay in place and the rest are skipped.
        /// </summary>
        public static bool reloadParams()
        {
            bool Res = false;
            try
            {
                clsRegistry oRegistry = new clsRegistry(1);
                targetAppPath = appPath; 
                // When there are several .nam files, the last one listed wins. When there are
                // none, targetAppName keeps its earlier value (empty on the first call) and
                // connectString is not read again.
                string[] fileList = Directory.GetFiles(targetAppPath, "*.nam");
                foreach (var oFile in fileList)
                {
                    targetAppName = Path.GetFileName(oFile);
                    targetAppName = targetAppName.Replace(".nam", "");
                }

                if (targetAppName.Length == 0)
                {
                    clsGlobal.logErr("ERROR reloadParams file .nam not found in Dir", targetAppPath);
                }
                else
                {
                    connectString = getMainAppIniStr("SQL_Connect");
                }

                // A trailing ";" makes sure removeToken and getToken find a terminator after the
                // last entry.
                if (connectString.Length > 0 && connectString.Substring(connectString.Length - 1, 1) != ";")
                {
                    connectString = connectString + ";";
                }
                if (connectString.Length > 0)
                {
                    // Drops an OLE DB Provider entry, which SqlConnection does not accept as a
                    // keyword.
                    connectString = removeToken(connectString, "PROVIDER");
                    string integrated = getToken(connectString, "Integrated Security".ToUpper());
                    //had to do it because of windows authentication problem in the service environment
                    if (integrated == string.Empty)
                    {
                        connectString = removeToken(connectString, "Integrated Security".ToUpper());
                    }
                    string serverSPN = getToken(connectString, "Server SPN".ToUpper());
                    if (serverSPN == string.Empty)
                    {
                        connectString = removeToken(connectString, "Server SPN".ToUpper());
                    }
                    // Pooling is switched off, so each clsDB call opens a new physical connection.
                    connectString = connectString + "pooling=false;";
                }
                // A TimerInterval app setting is used as it stands, in milliseconds. Only when it
                // is missing or blank does the .ini value in seconds apply.
                adminQueueInterval = System.Configuration.ConfigurationManager.AppSettings["TimerInterval"];
                if (adminQueueInterval == null || adminQueueInterval.Trim().Length == 0)
                {
                    string intervalSecString = getMainAppIniStr("mngServiceTimerIntervalSeconds");
                    if (intervalSecString.Trim().Length > 0)
                    {
                        int resInt = 0;
                        if (isNumeric(intervalSecString, out resInt))
                        {
                            // The ini value has a floor of 60 seconds. For example "30" gives 60
                            // and then "60000", while "120" gives "120000".
                            if (resInt < 60) resInt = 60;
                            adminQueueInterval = (resInt * 1000).ToString();
                        }
                        else
                        {
                            adminQueueInterval = "60000";
                        }
                    }
                    else
                    {
                        adminQueueInterval = "60000";
                    }
                }

                // Needs connectString, which has just been built. If the database cannot be
                // reached, pcID comes out as 0.
                pcID = getPcID();

                string dbTypeIDString = getMainAppIniStr("DBType");
                if (dbTypeIDString.Length > 0)
                {
                    // A DBType value that is not a number makes Convert.ToInt32 throw, so the
                    // method returns false even though the other settings are already set.
                    dbTypeID = Convert.ToInt32(dbTypeIDString);
                }
                Res = true;
            }
            catch (Exception ex)
            {
                // Makes sure clsService always has an interval it can parse, even after a failure.
                if (string.IsNullOrEmpty(adminQueueInterval))
                {
                    adminQueueInterval = (60 * 1000).ToString();
                }
                logErr("ERROR reloadParams", ex.Message);
            }
            return Res;
        }
        /// <summary>
        /// Returns true only for text that parses to a positive integer. For example "90" gives 90,
        /// while "0", "-5" and "abc" all give false and 0.
        /// </summary>
        static bool isNumeric(string oStrNum, out int oResNum)
        {
            int currentNum = 0;
            int.TryParse(oStrNum, out currentNum);
            if (currentNum > 0)
            {
                oResNum = currentNum;
                return true;
            }
            else
            {
                oResNum = 0;
                return false;
            }
        }
        /// <summary>
        /// Finds the upper-case token in an upper-cased copy and removes it from the original, from
        /// the token through the next ";". For example "Provider=SQLOLEDB;Data Source=x;" becomes
        /// "Data Source=x;". The string comes back unchanged when the token or the ";" after it is
        /// missing.
        /// </summary>
        static string removeToken(string oConnectString, string oToken)
        {
            string res = string.Empty;

            int i = oConnectString.ToUpper().IndexOf(oToken);
            if (i > -1)
            {
                int j = oConnectString.IndexOf(";", i);
                if (j > -1)
                {
                    res = oConnectString.Remove(i, j - i + 1);
                    return res;
                }
            }
            return oConnectString;
        }
        /// <summary>
        /// Returns the trimmed text between the first "=" after the token and the next ";", with
        /// any doubled quotes removed. For example "Server SPN=;" gives "" and "Integrated
        /// Security=SSPI;" gives "SSPI". It returns "NE" when the token, the "=" or the ";" is
        /// missing.
        /// </summary>
        static string getToken(string oConnectString, string oToken)
        {
            string res = string.Empty;

            int i = oConnectString.ToUpper().IndexOf(oToken);
            if (i > -1)
            {
                int j = oConnectString.IndexOf("=", i);
                if (j > -1)
                {
                    int k = oConnectString.IndexOf(";", j);
                    if (k > -1)
                    {
                        // The substring length k-j takes in the closing ";", which Replace then
                        // strips.
                        res = oConnectString.Substring(j + 1, k - j).Replace(";", string.Empty).Trim().Replace("\"\"", string.Empty);
                        return res;
                    }
                }
            }
            return "NE";
        }
        /// <summary>
        /// Looks up the PC row whose PC_Name is this machine's name, with single quotes doubled
        /// inside the literal. It also sets the static pcID. It returns 0 when there is no row,
        /// when ID is NULL, or when the query fails.
        /// </summary>
        static int getPcID()
        {
            pcID = 0; int resPcID = 0;
            //first request
            try
            {
                System.Data.DataSet pcDataSet = null;
                string query = "select ID from PC where PC_Name='" + getMyName().Replace("'", "''") + "'";
                clsDB oDB = new clsDB();
                pcDataSet = oDB.getDataSetBySql(query);
                if (pcDataSet.Tables.Count > 0 && pcDataSet.Tables[0].Rows.Count > 0)
                {
                    resPcID = oTi(pcDataSet.Tables[0].Rows[0]["ID"]);
                    pcID = resPcID;
                    return pcID;
                }
            }
            catch (Exception ex)
            {
                logErr("ERROR getPcID", ex.Message);
            }
            return resPcID;
        }
        static string getMyIp()
        {
            string res = string.Empty;
            return res;
        }
        public static string getMyName()
        {
            //Computer Name:
            return System.Environment.MachineName;
        }
        /// <summary>
        /// Takes the first line that contains the key anywhere, ignoring case, and returns
        /// everything after that line's first "=". For example, key SQL_Connect and line
        /// "SQL_Connect=Data Source=x" give "Data Source=x". It returns "" when the file or the key
        /// is missing.
        /// </summary>
        private static string getMainAppIniStr(string str)
        {
            string path = targetAppPath + @"\" + targetAppName + ".ini";
            if (!File.Exists(path))
            {
                logErr("ERROR ini file not found", path);
                return string.Empty;
            }
            using (StreamReader sr = File.OpenText(path))
            {
                string res = string.Empty;
                string s = String.Empty;
                while ((s = sr.ReadLine()) != null)
                {
                    if (s.Length > 0)
                    {
                        if (s.ToUpper().IndexOf(str.ToUpper()) > -1)
                        {
                            res = s.Replace(str, "");
                            int i = res.IndexOf("=");
                            res = res.Substring(i + 1);
                            break;
                        }
                    }
                }
                return res;
            }
        }
        /// <summary>
        /// These converters turn DBNull into a default: 0, "", DateTime.MinValue or the def
        /// argument. Any other value goes through the matching Convert call.
        /// </summary>
        public static int oTi(object o)
        {
            if (o == DBNull.Value)
            {
                return 0;
            }
            return Convert.ToInt32(o);
        }
        public static string oTs(object o)
        {
            if (o == DBNull.Value)
            {
                return string.Empty;
            }
            return Convert.ToString(o);
        }
        /// <summary>
        /// Does the reverse for writes: an empty string becomes DBNull, so the column is stored as
        /// NULL.
        /// </summary>
        public static object sTn(string s)
        {
            if (s == "") return DBNull.Value;
            return s;
        }
        public static DateTime oTd(object o)
        {
            if (o == DBNull.Value)
            {
                return DateTime.MinValue;
            }
            return Convert.ToDateTime(o);
        }
        public static bool oTb(object o, bool def)
        {
            if (o == DBNull.Value)
            {
                return def;
            }
            return Convert.ToBoolean(o);
        }
        /// <summary>
        /// Kills every process that matches exeName, except this one. It waits for the exit when
        /// asked to, and then pauses two seconds after each kill.
        /// </summary>
        public static void IsProcessExistThenKill(string exeName, bool waitToExit)
        {
            int currentProcessId = Process.GetCurrentProcess().Id;
            Process[] processes = Process.GetProcesses();
            foreach (Process p in processes)
            {
                if (isProcessOf(p, exeName))
                {
                    if (p.Id != currentProcessId)
                    {
                        clsGlobal.logErr("Kill exe=" + exeName, "process=" + p.ProcessName);
                        p.Kill();
                        if (waitToExit)
                        {
                            p.WaitForExit();
                        }
                        System.Threading.Thread.Sleep(2 * 1000);
                    }
                }
            }
        }
        /// <summary>
        /// True when p runs exeName, with or without ".exe". Mono names every program it runs
        /// mono-sgen: there the exe is found in /proc/&lt;pid&gt;/cmdline. A process that has ended
        /// since the list was taken gives false.
        /// </summary>
        public static bool isProcessOf(Process p, string exeName)
        {
            try
            {
                return p.ProcessName.ToUpper().Equals(exeName.ToUpper()) || p.ProcessName.ToUpper().Equals((exeName + ".exe").ToUpper())
                    || (p.ProcessName.StartsWith("mono") && Array.Exists(File.ReadAllText("/proc/" + p.Id + "/cmdline").Split('\0'), a => Path.GetFileName(a).ToUpper() == (exeName + ".exe").ToUpper()));
            }
            catch (Exception)
            {
                return false;
            }
        }
        /// <summary>
        /// Returns the absolute gap in seconds, so the order of the two arguments does not matter.
        /// </summary>
        public static double DateDiff(DateTime fromDate, DateTime toDate)
        {
            return Math.Abs(toDate.Subtract(fromDate).TotalSeconds);
        }
        /// <summary>
        /// Reads the path after "tmpDir=" in the small log and keeps the directory part, so
        /// "tmpDir=C:\Temp\a.log" gives "C:\Temp". In that directory it returns today's "Setup Log
        /// yyyy-MM-dd*.txt" file with the latest write time. It returns "" when the small log, the
        /// tmpDir line, the directory or a matching file is missing.
        /// </summary>
        public static string getInstallLogFileName(string oStrFullSmallLogName)
        {
            string resLog = string.Empty;
            string s = string.Empty;
            string tmpDir = string.Empty;
            if (File.Exists(oStrFullSmallLogName))
            {
                using (StreamReader sr = File.OpenText(oStrFullSmallLogName))
                {
                    while ((s = sr.ReadLine()) != null)
                    {
                        int i = s.IndexOf("tmpDir=");
                        if (i > -1)
                        {
                            tmpDir = s.Substring(i + 7);
                            i = tmpDir.LastIndexOf("\\");
                            tmpDir = tmpDir.Substring(0, i);
                            break;
                        }
                    }
                }

                if (tmpDir.Length > 0)
                {
                    if (Directory.Exists(tmpDir))
                    {
                        DateTime maxTime = DateTime.MinValue;
                        // Month and day are zero-padded here to match the file names of the setup
                        // log.
                        string strNow = DateTime.Now.Year.ToString() + "-" + DateTime.Now.Month.ToString().PadLeft(2, '0') + "-" + DateTime.Now.Day.ToString().PadLeft(2, '0');
                        string[] fileList = Directory.GetFiles(tmpDir, "Setup Log " + strNow + "*.txt");
                        foreach (var oFile in fileList)
                        {
                            if (File.GetLastWriteTime(oFile).CompareTo(maxTime) > 0)
                            {
                                maxTime = File.GetLastWriteTime(oFile);
                                resLog = oFile;
                            }
                        }
                    }
                }
            }
            return resLog;
        }
        /// <summary>
        /// Returns the last oLenth characters. oLenth must lie between 0 and the string's length.
        /// </summary>
        public static string right(string oStr, int oLenth)
        {
            return oStr.Substring(oStr.Length - oLenth);
        }
        /// <summary>
        /// Clears the stored logon values (the password's LSA secret last) and sets AutoAdminLogon
        /// to 0. The first write that fails skips the rest and makes the method return false.
        /// </summary>
        public static bool deleteAutoLogon()
        {
            bool res = false;
            try
            {
                clsRegistry oRegistry = new clsRegistry((int)clsRegistry.RegistryType.LocalMachine_SoftwareMicrosoftWindowsNTCurrentVersionWinlogon);
                oRegistry.key = "DefaultPassword";
                oRegistry.value = string.Empty; ;
                oRegistry.write();

                oRegistry.key = "DefaultUsername";
                oRegistry.value = string.Empty;
                oRegistry.write();

                oRegistry.key = "AutoAdminLogon";
                oRegistry.value = 0;
                oRegistry.write();

                oRegistry.key = "DefaultDomainName";
                oRegistry.value = string.Empty;
                oRegistry.write();
                // The password itself is kept as the LSA secret DefaultPassword (regAutoLogon).
                res = clsApi.storeAutoLogonPassword(string.Empty);
            }
            catch (Exception)
            {
                logErr("ERROR deleteAutoLogon", "");
            }
            return res;
        }
        public static bool renameTheFileToExecute(bool oResExec, string oFileName, string oFileFullName)
        {
            bool res = false;
            try
            {
                if (Directory.Exists(queuePathService))
                {
                    if (!Directory.Exists(queuePathServiceDone))
                    {
                        Directory.CreateDirectory(queuePathServiceDone);
                    }
                    string strRes = string.Empty;
                    if (oResExec)
                    {
                        strRes = "Succeeded";
                    }
                    else
                    {
                        strRes = "Failed";
                    }
                    string outFileFullName = queuePathServiceDone+@"\"+ oFileName.ToUpper().Replace(".TODO", "").ToLower()+"_"+ strRes+".Done";
                    // File.Move will not overwrite, so a Done file left from an earlier run is
                    // deleted first.
                    if (File.Exists(outFileFullName))
                    {
                        File.Delete(outFileFullName);
                    }
                    File.Move(oFileFullName, outFileFullName);
                    res = true;
                }
                else
                {
                    logErr("ERROR can not rename file, queue path not found", queuePathService);
                }
            }
            catch (Exception)
            {
                logErr("ERROR renameTheFileToExecute", queuePathService);
            }
            return res;
        }
    }
}
