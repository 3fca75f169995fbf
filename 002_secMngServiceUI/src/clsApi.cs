/*
 * Wraps two Windows API calls, one that locks the workstation and one that resolves the all-users
 * startup folder through the shell.
 */
using System;
using System.Runtime.InteropServices;
using System.Text;

namespace secMngServiceUI
{
    class clsApi
    {
        [DllImport("user32.dll")]
        public static extern void LockWorkStation();

        [DllImport("shell32.dll")]
        static extern bool SHGetSpecialFolderPath(IntPtr hwndOwner, [Out] StringBuilder lpszPath, int nFolder, bool fCreate);
        const Int32 CSIDL_COMMON_STARTMENU = 0x0016;  // All Users\Start Menu
        const Int32 CSIDL_ALTSTARTUP = 0x001d;  // non localized startup
        const Int32 CSIDL_COMMON_ALTSTARTUP = 0x001e;  // non localized common startup
        const Int32 CSIDL_COMMON_STARTUP = 0x0018;  // All Users\Startup


        /// <summary>
        /// Returns the common startup folder path. fCreate is false, so a missing folder is not
        /// created. The shell call's return value is ignored, so on failure the result is whatever
        /// the buffer holds.
        /// </summary>
        public static string getStartUpFolder()
        {
            // 260 characters is the classic Windows maximum path length, which the shell function
            // expects the buffer to hold.
            StringBuilder sb = new StringBuilder(260);
            SHGetSpecialFolderPath(IntPtr.Zero, sb, CSIDL_COMMON_STARTUP, false);
            string strFolder = sb.ToString();
            return strFolder;
        }

        public static void LockPc()
        {
            LockWorkStation();
        }
    }
}
