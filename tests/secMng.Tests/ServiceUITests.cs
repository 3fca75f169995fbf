using System;
using System.IO;
using NUnit.Framework;
using UI = secMngServiceUI;
using static secMng.Tests.TestSupport;

namespace secMng.Tests
{
    /// <summary>002 secMngServiceUI: start, parameters, the queue that the service fills, and the service watchdog.</summary>
    public class ServiceUITests
    {
        /// <summary>
        /// The UI helper's input queue in the test folder. The service writes into it and the
        /// helper reads from it.
        /// </summary>
        static string queue = Path.Combine(Dir, "serviceUIQueueIn");

        /// <summary>The service's rows of this PC run by its ticks, which hand them to the UI queue.</summary>
        static string[] ServiceWritesUiQueue(params object[][] rows)
        {
            // Both queue folders are emptied first, so the returned files come only from these
            // rows.
            new ServiceQueueTests().ClearQueue();
            Directory.CreateDirectory(Path.Combine(queue, "filesDone"));
            foreach (string f in Directory.GetFiles(queue)) File.Delete(f);
            foreach (string f in Directory.GetFiles(Path.Combine(queue, "filesDone"))) File.Delete(f);
            foreach (object[] row in rows)
            {
                // The first three items of each row are passed separately. The rest are extra
                // column/value pairs: { 2, "setupTest.exe", "/ui", "RunWithUI", true } leaves more
                // = { "RunWithUI", true }.
                object[] more = new object[row.Length - 3];
                Array.Copy(row, 3, more, 0, more.Length);
                // The row's position in the list is passed as the first argument.
                ServiceQueueTests.AddRow(Array.IndexOf(rows, row), (int)row[0], (string)row[1], (string)row[2], more);
                ServiceTests.Tick();
            }
            return Directory.GetFiles(queue, "serviceUI*.toDo");
        }

        /// <summary>The helper's queue timer ticks, run by the test instead of the timer.</summary>
        static void UiTicks(int count)
        {
            var main = new UI.clsMain();
            main.init();
            // The begin date is set to now so that the watchdog's ten-minute round is not due
            // during these ticks.
            UI.clsGlobal.runOnceBeginDate = DateTime.Now;
            for (int i = 0; i < count; i++)
            {
                ((System.Timers.Timer)Field(main, "queueTimer")).Stop();
                main.queueEvent(null, null);
            }
            ((System.Timers.Timer)Field(main, "queueTimer")).Stop();
        }

        static string Done(string toDo, string result)
        {
            return Path.Combine(queue, "filesDone", Path.GetFileNameWithoutExtension(toDo).ToLower() + "_" + result + ".Done");
        }

        [Test]
        public void QueueRunsAppStartAndLocksThePc()
        {
            string[] files = ServiceWritesUiQueue(new object[] { 2, "setupTest.exe", "/ui", "RunWithUI", true },
                                                  new object[] { 6, "", "", "Info1", ";lock;" });
            // Two rows give two queue files. Two ticks below must finish them both.
            Assert.AreEqual(2, files.Length);
            int logged = Log("secMngServiceUILog").Length;

            UiTicks(2);

            foreach (string f in files) Assert.IsTrue(File.Exists(Done(f, "Succeeded")), f);
            // setupTest.exe writes its arguments to setupTest.out, which shows that "/ui" reached
            // it.
            StringAssert.Contains("/ui", File.ReadAllText(Path.Combine(Dir, "setupTest.out")));
            StringAssert.Contains("Lock PC", Log("secMngServiceUILog").Substring(logged));
        }

        [Test]
        public void QueueMovesInstallBatBeforeItRunsAndFailsAMissingProgram()
        {
            string bat = Path.Combine(Dir, "InstallMngServiceUI.bat");
            // The .bat is a shell script that lists filesDone at the moment it runs.
            File.WriteAllText(bat, "#!/bin/sh\nls serviceUIQueueIn/filesDone > installBat.out\n");
            System.Diagnostics.Process.Start("chmod", "+x " + bat).WaitForExit();
            string[] files = ServiceWritesUiQueue(new object[] { 2, "InstallMngServiceUI.bat", "", "RunWithUI", true },
                                                  new object[] { 2, "missingProgram.exe", "", "RunWithUI", true, "FileNotInDir", true });
            // Sorted by name. The asserts below take files[0] as the install row and files[1] as
            // the missing program.
            Array.Sort(files);
            int logged = Log("secMngServiceUILog").Length;

            UiTicks(2);

            // The script may finish after the ticks return, so its output is awaited.
            Assert.IsTrue(WaitFor(() => File.Exists(Path.Combine(Dir, "installBat.out")), 10));
            // Its own _Succeeded.Done name is already in the listing, so the file was moved to
            // filesDone before the script ran.
            StringAssert.Contains(Path.GetFileName(Done(files[0], "Succeeded")), File.ReadAllText(Path.Combine(Dir, "installBat.out")));
            Assert.IsTrue(File.Exists(Done(files[1], "Failed")));
            // The program marked FileNotInDir is not in the folder. Its row fails and an
            // executeProcess error is logged.
            StringAssert.Contains("ERROR executeProcess", Log("secMngServiceUILog").Substring(logged));
        }

        [Test]
        public void TimerIntervalFromIniIsClampedAndDefaultsToNinetySeconds()
        {
            // 120 seconds gives "120000". 5 is raised to the one-minute floor, "60000". -1 gives
            // the default "90000".
            ServiceTests.WithIniLine("mngServiceUITimerIntervalSeconds", "120", () => { UI.clsGlobal.reloadParams(); Assert.AreEqual("120000", UI.clsGlobal.adminQueueInterval); });
            ServiceTests.WithIniLine("mngServiceUITimerIntervalSeconds", "5", () => { UI.clsGlobal.reloadParams(); Assert.AreEqual("60000", UI.clsGlobal.adminQueueInterval); });
            ServiceTests.WithIniLine("mngServiceUITimerIntervalSeconds", "-1", () => { UI.clsGlobal.reloadParams(); Assert.AreEqual("90000", UI.clsGlobal.adminQueueInterval); });
            Assert.AreEqual("AccessControl", UI.clsGlobal.targetAppName);
        }

        [Test]
        public void StartEndsAnOlderHelperLogsQueuePathAndKeepsRunning()
        {
            // An older helper held at another path. The new helper must end it when it starts.
            var older = Hold(Path.Combine(Path.GetTempPath(), "olderHelper", "secMngServiceUI.exe"));
            int logged = Log("secMngServiceUILog").Length;
            var helper = Start("mono", "secMngServiceUI.exe");
            try
            {
                // The logged queue path is joined with a backslash.
                Assert.IsTrue(WaitFor(() => Log("secMngServiceUILog").Substring(logged).Contains("QueuePath  -- " + Dir + @"\serviceUIQueueIn"), 30));
                Assert.IsTrue(older.HasExited);
                // Still running after two seconds, so the helper does not exit after start-up.
                Assert.IsFalse(helper.WaitForExit(2000));
            }
            finally { helper.Kill(); helper.WaitForExit(); if (!older.HasExited) older.Kill(); }
        }

        /// <summary>
        /// The watchdog acts on every second ten-minute round: with the service stopped, a newer
        /// newSecMngService exe is copied in, then reinstall and start are tried.
        /// </summary>
        [Test]
        public void WatchdogCopiesNewerServiceEveryTwentyMinutes()
        {
            // A folder of its own, with appPath pointing there, so the copy does not touch the
            // test folder's service.
            string folder = Path.Combine(Path.GetTempPath(), "watchdogTest");
            Directory.CreateDirectory(Path.Combine(folder, "newSecMngService"));
            File.Copy(Path.Combine(Dir, "secMngService.exe"), Path.Combine(folder, "secMngService.exe"), true);
            // This dll serves as the newer service, since its product version is higher (see the
            // last test).
            string newer = Path.Combine(Dir, "nunit.framework.dll");
            File.Copy(newer, Path.Combine(folder, "newSecMngService", "secMngService.exe"), true);
            string savedPath = UI.clsGlobal.appPath;
            UI.clsGlobal.appPath = folder;
            try
            {
                var main = new UI.clsMain();
                UI.clsGlobal.runEveryCount = 0;
                // Begun 5 minutes ago: no round is due, and the count stays 0.
                UI.clsGlobal.runOnceBeginDate = DateTime.Now.AddMinutes(-5);
                Call(main, "runEvery");
                Assert.AreEqual(0, UI.clsGlobal.runEveryCount);
                // At 11 minutes a round is due. The first one only counts to 1, and the old file
                // is still in place.
                UI.clsGlobal.runOnceBeginDate = DateTime.Now.AddMinutes(-11);
                Call(main, "runEvery");
                Assert.AreEqual(1, UI.clsGlobal.runEveryCount);
                Assert.AreNotEqual(new FileInfo(newer).Length, new FileInfo(Path.Combine(folder, "secMngService.exe")).Length);
                // The begin date is set again before each call. The second due round resets the
                // count to 0, copies the newer file, and logs a try to start the service.
                UI.clsGlobal.runOnceBeginDate = DateTime.Now.AddMinutes(-11);
                Call(main, "runEvery");
                Assert.AreEqual(0, UI.clsGlobal.runEveryCount);
                Assert.AreEqual(new FileInfo(newer).Length, new FileInfo(Path.Combine(folder, "secMngService.exe")).Length);
                StringAssert.Contains("Try to start service -- secMngService", File.ReadAllText(Directory.GetFiles(Path.Combine(folder, "Log"))[0]));
            }
            finally
            {
                // Restored in finally, so other tests see the test folder again.
                UI.clsGlobal.appPath = savedPath;
                Directory.Delete(folder, true);
            }
        }

        /// <summary>
        /// On Mono the service runs in mono-service: the watchdog starts it there when it is stopped
        /// (past the lock file that a killed service left) and leaves it alone while it runs.
        /// </summary>
        [Test]
        public void WatchdogStartsAStoppedServiceAndLeavesARunningOne()
        {
            // A host that the test before started comes up late (mono-service's script puts it in the
            // background): none may be seen for two seconds.
            Assert.IsTrue(WaitFor(() => !UI.clsGlobal.IsProcessExist("secMngService") && !WaitFor(() => UI.clsGlobal.IsProcessExist("secMngService"), 2), 30));
            // The lock file holds a process ID of a process that has been killed. The watchdog
            // must start the service anyway.
            string lockFile = Path.Combine(Path.GetTempPath(), "secMngService.lock");
            File.WriteAllText(lockFile, "99999");
            var main = new UI.clsMain();
            int logged = Log("secMngServiceLog").Length;
            // Count 1 with 11 minutes passed makes this the acting round.
            UI.clsGlobal.runEveryCount = 1;
            UI.clsGlobal.runOnceBeginDate = DateTime.Now.AddMinutes(-11);
            Call(main, "runEvery");
            try
            {
                Assert.IsTrue(WaitFor(() => Log("secMngServiceLog").Substring(logged).Contains("-- Start"), 60));
                UI.clsGlobal.runEveryCount = 1;
                UI.clsGlobal.runOnceBeginDate = DateTime.Now.AddMinutes(-11);
                Call(main, "runEvery");
                // With the service now running, the count set to 1 is still 1 after the round.
                Assert.AreEqual(1, UI.clsGlobal.runEveryCount);
            }
            finally { System.Diagnostics.Process.Start("kill", File.ReadAllText(lockFile).Trim()).WaitForExit(); }
        }

        [Test]
        public void IsNewerVersionNeedsBothFilesAndAHigherProductVersion()
        {
            var main = new UI.clsMain();
            string service = Path.Combine(Dir, "secMngService.exe"), newer = Path.Combine(Dir, "nunit.framework.dll");
            // True only when both files exist and the second one has the higher product version.
            Assert.IsTrue((bool)Call(main, "isNewerVersion", service, newer));
            Assert.IsFalse((bool)Call(main, "isNewerVersion", newer, service));
            Assert.IsFalse((bool)Call(main, "isNewerVersion", service, service));
            Assert.IsFalse((bool)Call(main, "isNewerVersion", Path.Combine(Dir, "missing.exe"), newer));
            string mono = Path.GetDirectoryName(typeof(object).Assembly.Location);
            // Versions are compared part by part, not as text: 3.5 beats 3.0 even though 594 is
            // less than 20107.
            Assert.IsTrue((bool)Call(main, "isNewerVersion", Path.Combine(mono, "System.Web.Mvc.dll"), Path.Combine(mono, "System.ServiceModel.Routing.dll")), "3.5.594.0 after 3.0.20107.0");
        }
    }
}
