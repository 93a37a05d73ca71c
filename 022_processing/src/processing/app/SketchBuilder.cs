/*
 * Collects a sketch's source files from its folder, merges the .pde and .ino files into one
 * generated C++ source in a per-sketch build folder, and maps compiler messages back to the files
 * they came from. Construction loads the folder into a code list sorted by ordinal key, with the
 * primary file keyed under a leading dot so it comes first. preprocess walks that list in key
 * order, records each merged file's line offset, resolves imported libraries and copies .c, .cpp
 * and .h files beside the generated source. placeException relies on those same offsets and that
 * same key order to turn a generated-file line back into a file index and line. Board preferences
 * are fetched through the editor on each use and drive the include paths, build folder name and
 * size checks.
 */
using System;
using System.IO;
using System.Text;
using System.Windows.Forms;
using System.Collections;
using System.Collections.Generic;
using Visual.Micro.ProgramConfiguration;
using Visual.Micro.BreakPointManager;

namespace processing.app {
    /// <summary>
    /// Several members are filled by preprocess and read later: pdePreProcessor, importedLibraries
    /// and the merged-file offsets. GetExtraImportNameList and the generated-file branch of
    /// placeException need preprocess to have run first.
    /// </summary>
    public class SketchBuilder {
        /// <summary>
        /// InitSketchBuilder creates this as an empty list. Nothing in this class adds entries to
        /// it.
        /// </summary>
        public List<string> LastBuildExceptions;
        private Visual.Micro.ProgramConfiguration.ProgramSettings _ProgramSettings;
	   public Visual.Micro.ProgramConfiguration.ProgramSettings ProgramSettings {
		  get {return _ProgramSettings;}
		  set {_ProgramSettings = value;}
	   }
	   /// <summary>
	   /// When this is set before load runs, each SketchCode receives the breakpoints recorded for
	   /// its full path. Setting it later does not change code that has already been loaded.
	   /// </summary>
	   private Visual.Micro.BreakPointManager.BreakPointManager _BreakPoints;
        public Visual.Micro.BreakPointManager.BreakPointManager BreakPoints {
		  get {return _BreakPoints;}
		  set {_BreakPoints = value;}
	   }
           /// <summary>
           /// This cache is filled on the first read of LibraryDirectoryList and is never rebuilt,
           /// so a later change to AllowLibsInSketchParent has no effect on it.
           /// </summary>
           List<DirectoryInfo> _lookupPaths;
        /// <summary>
        /// Holds either a path given through the BuildPath setter or the default path computed in
        /// BuildFolder. It is read only while tempBuildFolder is still null.
        /// </summary>
        string tempBuildPath;
        /// <summary>
        /// Caches the resolved build folder. Once it is non-null, BuildFolder returns it without
        /// looking at tempBuildPath again.
        /// </summary>
        DirectoryInfo tempBuildFolder;

        /// <summary>
        /// Returns the live list that load builds, not a copy, so changes made by callers are seen
        /// by preprocess and placeException.
        /// </summary>
        internal System.Collections.Generic.SortedList<string, SketchCode> CodeList {
            get { return code; }
        }

        SketchEditor _editor;
        public SketchEditor Editor {
            get {return _editor;}
            set {_editor = value;}
        }

        /// <summary>
        /// GetBytes returns only the encoded characters. The constructor flag affects GetPreamble
        /// alone, so no byte-order mark reaches the stream.
        /// </summary>
        private static void AddText(FileStream fs, string value)
        {
            byte[] info = new UTF8Encoding(true).GetBytes(value);
            fs.Write(info, 0, info.Length);
        }

        /// <summary>
        /// FileMode.CreateNew makes this throw an IOException when the target file already exists,
        /// so existing files are never overwritten. On success it returns the full path of the new
        /// file.
        /// </summary>
        private string saveFile(string sOut, string sPath, string sFileName)
        {
            string path = sPath;
            FileInfo f;
            FileStream fStream;
            f = new FileInfo(path + Path.DirectorySeparatorChar + sFileName);
            fStream = new FileStream(f.FullName, FileMode.CreateNew);
            AddText(fStream, sOut);
            fStream.Close();
            return f.FullName;
        }

        /// <summary>
        /// Extensions include the leading dot and are compared case-sensitively with
        /// FileInfo.Extension in load. For example, "Blink.INO" does not match ".ino" and is
        /// skipped.
        /// </summary>
        public String[] getExtensions() {
            return new String[] {".ino",
                ".pde",
                ".c", ".cpp", ".h", ".hh" };
        }
        public String getName() {
            return name;
        }
        public FileInfo primaryFile;
        string name;
        DirectoryInfo folder;
        SketchCode current;
        int currentIndex;
        public PdePreprocessor pdePreProcessor;
        int codeCount;
        public bool AllowLibsInSketchParent  = false;
        public  bool AutoGeneratePrototypes=true;
        /// <summary>
        /// ProgramSettings and BreakPoints stay null with this constructor, so load creates each
        /// SketchCode without breakpoints and preprocess adds no debug header.
        /// </summary>
        public SketchBuilder(SketchEditor leditor, String path) {
            Editor = leditor;
            primaryFile = new FileInfo(path);
            InitSketchBuilder();
        }
        /// <summary>
        /// ps must not be null because RuntimeBreakPointManager is read from it directly. Both
        /// fields are assigned before InitSketchBuilder because load reads them.
        /// </summary>
        public SketchBuilder(SketchEditor leditor, String path,ProgramSettings ps) {
            _ProgramSettings = ps;
            Editor = leditor;
            primaryFile = new FileInfo(path);
            BreakPoints = ps.RuntimeBreakPointManager;
            InitSketchBuilder();
        }
        void InitSketchBuilder() {
            LastBuildExceptions = new List<string>();
            String primaryName = primaryFile.Name;
            // This drops the last four characters, which fits a dot plus a three-letter extension.
            // For example, "Blink.ino" becomes "Blink", and that value later names the generated
            // .cpp file and the build subfolder.
            name = primaryName.Substring(0, primaryName.Length - 4);
            folder = new DirectoryInfo(primaryFile.DirectoryName);
            load();
        }

        public string AllIncludedPathsString() {
            return AllIncludedPathsString(false);
        }

        public string AllIncludedPathsString(bool allLibPaths) {
            SketchBuilder builder = this;
            System.IO.StringWriter output = new System.IO.StringWriter();
            output.Write(builder.corePath + ";");
            if ((Editor.getBoardPreferences() != null)) {
                if (_editor.getBoardPreferences().HasVariant) output.Write(_editor.getBoardPreferences().boardVariantFullPath + ";");
                // The merged string is written as it is, and no separator is added here.
                if (!string.IsNullOrEmpty(_editor.getBoardPreferences().get("intellisense.include.paths.more"))) output.Write(_editor.getBoardPreferences().getMergeAndToString("intellisense.include.paths.more"));
            }
            // importedLibraries stays null until preprocess has run. The fallback to an empty list
            // then makes this loop add nothing.
            foreach (SketchLibrary library in builder.getImportedLibraries() ?? new SketchLibraryList()) {
                foreach (DirectoryInfo srcFolder in library.getSrcFolders(builder.boardPreferences.TargetPlatform.getName())) {
                    var srcFolderPath = srcFolder.FullName;
                    output.Write(srcFolderPath + ";");
                    output.Write(srcFolderPath + @"\utility;");
                }
            }

            // Only the first branch whose test holds is written. The order is: a cygwin toolset,
            // an explicit toolchain path, a non-avr architecture, board-supplied include paths, no
            // WinAvr location set, and otherwise the WinAvr folders.
            if (boardPreferences.get("build.toolset").ToLower() == "cygwin") {
                if (SketchBase.GlobalProperties.CygwinUsrDirectory != "") output.Write(System.Environment.ExpandEnvironmentVariables(SketchBase.GlobalProperties.CygwinUsrDirectory) + "\\include;");
                output.Write(boardPreferences.ArchitectureCodeEditorIncludeFolders);

                var toolSet = boardPreferences.get("build.toolset").ToUpper();
                // Builds an environment variable name from the toolset with dashes, dots and plus
                // signs removed. For example, "arm-none-eabi.4.8" becomes
                // "%ARMNONEEABI48_GCC_INCLUDE_PATHS%".
                var gccVariable = "%" + toolSet.Replace("-", "").Replace(".", "").Replace("+", "") + "_GCC_INCLUDE_PATHS%";
                var path = System.Environment.ExpandEnvironmentVariables(gccVariable);
                // ExpandEnvironmentVariables leaves an undefined variable as written, so a result
                // equal to gccVariable means the variable is not set. Trailing semicolons are
                // trimmed and exactly one is added back.
                if ((path != "") && (path != gccVariable)) output.Write(path.TrimEnd(";".ToCharArray()) + ";");
                output.Write(boardPreferences.ArchitectureCodeEditorIncludeFolders);
            } else if (boardPreferences.get("build.toolchain.path") != "") {
                output.Write(boardPreferences.get("build.toolchain.path") + "\\include;");
            } else if (boardPreferences.ArchitectureName != "avr") {
                output.Write(boardPreferences.ArchitectureCodeEditorIncludeFolders);
            } else if (boardPreferences.get("intellisense.include.paths") != "") {
                output.Write(boardPreferences.getMergeAndToString("intellisense.include.paths"));
            } else if (SketchBase.GlobalProperties.WinAvrLocation == "") {
                // The base path is lowercased so that the lowercase "tools\avr\bin" pattern
                // matches whatever case the install path uses. For example,
                // "C:\IDE\hardware\tools\avr\bin" becomes "c:\ide\hardware\tools\avr\avr\include".
                output.Write(builder.avrBasePath.ToLower().Replace(@"tools\avr\bin", @"tools\avr\avr\include") + ";");
                output.Write(builder.avrBasePath.ToLower().Replace(@"tools\avr\bin", @"tools\avr\avr\include\avr") + ";");
                output.Write(builder.avrBasePath.ToLower().Replace(@"tools\avr\bin", @"tools\avr\avr") + ";");
                output.Write(builder.avrBasePath.ToLower().Replace(@"tools\avr\bin", @"tools\avr\lib\gcc\avr\4.3.2\include") + ";");
            } else {
                output.Write(SketchBase.GlobalProperties.WinAvrLocation + @"\avr\include;");
                output.Write(SketchBase.GlobalProperties.WinAvrLocation + @"\avr\include\avr;");
                output.Write(SketchBase.GlobalProperties.WinAvrLocation + @"\avr" + ";");
                output.Write(SketchBase.GlobalProperties.WinAvrGccVersionedPath + ";");
            }
            return output.ToString();
        }

        /// <summary>
        /// Turns a name into one made only of ASCII letters, digits and underscores that does not
        /// start with a digit. Every other character becomes an underscore, and a leading digit
        /// gets an underscore placed before it. For example, "2my-sketch" becomes "_2my_sketch".
        /// origName must have at least one character, because c[0] is read without a length check.
        /// </summary>
        internal static String sanitizeName(String origName) {

            char[] c = origName.ToCharArray();
            System.IO.StringWriter sb = new System.IO.StringWriter();
            // can't lead with a number, so add an underscore as the first
            // character if the name starts with a number.
            if ((c[0] >= '0') && (c[0] <= '9')) {
                sb.Write('_');
            }
            for (int i = 0; i < c.Length; i++) {
                if (((c[i] >= '0') && (c[i] <= '9')) ||
                ((c[i] >= 'a') && (c[i] <= 'z')) ||
                ((c[i] >= 'A') && (c[i] <= 'Z'))) {
                    sb.Write(c[i]);
                } else {
                    sb.Write('_');
                }
            }
            // let's also make sure the file name is < 63 chars as is recommended
            // for the class name
            if (sb.ToString().Length > 63) {
                string tmpstring = sb.ToString().Substring(0, 63);
                sb = new System.IO.StringWriter();
                sb.Write(tmpstring);
            }
            return sb.ToString();
        }
        /// <summary>
        /// True only when sanitizing changes nothing. For example, "my_sketch" passes, while "my
        /// sketch" and "1sketch" fail.
        /// </summary>
        internal static bool isSanitaryName(String name) {
            return sanitizeName(name).Equals(name);
        }
        /// <summary>
        /// Replaces the whole code list on each call. Only files with a listed extension whose base
        /// name is already sanitary are kept, so a file such as "my sketch.ino" is left out without
        /// any error.
        /// </summary>
        protected void load() {
            //sketch files
            code = new SortedList<string, SketchCode>(StringComparer.Ordinal);
            FileInfo[] infos = folder.GetFiles();
            codeCount = 0;
            String[] exts = getExtensions();
            foreach (FileInfo info in infos) {
                String fileName = info.FullName;
                if (fileName.StartsWith(".")) continue; // Ignore dot files (".cvsignore", "._*", ".DS_Store", etc.)
                if (Array.IndexOf(getExtensions(), info.Extension) != -1) {
                    if (isSanitaryName(info.Name.Replace(info.Extension, ""))) {
                        // An ordinal '.' sorts before digits, letters and '_', and sanitary names
                        // hold only those characters. The primary file therefore always sits at
                        // index 0 of the sorted list, and preprocess merges it first.
                        String key = (info.Name == primaryFile.Name) ? "." + info.Name : info.Name;
                        if (BreakPoints != null)
                            code.Add(key, new SketchCode(info, ProgramSettings, BreakPoints.BreakPointsOfFile(info.FullName)));
                        else
                            code.Add(key, new SketchCode(info, ProgramSettings));
                        
                    }
                }
                   
            }
            // codeCount is fixed here. CodeCount, getCodeIndex and placeException use it as the
            // list length, so it must be refreshed whenever the list changes.
            codeCount = code.Count;
        }
        public static String scrubComments(String what) {
            System.IO.StringWriter sb = new System.IO.StringWriter();
            char[] c = what.ToCharArray();
            for (int i = 0; i < c.Length; ) {
                if ((c[i] == '/') && (i < c.Length - 1) && (c[i + 1] == '/')) {
                    c[i++] = ' ';
                    c[i++] = ' ';
                    while ((i < c.Length) && (c[i] != '\n')) {
                        c[i++] = ' ';
                    }
                } else if ((c[i] == '/') && (i < c.Length - 1) && (c[i + 1] == '*')) {
                    c[i++] = ' ';
                    c[i++] = ' ';
                    bool endOfComment = false;
                    while (i < c.Length - 1) {
                        if ((c[i] == '*') && (c[i + 1] == '/')) {
                            c[i++] = ' ';
                            c[i++] = ' ';
                            endOfComment = true;
                            break;
                        } else {
                            c[i++] = ' ';
                        }
                    }
                    if (!endOfComment) {
                        throw new Exception("Missing the */ from the end of a /* comment */");
                    }
                } else {
                    sb.Write(c[i]);
                    i++;
                }
            }
            // Replace makes a single pass over non-overlapping matches. For example, four newlines
            // in a row become three, not two.
            return sb.ToString().Replace("\n\n\n", "\n\n"); // Remove some blank lines caused by the scrubbing
        }
        public String avrBasePath {
            get {
                return SketchBase.getAvrBasePath();
            }
        }
        /// <summary>
        /// Reads the board's core folder on each access, so it follows the editor's current board.
        /// </summary>
        public String corePath {
            get {
                Board boardPreferences = Editor.getBoardPreferences();
                var platform = boardPreferences.get("build.core");
                var core = boardPreferences.CoreFolder;
                return core;
            }
        }
        /// <summary>
        /// The getter resolves and caches the folder through BuildFolder. The setter only stores
        /// the path, and that path is used only if BuildFolder has not been read yet.
        /// </summary>
        public String BuildPath {
            get {
                return BuildFolder.FullName;
            }
            set {
                tempBuildPath = value;
            }
        }
        /// <summary>
        /// The first read resolves the folder and caches it. With no path given, the default path
        /// ends in sketch name and then board name. An existing folder there is deleted unless
        /// .vm_sys\arduino_version.txt matches SketchBase.aVERSION_NAME. The folder is then
        /// created, and an empty folder gets that marker written. A path given through the setter
        /// skips the version check.
        /// </summary>
        public DirectoryInfo BuildFolder {
            get {
                if (tempBuildFolder == null) {
                    DirectoryInfo d;
                    bool deleteBuild;
                    FileInfo f;
                    string t;
                                        
                    if (tempBuildPath == null) {
                        // The default layout is <LocalAppData>\TorveZa\Arduino\Builds\<sketch
                        // name>\<board name>. Each parent is created before the next level is
                        // appended.
                        tempBuildPath = System.Environment.GetFolderPath(System.Environment.SpecialFolder.LocalApplicationData) + "\\TorveZa\\Arduino\\Builds";
                        tempBuildFolder = new DirectoryInfo(tempBuildPath);
                        // Each level is created in turn so that the board-level folder has a
                        // parent that already exists.
                        if (!tempBuildFolder.Exists) tempBuildFolder.Create();
                        tempBuildPath += Path.DirectorySeparatorChar + name;
                        tempBuildFolder = new DirectoryInfo(tempBuildPath);
                        if (!tempBuildFolder.Exists) tempBuildFolder.Create();
                        tempBuildPath += Path.DirectorySeparatorChar + Editor.getBoardPreferences().BoardName;
                        tempBuildFolder = new DirectoryInfo(tempBuildPath);
                        if (tempBuildFolder.Exists) {
                            d = new DirectoryInfo(tempBuildFolder.FullName + Path.DirectorySeparatorChar + ".vm_sys");
                            deleteBuild = true;
                            if (d.Exists) {
                                f = new FileInfo(d.FullName + Path.DirectorySeparatorChar + "arduino_version.txt");
                                if (f.Exists) {
                                    t = System.IO.File.ReadAllText(f.FullName);
                                    if (t == SketchBase.aVERSION_NAME) deleteBuild = false;
                                }
                            }
                            if (deleteBuild) {
                                if (tempBuildFolder.Exists) {
                                    try {
                                        // If the recursive delete fails, the build continues only
                                        // when the folder turns out to be empty afterwards.
                                        // Remaining contents, or an error while listing them, lead
                                        // to the same exception.
                                        tempBuildFolder.Delete(true);
                                    } catch (System.Exception ex) {
                                        try {
                                            if ((tempBuildFolder.GetFiles().Length > 0) || (tempBuildFolder.GetDirectories().Length > 0))
                                                throw new System.Exception("A clean Boardforge build is required but the temporary build folder is in use and can not be deleted\r\n\tPlease close all documents that are located in this folder file://" + tempBuildFolder.FullName);
                                        } catch {
                                            throw new System.Exception("A clean Boardforge build is required but the temporary build folder is in use and can not be deleted\r\n\tPlease close all documents that are located in this folder file://" + tempBuildFolder.FullName);
                                        }

                                    }
                                }
                            }
                        }
                        tempBuildFolder = new DirectoryInfo(tempBuildPath); // get refresh with new deleted status;
                        if (!tempBuildFolder.Exists) System.IO.Directory.CreateDirectory(tempBuildFolder.FullName);
                        tempBuildFolder = new DirectoryInfo(tempBuildPath); //refresh after created
                        if (!tempBuildFolder.Exists) MessageBox.Show("Unable to create temp build folder" + tempBuildFolder.FullName, "Boardforge");
                        // The single & evaluates both listings. The marker is written only into an
                        // empty folder, and a failure to write it is ignored, so an untagged
                        // folder is deleted again on the next default resolution.
                        if ((tempBuildFolder.GetFiles().Length == 0) & (tempBuildFolder.GetDirectories().Length == 0)) {
                            try {
                                d = new DirectoryInfo(tempBuildFolder.FullName + Path.DirectorySeparatorChar + ".vm_sys");
                                d.Create();
                                f = new FileInfo(d.FullName + Path.DirectorySeparatorChar + "arduino_version.txt");
                                File.WriteAllText(f.FullName, SketchBase.aVERSION_NAME);
                            } catch (System.Exception ex) { }
                        }
                    }
                    // This block runs for both a given path and the default path. For the default
                    // path it repeats the steps above, and it finds the folder already holding the
                    // marker.
                    tempBuildFolder = new DirectoryInfo(tempBuildPath);
                    if (!tempBuildFolder.Exists) {
                        tempBuildFolder.Create();
                    }
                    if ((tempBuildFolder.GetFiles().Length == 0) & (tempBuildFolder.GetDirectories().Length == 0)) {
                        try {
                            d = new DirectoryInfo(tempBuildFolder.FullName + Path.DirectorySeparatorChar + ".vm_sys");
                            d.Create();
                            f = new FileInfo(d.FullName + Path.DirectorySeparatorChar + "arduino_version.txt");
                            File.WriteAllText(f.FullName, SketchBase.aVERSION_NAME);
                        } catch (System.Exception ex) { }
                    }
                }
                return tempBuildFolder;
            }
        }
        /// <summary>
        /// which is an index into the sorted values, where 0 is the primary file. An index outside
        /// 0 to Count - 1 throws from the Values indexer.
        /// </summary>
        public void setCurrentCode(int which) {
            if ((which == currentIndex) && (current != null)) return;
            current = code.Values[which];
            currentIndex = which;
        }
        /// <summary>
        /// A new preprocessor is created and stored on every call. placeException and
        /// GetExtraImportNameList then read this latest instance.
        /// </summary>
        public String preprocess(String buildPath) {
            pdePreProcessor = new PdePreprocessor(_editor);
            return preprocess(buildPath, pdePreProcessor);
        }
        public List<String> GetExtraImportNameList {
            get {
                // This throws a NullReferenceException if preprocess has never run, because
                // pdePreProcessor is still null.
                return pdePreProcessor.getExtraImports();
            }
        }
        internal MCUTargetPlatform CurrentPlatform {
            get {
                return currentPlatform;
            }

            
        }
        /// <summary>
        /// Re-reads the platform from the current board preferences on every access.
        /// </summary>
        private MCUTargetPlatform currentPlatform { get {return boardPreferences.TargetPlatform; } }

        /// <summary>
        /// Returns "&lt;generated name&gt;.cpp". Along the way it resets importedLibraries and
        /// records offsets on every .pde and .ino file, and placeException needs those offsets to
        /// map errors back.
        /// </summary>
        public String preprocess(String buildPath, PdePreprocessor preprocessor) {
            String[] duplicateCode = null;
            classPath = buildPath;
            //Combine all of the source files into a mamoth skecthPDE
            System.IO.StringWriter bigSource = new System.IO.StringWriter();
            int bigSourceonOffset = 0;
            // Files are merged in key order, with the primary file first. Each merged file's
            // offset is the sum of the line counts before it. For example, a primary file of 20
            // lines followed by "b.ino" of 10 lines gives offsets 0 and 20.
            foreach (SketchCode single in code.Values) {
                SketchCode sc = single;
                if (sc.isExtension(".pde") | sc.isExtension(".ino")) {
                    sc.setPreprocOffset(bigSourceonOffset);
                    bigSource.Write(sc.getProgram());
                    bigSource.Write('\n');
                    bigSourceonOffset += sc.getLineCount();
                }
            }
            string customheader = "";
            if (ProgramSettings != null) {
                // This only switches prototype generation off. Nothing here switches it back on,
                // so once set to false it stays false for the life of this builder.
                if (_ProgramSettings.GetCompileProperty("AutoGeneratePrototypes") == "0") AutoGeneratePrototypes = false;
                if (ProgramSettings.GetCompileProperty("IncludeDebug") == "1") {
                    string include = "";
                    if (ProgramSettings.GetCompileProperty("ReportI2C") == "1" | ProgramSettings.GetDebugProperty("AutoReportI2CScan") == "1") {
                        include += "#include <Wire.h>\n";
                    }
                    switch(_ProgramSettings.RemoteDebugTransportType) {
                        case "SoftwareSerial":
                            string str = _ProgramSettings.GetDebugProperty("RemotePort");
                            // The software serial transport is declared only when no RemotePort is
                            // set. Empty pin settings fall back to pins 7 and 8, which gives
                            // "SoftwareSerial(7,8)".
                            if (str == "") {
                                string rx = _ProgramSettings.GetDebugProperty("PinRX");
                                string tx = _ProgramSettings.GetDebugProperty("PinTX");
                                if (rx == "") rx = "7";
                                if (tx == "") tx = "8";
                                include += "#include <SoftwareSerial.h>\n"; 
                                include += "SoftwareSerial VM_DBG_Transport = SoftwareSerial(" + rx + "," + tx + ");"+Environment.NewLine;
                            }
                            break;
                        default:
                            break;
                    }

                    // The header order is: Wire, if I2C reporting is on, then the serial
                    // transport, then the debug library header, then the memory-check header, if
                    // free-memory reporting is on.
                    customheader = include + "#include <" + _ProgramSettings.RemoteDebugLibHName + ">\n";
                    if (_ProgramSettings.GetDebugProperty("ReportFreeMemory") == "1") {
                        customheader += "#include <VM_mem_check.h>\n"; 
                    }
                }
            }
            int firstTabIndex = 0;
            try {
                //This next bit creates the derived class
                firstTabIndex = preprocessor.writePrefix(bigSource.ToString(), buildPath, name, duplicateCode, customheader,AutoGeneratePrototypes);
            } catch (Exception e) {
                String msg = "Build folder disappeared, could not be written or there was an internal problem combining pde/ino files" + "\r\n" + "OR" + "\r\n" + e.Message;
                throw new Exception(msg, e);
            }
            string sketchClassName = null;
            try {
                //This next bit creates a cpp class file, and writes it off to the build directory
                string name = preprocessor.write();
                if (name == null) {
                    throw new Exception("Could not find main class");  // this should never happen
                }
                sketchClassName = name+ ".cpp";
            } catch (FileNotFoundException e) {
                System.Console.Write(e.StackTrace.ToString());
                String msg = "Build folder disappeared or could not be written";
                throw new Exception(msg, e);
            } catch (Exception e) {
                Console.WriteLine("Uncaught exception type:" + e.GetType().ToString());
                throw e;
            }
            List<DirectoryInfo> alib_dirs = new List<DirectoryInfo>();
            alib_dirs.AddRange(LibraryDirectoryList);
            if (ProgramSettings != null) {
                if (ProgramSettings.GetCompileProperty("IncludeDebug") == "1") {
                    alib_dirs.Add(new DirectoryInfo(ProgramSettings.RemoteDebuggersBasePath));
                } 
            }
            // Libraries are found through the platform's import table. Imports that are not in the
            // table are skipped, and errors during lookup are ignored.
            importedLibraries = new SketchLibraryList();
            List<String>preprocessedImports=new List<String>();
            foreach (String imp in preprocessor.getExtraImports()) {
                if (preprocessedImports.Contains(imp)) continue;
                try {
                    if (!currentPlatform.ImportToLibraryTable.ContainsKey(imp)) continue;
                    SketchLibrary impLib = currentPlatform.ImportToLibraryTable[imp];
                    if ((impLib != null) && (!importedLibraries.Contains(impLib))) {
                        importedLibraries.Add(impLib);
 
                        // Once a library is added, every import whose header exists in that
                        // library's source folder is marked as handled. Those headers are not
                        // looked up again, even if the table maps them to a different library.
                        foreach (String i2 in preprocessor.getExtraImports()) {
                            if (File.Exists(impLib.getSrcFolder()+ @"\"+ i2)) preprocessedImports.Add(i2);
                            
                        }

                    }
                } catch (Exception e) { }

            }
            foreach (SketchCode single in code.Values) {
                SketchCode sc = single;
                // Files ending in .hh take neither branch, so they are not copied and their
                // offsets are not changed.
                if (sc.isExtension(".c") | sc.isExtension(".cpp") | sc.isExtension(".h")) {
                    string filename = sc.getFileName();
                    try {
                        System.IO.File.WriteAllText(buildPath + Path.DirectorySeparatorChar + filename, sc.getProgram());

                    } catch (Exception e) {
                        throw new Exception("Problem moving " + filename + " to the build folder", e);
                    }
                    
                } else if (sc.isExtension(".pde") | sc.isExtension(".ino")) {
                    // After this, PreprocOffset equals the merged offset plus the generated prefix
                    // length. This is the value placeException compares with generated-file lines.
                    sc.addPreprocOffset(firstTabIndex);
                }
            }

            return sketchClassName;
        }
        public Preferences preferences {
            get {
                return SketchBase.Preferences;
            }
        }
        /// <summary>
        /// Search order is: the optional libraries folder beside the sketch folder, then the
        /// sketchbook libraries, then the core libraries.
        /// </summary>
        public List<DirectoryInfo> LibraryDirectoryList {
            get {
                if (_lookupPaths != null) return _lookupPaths;
                _lookupPaths = new List<DirectoryInfo>();
                if (AllowLibsInSketchParent) _lookupPaths.Add(new DirectoryInfo(folder.Parent.FullName + Path.DirectorySeparatorChar + "libraries"));

                _lookupPaths.Add(preferences.getSketchbookLibrariesFolder());

                _lookupPaths.Add(SketchBase.getCoreLibrariesFolder());
                

                return _lookupPaths;
            }
        }
        /// <summary>
        /// Joins the folders with ';' and puts no separator at the end. For example, two folders
        /// give "C:\a;C:\b".
        /// </summary>
        public String LibraryPathItems {
            get {
                List <DirectoryInfo> libs = LibraryDirectoryList; // get  to force everything ;
                System.IO.StringWriter paths = new System.IO.StringWriter();
                int i = 0;

                foreach (DirectoryInfo lib in libs) {
                    if (i > 0) paths.Write(";");
                    paths.Write(lib.FullName);
                    i++;
                }

                return paths.ToString();
            }
        }
        SketchLibraryList importedLibraries;
        /// <summary>
        /// Returns null until preprocess has run for the first time, and after that returns the
        /// list from the latest run.
        /// </summary>
        public SketchLibraryList getImportedLibraries() {
            if (ProgramSettings != null) {
                if (ProgramSettings.GetCompileProperty("IncludeDebug") == "1") {
                }
            }
            return importedLibraries;
        }

        public virtual int CodeCount {
            get {return codeCount;}
        }
        /// <summary>
        /// Parses a compiler line of the form file:line:column: type: text. For "C:\x\a.cpp:12:5:
        /// error: foo", splitting on ':' gives six tokens. The drive letter is rejoined, so the
        /// file is "C:\x\a.cpp", line is 12 and column is 5. MessageType becomes "error" and the
        /// text is "foo".
        /// </summary>
        public virtual processing.app.debug.RunnerException placeException(String message) {

            processing.app.debug.RunnerException re;
            var filename = "";
            var errorText = "";
            var messageType = "";
            int errorLine = -1;
            int columnIndex = -1;
            int pathindex = 0;

            // An include-chain line is reordered so that its path comes first. For example, "In
            // file included from a.h:3," becomes "a.h:3:In file included from ", and the prefix
            // ends up as the error text.
            var pathsthatprecedemessage = new string[] { "                 from ", "In file included from " };
            foreach (var startsmessage in pathsthatprecedemessage)
                if (message.IndexOf(startsmessage) == 0) {
                    message = message.Replace(startsmessage, "");
                    if (message.EndsWith(",")) {
                        message = message.Substring(0, message.Length - 1);
                    }
                    if (!message.EndsWith(":")) message += ":";
                    message += startsmessage;
                }

            // A driver message about an object file is given a line of 1 and a column of -1. For
            // example, "avr-gcc: foo.cpp.o: x" becomes "foo.cpp:1:-1: x".
            if ((message.IndexOf("avr-gcc: ") == 0) || (message.IndexOf("avr-g++: ") == 0)) {
                message = message.Substring(message.IndexOf(":") + 2);
                message = message.Replace(".cpp.o", ".cpp:1:-1");
                message = message.Replace(".c.o", ".c:1:-1");
                message = message.Replace(".s.o", ".s:1:-1");
            }

            var tokens = message.Split(":".ToCharArray());
            int tokenCount = tokens.Length;
            if (tokens.Length > 1) {
                // A message ending in ':' leaves an empty last token, and that token is not
                // counted.
                if (tokens[tokens.Length - 1] == "") {
                    tokenCount = tokens.Length - 1; //error message ended in :
                }
            }

            if (tokenCount > 1) {
                // A one-character first token is taken as a drive letter and joined back to the
                // path. Parsing then starts one token later.
                if (tokens[0].Length == 1) {
                    tokens[1] = tokens[0] + ":" + tokens[1];
                    pathindex++;
                }
            }

            errorText = tokens[tokenCount - 1];
            if (tokenCount > 1 + pathindex) {
                filename = tokens[pathindex];
                if (tokens.Length > 2 + pathindex) {
                    if (int.TryParse(tokens[1 + pathindex], out errorLine)) {
                        if (tokenCount > 3 + pathindex) if (!int.TryParse(tokens[2 + pathindex], out columnIndex)) columnIndex = -1;
                    } else {
                        errorLine = -1;
                    }
                }
            }

            // When a file name is found but no line or column, the whole message minus that name
            // is used as the text.
            if ((errorLine == -1) && (columnIndex == -1) && (tokenCount > 2) && (filename != "")) { //cannot find -lcosa
                errorText = message.Replace(filename, "");
            }

            re = placeException(errorText.Trim(), filename, errorLine, columnIndex);
            // The second-to-last token becomes MessageType when it is not a number. It is set to
            // "?" when the text already contains it.
            if (tokenCount > 2) {
                if (!int.TryParse(tokens[tokenCount - 2], out pathindex)) { //unsure if 0 or 1 based, Programm Data\..\std_downcase.h: In function 'int std::tolower(int)':
                    re.MessageType = tokens[tokenCount - 2].Trim();
                    if (errorText.IndexOf(re.MessageType) > -1) re.MessageType = "?";
                }
            }
            return re;
        }

        public virtual processing.app.debug.RunnerException placeException(String message, String dotJavaFilename, int dotJavaLine) {
            return placeException(message, dotJavaFilename, dotJavaLine, -1);
        }
        /// <summary>
        /// Resolves a location in one of three ways. A copied .c, .cpp or .h file matched by name
        /// keeps its line. A file other than the generated "&lt;name&gt;.cpp" is reported as an
        /// external path. The generated file is mapped back to a merged .pde or .ino file.
        /// </summary>
        public virtual processing.app.debug.RunnerException placeException(String message, String dotJavaFilename, int dotJavaLine, int columnIndex) {
            int codeIndex = 0;
            int lineNumber = -1;
           
            for (int i = 0; i < CodeCount; i++) {
                SketchCode code = this.code.Values[i];
                if (!code.isExtension(".pde") & !code.isExtension(".ino")) { //we do not check whole path "C:\\blah\file.pde" "//blah/file.pde"
                    // The separator in front of the name stops a match on a longer name. For
                    // example, "xa.cpp" does not match "a.cpp".
                    if (dotJavaFilename.EndsWith(@"\" + code.getFileName()) | dotJavaFilename.EndsWith(@"/" + code.getFileName())) {
                        codeIndex = i;
                        lineNumber = dotJavaLine;
                        return new processing.app.debug.RunnerException(message, codeIndex, lineNumber, columnIndex);
                    }
                }
            }
            // Only a backslash path to the generated file continues below. Any other path,
            // including a forward-slash form of it, returns here unchanged.
            if (!dotJavaFilename.EndsWith(@"\" + name + @".cpp")) {
                lineNumber=dotJavaLine;
                return new processing.app.debug.RunnerException(message, dotJavaFilename, dotJavaLine, columnIndex, false);
            }
            // if no .java file by that name could be found (which will  #line directive fixes)
            codeIndex = 0;
            for (int i = 0; i < CodeCount; i++) {
                SketchCode code = this.code.Values[i];
                if ((code.getFile().Extension == ".pde") | (code.getFile().Extension == ".ino")) {
                    // Walks every .pde/.ino in key order and keeps the last one that starts, after
                    // the prototype lines, at or before the error line, so codeIndex ends on the
                    // merged file that contains that line. This depends on offsets rising in the
                    // same key order that preprocess used when merging.
                    if (code.PreprocOffset <= dotJavaLine && (lineNumber == -1 || code.PreprocOffset + pdePreProcessor.nPrototypeLines <= dotJavaLine)) {
                        codeIndex = i;
                        if (dotJavaLine > pdePreProcessor.headerCount + pdePreProcessor.nPrototypeLines)
                            lineNumber = dotJavaLine - (pdePreProcessor.nPrototypeLines + code.PreprocOffset) + 1;
                        else
                            lineNumber = dotJavaLine;
                        dotJavaFilename = code.getFile().FullName;
                    }
                }
            }
            if (codeIndex == -1) throw new Exception("Unable to match error to locate in-built code.pde");

            // figure out which line number is actually referenced

            processing.app.debug.RunnerException ee = new processing.app.debug.RunnerException(message, codeIndex, lineNumber, columnIndex, false);

            return ee;
        }

        /// <summary>
        /// Returns the live list, not a copy.
        /// </summary>
        public virtual System.Collections.Generic.SortedList<string, SketchCode> getCode() {
            return code;
        }

        public virtual SketchCode getCode(int index) {
            return code.Values[index];
        }
        /// <summary>
        /// Compares by reference and returns -1 when the object is not in the list.
        /// </summary>
        public virtual int getCodeIndex(SketchCode who) {
            for (int i = 0; i < codeCount; i++) {
                if (who == code.Values[i]) {
                    return i;
                }
            }
            return -1;
        }

        SortedList<String, SketchCode> code;
        String appletClassName;
        string classPath;
        /// <summary>
        /// Reading BuildFolder first creates or cleans the default folder, and then the build runs
        /// in it.
        /// </summary>
        public bool build(bool verbose) {
            bool bok= false;
           
            bok=build(BuildFolder.FullName, verbose);
     
            return bok;
        }
        /// <summary>
        /// buildClean reads BuildPath back through BuildFolder, while preprocess writes to
        /// lbuildPath. The two refer to the same folder when BuildFolder is first resolved here or
        /// when the call comes from build(bool). The method returns true, and failures surface as
        /// exceptions.
        /// </summary>
        public bool build(String lbuildPath, bool verbose) {
            
            BuildPath = lbuildPath;
            buildClean(false);
            String sketchClassName="";
            sketchClassName = preprocess(lbuildPath);
            

            return true;

        }
        /// <summary>
        /// Deletes source-type files and the matching object file for each. For example,
        /// "Blink.cpp" also removes "Blink.o". Other outputs are left in place.
        /// </summary>
        public void buildClean(bool cleanAll) {
            DirectoryInfo bp = new DirectoryInfo(BuildPath);
            if (bp.Exists) {
                string[] ext = new string[] { "*.cpp", "*.c", "*.h", "*.pde", "*.ino" };
                foreach (string e in ext) {
                    FileInfo[] delfi = bp.GetFiles(e);
                    foreach (FileInfo d in delfi) {
                        FileInfo df = new FileInfo(d.FullName.Replace(d.Extension, ".o"));
                        if (df.Exists) df.Delete();
                        d.Delete();
                    }
                }
            }
        }
        /// <summary>
        /// Only a RunnerException is wrapped with the size message. Any other exception type passes
        /// through unchanged.
        /// </summary>
        protected internal virtual string sizeELF(string buildPath, string suggestedClassName,string args)
        {
            string ss = "";
            processing.app.debug.Sizer sz = new processing.app.debug.Sizer(buildPath, suggestedClassName, boardPreferences);
            try
            {
               ss = sz.computeSizeInfoELF(args);
                return ss;
            }
            catch (processing.app.debug.RunnerException e)
            {
                throw new Exception("Couldn't determine program size information: " + e.Message);
            }

        }
        protected internal virtual string sizeHEX(string buildPath, string suggestedClassName) {
            string ss = "";
            processing.app.debug.Sizer sz = new processing.app.debug.Sizer(buildPath, suggestedClassName, boardPreferences);
            try {
                ss = sz.computeSizeInfoHEX();
                return ss;
            } catch (processing.app.debug.RunnerException e) {
                throw new Exception("Couldn't determine program size information: " + e.Message);
            }

        }
        protected internal virtual Board boardPreferences {
            get {
                return Editor.getBoardPreferences();
            }
        }
        /// <summary>
        /// Only size() assigns this, so ProgramSize is null until size() has run.
        /// </summary>
        processing.app.debug.Sizer sizer = null;
        public processing.app.debug.Sizer ProgramSize { get { return sizer; } }
        /// <summary>
        /// For example, a data size of 512 and a maximum of 2048 give "Minimum Memory Usage: 512
        /// bytes (25% of a 2048 byte maximum)". The result is an empty string when there is no data
        /// size, when the maximum is missing, zero or not a number, or when any exception occurs,
        /// including ProgramSize being null.
        /// </summary>
        public string dataSizeInfo { get {
            try {
                    if (ProgramSize.dataSize == 0) return "";
                    var iMax = Editor.getBoardPreferences().get("upload.maximum_data_size");
                    long iMaxN = 0;
                    long.TryParse(iMax, out iMaxN);
                    if (iMaxN != 0) {
                            var percent = ((double)ProgramSize.dataSize / (double)(iMaxN)) * 100;
                            var s = string.Format("Minimum Memory Usage: {0} bytes ({2:0}% of a {1} byte maximum)", ProgramSize.dataSize, iMaxN, percent);
                            if (ProgramSize.eepromSize>0) s+=" (eeprom used=" + ProgramSize.eepromSize + " bytes)";
                    return s;
                }
            } catch {
            }
            return "";
        } }
        /// <summary>
        /// Returns a usage line, or throws when the size is over the board maximum. A maximum that
        /// cannot be parsed leaves iMax at 0, so any positive size counts as too big. For example,
        /// 10872 bytes of 32256 reports "used 34%".
        /// </summary>
        protected internal virtual string size(string buildPath, string suggestedClassName) {
            long size = 0;
            String strMaxSize = Editor.getBoardPreferences().get("upload.maximum_size");
            if (strMaxSize == null)
                return "Unknown board size limit";
            int iMax = 0;
            int.TryParse(strMaxSize, out iMax);

            sizer = new processing.app.debug.Sizer(buildPath, suggestedClassName, boardPreferences);
            long eepromSize;
            // When the board defines a size recipe, an empty one skips sizing and returns an empty
            // string. On this path a RunnerException is not wrapped.
            if (boardPreferences.ContainsKey("recipe.size.pattern")) {
                if (boardPreferences.get("recipe.size.pattern") == "") return "";
                size = sizer.computeSize(out eepromSize);
            } else {
                try {
                    size = sizer.computeSize();
                } catch (processing.app.debug.RunnerException e) {
                    throw new System.Exception("Couldn't determine program size: " + e.Message);
                }
            }
            if (size > iMax) {
              throw new System.Exception("Sketch too big;" + size + " bytes (of a " + iMax + " byte maximum) see http://www.arduino.cc/en/Guide/Troubleshooting#size for tips on reducing it.");
            }


            double percent = ((double)size / (double)(iMax)) * 100;
            //particle.io Binary sketch size: 10872 bytes (of a 117440 byte maximum)
            var s = string.Format("Binary sketch size: {0} bytes (used {2:0}% of a {1} byte maximum)", size, iMax, percent);
            return s;
        }
    }
}

namespace Visual.Micro.Processing.Sketch {
    #region Helpers
    internal class xRegistry {
        string getStringValue(string rootKey, string subKeyName, string name)
        {
            return "";
        }
    }
    #endregion
}
