/*
 * Loads the source files of a sketch folder, merges its .ino and .pde files into one preprocessed
 * C++ unit inside a per-sketch, per-board build folder, and maps compiler messages back to the
 * original files. The constructors call load, which fills the sorted code list with the primary
 * file first. preprocess then joins the sketch files, records each file's starting line in the
 * joined text, writes the unit through PdePreprocessor and copies the other sources next to it.
 * The line mapping in placeException reads those offsets together with the preprocessor's header
 * and prototype line counts, so it needs the one-argument preprocess to have run first.
 * AllIncludedPathsString and ImportedHeaderNameList also depend on the imports found during
 * preprocessing, and the size members check the built output against the board's limits.
 */
using processing.app.debug;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Text;
using System.Windows.Forms;


using Visual.Micro.ProgramConfiguration;
using Visual.Micro.BreakPointManager;

namespace processing.app {
    public class SketchBuilder {
        /// <summary>
        /// Created empty by InitSketchBuilder, so it is non-null once either constructor has
        /// returned.
        /// </summary>
        public List<String> LastBuildExceptions;
		
		/// <summary>
		/// Compile and debug settings; preprocess reads them to decide on prototype generation and
		/// debug headers, and it skips all of that while this is null.
		/// </summary>
		private ProgramSettings _ProgramSettings;
		public ProgramSettings ProgramSettings {
			get { return _ProgramSettings; }
			set { _ProgramSettings = value; }
		}
		
		/// <summary>
		/// Supplies per-file breakpoints to each SketchCode that load creates; it stays null when
		/// the two-argument constructor is used.
		/// </summary>
		private BreakPointManager _BreakPoints;
		public BreakPointManager BreakPoints {
			get { return _BreakPoints; }
			set { _BreakPoints = value; }
		}
		
		
        private List<DirectoryInfo> _lookupPaths = null;

        private SketchEditor _editor = null;
        /// <summary>
        /// Gives other classes in the assembly the live code list, not a copy, so changes made
        /// through it affect every index-based lookup here.
        /// </summary>
        internal SortedList<String, SketchCode> CodeList {
            get { return code; }
        }
        public SketchEditor Editor {
            get { return _editor; }
            set { _editor = value; }
        }

        /// <summary>
        /// The sketch file passed to the constructor; load treats the file with this name as the
        /// main code and places it at index 0.
        /// </summary>
        public FileInfo primaryFile;
        /// <summary>
        /// The sketch name without its extension; it names the per-sketch build subfolder and the
        /// combined &lt;name&gt;.cpp that placeException looks for.
        /// </summary>
        String name;
        DirectoryInfo folder;

        SketchCode current;
        /// <summary>
        /// Used with current by setCurrentCode to skip reselecting the same entry.
        /// </summary>
        int currentIndex;

        /// <summary>
        /// Assigned only by the one-argument preprocess; placeException and ImportedHeaderNameList
        /// read it afterwards.
        /// </summary>
        public PdePreprocessor pdePreProcessor;

        int codeCount;
        /// <summary>
        /// Keyed by file name under ordinal comparison, with the primary file stored under a
        /// leading '.', so the primary file always sorts to index 0.
        /// </summary>
        SortedList<String, SketchCode> code;

        String classPath;
        /// <summary>
        /// Either the path assigned through the BuildPath setter or the path worked out lazily by
        /// BuildFolder.
        /// </summary>
        String tempBuildPath;
        /// <summary>
        /// Cache for BuildFolder; once it is set, the getter returns it without checking again.
        /// </summary>
        DirectoryInfo tempBuildFolder;

        /// <summary>
        /// Assigned only by size(), so ProgramSize and dataSizeInfo show the result of the most
        /// recent size() call.
        /// </summary>
        private Sizer sizer;


        /// <summary>
        /// Its values, in key order, are written into the include path string right after the board
        /// and sketch folder entries.
        /// </summary>
        public SortedList LocalSketchLibraryPathList = null;


        // imported libraries, changes with every import line
        SketchLibraryList importedLibraries;
        /// <summary>
        /// Encodes the text as UTF-8; GetBytes never includes the byte-order mark, so the written
        /// bytes are the text alone.
        /// </summary>
        private static void AddText(FileStream fs, string value) {
            byte[] info = new UTF8Encoding(true).GetBytes(value);
            fs.Write(info, 0, info.Length);
        }
        /// <summary>
        /// Writes sOut to sPath/sFileName and returns the full path; FileMode.CreateNew makes this
        /// throw an IOException if the file already exists.
        /// </summary>
        string saveFile(string sOut, string sPath, string sFileName) {

            string fName = sPath + Path.DirectorySeparatorChar + sFileName;

            FileInfo info = new FileInfo(fName);
            FileStream fs = new FileStream(info.FullName, FileMode.CreateNew);
            AddText(fs, sOut);
            fs.Close();
            return info.FullName;
        }


        /// <summary>
        /// load compares these against FileInfo.Extension with exact string matching, so the case
        /// of the extension must match.
        /// </summary>
        public String[] getExtensions() {
            return new String[] { ".ino", ".pde", ".c", ".cpp", ".s", ".h", ".hh" };
        }

        public String getName() {
            return name;
        }

        public bool AllowLibsInSketchParent = false;
        public bool AutoGeneratePrototypes = true;
        /// <summary>
        /// Without program settings, ProgramSettings and BreakPoints stay null, so load builds each
        /// SketchCode without breakpoints and preprocess adds no debug header.
        /// </summary>
        public SketchBuilder(SketchEditor leditor, String path) {
            Editor = leditor;
            primaryFile = new FileInfo(path);
            InitSketchBuilder();
        }

        /// <summary>
        /// ps must not be null, because its RuntimeBreakPointManager is read right away;
        /// BreakPoints has to be set before InitSketchBuilder so that load can attach breakpoints
        /// to each file.
        /// </summary>
        public SketchBuilder(SketchEditor leditor, String path, ProgramSettings ps) {
            ProgramSettings = ps;

            Editor = leditor;
            primaryFile = new FileInfo(path);
			BreakPoints = ps.RuntimeBreakPointManager;

            InitSketchBuilder();
        }

        /// <summary>
        /// Cuts the last four characters of the file name, which is the length of ".ino" or ".pde"
        /// (for example "Blink.ino" becomes "Blink"), then scans the containing folder through
        /// load.
        /// </summary>
        void InitSketchBuilder() {
            LastBuildExceptions = new List<string>();
            String path = primaryFile.Name;
            int extLength = 4;
            name = path.Substring(0, path.Length - extLength);

            folder = new DirectoryInfo(primaryFile.DirectoryName);

            load();
        }


        /// <summary>
        /// Copies BuildFolder, including its subfolders, into outDir; outDir is created if needed
        /// and existing files are overwritten.
        /// </summary>
        public void CopyOutputToFinalBuildFolder(DirectoryInfo outDir) {
            bool deep = true;
            _CopyOutputToFinalBuildFolder(BuildFolder, outDir, deep);
        }

        void BuildCleanFinalOutputFolder() {
        
        }

        /// <summary>
        /// Copies every file whose lower-cased extension is not in the ignore list, so source,
        /// header, xml and txt files are left out while everything else is copied. When deep is
        /// true it recurses into each subfolder, skipping names that start with '.' (such as
        /// .vm_sys) or start with vm_dbg in any case, and creates each target subfolder first.
        /// </summary>
        void _CopyOutputToFinalBuildFolder(DirectoryInfo from_folder, DirectoryInfo to_folder, bool deep) {
            if (!to_folder.Exists) to_folder.Create();

            List<string> ignore = new List<string>() { ".hh", ".h", ".s", ".cpp", ".c", ".xml", ".txt" };

            foreach (FileInfo fi in from_folder.GetFiles("*.*")) {

                string f = to_folder.FullName + Path.DirectorySeparatorChar + fi.Name;
                if (ignore.IndexOf(fi.Extension.ToLower()) == -1) File.Copy(fi.FullName, f, true);

            }

            if (deep) {
                foreach (DirectoryInfo fld in from_folder.GetDirectories()) {
                    if (fld.Name.IndexOf(".") == 0) continue;
                    if (fld.Name.ToLower().IndexOf("vm_dbg") == 0) continue;

                    DirectoryInfo ts = new DirectoryInfo(to_folder.FullName + Path.DirectorySeparatorChar + fld.Name);
                    if (!ts.Exists) ts.Create();
                    _CopyOutputToFinalBuildFolder(fld, ts, deep);
                }
            }
        }

        /// <summary>
        /// Returns a semicolon-separated include path list; the importedLibraries set by preprocess
        /// must already exist because it is enumerated without a null check.
        /// </summary>
        public string AllIncludedPathsString() {
            return AllIncludedPathsString(false);
        }
        /// <summary>
        /// Order of entries: core folder, board variant, extra editor paths, sketch folder (unless
        /// compiler.always_include_sketchfolder is "false"), local sketch libraries, each imported
        /// library source folder followed by its utility subfolder, platform library folders from
        /// last to first, compiler-property paths, and finally toolchain includes from the first
        /// matching branch below. Every entry ends with ';'.
        /// </summary>
        public string AllIncludedPathsString(bool allLibPaths) {
            var builder = this;
            StringWriter IncludePaths = new StringWriter();

            IncludePaths.Write(builder.corePath + ";");

            if (_editor.getBoardPreferences() != null) {

                if (_editor.getBoardPreferences().HasVariant) {
                    IncludePaths.Write(_editor.getBoardPreferences().boardVariantFullPath + ";");

                }

                if (!string.IsNullOrEmpty(_editor.getBoardPreferences().get("intellisense.include.paths.more"))) {
                    IncludePaths.Write(_editor.getBoardPreferences().getMergeAndToString("intellisense.include.paths.more"));
                }

                if (_editor.getBoardPreferences().get("compiler.always_include_sketchfolder") != "false") IncludePaths.Write(folder.FullName + ";");
            }

            if (LocalSketchLibraryPathList != null) {
                if (LocalSketchLibraryPathList.Count > 0) {
                    // The non-generic SortedList hands out its values in key order, so the local
                    // library paths keep a stable order.
                    string[] ar = new string[LocalSketchLibraryPathList.Count];
                    LocalSketchLibraryPathList.Values.CopyTo(ar, 0);
                    IncludePaths.Write(string.Join(";", ar));
                    IncludePaths.Write(";");
                }

            }
            foreach (KeyValuePair<string, SketchLibrary> trav in builder.getImportedLibraries()) {

                SketchLibrary library = trav.Value;

                // Library source folders depend on the target platform's name, so the same library
                // can add different folders on different platforms.
                foreach (DirectoryInfo src in library.getSrcFolders(builder.boardPreferences.TargetPlatform.getName())) {
                    string path = src.FullName;

                    IncludePaths.Write(path + ";");
                    IncludePaths.Write(path + "\\utility;");

                }
            }
            List<DirectoryInfo> platformLibraryFolders = _editor.getBoardPreferences().TargetPlatform.getPlatformLibraryFolders();

            // Walks the list backwards, so the last platform library folder is written first.
            for (int l = platformLibraryFolders.Count - 1; l >= 0; l--) {
                DirectoryInfo alibrary = platformLibraryFolders[l];
                IncludePaths.Write(alibrary.FullName + ";");
            }

            List<String> paths = boardPreferences.GetIncludePathsFromCompilerProperty();
            if (paths != null && paths.Count > 0) {
                IncludePaths.Write(string.Join(";", paths));
                IncludePaths.Write(";");
            }



            // Toolchain includes come from the first matching case: a cygwin toolset, an explicit
            // build.toolchain.path, a non-avr architecture, explicit intellisense.include.paths, a
            // default location worked out from avrBasePath, or a configured WinAvr location.
            if (boardPreferences.get("build.toolset").ToLower() == "cygwin") {
                //  OUTPUT INCLUDES 
                if (SketchBase.GlobalProperties.CygwinUsrDirectory != "")
                    IncludePaths.Write(Environment.ExpandEnvironmentVariables(SketchBase.GlobalProperties.CygwinUsrDirectory) + "\\include;");

                IncludePaths.Write(boardPreferences.ArchitectureCodeEditorIncludeFolders);
                string varname = boardPreferences.get("build.toolset").ToUpper();
                // Builds an environment variable name from the toolset with '-', '.' and '+'
                // removed; for example, toolset "cygwin" gives %CYGWIN_GCC_INCLUDE_PATHS%.
                string front = "%" + varname.Replace("-", "").Replace(".", "").Replace("+", "") + "_GCC_INCLUDE_PATHS%";
                string back = Environment.ExpandEnvironmentVariables(front);
                // ExpandEnvironmentVariables returns an undefined variable unchanged, so back ==
                // front means the variable is not set; when it is set, trailing semicolons are
                // trimmed and exactly one is added.
                if (back != "" && back != front)
                    IncludePaths.Write(back.TrimEnd(";".ToCharArray()) + ";");
                IncludePaths.Write(boardPreferences.ArchitectureCodeEditorIncludeFolders);
            }
            else if (boardPreferences.get("build.toolchain.path") != "") {
                IncludePaths.Write(boardPreferences.get("build.toolchain.path") + "\\include;");
            }

            else if (boardPreferences.ArchitectureName != "avr") {
                IncludePaths.Write(boardPreferences.ArchitectureCodeEditorIncludeFolders);
            }
            else if (boardPreferences.get("intellisense.include.paths") != "") {
                IncludePaths.Write(boardPreferences.getMergeAndToString("intellisense.include.paths"));
            }
            else if (SketchBase.GlobalProperties.WinAvrLocation == "") {

                // The whole base path is lower-cased before the replacement; for example,
                // ...\hardware\tools\avr\bin becomes ...\hardware\tools\avr\avr\include, and the
                // next two lines give the include\avr and avr folders.
                IncludePaths.Write(builder.avrBasePath.ToLower().Replace("tools\\avr\\bin", "tools\\avr\\avr\\include") + ";");
                IncludePaths.Write(builder.avrBasePath.ToLower().Replace("tools\\avr\\bin", "tools\\avr\\avr\\include\\avr") + ";");
                IncludePaths.Write(builder.avrBasePath.ToLower().Replace("tools\\avr\\bin", "tools\\avr\\avr") + ";");
                // The versioned gcc include folder is added only when the board reports a
                // toolchain version.
                if (!string.IsNullOrEmpty(boardPreferences.ToolChainVersion))
                    IncludePaths.Write(builder.avrBasePath.ToLower().Replace("tools\\avr\\bin", "tools\\avr\\lib\\gcc\\avr\\" + boardPreferences.ToolChainVersion + "\\include") + ";");

            }
            else {
                IncludePaths.Write(SketchBase.GlobalProperties.WinAvrLocation + "\\avr\\include;");
                IncludePaths.Write(SketchBase.GlobalProperties.WinAvrLocation + "\\avr\\include\\avr;");
                IncludePaths.Write(SketchBase.GlobalProperties.WinAvrLocation + "\\avr;");
                IncludePaths.Write(SketchBase.GlobalProperties.WinAvrGccVersionedPath + ";");
            }
            return IncludePaths.ToString();
        }



        /// <summary>
        /// Prefixes '_' when the name starts with a digit, turns every character other than ASCII
        /// letters, digits and '.' into '_', and then cuts the result to 63 characters. For
        /// example, "3 blink-test" becomes "_3_blink_test". The first character is read before the
        /// loop, so origName must not be empty.
        /// </summary>
        static internal string sanitizeName(String origName) {
            char[] c = origName.ToCharArray();
            StringWriter buffer = new StringWriter();

            // can't lead with a number, because may need to be a javaClass name
            if (c[0] >= '0' && c[0] <= '9') {
                buffer.Write('_');
            }

            for (int i = 0; i < c.Length; i++) {
                if ((c[i] >= '0' && c[i] <= '9') || (c[i] >= 'a' && c[i] <= 'z') || (c[i] >= 'A' && c[i] <= 'Z') || c[i] == '.') {
                    buffer.Write(c[i]);

                } else {
                    buffer.Write('_');
                }
            }
            // let's not be ridiculous about the number of anonymous sketches
            if (buffer.ToString().Length > 63) {
                // The limit counts the added leading underscore, so a name starting with a digit
                // keeps only 62 of its own characters.
                string s = buffer.ToString().Substring(0, 63);
                buffer = new StringWriter();
                buffer.Write(s);
            }
            return buffer.ToString();
        }

        static internal bool isSanitaryName(String name) {
            // Returns true for every name, so load filters only by extension and a leading dot.
            return true;
        }

        /// <summary>
        /// Rebuilds the code list from the sketch folder, so calling it again drops any entries
        /// added before.
        /// </summary>
        protected void load() {
            code = new SortedList<String, SketchCode>(StringComparer.Ordinal);
            FileInfo[] files = folder.GetFiles();
            codeCount = 0;

            String[] extensions = getExtensions();
            SortedList<String, FileInfo> folderList = new SortedList<string, FileInfo>();
            // Hidden files starting with '.' are skipped, and so are files whose extension is not
            // in getExtensions. The primary file gets key "0001" and the others "0002_"+name,
            // which puts the primary file first in folderList.
            foreach (FileInfo fle in files) {
                if (fle.Name.StartsWith(".")) continue;
                if (Array.IndexOf(getExtensions(), fle.Extension) == -1) {
                    continue;
                }
                if (fle.Name == primaryFile.Name)
                    folderList.Add("0001", fle);
                else
                    folderList.Add("0002_" + fle.Name, fle);

            }

            foreach (KeyValuePair<string, FileInfo> trav in folderList) {
                FileInfo fle = trav.Value;
                String path = fle.FullName;
                if (isSanitaryName(fle.Name.Replace(fle.Extension, ""))) {
                    string fleName = "";
                    // Under ordinal comparison the leading '.' sorts before digits and letters,
                    // and dot-prefixed files were skipped above, so the primary file ends up at
                    // code.Values[0].
                    if (fle.Name == primaryFile.Name)
                        fleName = "." + fle.Name;
                    else
                        fleName = fle.Name;
                    if (BreakPoints != null) {
                        // Breakpoints are looked up by the file's full path and handed to the
                        // SketchCode when it is built.
                        code.Add(fleName, new SketchCode(fle, ProgramSettings, BreakPoints.BreakPointsOfFile(fle.FullName)));
                    }
                    else {
                        code.Add(fleName, new SketchCode(fle, ProgramSettings));
                    }
                   
                }
            }

            // Every later lookup by index (CodeCount, getCodeIndex, placeException) runs over this
            // count.
            codeCount = code.Count;
        }

        /// <summary>
        /// Returns the document text with all comments removed.
        /// </summary>
        /// <param name="what"> </param>
        /// <returns> </returns>
        public static string scrubComments(String what) {
            // Copies every character that is not part of a comment into sw; comment characters are
            // overwritten with spaces in the array and never written out, so comments are removed
            // rather than padded.
            StringWriter sw = new StringWriter();

            char[] c = what.ToCharArray();
            for (int i = 0; i < c.Length; ) {
                // A line comment is removed up to but not including its '\n', so the line break is
                // kept and the line count of the text does not change.
                if (c[i] == '/' && i < c.Length - 1 && c[i + 1] == '/') {
                    c[i++] = ' ';
                    c[i++] = ' ';
                    while (i < c.Length && (c[i] != '\n')) {
                        c[i++] = ' ';
                    }
                }
                else if (c[i] == '/' && i < c.Length - 1 && c[i + 1] == '*') {
                    c[i++] = ' ';
                    c[i++] = ' ';
                    bool found = false;
                    while (i < c.Length - 1) {
                        if (c[i] == '*' && c[i + 1] == '/') {
                            c[i++] = ' ';
                            c[i++] = ' ';
                            found = true;
                            break;
                        }
                        else {
                            c[i++] = ' ';
                        }
                    }
                    if (!found) {
                        throw new Exception("Missing the */ from the end of a /* comment */");
                    }
                } else {
                    sw.Write(c[i]);
                    i++;
                }
            }
            // A single Replace pass shortens each run of three newlines to two; longer runs of
            // blank lines can remain.
            string ss = sw.ToString().Replace("\n\n\n", "\n\n");
            return ss;
        }

        public string avrBasePath {
            get {
                return SketchBase.getAvrBasePath();
            }
        }
        /// <summary>
        /// Returns the CoreFolder of the board currently selected in the editor.
        /// </summary>
        public string corePath {
            get {
                Board board = Editor.getBoardPreferences();
                String core = board.get("build.core");
                String corePath = board.CoreFolder;
                return corePath;
            }
        }
        /// <summary>
        /// The getter resolves through BuildFolder; the setter only records the path, so it has no
        /// effect once BuildFolder has cached a folder.
        /// </summary>
        public string BuildPath {
            get {
                return BuildFolder.FullName;
            }
            set {
                tempBuildPath = value;
            }
        }




        /// <summary>
        /// Resolved once and cached. With no path assigned, the folder is &lt;base&gt;\&lt;sketch
        /// name&gt;\&lt;board name&gt;, where base is SketchBase.BuildPath or a folder under local
        /// application data. A .vm_sys\arduino_version.txt file inside it must contain
        /// SketchBase.aVERSION_NAME; if the file is missing or different, the folder is deleted so
        /// that the build starts clean.
        /// </summary>
        public DirectoryInfo BuildFolder {
            get {

                if (tempBuildFolder == null) {

                    if (tempBuildPath == null) {

                        if (String.IsNullOrEmpty(SketchBase.BuildPath)) tempBuildPath = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) + "\\TorveZa\\Arduino\\Builds";
                        else tempBuildPath = SketchBase.BuildPath;

                        tempBuildFolder = new DirectoryInfo(tempBuildPath);
                        if (!tempBuildFolder.Exists) tempBuildFolder.Create();

                        tempBuildPath = tempBuildPath + Path.DirectorySeparatorChar + name;
                        tempBuildFolder = new DirectoryInfo(tempBuildPath);
                        if (!tempBuildFolder.Exists) tempBuildFolder.Create();

                        tempBuildPath = tempBuildPath + Path.DirectorySeparatorChar + Editor.getBoardPreferences().BoardName;
                        tempBuildFolder = new DirectoryInfo(tempBuildPath);

                        // The version check only applies to a board folder that already exists; a
                        // new folder is simply created and stamped below.
                        if (tempBuildFolder.Exists) {

                            DirectoryInfo si = new DirectoryInfo(tempBuildFolder.FullName + Path.DirectorySeparatorChar + ".vm_sys");

                            bool mismatch = true;

                            if (si.Exists) {

                                FileInfo ver = new FileInfo(si + Path.DirectorySeparatorChar.ToString() + "arduino_version.txt");

                                if (ver.Exists) {
                                    string av = File.ReadAllText(ver.FullName);
                                    if (av == SketchBase.aVERSION_NAME) mismatch = false;

                                }
                            }

                            if (mismatch) {
                                if (tempBuildFolder.Exists) {
                                    try {
                                        tempBuildFolder.Delete(true);
                                    } catch (Exception ex) {
                                        try {
                                            if (tempBuildFolder.GetFiles().Length > 0 || tempBuildFolder.GetDirectories().Length > 0)
                                                throw new Exception("A clean Visual Micro build is required but the temporary build folder is in use and can not be deleted\r\n\tPlease close all documents that are located in this folder file://" + tempBuildFolder.FullName);
                                        } catch { 
                                            throw new Exception("A clean Visual Micro build is required but the temporary build folder is in use and can not be deleted\r\n\tPlease close all documents that are located in this folder file://" + tempBuildFolder.FullName);
                                        
                                        }

                                    }
                                }
                            }

                        }

                        tempBuildFolder = new DirectoryInfo(tempBuildPath);
                        if (!tempBuildFolder.Exists) Directory.CreateDirectory(tempBuildFolder.FullName);

                        tempBuildFolder = new DirectoryInfo(tempBuildPath);
                        if (!tempBuildFolder.Exists) MessageBox.Show("Unable to create temp build folder" + tempBuildFolder.FullName, "Visual Micro");

                        // A new or emptied folder gets the version marker so the next run sees
                        // matching versions; failures while writing the marker are ignored.
                        if (tempBuildFolder.GetFiles().Length == 0 && tempBuildFolder.GetDirectories().Length == 0) {
                            try {
                                DirectoryInfo si = new DirectoryInfo(tempBuildFolder.FullName + Path.DirectorySeparatorChar + ".vm_sys");

                                si.Create();

                                FileInfo ver = new FileInfo(si + Path.DirectorySeparatorChar.ToString() + "arduino_version.txt");

                                File.WriteAllText(ver.FullName, SketchBase.aVERSION_NAME);
                            } catch (Exception ex) {
                            }
                        }
                    }

                    // Also reached when a path was assigned through BuildPath: that folder is
                    // created if missing and stamped when empty, with no version check.
                    tempBuildFolder = new DirectoryInfo(tempBuildPath);
                    if (!tempBuildFolder.Exists) {
                        tempBuildFolder.Create();
                    }


                    if (tempBuildFolder.GetFiles().Length == 0 && tempBuildFolder.GetDirectories().Length == 0) {
                        try {
                            DirectoryInfo si = new DirectoryInfo(tempBuildFolder.FullName + Path.DirectorySeparatorChar + ".vm_sys");

                            si.Create();

                            FileInfo ver = new FileInfo(si + Path.DirectorySeparatorChar.ToString() + "arduino_version.txt");

                            File.WriteAllText(ver.FullName, SketchBase.aVERSION_NAME);
                        } catch (Exception ex) {
                        }
                    }
                }
                return tempBuildFolder;
            }
        }
        /// <summary>
        /// Skips the update when the same index is already selected; an index outside the code list
        /// makes code.Values throw.
        /// </summary>
        public void setCurrentCode(int which) {
            if (currentIndex == which && current != null) {
                return;
            }

            current = code.Values[which];
            currentIndex = which;

        }

        /// <summary>
        /// Creates a new preprocessor for each run and stores it in pdePreProcessor, which later
        /// error mapping and ImportedHeaderNameList depend on.
        /// </summary>
        public String preprocess(String buildPath) {
            pdePreProcessor = new PdePreprocessor(_editor);
            return preprocess(buildPath, pdePreProcessor);
        }
        /// <summary>
        /// Valid only after the one-argument preprocess has assigned pdePreProcessor.
        /// </summary>
        public List<String> ImportedHeaderNameList {
            get { return pdePreProcessor.getExtraImports(); }
        }
        internal MCUTargetPlatform CurrentPlatform {
            get { return currentPlatform; }
        }
        /// <summary>
        /// Read from the current board on every access, so a board change is seen without
        /// rebuilding this object.
        /// </summary>
        MCUTargetPlatform currentPlatform {
            get { return boardPreferences.TargetPlatform; }
        }
        /// <summary>
        /// Joins all .ino/.pde files in code-list order, writes the combined unit with a generated
        /// header, finds the imported libraries, and copies the other source files into buildPath.
        /// It returns the preprocessor's name plus ".cpp", or null when the build folder could not
        /// be written.
        /// </summary>
        public String preprocess(String buildPath, PdePreprocessor preprocessor) {
            String[] footers = null;
            classPath = buildPath;
            StringWriter bigCode = new StringWriter();
            int bigCount = 0;
            foreach (SketchCode sc in code.Values) {
                if (sc.isExtension(".pde") || sc.isExtension(".ino")) {
                    // Records where this file starts in the joined text; for example, a 10-line
                    // primary file gets offset 0 and the next sketch file gets offset 10.
                    sc.setPreprocOffset(bigCount);
                    bigCode.Write(sc.getProgram());
                    bigCode.Write('\n');
                    bigCount += sc.getLineCount();
                }
            }

            string header = "";

            if (ProgramSettings != null) {
                // Prototype generation stays on unless the compile property is exactly "0"; the
                // flag keeps its value across later calls.
                if (_ProgramSettings.GetCompileProperty("AutoGeneratePrototypes") == "0") AutoGeneratePrototypes = false;

                if (ProgramSettings.GetCompileProperty("IncludeDebug") == "1") {
                    // attach debug stuff..
                    string d = "";
                    // Wire.h is added when I2C reporting or automatic I2C scanning is enabled.
                    if (ProgramSettings.GetCompileProperty("ReportI2C") == "1" || ProgramSettings.GetDebugProperty("AutoReportI2CScan") == "1") {
                        d += "#include <Wire.h>\n";
                    }
                    switch (_ProgramSettings.RemoteDebugTransportType) {
                        case "SoftwareSerial":
                            string rp = _ProgramSettings.GetDebugProperty("RemotePort");
                            if (rp == "") {
                                string rxpin = _ProgramSettings.GetDebugProperty("PinRX");
                                string txpin = _ProgramSettings.GetDebugProperty("PinTX");
                                // These fallback pins are used when PinRX or PinTX is empty; a
                                // SoftwareSerial instance named VM_DBG_Transport is declared for
                                // the debug transport.
                                if (rxpin == "") rxpin = "7";
                                if (txpin == "") txpin = "8";
                                d += "#include <SoftwareSerial.h>\n";
                                d += "SoftwareSerial VM_DBG_Transport = SoftwareSerial(" + rxpin + "," + txpin + ");" + Environment.NewLine;
                            } else if (rp == "uart") {
                                d += "#include \"Cosa/IOStream/Driver/UART.hh\"\n";
                            }
                            break;
                        default:
                            break;
                    }
                    // The debug library header always comes last, after any transport includes,
                    // and the memory-check header is appended after it when enabled.
                    header = d + "#include <" + _ProgramSettings.RemoteDebugLibHName + ">\n";
                    if (_ProgramSettings.GetDebugProperty("ReportFreeMemory") == "1") {
                        header += "#include <VM_mem_check.h>\n";
                    }
                }
            }

            int headerOffset = 0;

			
            try {
                // writePrefix returns the number of lines it placed ahead of the sketch code; it
                // is added to every sketch file's offset further down.
                headerOffset = preprocessor.writePrefix(bigCode.ToString(), buildPath, name, footers, header, AutoGeneratePrototypes);
            } catch (Exception fe) {
                var msg =  "Build folder disappeared, could not be written or there was an internal problem combining pde/ino files\r\nOR\r\n" + fe.Message;
                throw new Exception(msg, fe);
            }
            String exterror = null;

            String suggestedClassName = null;
            try {
                String preprocessedCode = null;

                preprocessedCode = preprocessor.write();
                if (preprocessedCode == null) {
                    throw new Exception( "Could not find main class" );
                } 
                suggestedClassName = preprocessedCode + ".cpp";
            } catch (System.IO.FileNotFoundException e) {
                Console.Write(e.StackTrace.ToString());
                exterror = "Build folder disappeared or could not be written";
            } catch (Exception e) {
                Exception re = e;
                Console.WriteLine("Uncaught exception type:" + re.GetType());
                throw re;
            }



            // grab the imports from the code just preprocessed

            importedLibraries = currentPlatform.getImportedLibsOfSketch(preprocessor.getExtraImports());
			// Library loader problems are shown only when verbose upload output is on.
			if (currentPlatform.LoaderExceptions != null && _editor.VerboseUpload) {
				if (currentPlatform.LoaderExceptions.Count > 0) {
					foreach (var e in currentPlatform.LoaderExceptions) {
						_editor.PostBuilderMessage(e.Message);
					}
				}
			}
			
            foreach (SketchCode sc in code.Values) {
                // Plain C, C++, assembly and header files are copied unchanged into the build
                // folder, overwriting earlier copies.
                if (sc.isExtension(".c") || sc.isExtension(".s") || sc.isExtension(".cpp") || sc.isExtension(".h") || sc.isExtension(".hh")) {
                    String filename = sc.getFileName();
                    try {
                        File.WriteAllText(buildPath + Path.DirectorySeparatorChar + filename, sc.getProgram());
                    } catch (Exception e) {
                        throw new Exception("Problem moving " + filename + " to the build folder", e);
                    }
                } else if (sc.isExtension(".pde") || sc.isExtension(".ino")) {
                    // Moves each sketch file's offset past the generated header, so offsets refer
                    // to lines of the written combined file.
                    sc.addPreprocOffset(headerOffset);
                }
            }
            return suggestedClassName;
        }



        /// <summary>
        /// Null until preprocess has run.
        /// </summary>
        public SketchLibraryList getImportedLibraries() {
            return importedLibraries;
        }

        public virtual int CodeCount {
            get {
                return codeCount;
            }
        }

        public virtual RunnerException placeException(string message) {

            RunnerException rex;
            string messageIdentifier = "";
            string messageFile = "";
            string messageText = "";
            int messageLine = -1;
            int messageColumn = -1;
            int Shift = 0;

            string[] prefixes = new String[] { "                 from ", "In file included from " };

            // An include-trace line such as "In file included from C:\x\a.h:3," loses its prefix
            // and trailing comma and becomes "C:\x\a.h:3:In file included from ", which then
            // parses as file and line with the prefix as its text.
            foreach (string prefix in prefixes) {
                if (message.IndexOf(prefix) == 0) {
                    message = message.Replace("*:\\", ":\\");
                    message = message.Replace(prefix, "");
                    if (message.EndsWith(",")) {
                        message = message.Substring(0, message.Length - 1);
                    }

                    if (!message.EndsWith(":")) message += ":";
                    message += prefix;
                }
            }

            if (message.IndexOf("avr-gcc: ") == 0 || message.IndexOf("avr-g++: ") == 0) {
                message = message.Substring(message.IndexOf(":") + 2);
                message = message.Replace(".cpp.o", ".cpp:1:-1");
                message = message.Replace(".c.o", ".c:1:-1");
                message = message.Replace(".s.o", ".s:1:-1");
            }

            string[] parts = message.Split(":".ToCharArray());

            int pm = parts.Length;

            //handle the double c:\ thing
            if (parts.Length > 1 && parts[parts.Length - 1] == "") {
                //possibly misaligned..
                pm = parts.Length - 1;
            }

            if (pm > 1) {
                // A one-letter first part is a drive letter; it is joined back with the path, and
                // Shift moves the indexes of later fields by one.
                if (parts[0].Length == 1) {
                    parts[1] = parts[0] + ":" + parts[1];
                    Shift++;
                }

            }

            messageText = parts[pm - 1];

            if (pm > 1 + Shift) {
                messageFile = parts[0 + Shift];

                if (parts.Length > 2 + Shift) {
                    if (int.TryParse(parts[1 + Shift], out messageLine)) {
                        if (pm > 3 + Shift)
                            if (!int.TryParse(parts[2 + Shift], out messageColumn))
                                messageColumn = -1;
                    }
                    else {
                        messageLine = -1;
                    }
                }
            }

            // When a file was found but neither line nor column parsed, the text becomes the whole
            // message with the file name removed.
            if (messageLine == -1 && messageColumn == -1 && pm > 2 && messageFile != "") {
                messageText = message.Replace(messageFile, "");
            }



            rex = placeException(messageText.Trim(), messageFile, messageLine, messageColumn);
            // Keeps the line as parsed from the compiler, before placeException maps it to a
            // sketch line.
            rex.originalLineIndex = messageLine;

            if (pm > 2) {
                int num = 0;

                // The part before the text becomes the message type when it is not a number; if
                // the text already contains that word, the type is set to "?".
                if (!int.TryParse(parts[pm - 2], out num)) {
                    rex.MessageType = parts[pm - 2].Trim();

                    if (messageText.IndexOf(rex.MessageType) > -1) rex.MessageType = "?";
                }

            }
            return rex;
        }

        /// <summary>
        /// Same as the four-argument form with no column (-1).
        /// </summary>
        public virtual processing.app.debug.RunnerException placeException(string message, string dotJavaFilename, int dotJavaLine) {
            return placeException(message, dotJavaFilename, dotJavaLine, -1);
        }

        /**
         * Map a line number from the compiled file back to its 
         * location in the original source. 
         * @param message The error or warning message.
         * @param dotJavaFilename Filename of the compiled file (with path).
         * @param dotJavaLine Line number in the compiled file.
         */
        public virtual RunnerException placeException(String message,
                                                      String dotJavaFilename,
                                                      int dotJavaLine, int columnIndex) {

            // The first branch that matches decides the result: a copied non-sketch source file by
            // name, a file outside the sketch, a function-context message found by searching the
            // sketch files, and finally mapping by line offset.
            int codeIndex = 0;  // default to the main code
            int sketchLine = -1;




            for (int i = 0; i < CodeCount; i++) {
                SketchCode sc = code.Values[i];

                if (!sc.isExtension(".pde") && !sc.isExtension(".ino")) {
                    // Copied C/C++/header files keep their own line numbers, so only the code
                    // index changes.
                    if (dotJavaFilename.EndsWith("\\" + sc.getFileName()) || (dotJavaFilename.EndsWith("/" + sc.getFileName()))) {
                        // This is the file we're interested in.
                        codeIndex = i;
                        sketchLine = dotJavaLine;
                        return new RunnerException(message, codeIndex, sketchLine, columnIndex);
                    }
                }

            }

            // Any file other than the combined <name>.cpp is outside the sketch and is reported
            // with its own file name and line.
            if (!dotJavaFilename.EndsWith("\\" + name + ".cpp") && !dotJavaFilename.EndsWith("/" + name + ".cpp")) {
                return new RunnerException(message, dotJavaFilename, dotJavaLine, columnIndex, false);
            }

            // A message like "...: In function 'void loop()':" has no line number; the quoted text
            // is looked up in the .ino/.pde files and the first line containing it (1-based) is
            // reported.
            if (dotJavaLine == -1 && message.IndexOf(": In function '") > -1) {
                string funcText = message.Replace(": In function '", "");
                int ix = funcText.IndexOf("'");

                if (ix > 0) {
                    funcText = funcText.Substring(0, ix);
                    codeIndex = 0;

                    for (int i = 0; i < CodeCount; i++) {
                        SketchCode sc = code.Values[i];

                        if (sc.getFile().Extension == ".pde" || sc.getFile().Extension == ".ino") {
                            int po = sc.getProgram().IndexOf(funcText);
                            if (po > -1) {
                                string[] lines = sc.getProgram().Split('\n');

                                for (int j = 0; j < lines.Length; j++)
                                {
                                    string line = lines[j];

                                    if (line.IndexOf(funcText) > -1)
                                    {
                                        codeIndex = i;
                                      
                                        sketchLine = j+1;
                                        RunnerException brex = new RunnerException(message, codeIndex, sketchLine, columnIndex, false);
                                        return brex;
                                    }
                                }

                            }
                        }
                    }
                }
            }
            codeIndex = 0;
            for (int ic = 0; ic < CodeCount; ic++) {
                SketchCode sc = code.Values[ic];

                if (sc.getFile().Extension == ".pde" || sc.getFile().Extension == ".ino") {
                    if (dotJavaLine >= sc.PreprocOffset + pdePreProcessor.headerCount + pdePreProcessor.nPrototypeLines) {
                        // This is the file we're interested in.
                        codeIndex = ic;
                        if (dotJavaLine > pdePreProcessor.headerCount + pdePreProcessor.nPrototypeLines)
                            sketchLine = (dotJavaLine - (pdePreProcessor.nPrototypeLines + sc.PreprocOffset)) + 1;
                        else sketchLine = dotJavaLine;
                        dotJavaFilename = sc.getFile().FullName;
                    }
                }
            }

            if (codeIndex == -1) throw new Exception("Unable to match error to locate in-built code.pde");

            RunnerException bret = new RunnerException(message, codeIndex, sketchLine, columnIndex, false);
            return bret;

        }
        public virtual SortedList<String, SketchCode> getCode() {
            return code;
        }

        public virtual SketchCode getCode(int index) {
            return code.Values[index];
        }

        /// <summary>
        /// Compares by reference, so only the instance stored in the code list matches; returns -1
        /// otherwise.
        /// </summary>
        public virtual int getCodeIndex(SketchCode who) {
            for (int i = 0; i < codeCount; i++) {
                if (who == code.Values[i]) {
                    return i;
                }
            }
            return -1;
        }


        /// <summary>
        /// Uses BuildFolder, which may create, wipe and version-stamp the per-board folder before
        /// preprocessing.
        /// </summary>
        public bool build(bool verbose) {

            bool hasSucceeded = false;

            // build into the target folder of the primary sketch file.
            hasSucceeded = build(BuildFolder.FullName, verbose);

            return hasSucceeded;
        }


        /// <summary>
        /// clean the build folder and preprocess the sketch into it
        /// </summary>
        /// <param name="lbuildPath"> where the build files are and will be placed </param>
        /// <param name="verbose"></param>
        /// <returns> true </returns>
        public bool build(String lbuildPath, bool verbose) {
            // The path must be set before buildClean, which reads it back through BuildFolder.
            BuildPath = lbuildPath;
            buildClean(false);
            // run the preprocessor
            String flash_suggested_classname = "";


            flash_suggested_classname = preprocess(lbuildPath);

            return true;

        }

        /// <summary>
        /// Deletes only top-level source and sketch files in the build folder, along with an object
        /// file of the same base name (for example a.cpp and a.o); subfolders are left as they are.
        /// </summary>
        public void buildClean(bool cleanAll) {

            DirectoryInfo buildp = new DirectoryInfo(BuildPath);

            if (buildp.Exists) {
                string[] leaf = new string[] { "*.cpp", "*.c", "*.s", "*.h", "*.pde", "*.ino" };

                foreach (string l in leaf) {
                    foreach (FileInfo fi in buildp.GetFiles(l)) {
                        FileInfo o = new FileInfo(fi.FullName.Replace(fi.Extension, ".o"));
                        if (o.Exists) o.Delete();
                        fi.Delete();
                    }
                }
            }
        }


        /// <summary>
        /// Uses a local Sizer, so ProgramSize is not changed; a RunnerException is rethrown as a
        /// plain Exception with its message.
        /// </summary>
        protected internal virtual string sizeELF(string buildPath, string suggestedClassName, string args) {
            string hexName = "";
            var sizer = new Sizer(buildPath, suggestedClassName, boardPreferences);
            try {
                hexName = sizer.computeSizeInfoELF(args);
                return hexName;
            } catch (RunnerException e) {
                throw new Exception("Couldn't determine program size information: " + e.Message);
            }
        }
        /// <summary>
        /// Same error wrapping as sizeELF; returns whatever name computeSizeInfoHEX reports.
        /// </summary>
        protected internal virtual string sizeHEX(string buildPath, string suggestedClassName) {
            string hexName = "";
            var sizer = new Sizer(buildPath, suggestedClassName, boardPreferences);
            
            try {
                hexName = sizer.computeSizeInfoHEX();
            } catch (RunnerException e) {
                throw new Exception("Couldn't determine program size information: " + e.Message);
            }
            return hexName;
        }
        /// <summary>
        /// Read from the editor on each access, so it always reflects the currently selected board.
        /// </summary>
        protected internal virtual Board boardPreferences {
            get { return Editor.getBoardPreferences(); }
        }

        public Sizer ProgramSize {
            get { return sizer; }
        }

        /// <summary>
        /// Empty when there is no data size, when the board maximum is missing, non-numeric or
        /// zero, or when anything throws (for example before size() has set the sizer). For
        /// example, 1500 bytes out of 2048 gives "Minimum Memory Usage: 1500 bytes (73% of a 2048
        /// byte maximum)".
        /// </summary>
        public string dataSizeInfo {
            get {
                try {
                    if (ProgramSize.dataSize == 0) return "";
                    string maximum_size = Editor.getBoardPreferences().get("upload.maximum_data_size");
                    long actual = 0; long.TryParse(maximum_size, out actual);
                    if (actual == 0) return "";
                    double percentage = ((double)ProgramSize.dataSize / (double)actual) * 100.0;
                    string stat = String.Format("Minimum Memory Usage: {0} bytes ({2:0}% of a {1} byte maximum)", (long)ProgramSize.dataSize, (long)actual, percentage);
                    if (ProgramSize.eepromSize > 0) stat = stat + " (eeprom used=" + ProgramSize.eepromSize.ToString() + " bytes)";
                    return stat;
                } catch {
                    return "";
                }
            }
        }
        /// <summary>
        /// Replaces the sizer field, measures the program and throws when it is bigger than
        /// upload.maximum_size. For example, 30000 of 32256 bytes gives "Binary sketch size: 30,000
        /// bytes (used 93% of a 32,256 byte maximum)", with group separators taken from the current
        /// culture.
        /// </summary>
        protected internal virtual string size(string buildPath, string suggestedClassName) {
            long size = 0;
            var maximum_size = Editor.getBoardPreferences().get("upload.maximum_size");

            if (string.IsNullOrEmpty(maximum_size)) return "Warning: A maximum program size could not be determined for the selected board. The program might be too large."; ;
            int actual=0;
                    int.TryParse(maximum_size, out actual);
                    sizer = new Sizer(buildPath, suggestedClassName, boardPreferences);
                    
                        long dsize;

                
                    // A size recipe key that is present but empty turns off measuring and returns
                    // an empty result. Exceptions from the recipe-based computeSize are not
                    // wrapped, unlike those of the parameterless form.
                    if (boardPreferences.ContainsKey("recipe.size.pattern")) {
                        if (boardPreferences.get("recipe.size.pattern") == "") return "";
                        size = sizer.computeSize( out dsize);

                    } else {
                        try {
                            size = sizer.computeSize();
                        } catch (RunnerException e) {
                            throw new Exception("Couldn't determine program size: " + e.Message);
                        }

                    }
                    if (size > actual) {
                        throw new Exception("Sketch too big;" + size + " bytes (of a " + actual + " byte maximum) see http://www.arduino.cc/en/Guide/Troubleshooting#size for tips on reducing it.");
                    }

                   double percentage = ((double)size / (double)actual) * 100.0;
                  string  hexName = "Binary sketch size: " + size.ToString("#,###,##0") + " bytes (used " + percentage.ToString("0") + "% of a " + actual.ToString("#,###,##0") + " byte maximum)";
                  return  hexName;

        }





    }
}
