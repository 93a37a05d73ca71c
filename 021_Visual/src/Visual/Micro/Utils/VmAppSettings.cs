/*
 * Keeps program settings in an XmlDocument whose root element is Settings, read from and written
 * to a Settings.xml file. The constructor chooses the file, Load must run before any getter,
 * setter or Save, because until then the document is null. Values are stored either as element
 * text reached by a path under the root, or as key elements with name and value attributes read by
 * GetWinRegProperty. Save writes back to the chosen file when it exists, otherwise to the common
 * folder and then the user folder, ignoring every failure.
 */
#region

using System;
using System.IO;
using System.Xml;

#endregion

namespace Visual.Micro.Utils
{
    /// <summary>
    ///     This class persists common program settings such as window position.
    ///     The settings are kept in Settings.xml, in the user's local application data
    ///     folder if it exists there, otherwise in the common application data folder.
    /// </summary>
    public class VmAppSettings
    {
        private XmlDocument settings;
        private string settingsFile;
        private string settingsFileCommon;
        private string settingsFileUser;

        /// <summary>
        ///     Construct a new VmAppSettings
        /// </summary>
        public VmAppSettings()
        {
            settingsFileUser = System.Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) + @"\TorveZa\Settings.xml";
            settingsFileCommon = System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + @"\TorveZa\Settings.xml";
            // The user copy wins only if it already exists when the object is constructed.
            if (File.Exists(settingsFileUser))
                settingsFile = settingsFileUser;
            else
                settingsFile = settingsFileCommon;
        }

        public void Load()
        {
            try
            {
                settings = new XmlDocument();
                // Clearing the resolver stops the loader from fetching external DTDs or entities.
                settings.XmlResolver = null;
                settings.Load(settingsFile);
            }
            catch (Exception)
            {
            }

            // A missing or unreadable file is ignored by the catch above; adding the root here
            // lets SetProperty append children afterwards.
            if (settings.SelectSingleNode("/Settings") == null)
                settings.AppendChild(settings.CreateElement("Settings"));
        }

        public void Save()
        {
            try
            {
                try
                {
                    // When the chosen file exists it is overwritten in place; if that save throws,
                    // the code falls through to the folder attempts below.
                    if (File.Exists(settingsFile))
                    {
                        settings.Save(settingsFile);
                        return;
                    }
                }
                catch
                {
                }

                string comfile = "";
                string path = "";
                try
                {
                    comfile = settingsFileCommon;
                    path = Path.GetDirectoryName(comfile);
                    if (!Directory.Exists(path))
                        Directory.CreateDirectory(path);

                    settings.Save(comfile);
                }
                catch
                {
                    // Runs only if writing to the common folder failed, e.g. for lack of
                    // permission.
                    comfile = settingsFileUser;
                    path = Path.GetDirectoryName(comfile);
                    if (!Directory.Exists(path))
                        Directory.CreateDirectory(path);

                    settings.Save(comfile);
                }
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        ///     Searches the settings for a given setting.
        /// </summary>
        public string GetProperty(string section_name, string name)
        {
            // Returns the text of the first element at /Settings/section/name, or null when there
            // is none.
            XmlNode node = settings.SelectSingleNode("/Settings/" + section_name + "/" + name);

            if (node == null)
                return null;

            return node.InnerText;
        }

        public string GetStringProperty(string name)
        {
            string r = GetProperty(name);
            // Both a missing element and empty text come back as "".
            if (string.IsNullOrEmpty(r))
                r = "";
            return r;
        }

        public string GetProperty(string name)
        {
            XmlNode node = settings.SelectSingleNode("/Settings/" + name);


            if (node == null)
                return null;

            return node.InnerText;
        }

        /// <summary>
        ///     Searches the settings for a given setting.
        /// </summary>
        public object GetWinRegProperty(string sSection, string sName, object oDefault)
        {
            // Matches elements such as key with name="Left" and value="100" inside the given
            // section.
            XmlNode node = settings.SelectSingleNode("/Settings/" + sSection + "/key[@name='" + sName + "']");

            // A missing key returns "" for a string default and null for any other default, not
            // oDefault.
            if (node == null && oDefault is String)
                return "";
            if (node == null)
                return null;
            XmlAttribute att = node.Attributes["value"];
            if (att == null) return null;

            string s = att.InnerText;

            // oDefault is returned only when the key exists and its value attribute is empty.
            if (string.IsNullOrEmpty(s))
                return oDefault;

            if (oDefault is bool)
            {
                // Substring tests, so "True", "yes" and even "10" all give true; "true" and "yes"
                // ignore case.
                if (s.ToLower().IndexOf("true") != -1 || s.IndexOf("1") != -1 || !(s.ToLower().IndexOf("yes") == -1))
                    return true;

                return false;
            }

            if (oDefault is Int16)
            {
                Int16 i16 = 0;
                // A value that does not parse gives 0 rather than the default, e.g. "abc" with an
                // Int16 default returns 0.
                Int16.TryParse(s, out i16);
                return i16;
            }

            if (oDefault is Int32)
            {
                Int32 i32 = 0;
                Int32.TryParse(s, out i32);
                return i32;
            }

            if (oDefault is Int64)
            {
                Int64 i64 = 0;
                Int64.TryParse(s, out i64);
                return i64;
            }

            if (oDefault is UInt32)
            {
                UInt32 u32 = 0;
                UInt32.TryParse(s, out u32);
                return u32;
            }

            // Defaults of any other type get the raw attribute string.
            return s;
        }

        /// <summary>
        /// Updates an existing element found by path, or otherwise creates a direct child of the
        /// root named by name.
        /// </summary>
        public void SetProperty(string name, string value)
        {
            XmlNode node = settings.SelectSingleNode("/Settings/" + name);

            if (node != null)
                node.InnerText = value;
            else
            {
                node = settings.CreateNode(XmlNodeType.Element, name, null);
                node.InnerText = value;

                // The absolute path resolves to the root element itself, so the new node becomes
                // its child.
                settings.DocumentElement.SelectSingleNode("/Settings")
                    .AppendChild(node);
            }
        }
    }
}
