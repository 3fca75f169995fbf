/*
 * Reads, writes and deletes single string values under one key in HKEY_LOCAL_MACHINE. The
 * constructor picks the key path from a type code. The caller then sets the public key field (the
 * value name) and the value field before calling write, delete or Read, so one instance can serve
 * several values under the same path.
 */
using System;
using Microsoft.Win32;
namespace secMngService
{
    class clsRegistry
    {
        #region Variables
        /// <summary>
        /// Stored as text, because write converts it with Convert.ToString, so a null value is
        /// written as an empty string.
        /// </summary>
        public object value;
        RegistryKey baseRegistryKey = Registry.LocalMachine;
        string keyWinLogon = @"SOFTWARE\Microsoft\Windows NT\CurrentVersion\Winlogon";
        string keySetupTool32 = @"SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\{code:setname}_is1";
        string keySetupTool64 = @"SOFTWARE\Wow6432Node\Microsoft\Windows\CurrentVersion\Uninstall\{code:setname}_is1";
        /// <summary>
        /// Default path, kept by the parameterless constructor and by any type code outside 1 to 4.
        /// </summary>
        string keyPath = @"SOFTWARE\AccessControl\SecMngService\";
        string keyPathAm5 = @"SOFTWARE\AccessControl\MainApp\";
        string keyRunOnStartup = @"SOFTWARE\Microsoft\Windows\CurrentVersion\Run\";
        public string key = string.Empty;
        public enum RegistryType
        {
            LocalMachine_SoftwareMicrosoftWindowsCurrentVersionUninstallSetupShort32BitR1 = 2,
            LocalMachine_SoftwareMicrosoftWindowsNTCurrentVersionWinlogon = 3,
            LocalMachine_SoftwareMicrosoftWindowsCurrentVersionRun = 4
        }
        #endregion

        #region Constructors
        public clsRegistry()
        {
        }
        public clsRegistry(int keyType)
        {
            if (keyType == 1)
                keyPath = keyPathAm5;//KeyPath = Key for MainApplications.
            else if (keyType == 2)
            {
                // A pointer size of 4 bytes means a 32-bit process; a 64-bit process names the
                // Wow6432Node path directly.
                bool is32bit = IntPtr.Size == 4;
                if (is32bit)
                    keyPath = keySetupTool32;//KeyPath = Key for Win32 Setuptool
                else
                    keyPath = keySetupTool64;//KeyPath = Key for Win64 Setuptool
            }
            else if (keyType == 3)
                keyPath = keyWinLogon;//KeyPath = Key for Winlogon.
            else if (keyType == 4)
                keyPath = keyRunOnStartup;
        }
        #endregion

        #region Methods
        /// <summary>
        /// Write
        /// </summary>
        public void write()
        {
            RegistryKey baseRegistryKey = Registry.LocalMachine;
            // CreateSubKey creates any missing part of the path before opening it for writing.
            RegistryKey sk = baseRegistryKey.CreateSubKey(keyPath);
            sk.SetValue(key, Convert.ToString(value), RegistryValueKind.String);
            sk.Close();
        }
        /// <summary>
        /// Delete: removes the value named key, if it is there.
        /// </summary>
        public void delete()
        {
            RegistryKey sk = Registry.LocalMachine.CreateSubKey(keyPath);
            // Passing false means a missing value is ignored instead of throwing.
            sk.DeleteValue(key, false);
            sk.Close();
        }
        /// <summary>
        /// Read
        /// </summary>
        public string Read()
        {
            RegistryKey baseRegistryKey = Registry.LocalMachine;
            RegistryKey sk = baseRegistryKey.OpenSubKey(keyPath);
            if (sk == null) return null;
            // The registry matches value names case-insensitively, so upper-casing still finds the
            // value; a stored value that is not a string makes the cast throw.
            string ret = (string)sk.GetValue(key.ToUpper());
            sk.Close();
            return ret;
        }
        #endregion
    }
}
