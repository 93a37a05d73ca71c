/*
 * Holds the add-in's global settings as properties for a Windows Forms property grid. The grid
 * groups them by Category, labels them with DisplayName and Description, and edits folder paths
 * with a folder-browse editor. Every stored property reads and writes through Get and Set, which
 * share one Hashtable keyed by section and name. The first time a key is read, its value comes
 * from LibShared.UserConfigSettings, and later reads are served from the table. Several location
 * properties build a path when their own setting is empty, falling back to the Cygwin or WinAVR
 * folder or to the Arduino paths supplied by processing.app.SketchBase. ReloadAll empties the
 * table, so the next reads go back to UserConfigSettings.
 */
using System;
using System.Collections;
using System.Windows.Forms.Design;
using System.ComponentModel;
using System.IO;

namespace Visual.Micro.Processing
{
    /// <summary>
    /// Makes a property grid select ArduinoDirectory first when this object is shown.
    /// </summary>
    [DefaultPropertyAttribute("ArduinoDirectory")]
    public class GlobalProperties
    {
        /// <summary>
        /// Fixed version text returned by AppVersion; nothing in this class assigns it again.
        /// </summary>
        string _appVersion = "13.07";

        /// <summary>
        /// Cache of setting values keyed by section and name joined with a backslash, such as
        /// "Locations\Arduino Application"; Get fills it lazily and Set overwrites entries in it.
        /// </summary>
        Hashtable _Properties = new Hashtable();
        public GlobalProperties()
        {
        }
        /// <summary>
        /// Cached result of WinAvrGccVersionedPath; while it is an empty string the folder lookup
        /// runs again on every read.
        /// </summary>
        string _WinAvrGccVerPath = "";
        /// <summary>
        /// Replaces the cache with an empty table, so values assigned through Set are dropped and
        /// each property next reads from UserConfigSettings again.
        /// </summary>
        public void ReloadAll()
        {
            _Properties = new Hashtable();
        }
        /// <summary>
        /// Walks every cached key and splits it back into the section and name that Get and Set
        /// joined.
        /// </summary>
        public void SaveAll()
        {
            {
                object value = null;
                foreach (string item in _Properties.Keys)
                {
                    value = null;
                    value = _Properties[item];

                    // split name 
                    string[] sections = item.Split(("\\").ToCharArray());
                    string section = "";
                    string name = "";
                    // Everything after the last backslash is the name, and the rest, rejoined and
                    // trimmed of backslashes, is the section. For example, "Locations\Arduino
                    // Application" gives section "Locations" and name "Arduino Application", and a
                    // key with no backslash gives an empty section.
                    name = sections[sections.Length - 1];
                    sections[sections.Length - 1] = "";
                    section = string.Join("\\", sections).Trim(("\\").ToCharArray());
                }
            }
        }
        /// <summary>
        /// Returns the cached value for the section and name. On the first use of a key it reads
        /// from LibShared.UserConfigSettings with oDefault and caches whatever comes back. So
        /// oDefault matters only on that first read, and a later call with a different default
        /// still returns the cached value.
        /// </summary>
        internal object Get(string sSection,string sName, object oDefault)
        {
            string key = sSection + "\\" + sName;
            if (_Properties.ContainsKey(key))
            {
                return _Properties[key];
            }
            else
            {
                object value = null;
                value = LibShared.UserConfigSettings.Get(sSection, sName, oDefault);
                _Properties.Add(key, value);
                return value;
            }
        }
        /// <summary>
        /// Changes only the in-memory table, adding or replacing the entry for the key; it does not
        /// call UserConfigSettings, and ReloadAll discards the change.
        /// </summary>
        internal void Set(string sSection, string sName, object Value)
        {
            string key = sSection + "\\" + sName;
            if (_Properties.ContainsKey(key))
            {
                _Properties[key] = Value;
            }
            else
            {
                _Properties.Add(key, Value);
            }
        }
      
        public string MyVisualMicroConfigPath
        {
            get
            {
                // The cast to string throws InvalidCastException if the stored object is of
                // another type; a missing setting yields the empty default.
                return (string)(Get("Locations","My Visual Micro Config", ""));
            }
            set
            {
                Set("Locations","My Visual Micro Config", value);
            }
        }

        /// <summary>
        /// Arduino install folder; assigning it also fills in the library and compiler folders
        /// found beneath it.
        /// </summary>
        [DisplayName("Arduino 1.0.x Application")]
        [Description("The location of the folder where the 'arduino.exe' application is installed")]
        [Category("Locations")]
        [System.ComponentModel.Editor(
            typeof(FolderNameEditor),
            typeof(System.Drawing.Design.UITypeEditor))]
        public string ArduinoDirectory
        {
            get
            {
                return (string)(Get("Locations","Arduino Application", ""));
            }
            set
            {
                Set("Locations", "Arduino Application", value);
                // A null or empty value is still stored but derives nothing further.
                if (string.IsNullOrEmpty(value))
                    return;
                DirectoryInfo _dir = null;

                // The library folder is filled in only while it has no value, so a location the
                // user chose is kept. For example, "C:\arduino" yields "C:\arduino\libraries" if
                // that folder exists.
                if (string.IsNullOrEmpty(ArduinoLibraryFolder))
                {
                    _dir = new DirectoryInfo(value + "\\libraries");
                    if (_dir.Exists) ArduinoLibraryFolder = _dir.FullName;
                }

                // The compiler folder, by contrast, is overwritten whenever tools\avr\bin exists
                // under the new folder, replacing any earlier GCC Application setting.
                _dir = new DirectoryInfo(value + "\\tools\\avr\\bin");
                if (_dir.Exists) AvrGccDirectory = _dir.FullName;
            }
        }

        /// <summary>
        /// Has no setter, so the grid shows this value but cannot change it.
        /// </summary>
        [DisplayName("Arduino 1.0.x Sketchbook Location")]
        [Description("The location that is used when opening or creating Arduino programs. If this property is empty the location will be the same location which is set in the Arduino IDE (File>Prefrences>Sketchbook Location")]
        [Category("Locations")]
        [System.ComponentModel.Editor(
            typeof(FolderNameEditor),
            typeof(System.Drawing.Design.UITypeEditor))]
        public string ArduinoDirectorySketchbook
        {
            get
            {
                return (string)(Get("Locations","Arduino Sketchbook", ""));
            }
          
        }

        /// <summary>
        /// Base folder from which CygwinBinDirectory and CygwinUsrDirectory take their defaults.
        /// </summary>
        [DisplayName("cygwin")]
        [Category("Locations")]
        [System.ComponentModel.Editor(
            typeof(FolderNameEditor),
            typeof(System.Drawing.Design.UITypeEditor))]
        public string CygwinDirectory
        {
            get
            {
                return (string)(Get("Locations","Cygwin", ""));
            }
        
        }
        
        [DisplayName("cygwin bin")]
        [Category("Locations")]
        [System.ComponentModel.Editor(
            typeof(FolderNameEditor),
            typeof(System.Drawing.Design.UITypeEditor))]
        public string CygwinBinDirectory
        {
            get
            {
                    string _value = (string)(Get("Locations","Cygwin Bin", ""));
                    // Falls back to the Cygwin folder plus "\bin" only when this setting is empty
                    // and a Cygwin folder is set, so "C:\cygwin" gives "C:\cygwin\bin"; otherwise
                    // the stored value is returned, even if empty.
                    if (_value == "" && CygwinDirectory != "")
                        _value = CygwinDirectory + "\\bin";

                    return _value;
              
            }
            
        }

        [DisplayName("cygwin usr")]
        [Category("Locations")]
        [System.ComponentModel.Editor(
            typeof(FolderNameEditor),
            typeof(System.Drawing.Design.UITypeEditor))]
        public string CygwinUsrDirectory
        {
            get
            {
                string _value = (string)(Get("Locations","Cygwin Usr", ""));
                if (_value == "" && CygwinDirectory != "")
                    _value = CygwinDirectory + "\\usr";

                return _value;
              
            }
           
        }
        public string WinAvrLocation
        {
            get
            {
                return (string)(Get("Locations", "WinAVR Application", ""));
            }
        }

        public string WinAvrBinLocation
        {
            get
            {
                    // Returns an empty string when no WinAVR folder is set;
                    // AvrGccConfigFileFullName and AvrGccDirectory test for that empty string to
                    // choose their WinAVR or Arduino paths.
                    if (WinAvrLocation != "")
                        return WinAvrLocation + "\\bin";
                    else
                        return "";
            }
        }

        public string WinAvrGccVersionedPath
        { 
            get 
            {
                if (_WinAvrGccVerPath == "")
                {


                    // Reads WinAvrLocation through processing.app.SketchBase.GlobalProperties
                    // rather than this instance, so the result follows that object's setting.
                    DirectoryInfo _dir = new DirectoryInfo(processing.app.SketchBase.GlobalProperties.WinAvrLocation + "\\lib\\gcc\\avr");
                    if (_dir.Exists)
                    {
                        try
                        {
                            // Takes the first subdirectory that GetDirectories returns under
                            // lib\gcc\avr and appends "\include". When there is none, indexing the
                            // empty array throws and the catch swallows it, leaving the field
                            // empty so the lookup repeats on the next read.
                            DirectoryInfo _subDir = _dir.GetDirectories()[0];

                            {
                                _WinAvrGccVerPath = _subDir.FullName + "\\include";
                            }
                        }
                        catch { }

                    }

                }
                return _WinAvrGccVerPath; 
            }
        }
       
        /// <summary>
        /// Returns the location of the AVR-GCC config file
        /// </summary>
        public string AvrGccConfigFileFullName
        {
            get
            {
                // Uses avrdude.conf in the WinAVR bin folder when WinAVR is set, otherwise the
                // file under the hardware path's tools\avr\etc folder.
                if (WinAvrBinLocation != "")
                    return  WinAvrBinLocation + "\\avrdude.conf";
                else
                    return processing.app.SketchBase.getHardwarePath() + "/tools/avr/etc/avrdude.conf";
            }
        }

        [DisplayName("GCC Application")]
        [Description("The location of the folder where the 'avr-gcc.exe' application is installed")]
        [Category("Locations")]
        [System.ComponentModel.Editor(
            typeof(FolderNameEditor),
            typeof(System.Drawing.Design.UITypeEditor))]
        public string AvrGccDirectory
        {
            get
            {
                string _value = (string)(Get("Locations", "GCC Application", ""));
                // Resolution order is an explicit GCC Application setting, then the WinAVR bin
                // folder, then AppToolsRootPath joined with avr and bin using the platform
                // directory separator.
                if (!string.IsNullOrEmpty(_value))
                    return _value;
                if (WinAvrBinLocation != "")
                    return WinAvrBinLocation;
                else
                    return (processing.app.SketchBase.AppToolsRootPath + "" + System.IO.Path.DirectorySeparatorChar + "avr" + System.IO.Path.DirectorySeparatorChar + "bin");
            }
            set
            {
                Set("Locations","GCC Application", value);
            }
        }

        [DisplayName("Include Locations")]
        [Description("Locations used by 2010 intellisense to find additional header and source files. Separate multiple items using a semi-colon ;")]
        [Category("Locations")]
        public string ArduinoIncludeLocations
        {
            get
            {
                // Returned as one string; the semicolon-separated list is not split here.
                return (string)(Get("Locations","Includes", ""));
            }
            set
            {
                Set("Locations", "Includes", value);
            }
        }

        [DisplayName("Arduino Library")]
        [Description("Optional location of the folder that contains the arduino libraries\nThe default will be <arduino>\\Library")]
        [Category("Locations")]
        [System.ComponentModel.Editor(
            typeof(FolderNameEditor),
            typeof(System.Drawing.Design.UITypeEditor))]
        public string ArduinoLibraryFolder
        {
            get
            {
                // Besides the grid, the ArduinoDirectory setter also assigns this when it is empty
                // and a libraries folder exists.
                return (string)(Get("Locations","Arduino Library", ""));
            }
            set
            {
                Set("Locations", "Arduino Library", value);
            }
        }


        [DisplayName("Sketch Folders")]
        [Description("The location where you store your sketch files and folders")]
        [Category("Locations")]
        [System.ComponentModel.Editor(
            typeof(FolderNameEditor),
            typeof(System.Drawing.Design.UITypeEditor))]
        public string ArduinoSketchFolders
        {
            get
            {
                return (string)(Get("Locations","Arduino Sketch Folders", ""));
            }
            set
            {
                Set("Locations", "Arduino Sketch Folders", value);
            }
        }

        [DisplayName("Auto Open")]
        [Description("Automatically open sketch project when a sketch is opened")]
        [Category("Projects")]
        public bool AutoOpen
        {
            get
            {
                // Unboxing with (bool) throws InvalidCastException if the stored value is anything
                // other than a bool, such as a string read from configuration.
                return (bool)(Get("Projects","Auto Open", true));
            }
            set
            {
                Set("Projects", "Auto Open", value);
            }
        }

        [DisplayName("Auto Create")]
        [Description("Automatically create a sketch project if one does not already exist")]
        [Category("Projects")]
        public bool AutoCreate
        {
            get
            {
                return (bool)(Get("Projects","Auto Create", true));
            }
            set
            {
                Set("Projects", "Auto Create", value);
            }
        }

        [DisplayName("Allow Compile")]
        [Description("This feature is provided without arduino warranty or liability. If you compile and upload using this tool you will void your Arduino warranty. If you encounter a problem then you may need to purchase an ISP programer to upload new firmware or buy a new chip.")]
        [Category("Projects")]
        public bool AllowCompile
        {
            get
            {
                return (bool)(Get("Projects","Allow Compile", true));
            }
            set
            {
                Set("Projects", "Allow Compile", value);
            }
        }

        [DisplayName("Allow Upload")]
        [Description("This feature is provided without arduino warranty or liability. If you compile and upload using this tool you will void your Arduino warranty. If you encounter a problem then you may need to purchase an ISP programer to upload new firmware or buy a new chip.")]
        [Category("Projects")]
        public bool AllowUpload
        {
            get
            {
                return (bool)(Get("Projects","Allow Upload", true));
            }
            set
            {
                Set("Projects", "Allow Upload", value);
            }
        }

        [DisplayName("Verbose")]
        [Description("Show detailed compiler output")]
        [Category("Compiler")]
        public bool CompilerVerbose
        {
            get
            {
                return (bool)(Get("Compile","Verbose", false));
            }
            set
            {
                Set("Compile", "Verbose", value);
            }
        }

        [DisplayName("Verbose Warnings")]
        [Description("Show detailed compiler warnings")]
        [Category("Compiler")]
        public bool CompilerVerboseWarnings
        {
            get
            {
                try
                {
                    // Convert.ToBoolean also accepts forms such as the string "True" or a number,
                    // and any value it cannot convert reads as false instead of throwing.
                    return Convert.ToBoolean(Get("Compile", "Verbose Warnings", false));
                }
                catch
                {
                    return false;
                }
            }
            set
            {
                Set("Compile", "Verbose Warnings", value);
            }
        }

        [DisplayName("Stop On Error")]
        [Description("Stop the compile immediately if core or libs return an error")]
        [Category("Compiler")]
        public bool CompilerStopOnError
        {
            get
            {
                return (bool)(Get("Compile", "Stop On Error", false));
            }
            set
            {
                Set("Compile", "Stop On Error", value);
            }
        }
        [DisplayName("Core Modified")]
        [Description("Only compile the core that has changed since the last compile")]
        [Category("Compiler Optimisation")]
        public bool CompilerOptimiseCore
        {
            get
            {
                return (bool)(Get("Compile","Core Modified", true));
            }
            set
            {
                Set("Compile", "Core Modified", value);
            }
        }

        [DisplayName("Library Modified")]
        [Description("Only compile libraries that have changed since the last compile")]
        [Category("Compiler Optimisation")]
        public bool CompilerOptimiseLibs
        {
            get
            {
                return (bool)(Get("Compiler Optimisation","Library Modified", true));
            }
            set
            {
                Set("Compiler Optimisation", "Library Modified", value);
            }
        }


        [DisplayName("Installed")]
        [Description("If false, then brightwork will uninstall all customisations it has added to your visual studio application")]
        [Category("User Interface")]
        public bool AddInInstalled
        {
            get
            {
                // Defaults to true, so an absent setting reads as installed.
                return (bool)(Get("User Interface","Installed", true));
            }
            set
            {
                Set("User Interface", "Installed", value);
            }
        }


        [DisplayName("Auto Detect")]
        [Description("If auto detect is switched off, then configuration changes and new serial devices will only be descovered when you restart visual studio")]
        [Category("User Interface")]
        public bool AddInAutoDetect
        {
            get
            {
                return (bool)(Get("User Interface","Auto Detect", true));
            }
            set
            {
                Set("User Interface", "Auto Detect", value);
            }
        }


        /// <summary>
        /// These module flags are constants marked ReadOnly, so the grid shows but cannot edit
        /// them; of the three, only ArduinoModule returns true.
        /// </summary>
        [DisplayName("Arduino")]
        [Description("Arduino module is installed on this computer")]
        [Category("Brightwork")]
        [ReadOnly(true)]
        public bool ArduinoModule
        {
            get
            {
                return true;
            }
        }
        [DisplayName("AVR")]
        [Description("AVR module is installed on this computer")]
        [Category("Brightwork")]
        [ReadOnly(true)]
        public bool AVRModule
        {
            get
            {
                return false;
            }
        }
        [DisplayName("ARM")]
        [Description("ARM module is installed on this computer")]
        [Category("Brightwork")]
        [ReadOnly(true)]
        public bool ARMModule
        {
            get
            {
                return false;
            }
        }

        /// <summary>
        /// Returns the fixed version field; the grid lists it under Version as read-only.
        /// </summary>
        [DefaultValue("1.0")]
        [ReadOnly(true)]
        [Category("Version")]
        public string AppVersion
        {
            get
            {
                return _appVersion;
            }
        }
    }
}
