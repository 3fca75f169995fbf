using System;
using System.Diagnostics;
using System.IO;
using Microsoft.Win32;
using NUnit.Framework;
using Svc = secMngService;
using static secMng.Tests.TestSupport;

namespace secMng.Tests
{
    /// <summary>001 secMngService: start, parameters, service queue and self-update.</summary>
    public class ServiceTests
    {
        /// <summary>
        /// Created on the first Tick only; later ticks reuse it, so whatever state it holds carries
        /// over between tests.
        /// </summary>
        static Svc.clsService service;

        /// <summary>One timer tick of the service, run by the test instead of the timer.</summary>
        public static void Tick()
        {
            // The handler is called directly, with null sender and arguments. The timer is stopped
            // afterwards so that it cannot fire by itself during later tests.
            if (service == null) service = new Svc.clsService();
            service.TimerEvent(null, null);
            ((System.Timers.Timer)Field(service, "serviceTimer")).Stop();
        }

        /// <summary>Runs the action with one line of the main application's .ini changed.</summary>
        public static void WithIniLine(string key, string value, Action action)
        {
            // The file is restored in finally, so a failed assertion inside the action still
            // leaves the .ini as it was.
            string ini = Path.Combine(Dir, "AccessControl.ini");
            string saved = File.ReadAllText(ini);
            // With (?m), ^ and $ match at each line, so only the line starting with key= is
            // replaced. If no such line exists, the text is written back unchanged. The key goes
            // into the pattern as it is given.
            File.WriteAllText(ini, System.Text.RegularExpressions.Regex.Replace(saved, "(?m)^" + key + "=.*$", key + "=" + value));
            try { action(); }
            finally { File.WriteAllText(ini, saved); }
        }

        [Test]
        public void ServiceAndAdminReloadParamsReadNamAndIniAndCleanConnectString()
        {
            // reloadParams returns true when the parameters were read.
            Assert.IsTrue(Svc.clsGlobal.reloadParams());
            Assert.AreEqual("AccessControl", Svc.clsGlobal.targetAppName);
            // The expected string adds Application Name after the credentials and ends with
            // pooling=false and a closing semicolon.
            Assert.AreEqual("Data Source=127.0.0.1,11433;Initial Catalog=AccessControl;User ID=sa;Password=AccessControl1!;Application Name=AccessControl;pooling=false;", Svc.clsGlobal.connectString);
            Assert.AreEqual((int)Svc.clsGlobal.DBType.SqlServer, Svc.clsGlobal.dbTypeID);

            // The admin program's reloadParams must give the same connect string. Its PC ID must
            // match the row that MyPcID finds or inserts by machine name.
            Assert.IsTrue(ixteNia.clsGlobal.reloadParams());
            Assert.AreEqual(Svc.clsGlobal.connectString, ixteNia.clsGlobal.connectString);
            Assert.AreEqual(MyPcID(), ixteNia.clsGlobal.myPcID);
        }

        [Test]
        public void TimerIntervalFromIniIsClampedToOneMinute()
        {
            // Seconds become milliseconds: 90 gives "90000". 30 is below the minute and is raised
            // to "60000". The text "soon" is not a number and also gives "60000".
            WithIniLine("mngServiceTimerIntervalSeconds", "90", () => { Svc.clsGlobal.reloadParams(); Assert.AreEqual("90000", Svc.clsGlobal.adminQueueInterval); });
            WithIniLine("mngServiceTimerIntervalSeconds", "30", () => { Svc.clsGlobal.reloadParams(); Assert.AreEqual("60000", Svc.clsGlobal.adminQueueInterval); });
            WithIniLine("mngServiceTimerIntervalSeconds", "soon", () => { Svc.clsGlobal.reloadParams(); Assert.AreEqual("60000", Svc.clsGlobal.adminQueueInterval); });
        }

        [Test]
        public void StartUnderMonoServiceLogsParametersAndEveryControlCommand()
        {
            int pcID = MyPcID();
            // The value is deleted first, so the assertion below shows that constructing a
            // clsService writes it back as the test folder.
            Registry.LocalMachine.CreateSubKey(@"SOFTWARE\AccessControl\SecMngService\").DeleteValue("path", false);
            ((System.Timers.Timer)Field(new Svc.clsService(), "serviceTimer")).Stop();
            Assert.AreEqual(Dir, Registry.LocalMachine.OpenSubKey(@"SOFTWARE\AccessControl\SecMngService\").GetValue("path"));

            // Only log text written after this length belongs to this run. newLog cuts off
            // everything before it.
            int logged = Log("secMngServiceLog").Length;
            string lockFile = Path.Combine(Path.GetTempPath(), "secMngServiceTest.lock");
            // A lock file left by an earlier run is removed before mono-service is given that
            // path.
            File.Delete(lockFile);
            Process host = Start("mono-service", "--no-daemon -l:" + lockFile + " -d:" + Dir + " secMngService.exe");
            Func<string> newLog = () => Log("secMngServiceLog").Substring(logged);
            try
            {
                // Either line ending after "-- Start" is accepted. The log so far is the failure
                // message.
                Assert.IsTrue(WaitFor(() => newLog().Contains("-- Start\n") || newLog().Contains("-- Start\r"), 60), newLog());
                StringAssert.Contains("Start in:" + Dir + "  targetAppName:AccessControl", newLog());
                StringAssert.Contains("PcID:" + pcID, newLog());
                // The logged connect string has its password masked.
                StringAssert.Contains("Password=*****;", newLog());
                // Under mono-service, USR1 pauses the service and USR2 resumes it.
                Signal(host, "USR1");
                Assert.IsTrue(WaitFor(() => newLog().Contains("-- Pause"), 10));
                Signal(host, "USR2");
                Assert.IsTrue(WaitFor(() => newLog().Contains("-- Continue"), 10));
            }
            finally
            {
                // TERM is sent in finally, so the host stops even when an assertion fails. "--
                // Stop" is checked only after it exits.
                Signal(host, "TERM");
                host.WaitForExit(20000);
            }
            StringAssert.Contains("-- Stop", newLog());
        }

        [Test]
        public void QueueFileDeleteAutoLogonClearsWinlogonValues()
        {
            // Auto logon as a restart sets it up: the password goes to the LSA (its stand-in's folder), not to Winlogon.
            string lsa = Path.Combine(Dir, "lsa");
            // regAutoLogon writes the password as a file in this folder.
            Environment.SetEnvironmentVariable("WIN32_LSA_DIR", lsa);
            var action = new Svc.clsAction();
            // The user, password and auto-logon flag are private instance fields, so they are set
            // through reflection.
            Action<string, object> set = (name, value) => typeof(Svc.clsAction).GetField(name, System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance).SetValue(action, value);
            set("WinU", "someone");
            set("WinP", "secret");
            set("AutoLogin", true);
            Call(action, "regAutoLogon");
            RegistryKey winlogon = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\Microsoft\Windows NT\CurrentVersion\Winlogon");
            Assert.AreEqual("1", winlogon.GetValue("AutoAdminLogon"));
            Assert.IsNull(winlogon.GetValue("DefaultPassword"), "no password in clear text");
            // The password file holds the text as UTF-16 (Encoding.Unicode).
            Assert.AreEqual("secret", System.Text.Encoding.Unicode.GetString(File.ReadAllBytes(Path.Combine(lsa, "DefaultPassword"))));
            // The file is 11 minutes old, past the ten-minute wait. The blank lines around the
            // command are allowed.
            string file = QueueFile("serviceTest1.toDo", "\r\ndeleteAutoLogon\r\n", 11);

            Tick();

            Assert.IsFalse(File.Exists(file));
            Assert.IsTrue(File.Exists(Path.Combine(Dir, "serviceQueueIn", "filesDone", "servicetest1_Succeeded.Done")));
            winlogon = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\Microsoft\Windows NT\CurrentVersion\Winlogon");
            Assert.AreEqual("", winlogon.GetValue("DefaultUsername"));
            Assert.AreEqual("0", winlogon.GetValue("AutoAdminLogon"));
            // The stored password is emptied, not deleted: the file stays with length 0.
            Assert.AreEqual(0, new FileInfo(Path.Combine(lsa, "DefaultPassword")).Length);
        }

        [Test]
        public void QueueFileWaitsTenMinutesAndUnknownCommandFails()
        {
            // At 9 minutes the file is not yet due and stays after the tick. It is deleted so that
            // it cannot run on a later tick.
            string file = QueueFile("serviceTest2.toDo", "deleteAutoLogon", 9);
            Tick();
            Assert.IsTrue(File.Exists(file));
            File.Delete(file);

            // An unknown command is still taken from the queue, but it ends as _Failed.Done.
            file = QueueFile("serviceTest3.toDo", "formatDisk", 11);
            Tick();
            Assert.IsTrue(File.Exists(Path.Combine(Dir, "serviceQueueIn", "filesDone", "servicetest3_Failed.Done")));

            // A file without a command fails too, and no longer holds the queue.
            string done = Path.Combine(Dir, "serviceQueueIn", "filesDone", "servicetest4_Failed.Done");
            // An older .Done file is deleted first, so only this tick can make the assertion pass.
            File.Delete(done);
            QueueFile("serviceTest4.toDo", "\r\n\r\n", 11);
            Tick();
            Assert.IsTrue(File.Exists(done));
        }

        [Test]
        public void FirstTickCopiesNewIxteNia()
        {
            string newExe = Path.Combine(Dir, "newSecMngService", "ixteNia.exe");
            Directory.CreateDirectory(Path.GetDirectoryName(newExe));
            File.Copy(Path.Combine(Dir, "ixteNia.exe"), newExe, true);
            // A fixed write time marks the new copy, so the assertion below can tell that the file
            // in the test folder was replaced.
            File.SetLastWriteTime(newExe, new DateTime(2020, 1, 2));
            // Cleared so that this tick does the service's first-run work again.
            Svc.clsGlobal.runOnce = false;
            // A process whose command line names ixteNia.exe, at another path. The tick must end
            // it before it copies.
            Process running = Hold(Path.Combine(Path.GetTempPath(), "admin", "ixteNia.exe"));

            Tick();

            Assert.IsTrue(running.HasExited);
            Assert.AreEqual(new DateTime(2020, 1, 2), File.GetLastWriteTime(Path.Combine(Dir, "ixteNia.exe")));
            // The folder is removed so that later ticks find nothing to copy.
            Directory.Delete(Path.GetDirectoryName(newExe), true);
        }

        [Test]
        public void ActionRulesReadInfo1ParamsAndLastLogLines()
        {
            var action = new Svc.clsAction();
            // Info1 holds ';'-separated rules: some are bare words, some are name=value.
            typeof(Svc.clsAction).GetField("Info1", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance).SetValue(action, "begin;passive;log=3;end");
            Assert.IsTrue((bool)Call(action, "paramInString", "passive"));
            // "log" appears only as log=3, not as a bare word, so it does not count as present.
            Assert.IsFalse((bool)Call(action, "paramInString", "log"));
            Assert.AreEqual(3, Call(action, "paramValueFromString", "log", 25));
            // "lock" is absent, so the default 25 is returned.
            Assert.AreEqual(25, Call(action, "paramValueFromString", "lock", 25));

            string file = Path.Combine(Dir, "lastLines.txt");
            File.WriteAllText(file, "one\ntwo\n\nthree\nfour\n");
            // The last four lines are "two", "", "three" and "four". The blank one is left out,
            // and each line kept ends with Environment.NewLine.
            Assert.AreEqual("two" + Environment.NewLine + "three" + Environment.NewLine + "four" + Environment.NewLine, Call(action, "getTextLastLines", file, 4));
            Assert.AreEqual("", Call(action, "getTextLastLines", file + ".missing", 4));
            // A file with none of the expected lines gives an empty name.
            Assert.AreEqual("", Svc.clsGlobal.getInstallLogFileName(file));
        }

        static string QueueFile(string name, string text, int minutesOld)
        {
            string file = Path.Combine(Dir, "serviceQueueIn", name);
            Directory.CreateDirectory(Path.GetDirectoryName(file));
            File.WriteAllText(file, text);
            // The write time is set back by minutesOld. The service judges a file's age by it.
            File.SetLastWriteTime(file, DateTime.Now.AddMinutes(-minutesOld));
            return file;
        }
    }
}
