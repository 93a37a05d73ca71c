using System;
using System.IO;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using processing.app.debug;
using Visual.Micro.Utils;
using Environment=System.Environment;
namespace processing.app
{
    /// <summary>
    /// Adds to SketchCompiler the build steps for boards described by Board preferences; text a
    /// tool writes to standard error is handed to message, the MessageConsumer entry point.
    /// </summary>
    public class SketchCompilerArduino : SketchCompiler , MessageConsumer
    {
        /// <summary>
        /// Board read from the editor at the start of each compile; command builders, cache checks
        /// and the link and objcopy steps all read and write keys on it during the run.
        /// </summary>
        Board boardPreferences;
        /// <summary>
        /// Toolchain base path copied from the board at the start of compile; it is exported as
        /// SKETCH_TOOLCHAIN_PATH and passed along to every compileFiles call.
        /// </summary>
        string avrBasePath = "";
        /// <summary>
        /// Creates a compiler with no builder attached; compile gets its sketch as an argument.
        /// </summary>
        public SketchCompilerArduino() : base() {}
        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="sketchBuilder"></param>
        public SketchCompilerArduino(SketchBuilder sketchBuilder) : base() {
            // Kept in _sketch so that, after sizing, compile can read ProgramSettings for the
            // detailed memory and disassembly reports.
            this._sketch = sketchBuilder;
        }
        /// <summary>
        /// Compile main sketch INO/PDE file (as C++) and other files in sketch folder and libraries depending on arguments
        /// </summary>
        /// <param name="lsketch"></param>
        /// <param name="primaryClassName"></param>
        /// <param name="verbose"></param>
        /// <param name="isDebug"></param>
        /// <returns></returns>
        public bool compile(SketchBuilder lsketch, string primaryClassName, bool verbose, bool isDebug)
        {
            // Start time for the elapsed seconds reported at the end, shown with two decimals, so
            // 3.456 s prints as 3.46.
            var buildStartTime = System.DateTime.Now;
            // Per-run state is reset here so that errors, trace text and flags from an earlier
            // compile do not leak into this one; OutputTrace receives every command line that
            // execAsynchronously runs.
            exceptions = new List<Exception>();
            hasCompileError = false;
            OutputTrace = new StringWriter();
            sketch = lsketch;
            this.primaryClassName = primaryClassName;
            this.verbose = verbose;
            boardPreferences = lsketch.Editor.getBoardPreferences();
            // Semicolon-separated list of extra defines; baseCompilerAddAdditionalPreProcs later
            // turns each entry into a -D option.
            additionalPreproc = ps.GetCompileProperty("AdditionalPreprocessor");
            // Add ';' to end of string if it doesn't exist
            if (additionalPreproc != "") if (!additionalPreproc.Trim().EndsWith(";")) additionalPreproc += ";";
            // The trailing-semicolon guard above keeps this define separate from the user's last
            // entry: "FOO;BAR 2" becomes "FOO;BAR 2;VISUALMICRO_COMPILER_VER=1;", which later
            // yields -DFOO, -DBAR=2 and -DVISUALMICRO_COMPILER_VER=1.
            additionalPreproc += "VISUALMICRO_COMPILER_VER=1;";
            // Runs after the fixed define is appended and before the list is echoed, so the
            // verbose message shows whatever this call adds.
            setPreProcDebugConstants();
            if ( verbose ) editor.PostCompilerMessage("Additional Defines: "+additionalPreproc);
            editor.RefreshDisplay();
            // Read before the verbose block, which reports the same base path.
            avrBasePath = boardPreferences.ToolsArchitectureBasePath;
            if (verbose)
            {
                editor.PostCompilerMessage(@"Architecture Tools: " + boardPreferences.ToolsArchitectureBasePath);
                if( boardPreferences.ToolChainVersion != "") editor.PostCompilerMessage("GCC: " + boardPreferences.ToolChainVersion);
                // Spaces in the sketchbook path are replaced with %20 after conversion to a URI
                // string.
                editor.PostCompilerMessage(@"Sketchbook: " + new System.Uri(boardPreferences.Mcuapp.getSketchbookPath).ToString().Replace(" ", "%20"));
            }

            // Core source folder; it goes on the include list for the build-folder files and is
            // compiled into core objects later.
            var corePath = boardPreferences.CoreFolder;

            // Set true where existing object files are to be reused: those files are listed as
            // outputs but their compile commands are not run.
            var tRec = false;
            AllowCompilerCache = true;
            // The macro cache check below runs only when at least one of the libraries or the core
            // may be skipped; if both are rebuilt anyway, no comparison is needed.
            if (!SkipExistingLibraries && !SkipExistingCore) AllowCompilerCache = false;

            // Any exception from reading or writing the cache file ends this check silently, and
            // the skip flags keep whatever values they had reached.
            try
            {
                #region Is Recompile of Core and libs required

                // Compares the project macro list saved in .VM_ProjectPreProcessor.cache.txt with
                // the current CombinedProjectAdditionalPreProcs value. An entry found in only one
                // list is a project change, and it is also an MCU change when it appears in the
                // board's cache-control define list. With old "A;B" and new "A;C", B and C each
                // count as changed; if C is in that list, the MCU flag is set too.
                if (AllowCompilerCache)
                {
                    var tAdditionalPreProcs = false;
                    var tMcuAdditionalPreProcs = false;
                    // Board defines whose change should invalidate cached MCU-dependent output.
                    var list = boardPreferences.GetAllPossibleMcuDefinesForCacheControl();
                    var fPre = buildPath + @"\.VM_ProjectPreProcessor.cache.txt";
                    var fPreInfo = new FileInfo(fPre);
                    if (fPreInfo.Exists)
                    {
                        // Compare Additional Preprocs
                        string[] vals = System.IO.File.ReadAllText(fPre).Split(';');
                        string[] valsNew = ps.GetCompileProperty("CombinedProjectAdditionalPreProcs").Split(';');
                        // First pass: finds entries in the saved list that are missing from the
                        // current one.
                        foreach (var val in vals)
                        {
                            var v = val;
                            var chg = false;
                            if (Array.IndexOf(valsNew, v) == -1) chg = true;
                            if (chg)
                            {
                                tAdditionalPreProcs = true;
                                if (list.Count > 0)
                                {
                                    if (list.IndexOf(v) > -1)
                                    {
                                        if (chg) tMcuAdditionalPreProcs = true;
                                    }
                                }
                            }
                        }
                        // Second pass: finds entries in the current list that are missing from the
                        // saved one. Since both passes only test membership, reordering alone
                        // ("B;A" against "A;B") is not a change, and neither is a repeated entry.
                        foreach (var val in valsNew)
                        {
                            var v = val;
                            var chg = false;
                            if (Array.IndexOf(vals, v) == -1) chg = true;
                            if (chg)
                            {
                                tAdditionalPreProcs = true;
                                if (list.Count > 0)
                                {
                                    if (list.IndexOf(v) > -1)
                                    {
                                        tMcuAdditionalPreProcs = true;
                                    }
                                }
                            }
                        }
                    }
                    else
                    {
                        // With no saved file, both flags count as changed, so the file gets
                        // written and the recompile rules below apply.
                        tAdditionalPreProcs = true;
                        tMcuAdditionalPreProcs = true;
                    }
                    // The saved file is rewritten only when something changed, so the next run
                    // compares against the current list.
                    if (tAdditionalPreProcs)
                        System.IO.File.WriteAllText(fPre, ps.GetCompileProperty("CombinedProjectAdditionalPreProcs"));
                    // Project macro changes trigger a rebuild only when the property is exactly
                    // "1" (opt-in). The MCU rules below rebuild unless the property is exactly
                    // "0", so an empty or missing value counts as yes there.
                    if (tAdditionalPreProcs)
                    {
                        // Has Changed
                        ps.SetCompileProperty("ProjectMacrosHaveChanged", "1");
                        if (ps.GetCompileProperty("ReCompileLibsOnProjectMacroChange") == "1") SkipExistingLibraries = false;
                        if (ps.GetCompileProperty("ReCompileCoreOnProjectMacroChange") == "1") SkipExistingCore = false;
                    }
                    // An MCU change raises its own marker property, independent of the project one
                    // set above.
                    if (tMcuAdditionalPreProcs)
                    {
                        // Has Changed
                        ps.SetCompileProperty("McuMacrosHaveChanged", "1");
                        if (ps.GetCompileProperty("ReCompileLibsOnMcuMacroChange") != "0") SkipExistingLibraries = false;
                        if (ps.GetCompileProperty("ReCompileCoreOnMcuMacroChange") != "0") SkipExistingCore = false;
                    }
                }
                #endregion

            }
            catch (Exception e1) { }

            // Collects object paths from every stage for the link command; reset here because it
            // persists on the instance between runs.
            objectFiles = new List<FileInfo>();
            var includePaths = new List<string>();
            // Setting build.nocore to "true" keeps the core folder off the include path, and later
            // skips the core build and core.a.
            if (boardPreferences.@get("build.nocore") != "true") includePaths.Add(corePath);

            // The variant folder is included only when the board has one and build.novariant is
            // not "true".
            if (boardPreferences.HasVariant && boardPreferences.@get("build.novariant")!="true") includePaths.Add(boardPreferences.boardVariantFullPath);

            var libraryPaths = new StringWriter();
            // Every source folder of each imported library for the target platform is added, so
            // sketch sources can include library headers; the same list is handed on to the
            // library compile.
            foreach (var lib in sketch.getImportedLibraries())
                foreach (var srcFolder in lib.getSrcFolders(sketch.boardPreferences.TargetPlatform.getName()))
                {
                    includePaths.Add(srcFolder.FullName);
                }

            // Process-level variables are expanded by mergeOptionsVars in board option strings,
            // and child tools inherit them from this process.
            Environment.SetEnvironmentVariable("SKETCH", primaryClassName, EnvironmentVariableTarget.Process);
            Environment.SetEnvironmentVariable("SKETCH_PATH", lsketch.primaryFile.DirectoryName, EnvironmentVariableTarget.Process);
            Environment.SetEnvironmentVariable("SKETCH_HARDWARE_PATH", boardPreferences.Mcuapp.getHardwarePath(), EnvironmentVariableTarget.Process);
            Environment.SetEnvironmentVariable("SKETCH_BOOK_PATH", boardPreferences.Mcuapp.getSketchbookPath, EnvironmentVariableTarget.Process);
            Environment.SetEnvironmentVariable("SKETCH_CORE_PATH", boardPreferences.CoreFolder, EnvironmentVariableTarget.Process);
            Environment.SetEnvironmentVariable("SKETCH_BUILD_PATH", buildPath, EnvironmentVariableTarget.Process);
            // Joined with semicolons, e.g. "C:\core;C:\variant;C:\lib\src".
            Environment.SetEnvironmentVariable("SKETCH_INCLUDE_PATHS", string.Join(";", includePaths.ToArray()), EnvironmentVariableTarget.Process);
            Environment.SetEnvironmentVariable("SKETCH_TOOLCHAIN_PATH", avrBasePath, EnvironmentVariableTarget.Process);

            // Every path becomes -I"path" with surrounding spaces, so ["C:\core","C:\var"] gives `
            // -I"C:\core"  -I"C:\var" `; the result is stored as the board key "includes" for
            // recipe patterns.
            var imports = new StringWriter();
            foreach (var include in includePaths)
                imports.Write(" -I\"" + include + "\" ");
            // When the board gives no compiler.path, it defaults to the tools architecture base
            // path, so pattern recipes that reference it still expand.
            if (boardPreferences.@get("compiler.path")=="") boardPreferences.put("compiler.path", boardPreferences.ToolsArchitectureBasePath);
            boardPreferences.put("includes", imports.ToString());
            // These keys feed recipe-pattern expansion in every later stage; archive_file matches
            // the core.a name used for archFilePath.
            boardPreferences.put("build.path", buildPath);
            boardPreferences.put("build.project_name", primaryClassName);
            boardPreferences.put("build.variant.path", boardPreferences.boardVariantFullPath);
            boardPreferences.put("archive_file", "core.a");

            // Compiles only the .S, .c and .cpp files sitting directly in the build folder (no
            // subfolders), in that order, writing objects beside them, e.g. sketch.cpp to
            // sketch.cpp.o.
            objectFiles.AddRange(compileFiles(avrBasePath, buildPath, includePaths, findFilesInPath(buildPath, "S", false), findFilesInPath(buildPath, "c", false), findFilesInPath(buildPath, "cpp", false), boardPreferences));

            // With StopOnError the run ends at the first failure here; otherwise it goes on
            // through the libraries and fails at the combined check further down.
            if (StopOnError && hasCompileError)
            {
                editor.PostCompilerMessage("Error compiling");
                return false;
            }

            #region Process Library Compile

            #region disable cache on recfile change and inc core/lib in cache control and remove recExists

            // Keeps a snapshot of ps.VCCodeMacros XML in .VM_VCCodeMacros.cache.xml. When
            // libraries are being rebuilt anyway, the snapshot is deleted, so the next run sees a
            // missing file and treats source macros as changed.
            try
            {
                var fPP = buildPath + @"\.VM_VCCodeMacros.cache.xml";
                var fPPInfo = new FileInfo(fPP);
                if (!SkipExistingLibraries)
                {
                    if (fPPInfo.Exists)
                    {
                        System.IO.File.Delete(fPPInfo.FullName);
                    }
                }
                else
                {
                    // The source-macro comparison runs only when at least one of the two
                    // recompile-on-source-macro properties is exactly "1".
                    if (ps.GetCompileProperty("ReCompileLibsOnSourceMacroChange") == "1" || ps.GetCompileProperty("ReCompileCoreOnSourceMacroChange") == "1")
                    {
                        var tPPChanged = true;

                        if (fPPInfo.Exists)
                        {
                            string sPPNew = System.IO.File.ReadAllText(fPP);
                            // An exact string comparison of the XML, so any textual difference,
                            // whitespace included, counts as a change.
                            if (sPPNew == ps.VCCodeMacros.OuterXml) tPPChanged = false;
                        }
                        if (tPPChanged)
                        {
                            if (ps.GetCompileProperty("ReCompileLibsOnSourceMacroChange") == "1") SkipExistingLibraries = false;
                            if (ps.GetCompileProperty("ReCompileCoreOnSourceMacroChange") == "1") SkipExistingCore = false;
                            // The new snapshot is written only after a detected change and after
                            // the skip flags are updated, so the next run compares against this
                            // state.
                            System.IO.File.WriteAllText(fPP, ps.VCCodeMacros.OuterXml);
                        }
                    }
                }
            }
            catch (Exception e1) { }
            #endregion

            var doCommonCompile = true;

            if(doCommonCompile)
            {
                // Compiles every imported library into a subfolder of build.path, picking the flat
                // or the recursive layout per library.
                compileLibraries(includePaths);
            }
            else
            {

                foreach (var lib in sketch.getImportedLibraries())
                    foreach (var srcFolder in lib.getSrcFolders(boardPreferences.ArchitectureName))
                    {
                        var libraryPath = srcFolder.FullName;
                        var libraryFolder = srcFolder;
                        var outputPath = new System.IO.DirectoryInfo(buildPath + Path.DirectorySeparatorChar + libraryFolder.Name);
                        var utilFolder = new System.IO.DirectoryInfo(libraryFolder.FullName + Path.DirectorySeparatorChar + "utility");

                        tRec = false;
                        createFolder(outputPath);

                        var tCache = CreateFileTimeListXml("Lib", libraryFolder, outputPath.FullName);
                        if (!tCache)
                        {
                            if (SkipExistingLibraries && libraryFolder.Name.IndexOf("VM_DBG") == -1)
                            {
                                tRec = true;
                            }
                        }
                        #region recusrive lib setup
                        if (utilFolder.Exists)
                        {
                            includePaths.Add(utilFolder.FullName);
                        }
                        objectFiles.AddRange(compileFiles(avrBasePath, outputPath.FullName, includePaths, findFilesInFolder(libraryFolder, "S", false), findFilesInFolder(libraryFolder, "c", false), findFilesInFolder(libraryFolder, "cpp", false), boardPreferences, tRec));
                        #endregion
                        if (StopOnError && hasCompileError)
                        {
                            editor.PostCompilerMessage("Error compiling");
                            return false;
                        }

                        #region Process Utility Library Compile

                        outputPath = new System.IO.DirectoryInfo(outputPath.FullName + Path.DirectorySeparatorChar + "utility");

                        createFolder(outputPath);

                        if (utilFolder.Exists)
                        {
                            try
                            {
                                objectFiles.AddRange(compileFiles(avrBasePath, outputPath.FullName, includePaths, findFilesInFolder(utilFolder, "S", false), findFilesInFolder(utilFolder, "c", false), findFilesInFolder(utilFolder, "cpp", false), boardPreferences, tRec));
                            }
                            catch
                            {
                            }
                            includePaths.RemoveAt(includePaths.Count - 1);
                        }
                        #endregion
                    }
            }
            #endregion

            // Stops here when errors were collected while StopOnError was off, before any core or
            // link work is attempted.
            if (hasCompileError && !StopOnError)
            {
                editor.PostCompilerMessage("Error compiling");
                return false;
            }

            //
            // process core

            #region Process Core Compile
            //Collect all .o's into a core.a

            var archFilePath = "";

            // The core section is skipped entirely when build.nocore is "true"; archFilePath then
            // stays empty and is left out of the link command.
            if (boardPreferences.@get("build.nocore") != "true")
            {

                // core.a sits directly in the build folder, matching the archive_file board key.
                archFilePath = buildPath + Path.DirectorySeparatorChar + "core.a";
                var archFilePathInfo = new System.IO.FileInfo(archFilePath);

                var outputPath = buildPath;

                var coreFolder = corePath;

                // A false result from CreateFileTimeListXml, with SkipExistingCore set, allows
                // existing core output to be reused instead of rebuilt.
                var tCache = CreateFileTimeListXml("Core", coreFolder, outputPath);
                tRec = false;
                if (!tCache && SkipExistingCore)
                {
                    // Without an archive, reuse needs an object for every core .S, .c and .cpp
                    // file (subfolders included) in the build folder, checked group by group and
                    // stopping at the first missing one; a core with a.S, b.c and c.cpp needs
                    // a.S.o, b.c.o and c.cpp.o.
                    if (boardPreferences.@get("build.noarchive")=="true")
                    {
                        // if all .o's Exist
                        bool tExists = true;
                        var newObjectFiles = new List<FileInfo>();
                        FileInfo[] sFilesInfo = findFilesInPath(coreFolder, "S", true);
                        foreach (FileInfo sFileInfo in sFilesInfo)
                        {
                            FileInfo oFileInfo = new FileInfo(buildPath+Path.DirectorySeparatorChar + sFileInfo.Name+".o");
                            newObjectFiles.Add(oFileInfo);
                            if (!oFileInfo.Exists) {tExists=false;break;}                        
                        }
                        if (tExists)
                        {
                            sFilesInfo = findFilesInPath(coreFolder, "c", true);
                            foreach (FileInfo sFileInfo in sFilesInfo)
                            {
                                FileInfo oFileInfo = new FileInfo(buildPath + Path.DirectorySeparatorChar + sFileInfo.Name + ".o");
                                newObjectFiles.Add(oFileInfo);
                                if (!oFileInfo.Exists) { tExists = false; break; }
                            }
                        }
                        if (tExists)
                        {
                            sFilesInfo = findFilesInPath(coreFolder, "cpp", true);
                            foreach (FileInfo sFileInfo in sFilesInfo)
                            {
                                FileInfo oFileInfo = new FileInfo(buildPath + Path.DirectorySeparatorChar + sFileInfo.Name + ".o");
                                newObjectFiles.Add(oFileInfo);
                                if (!oFileInfo.Exists) { tExists = false; break; }
                            }
                        }
                        // When all objects exist, they are linked directly, because no core.a
                        // exists in this mode.
                        if (tExists)
                        {
                            objectFiles.AddRange(newObjectFiles);
                            tRec = true;
                        }
                    }
                    else
                    {
                        // In archive mode, an existing core.a is enough to reuse the core.
                        if (archFilePathInfo.Exists)
                            tRec = true;
                    }
                }

                // Rebuild path: include paths are cut down to the core and variant folders, so
                // library headers are not visible to core sources.
                if (!tRec)
                {
                    includePaths.Clear();
                    includePaths.Add(coreFolder);
                    if (boardPreferences.HasVariant) includePaths.Add(boardPreferences.boardVariantFullPath);

                    List<FileInfo> coreObjectFiles = compileFiles(avrBasePath, buildPath, includePaths, findFilesInPath(coreFolder, "S", true), findFilesInPath(coreFolder, "c", true), findFilesInPath(coreFolder, "cpp", true), boardPreferences);

                    // Variant sources compile into the same build folder and count as core
                    // objects, so they go into core.a or straight into the link.
                    if (boardPreferences.HasVariant)
                        coreObjectFiles.AddRange(compileFiles(avrBasePath, buildPath, includePaths, findFilesInPath(boardPreferences.boardVariantFullPath, "S", true), findFilesInPath(boardPreferences.boardVariantFullPath, "c", true), findFilesInPath(boardPreferences.boardVariantFullPath, "cpp", true), boardPreferences));

                    // The flag covers every compile so far in the run, not only the core files.
                    if (hasCompileError)
                    {
                        editor.PostCompilerMessage("Error compiling core");
                        return false;
                    }

                    // With build.noarchive "true", core objects skip the archiver and are added
                    // directly to the link list.
                    if (boardPreferences.@get("build.noarchive") == "true")
                    {
                        objectFiles.AddRange(coreObjectFiles);
                    }
                    else
                    {
                        // With no recipe.ar.pattern, the default command is the archiver with
                        // "rcs" (replace or insert members, create the archive if needed, write an
                        // index) and the quoted core.a path.
                        var baseArCommand = new List<string>();
                        if ( boardPreferences.@get("recipe.ar.pattern")=="")
                        {
                            baseArCommand.Add(boardPreferences.ar_BuilderLocation);
                            baseArCommand.Add(@"rcs");
                            baseArCommand.Add(@"""" + archFilePath + @"""");
                        }
                        // The archiver runs once per object, e.g. for x.c.o and y.cpp.o: ar rcs
                        // "…\core.a" "…\x.c.o", then the same with y.cpp.o. A pattern recipe reads
                        // the object_file key set just before it is expanded.
                        foreach (var archiveFile in coreObjectFiles)
                        {
                            var baseCommand = new List<string>();
                            if (boardPreferences.@get("recipe.ar.pattern") != "")
                            {
                                boardPreferences.put("object_file", archiveFile.FullName);
                                baseCommand.AddRange(CompilerStringReplacer.formatAndSplit(boardPreferences.@get("recipe.ar.pattern"),boardPreferences,true));
                            }
                            else
                            {
                                baseCommand.AddRange(baseArCommand);
                                baseCommand.Add(@"""" + archiveFile.FullName + @"""");
                            }
                            execAsynchronously(baseCommand);
                            // Stops adding members at the first archiver failure.
                            if (hasCompileError) break;
                        }
                    }
                }

                // Also reached when the core was reused, in which case only an error left from
                // earlier stages can trigger it.
                if (hasCompileError)
                {
                    editor.PostCompilerMessage("Error creating archive");
                    return false;
                }
            }
            #endregion

            //
            // Link it all together into the .elf
            //
            System.IO.Directory.SetCurrentDirectory(buildPath);

            // SOURCE_FILE and SOURCE_FILE_W_EXT are deleted (a null value removes a variable), so
            // link options cannot expand names left from the last compiled file.
            Environment.SetEnvironmentVariable("SKETCH", primaryClassName, EnvironmentVariableTarget.Process);
            Environment.SetEnvironmentVariable("SOURCE_FILE", null, EnvironmentVariableTarget.Process);
            Environment.SetEnvironmentVariable("SOURCE_FILE_W_EXT", null, EnvironmentVariableTarget.Process);
            Environment.SetEnvironmentVariable("SOURCE_BUILD_PATH", buildPath, EnvironmentVariableTarget.Process);
            // Quoted, space-separated object paths, published both as an environment variable and
            // as the object_files key for the combine pattern.
            var sobjects = new StringWriter();
            foreach (var file in objectFiles)
                sobjects.Write("\"" + file.FullName + "\" ");
            Environment.SetEnvironmentVariable("SKETCH_OBJECT_FILES", sobjects.ToString(), EnvironmentVariableTarget.Process);
            boardPreferences.put("object_files",sobjects.ToString());

            // The link command takes one of three forms: build.default.link.options when set,
            // otherwise recipe.c.combine.pattern, otherwise the built-in options below.
            var commandLink = new List<string>();
            commandLink.Add(boardPreferences.link_CompilerLocation);
            var gotFlagsUsed=false;
            var DefaultBuildLinkerOptionSet=boardPreferences.@get("build.default.link.options");
            if (DefaultBuildLinkerOptionSet!="") gotFlagsUsed = true;
            if (gotFlagsUsed)
            {
                // Inserted as one argument string after environment-variable expansion.
                commandLink.Add(mergeOptionsVars(DefaultBuildLinkerOptionSet));
                string warnFlag;
                // Verbose mode or the global verbose-warnings setting picks the warnings-on key;
                // whichever key is picked is added only if it holds a value.
                if (verbose ||SketchBase.GlobalProperties.CompilerVerboseWarnings) warnFlag ="build.default.build.warnings.on";
                else warnFlag ="build.default.build.warnings.off";
                if (boardPreferences.@get(warnFlag) != "") commandLink.Add(boardPreferences.@get(warnFlag));

                foreach (var file in objectFiles)
                    commandLink.Add("\"" + file.FullName + "\"");
                // core.a follows the object files, unless the core objects were already listed
                // directly (noarchive) or there is no core at all.
                if (boardPreferences.@get("build.noarchive") != "true" && boardPreferences.@get("build.nocore") != "true") commandLink.Add(@"""" + archFilePath + @"""");
                // -lm links the math library last, after every object and the archive.
                commandLink.Add("-lm");
            }
            else
            {
                if (boardPreferences.@get("recipe.c.combine.pattern") != "")
                {
                    commandLink.Clear();
                    // The expanded pattern replaces the whole command, including the program path
                    // added above.
                    commandLink.InsertRange(0,CompilerStringReplacer.formatAndSplit(boardPreferences.@get("recipe.c.combine.pattern"),boardPreferences,true));
                }
                else
                {
                    var coreLinkFlags="";
                    // --relax is added for atmega2560 or when build.linker_relaxation is "true",
                    // but an explicit "false" removes it even for atmega2560; an atmega328p with
                    // no setting gets no relaxation.
                    if ((boardPreferences.@get("build.mcu") == "atmega2560" || boardPreferences.@get("build.linker_relaxation") == "true") && boardPreferences.@get("build.linker_relaxation") != "false") coreLinkFlags = ",--relax";
                    commandLink.Add("-Os");
                    // --gc-sections lets the linker drop unreferenced sections, which works with
                    // the -ffunction-sections and -fdata-sections used when compiling.
                    commandLink.Add("-Wl,--gc-sections" + coreLinkFlags);
                    commandLink.Add(boardPreferences.BuilderMcuString);
                    commandLink.Add("-L\"" + buildPath + "\"");
                    commandLink.Add("-o");
                    // The output is <build path>\<primary class name>.elf, the same name the
                    // objcopy and size steps read.
                    commandLink.Add(@"""" + buildPath + Path.DirectorySeparatorChar + primaryClassName + @".elf""");
                    foreach (var file in objectFiles)
                        commandLink.Add("\"" + file.FullName + "\"");
                    if (boardPreferences.@get("build.noarchive")!="true" && boardPreferences.@get("build.nocore") != "true") commandLink.Add(@"""" + archFilePath + @"""");

                    // Extra object files from the board, added only when non-empty.
                    var objectList=boardPreferences.AdditionalBuildLinkerObjectsString;
                    if (!string.IsNullOrEmpty(objectList)) commandLink.Add(objectList);

                    commandLink.Add("-lm");
                }
            }
            
            // Additional linker options and the linker script option are appended in all three
            // forms, after the pattern recipe too.
            var AdditionalBuildLinkerOptionSet=boardPreferences.AdditionalBuildLinkerOptionsString;
            if (AdditionalBuildLinkerOptionSet != "") commandLink.Add(mergeOptionsVars(AdditionalBuildLinkerOptionSet));
            if (boardPreferences.BuilderLinkerScriptOption != "")
            {
                commandLink.Add(mergeOptionsVars(boardPreferences.BuilderLinkerScriptOption));
            }

            // A failing link ends the run before any image extraction.
            execAsynchronously(commandLink);
            if (hasCompileError)
            {
                editor.PostCompilerMessage("Error creating .elf");
                return false;
            }


            // Shared template [objcopy, -O, -R]; the built-in branches below adapt it by index, so
            // the order of these three entries matters.
            var commandBase = new List<string>();
            commandBase.Add(boardPreferences.objcopy_BuilderLocation);
            commandBase.Add("-O");
            commandBase.Add("-R");

            // The EEPROM image is produced unless build.noeep is "true".
            if ( boardPreferences.@get("build.noeep")!="true")
            {

                var command = new List<string>(commandBase);
                // A key that exists but is empty clears the command, so no tool runs at all; only
                // a missing key falls back to the built-in command.
                if (boardPreferences.ContainsKey("recipe.objcopy.eep.pattern"))
                {
                    command.Clear();
                    if (boardPreferences.@get("recipe.objcopy.eep.pattern") != "")
                        command.AddRange(CompilerStringReplacer.formatAndSplit(boardPreferences.@get("recipe.objcopy.eep.pattern"), boardPreferences, true));
                }
                else
                {
                    // Inserting at index 2 gives [objcopy, -O, ihex, -R], and replacing index 3
                    // turns -R into -j, so only .eeprom is extracted, relocated to address 0.
                    command.Insert(2, "ihex");
                    command[3] = "-j";
                    command.Add(@".eeprom");
                    command.Add(@"--set-section-flags=.eeprom=alloc,load");
                    command.Add(@"--no-change-warnings");
                    command.Add(@"--change-section-lma");
                    command.Add(@".eeprom=0");
                    command.Add(@"""" + buildPath + @"\" + primaryClassName + @".elf""");
                    command.Add(@"""" + buildPath + @"\" + primaryClassName + @".eep""");
                }

                // An empty command is skipped, since execAsynchronously needs a program name in
                // element 0.
                if (command.Count> 0) execAsynchronously(command);
                if (hasCompileError)
                {
                    editor.PostCompilerMessage("Error creating .eep");
                    return false;
                }
            }

            // The hex image is produced unless build.nohex is "true", following the same
            // pattern-or-built-in rule as the EEPROM step.
            if (boardPreferences.@get("build.nohex")!="true")
            {
                var command = new List<string>(commandBase);
                if (boardPreferences.ContainsKey("recipe.objcopy.hex.pattern"))
                {
                    command.Clear();
                    if (boardPreferences.@get("recipe.objcopy.hex.pattern") != "")
                        command.AddRange(CompilerStringReplacer.formatAndSplit(boardPreferences.@get("recipe.objcopy.hex.pattern"), boardPreferences, true));
                }
                else
                {

                    // Here the template becomes [objcopy, -O, ihex, -R, .eeprom, elf, hex], so the
                    // EEPROM section is removed from the flash image instead of extracted.
                    command.Insert(2, "ihex");
                    command.Add(@".eeprom");
                    command.Add(@"""" + buildPath + @"\" + primaryClassName + @".elf""");
                    command.Add(@"""" + buildPath + @"\" + primaryClassName + @".hex""");
                }

                if (command.Count > 0) execAsynchronously(command);
                if (hasCompileError)
                {
                    editor.PostCompilerMessage("Error creating .hex");
                    return false;
                }
            }

            // An optional post-build tool receives the board name, the quoted tools and build
            // paths, and the primary class name as -name=value arguments.
            var postbuildExe = boardPreferences.BuilderPostCompilScriptEXE;
            if (postbuildExe != "")
            {
                var command = new List<string>();
                command.Add(postbuildExe);
                command.Add("-board=" + boardPreferences.BoardName);
                command.Add("-tools=\"" + boardPreferences.ToolsBasePath + "\"");
                command.Add("-path=\"" + buildPath + "\"");
                command.Add("-file=" + primaryClassName);
                execAsynchronously(command);
            }

            var buildEndTime = System.DateTime.Now;
            // Covers everything from the start of compile, the post-build tool included.
            var buildTime = buildEndTime - buildStartTime;

                string progressText;

            // With build.nosize "true", only the elapsed time is reported and sizing is skipped.
            if (boardPreferences.@get("build.nosize") == "true")
            {
                progressText = "Build complete (" + String.Format("{0:0.00}", buildTime.TotalSeconds) + " secs)";
                editor.PostStatusNotificationMessage(progressText);
            }
            else
                try
                {
                    // Size text is kept in ProgramSizeInfo and posted with the elapsed time, e.g.
                    // " (12.30 secs)".
                    var result = sketch.size(buildPath, primaryClassName);
                    ProgramSizeInfo = result;
                    progressText = " (" + String.Format("{0:0.00}", buildTime.TotalSeconds) + " secs)";
                    editor.PostStatusNotificationMessage(ProgramSizeInfo + progressText);
                    if (sketch.dataSizeInfo != "") editor.PostStatusNotificationMessage(sketch.dataSizeInfo);

                    // The extra reports depend on the builder passed to the constructor having
                    // program settings.
                    if (_sketch.ProgramSettings != null)
                    {
                        if (_sketch.ProgramSettings.GetCompileProperty("ReportDetailedMemoryUsage") == "1")
                        {
                            var mcu = boardPreferences.@get("build.mcu");
                            // The size tool gets the board's MCU, e.g. "-C --mcu=atmega328p";
                            // ProgramSizeInfo ends up holding the hex-size text, the last report
                            // produced.
                            ProgramSizeInfo = sketch.sizeELF(buildPath, primaryClassName, "-C --mcu=" + mcu);
                            editor.PostStatusNotificationMessage(Environment.NewLine + ProgramSizeInfo.Trim());
                            ProgramSizeInfo = sketch.sizeHEX(buildPath, primaryClassName);
                            editor.PostStatusNotificationMessage(Environment.NewLine + ProgramSizeInfo.Trim() + Environment.NewLine);
                        }
                        if (_sketch.ProgramSettings.GetCompileProperty("ReportDisassembledView") == "1")
                        {
                            var disasswitches = _sketch.ProgramSettings.GetDebugProperty("ReportDisassemblySwitches");
                            // With no configured switches, the disassembly defaults to " -h -S ".
                            if (disasswitches == "") disasswitches = " -h -S ";
                            // A disassembly failure is reported but does not fail the build.
                            try
                            {
                                var DAV = new DisassemblyView(buildPath, primaryClassName, disasswitches);
                                editor.PostDisassemblyNotificationMessage(DAV.getView(), buildPath);
                            }
                            catch (Exception ee)
                            {
                                editor.PostStatusNotificationMessage("Disassembly Error:" + ee.ToString());
                            }
                        }
                    }
                }
                catch (Exception e1)
                {
                    // An exception from sizing fails the build even though the output files were
                    // already written.
                    editor.PostStatusNotificationMessage(e1.Message);
                    return false;
                }
            
            return true;
        }

        #region helpers
        //
        // execAsynchronously()
        //

        #region process spawning

        private List<FileInfo> compileFiles(string avrBasePath, string buildPath, List<string> includePaths, FileInfo[] sSources, FileInfo[] cSources, FileInfo[] cppSources, Board boardPreferences)
        {
            // Compiles every given file; the object list is the same as with NoExec set, only the
            // tool runs differ.
            return compileFiles(avrBasePath, buildPath, includePaths, sSources, cSources, cppSources, boardPreferences, false);
        }

        /// <summary>
        /// For each .S, then .c, then .cpp file, sets SOURCE_FILE (name without extension),
        /// SOURCE_FILE_W_EXT and SOURCE_BUILD_PATH, then builds and runs the matching command. For
        /// C:\b and Blink.cpp: SOURCE_FILE=Blink, object C:\b\Blink.cpp.o. With NoExec the paths
        /// are returned without running anything, so existing objects are linked.
        /// </summary>
        private List<FileInfo> compileFiles(string avrBasePath, string buildPath, List<string> includePaths, FileInfo[] sSources, FileInfo[] cSources, FileInfo[] cppSources, Board boardPreferences, bool NoExec)
        {
            bool DisableLibsCppOutputSupport = false;
            var objectPaths = new List<FileInfo>();
            foreach (var sSource in sSources)
            {
                Environment.SetEnvironmentVariable("SOURCE_FILE", Path.GetFileNameWithoutExtension(sSource.Name), EnvironmentVariableTarget.Process);
                Environment.SetEnvironmentVariable("SOURCE_FILE_W_EXT", sSource.Name, EnvironmentVariableTarget.Process);
                Environment.SetEnvironmentVariable("SOURCE_BUILD_PATH", buildPath, EnvironmentVariableTarget.Process);
                string objectPath;
                // Keeping the source extension in the object name means foo.c and foo.cpp in one
                // folder give foo.c.o and foo.cpp.o rather than one shared name.
                if (DisableLibsCppOutputSupport)
                    objectPath = buildPath + Path.DirectorySeparatorChar + Path.GetFileNameWithoutExtension(sSource.Name) + ".o";
                else
                    objectPath = buildPath + Path.DirectorySeparatorChar + sSource.Name + ".o";

                // Set before the command is built so pattern recipes can read them; the command
                // builders set them again themselves.
                boardPreferences.put("object_file", objectPath);
                boardPreferences.put("source_file", sSource.FullName);
                objectPaths.Add(new FileInfo(objectPath));

                if (!NoExec)
                    execAsynchronously(getCommandCompilerS(avrBasePath, includePaths, sSource.FullName, objectPath, boardPreferences));
                // The flag is shared across the whole run, so any error recorded so far ends the
                // loop; the returned list still includes the path of the file that failed.
                if (hasCompileError)
                {
                    return objectPaths;
                }
            }

            foreach (var cSource in cSources)
            {
                Environment.SetEnvironmentVariable("SOURCE_FILE", Path.GetFileNameWithoutExtension(cSource.Name), EnvironmentVariableTarget.Process);
                Environment.SetEnvironmentVariable("SOURCE_FILE_W_EXT", cSource.Name, EnvironmentVariableTarget.Process);
                Environment.SetEnvironmentVariable("SOURCE_BUILD_PATH", buildPath, EnvironmentVariableTarget.Process);
                string objectPath;
                if (DisableLibsCppOutputSupport)
                    objectPath = buildPath + Path.DirectorySeparatorChar + Path.GetFileNameWithoutExtension(cSource.Name) + ".o";
                else
                    objectPath = buildPath + Path.DirectorySeparatorChar + cSource.Name + ".o";

                objectPaths.Add(new FileInfo(objectPath));
                boardPreferences.put("object_file", objectPath);
                boardPreferences.put("source_file", cSource.FullName);
                // As with .S files, NoExec lists the object without compiling it.
                if (!NoExec)
                    execAsynchronously(getCommandCompilerC(avrBasePath, includePaths, cSource.FullName, objectPath, boardPreferences));
                if (hasCompileError)
                {
                    return objectPaths;
                }
            }

            foreach (var cppSource in cppSources)
            {
                Environment.SetEnvironmentVariable("SOURCE_FILE", Path.GetFileNameWithoutExtension(cppSource.Name), EnvironmentVariableTarget.Process);
                Environment.SetEnvironmentVariable("SOURCE_FILE_W_EXT", cppSource.Name, EnvironmentVariableTarget.Process);
                Environment.SetEnvironmentVariable("SOURCE_BUILD_PATH", buildPath, EnvironmentVariableTarget.Process);
                string objectPath;
                if (DisableLibsCppOutputSupport)
                    objectPath = buildPath + Path.DirectorySeparatorChar + Path.GetFileNameWithoutExtension(cppSource.Name) + ".o";
                else
                    objectPath = buildPath + Path.DirectorySeparatorChar + cppSource.Name + ".o";

                objectPaths.Add(new FileInfo(objectPath));

                boardPreferences.put("object_file", objectPath);
                boardPreferences.put("source_file", cppSource.FullName);
                // The blank line does not end the if: the exec call below is still its body, so
                // NoExec skips it.
                if (!NoExec)

                execAsynchronously(getCommandCompilerCPP(avrBasePath, includePaths, cppSource.FullName, objectPath, boardPreferences));

                // Returns at the first failing C++ file with the objects gathered so far.
                if (hasCompileError)
                {
                    return objectPaths;
                }
            }
            return objectPaths;
        }
        /// <summary>
        /// Runs one tool and blocks until it exits. Element 0 is the program and the remaining
        /// elements are joined with single spaces as the argument string, so each element must
        /// carry its own quoting: ["gcc", "-c", "\"a b.c\""] runs gcc with -c "a b.c".
        /// </summary>
        private void execAsynchronously(List<string> commandList)
        {
            var exitStatus = 0;
            var finalCommand = string.Join(" ", commandList.ToArray());
            // Every command goes to OutputTrace; in verbose mode it is also shown to the user.
            OutputTrace.WriteLine(finalCommand);
            if (verbose) editor.PostStatusNotificationMessage(finalCommand);
            editor.RefreshDisplay();
            var start = new ProcessStartInfo();
            Process process = null;

            start.CreateNoWindow = true;
            start.ErrorDialog = false;
            start.FileName = commandList[0];
            start.UseShellExecute = false;
            // The working directory is set only when build.working_directory expands to a
            // non-empty value; otherwise the child inherits this process's current directory.
            var wdir=sketch.boardPreferences.getMergeAndToString("build.working_directory");
            if ( wdir != "") start.WorkingDirectory = sketch.boardPreferences.getMergeAndToString("build.working_directory");
            start.Arguments = string.Join(" ", commandList.GetRange(1, commandList.Count - 1).ToArray());
            // Both streams are redirected; standard output is read asynchronously while standard
            // error is read to the end, so neither pipe can fill up and stall the tool.
            start.RedirectStandardOutput = true;
            start.RedirectStandardError = true;
            try
            {
                process = Process.Start(start);
                process.BeginOutputReadLine();
                var resByLineScannerError=false;
                // Returns once the tool closes its error stream, normally at exit, so all
                // diagnostics are collected before the exit code is read.
                var resString = process.StandardError.ReadToEnd();
                if (resString != "")
                {
                    // Cygwin warnings are shown only in verbose mode, but their text still goes on
                    // to message with everything else.
                    if (resString.IndexOf("cygwin warning:") != -1)
                    {
                        if (verbose) editor.PostStatusNotificationMessage(resString);
                    }

                    #region catch for Scanner Error
                    try
                    {
                        // Forward slashes become backslashes in all of the error text before it is
                        // passed to message.
                        resString = resString.Replace("/","\\");
                        message(resString);
                    }
                    catch (Exception ex)
                    {
                        editor.PostStatusNotificationMessage("Compiler results format exception:" + ex.Message);
                        // When message throws, the format error is reported instead, and a nonzero
                        // exit then does not set the compile error flag.
                        resByLineScannerError=true;
                    }
                    #endregion
                }

                process.WaitForExit();
                exitStatus = process.ExitCode;
                process.Close();
                // Only a nonzero exit counts as failure; warnings on standard error with exit code
                // 0 do not fail the build.
                if (exitStatus != 0 && !resByLineScannerError) SetHasCompileError();
            }
            catch (Exception ex)
            {
                // A tool that cannot be started is reported with its full command line and counts
                // as a compile error.
                if (verbose) editor.PostStatusNotificationMessage(ex.Message.ToString());
                editor.PostStatusNotificationMessage("\tProcess: " + start.FileName + " " + start.Arguments);
                SetHasCompileError();
                if (process != null) process.Close();
            }
        }
        #endregion



        /// <summary>
        /// Builds the assembler command in one of three forms: build.default.s.options when set,
        /// otherwise recipe.s.o.pattern, otherwise built-in options. Extra .S options are appended
        /// afterwards, and the additional defines as well unless build.s.exclude_vm_defines is
        /// "true".
        /// </summary>
        private List<string> getCommandCompilerS(string avrBasePath, List<string> includePaths, string sourceName, string objectName, Board boardPreferences)
        {
            // Pattern recipes read these two keys when expanded.
            boardPreferences.put("object_file", objectName);
            boardPreferences.put("source_file", sourceName);

            var baseCompilerOptions = new List<string>();
            baseCompilerOptions.Add(boardPreferences.gcc_CompilerLocation);
            var gotFlagsUsed=false;
            var DefaultBuildCompilerOptionSet = boardPreferences.@get("build.default.s.options");
            if (DefaultBuildCompilerOptionSet != "") gotFlagsUsed = true;
            if (gotFlagsUsed)
            {
                
                // The whole default option string becomes a single argument after
                // environment-variable expansion.
                baseCompilerOptions.Add(mergeOptionsVars( DefaultBuildCompilerOptionSet ) );
                string warnFlag;
                if (verbose || SketchBase.GlobalProperties.CompilerVerboseWarnings) warnFlag ="build.default.build.warnings.on";
                else warnFlag ="build.default.build.warnings.off";
                // The warnings value comes from the board keys in this form, not from
                // compilerAttributeWarnings.
                if (boardPreferences.@get(warnFlag) != "") baseCompilerOptions.Add(boardPreferences.@get(warnFlag));
                // Arrduino Version Always
                baseCompilerOptions.Add("-DARDUINO="+boardPreferences.@get("runtime.ide.version"));
            
            // includePath
                for (var i = 0; i < includePaths.Count; i++) baseCompilerOptions.Add("-I\"" + includePaths[i] + "\" ");
                baseCompilerOptions.Add( "\"" +sourceName  + "\"");
                baseCompilerOptions.Add("-o \"" + objectName + "\"");
            }
            else
            {
                
                if (boardPreferences.@get("recipe.s.o.pattern") != "")
                {
                    baseCompilerOptions.Clear();
                    // The pattern replaces the compiler path added above, so the recipe must name
                    // the tool itself.
                    baseCompilerOptions.InsertRange(0,CompilerStringReplacer.formatAndSplit(boardPreferences.@get("recipe.s.o.pattern"),boardPreferences,true));
                }
                else
                {
                    baseCompilerOptions.Add("-c");
                    baseCompilerOptions.Add("-g");
                    baseCompilerOptions.Add("-assembler-with-cpp");
                    baseCompilerOptions.Add( boardPreferences.BuilderMcuString);
                    // F_CPU is defined only when the board gives build.f_cpu.
                    if (boardPreferences.@get("build.f_cpu") != "") baseCompilerOptions.Add("-DF_CPU=" + boardPreferences.@get("build.f_cpu"));
                    // USB IDs are added unless build.-DUSB is exactly "false", so a missing key
                    // still adds them.
                    if (boardPreferences.@get("build.-DUSB") != "false")
                    {
                        baseCompilerOptions.Add("-DUSB_VID=" + boardPreferences.compiler_VID);
                        baseCompilerOptions.Add("-DUSB_PID=" + boardPreferences.compiler_PID);
                    }
                    baseCompilerOptions.Add("-DARDUINO=" + boardPreferences.@get("runtime.ide.version"));
                    for (var i = 0; i < includePaths.Count; i++) baseCompilerOptions.Add("-I\"" + includePaths[i] + "\"");
                    baseCompilerOptions.Add("\"" + sourceName + "\"");
                    baseCompilerOptions.Add("-o \"" + objectName + "\"");
                }
            }

            // Additional .S options are appended in every form, after the pattern recipe too.
            if (boardPreferences.AdditionalSCompilerOptionsString != "") baseCompilerOptions.Add(mergeOptionsVars(boardPreferences.AdditionalSCompilerOptionsString));
            if (boardPreferences.@get("build.s.exclude_vm_defines") != "true") baseCompilerAddAdditionalPreProcs(baseCompilerOptions);
            return baseCompilerOptions;
        }
        /// <summary>
        /// Splits additionalPreproc on ';', skips blank entries, expands environment variables and
        /// turns spaces into '=': "FOO;BAR 2;;" adds -DFOO and -DBAR=2. Since every space is
        /// replaced, "MSG a b" becomes -DMSG=a=b.
        /// </summary>
        private void baseCompilerAddAdditionalPreProcs(List<string> baseCommandCompiler)
        {
            if ( additionalPreproc != "")
            {
                string[] vals = additionalPreproc.Split(';');
                foreach (string s in vals)
                    if (s.Trim() != "") baseCommandCompiler.Add("-D" + mergeOptionsVars(s).Replace(" ", "="));
            }
        }

        /// <summary>
        /// -Wall enables common warnings when verbose output or global verbose warnings is on;
        /// otherwise -w suppresses all warnings. Only the built-in C and C++ commands use it.
        /// </summary>
        private string compilerAttributeWarnings
        {
            get
            {
                if (verbose || SketchBase.GlobalProperties.CompilerVerboseWarnings)
                {
                    return "-Wall";
                } else
                    return "-w";
            }
        }
        /// <summary>
        /// Same three-form choice as the assembler command, keyed on build.default.c.options and
        /// recipe.c.o.pattern; the built-in form adds size optimisation and per-function and
        /// per-data sections for the linker's section removal.
        /// </summary>
        private List<string> getCommandCompilerC(string avrBasePath, List<string> includePaths, string sourceName, string objectName, Board boardPreferences)
        {
            boardPreferences.put("object_file", objectName);
            boardPreferences.put("source_file", sourceName);

            var commandCompilerC = new List<string>();
            commandCompilerC.Add(boardPreferences.gcc_CompilerLocation);
            var gotFlagsUsed=false;
            var DefaultBuildCompilerOptionSet = boardPreferences.@get("build.default.c.options");
            if (DefaultBuildCompilerOptionSet != "") gotFlagsUsed = true;
            if (gotFlagsUsed)
            {

                commandCompilerC.Add(mergeOptionsVars(DefaultBuildCompilerOptionSet));
                string warnFlag;
                if (verbose || SketchBase.GlobalProperties.CompilerVerboseWarnings) warnFlag ="build.default.build.warnings.on";
                else warnFlag ="build.default.build.warnings.off";
                if (boardPreferences.@get(warnFlag) != "") commandCompilerC.Add(boardPreferences.@get(warnFlag));
                // Arrduino Version Always
                commandCompilerC.Add("-DARDUINO=" + boardPreferences.@get("runtime.ide.version"));
                
            // includePath
                for (var i = 0; i < includePaths.Count; i++) commandCompilerC.Add("-I\"" + includePaths[i] + "\"");
                commandCompilerC.Add("\"" + sourceName + "\"");
                commandCompilerC.Add("-o \"" + objectName + "\"");
            }
            else
            {
                if (boardPreferences.@get("recipe.c.o.pattern") != "")
                {
                    commandCompilerC.Clear();
                    commandCompilerC.InsertRange(0,CompilerStringReplacer.formatAndSplit(boardPreferences.@get("recipe.c.o.pattern"),boardPreferences,true));
                }
                else
                {
                    commandCompilerC.Add("-c");
                    commandCompilerC.Add("-g");
                    commandCompilerC.Add("-Os");
                    commandCompilerC.Add( compilerAttributeWarnings);
                    commandCompilerC.Add("-ffunction-sections");
                    commandCompilerC.Add("-fdata-sections");
                    commandCompilerC.Add(boardPreferences.BuilderMcuString);
                    if (boardPreferences.@get("build.f_cpu") != "") commandCompilerC.Add("-DF_CPU=" + boardPreferences.@get("build.f_cpu"));
                    // -MMD is added unless build.-MMD is "false"; gcc then also writes a .d
                    // dependency file next to the object.
                    if (boardPreferences.@get("build.-MMD")!="false") commandCompilerC.Add("-MMD");
                    if (boardPreferences.@get("build.-DUSB") != "false")
                    {
                        commandCompilerC.Add("-DUSB_VID=" + boardPreferences.compiler_VID);
                        commandCompilerC.Add("-DUSB_PID=" + boardPreferences.compiler_PID);
                    }
                    commandCompilerC.Add("-DARDUINO="+boardPreferences.@get("runtime.ide.version"));
                    for (var i = 0; i < includePaths.Count; i++) commandCompilerC.Add("-I\"" + includePaths[i] + "\"");
                    commandCompilerC.Add("\"" + sourceName + "\"");
                    commandCompilerC.Add("-o \"" + objectName + "\"");
                }
            }
            // Whitespace-only additional C options are ignored; for C files the additional defines
            // are always added, since there is no exclude key here.
            if (boardPreferences.AdditionalCCompilerOptionsString.Trim() != "") commandCompilerC.Add(mergeOptionsVars(boardPreferences.AdditionalCCompilerOptionsString));
            baseCompilerAddAdditionalPreProcs(commandCompilerC);
            return commandCompilerC;
        }


        /// <summary>
        /// Replaces %NAME% with the process environment value, e.g. "%SKETCH_BUILD_PATH%\x.ld"
        /// becomes "C:\build\x.ld"; names that are not set stay as written.
        /// </summary>
        string mergeOptionsVars(string s)
        {
            return Environment.ExpandEnvironmentVariables(s);
        }
        /// <summary>
        /// The C++ command follows the same three-form choice, keyed on build.default.cpp.options
        /// and recipe.cpp.o.pattern. Here -o comes before the source, and the additional defines
        /// are added before the extra C++ options.
        /// </summary>
        private List<string> getCommandCompilerCPP(string avrBasePath, List<string> includePaths, string sourceName, string objectName, Board boardPreferences)
        {
            boardPreferences.put("object_file", objectName);
            boardPreferences.put("source_file", sourceName);
            var commandCompilerCPP = new List<string>();
            commandCompilerCPP.Add(boardPreferences.gPlusPlus_CompilerLocation);
            var gotFlagsUsed=false;
            var DefaultBuildCompilerOptionSet = boardPreferences.@get("build.default.cpp.options");
            if (DefaultBuildCompilerOptionSet != "") gotFlagsUsed = true;
            if (gotFlagsUsed)
            {

                commandCompilerCPP.Add( mergeOptionsVars( DefaultBuildCompilerOptionSet ) );
                string warnFlag;
                if (verbose || SketchBase.GlobalProperties.CompilerVerboseWarnings) warnFlag ="build.default.build.warnings.on";
                else warnFlag ="build.default.build.warnings.off";
                if (boardPreferences.@get(warnFlag) != "") commandCompilerCPP.Add(boardPreferences.@get(warnFlag));
                commandCompilerCPP.Add("-DARDUINO="+boardPreferences.@get("runtime.ide.version"));
                // -felide-constructors and -std=gnu++0x are opt-in, added only when their keys are
                // exactly "true".
                if (boardPreferences.@get("build.elide_constructors") == "true") commandCompilerCPP.Add("-felide-constructors");
                if (boardPreferences.@get("build.gnu0x") == "true") commandCompilerCPP.Add("-std=gnu++0x");
            // includePath
                for (var i = 0; i < includePaths.Count; i++) commandCompilerCPP.Add("-I\"" + includePaths[i] + "\"");
                commandCompilerCPP.Add("-o \"" + objectName + "\"" );
                commandCompilerCPP.Add(" \"" + sourceName + "\" ");
            }
            else
            {

              if (boardPreferences.@get("recipe.cpp.o.pattern") != "")
                {
                  commandCompilerCPP.Clear();
                  commandCompilerCPP.InsertRange(0,CompilerStringReplacer.formatAndSplit(boardPreferences.@get("recipe.cpp.o.pattern"),boardPreferences,true));
                }
              else
                {
                    commandCompilerCPP.Add("-c");
                    commandCompilerCPP.Add("-g");
                    commandCompilerCPP.Add("-Os");
                    // Exceptions are disabled in the built-in form, along with size optimisation
                    // and per-function and per-data sections.
                    commandCompilerCPP.Add("-fno-exceptions");
                    commandCompilerCPP.Add("-ffunction-sections");
                    commandCompilerCPP.Add("-fdata-sections");
                    commandCompilerCPP.Add( compilerAttributeWarnings);
                    // The MCU option is skipped when empty, which the C and assembler forms do not
                    // do.
                    if (boardPreferences.BuilderMcuString != "") commandCompilerCPP.Add( boardPreferences.BuilderMcuString);
                    if (boardPreferences.@get("build.f_cpu") != "") commandCompilerCPP.Add("-DF_CPU=" + boardPreferences.@get("build.f_cpu"));
                
                    if (boardPreferences.@get("build.-MMD") != "false") commandCompilerCPP.Add("-MMD");
                    if (boardPreferences.@get("build.-DUSB") != "false")
                    {
                        commandCompilerCPP.Add("-DUSB_VID=" + boardPreferences.compiler_VID);
                        commandCompilerCPP.Add("-DUSB_PID=" + boardPreferences.compiler_PID);
                    }
                    commandCompilerCPP.Add("-DARDUINO="+boardPreferences.@get("runtime.ide.version"));
                    if (boardPreferences.@get("build.elide_constructors") == "true") commandCompilerCPP.Add("-felide-constructors");
                    if (boardPreferences.@get("build.gnu0x") == "true") commandCompilerCPP.Add("-std=gnu++0x");
                    for (var i = 0; i < includePaths.Count; i++) commandCompilerCPP.Add("-I\"" + includePaths[i] + "\"");
                    commandCompilerCPP.Add("-o \"" + objectName + "\"");
                    commandCompilerCPP.Add(" \"" + sourceName + "\" ");
                }
            }
            baseCompilerAddAdditionalPreProcs(commandCompilerCPP);
            if (boardPreferences.AdditionalCppCompilerOptionsString.Trim() != "") commandCompilerCPP.Add(mergeOptionsVars(boardPreferences.AdditionalCppCompilerOptionsString));
            return commandCompilerCPP;
        }
        #endregion


        /// <summary>
        /// Creates the folder only when missing; Create also makes any missing parent folders.
        /// </summary>
        private static void createFolder(DirectoryInfo folder)
        {
            if (!folder.Exists)
                folder.Create();
        }

        /// <summary>
        /// Objects go under build.path, which compile sets to the build folder. Libraries flagged
        /// pre-1.5 get the flat layout (folder plus utility); the rest are compiled recursively
        /// with the folder tree mirrored. Folders whose names contain VM_DBG never reuse objects.
        /// </summary>
        private void compileLibraries(List<string> includePaths)
        {
            var outputPath = new DirectoryInfo(sketch.boardPreferences.@get("build.path"));

            #region recursive lib setup

            foreach (var lib in sketch.getImportedLibraries())
                foreach (var srcFolder in lib.getSrcFolders(sketch.boardPreferences.TargetPlatform.getName()))
                {
                    if (lib.isPre15Lib())
                    {
                        compileLibrary(outputPath, srcFolder, includePaths);
                    }
                    else
                    {
                        var tRec = false;
                        if (srcFolder.Name.IndexOf("VM_DBG") == -1)
                        {
                            // The cache check uses the mirrored output folder, e.g. <build>\src
                            // for a library's src folder.
                            var tCache = CreateFileTimeListXml("Lib", srcFolder, outputPath.FullName + @"\" + srcFolder.Name);
                            if (!tCache)
                            {
                                if (SkipExistingLibraries)
                                {
                                    tRec = true;
                                }
                            }
                        }
                        // When reuse applies, the whole tree is walked and its objects listed
                        // without compiling.
                        recursiveCompileLibrary(outputPath, srcFolder, includePaths, tRec);
                    }
                }
            #endregion
        }


        /// <summary>
        /// Compiles a folder's own files into outputPath\&lt;folder name&gt;, then repeats for each
        /// subfolder under that new output folder: lib\src\x.cpp and lib\src\sub\y.c become
        /// build\src\x.cpp.o and build\src\sub\y.c.o. The same NoExec applies at every level.
        /// </summary>
        private void recursiveCompileLibrary(DirectoryInfo outputPath, DirectoryInfo libraryFolder, List<string> includePaths, bool NoExec)
        {
            DirectoryInfo outputPathAdj = compileFilesInFolder(outputPath, libraryFolder, includePaths, NoExec);
            DirectoryInfo[] libraryFolderArray = libraryFolder.GetDirectories();
            foreach (DirectoryInfo item in libraryFolderArray)
            {
                recursiveCompileLibrary(outputPathAdj, item, includePaths, NoExec);
            }
        }

        /// <summary>
        /// Makes the mirrored output folder, compiles the source folder's top-level files into it
        /// and returns it as the root for subfolders.
        /// </summary>
        private DirectoryInfo compileFilesInFolder(DirectoryInfo outputPath, DirectoryInfo libraryFolder, List<string> includePaths, bool NoExec)
        {
            var outputPathAdj = new DirectoryInfo(outputPath.FullName + @"\" + libraryFolder.Name);
            createFolder(outputPathAdj);
            //
            // 1.5x library "folder recursive" support
            //
            objectFiles.AddRange(compileFiles15(outputPathAdj.FullName, libraryFolder, false, includePaths, NoExec));
            return outputPathAdj;
        }


        /// <summary>
        /// Compiles a flat library: its top-level files, then those of its utility subfolder into a
        /// matching utility output folder. While this library builds, the utility folder is added
        /// to includePaths, SKETCH_INCLUDE_PATHS and the "includes" key, and afterwards all three
        /// are put back as they were.
        /// </summary>
        private void compileLibrary(DirectoryInfo outputPath, DirectoryInfo libraryFolder, List<string> includePaths)
        {
            outputPath = new DirectoryInfo(outputPath + @"\" + libraryFolder.Name);
            if (!outputPath.Exists)
                createFolder(outputPath);

            var utilFolder = new DirectoryInfo(libraryFolder.FullName + @"\utility");

            // Saved before the utility folder is added, so the restore below leaves the next
            // library with the original values.
            var paths = Environment.GetEnvironmentVariable("SKETCH_INCLUDE_PATHS");
            var includepathsave = boardPreferences.@get("includes");

            if (utilFolder.Exists)
            {
                includePaths.Add(utilFolder.FullName);
                Environment.SetEnvironmentVariable("SKETCH_INCLUDE_PATHS", string.Join(";", includePaths.ToArray()), EnvironmentVariableTarget.Process);
                boardPreferences.put("includes", includepathsave + " -I\"" + utilFolder.FullName + "\"");
            }

            #region Is Lib Cache Enabled and lib recompile nessecary

            bool tRec = false;
            var tCache = CreateFileTimeListXml("Lib", libraryFolder, outputPath.FullName);
            if (!tCache)
            {
                // Reuse needs SkipExistingLibraries and a folder name without VM_DBG, besides the
                // false cache result.
                if (SkipExistingLibraries && libraryFolder.Name.IndexOf("VM_DBG") == -1)
                {
                    tRec = true;
                }
            }
            #endregion
            // Only top-level files of the library folder compile here; subfolders other than
            // utility are not built in this layout.
            objectFiles.AddRange(compileFiles15(outputPath.FullName, libraryFolder, false, includePaths, tRec));

            if (utilFolder.Exists)
            {
                outputPath = new DirectoryInfo(outputPath.FullName + @"\utility");
                if (!outputPath.Exists) createFolder(outputPath);

                // Uses the same reuse decision as the main folder.
                objectFiles.AddRange(compileFiles15(outputPath.FullName, utilFolder, false, includePaths, tRec));

                // Removes the last include path, which is the utility folder added above, because
                // nothing else was appended in between.
                includePaths.RemoveAt(includePaths.Count - 1);
                Environment.SetEnvironmentVariable("SKETCH_INCLUDE_PATHS", paths, EnvironmentVariableTarget.Process);
                boardPreferences.put("includes", includepathsave);

            }
        }
        /// <summary>
        /// Compiles every file found; same as passing NoExec false.
        /// </summary>
        private List<FileInfo> compileFiles15(string outputPath, DirectoryInfo sourcePath, bool recurse, List<string> includePaths)
        {
            return compileFiles15(outputPath, sourcePath, recurse, includePaths, false);
        }

        /// <summary>
        /// Builds one command per .S, .c and .cpp file, in that order, naming objects after the
        /// full source name, e.g. util.c becomes util.c.o under outputPath. Commands come from
        /// sketch.boardPreferences, and the error flag is not checked between files, so later files
        /// are still attempted after a failure.
        /// </summary>
        private List<FileInfo> compileFiles15(string outputPath, DirectoryInfo sourcePath, bool recurse, List<string> includePaths, bool NoExec)
        {
            var sSources = findFilesInFolder(sourcePath, "S", recurse);
            var cSources = findFilesInFolder(sourcePath, "c", recurse);
            var cppSources = findFilesInFolder(sourcePath, "cpp", recurse);
            var objectPaths = new List<FileInfo>();

            foreach (var sSource in sSources)
            {
                Environment.SetEnvironmentVariable("SOURCE_FILE", Path.GetFileNameWithoutExtension(sSource.Name), EnvironmentVariableTarget.Process);
                Environment.SetEnvironmentVariable("SOURCE_FILE_W_EXT", sSource.Name, EnvironmentVariableTarget.Process);
                Environment.SetEnvironmentVariable("SOURCE_BUILD_PATH", buildPath, EnvironmentVariableTarget.Process);
                var objectPath = outputPath + Path.DirectorySeparatorChar + sSource.Name + ".o";
                objectPaths.Add(new FileInfo(objectPath));
                // Assembler sources have no NoExec check here, so they are compiled even when the
                // library is otherwise reused.
                var command = getCommandCompilerS(avrBasePath, includePaths, sSource.FullName, objectPath, sketch.boardPreferences);

                execAsynchronously(command);
            }
            foreach (var cSource in cSources)
            {
                Environment.SetEnvironmentVariable("SOURCE_FILE", Path.GetFileNameWithoutExtension(cSource.Name), EnvironmentVariableTarget.Process);
                Environment.SetEnvironmentVariable("SOURCE_FILE_W_EXT", cSource.Name, EnvironmentVariableTarget.Process);
                Environment.SetEnvironmentVariable("SOURCE_BUILD_PATH", buildPath, EnvironmentVariableTarget.Process);
                var objectPath = outputPath + Path.DirectorySeparatorChar + cSource.Name + ".o";
                var dependPath = outputPath + Path.DirectorySeparatorChar + cSource.Name + ".d";
                var objectJSON = new FileInfo(objectPath);
                var dependJSON = new FileInfo(dependPath);
                objectPaths.Add(objectJSON);
                var command = getCommandCompilerC(avrBasePath, includePaths, cSource.FullName, objectPath, sketch.boardPreferences);
                // With NoExec the command is built but not run, and the existing object is listed
                // for the link.
                if (!NoExec)

                execAsynchronously(command);

            }
            foreach (var cppSource in cppSources)
            {
                Environment.SetEnvironmentVariable("SOURCE_FILE", Path.GetFileNameWithoutExtension(cppSource.Name), EnvironmentVariableTarget.Process);
                Environment.SetEnvironmentVariable("SOURCE_FILE_W_EXT", cppSource.Name, EnvironmentVariableTarget.Process);
                Environment.SetEnvironmentVariable("SOURCE_BUILD_PATH", buildPath, EnvironmentVariableTarget.Process);
                var objectPath = outputPath + Path.DirectorySeparatorChar + cppSource.Name + ".o";
                var dependPath = outputPath + Path.DirectorySeparatorChar + cppSource.Name + ".d";
                var objectJSON = new FileInfo(objectPath);
                var dependJSON = new FileInfo(dependPath);
                
                objectPaths.Add(objectJSON);
                var command = getCommandCompilerCPP(avrBasePath, includePaths, cppSource.FullName, objectPath, sketch.boardPreferences);
                // As in the C loop, the blank line does not break the if, so NoExec skips the
                // compile.
                if (!NoExec)

                execAsynchronously(command);
            }
            // Every object path is returned whether or not its compile ran or succeeded.
            return objectPaths;
        }
    }
}
