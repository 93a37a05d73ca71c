/*
 * Runs a complete sketch build in one method. It checks the board, notes whether the generated
 * sketch cpp changed, sets warning flags, include strings and environment variables, then finds
 * library include folders by deep search or from the imported library list. After that it compiles
 * the variant, core, libraries and project sources, links them and produces the bin, eep and hex
 * outputs, with hook actions run between stages. Stages share state through instance fields:
 * boardPreferences is the key/value map that recipes expand, hasCompileError is set by the compile
 * and exec helpers, and SkipExistingCore and SkipExistingLibraries decide what is rebuilt. Most
 * long steps are followed by a check of SketchBase.IsBuilding, so a cancelled build returns false.
 * Cache decisions rest on small text files in the build folder holding the last command line or
 * macro list; a mismatch forces a rebuild.
 */
namespace Visual.Micro.TorneZaAPI
{
    using System;
    using System.Collections.Generic;
    using System.ComponentModel;
    using System.ComponentModel.Design;
    using System.Windows.Forms;
    using Visual.Micro.TorneZaAPI.debug;
    using System.Runtime.InteropServices;
    using System.IO;
    using System.Diagnostics;
    using System.Management;
    using Visual.Micro;
    using System.Threading;
    using System.Linq;
    using Visual.Micro.Utils;
    using Visual.Micro.FileUtils;
    using System.Xml.XPath;
    using Renci.SshNet;
    using Visual.Micro.TorneZaAPI;
    using System.Security.Cryptography;
    using System.Security;
    using System.Windows.Forms.VisualStyles;
    using Visual.Micro.McuUtils;
    using Visual.Micro.McuUtils.MicroIO;

    public partial class SketchCompilerArduino : SketchCompiler, MessageConsumer
    {
        /// <summary>
        /// Returns true only when linking, output conversion and size reporting all complete. A
        /// failed stage, a cancelled build or a reported size or memory overflow returns false,
        /// usually after posting a message. primaryClassName becomes the SKETCH environment
        /// variable, verbose controls the extra diagnostic output, and isDebug only selects which
        /// debugger hook actions run at the end. Helper calls report failure through
        /// hasCompileError, which this method checks after each stage.
        /// </summary>
        public bool _compile(SketchBuilder lsketch, string primaryClassName, bool verbose, bool isDebug)
        {
            // Per-build state is reset first so counters, collected exceptions and the error flag
            // from an earlier build cannot carry into this one. start is the reference for the
            // elapsed seconds shown at the end.
            FileRealCompileCount = 0;
            DateTime start = DateTime.Now;
            exceptions = new List<System.Exception>();
            hasCompileError = false;
            this.sketch = lsketch;
            this.primaryClassName = primaryClassName;
            this.verbose = verbose;
            editor.VerboseMessages = verbose;

            // Without board preferences no recipe or tool path can be resolved, so the build stops
            // here with a message to the user.
            boardPreferences = lsketch.Editor.getBoardPreferences();

            if (boardPreferences == null)
            {
                lsketch.Editor.PostCompilerMessage("Compile failed: please select an I/O board and try again");
                return false;
            }
            // SketchBase.obsType is tested against two fixed values: the first posts
            // SketchBase.obsTypeID and the build continues, the second posts the same text and
            // ends the build with false.
            if (SketchBase.obsType == "!COMP_W!")
            {
                lsketch.Editor.PostCompilerMessage(SketchBase.obsTypeID);
            }
            if (SketchBase.obsType == "!COMP_S!")
            {
                lsketch.Editor.PostCompilerMessage(SketchBase.obsTypeID);
                return false;
            }
            try
            {
                // Compares the generated sketch cpp with the copy the previous build saved under
                // .vmpreproc. The flag is cleared first, so it ends up true only when both files
                // exist and their text matches exactly; any IO exception is swallowed and leaves
                // it false, which means "changed". The paths are also published as
                // vm.build.sketch.cpp-file, vm.preproc.path and vm.preproc.sketch.cpp-file.last so
                // recipes can use them.
                InoCodeIsSameAsLastBuild = false;
                string ino_cpp = Path.Combine(buildPath,
                    editor.boardPreferences.get("vm.sketch_ino_cpp_name"));
                boardPreferences.put("vm.build.sketch.cpp-file" , ino_cpp);
                if (System.IO.File.Exists(ino_cpp))
                {
                    string new_ino_text = System.IO.File.ReadAllText(ino_cpp);
                    string vmpreproc_folder =
                        Path.Combine(buildPath,
                        ".vmpreproc");
                    // Despite its name, last_folder is a file path: <sketch name>.cpp.last inside
                    // .vmpreproc, for example Blink.cpp.last for a sketch named Blink.
                    string last_folder =
                        Path.Combine(vmpreproc_folder, lsketch.getName() + ".cpp.last");
                    boardPreferences.put("vm.preproc.path", vmpreproc_folder);
                    boardPreferences.put("vm.preproc.sketch.cpp-file.last", last_folder);
                    if (!System.IO.Directory.Exists(vmpreproc_folder))
                        System.IO.Directory.CreateDirectory(vmpreproc_folder);

                    if (System.IO.File.Exists(last_folder))
                    {
                        string old_ino_text = System.IO.File.ReadAllText(last_folder);
                        if (old_ino_text == new_ino_text)
                        {
                            InoCodeIsSameAsLastBuild = true;
                        }
                    }
                    if (!InoCodeIsSameAsLastBuild)
                    {
                        // The copy overwrites, because a differing copy from an earlier build may
                        // already exist; the saved text then becomes the reference for the next
                        // build.
                        System.IO.File.Copy(ino_cpp, last_folder , true);
                    }
                }
            }
            catch
            {
            }
            

            // Core-stage warning flags: showwarnings_core set to "true" selects
            // compiler.warning_flags.more, any other value selects .none. If the chosen key is
            // empty, the flags fall back to -w so compiler.warning_flags never stays empty. The
            // same pattern is repeated before the library and project stages with their own
            // settings.
            if (boardPreferences.get("vm.runtime.compiler.showwarnings_core") == "true")
                boardPreferences.put("compiler.warning_flags", boardPreferences.get("compiler.warning_flags.more"));
            else
                boardPreferences.put("compiler.warning_flags", boardPreferences.get("compiler.warning_flags.none"));
            if (boardPreferences.get("compiler.warning_flags") == "")
                boardPreferences.put("compiler.warning_flags", "-w");

            // build.source.path is the folder that holds the sketch file, not the build folder.
            boardPreferences.put("build.source.path" ,Path.GetDirectoryName( lsketch.Editor.SketchFullName));

            SetPreProcsForBuld();

            // additionalPreproc is printed after SetPreProcsForBuld has run, and only in verbose
            // mode.
            if (verbose) editor.PostCompilerMessage("Additional Defines: " + additionalPreproc);

            editor.RefreshDisplay();


            // avrBasePath is the architecture tools folder. It is passed to every compileFiles
            // call below and exported as SKETCH_TOOLCHAIN_PATH.
            avrBasePath = boardPreferences.ToolsArchitectureBasePath;

            // Verbose-only diagnostic header. Paths are printed as file URIs, and each print has
            // its own empty catch, so a path that cannot form a Uri only loses its own line.
            if (verbose)
            {
                if (!string.IsNullOrEmpty(avrBasePath))
                {
                    try
                    {
                        editor.PostCompilerMessage("Architecture Tools: \"" + new Uri(avrBasePath).AbsoluteUri.ToString() + "\"");
                    }
                    catch{}
                }
                // VM_VER_MINOR values up to 100 are printed after a fixed prefix; larger values
                // are printed on their own.
                if (SketchBase.VM_VER_MINOR <= 100)
                {
                    editor.PostCompilerMessage("Api: 2.2026.0422-" + SketchBase.VM_VER_MINOR.ToString());
                }
                else
                {
                    editor.PostCompilerMessage("Api: " + SketchBase.VM_VER_MINOR.ToString());
                }
                try
                {
                    editor.PostCompilerMessage("Sketch Book: \"" + new Uri(boardPreferences.Mcuapp.getSketchbookPath).AbsoluteUri.ToString() + "\"");
                }
                catch { }
                try
                {
                    editor.PostCompilerMessage("User Libraries: \"" + new Uri(boardPreferences.Mcuapp.getSketchbookPath).AbsoluteUri.ToString() + "/libraries\"");
                }
                catch { }
                try
                {
                    editor.PostCompilerMessage("Build Temp: \"" + new Uri(buildPath).AbsoluteUri.ToString() + "\"");
                }
                catch { }
                try
                {
                    editor.PostCompilerMessage("Board Support Urls: \"" + boardPreferences.Mcuapp.AdditionalBoardSupportUrls + "\"");
                }
                catch { }
                try
                {
                    editor.PostCompilerMessage(EncodeHelper.PrintInteropMode());
                }
                catch { }
            }

            // In the core stage below, libsWereRecompiled set to true means existing core output
            // can be reused and the core compile is skipped; it does not mean that anything was
            // recompiled.
            bool libsWereRecompiled = false;

            // objectFiles collects objects for linking. Before project sources are compiled, its
            // core and library objects move to objectFilesLibs and objectFiles restarts empty.
            // objectFilesSketchOldFiles holds variant objects, which are appended at the end of
            // the link list.
            objectFiles = new List<FileInfo>();
            objectFilesLibs = new List<FileInfo>();
            List<FileInfo> objectFilesSketchOldFiles = new List<FileInfo>();
            // coreIncludes and varientIncludes are filled by GetCompilerIncludePaths.
            // libraryIncludes is built from library discovery below; coreIncludes are later
            // inserted at its front for project compilation.
            List<string> coreIncludes = new List<string>();
            List<string> varientIncludes = new List<string>();
            List<string> libraryIncludes = new List<string>();

            bool includesGotTrimed = false;

            // IncludeDebug "1" together with IsGdb other than "1" forces limitCacheMaint on.
            // Library debugging is allowed only when IncludeDebug is "1" and
            // vm.runtime.compiler.allow_library_debugging is "true".
            string IncludeDebugProperty = ps.GetCompileProperty("IncludeDebug");
            string is_gdb = ps.GetDebugProperty("IsGdb");
            bool limitCacheMaint = !includesGotTrimed;

            // do not trim includes if this is a debug build
            if (IncludeDebugProperty == "1" && is_gdb != "1")
                limitCacheMaint = true;

            if (IncludeDebugProperty == "1")
                AllowLibraryDebugging =boardPreferences.get("vm.runtime.compiler.allow_library_debugging") == "true";
            
            // The returned includesGotTrimed is later passed to SketchFilesGroupedByDirectory,
            // both for the deep-search source list and for the project compile.
            includesGotTrimed = GetCompilerIncludePaths(
                            lsketch,
                            boardPreferences,
                            verbose,
                            coreIncludes,
                            varientIncludes
                            );
            // Registers the include, package, platform, core, sketch, build, sketchbook, hardware,
            // core-library and preferences folders with StringHelper.ASCIIPathsAdd. An exception
            // stops the remaining registrations without a message, and the build goes on.
            try
            {
                foreach (string varientInclude in varientIncludes)
                {
                    StringHelper.ASCIIPathsAdd(varientInclude);
                }
                foreach (string coreInclude in coreIncludes)
                {
                    StringHelper.ASCIIPathsAdd(coreInclude);
                }
                if (boardPreferences.TargetPackage.folder != null)
                    StringHelper.ASCIIPathsAdd(boardPreferences.TargetPackage.folder.FullName);
                if (boardPreferences.TargetPlatform.folder != null)
                    StringHelper.ASCIIPathsAdd(boardPreferences.TargetPlatform.folder.FullName);
                if (boardPreferences.CoreParentFolderFullPath != null)
                    StringHelper.ASCIIPathsAdd(boardPreferences.CoreParentFolderFullPath);
                if (boardPreferences.CoresParentFolderFullPath != null)
                    StringHelper.ASCIIPathsAdd(boardPreferences.CoresParentFolderFullPath);

                StringHelper.ASCIIPathsAdd(lsketch.primaryFile.DirectoryName);
                StringHelper.ASCIIPathsAdd(buildPath);
                StringHelper.ASCIIPathsAdd(boardPreferences.Mcuapp.getSketchbookPath);
                StringHelper.ASCIIPathsAdd(boardPreferences.Mcuapp.getHardwarePath());
                StringHelper.ASCIIPathsAdd(boardPreferences.Mcuapp.getCoreLibrariesFolder().FullName);
                StringHelper.ASCIIPathsAdd(boardPreferences.Mcuapp.IdePreferencesFolderPath);
            }
            catch
            {
            }
            // set some archtecture tollchain vars

            Environment.SetEnvironmentVariable("SKETCH", primaryClassName, EnvironmentVariableTarget.Process);
            // Variables set at process level are inherited by tools this process starts later, so
            // hook scripts and toolchain commands can read the sketch, hardware, sketchbook, core,
            // build and toolchain paths from them.
            Environment.SetEnvironmentVariable("SKETCH_PATH", lsketch.primaryFile.DirectoryName, EnvironmentVariableTarget.Process);
            Environment.SetEnvironmentVariable("SKETCH_HARDWARE_PATH", boardPreferences.Mcuapp.getHardwarePath(), EnvironmentVariableTarget.Process);
            Environment.SetEnvironmentVariable("SKETCH_BOOK_PATH", boardPreferences.Mcuapp.getSketchbookPath, EnvironmentVariableTarget.Process);
            Environment.SetEnvironmentVariable("SKETCH_CORE_PATH", boardPreferences.CoreFolder, EnvironmentVariableTarget.Process);
            Environment.SetEnvironmentVariable("SKETCH_BUILD_PATH", buildPath, EnvironmentVariableTarget.Process);
            Environment.SetEnvironmentVariable("SKETCH_TOOLCHAIN_PATH", avrBasePath, EnvironmentVariableTarget.Process);

            // setup compile build folder

            if (!limitCacheMaint)
            {
                // When limitCacheMaint is false, the sketch is compiled from its own folder and
                // vm.build_use_temp is 0. Otherwise vm.sketch_source_path points at the build
                // folder and vm.build_use_temp is 1. The deep search joins vm.sketch_source_path
                // with the ino cpp name to locate the main source file.
                boardPreferences.put("vm.sketch_source_path", lsketch.primaryFile.DirectoryName);
                boardPreferences.put("vm.build_use_temp", "0");
            }
            else
            {
                boardPreferences.put("vm.sketch_source_path", buildPath);
                boardPreferences.put("vm.build_use_temp", "1");
            }
            // build.path and the archive name and path are defaults for recipes. archive_file_path
            // moves into the shared core cache when one is used, and is reset to the build folder
            // before linking.
            boardPreferences.put("build.path", buildPath);
            boardPreferences.put("archive_file", "core.a");
            boardPreferences.put("archive_file_path", Path.Combine(buildPath, boardPreferences.get("archive_file")));

            // give hooks the chance to compile this project
            try
            {
                // If runActions reports that a hooks.custombuild action ran, that action replaces
                // the whole build: the result depends only on hasCompileError and none of the
                // stages below run. An exception while running it fails the build and shows the
                // exception message.
                if (runActions("hooks.custombuild"))
                {
                    if (hasCompileError)
                    {
                        editor.PostCompilerMessage("Custom build failed");
                        return false;
                    }
                    return true;
                }
            }
            catch (System.Exception e)
            {
                editor.PostCompilerMessage("Custom build failed to execute correctly\r\n" + e.Message);
                return false;
            }

            // store the list of existing files, so that we can work out the files
            // generated either through running hooks, autodiscover or code gen
            string[] allPreExistingFilesArray = Directory.GetFiles(buildPath);

            // Create a copy of the sketch.cpp - we need to do this
            // as the modifications can/may be affected by the preprocessor
            try
            {
                // Before the prebuild hook runs, the sketch cpp is copied to <name>.ino in the
                // build folder. <name>.cpp.interim is used when it exists, otherwise <name>.cpp; a
                // missing source is ignored.
                if (System.IO.File.Exists(Path.Combine(buildPath, sketch.getName() + ".cpp.interim")))
                    System.IO.File.Copy(Path.Combine(buildPath, sketch.getName() + ".cpp.interim"), Path.Combine(buildPath, sketch.getName() + ".ino"), true);
                else
                    System.IO.File.Copy(Path.Combine(buildPath, sketch.getName() + ".cpp"), Path.Combine(buildPath, sketch.getName() + ".ino"), true);
            }
            catch
            {
            }

            // execute hook, arduino-1.0.4\hardware\arduino\avr\platform.txt
            // in all probability, this will do things like create the cpp file from the ino file
            // but we dont know for sure as we can have user defined pre build hooks
            runActions("hooks.prebuild");

            // this is a hack fix for libraries that have a sub folder called sketch
            if (Directory.Exists(buildPath + "\\sketch"))
            {
                // someone wants to be clever and put code in the compiler folder
                // ok we will copy that code from there then
                try
                {
                    // Files that the prebuild step left in a "sketch" subfolder are moved up into
                    // the build folder, unless a file with the same name is already there. The
                    // subfolder is then deleted. The delete is not recursive and throws if files
                    // remain, for example a skipped duplicate; the catch then leaves the folder in
                    // place.
                    foreach (string subfilename in Directory.GetFiles(buildPath + "\\sketch"))
                    {
                        FileInfo subFile = new FileInfo(subfilename);
                        if (!File.Exists(buildPath + "\\" + subFile.Name))
                            File.Move(subfilename, buildPath + "\\" + subFile.Name);
                    }
                    Directory.Delete(buildPath + "\\sketch");
                }
                catch
                {
                }
            }

            // work out what additional files were created in the pre build hook

            string[] allArduinoBuildFilesArray = Directory.GetFiles(buildPath);
            // Any .h, .cpp, .hh, .hpp, .s or .c file (case-insensitive) in the build folder that
            // was missing from the snapshot taken before the hooks counts as generated source. For
            // example, if a prebuild hook writes gen.cpp, gen.cpp is added here and later joins
            // the deep-search source list. Files that already existed are ignored even if a hook
            // rewrote them. Both lists come from Directory.GetFiles on the same folder, so full
            // paths compare directly.
            additionalDiscoveredSourceCodeFileNames = new List<string>();
            foreach (string fileName in allArduinoBuildFilesArray)
            {
                if (!allPreExistingFilesArray.Contains(fileName))
                {
                    if (fileName.ToLower().EndsWith(".h") 
                      ||fileName.ToLower().EndsWith(".cpp")
                      ||fileName.ToLower().EndsWith(".hh")
                      ||fileName.ToLower().EndsWith(".hpp")
                      ||fileName.ToLower().EndsWith(".s")
                      ||fileName.ToLower().EndsWith(".c")
                    )
                    {
                        additionalDiscoveredSourceCodeFileNames.Add(fileName);
                        if (verbose)
                        {
                            editor.PostCompilerMessage(string.Format("\t\tPre-build discovered additional source: 'file:///{0}'", fileName));
                        }
                    }
                }
            }

            // create a json file with a load of properties
            // suitable for consumption by arduino commandline builder
            try
            {
                // Writes a JSON file of build properties for the command-line builder. Any failure
                // is ignored and the build continues.
                CreateArduino2BuildPropertiesJSON();
            }
            catch { }

            // Deep search runs when the sketch requests GCC include discovery, or when
            // vm.runtime.compiler.auto_discover_includes_scons is "true".
            bool includeDiscoveryIsOn = sketch.UseGccIncludeDiscoveryParser();
            if (!includeDiscoveryIsOn)
            {
                if (boardPreferences.get("vm.runtime.compiler.auto_discover_includes_scons") == "true")
                {
                    includeDiscoveryIsOn = true;
                }
            }

            if (verbose)
            {
                // shared_project_paths is a ';'-separated list that verbose mode prints. Each ';'
                // entry of shared_project_errormessages is split on ','; for example "a.cpp,Lib1"
                // prints "a.cpp has Lib1 which is also in the Main Arduino project". An entry
                // without a comma throws, and the catch drops the remaining entries.
                if (!string.IsNullOrEmpty(boardPreferences.get("vm.runtime.compiler.shared_project_paths").Trim()))
                {
                    List<string> sharedProjectList = new List<string>(boardPreferences.get("vm.runtime.compiler.shared_project_paths").Split(';'));
                    if (sharedProjectList.Count > 0)
                    {
                        editor.PostCompilerMessage(string.Format("Merged {0} shared c++ projects ...", sharedProjectList.Count));
                        foreach (string prodPath in sharedProjectList)
                        {
                            editor.PostCompilerMessage("    " + prodPath);
                        }
                        try
                        {
                            string sharedProjectDups = boardPreferences.get("vm.runtime.compiler.shared_project_errormessages");
                            if (!string.IsNullOrEmpty(sharedProjectDups))
                            {
                                editor.PostCompilerMessage("Shared Project Conflict Issue:-");
                                List<string> Dups = sharedProjectDups.Split(';').ToList<string>();
                                foreach (string dupedFile in Dups)
                                {
                                    editor.PostCompilerMessage("\t" + dupedFile.Split(',')[0] + " has " + dupedFile.Split(',')[1] + " which is also in the Main Arduino project");
                                }
                            }
                        }
                        catch { }
                    }
                }
            }

            // Set when deep search fails. The build then falls back to include paths from the
            // imported libraries, saves the include list for IntelliSense, and returns false.
            bool includeFolderCalcFailed = false;

            if (includeDiscoveryIsOn)
            {
                // Deep search first loads existing object names from the build folder. It then
                // gathers include folders from the importable libraries, local libraries and
                // shared projects, builds the list of sources to scan, and runs SCons or the gcc
                // -E discovery loop. Cancellation is checked before the search, inside the library
                // loop and after discovery.
                showIDEBuildProgress("Deep search for libraries", new object[] { primaryClassName });
                if (! SketchBase.IsBuilding)
                {
                    return false;
                }
                if (verbose)
                {
                    PostProgressStageMessage("Deep search for libraries ...");
                }
                deepSearchInfo_LoadObjectFileNamesFromBuildFolder(buildPath);

                SketchLibraryListUnSorted allIncludemprtableLibs = null;
                try
                {
                    // Failing to list the named libraries is reported but does not stop the build.
                    // allIncludemprtableLibs stays null, so the loop below is skipped, and null is
                    // what discovery and ctags receive.
                    allIncludemprtableLibs = sketch.getImportedNamedLibraries();
                }
                catch(Exception e)
                {
                    editor.PostCompilerMessage("Unable to get local names libraries\r\n"+e.ToString());

                }

                if (allIncludemprtableLibs!=null && allIncludemprtableLibs.Count > 0)
                {
                    if (verbose)
                    {
                        editor.PostCompilerMessage(string.Format("Known Library Include Paths ({0})", allIncludemprtableLibs.Count.ToString()));
                    }

                    // shared_library_paths is lower-cased once and matched against library folders
                    // by substring.
                    string sharedLibs = boardPreferences.get("vm.runtime.compiler.shared_library_paths").ToLower();

                    foreach (KeyValuePair<string, SketchLibrary> keyValuePair in allIncludemprtableLibs)
                    {
                        if (! SketchBase.IsBuilding)
                        {
                            return false;
                        }
                        SketchLibrary lib = keyValuePair.Value;
                        try
                        {
                            // For each source folder of the library that fits the target
                            // architectures, GetDebuggerFolderForLibrary picks the folder to
                            // include. When library debugging is allowed and that folder is
                            // outside VM_DBG, a library listed as shared is redirected into the
                            // build folder by swapping its parent path: with parent C:\libs,
                            // library C:\libs\Servo and build folder C:\b, the result is
                            // C:\b\Servo. Each new folder is added together with its parent, and
                            // duplicates are skipped.
                            foreach (DirectoryInfo info in lib.getSrcFolders(sketch.boardPreferences.TargetPlatform.architectures))
                            {
                                DirectoryInfo libraryDebuggerFolder = GetDebuggerFolderForLibrary(lib, info);
                                if (AllowLibraryDebugging
                                  && !libraryDebuggerFolder.FullName.Contains("VM_DBG")
                                )
                                {
                                    if (sharedLibs.Contains(lib.folder.FullName.ToLower()))
                                   {
                                        string p = lib.folder.FullName.Replace(lib.folder.Parent.FullName, buildPath);
                                        libraryDebuggerFolder = new DirectoryInfo(p);
                                    }
                                }
                                if (!libraryIncludes.Contains(libraryDebuggerFolder.FullName))
                                {
                                    libraryIncludes.Add(libraryDebuggerFolder.FullName);
                                    if (!libraryIncludes.Contains(libraryDebuggerFolder.Parent.FullName))
                                        libraryIncludes.Add(libraryDebuggerFolder.Parent.FullName);
                                    if (verbose)
                                    {
                                        // This continue only suppresses the verbose line for
                                        // debugger folders; the path was already added above.
                                        if (libraryDebuggerFolder.FullName.IndexOf(@"VM_DBG") > -1
                                        || libraryDebuggerFolder.FullName.IndexOf(@"Micro Platforms\default\debuggers") > -1)
                                        {
                                            continue;
                                        }
                                        editor.PostCompilerMessage(string.Format("Include Path '{0}'", libraryDebuggerFolder.FullName));
                                    }

                                }
                            }
                        }
                        catch
                        {
                            // A library whose folders cannot be resolved is reported by its key
                            // and skipped; the other libraries are still processed.
                            editor.PostCompilerMessage(string.Format("Unable to resolve library include path '{0}'", keyValuePair.Key));
                        }
                    }
                }

                try
                {
                    string sharedLibs = boardPreferences.get("vm.runtime.compiler.shared_library_paths").ToLower();
                    // Local library include paths are added unless the shared library list
                    // contains them, either as given or with trailing '\', 's', 'r' and 'c'
                    // characters removed. TrimEnd takes a character set, so ...\Foo\src becomes
                    // ...\Foo. Shared libraries are left out of the include list here.
                    foreach (string libpathvar in sketch.getIncludePathListOfLocalLibraries())
                    {
                        if (sharedLibs.Contains(libpathvar.ToLower())
                            || sharedLibs.Contains(libpathvar.ToLower().TrimEnd("\\src".ToCharArray()))
                          )
                        {

                        }
                        else
                            if (!libraryIncludes.Contains(libpathvar))
                                libraryIncludes.Add(libpathvar);
                    }
                    // When compiler.always_include_sharedprojectfolders is "true", every non-empty
                    // shared project folder becomes an include path, without duplicates.
                    if (boardPreferences.get("compiler.always_include_sharedprojectfolders") == "true")
                    {
                        string[] sharedProjectFolders = boardPreferences.get("vm.runtime.compiler.shared_project_paths").Split(';');
                        foreach (string sharedProjectFolder in sharedProjectFolders)
                        {
                            if (string.IsNullOrEmpty(sharedProjectFolder)) continue;
                            if (!libraryIncludes.Contains(sharedProjectFolder))
                            {
                                libraryIncludes.Add(sharedProjectFolder);
                            }
                        }
                    }

                    // Variant includes are appended here without a duplicate check. The later
                    // variant loop adds only paths that are not yet present.
                    libraryIncludes.AddRange(varientIncludes);

                    // The source list starts with the main ino cpp under vm.sketch_source_path,
                    // followed by generated sources and then the sketch's .cpp and .c files. The
                    // loop skips the ino cpp because it is already first, and IndexOf keeps each
                    // path only once.
                    List<string> sourcesList = new List<string>();
                    sourcesList.Add(Path.Combine(boardPreferences.get("vm.sketch_source_path"), editor.boardPreferences.get("vm.sketch_ino_cpp_name")));
                    sourcesList.AddRange(additionalDiscoveredSourceCodeFileNames);
                    foreach (var keyValuePair in editor.Sketch.SketchFilesGroupedByDirectory(includesGotTrimed))
                    {
                        foreach (FileInfo file in keyValuePair.Value)
                        {
                            if (!SketchBase.IsBuilding)
                            {
                                return false;
                            }
                            if (file.Name.ToLower() == editor.boardPreferences.get("vm.sketch_ino_cpp_name").ToLower())
                            {
                                continue;
                            }
                            else
                            {
                                string findLibs = boardPreferences.get("vm.preproc.lib-search.lib-in-sketch");
                                // Filters sketch files by vm.preproc.lib-search.lib-in-sketch.
                                // "root" keeps only files whose folder equals buildPath
                                // (case-insensitive), and "root-and-src" also accepts
                                // buildPath\src. "ino-code-only" skips every sketch file, so only
                                // the ino cpp and generated sources are scanned. "all" and any
                                // other value keep everything.
                                switch (findLibs.ToLower())
                                {
                                    case "root":
                                        if (String.Compare(file.DirectoryName, buildPath, true) != 0)
                                            continue;
                                        break;
                                    case "root-and-src":
                                        if (String.Compare(file.DirectoryName, buildPath, true) != 0)
                                            if (String.Compare(file.DirectoryName, Path.Combine(buildPath, "src"), true) != 0)
                                                continue;
                                        break;
                                    case "ino-code-only":
                                        continue;
                                    case "all":
                                    default:
                                     break;
                                }
                                if (file.Extension.ToLower() == ".cpp")
                                    if (sourcesList.IndexOf(file.FullName) == -1)
                                        sourcesList.Add(file.FullName);
                                if (file.Extension.ToLower() == ".c")
                                    if (sourcesList.IndexOf(file.FullName) == -1)
                                        sourcesList.Add(file.FullName);
                                continue;
                            }
                        }
                    }

                    // The SCons setting chooses the discovery engine. Both engines receive
                    // libraryIncludes and the source list built above.
                    if (boardPreferences.get("vm.runtime.compiler.auto_discover_includes_scons") == "true")
                    {
                        TryRunSCons(lsketch, libraryIncludes, sourcesList);
                    }
                    else
                    {
                        TryRunPreProcessIncludesDiscoveryUntilDone(sourcesList, boardPreferences, libraryIncludes, allIncludemprtableLibs);
                    }

                    if (!SketchBase.IsBuilding)
                    {
                        return false;
                    }

                    // now we now which libraries we actually need we can add them
                    // to the library list used for linking
                    try
                    {
                        // After discovery, each local library is added to, or replaces its entry
                        // in, the imported library set used for linking. Errors here are ignored.
                        if (sketch.getLocalLibraries() != null)
                        {
                            foreach (var lib in sketch.getLocalLibraries().Values)
                            {
                                sketch.getImportedLibraries().AddOrReplace(lib);
                            }
                        }
                    }
                    catch
                    {
                    }
                }

                catch (Exception e)
                {
                    // A discovery exception is passed to message and marks the include calculation
                    // as failed. The hint text appears only while nDeepSearchMessagesShownToUser
                    // is below 5. If the gcc -E cache was used, the .vmpreproc\gcc-e folder is
                    // deleted so the next build searches without it.
                    message(e.Message);
                    if (nDeepSearchMessagesShownToUser < 5)
                    {
                        nDeepSearchMessagesShownToUser++;
                        editor.PostCompilerMessage("\r\n");
                        if (GCC_E_Cache_Was_Used)
                        {
                            // this had found what proved to be problem, so we should not of cached
                            editor.PostCompilerMessage("\tTip: The library searcher cache has been cleared. Try building again to see if that resolves the missing #includes.");
                            try
                            {
                                string gccECacheFolder =System.IO.Path.Combine(buildPath, ".vmpreproc\\gcc-e");
                                if(System.IO.Directory.Exists( gccECacheFolder ))
                                   System.IO.Directory.Delete(gccECacheFolder,true);
                            }
                            catch { }

                        }
                        editor.PostCompilerMessage("\tAn error was encountered during the 'Deep Search' library discovery process.");
                    }
                    includeFolderCalcFailed = true;

                }

                // run ctags to find any prototypes directly in main source file
                if (editor.boardPreferences.get("vm.ctags") != "false")
                {
                    // Ctags runs unless vm.ctags is "false", and only when discovery succeeded. A
                    // false result counts as a failure only when
                    // arduino.build.auto_discover_includes_scons is "true" and gccMinusESource
                    // contains " error:". In that case the SCons output is shown and the fallback
                    // path below is taken.
                    if (!includeFolderCalcFailed)
                    {
                        if (verbose)
                        {
                            PostProgressStageMessage("");
                            PostProgressStageMessage("Extracting .ino prototypes ...");
                        }
                        bool b = TryRunCTags (boardPreferences, libraryIncludes, allIncludemprtableLibs);


                        // if we are using scons for library finding, and there
                        // was an error with it, then report it
                        if (!b && boardPreferences.get("arduino.build.auto_discover_includes_scons").ToLower() == "true"
                            && boardPreferences.get("gccMinusESource").Contains(" error:"))
                        {
                            editor.PostCompilerMessage("\tAn error was encountered during the 'SCons Deep Search' library discovery process.");
                            editor.PostBuilderMessage(boardPreferences.get("gccMinusESource"));
                            includeFolderCalcFailed = true;
                        }
                    }
                }
            }
            // Fallback include resolution, used without deep search or after it failed: every
            // imported library adds its debugger-adjusted source folders. Unlike the deep-search
            // loop, this loop adds no parent folders and does not check for duplicates.
            if (!includeDiscoveryIsOn || includeFolderCalcFailed)
            {
                SketchLibraryListUnSorted libs = sketch.getImportedLibraries();
                if (libs.Count > 0)
                {
                    if (verbose)
                    {
                        editor.PostCompilerMessage(string.Format("Library Include Paths ({0})", libs.Count.ToString() ));
                    }

                    foreach (KeyValuePair<string, SketchLibrary> keyValuePair in libs)
                    {
                        SketchLibrary lib = keyValuePair.Value;
                        try
                        {
                            foreach (DirectoryInfo info in lib.getSrcFolders(sketch.boardPreferences.TargetPlatform.architectures))
                            {
                                DirectoryInfo libraryDebuggerFolder = GetDebuggerFolderForLibrary(lib, info);
                                libraryIncludes.Add(libraryDebuggerFolder.FullName);
                                if (verbose)
                                {
                                    if (libraryDebuggerFolder.FullName.IndexOf(@"VM_DBG") > -1
                                        || libraryDebuggerFolder.FullName.IndexOf(@"Micro Platforms\default\debuggers") > -1)
                                    {
                                        continue;
                                    }
                                    editor.PostCompilerMessage(string.Format("Include Path '{0}'", libraryDebuggerFolder.FullName));
                                }
                            }
                        }
                        catch
                        {
                            editor.PostCompilerMessage(string.Format("Unable to resolve library include path '{0}'", keyValuePair.Key));
                        }
                    }
                }
            }
            // Variant includes not yet in libraryIncludes are added once. The list is saved for
            // IntelliSense before the failure return, so the editor gets include paths even when
            // discovery failed.
            foreach (string extra_inc in varientIncludes)
            {
                if (libraryIncludes.IndexOf(extra_inc) == -1) libraryIncludes.Add(extra_inc);
            }

            sketch.SaveIntellisenseIncludes(libraryIncludes);

            if (includeFolderCalcFailed)
            {
                return false;
            }

            // create -I "path" for all includes 
            StringWriter pStringWriter_enabled = new System.IO.StringWriter();
            string _tixPath;

            // Each include becomes " -I"path" " with a space on both sides. When
            // vm.build.compile-includes-8dot3 is "true", each path is shortened first with
            // TryGetShortPathFromLongPath. vm_all_includes holds library includes only and is the
            // include set for the library stage.
            foreach (string inc in libraryIncludes)
            {
                _tixPath = inc;
                if (boardPreferences.get("vm.build.compile-includes-8dot3") == "true")
                {
                    _tixPath = FileHelper.TryGetShortPathFromLongPath(_tixPath);
                }
                pStringWriter_enabled.Write(@" -I""" + _tixPath + @""" ");
            }
            boardPreferences.put("vm_all_includes", pStringWriter_enabled.ToString());

            //fixup to allow pre-processing project cpp files
            StringWriter pStringWriter_inc = new System.IO.StringWriter();
            // vm_all_and_proj_includes holds core includes (shortened when
            // vm.build.compile-project-8dot3 is "true") followed by library includes. It is the
            // default "includes" value and is used for project sources.
            foreach (string inc in coreIncludes)
            {
                _tixPath = inc;
                if (boardPreferences.get("vm.build.compile-project-8dot3") == "true")
                {
                    _tixPath = FileHelper.TryGetShortPathFromLongPath(_tixPath);
                }
                pStringWriter_inc.Write(@" -I""" + _tixPath + @""" ");
            }

            foreach (string inc in libraryIncludes)
            {
                _tixPath = inc;
                if (boardPreferences.get("vm.build.compile-includes-8dot3") == "true")
                {
                    _tixPath = FileHelper.TryGetShortPathFromLongPath(_tixPath);
                }
                pStringWriter_inc.Write(@" -I""" + _tixPath + @""" ");
            }

            boardPreferences.put("vm_all_and_proj_includes", pStringWriter_inc.ToString());

            // build the includes used when we compile cores
            var pStringWriter_incCore = new System.IO.StringWriter();
            // vm_core_includes is built from variant includes only, without 8.3 shortening. It is
            // used for the core cache key and the core and variant compiles.
            foreach (string inc in varientIncludes)
                pStringWriter_incCore.Write(@" -I""" + inc + @""" ");

            boardPreferences.put("vm_core_includes", pStringWriter_incCore.ToString() );

            // setup default for includes without core files
            boardPreferences.put("includes", boardPreferences.get("vm_all_and_proj_includes"));

            // Build subfolder layout. When UseBuildFolderRootDirs is false, a hex objcopy recipe
            // that refers to {build.path}/sketch/ puts sketch, core and libraries in separate
            // subfolders; otherwise all three use the build folder itself. When
            // UseBuildFolderRootDirs is true, only core gets its own subfolder.
            bool copyCoreOutputToSketchFolder = false;

            if (SketchBase.UseBuildFolderRootDirs == false)
            {
                // if the build used to have folders named sketch, we dont use them anymore unless in backcompatable mode

                if (boardPreferences.ContainsKey("recipe.objcopy.hex.pattern"))
                    if (boardPreferences.get("recipe.objcopy.hex.pattern").IndexOf("{build.path}/sketch/") > -1)
                    {
                        copyCoreOutputToSketchFolder = true;
                        boardPreferences.put("build.path_sketch", Path.Combine(buildPath, "sketch"));
                        boardPreferences.put("build.path_core", Path.Combine(buildPath, "core"));
                        boardPreferences.put("build.path_libraries", Path.Combine(buildPath, "libraries"));
                    }
            }

            if (SketchBase.UseBuildFolderRootDirs == false)
            { 
                if (!copyCoreOutputToSketchFolder)
                {
                    boardPreferences.put("build.path_sketch", buildPath);
                    boardPreferences.put("build.path_core", buildPath);
                    boardPreferences.put("build.path_libraries", buildPath);
                }
            }
            else
            {
                boardPreferences.put("build.path_sketch", buildPath);
                boardPreferences.put("build.path_core", Path.Combine(buildPath, "core"));
                boardPreferences.put("build.path_libraries", buildPath);
            }

            // coreFolder receives the core objects. It is created now and may be replaced by a
            // shared cache folder below.
            string coreFolder = boardPreferences.get("build.path_core");
            if (!Directory.Exists(coreFolder))
            {
                Directory.CreateDirectory(coreFolder);
            }

            // The compiler cache starts enabled and is turned off only when neither libraries nor
            // core may be skipped. This method only ever sets CompileIfSourceIsNewerThanObjectFile
            // to true, when the compile property ReCompileIfSourceIsNewer is "1".
            AllowCompilerCache = true;
            bool preProcSymbolsHaveChanged = false;
            bool somethingHasChanged = false;
            if (ps.GetCompileProperty("ReCompileIfSourceIsNewer") == "1")
                CompileIfSourceIsNewerThanObjectFile = true;

            // see if we are to skip this
            if (!SkipExistingLibraries && !SkipExistingCore)
                AllowCompilerCache = false;

            bool isSharedCore = false;

            // Core cache key: a compile command for a dummy file using core includes, passed
            // through dummyCompilerMakeCachableTest. When a cached cores path is configured, the
            // MD5 of the key names a shared folder, and archive_file_path,
            // build.path_core_cached_root and build.path_core move into it. For example, cache
            // path D:\cache and hash <h> give objects in D:\cache\<h>\core and core.a in
            // D:\cache\<h>.
            if (AllowCompilerCache)
            {
                boardPreferences.put("includes", boardPreferences.get("vm_core_includes"));
                string dummyCompileCommand=string.Join(" ", getCommandCompilerCPP("c:\tooltestpath", varientIncludes , "dummy_for_cache.cpp", "dummy_for_cache.cpp.o", boardPreferences));
                dummyCompileCommand = dummyCompilerMakeCachableTest(dummyCompileCommand);
                string coreDummyCacheMaker = dummyCompileCommand;

                if (!String.IsNullOrEmpty(coreDummyCacheMaker))
                {
                    string lastCoreCommline = "";
                    string lastCoreCoreSysMaker = "";

                    string core_filename = buildPath + @"\.vm_sys\VMB_Core.Cache.txt";
                    string coreIsItSys_filename = buildPath + @"\.vm_sys\VMB_Core.Cache.txt";

                    if (boardPreferences.get("vm.runtime.compiler.cached_cores_path") != "")
                    {
                            // Verbose warning for a key that contains the sketch folder or the
                            // build path, either as is or with doubled backslashes. Such a core
                            // gets a separate shared cache entry for each project.
                            if ( coreDummyCacheMaker.IndexOf(sketch.primaryFile.DirectoryName) > -1
                                || coreDummyCacheMaker.IndexOf(sketch.BuildPath.Replace(@"\",@"\\")) > -1
                                || coreDummyCacheMaker.IndexOf(sketch.BuildPath) > -1
                             )
                                if (verbose)
                                {
                                    editor.PostBuilderMessage("\r\n    " +
                                    "# Warning: This core uses references to a current project folder. The shared core cache will accumlate once for each project. \r\n    " +
                                    "# Tip: Periodically clear redundant cores by using 'Build>Clean Solution' to clear all shared cores from cache.");
                                }
                        isSharedCore = true;
                        string hashedName = MD5Hash(coreDummyCacheMaker);
                        string newbuildpathcore = Path.Combine(boardPreferences.get("vm.runtime.compiler.cached_cores_path") , hashedName);
                        boardPreferences.put("archive_file_path", Path.Combine(newbuildpathcore, boardPreferences.get("archive_file")));
                        boardPreferences.put("build.path_core_cached_root", newbuildpathcore);
                        boardPreferences.put("build.path_core", Path.Combine(newbuildpathcore, "core"));
                        coreFolder = boardPreferences.get("build.path_core");
                        if (!Directory.Exists(coreFolder))
                        {
                            Directory.CreateDirectory(coreFolder);
                        }
                        core_filename = newbuildpathcore + @"\vm_sys\VMB_Core.Cache.txt";
                        if (!Directory.Exists(newbuildpathcore + @"\vm_sys")) Directory.CreateDirectory(newbuildpathcore + @"\vm_sys");
                    }

                    // check core build commlines especially the compiler settings
                    try
                    {
                        // Two stored keys are compared after Trim: the one in
                        // coreIsItSys_filename, and the one in core_filename, which moves into the
                        // shared folder's vm_sys when a shared core is used. A different first key
                        // clears SkipExistingLibraries. A different second key clears isSharedCore
                        // and both skip flags, then stores the new key. A missing file reads as
                        // empty, so the first build always sees a change.
                        if (System.IO.File.Exists( coreIsItSys_filename))
                            lastCoreCoreSysMaker = System.IO.File.ReadAllText(coreIsItSys_filename);
                    }
                    catch (System.Exception)
                    {

                    }
                    if (coreDummyCacheMaker.Trim() != lastCoreCoreSysMaker.Trim())
                    {
                        SkipExistingLibraries = false;
                        try
                        {
                            // The first key file is written here only when a shared folder is in
                            // use. Otherwise both names point to the same file, and the write
                            // below covers it.
                            if (core_filename != coreIsItSys_filename)
                                System.IO.File.WriteAllText(coreIsItSys_filename, coreDummyCacheMaker);
                        }
                        catch
                        {
                        }
                    }

                    // contains the last command line used to issue a build of the core.
                    try
                    {
                        if (System.IO.File.Exists( core_filename))
                            lastCoreCommline = System.IO.File.ReadAllText(core_filename);
                    }
                    catch (System.Exception)
                    {

                    }

                    // force rebuild of core if the command line has changed
                    if (coreDummyCacheMaker.Trim() != lastCoreCommline.Trim())
                    {
                        isSharedCore = false;
                        SkipExistingLibraries = false;
                        SkipExistingCore = false;
                        try
                        {
                            System.IO.File.WriteAllText(core_filename, coreDummyCacheMaker);
                        }
                        catch
                        {
                        }
                    }
                }
            }

            // "includes" goes back to core-plus-library includes until the core stage switches it
            // again.
            boardPreferences.put("includes", boardPreferences.get("vm_all_and_proj_includes"));

            try
            {
                // Project macro cache: .VM_ProjectPreProcessor.cache.txt holds the last
                // CombinedProjectAdditionalPreProcs as a ';' list. Any symbol found in only one of
                // the two lists sets somethingHasChanged. If that symbol is also one of the
                // board's possible MCU defines, preProcSymbolsHaveChanged is set too. Example: old
                // "A;B" and new "A;C" differ in B and C; if C is an MCU define, both flags are
                // set. With no cache file, both flags are set.
                if (AllowCompilerCache)
                {
                    // check to see if the new preproc symbols are different than the last build
                    // if so, rebuild libraries and core

                    List<string> mcuDefines = boardPreferences.GetAllPossibleMcuDefinesForCacheControl();

                    string thePreProc = buildPath + @"\.VM_ProjectPreProcessor.cache.txt";
                    FileInfo theCache = new FileInfo(thePreProc);
                    if (theCache.Exists)
                    {
                        // we have pre-exiting macros in a file, so compare them
                        string txt = File.ReadAllText(thePreProc);
                        string[] oldMacros = txt.Split(";".ToCharArray());
                        string[] newMacros = ps.GetCompileProperty("CombinedProjectAdditionalPreProcs").Split(";".ToCharArray());
                        foreach (var om in oldMacros)
                        {
                            bool isChanged = false;
                            if (Array.IndexOf(newMacros, om) == -1)
                                isChanged = true;
                            if (isChanged)
                            {
                                somethingHasChanged = true;
                                if (mcuDefines.Count > 0)
                                {
                                    if (mcuDefines.IndexOf(om) > -1)
                                    {
                                        if(isChanged)
                                            preProcSymbolsHaveChanged = true;
                                    }
                                }
                            }
                        }
                        foreach (var nm in newMacros)
                        {
                            bool isChanged = false;
                            if (Array.IndexOf(oldMacros, nm) == -1)
                                isChanged = true;
                            if (isChanged)
                            {
                                somethingHasChanged = true;
                                if (mcuDefines.Count > 0)
                                {
                                    if (mcuDefines.IndexOf(nm) > -1)
                                    {
                                        preProcSymbolsHaveChanged = true;
                                    }
                                }
                            }
                        }
                    }
                    else
                    {
                        somethingHasChanged = true;
                        preProcSymbolsHaveChanged = true;
                    }
                    // store the macros used to check next compile time
                    if (somethingHasChanged)
                    {
                        // record the new macros
                        FileHelper.WriteAllText(thePreProc, ps.GetCompileProperty("CombinedProjectAdditionalPreProcs"));
                    }
                    // A project macro change sets ProjectMacrosHaveChanged. Libraries are rebuilt
                    // unless ReCompileLibsOnProjectMacroChange is "0", so an unset value means
                    // rebuild. The core is rebuilt only when ReCompileCoreOnProjectMacroChange is
                    // exactly "1".
                    if (somethingHasChanged)
                    {
                        // use preprocessor macros, to determine what has changed
                        ps.SetCompileProperty("ProjectMacrosHaveChanged", "1");
                        if (ps.GetCompileProperty("ReCompileLibsOnProjectMacroChange") != "0")
                            SkipExistingLibraries = false;             // if we are skipping because everything is immutable
                        if (ps.GetCompileProperty("ReCompileCoreOnProjectMacroChange") == "1")
                            SkipExistingCore = false;
                    }
                    // An MCU define change sets McuMacrosHaveChanged. Libraries are rebuilt unless
                    // their setting is "0". The core is rebuilt unless its setting is "0" or the
                    // core is a shared cached one; isSharedCore is still true only if the core's
                    // command-line key matched above.
                    if (preProcSymbolsHaveChanged)
                    {
                        // use the macros defined by the board, avrdude.conf and mcu folder, to determine what has changed
                        ps.SetCompileProperty("McuMacrosHaveChanged", "1");
                        if (ps.GetCompileProperty("ReCompileLibsOnMcuMacroChange") != "0")
                            SkipExistingLibraries = false;             // if we are skipping because everything is immutable
                        if (ps.GetCompileProperty("ReCompileCoreOnMcuMacroChange") != "0")
                           if (!isSharedCore)
                              SkipExistingCore = false;
                    }
                }
            }
            catch (System.Exception)
            {
            }

            // Source-macro cache. When libraries will be rebuilt anyway, the stored VCCodeMacros
            // XML is deleted. Otherwise, if either OnSourceMacroChange setting is "1", the stored
            // XML is compared with the current OuterXml. A mismatch or a missing file clears the
            // matching skip flag(s) and saves the new XML; exceptions are ignored.
            try
            {
                // if is one or more vccodefiles, then see what we do about compiling them
                // to trigger a recompile of code with updated macro settings as needed

                string thevccodeMacrosXml = buildPath + @"\.VM_VCCodeMacros.cache.xml";
                FileInfo theVccodeMacros = new FileInfo(thevccodeMacrosXml);
                if (!SkipExistingLibraries)
                {
                    // delete the file
                    if (theVccodeMacros.Exists)
                    {
                        System.IO.File.Delete(theVccodeMacros.FullName);
                    }
                }
                else
                {
                    // see if we are using OnLibraryCodeRegion
                    if (ps.GetCompileProperty("ReCompileLibsOnSourceMacroChange") == "1"
                        || ps.GetCompileProperty("ReCompileCoreOnSourceMacroChange") == "1"
                        )
                    {
                        // if we are then ensure the file has current macros
                        bool recompile = true;
                        if (theVccodeMacros.Exists)
                        {
                            string txt = File.ReadAllText(thevccodeMacrosXml);
                            if (txt == ps.VCCodeMacros.OuterXml)
                                recompile = false;
                        }
                        if (recompile)
                        {
                            if (ps.GetCompileProperty("ReCompileLibsOnSourceMacroChange") == "1")
                                SkipExistingLibraries = false;
                            if (ps.GetCompileProperty("ReCompileCoreOnSourceMacroChange") == "1")
                                SkipExistingCore = false;
                            File.WriteAllText(thevccodeMacrosXml, ps.VCCodeMacros.OuterXml);
                        }
                    }
                }
            }
            catch (System.Exception)
            {
            }

            // build.core.recursive set to "false" limits the core source search to the listed
            // folders themselves; any other value also searches their subfolders.
            bool sourceCoreFoldersAreRecursive = true;
            if (boardPreferences.get("build.core.recursive") == "false")
                sourceCoreFoldersAreRecursive = false;

            // give each of the core more folders more of a chance to be reused across projects
            string combinedCorePathPlusMore = corePath;

            // gather using more core folders
            if (boardPreferences.get("build.core.more_folders") != "")
                combinedCorePathPlusMore = combinedCorePathPlusMore + ";" + boardPreferences.getMergeAndToString("build.core.more_folders");


            // The core source search covers corePath plus build.core.more_folders and
            // build.core.include_and_compile_more_folders, joined with ';'. For example, corePath
            // C:\core with more_folders C:\extra gives "C:\core;C:\extra".
            if (boardPreferences.get("build.core.include_and_compile_more_folders") != "")
                combinedCorePathPlusMore = combinedCorePathPlusMore + ";" + boardPreferences.getMergeAndToString("build.core.include_and_compile_more_folders");

            // When vm.run_sketch_prebuild_before_build is "true", hooks.sketch.prebuild runs here,
            // before the core. Otherwise it runs just before the project compile, so it runs in
            // exactly one of the two places.
            if (boardPreferences.get("vm.run_sketch_prebuild_before_build") == "true")
            {
                // atmel studio likes to recompile this everytime, so allow customers to run it before
                runActions("hooks.sketch.prebuild");
            }

            string coreArchive = "";
            // core.a sits one level above buildPathCore. For example, buildPathCore C:\b\core
            // gives C:\b\core\..\core.a, which FileInfo resolves to C:\b\core.a.
            coreArchive = Path.Combine(buildPathCore + @"\", @"..\core.a");

            FileInfo coreArchiveFileInfo = new FileInfo( coreArchive );

            // add on any extra variant include files
            if (boardPreferences.HasVariant)
                libraryIncludes.Add(sketch.variantPath);

            // Core prebuild hooks run first; then "includes" switches to core includes for the
            // core and variant compiles.
            runActions("hooks.core.prebuild");
            boardPreferences.put("includes", boardPreferences.get("vm_core_includes"));

            bool coreFilesChanged = false;
            if (boardPreferences.get("build.nocore") != "true")
            {
                // The flags returned by CreateFileTimeListXml for the core and variant sources are
                // treated as "changed". A variant change, or SkipExistingCore being false, also
                // marks the core as changed. Otherwise objectFilesSketchOldFiles is loaded from
                // FileUtils.foundExistingObjectFiles so the existing variant objects are still
                // linked.
                coreFilesChanged = CreateFileTimeListXml("Core", corePath,  coreFolder );
                if (boardPreferences.HasVariant)
                {
                    if (!string.IsNullOrEmpty(sketch.variantPath))
                    {
                        bool variantFilesChanged = CreateFileTimeListXml("Variant", sketch.variantPath, coreFolder  + @"\..\variant");
                        if (variantFilesChanged || !SkipExistingCore)
                        {
                            coreFilesChanged = true;
                        }
                        else
                        {
                            objectFilesSketchOldFiles.Clear();
                            objectFilesSketchOldFiles.AddRange(FileUtils.foundExistingObjectFiles);
                        }
                    }
                }

                if (coreFilesChanged)
                {
                    runActions("hooks.core.prebuild_if_changed");
                }

                // A core change forces libraries and core to rebuild. It deletes core.a and every
                // .o and .d file anywhere under the build folder, sketch and library objects
                // included, so nothing compiled against the old core is reused. A delete error
                // stops the cleanup without a message.
                if (coreFilesChanged)
                {
                    SkipExistingLibraries = false;
                    SkipExistingCore = false;
                    try
                    {
                      if (System.IO.File.Exists(coreArchiveFileInfo.FullName))
                        {
                            System.IO.File.Delete(coreArchiveFileInfo.FullName);
                        }
                        string[] files = System.IO.Directory.GetFiles(buildPath, "*.o", System.IO.SearchOption.AllDirectories);
                        foreach (string fp in files)
                        {
                            System.IO.File.Delete(fp);
                        }
                        files = System.IO.Directory.GetFiles(buildPath, "*.d", System.IO.SearchOption.AllDirectories);
                        foreach (string fp in files)
                        {
                            System.IO.File.Delete(fp);
                        }
                    }
                    catch
                    {
                    }
                }
            }

            // build the variant files
            if (boardPreferences.get("build.nocore") != "true")
            {
                if (boardPreferences.HasVariant)
                {
                    if (verbose) PostProgressStageMessage("Building variant ...");

                    if (!string.IsNullOrEmpty(sketch.variantPath))
                    {
                        // last_variant_path.txt in buildPathVariant stores the variant folder. A
                        // different path, such as after switching to a board with another variant
                        // folder, or a core change causes a recompile: the variant is compiled
                        // with TempNoCache set, objectFilesSketchOldFiles is replaced with the
                        // results, the path is stored, and SkipExistingLibraries is cleared. A
                        // read failure leaves the stored value empty, which also counts as
                        // different.
                        string variant_path_check_file = Path.Combine(buildPathVariant, "last_variant_path.txt");
                        string varient_path_testvalue = "";
                        try
                        {
                            varient_path_testvalue = File.ReadAllText(variant_path_check_file);
                        }
                        catch
                        {
                        }

                        if (coreFilesChanged ||sketch.variantPath != varient_path_testvalue )
                        {
                            TempNoCache = true;
                            objectFilesSketchOldFiles.Clear();
                            objectFilesSketchOldFiles.AddRange(compileFiles(
                                avrBasePath,
                                buildPathVariant,
                                varientIncludes,
                                findFilesInPath(sketch.variantPath, "S", true),
                                findFilesInPath(sketch.variantPath, "c", true),
                                findFilesInPath(sketch.variantPath, "cpp", true),
                                boardPreferences,
                                false,
                                skipIfVariantExistsInproject,
                                false,
                                false
                            )) ;
                            TempNoCache = false;
                            if (hasCompileError)
                            {
                                editor.PostCompilerMessage("Error compiling variant");
                                return false;
                            }
                            File.WriteAllText(variant_path_check_file, sketch.variantPath);
                            SkipExistingLibraries = false;
                            coreFilesChanged = true;
                        }
                        else
                        {
                            try
                            {
                                if (verbose)  PostProgressStageMessageTight("  Using previously compiled variant");
                            }
                            catch(Exception ee )
                            {
                                PostProgressStageMessage("Error finding variant previous build objects ...\r\n\t"+ee.Message);
                            }
                        }
                    }
                }
            }


            // build the all the core files only cached, evn if archive is not used
            if (boardPreferences.get("build.nocore") != "true")
            {
                if (verbose) PostProgressStageMessage("Building core ...");
                showIDEBuildProgress("Compiling core", new object[] { primaryClassName });
                libsWereRecompiled = false;
                // Reuse check, used when the core has not changed and may be skipped. With
                // build.noarchive set there is no core.a to link, so every expected object must
                // exist under coreFolder: one per .S, .c and .cpp core source, minus names the
                // project overrides. The first missing object stops the check and forces a full
                // core compile. Without noarchive, an existing core.a is enough.
                if (!coreFilesChanged && SkipExistingCore)
                {
                    if (boardPreferences.get("build.noarchive") == "true")
                    {
                        //these are the items we expect to see
                        FileInfo[] listOfExpectedFileinfos;
                        bool canusename = true;
                        List<FileInfo> listOfExpectedToBeThere = new List<FileInfo>();
                        listOfExpectedFileinfos = findFilesInPath(combinedCorePathPlusMore, "S", sourceCoreFoldersAreRecursive);
                        foreach (FileInfo sfile in listOfExpectedFileinfos)
                        {
                            if (skipIfCoreFileExistsInProject)
                            {
                                if (sketch.IsFileNameInCurrentProject(sfile.Name))
                                    continue;
                            }
                            string newRootPath;
                            // FoundFileWithRoot maps each found source to the root folder it was
                            // found under. Removing that root from the full path leaves the
                            // relative part used for the object name, so core subfolders are
                            // mirrored under coreFolder.
                            FoundFileWithRoot.TryGetValue(sfile.FullName, out newRootPath);
                            string newFilePart = sfile.FullName.Replace(newRootPath, "");

                            FileInfo newobjectname = new FileInfo(Path.Combine(coreFolder, newFilePart + ".o"));
                            listOfExpectedToBeThere.Add( newobjectname );
                            if (!newobjectname.Exists)
                            {
                                canusename = false;
                                break;
                            }
                        }
                        if (canusename)
                        {
                            listOfExpectedFileinfos = findFilesInPath(combinedCorePathPlusMore, "c", sourceCoreFoldersAreRecursive);
                            foreach (FileInfo sfile in listOfExpectedFileinfos)
                            {
                                if (skipIfCoreFileExistsInProject)
                                    if (sketch.IsFileNameInCurrentProject(sfile.Name))
                                        continue;
                                string newRootPath;
                                FoundFileWithRoot.TryGetValue(sfile.FullName, out newRootPath);
                                string newFilePart = sfile.FullName.Replace(newRootPath, "");

                                FileInfo newobjectname = new FileInfo(Path.Combine(coreFolder, newFilePart + ".o"));
                                listOfExpectedToBeThere.Add(newobjectname);
                                if (!newobjectname.Exists)
                                {
                                    canusename = false;
                                    break;
                                }
                            }
                        }
                        if (canusename)
                        {
                            listOfExpectedFileinfos = findFilesInPath(combinedCorePathPlusMore, "cpp", sourceCoreFoldersAreRecursive);
                            foreach (FileInfo sfile in listOfExpectedFileinfos)
                            {
                                if (skipIfCoreFileExistsInProject)
                                    if (sketch.IsFileNameInCurrentProject(sfile.Name))
                                        continue;
                                string newRootPath;
                                FoundFileWithRoot.TryGetValue(sfile.FullName, out newRootPath);
                                string newFilePart = sfile.FullName.Replace(newRootPath, "");

                                FileInfo newobjectname = new FileInfo(Path.Combine(coreFolder, newFilePart + ".o"));
                                listOfExpectedToBeThere.Add(newobjectname);
                                if (!newobjectname.Exists)
                                {
                                    canusename = false;
                                    break;
                                }
                            }
                        }
                        // The objects are added for linking only if all three groups passed.
                        // libsWereRecompiled set to true here means the core compile below is
                        // skipped.
                        if (canusename)
                        {
                            objectFiles.AddRange(listOfExpectedToBeThere);
                            libsWereRecompiled = true;
                        }
                    }
                    else
                    {
                        if (coreArchiveFileInfo.Exists)
                            libsWereRecompiled = true;
                    }

                }

                if (!libsWereRecompiled)
                {
                    // Full core compile. It runs in parallel when the editor requests it or when
                    // builder.core.parallel_build is "true".
                    bool useParallelBuild = editor.ParallelBuild;
                    if (boardPreferences.get("builder.core.parallel_build") == "true")
                        useParallelBuild = true;

                    List<FileInfo> allNewObjectFiles = new List<FileInfo>();
                    allNewObjectFiles.AddRange(compileFiles(
                        avrBasePath,
                        coreFolder,
                        varientIncludes,
                        findFilesInPath(combinedCorePathPlusMore, "S", sourceCoreFoldersAreRecursive),
                        findFilesInPath(combinedCorePathPlusMore, "c", sourceCoreFoldersAreRecursive),
                        findFilesInPath(combinedCorePathPlusMore, "cpp", sourceCoreFoldersAreRecursive),
                        boardPreferences, 
                        false,
                        skipIfCoreFileExistsInProject,
                        false,
                        useParallelBuild
                    ));

                    // For ide.appid arduino20x, the new objects are sorted by full path with
                    // ordinal comparison, so they are archived in a fixed, path-sorted order.
                    if (boardPreferences.get("ide.appid") == "arduino20x")
                        allNewObjectFiles = allNewObjectFiles.OrderBy(o=>o.FullName, StringComparer.Ordinal).ToList();

                    if (! SketchBase.IsBuilding)
                    {
                        return false;
                    }
                    if (hasCompileError)
                    {
                        editor.PostCompilerMessage("Error compiling core");
                        return false;
                    }

                    // Now create an archive file  .ar file
                    // for non cached object files used in the linker
                    if (boardPreferences.get("build.noarchive") == "true")
                    {
                        // With noarchive, the objects go straight to the link list. Otherwise each
                        // object is added to core.a with its own call: through recipe.ar.pattern
                        // with object_file set to that object, or through ar rcs "<core.a>"
                        // "<object>". hasCompileError is cleared first so only archive failures
                        // count.
                        objectFiles.AddRange(allNewObjectFiles);
                    }
                    else
                    {
                        List<string> arCommandStart = new List<string>();

                        if (boardPreferences.get("recipe.ar.pattern") == "")
                        {
                            arCommandStart.Add(boardPreferences.ar_BuilderLocation);
                            arCommandStart.Add("rcs");
                            arCommandStart.Add("\"" + coreArchive + "\"");
                        }
                        hasCompileError = false;

                        foreach (FileInfo objFile in allNewObjectFiles)
                        {
                            List<string> archieveCommandLine= new List<string>();
                            if (boardPreferences.get("recipe.ar.pattern") != "")
                            {
                                boardPreferences.put("object_file", objFile.FullName);

                                archieveCommandLine.AddRange(CompilerStringReplacer.formatAndSplit(boardPreferences.get("recipe.ar.pattern"), boardPreferences, true, false));
                            }
                            else
                            {
                                archieveCommandLine.AddRange(arCommandStart);
                                archieveCommandLine.Add("\"" + objFile.FullName + "\"");
                            }
                            if (!string.IsNullOrEmpty(boardPreferences.get("build.vm.extra_ar_flags")))
                                archieveCommandLine.Add(" " + boardPreferences.get("build.vm.extra_ar_flags"));

                            // Each archive command is tried up to five times (i from 0 to 4) with
                            // a 10 ms pause between attempts, and the error flag is cleared after
                            // each failed attempt. If the fifth attempt fails, the loop exits with
                            // the flag still set, the object loop stops, and the error path below
                            // clears core.a and fails the build.
                            for (int i =0 ; i < 5 ; i++ ) // retry untill virus checker lets us do what we want
                            {
                                try
                                {
                                    execAsynchronously(archieveCommandLine);
                                    if (!hasCompileError)
                                    {
                                        break;
                                    } 
                                }
                                catch (System.Exception)
                                {
                                }

                                if (i == 4)
                                {
                                    // we ignore the non comple bubble, and let other errors cause failure to build
                                    break;
                                }

                                if(verbose)
                                    editor.PostCompilerMessage(string.Format("INFO: Core archive (core.a) was locked by the virus checker. Retry {0}.", i));
                                System.Threading.Thread.Sleep(10);
                                hasCompileError = false;
                            }

                            // Cancelling while archiving leaves a partly written core.a, so
                            // clearInvalidCoreArchive discards it before returning.
                            if (!SketchBase.IsBuilding)
                            {
                                //don't care what we have got, its not any good cos we stopped it mid build
                                clearInvalidCoreArchive(boardPreferences);
                                return false;
                            }
                            if (hasCompileError)
                            {
                                break;
                            }
                        }
                    }
                }
                if (!SketchBase.IsBuilding)
                {
                    //don't care what we have got, its not any good cos we stopped it mid build
                    clearInvalidCoreArchive(boardPreferences);
                    return false;
                }
                // Reaching this point with hasCompileError set means archiving failed. The archive
                // is cleared so a partial core.a is not reused later.
                if (hasCompileError)
                {
                    clearInvalidCoreArchive(boardPreferences);
                    editor.PostCompilerMessage("Error creating archive. This is usually caused by a virus checker locking the archive file (core.a)");
                    editor.PostCompilerMessage("    note: The core.a file will now be invalid. Please click 'Build>Clean Solution' to reolve the issue.");
                    editor.PostCompilerMessage("          Please report this issue to https://support.example/forums. Let us know which virus checker and board you are using.");
                    return false;
                }
            }
            // give hooks an opportuninty to muck around with the .a archive as it builds
            runActions("hooks.core.postbuild");

            // Build_ExtraFlags_Type_Name labels the compiles that follow as library builds; it is
            // switched to project before the sketch sources.
            Build_ExtraFlags_Type_Name = @"library";

            if (boardPreferences.get("vm.runtime.compiler.showwarnings_library") == "true")
                boardPreferences.put("compiler.warning_flags", boardPreferences.get("compiler.warning_flags.more"));
            else
                boardPreferences.put("compiler.warning_flags", boardPreferences.get("compiler.warning_flags.none"));
            if (boardPreferences.get("compiler.warning_flags") == "")
                boardPreferences.put("compiler.warning_flags", "-w");

            // The library stage uses vm_all_includes, which has library paths but no core
            // includes. It runs between the library prebuild and postbuild hooks, each followed by
            // cancel and error checks.
            boardPreferences.put("includes", boardPreferences.get("vm_all_includes"));
            // standard Arduino IDE "hooks"
            runActions("hooks.libraries.prebuild");
            
            // Compile libraries 
            compileLibraries(libraryIncludes);
            if (! SketchBase.IsBuilding)
            {
                return false;
            }
            if (hasCompileError)
            {
                editor.PostCompilerMessage("Error compiling libraries");
                return false;
            }

            runActions("hooks.libraries.postbuild");

            if (! SketchBase.IsBuilding)
            {
                return false;
            }
            if (hasCompileError)
            {
                editor.PostCompilerMessage("Error compiling libraries");
                return false;
            }

            // were sketch and library object files all ready for linking?
            objectFilesLibs = objectFiles;
            // Core and library objects are moved to objectFilesLibs and objectFiles restarts
            // empty. Project objects therefore come first in the link order, and the moved objects
            // are appended after them.
            objectFiles = new List<FileInfo>();

            boardPreferences.put("includes", boardPreferences.get("vm_all_and_proj_includes"));

            // Project sources see core includes ahead of library includes.
            libraryIncludes.InsertRange(0,coreIncludes);

            

            // Project warnings default to compiler.warning_flags.default instead of .none, so
            // project code gets the platform's standard warnings.
            if (boardPreferences.get("vm.runtime.compiler.showwarnings") == "true")
                boardPreferences.put("compiler.warning_flags", boardPreferences.get("compiler.warning_flags.more"));
            else
                boardPreferences.put("compiler.warning_flags", boardPreferences.get("compiler.warning_flags.default"));
            if (boardPreferences.get("compiler.warning_flags") == "")
                boardPreferences.put("compiler.warning_flags", "-w");

            if (boardPreferences.get("vm.run_sketch_prebuild_before_build") != "true")
            {
                // as atmel studio can rerun this twice on build file in project, we add option to run manually elsewher
                runActions("hooks.sketch.prebuild");
            }
         
            
            // Project cache key: a dummy compile command with the full include list, cut one
            // character before -DVM_DEBUG so that everything from there on does not affect the
            // key. For example, "gcc -Os -DVM_DEBUG -x" becomes "gcc -Os". The key is then
            // normalized twice and compared with .vm_sys\VMB_Project.Cache.txt. A difference
            // clears skipExistingCompiledProjectSources and saves the new key.
            string cmdstring= "";
            try
            {
                cmdstring =string.Join(" ", getCommandCompilerCPP("c:\tooltestpath", libraryIncludes, "dummy_for_cache.cpp", "dummy_for_cache.cpp.o", boardPreferences));
                if (cmdstring.IndexOf("-DVM_DEBUG") > -1)
                {
                    cmdstring = cmdstring.Substring(0, cmdstring.IndexOf("-DVM_DEBUG") - 1);
                }
                cmdstring = dummyCompilerMakeCachableTest(cmdstring);
                cmdstring = NormalizeGccDiscoveryCacheKeyInput(cmdstring);
                string projdummy_for_cache = cmdstring;
                if (!String.IsNullOrEmpty(projdummy_for_cache))
                {
                    string lastCoreCommline = "";
                    string core_filename = buildPath + @"\.vm_sys\VMB_Project.Cache.txt";

                    // load options file
                    try
                    {
                        if (System.IO.File.Exists(core_filename))
                            lastCoreCommline = System.IO.File.ReadAllText(core_filename);
                    }
                    catch (System.Exception)
                    {

                    }
                    // force rebuild if the options have changed
                    if (projdummy_for_cache.Trim() != lastCoreCommline.Trim())
                    {
                        skipExistingCompiledProjectSources = false;
                        try
                        {
                            System.IO.File.WriteAllText(core_filename, projdummy_for_cache);
                        }
                        catch
                        {
                        }
                    }
                }
            }
            catch
            {
            }



            // phew, now we can do all the main sketch cpp file
            Build_ExtraFlags_Type_Name = @"project";
            if (verbose) PostProgressStageMessage("Building project code ...");
            showIDEBuildProgress("Compiling project code", new object[] { primaryClassName });

            // When ide.actions_result_in_inocpp is "true" and both files exist, <name>.ino.cpp
            // takes the place of <name>.cpp, and the old .cpp is kept as .cpp.ignore. Any earlier
            // .ignore file is deleted first so the Move does not fail. For example, Blink.ino.cpp
            // becomes Blink.cpp.
            string replaceFile1 = Path.Combine(buildPath, sketch.getName() + ".cpp");
            string replaceFile2 = Path.Combine(buildPath, sketch.getName() + ".ino.cpp");
            if (boardPreferences.get("ide.actions_result_in_inocpp") == "true")
            {
                // invert this name for arudinoops, we copy it over later

                try
                {
                    if (System.IO.File.Exists(replaceFile2) && System.IO.File.Exists(replaceFile1))
                    {
                        System.IO.File.Delete(replaceFile1 + ".ignore");
                        System.IO.File.Move(replaceFile1, replaceFile1 + ".ignore");
                        System.IO.File.Move(replaceFile2, replaceFile1);
                    }
                }
                catch { }
            }

            // Two project modes. With a file-list override, unless compile_files_on_disk is
            // "true", the ino cpp is compiled first and then the listed files, directory by
            // directory. Otherwise every .S, .c and .cpp directly in the build folder is compiled,
            // plus everything under build\src if that folder exists.
            if (editor.Sketch.HasFileListOverride
            && boardPreferences.get("vm.runtime.compiler.compile_files_on_disk") != "true"
            )
            {
                List<FileInfo> inofilelist = new List<FileInfo>();
                inofilelist.Add(new FileInfo(Path.Combine(boardPreferences.get("vm.sketch_source_path"), editor.boardPreferences.get("vm.sketch_ino_cpp_name"))));
                // The ino cpp object goes to the front of objectFiles. A compile error here stops
                // the build only when StopOnError is set; otherwise the per-directory compiles
                // still run and the check after them decides.
                objectFiles.InsertRange(0,compileFiles(
                    avrBasePath,
                    buildPath,
                    libraryIncludes,
                    (new List<FileInfo>()).ToArray(),
                    (new List<FileInfo>()).ToArray(),
                    (inofilelist).ToArray(),
                    boardPreferences
                ));
                if (! SketchBase.IsBuilding)
                {
                    return false;
                }
                if (StopOnError && hasCompileError)
                {
                    editor.PostCompilerMessage("Error compiling .ino project source");
                    return false;
                }

                bool foundMain = false;
                // put the list of sketch source cpp code into its own list so we can control its build
                // the sketchSourceFilesList does not contain the ino
                foreach (KeyValuePair<string, List<FileInfo>> keyValuePair in editor.Sketch.SketchFilesGroupedByDirectory(includesGotTrimed))
                {
                    string sketchFileDirectoryFullname = keyValuePair.Key;

                    if (boardPreferences.get("vm.runtime.compiler.shared_project_paths") != "")
                    {
                        string[] sharedProjectPaths = boardPreferences.get("vm.runtime.compiler.shared_project_paths").Split(';');
                         foreach(string sharedProjectPath in sharedProjectPaths)
                         {
                             if (string.IsNullOrEmpty(sharedProjectPath)) continue;
                             if (sketchFileDirectoryFullname.IndexOf(sharedProjectPath) == 0)
                             {
                                 sketchFileDirectoryFullname = sketchFileDirectoryFullname.Replace(sharedProjectPath, buildPath);
                             }
                         }
                    }
                    List<FileInfo> fileList_cpp = new List<FileInfo>();
                    List<FileInfo> fileList_c = new List<FileInfo>();
                    List<FileInfo> fileList_s = new List<FileInfo>();

                    foreach (FileInfo file in keyValuePair.Value)
                    {
                        // A main.cpp anywhere sets foundMain. The ino cpp is skipped because it
                        // was compiled above. .cpp and .c match in any case, but only an exact
                        // ".S" counts as assembler. Each FileInfo is rebuilt under the possibly
                        // remapped directory.
                        if (file.Name.ToLower() == "main.cpp")
                        {
                            foundMain = true;
                        }

                        if (file.Name.ToLower() == editor.boardPreferences.get("vm.sketch_ino_cpp_name").ToLower())
                        {
                            continue;
                        }

                        {
                            FileInfo info = new FileInfo(Path.Combine(sketchFileDirectoryFullname, file.Name));
                            if (file.Extension.ToLower() == ".cpp")
                                fileList_cpp.Add(info);

                            if (file.Extension.ToLower() == ".c")
                                fileList_c.Add(info);

                            if (file.Extension == ".S")
                                fileList_s.Add(info);                           
                        }
                    }
                    // Chooses the output folder. Directories outside both the sketch folder and
                    // the build folder compile into buildPath. Inside directories, when the build
                    // folder is not within the sketch folder, have the sketch path mapped to
                    // buildPath: C:\s\lib with sketch C:\s and build C:\b compiles into C:\b\lib.
                    // Output equal to the sketch folder is refused, which keeps objects out of the
                    // project sources.
                    string sketchBuildPath = buildPath;

                    // Is this sketch sourece folder and not a third party one
                    if (sketchFileDirectoryFullname.IndexOf(editor.SketchPath) == -1
                    && sketchFileDirectoryFullname.IndexOf(buildPath) == -1
                    )
                    {
                        // create our build folder
                        if (!Directory.Exists(sketchBuildPath))
                        {
                            Directory.CreateDirectory(sketchBuildPath);
                        }
                        // else leave sketchBuildPath unchanged
                    }
                    else
                    {
                        if (buildPath.ToLower().IndexOf(editor.SketchPath.ToLower()) == -1)
                        {
                            sketchBuildPath = sketchFileDirectoryFullname.Replace(editor.SketchPath, buildPath);
                        }
                    }
                    if (sketchBuildPath.ToLower() == editor.SketchPath.ToLower())
                    {
                        editor.PostBuilderMessage("Error: The build path equated to the project source path. That is not allowed. Please review the intermediate build path in project properties or switch off build in project intermediate");
                        return false;
                    }
                    // With no project main.cpp, ide.actions_result_in_maincpp "true" adds
                    // buildPath\main.cpp when a hook has produced it. foundMain is not reset for
                    // each directory, so once a main.cpp has been seen, later directories skip
                    // this step.
                    if (!foundMain )          
                    {
                        if (boardPreferences.get("ide.actions_result_in_maincpp") == "true")
                        {
                            //invert this name for arudinoops, we copy it over later
                            string mainFileSrc = Path.Combine(buildPath, "main.cpp");
                            if (File.Exists(mainFileSrc))
                                fileList_cpp.Add(new FileInfo(mainFileSrc));
                        }
                    }

                    objectFiles.AddRange(compileFiles(
                        avrBasePath,
                        sketchBuildPath,
                        libraryIncludes,
                        fileList_s.ToArray(),
                        fileList_c.ToArray(),
                        fileList_cpp.ToArray(),
                        boardPreferences
                        )
                      );
                }
                if (!SketchBase.IsBuilding)
                {
                    return false;
                }
                if (hasCompileError)
                {
                    editor.PostCompilerMessage("Error compiling project sources");
                    return false;
                }
            }
            else
            {
                // ok , we are using .ino
                objectFiles.AddRange(compileFiles(
                    avrBasePath,
                    buildPath,
                    libraryIncludes,
                     findFilesInPath(buildPath, "S", false),
                    findFilesInPath(buildPath, "c", false),
                    findFilesInPath(buildPath, "cpp", false),
                    boardPreferences,
                    false,
                    false ,
                    true,  // always allow
                    false
                ));
                // The non-recursive build-folder compile is checked for cancellation and errors
                // before the src subfolder is compiled.
                if (! SketchBase.IsBuilding)
                {
                    return false;
                }
                if (hasCompileError)
                {
                    editor.PostCompilerMessage("Error compiling sketch sources");
                    return false;
                }
                // ok , we are using .ino
                if (Directory.Exists(buildPath+"\\src"))
                {
                    // Sources under build\src are searched recursively and compiled with the build
                    // folder as the output root.
                    objectFiles.AddRange(compileFiles(
                        avrBasePath,
                        buildPath ,
                        libraryIncludes,
                        findFilesInPath(buildPath+"\\src", "S", true),
                        findFilesInPath(buildPath + "\\src", "c", true),
                        findFilesInPath(buildPath + "\\src", "cpp", true),
                        boardPreferences,
                        false,
                        false,
                        true,  // always allow
                        false
                    ));
                }
                if (!SketchBase.IsBuilding)
                {
                    return false;
                }
                if (hasCompileError)
                {
                    editor.PostCompilerMessage("Error compiling sketch sources");
                    return false;
                }
            }

            // Link order: project objects, then core and library objects, then the variant objects
            // kept in objectFilesSketchOldFiles.
            objectFiles.AddRange(objectFilesLibs);
            runActions("hooks.sketch.postbuild");

            if (objectFilesSketchOldFiles != null && objectFilesSketchOldFiles.Count > 0)
                objectFiles.AddRange(objectFilesSketchOldFiles);

            showIDEBuildProgress("Linking", new object[] { primaryClassName });
            if (verbose) PostProgressStageMessage("Linking it all together ...");

            bool linkerExtraOptions = false;
            string extraLinkerOptions = boardPreferences.get("build.default.link.options");

            runActions("hooks.linking.prelink");

            // SwitchArchiveObjectFilesForLinkIfRequired returns a list. If it is not the same
            // instance as objectFiles, the object list is wrapped in -Wl,--whole-archive and
            // -Wl,--no-whole-archive so every member of the included archives is linked.
            List<FileInfo> fixedupobjectFiles = SwitchArchiveObjectFilesForLinkIfRequired(objectFiles);
            
            string wholeArchiveStart="";
            string wholeArchiveEnd = "";

            if (!object.ReferenceEquals(fixedupobjectFiles, objectFiles))
            {
                wholeArchiveStart = " -Wl,--whole-archive ";
                wholeArchiveEnd = " -Wl,--no-whole-archive ";
                objectFiles=fixedupobjectFiles;
            }


            // The working directory becomes the build folder because object_files below lists
            // paths relative to it. SOURCE_FILE variables are cleared so link tools do not see the
            // last compiled file.
            Directory.SetCurrentDirectory(buildPath);

            Environment.SetEnvironmentVariable("SKETCH", primaryClassName, EnvironmentVariableTarget.Process);
            Environment.SetEnvironmentVariable("SOURCE_FILE", null, EnvironmentVariableTarget.Process);
            Environment.SetEnvironmentVariable("SOURCE_FILE_W_EXT", null, EnvironmentVariableTarget.Process);
            Environment.SetEnvironmentVariable("SOURCE_BUILD_PATH", buildPath, EnvironmentVariableTarget.Process);


            boardPreferences.put("archive_file", "core.a");
            // When a shared cached core was used, its core.a is copied into the build folder,
            // where archive_file_path points for the link. This copy is deleted again after
            // linking.
            if (boardPreferences.get("build.path_core_cached_root") !="")
            {
                string desiredcoreArchieFile = Path.Combine(boardPreferences.get("build.path_core_cached_root"), boardPreferences.get("archive_file"));
                string coreArchieFile = Path.Combine(buildPath, boardPreferences.get("archive_file"));
                try
                {
                    if (System.IO.File.Exists( desiredcoreArchieFile ))
                    {
                        if (verbose)
                        {
                            editor.PostBuilderMessage("# Coping cached core " + desiredcoreArchieFile +" to " + coreArchieFile);
                            editor.PostBuilderMessage("");
                        }
                        System.IO.File.Copy(desiredcoreArchieFile, coreArchieFile, true);
                    }

                }
                catch
                {
                }
            }
            StringWriter str_objs_temp = new System.IO.StringWriter();
            if (wholeArchiveStart != "")
            {
                str_objs_temp.Write(wholeArchiveStart);
            }

            foreach (FileInfo oo in objectFiles)
            {
                // object_files quotes each object with the build folder prefix removed; for
                // example, C:\b\Blink.cpp.o becomes "Blink.cpp.o". Objects outside the build
                // folder keep their full paths. Recipes refer to this value as {object_files}.
                str_objs_temp.Write(" \"" + oo.FullName.Replace(buildPath + "\\", "") + "\" ");
            }
            if (wholeArchiveEnd != "")
            {
                str_objs_temp.Write(wholeArchiveEnd);
            }

            boardPreferences.put("archive_file_path", Path.Combine(buildPath, boardPreferences.get("archive_file")));

            boardPreferences.put("object_files", str_objs_temp.ToString());

            List<string> result = new List<string>();
            // The link command starts with the linker path. If build.default.link.options is set,
            // the command is the merged extra options, warning flags, full object paths, core.a
            // (unless noarchive or nocore) and -lm. Otherwise recipe.c.combine.pattern replaces
            // the whole list, including the linker path. Without that recipe, a default command
            // with -Os, --gc-sections, the MCU flag, -L for the build folder and -o <project>.elf
            // is built.
            result.Add(boardPreferences.link_CompilerLocation);

            if (extraLinkerOptions != "") linkerExtraOptions = true;
            

            if (linkerExtraOptions)
            {
                result.Add(mergeOptionsVars(extraLinkerOptions));

                    // The warnings-on flags are used when verbose, global verbose warnings or
                    // showwarnings is "true"; otherwise the warnings-off key is used. An empty
                    // value adds nothing.
                    string warningsKey = "build.default.build.warnings.on";
                    if (verbose || SketchBase.GlobalProperties.CompilerVerboseWarnings || boardPreferences.get("vm.runtime.compiler.showwarnings") == "true")
                    {
                    }
                    else
                    {
                        warningsKey = "build.default.build.warnings.off";
                    }

                    if (boardPreferences.get(warningsKey) != "")
                        result.Add(boardPreferences.get(warningsKey));

                foreach (FileInfo obj in objectFiles)
                {
                    result.Add(" \"" + obj.FullName + @""" ");
                }
                if (boardPreferences.get("build.noarchive") != "true"
                 && boardPreferences.get("build.nocore") != "true"
                )
                    result.Add(@" """ + coreArchive + @""" ");

                result.Add("-lm");
            }
            else
            {
                if (boardPreferences.get("recipe.c.combine.pattern") != "")
                {
                    result.Clear();
                    result.InsertRange(0, CompilerStringReplacer.formatAndSplit(boardPreferences.get("recipe.c.combine.pattern"), boardPreferences, true, false));
                }
                else
                {
                    result.Add("-Os");
                    result.Add("-Wl,--gc-sections");
                    result.Add(boardPreferences.BuilderMcuString);
                    result.Add("-L\"" + buildPath + "\"");
                    result.Add("-o");
                    
                    result.Add("\"" + Path.Combine(buildPath, boardPreferences.get("build.project_name")) + ".elf" + "\"");

                    foreach (FileInfo obj in objectFiles)
                    {
                        result.Add("\"" + obj.FullName + "\"");
                    }
                    if (boardPreferences.get("build.noarchive") != "true"
                        && boardPreferences.get("build.nocore") != "true"
                    )
                        result.Add("\"" + coreArchive + "\"");

                    string additionalobjs = boardPreferences.AdditionalBuildLinkerObjectsString;
                    if (!string.IsNullOrEmpty(additionalobjs)) result.Add(additionalobjs);

                    result.Add("-lm");
                }
            }

            // Extra linker options, library ldflags (when vm.build.use_lib_linker_more_flags is
            // "true"), a linker script option and build.vm.extra_c_elf_flags are appended to every
            // command shape, after the recipe's own arguments.
            string hi = boardPreferences.AdditionalBuildLinkerOptionsString;

            if (hi != "") result.Add(mergeOptionsVars(hi));


            if (boardPreferences.get("vm.build.use_lib_linker_more_flags") == "true")
            {
                string combinedlib = boardPreferences.get("vm.build_more.ldflags");
                if (!string.IsNullOrEmpty(combinedlib))
                {
                    result.Add(mergeOptionsVars(combinedlib));
                }
            }

            if (boardPreferences.BuilderLinkerScriptOption != "")
            {
                result.Add(mergeOptionsVars(boardPreferences.BuilderLinkerScriptOption));
            }

            if (!string.IsNullOrEmpty(boardPreferences.get("build.vm.extra_c_elf_flags")))
                result.Add(" " + boardPreferences.get("build.vm.extra_c_elf_flags"));

            // The linker runs with the build folder as the working directory. A cancelled build
            // returns false before the error check. On a link error, the gcc -E temp files are
            // cleared if configured, and the board's display name is reported.
            execAsynchronously(result, buildPath);
            if (! SketchBase.IsBuilding)
            {
                return false;
            }
            else if (hasCompileError)
            {
                try
                {
                    if (boardPreferences.get("vm.settings.gcc-e.clear-cache-on-compiler-error") == "true")
                    {
                        ClearGccE_TempFiles();
                    }
                }
                catch { }
                editor.PostCompilerMessage(string.Format("\r\nError linking for board {0}",boardPreferences.BoardDescPretty ));
                return false;
            }

            // we may have run a hex patch script
            try
            {
                // When build.elfpatch is set, the ELF patch recipe runs after linking; its errors
                // are ignored.
                if (boardPreferences.get("build.elfpatch") != "")
                {
                    runRecipe("recipe.elfpatch.pattern",null);
                }
            }
            catch
            {
            }

            runActions("hooks.linking.postlink");

            if (! SketchBase.IsBuilding)
            {
                return false;
            }

            // The copy of the shared core.a in the build folder is removed after linking; the
            // cached original stays in the shared folder.
            if (boardPreferences.get("build.path_core_cached_root") != "")
            {
                // try to delete it
                try
                {
                    System.IO.File.Delete(boardPreferences.get("archive_file_path"));
                }
                catch
                {
                }
            }

            MCUPreferencesMap tempMap = boardPreferences.createSubTree("recipe.objcopy");
            // The "Creating final output" progress appears only in verbose mode, and only when the
            // platform defines a cpp recipe, objcopy recipes or a combine recipe.
            if ((boardPreferences.get("recipe.cpp.o.pattern") != "" || tempMap.Count > 0)
                || boardPreferences.get("recipe.c.combine.pattern") != "")
                if (verbose)
                {
                    showIDEBuildProgress("Creating final output", new object[] { primaryClassName });
                }
            runActions("hooks.objcopy.preobjcopy");

            if (! SketchBase.IsBuilding)
            {
                return false;
            }

            // If any recipe.objcopy.* key exists, runObjCopyActions produces the outputs; only
            // when there are none are the built-in bin, eep and hex steps used.
            bool use_default_objcopy_recipe = false;
            if (tempMap.Count > 0)
            {
                use_default_objcopy_recipe = false;
            }
            else
            {
                use_default_objcopy_recipe = true;
            }

            if (!use_default_objcopy_recipe)
            {
                runObjCopyActions("recipe.objcopy");
            }


            if (use_default_objcopy_recipe)
            {

                // A .bin is made only when a bin recipe exists; build.vm.extra_elf2hex_flags is
                // appended when set.
                if (boardPreferences.ContainsKey("recipe.objcopy.bin.pattern"))
                {
                    List<string> binCommand = new List<string>();       
                    string theRecp = boardPreferences.get("recipe.objcopy.bin.pattern");
                    {
                        binCommand.Clear();
                        binCommand.AddRange(CompilerStringReplacer.formatAndSplit(theRecp, boardPreferences, true, false));
                    }
                    if (binCommand.Count > 0)
                    {
                        if (!string.IsNullOrEmpty(boardPreferences.get("build.vm.extra_elf2hex_flags")))
                            binCommand.Add(" " + boardPreferences.get("build.vm.extra_elf2hex_flags"));
                        execAsynchronously(binCommand);
                        if (! SketchBase.IsBuilding)
                        {
                            return false;
                        }
                        if (hasCompileError)
                        {
                            editor.PostCompilerMessage("Error creating .bin");
                            return false;
                        }
                    }
                }
                // A platform with a combine recipe but no eep recipe gets an empty one. A platform
                // with a cpp recipe and an empty eep recipe gets build.noeep, so no eep step runs
                // for it and the built-in eep command is not used.
                if (boardPreferences.get("recipe.c.combine.pattern") != ""
                && !boardPreferences.ContainsKey("recipe.objcopy.eep.pattern"))
                {
                    boardPreferences.put("recipe.objcopy.eep.pattern", "", true);
                }
                if (boardPreferences.get("recipe.cpp.o.pattern") != ""
                    && boardPreferences.get("recipe.objcopy.eep.pattern") == "")
                {
                    boardPreferences.put("build.noeep", "true");
                }

                if (boardPreferences.get("build.noeep") != "true")
                {
                    List<string> eepCommand = new List<string>();
                    if (boardPreferences.ContainsKey("recipe.objcopy.eep.pattern"))
                    {
                        eepCommand.Clear();
                        if (boardPreferences.get("recipe.objcopy.eep.pattern") != "")
                            eepCommand.AddRange(CompilerStringReplacer.formatAndSplit(boardPreferences.get("recipe.objcopy.eep.pattern"), boardPreferences, true, false));
                    }
                    else
                    {
                        // Builds the default eep command: objcopy -O ihex -j .eeprom
                        // --set-section-flags=.eeprom=alloc,load --no-change-warnings
                        // --change-section-lma .eeprom=0 "<project>.elf" "<project>.eep". Trace:
                        // the three Adds give [objcopy, -O, -R], Insert(2, "ihex") gives [objcopy,
                        // -O, ihex, -R], and writing index 3 turns -R into -j.
                        eepCommand.Add(boardPreferences.objcopy_BuilderLocation);
                        eepCommand.Add("-O");
                        eepCommand.Add("-R");
                        eepCommand.Insert(2, "ihex");
                        eepCommand[3] = "-j";
                        eepCommand.Add(".eeprom");
                        eepCommand.Add("--set-section-flags=.eeprom=alloc,load");
                        eepCommand.Add("--no-change-warnings");
                        eepCommand.Add("--change-section-lma");
                        eepCommand.Add(".eeprom=0");
                        eepCommand.Add(@"""" + Path.Combine(buildPath, boardPreferences.get("build.project_name")) + @".elf""");
                        eepCommand.Add(@"""" + Path.Combine(buildPath, boardPreferences.get("build.project_name")) + @".eep""");
                    }
                    if (eepCommand.Count > 0)
                    {
                        if (!string.IsNullOrEmpty(boardPreferences.get("build.vm.extra_eep_flags")))
                            eepCommand.Add(" " + boardPreferences.get("build.vm.extra_eep_flags"));
                        execAsynchronously(eepCommand);
                    }
                    if (! SketchBase.IsBuilding)
                    {
                        return false;
                    }
                    if (hasCompileError)
                    {
                        editor.PostCompilerMessage("Error creating .eep");
                        return false;
                    }
                }
                // The hex rule matches the eep one: a cpp recipe with an empty hex recipe sets
                // build.nohex. The built-in hex command is used only when no bin recipe exists. It
                // reads objcopy -O ihex -R .eeprom "<project>.elf" "<project>.hex": Insert(2,
                // "ihex") turns [objcopy, -O, -R] into [objcopy, -O, ihex, -R], so the EEPROM
                // section is left out.
                if (boardPreferences.get("recipe.cpp.o.pattern") != ""
                    && boardPreferences.get("recipe.objcopy.hex.pattern") == "")
                {
                    boardPreferences.put("build.nohex", "true");
                }
                if (boardPreferences.get("build.nohex") != "true")
                {
                    List<string> hexCommand = new List<string>();
                    if (boardPreferences.ContainsKey("recipe.objcopy.hex.pattern"))
                    {
                        string theRecp = boardPreferences.get("recipe.objcopy.hex.pattern");
                        hexCommand.Clear();
                        if (theRecp != "")
                            hexCommand.AddRange(CompilerStringReplacer.formatAndSplit(theRecp, boardPreferences , true,false));
                    }
                    else
                    {
                        if (!boardPreferences.ContainsKey("recipe.objcopy.bin.pattern"))
                        {
                            hexCommand.Add(boardPreferences.objcopy_BuilderLocation);
                            hexCommand.Add("-O");
                            hexCommand.Add("-R");
                            hexCommand.Insert(2, "ihex");
                            hexCommand.Add(".eeprom");
                            hexCommand.Add(@"""" + Path.Combine(buildPath, boardPreferences.get("build.project_name")) + @".elf""");
                            hexCommand.Add("\"" + Path.Combine(buildPath, boardPreferences.get("build.project_name")) + ".hex\"");
                        }
                    }
                    if (hexCommand.Count > 0)
                    {
                        if (!string.IsNullOrEmpty(boardPreferences.get("build.vm.extra_elf2hex_flags")))
                            hexCommand.Add(" " + boardPreferences.get("build.vm.extra_elf2hex_flags"));
                        execAsynchronously(hexCommand);
                    }
                    if (! SketchBase.IsBuilding)
                    {
                        return false;
                    }
                    if (hasCompileError)
                    {
                        editor.PostCompilerMessage("Error creating .hex");
                        return false;
                    }
                }
            }

            runActions("hooks.objcopy.postobjcopy");
            if (! SketchBase.IsBuilding)
            {
                return false;
            }
            // An error from the post-objcopy hook is reported but does not fail the build.
            if (hasCompileError)
            {
                editor.PostCompilerMessage("Error running 'hooks.objcopy.postobjcopy'");
            }

            // this should go in definitions on a per board basis
            // specifically for beaglebone
            string postCompileScriptExe = boardPreferences.BuilderPostCompilScriptEXE;
            // When a post-compile executable is configured, it receives -board, -tools, -path and
            // -file (the project name); its result is not checked.
            if (postCompileScriptExe != "")
            {
                List<string> blist = new List<string>();
                blist.Add(postCompileScriptExe);
                blist.Add(@"-board=" + boardPreferences.BoardName);
                blist.Add(@"-tools=""" + boardPreferences.ToolsBasePath + "\"");
                blist.Add(@"-path=""" + buildPath + "\"");
                blist.Add(@"-file=" + boardPreferences.get("build.project_name"));
                execAsynchronously(blist);
            }
            if (! SketchBase.IsBuilding)
            {
                return false;
            }
            try
            {
                // board.buildinfo in the build folder records every resolved board preference
                // after the build; write errors are ignored.
                String postbuildCommand = Path.Combine(buildPath, "board.buildinfo");
                System.IO.File.WriteAllText(postbuildCommand, boardPreferences.ToString(true));
            }
            catch (System.Exception)
            {
            }
            if (! SketchBase.IsBuilding)
            {
                return false;
            }
            editor.PostCompilerMessage(" ");

            runActions("hooks.postbuild");

            if (! SketchBase.IsBuilding)
            {
                return false;
            }


            DateTime end = DateTime.Now;
            TimeSpan ts = end - start;


            // With nosize set, only the elapsed time is reported, formatted to two decimals (3.256
            // s shows as "3.26 secs"). Otherwise sketch.size reports program size. If that call
            // throws and SizeToLargeError is set, the build fails with that message; the data-size
            // report works the same way with MemoryToLargeError.
            if (boardPreferences.get("build.nosize") == "true"
                || boardPreferences.get("vm.build.nosize") == "true"
                )
            {
                showIDEBuildProgress("Complete", new object[] { primaryClassName });

                string s = "Build complete (" + string.Format("{0:0.00}", ts.TotalSeconds) + " secs)";
                editor.PostStatusNotificationMessage(s);
            }
            else
            {
                try
                {
                    // sometimes they change the memory types ....
                    try
                    {
                        ProgramSizeInfo = sketch.size(buildPath, boardPreferences.get("build.project_name"), editor);
                        string timeMsg = " (" + string.Format("{0:0.00}", ts.TotalSeconds) + " secs)";
                        editor.PostStatusNotificationMessage(ProgramSizeInfo + timeMsg);
                    }
                    catch (System.Exception)
                    {
                        if (! string.IsNullOrEmpty(sketch.SizeToLargeError))
                        {
                            RunnerException sizeToBigExeption = new RunnerException(sketch.SizeToLargeError);
                            editor.PostUploaderExceptionMessage(sketch.SizeToLargeError, sizeToBigExeption);
                            return false;
                        }

                    }
                    try
                    {
                        if (sketch.dataSizeInfo != "")
                            editor.PostStatusNotificationMessage(sketch.dataSizeInfo);
                    }
                    catch (System.Exception)
                    {
                        if (! string.IsNullOrEmpty(sketch.MemoryToLargeError))
                        {
                            RunnerException sizeToBigExeption = new RunnerException(sketch.MemoryToLargeError);
                            editor.PostUploaderExceptionMessage(sketch.MemoryToLargeError, sizeToBigExeption);
                            return false;
                        }
                    }
                    editor.PostStatusNotificationMessage(" ");

                    // Optional reports driven by compile properties. ReportDetailedMemoryUsage
                    // prints ELF size with -C --mcu=<build.mcu> and then HEX size.
                    // ReportDisassembledView creates a disassembly view, with switches defaulting
                    // to " -h -S -l". Their failures are posted or ignored and do not fail the
                    // build.
                    if (_sketch.ProgramSettings != null)
                    {
                        try
                        {
                            if (_sketch.ProgramSettings.GetCompileProperty("ReportDetailedMemoryUsage") == "1")
                            {
                                ProgramSizeInfo = sketch.sizeELF(buildPath, boardPreferences.get("build.project_name"), "-C --mcu=" + boardPreferences.get("build.mcu"), editor);
                                editor.PostStatusNotificationMessage(Environment.NewLine+ ProgramSizeInfo.Trim());
                                ProgramSizeInfo = sketch.sizeHEX(buildPath, boardPreferences.get("build.project_name"), editor);
                                editor.PostStatusNotificationMessage(Environment.NewLine + ProgramSizeInfo.Trim()+Environment.NewLine);
                            }
                        }
                        catch
                        {
                        }
                        try
                        {
                            if (_sketch.ProgramSettings.GetCompileProperty("ReportDisassembledView") == "1")
                            {
                                string disassemblerSwitches = _sketch.ProgramSettings.GetCompileProperty("ReportDisassemblySwitches");
                                if (disassemblerSwitches == "")
                                    disassemblerSwitches = " -h -S -l";
                                try
                                {
                                    editor.PostCompilerMessage("Creating disassembled view");
                                    DisassemblyView dv = new DisassemblyView(buildPath, boardPreferences.get("build.project_name"), disassemblerSwitches, boardPreferences);
                                    string outputFileLink;
                                    string s = dv.getView(out outputFileLink);
                                    convertPathsToSketchPaths(s);
                                    editor.PostCompilerMessage("\tDisassembled view creation complete");
                                    editor.PostCompilerMessage("\tSwitch to the Output > Disassembly Window Or Open the Output File: " + outputFileLink);
                                }
                                catch (Exception e)
                                {
                                    editor.PostStatusNotificationMessage("Disassembly Error:" + e.ToString());
                                }
                            }
                        }
                        catch
                        {
                        }
                    }
                }
                catch (System.Exception o)
                {
                    // Any other exception while reporting size runs hooks.errorbuild and fails the
                    // build with the exception's message.
                    try
                    {
                        runActions("hooks.errorbuild");
                    }
                    catch
                    { 
                    }
                    editor.PostStatusNotificationMessage(o.Message);
                    return false;
                }
            }
            if (! SketchBase.IsBuilding)
            {
                return false;
            }

            // try and create a bootloader merged file if required
            try
            {
                // The bootloader merge step receives the sketch name followed by "ino"; only
                // IOExceptions from it are swallowed.
                mergeSketchWithBootloaderIfAppropriate(sketch.getName() + @"ino");
            }
            catch (System.IO.IOException)
            {

            }
            if (! SketchBase.IsBuilding)
            {
                return false;
            }
            // When vm.build.export_binary is "true", the build output is saved to the project
            // folder between the savehex hooks. For ide.appid arduino20x the Arduino 2.x saver is
            // used.
            if (boardPreferences.get("vm.build.export_binary") == "true")
            {
                runActions("hooks.savehex.presavehex");
                if (boardPreferences.get("ide.appid") == "arduino20x")
                    SaveHexToProjectFolderArduino2x();
                else
                    SaveHexToProjectFolder();
                runActions("hooks.savehex.postsavehex");
            }
            // Debug builds run the soft-debugger hook, then either the web debugger hook or the
            // standard debugger hook, depending on vm.build.export_web_debugger.
            if (isDebug)
            {
                runActions("hooks.vmpostbuild.soft_debugger");
                if (boardPreferences.get("vm.build.export_web_debugger") == "true")
                {
                    runActions("hooks.vmpostbuild.vm_web_debugger");
                }
                else
                {
                    runActions("hooks.vmpostbuild.standard_debugger");
                }
            }
            // Deep search tips are shown only on success, because every failure path returns
            // earlier.
            ShowDeepSearchAssistantTips ();
            return true;
        }
    }
}
