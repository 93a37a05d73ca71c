/*
 * Finds the user hives under HKEY_USERS that contain a given key, then writes a value into that
 * key for each of them. GetUsersWhereKeyExists fills existedNames, and UpdateKeyForUsers and the
 * VsHelper methods loop over that list, so it must be called first on the same instance. The
 * static helpers open a user's hive, or a key inside it, using the 64-bit registry view on a
 * 64-bit OS and the 32-bit view otherwise.
 */
using System;
using Microsoft.Win32;
using GarroRa;

namespace GarroRa
{
    class RegHelper
    {
        /// <summary>
        /// Holds the names of hives (subkeys of HKEY_USERS) in which the last search found its key.
        /// Each search replaces the list rather than adding to it.
        /// </summary>
        internal System.Collections.Generic.List<string> existedNames;

        public RegHelper()
        {
            existedNames = new System.Collections.Generic.List<string>();
        }

        internal System.Collections.Generic.List<string> GetUsersWhereKeyExists(string Key)
        {
            existedNames = new System.Collections.Generic.List<string>();
            RegistryKey hklMachineUsers = GetUsersKey();

            foreach (var name in hklMachineUsers.GetSubKeyNames())
            {
                // Key is relative to each hive. OpenSubKey returns null when the key is absent, so
                // that hive is left out.
                var registryKey = hklMachineUsers.OpenSubKey(name + "\\" + Key);
                if (registryKey != null)
                {
                    existedNames.Add(name);
                    registryKey.Close();
                }
            }

            hklMachineUsers.Close();
            // Returns the field itself, so the caller's list and existedNames are the same object.
            return existedNames;
        }


        /// <summary>
        /// Writes value under regPath for every hive in existedNames. With an empty list, nothing
        /// is written.
        /// </summary>
        internal void UpdateKeyForUsers(string regPath, string regName, string value)
        {
            RegistryKey hklMachineUsers = GetUsersKey();
            foreach (var exist in existedNames)
            {
                var user = GetUserKey(exist);
                SetRegValue(user, regPath, regName, value, RegistryValueKind.String);
                user.Close();
            }

            hklMachineUsers.Close();
        }

        private void SetRegValue(RegistryKey hkml, string regPath, string regName, object newRegValue, RegistryValueKind valueKind)
        {
            try
            {
                // The key is opened writable. A missing key is reported through alert and not
                // created, and exceptions are reported rather than rethrown.
                using (RegistryKey reg = hkml.OpenSubKey(regPath, true))
                {
                    if (reg != null)
                    {
                        reg.SetValue(regName, newRegValue, valueKind);
                        reg.Close();
                    }
                    else
                    {
                        AddinInstaller.alert(string.Format("Registry Key not found {0}, {1}", regName, regPath));
                    }
                }
            }
            catch (Exception ex)
            {
                AddinInstaller.alert(string.Format("Unable to write registry {0}, {1}\r\n{2}", regName, regPath, ex.ToString()));
            }
        }


        /// <summary>
        /// Both the key and the value must exist. A missing one makes OpenSubKey or GetValue return
        /// null, and the chained call then throws.
        /// </summary>
        internal static string GetKeyPropValueOfUser(string name, string key, string propertyname)
        {
            var user = GetUserKey(name);
            RegistryKey keyAckBin = user.OpenSubKey(key);
            string bin = keyAckBin.GetValue(propertyname).ToString();
            keyAckBin.Close();
            user.Close();
            return bin;
        }

        /// <summary>
        /// Returns null when the key is missing. The caller gets an open key and is responsible for
        /// closing it.
        /// </summary>
        internal static RegistryKey GetKeyOfUser(string name, string key)
        {
            var user = GetUserKey(name);
            var keyAckBin = user.OpenSubKey(key);
            return keyAckBin;
        }

        internal static RegistryKey GetUserKey(string name)
        {
            var hklMachineUsers = GetUsersKey();
            var user = hklMachineUsers.OpenSubKey(name);
            return user;
        }

        internal static RegistryKey GetCurrentUserKey()
        {
            RegistryKey hkml;
            // Naming the view explicitly makes a 32-bit process on a 64-bit OS read the 64-bit
            // registry instead of the redirected one.
            if (Environment.Is64BitOperatingSystem)
            {
                hkml = RegistryKey.OpenBaseKey(RegistryHive.CurrentUser, RegistryView.Registry64);
            }
            else
            {
                hkml = RegistryKey.OpenBaseKey(RegistryHive.CurrentUser, RegistryView.Registry32);
            }

            return hkml;
        }

        internal static RegistryKey GetUsersKey()
        {
            RegistryKey hkml;
            if (Environment.Is64BitOperatingSystem)
            {
                hkml = RegistryKey.OpenBaseKey(RegistryHive.Users, RegistryView.Registry64);
            }
            else
            {
                hkml = RegistryKey.OpenBaseKey(RegistryHive.Users, RegistryView.Registry32);
            }

            return hkml;
        }

        /// <summary>
        /// Creates parentKeyPath\subKeyName only when it is absent and the parent opens writable. A
        /// missing parent does nothing.
        /// </summary>
        private void CreateSubkeyIfNotExists(RegistryKey hkml, string parentKeyPath, string subKeyName)
        {
            try
            {
                string subKeyPath = parentKeyPath + "\\" + subKeyName;

                bool bAllocateKey = true;
                using (RegistryKey reg = hkml.OpenSubKey(subKeyPath))
                {
                    if (null == reg)
                    {
                        // bAllocateKey ends false exactly when the subkey is missing, and that is
                        // the case that creates it below.
                        bAllocateKey = false;
                    }
                    else
                    {
                        // we opened sub key, it's already exist
                    }
                }

                if (!bAllocateKey)
                {
                    using (RegistryKey reg = hkml.OpenSubKey(parentKeyPath, true))
                    {
                        if (null != reg)
                        {
                            reg.CreateSubKey(subKeyName);
                            reg.Close();
                        }
                        else
                        {
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                GarroRa.AddinInstaller.alert("error creating sub key if not exists \r\n" + ex.ToString());
            }
        }
    }
}
