/*
 * Drives the service's timer tick against the AdminQueue rows of the current PC and checks the
 * resulting columns, files, registry values and log text. SetUp clears this PC's queue rows and
 * its Param row (ID 1000000 plus the PC ID), deletes setupTest.out, and copies setupTest.exe into
 * a temp folder that serves both as a local SourcePath and as the FTP root. Tests add rows with
 * AddRow, call ServiceTests.Tick one or more times, and read results with Column. Ran returns the
 * text of setupTest.out, or an empty string when the file is missing, so a test can see which
 * arguments setupTest.exe was started with.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading;
using Microsoft.Win32;
using NUnit.Framework;
using static secMng.Tests.TestSupport;

namespace secMng.Tests
{
    /// <summary>001 secMngService: the AdminQueue rows of this PC, run by the service's timer tick.</summary>
    public class ServiceQueueTests
    {
        /// <summary>
        /// Set in every SetUp and read by AddRow and the Param queries, so rows are only tied to
        /// the right PC after SetUp has run.
        /// </summary>
        public static int pcID;
        static string sourceDir = Path.Combine(Path.GetTempPath(), "setupSource");

        [SetUp]
        public void ClearQueue()
        {
            pcID = MyPcID();
            Sql("delete from AdminQueue where PcID=@p0", pcID);
            // Param row 1000000 plus the PC ID is where the shut-down request for the main
            // application appears, so a leftover value from an earlier run would be seen as a new
            // request.
            Sql("delete from Param where ID=@p0", 1000000 + pcID);
            File.Delete(Path.Combine(Dir, "setupTest.out"));
            Directory.CreateDirectory(sourceDir);
            File.Copy(Path.Combine(Dir, "setupTest.exe"), Path.Combine(sourceDir, "setupTest.exe"), true);
        }

        /// <summary>A requested ToDo row of this PC, with two retries; more columns as name/value pairs.</summary>
        public static int AddRow(int execOrder, int actionID, string cmdText, string cmdArguments, params object[] more)
        {
            // Columns given in more are appended after these defaults: AddRow(1, 1, "a", "b",
            // "TypeID", 2) passes 24 values, that is 12 name/value pairs.
            object[] row = { "ExecOrder", execOrder, "ActionID", actionID, "CmdText", cmdText, "CmdArguments", cmdArguments, "PcID", pcID,
                "StatusID", 2, "RequesterID", 1, "RetryCount", 2, "WaitOnCompletion", true, "CreationDate", DateTime.Now };
            return Insert("AdminQueue", row.Concat(more).ToArray());
        }

        public static object Column(int id, string column)
        {
            // The column name is placed into the SQL text, so callers must pass a plain column
            // name; only the ID goes as a parameter.
            return Sql("select " + column + " from AdminQueue where ID=@p0", id);
        }

        static string Ran()
        {
            string file = Path.Combine(Dir, "setupTest.out");
            return File.Exists(file) ? File.ReadAllText(file) : "";
        }

        [Test]
        public void InstallNewVersionFromFtpResumesAsksMainAppToShutDownAndEndsDone()
        {
            string target = Path.Combine(Dir, "installNewVersion", "setupTest.exe");
            Directory.CreateDirectory(Path.GetDirectoryName(target));
            byte[] setup = File.ReadAllBytes(Path.Combine(sourceDir, "setupTest.exe"));
            // Only the first 1000 bytes are written, leaving a partial file that the download has
            // to complete; the byte comparison further down checks the whole file.
            File.WriteAllBytes(target, setup.Take(1000).ToArray());
            // Starts a local FTP server on port 2121 over the source folder, and it is killed in
            // the finally block.
            Process ftp = Process.Start("/usr/bin/python3", "-m pyftpdlib -i 127.0.0.1 -p 2121 -u ftpuser -P ftppass -d " + sourceDir);
            // The main application, and a program of the install folder, both running under Mono.
            Process mainApp = Hold(Path.Combine(Path.GetTempPath(), "mainApp", "AccessControl.exe"));
            // This running program of the install folder must be ended by the install, which
            // HasExited checks below.
            Process inFolder = Hold(Path.Combine(Dir, "setupTest.exe"));
            object request = null;
            // The main application answers the shut-down request in Param by ending.
            Thread mainAppWatch = new Thread(() =>
            {
                // The Param value is stored in request before mainApp is killed, so the main
                // thread can assert it after the Param row is gone.
                WaitFor(() => (request = Sql("select Value from Param where ID=@p0", 1000000 + pcID)) != null, 60);
                mainApp.Kill();
                mainApp.WaitForExit();
            });
            mainAppWatch.Start();
            try
            {
                WaitFor(() => Listening(2121), 10);
                // The first attempt uses a wrong password, so the login is refused.
                int id = AddRow(1, 1, "setupTest.exe", "/VERYSILENT", "TypeID", 1, "SourceIP", "127.0.0.1", "SourcePort", "2121",
                    "UserName", "ftpuser", "UserPassword", "wrong", "Info1", ";log=5;");

                // A refused login costs a retry and leaves the partial file free for the next one.
                ServiceTests.Tick();
                // One refused login takes RetryCount from 2 to 1.
                Assert.AreEqual(1, Column(id, "RetryCount"));
                Sql("update AdminQueue set UserPassword='ftppass' where ID=@p0", id);
                ServiceTests.Tick();

                CollectionAssert.AreEqual(setup, File.ReadAllBytes(target));
                Assert.AreEqual("1", request);
                Assert.IsTrue(inFolder.HasExited);
                Assert.IsNull(Sql("select Value from Param where ID=@p0", 1000000 + pcID));
                StringAssert.Contains("/VERYSILENT", Ran());
                Assert.AreEqual(4, Column(id, "StatusID"));
                Assert.AreEqual(-1, Column(id, "RetryCount"));
                StringAssert.Contains("#$Setup End$#", (string)Column(id, "ShortInfo"));
                StringAssert.Contains("Setup log of /VERYSILENT", (string)Column(id, "Info2"));
                // Splitting on '\n' and subtracting one counts the newline characters in Info,
                // which must be five.
                Assert.AreEqual(5, ((string)Column(id, "Info")).Split('\n').Length - 1);
                // The Uninstall key is read under Wow6432Node unless the process is 32-bit
                // (IntPtr.Size 4), and its App Path must be the program folder.
                Assert.AreEqual(Dir, Registry.LocalMachine.OpenSubKey(@"SOFTWARE\" + (IntPtr.Size == 4 ? "" : @"Wow6432Node\") + @"Microsoft\Windows\CurrentVersion\Uninstall\{code:setname}_is1").GetValue("Inno Setup: App Path"));
            }
            finally
            {
                ftp.Kill();
                ftp.WaitForExit();
                // Join returns once the watcher's WaitFor has returned and mainApp has been
                // killed.
                mainAppWatch.Join();
                if (!inFolder.HasExited) inFolder.Kill();
            }
        }

        [Test]
        public void FailedSetupCountsDownRetriesThenFailsAndStopsTheQueue()
        {
            // TypeID 2 takes setupTest.exe from the local source folder, and /FAIL makes the setup
            // end in failure.
            int id = AddRow(1, 1, "setupTest.exe", "/FAIL", "TypeID", 2, "SourcePath", sourceDir);
            int next = AddRow(2, 2, "setupTest.exe", "/next");

            ServiceTests.Tick();
            // After one failed run the row is still StatusID 2, with RetryCount down from 2 to 1.
            Assert.AreEqual(2, Column(id, "StatusID"));
            Assert.AreEqual(1, Column(id, "RetryCount"));
            ServiceTests.Tick();
            ServiceTests.Tick();
            // Two more ticks use up the last retry: the row ends at StatusID 5 with RetryCount -1.
            Assert.AreEqual(5, Column(id, "StatusID"));
            Assert.AreEqual(-1, Column(id, "RetryCount"));

            // The failed row waits on completion, so this tick must not start the next row: it
            // stays at StatusID 2 and /next never reaches setupTest.out.
            ServiceTests.Tick();
            Assert.AreEqual(2, Column(next, "StatusID"));
            StringAssert.DoesNotContain("/next", Ran());
        }

        [Test]
        public void ActiveRowIsRunAgainWhileRetriesRemain()
        {
            int id = AddRow(1, 2, "setupTest.exe", "/again");
            // StatusID 3 with one retry left makes the row eligible again, and the tick runs it
            // through to StatusID 4.
            Sql("update AdminQueue set StatusID=3, RetryCount=1 where ID=@p0", id);
            ServiceTests.Tick();
            Assert.AreEqual(4, Column(id, "StatusID"));
            StringAssert.Contains("/again", Ran());

            File.Delete(Path.Combine(Dir, "setupTest.out"));
            // With RetryCount -1 the same active row is not run: it stays at 3 and setupTest.out
            // is never written.
            Sql("update AdminQueue set StatusID=3, RetryCount=-1 where ID=@p0", id);
            ServiceTests.Tick();
            Assert.AreEqual(3, Column(id, "StatusID"));
            Assert.AreEqual("", Ran());
        }

        [Test]
        public void AppStartRunsRowsInExecOrderAndWaitsForCompletion()
        {
            int second = AddRow(2, 2, "setupTest.exe", "/second");
            // Inserted after the other row but given ExecOrder 1, so it must run first.
            int first = AddRow(1, 2, "setupTest.exe", "/WAIT first");

            ServiceTests.Tick();
            // After one tick, setupTest.out holds exactly the first row's arguments, and the
            // second row is untouched.
            Assert.AreEqual("/WAIT first" + Environment.NewLine, Ran());
            Assert.AreEqual(4, Column(first, "StatusID"));
            Assert.AreEqual(2, Column(second, "StatusID"));

            ServiceTests.Tick();
            Assert.AreEqual(4, Column(second, "StatusID"));
            StringAssert.EndsWith("/second" + Environment.NewLine, Ran());
        }

        [Test]
        public void AppStartRequestsGoToTheRegistryAndTheUiQueue()
        {
            string uiQueue = Path.Combine(Dir, "serviceUIQueueIn");
            if (Directory.Exists(uiQueue)) foreach (string f in Directory.GetFiles(uiQueue)) File.Delete(f);
            int onStartup = AddRow(1, 2, "AccessControl.exe", "", "RunOnStartup", true, "FileNotInDir", true);
            int withUI = AddRow(2, 2, "setupTest.exe", "/ui", "RunWithUI", true);
            // Rows with ActionID 6 and no command differ only in the lock flag in Info1.
            int noLock = AddRow(3, 6, "", "", "Info1", ";nolock;");
            int withLock = AddRow(4, 6, "", "", "Info1", ";lock;");

            // The helper runs under Mono: the rows for it need no restart.
            Process helper = Hold(Path.Combine(Path.GetTempPath(), "helper", "secMngServiceUI.exe"));
            // The log length taken before the ticks lets the check below count only text written
            // by these ticks.
            int logged = Log("secMngServiceLog").Length;
            try { for (int i = 0; i < 4; i++) ServiceTests.Tick(); }
            finally { helper.Kill(); }
            // Of the four ticks, exactly one logs a restart message.
            Assert.AreEqual(1, System.Text.RegularExpressions.Regex.Matches(Log("secMngServiceLog").Substring(logged), "Should restart pc").Count);

            foreach (int id in new[] { onStartup, withUI, noLock, withLock }) Assert.AreEqual(4, Column(id, "StatusID"), "row " + id);
            RegistryKey run = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\Microsoft\Windows\CurrentVersion\Run\");
            Assert.AreEqual(Dir + @"\AccessControl.exe", run.GetValue("AccessControl"));
            Assert.AreEqual(Dir + @"\secMngServiceUI.exe", run.GetValue("secMngServiceUI"));
            // Two request files are expected in the UI queue folder, and the /ui row must not have
            // started setupTest.exe directly.
            string[] files = Directory.GetFiles(uiQueue, "serviceUI*.toDo");
            Assert.AreEqual(2, files.Length);
            StringAssert.DoesNotContain("/ui", Ran());
        }
    }
}
