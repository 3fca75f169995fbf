// Test data: the setup program (and any program) that the tests' queue rows run. It records its
// arguments in setupTest.out in its working folder and leaves the logs that a real setup leaves:
// Log\setupShortLog.txt with its tmpDir line and the end mark (left out with /FAIL), and
// "Setup Log <date> #001.txt" in that tmpDir. /WAIT makes it run 4 seconds, /HOLD 120 seconds (a
// program that keeps running).
using System;
using System.IO;
using System.Threading;

static class Program
{
    static void Main(string[] args)
    {
        string line = string.Join(" ", args);
        File.AppendAllText("setupTest.out", line + Environment.NewLine);
        if (line.Contains("/WAIT")) Thread.Sleep(4000);
        if (line.Contains("/HOLD")) Thread.Sleep(120000);
        string tmpDir = Path.Combine(Path.GetTempPath(), "setupTestTmp");
        Directory.CreateDirectory(tmpDir);
        File.WriteAllText(Path.Combine(tmpDir, "Setup Log " + DateTime.Now.ToString("yyyy-MM-dd") + " #001.txt"), "Setup log of " + line + Environment.NewLine);
        Directory.CreateDirectory("Log");
        File.WriteAllText(Path.Combine("Log", "setupShortLog.txt"), "tmpDir=" + tmpDir + "\\is-1.tmp" + Environment.NewLine
            + "Setup: " + line + Environment.NewLine + (line.Contains("/FAIL") ? "" : "#$Setup End$#" + Environment.NewLine));
    }
}
