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
        private const int CSIDL_COMMON_ALTSTARTUP = 30; // non localized All Users\Startup
        private const int CSIDL_COMMON_STARTUP = 0x18; // All Users\Startup
        // get common startup folder
        [DllImport("shell32.dll")]
        private static extern bool SHGetSpecialFolderPath(IntPtr hwndOwner,
            [Out] StringBuilder lpszPath, int nFolder, bool fCreate);

        /// <summary>
        /// Returns the All Users startup folder. The 260-character buffer matches
        /// MAX_PATH. The call's result is ignored, so a failure yields an empty string.
        /// </summary>
        public static string getStartUpFolder()
        {
            StringBuilder dir = new StringBuilder(260);
            SHGetSpecialFolderPath(IntPtr.Zero, dir, CSIDL_COMMON_STARTUP, false);
            string s = dir.ToString();
            return s;
        }
        public static void LockPc()
        {
            LockWorkStation();
        }

        [StructLayout(LayoutKind.Sequential)]
        private struct LSA_UNICODE_STRING
        {
            public ushort Length;
            public ushort MaximumLength;
            [MarshalAs(UnmanagedType.LPWStr)] public string Buffer;
        }
        [StructLayout(LayoutKind.Sequential)]
        private struct LSA_OBJECT_ATTRIBUTES
        {
            public int Length;
            public IntPtr RootDirectory;
            public IntPtr ObjectName;
            public int Attributes;
            public IntPtr SecurityDescriptor;
            public IntPtr SecurityQualityOfService;
        }
        private const int POLICY_CREATE_SECRET = 0x20;
        [DllImport("advapi32.dll")]
        private static extern int LsaOpenPolicy(IntPtr SystemName, ref LSA_OBJECT_ATTRIBUTES ObjectAttributes, int DesiredAccess, out IntPtr PolicyHandle);
        [DllImport("advapi32.dll")]
        private static extern int LsaStorePrivateData(IntPtr PolicyHandle, ref LSA_UNICODE_STRING KeyName, ref LSA_UNICODE_STRING PrivateData);
        [DllImport("advapi32.dll")]
        private static extern int LsaClose(IntPtr PolicyHandle);

        /// <summary>
        /// Keeps the automatic logon password as the LSA secret DefaultPassword, where Winlogon
        /// reads it, and not as clear text in the registry. An empty password clears it.
        /// </summary>
        public static bool storeAutoLogonPassword(string oPassword)
        {
            LSA_OBJECT_ATTRIBUTES attributes = new LSA_OBJECT_ATTRIBUTES();
            IntPtr policy;
            if (LsaOpenPolicy(IntPtr.Zero, ref attributes, POLICY_CREATE_SECRET, out policy) != 0) return false;
            LSA_UNICODE_STRING keyName = lsaString("DefaultPassword");
            LSA_UNICODE_STRING data = lsaString(oPassword);
            int status = LsaStorePrivateData(policy, ref keyName, ref data);
            LsaClose(policy);
            return status == 0;
        }
        private static LSA_UNICODE_STRING lsaString(string oText)
        {
            LSA_UNICODE_STRING ret = new LSA_UNICODE_STRING();
            ret.Buffer = oText;
            ret.Length = (ushort)(oText.Length * 2);
            ret.MaximumLength = (ushort)(ret.Length + 2);
            return ret;
        }
    }
}
