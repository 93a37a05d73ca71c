using System;
using System.IO;
using System.Reflection;
using System.Xml.Serialization;

namespace Visual.Micro.Debugger.Extensions
{
    /// <summary>
    /// Base of a visualization's user settings: XML-serialized to SettingsFilename in the
    /// persistence folder (the extension's user settings folder). Subclasses OR bits into
    /// ChangedFlags as their properties change; each newly set bit raises PropertyChanged at once,
    /// unless the event is switched off.
    /// </summary>
    [Serializable]
    public class Settings
    {
        private int changedFlags;
        private bool propertyChangeEventEnabled = true;
        private string persistenceFolder;

        [XmlIgnore]
        public int ChangedFlags
        {
            get { return changedFlags; }
            set
            {
                bool newBits = (value & ~changedFlags) != 0;
                changedFlags = value;
                if (newBits) RaisePropertyChangeEvent(this, value);
            }
        }

        [XmlIgnore]
        public string WindowName { get; set; }

        [XmlIgnore]
        public string SettingsFilename { get; set; }

        /// <summary>Without a folder set, settings live in the user's local application data.</summary>
        [XmlIgnore]
        public string SettingsFullFileName
        {
            get
            {
                return Path.Combine(persistenceFolder ?? Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
                    SettingsFilename ?? GetType().Name + ".xml");
            }
        }

        public event EventHandler<SettingsPropertyChangedEventArgs> PropertyChanged;

        public void SetPersistenceFolder(string folder)
        {
            persistenceFolder = folder;
        }

        public virtual void InitializeToEmpty()
        {
        }

        /// <summary>
        /// Replaces every serialized member of this instance with the one stored in the file,
        /// through the property setters, so the changed flags mark what differs. A missing or
        /// unreadable file gives empty settings. No event is raised while the values are copied.
        /// </summary>
        public virtual void Load()
        {
            object loaded = null;
            try
            {
                using (FileStream s = File.OpenRead(SettingsFullFileName))
                    loaded = new XmlSerializer(GetType()).Deserialize(s);
            }
            catch (Exception ex) when (ex is IOException || ex is UnauthorizedAccessException || ex is InvalidOperationException)
            {
            }
            if (loaded == null)
            {
                InitializeToEmpty();
                return;
            }

            bool wasEnabled = propertyChangeEventEnabled;
            propertyChangeEventEnabled = false;
            try
            {
                foreach (FieldInfo f in GetType().GetFields(BindingFlags.Public | BindingFlags.Instance))
                    if (!f.IsInitOnly && !f.IsDefined(typeof(XmlIgnoreAttribute), true))
                        f.SetValue(this, f.GetValue(loaded));
                foreach (PropertyInfo p in GetType().GetProperties(BindingFlags.Public | BindingFlags.Instance))
                    if (p.CanRead && p.GetSetMethod() != null && p.GetIndexParameters().Length == 0 && !p.IsDefined(typeof(XmlIgnoreAttribute), true))
                        p.SetValue(this, p.GetValue(loaded, null), null);
            }
            finally
            {
                propertyChangeEventEnabled = wasEnabled;
            }
        }

        public void Save()
        {
            string file = SettingsFullFileName;
            Directory.CreateDirectory(Path.GetDirectoryName(file));
            using (FileStream s = File.Create(file))
                new XmlSerializer(GetType()).Serialize(s, this);
        }

        public void RaisePropertyChangeEvent(object sender, int flags)
        {
            if (propertyChangeEventEnabled)
                PropertyChanged?.Invoke(sender, new SettingsPropertyChangedEventArgs(flags));
        }

        public void ResetPropertyChangedFlags()
        {
            changedFlags = 0;
        }

        /// <summary>
        /// Switches PropertyChanged on or off; switching on with raisePendingChanges raises the
        /// flags collected meanwhile.
        /// </summary>
        public void EnablePropertyChangeEvent(bool enable, bool raisePendingChanges)
        {
            propertyChangeEventEnabled = enable;
            if (enable && raisePendingChanges && changedFlags != 0)
                RaisePropertyChangeEvent(this, changedFlags);
        }
    }

    public class SettingsPropertyChangedEventArgs : EventArgs
    {
        public int Flags;

        public SettingsPropertyChangedEventArgs(int flags)
        {
            Flags = flags;
        }
    }
}
