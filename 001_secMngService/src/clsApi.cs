using System;
using System.Runtime.InteropServices;
using System.Text;

namespace secMngService
{
    class clsApi
    {
        [DllImport("user32.dll")]
        public static extern void LockWorkStation();
        private const int CSIDL_COMMON_STARTMENU = 0x16;  // Start Menu Folder - All Users
        private const int CSIDL_ALTSTARTUP = 29;
        private const int CSIDL_COMMON_ALTSTARTUP = 30; // All Users\Startup
        // get common startup folder
        [DllImport("shell32.dll")]
        private static extern bool SHGetSpecialFolderPath(IntPtr hwndOwner,
            [Out] StringBuilder lpszPath, int nFolder, bool fCreate);

        /// <summary>
        /// Returns the All Users alternate startup folder. The 260-character buffer matches
        /// MAX_PATH. The call's result is ignored, so a failure yields an empty string.
        /// </summary>
        public static string getStartUpFolder()
        {
            StringBuilder dir = new StringBuilder(260);
            SHGetSpecialFolderPath(IntPtr.Zero, dir, CSIDL_COMMON_ALTSTARTUP, false);
            string s = dir.ToString();
            return s;
        }
        public static void LockPc()
        {
            LockWorkStation();
        }
    }
}
