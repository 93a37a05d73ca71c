/*
 * Decides whether an existing object file can be reused, and finds the libraries a sketch needs by
 * running the preprocessor recipe over its sources again and again. Discovery starts at
 * TryRunPreProcessIncludesDiscoveryUntilDone, which runs a per-file loop for each source. On each
 * pass, TryRunPreProcessIncludesDiscovery builds a recipe property map, runs the macros recipe and
 * pulls newly seen header names from the output. Those headers are mapped to libraries, whose
 * source folders are appended to the shared includePaths list. The loop repeats until no new
 * header appears, and then the libraries' own .c and .cpp files are scanned the same way. State is
 * shared through instance fields such as AllIncludedHeaders, DiscoveredSketchLibList and DSHelp,
 * and through the board's "gccMinusESource" entry; TryRunCTags uses the same runner to preprocess
 * the whole sketch for prototype filtering.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using System.Text.RegularExpressions;
using Visual.Micro.McuUtils.MicroIO;
using Visual.Micro.TorneZaAPI.debug;
using Visual.Micro.Processing.Sketch;
using Visual.Micro.Processing.Sketch.MicroCompile;
using Visual.Micro.Utils;

namespace Visual.Micro.TorneZaAPI {
    public partial class SketchCompilerArduino : SketchCompiler, MessageConsumer {

        /// <summary>
        /// Returns true when the object for src can be reused. The checks run in order: debugger
        /// objects and TempNoCache always force a rebuild; sources already proven current skip
        /// every file check; then the object must exist and be newer than the source; then the .d
        /// dependency file is read, and every listed prerequisite must exist and be older than the
        /// object. Any failed check returns false, and so does any exception.
        /// </summary>
        private bool isAlreadyCompiled(string src, string obj, string dep) {

            Board properties = boardPreferences;
            // Starts as true, and each failing dependency check sets it false and leaves the .d
            // loop with break, so a single stale prerequisite is enough to force a rebuild.
            bool isreallycompiled = true;

            // Check if each file in the source folder needs to be compiled
            String dir = null;
            try
            {
                // The source folder is the base for resolving relative paths in the .d file; if
                // the path cannot be parsed, dir stays null.
                dir = Path.GetDirectoryName(src);
            }
            catch
            {

            }

            // Objects under a VM_DBG path are never reused, and this is checked before the
            // resolved-source cache is consulted.
            if (obj.IndexOf(@"\VM_DBG") > 0) return false;
            if (TempNoCache) return false;

            bool isKnownCurrent = false;

            // The cache holds lowercased source paths, so the lookup ignores case. A source found
            // here skips all timestamp work, and because isreallycompiled is still true, the
            // method returns true.
            if (isAlreadyCompiledResolved.Contains(src.ToLower())) isKnownCurrent = true;

            if (!isKnownCurrent) { 
                try {
                    if (!File.Exists(obj))
                    {
                        return false;
                    }

                    DateTime srcTime = File.GetLastWriteTime( src);
                    DateTime objTime = File.GetLastWriteTime( obj);
                    // Equal times also force a rebuild. For example, a source written at 10:05
                    // against an object from 10:00 returns false, and so does a source and object
                    // both stamped 10:00.
                    if (srcTime >= objTime)
                    {
                        return false;
                    }

                    // With no .d file, only the source-versus-object time decides, and the object
                    // is reused. The warning is shown at most once, while
                    // hasShownErrorForMissingDotD is false, and only when verbose is on and the
                    // file is expected to produce a dependency file.
                    if (!File.Exists( dep))
                    {
                        if (verbose && !hasShownErrorForMissingDotD && CompilingFileGeneratesDependency(src))
                        {
                            hasShownErrorForMissingDotD = true;
                            editor.PostStatusNotificationMessage("WARNING: The selected toolchain does not produce dependency files (.d). The .d files are used to determine if dependent source code has changed. tip: Use build-clean or re-build to force complete recompilation when required. This message will only appear one time per compilation but will relate to all sources.");
                        }
                        if (!string.IsNullOrEmpty(properties.get("object_file")))
                        {
                            if (boardPreferences.get("object_file").IndexOf(@"\VM_DBG")== -1)
                            {
                                editor.PostStatusNotificationMessage("  Using previously compiled file: {0}", properties.get("object_file"));
                            }
                        }
                        return true;
                    }

                    // A .d file that is not newer than the source describes an older compile, so
                    // its prerequisite list cannot be trusted.
                    if (srcTime >= File.GetLastWriteTime(dep))
                    {
                        return false;
                    }

                    // The .d file uses make syntax: a target line ending in ':' followed by
                    // prerequisite paths, with long entries continued by a trailing backslash.
                    // Each physical line is treated as one path.
                    FileHelper.FileTextLinesWithEncoding deplines =  FileHelper.ReadAllLinesWithANSIEncodingDotD(dep);
                    string[] deplinesarray = deplines.TextLines;
                    bool first = true;
                    foreach (string text in deplinesarray)
                    {
                        String line = text.Trim();
                        if (string.IsNullOrEmpty(line))
                        {
                            continue;
                        }

                        // the dependency can span 1 line or use a \ break space
                        // if it has a space then seek the next line to combine
                        // if the dependency is the last line always seek the next line
                        // this will merge the following lines until we find one ending with .o:
                        if (line.EndsWith("\\"))
                        {
                            // Dropping the continuation backslash leaves just the path text, so
                            // each line can be resolved on its own.
                            line = line.Substring(0, line.Length - 1);
                        }


                        line = line.Trim();

                        // The trimmed text goes through unescapeDepFile before it is compared or
                        // resolved, so escaped characters in the .d text are handled there rather
                        // than here.
                        line = unescapeDepFile(line);

                        // A line that held only a continuation backslash is empty at this point
                        // and is skipped.
                        if (line.Length == 0)
                        {
                            continue;
                        }


                        // The first meaningful line must be the target alone, written as "path:",
                        // and its full path must equal obj ignoring case. For example,
                        // "C:\build\Blink.cpp.o:" matches an obj of "C:\build\Blink.cpp.o". A
                        // target line that also lists prerequisites, or one that names another
                        // object, refuses reuse.
                        if (first)
                        {
                            // ignore first line in .dep file, it's the object
                            if (line.EndsWith(":"))
                            {
                                line = line.Substring(0, line.Length - 1);
                                FileInfo file = new FileInfo(  line);
                                String check1 = obj;
                                FileInfo file2 = null;
                                try
                                {
                                    // FileInfo throws on a malformed path, and that is treated the
                                    // same as a target mismatch.
                                    file2 = new FileInfo(line);
                                }
                                catch
                                {
                                    isreallycompiled = false;
                                    break;
                                }
                                string check2 = file2.FullName;
                                if (check1.ToLower().CompareTo(check2.ToLower()) == 0)
                                {
                                    first = false;
                                    continue;
                                }
                                isreallycompiled = false;
                                break;
                            }
                            isreallycompiled = false;
                            break;
                        }



                        // Every line after the target is one prerequisite, resolved against the
                        // source folder; a null result counts as missing.
                        FileInfo depDependencyFileInfo = ResolveDependencyFile(line,dir);

                        // Prerequisites on a debugger path skip the existence and timestamp
                        // checks. For those, only IsDebuggerBuildTokenUnchanged decides whether
                        // the object stays valid.
                        bool skipDebuggerTransportCheck = IsDebuggerDependencyPath(line) || (depDependencyFileInfo != null && IsDebuggerDependencyPath(depDependencyFileInfo.FullName));

                        if (skipDebuggerTransportCheck)
                        {
                            // Some toolchains emit authored target/include paths instead of the replicated VM_DBG path.
                            // Let that unchanged .d evidence keep the debugger object valid instead of forcing another
                            // debugger-object compile pass after dependency resolution drift.
                            if (!IsDebuggerBuildTokenUnchanged()) { isreallycompiled = false; break; }
                            continue;
                        }

                        // A prerequisite that no longer exists, such as a deleted or moved header,
                        // forces a recompile.
                        if (depDependencyFileInfo == null || !depDependencyFileInfo.Exists)
                        {
                            isreallycompiled = false;
                            break;
                        }

                        // When the sketch code is unchanged, the regenerated sketch .cpp still
                        // gets a fresh timestamp. Comparing that timestamp would always look newer
                        // than the object, so when the cache setting is on, the path stored in
                        // "vm.preproc.sketch.cpp-file.last" is timed instead.
                        if (InoCodeIsSameAsLastBuild)
                        {
                            // the code has not changed and the sketch-gcc-e.cpp has not changed
                            // and sketch.cpp has not changed
                            string check3 = depDependencyFileInfo.FullName;
                            string check4 = boardPreferences.get("vm.build.sketch.cpp-file");
                            if (string.Compare(check3, check4, true) == 0)
                            {
                                // we are about to check sketch.cpp, we can use the cached original instead, 
                                // otherwise if we use the updated file the check will always be incorrect                                
                                if (boardPreferences.get("vm.preproc.sketch.cpp-datetime-use-cache") == "true")
                                {

                                    string depDependencyFileInfoLast = boardPreferences.get("vm.preproc.sketch.cpp-file.last");
                                    if (!string.IsNullOrEmpty(depDependencyFileInfoLast))
                                    {
                                        depDependencyFileInfo = new FileInfo(depDependencyFileInfoLast);
                                    }
                                }
                            }
                        }


                        // Any prerequisite written at or after the object's time invalidates the
                        // object. For example, a header edited at 10:07 against an object from
                        // 10:00 stops the loop with false.
                        if (depDependencyFileInfo.LastWriteTime >= objTime)
                        {
                            isreallycompiled = false;
                            break;
                        }

                    }
                } catch (Exception) {
                    // ignore all exceptions from this file search and rebuild
                    return false;
                }

                // Only a positive result is remembered, so later calls for the same source during
                // this build return true without reading the file system again.
                if (isreallycompiled) {
                    isAlreadyCompiledResolved.Add(src.ToLower());
                }
            }

            // The reuse message reads "object_file" from the board preferences, not the obj
            // argument, and is skipped for VM_DBG objects.
            if (isreallycompiled && verbose) {
                if (!string.IsNullOrEmpty(properties.get("object_file")))
                {

                    if (boardPreferences.get("object_file").IndexOf(@"\VM_DBG") == -1)
                    editor.PostStatusNotificationMessage("  Using previously compiled file: {0}", properties.get("object_file"));
                }
            }

            return isreallycompiled;
        }


        private void ContainerAddPrototypes() {
        }

        /// <summary>
        /// Runs the "recipe.preproc.macros" recipe for srcFilename and stores the captured output
        /// under "gccMinusESource" in properties, where TryRunPreProcessIncludesDiscovery reads it.
        /// The extraCmdParams field is rebuilt from scratch on every call, and the one caller in
        /// this file ignores the return value.
        /// </summary>
        private bool TryResolveSketchMacrosForInclude(MCUPreferencesMap properties, List<String> includePaths, String srcFilename) {
            FileInfo sourceFile = new FileInfo(srcFilename);

            // The recipe receives a copy of the include list rather than the shared list.
            List<string> includesUsed = new List<string>(includePaths);

            extraCmdParams = new List<string>();
            // Each extra flag string is given a leading space so that it separates cleanly from
            // whatever the recipe places before it.
            if (!string.IsNullOrEmpty(properties.getMergeAndToString("build.vm.extra_flags"))) extraCmdParams.Add(" " + properties.getMergeAndToString("build.vm.extra_flags"));
            if (!string.IsNullOrEmpty(properties.getMergeAndToString("build.vm.extra_cpp_flags"))) extraCmdParams.Add(" " + properties.getMergeAndToString("build.vm.extra_cpp_flags"));

            try { // 2016/01/02 did not catch exception when a compile parameter was ill formed
                baseCompilerAddAdditionalPreProcs(extraCmdParams, 0, additionalPreproc);

                if (boardPreferences.AdditionalCppCompilerOptionsString != "") extraCmdParams.Add(mergeOptionsVars(boardPreferences.AdditionalCppCompilerOptionsString));
            }
            catch { }

            // The returned text is what IncludedHeadersFinderWithRegExp scans later, both for
            // include matches and for "fatal error" lines naming a missing header.
            string gccMinusESource = CompileRecipeCaptureError("recipe.preproc.macros", sourceFile, properties, includesUsed, extraCmdParams);

            properties["gccMinusESource"] = gccMinusESource;

            bool error = false;

            return !error;
        }

        /// <summary>
        /// Derives a preprocess command pattern from a compile pattern. For example, "g++
        /// {compiler.cpp.flags} -o {object_file}" becomes "g++ {compiler.cpp.flags}
        /// {preproc.macros.flags} -o {preprocessed_file_path}". A pattern without these
        /// placeholders is returned unchanged.
        /// </summary>
        internal static String GeneratePreprocPatternFromCompile( String compilePattern) {
            String preprocPattern = compilePattern;
            preprocPattern = preprocPattern.Replace("{compiler.cpp.flags}", "{compiler.cpp.flags} {preproc.macros.flags}");
            preprocPattern = preprocPattern.Replace("{object_file}", "{preprocessed_file_path}");
            return preprocPattern;
        }

        /// <summary>
        /// Collects header names from the preprocessor output that have not been seen before and
        /// stores them under "includesJustFound". Include directives found by INCLUDE_REGEXP come
        /// first. When nothing matched, the first new header named in a compiler "fatal error" line
        /// is used instead. Names already in "preproc.found_include_headers" are not reported
        /// again.
        /// </summary>
        private void IncludedHeadersFinderWithRegExp(MCUPreferencesMap properties, String source) {
            // this is to automatically find and add modules to build
            Regex re = new Regex(INCLUDE_REGEXP);
            Match m = re.Match(source);
            StringWriter fileNameStr = new StringWriter();

            // variable which will be replaced/adjusted
            List<String> includesJustFound = new List<String>();

            // lets have visibility of what we already found (including out of loop to toplevel files)
            List<string> e = properties.getListAsString("preproc.found_include_headers");
            // With no earlier list, e refers to the list being filled, so only repeats within this
            // one output are suppressed.
            if (e == null) e = includesJustFound;

            // Each pass takes group 1, the captured name, when the pattern defines a group, and
            // otherwise the whole match; it then moves to the next match.
            for (int row = 0; row < m.Length; row++) {
                String s;
                if (m.Groups.Count > 1)
                    s = m.Groups[1].Value;
                else
                    s = m.Value;
                if (!e.Contains(s)) {
                    includesJustFound.Add(s);
                    e.Add(s); // add in case include is found in more than one of the project .ino and .cpp files
                }
                m = m.NextMatch();
            }

            // A run that stopped on a missing header reports it on a fatal error line. For
            // example, "Blink.ino:3:10: fatal error: Servo.h: No such file or directory" splits on
            // ':' into tokens, and the token after " fatal error" trims to "Servo.h". Only the
            // first new header found this way is taken per call.
            if (m.Length == 0) {
                String[] linesOfSource = source.Split('\n');
                bool found = false;
                foreach (String line in linesOfSource) {
                    String[] tokens = line.Split(':');
                    for (int i = 0; i < tokens.Length; i++) {
                        if (tokens[i].IndexOf("fatal error") > -1) {
                            String missingHeader = tokens[i + 1].Trim();
                            if (!e.Contains(missingHeader)) {
                                includesJustFound.Add(missingHeader);
                                e.Add(missingHeader);
                                found = true;
                                break;
                            }
                        }

                        if (found) {
                            break;
                        }
                    }

                    if (found) {
                        break;
                    }
                }
            }

            // The list is read back by TryRunPreProcessIncludesDiscovery and returned to the
            // discovery loop.
            properties.putListAsString("includesJustFound", includesJustFound);
        }

        /// <summary>
        /// Builds the property map for one preprocessor run on the board brd. A relative target
        /// name is placed in a .vmpreproc folder under the sketch source path, and that folder is
        /// created when missing. "nul" is kept as it is, so the output is discarded on Windows.
        /// Each include path becomes -I"path"; for example, C:\libs\Servo\src becomes
        /// -I"C:\libs\Servo\src". The -MMD flag is removed so this run does not emit a dependency
        /// file.
        /// </summary>
        public MCUPreferencesMap prepareGCCPreprocRecipeProperties(Board brd, string sourceFilePath, string targetFilePath, List<string> includePaths) {
            if (!Path.IsPathRooted(targetFilePath) && targetFilePath != "nul") {
                string chkDir = brd.@get("vm.sketch_source_path") + @"\.vmpreproc";
                if (!Directory.Exists( chkDir)) Directory.CreateDirectory( chkDir);
                targetFilePath = Path.Combine( chkDir, targetFilePath );
            }
            MCUPreferencesMap props = new MCUPreferencesMap(brd);

            props.put("source_file", sourceFilePath);
            props.put("preprocessed_file_path", targetFilePath); //== nul unless discovery then can contain a file
            StringWriter includesStr = new StringWriter();
            foreach (string Include in includePaths) {
                string Include2 = Include;
                // The 8.3 setting is read from boardPreferences, not brd, and converts each path
                // to its short form before quoting.
                if (boardPreferences.get("vm.build.compile-includes-8dot3") == "true")
                {
                    Include2 = FileHelper.TryGetShortPathFromLongPath(Include2);
                }
                // Empty entries are left out of the -I list.
                if (!string.IsNullOrEmpty(Include))
                    includesStr.Write(" -I\"{0}\"", Include2);
            }
            props.put("includes", includesStr.ToString());
            
            RemoveHyphenMDDFlagFromGCCCommandLine(props);
            
            return props;
        }

        /// <summary>
        /// Clears the shared discovery state, then runs the per-file discovery loop for each source
        /// and records in DSHelp how many include paths that source added and how long it took. It
        /// returns false as soon as the build is cancelled. Otherwise the discovered libraries are
        /// passed to the sketch, and the result of the last source is returned; an empty list gives
        /// false.
        /// </summary>
        public bool TryRunPreProcessIncludesDiscoveryUntilDone(List<string> sourceFilePaths, Board brd, List<string> includePaths, SketchLibraryListUnSorted knownLibs)
        {
            this.GCC_E_Cache_Was_Used = false;
            bool result = false;

            DSHelp = new DeepSearchHelper(sourceFilePaths, boardPreferences.get("vm.sketch_source_path"), boardPreferences.getBoolean("vm.runtime.compiler.build_analysis"));
            DiscoveredSketchLibList = knownLibs;
            AllIncludedHeaders = new List<string>();


            foreach (var srcFilePath in sourceFilePaths) {

                int numincludesStart = includePaths.Count;
                long timeStart = System.DateTime.Now.Ticks;
                result = _TryRunPreProcessIncludesDiscoveryUntilDone(srcFilePath, brd, includePaths, true, null, false);
                // The growth of includePaths measures what this file contributed. For example, a
                // count of 5 before and 8 after records 3 new paths.
                DSHelp.AddIncludesFoundToSketchFile(srcFilePath, (includePaths.Count - numincludesStart), (System.DateTime.Now.Ticks - timeStart));

                if (!SketchBase.IsBuilding) return false;
            }
            
            sketch.setImportLibraries(DiscoveredSketchLibList);



            return result;
        }

        /// <summary>
        /// Copies the whole sketch to a temporary .ansi-gcc-e.cpp file written in Encoding.Default,
        /// preprocesses it into .vmpreproc/sketch-gcc-e.cpp, and strips comments and strings into
        /// sketch-gcc-e-clean.cpp. ctags is then run on that clean file, and tags whose code does
        /// not appear in it are marked SkipMe. Returns false when no preprocessed file exists;
        /// otherwise the tags are stored on the sketch and preprocessing of the sketch follows.
        /// </summary>
        public bool TryRunCTags(Board brd, List<string> includePaths, SketchLibraryListUnSorted knownLibs) {
            //whole sketch should be available!
            string allSketch = Path.Combine(boardPreferences.get("vm.sketch_source_path"), editor.boardPreferences.get("vm.sketch_ino_cpp_name"));


            string ansiSketch = allSketch + ".ansi-gcc-e.cpp";
            if (sketch.UseGccCtagsPrototypesDiscoveryParser() && !sketch.ProjectHasProjectNameCppOverrideSource) { }

            FileHelper.FileTextWithEncoding sketchText = FileHelper.ReadAllTextWithEncoding(allSketch);


            if (File.Exists(ansiSketch)) File.Delete(ansiSketch);
            FileHelper.WriteAllText(ansiSketch, sketchText.Text, Encoding.Default);


            //run "gcc -E"

            string gccE = Path.GetDirectoryName(allSketch) + "/.vmpreproc/sketch-gcc-e.cpp";

            string sketchGccECpp_Last = Path.GetDirectoryName(allSketch) + "/.vmpreproc/sketch-ctags.cpp.last";
            bool gccEUpToDate = false;

            // The .last file holds the sketch text from the last preprocessor run. When it matches
            // the current text exactly, and the cache setting is not "false", the existing
            // sketch-gcc-e.cpp is reused. Only the text is compared, not the include paths.
            if (brd.get("vm.ctags.cache.gcc-e") != "false")
            {
                if (File.Exists(sketchGccECpp_Last))
                {
                    FileHelper.FileTextWithEncoding last = FileHelper.ReadAllTextWithEncoding(sketchGccECpp_Last, sketchText.Encoding);
                    if (last.Text == sketchText.Text)
                    {
                        // If the source code is not the same then we should not check this cached version, 
                        // warinings could be incorrectly generated from this
                        gccEUpToDate = true;
                    }
                }
            }

            if (!gccEUpToDate) {
                //run "gcc -E"
                if (File.Exists(gccE)) File.Delete(gccE);
                
                // Single-pass mode: the output goes to the named file, and return_immediately
                // stops the call before any header-to-library resolution.
                _TryRunPreProcessIncludesDiscoveryUntilDone(ansiSketch, brd, includePaths, false, "sketch-gcc-e.cpp", true);

                // The text is recorded after the run, so an unchanged sketch skips the
                // preprocessor next time.
                FileHelper.WriteAllText(sketchGccECpp_Last, sketchText.Text, sketchText.Encoding);
            }
            // The temporary copy is removed whether the preprocessor ran or the cache was used.
            if (File.Exists(ansiSketch)) File.Delete(ansiSketch);

            string allSketchPreProced = gccE;
            if (!File.Exists(allSketchPreProced)) {
                editor.PostBuilderMessage("0 Protypes Discovered");
                return false;
            }


            
            FileHelper.FileTextWithEncoding ctagsText = FileHelper.ReadAllTextWithEncoding(allSketchPreProced, Encoding.Default);
            string prepproccedSketch = ctagsText.Text;


            // The preprocessor's line markers name the temporary copy; removing the suffix makes
            // them name the real sketch file.
            prepproccedSketch = prepproccedSketch.Replace(".ansi-gcc-e.cpp", "");
            CodeTextManipluation.stripComments(ref prepproccedSketch);


            // prepproccedSketch keeps its strings for the line-number search below, while test
            // also has its strings stripped. test is used for tag matching and is written out as
            // the file that ctags reads.
            string test = prepproccedSketch;
            CodeTextManipluation.stripStrings(ref test);

            allSketchPreProced = Path.GetDirectoryName(allSketch) + "/.vmpreproc/sketch-gcc-e-clean.cpp";
            FileHelper.WriteAllText(allSketchPreProced, test, ctagsText.Encoding);



            // Removing newlines lets tag code that spans several lines match by plain
            // concatenation.
            test = test.Replace("\r", "").Replace("\n", ""); // ignore new lines


            
            SketchCompilerCTagsRunner ctagsRunner = new SketchCompilerCTagsRunner();
            
            ctagsRunner.Run(this, allSketchPreProced, brd, includePaths, knownLibs);
            
            if (ctagsRunner.Tags != null) {


                // A tag is marked SkipMe only when its code, with newlines removed, is absent from
                // the text both as written and with doubled backslashes halved. Tags that already
                // skip are not checked again.
                foreach (SketchCompilerCTagsRunner.CTag tag in ctagsRunner.Tags) {
                    if (!tag.SkipMe) {
                        // since the current implementation is experimental, we can just skip the tags generated after gcc -E. Instead we use these to filter the tags we already have

                        if (!test.Contains(tag.OrigCode.Replace("\r", "").Replace("\n", "")) && !test.Contains(tag.OrigCode.Replace("\r", "").Replace("\n", "").Replace(@"\\",@"\"))) {
                            tag.SkipMe = true;
                        }

                    }
                }

            }
            

            // Stays at -1 until the first tag that is not skipped is located. Only that tag gets a
            // RealLineNum, while every tag is printed.
            int indx = -1;

            //need to export debug file
            if (verbose) {
                if (ctagsRunner.Tags != null) {
                    foreach (SketchCompilerCTagsRunner.CTag tag in ctagsRunner.Tags) {
                        // The tag's line is found in the preprocessed text, and the search walks
                        // upward to the nearest marker of the form # N "file". For example, a
                        // marker "# 12 "Blink.ino"" at index 40 and the tag at index 45 give 12 +
                        // (45 - 40 - 1) = 16. A tag not found gives index -1, and the walk does
                        // not run.
                        if (!tag.SkipMe && indx == -1) {
                            string[] lines = prepproccedSketch.Replace("\r", "").Split('\n');
                            indx = Array.IndexOf(lines, tag.OrigCode);
                            for (int lineno = indx; lineno >= 0; lineno--) {
                                string lineMarkerPattern = "# \\d+ \\\"{1}.+\\\"{1}";
                                Match match = Regex.Match(lines[lineno], lineMarkerPattern, RegexOptions.Multiline);
                                if (match.Success) {
                                    int val;
                                    // The second space-separated token must parse as the marker's
                                    // line number; otherwise the search stops and RealLineNum is
                                    // left as it was.
                                    if (!int.TryParse(lines[lineno].Split(' ')[1], out val)) {
                                        break;
                                    }

                                    tag.RealLineNum = val + (indx - lineno - 1);
                                    break;
                                }
                            }
                        }

                        editor.PostBuilderMessage(string.Format("\tRequired: {0}, Prototype: {1}, Function: {2}, Kind: {3}, Line: {4}, Signature: {5},  File: {6}, Code: {7} ", tag.SkipMe == false, tag.Prototype, tag.FunctionName, tag.Kind, tag.Line, tag.Signature, tag.Filename, tag.Code));
                        editor.RefreshDisplay();
                    }
                }
            }


            // Every tag, skipped ones included, is handed to the sketch, so later stages must
            // honour SkipMe.
            sketch.GccE_Prototypes = ctagsRunner.Tags;



            sketch.preprocess(buildPath, false);


            return true;
        }

        /// <summary>
        /// Resolves the headers that one source pulls in, repeating until nothing new is found.
        /// Header files return false at once. Each pass runs the preprocessor and keeps only
        /// headers not already in AllIncludedHeaders. It maps them to libraries and adds their
        /// source folders to includePaths, so the next pass can find headers those libraries
        /// include. When no new header appears, the libraries found here are scanned for their own
        /// sources.
        /// </summary>
        public bool _TryRunPreProcessIncludesDiscoveryUntilDone(string sourceFilePath, Board brd, List<string> includePaths, bool isTopLevel, string targetFileNameNoPath = null, bool return_immediately = false) {
            if (sourceFilePath.EndsWith(".h")) {
                return false;
            }
            editor.RefreshDisplay();

            SketchLibraryListUnSorted DiscoveryLibChanges = new SketchLibraryListUnSorted();



            // Shared library folders come from a semicolon-separated list, keyed by lowercased
            // folder name. Empty entries and folders that fail to load as libraries are skipped.
            // They join the sketch's local libraries as candidates for header lookup.
            if (boardPreferences.get("vm.runtime.compiler.shared_library_paths")!="")
            {
                List<string> l = null;
                l = boardPreferences.get("vm.runtime.compiler.shared_library_paths").Split(';').ToList();
                foreach (string path in l) {
                    if (string.IsNullOrEmpty(path)) continue;
                    try { 
                        SketchLibrary subLib =  SketchLibrary.create(new DirectoryInfo(path));
                        DiscoveryLibChanges.Add(Path.GetFileName(path.ToLower()), subLib);
                    }
                    catch { }
                }
            }
            // #5155 added shared libs to the folder below, folder > Sketshbook\Folder
            DiscoveryLibChanges.AddRange(sketch.getLocalLibraries());

            List<SketchLibrary> __discoveryLibFilesToProcess = new List<SketchLibrary>();

            bool doLoop = true;
            string gccMinusESource = "";
            while (doLoop) {
                if (!SketchBase.IsBuilding) return false;
            

                List<string> includesUsedDone = null;
                // For the generated sketch .cpp in the build folder, an .interim copy is
                // preprocessed instead when one exists.
                if (sourceFilePath == Path.Combine(buildPath, boardPreferences.get("vm.sketch_ino_cpp_name")))
                {


                    if (File.Exists(sourceFilePath + ".interim") ) {
                        sourceFilePath += ".interim";
                    }

                }
                includesUsedDone = TryRunPreProcessIncludesDiscovery(sourceFilePath, brd, includePaths, targetFileNameNoPath);
                // The previous pass's output is compared with the one just stored on the board. If
                // they are identical and contain "error:", adding include paths did not change
                // anything, so the output is thrown as an exception rather than looping again.
                if (!string.IsNullOrEmpty(gccMinusESource.Trim()) && gccMinusESource.Trim() == brd.get("gccMinusESource").Trim()) {
                    // there was an error and we are looping infinitely
                    if (gccMinusESource.ToLower().Contains("error:")) {
                        throw new Exception(gccMinusESource);
                    }
                }
                gccMinusESource = brd.get("gccMinusESource");

                // Used by TryRunCTags, which needs only the preprocessed file, not library
                // discovery.
                if (return_immediately) return true;

                List<string> newNonDuplicatedIncludesUsed = new List<string>();
                // AllIncludedHeaders spans every file in the current discovery run. For example,
                // if the first file finds Servo.h and Wire.h and a later file finds only Wire.h,
                // that later file has nothing new and its loop ends at once.
                if (includesUsedDone != null)
                    foreach (string incl in includesUsedDone) {
                        if (!AllIncludedHeaders.Contains(incl)) {
                            AllIncludedHeaders.Add(incl);
                            newNonDuplicatedIncludesUsed.Add(incl);
                        }
                        else {
                            // this include was found in a previous execution
                        }
                    }

                if (newNonDuplicatedIncludesUsed.Count == 0) {
                    // we answered this already, all included code projects were found previously
                    break;
                }
                // The target platform maps the new header names to libraries, given the shared and
                // local libraries as extra candidates. The results are merged into the run-wide
                // list without duplicates.
                SketchLibraryListUnSorted newlyFoundLibsToImport = brd.TargetPlatform.getImportedLibsOfSketch(newNonDuplicatedIncludesUsed, false, DiscoveryLibChanges);

                DiscoveredSketchLibList.addAllIfNotExists(newlyFoundLibsToImport);

                foreach (SketchLibrary fileLib in newlyFoundLibsToImport.Values) {
                    // Architecture-specific source folders are tried first, then the "*" wildcard.
                    // A library that offers neither stops discovery with an exception.
                    List<DirectoryInfo> libRootFolders = fileLib.getSrcFolders(sketch.boardPreferences.TargetPlatform.architectures);
                    if (libRootFolders == null) {
                        libRootFolders = fileLib.getSrcFolders("*".Split(';'));
                    }
                    if (libRootFolders == null) {
                        throw new Exception("The '" + fileLib.name + "' library does not support the current board architecture.");
                    }

                    __discoveryLibFilesToProcess.Add(fileLib);

                    foreach (DirectoryInfo dirs in libRootFolders) {
                        // The include path added is the folder returned by
                        // GetDebuggerFolderForLibrary for this source folder, not the library
                        // folder itself.
                        DirectoryInfo debugFolder = GetDebuggerFolderForLibrary(fileLib, dirs);
                        if (!includePaths.Contains(debugFolder.FullName)) {
                            includePaths.Add(debugFolder.FullName);
                        }

                        else {
                            // A path that was already present is reported as progress text, not as
                            // an error, and the loop carries on.
                            PostProgressStageMessage("Multiple attempts were made to resolve the same include path: " + debugFolder.FullName);
                        }

                    }
                }
                //continue processing the libraries for more include files.            
            }
            if (!SketchBase.IsBuilding) return false;

            // Each library found for this file is then scanned for its own includes, and that scan
            // calls back into this method for every library source file.
            _TryDiscoverChildLibraryPathsUsingGccE(__discoveryLibFilesToProcess, includePaths,brd);

            return true;
        }


        /// <summary>
        /// Scans each library's own .c and .cpp files with the discovery loop. VM_DBG and libraries
        /// already in _TryDiscoverChildLibraryDoneList are skipped. Top-level files of every source
        /// folder are scanned unless lib-in-lib is "none". Pre-1.5 libraries also scan their
        /// utility folder, while other libraries descend into all subfolders unless the setting is
        /// "top-level". Any failure is rethrown with the library name added.
        /// </summary>
        void _TryDiscoverChildLibraryPathsUsingGccE(List<SketchLibrary> _discoveryLibFilesToProcess, List<string> includePaths, Board brd)
        {
            
            foreach (SketchLibrary fileLib in _discoveryLibFilesToProcess) {
                if (!SketchBase.IsBuilding) return;
                if (fileLib.NameWithoutSpaces == "VM_DBG") { continue; }

                // Called before the done-list check, so it runs every time the library appears,
                // even when the scan itself is skipped.
                DSHelp.AddLibraryToLibList(fileLib);


                // Each library is scanned at most once, which ends the recursion when libraries
                // include one another.
                if (_TryDiscoverChildLibraryDoneList.Contains(fileLib)) {
                    continue;
                }

                else {
                    _TryDiscoverChildLibraryDoneList.Add(fileLib);
                }

                try {


                    List<DirectoryInfo> libRootFolders = fileLib.getSrcFolders(sketch.boardPreferences.TargetPlatform.architectures);
                    if (libRootFolders == null) {
                        libRootFolders = fileLib.getSrcFolders("*".Split(';'));
                    }
                    if (libRootFolders == null) {
                        throw new Exception("The '" + fileLib.name + "' library does not support the current board architecture.");
                    }


                    if (fileLib.isPre15Lib()) {
                        DirectoryInfo debugFolder = GetDebuggerFolderForLibrary(fileLib, fileLib.folder);
                        // The utility path is added before any scanning, so sources inside the
                        // library can resolve their utility headers.
                        includePaths.Add(debugFolder.FullName + @"\utility"); //<-- add pre 1.5 libs utility path
                    }

                    foreach (DirectoryInfo dirs in libRootFolders) {
                        DirectoryInfo debugFolder = GetDebuggerFolderForLibrary(fileLib, dirs);

                        if (!SketchBase.IsBuilding) return;
                        if (boardPreferences.get("vm.preproc.lib-search.lib-in-lib") == "none") {
                            continue;
                        }


                        // Only files directly in the folder are scanned here, and names starting
                        // with '.' are ignored.
                        foreach (FileInfo filesinDebugFolder in debugFolder.GetFiles()) {
                            if (filesinDebugFolder.Extension == ".cpp" || filesinDebugFolder.Extension == ".c") {
                                if (!filesinDebugFolder.Name.StartsWith(".")) {
                                    int numincludesStart = includePaths.Count;
                                    long timeStart = System.DateTime.Now.Ticks;
                                    _TryRunPreProcessIncludesDiscoveryUntilDone(filesinDebugFolder.FullName, brd, includePaths, false, null, false);
                                    DSHelp.AddIncludesFoundToLibFile(fileLib, filesinDebugFolder.FullName, (includePaths.Count - numincludesStart), (System.DateTime.Now.Ticks - timeStart));
                                }
                            }
                        }

                        // Pre-1.5 libraries scan their utility subfolder as well, then take the
                        // utility include path back out of the shared list, leaving it in place
                        // only during the scan.
                        if (fileLib.isPre15Lib()) {
                            DirectoryInfo fileLibSubDir = new DirectoryInfo(Path.Combine(debugFolder.FullName, "utility"));
                            if (fileLibSubDir.Exists) {
                                foreach (FileInfo file in fileLibSubDir.GetFiles()) {
                                    if (file.Extension == ".cpp" || file.Extension == ".c") {
                                        if (!file.Name.StartsWith(".")) {
                                            int numincludesStart = includePaths.Count;
                                            long timeStart = System.DateTime.Now.Ticks;
                                            _TryRunPreProcessIncludesDiscoveryUntilDone(file.FullName, brd, includePaths, false, null, false);
                                            DSHelp.AddIncludesFoundToLibFile(fileLib, file.FullName, (includePaths.Count - numincludesStart), (System.DateTime.Now.Ticks - timeStart));
                                        }
                                    }
                                }
                            }
                            //aded below from error LNK2019: unresolved external symbol "public: int __thiscall FlexiTimerCounter::SetPeriod(unsigned long)"
                            includePaths.Remove(GetDebuggerFolderForLibrary(fileLib, fileLib.folder).FullName + @"\utility"); //<-- remove pre 1.5 libs utility path
                        }

                        else {

                            //only recur libraries that use recursive finders.  All ide 1.6 libs except ArduinoIDE 1.6 Core is Rcursive
                            if (boardPreferences.get("vm.preproc.lib-search.lib-in-lib") == "top-level") continue;

                            // Recursion covers every nested non-hidden subfolder of this source
                            // folder.
                            DiscoverLibSubFolderOtherIncludesRecursive(fileLib, brd, includePaths, debugFolder);
                        }
                    }
                }
                catch (Exception e) {
                    throw new Exception("The '" + fileLib.name + "' library encountered an unknown path resolve error." + e.Message);
                }
            }
        }

        /// <summary>
        /// Starts a fully recursive scan of the subfolders under dInfo.
        /// </summary>
        private void DiscoverLibSubFolderOtherIncludesRecursive(SketchLibrary lib, Board brd, List<string> includePaths, DirectoryInfo dInfo) {
            DiscoverLibSubFolderOtherIncludesRecursive(lib, brd, includePaths, dInfo, true);
        }
        /// <summary>
        /// For each subfolder not starting with '.', its .c and .cpp files are run through
        /// discovery before the search descends into it, so parents are handled before children.
        /// With recur false, only direct subfolders are visited.
        /// </summary>
        private void DiscoverLibSubFolderOtherIncludesRecursive(SketchLibrary lib, Board brd, List<string> includePaths, DirectoryInfo dInfo, bool recur) {
            foreach (DirectoryInfo dir in dInfo.GetDirectories()) {
                if (!dir.Name.StartsWith(".")) {
                    foreach (FileInfo filesinDebugFolder in dir.GetFiles()) {
                        if (filesinDebugFolder.Extension == ".cpp" || filesinDebugFolder.Extension == ".c") {
                            if (!filesinDebugFolder.Name.StartsWith(".")) {
                                int numincludesStart = includePaths.Count;
                                long timeStart = System.DateTime.Now.Ticks;
                                _TryRunPreProcessIncludesDiscoveryUntilDone(filesinDebugFolder.FullName, brd, includePaths, false, null, false);
                                DSHelp.AddIncludesFoundToLibFile(lib, filesinDebugFolder.FullName, (includePaths.Count - numincludesStart), (System.DateTime.Now.Ticks - timeStart));
                            }
                        }
                    }
                    if (recur)
                        DiscoverLibSubFolderOtherIncludesRecursive(lib, brd, includePaths, dir);
                }
            }
        }

        /// <summary>
        /// Runs one preprocessor pass for sourceFilePath and returns the headers it newly found. A
        /// null or empty target becomes "nul", so the output is discarded. The captured output is
        /// copied to the board's "gccMinusESource" so the caller can compare passes. A real target
        /// file returns null without any header scan. Both failure paths return null, which the
        /// caller treats as no new headers, ending its loop; inner failures are reported only in
        /// verbose mode.
        /// </summary>
        public List<string> TryRunPreProcessIncludesDiscovery(string sourceFilePath, Board brd, List<string> includePaths, string targetFileNameNoPath) {
            if (string.IsNullOrEmpty(targetFileNameNoPath)) targetFileNameNoPath = "nul";
            try {
                MCUPreferencesMap props = prepareGCCPreprocRecipeProperties(brd, sourceFilePath, targetFileNameNoPath, includePaths);
                try {
                    TryResolveSketchMacrosForInclude( props, includePaths, sourceFilePath);

                    brd.put("gccMinusESource", props.get("gccMinusESource"));

                    if (targetFileNameNoPath != "nul") return null;

                    IncludedHeadersFinderWithRegExp(props, props.get("gccMinusESource"));
             
                    return props.getListAsString("includesJustFound"); ;
                }
                catch ( Exception e) {
                    if (verbose) {
                        editor.PostCompilerMessage("Error: Unable to resolve macros for include\r\n" + sourceFilePath + "\r\n" + e.ToString());
                    }
                }
            } catch (Exception e) {
                editor.PostCompilerMessage("Error: TryRunPreProcessIncludesDiscovery\r\n" + sourceFilePath + "\r\n" + e.ToString());
            }
            return null;
        }

        /// <summary>
        /// Removes -MMD by plain substring replacement from compiler.cpp.flags, from the per-MCU
        /// flags key when the flags start with that placeholder, and from compiler.cpp.extra_flags.
        /// For example, build.mcu "atmega328p" selects the key "compiler.cpp.flags.atmega328p".
        /// </summary>
        internal static void RemoveHyphenMDDFlagFromGCCCommandLine(MCUPreferencesMap properties) {
            properties.put("compiler.cpp.flags", properties.get("compiler.cpp.flags").Replace("-MMD", ""));

            if (properties.get("compiler.cpp.flags").StartsWith("{compiler.cpp.flags.{build.mcu}}")) {
                string key = "compiler.cpp.flags." + properties.get("build.mcu");
                properties.put(key, properties.get(key).Replace("-MMD", ""));
            }

            if (properties.get("compiler.cpp.extra_flags").Contains("-MMD")) {
                properties.put("compiler.cpp.extra_flags", properties.get("compiler.cpp.extra_flags").Replace("-MMD", ""));
            }
        }

        /// <summary>
        /// Removes only elements exactly equal to "-MMD". The same list object is returned when
        /// none is present, and a new filtered list otherwise.
        /// </summary>
        internal static List<string> RemoveHyphenMDDFlagFromGCCCommandLineArray(List<string> cmd) {
            bool found = cmd.Where(c => c == "-MMD").Any();
            if (found) {
                cmd = cmd.Where(c => c != "-MMD").ToList();
            }
            return cmd;
        }


        private bool allowDeepSearchCache {
            get {
                // True only when the setting is exactly "true"; a missing or other value disables
                // the cache.
                if (boardPreferences.get("vm.runtime.compiler.auto_discover_includes_cache") == "true") return true;
                return false;
            }
        }
        private bool skipIfCoreFileExistsInProject {
            get {
                // True only when the skip-core setting is exactly "true".
                return boardPreferences.get("vm.runtime.compile.skip_core_file_if_exists_in_project") == "true" ? true : false;
            }
        }
        private bool skipIfVariantExistsInproject {
            get {
                // True only when the skip-core setting is exactly "true".
                return boardPreferences.get("vm.runtime.compile.skip_core_file_if_exists_in_project") == "true" ? true : false;
            }
        }
        private bool skipIfLibraryFileExistsInProj {
            get {
                // Defaults to true: only the exact value "false" turns the skip off.
                return boardPreferences.get("vm.runtime.compile.skip_library_file_if_exists_in_project") == "false" ? false : true;
            }
        }

        private void showIDEBuildProgress(String sMsg, params object[] args) {
            showIDEBuildProgress(string.Format(sMsg, args));
        }


        /// <summary>
        /// Moves the progress step forward by one and caps it at nBuildStepsMax, so extra calls
        /// keep the bar full rather than going past it. The colon appears only with a message. For
        /// example, primaryClassName "Blink" with an empty message posts "Building Blink ", and
        /// with "core" it posts "Building Blink: core".
        /// </summary>
        private void showIDEBuildProgress(String sMsg) {
            nBuildStep++;

            if (nBuildStep > nBuildStepsMax) nBuildStep = nBuildStepsMax;

            string suffix = "";
            if (!string.IsNullOrEmpty(sMsg)) suffix = ":";
            string build = string.Format("Building {0}{1} {2}", primaryClassName, suffix, sMsg);
            editor.PostStatusProgressNotificationMessage("", false, true, build, nBuildStep, nBuildStepsMax);
        }

        /// <summary>
        /// Resets the per-build flags, binds the sketch and runs _compile. Cleanup always runs in
        /// finally: extra discovered source files are deleted, and after a compile error long-path
        /// problems are checked. An exception is rethrown after that, and the completion and
        /// follow-up messages are then skipped. On failure with debugNotSupportedErrorEncountered,
        /// debugger guidance is posted; otherwise IntelliSense include paths may be saved from the
        /// sketch's .d file.
        /// </summary>
        public bool compile(SketchBuilder lsketch, string primaryClassName, bool verbose, bool isDebug) {

            this.skipExistingCompiledProjectSources = true;
            this.debugNotSupportedErrorEncountered = false;
            Exception exception = null;
            bool result = false;

            sketch = lsketch;

            // The flag is only ever set to true here, so a value set earlier is kept when the
            // setting is absent.
            if (sketch.boardPreferences.get("vm.cache.test-if-only-function-code-has-changed") == "true") CanCheckIfSourceFunctionCodeOnlyChange = true;

            this.showIDEBuildProgress("");
            try {
                result = this._compile(lsketch, primaryClassName, verbose, isDebug);
            }
            catch ( Exception ex) {
                exception = ex;
                // throw; rethrows the same exception with its stack trace, after the finally block
                // has run.
                throw;
            }
            finally {
                try {
                    foreach (string additionalfile in additionalDiscoveredSourceCodeFileNames) {
                        if (File.Exists(additionalfile)) File.Delete(additionalfile);
                    }
                }
                catch { }

                try { 
                    // Once a compile error is present, any failure in the long-path check is
                    // swallowed so that the original error stays the one reported.
                    if (hasCompileError || hasNonDebugError) {
                        // example, you are compiling using the long path which is more than 260 characters, you get errors like no suck file or directory
                        CheckLongPathsError(boardPreferences);
                    }
                }
                catch
                {
                     // if error exists from above, do not overwrite it with any other error
                }
            }
            lsketch.Editor.PostStatusProgressNotificationMessage("End", false, false, "Complete", 100, 100);

            if (!result && debugNotSupportedErrorEncountered) {
                RunnerException errInfo = new RunnerException("Debug Build Error: This hardware might not support the default Corvane Debugger.\r\n\tIf this project is using OTA/WiFi upload then please use the torveZa>Debugger menu to set the Serial COM and Remote port for the debugger.\r\n\tOtherwise switch the toolbar from 'Debug' to 'Release' and build again. \r\n\t\tor switch off Automatic Debugging\r\n\t\tor configure the SoftwareSerial debugger option.");
                editor.PostCompilerErrorMessage(errInfo.Message, errInfo);
            }else
            {
                try {
                    if (editor.boardPreferences.get("ide.vm_intellisense.use_d_paths") == "true") {
                        // The dependency file is BuildPath\name.cpp.d. For example, a sketch named
                        // Blink reads ...\Blink.cpp.d. Any read or parse failure is ignored, and
                        // the IntelliSense paths are then left unchanged.
                        string dep = sketch.BuildPath + "\\" + sketch.getName() + ".cpp.d";
                        string[] depTxt = FileHelper.ReadAllLines(dep);
                        SketchCompilerDepFileSplitter.CompilerFilePathList files = SketchCompilerDepFileSplitter.GetPreRequisiteFilePathList(depTxt);

                        sketch.SaveIntellisenseIncludesFromDepedency(files);
                    }
                }
                catch { }
            }

            return result;
        }


        public string corePath {
            get {
                // Delegates to the sketch, so it is only valid after compile has set the sketch
                // field.
                return sketch.corePath;
            }
        }


        /// Returns a String with the MD5 hash of the
        /// input String.
        public static string MD5Hash(string input) {

            // The input is encoded as UTF-8 and hashed, and each byte is written as two lowercase
            // hex digits. The 16-byte MD5 digest therefore always gives a 32-character string.
            StringBuilder hash = new StringBuilder();
            MD5CryptoServiceProvider md5provider = new MD5CryptoServiceProvider();
            byte[] bytes = md5provider.ComputeHash(new UTF8Encoding().GetBytes(input));

            for (int i = 0; i < bytes.Length; i++) {
                hash.Append(bytes[i].ToString("x2"));
            }
            return hash.ToString();
        }

        private void deepSearchInfo_LoadObjectFileNamesFromBuildFolder(string buildPath) {
            // Collects every .o file under buildPath, subfolders included. When the folder does
            // not exist, the field keeps its previous value.
            if (Directory.Exists(buildPath))
                deepSearchInfo_ExistingObjectFilePathInTemp = Directory.GetFiles(buildPath, "*.o", SearchOption.AllDirectories);
        }
    }
}
