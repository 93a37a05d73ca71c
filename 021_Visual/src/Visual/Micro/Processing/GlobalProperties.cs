/*
 * Exposes the add-in's user settings as typed properties backed by one in-memory Hashtable keyed
 * "Section\Name". Each getter goes through Get, which returns a cached value or, on first access,
 * reads the store through LibShared.UserConfigSettings.Get with a default. When that default is a
 * bool, Get turns string results into bools, then caches whatever it got. Setters go through Set,
 * which writes only the Hashtable, and ReloadAll empties the cache so the next read of each key
 * returns to the store. Several location properties derive folders from others, such as the cygwin
 * bin and usr folders and the avrdude config file. Component-model attributes set how a property
 * grid groups, labels and edits each property.
 */
using System;
using System.Collections;
using System.IO;
using System.ComponentModel;
using System.Windows.Forms.Design;
using System.Drawing.Design;
using Visual.Micro.TorneZaAPI;

namespace Visual.Micro.Processing
{
    /// <summary>
    /// Class to manage properties for user application.
    /// </summary>
    [DefaultProperty("ArduinoDirectory")]
    public class GlobalProperties
    {

        #region Private Members
        /// <summary>
        /// Cache of every setting read or written so far, keyed section plus backslash plus name
        /// (for example "Upload\Verbose"). A key is added on the first Get or Set for that pair and
        /// holds whatever object was stored, so entries may be bools, strings or other types.
        /// </summary>
        private Hashtable _Properties = new Hashtable();

        /// <summary>
        /// Memoized gcc include folder for WinAvrGccVersionedPath; an empty string means it has not
        /// been found yet, and ReloadAll does not reset it.
        /// </summary>
        private string _WinAvrGccVerPath="";
        #endregion
        #region Constructors
        /// <summary>
        /// Creates a new global property manager.
        /// </summary>
        /// <remarks>Most user applications will use this constructor.</remarks>
        public GlobalProperties()
        {
        }

        /// <summary>
        /// Replaces the table instead of clearing entries, so every property's next read calls the
        /// config store again and any value given only through Set is dropped.
        /// </summary>
        public void ReloadAll()
        {
            _Properties = new Hashtable();
        }
        #endregion
        #region Public
        #region Constants

        public void SaveAll()
        {
            foreach (string strProperty in _Properties.Keys)
            {
                //Value
                object objMember = null;
                objMember = _Properties[strProperty];
                //Folders
                string[] strFolders = null;
                strFolders = strProperty.Split("\\".ToCharArray());
                //SubSection
                string strSubSection = "";
                //Name
                string strName = "";
                strName = strFolders[strFolders.Length - 1];
                //Section
                strFolders[strFolders.Length - 1] = "";
                strSubSection = string.Join("\\", strFolders).Trim("\\".ToCharArray());
            }
        }
        #endregion
        #region Register and Unregister
        /// <summary>
        /// Reads a setting as a bool even when the stored object is not a bool, and returns it
        /// boxed as object, so callers still cast. The first attempt unboxes Get's result; if that
        /// cast throws, the catch path reads the same key as a string.
        /// </summary>
        internal object GetBool(string sSection, string sName, object oDefault)
        {
            try
            {
                return (bool)this.Get(sSection, sName, oDefault);
            }
            catch
            {
                // This second Get uses the same key, so it normally returns the entry the first
                // call already cached; the string form of the default matters only when nothing
                // was cached.
                string sVal = (string)Get(sSection, sName, oDefault.ToString());
                // Only these three exact spellings count as true: a cached "1" gives true, while
                // "TRUE", "yes" or "0" give false.
                if (sVal == "True" || sVal == "true" || sVal == "1")
                    return true;
                else
                    return false;
            }
        }

        /// <summary>
        /// Returns the cached value for the section and name, or loads it once. On a miss it asks
        /// LibShared.UserConfigSettings for the value with oDefault as the fallback, coerces it,
        /// and caches the result so later reads skip the store until ReloadAll.
        /// </summary>
        internal object Get(string sSection, string sName, object oDefault)
        {

            // Joins section and name with a backslash: "Compile" and "Verbose" give
            // "Compile\Verbose".
            string sKey = sSection + "\\" + sName;
            if (_Properties.ContainsKey(sKey))
            {
                return _Properties[sKey];
            }
            else
            {
                object oValue = null;
                oValue = LibShared.UserConfigSettings.Get(sSection, sName, oDefault);
                // String-to-bool coercion runs only when the default is a bool, so properties that
                // unbox with (bool) receive a real bool even when the store hands back text. Other
                // types, and string settings, pass through unchanged.
                if (oValue.GetType() == typeof(System.String))
                {
                    if (oDefault.GetType() == typeof(System.Boolean))
                    {
                        // Only the exact text "True" maps to true; empty, "true", "1" or anything
                        // else becomes false.
                        if (string.IsNullOrEmpty(oValue.ToString()))
                            oValue = false;
                        else if (oValue.ToString() == "True")
                            oValue = true;
                        else
                            oValue = false;
                    }
                }
                // Caches the coerced value, so each key reaches the store at most once per cache
                // lifetime.
                _Properties.Add(sKey, oValue);
                return oValue;
            }
        }
        /// <summary>
        /// Sets the property value.
        /// </summary>
        internal void Set(string sSection, string sName, object Value)
        {
            // Inserts or overwrites only in the in-memory table; nothing here writes to
            // LibShared.UserConfigSettings, and a later ReloadAll discards the value.
            string sKey = sSection + "\\" + sName;
            if (_Properties.ContainsKey(sKey))
            {
                _Properties[sKey] = Value;
            }
            else
            {
                _Properties.Add(sKey, Value);
            }
        }
        #endregion
        #region Properties
        /// <summary>
        /// Stored under "Locations" with an empty default.
        /// </summary>
        public string MyVisualMicroConfigPath
        {
            get
            {
                return (string)Get("Locations", "My Visual Micro Config", "");
            }
            set
            {
                Set("Locations", "My Visual Micro Config", value);
            }
        }
        /// <summary>
        /// The arduino installation directory path.
        /// </summary>
        /// <remarks></remarks>
        [CategoryAttribute("Locations"),
        EditorAttribute(typeof(FolderNameEditor), typeof(UITypeEditor)),
        Description("The location of the folder where the 'arduino.exe' application is installed"),
        DisplayName("Arduino 1.0.x Application")]
        public string ArduinoDirectory
        {
            get { return (string)Get("Locations", "Arduino Application", ""); }
            // Stores the Arduino folder and, when it is non-empty, fills dependent locations from
            // the standard folder layout beneath it.
            set
            {
                Set("Locations", "Arduino Application", value);
                // An empty path is still stored, but nothing is derived from it.
                if (string.IsNullOrEmpty(value)) return;
                DirectoryInfo oDir = null;
                // The library folder is filled only when none is set, so an existing choice is
                // kept. For value "C:\arduino" it checks "C:\arduino\libraries" and stores that
                // folder's full name if it exists.
                if (string.IsNullOrEmpty(ArduinoLibraryFolder))
                {
                    oDir = new DirectoryInfo(value + "\\libraries");
                    if (oDir.Exists) ArduinoLibraryFolder = oDir.FullName;
                }
                // The compiler folder is assigned whenever "<value>\tools\avr\bin" exists,
                // replacing any earlier setting.
                oDir = new DirectoryInfo(value + "\\tools\\avr\\bin");
                if (oDir.Exists) AvrGccDirectory = oDir.FullName;
            }
        }
        /// <summary>
        /// Show detailed upload output
        /// </summary>
        /// <remarks></remarks>
        public bool UploadVerbose
        {
            // The (bool) unboxing throws InvalidCastException if the cached object is not a bool.
            // Get's coercion covers the case where the store returns a string, because the default
            // here is a bool.
            get { return (bool)Get("Upload", "Verbose", false); }
            set { Set("Upload", "Verbose", value); }
        }
        /// <summary>
        /// Verify the upload
        /// </summary>
        /// <remarks></remarks>       
        public bool UploadVerify
        {
            get { return (bool)Get("Upload", "Verify", false); }
            set { Set("Upload", "Verify", value); }
        }

        public bool ToolsSaveBoardPortPerConfig
        {
            // Stored in the "User Interface" section with a false default.
            get { return (bool)Get("User Interface", "ToolsSaveBoardPortPerConfig", false); }
            set { Set("User Interface", "ToolsSaveBoardPortPerConfig", value); }
        }

        public bool AllowLocalBoardsTXT
        {
            // Fixed true; there is no stored setting and no setter behind it.
            get { return true; }
        }

        public bool MicroTutorialMode
        {
            // Defaults to true, so tutorial mode is on until the store holds another value.
            get { return (bool)Get("General", "Tutorial Mode", true); }
            set { Set("General", "Tutorial Mode", value); }
        }

        public string CompilerBuildTempFolderName
        {
            // Reads "Compile\Temp Build Folder" with an empty default.
            get { return (string)Get("Compile", "Temp Build Folder", ""); }
            set { }
        }
        public string ContributionsFolderName
        {
            // Stored in the "Contributions" section under "Contributions Path".
            get { return (string)Get("Contributions", "Contributions Path", ""); }
            set { Set("Contributions", "Contributions Path", value); }
        }

        public bool CompilerShowBuildFolder
        {
            // Uses Convert.ToBoolean instead of a cast, so a stored bool, a string such as "false"
            // in any letter case, or a number all convert. Text that is not a boolean throws
            // FormatException.
            get { return Convert.ToBoolean(Get("Compile", "Show Build Folder", false)); }
            set { Set("Compile", "Show Build Folder", value); }
        }

        public bool CompilerShowBuildProperties
        {
            get { return Convert.ToBoolean(Get("Compile", "Show Build Properties", false)); }
            set { Set("Compile", "Show Build Properties", value); }
        }

        public bool CompilerParallelBuild
        {
            get { return Convert.ToBoolean(Get("Compile", "Parallel Build", false)); }
            set { Set("Compile", "Parallel Build", value); }
        }

        public bool CompileFilesInProject
        {
            // Stored in the "Compatibility" section, defaulting to true.
            get { return (bool)Get("Compatibility", "CompileFilesInProject", true); }
            set { Set("Compatibility", "CompileFilesInProject", value); }
        }

        /// <summary>
        /// Category, Description and DisplayName only group and label the property in a grid; the
        /// value itself lives in the "Compile" section.
        /// </summary>
        [CategoryAttribute("Compiler"),
        DescriptionAttribute("Do not build library source code if a file of the same name exists in the project sources."),
        DisplayName("Allow Library Source Override")]

        public bool AllowLibrarySourceOverride
        {
            get { return (bool)Get("Compile", "Allow Library Source Override", false); }
            set { Set("Compile", "Allow Library Source Override", value); }
        }

        [CategoryAttribute("Compiler"),
        DescriptionAttribute("Add the project folder to the compiler include path."),
        DisplayName("Project Folder -I")]
        public bool CompilerIncludeProjectFolder
        {
            // Defaults to true, so the setting is on unless the store or a Set says otherwise.
            get { return (bool)Get("Compile", "Add Project Include", true); }
            set { Set("Compile", "Add Project Include", value); }
        }

        #region BoardCustomOptions
        /// <summary>
        /// Looks up a board-specific custom menu choice. The key is "custom_" + board id + "_" +
        /// menuId in "Board Custom Options", so board id "uno" and menu "cpu" give
        /// "custom_uno_cpu".
        /// </summary>
        public string BoardCustomMenuOptionGetValue(Board oBoard, string menuId, string oDefault)
        {
            string s = "custom_" + oBoard.getId() + "_" + menuId;
            string v = null;

            // The store is queried with "" as its default, so the caller's default is never passed
            // to it or cached. Only the empty string is cached when nothing is stored.
            v = (string)Get("Board Custom Options", s, "");

            // Both a missing and an empty stored value fall back to the caller's default.
            if (string.IsNullOrEmpty(v))
            {
                v = oDefault;
            }
            return v;
        }
        #endregion

        /// <summary>
        /// The arduino sketchbook directory path.
        /// </summary>
        /// <remarks></remarks>
        [CategoryAttribute("Locations"),
        EditorAttribute(typeof(FolderNameEditor), typeof(UITypeEditor)),
        DescriptionAttribute("The location that is used when opening or creating Arduino programs. If this property is empty the location will be the same location which is set in the Arduino IDE (File>Prefrences>Sketchbook Location"),
        DisplayName("Arduino 1.0.x Sketchbook Location")]
        public string ArduinoDirectorySketchbook
        {
            // There is no setter, so a property grid shows it read-only; the value comes only from
            // the store or a Set call made elsewhere.
            get { return (string)Get("Locations", "Arduino Sketchbook", ""); }
        }
        /// <summary>
        /// The cygwin installation directory path.
        /// </summary>
        /// <remarks></remarks>
        [CategoryAttribute("Locations"),
        EditorAttribute(typeof(FolderNameEditor), typeof(UITypeEditor)),
        DisplayName("cygwin")]
        public string CygwinDirectory
        {
            // Cygwin root folder; the bin and usr properties below derive from it when their own
            // keys are empty.
            get { return (string)Get("Locations", "Cygwin", ""); }
        }

        [CategoryAttribute("Locations"),
        EditorAttribute(typeof(FolderNameEditor), typeof(UITypeEditor)),
        DisplayName("cygwin bin")]
        public string CygwinBinDirectory
        {
            get
            {
                // A stored "Cygwin Bin" value wins over the derived one.
                string s = (string)Get("Locations", "Cygwin Bin", "");
                // Derives the folder only when a root is set: root "C:\cygwin" gives
                // "C:\cygwin\bin". If both are empty, the result is "".
                if (s == "" && CygwinDirectory != "")
                    s = CygwinDirectory + "\\bin";
                return s;
            }
        }
        /// <summary>
        /// The cygwin Usr installation directory path.
        /// </summary>
        /// <remarks></remarks>
        [CategoryAttribute("Locations"),
        EditorAttribute(typeof(FolderNameEditor), typeof(UITypeEditor)),
        DisplayName("cygwin usr")]
        public string CygwinUsrDirectory
        {
            get
            {
                string s = (string)Get("Locations", "Cygwin Usr", "");
                if (s == "" && CygwinDirectory != "")
                    s =CygwinDirectory + "\\usr";
                return s;
            }
        }
        /// <summary>
        /// The WinAVR installation directory path.
        /// </summary>
        /// <remarks></remarks>
        public string WinAvrLocation
        {
            // WinAVR root. An empty value makes AvrGccConfigFileFullName and AvrGccDirectory fall
            // back to the Arduino tool locations.
            get { return (string)Get("Locations", "WinAVR Application", ""); }
        }
        /// <summary>
        /// Derived rather than stored: "C:\WinAVR" gives "C:\WinAVR\bin", and an empty root gives
        /// "".
        /// </summary>
        public string WinAvrBinLocation
        {
            get
            {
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
                // The lookup runs only while nothing has been found, and the first result is kept
                // for this object's lifetime.
                if (_WinAvrGccVerPath == "")
                {
                    // Reads the WinAVR root through SketchBase.GlobalProperties rather than this
                    // instance, so every instance uses that shared object's setting.
                    DirectoryInfo oDir = new DirectoryInfo(SketchBase.GlobalProperties.WinAvrLocation + "\\lib\\gcc\\avr");
                    if (oDir.Exists)
                    {
                        try
                        {
                            // Treats the first subfolder of lib\gcc\avr as the version folder:
                            // "...\lib\gcc\avr\<ver>" yields "...\lib\gcc\avr\<ver>\include". With
                            // no subfolder the index throws, the catch leaves the field empty, and
                            // the search repeats on the next read.
                            DirectoryInfo oVerDir = oDir.GetDirectories()[0];
                            _WinAvrGccVerPath = oVerDir.FullName + "\\include";
                        }
                        catch { }
                    }
                }
                return _WinAvrGccVerPath;
                   
            }
        }

        public string AvrGccConfigFileFullName
        {
            get
            {
                // WinAVR takes precedence. Otherwise the path is built from
                // SketchBase.getHardwarePath() using forward slashes.
                if (WinAvrBinLocation != "")
                    return WinAvrBinLocation + "\\avrdude.conf";
                else
                    return SketchBase.getHardwarePath() + "/tools/avr/etc/avrdude.conf";
                        
            }
        }

        /// <summary>
        /// The AVR-GCC installation directory path.
        /// </summary>
        /// <remarks></remarks>
        [CategoryAttribute("Locations"),
        EditorAttribute(typeof(FolderNameEditor), typeof(UITypeEditor)),
        DescriptionAttribute("The location of the folder where the 'avr-gcc.exe' application is installed"),
        DisplayName("GCC Application")]
        public string AvrGccDirectory
        {
            get
            {
                // The getter derives its result instead of reading the stored key. It returns the
                // WinAVR bin folder, or else AppToolsRootPath followed by avr and bin joined with
                // the platform separator.
                if (WinAvrBinLocation != "")
                    return WinAvrBinLocation;
                else
                    return SketchBase.AppToolsRootPath + Path.DirectorySeparatorChar + "avr" + Path.DirectorySeparatorChar + "bin";
            }
            // Writes "Locations\GCC Application"; ArduinoDirectory's setter calls this when it
            // finds a tools\avr\bin folder.
            set { Set("Locations", "GCC Application", value); }
        }

        /// <summary>
        /// The location of arduino custom intellisense locations.
        /// </summary>
        [CategoryAttribute("Locations"),
        DescriptionAttribute("Locations used by 2010 intellisense to find additional header and source files. Separate multiple items using a semi-colon ;"),
        DisplayName("Include Locations")]
        public string ArduinoIncludeLocations
        {
            // Kept as one semicolon-separated string; this class does not split it.
            get { return (string)Get("Locations", "Includes", ""); }
            set { Set("Locations", "Includes", value); }
        }

        /// <summary>
        /// The LibraryFolder installation directory path.
        /// </summary>
        /// <remarks></remarks>
        [CategoryAttribute("Locations"),
        EditorAttribute(typeof(FolderNameEditor), typeof(UITypeEditor)),
        DescriptionAttribute("Optional location of the folder that contains the arduino libraries" +
        "\nThe default will be <arduino>\\Library"),
        DisplayName("Arduino Library")]
        public string ArduinoLibraryFolder
        {
            // Empty by default; ArduinoDirectory's setter fills it when it is empty and
            // "<arduino>\libraries" exists.
            get { return (string)Get("Locations", "Arduino Library", ""); }
            set { Set("Locations", "Arduino Library", value); }
        }

        /// <summary>
        /// The SketchFolders installation directory path.
        /// </summary>
        /// <remarks></remarks>
        [CategoryAttribute("Locations"),
        EditorAttribute(typeof(FolderNameEditor), typeof(UITypeEditor)),
        DescriptionAttribute("The location where you store your sketch files and folders"),
        DisplayName("Sketch Folders")]
        public string ArduinoSketchFolders
        {
            get { return (string)Get("Locations", "Arduino Sketch Folders", ""); }
            set { Set("Locations", "Arduino Sketch Folders", value); }
        }

        /// <summary>
        /// Determines if the prj sketch should be opened
        /// automatically when an ino file is opened.
        /// </summary>
        /// <remarks></remarks>
        [CategoryAttribute("Projects"),
        DescriptionAttribute("Automatically open sketch project when a sketch is opened"),
        DisplayName("Auto Open")]
        public bool AutoOpen
        {
            // Bool settings in the "Projects" section default to true.
            get { return (bool)Get("Projects", "Auto Open", true); }
            set { Set("Projects", "Auto Open", value); }
        }

        /// <summary>
        /// Determines if the prj project should be created at
        /// the ino save time if it doesnt exist.
        /// </summary>
        /// <remarks></remarks>
        [CategoryAttribute("Projects"),
        DescriptionAttribute("Automatically create a sketch project if one does not already exist"),
        DisplayName("Auto Create")]
        public bool AutoCreate
        {
            get { return (bool)Get("Projects", "Auto Create", true); }
            set { Set("Projects", "Auto Create", value); }
        }
        /// <summary>
        /// Determines if compilation is allowed.
        /// </summary>
        /// <remarks></remarks>
        [CategoryAttribute("Projects"),
        DescriptionAttribute("This feature is provided without arduino warranty or liability. If you compile and upload using this tool you will void your Arduino warranty. If you encounter a problem then you may need to purchase an ISP programer to upload new firmware or buy a new chip."),
        DisplayName("Allow Compile")]
        public bool AllowCompile
        {
            get { return (bool)Get("Projects", "Allow Compile", true); }
            set { Set("Projects", "Allow Compile", value); }
        }
        /// <summary>
        /// determines if the uploader is run after compilation
        /// </summary>
        /// <remarks></remarks>
        [CategoryAttribute("Projects"),
        DescriptionAttribute("This feature is provided without arduino warranty or liability. If you compile and upload using this tool you will void your Arduino warranty. If you encounter a problem then you may need to purchase an ISP programer to upload new firmware or buy a new chip."),
        DisplayName("Allow Upload")]
        public bool AllowUpload
        {
            // Unlike its neighbours, this uses Convert.ToBoolean, so a stored string or number
            // converts instead of failing the cast.
            get { return Convert.ToBoolean(Get("Projects", "Allow Upload", true)); }
            set { Set("Projects", "Allow Upload", value); }
        }

        /// <summary>
        /// Determines if all information should be displayed by the 
        /// compiler utilities (avr-gcc, avrdude) during compile
        /// and upload
        /// </summary>
        /// <remarks></remarks>
        [CategoryAttribute("Compiler"),
        DescriptionAttribute("Show detailed compiler output"),
        DisplayName("Verbose")]
        public bool CompilerVerbose
        {
            get { return Convert.ToBoolean(Get("Compile", "Verbose", false)); }
            set { Set("Compile", "Verbose", value); }
        }
        /// <summary>
        /// Determines if additional compiler warning information should be
        /// shown. In some cases (arduino lib) many additional warnings are 
        /// shown which are not useful to a typical user. By switching off 
        /// this functionality then only warnings from user code will be 
        /// displayed. By switching this on then warnings from all files in
        /// the project will be displayed. This can be useful for library 
        /// users or library developers
        /// </summary>
        /// <remarks></remarks> 
        [CategoryAttribute("Compiler"),
        DescriptionAttribute("Show detailed compiler warnings"),
        DisplayName("Verbose Warnings")]
        public bool CompilerVerboseWarnings
        {
            get
            {
                try
                {
                    // Any exception from the read or the conversion, such as text that is not a
                    // boolean, makes the getter return false.
                    return Convert.ToBoolean(Get("Compile", "Verbose Warnings", false));
                }
                catch
                {
                    return false;
                }
            }
            set { Set("Compile", "Verbose Warnings", value); }
        }

        /// <summary>
        /// Determines if the compilation is stopped if any error is
        /// found by any of the compiler utilities.
        /// </summary>
        /// <remarks></remarks>
        [CategoryAttribute("Compiler"),
        DescriptionAttribute("Stop the compile immediately if core or libs return an error"),
        DisplayName("Stop On Error")]
        public bool CompilerStopOnError
        {
            // Defaults to false, so the setting is off until changed.
            get { return (bool)Get("Compile", "Stop On Error", false); }
            set { Set("Compile", "Stop On Error", value); }
        }

        /// <summary>
        /// Determines if the core modified time is checked at compile
        /// time.
        /// </summary>
        /// <remarks></remarks>
        [CategoryAttribute("Compiler Optimisation"),
        DescriptionAttribute("Only compile the core that has changed since the last compile"),
        DisplayName("Core Modified")]
        public bool CompilerOptimiseCore
        {
            // Stored in the "Compile" section, although its grid category is "Compiler
            // Optimisation". CompilerOptimiseLibs below uses "Compiler Optimisation" as its stored
            // section.
            get { return (bool)Get("Compile", "Core Modified", true); }
            set { Set("Compile", "Core Modified", value); }
        }
        /// <summary>
        /// Determines if the library modified time is checked at compile
        /// time.
        /// </summary>
        /// <remarks></remarks>
        [CategoryAttribute("Compiler Optimisation"),
        DescriptionAttribute("Only compile libraries that have changed since the last compile"),
        DisplayName("Library Modified")]
        public bool CompilerOptimiseLibs
        {
            get { return (bool)Get("Compiler Optimisation", "Library Modified", true); }
            set { Set("Compiler Optimisation", "Library Modified", value); }
        }

        [CategoryAttribute("User Interface"),
        DescriptionAttribute("If false, then visual micro will uninstall all customisations it has added to your visual studio application"),
        DisplayName("Installed")]
        public bool AddInInstalled
        {
            // Defaults to true in the "User Interface" section.
            get { return (bool)Get("User Interface", "Installed", true); }
            set { Set("User Interface", "Installed", value); }
        }

        [CategoryAttribute("User Interface"),
        DescriptionAttribute("If auto detect is switched off, then configuration changes and new serial devices will only be descovered when you restart visual studio"),
        DisplayName("Auto Detect")]
        public bool AddInAutoDetect
        {
            // Defaults to true in the "User Interface" section.
            get { return (bool)Get("User Interface", "Auto Detect", true); }
            set { Set("User Interface", "Auto Detect", value); }
        }

        [CategoryAttribute("Visual Micro"),
        DescriptionAttribute("Arduino module is installed on this computer"),
        DisplayName("Arduino")]
        [ReadOnly(true)]
        public bool ArduinoModule
        {
            // Module flags are fixed values shown read-only: Arduino true, AVR and ARM false.
            get { return true; }
        }
        [CategoryAttribute("Visual Micro"),
        DescriptionAttribute("AVR module is installed on this computer"),
        DisplayName("AVR")]
        [ReadOnly(true)]
        public bool AVRModule
        {
            get { return false; }
        }
        [CategoryAttribute("Visual Micro"),
        DescriptionAttribute("ARM module is installed on this computer"),
        DisplayName("ARM")]
        [ReadOnly(true)]
        public bool ARMModule
        {
            get { return false; }
        }

        /// <summary>
        /// DefaultValue("1.0") only tells a property grid what counts as the default; the getter
        /// returns a fixed literal.
        /// </summary>
        [CategoryAttribute("Version"),
        DefaultValue("1.0"),
        ReadOnly(true)]
        public string AppVersion
        {
            get { return "2.2026.0422"; }
        }

        [CategoryAttribute("VersionMin"),
        DefaultValue("1.0"),
        ReadOnly(true)]
        public string AppVersionMinor
        {
            // The minor version text comes from SketchBase.VM_VER_MINOR.
            get { return SketchBase.VM_VER_MINOR.ToString(); }
        }

        #endregion
        #endregion
    }
}
