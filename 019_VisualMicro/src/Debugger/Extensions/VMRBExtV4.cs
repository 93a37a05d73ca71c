/*
 * Base classes for debugger visualization extensions, one built on a UserControl and one on a
 * Form, with the same hooks. Through IVisualizationExtensionBase, the host calls NotifyDebugInit
 * to hand over the program settings, the extension's assembly info and a runtime package object.
 * As debugging proceeds it calls SetDebugState and SetExpressionValues. Each call is wrapped in
 * event args and raised on a protected event that subclasses subscribe to. An expression value may
 * hold several instances separated by ':', which the static helper and the args class split into
 * arrays, and config settings are looked up by name under the extension's ConfigSettings node.
 */
using System;
using System.Drawing;
using System.IO;
using System.Windows.Forms;
using System.Xml;
using Visual.Micro.ProgramConfiguration;

namespace Visual.Micro.Debugger.Extensions
{
    /// <summary>
    /// UserControl variant. Subclasses subscribe to the protected events and read the members that
    /// are set at init.
    /// </summary>
    public class MicroDebugDataVisualizationControlBase : UserControl, IVisualizationExtensionBase
    {
        #region Fields

        private ProgramSettingsReader _programSettings;
        private MicroDebugDataExtensionAssemblyInfo _extAssembInfo;


        #endregion

        #region Public Properties

        public ProgramSettingsReader MicroProgramSettings
        {
            get { return _programSettings; }
            set { _programSettings = value; }
        }

        public MicroDebugDataExtensionAssemblyInfo MicroExtAssembInfo
        {
            get { return _extAssembInfo; }
            set { _extAssembInfo = value; }
        }


        /// <summary>
        /// Null when no assembly info or visualization node is set, or on any other failure.
        /// </summary>
        public XmlNode MicroVisualizationConfigSettings
        {
            get
            {
                try
                {
                    return MicroExtAssembInfo.VisualizationXmlNode.SelectSingleNode("ConfigSettings");
                }
                catch
                {
                    return null;
                }
            }
        }

        public XmlNode MicroGetVisualizationConfigSetting(ref string SettingsName)
        {
            try
            {
                // Any failure, such as missing config, returns null.
                return MicroVisualizationConfigSettings.SelectSingleNode("ConfigSetting[@Name='" + SettingsName + "']");
            }
            catch
            {
                return null;
            }
        }

        #endregion

        #region Events

        protected delegate void ExpressionValuesChanged(object sender, ExpressionValuesChangedArgs eValue);

        /// <summary>
        /// Raised from SetExpressionValues with all the names and values of one update.
        /// </summary>
        protected event ExpressionValuesChanged OnDataExpressionValuesChanged;

        protected delegate void DebugStateChanged(object sender, DebugStateChangedArgs eValue);

        protected event DebugStateChanged OnDebugStateChanged;

        protected delegate void DebugInit(object sender, DebugInitEventArgs eValue);

        protected event DebugInit OnDebugInit;


        // IVisualizationExtensionBase members
        // some static helper functions
        public static string[] ExpressionValueToArray(string sValue)
        {
            // Null becomes empty, which gives a one-element array holding "". Outer colons are
            // trimmed first, so ":1:2:" yields "1" and "2".
            if (sValue == null) sValue = "";
            return sValue.ToString().Trim(':').Split(':');
        }


        void IVisualizationExtensionBase.SetDebugState(object sender, MicroDebuggerStates state)
        {
            var e = new DebugStateChangedArgs(state);
            OnDebugStateChanged?.Invoke(sender, e);
        }

        /// <summary>
        /// The fields are stored before OnDebugInit fires, so handlers can already use
        /// MicroProgramSettings, MicroExtAssembInfo and VMRuntimePackage.
        /// </summary>
        void IVisualizationExtensionBase.NotifyDebugInit(object sender, ProgramSettingsReader programSettings, MicroDebugDataExtensionAssemblyInfo extAssembInfo, object runtimeVSPackage)
        {
            VMRuntimePackage = runtimeVSPackage;
            _programSettings = programSettings;
            _extAssembInfo = extAssembInfo;
            var e = new DebugInitEventArgs();
            OnDebugInit?.Invoke(sender, e);
        }

        public string ExtensionUserSettingsFolder
        {
            get
            {
                string configFolder = System.IO.Path.GetDirectoryName(MicroExtAssembInfo.ConfigXmlFullFileName);
                // Case-insensitive prefix test: a config file under the project settings directory
                // counts as user-customised.
                if (configFolder.IndexOf(MicroProgramSettings.SettingsDirectoryFullName, StringComparison.InvariantCultureIgnoreCase) == 0)
                {
                    // the config file is in the project directory which means it is user customised
                    return configFolder;
                }
                else
                {
                    // no user specific one, so substiture for a user location
                    string assemblyname = System.IO.Path.GetFileNameWithoutExtension(MicroExtAssembInfo.FullAssemblyName);
                    // Combine with a single element returns it unchanged. For assembly Foo.dll the
                    // result is the settings directory, then Micro Extensions, then Foo, joined
                    // with the platform separator.
                    return System.IO.Path.Combine(new[] { MicroProgramSettings.SettingsDirectoryFullName + System.IO.Path.DirectorySeparatorChar.ToString() + @"Micro Extensions" + System.IO.Path.DirectorySeparatorChar.ToString() + assemblyname });
                }
            }
        }

        /// <summary>
        /// Declared dynamic, so members of the host package are resolved only at run time.
        /// </summary>
        public dynamic VMRuntimePackage { get; set;}


        void IVisualizationExtensionBase.SetExpressionValues(object sender, ref string[] sNames, ref string[] sValues)
        {
            var e = new ExpressionValuesChangedArgs(sNames, sValues);
            // The event is invoked without a null check. With no subscriber the resulting
            // exception is swallowed by the catch, like any exception thrown by a handler.
            try { OnDataExpressionValuesChanged(sender, e); }
            catch { }
        }
        #endregion
    }
    // even,t args for debug state changes

    public class DebugStateChangedArgs : EventArgs
    {
        public MicroDebuggerStates DebuggerState;
        public DebugStateChangedArgs(MicroDebuggerStates state)
        {
            DebuggerState = state;
        }
    }

    // event args for visualization window init

    public class DebugInitEventArgs : EventArgs
    {
        public DebugInitEventArgs()
        {
        }
    }

    // event args for data expression changes

    public class ExpressionValuesChangedArgs : EventArgs
    {
        public string[] ExpressionNames;
        public string[] ExpressionValues;


        /// <summary>
        /// Position of the name in ExpressionNames by exact match, or -1.
        /// </summary>
        public int ExpressionExists(string sName)
        {
            return Array.IndexOf(ExpressionNames, sName);
        }

        public string GetExpressionValue(string sName)
        {
            return GetExpressionValue(ExpressionExists(sName));
        }

        /// <summary>
        /// An index of -1 yields an empty string instead of an exception.
        /// </summary>
        public string GetExpressionValue(int idx)
        {
            if (idx > -1) return ExpressionValues[idx];
            else return "";
        }

        // array based value retrieval is useful for visualizations that support multiple instance expressions
        public string[] GetExpressionValues(string sName)
        {
            return GetExpressionValues(ExpressionExists(sName));
        }

        /// <summary>
        /// A missing name gives one empty element, and "3:4" gives "3" and "4".
        /// </summary>
        public string[] GetExpressionValues(int idx)
        {
            string ret = "";
            if (idx > -1) ret = ExpressionValues[idx].ToString();
            return ret.ToString().Trim(':').Split(':');
        }

        public ExpressionValuesChangedArgs(string[] names, string[] values)
        {
            ExpressionNames = names;
            ExpressionValues = values;
        }
    }

    // event args for data expression changes - single instance version. only uses the first value when multiple values are available

    public class ExpressionValueChangedArgs : EventArgs
    {
        public string ExpressionValue = "";
    }

    // class for storing custom user data and settings for the visualization extension

    public class MicroDebugDataVisualizationSettings
    {
        public MicroDebugDataVisualizationSettings()
        {
        }
    }

    public class MicroDebugDataVisualizationSetting
    {
        public MicroDebugDataVisualizationSetting()
        {
        }
    }

    // you can still use the non user control version if you wish, but the control version is simpler in many ways

    public class MicroDebugDataVisualizationWindowBase : Form, IVisualizationExtensionBase
    {
        #region  IDE Generated

        /// <summary>
        /// Only names the form and sets its size to 76 by 65, with layout suspended around the
        /// changes.
        /// </summary>
        private void InitializeComponent()
        {
            SuspendLayout();
            //
            //DebuggerVisualizationBase
            //
            Name = "DebuggerVisualizationBase";
            Size = new Size(76, 65);
            ResumeLayout(false);
        }

        #endregion

        #region Fields

        private ProgramSettingsReader _programSettings;
        private MicroDebugDataExtensionAssemblyInfo _extAssembInfo;
        /// <summary>
        /// Backing field for VMRuntimePackage; the control variant uses an auto-property instead.
        /// </summary>
        private dynamic _VMRuntimePackage;
        #endregion

        #region Public Properties

        public ProgramSettingsReader MicroProgramSettings
        {
            get { return _programSettings; }
            set { _programSettings = value; }
        }

        public MicroDebugDataExtensionAssemblyInfo MicroExtAssembInfo
        {
            get { return _extAssembInfo; }
            set { _extAssembInfo = value; }
        }

        public XmlNode MicroVisualizationConfigSettings
        {
            get
            {
                try
                {
                    return MicroExtAssembInfo.VisualizationXmlNode.SelectSingleNode("ConfigSettings");
                }
                catch
                {
                    return null;
                }
            }
        }

        /// <summary>
        /// Takes the name by value, unlike the control variant's ref parameter; any failure returns
        /// null.
        /// </summary>
        public XmlNode MicroGetVisualizationConfigSetting(string SettingsName)
        {
            try
            {
                return MicroVisualizationConfigSettings.SelectSingleNode("ConfigSetting[@Name='" + SettingsName + "']");
            }
            catch
            {
                return null;
            }
        }

        #endregion

        #region Events

        protected delegate void DebugDataExpressionValuesChanged(object sender,ExpressionValuesChangedArgs eValue);

        protected event DebugDataExpressionValuesChanged OnDataExpressionValuesChanged;

        protected delegate void DebugStateChanged(object sender,DebugStateChangedArgs eValue);

        protected event DebugStateChanged OnDebugStateChanged;

        protected delegate void DebugInit(object sender, DebugInitEventArgs eValue);

        protected event DebugInit OnDebugInit;

        #endregion

        #region Debugger Hooks for visSettings, data and state updates

        /// <summary>
        /// Stores the init values before raising OnDebugInit, as the control variant does.
        /// </summary>
        void IVisualizationExtensionBase.NotifyDebugInit(object sender, ProgramSettingsReader programsettings, MicroDebugDataExtensionAssemblyInfo extAssembInfo, object runtimeVSPackage)
        {
            VMRuntimePackage = runtimeVSPackage;
            _programSettings = programsettings;
            _extAssembInfo = extAssembInfo;
            var e = new DebugInitEventArgs();
            OnDebugInit?.Invoke(sender, e);
        }

        void IVisualizationExtensionBase.SetDebugState(object sender, MicroDebuggerStates state)
        {
            var e = new DebugStateChangedArgs(state);
            OnDebugStateChanged?.Invoke(sender, e);
        }

        public string ExtensionUserSettingsFolder
        {
            get
            {
                string configFolder = System.IO.Path.GetDirectoryName(MicroExtAssembInfo.ConfigXmlFullFileName);
                // Same rule as the control variant: a folder under the settings directory is used
                // as it is, otherwise the settings directory, then Micro Extensions, then the
                // assembly name.
                if (configFolder.IndexOf(MicroProgramSettings.SettingsDirectoryFullName, StringComparison.InvariantCultureIgnoreCase) == 0)
                {
                    // the config file is in the project directory which means it is user customised
                    return configFolder;
                }
                else
                {
                    // no user specific one, so substiture for a user location
                    string assemblyname = System.IO.Path.GetFileNameWithoutExtension(MicroExtAssembInfo.FullAssemblyName);
                    return System.IO.Path.Combine(new[] { MicroProgramSettings.SettingsDirectoryFullName + System.IO.Path.DirectorySeparatorChar.ToString() + @"Micro Extensions" + System.IO.Path.DirectorySeparatorChar.ToString() + assemblyname });
                }
            }
        }

        public dynamic VMRuntimePackage
        {
            get { return _VMRuntimePackage; }
            set { _VMRuntimePackage = value; }
        }

        void IVisualizationExtensionBase.SetExpressionValues(object sender, ref string[] sNames, ref string[] sValues)
        {
            var e = new ExpressionValuesChangedArgs(sNames, sValues);
            // Exceptions from handlers, or from raising the event with no subscriber, are
            // swallowed.
            try { OnDataExpressionValuesChanged(sender, e); }
            catch { }
        }
        #endregion
    }
}
