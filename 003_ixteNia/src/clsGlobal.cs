/*
 * Holds process-wide state and helpers shared by the forms: configuration, DBNull conversions, a
 * dated log file and an FTP download test. reloadParams must run before any database call. It
 * takes the target application name from a *.nam file, reads the connection string from that
 * application's .ini, normalizes it, and then looks up this machine's PC row through clsDB.
 * ftpFile downloads the setup file named on frmMain into ftpTest and resumes a partial copy; it
 * gets the server size from getSourceFileSize1 or, failing that, getSourceFileSize2. Nearly every
 * method catches its own exceptions and reports them through logErr or a message box.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Windows;
using System.Reflection;
using System.Data;
using System.Data.SqlClient;
using System.Windows.Forms;
using System.Diagnostics;

namespace ixteNia
{
    static class clsGlobal
    {
        /// <summary>
        /// Filled by reloadParams and empty until then; clsDB opens every connection with whatever
        /// this holds.
        /// </summary>
        public static string connectString = String.Empty;
        /// <summary>
        /// Name of the .nam file found beside the executable, minus its extension; it also names
        /// the .ini read by getMainAppIniStr.
        /// </summary>
        public static string targetAppName = String.Empty;
        /// <summary>
        /// Folder of the running assembly; the .nam and .ini files, the Log folder and the ftpTest
        /// folder all sit under it.
        /// </summary>
        public static string appPath = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
        public static string appName = Assembly.GetExecutingAssembly().GetName().Name;

        /// <summary>
        /// ID of this machine's row in the PC table, set by reloadParams, which falls back to 1
        /// when the row is missing.
        /// </summary>
        public static int myPcID = 0;

        public static bool isLoading = true;
        public static bool inRefresh = false;
        public static bool showCustomColumn = false;
        public static bool showAllRows = false;


        public static bool inFtp = false;
        /// <summary>
        /// Checked after each chunk in ftpFile's read loop; setting it to true stops the download,
        /// and ftpFile never resets it.
        /// </summary>
        public static bool cancelFtp = false;


        public enum Status
        {
            Idle = 1,
            ToDo = 2,
            Active = 3,
            Done = 4,
            Failed = 5
        };

        public enum Action
        {
            Install = 1,
            RunApp = 2,
            LockPc = 6
        };

        public enum Param
        {
            LockOnStartup = 11,
        };

        public static int wizardStep = -1;
        public static bool wizardMode = false;

        public static Hashtable pcSelectedListCol = new Hashtable();

        /// <summary>
        /// Returns true once the connection string is built and the PC lookup has run, even when
        /// the lookup found no row; returns false only when an exception was caught and logged.
        /// </summary>
        public static bool reloadParams()
        {
            bool ok = false;
            try
            {
                string[] files = Directory.GetFiles(appPath, "*.nam");
                // Each pass overwrites the name, so with several *.nam files the last one returned
                // by GetFiles wins; with none, the name keeps its earlier value.
                foreach (string ff in files)
                {
                    targetAppName = Path.GetFileName(ff);
                    // Replace drops every ".nam" in the name, so "Shop.nam" gives "Shop".
                    targetAppName = targetAppName.Replace(".nam", "");
                }


                connectString = getMainAppIniStr("SQL_Connect").Trim();
                // The trailing semicolon lets the token helpers, which look for the ';' after each
                // key, also find the last pair.
                if (connectString.Substring(connectString.Length - 1, 1) != ";")
                {
                    connectString = connectString + ";";
                }
                {
                    if (connectString.Length > 0)
                    {
                        // Strips the whole Provider=...; pair, because SqlConnection rejects that
                        // keyword.
                        connectString = removeToken(connectString, "PROVIDER");
                        // getToken returns "NE" when the key is absent, so only a key that is
                        // present with an empty value, such as "Integrated Security=;", is removed
                        // here.
                        string IntegratedSecurity = getToken(connectString, "Integrated Security".ToUpper());
                        if (IntegratedSecurity == String.Empty)
                        {
                            connectString = removeToken(connectString, "Integrated Security".ToUpper());
                        }
                        // The same rule applies to Server SPN: only an empty value drops the pair.
                        string serverSPN = getToken(connectString, "Server SPN".ToUpper());
                        if (serverSPN == String.Empty)
                        {
                            connectString = removeToken(connectString, "Server SPN".ToUpper());
                        }
                        // Comes after the trailing ';' added above, so it always forms its own
                        // pair; it turns connection pooling off.
                        connectString = connectString + "pooling=false;";
                    }

                    // Needs the finished connectString, since getPcID queries the database through
                    // clsDB.
                    myPcID = getPcID();
                    if (myPcID == 0)
                    {
                        clsGlobal.logErr("ERROR cannot find pc in table", " pc name=" + clsGlobal.getMyName());
                        // A missing PC row is logged and replaced by ID 1, and the load still
                        // counts as successful.
                        myPcID = 1;
                        ok = true;
                    }
                    else
                    {
                        ok = true;
                    }
                }
            }
            catch (Exception ex)
            {
                logErr("ERROR reloadParams", ex.Message);
            }
            return ok;
        }

        /// <summary>
        /// Removes the first case-insensitive match of oToken up to and including the next ';'. For
        /// example, "Provider=x;Data Source=s;" with "PROVIDER" gives "Data Source=s;". oToken must
        /// be upper case, since only the connection string is upper-cased. Without a following ';'
        /// the string comes back unchanged.
        /// </summary>
        private static string removeToken(string oConnectString, string oToken)
        {
            int tokenPosStart = (oConnectString.ToUpper().IndexOf(oToken));
            if (tokenPosStart > -1)
            {
                int tokenPosEnd = oConnectString.IndexOf(";", tokenPosStart);
                if (tokenPosEnd > -1)
                {
                    return oConnectString.Remove(tokenPosStart, tokenPosEnd - tokenPosStart + 1);
                }
            }
            return oConnectString;
        }

        /// <summary>
        /// Returns the trimmed text between the first '=' after the key and the next ';', with
        /// doubled quotes removed. Returns "NE" when the key, the '=' or the ';' is missing. So
        /// "Server SPN=;" yields "" while a string without that key yields "NE".
        /// </summary>
        private static string getToken(string oConnectString, string oToken)
        {
            int tokenPosStart = (oConnectString.ToUpper().IndexOf(oToken));
            if (tokenPosStart > -1)
            {
                int equalPos = oConnectString.IndexOf("=", tokenPosStart);
                if (equalPos > -1)
                {
                    int tokenPosEnd = oConnectString.IndexOf(";", equalPos);
                    if (tokenPosEnd > -1)
                    {
                        string tokenValue = string.Empty;
                        // The length includes the ';' itself, which the next line strips.
                        tokenValue = oConnectString.Substring(equalPos + 1, tokenPosEnd - equalPos);
                        tokenValue = tokenValue.Replace(";", String.Empty).Trim();
                        tokenValue = tokenValue.Replace("\"\"", String.Empty);
                        return tokenValue;
                    }
                }
            }
            return "NE";
        }

        public static double DateDiff(DateTime fromDate, DateTime toDate)
        {
            // Absolute gap, so argument order does not matter: 10:00:00 and 09:59:30 give 30
            // either way.
            return Math.Abs(toDate.Subtract(fromDate).TotalSeconds);
        }

        /// <summary>
        /// Returns the text after the key's '=' on the first non-empty line containing the key,
        /// matched case-sensitively. For example, "SQL_Connect=Data Source=s;Initial Catalog=db"
        /// loses the key, leaving "=Data Source=...". pos is then 0, so every later '=' survives.
        /// Returns empty, and logs, when the file or the key is missing.
        /// </summary>
        private static String getMainAppIniStr(String str)
        {
            String iniFileName = appPath + "\\" + targetAppName + ".ini";
            if (!File.Exists(iniFileName))
            {
                logErr("ERROR ini file not found", iniFileName);
                return String.Empty;
            }

            using (StreamReader sr = File.OpenText(iniFileName))
            {
                String ret = String.Empty;
                String strLine;
                while ((strLine = sr.ReadLine()) != null)
                {
                    if ((strLine.Length > 0) && (strLine.IndexOf(str) > -1))
                    {
                        ret = strLine.Replace(str, "");
                        int pos = ret.IndexOf("=");
                        // When no '=' remains, IndexOf gives -1 and Substring(0) keeps the whole
                        // remainder.
                        ret = ret.Substring(pos + 1);
                        break;
                    }
                }
                if (ret.Length == 0)
                {
                    logErr("ERROR ini file is empty", iniFileName);
                }
                return ret;
            }
        }

        /// <summary>
        /// DBNull maps to 0; any other value goes through Convert.ToInt32, which throws on
        /// non-numeric text.
        /// </summary>
        public static int oTi(object o)
        {
            if (o == DBNull.Value)
                return 0;
            return Convert.ToInt32(o);
        }

        public static string oTs(object o)
        {
            if (o == DBNull.Value)
                return String.Empty;
            return Convert.ToString(o);
        }

        /// <summary>
        /// Works the other way: an empty string becomes DBNull for the database, while null is
        /// returned as null, not DBNull.
        /// </summary>
        public static object sTn(string s)
        {
            if (s == "")
                return DBNull.Value;
            return s;
        }

        public static DateTime oTd(object o, DateTime defValue)
        {
            if (o == DBNull.Value)
                return defValue;
            return Convert.ToDateTime(o);
        }

        public static bool oTb(object o, bool def)
        {
            if (o == DBNull.Value)
                return def;
            return Convert.ToBoolean(o);
        }

        /// <summary>
        /// Appends one timestamped line to
        /// Log\remoteUpdtManagerLog_&lt;year&gt;_&lt;month&gt;_&lt;day&gt;.txt under appPath. Month
        /// and day are not zero-padded, so the ninth day gives "_9". A new file starts with its
        /// creation time and the assembly version. Every exception is swallowed, so catch blocks
        /// elsewhere can call this without a second exception escaping.
        /// </summary>
        public static void logErr(string strMain, string strSecondary)
        {
            try
            {
                String fileName = String.Empty;
                fileName = clsGlobal.appPath + "\\Log";
                if (!Directory.Exists(fileName))
                    Directory.CreateDirectory(fileName);
                fileName = fileName + "\\remoteUpdtManagerLog_"
                                    + DateTime.Now.Year.ToString()
                                    + "_"
                                    + DateTime.Now.Month.ToString()
                                    + "_"
                                    + DateTime.Now.Day.ToString()
                                    + ".txt";
                if (File.Exists(fileName))
                {
                    using (StreamWriter sw = new StreamWriter(fileName, true))
                    {
                        String strStream = String.Empty;
                        strStream = DateTime.Now.ToString() + " " + strMain + " -- " + strSecondary;
                        sw.WriteLine(strStream);
                    }
                }
                else
                {
                    using (StreamWriter sw = new StreamWriter(fileName))
                    {
                        String strStream = String.Empty;
                        strStream = DateTime.Now.ToString();
                        sw.WriteLine(strStream);
                        strStream = "remoteUpdtManagerLog ver:" + Assembly.GetExecutingAssembly().GetName().Version.ToString();
                        sw.WriteLine(strStream);
                        strStream = DateTime.Now.ToString() + " " + strMain + " -- " + strSecondary;
                        sw.WriteLine(strStream);
                    }
                }
            }
            catch
            {
            }
        }

        public static string getMyName()
        {
            return System.Environment.MachineName;
        }

        /// <summary>
        /// True when another process with this assembly's name exists, ignoring the current
        /// process. The ".exe" comparison covers process names that carry the extension; under Mono
        /// other processes carry the runtime's name, so their command line (/proc) names the exe.
        /// </summary>
        public static bool IsAppRunning()
        {
            string appName1 = appName.Trim();
            // The current process matches its own name too, so its ID is kept for skipping below.
            int myID = Process.GetCurrentProcess().Id;
            foreach (Process otherProcess in Process.GetProcesses())
            {
                bool found;
                // Mono reads the name and the command line only now: a process that has ended
                // since the list was taken is skipped.
                try
                {
                    found = (otherProcess.ProcessName.ToUpper().Equals(appName1.ToUpper()))
                        || (otherProcess.ProcessName.ToUpper().Equals((appName1 + ".exe").ToUpper()))
                        || (otherProcess.ProcessName.StartsWith("mono") && Array.Exists(File.ReadAllText("/proc/" + otherProcess.Id + "/cmdline").Split('\0'), a => Path.GetFileName(a).ToUpper() == (appName1 + ".exe").ToUpper()));
                }
                catch (Exception)
                {
                    continue;
                }

                if (found)
                {
                    // Reached for this process as well; only a different ID counts as another
                    // instance.
                    if (otherProcess.Id != myID)
                    {
                        logErr("The application is already running " + appName1, otherProcess.ProcessName);
                        return true;
                    }
                }
            }
            return false;
        }


        /// <summary>
        /// Looks up this machine's name in PC.PC_Name, with any single quote in the name doubled,
        /// and returns the first row's ID. Returns 0 when no row matches, the ID is NULL or the
        /// query fails, since getDataSetBySql gives an empty DataSet on error.
        /// </summary>
        private static int getPcID()
        {
            int pcID = 0;
            try
            {
                DataSet oRetDs = null;
                string queryString = "select ID"
                                    + " from PC "
                                    + " where PC_Name='" + clsGlobal.getMyName().Replace("'", "''") + "'";
                clsDB oDb = new clsDB();
                oRetDs = oDb.getDataSetBySql(queryString);
                if (oRetDs.Tables.Count > 0
                   && oRetDs.Tables[0].Rows.Count > 0)
                {
                    pcID = oTi(oRetDs.Tables[0].Rows[0]["ID"]);
                }
            }
            catch (Exception ex)
            {
                logErr("ERROR getPcID", ex.Message);
            }
            return pcID;
        }

        /// <summary>
        /// Finds the first "CATALOG" in the connection string, ignoring case, and returns the text
        /// up to the next ';' with '=' signs and outer spaces removed. For example, "Initial
        /// Catalog = Sales;" gives " = Sales" and then "Sales". Returns empty when there is no
        /// connection string or no Catalog key.
        /// </summary>
        public static string getDbName()
        {
            string name = string.Empty;
            try
            {
                if (connectString.Length > 0)
                {
                    int catPos = connectString.ToUpper().IndexOf("Catalog".ToUpper());
                    if (catPos > -1)
                    {
                        catPos = catPos + "Catalog".Length;
                        int nextPos = connectString.IndexOf(";", catPos);
                        if (nextPos > -1)
                        {
                            name = connectString.Substring(catPos, nextPos - catPos).Trim();
                        }
                        else
                        {
                            name = connectString.Substring(catPos).Trim();
                        }
                        name = name.Replace("=", "").Trim();
                    }
                }
            }
            catch (Exception ex)
            {
                logErr("ERROR getDbName", ex.Message);
            }
            return name;
        }

        public static bool openIEftp(frmMain oFrmMain)
        {
            try
            {

                int portNo = 0;
                String ftpUrl = String.Empty;
                if (oFrmMain.FtpPort.Trim().Length > 0)
                {
                    // An unparsable port leaves portNo at 0, which adds no port to the URL.
                    int.TryParse(oFrmMain.FtpPort.Trim(), out portNo);
                }
                String portNoStr = String.Empty;
                if ((portNo > 0) && (portNo != 21))
                {
                    portNoStr = ":" + portNo.ToString();
                }

                if (oFrmMain.FtpIP.Trim().IndexOf("ftp://") > -1)
                {
                    ftpUrl = oFrmMain.FtpIP.Trim() + portNoStr;
                }
                else
                {
                    ftpUrl = "ftp://" + oFrmMain.FtpIP.Trim() + portNoStr;
                }

                // Mono 6.8 hands no URL or folder on to xdg-open by itself, so there it is named.
                if (Environment.OSVersion.Platform == PlatformID.Unix)
                    Process.Start("xdg-open", "\"" + ftpUrl + "\"");
                else
                    System.Diagnostics.Process.Start(ftpUrl);
                return true;
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message, "Ftp Error", MessageBoxButtons.OK, MessageBoxIcon.Hand);
                return false;
            }
        }

        /// <summary>
        /// Downloads frmMain's SetupFileName from the FTP host into ftpTest under appPath. It
        /// resumes a partial local copy, reports progress through LblProgress and opens the folder
        /// when done. Returns true only for a completed, uncancelled transfer; errors close the
        /// streams, clear the label and show a message.
        /// </summary>
        public static bool ftpFile(frmMain oFrmMain)
        {
            bool ret = false;
            System.IO.FileStream fs = null;
            System.Net.FtpWebResponse responseFileDownload = null;
            System.IO.Stream responseStream = null;
            try
            {
                System.Net.FtpWebRequest requestFileDownload;

                String targetPath = clsGlobal.appPath + "\\ftpTest";
                if (!Directory.Exists(targetPath))
                    Directory.CreateDirectory(targetPath);
                if (!Directory.Exists(targetPath))
                {
                    clsGlobal.logErr("FTP No target path", targetPath);
                    return false;
                }
                string targetFileName = string.Empty;
                string sourceUrlAndFileName = string.Empty;
                targetFileName = targetPath + "\\" + oFrmMain.SetupFileName;
                string sourceFile = oFrmMain.SetupFileName;

                int portNo = 0;
                if (oFrmMain.FtpPort.Trim().Length > 0)
                {
                    int.TryParse(oFrmMain.FtpPort.Trim(), out portNo);
                }
                String portNoStr = String.Empty;
                if ((portNo > 0) && (portNo != 21))
                {
                    portNoStr = ":" + portNo.ToString();
                }

                if (oFrmMain.FtpIP.Trim().IndexOf("ftp://") > -1)
                {
                    // Prefix and port follow the same rule as openIEftp, followed by "/" and the
                    // file name.
                    sourceUrlAndFileName = oFrmMain.FtpIP.Trim() + portNoStr + "/" + sourceFile;
                }
                else
                {
                    sourceUrlAndFileName = "ftp://" + oFrmMain.FtpIP.Trim() + portNoStr + "/" + sourceFile;
                }

                oFrmMain.LblProgress = "Please wait...";
                long sourceFileSize = 0;
                string errStr1 = string.Empty;
                // first approach to get file size
                sourceFileSize = getSourceFileSize1(oFrmMain, sourceUrlAndFileName, out errStr1);

                // getSourceFileSize1 returns -1 when the file is unavailable and -2 on other
                // failures; either one moves on to the directory listing, which can also end at -1
                // or -2.
                if (sourceFileSize < 0)
                {
                    // second approach to get file size
                    sourceFileSize = getSourceFileSize2(oFrmMain, sourceUrlAndFileName, out errStr1);
                }

                long downloadedFileSize = 0;
                if (File.Exists(targetFileName))
                {
                    System.IO.FileInfo fileInfo = new System.IO.FileInfo(targetFileName);
                    downloadedFileSize = fileInfo.Length;
                    clsGlobal.logErr("ftpFile - ftp source file size=" + sourceFileSize.ToString()
                           + " target file size=" + downloadedFileSize, targetFileName);
                    // Start over when the local file is empty, already matches the server size
                    // from an earlier complete download, or is longer than the file on the server.
                    // Any other length, including one checked against an unknown server size, is
                    // resumed by appending.
                    if ((downloadedFileSize == 0) || (((downloadedFileSize >= sourceFileSize)) && sourceFileSize > 0))
                    {
                        File.Delete(targetFileName);
                        downloadedFileSize = 0;
                        fs = new System.IO.FileStream(targetFileName, FileMode.Create);
                    }
                    else
                    {
                        clsGlobal.logErr("ftpFile - file size on server NOT equals the size on local disk - resume ftp.", targetFileName);
                        // For example, with 1000 bytes on disk and 5000 on the server, the file is
                        // opened for append and ContentOffset below asks the server to start at
                        // byte 1000.
                        fs = new System.IO.FileStream(targetFileName, FileMode.Append);
                    }
                }
                else
                {
                    fs = new System.IO.FileStream(targetFileName, FileMode.Create);
                }

                requestFileDownload = (System.Net.FtpWebRequest)System.Net.WebRequest.Create(new Uri(sourceUrlAndFileName));
                requestFileDownload.Method = System.Net.WebRequestMethods.Ftp.DownloadFile;
                requestFileDownload.UseBinary = true;
                if (oFrmMain.DisableFtpPassive)
                {
                    requestFileDownload.UsePassive = false;
                }
                if (oFrmMain.FtpUserName.Trim().Length > 0)
                {
                    requestFileDownload.Credentials = new System.Net.NetworkCredential(oFrmMain.FtpUserName.Trim(), oFrmMain.FtpPassword.Trim());
                }

                // Zero for a fresh file; otherwise the server sends only the bytes after the local
                // length, which matches the FileMode chosen above.
                requestFileDownload.ContentOffset = downloadedFileSize;

                responseFileDownload = (System.Net.FtpWebResponse)requestFileDownload.GetResponse();
                responseStream = responseFileDownload.GetResponseStream();
                long totalBytesRead = 0;
                int bufferSize = 2048;
                byte[] buffer = new byte[bufferSize];
                // The first chunk is read before the loop so the label shows progress at once. The
                // label shows local size plus bytes read, over the server size: a resumed
                // 1000-byte file reads "3048/5000" after one chunk. An unknown server size shows
                // as a negative denominator.
                int bytesRead = responseStream.Read(buffer, 0, bufferSize);
                totalBytesRead = totalBytesRead + bytesRead;
                oFrmMain.LblProgress = (downloadedFileSize + totalBytesRead).ToString() + "/" + sourceFileSize.ToString();
                while (bytesRead > 0)
                {
                    fs.Write(buffer, 0, bytesRead);
                    bytesRead = responseStream.Read(buffer, 0, bufferSize);
                    totalBytesRead = totalBytesRead + bytesRead;
                    oFrmMain.LblProgress = (downloadedFileSize + totalBytesRead).ToString() + "/" + sourceFileSize.ToString();
                    // Lets the form repaint and handle a cancel click while this loop runs on the
                    // UI thread.
                    Application.DoEvents();
                    // Breaking out leaves the partial file on disk, and the next call resumes from
                    // its length.
                    if (cancelFtp)
                        break;
                }
                // These closes cover both success and cancel; the catch below closes the streams
                // when the transfer throws.
                responseStream.Close();
                fs.Close();
                responseFileDownload.Close();
                // A cancelled download is no success: no "Ftp OK" and no folder.
                if (cancelFtp)
                    return false;
                ret = true;
                MessageBox.Show("Ftp OK", "Ftp OK", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);

                // Browse the directory where the file is downloaded
                if (Environment.OSVersion.Platform == PlatformID.Unix)
                    Process.Start("xdg-open", "\"" + targetPath.Replace('\\', '/') + "\"");
                else
                    Process.Start(targetPath);
            }
            catch (Exception ex)
            {
                // A failed request or a broken transfer must not keep the local file open.
                if (responseStream != null) responseStream.Close();
                if (fs != null) fs.Close();
                if (responseFileDownload != null) responseFileDownload.Close();
                oFrmMain.LblProgress = "";
                clsGlobal.logErr("Ftp Error", ex.Message);
                ret = false;
                MessageBox.Show(ex.Message, "Ftp Error", MessageBoxButtons.OK, MessageBoxIcon.Hand);
            }
            return ret;
        }

        /// <summary>
        /// Asks for the file size with the FTP SIZE command and returns ContentLength, with errStr
        /// empty. On failure it returns -1 when the server reports the file unavailable, and -2 for
        /// any other reply or when no reply arrives; errStr then holds the exception message.
        /// Exceptions other than WebException are not caught here and reach ftpFile's catch.
        /// </summary>
        private static long getSourceFileSize1(frmMain oFrmMain, string oStrSourceFtpFullName, out string errStr)
        {
            System.Net.FtpWebRequest requestFileSizeDownload;
            requestFileSizeDownload = (System.Net.FtpWebRequest)System.Net.WebRequest.Create(new Uri(oStrSourceFtpFullName));
            requestFileSizeDownload.Method = System.Net.WebRequestMethods.Ftp.GetFileSize;
            requestFileSizeDownload.UseBinary = true;
            if (oFrmMain.DisableFtpPassive)
            {
                requestFileSizeDownload.UsePassive = false;
            }
            if (oFrmMain.FtpUserName.Length > 0)
            {
                requestFileSizeDownload.Credentials = new System.Net.NetworkCredential(oFrmMain.FtpUserName,
                    oFrmMain.FtpPassword);
            }
            try
            {
                using (System.Net.FtpWebResponse responseFileDownload = (System.Net.FtpWebResponse)requestFileSizeDownload.GetResponse())
                {
                    errStr = string.Empty;
                    return responseFileDownload.ContentLength;
                }
            }
            catch (System.Net.WebException ex)
            {
                clsGlobal.logErr("Get ftp file size1", ex.Message);
                errStr = ex.Message;
                System.Net.FtpWebResponse response = (System.Net.FtpWebResponse)ex.Response;
                // No answer at all (timeout, unknown host, refused connection): no response.
                if (response == null) return (-2);
                clsGlobal.logErr("Get ftp file size1 FtpWebResponse", response.StatusDescription);
                if (response.StatusCode == System.Net.FtpStatusCode.ActionNotTakenFileUnavailable)
                {
                    return (-1);
                }
                else
                {
                    return (-2);
                }
            }
        }

        /// <summary>
        /// Fallback that lists the path and reads the size from the fifth space-separated field of
        /// the first line. That field is the size column of a Unix-style listing: "-rw-r--r-- 1
        /// user group 5000 ..." gives 5000. Returns -1 for an empty or short listing or a
        /// non-numeric field. Server errors map to -1 and -2 as in getSourceFileSize1.
        /// </summary>
        private static long getSourceFileSize2(frmMain oFrmMain, string oStrSourceFtpFullName, out string errStr)
        {
            System.Net.FtpWebRequest requestFileSizeDownload;
            requestFileSizeDownload = (System.Net.FtpWebRequest)System.Net.WebRequest.Create(new Uri(oStrSourceFtpFullName));
            requestFileSizeDownload.Method = System.Net.WebRequestMethods.Ftp.ListDirectoryDetails;
            requestFileSizeDownload.UseBinary = true;
            if (oFrmMain.DisableFtpPassive)
            {
                requestFileSizeDownload.UsePassive = false;
            }
            if (oFrmMain.FtpUserName.Length > 0)
            {
                requestFileSizeDownload.Credentials = new System.Net.NetworkCredential(oFrmMain.FtpUserName,
                    oFrmMain.FtpPassword);
            }
            try
            {
                System.Net.FtpWebResponse responseFileDownload = (System.Net.FtpWebResponse)requestFileSizeDownload.GetResponse();
                System.IO.Stream responseStream = responseFileDownload.GetResponseStream();
                List<String> directory = new List<string>();
                StreamReader reader = new StreamReader(responseStream);
                while (!reader.EndOfStream)
                {
                    directory.Add(reader.ReadLine());
                }
                reader.Close();
                errStr = string.Empty;
                // An empty listing has no size field.
                string str = (directory.Count > 0 ? directory[0] : "");
                // Runs of spaces produce empty entries, which the count skips, so padded columns
                // still land on the right field.
                string[] arr = str.Split(' ');
                int count = 0;
                for (int i = 0; i < arr.Length; i++)
                {
                    if (arr[i].Trim().Length > 0)
                    {
                        count++;
                        if (count == 5)
                        {
                            // Sizes past 2 GB need a long; a field that is no number gives -1.
                            long size;
                            return long.TryParse(arr[i].Trim(), out size) ? size : -1;
                        }
                    }
                }
                return -1;
            }
            catch (System.Net.WebException ex)
            {
                clsGlobal.logErr("Get ftp file size2", ex.Message);
                errStr = ex.Message;
                System.Net.FtpWebResponse response = (System.Net.FtpWebResponse)ex.Response;
                if (response == null) return (-2);
                clsGlobal.logErr("Get ftp file size2 FtpWebResponse", response.StatusDescription);
                if (response.StatusCode == System.Net.FtpStatusCode.ActionNotTakenFileUnavailable)
                {
                    return (-1);
                }
                else
                {
                    return (-2);
                }
            }
        }
    }
}
