/*
 * Keeps a program's settings in an XML file that is found or created in a settings folder beside
 * the program. The settings are attributes on a tree with VisualMicro at the root and Program
 * below it, and Debug, Compile, Upload, Platform, BreakPoints and VCCodeModel under Program. The
 * two-argument constructor works out the file path, loads or starts the document through
 * CreateOrOpenXmlSettings, and then records the program's name, extension and location. Node
 * accessors create missing elements on first use, and most of them cache the result. The typed
 * Get/Set pairs all go through GetProperty and SetProperty, which save at once when AutoSave is
 * set and otherwise mark the reader dirty until Save is called.
 */
using System;
using System.IO;
using System.Xml;
using Visual.Micro.BreakPointManager;
using Visual.Micro.ProgramConfiguration.Constants;
using Visual.Micro.Xml;

namespace Visual.Micro.ProgramConfiguration {
    public class ProgramSettingsReader {
        #region fields

        /// <summary>
        /// Only stored and returned for callers; nothing in this class reads it.
        /// </summary>
        private BreakPointManager.BreakPointManager _RuntimeBreakPointManager;


        /// <summary>
        /// The settings tree; it stays null until CreateOrOpenXmlSettings runs or a caller assigns
        /// SettingsXmlDoc, and the single-argument constructor does neither.
        /// </summary>
        protected internal XmlDocument _SettingsXmlDoc;

        /// <summary>
        /// Name of the settings subfolder created beside the program, or under .vs when
        /// CppProperties.json is present.
        /// </summary>
        protected internal const string _SettingsBaseLocation = "__vm";
        protected internal const string _SettingsBaseName = "";

        private string        _SettingsFullName;

        /// <summary>
        /// True when no readable settings file existed and the document was started empty.
        /// </summary>
        protected internal bool _SettingsIsNew;

        /// <summary>
        /// Set by SetProperty when AutoSave is off and a value actually changed; cleared only after
        /// Save writes the file. Elements created by the node accessors do not set it.
        /// </summary>
        protected internal bool _IsDirty;

        /// <summary>
        /// When true, every changed property is written to disk at once. It is still false while
        /// the constructor runs, so the Name, Ext and Location writes there only mark the reader
        /// dirty.
        /// </summary>
        public bool AutoSave;

        /// <summary>
        /// Cached element nodes, each filled on first access by its property and never reset, so
        /// the document must be in place before any of them is first read.
        /// </summary>
        private XmlNode _root;
        private XmlNode _program;
        private XmlNode _debugExtensions;
        private XmlNode _debug;
        private XmlNode _debugwindows;
        private XmlNode _compile;
        private XmlNode _upload;
        private XmlNode _platform;
        private XmlNode _breakpoints;
        private XmlNode _CodeModel;

        #endregion

        #region properties

        public BreakPointManager.BreakPointManager RuntimeBreakPointManager {
            get { return _RuntimeBreakPointManager; }
            set {
                    _RuntimeBreakPointManager = value;
            }
        }

        /// <summary>
        /// Directory part of SettingsFullName, which is the __vm or .vs\__vm folder for readers
        /// built from a program path.
        /// </summary>
        public string SettingsDirectoryFullName {
            get {
                return System.IO.Path.GetDirectoryName(SettingsFullName);
            }
        }

        public string SettingsFullName {
            get {
                return _SettingsFullName;
            }
        }

        protected internal bool IsDirty {
            get { return _IsDirty; }
            set {
                _IsDirty = value;
            }
        }

        public bool SettingsIsNew {
            get {
                return _SettingsIsNew;
            }
            set {
                _SettingsIsNew = value;
            }
        }

        protected internal XmlDocument SettingsXmlDoc {
            get {
                return _SettingsXmlDoc;
            }
            set {
                _SettingsXmlDoc = value;
            }
        }

        /// <summary>
        /// Creates the root element the first time it is needed on a new file; throws
        /// if SettingsXmlDoc was never assigned.
        /// </summary>
        protected internal XmlNode Root {
            get {
                if ( _root != null ) {
                    return _root;
                }

                // A loaded file already has a document element, so the VisualMicro element is only
                // added to a new, empty document.
                if ( SettingsXmlDoc.DocumentElement == null ) {
                    SettingsXmlDoc.AppendChild(SettingsXmlDoc.CreateElement("VisualMicro"));
                }
                _root = SettingsXmlDoc.DocumentElement;
                return _root;
            }
        }

        public XmlNode Program {
            get {
                if ( _program != null ) {
                    return _program;
                }

                // Every section except Root hangs under Program, so reading any section of a new
                // document first creates this element.
                _program = XmlHelper.CreateOrGetElement(Root, "Program");
                return _program;
            }
        }

        public XmlNode Debug {
            get {
                if ( _debug != null ) {
                    return _debug;
                }

                _debug = XmlHelper.CreateOrGetElement(Program, "Debug");
                return _debug;
            }
        }

        public XmlNode Compile {
            get {
                if ( _compile != null ) {
                    return _compile;
                }

                _compile = XmlHelper.CreateOrGetElement(Program, "Compile");
                return _compile;
            }
        }

        public XmlNode VCCodeModel {
            get {
                if ( _CodeModel != null ) {
                    return _CodeModel;
                }

                _CodeModel = XmlHelper.CreateOrGetElement(Program, "VCCodeModel");
                return _CodeModel;
            }
        }

        /// <summary>
        /// Unlike VCCodeModel, these four are not cached: each access runs a lookup and appends the
        /// element only if it is still missing.
        /// </summary>
        public XmlNode VCCodeIncludes => XmlHelper.CreateOrGetElement(VCCodeModel, "VCCodeIncludes");

        public XmlNode VCCodeFunctions => XmlHelper.CreateOrGetElement(VCCodeModel, "VCCodeFunctions");

        public XmlNode VCCodeMacros => XmlHelper.CreateOrGetElement(VCCodeModel, "VCCodeMacros");

        public XmlNode VCCodeVariables => XmlHelper.CreateOrGetElement(VCCodeModel, "VCCodeVariables");

        /// <summary>
        /// Reads true only for the exact value "1". The setter writes "1" or "0", whereas
        /// SetCompilePropertyBoolean writes an empty string for false.
        /// </summary>
        public bool IncludeDebug {
            get {
                if ( GetCompileProperty("IncludeDebug") == "1" ) {
                    return true;
                }

                return false;
            }
            set {
                if ( value ) {
                    SetCompileProperty("IncludeDebug", "1");
                }
                else {
                    SetCompileProperty("IncludeDebug", "0");
                }
            }
        }

        public XmlNode Upload {
            get {
                if ( _upload != null ) {
                    return _upload;
                }

                _upload = XmlHelper.CreateOrGetElement(Program, "Upload");
                return _upload;
            }
        }

        public XmlNode Platform {
            get {
                if ( _platform != null ) {
                    return _platform;
                }

                _platform = XmlHelper.CreateOrGetElement(Program, "Platform");
                return _platform;
            }
        }

        public XmlNode DebugWindows {
            get {
                if ( _debugwindows != null ) {
                    return _debugwindows;
                }

                _debugwindows = XmlHelper.CreateOrGetElement(Debug, "DebugWindows");
                return _debugwindows;
            }
        }

        /// <summary>
        /// Scans only the direct DebuggerExtension children of DebuggerExtensions and returns the
        /// first one whose Name matches, so a later duplicate is never reached; returns null when
        /// nothing matches.
        /// </summary>
        private XmlNode FindDebuggerExtension(string extName) {
            foreach ( XmlNode ext in DebuggerExtensions.SelectNodes("DebuggerExtension") ) {
                if ( XmlHelper.GetAttribute(ext, "Name") == extName ) {
                    return ext;
                }
            }

            return null;
        }

        public XmlNode GetDebuggerExtension(string extName) {
            return FindDebuggerExtension(extName);
        }

        /// <summary>
        /// Returns an empty string both when the extension or attribute is missing and when any
        /// step throws, so a caller cannot tell these cases apart.
        /// </summary>
        public string GetDebuggerExtensionPropertyValue(string extName, string sPropertyName) {
            try {
                XmlNode ext = FindDebuggerExtension(extName);
                if ( ext != null ) {
                    return XmlHelper.GetAttribute(ext, sPropertyName);
                }
            }
            catch {
            }
            return "";
        }

        /// <summary>
        /// Creates the extension element with its Name on first use, then writes the attribute
        /// directly through XmlHelper rather than SetProperty. This path therefore neither saves
        /// under AutoSave nor sets IsDirty, and it swallows any exception.
        /// </summary>
        public void SetDebuggerExtensionPropertyValue(string extName, string sPropertyName, string sValue) {
            try {
                XmlNode ext = FindDebuggerExtension(extName);
                if ( ext == null ) {
                    ext = XmlHelper.CreateElement(DebuggerExtensions, "DebuggerExtension");
                    XmlHelper.SetAttribute(ext, "Name", extName);
                }

                XmlHelper.SetAttribute(ext, sPropertyName, sValue);
            }
            catch {
            }

            return;
        }

        public XmlNode DebuggerExtensions {
            get {
                if ( _debugExtensions != null ) {
                    return _debugExtensions;
                }

                _debugExtensions = XmlHelper.CreateOrGetElement(Debug, "DebuggerExtensions");
                return _debugExtensions;
            }
        }

        /// <summary>
        /// Board and BoardSource are looked up afresh on each access, creating Platform, Board and
        /// BoardSource as needed.
        /// </summary>
        public XmlNode Board => XmlHelper.CreateOrGetElement(Platform, "Board");

        public XmlNode BoardSource => XmlHelper.CreateOrGetElement(Board, "BoardSource");

        public XmlNode BreakPoints {
            get {
                if ( _breakpoints != null ) {
                    return _breakpoints;
                }

                _breakpoints = XmlHelper.CreateOrGetElement(Program, "BreakPoints");
                return _breakpoints;
            }
        }

        #endregion

        /// <summary>
        /// Writes the whole document over SettingsFullName. A failure is rethrown, wrapped with the
        /// path, and leaves IsDirty unchanged.
        /// </summary>
        public void Save() {
            try {
                _SettingsXmlDoc.Save(_SettingsFullName);
            }
            catch ( Exception ex ) {
                throw new Exception("Visual Micro: Unable to save new program settings file\r\n" + _SettingsFullName, ex);
            }

            IsDirty = false;
        }

        private string GetProperty(XmlNode x, string propertyName) {
            return XmlHelper.GetAttribute(x, propertyName);
        }

        /// <summary>
        /// Writes only when the new value differs from the current one, and a missing attribute
        /// reads as an empty string. Setting "" on an attribute that does not exist therefore
        /// creates nothing and neither saves nor marks dirty, while setting "1" over "0" replaces
        /// the value and then saves or marks dirty.
        /// </summary>
        private void SetProperty(XmlNode x, string propertyName, string propertyValue) {
            if ( XmlHelper.GetAttribute(x, propertyName) != propertyValue ) {
                XmlHelper.SetAttribute(x, propertyName, propertyValue);
                if ( AutoSave ) {
                    Save();
                }
                else {
                    _IsDirty = true;
                }
            }
        }

        private string GetRootProperty(string propertyName) {
            return GetProperty(Root, propertyName);
        }

        private void SetRootProperty(string propertyName, string propertyValue) {
            SetProperty(Root, propertyName, propertyValue);
        }


        public string GetProgramProperty(string propertyName) {
            return GetProperty(Program, propertyName);
        }

        public void SetProgramProperty(string propertyName, string propertyValue) {
            SetProperty(Program, propertyName, propertyValue);
        }

        public string GetPlatformProperty(string propertyName) {
            return GetProperty(Platform, propertyName);
        }

        public void SetPlatformProperty(string propertyName, string propertyValue) {
            SetProperty(Platform, propertyName, propertyValue);
        }

        public string GetDebugProperty(string propertyName) {
            return GetProperty(Debug, propertyName);
        }

        public void SetDebugProperty(string propertyName, string propertyValue) {
            SetProperty(Debug, propertyName, propertyValue);
        }

        public string GetCompileProperty(string propertyName) {
            return GetProperty(Compile, propertyName);
        }


        /// <summary>
        /// True only when the Debug IsGdb attribute is not "1" and the Compile IncludeDebug
        /// attribute is neither "0" nor empty. So IncludeDebug "2" gives true here while
        /// IncludeDebug returns false, and IsGdb "1" gives false whatever IncludeDebug holds.
        /// </summary>
        public bool IncludeSoftDebug {
            get {
                if ( GetDebugProperty("IsGdb") != "1" && GetCompileProperty("IncludeDebug") != "0" && GetCompileProperty("IncludeDebug") != "" ) {
                    return true;
                }

                return false;
            }
        }

        /// <summary>
        /// Only "1" counts as true, and any exception while reading, such as from a document that
        /// was never assigned, yields false.
        /// </summary>
        public bool GetCompilePropertyBoolean(string propertyName) {
            try {
                return GetProperty(Compile, propertyName) == "1" ? true : false;
            }
            catch ( Exception ex ) {
                return false;
            }
        }

        public void SetCompileProperty(string propertyName, string propertyValue) {
            SetProperty(Compile, propertyName, propertyValue);
        }

        /// <summary>
        /// False is stored as an empty string, so on a node without the attribute nothing is
        /// created (see SetProperty).
        /// </summary>
        public void SetCompilePropertyBoolean(string propertyName, bool propertyValue) {
            SetProperty(Compile, propertyName, (propertyValue ? "1" : ""));
        }

        public string GetBoardProperty(string propertyName) {
            return GetProperty(Board, propertyName);
        }

        public void SetBoardProperty(string propertyName, string propertyValue) {
            SetProperty(Board, propertyName, propertyValue);
        }

        /// <summary>
        /// Leaves the document unassigned, so SettingsXmlDoc must be set before any node accessor
        /// or property method is used.
        /// </summary>
        public ProgramSettingsReader(string settingsFullName) {
            _SettingsFullName = settingsFullName;
            //Do nothing, mainly for newed up Sketches with no project
        }

        /// <summary>
        /// For a program at Blink\src\Blink.ino, the folder is Blink, because an src folder
        /// (matched case-insensitively) is replaced by its parent. The settings folder is then
        /// Blink\__vm, or Blink\.vs\__vm when Blink holds CppProperties.json and __vm does not
        /// exist yet. The file is the value of _SettingsExt followed by .vmps.xml.
        /// </summary>
        public ProgramSettingsReader(string programFullName, string _SettingsExt) {
            var fi = new System.IO.FileInfo(programFullName);
            var di = fi.Directory;
            if ( di.Name.ToLower() == "src" ) {
                //source files in an src folder need to look above them. 
                di = di.Parent;
            }

            // This check comes after the src adjustment but before any folder is created, so a
            // missing program leaves the disk untouched.
            if ( !fi.Exists ) {
                throw new Exception("Visual Micro: Program not found opening settings\r\n" + programFullName);
            }

            String settingsDir = di.FullName + @"\" + _SettingsBaseLocation;
            var specialcase = System.IO.Path.Combine(di.FullName, "CppProperties.json");
            if ( System.IO.File.Exists(specialcase) && !System.IO.Directory.Exists(settingsDir) ) {
                settingsDir = System.IO.Path.Combine(di.FullName, @".vs\" + _SettingsBaseLocation);
            }
            var siDi = new System.IO.DirectoryInfo(settingsDir);
            if ( !siDi.Exists ) {
                try {
                    siDi.Create();
                }
                catch ( Exception ex ) {
                    throw new Exception("Visual Micro: Unable to create settings folder \r\n" + settingsDir, ex);
                }
            }

            var settingsFile = _SettingsExt + ".vmps.xml";

            // Parts are joined with a backslash, so the path is Windows-style.
            _SettingsFullName = settingsDir + @"\" + settingsFile;

            CreateOrOpenXmlSettings();

            // These writes go through SetProperty, so they mark the reader dirty only on a new
            // file or when the stored name, extension or location differs; nothing is saved here.
            SetProgramProperty("Name", System.IO.Path.GetFileNameWithoutExtension(fi.FullName));
            SetProgramProperty("Ext", fi.Extension);
            SetProgramProperty("Location", di.FullName);
        }


        /// <summary>
        /// A missing or empty file is treated as a new, empty document; any other file that cannot be
        /// read raises an error, so its contents are not replaced on the next save.
        /// </summary>
        private void CreateOrOpenXmlSettings() {
            _SettingsXmlDoc = new XmlDocument();
            try {
                SettingsXmlDoc.Load(_SettingsFullName);
                // SettingsIsNew is set on both the success and the fallback path, so it always
                // reflects the latest load attempt.
                SettingsIsNew = false;
            }
            catch ( Exception ex ) {
                if ( System.IO.File.Exists(_SettingsFullName) && new System.IO.FileInfo(_SettingsFullName).Length > 0 ) {
                    throw new Exception("Visual Micro: Unable to read program settings file\r\n" + _SettingsFullName, ex);
                }
                SettingsIsNew = true;
                SettingsXmlDoc = new XmlDocument();
            }
        }

        /// <summary>
        /// True when either the Compile ReportDigitalPins or the Debug AutoReportDigitalPins
        /// attribute is exactly "1". The three methods below follow the same pattern for analog
        /// pins, free memory and I2C scans.
        /// </summary>
        public bool IncludesDigitalPinReports() {
            if ( GetCompileProperty(DebugAttributes.ReportDigitalPins) == "1" || GetDebugProperty(DebugAttributes.AutoReportDigitalPins) == "1" ) {
                return true;
            }

            return false;
        }

        public bool IncludesAnalogPinReports() {
            if ( GetCompileProperty(DebugAttributes.ReportAnalogPins) == "1" || GetDebugProperty(DebugAttributes.AutoReportAnalogPins) == "1" ) {
                return true;
            }

            return false;
        }

        public bool IncludesFreeMemoryReports() {
            if ( GetCompileProperty(DebugAttributes.ReportFreeMemory) == "1" || GetDebugProperty(DebugAttributes.AutoReportFreeMemory) == "1" ) {
                return true;
            }

            return false;
        }


        /// <summary>
        /// Here the Debug attribute checked is AutoReportI2CScan, not a name built from ReportI2C.
        /// </summary>
        public bool IncludesI2CScanReports() {
            if ( GetCompileProperty(DebugAttributes.ReportI2C) == "1" || GetDebugProperty(DebugAttributes.AutoReportI2CScan) == "1" ) {
                return true;
            }

            return false;
        }
    }
}
