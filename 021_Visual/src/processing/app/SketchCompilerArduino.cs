/*
 * Builds an Arduino-style sketch into .elf, .eep and .hex images by running external compiler,
 * archiver, linker and objcopy processes one after another. compile drives the pipeline. It reads
 * the selected board's preference map, gathers include paths, and uses cache files to decide
 * whether library and core objects can be reused. It then compiles sketch, library and core
 * sources, archives, links, extracts images, reports sizes and runs hook recipes. The board map
 * and process environment variables are shared state that is overwritten per file, so commands
 * must be built and run one at a time, in order.
 */
using processing.app.debug;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using Visual.Micro;
using System.Text.RegularExpressions;
using System.Linq;
using Visual.Micro.Utils;
using Visual.Micro.FileUtils;

namespace processing.app
{
    /// <summary>
    /// Also acts as the MessageConsumer that receives compiler error text from execAsynchronously.
    /// compile must run first in each build, because it sets the board map, verbose flag, sketch
    /// and object list that the other methods read.
    /// </summary>
    public class SketchCompilerArduino : SketchCompiler, MessageConsumer
    {
        /// <summary>
        /// Board preference map for the current build, set at the start of compile; a null value
        /// aborts the build. It also serves as a key store: include lists, object lists and the
        /// per-file object_file and source_file values are put into it, so patterns formatted by
        /// CompilerStringReplacer see the current values.
        /// </summary>
        private Board boardPreferences;
        /// <summary>
        /// Tool-chain root taken from ToolsArchitectureBasePath in compile, exported as
        /// SKETCH_TOOLCHAIN_PATH and passed on to the compile helpers.
        /// </summary>
        private string avrBasePath = "";

        public SketchCompilerArduino() : base()
        {
        }

        /// <summary>
        /// Keeps the builder in _sketch, which compile later reads for ProgramSettings and
        /// source-line mapping; compile sets the separate sketch field from its own argument.
        /// </summary>
        public SketchCompilerArduino(SketchBuilder sketchBuilder)
        {
            _sketch = sketchBuilder;
        }

        /// <summary>
        /// Runs every board recipe whose key starts with recipe.&lt;recipeClass&gt; and ends with
        /// .pattern, in sorted key order. Keys are compared as strings, so
        /// recipe.hooks.prebuild.10.pattern runs before recipe.hooks.prebuild.2.pattern. The first
        /// exception stops the remaining recipes and is posted as a status message rather than
        /// rethrown, so a hook exception does not by itself end compile.
        /// </summary>
        private void runActions(string recipeClass)
        {
            try
            {
                // The key is stored as both key and value; only the sorted order of the keys is
                // used.
                SortedList<string, string> sorter = new SortedList<string, string>();
                foreach (string key in boardPreferences.Keys)
                {
                    if (key.StartsWith("recipe." + recipeClass) && key.EndsWith(".pattern"))
                        sorter.Add(key, key);
                }

                foreach (string key in sorter.Keys)
                {
                    if (verbose) editor.PostStatusNotificationMessage(key);
                    runRecipe(key);
                }
            }
            catch (Exception ex)
            {
                editor.PostStatusNotificationMessage(string.Format("Error running platform build action {0}" + "\r\n" + "{1}", recipeClass, ex.ToString()));
                return;
            }
        }
        /// <summary>
        /// Formats one recipe pattern into an argument list and runs it. The map used for
        /// formatting is built from the board preferences plus an ide_version entry, so the pattern
        /// can refer to that key. A formatting failure becomes a RunnerException, which runActions
        /// catches and reports.
        /// </summary>
        private void runRecipe(string recipe)
        {
            MCUPreferencesMap dict = new MCUPreferencesMap(boardPreferences);
            dict.put("ide_version", "" + boardPreferences.Mcuapp.getIdeVersion());

            string cmd = boardPreferences.getOrExcept(recipe);
            string[] split;
            try
            {
                split = CompilerStringReplacer.formatAndSplit(cmd, dict, true);
            }
            catch (Exception e)
            {
                throw new RunnerException(e.ToString());
            }
            
            if (verbose)
                editor.PostStatusNotificationMessage(String.Join(" ", split));
            // The first element of split is run as the executable and the remaining elements
            // become its arguments.
            this.execAsynchronously(new List<string>(split));
        }

        /// <summary>
        /// Runs one full build and returns true only if no step failed. The order is: reset state,
        /// load the board map, collect include paths and environment, update cache flags and run
        /// the prebuild hook. It then compiles sketch sources, libraries and the core (reused, or
        /// rebuilt and archived). Finally it links the .elf, extracts .eep and .hex, runs an
        /// optional post script, reports sizes and runs the postbuild hook. Most steps test
        /// hasCompileError afterwards and return false with a message, so later steps do not run on
        /// a failed step's output.
        /// </summary>
        public Boolean compile(SketchBuilder lsketch, string primaryClassName, bool verbose, bool isDebug)
        {
            // Start time for the elapsed seconds shown in the final status message.
            DateTime TimeStart = System.DateTime.Now;

            // Per-build state is reset so one instance can build repeatedly; hasCompileError must
            // start false because the later steps test it.
            exceptions = new List<System.Exception>();
            hasCompileError = false;
            OutputTrace = new System.IO.StringWriter();
            this.sketch = lsketch;
            this.primaryClassName = primaryClassName;
            this.verbose = verbose;

            this.boardPreferences = lsketch.Editor.getBoardPreferences();

            // Without a board map nothing below can run, so the build stops before touching the
            // environment or the build folder.
            if (this.boardPreferences == null)
            {
                lsketch.Editor.PostCompilerMessage("Compile failed: please select an I/O board and try again");
                return false;
            }

            // Serial port keys are filled unless the board ignores the serial port during upload.
            // For a port named COM7, serial.port.num becomes 7. Any exception, such as one from a
            // missing port name, is swallowed, and the remaining puts in the block are skipped.
            if (!boardPreferences.ignoreSerialDuringUpload)
            {
                try
                {
                    boardPreferences.put("serial.port.file", lsketch.Editor.SerialUploadPortName);
                    boardPreferences.put("serial.port", lsketch.Editor.SerialUploadPortName);
                    boardPreferences.put("serial.port.num", lsketch.Editor.SerialUploadPortName.Replace("COM", ""));
                }
                catch
                {
                }
            }

            boardPreferences.put("build.source.path", lsketch.Editor.SketchFullName);

            // Extra preprocessor definitions from the project property, with board placeholders
            // replaced. A non-empty value gets a trailing semicolon, e.g. DEBUG;LEVEL 2 becomes
            // DEBUG;LEVEL 2; and the later splitting on semicolons ignores the empty last part.
            additionalPreproc = CompilerStringReplacer.replaceFromMapping(this.ps.GetCompileProperty("AdditionalPreprocessor"), this.boardPreferences);
            if (additionalPreproc != "")
                if (!additionalPreproc.Trim().EndsWith(";"))
                    additionalPreproc += ";";
            this.setPreProcDebugConstants();

            if (verbose) editor.PostCompilerMessage("Additional Defines: " + additionalPreproc);
            editor.RefreshDisplay();

            // Stored in avrBasePath for the compile helpers and for the SKETCH_TOOLCHAIN_PATH
            // variable.
            avrBasePath = boardPreferences.ToolsArchitectureBasePath;

            if (verbose)
            {
                editor.PostCompilerMessage("Architecture Tools: " + boardPreferences.ToolsArchitectureBasePath);
                if (boardPreferences.ToolChainVersion != "")
                    editor.PostCompilerMessage("GCC: " + boardPreferences.ToolChainVersion);
                // The sketchbook path is shown as a URI string, with any remaining spaces written
                // as %20.
                editor.PostCompilerMessage("Sketchbook: " + new Uri(this.boardPreferences.Mcuapp.getSketchbookPath).ToString().Replace(" ", "%20"));
            }

            // corePath serves both as an include path and, with the extra folders, as the root
            // searched later for core sources. Exists records whether a usable prebuilt core was
            // found.
            string corePath = boardPreferences.CoreFolder;
            bool Exists = false;
            objectFiles = new List<FileInfo>();
            // create a list of folders to search for source files
            List<string> includePaths = new List<string>();

            // Include order matters because gcc searches -I folders in the order given. The order
            // is: sketch folder (only when compiler.always_include_sketchfolder is true), core
            // (unless build.nocore), variant, extra core folders, library source folders, and
            // finally platform library roots.
            if (this.boardPreferences.@get("compiler.always_include_sketchfolder") == "true")
            {
                includePaths.Add(lsketch.primaryFile.DirectoryName);
            }

            if (this.boardPreferences.@get("build.nocore") != "true")
                includePaths.Add(corePath);

            if ((boardPreferences.HasVariant) && (this.boardPreferences.@get("build.novariant") != "true"))
                includePaths.Add(boardPreferences.boardVariantFullPath);

            // Extra folders arrive as one semicolon-separated merged value; any failure reading it
            // is ignored and the list stays as it was.
            try
            {
                if (this.boardPreferences.getMergeAndToString("build.core.include_and_compile_more_folders") != "")
                    includePaths.AddRange(this.boardPreferences.getMergeAndToString("build.core.include_and_compile_more_folders").Split(new char[] { ';' }));
            }
            catch
            {
            }

            if (verbose) editor.PostCompilerMessage("Core Include Paths");
            if (verbose) foreach (string include in includePaths)
                {
                    string s = include;
                    editor.PostCompilerMessage(String.Format("Include Path '{0}'", s));
                }

            StringWriter IncludePathList = new StringWriter();
            // Library and platform library folders are added only when the sketch imports at least
            // one library.
            SketchLibraryList libraryFolders = sketch.getImportedLibraries();
            if (libraryFolders.Count > 0)
            {
                if (verbose) editor.PostCompilerMessage(String.Format("Library Include Paths ({0})", libraryFolders.Count.ToString()));

                foreach (KeyValuePair<String, SketchLibrary> libraryEntry in libraryFolders)
                {
                    SketchLibrary libraryFolder = libraryEntry.Value;
                    // A library may contribute several source folders for the target platform;
                    // each becomes an include path.
                    foreach (DirectoryInfo srcFolder in libraryFolder.getSrcFolders(sketch.boardPreferences.TargetPlatform.getName()))
                    {
                        includePaths.Add(srcFolder.FullName);
                        if (verbose) editor.PostCompilerMessage(String.Format("Include Path '{0}'", srcFolder.FullName));
                    }
                }

                if (verbose) editor.PostCompilerMessage("Platform Libraries Root Include Paths");
                List<DirectoryInfo> platformLibraryFolders = sketch.boardPreferences.TargetPlatform.getPlatformLibraryFolders();
                // Platform library roots are added from last to first, reversing the order
                // returned by getPlatformLibraryFolders.
                for (int idx = platformLibraryFolders.Count - 1; idx >= 0; idx--)
                {
                    DirectoryInfo libraryFolder = platformLibraryFolders[idx];
                    includePaths.Add(libraryFolder.FullName);
                    if (verbose) editor.PostCompilerMessage(String.Format("Include Path '{0}'", libraryFolder.FullName));
                }
            }
            // These process-level variables are inherited by every tool started later and are
            // expanded by mergeOptionsVars in %NAME% form, so they must be set before any command
            // is built. SKETCH_INCLUDE_PATHS joins the include list with semicolons.
            Environment.SetEnvironmentVariable("SKETCH", primaryClassName, EnvironmentVariableTarget.Process);
            Environment.SetEnvironmentVariable("SKETCH_PATH", lsketch.primaryFile.DirectoryName, EnvironmentVariableTarget.Process);
            Environment.SetEnvironmentVariable("SKETCH_HARDWARE_PATH", boardPreferences.Mcuapp.getHardwarePath(), EnvironmentVariableTarget.Process);
            Environment.SetEnvironmentVariable("SKETCH_BOOK_PATH", boardPreferences.Mcuapp.getSketchbookPath, EnvironmentVariableTarget.Process);
            Environment.SetEnvironmentVariable("SKETCH_CORE_PATH", this.boardPreferences.CoreFolder, EnvironmentVariableTarget.Process);
            Environment.SetEnvironmentVariable("SKETCH_BUILD_PATH", buildPath, EnvironmentVariableTarget.Process);
            Environment.SetEnvironmentVariable("SKETCH_INCLUDE_PATHS", string.Join(";", includePaths.ToArray()), EnvironmentVariableTarget.Process);
            Environment.SetEnvironmentVariable("SKETCH_TOOLCHAIN_PATH", avrBasePath, EnvironmentVariableTarget.Process);

            // Builds the includes value for recipe patterns: each folder becomes -I"folder" with a
            // space on each side, e.g. ' -I"C:\core" '.
            StringWriter mergedPaths = new StringWriter();
            foreach (string include in includePaths)
                mergedPaths.Write(" -I\"" + include + "\" ");

            // compiler.path falls back to the tool-chain root when the board leaves it empty.
            if (boardPreferences.@get("compiler.path") == "")
                boardPreferences.put("compiler.path", boardPreferences.ToolsArchitectureBasePath);

            // Milliseconds since UTC midnight, e.g. 01:00:00 UTC gives 3600000. The value stays
            // below 86400000, so the Int32 cast cannot overflow.
            boardPreferences.put("extra.time.local", ((Int32)DateTime.UtcNow.TimeOfDay.TotalMilliseconds).ToString());
            boardPreferences.put("includes", mergedPaths.ToString());
            boardPreferences.put("build.path", buildPath);
            boardPreferences.put("build.project_name", primaryClassName);
            boardPreferences.put("build.variant.path", boardPreferences.boardVariantFullPath);
            boardPreferences.put("build.core.path", boardPreferences.CoreFolder);

            // The core archive built later is always named core.a and lives directly in buildPath.
            boardPreferences.put("archive_file", "core.a");

            // The three cache checks below run only when at least one reuse flag is set. With both
            // SkipExistingLibraries and SkipExistingCore false, everything is rebuilt anyway, so
            // those cache files are neither read nor updated.
            AllowCompilerCache = true;
            if ((!SkipExistingLibraries) && (!SkipExistingCore))
                AllowCompilerCache = false;

            if (AllowCompilerCache)
            {
                string pf = "\r\n";
                // p is every build.* entry joined with CRLF; the outer Join has a single element
                // and adds nothing.
                string p = string.Join(pf, new string[] { string.Join(pf, boardPreferences.createSubTree("build").ToArray()) });
                if (!string.IsNullOrEmpty(p))
                {
                    string q = "";
                    // Board settings cache. If its trimmed content differs from p, both reuse
                    // flags are cleared and the file is rewritten. A missing or unreadable file
                    // leaves q empty, which normally counts as a difference. A failed write is
                    // ignored, so the next build sees the difference again.
                    string r = this.buildPath + "\\.vm_sys\\VM_Board.cache.txt";
                    try
                    {
                        if (File.Exists(r))
                            q = File.ReadAllText(r);
                    }
                    catch (Exception ex)
                    {
                    }

                    if (p.Trim() != q.Trim())
                    {
                        SkipExistingLibraries = false;
                        SkipExistingCore = false;
                        try
                        {
                            File.WriteAllText(r, p);
                        }
                        catch
                        {
                        }
                    }
                }
            }

            if (AllowCompilerCache)
            {
                // The imported header names, joined with semicolons, are compared exactly with the
                // cached copy. A missing file, a difference or a read error forces library
                // recompilation. The finally block rewrites the file whenever libraries are not
                // being skipped, so after a recompile the cache holds the current list unless the
                // write fails.
                string p = string.Join(";", sketch.ImportedHeaderNameList.ToArray());
                if (!string.IsNullOrEmpty(p))
                {
                    string r = this.buildPath + "\\.vm_sys\\VM_ProjectLibraries.cache.txt";
                    try
                    {
                        if (!File.Exists(r))
                        {
                            SkipExistingLibraries = false;
                        }
                        else
                        {
                            if (SkipExistingLibraries)
                            {
                                string q = File.ReadAllText(r);
                                if (p != q)
                                    SkipExistingLibraries = false;
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        SkipExistingLibraries = false;
                    }
                    finally
                    {
                        try
                        {
                            if (!SkipExistingLibraries)
                            {
                                File.WriteAllText(r, p);
                                if (verbose)
                                {
                                    editor.PostCompilerMessage("All import libraries will be re-compiled");
                                }
                            }
                        }
                        catch
                        {
                        }
                    }
                }
            }
            // Any exception in the define comparison is ignored; the reuse flags keep whatever
            // values they had when it occurred.
            try
            {
                if (AllowCompilerCache)
                {
                    // Cached and current project defines are compared as sets in both directions.
                    // Example: cached A;B against current A;C is a project change, since B and C
                    // each appear on only one side. If C is also among the MCU defines, it is an
                    // MCU change as well. A missing cache file counts as both kinds of change.
                    bool ProjectCompilePreProcHasChanged = false;
                    bool McuCompilePreProcHasChanged = false;
                    // Defines tied to MCU properties; a change in any of them counts as an
                    // MCU-level change.
                    List<string> mcuPropertyDefines = this.boardPreferences.GetAllPossibleMcuDefinesForCacheControl();
                    string fn = this.buildPath + "\\.VM_ProjectPreProcessor.cache.txt";
                    System.IO.FileInfo fi = new System.IO.FileInfo(fn);
                    if (fi.Exists)
                    {
                        string p = File.ReadAllText(fn);
                        string[] cachedDefines = p.Split(new char[] { ';' });
                        string[] newDefines = this.ps.GetCompileProperty("CombinedProjectAdditionalPreProcs").Split(new char[] { ';' });
                        foreach (string def in cachedDefines)
                        {
                            bool isNew = false;
                            if (Array.IndexOf(newDefines, def) == -1)
                                isNew = true;

                            if (isNew)
                            {
                                ProjectCompilePreProcHasChanged = true;
                                if (mcuPropertyDefines.Count > 0)
                                    if (mcuPropertyDefines.IndexOf(def) > -1)
                                    {
                                        if (isNew)
                                            McuCompilePreProcHasChanged = true;
                                    }
                            }
                        }

                        foreach (string def in newDefines)
                        {
                            bool isNew = false;
                            if (Array.IndexOf(cachedDefines, def) == -1)
                                isNew = true;

                            if (isNew)
                            {
                                ProjectCompilePreProcHasChanged = true;
                                if (mcuPropertyDefines.Count > 0)
                                    if (mcuPropertyDefines.IndexOf(def) > -1)
                                    {
                                        McuCompilePreProcHasChanged = true;
                                    }
                            }
                        }
                    }
                    else
                    {
                        ProjectCompilePreProcHasChanged = true;
                        McuCompilePreProcHasChanged = true;
                    }

                    if (ProjectCompilePreProcHasChanged)
                    {
                        // The current list is saved only when it differs, so the file holds the
                        // set last compiled with.
                        File.WriteAllText(fn, this.ps.GetCompileProperty("CombinedProjectAdditionalPreProcs"));
                    }

                    // A project change recompiles libraries or core only when the matching option
                    // is exactly 1, which makes it opt-in. An MCU change recompiles unless the
                    // option is exactly 0, so an empty MCU option still forces recompilation. The
                    // ...HaveChanged markers are stored in the project settings.
                    if (ProjectCompilePreProcHasChanged)
                    {
                        ps.SetCompileProperty("ProjectMacrosHaveChanged", "1");
                        if (this.ps.GetCompileProperty("ReCompileLibsOnProjectMacroChange") == "1")
                            SkipExistingLibraries = false;
                        if (this.ps.GetCompileProperty("ReCompileCoreOnProjectMacroChange") == "1")
                            SkipExistingCore = false;
                    }

                    if (McuCompilePreProcHasChanged)
                    {
                        ps.SetCompileProperty("McuMacrosHaveChanged", "1");
                        if (this.ps.GetCompileProperty("ReCompileLibsOnMcuMacroChange") != "0")
                            SkipExistingLibraries = false;
                        if (this.ps.GetCompileProperty("ReCompileCoreOnMcuMacroChange") != "0")
                            SkipExistingCore = false;
                    }
                }
            }
            catch (Exception e)
            {
            }
            
            // Prebuild hooks run after the reuse flags are settled and before any source is
            // compiled.
            runActions("hooks.prebuild");

            // Sketch sources are taken from the build folder itself, without subfolders, in the
            // order assembler, C, C++. Their objects are the first entries in objectFiles, so they
            // come first in the object list used for linking.
            objectFiles.AddRange(compileFiles(avrBasePath, buildPath, includePaths, findFilesInPath(buildPath, "S", false), findFilesInPath(buildPath, "c", false), findFilesInPath(buildPath, "cpp", false), boardPreferences));

            // With StopOnError set, a sketch error ends the build here. Otherwise libraries are
            // still compiled, and the error is reported after them.
            if (StopOnError && (hasCompileError))
            {
                editor.PostCompilerMessage("Error compiling");
                return false;
            }

            try
            {
                // Source-macro cache. When libraries are being rebuilt anyway, the file is
                // deleted, so the next build treats the macros as changed. When libraries are
                // skipped and either ReCompile...OnSourceMacroChange option is 1, the file is
                // compared with the current VCCodeMacros XML. A missing file or any difference
                // clears the selected skip flags and stores the new XML.
                string fn = this.buildPath + "\\.VM_VCCodeMacros.cache.xml";
                System.IO.FileInfo fi = new System.IO.FileInfo(fn);
                if (!SkipExistingLibraries)
                {
                    if (fi.Exists)
                    {
                        File.Delete(fi.FullName);
                    }
                }
                else
                {
                    if ((this.ps.GetCompileProperty("ReCompileLibsOnSourceMacroChange") == "1") || (this.ps.GetCompileProperty("ReCompileCoreOnSourceMacroChange") == "1"))
                    {
                        bool hasChanged = true;
                        if (fi.Exists)
                        {
                            string p = File.ReadAllText(fn);
                            if (p == ps.VCCodeMacros.OuterXml)
                                hasChanged = false;
                        }
                        if (hasChanged)
                        {
                            if (this.ps.GetCompileProperty("ReCompileLibsOnSourceMacroChange") == "1")
                                SkipExistingLibraries = false;
                            if (this.ps.GetCompileProperty("ReCompileCoreOnSourceMacroChange") == "1")
                                SkipExistingCore = false;
                            File.WriteAllText(fn, this.ps.VCCodeMacros.OuterXml);
                        }
                    }
                }
            }
            catch (Exception e)
            {
            }

            // Library objects are appended to objectFiles after the sketch objects.
            compileLibraries(includePaths);

            // Reports sketch or library errors when StopOnError is off. With it on, a library
            // error is left to a later hasCompileError check.
            if (hasCompileError && (!StopOnError))
            {
                editor.PostCompilerMessage("Error compiling");
                return false;
            }

            // Core sources are searched recursively unless build.core.recursive is exactly false.
            // buildCorePaths joins the core folder and any extra folders with semicolons, e.g.
            // C:\core;C:\extra.
            bool compileCoreRecursively = true;
            if (this.boardPreferences.@get("build.core.recursive") == "false")
                compileCoreRecursively = false;
            string buildCorePaths = corePath;
            if (this.boardPreferences.@get("build.core.more_folders") != "")
                buildCorePaths = buildCorePaths + ";" + this.boardPreferences.getMergeAndToString("build.core.more_folders");
            if (this.boardPreferences.@get("build.core.include_and_compile_more_folders") != "")
                buildCorePaths = buildCorePaths + ";" + this.boardPreferences.getMergeAndToString("build.core.include_and_compile_more_folders");

            if (verbose) editor.PostCompilerMessage("Build Core Paths: " + buildCorePaths);

            string buildPathCoreArchive = "";
            // With build.nocore true the core is neither compiled nor linked, and
            // buildPathCoreArchive stays empty.
            if (boardPreferences.@get("build.nocore") != "true")
            {
                buildPathCoreArchive = buildPath + Path.DirectorySeparatorChar + "core.a";
                FileInfo fileCoreArchive = new FileInfo(buildPathCoreArchive);
                // The prebuilt core is reused only when this returns false and SkipExistingCore is
                // set; otherwise the core is recompiled below.
                bool coreHasChanged = CreateFileTimeListXml("Core", corePath, buildPath);
                Exists = false;

                if ((!coreHasChanged) && (SkipExistingCore))
                {
                    // Without an archive, reuse needs an object in buildPath for every core
                    // source, named like wiring.c.o for wiring.c. Assembler, C and C++ sources are
                    // checked in that order, and the first missing object ends the check. Only
                    // when all objects exist are they added to objectFiles.
                    if (this.boardPreferences.@get("build.noarchive") == "true")
                    {
                        // check for existing for .o files, if no core.a then core.a if not needed
                        bool bHasNoChanges = true;
                        List<FileInfo> coreFiles = new List<FileInfo>();
                        FileInfo[] asmSources = findFilesInPath(buildCorePaths, "S", compileCoreRecursively);
                        foreach (FileInfo f in asmSources)
                        {
                            FileInfo currentObject = new FileInfo(buildPath + Path.DirectorySeparatorChar + f.Name + ".o");
                            coreFiles.Add(currentObject);
                            if (!currentObject.Exists)
                            {
                                bHasNoChanges = false;
                                break;
                            }
                        }
                        if (bHasNoChanges)
                        {
                            asmSources = findFilesInPath(buildCorePaths, "c", compileCoreRecursively);
                            foreach (FileInfo f in asmSources)
                            {
                                FileInfo currentObject = new FileInfo(buildPath + Path.DirectorySeparatorChar + f.Name + ".o");
                                coreFiles.Add(currentObject);
                                if (!currentObject.Exists)
                                {
                                    bHasNoChanges = false;
                                    break;
                                }
                            }
                        }
                        if (bHasNoChanges)
                        {
                            asmSources = findFilesInPath(buildCorePaths, "cpp", compileCoreRecursively);
                            foreach (FileInfo f in asmSources)
                            {
                                FileInfo currentObject = new FileInfo(buildPath + Path.DirectorySeparatorChar + f.Name + ".o");
                                coreFiles.Add(currentObject);
                                if (!currentObject.Exists)
                                {
                                    bHasNoChanges = false;
                                    break;
                                }
                            }
                        }
                        if (bHasNoChanges)
                        {
                            objectFiles.AddRange(coreFiles);
                            Exists = true;
                        }
                    }
                    else
                    {
                        // With archiving, an existing core.a is enough. It is not added to
                        // objectFiles; the built-in and default-options link commands add core.a
                        // themselves.
                        if (fileCoreArchive.Exists)
                            Exists = true;
                    }
                }

                if (!Exists)
                {
                    // The core is compiled with only the core and variant folders as include
                    // paths, not the sketch or library folders; the list is not used again
                    // afterwards.
                    includePaths.Clear();
                    includePaths.Add(corePath);

                    if (this.boardPreferences.HasVariant)
                        includePaths.Add(this.boardPreferences.boardVariantFullPath);

                    // Core objects, like sketch objects, are written directly into buildPath.
                    List<FileInfo> coreObjectFiles = compileFiles(avrBasePath, buildPath, includePaths, findFilesInPath(buildCorePaths, "S", compileCoreRecursively), findFilesInPath(buildCorePaths, "c", compileCoreRecursively), findFilesInPath(buildCorePaths, "cpp", compileCoreRecursively), boardPreferences);

                    // Variant sources are searched recursively and compiled with the same core
                    // include list.
                    if ((this.boardPreferences.HasVariant))
                        coreObjectFiles.AddRange(compileFiles(avrBasePath, buildPath, includePaths,
                            findFilesInPath(this.boardPreferences.boardVariantFullPath, "S", true),
                            findFilesInPath(this.boardPreferences.boardVariantFullPath, "c", true),
                            findFilesInPath(this.boardPreferences.boardVariantFullPath, "cpp", true)
                        , boardPreferences));

                    if (hasCompileError)
                    {
                        editor.PostCompilerMessage("Error compiling core");
                        return false;
                    }

                    // With build.noarchive true, core objects are linked one by one instead of
                    // through core.a.
                    if (this.boardPreferences.@get("build.noarchive") == "true")
                    {
                        objectFiles.AddRange(coreObjectFiles);
                    }
                    else
                    {
                        // Without recipe.ar.pattern the fixed prefix is the archiver, rcs and the
                        // quoted archive path. The archiver then runs once per object, e.g. ar rcs
                        // "build\core.a" "build\wiring.c.o", adding each file in turn.
                        List<string> baseCommandAr = new List<string>();
                        if (this.boardPreferences.@get("recipe.ar.pattern") == "")
                        {
                            baseCommandAr.Add(boardPreferences.ar_BuilderLocation);
                            baseCommandAr.Add("rcs");
                            baseCommandAr.Add("\"" + buildPathCoreArchive + "\"");
                        }

                        foreach (FileInfo objectFile in coreObjectFiles)
                        {
                            List<string> commandAr = new List<string>();
                            if (this.boardPreferences.@get("recipe.ar.pattern") != "")
                            {
                                // object_file is updated before formatting, so the pattern sees
                                // the current object.
                                boardPreferences.put("object_file", objectFile.FullName);
                                commandAr.AddRange(CompilerStringReplacer.formatAndSplit(this.boardPreferences.@get("recipe.ar.pattern"), boardPreferences, true));
                            }
                            else
                            {
                                commandAr.AddRange(baseCommandAr);
                                commandAr.Add("\"" + objectFile.FullName + "\"");
                            }

                            if (!string.IsNullOrEmpty(this.boardPreferences.@get("vm.extra_ar_flags")))
                                commandAr.Add(" " + this.boardPreferences.@get("vm.extra_ar_flags"));
                            execAsynchronously(commandAr);
                            // The loop stops at the first failed archive step, and the check after
                            // the block reports it.
                            if (hasCompileError)
                            {
                                break;
                            }
                        }
                    }
                }
                if (hasCompileError)
                {
                    editor.PostCompilerMessage("Error creating archive");
                    return false;
                }
            }

            // Tools started from here inherit buildPath as their working directory, since no
            // WorkingDirectory is set on their start info.
            Directory.SetCurrentDirectory(buildPath);
            Environment.SetEnvironmentVariable("SKETCH", primaryClassName, EnvironmentVariableTarget.Process);
            // Per-file variables left from the last compiled source are cleared, so they cannot
            // leak into link-stage expansions.
            Environment.SetEnvironmentVariable("SOURCE_FILE", null, EnvironmentVariableTarget.Process);
            Environment.SetEnvironmentVariable("SOURCE_FILE_W_EXT", null, EnvironmentVariableTarget.Process);
            Environment.SetEnvironmentVariable("SOURCE_BUILD_PATH", buildPath, EnvironmentVariableTarget.Process);

            //build a source object file list for link
            StringWriter objectFileList = new StringWriter();
            // Each object is quoted and followed by a space, e.g. "C:\b\Blink.cpp.o"
            // "C:\b\Servo\Servo.cpp.o" . The same text goes to SKETCH_OBJECT_FILES and to the
            // object_files key.
            foreach (FileInfo file in objectFiles)
                objectFileList.Write("\"" + file.FullName + "\" ");

            Environment.SetEnvironmentVariable("SKETCH_OBJECT_FILES", objectFileList.ToString(), EnvironmentVariableTarget.Process);
            boardPreferences.put("object_files", objectFileList.ToString());

            // link the source object files to get the output programme elf file
            List<string> baseCommand = new List<string>();
            baseCommand.Add(boardPreferences.link_CompilerLocation);

            // There are three link styles. A non-empty build.default.link.options gives a plain
            // gcc link with those options. Otherwise recipe.c.combine.pattern, if set, supplies
            // the whole command. Otherwise a built-in command with -Os, section garbage collection
            // and the MCU flag writes <project>.elf.
            bool isGCCSourceBuild = false;

            string gccSourceOptions = this.boardPreferences.@get("build.default.link.options");
            if (gccSourceOptions != "") isGCCSourceBuild = true;

            if (isGCCSourceBuild)
            {
                baseCommand.Add(mergeOptionsVars(gccSourceOptions));
                string warningCommandProp;

                // The warning flags come from the board key chosen by verbosity; an empty value
                // adds nothing.
                if ((verbose) || (SketchBase.GlobalProperties.CompilerVerboseWarnings))
                {
                    warningCommandProp = "build.default.build.warnings.on";
                }
                else
                {
                    warningCommandProp = "build.default.build.warnings.off";
                }

                if (this.boardPreferences.@get(warningCommandProp) != "")
                    baseCommand.Add(this.boardPreferences.@get(warningCommandProp));

                foreach (FileInfo file in objectFiles)
                    baseCommand.Add("\"" + file.FullName + "\"");

                // core.a is linked only when it exists as an archive, that is, when neither
                // build.noarchive nor build.nocore is true.
                if ((this.boardPreferences.@get("build.noarchive") != "true") && (this.boardPreferences.@get("build.nocore") != "true"))
                    baseCommand.Add("\"" + buildPathCoreArchive + "\"");

                // -lm is placed after all objects and the archive, since gcc resolves libraries in
                // command-line order.
                baseCommand.Add("-lm");
            }
            else
            {
                // The combine pattern replaces the compiler location added above. It is formatted
                // after object_files has been stored, so it can use the object list.
                if (this.boardPreferences.@get("recipe.c.combine.pattern") != "")
                {
                    baseCommand.Clear();
                    baseCommand.InsertRange(0, CompilerStringReplacer.formatAndSplit(this.boardPreferences.@get("recipe.c.combine.pattern"),
                        this.boardPreferences, true));
                }
                else
                {
                    string linker_Relaxation = "";
                    // --relax is added for atmega2560, or when build.linker_relaxation is true,
                    // unless that key is exactly false. Example: atmega2560 with no setting gives
                    // -Wl,--gc-sections,--relax, while atmega2560 with false gives
                    // -Wl,--gc-sections.
                    if ((boardPreferences.@get("build.mcu") == "atmega2560") || (boardPreferences.@get("build.linker_relaxation") == "true"))
                        if (boardPreferences.@get("build.linker_relaxation") != "false")
                            linker_Relaxation = ",--relax";

                    baseCommand.Add("-Os");
                    baseCommand.Add("-Wl,--gc-sections" + linker_Relaxation);

                    baseCommand.Add(boardPreferences.BuilderMcuString);

                    // The build folder is given as a library search path, and the output is
                    // <buildPath>\<primaryClassName>.elf.
                    baseCommand.Add("-L\"" + buildPath + "\"");
                    baseCommand.Add("-o");
                    baseCommand.Add("\"" + buildPath + "" + Path.DirectorySeparatorChar + "" + primaryClassName + ".elf\"");

                    foreach (FileInfo file in objectFiles)
                        baseCommand.Add("\"" + file.FullName + "\"");

                    if ((this.boardPreferences.@get("build.noarchive") != "true") && (this.boardPreferences.@get("build.nocore") != "true"))
                        baseCommand.Add("\"" + buildPathCoreArchive + "\"");

                    string additionalObjectFiles = boardPreferences.AdditionalBuildLinkerObjectsString;
                    if (!string.IsNullOrEmpty(additionalObjectFiles))
                        baseCommand.Add(additionalObjectFiles);

                    baseCommand.Add("-lm");
                }
            }

            // Additional linker options, the linker script option and extra elf flags are appended
            // in every link style, including the combine pattern; %NAME% variables are expanded in
            // the first two.
            string additionalOptions = boardPreferences.AdditionalBuildLinkerOptionsString;
            if (additionalOptions != "")
                baseCommand.Add(mergeOptionsVars(additionalOptions));

            if (boardPreferences.BuilderLinkerScriptOption != "")
            {
                baseCommand.Add(mergeOptionsVars(boardPreferences.BuilderLinkerScriptOption));
            }


            if (!string.IsNullOrEmpty(this.boardPreferences.@get("vm.extra_c_elf_flags")))
                baseCommand.Add(" " + this.boardPreferences.@get("vm.extra_c_elf_flags"));

            execAsynchronously(baseCommand);
            if (hasCompileError)
            {
                editor.PostCompilerMessage("Error creating .elf");
                return false;
            }

            // When the combine pattern is used and the board has no eep pattern, an empty eep
            // pattern is stored. The .eep step then finds the key, leaves its command list empty
            // and runs nothing.
            if (this.boardPreferences.@get("recipe.c.combine.pattern") != "")
                if (!boardPreferences.ContainsKey("recipe.objcopy.eep.pattern"))
                    boardPreferences.put("recipe.objcopy.eep.pattern", "", true);

            // Create eeprom seperate image
            List<String> baseCommandObjcopy = new List<string>();
            // Shared objcopy prefix of tool, -O and -R. The default .eep and .hex commands both
            // start from it and insert ihex at index 2.
            baseCommandObjcopy.Add(this.boardPreferences.objcopy_BuilderLocation);
            baseCommandObjcopy.Add("-O");
            baseCommandObjcopy.Add("-R");
            if (this.boardPreferences.@get("build.noeep") != "true")
            {
                {
                    List<string> local = new List<string>(baseCommandObjcopy);
                    if (this.boardPreferences.ContainsKey("recipe.objcopy.eep.pattern"))
                    {
                        local.Clear();
                        if (this.boardPreferences.@get("recipe.objcopy.eep.pattern") != "")
                            local.AddRange(CompilerStringReplacer.formatAndSplit(
                                this.boardPreferences.@get("recipe.objcopy.eep.pattern"), this.boardPreferences, true));
                    }
                    else
                    {
                        // Trace: [objcopy, -O, -R] becomes [objcopy, -O, ihex, -R], and -R at
                        // index 3 is then replaced by -j. The result is objcopy -O ihex -j .eeprom
                        // ..., so only the .eeprom section, relocated to address 0, is written to
                        // <project>.eep.
                        local.Insert(2, "ihex");
                        local[3] = "-j";
                        local.Add(".eeprom");
                        local.Add("--set-section-flags=.eeprom=alloc,load");
                        local.Add("--no-change-warnings");
                        local.Add("--change-section-lma");
                        local.Add(".eeprom=0");
                        local.Add("\"" + buildPath + "" + Path.DirectorySeparatorChar + "" + primaryClassName + ".elf\"");
                        local.Add("\"" + buildPath + "" + Path.DirectorySeparatorChar + "" + primaryClassName + ".eep\"");
                    }

                    // An empty list means the pattern key exists with an empty value, and nothing
                    // is run; execAsynchronously needs at least the tool name.
                    if (local.Count > 0)
                    {
                        if (!string.IsNullOrEmpty(this.boardPreferences.@get("vm.extra_eep_flags")))
                            local.Add(" " + this.boardPreferences.@get("vm.extra_eep_flags"));
                        execAsynchronously(local);
                    }
                }

                if (hasCompileError)
                {
                    editor.PostCompilerMessage("Error creating .eep");
                    return false;
                }
            }

            // The hex pattern is preferred, and the bin pattern is used only if the hex pattern is
            // empty. If either key exists but both are empty, no command runs.
            if (this.boardPreferences.@get("build.nohex") != "true")
            {
                List<String> commandObjcopy = new List<string>(baseCommandObjcopy);
                if ((this.boardPreferences.ContainsKey("recipe.objcopy.hex.pattern")) || (this.boardPreferences.ContainsKey("recipe.objcopy.bin.pattern")))
                {
                    string pattern_suffix = this.boardPreferences.@get("recipe.objcopy.hex.pattern");
                    if (pattern_suffix == "") pattern_suffix = this.boardPreferences.@get("recipe.objcopy.bin.pattern");
                    commandObjcopy.Clear();
                    if (pattern_suffix != "") commandObjcopy.AddRange(CompilerStringReplacer.formatAndSplit(pattern_suffix,
                        this.boardPreferences, true));
                }
                else
                {
                    // Trace: [objcopy, -O, -R] becomes objcopy -O ihex -R .eeprom <elf> <hex>, so
                    // the .eeprom section is left out of the .hex image.
                    commandObjcopy.Insert(2, "ihex");
                    commandObjcopy.Add(".eeprom");
                    commandObjcopy.Add("\"" + buildPath + "" + Path.DirectorySeparatorChar + "" + primaryClassName + ".elf\"");
                    commandObjcopy.Add("\"" + buildPath + "" + Path.DirectorySeparatorChar + "" + primaryClassName + ".hex\"");
                }

                if (commandObjcopy.Count > 0)
                {
                    if (!string.IsNullOrEmpty(this.boardPreferences.@get("vm.extra_elf2hex_flags")))
                        commandObjcopy.Add(" " + this.boardPreferences.@get("vm.extra_elf2hex_flags"));
                    execAsynchronously(commandObjcopy);
                }

                if (hasCompileError)
                {
                    editor.PostCompilerMessage("Error creating .hex");
                    return false;
                }
            }

            // An optional post-compile program receives the board name, tools path, build path and
            // project name as its arguments.
            string postScriptExe = boardPreferences.BuilderPostCompilScriptEXE;
            if (postScriptExe != "")
            {
                List<string> baseCommandPostSKBin = new List<string>();
                baseCommandPostSKBin.Add(postScriptExe);
                baseCommandPostSKBin.Add("-board=" + boardPreferences.BoardName);
                baseCommandPostSKBin.Add("-tools=\"" + boardPreferences.ToolsBasePath + "\"");
                baseCommandPostSKBin.Add("-path=\"" + buildPath + "\"");
                baseCommandPostSKBin.Add("-file=" + primaryClassName);

                execAsynchronously(baseCommandPostSKBin);
            }

            // The elapsed time is shown with two decimals, e.g. 3.456 seconds as 3.46.
            TimeSpan TimeTook = (System.DateTime.Now - TimeStart);
            // With build.nosize true only the time is reported. Otherwise the size output is
            // posted, followed by the optional memory and disassembly reports.
            if (this.boardPreferences.@get("build.nosize") == "true")
            {
                string strOut = "Build complete (" + string.Format("{0:0.00}", TimeTook.TotalSeconds) + " secs)";
                editor.PostStatusNotificationMessage(strOut);
            }
            else
            {
                try
                {
                    ProgramSizeInfo = sketch.size(buildPath, primaryClassName);
                    string strOut = " (" + string.Format("{0:0.00}", TimeTook.TotalSeconds) + " secs)";
                    editor.PostStatusNotificationMessage(ProgramSizeInfo + strOut);
                    if (sketch.dataSizeInfo != "")
                        editor.PostStatusNotificationMessage(sketch.dataSizeInfo);
                    editor.PostStatusNotificationMessage(" ");
                    // The detailed memory report needs ProgramSettings with
                    // ReportDetailedMemoryUsage set to 1. It runs size on the ELF with the board
                    // MCU, then on the HEX.
                    if (_sketch.ProgramSettings != null)
                        if (_sketch.ProgramSettings.GetCompileProperty("ReportDetailedMemoryUsage") == "1")
                        {
                            ProgramSizeInfo = sketch.sizeELF(buildPath, primaryClassName, "-C --mcu=" + this.boardPreferences.@get("build.mcu"));
                            editor.PostStatusNotificationMessage(Environment.NewLine + ProgramSizeInfo.Trim());
                            ProgramSizeInfo = sketch.sizeHEX(buildPath, primaryClassName);
                            editor.PostStatusNotificationMessage(Environment.NewLine + ProgramSizeInfo.Trim() + Environment.NewLine);
                        }

                    if (_sketch.ProgramSettings != null)
                        if (_sketch.ProgramSettings.GetCompileProperty("ReportDisassembledView") == "1")
                        {
                            string pd = _sketch.ProgramSettings.GetCompileProperty("ReportDisassemblySwitches");
                            // The switches default to -h -S -l when the project leaves them empty.
                            // Disassembly errors are reported without failing the build.
                            if (pd == "")
                                pd = " -h -S -l";
                            try
                            {
                                DisassemblyView dv = new DisassemblyView(this.buildPath, primaryClassName, pd, this.boardPreferences);
                                string dvc = dv.getView();
                                convertPathsToSketchPaths(dvc);
                            }
                            catch (Exception e)
                            {
                                editor.PostStatusNotificationMessage("Disassembly Error:" + e.ToString());
                            }

                        }
                }
                catch (Exception e)
                {
                    // Any other failure in the size step runs the errorbuild hooks and fails the
                    // build; this is the only path in compile that runs them.
                    runActions("hooks.errorbuild");
                    editor.PostStatusNotificationMessage(e.Message);
                    return false;
                }
            }


            // Postbuild hooks run only when compile has not returned early on a failure.
            runActions("hooks.postbuild");

            return true;
        }


        private void convertPathsToSketchPaths(string s)
        {
            string areExpr = @"^([^ ]+):([0-9]+)\r$";
            for (Match matcher = Regex.Match(s, areExpr, RegexOptions.Multiline); matcher.Success; matcher = matcher.NextMatch())
            {
                string path = matcher.Groups[1].Value;
                string line = matcher.Groups[2].Value;
                int l = 0;
                int.TryParse(line, out l);

                RunnerException err = _sketch.placeException("", path, l);
                if (err.codeIndex != -1)
                {
                    SketchCode code = sketch.getCode(err.CodeIndex);
                    path = code.getFile().FullName;
                    if ((err.originalLineIndex != err.CodeLine) && (err.CodeLine != -1))
                    {
                        line = "" + err.CodeLine;
                    }
                }

                // Matches come from the original text, so edits to s do not disturb the iteration.
                // Replace changes every copy of the matched text, so a repeated reference is
                // rewritten at its first match, and later identical matches find nothing left to
                // change.
                s = s.Replace(matcher.Value, path + "(" + line + ")");
            }
            editor.PostDisassemblyNotificationMessage(s);
        }

        private List<FileInfo> compileFiles(string avrBasePath, string buildPath, List<string> includePaths, FileInfo[] sSources, FileInfo[] cSources, FileInfo[] cppSources, Board boardPreferences)
        {
            // Delegates with NoExec false, so every command is actually run.
            return compileFiles(avrBasePath, buildPath, includePaths, sSources, cSources, cppSources, boardPreferences, false);
        }

        /// <summary>
        /// Compiles assembler, C and C++ sources, in that order, into buildPath and returns their
        /// object files. Object names keep the source extension, e.g. wiring.c becomes wiring.c.o,
        /// so a.c and a.cpp do not collide. Names starting with a dot are skipped. With NoExec only
        /// the paths are returned. The first failure returns the objects listed so far, including
        /// the failed one.
        /// </summary>
        private List<FileInfo> compileFiles(string avrBasePath, string buildPath, List<string> includePaths, FileInfo[] sSources, FileInfo[] cSources, FileInfo[] cppSources, Board boardPreferences, bool NoExec)
        {
            bool WrapsSourcels = false;
            List<FileInfo> objectPaths = new List<FileInfo>();
            // Assembler files are skipped when the board defines recipe.s.o.pattern with an empty
            // value.
            if (!(boardPreferences.ContainsKey("recipe.s.o.pattern") && string.IsNullOrEmpty(boardPreferences.@get("recipe.s.o.pattern"))))
            {
                foreach (FileInfo file in sSources)
                {
                    if (!file.Name.StartsWith("."))
                    {
                        // SOURCE_FILE, SOURCE_FILE_W_EXT and SOURCE_BUILD_PATH are set per file,
                        // so %NAME% references in options expand to the current source, e.g.
                        // SOURCE_FILE=wiring for wiring.c.
                        Environment.SetEnvironmentVariable("SOURCE_FILE", Path.GetFileNameWithoutExtension(file.Name), EnvironmentVariableTarget.Process);
                        Environment.SetEnvironmentVariable("SOURCE_FILE_W_EXT", file.Name, EnvironmentVariableTarget.Process);
                        Environment.SetEnvironmentVariable("SOURCE_BUILD_PATH", buildPath, EnvironmentVariableTarget.Process);

                        string filePath;
                        if (WrapsSourcels)
                            filePath = buildPath + Path.DirectorySeparatorChar + Path.GetFileNameWithoutExtension(file.Name) + ".o";
                        else
                            filePath = buildPath + Path.DirectorySeparatorChar + file.Name + ".o";
                        boardPreferences.put("object_file", filePath);
                        boardPreferences.put("source_file", file.FullName);

                        objectPaths.Add(new FileInfo(filePath));
                        if (!NoExec)
                            execAsynchronously(getCommandCompilerS(avrBasePath, includePaths, file.FullName, filePath, boardPreferences));

                        if (hasCompileError)
                        {
                            return objectPaths;
                        }
                    }
                }
            }

            foreach (FileInfo file in cSources)
            {
                if (!file.Name.StartsWith("."))
                {
                    Environment.SetEnvironmentVariable("SOURCE_FILE", Path.GetFileNameWithoutExtension(file.Name), EnvironmentVariableTarget.Process);
                    Environment.SetEnvironmentVariable("SOURCE_FILE_W_EXT", file.Name, EnvironmentVariableTarget.Process);
                    Environment.SetEnvironmentVariable("SOURCE_BUILD_PATH", buildPath, EnvironmentVariableTarget.Process);

                    string filePath;
                    if (WrapsSourcels)
                        filePath = buildPath + Path.DirectorySeparatorChar + Path.GetFileNameWithoutExtension(file.Name) + ".o";
                    else
                        filePath = buildPath + Path.DirectorySeparatorChar + file.Name + ".o";

                    objectPaths.Add(new FileInfo(filePath));
                    boardPreferences.put("object_file", filePath);
                    boardPreferences.put("source_file", file.FullName);

                    if (!NoExec)
                        execAsynchronously(getCommandCompilerC(avrBasePath, includePaths, file.FullName, filePath, boardPreferences));

                    if (hasCompileError)
                    {
                        return objectPaths;
                    }
                }
            }

            foreach (FileInfo file in cppSources)
            {
                if (!file.Name.StartsWith("."))
                {
                    Environment.SetEnvironmentVariable("SOURCE_FILE", Path.GetFileNameWithoutExtension(file.Name), EnvironmentVariableTarget.Process);
                    Environment.SetEnvironmentVariable("SOURCE_FILE_W_EXT", file.Name, EnvironmentVariableTarget.Process);
                    Environment.SetEnvironmentVariable("SOURCE_BUILD_PATH", buildPath, EnvironmentVariableTarget.Process);

                    string filePath;
                    if (WrapsSourcels)
                        filePath = buildPath + Path.DirectorySeparatorChar + Path.GetFileNameWithoutExtension(file.Name) + ".o";
                    else
                        filePath = buildPath + Path.DirectorySeparatorChar + file.Name + ".o";

                    objectPaths.Add(new FileInfo(filePath));
                    boardPreferences.put("object_file", filePath);
                    boardPreferences.put("source_file", file.FullName);
                    if (!NoExec)
                        execAsynchronously(getCommandCompilerCPP(avrBasePath, includePaths, file.FullName, filePath, boardPreferences));

                    if (hasCompileError)
                    {
                        return objectPaths;
                    }
                }
            }
            return objectPaths;
        }

        /// <summary>
        /// Runs one command and blocks until it exits. The first element is the executable, and the
        /// rest are joined with spaces into the argument string, so one element may hold several
        /// tokens such as -o "x.o". Standard error is read to the end and handed to message for
        /// parsing. A non-zero exit code sets the compile error flag unless message threw; a start
        /// failure also sets it.
        /// </summary>
        void execAsynchronously(List<string> commandList)
        {
            int result = 0;

            String commandLineString = String.Join(" ", commandList.ToArray());
            // OutputTrace keeps every command line run during the build.
            OutputTrace.WriteLine(commandLineString);

            if (verbose)
            {
                editor.PostStatusNotificationMessage(commandLineString);
            }
            editor.RefreshDisplay();
            Process process = new Process();
            var psi = process.StartInfo;
            psi.CreateNoWindow = true;
            psi.ErrorDialog = false;
            // Forward slashes in the tool path become backslashes, e.g. C:/tools/bin/avr-gcc
            // becomes C:\tools\bin\avr-gcc.
            psi.FileName = commandList[0].Replace("/", "\\");
            psi.UseShellExecute = false;
            IOProcessUtils.SetOpSysPrefs(process, sketch.boardPreferences);
            psi.Arguments = String.Join(" ", commandList.GetRange(1, commandList.Count - 1).ToArray());
            if (this.MustSetWinPathForCommand)
            {
                // A failed path adjustment is only reported; the command still runs.
                if (!LibShared.AdjustProcessForArduino(editor.getBoardPreferences(), process))
                    editor.PostStatusNotificationMessage("Unable to set win path for compiler: " + process.StartInfo.FileName);
            }

            psi.RedirectStandardOutput = true;
            psi.RedirectStandardError = true;

            try
            {
                process = Process.Start(psi);
                // Standard output is drained in the background so the child can't block on a
                // full pipe.
                process.BeginOutputReadLine();

                bool isException = false;
                // Standard error is read to the end before waiting for exit, so a child that
                // writes much error text is not stalled on a full pipe.
                string msgs = process.StandardError.ReadToEnd();
                if (msgs != "")
                {
                    // Cygwin warnings are posted only in verbose mode, but they still go to
                    // message like any other output.
                    if (msgs.IndexOf("cygwin warning:") != -1)
                    {
                        if (verbose) editor.PostStatusNotificationMessage(msgs);
                    }

                    try
                    {
                        // Paths in the error text are turned into backslash form before message
                        // parses them.
                        msgs = msgs.Replace("/", "\\");
                        this.message(msgs);
                    }
                    catch (Exception e)
                    {
                        editor.PostStatusNotificationMessage("Compiler results format exception:" + e.Message);
                        isException = true;
                    }
                }
                process.WaitForExit();

                result = process.ExitCode;
                process.Close();
                // Output on standard error with exit code 0, such as warnings, does not fail the
                // build.
                if ((result != 0) && (!isException))
                    SetHasCompileError();
            }
            catch (Exception e)
            {
                if (verbose) editor.PostStatusNotificationMessage(e.Message.ToString());
                editor.PostStatusNotificationMessage("\tProcess: " + psi.FileName + " " + psi.Arguments);
                SetHasCompileError();
                if (process != null)
                    process.Close();
            }
        }
        /// <summary>
        /// Builds the assembler command for one file. A non-empty build.default.s.options selects a
        /// plain gcc command with those options. Otherwise recipe.S.o.pattern, then
        /// recipe.s.o.pattern, supplies the whole command. With neither, a built-in gcc -c -g -x
        /// assembler-with-cpp command is used. Extra S options, the project defines (unless
        /// build.s.exclude_vm_defines is true) and extra flags are appended in every case.
        /// </summary>
        private List<string> getCommandCompilerS(string avrBasePath, List<string> includePaths, string sourceName, string objectName, Board boardPreferences)
        {
            // object_file and source_file are stored before any pattern is formatted, so the
            // formatted pattern sees the current file's values.
            boardPreferences.put("object_file", objectName);
            boardPreferences.put("source_file", sourceName);

            List<string> baseCommandCompiler = new List<string>();
            baseCommandCompiler.Add(boardPreferences.gcc_CompilerLocation);
            bool isGCCSourceBuild = false;

            string gccSourceOptions = boardPreferences.@get("build.default.s.options");
            if (gccSourceOptions != "") isGCCSourceBuild = true;

            if (isGCCSourceBuild)
            {
                baseCommandCompiler.Add(mergeOptionsVars(gccSourceOptions));
                
                string warningCommandProp;
                if ((verbose) || (SketchBase.GlobalProperties.CompilerVerboseWarnings))
                    warningCommandProp = "build.default.build.warnings.on";
                else
                    warningCommandProp = "build.default.build.warnings.off";
                if (boardPreferences.@get(warningCommandProp) != "")
                    baseCommandCompiler.Add(boardPreferences.@get(warningCommandProp));

                baseCommandCompiler.Add("-DARDUINO=" + boardPreferences.@get("runtime.ide.version"));

                for (int i = 0; i < includePaths.Count; i++)
                {
                    baseCommandCompiler.Add("-I\"" + includePaths[i] + "\" ");
                }


                baseCommandCompiler.Add("\"" + sourceName + "\"");
                baseCommandCompiler.Add("-o \"" + objectName + "\"");
            }
            else
            {
                if (boardPreferences.@get("recipe.S.o.pattern") != "")
                {
                    baseCommandCompiler.Clear();
                    baseCommandCompiler.InsertRange(0, CompilerStringReplacer.formatAndSplit(boardPreferences.@get("recipe.S.o.pattern"),
                        boardPreferences, true));
                }
                else if (boardPreferences.@get("recipe.s.o.pattern") != "")
                {
                    baseCommandCompiler.Clear();
                    baseCommandCompiler.InsertRange(0, CompilerStringReplacer.formatAndSplit(boardPreferences.@get("recipe.s.o.pattern"),
                        boardPreferences, true));
                }
                else
                {
                    // -g : These flags tell GCC to add symbolic debugging information to the object files
                    baseCommandCompiler.Add("-c");
                    baseCommandCompiler.Add("-g");
                    baseCommandCompiler.Add("-x assembler-with-cpp");
                    baseCommandCompiler.Add(boardPreferences.BuilderMcuString);

                    if (boardPreferences.@get("build.f_cpu") != "")
                        baseCommandCompiler.Add("-DF_CPU=" + boardPreferences.@get("build.f_cpu"));

                    // The USB VID and PID defines are added unless build.-DUSB is exactly false.
                    if (boardPreferences.@get("build.-DUSB") != "false")
                    {
                        baseCommandCompiler.Add("-DUSB_VID=" + boardPreferences.compiler_VID);
                        baseCommandCompiler.Add("-DUSB_PID=" + boardPreferences.compiler_PID);
                    }

                    baseCommandCompiler.Add("-DARDUINO=" + boardPreferences.@get("runtime.ide.version"));

                    for (int i = 0; i < includePaths.Count; i++)
                    {
                        baseCommandCompiler.Add("-I\"" + includePaths[i] + "\"");
                    }

                    baseCommandCompiler.Add("\"" + sourceName + "\"");
                    baseCommandCompiler.Add("-o \"" + objectName + "\"");
                }
            }

            if (boardPreferences.AdditionalSCompilerOptionsString != "")
                baseCommandCompiler.Add(mergeOptionsVars(boardPreferences.AdditionalSCompilerOptionsString));

            if (boardPreferences.@get("build.s.exclude_vm_defines") != "true")
                baseCompilerAddAdditionalPreProcs(baseCommandCompiler);

            if (!string.IsNullOrEmpty(boardPreferences.@get("vm.extra_s_flags")))
                baseCommandCompiler.Add(" " + boardPreferences.@get("vm.extra_s_flags"));
            if (!string.IsNullOrEmpty(boardPreferences.@get("vm.extra_flags")))
                baseCommandCompiler.Add(" " + boardPreferences.@get("vm.extra_flags"));

            return baseCommandCompiler;
        }

        /// <summary>
        /// Turns additionalPreproc into -D flags. Parts are split on semicolons and trimmed, empty
        /// parts are skipped, %NAME% is expanded, and every space becomes =. Example: DEBUG;LEVEL
        /// 2; gives -DDEBUG and -DLEVEL=2, and a part A B C would give -DA=B=C.
        /// </summary>
        private void baseCompilerAddAdditionalPreProcs(List<string> baseCommandCompiler)
        {
            if (additionalPreproc != "")
            {
                String[] defs = additionalPreproc.Split(new char[] { ';' });
                foreach (string def in defs)
                    if (def.Trim() != "") baseCommandCompiler.Add("-D" + mergeOptionsVars(def.Trim()).Replace(" ", "="));
            }
        }

        /// <summary>
        /// -Wall in verbose or verbose-warnings mode, otherwise -w; used only by the built-in C and
        /// C++ commands.
        /// </summary>
        private string compilerAttributeWarnings
        {
            get
            {
            if ((verbose) || (SketchBase.GlobalProperties.CompilerVerboseWarnings))
            {
                return "-Wall";
            }
            else
                return "-w"; // suppress all warnings
            }
        }

        /// <summary>
        /// Builds the C command for one file. It chooses as the assembler builder does:
        /// build.default.c.options, then recipe.c.o.pattern, then a built-in gcc command.
        /// Additional C options and extra flags are appended, and the project defines always come
        /// last.
        /// </summary>
        private List<string> getCommandCompilerC(string avrBasePath, List<string> includePaths, string sourceName, string objectName, Board boardPreferences)
        {
            boardPreferences.put("object_file", objectName);
            boardPreferences.put("source_file", sourceName);

            List<string> baseCommandCompiler = new List<string>();
            baseCommandCompiler.Add(boardPreferences.gcc_CompilerLocation);
            bool isGCCSourceBuild = false;

            string gccSourceOptions = boardPreferences.@get("build.default.c.options");
            if (gccSourceOptions != "") isGCCSourceBuild = true;

            if (isGCCSourceBuild)
            {
                baseCommandCompiler.Add(mergeOptionsVars(gccSourceOptions));

                string warningCommandProp;
                if ((verbose) || (SketchBase.GlobalProperties.CompilerVerboseWarnings))
                    warningCommandProp = "build.default.build.warnings.on";
                else
                    warningCommandProp = "build.default.build.warnings.off";
                if (boardPreferences.@get(warningCommandProp) != "")
                    baseCommandCompiler.Add(boardPreferences.@get(warningCommandProp));

                baseCommandCompiler.Add("-DARDUINO=" + boardPreferences.@get("runtime.ide.version"));

                for (int i = 0; i < includePaths.Count; i++)
                {
                    baseCommandCompiler.Add("-I\"" + includePaths[i] + "\"");
                }

                baseCommandCompiler.Add("\"" + sourceName + "\"");
                baseCommandCompiler.Add("-o \"" + objectName + "\"");
            }
            else
            {
                string pattern = boardPreferences.@get("recipe.c.o.pattern");
                if (pattern != "")
                {
                    // With vm.runtime.compiler.showwarnings true, -w in the raw pattern becomes
                    // -Wall before formatting. Only a -w with a space on each side is replaced.
                    if (boardPreferences.@get("vm.runtime.compiler.showwarnings") == "true")
                    {
                        pattern = pattern.Replace(" -w ", " -Wall ");
                    }

                    baseCommandCompiler.Clear();
                    baseCommandCompiler.InsertRange(0, CompilerStringReplacer.formatAndSplit( pattern, 
                        boardPreferences, true));
                }
                else
                {
                    //-c flag says, to the compiler, to take the source files and run the compilation step. Each of those source files is turned to its corresponding binary object file.
                    //-g : These flags tell GCC to add symbolic debugging information to the object files
                    baseCommandCompiler.Add("-c");
                    baseCommandCompiler.Add("-g");
                    baseCommandCompiler.Add("-Os");
                    baseCommandCompiler.Add(compilerAttributeWarnings);
                    baseCommandCompiler.Add("-ffunction-sections");  // place each function in its own section, so they can be garbage collected by linker
                    baseCommandCompiler.Add("-fdata-sections");
                    baseCommandCompiler.Add(boardPreferences.BuilderMcuString);

                    if (boardPreferences.@get("build.f_cpu") != "")
                        baseCommandCompiler.Add("-DF_CPU=" + boardPreferences.@get("build.f_cpu"));

                    // -MMD is added unless build.-MMD is exactly false.
                    if (boardPreferences.@get("build.-MMD") != "false")
                        baseCommandCompiler.Add("-MMD");


                    if (boardPreferences.@get("build.-DUSB") != "false")
                    {
                        baseCommandCompiler.Add("-DUSB_VID=" + boardPreferences.compiler_VID);
                        baseCommandCompiler.Add("-DUSB_PID=" + boardPreferences.compiler_PID);
                    }

                    baseCommandCompiler.Add("-DARDUINO=" + boardPreferences.@get("runtime.ide.version"));

                    for (int i = 0; i < includePaths.Count; i++)
                    {
                        baseCommandCompiler.Add("-I\"" + includePaths[i] + "\"");
                    }

                    baseCommandCompiler.Add("\"" + sourceName + "\"");
                    baseCommandCompiler.Add("-o \"" + objectName + "\"");
                }
            }

            if (boardPreferences.AdditionalCCompilerOptionsString.Trim() != "")
                baseCommandCompiler.Add(mergeOptionsVars(boardPreferences.AdditionalCCompilerOptionsString));

            if (!string.IsNullOrEmpty(boardPreferences.@get("vm.extra_c_flags")))
                baseCommandCompiler.Add(" " + boardPreferences.@get("vm.extra_c_flags"));
            if (!string.IsNullOrEmpty(boardPreferences.@get("vm.extra_flags")))
                baseCommandCompiler.Add(" " + boardPreferences.@get("vm.extra_flags"));

            baseCompilerAddAdditionalPreProcs(baseCommandCompiler);

            return baseCommandCompiler;
        }

        /// <summary>
        /// Expands %NAME% references from the process environment, e.g. -DNAME=%SKETCH% with
        /// SKETCH=Blink gives -DNAME=Blink. Names that are not set are left as written.
        /// </summary>
        private static String mergeOptionsVars(string s)
        {
            return Environment.ExpandEnvironmentVariables(s);
        }

        /// <summary>
        /// Builds the C++ command for one file. It chooses between build.default.cpp.options,
        /// recipe.cpp.o.pattern and a built-in g++ command. Unlike the C builder, it places the
        /// project defines before the additional C++ options and the extra flags.
        /// </summary>
        private List<string> getCommandCompilerCPP(string avrBasePath, List<string> includePaths, string sourceName, string objectName, Board boardPreferences)
        {
            boardPreferences.put("object_file", objectName);
            boardPreferences.put("source_file", sourceName);

            List<string> baseCommandCompiler = new List<string>();
            baseCommandCompiler.Add(boardPreferences.gPlusPlus_CompilerLocation);
            bool isGCCSourceBuild = false;

            string gccSourceOptions = boardPreferences.@get("build.default.cpp.options");
            if (gccSourceOptions != "") isGCCSourceBuild = true;

            if (isGCCSourceBuild)
            {
                baseCommandCompiler.Add(mergeOptionsVars(gccSourceOptions));

                string warningCommandProp;
                if ((verbose) || (SketchBase.GlobalProperties.CompilerVerboseWarnings))
                    warningCommandProp = "build.default.build.warnings.on";
                else
                    warningCommandProp = "build.default.build.warnings.off";
                if (boardPreferences.@get(warningCommandProp) != "")
                    baseCommandCompiler.Add(boardPreferences.@get(warningCommandProp));

                baseCommandCompiler.Add("-DARDUINO=" + boardPreferences.@get("runtime.ide.version"));
                // -felide-constructors and -std=gnu++0x are added only when their board keys are
                // exactly true.
                if (boardPreferences.@get("build.elide_constructors") == "true")
                    baseCommandCompiler.Add("-felide-constructors");
                if (boardPreferences.@get("build.gnu0x") == "true")
                    baseCommandCompiler.Add("-std=gnu++0x");

                for (int i = 0; i < includePaths.Count; i++)
                {
                    baseCommandCompiler.Add("-I\"" + includePaths[i] + "\"");
                }

                baseCommandCompiler.Add("-o \"" + objectName + "\"");
                baseCommandCompiler.Add(" \"" + sourceName + "\" ");
            }
            else
            {
                string compilerCommand = boardPreferences.@get("recipe.cpp.o.pattern");
                if (compilerCommand != "")
                {
                    baseCommandCompiler.Clear();
                    baseCommandCompiler.InsertRange(0, CompilerStringReplacer.formatAndSplit(compilerCommand,
                        boardPreferences, true));
                    // After formatting, an argument that is exactly -w becomes -Wall when
                    // showwarnings is true; only the first such argument is changed.
                    if (boardPreferences.@get("vm.runtime.compiler.showwarnings") == "true")
                    {
                        int i = baseCommandCompiler.IndexOf("-w");
                        if (i != -1)
                            baseCommandCompiler[i] = "-Wall";
                    }
                }
                else
                {
                    //-c flag says, to the compiler, to take the source files and run the compilation step. Each of those source files is turned to its corresponding binary object file.
                    //-g : These flags tell GCC to add symbolic debugging information to the object files
                    baseCommandCompiler.Add("-c");
                    baseCommandCompiler.Add("-g");
                    baseCommandCompiler.Add("-Os");
                    baseCommandCompiler.Add("-fno-exceptions");
                    baseCommandCompiler.Add("-ffunction-sections");
                    baseCommandCompiler.Add("-fdata-sections");
                    baseCommandCompiler.Add(compilerAttributeWarnings);

                    // Here the MCU flag is added only when non-empty, unlike in the C and
                    // assembler builders.
                    if (boardPreferences.BuilderMcuString != "")
                        baseCommandCompiler.Add(boardPreferences.BuilderMcuString);

                    if (boardPreferences.@get("build.f_cpu") != "")
                        baseCommandCompiler.Add("-DF_CPU=" + boardPreferences.@get("build.f_cpu"));

                    if (boardPreferences.@get("build.-MMD") != "false")
                        baseCommandCompiler.Add("-MMD");

                    if (boardPreferences.@get("build.-DUSB") != "false")
                    {
                        baseCommandCompiler.Add("-DUSB_VID=" + boardPreferences.compiler_VID);
                        baseCommandCompiler.Add("-DUSB_PID=" + boardPreferences.compiler_PID);
                    }

                    baseCommandCompiler.Add("-DARDUINO=" + boardPreferences.@get("runtime.ide.version"));
                    if (boardPreferences.@get("build.elide_constructors") == "true")
                        baseCommandCompiler.Add("-felide-constructors");
                    if (boardPreferences.@get("build.gnu0x") == "true")
                        baseCommandCompiler.Add("-std=gnu++0x");

                    for (int i = 0; i < includePaths.Count; i++)
                    {
                        baseCommandCompiler.Add("-I\"" + includePaths[i] + "\"");
                    }

                    baseCommandCompiler.Add("-o \"" + objectName + "\"");
                    baseCommandCompiler.Add(" \"" + sourceName + "\" ");
                }
            }

            baseCompilerAddAdditionalPreProcs(baseCommandCompiler);

            if (boardPreferences.AdditionalCppCompilerOptionsString.Trim() != "")
                baseCommandCompiler.Add(mergeOptionsVars(boardPreferences.AdditionalCppCompilerOptionsString));

            if (!string.IsNullOrEmpty(boardPreferences.@get("vm.extra_cpp_flags")))
                baseCommandCompiler.Add(" " + boardPreferences.@get("vm.extra_cpp_flags"));
            if (!string.IsNullOrEmpty(boardPreferences.@get("vm.extra_flags")))
                baseCommandCompiler.Add(" " + boardPreferences.@get("vm.extra_flags"));

            return baseCommandCompiler;
        }

        private static void createFolder(DirectoryInfo folder)
        {
            if (!folder.Exists)
                folder.Create();
        }


        /// <summary>
        /// Compiles every source folder of each imported library and appends the objects to
        /// objectFiles. Folders of libraries for which isPre15Lib is true go through
        /// compileLibrary; all others are compiled recursively under build.path. For the latter,
        /// running the compiler is skipped, while paths are still collected, when
        /// SkipExistingLibraries is set and CreateFileTimeListXml returns false. Folders whose name
        /// contains VM_DBG are always compiled.
        /// </summary>
        private void compileLibraries(List<string> includePaths)
        {
            DirectoryInfo outputPathRoot = new DirectoryInfo(this.sketch.boardPreferences.@get("build.path"));
            SketchLibraryList libraryFolders = sketch.getImportedLibraries();
            foreach (KeyValuePair<String, SketchLibrary> libraryEntry in libraryFolders)
            {
                SketchLibrary libraryFolder = libraryEntry.Value;
                foreach (DirectoryInfo srcFolder in libraryFolder.getSrcFolders(sketch.boardPreferences.TargetPlatform.getName()))
                {
                    if (libraryFolder.isPre15Lib())
                    {
                        compileLibrary(outputPathRoot, srcFolder, includePaths);
                    }
                    else
                    {
                        bool NoExec = false;
                        if (srcFolder.Name.IndexOf("VM_DBG") == -1)
                        {
                            bool NoOutput = false;
                            // The file list is written under the build folder in a subfolder named
                            // after the source folder's parent, e.g. build\Servo for Servo\src.
                            if (!CreateFileTimeListXml(  "Lib", srcFolder, outputPathRoot.FullName + "\\" + srcFolder.Parent.Name))
                                if (SkipExistingLibraries)
                                    NoExec = true;
                        }
                        recursiveCompileLibrary(outputPathRoot, srcFolder, includePaths, NoExec, true);
                    }
                }
            }
        }

        private void recursiveCompileLibrary(DirectoryInfo outputPath, DirectoryInfo libraryFolder, List<string> includePaths, bool NoExec)
        {
            recursiveCompileLibrary(outputPath, libraryFolder, includePaths, NoExec, false);
        }

        private void recursiveCompileLibrary(DirectoryInfo outputPath, DirectoryInfo libraryFolder, List<string> includePaths, bool NoExec, bool isRoot)
        {
            DirectoryInfo libOut = compileFilesInFolder(outputPath, libraryFolder, includePaths, NoExec, isRoot);
            foreach (DirectoryInfo folder in libraryFolder.GetDirectories())
            {
                recursiveCompileLibrary(libOut, folder, includePaths, NoExec);
            }
        }


        private DirectoryInfo compileFilesInFolder(DirectoryInfo outputPath, DirectoryInfo libraryFolder, List<string> includePaths, bool NoExec)
        {
            return compileFilesInFolder(outputPath, libraryFolder, includePaths, NoExec, false);
        }

        /// <summary>
        /// Output goes to outputPath\&lt;folder name&gt;. A library root named src, in any letter
        /// case, uses the library folder's name instead, so Servo\src compiles into build\Servo.
        /// Files are compiled without recursion, which is left to recursiveCompileLibrary.
        /// </summary>
        private DirectoryInfo compileFilesInFolder(DirectoryInfo outputPath, DirectoryInfo libraryFolder, List<string> includePaths, bool NoExec, bool isLibRoot)
        {
            DirectoryInfo newOutdir = new DirectoryInfo(outputPath.FullName + "\\" + libraryFolder.Name);
            if ((isLibRoot) && (newOutdir.Name.ToLower() == "src"))
                newOutdir = new DirectoryInfo(outputPath.FullName + "\\" + libraryFolder.Parent.Name);
            createFolder(newOutdir);
            objectFiles.AddRange(compileFiles15(newOutdir.FullName, libraryFolder, false, includePaths, NoExec));
            return newOutdir;
        }

        /// <summary>
        /// Compiles a library folder and its utility subfolder into build\&lt;library&gt;. While
        /// they compile, the utility folder is added to includePaths, SKETCH_INCLUDE_PATHS and the
        /// includes key, and all three are restored afterwards. The RemoveAt relies on the utility
        /// path being the last entry in the list.
        /// </summary>
        private void compileLibrary(DirectoryInfo outputPath, DirectoryInfo libraryFolder, List<string> includePaths)
        {
            DirectoryInfo utilityFolder = new DirectoryInfo(libraryFolder.FullName + "\\utility");

            DirectoryInfo libOutputPath = new DirectoryInfo(outputPath + "\\" + libraryFolder.Name);
            if (!libOutputPath.Exists)
                createFolder(libOutputPath);

            string realIncludes = Environment.GetEnvironmentVariable("SKETCH_INCLUDE_PATHS");
            string includes = boardPreferences.@get("includes");
            if (utilityFolder.Exists)
            {
                includePaths.Add(utilityFolder.FullName);
                Environment.SetEnvironmentVariable("SKETCH_INCLUDE_PATHS", string.Join(";", includePaths.ToArray()), EnvironmentVariableTarget.Process);
                this.boardPreferences.put("includes", includes = includes + " -I\"" + utilityFolder.FullName + "\"");
            }
            // accumulate all libraries, except those marked vm_debug
            bool NoExec = false;

            bool NoOutput = false;
            // The compiler is not run, though object paths are still kept, when
            // CreateFileTimeListXml returns false, SkipExistingLibraries is set and the folder
            // name lacks VM_DBG. The utility folder follows the same decision.
            NoOutput = CreateFileTimeListXml("Lib", libraryFolder, libOutputPath.FullName);
            if (!NoOutput)
                if (SkipExistingLibraries && (libraryFolder.Name.IndexOf("VM_DBG") == -1))
                    NoExec = true;

            objectFiles.AddRange(compileFiles15(libOutputPath.FullName, libraryFolder, false, includePaths, NoExec));

            if (utilityFolder.Exists)
            {
                libOutputPath = new DirectoryInfo(libOutputPath.FullName + "\\utility");
                if (!libOutputPath.Exists)
                    createFolder(libOutputPath);
                objectFiles.AddRange(compileFiles15(libOutputPath.FullName, utilityFolder, false, includePaths, NoExec));
                includePaths.RemoveAt(includePaths.Count - 1);
                Environment.SetEnvironmentVariable("SKETCH_INCLUDE_PATHS", realIncludes, EnvironmentVariableTarget.Process);
                this.boardPreferences.put("includes", includes);
            }
        }


        private List<FileInfo> compileFiles15(String outputPath, DirectoryInfo sourcePath, bool recurse, List<string> includePaths)
        {
            // Delegates with NoExec false, so every file is compiled.
            return compileFiles15(outputPath, sourcePath, recurse, includePaths, false);
        }

        /// <summary>
        /// Compiles the assembler, C and C++ files of one folder into outputPath, recursing only
        /// when recurse is set, and returns their object paths. Unlike compileFiles, it does not
        /// stop after a failed file. It builds each command even with NoExec, which still updates
        /// object_file and source_file. Assembler files are skipped when recipe.s.o.pattern exists
        /// but is empty.
        /// </summary>
        private List<FileInfo> compileFiles15(String outputPath, DirectoryInfo sourcePath, bool recurse, List<string> includePaths, bool NoExec)
        {
            FileInfo[] asmSources = findFilesInFolder(sourcePath, "S", recurse);
            FileInfo[] cSources = findFilesInFolder(sourcePath, "c", recurse);
            FileInfo[] cppSources = findFilesInFolder(sourcePath, "cpp", recurse);

            List<FileInfo> objectPaths = new List<FileInfo>();
            if (!(this.boardPreferences.ContainsKey("recipe.s.o.pattern") && string.IsNullOrEmpty(this.boardPreferences.@get("recipe.s.o.pattern"))))
            {
                foreach (FileInfo file in asmSources)
                {
                    if (!file.Name.StartsWith("."))
                    {
                        Environment.SetEnvironmentVariable("SOURCE_FILE", Path.GetFileNameWithoutExtension(file.Name), EnvironmentVariableTarget.Process);
                        Environment.SetEnvironmentVariable("SOURCE_FILE_W_EXT", file.Name, EnvironmentVariableTarget.Process);
                        Environment.SetEnvironmentVariable("SOURCE_BUILD_PATH", buildPath, EnvironmentVariableTarget.Process);

                        // Object names keep the source extension, e.g. Servo.cpp gives Servo.cpp.o
                        // in outputPath.
                        string filePath = outputPath + Path.DirectorySeparatorChar + file.Name + ".o";
                        objectPaths.Add(new FileInfo(filePath));
                        List<string> commandCompilerS = getCommandCompilerS(avrBasePath, includePaths, file.FullName, filePath, this.sketch.boardPreferences);
                        if (!NoExec)
                            execAsynchronously(commandCompilerS);
                    }
                }
            }

            foreach (FileInfo file in cSources)
            {
                if (!file.Name.StartsWith("."))
                {
                    Environment.SetEnvironmentVariable("SOURCE_FILE", Path.GetFileNameWithoutExtension(file.Name), EnvironmentVariableTarget.Process);
                    Environment.SetEnvironmentVariable("SOURCE_FILE_W_EXT", file.Name, EnvironmentVariableTarget.Process);
                    Environment.SetEnvironmentVariable("SOURCE_BUILD_PATH", buildPath, EnvironmentVariableTarget.Process);

                    string filePath = outputPath + Path.DirectorySeparatorChar + file.Name + ".o";
                    string filePathdep = outputPath + Path.DirectorySeparatorChar + file.Name + ".d";
                    FileInfo fileo = new FileInfo(filePath);
                    FileInfo filed = new FileInfo(filePathdep);
                    objectPaths.Add(fileo);
                    List<string> commandCompilerC = getCommandCompilerC(avrBasePath, includePaths, file.FullName, filePath, this.sketch.boardPreferences);
                    if (!NoExec)
                        execAsynchronously(commandCompilerC);
                }
            }

            foreach (FileInfo file in cppSources)
            {
                if (!file.Name.StartsWith("."))
                {
                    Environment.SetEnvironmentVariable("SOURCE_FILE", Path.GetFileNameWithoutExtension(file.Name), EnvironmentVariableTarget.Process);
                    Environment.SetEnvironmentVariable("SOURCE_FILE_W_EXT", file.Name, EnvironmentVariableTarget.Process);
                    Environment.SetEnvironmentVariable("SOURCE_BUILD_PATH", buildPath, EnvironmentVariableTarget.Process);

                    string filePath = outputPath + Path.DirectorySeparatorChar + file.Name + ".o";
                    string filePathdep = outputPath + Path.DirectorySeparatorChar + file.Name + ".d";
                    FileInfo fileo = new FileInfo(filePath);
                    FileInfo filed = new FileInfo(filePathdep);
                    objectPaths.Add(fileo);
                    List<string> commandCompilerCPP = getCommandCompilerCPP(avrBasePath, includePaths, file.FullName, filePath, this.sketch.boardPreferences);
                    if (!NoExec)
                        execAsynchronously(commandCompilerCPP);
                }
            }
            return objectPaths;
        }
    }
}
