/*
 * Maps a VSVersion to a registry version string and uses it to test for an installation.
 * GetVersionString feeds both m_VsRegPath and GetExternalToolPath, which build a key path under
 * HKEY_CURRENT_USER that IsInstalled tries to open. The version given at construction is the only
 * state.
 */
using System;
using Microsoft.Win32;

namespace GarroRa
{
    public class VsHelperImp
    {


        #region enum
        public enum VSVersion
        {
            /// <summary>
            /// Declared order fixes each member's integer value, so eAS61 is 4 and eV2013 is 5;
            /// reordering or inserting members changes those values.
            /// </summary>
            eV2005, eV2008, eV2010, eV2012, eAS61, eV2013, eAS62, eAS70
        }
        #endregion

        #region membervaribles

        VSVersion m_eVersion;
        #endregion

        public VsHelperImp(VSVersion eVersion)
        {
            m_eVersion = eVersion;
        }


        public bool IsInstalled()
        {
           
            string toolsPath = GetExternalToolPath();

            try
            {
                // Opens the key with write access. A missing key yields null, and any exception,
                // such as denied access, is swallowed, so both cases end in false.
                using (RegistryKey key = Registry.CurrentUser)
                using (RegistryKey subkey = key.OpenSubKey(toolsPath,true))
                {
                    if (subkey != null)
                        return true;
                }
            }
            catch (Exception)
            {
            }

            return false;
        }



        public string m_VsRegPath
        {
            get
            {
                // Picks the vendor root by the version string's first character. For example,
                // eAS62 gives "6.2", so the full path becomes
                // Software\Atmel\AtmelStudio\6.2\FontAndColors, while "10.0" starts with neither
                // digit and goes under Microsoft.
                if (GetVersionString().IndexOf("6") == 0 || GetVersionString().IndexOf("7") == 0)
                    return "Software\\Atmel\\AtmelStudio";
                else
                    return "Software\\Microsoft\\VisualStudio";
            }
        }


        private string GetExternalToolPath()
        {
           
            string strVersion = GetVersionString();

            return m_VsRegPath + "\\" + strVersion + "\\" + "FontAndColors";
        }

        public string GetVersionString()
        {
            // Stays "9.0" for any value outside the listed cases, such as an integer cast to
            // VSVersion.
            string strVSVersion = "9.0";

            switch (m_eVersion)
            {
                case VSVersion.eV2005:
                    strVSVersion = "8.0";
                    break;
                case VSVersion.eV2008:
                    strVSVersion = "9.0";
                    break;
                case VSVersion.eV2010:
                    strVSVersion = "10.0";
                    break;
                case VSVersion.eV2012:
                    strVSVersion = "11.0";
                    break;
                case VSVersion.eV2013:
                    strVSVersion = "12.0";
                    break;
                case VSVersion.eAS61:
                    strVSVersion = "6.1";
                    break;
                case VSVersion.eAS62:
                    strVSVersion = "6.2";
                    break;
                case VSVersion.eAS70:
                    strVSVersion = "7.0";
                    break;
            }

            return strVSVersion;
        }
    }


}
