/*
 * Build helpers for an Arduino-style sketch compiler, sharing the partial class's board
 * preferences map, editor, sketch and build folder. They print Deep Search tuning tips, write an
 * IDE 2.x build.options.json, and find the libraries a sketch needs by running SCons once per
 * source file. They also collect core and sketch include paths, fold many object files into
 * per-folder archives when the link command would be long, export built binaries to an output
 * folder, and map file:line references in disassembly text back to sketch files. Most helpers read
 * and write string preferences through @get and put, so they change state that other steps see,
 * such as build_analysis, includesJustFound, compiler.path and the sketch's import libraries. Most
 * library discovery stages reset SketchBase.IsBuilding and rethrow with a stage label, while the
 * two binary export helpers swallow errors and report them only in verbose mode.
 */
namespace Visual.Micro.TorneZaAPI {
    using System;
    using System.CodeDom.Compiler;
    using System.Collections.Generic;
    using System.Diagnostics;
    using System.IO;
    using System.Linq;
    using System.Reflection;
    using System.Resources;
    using System.Runtime.InteropServices;
    using System.Text;
    using System.Text.RegularExpressions;
    using System.Windows.Forms;
    using Visual.Micro;
    using Visual.Micro.Processing.Sketch.MicroCompile;
    using Newtonsoft.Json;
    using Newtonsoft.Json.Linq;
    using Visual.Micro.Utils;
    using IntellisenseHelper;
    using MicroToolHelper;

    public partial class SketchCompilerArduino : SketchCompiler, debug.MessageConsumer {
        #region Arduino-Ide Specific

        /// <summary>
        /// Runs only when both auto_discover_includes and build_analysis read "true" in any letter
        /// case. It then posts one tip per Deep Search option whose current setting ranks heavier
        /// than the minimum the current includes need, with the files and seconds the change would
        /// save.
        /// </summary>
        private void ShowDeepSearchAssistantTips() {
            if (boardPreferences.@get("vm.runtime.compiler.auto_discover_includes").ToLower() == "true"
                    && boardPreferences.@get("vm.runtime.compiler.build_analysis").ToLower() == "true") {
                // Set by either tip block; if neither fires, a single line says the settings are
                // already optimal.
                bool showDSTips = false;
                editor.PostCompilerMessage("Deep Search Assistant:");
                // Creates the per-sketch tips entry once, keyed by sketch name, so repeated builds
                // don't add the same key twice.
                if (!SketchBase.DeepSearchAssistantTips.ContainsKey(sketch.getName()))
                    SketchBase.DeepSearchAssistantTips.Add(sketch.getName(), new DeepSearchHelperTips());

                // Compares positions in the weighting list: the tip appears only when the current
                // lib-in-sketch value sits later than the minimum needed. A value missing from the
                // list gives IndexOf -1, which is never greater, so no tip is shown for it.
                if (DSHelp.LibInSketchOptionWeighting.IndexOf(boardPreferences.@get("vm.preproc.lib-search.lib-in-sketch")) > DSHelp.LibInSketchOptionWeighting.IndexOf(DSHelp.GetMinimumDeepSearchSketchSetting())) {
                    showDSTips = true;

                    editor.PostCompilerMessage("\tLibraries In Sketch");
                    // The option label shown comes from the board preference map keyed by the
                    // minimum setting, not from the current one.
                    editor.PostCompilerMessage("\t\tFor your current #includes, the vMicro > Compiler > Search Libs In Sketch option can be altered to \"" + DeepSearchOptionsLookup.LibInSketchBoardPrefMap[DSHelp.GetMinimumDeepSearchSketchSetting()] + "\".");
                    editor.PostCompilerMessage(String.Format("\t\tThis will reduce Deep Search's scan by {0} files (Estimated {1}s).", DSHelp.GetFilesSavedChangingSketchSetting(), DSHelp.GetTimeSavedChangingSketchSetting()));
                }

                // Same ranking test as above, for the lib-in-lib option and its own weighting
                // list.
                if (DSHelp.LibInLibOptionWeighting.IndexOf(boardPreferences.@get("vm.preproc.lib-search.lib-in-lib")) > DSHelp.LibInLibOptionWeighting.IndexOf(DSHelp.GetMinimumDeepSearchLibSetting())) {
                    showDSTips = true;

                    editor.PostCompilerMessage("\n\tLibraries In Libraries");
                    editor.PostCompilerMessage("\t\tFor your current #includes, the vMicro > Compiler > Search Lib In Lib option can be altered to \"" + DeepSearchOptionsLookup.LibInLibBoardPrefMap[DSHelp.GetMinimumDeepSearchLibSetting()] + "\".");
                    editor.PostCompilerMessage(String.Format("\t\tThis will reduce Deep Search's scan by {0} files (Estimated {1}s).", DSHelp.GetFilesSavedChangingLibSetting(), DSHelp.GetTimeSavedChangingLibSetting()));
                }

                if (!showDSTips) editor.PostCompilerMessage("\t\tOptimal Deep Search Settings are already selected.");
            }

            //Stop multiple builds from outputting Deep Search Tips.
            boardPreferences.put("vm.runtime.compiler.build_analysis", "false");
        }

        /// <summary>
        /// Writes build.options.json into buildPath as indented JSON with eight fixed keys taken
        /// from board preferences; File.CreateText overwrites any existing file. additionalFiles
        /// and customBuildProperties are always written as empty strings.
        /// </summary>
        private void CreateArduino2BuildPropertiesJSON() {
            var AdditionalFiles = "";

            string CompilerOptimizationFlags = boardPreferences.@get("build.vm.extra_flags.project");
            if (CompilerOptimizationFlags.Contains("-O"))
                CompilerOptimizationFlags = CompilerOptimizationFlags.Substring(CompilerOptimizationFlags.IndexOf("-O"), 1);

            string CustomBuildProperties = "";

            // fqbn and the folder values are copied as they stand; the user library folder is
            // always the sketchbook path plus "libraries".
            string fqbn = boardPreferences.@get("build.fqbn");
            string BuiltInLibrariesFolders = boardPreferences.@get("vm.resolved.location.builtin.libraries");
            string OtherLibrariesFolders = Path.Combine(boardPreferences.Mcuapp.getSketchbookPath, "libraries");
            string SketchLocation = boardPreferences.@get("build.project_path");
            string HardwareFolders = boardPreferences.Mcuapp.IdeDownloadedContributionsFolderName;
            // Declared dynamic, so the WriteTo call below is bound at run time against JObject.
            dynamic BuildProperties = new JObject() {
                ["additionalFiles"] = AdditionalFiles,
                ["builtInLibrariesFolders"] = BuiltInLibrariesFolders,
                ["compiler.optimization_flags"] = CompilerOptimizationFlags,
                ["customBuildProperties"] = CustomBuildProperties,
                ["fqbn"] = fqbn,
                ["hardwareFolders"] = HardwareFolders,
                ["otherLibrariesFolders"] = OtherLibrariesFolders,
                ["sketchLocation"] = SketchLocation
            };

            // The nested using blocks flush and close both the JSON writer and the file when
            // writing ends.
            using (var file_buildoptionsJSON = File.CreateText(Path.Combine(buildPath, "build.options.json")))
            using (var writer = new JsonTextWriter(file_buildoptionsJSON)) {
                writer.Formatting = Formatting.Indented;
                BuildProperties.WriteTo(writer);
            }
        }

        /// <summary>
        /// Finds the libraries a sketch uses by asking SCons, one source file at a time, which
        /// library source folders it needs. Candidates are gathered first into allLibs, keyed by
        /// lowercase source folder path. Each SCons output line that equals a key becomes an import
        /// and may add that library's debugger folder to includePaths. The result replaces the
        /// sketch's import libraries, and each stage wraps its exception with a stage name.
        /// </summary>
        private void TryRunSCons(SketchBuilder lsketch, List<string> includePaths, List<string> sourceFilesToDiscover) {
            string sconstoolPath;
            string sconstoolExeFolder = "";
            try {
                // Validates or installs the scons-local tool first; the folder used later to start
                // scons.exe is the same preference expanded through the board mapping.
                sconstoolPath = MicroToolInstallHelper.ToolInstallerValidatePath(editor.ApplicationMessageConsumer, boardPreferences.@get("runtime.tools.scons-local.path"),
                            boardPreferences, boardPreferences, false);
                sconstoolExeFolder = CompilerStringReplacer.replaceFromMapping(boardPreferences.@get("runtime.tools.scons-local.path"), boardPreferences);
            } catch (Exception ex) {
                // Clears the shared building flag before rethrowing; the same pattern repeats in
                // the later stages.
                SketchBase.IsBuilding = false;
                throw new Exception("\tAn error was encountered during the 'Deep Search (SCons)' Tool install:\r\n " + ex.Message, ex);
            }

            SketchLibraryListUnSorted CompilerSketchLibraries = new SketchLibraryListUnSorted();
            var libraryList = new CoreIntellisenseInfo();
            try {
                // The raw IntelliSense info supplies the preprocessor definitions written to
                // SConsDefinitions.txt for every scanned file.
                libraryList = CoreIntellisenseRunner.GetCompilerRawInfoForIntellisense(lsketch, boardPreferences, lsketch.Editor.SketchFullName);
                // Shared library paths are a semicolon list; empty entries, such as the one after
                // a trailing ';', are skipped, and each folder is keyed by its lowercase folder
                // name.
                if (boardPreferences.@get("vm.runtime.compiler.shared_library_paths") != "") {
                    List<string> vmSharedLibPaths = null;
                    vmSharedLibPaths = boardPreferences.@get("vm.runtime.compiler.shared_library_paths").Split(';').ToList();
                    foreach (string vmSharedLibPath in vmSharedLibPaths) {
                        if (String.IsNullOrEmpty(vmSharedLibPath)) continue;

                        SketchLibrary foundLib = SketchLibrary.create(new DirectoryInfo(vmSharedLibPath));
                        CompilerSketchLibraries.Add(Path.GetFileName(vmSharedLibPath).ToLower(), foundLib);
                    }
                }
                // The sketch's local libraries join the same collection after the shared ones.
                CompilerSketchLibraries.AddRange(sketch.getLocalLibraries());
            } catch (Exception ex) {
                SketchBase.IsBuilding = false;
                throw new Exception("\tAn error was encountered during the 'Deep Search (SCons)' Shared Library Scan:\r\n " + ex.Message, ex);
            }

            SketchLibraryList HardwareLibraries = new SketchLibraryList();
            SketchLibraryList UserLibraries = new SketchLibraryList();
            try {
                HardwareLibraries = sketch.boardPreferences.TargetPlatform.getHardwareLibs();
                UserLibraries = sketch.boardPreferences.TargetPlatform.getUserLibs();
            } catch (Exception ex) {
                SketchBase.IsBuilding = false;
                throw new Exception("\tAn error was encountered during the 'Deep Search (SCons)' Library Grab:\r\n " + ex.Message, ex);
            }

            var allLibs = new Dictionary<string, SketchLibrary>();
            SketchLibraryListUnSorted runTimeImports = new SketchLibraryListUnSorted();
            List<string> includesFound = new List<string>();
            try {
                // IncludedHeadersFinderWithRegExp leaves its result in the includesJustFound
                // preference, so the old value is saved and put back afterwards to keep this scan
                // from changing what that preference holds.
                string savedIncludesJustFound = sketch.boardPreferences.@get("includesJustFound");
                // Only the code entry keyed "0001" is scanned here.
                IncludedHeadersFinderWithRegExp(sketch.boardPreferences, editor.Sketch.getCode()["0001"].getProgram());
                List<string> includesJustFound = sketch.boardPreferences.getListAsString("includesJustFound");
                sketch.boardPreferences.put("includesJustFound", savedIncludesJustFound);

                // Copies the found names while dropping duplicates, keeping the order of first
                // appearance.
                foreach (string includeJF in includesJustFound.ToList()) {
                    if (!includesFound.Contains(includeJF)) includesFound.Add(includeJF);
                }
            } catch (Exception ex) {
                SketchBase.IsBuilding = false;
                throw new Exception("\tAn error was encountered during the 'Deep Search (SCons)' Regex Sketch Scan:\r\n " + ex.Message, ex);
            }

            try {
                // Libraries imported by the found includes go in first and so take precedence for
                // their folder. Dictionary.Add throws if two of them share a source folder, which
                // is reported as this stage's error.
                foreach (var KVP in sketch.boardPreferences.TargetPlatform.getImportedLibsOfSketch(includesFound, false, CompilerSketchLibraries))
                    allLibs.Add(KVP.Value.srcFolder.FullName.ToLower(), KVP.Value);
            } catch (Exception ex) {
                SketchBase.IsBuilding = false;
                throw new Exception("\tAn error was encountered during the 'Deep Search (SCons)' SketchImport Library Scan:\r\n " + ex.Message, ex);
            }

            // Shared and local libraries are added next, only for folders not yet present; user
            // and then hardware libraries follow under the same rule, so earlier sources win.
            foreach (SketchLibrary searchResult in CompilerSketchLibraries.Values)
                if (!allLibs.ContainsKey(searchResult.srcFolder.FullName.ToLower()))
                    allLibs.Add(searchResult.srcFolder.FullName.ToLower(), searchResult);

            // Distinct user library names are resolved through LookupLibraryByName, so the library
            // added is whichever one the platform returns for that name, not necessarily the entry
            // from UserLibraries.
            List<string> userLibraries_Names = new List<string>();
            foreach (SketchLibrary userLibrary in UserLibraries.Values) {
                if (!userLibraries_Names.Contains(userLibrary.name))
                    userLibraries_Names.Add(userLibrary.name);
            }
            try {
                foreach (string foundUserLibrary in userLibraries_Names) {
                    SketchLibrary runTimeLibrary = sketch.boardPreferences.TargetPlatform.LookupLibraryByName(foundUserLibrary);
                    if (!allLibs.ContainsKey(runTimeLibrary.srcFolder.FullName.ToLower()))
                        allLibs.Add(runTimeLibrary.srcFolder.FullName.ToLower(), runTimeLibrary);
                }
            } catch (Exception ex) {
                throw new Exception("\tAn error was encountered during the 'Deep Search (SCons)' UserLibrary LookupByName Scan:\r\n " + ex.Message, ex);
            }

            // Same name-based resolution for hardware libraries, after the user libraries.
            List<string> lookupNamesInHardwareLibraries = new List<string>();
            foreach (SketchLibrary availableHardwarelibrary in HardwareLibraries.Values) {
                if (!lookupNamesInHardwareLibraries.Contains(availableHardwarelibrary.name))
                    lookupNamesInHardwareLibraries.Add(availableHardwarelibrary.name);
            }
            try {
                foreach (string hardwareLibName in lookupNamesInHardwareLibraries) {
                    SketchLibrary hardwareLib = sketch.boardPreferences.TargetPlatform.LookupLibraryByName(hardwareLibName);
                    if (!allLibs.ContainsKey(hardwareLib.srcFolder.FullName.ToLower()))
                        allLibs.Add(hardwareLib.srcFolder.FullName.ToLower(), hardwareLib);
                }
            } catch (Exception ex) {
                SketchBase.IsBuilding = false;
                throw new Exception("\tAn error was encountered during the 'Deep Search (SCons)' PlatformLibrary LookupByName Scan:\r\n " + ex.Message, ex);
            }

            // Each file gets its own SCons run; the two list files are rebuilt for every file,
            // although their contents come from the same allLibs and definitions.
            foreach(string sFile in sourceFilesToDiscover)
            {
                editor.PostCompilerMessage("\tScanning: " + sFile);

                string preprocessFolder = Path.Combine(buildPath, ".vmpreproc"); // path to the .vmpreproc folder
                string includesFilePath = Path.Combine(preprocessFolder, "SConsIncludePaths.txt"); // path to include libs text
                string definesFilePath = Path.Combine(preprocessFolder, "SConsDefinitions.txt");  // path to define text
                string sIncludesFile = "";
                string sDefinesFile = "";
                
                try {

                    // List files left from a previous file or build are deleted before new ones
                    // are written.
                    if (File.Exists(definesFilePath)) {
                        File.Delete(definesFilePath);
                    }
                    if (File.Exists(includesFilePath)) {
                        File.Delete(includesFilePath);
                    }

                } catch (Exception ex) {
                    SketchBase.IsBuilding = false;
                    throw new Exception("\tAn error was encountered during the 'Deep Search (SCons)' library discovery process cleanup:\r\n " + ex.Message, ex);
                }

                try {
                    
                    foreach (SketchLibrary availableCompilerSketchLibrary in allLibs.Values) {
                        // One source folder per line with CRLF endings; UTF8Encoding(false) leaves
                        // out the byte order mark, so the first path has no extra bytes in front
                        // of it.
                        sIncludesFile += availableCompilerSketchLibrary.srcFolder + "\r\n";
                    }

                    File.WriteAllText(includesFilePath, sIncludesFile, new UTF8Encoding(false)); // writes out library paths list
                    
                } catch (Exception ex) {

                    SketchBase.IsBuilding = false;
                    throw new Exception("\tAn error was encountered during the 'Deep Search (SCons)' library discovery process include file creation:\r\n " + ex.Message, ex);
                }

                try {
                    
                    // Definitions are ';'-separated, each "NAME value", and each becomes a
                    // tuple-like line. Example: "F_CPU 16000000L" gives ('F_CPU',16000000L), and
                    // "ARDUINO" alone gives ('ARDUINO',). Values with spaces are rejoined with
                    // single spaces after the name is removed.
                    foreach (string item in libraryList.CppPreprocessorDefinitions.Split(';')) {
                        List<string> lineArray = item.Split(' ').ToList();
                        string line = "('" + lineArray[0] + "',";
                        lineArray.RemoveAt(0);
                        line += String.Join(" ", lineArray.ToArray()) + ")\r\n";
                        sDefinesFile += line;
                    }

                    File.WriteAllText(definesFilePath, sDefinesFile, new UTF8Encoding(false)); // writes out defines
                    
                } catch (Exception ex) {
                    SketchBase.IsBuilding = false;
                    throw new Exception("\tAn error was encountered during the 'Deep Search (SCons)' library discovery process define file creation:\r\n " + ex.Message, ex);
                }

                try {
                    Process process = new Process();
                    ProcessStartInfo psi = new ProcessStartInfo();
                    FileInfo fi = new FileInfo(System.Reflection.Assembly.GetExecutingAssembly().Location);

                    psi.WorkingDirectory = sconstoolExeFolder;                                   // run it from scons folder
                    psi.FileName = Path.Combine(sconstoolExeFolder, "scons.exe");       // SCons app executable  
                    psi.Arguments = "-s -Q -c";                                         // -s = silent mode, -Q = supress -Y messages, -c cleanup targets
                    psi.CreateNoWindow = true;
                    psi.RedirectStandardOutput = true;
                    psi.UseShellExecute = false;

                    psi.EnvironmentVariables.Add("VM_PREPROCFOLDER", preprocessFolder);  // passes sketch build temp folder to SCons
                    psi.EnvironmentVariables.Add("VM_CPPNAME", sFile);                  // file being scanned

                    process.StartInfo = psi;
                    process.Start();

                    // Reading all of standard output before WaitForExit keeps the child process
                    // from blocking on a full output pipe.
                    string libscmd = process.StandardOutput.ReadToEnd();    // get passed back include paths
                    process.WaitForExit();

                    // Each output line is trimmed of its CR and lowercased to match allLibs keys;
                    // lines that match no key, such as blank ones, are ignored.
                    foreach (string includepath in libscmd.Split('\n')) {
                        string newIncludePath = includepath.Trim('\r').ToLower();     // cleans up the newline markers
                        if (allLibs.ContainsKey(newIncludePath)) {
                            var vmKvp = (allLibs[newIncludePath]);
                            editor.PostCompilerMessage($"\t\tCandidate: {vmKvp.getName()} version {vmKvp.getVersion()} {vmKvp.getAuthor()} in folder \"{vmKvp.getFolder()}\"");
                            // addIfNotExists keeps one import per library across all scanned
                            // files.
                            runTimeImports.addIfNotExists(vmKvp);

                            // A library's debugger folder is added as an include path only when it
                            // exists and isn't already listed; includePaths is the caller's list
                            // and is changed in place.
                            DirectoryInfo libDebugFolder = GetDebuggerFolderForLibrary(vmKvp, vmKvp.srcFolder);
                            if (libDebugFolder != null && libDebugFolder.Exists && !includePaths.Contains(libDebugFolder.FullName)) includePaths.Add(libDebugFolder.FullName);
                        }
                    }
                } catch (Exception ex) {
                    SketchBase.IsBuilding = false;
                    throw new Exception("\tAn error was encountered during the 'Deep Search (SCons)' library discovery process runtime:\r\n " + ex.Message, ex);
                }
            }

            // With the universal debug tool, the vm_dbg library is imported after discovery
            // whether or not SCons reported it; the ?. guards the folder lookup when the name is
            // not found.
            if (sketch.boardPreferences.@get("debug.tool") == "universal") {
                SketchLibrary debugCoreLib = sketch.boardPreferences.TargetPlatform.LookupLibraryByName("vm_dbg");
                DirectoryInfo debugCoreLibPath = GetDebuggerFolderForLibrary(debugCoreLib, debugCoreLib?.srcFolder);
                runTimeImports.addIfNotExists(debugCoreLib);
                if (debugCoreLibPath != null && debugCoreLibPath.Exists && !includePaths.Contains(debugCoreLibPath.FullName)) includePaths.Add(debugCoreLibPath.FullName);
            }

            // Replaces the sketch's import set with exactly the libraries found here plus the
            // optional debugger library.
            sketch.setImportLibraries(runTimeImports);

        }


        /// <summary>
        /// Shortens the link input when the joined object file list is long or archiving is forced
        /// by vm.linker.dot_a_create. Files are grouped by folder, and each folder's .o files are
        /// replaced by an objs.a in that folder, while other files pass through. A first pass
        /// deletes stale archives; a second pass reuses any archive still present or builds a new
        /// one.
        /// </summary>
        private List<FileInfo> SwitchArchiveObjectFilesForLinkIfRequired(List<FileInfo> objFiles) {
            // Threshold in characters for the estimated link command.
            const int MaxCmdLineAllowed = 28000;

            List<string> objFilenames = objFiles.Select(f => f.FullName).ToList<string>();
            // The estimate joins full paths with a separator and shortens the build folder to "/",
            // so mostly the part under buildPath counts toward the length. Example: 400 files
            // averaging 75 characters each, separator included, give about 30000, which is over
            // the limit.
            string linkCmd = string.Join(" -dummy", objFilenames);
            linkCmd = linkCmd.Replace(buildPath, "/");

            if (linkCmd.Length >= MaxCmdLineAllowed || boardPreferences.@get("vm.linker.dot_a_create") == "true") {
                showIDEBuildProgress("Achiving object files", primaryClassName);
                if (verbose) PostProgressStageMessage("Achiving object files ...");

                Dictionary<string, List<FileInfo>> objsByFolder = new Dictionary<string, List<FileInfo>>();

                FileInfo testArctive = null;
                foreach (FileInfo f in objFiles) {
                    string path = f.DirectoryName;
                    string testArchiveName = path + "\\" + "objs.a";
                    // testArctive is set only when a folder is first seen, and then points at that
                    // folder's objs.a.
                    if (!objsByFolder.ContainsKey(path)) {
                        testArctive = new FileInfo(path + "\\" + "objs.a");
                        objsByFolder[path] = new List<FileInfo>();
                    }

                    if (!f.FullName.EndsWith(".o"))
                        objsByFolder[path].Add(f);   // just dump out non -obj files
                    else {
                        // An existing archive is deleted when an object file is at least as new as
                        // it, or when archive caching is off (dot_a_cache "false"), so the second
                        // pass rebuilds it.
                        if (testArctive.Exists && (f.LastWriteTime >= testArctive.LastWriteTime || boardPreferences.@get("vm.linker.dot_a_cache") == "false")) {
                            try {
                                if (testArctive.Exists) testArctive.Delete();
                            } catch (Exception ex) {
                                // A stale archive that can't be removed stops the step, with the
                                // archive path in the message.
                                throw new Exception("Unable to remove stale archive '" + testArctive.FullName + " due to '" + ex.Message + "'");
                            }
                        }
                        objsByFolder[path].Add(f);
                    }
                }

                List<FileInfo> final_objFiles = new List<FileInfo>();
                testArctive = null;
                foreach (KeyValuePair<string, List<FileInfo>> pair in objsByFolder) {
                    string folder = pair.Key;
                    List<FileInfo> filenames = pair.Value;
                    string archiveName = "objs.a";
                    string testArchive = pair.Key + "\\" + archiveName;

                    testArctive = new FileInfo(testArchive);
                    // An archive that survived the first pass is used as it stands for the whole
                    // folder.
                    if (testArctive.Exists) {
                        final_objFiles.Add(testArctive);
                        if (verbose) editor.PostBuilderMessage("   Using previous directory archive: " + testArctive.FullName);
                        continue;
                    }

                    List<FileInfo> objFilesToArchive = new List<FileInfo>();
                    foreach (FileInfo f in filenames) {
                        if (!f.FullName.EndsWith(".o"))
                            final_objFiles.Add(f);   // just dump out non -obj files
                        else
                            objFilesToArchive.Add(f);
                    }

                    // Builds objs.a from this folder's object files; the archive path is added to
                    // the result after the call.
                    string lastStatusLine = ArchiveCompiledFiles(folder, archiveName, objFilesToArchive, boardPreferences, verbose);
                    final_objFiles.Add(new FileInfo(testArchive));

                }

                return final_objFiles;
            }
            // Below the limit and not forced, the caller's list is returned unchanged.
            return objFiles;
        }

        private string dummyCompilerMakeCachableTest(string dummyCompilerCmd) {
            string pp = dummyCompilerCmd;
            // Matches a double quote, an @, then any characters up to the next double quote.
            string pattern = "\"@[^\\\"]*\"";
            // All commands with a @filename will be validated for an existing file.

            MatchCollection matches = Regex.Matches(dummyCompilerCmd, pattern);
            foreach (Match match in matches) {
                // Strips every quote and @ from the token to get the file name.
                string filename = match.Value.Replace("\"", "").Replace("@", "");

                // only process .h files, ignore said files that do not exist
                if (filename.EndsWith(".h") || filename.EndsWith(".hh")) {
                    if (File.Exists(filename)) {
                        string filecontent = File.ReadAllText(filename);
                        // string.Replace swaps every copy of the same token at once.
                        pp = pp.Replace(match.Value, filecontent);
                    }
                }
            }
            return pp;
        }

        /// <summary>
        /// Expands the AdditionalPreprocessor project property through the board mapping and makes
        /// sure a non-empty result ends with ';', so "A=1;B" becomes "A=1;B;". The debug constants
        /// are set only after additionalPreproc holds its final value.
        /// </summary>
        private void SetPreProcsForBuld() {
            additionalPreproc = CompilerStringReplacer.replaceFromMapping(ps.GetCompileProperty("AdditionalPreprocessor"), boardPreferences);
            if (additionalPreproc != "")
                if (!additionalPreproc.Trim().EndsWith(";"))
                    additionalPreproc += ";";

            setPreProcDebugConstants();
        }

        #endregion

        /// <summary>
        /// Fills the two caller lists in place: sketch and shared project folders go to
        /// includePathsSketchAndMore, while core, extra core and variant folders go to
        /// includePathsCore. It also writes the sketch, project, core, variant and compiler path
        /// preferences, and returns true only when the generated .ino cpp file already exists in
        /// the sketch folder.
        /// </summary>
        internal static bool GetCompilerIncludePaths(SketchBuilder lsketch, MCUPreferencesMap boardPreferences, bool verbose, List<string> includePathsSketchAndMore, List<string> includePathsCore) {
            bool has_ino = false;
            Board board = lsketch.Editor.getBoardPreferences();
            SketchEditor ed = lsketch.Editor;
            string bp = lsketch.primaryFile.DirectoryName;
            // The file name comes from the board's vm.sketch_ino_cpp_name value, combined with the
            // primary file's folder.
            string inofile = Path.Combine(bp, board.@get("vm.sketch_ino_cpp_name"));
            if (File.Exists(inofile)) {
                // Finding that file sets builder.noino and forces the sketch folder onto the
                // include path below.
                boardPreferences.put("builder.noino", "true");
                has_ino = true;
                boardPreferences.put("compiler.always_include_sketchfolder", "true");
            }


            // The sketch folder is added without a duplicate check; the later additions to this
            // list are checked.
            if (boardPreferences.@get("compiler.always_include_sketchfolder") == "true") {
                includePathsSketchAndMore.Add(lsketch.primaryFile.DirectoryName);
            }

            // Shared project paths are a ';' list; empty entries are skipped and paths already
            // present are not added again.
            if (boardPreferences.@get("compiler.always_include_sharedprojectfolders") == "true") {
                string[] vmSharedProjPaths = boardPreferences.@get("vm.runtime.compiler.shared_project_paths").Split(';');
                foreach (string vmSharedProjPath in vmSharedProjPaths) {
                    if (String.IsNullOrEmpty(vmSharedProjPath)) continue;

                    if (!includePathsSketchAndMore.Contains(vmSharedProjPath)) {
                        includePathsSketchAndMore.Add(vmSharedProjPath);
                    }
                }
            }

            try {
                if (boardPreferences.@get("vm.build.include_path_of_shared_proj_paths") != "") {
                    // Trimming spaces and then semicolons drops empty edge entries, so " a;b; "
                    // becomes "a;b" and splits into two paths. Any error in this block is ignored.
                    string[] paths = boardPreferences.@get("vm.build.include_path_of_shared_proj_paths").Trim().Trim(';').Split(';');
                    foreach (string path in paths) {
                        if (String.IsNullOrEmpty(path)) continue;

                        if (!includePathsSketchAndMore.Contains(path))
                            includePathsSketchAndMore.Add(path);
                    }
                }
            } catch { }

            // Core paths are appended in a fixed order (core, extra folders, then variant) without
            // duplicate checks.
            if (boardPreferences.@get("build.nocore") != "true")
                includePathsCore.Add(lsketch.corePath);


            try {
                if (boardPreferences.getMergeAndToString("build.core.include_and_compile_more_folders") != "") {
                    // Extra folders come from the merged preference, split on ';'; a read error is
                    // ignored.
                    includePathsCore.AddRange(boardPreferences.getMergeAndToString("build.core.include_and_compile_more_folders").Split(';'));
                }
            } catch { }

            // The variant folder is used only when the board has one and build.novariant isn't
            // "true".
            if (board.HasVariant && boardPreferences.@get("build.novariant") != "true")
                includePathsCore.Add(lsketch.variantPath);

            if (verbose) {
                ed.PostCompilerMessage("Core Include Paths");
                foreach (string i in includePathsCore) {
                    // Debugger folders are left out of the printed list but stay in
                    // includePathsCore.
                    if (i.IndexOf("VM_DBG") > -1 || i.IndexOf(@"Micro Platforms\default\debuggers") > -1) continue;
                    try {
                        ed.PostCompilerMessage(String.Format("Include Path \"{0}\"", new System.Uri(i).AbsoluteUri.ToString()));
                    } catch { }
                }
            }

            // compiler.path keeps any value already set and falls back to the board's tools base
            // path only when empty.
            if (boardPreferences.@get("compiler.path") == "")
                boardPreferences.put("compiler.path", board.ToolsArchitectureBasePath);
            boardPreferences.put("sketch_path", lsketch.primaryFile.DirectoryName);
            boardPreferences.put("build.project_name", lsketch.primaryFile.Name);
            // The platforms folder sits next to the running assembly, under "Micro Platforms".
            boardPreferences.put("runtime.vm.ide.platforms.path", Path.Combine(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), "Micro Platforms"));
            boardPreferences.put("build.variant.path", lsketch.variantPath);
            boardPreferences.put("build.core.path", lsketch.corePath);
            return has_ino;
        }


        #region CORE Archive
        /// <summary>
        /// Deletes the core archive named by archive_file_path if it exists; a failed delete is
        /// only reported, and the method returns normally.
        /// </summary>
        private void clearInvalidCoreArchive(Board b) {
            string archive_file_path = b.@get("archive_file_path");
            if (File.Exists(archive_file_path)) {
                try {
                    File.Delete(archive_file_path);
                } catch (Exception e) {
                    editor.PostBuilderMessage("Unable to delete partial core.a '" + archive_file_path + "' (" + e.Message + ")");
                    // the new core.a will replace it anyway...
                }
            }
        }
        #endregion


        #region old debugger headers not required

        /// <summary>
        /// Removes the .vmpreproc\gcc-e folder and everything in it when present.
        /// </summary>
        private void ClearGccE_TempFiles() {
            DirectoryInfo di = new DirectoryInfo(Path.Combine(buildPath, ".vmpreproc\\gcc-e"));
            if (di.Exists) di.Delete(true);
        }
        #endregion old debugger headers not required


        #region Verbose Compiler Output

        /// <summary>
        /// Posts a blank line before the message to separate build stages; the Tight variant below
        /// leaves it out.
        /// </summary>
        private void PostProgressStageMessage(string v) {
            editor.PostCompilerMessage(" ");
            editor.PostCompilerMessage(v);
        }

        private void PostProgressStageMessageTight(string v) {
            editor.PostCompilerMessage(v);
        }

        /// <summary>
        /// Short alias for boardPreferences, used by the bootloader and export helpers below.
        /// </summary>
        private Board prefs { get { return boardPreferences; } }
        #endregion
        #region Regions Used by this project

        #region Bootloader Related

        /// <summary>
        /// Does nothing unless bootloader.noblink or bootloader.file is defined. Merge errors
        /// returned as text are shown only in verbose mode; exceptions are always shown but never
        /// rethrown.
        /// </summary>
        private void mergeSketchWithBootloaderIfAppropriate(string className) {
            if (!prefs.ContainsKey("bootloader.noblink") && !prefs.ContainsKey("bootloader.file")) return; // no bootloader
            string builtPathForPreferencesRuntime = prefs.@get("build.path");

            try {
                string err = SketchMergeBootloaderHelper.MergeSketchWithBootloader(editor, boardPreferences, builtPathForPreferencesRuntime);
                if (!string.IsNullOrEmpty(err)) {
                    if (verbose) editor.PostBuilderMessage("# Failed to export binary and merge the bootloader (hex): " + err);
                }
            } catch (Exception ex) {
                editor.PostBuilderMessage("Exception merging hex bootloader: " + ex.Message);
            }
        }

        /// <summary>
        /// Copies the binary named by recipe.output.tmp_file from the build folder to
        /// recipe.output.save_file in the output folder, then copies the primary file's
        /// .with_bootloader.hex if it was built. If either recipe value is empty, the export is
        /// skipped. Every error is caught and shown only in verbose mode.
        /// </summary>
        private void SaveHexToProjectFolder() {
            try {
                string projexportfile = boardPreferences.getMergeAndToString("recipe.output.tmp_file");
                string prefSaveName = boardPreferences.getMergeAndToString("recipe.output.save_file");
                if (projexportfile == "" || prefSaveName == "") return;

                projexportfile = Path.Combine(sketch.BuildFolder.FullName, projexportfile);
                string prefAlternativeOutputFolder = boardPreferences.@get("vm.runtime.build.final_output_path");
                // Output goes to vm.runtime.build.final_output_path, or to the sketch folder when
                // that is empty; a missing folder is created only for a rooted path.
                if (string.IsNullOrEmpty(prefAlternativeOutputFolder)) prefAlternativeOutputFolder = boardPreferences.@get("sketch_path");

                if (Path.IsPathRooted(prefAlternativeOutputFolder))
                    if (!Directory.Exists(prefAlternativeOutputFolder))
                        Directory.CreateDirectory(prefAlternativeOutputFolder);

                // Example: save_file Blink.ino.hex with output folder C:\s gives
                // C:\s\Blink.ino.hex; a rooted save name replaces the folder, as Path.Combine
                // does.
                prefSaveName = Path.Combine(prefAlternativeOutputFolder, prefSaveName);

                if (verbose) {
                    editor.PostBuilderMessage("# Export compiled binary to 'Project>Property Pages>Output Directory'");
                    try { editor.PostBuilderMessage("# Destination: \"file:///" + new System.Uri(prefSaveName).AbsolutePath.ToString() + "\""); } catch { }
                }

                // Copy local like with 1.8+ does for new ide style recipes.
                if (!File.Exists(projexportfile)) {
                    if (verbose) {
                        editor.PostBuilderMessage("Export Binary: Binary not found. The board definition is incorrect. " + projexportfile);
                    }
                    return;
                }
                // An existing target is deleted first because File.Copy without the overwrite flag
                // throws when the target exists.
                if (File.Exists(prefSaveName)) File.Delete(prefSaveName);
                File.Copy(projexportfile, prefSaveName);

                // FINAL_BOOTLOADER
                string projexportbootloaderfile = Path.Combine(buildPath, editor.Sketch.primaryFile.Name + ".with_bootloader.hex");
                string exportbootloaderfile = Path.Combine(prefAlternativeOutputFolder, editor.Sketch.primaryFile.Name + ".with_bootloader.hex");
                // When the build folder has no bootloader hex, the export ends quietly after the
                // main binary.
                if (!File.Exists(projexportbootloaderfile)) {
                    return;
                }
                if (File.Exists(exportbootloaderfile)) File.Delete(exportbootloaderfile);
                File.Copy(projexportbootloaderfile, exportbootloaderfile);

                if (verbose) {
                    try { editor.PostBuilderMessage("               \"file:///" + new System.Uri(exportbootloaderfile).AbsolutePath.ToString() + "\""); } catch { }
                    editor.PostBuilderMessage("");
                }

            } catch (Exception ex) {
                if (verbose) {
                    editor.PostBuilderMessage("Export Binary Failed " + ex.Message);
                }
            }
        }

        /// <summary>
        /// Copies every build output whose name starts with build.project_name into the output
        /// folder, skipping the file named exactly as the project. The default folder is
        /// sketch_path\build\ plus the first three fqbn parts joined by dots.
        /// </summary>
        private void SaveHexToProjectFolderArduino2x() {
            try {
                string[] db = boardPreferences.@get("build.fqbn").Split(':');
                // Example: arduino:avr:uno:cpu=atmega328 gives arduino.avr.uno; an fqbn with fewer
                // than three parts throws here, and the export is skipped with a verbose-only
                // message.
                string boardOptions = db[0] + "." + db[1] + "." + db[2];

                string prefAlternativeOutputFolder = boardPreferences.@get("vm.runtime.build.final_output_path");
                if (string.IsNullOrEmpty(prefAlternativeOutputFolder)) {
                    prefAlternativeOutputFolder = Path.Combine(boardPreferences.@get("sketch_path"), "build", boardOptions);
                }
                if (Path.IsPathRooted(prefAlternativeOutputFolder))
                    if (!Directory.Exists(prefAlternativeOutputFolder))
                        Directory.CreateDirectory(prefAlternativeOutputFolder);

                if (verbose) {
                    editor.PostBuilderMessage("# Export compiled binary to 'Project>Property Pages>Output Directory'");
                    try { editor.PostBuilderMessage("# Destination Folder: \"file:///" + new System.Uri(prefAlternativeOutputFolder).AbsolutePath.ToString() + "\""); } catch { }
                }

                ///////  Logic to find different bin formats
                string saveFilePrefix = boardPreferences.@get("build.project_name") + "*";
                // The pattern is the project name plus "*", so for Blink.ino both Blink.ino.hex
                // and Blink.ino.elf match.
                string[] outputfiles = Directory.GetFiles(sketch.BuildFolder.FullName, saveFilePrefix);
                foreach (string outputfile in outputfiles) {
                    FileInfo outputfileInfo = new FileInfo(outputfile);
                    // The file with exactly the project name is not copied.
                    if (outputfileInfo.Name == boardPreferences.@get("build.project_name"))
                        continue;

                    string prefSaveName = Path.Combine(prefAlternativeOutputFolder, outputfileInfo.Name);

                    // Copy local like with 1.8+ does for new ide style recipes.
                    if (File.Exists(prefSaveName)) File.Delete(prefSaveName);
                    // The target was deleted just above because this File.Copy call does not
                    // overwrite.
                    File.Copy(outputfile, Path.Combine(prefAlternativeOutputFolder, outputfileInfo.Name));

                    if (verbose) {
                        try { editor.PostBuilderMessage("                      \"file:///" + new System.Uri(prefSaveName).AbsolutePath.ToString() + "\""); } catch { }
                    }
                }

            } catch (Exception ex) {
                if (verbose) {
                    editor.PostBuilderMessage("Export Binary Failed " + ex.Message);
                }
            }
        }

        #endregion


        /// <summary>
        /// True only when both lists exist, the copy has fewer entries than the original, and at
        /// least one of the two output recipe keys is missing.
        /// </summary>
        private bool isExportCompiledSketchSupported(List<string> compiledSketches, List<string> copyOfCompiledSketches) {
            return (compiledSketches != null
                && copyOfCompiledSketches != null && copyOfCompiledSketches.Count < compiledSketches.Count)
                && (!prefs.ContainsKey("recipe.output.tmp_file") || !prefs.ContainsKey("recipe.output.save_file"));
        }

        /// <summary>
        /// Rewrites each line of the form file:line, ending in CR, to file(line). It maps
        /// build-file positions back to the sketch code file and line through placeException, then
        /// posts the whole text as a disassembly notification.
        /// </summary>
        private void convertPathsToSketchPaths(string ds) {
            string errorRegEx = "^([^ ]+):([0-9]+)\r$";
            Match mm = Regex.Match(ds, errorRegEx, RegexOptions.Multiline);
            while (mm.Success) {
                string file = mm.Groups[1].Value;
                string lineStr = mm.Groups[2].Value;
                int line = 0;
                // The regex ensures digits, but a value too large for int leaves line at 0.
                int.TryParse(lineStr, out line);
                // fixes arduino paths
                debug.RunnerException rec = _sketch.placeException("", file, line);
                // Only a mapped result replaces the file with the sketch file's full path; the
                // line changes only when the mapped line differs and isn't -1.
                if (rec.codeIndex != -1) {
                    SketchCode sc = sketch.getCode(rec.CodeIndex);
                    file = sc.getFile().FullName;
                    if (rec.originalLineIndex != rec.CodeLine && rec.CodeLine != -1) {
                        lineStr = rec.CodeLine.ToString();
                    }
                }


                // Every occurrence of the matched text is replaced, including the CR it matched.
                // NextMatch keeps scanning the original input, so edits to ds don't move later
                // matches.
                ds = ds.Replace(mm.Value, file + "(" + lineStr + ")");
                mm = mm.NextMatch();
            }

            editor.PostDisassemblyNotificationMessage(ds);
        }

        #endregion
    }
}
