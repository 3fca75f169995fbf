using System;
using System.IO;
using NUnit.Framework;
using UI = secMngServiceUI;
using static secMng.Tests.TestSupport;

namespace secMng.Tests
{
    /// <summary>002 secMngServiceUI: start, parameters and the service watchdog.</summary>
    public class ServiceUITests
    {
        [Test]
        public void TimerIntervalFromIniIsClampedAndDefaultsToNinetySeconds()
        {
            ServiceTests.WithIniLine("mngServiceUITimerIntervalSeconds", "120", () => { UI.clsGlobal.reloadParams(); Assert.AreEqual("120000", UI.clsGlobal.adminQueueInterval); });
            ServiceTests.WithIniLine("mngServiceUITimerIntervalSeconds", "5", () => { UI.clsGlobal.reloadParams(); Assert.AreEqual("60000", UI.clsGlobal.adminQueueInterval); });
            ServiceTests.WithIniLine("mngServiceUITimerIntervalSeconds", "-1", () => { UI.clsGlobal.reloadParams(); Assert.AreEqual("90000", UI.clsGlobal.adminQueueInterval); });
            Assert.AreEqual("AccessControl", UI.clsGlobal.targetAppName);
        }

        [Test]
        public void StartLogsQueuePathAndKeepsRunning()
        {
            int logged = Log("secMngServiceUILog").Length;
            var helper = Start("mono", "secMngServiceUI.exe");
            try
            {
                Assert.IsTrue(WaitFor(() => Log("secMngServiceUILog").Substring(logged).Contains("QueuePath  -- " + Dir + @"\serviceUIQueueIn"), 30));
                Assert.IsFalse(helper.WaitForExit(2000));
            }
            finally { helper.Kill(); helper.WaitForExit(); }
        }

        /// <summary>
        /// The watchdog acts on every second ten-minute round. Mono's ServiceController cannot read
        /// a status, which the code takes for "not installed": a newer newSecMngService exe is
        /// copied in, then install and start are tried.
        /// </summary>
        [Test]
        public void WatchdogCopiesNewerServiceEveryTwentyMinutes()
        {
            string folder = Path.Combine(Path.GetTempPath(), "watchdogTest");
            Directory.CreateDirectory(Path.Combine(folder, "newSecMngService"));
            File.Copy(Path.Combine(Dir, "secMngService.exe"), Path.Combine(folder, "secMngService.exe"), true);
            string newer = Path.Combine(Dir, "nunit.framework.dll");
            File.Copy(newer, Path.Combine(folder, "newSecMngService", "secMngService.exe"), true);
            string savedPath = UI.clsGlobal.appPath;
            UI.clsGlobal.appPath = folder;
            try
            {
                var main = new UI.clsMain();
                UI.clsGlobal.runEveryCount = 0;
                UI.clsGlobal.runOnceBeginDate = DateTime.Now.AddMinutes(-5);
                Call(main, "runEvery");
                Assert.AreEqual(0, UI.clsGlobal.runEveryCount);
                UI.clsGlobal.runOnceBeginDate = DateTime.Now.AddMinutes(-11);
                Call(main, "runEvery");
                Assert.AreEqual(1, UI.clsGlobal.runEveryCount);
                Assert.AreNotEqual(new FileInfo(newer).Length, new FileInfo(Path.Combine(folder, "secMngService.exe")).Length);
                UI.clsGlobal.runOnceBeginDate = DateTime.Now.AddMinutes(-11);
                Call(main, "runEvery");
                Assert.AreEqual(0, UI.clsGlobal.runEveryCount);
                Assert.AreEqual(new FileInfo(newer).Length, new FileInfo(Path.Combine(folder, "secMngService.exe")).Length);
                StringAssert.Contains("Try to install service -- secMngService", File.ReadAllText(Directory.GetFiles(Path.Combine(folder, "Log"))[0]));
            }
            finally
            {
                UI.clsGlobal.appPath = savedPath;
                Directory.Delete(folder, true);
            }
        }

        [Test]
        public void IsNewerVersionNeedsBothFilesAndAHigherProductVersion()
        {
            var main = new UI.clsMain();
            string service = Path.Combine(Dir, "secMngService.exe"), newer = Path.Combine(Dir, "nunit.framework.dll");
            Assert.IsTrue((bool)Call(main, "isNewerVersion", service, newer));
            Assert.IsFalse((bool)Call(main, "isNewerVersion", newer, service));
            Assert.IsFalse((bool)Call(main, "isNewerVersion", service, service));
            Assert.IsFalse((bool)Call(main, "isNewerVersion", Path.Combine(Dir, "missing.exe"), newer));
        }
    }
}
