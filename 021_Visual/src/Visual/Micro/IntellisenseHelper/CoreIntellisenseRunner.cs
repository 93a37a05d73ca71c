/*
 * Builds intellisense data for a board (compiler executables and arguments, preprocessor defines,
 * include paths and language standards) by running the board's GCC preprocessor recipe on a dummy
 * source file with -v and -dM and parsing what it prints. GetCompilerRawInfoForIntellisense is the
 * entry point: it gathers extra compiler flags and passes them to
 * CompileRecipeCaptureResultForIntellisense. That method composes the command and hashes it to
 * pick a cache folder under the build path. It then either reuses a cached result or writes a
 * batch file, runs it through execAsynchronouslyCaptureOutputForIntellisense with stdout and
 * stderr sent to files, and parses those files. Results are also published to the editor's board
 * preferences under vm.intelli.gcc.* and saved as indented JSON, and one target platform skips the
 * compiler entirely with fixed values.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text;
using System.Threading;
using Visual.Micro.TorneZaAPI;
using Visual.Micro.Utils;
using Visual.Micro.McuUtils.MicroIO;
using Newtonsoft.Json;

namespace Visual.Micro.IntellisenseHelper
{
    //
    // This class provides code to extract compiler preprocessor and include paths for all platforms.
    //
    public static class CoreIntellisenseRunner
    {
        /// <summary>
        /// Appended to the command text before hashing, so changing this value gives every command
        /// a new cache folder and forces the compiler to run again.
        /// </summary>
        private const string INTELLI_VER = "11";

        //
        // This will trigger build of the intellisense info
        // then yied the results.
        //
        private static CoreIntellisenseInfo CompileRecipeCaptureResultForIntellisense(FileInfo codeFile,
                                                                                      MCUPreferencesMap boardPreferences,
                                                                                      List<string> includePaths,
                                                                                      List<string> extraCmdParams, SketchBuilder lsketch)
        {
            // When the board has no preprocessor-macros recipe, one is derived from the C++
            // compile pattern and stored back into boardPreferences. If either the compile pattern
            // or preproc.macros.flags is empty, the method returns null and produces no info.
            string recipe = boardPreferences.get("recipe.preproc.macros");
            if (string.IsNullOrEmpty(recipe))
            {
                if (boardPreferences.get("recipe.cpp.o.pattern") == "" || boardPreferences.get("preproc.macros.flags") == "")
                    return null;
                string pattern = SketchCompilerArduino.GeneratePreprocPatternFromCompile(boardPreferences.get("recipe.cpp.o.pattern"));
                boardPreferences.put("recipe.preproc.macros", pattern);
            }

            SketchEditor editor = lsketch.Editor;
            
            var BuildPath = lsketch.BuildPath;
            // All cache folders live under the build path's .vmintelli folder, one subfolder per
            // distinct command hash.
            var ipath = BuildPath + @"\.vmintelli";
            if (!Directory.Exists(ipath))
                Directory.CreateDirectory(ipath);

            // The platforms path is reset on every call to the "Micro Platforms" folder beside the
            // running assembly. The preprocessed source is the dummy gcc-e-dummy.cpp there, so the
            // output depends only on the flags and not on the sketch code.
            editor.boardPreferences.put("runtime.vm.ide.platforms.path", Path.Combine(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), "Micro Platforms"));
            var source_file_path = editor.boardPreferences.get("runtime.vm.ide.platforms.path") + @"\default\gcc-e-dummy.cpp";
            boardPreferences.put("source_file", source_file_path);
            if (string.IsNullOrEmpty(boardPreferences.get("build.source.path")))
            {
                boardPreferences.put("build.source.path", editor.boardPreferences.get("runtime.vm.ide.platforms.path") + @"\default");
            }

            var sketchIncludePaths = new List<string>();
            var coreIncludePaths = new List<string>();
            // The caller's includePaths list is extended in place with sketch paths first, then
            // core paths.
            SketchCompilerArduino.GetCompilerIncludePaths(lsketch, boardPreferences, false, sketchIncludePaths, coreIncludePaths);
            includePaths.AddRange(sketchIncludePaths);
            includePaths.AddRange(coreIncludePaths);

            var includes = "";
            foreach (var path in includePaths)
            {
                var p = path;
                if (boardPreferences.get("vm.build.compile-includes-8dot3") == "true")
                {
                    p = FileHelper.TryGetShortPathFromLongPath(p);
                }
                // Each path is quoted and padded with spaces, so C:\a becomes ` -I"C:\a" `. The
                // concatenation is stored as the "includes" property that the recipe expansion
                // refers to.
                includes += " -I\"" + p + "\" ";


            }
            boardPreferences.put("includes", includes);

            //preproc Macros
            var toolsPath = "";

            //start of GCC PreProc
            List<string> gccPreProcCommand = null;
            gccPreProcCommand = SketchCompilerArduino.getCommandFromRecipe("recipe.preproc.macros", toolsPath, includePaths, source_file_path, boardPreferences);
            gccPreProcCommand = SketchCompilerArduino.RemoveHyphenMDDFlagFromGCCCommandLineArray(gccPreProcCommand);
            // Extra parameters go just before the first -D or -I argument, quoted or not. With
            // ["gcc","-c","-DX"], i stops at 2 and the extras land before -DX. If no such argument
            // exists, i equals the count and they are appended at the end.
            if (extraCmdParams != null)
            {
                var i = 0;
                foreach (var a in gccPreProcCommand)
                {
                    if (a.StartsWith("-D") || a.StartsWith("-I") || a.StartsWith("\"-I"))
                        break;
                    ++i;
                }

                gccPreProcCommand.InsertRange(i, extraCmdParams);
            }


            // This snapshot is taken before -o is removed and -v/-dM are added. The stored
            // CppBuildCompilerExe and CppBuildCommandArgs therefore describe the real build
            // command, not the probing one.
            var args = new List<string>(gccPreProcCommand);

            // The second RemoveAt at the same index removes the output path, which shifted into
            // the slot the "-o" element left.
            var index = gccPreProcCommand.IndexOf("-o");
            if (index != -1)
            {
                gccPreProcCommand.RemoveAt(index);    //remove the -o option and its content
                gccPreProcCommand.RemoveAt(index);    //remove the -o option and its content
            }

            // GCC writes the include search list from -v to stderr and the #define list from -dM
            // to stdout. Those go to cmd_stderr.txt and cmd_stdout.txt below.
            if (gccPreProcCommand.IndexOf("-v") == -1)
                gccPreProcCommand.Add("-v");  // this will give us all include paths including all platform variants

            if (gccPreProcCommand.IndexOf("-dM") == -1)
                gccPreProcCommand.Add("-dM"); // this will give us #def in the output

            // Response-file arguments (@file, possibly quoted) whose file does not exist are
            // dropped. They are collected first and removed afterwards because a List cannot be
            // changed while foreach enumerates it.
            var toRemoves = new List<string>();
            foreach (var arg in gccPreProcCommand)
            {
                if (arg.StartsWith("@") || arg.StartsWith("\"@"))
                {
                    var p = arg.Replace("@", "").Replace("\"", "");
                    if (!File.Exists(p))
                        toRemoves.Add(arg);
                }
            }
            foreach (var toRemove in toRemoves)
            {
                gccPreProcCommand.RemoveAt(gccPreProcCommand.IndexOf(toRemove));
            }

            var temp = "";
            //start of GCC Build
            var newcmd = string.Join(" ", gccPreProcCommand.ToArray());
            var gcc = gccPreProcCommand[0];

            // The cache key is the full probing command plus INTELLI_VER, so any change of flags,
            // paths or compiler selects a different folder.
            String idHash = SketchCompilerArduino.GetHash(newcmd + INTELLI_VER, editor, false);
            var cachePath = ipath + "\\" + idHash;
            if (!Directory.Exists(cachePath))
                Directory.CreateDirectory(cachePath);

            string CmdOutputDir = cachePath + "\\";
            string IntellisenseOutputPath = CmdOutputDir + "cmd_stdout.txt";
            string IntellisenseErrorPath = CmdOutputDir + "cmd_stderr.txt";
            string CompilerCmd = CmdOutputDir + "cmd_gcc.bat";
            string DebugOutputPath = CmdOutputDir + "vm-intelli.json";
            string IncludesOutputPath = CmdOutputDir + "vm-intelli-gcc-paths.txt";
            string DefinesOutputPath = CmdOutputDir + "vm-intelli-gcc-defines.h";

            // These preferences are blanked first, so a path that never reaches the assignments
            // below leaves them empty rather than holding another board's values.
            editor.getBoardPreferences().put("vm.intelli.gcc.include_paths", "");
            editor.getBoardPreferences().put("vm.intelli.gcc.defines_file_name", "");
            editor.getBoardPreferences().put("vm.intelli.gcc.compiler.exe", gcc.Trim('"'));

            var intellisenseInfo = CoreIntellisenseCacheHelper.CacheGet(cachePath);

            // zw_cm4f does not run the compiler. It uses fixed standards and defines and builds
            // its include list by prepending, so the final order is: zprog libraries, ZGM13 device
            // folder, zuno_preproc, then the builder's paths. It returns without adding to the
            // cache and without setting defines_file_name.
            if (editor.boardPreferences.get("target_platform") == "zw_cm4f")
            {
                intellisenseInfo = new CoreIntellisenseInfo();
                intellisenseInfo.CppBuildCompilerExe = gcc.Trim('"');
                intellisenseInfo.CLangStandard = "gnu11";
                intellisenseInfo.CppLangStandard = "gnu++1y";
                intellisenseInfo.CppPreprocessorDefinitions = "__cplusplus=201103L;__AVR_zuno2__;__AVR_ZUNO2;ARDUINO_ARCH_ZUNOG2;ZME_ZUNOG2;";

                intellisenseInfo.IncludePaths = editor.ActiveBuilder.AllIncludedPathsString(false);
                intellisenseInfo.IncludePaths = Path.Combine(editor.boardPreferences.get("build.path"), "zuno_preproc") + ";" + intellisenseInfo.IncludePaths;
                intellisenseInfo.IncludePaths = Path.Combine(editor.boardPreferences.get("runtime.platform.path"), "device", "ZGM13") + ";" + intellisenseInfo.IncludePaths;
                // Doubled backslashes in the merged library paths are collapsed to single ones
                // before the list is written.
                intellisenseInfo.IncludePaths = editor.boardPreferences.getMergeAndToString("tools.zprog.cmd.libraries").Replace(@"\\", @"\") + ";" + intellisenseInfo.IncludePaths;


                File.WriteAllText(IncludesOutputPath, intellisenseInfo.IncludePaths, new UTF8Encoding(false));

                if (File.Exists(IncludesOutputPath))
                    editor.getBoardPreferences().put("vm.intelli.gcc.include_paths", File.ReadAllText(IncludesOutputPath, new UTF8Encoding(false)).Trim());

                var iSettings = new JsonSerializerSettings();
                iSettings.Formatting = Formatting.Indented;
                var newJson = JsonConvert.SerializeObject(intellisenseInfo, iSettings);
                File.WriteAllText(DebugOutputPath, newJson, new UTF8Encoding(false));

                return intellisenseInfo;
            }

            // A cached entry whose stored C++ standard differs from the one CalculateCPPStandard
            // gives now is discarded, which forces a new compiler run.
            if (intellisenseInfo != null && intellisenseInfo.CppLangStandard != intellisenseInfo.CalculateCPPStandard())
            {
                intellisenseInfo = null;
            }

            // A cache hit also requires the stdout file from the earlier run to still be in the
            // folder.
            if (File.Exists(IntellisenseOutputPath) && intellisenseInfo != null)
            {
                if (File.Exists(IncludesOutputPath))
                    editor.getBoardPreferences().put("vm.intelli.gcc.include_paths", File.ReadAllText(IncludesOutputPath, new UTF8Encoding(false)).Trim());
                if (File.Exists(DefinesOutputPath))
                    editor.getBoardPreferences().put("vm.intelli.gcc.defines_file_name", DefinesOutputPath);
                return intellisenseInfo;
            }

            // The old stderr file and batch file are deleted, so a run that fails to produce them
            // cannot be parsed from a previous run's leftovers.
            if (File.Exists(IntellisenseErrorPath))
                File.Delete(IntellisenseErrorPath);

            if (File.Exists(CompilerCmd))
                File.Delete(CompilerCmd);

            // remove unexpanded properties
            newcmd = Visual.Micro.Utils.CompilerStringReplacer.deleteUnexpandedPropsFromString(newcmd);

            //this allows us to access chinese characters in paths (Windows' console only)
            if (Path.DirectorySeparatorChar == '\\')
                newcmd = "chcp 65001 >NUL 2>NUL\r\n" + newcmd;

            // The batch file is written without a byte-order mark, so its first line starts
            // directly with the chcp command.
            File.WriteAllText(CompilerCmd, newcmd, new UTF8Encoding(false));
            // The list is reused as the command for the executor: the batch path, then one
            // argument that redirects stdout and stderr to the cache files. The parsing below
            // reads those files, not the returned text.
            gccPreProcCommand.Clear();
            gccPreProcCommand.Add(CompilerCmd);
            gccPreProcCommand.Add(" 1> \"" + IntellisenseOutputPath + "\" 2> \"" + IntellisenseErrorPath + "\"");
            temp = execAsynchronouslyCaptureOutputForIntellisense(gccPreProcCommand, boardPreferences, editor, false, false);

            //end of GCC Build
            intellisenseInfo = new CoreIntellisenseInfo();

            intellisenseInfo.CppBuildCompilerExe = args[0].Trim('\"');
            // Joins the elements from index 1 onwards, so ["gcc","-c","-DX"] gives "-c -DX".
            if (args.Count > 1)
                intellisenseInfo.CppBuildCommandArgs = string.Join(" ", args.ToArray(), 1, args.Count - 1);

            if (File.Exists(IntellisenseOutputPath))
            {
                var defList = new List<string>();
                // defList receives each define without its "#define " prefix, and these are joined
                // with ';' into CppPreprocessorDefinitions. The #undef/#define text is wrapped in
                // an include guard and a _VMICRO_INTELLISENSE check, then written as the defines
                // header.
                var defs = ParseDefinesForIntellisense(IntellisenseOutputPath, editor, defList);
                intellisenseInfo.CppPreprocessorDefinitions = string.Join(";", defList);
                var newdefs = "\r\n//\r\n// Visual Micro. No Build. Used as intellisense tip only.\r\n//\r\n#ifndef _VMICRO_INTELLISENSE_GCC_CORE\r\n#define _VMICRO_INTELLISENSE_GCC_CORE\r\n\r\n#if defined(_VMICRO_INTELLISENSE)\r\n\r\n"
                    + defs
                    + "\r\n\r\n#endif  //_VMICRO_INTELLISENSE\r\n\r\n#endif  //_VMICRO_INTELLISENSE_GCC_CORE\r\n";
                File.WriteAllText(DefinesOutputPath, newdefs, new UTF8Encoding(false));
            }

            // The C compiler and its arguments are filled in only when the board has a non-empty C
            // compile recipe.
            if (boardPreferences.get("recipe.c.o.pattern") != "")
            {
                List<string> cargs = null;
                cargs = SketchCompilerArduino.getCommandFromRecipe("recipe.c.o.pattern", toolsPath, includePaths, source_file_path, boardPreferences);
                intellisenseInfo.CBuildCompilerExe = cargs[0].Trim('"');
                if (cargs.Count > 1)
                    intellisenseInfo.CBuildCommandArgs = string.Join(" ", cargs.ToArray(), 1, cargs.Count - 1);
            }

            // Include paths come from the stderr file, which holds the -v search list.
            intellisenseInfo.IncludePaths = ParseIncludePathsForIntellisense(IntellisenseErrorPath, editor);
            if (File.Exists(IntellisenseErrorPath))
            {
                File.WriteAllText(IncludesOutputPath, intellisenseInfo.IncludePaths, new UTF8Encoding(false));
            }

            intellisenseInfo.Parse();

            JsonSerializerSettings settings = new JsonSerializerSettings();
            settings.Formatting = Formatting.Indented;
            var json = JsonConvert.SerializeObject(intellisenseInfo, settings);
            File.WriteAllText(DebugOutputPath, json, new UTF8Encoding(false));
            
            // The result is cached only after the debug JSON is written, and only on this
            // compiler-run path.
            CoreIntellisenseCacheHelper.CacheAdd(cachePath, intellisenseInfo);
            
            if (File.Exists(IncludesOutputPath))
                editor.getBoardPreferences().put("vm.intelli.gcc.include_paths", File.ReadAllText(IncludesOutputPath, new UTF8Encoding(false)).Trim());
            if (File.Exists(DefinesOutputPath))
                editor.getBoardPreferences().put("vm.intelli.gcc.defines_file_name", DefinesOutputPath);

            return intellisenseInfo;
        }

        //
        // This will actually execute the command and return what it wrote to stderr
        //
        private static string execAsynchronouslyCaptureOutputForIntellisense(List<string> commandList, MCUPreferencesMap boardPreferences, SketchEditor editor, bool verbose = false, bool MustSetWinPathForCommand = false)
        {
            // Runs commandList[0] as the executable with the remaining elements joined by spaces
            // as arguments, and returns what the process wrote to stderr. Stdout and stderr are
            // drained on two separate threads so a full pipe cannot stall the child while
            // WaitForExit blocks. Any exception is reported to the editor and rethrown wrapped in
            // a new Exception.
            string sOutput = "";
            int processExitCode = 0;
            var scmdlist = String.Join(" ", commandList.ToArray());

            Process myProcess = new Process();
            ProcessStartInfo myProcessStartInfo = myProcess.StartInfo;

            myProcessStartInfo.CreateNoWindow = true;
            myProcessStartInfo.ErrorDialog = false;
            myProcessStartInfo.FileName = commandList[0].Replace("/", "\\");
            myProcessStartInfo.UseShellExecute = false;
            // With a single-element list, GetRange(1, 0) is empty and the process gets no
            // arguments.
            var arguments = String.Join(" ", commandList.GetRange(1, commandList.Count - 1).ToArray());
            if (verbose)
            {
                editor.PostStatusNotificationMessage(myProcessStartInfo.FileName + " " + arguments);
            }

            myProcessStartInfo.Arguments = arguments;

            // The Arduino path adjustment is applied only on request, and a failure is reported
            // but does not stop the run.
            if (MustSetWinPathForCommand)
            {
                if (!LibShared.AdjustProcessForArduino(editor.getBoardPreferences(), myProcess))
                    editor.PostStatusNotificationMessage("Unable to set win path for compiler: " + myProcess.StartInfo.FileName);
            }

            myProcessStartInfo.RedirectStandardOutput = true;
            myProcessStartInfo.RedirectStandardError = true;
            try
            {
                Visual.Micro.FileUtils.IOProcessUtils.ForThisOs(myProcessStartInfo);
                myProcess = Process.Start(myProcessStartInfo);
                Thread cap_err = new Thread(new ThreadStart(
                          delegate ()
                          {
                              sOutput = myProcess.StandardError.ReadToEnd();
                          }));
                cap_err.Start();

                string cv_out = null;
                Thread cap_out = new Thread(new ThreadStart(
                          delegate ()
                          {
                              cv_out = myProcess.StandardOutput.ReadToEnd();
                          }));
                cap_out.Start();

                // Both reader threads are joined after exit so sOutput is complete before it is
                // returned.
                myProcess.WaitForExit();
                cap_out.Join();
                cap_err.Join();

                processExitCode = myProcess.ExitCode;
                if (!myProcess.HasExited)
                    myProcess.Close();
            }
            catch (System.Exception ee)
            {
                if (verbose)
                    editor.PostStatusNotificationMessage(ee.Message.ToString());
                editor.PostStatusNotificationMessage(("\tIntellisense: " + myProcessStartInfo.FileName + " " + myProcessStartInfo.Arguments));
                if (myProcess != null)
                    myProcess.Close();

                throw new Exception("Error running intellisense recipe\r\n" + ee.Message);//propagate the error back to calling method
            }
            return sOutput;
        }

        //
        // This triggers build and extraction of the compiled preproc command line
        //
        public static CoreIntellisenseInfo GetCompilerRawInfoForIntellisense(SketchBuilder lsketch, Board brd, string srcFilename)
        {
            // A fresh preferences map is built from the board. build.vm.extra_flags and
            // build.vm.extra_cpp_flags are each added with a leading space, followed by any
            // additional preprocessor macros and the board's extra C++ options, and these become
            // the extraCmdParams inserted into the GCC command. Failures while gathering options
            // or appending hardware-folder preferences are swallowed, so the run goes ahead with
            // whatever was collected.
            SketchEditor editor = lsketch.Editor;

            var fpath = new FileInfo(srcFilename);
            MCUPreferencesMap boardPreferences = new MCUPreferencesMap(brd);
            var compilerPreProcMacros = new List<string>();
            if (!string.IsNullOrEmpty(boardPreferences.getMergeAndToString("build.vm.extra_flags")))
                compilerPreProcMacros.Add(" " + boardPreferences.getMergeAndToString("build.vm.extra_flags"));
            if (!string.IsNullOrEmpty(boardPreferences.getMergeAndToString("build.vm.extra_cpp_flags")))
                compilerPreProcMacros.Add(" " + boardPreferences.getMergeAndToString("build.vm.extra_cpp_flags"));
            try
            {
                // bdmacro starts empty, so the semicolon step is skipped and an empty string is
                // passed on.
                String bdmacro = "";
                if (bdmacro != "")
                    if (!bdmacro.Trim().EndsWith(";")) bdmacro += ";";
                SketchCompilerArduino.baseCompilerAddAdditionalPreProcs(compilerPreProcMacros, 0, bdmacro);
                if (brd.AdditionalCppCompilerOptionsString != "")
                    compilerPreProcMacros.Add(SketchCompilerArduino.mergeOptionsVars(brd.AdditionalCppCompilerOptionsString));
            }
            catch { }

            try
            {
                brd.Mcuapp.appendHardwareFolderPrefs(boardPreferences);
            }
            catch { }
            return CompileRecipeCaptureResultForIntellisense(fpath, boardPreferences, new List<string>(), compilerPreProcMacros, lsketch);
        }

        //
        // this parses the defines from the preproc output
        // They are returned as is + defList which receives each define
        // without its leading #define
        //
        private static String ParseDefinesForIntellisense(String DefinesOutputPath, SketchEditor editor, List<string> defList = null)
        {
            // Returns null when the file is missing, holds no "#define", or parsing throws, the
            // last case also posting a status message. Otherwise it returns the text from the
            // first "#define" onwards, rewritten per line. For "#define FOO(x) ((x)+1)" the name
            // is FOO, and it emits #if defined(FOO) / #undef FOO / #endif followed by the original
            // line. For "#define F_FILE main.cpp" (three parts ending in .cpp) the value is quoted
            // as "main.cpp".
            string defs = null;
            try
            {
                if (File.Exists(DefinesOutputPath))
                {
                    var sdefs = File.ReadAllText(DefinesOutputPath, new UTF8Encoding(false));
                    if (sdefs != null)
                    {
                        // GCC's __has_* built-ins are never undefined or redefined in the
                        // generated header.
                        var badDefs = new List<string>() { "__has_attribute", "__has_cpp_attribute", "__has_c_attribute", "__has_builtin", "__has_feature", "__has_extension", "__has_include", "__has_include_next" };
                        if (sdefs.IndexOf("#define") > -1)
                        {
                            String definesRaw = sdefs.Substring(sdefs.IndexOf("#define"));
                            var lines = definesRaw.Split('\n');
                            var writer = new StringWriter();
                            foreach (var line in lines)
                            {
                                if (string.IsNullOrWhiteSpace(line))
                                {
                                    continue;
                                }
                                var r_line = line.Trim();

                                // Every non-blank line loses its first eight characters here,
                                // before the define checks. "#define __AVR__ 1" gives "__AVR__ 1",
                                // and __has_* lines are also added.
                                if (defList != null)
                                    defList.Add(r_line.Substring(8)); //  #define
                                
                                // The split is on single spaces, so a value containing spaces
                                // yields more than three parts and is never quoted.
                                var kv = r_line.Split(' ');
                                if (kv.Length < 2)
                                {
                                    continue;
                                }
                                if (string.Compare(kv[0], "#define", true) != 0)
                                {
                                    continue;
                                }
                                var theDefine = kv[1];
                                //remove stuff
                                theDefine = theDefine.Split('(')[0];
                                if (badDefs.Contains(theDefine)) continue;

                                writer.WriteLine("#if defined(" + theDefine + ")");
                                writer.WriteLine("\t#undef " + theDefine);
                                writer.WriteLine("#endif");
                                //quote values ending in .h, .cpp, .hpp and .c

                                if (kv.Length == 3 && (r_line.EndsWith(".h") || r_line.EndsWith(".cpp") || r_line.EndsWith(".hpp") || r_line.EndsWith(".c")))
                                {
                                    writer.WriteLine("#define " + kv[1] + " \"" + kv[2] + "\"");
                                }
                                else
                                {
                                    writer.WriteLine(r_line);
                                }
                                writer.WriteLine();
                            }
                            return writer.ToString();
                        }
                    }
                    return null;
                }
            }
            catch (System.Exception e)
            {
                editor.PostStatusNotificationMessage("Unable to Parse Compiler Defines from: '" + DefinesOutputPath + "'\r\n" + e.Message);
            }
            return defs;
        }

        //
        // Parse the includes which we'll send raw to intellisense
        //
        private static String ParseIncludePathsForIntellisense(String IncludesOutputPath, SketchEditor editor)
        {
            // Reads GCC's -v output and keeps the lines between the last "#include <...> search
            // starts here:" and "End of search list.". If the start marker is absent, lines are
            // kept from the top. If the end marker is absent, RemoveRange gets -1 and throws, and
            // the outer catch leaves the result empty. [" C:/a"," C:/b"] joins to " C:/a; C:/b",
            // then becomes "C:/a;C:/b" and finally "C:\a;C:\b".
            string paths = "";
            try
            {
                if (File.Exists(IncludesOutputPath))
                {
                    List<string> includes = new List<string>(File.ReadAllLines(IncludesOutputPath, Encoding.Default));
                    List<string> vars = new List<string>();

                    int idx = includes.LastIndexOf("#include <...> search starts here:");
                    if (idx > -1) includes.RemoveRange(0, idx + 1);

                    idx = includes.IndexOf("End of search list.");
                    includes.RemoveRange(idx, includes.Count - idx); //remove the rest of the file

                    try
                    {
                        var tmp = includes.ToArray();
                        for (int i = 0; i < tmp.Length; i++)
                        {
                            // Lines containing '~' are replaced with FileInfo.FullName, with each
                            // backslash doubled. If that throws, the original line stays.
                            var f = tmp[i].Trim(); // skip " "
                            if (f.Contains('~'))
                            {
                                try
                                {
                                    var fi = new FileInfo(f);
                                    tmp[i] = fi.FullName.Replace(@"\", @"\\");
                                }
                                catch { }
                            }
                        }
                        includes = tmp.ToList();
                    }
                    catch { }

                    var paths2 = string.Join(";", includes);
                    paths2 = paths2.Replace("; ", ";").Trim(';').Trim().Replace("/", @"\");
                    paths = paths2;
                }
            }
            catch (System.Exception)
            {
            }

            return paths;
        }
    } // class
} // namespace
