// Stand-in for the Windows Script Host COM library (IWshRuntimeLibrary), a host that Linux lacks.
// Only the members that secMngService's createShortCut calls: the shortcut is saved as a small
// text file holding its target, working folder and arguments.
using System.IO;

namespace IWshRuntimeLibrary
{
    public interface IWshShortcut
    {
        string TargetPath { get; set; }
        string WorkingDirectory { get; set; }
        string Arguments { get; set; }
        void Save();
    }

    public class WshShellClass
    {
        public object CreateShortcut(string pathLink)
        {
            return new Shortcut { FullName = pathLink };
        }

        class Shortcut : IWshShortcut
        {
            public string FullName;
            public string TargetPath { get; set; }
            public string WorkingDirectory { get; set; }
            public string Arguments { get; set; }
            public void Save()
            {
                File.WriteAllLines(FullName, new[] { TargetPath, WorkingDirectory, Arguments });
            }
        }
    }
}
