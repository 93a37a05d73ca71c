/*
 * Runs platform recipe hooks that are defined as board preference keys, keeps a staged copy of the
 * VM_DBG debugger library, and records fingerprints of dependency files so that existing object
 * files can be reused. Hook methods gather the matching "….pattern" keys, sort them, and pass each
 * one to runRecipe. runRecipe expands the pattern into a command line and starts it
 * asynchronously. The debugger helpers build SHA-512 tokens from the debug settings and the
 * debugger sources, and write them to disk. Those tokens go into dependency fingerprints and GCC
 * discovery cache keys, so a change in debug settings invalidates both.
 * deepSearchRegExOfAllRelatedDotDFilesCreate reads a compiler .d file, hashes the includes and
 * #defines of each dependency, and stores the hash in a ".vmpreproc" file;
 * deepSearchRegExOfAllRelatedDotDFilesHasChanged recomputes that hash and compares it with the
 * stored one.
 */
using System;
using System.Collections.Generic;
using System.Collections.Concurrent;
using System.IO;
using System.Security.Cryptography;
using System.Text;
using System.Text.RegularExpressions;
using System.Windows.Forms;
using Visual.Micro;
using Visual.Micro.McuUtils.MicroIO;
using Visual.Micro.McuUtils;
using Visual.Micro.TorneZaAPI.debug;
using Visual.Micro.Utils;
using System.Linq;
using Visual.Micro.Processing.Sketch.MicroCompile;
using Visual.Micro.ProgramConfiguration;

namespace Visual.Micro.TorneZaAPI
{
    public partial class SketchCompilerArduino : SketchCompiler, MessageConsumer
    {
        /// <summary>
        /// Board properties that supply recipe patterns, option keys, core, variant and platform
        /// paths, and the debug tool. Every method below that reads it expects it to be assigned
        /// first.
        /// </summary>
        internal Board boardPreferences;
        private bool TempNoCache = false;
        private System.String avrBasePath = "";
        private List<string> isAlreadyCompiledResolved = new List<string>();

        string Build_ExtraFlags_Type_Name = "core";
        
        /// <summary>
        /// Matches an #include at the start of a line, with quotes or angle brackets, and captures
        /// the header name in group 1. For example, "#include &lt;Wire.h&gt;" captures "Wire.h".
        /// </summary>
        private const string INCLUDE_REGEXP = @"(?ms)^\s*#[ \t]*include\s*[<""](\S+)["">]";
        private SketchLibraryListUnSorted DiscoveredSketchLibList;
        private List<string> AllIncludedHeaders;
        private DeepSearchHelper DSHelp;
        private bool GCC_E_Cache_Was_Used;
        private static int nDeepSearchMessagesShownToUser;
        /// <summary>
        /// Debugger build-token state. The path records which build folder the token pair belongs
        /// to. Previous is the token read from disk, and current is the token just computed; both
        /// are filled by EnsureDebuggerBuildTokenState.
        /// </summary>
        private string debuggerBuildTokenPath = null;
        private string debuggerBuildTokenPrevious = string.Empty;
        private string debuggerBuildTokenCurrent = string.Empty;

        public SketchCompilerArduino():base(){}
        /// <summary>
        /// Stores the supplied builder in the inherited _sketch field.
        /// </summary>
        public SketchCompilerArduino(SketchBuilder sketchBuilder)
        {
            _sketch = sketchBuilder;
        }
        //check for any extra action scripts along the build chain.
        private bool runObjCopyActions(String recipeClass)
        {
            try
            {
                // Unlike runActions, keys are matched against recipeClass exactly as given, with
                // no "recipe." prefix added, so the caller passes the full key prefix. The
                // SortedList runs actions in key order; for example, "recipe.objcopy.eep.pattern"
                // runs before "recipe.objcopy.hex.pattern".
                SortedList<String, String> actions = new SortedList<String, String>();

                foreach (String buildScriptKey in boardPreferences.Keys)
                {
                    if (buildScriptKey.StartsWith(recipeClass) && buildScriptKey.EndsWith(".pattern"))
                    {
                        actions.Add(buildScriptKey, buildScriptKey);
                    }
                }

                // The method returns false only when no key matches. Once any action exists it
                // returns true, even if an action throws, because the catch below only posts a
                // message.
                if (actions.Count == 0) return false;

                foreach (String action in actions.Keys)
                {
                    // Keys whose pattern value is empty are skipped here, so nothing is echoed or
                    // run for them.
                    if (String.IsNullOrEmpty(boardPreferences.get(action))) continue;            
                    
                    // In verbose mode the action key is echoed before it runs, unless
                    // vm.build.verbose-objcopy-off is true.
                    if (verbose && !boardPreferences.getBool("vm.build.verbose-objcopy-off")) 
                        editor.PostStatusNotificationMessage("\r\n# " + action);

                    runRecipe(action);
                }
            }
            catch (Exception e)
            {
                // Failures are reported to the status output and not rethrown, so the build
                // carries on after a failed objcopy action.
                editor.PostStatusNotificationMessage(string.Format("Error running platform " + recipeClass + " action {0}\r\n{1}", recipeClass, e.ToString()));
            }
            return true;
        }

        //run all the hooks.
        internal bool runActions(string recipeClass)
        {
            // Both paths select keys of the form "recipe." + recipeClass + "….pattern". For
            // example, recipeClass "hooks.prebuild" matches "recipe.hooks.prebuild.1.pattern" and
            // "recipe.hooks.prebuild.2.pattern", which run in sorted key order. The property only
            // chooses which runner is used.
            if (boardPreferences.getBool("vm.build.configuration.hooks.batching"))
            {
                return runActionsBatchedIfPossible(recipeClass);
            }
            else
            {
                return runActionsOneByOne(recipeClass);
            }
        }

        private bool runActionsBatchedIfPossible(string recipeClass)
        {
            try
            {
                // Actions run with no dictionary, so runRecipe builds its own copy of the board
                // preferences with ide_version added. Action names are not echoed in this mode.
                SortedList<String, String> actions = new SortedList<String, String>();

                //get the list of actions to exec.
                foreach (String buildScriptKey in boardPreferences.Keys)
                {
                    if (buildScriptKey.StartsWith("recipe." + recipeClass) && buildScriptKey.EndsWith(".pattern"))
                    {
                        actions.Add(buildScriptKey, buildScriptKey);
                    }
                }

                // False means no hook of this class is defined. After that point the result is
                // true, whether or not the actions succeed.
                if (actions.Count == 0) return false;

                //exec the script
                foreach (String action in actions.Keys)
                {
                    if (String.IsNullOrEmpty(action)) continue;

                    runRecipe(action);
                    // If the inherited hasCompileError flag is set after a recipe, it is reported
                    // and then cleared. This stops one failing hook from leaving the flag set for
                    // the next action or for later build steps.
                    if (hasCompileError)
                    {
                        editor.PostStatusNotificationMessage(String.Format("Error running platform build action {0}\r\n{1}", recipeClass, ""));
                        hasCompileError = false;
                    }
                }
            }
            catch (Exception e)
            {
                // An exception stops the remaining actions of this class, but it is reported
                // rather than thrown.
                editor.PostStatusNotificationMessage(String.Format("Error running platform build action {0}\r\n{1}", recipeClass, e.ToString()));
            }
            return true;
        }

        private bool runActionsOneByOne(string recipeClass)
        {
            try
            {
                // The board preferences are passed to runRecipe as the substitution map. runRecipe
                // therefore uses them directly and does not build its own copy with ide_version.
                Board theBoardPreferences = boardPreferences;
                SortedList<String, String> actions = new SortedList<String, String>();

                //get the list of actions to exec.
                foreach (String buildScriptKey in boardPreferences.Keys)
                {
                    if (buildScriptKey.StartsWith("recipe." + recipeClass) && buildScriptKey.EndsWith(".pattern"))
                    {
                        actions.Add(buildScriptKey, buildScriptKey);
                    }
                }

                if (actions.Count == 0) return false;

                //exec the script
                foreach (String action in actions.Keys)
                {
                    // The echo happens before the empty-name check, so a verbose log lists every
                    // selected key.
                    if (verbose && !boardPreferences.getBool("vm.build.verbose-hooks-off")) 
                        editor.PostStatusNotificationMessage("\r\n# " + action);

                    if (String.IsNullOrEmpty(action))
                    {
                        if (verbose) editor.PostStatusNotificationMessage(String.Format("Ignoring empty build action {0}\r\n{1}", recipeClass, action));
                        continue;
                    }

                    runRecipe(action, theBoardPreferences);
                    if (hasCompileError)
                    {
                        editor.PostStatusNotificationMessage(String.Format("Error running platform build action {0}\r\n{1}", recipeClass, ""));
                        hasCompileError = false;
                    }
                }
            }
            catch (Exception e)
            {
                editor.PostStatusNotificationMessage(String.Format("Error running platform build action {0}\r\n{1}", recipeClass, e.ToString()));
            }

            return true;
        }

        public string[] folderAndFileNamesToIgnore;
        /// <summary>
        /// Looks up the recipe pattern, reads per-recipe options, expands and splits the pattern
        /// into arguments, and starts the process asynchronously. It returns the pattern before
        /// expansion. When no map is passed, a copy of the board preferences is used, with
        /// ide_version added as an extra placeholder value.
        /// </summary>
        internal String runRecipe(string recipe, MCUPreferencesMap dict = null)
        {
            if (dict == null)
            {
                dict = new MCUPreferencesMap(boardPreferences);
                dict.put("ide_version", boardPreferences.Mcuapp.getIdeVersion().ToString() ?? "");
            }

            string[] commandLine;

            String pattern = boardPreferences.getOrExcept(recipe).Trim();
            // An empty pattern is not an error. It is returned unchanged and nothing is run.
            if (String.IsNullOrEmpty(pattern))
            {
                if (verbose)
                    editor.PostStatusNotificationMessage(String.Format("Ignoring empty build action command {0}", recipe));
                return pattern;
            }

            String working_dir = null;
            bool uses_shell_execute = false;
            bool no_window = true;
            bool error_dialog = false;

            // See if we have a working directory set
            string assumedRecipeDirDotHooks = recipe.Substring(0, recipe.LastIndexOf(".pattern") + 1);
            // The option prefix is the recipe key up to and including the dot before "pattern".
            // For example, "recipe.hooks.prebuild.1.pattern" gives "recipe.hooks.prebuild.1.", so
            // the working folder is read from "recipe.hooks.prebuild.1.working_directory", or from
            // build.working_directory if that is empty.
            working_dir = boardPreferences.getMergeAndToString(assumedRecipeDirDotHooks + "working_directory");
            if (String.IsNullOrEmpty(working_dir))
                working_dir = boardPreferences.getMergeAndToString("build.working_directory");


            // Process options for this recipe
            if (boardPreferences.get(assumedRecipeDirDotHooks + "use_shell_execute") == "true")
                uses_shell_execute = true;
            // A window is hidden by default, and only the exact value "false" shows one. Shell
            // execute and the error dialog are turned on only by the exact value "true".
            if (boardPreferences.get(assumedRecipeDirDotHooks + "create_no_window") == "false")
                no_window = false;
            if (boardPreferences.get(assumedRecipeDirDotHooks + "error_dialog") == "true")
                error_dialog = true;
            try
            {
                bool skipEmptyStringsAfterEscapedQuoteFormatting = true;
               
                // Placeholders in the pattern are expanded from dict and the result is split into
                // command-line arguments. Any failure is rewrapped as RunnerException, so callers
                // see a single exception type.
                commandLine = CompilerStringReplacer.formatAndSplit(pattern, dict, true, false, false, skipEmptyStringsAfterEscapedQuoteFormatting);
            }
            catch (Exception e)
            {
                throw new RunnerException(e.ToString());
            }

            // A bare java command, quoted or not, is replaced with java.exe in the working folder.
            // For example, working folder C:\tools gives "\"C:\tools\java.exe\"".
            if (commandLine[0].ToLower() == "java" || commandLine[0].ToLower() == "\"java\"")
                commandLine[0] = string.Format("\"{0}\"", working_dir + "\\java.exe");

            // The process is only started here; runRecipe does not wait for its exit. The display
            // is refreshed right after launch.
            execAsynchronously(new List<string>(commandLine), working_dir, uses_shell_execute, no_window, error_dialog);
            editor.RefreshDisplay();

            return pattern;
        }

        /// <summary>
        /// Make-style .d files escape spaces in paths as a backslash before a space. For example,
        /// "C:/My\ Libs/a.h" becomes "C:/My Libs/a.h", which is then trimmed.
        /// </summary>
        protected static string unescapeDepFile(string line)
        {
            line = line.Replace("\\ ", " ");
            return line.Trim();
        }

        /// <summary>
        /// Serial debugging counts as active only when the IncludeDebug compile property is "1" and
        /// debug.tool is "universal", compared without case. A missing settings object or board, or
        /// any exception, gives false.
        /// </summary>
        private bool IsSerialDebuggerBuildActive()
        {
            try
            {
                return ps != null
                    && boardPreferences != null
                    && ps.GetCompileProperty("IncludeDebug") == "1"
                    && string.Equals(boardPreferences.get("debug.tool"), "universal", StringComparison.OrdinalIgnoreCase);
            }
            catch
            {
                return false;
            }
        }

        private string GetSerialDebugProgramDataRootPath()
        {
            // This is the shared folder under the common application data path where the staged
            // debugger copy and its payload token are kept.
            return Path.Combine(
                Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
                "torveZa",
                "SerialDebug");
        }

        private string GetStagedDebuggerFolderPath()
        {
            return Path.Combine(GetSerialDebugProgramDataRootPath(), "VM_DBG");
        }

        /// <summary>
        /// Returns the installed VM_DBG folder under the platforms path at
        /// default\debuggers\VM_DBG. It returns null when the path property is blank, the folder
        /// does not exist, or building the path throws.
        /// </summary>
        private DirectoryInfo GetInstalledDebuggerFolder()
        {
            try
            {
                string platformsPath = boardPreferences.get("runtime.vm.ide.platforms.path");
                if (!string.IsNullOrWhiteSpace(platformsPath))
                {
                    var debuggerFolder = new DirectoryInfo(Path.Combine(platformsPath, "default", "debuggers", "VM_DBG"));
                    if (debuggerFolder.Exists) return debuggerFolder;
                }
            }
            catch
            {
            }

            return null;
        }

        /// <summary>
        /// Recursively copies a folder tree, mapping each path by replacing the source prefix with
        /// the destination. Existing files are overwritten. Attributes are reset to Normal, so a
        /// read-only flag copied from the source cannot block a later Directory.Delete of the
        /// staged tree.
        /// </summary>
        private static void CopyDirectoryContents(string sourcePath, string destinationPath)
        {
            Directory.CreateDirectory(destinationPath);

            foreach (var directory in Directory.GetDirectories(sourcePath, "*", SearchOption.AllDirectories))
            {
                var targetDirectory = directory.Replace(sourcePath, destinationPath);
                Directory.CreateDirectory(targetDirectory);
            }

            foreach (var file in Directory.GetFiles(sourcePath, "*", SearchOption.AllDirectories))
            {
                var targetFile = file.Replace(sourcePath, destinationPath);
                var targetDirectory = Path.GetDirectoryName(targetFile);
                if (!Directory.Exists(targetDirectory)) Directory.CreateDirectory(targetDirectory);
                File.Copy(file, targetFile, true);
                try
                {
                    File.SetAttributes(targetFile, FileAttributes.Normal);
                }
                catch
                {
                }
            }
        }

        /// <summary>
        /// Hashes the per-file signature of the folder's source files. A missing folder gives an
        /// empty token.
        /// </summary>
        private string ComputeDebuggerPayloadToken(DirectoryInfo debuggerFolder)
        {
            if (debuggerFolder == null || !debuggerFolder.Exists) return string.Empty;

            var sb = new StringBuilder();
            AppendDebuggerLibraryPayloadSignature(sb, debuggerFolder);
            return ComputeSha512Hash(sb.ToString());
        }

        /// <summary>
        /// Keeps a copy of the installed debugger under program data and refreshes it only when the
        /// installed payload hash differs from the persisted token. When debugging is inactive or
        /// the installed folder is missing, the installed folder (or null) is returned untouched.
        /// </summary>
        private DirectoryInfo EnsureStagedDebuggerFolder()
        {
            DirectoryInfo installedFolder = GetInstalledDebuggerFolder();
            if (installedFolder == null || !installedFolder.Exists) return installedFolder;
            if (!IsSerialDebuggerBuildActive()) return installedFolder;

            var programDataRoot = GetSerialDebugProgramDataRootPath();
            var stagedFolderPath = GetStagedDebuggerFolderPath();
            var payloadTokenPath = Path.Combine(programDataRoot, "vm_dbg.payload.token");
            string payloadToken = ComputeDebuggerPayloadToken(installedFolder);

            try
            {
                Directory.CreateDirectory(programDataRoot);

                string persistedToken = File.Exists(payloadTokenPath) ? File.ReadAllText(payloadTokenPath) : string.Empty;
                // A refresh is needed when the staged folder is missing or when the persisted
                // token differs from the current payload hash. An absent token file reads as empty
                // and never equals a computed hash.
                bool needsRefresh = !Directory.Exists(stagedFolderPath) || !string.Equals(persistedToken, payloadToken, StringComparison.Ordinal);

                if (needsRefresh)
                {
                    // The new copy is built in a ".staging" sibling and then swapped in: the old
                    // folder moves to ".backup" and the staging folder takes its name. If the copy
                    // fails, the previous staged folder stays intact.
                    string stagingFolder = stagedFolderPath + ".staging";
                    string backupFolder = stagedFolderPath + ".backup";

                    // Leftovers from an interrupted earlier refresh are removed first, so the
                    // moves below do not fail on existing targets.
                    if (Directory.Exists(stagingFolder)) Directory.Delete(stagingFolder, true);
                    if (Directory.Exists(backupFolder)) Directory.Delete(backupFolder, true);

                    CopyDirectoryContents(installedFolder.FullName, stagingFolder);

                    if (Directory.Exists(stagedFolderPath)) Directory.Move(stagedFolderPath, backupFolder);
                    Directory.Move(stagingFolder, stagedFolderPath);

                    if (Directory.Exists(backupFolder)) Directory.Delete(backupFolder, true);
                    // The token is written only after the swap succeeds. An interrupted refresh
                    // therefore leaves a stale token, and the next call tries again.
                    writeFileWithRetry(payloadTokenPath, payloadToken ?? string.Empty, true);
                }

                if (Directory.Exists(stagedFolderPath)) return new DirectoryInfo(stagedFolderPath);
            }
            catch
            {
            }

            // Any failure while staging falls back to the installed folder.
            return installedFolder;
        }

        /// <summary>
        /// Prefers the staged copy and falls back to the installed folder. It can return null when
        /// neither exists.
        /// </summary>
        private DirectoryInfo GetActiveDebuggerFolder()
        {
            DirectoryInfo stagedFolder = EnsureStagedDebuggerFolder();
            if (stagedFolder != null && stagedFolder.Exists) return stagedFolder;
            return GetInstalledDebuggerFolder();
        }

        /// <summary>
        /// Only a library named VM_DBG, compared without case, is redirected to the active debugger
        /// folder. Any other library, or a failed lookup, keeps the folder it was given.
        /// </summary>
        private DirectoryInfo GetDebuggerFolderForLibrary(SketchLibrary lib, DirectoryInfo currentFolder)
        {
            if (lib == null) return currentFolder;

            try
            {
                if (string.Equals(lib.getName(), "VM_DBG", StringComparison.OrdinalIgnoreCase))
                {
                    DirectoryInfo effectiveDebuggerFolder = GetActiveDebuggerFolder();
                    if (effectiveDebuggerFolder != null && effectiveDebuggerFolder.Exists)
                        return effectiveDebuggerFolder;
                }
            }
            catch
            {
            }

            return currentFolder;
        }

        /// <summary>
        /// Treats a path as a debugger dependency when it contains "\VM_DBG" or the installed
        /// debuggers folder segment, compared without case. For example, "C:\x\VM_DBG\dbg.h"
        /// matches.
        /// </summary>
        private bool IsDebuggerDependencyPath(string dependencyPath)
        {
            if (string.IsNullOrWhiteSpace(dependencyPath)) return false;
            return dependencyPath.IndexOf(@"\VM_DBG", StringComparison.OrdinalIgnoreCase) > -1
                || dependencyPath.IndexOf(@"\Micro Platforms\default\debuggers\", StringComparison.OrdinalIgnoreCase) > -1;
        }

        /// <summary>
        /// Returns null for a blank path or one that FileInfo rejects, so callers test for null
        /// rather than catching.
        /// </summary>
        private FileInfo TryCreateFileInfo(string path)
        {
            try
            {
                if (string.IsNullOrWhiteSpace(path)) return null;
                return new FileInfo(path);
            }
            catch
            {
                return null;
            }
        }

        /// <summary>
        /// Tries the line as a path first. For a "..\" relative path it then tries the resolved
        /// compiler folder, and last the source file's folder. The last attempt is returned even if
        /// that file does not exist, so callers still check Exists.
        /// </summary>
        private FileInfo ResolveDependencyFile(string dependencyLine, string srcWorkingDir)
        {
            FileInfo file = TryCreateFileInfo(dependencyLine);
            if (file != null && file.Exists) return file;

            if (!string.IsNullOrWhiteSpace(dependencyLine) && dependencyLine.StartsWith("..\\"))
            {
                file = TryCreateFileInfo(Path.Combine(boardPreferences.get("vmresolved.compiler.path"), dependencyLine));
                if (file != null && file.Exists) return file;

                file = TryCreateFileInfo(Path.Combine(srcWorkingDir ?? string.Empty, dependencyLine));
            }

            return file;
        }

        /// <summary>
        /// Works at most once per build folder. It reads the token left by the previous build from
        /// .vmpreproc\vm_dbg.token, computes the current token, and writes it back. Later calls for
        /// the same build path reuse both values, so previous keeps showing the last build until
        /// the build folder changes.
        /// </summary>
        private void EnsureDebuggerBuildTokenState()
        {
            string tokenPath = Path.Combine(buildPath, ".vmpreproc", "vm_dbg.token");
            if (string.Equals(debuggerBuildTokenPath, tokenPath, StringComparison.OrdinalIgnoreCase)) return;

            debuggerBuildTokenPath = tokenPath;
            debuggerBuildTokenPrevious = File.Exists(tokenPath) ? File.ReadAllText(tokenPath) : string.Empty;
            debuggerBuildTokenCurrent = BuildDebuggerBuildToken();

            try
            {
                Directory.CreateDirectory(Path.GetDirectoryName(tokenPath));
            }
            catch
            {
            }

            writeFileWithRetry(tokenPath, debuggerBuildTokenCurrent ?? string.Empty, true);
        }

        private string GetDebuggerBuildToken()
        {
            EnsureDebuggerBuildTokenState();
            return debuggerBuildTokenCurrent ?? string.Empty;
        }
        
        /// <summary>
        /// True when the debugger token from the previous build equals the current one. A missing
        /// token file on both sides also counts as unchanged.
        /// </summary>
        private bool IsDebuggerBuildTokenUnchanged()
        {
            EnsureDebuggerBuildTokenState();
            return string.Equals(debuggerBuildTokenPrevious ?? string.Empty, debuggerBuildTokenCurrent ?? string.Empty, StringComparison.Ordinal);
        }

        /// <summary>
        /// The ref flag makes this add at most one token per fingerprint, however many debugger
        /// headers a .d file lists.
        /// </summary>
        private void AppendDebuggerBuildToken(StringBuilder sb, ref bool debuggerTokenAdded)
        {
            if (debuggerTokenAdded) return;

            sb.Append("VM_DBG_TOKEN=");
            sb.Append(GetDebuggerBuildToken());
            debuggerTokenAdded = true;
        }

        private void AppendDebuggerLibraryPayloadSignature(StringBuilder sb)
        {
            // Uses the staged copy when available, so the signature matches the files that are
            // actually compiled.
            AppendDebuggerLibraryPayloadSignature(sb, GetActiveDebuggerFolder());
        }

        private void AppendDebuggerLibraryPayloadSignature(StringBuilder sb, DirectoryInfo debuggerFolder)
        {

            // Files are sorted by path without case, so the signature is stable across runs. Only
            // listed source extensions count, matched with case. Each file adds
            // "VM_DBG_FILE=relativePath;hash;", where the path is relative to the folder, for
            // example "src\dbg.cpp".
            if (debuggerFolder == null || !debuggerFolder.Exists) return;

            string[] validExtensions = { ".h", ".hh", ".hpp", ".c", ".cpp", ".ino", ".ipp", ".inc", ".s", ".S" };
            var debuggerFiles = Directory.GetFiles(debuggerFolder.FullName, "*.*", SearchOption.AllDirectories)
                .OrderBy(f => f, StringComparer.OrdinalIgnoreCase);

            foreach (string file in debuggerFiles)
            {
                string extension = Path.GetExtension(file);
                if (Array.IndexOf(validExtensions, extension) == -1) continue;

                string relativePath = file;
                if (relativePath.StartsWith(debuggerFolder.FullName, StringComparison.OrdinalIgnoreCase))
                {
                    relativePath = relativePath.Substring(debuggerFolder.FullName.Length).TrimStart('\\', '/');
                }

                sb.Append("VM_DBG_FILE=");
                sb.Append(relativePath);
                sb.Append(";");
                sb.Append(ComputeSha512Hash(File.ReadAllText(file)));
                sb.Append(";");
            }
        }

        /// <summary>
        /// Returns an empty token when debugging is off, the tool is not "universal", or anything
        /// throws. Otherwise it returns the hash of the transport, RX/TX pins, library header,
        /// preprocessor constants and debugger file signatures. A change to any of these gives a
        /// new token.
        /// </summary>
        private string BuildDebuggerBuildToken()
        {
            try
            {
                ProgramSettings programSettings = ps;
                if (programSettings == null || boardPreferences == null) return string.Empty;

                if (programSettings.GetCompileProperty("IncludeDebug") != "1") return string.Empty;
                if (!string.Equals(boardPreferences.get("debug.tool"), "universal", StringComparison.OrdinalIgnoreCase))
                    return string.Empty;

                var sb = new StringBuilder();
                sb.Append("IncludeDebug=1;");
                sb.Append("DebugTransport=");
                sb.Append(programSettings.RemoteDebugTransportType);
                sb.Append(";");
                sb.Append("DebugRx=");
                sb.Append(programSettings.GetDebugProperty("PinRX"));
                sb.Append(";");
                sb.Append("DebugTx=");
                sb.Append(programSettings.GetDebugProperty("PinTX"));
                sb.Append(";");
                sb.Append("DebugLib=");
                sb.Append(programSettings.RemoteDebugLibHName);
                sb.Append(";");
                sb.Append("DebugPreProc=");
                sb.Append(programSettings.GetPreProcDebugConstants());
                sb.Append(";");
                AppendDebuggerLibraryPayloadSignature(sb);

                return ComputeSha512Hash(sb.ToString());
            }
            catch
            {
                return string.Empty;
            }
        }

        /// <summary>
        /// Replaces a folder path in the input with a placeholder, in both backslash and
        /// forward-slash form, using case-sensitive replacement. For example, path "C:/P/VM_DBG/"
        /// becomes "C:\P\VM_DBG", and input "-IC:\P\VM_DBG\src" becomes "-I__VM_DBG_PATH__\src".
        /// </summary>
        private string NormalizePathForCacheKey(string input, string pathToReplace, string replacement)
        {
            if (string.IsNullOrWhiteSpace(input) || string.IsNullOrWhiteSpace(pathToReplace)) return input;

            string normalizedPath = pathToReplace.Replace("/", "\\").TrimEnd('\\');
            string normalizedInput = input.Replace(normalizedPath, replacement);

            string slashPathAlt = normalizedPath.Replace("\\", "/");
            if (!string.Equals(slashPathAlt, normalizedPath, StringComparison.Ordinal))
            {
                normalizedInput = normalizedInput.Replace(slashPathAlt, replacement);
            }

            return normalizedInput;
        }

        /// <summary>
        /// Makes GCC discovery cache keys independent of where the debugger lives, then ties them
        /// to the debugger settings. Nothing changes when the input is blank or no board is set.
        /// </summary>
        private string NormalizeGccDiscoveryCacheKeyInput(string cacheKeyInput)
        {
            if (string.IsNullOrWhiteSpace(cacheKeyInput) || boardPreferences == null) return cacheKeyInput;

            string normalized = cacheKeyInput;
            bool replacedAny = false;

            string platformsPath = boardPreferences.get("runtime.vm.ide.platforms.path");
            if (!string.IsNullOrWhiteSpace(platformsPath))
            {
                string debuggersRoot = Path.Combine(platformsPath, "default", "debuggers");
                string vmDbgPath = Path.Combine(platformsPath, "default", "debuggers", "VM_DBG");

                // The VM_DBG path is replaced before its parent folder. If the parent went first,
                // the input would become "__VM_DEBUGGERS_ROOT__\VM_DBG" and the VM_DBG placeholder
                // would never apply.
                var replaced = NormalizePathForCacheKey(normalized, vmDbgPath, "__VM_DBG_PATH__");
                if (!string.Equals(replaced, normalized, StringComparison.Ordinal)) { normalized = replaced; replacedAny = true; }

                replaced = NormalizePathForCacheKey(normalized, debuggersRoot, "__VM_DEBUGGERS_ROOT__");
                if (!string.Equals(replaced, normalized, StringComparison.Ordinal)) { normalized = replaced; replacedAny = true; }
            }

            string stagedDebuggerPath = GetStagedDebuggerFolderPath();
            if (!string.IsNullOrWhiteSpace(stagedDebuggerPath))
            {
                // The staged copy gets the same placeholders as the installed folder. A key built
                // with either location then normalizes to the same text.
                var replaced = NormalizePathForCacheKey(normalized, stagedDebuggerPath, "__VM_DBG_PATH__");
                if (!string.Equals(replaced, normalized, StringComparison.Ordinal)) { normalized = replaced; replacedAny = true; }

                string stagedDebuggerRoot = Path.GetDirectoryName(stagedDebuggerPath);
                replaced = NormalizePathForCacheKey(normalized, stagedDebuggerRoot, "__VM_DEBUGGERS_ROOT__");
                if (!string.Equals(replaced, normalized, StringComparison.Ordinal)) { normalized = replaced; replacedAny = true; }
            }

            // The debugger token is appended when a debugger path was found or debugging is
            // active. A change to debug settings then changes the cache key, even though the
            // placeholders hide the paths.
            if (replacedAny || IsSerialDebuggerBuildActive())
            {
                string debuggerBuildToken = GetDebuggerBuildToken();
                if (!string.IsNullOrWhiteSpace(debuggerBuildToken))
                    normalized = normalized + " VM_DBG_TOKEN=" + debuggerBuildToken;
            }

            return normalized;
        }

        /// <summary>
        /// Maps a dependency's full path to its extracted include and define text. A header shared
        /// by many sources is read and parsed only once per instance.
        /// </summary>
        private ConcurrentDictionary<string, string> deepSearchRegExOfAllRelatedDotDFilesCreateDone = new ConcurrentDictionary<string, string>();
        private List<SketchLibrary> _TryDiscoverChildLibraryDoneList = new List<SketchLibrary>();
        private short nBuildStepsMax = 6;
        private short nBuildStep = -1;
        private List<string> additionalDiscoveredSourceCodeFileNames = new List<string>();
        /// <summary>
        /// Limits the missing .d warning to one message per instance, even though the warning
        /// applies to all sources.
        /// </summary>
        private bool hasShownErrorForMissingDotD = false;
        private bool CanCheckIfSourceFunctionCodeOnlyChange = false;
        private string[] deepSearchInfo_ExistingObjectFilePathInTemp = new string[0];
        private bool _CmdSizeWarningDone = false;

        /// <summary>
        /// Returns true when the object file exists and either its .d file is missing or the
        /// recomputed hash equals the one stored in "dep.vmpreproc". It returns false when the
        /// object is missing, when reading fails, or when the stored hash is absent or different.
        /// </summary>
        private bool deepSearchRegExOfAllRelatedDotDFilesHasChanged(string src, string obj, string dep)
        {
            var sb = new StringBuilder();
            // This is the same ".d.vmpreproc" file that deepSearchRegExOfAllRelatedDotDFilesCreate
            // writes.
            string outputPath = dep + ".vmpreproc";
            Board board = boardPreferences;
            bool debuggerTokenAdded = false;
            string srcWorkingDir = null;
            try
            {
                srcWorkingDir = Path.GetDirectoryName(src);
            }
            catch
            {
            }
            
            try
            {
                if (!File.Exists(obj)) return false;
                // Without a .d file nothing can be fingerprinted, so the existing object is
                // accepted as is. The optional warning appears once, and the "previously compiled"
                // note is not shown for debugger objects.
                if (!File.Exists(dep))
                {
                    if (verbose && !hasShownErrorForMissingDotD && CompilingFileGeneratesDependency(src))
                    {
                        hasShownErrorForMissingDotD = true;
                        editor.PostStatusNotificationMessage("WARNING: The selected toolchain does not produce dependency files (.d). The .d files are used to determine if dependent source code has changed. tip: Use build-clean or re-build to force complete recompilation when required. This message will only appear one time per compilation but will relate to all sources.");
                    }
                    if (!String.IsNullOrEmpty(board.get("object_file")))
                    {
                        if (boardPreferences.get("object_file").IndexOf(@"\VM_DBG") == -1)
                        {
                            editor.PostStatusNotificationMessage("  Using previously compiled file: {0}", board.get("object_file"));
                        }
                    }
                    return true;
                }
                
                FileHelper.FileTextLinesWithEncoding dotDFile = FileHelper.ReadAllLinesWithANSIEncodingDotD(dep);
                var text_lines = dotDFile.TextLines;
                foreach (var line in text_lines)
                {
                    string line2 = line.Trim();
                    if (String.IsNullOrEmpty(line2))
                    {
                        continue;
                    }
                    // A trailing backslash is a line continuation in the .d format, so it is
                    // removed before the path is unescaped.
                    if (line2.EndsWith("\\"))
                    {
                        line2 = line2.Substring(0, line2.Length - 1);
                    }
                    line2 = line2.Trim();
                    line2 = unescapeDepFile(line2);

                    if (String.IsNullOrWhiteSpace(line2))
                    {
                        continue;
                    }
                    
                    try
                    {
                        FileInfo FileX = ResolveDependencyFile(line2, srcWorkingDir);
                        // A debugger header adds the debugger build token, not its own content.
                        // Debug-setting changes then alter the fingerprint, and the header's own
                        // path does not matter.
                        bool isDebuggerDependency = IsDebuggerDependencyPath(line2)
                            || (FileX != null && IsDebuggerDependencyPath(FileX.FullName));

                        if (isDebuggerDependency)
                        {
                            AppendDebuggerBuildToken(sb, ref debuggerTokenAdded);
                            continue;
                        }

                        // Core and variant files are left out of the fingerprint, so only other
                        // dependencies decide reuse.
                        if (FileX != null && FileX.FullName.StartsWith(board.get("build.core.vmresolved")))
                        {
                            continue;
                        }
                        if (FileX != null && !string.IsNullOrWhiteSpace(board.get("build.variant.vmresolved.full_path")) && FileX.FullName.StartsWith(board.get("build.variant.vmresolved.full_path")))
                        {
                            continue;
                        }
                        if (FileX == null || !FileX.Exists) continue;

                        //Parse the header files in a c++ file
                        string content = File.ReadAllText(FileX.FullName);
                        // Includes are joined with no separator, and defines are written as "NAME
                        // = value" joined by commas. For example, "#define LED 13" adds "LED =
                        // 13".
                        string includePattern = @"^\s*#include\s+[""<](.*?)["">]";
                        string definePattern = @"^\s*#define\s+(\S+)\s+(.*)";

                        foreach (Match m in Regex.Matches(content, includePattern,RegexOptions.Multiline)) 
                        {
                            sb.Append(m.Groups[1].Value);
                        }
                        string defines = string.Join(", ", Regex.Matches(content, definePattern, RegexOptions.Multiline).Cast<Match>().Select(m => m.Groups[1].Value + " = " + m.Groups[2].Value));
                        sb.Append(defines);
                    }
                    catch
                    {
                    }
                }
            }
            catch (System.Exception)
            {
                return false;
            }

            // The fingerprint is compared as a SHA-512 hex string, matching what the Create method
            // stores.
            sb = new StringBuilder(ComputeSha512Hash(sb.ToString()));
            if (File.Exists(outputPath))
            {
                var prev = File.ReadAllText(outputPath);
                if (sb.ToString() != prev)
                    return false;
            }
            else
                return false;

            return true;
        }



        /// <summary>
        /// Writes the text, retrying only on IOException, for up to 5 attempts spaced 300 ms apart.
        /// After the last failure it returns false when canIgnore is true and rethrows otherwise.
        /// Other exception types are thrown at once.
        /// </summary>
        public bool writeFileWithRetry(string fn, string str, bool canIgnore)
        {
            int maxRetries = 5;
            int delayMs = 300;
            for (int attempt = 1; attempt <= maxRetries; attempt++)
            {
                try
                {
                    File.WriteAllText(fn, str);
                    return true;
                }
                catch (IOException ex)
                {
                
                    editor.PostBuilderMessage(String.Format("Attempt {0}, file: {1},  write failed: {2}", attempt, fn, ex.Message));
                    if (attempt == maxRetries)
                    {
                        Console.WriteLine("Max retries reached. Operation failed.");
                        if (canIgnore)
                        {
                            editor.PostBuilderMessage(String.Format("Attempt {0}, file: {1},  write failed: {2}", attempt, fn, ex.Message));
                            return false;
                        }
                        throw; // rethrow to allow caller to recover
                    }
                    System.Threading.Thread.Sleep(delayMs); // Wait before retrying
                }
            }
            return false;
        }

        /// <summary>
        /// Hashes the UTF-8 bytes of the text. The result is the 64-byte digest as 128 lowercase
        /// hex characters.
        /// </summary>
        static string ComputeSha512Hash(string rawData)
        {
            using (SHA512 sha512Hash = SHA512.Create())
            {
                // Convert the input string to a byte array and compute the hash
                byte[] data = sha512Hash.ComputeHash(System.Text.Encoding.UTF8.GetBytes(rawData));

                // Create a new StringBuilder to collect the bytes
                // and create a string
                StringBuilder sBuilder = new StringBuilder();

                // Loop through each byte of the hashed data 
                // and format each one as a hexadecimal string
                for (int i = 0; i < data.Length; i++)
                {
                    sBuilder.Append(data[i].ToString("x2"));
                }

                // Return the hexadecimal string
                return sBuilder.ToString();
            }
        }

        /// <summary>
        /// Builds and stores a fingerprint for one object file. The .d path is the object path with
        /// trailing "." and "o" characters trimmed, plus ".d"; for example, "main.cpp.o" gives
        /// "main.cpp.d", and the record goes to "main.cpp.d.vmpreproc". It returns false only when
        /// the object is missing or reading throws.
        /// </summary>
        private bool deepSearchRegExOfAllRelatedDotDFilesCreate(string src, string obj)
        {
            var sb = new StringBuilder();
            string outputPath = obj.TrimEnd(".o".ToCharArray()) + ".d";
            string dotDVMpreProc = outputPath + ".vmpreproc";

            Board board = boardPreferences;
            bool debuggerTokenAdded = false;
            string srcWorkingDir = null;
            try
            {
                srcWorkingDir = Path.GetDirectoryName(src);
            }
            catch
            {
            }

            try
            {
                if (!File.Exists(obj)) return false;
                if (!File.Exists(outputPath))
                {
                    if (verbose && !hasShownErrorForMissingDotD && CompilingFileGeneratesDependency(src))
                    {
                        hasShownErrorForMissingDotD = true;
                        editor.PostStatusNotificationMessage("WARNING: The selected toolchain does not produce dependency files (.d). The .d files are used to determine if dependent source code has changed. tip: Use build-clean or re-build to force complete recompilation when required. This message will only appear one time per compilation but will relate to all sources.");
                    }
                    if (!String.IsNullOrEmpty(board.get("object_file")))
                    {
                        if (boardPreferences.get("object_file").IndexOf(@"\VM_DBG") == -1)
                        {
                            editor.PostStatusNotificationMessage("  Using previously compiled file: {0}", board.get("object_file"));
                        }
                    }
                    // With no .d file, an empty record is still written, so a record file exists
                    // for this object.
                    writeFileWithRetry(dotDVMpreProc, "", true);
                    return true;
                }
                
                FileHelper.FileTextLinesWithEncoding dotDFile = FileHelper.ReadAllLinesWithANSIEncodingDotD(outputPath);
                var text_lines = dotDFile.TextLines;
                foreach (var line in text_lines)
                {
                    var line2 = line.Trim();
                    if (String.IsNullOrEmpty(line2))
                    {
                        continue;
                    }
                    if (line2.EndsWith("\\"))
                    {
                        line2 = line2.Substring(0, line2.Length - 1);
                    }
                    line2 = line2.Trim();
                    line2 = unescapeDepFile(line2);


                    if (String.IsNullOrWhiteSpace(line2))
                    {
                        continue;
                    }
                    try
                    {
                        // Colons are trimmed from both ends, so a target token such as
                        // "main.cpp.o:" resolves as "main.cpp.o".
                        string tline2 = line2.Trim(":".ToCharArray());

                        FileInfo FileX = ResolveDependencyFile(tline2, srcWorkingDir);
                        bool isDebuggerDependency = IsDebuggerDependencyPath(tline2)
                            || (FileX != null && IsDebuggerDependencyPath(FileX.FullName));
                        if (isDebuggerDependency)
                        {
                            AppendDebuggerBuildToken(sb, ref debuggerTokenAdded);
                            continue;
                        }

                        // Core, variant and platform tools files are skipped only when their
                        // prefix property is non-empty. An empty prefix would otherwise match
                        // every path.
                        string corePath = board.get("build.core.vmresolved");
                        if (!String.IsNullOrEmpty(corePath))
                        {
                            if (FileX != null && FileX.FullName.StartsWith(corePath))
                            {
                                continue;
                            }
                        }
                        string variantPath = board.get("build.variant.vmresolved.full_path");
                        if (!String.IsNullOrEmpty(variantPath))
                        {
                            if (FileX != null && FileX.FullName.StartsWith(variantPath))
                            {
                                continue;
                            }
                        }
                        string platformPath = board.get("runtime.platform.path");
                        if (!String.IsNullOrEmpty(platformPath))
                        {
                            try
                            {
                                // Files under the platform's tools folder are skipped as well. A
                                // bad platform path is ignored, and the file is then kept.
                                DirectoryInfo platformToolsPath = new DirectoryInfo(Path.Combine(platformPath, "tools"));

                                if (FileX != null && FileX.FullName.StartsWith(platformToolsPath.FullName))
                                {
                                    continue;
                                }
                            }
                            catch (Exception)
                            {
                            }
                        }


                        if (FileX == null || !FileX.Exists) continue;

                        string cachedExtract;

                        // Reuses the text extracted earlier for the same full path. Otherwise it
                        // parses the file and caches the result, using TryAdd so a concurrent
                        // entry is never overwritten.
                        if (deepSearchRegExOfAllRelatedDotDFilesCreateDone.TryGetValue(FileX.FullName, out cachedExtract))
                            {
                            sb.Append(cachedExtract);
                        }
                        else
                        {
                            var sb2 = new StringBuilder();

                            //Parse the header files in a c++ file
                            string content = File.ReadAllText(FileX.FullName);
                            string includePattern = @"^\s*#include\s+[""<](.*?)["">]";
                            string definePattern = @"^\s*#define\s+(\S+)\s+(.*)";

                            foreach (Match m in Regex.Matches(content, includePattern, RegexOptions.Multiline))
                            {
                                sb2.Append(m.Groups[1].Value);
                            }
                            string defines = string.Join(", ", Regex.Matches(content, definePattern, RegexOptions.Multiline).Cast<Match>().Select(m => m.Groups[1].Value + " = " + m.Groups[2].Value));
                            sb2.Append(defines);

                            var extract = sb2.ToString();

                            deepSearchRegExOfAllRelatedDotDFilesCreateDone.TryAdd(FileX.FullName, extract);
                            sb.Append(extract);

                        }

                    }
                    catch
                    {
                    }
                }
            }
            catch (System.Exception)
            {
                // On a read error an empty record is written. It cannot equal a later
                // 128-character hash, so the next comparison reports a mismatch.
                writeFileWithRetry(dotDVMpreProc, "", true);

                return false;
            }

            sb = new StringBuilder(ComputeSha512Hash(sb.ToString()));

            // The record is rewritten only when the hash changes, so an unchanged fingerprint
            // leaves the file and its timestamp as they were.
            bool compile = true;
            if (File.Exists(dotDVMpreProc))
            {
                var prev = File.ReadAllText(dotDVMpreProc);
                if (prev == sb.ToString())
                    compile = false;
            }

            if (compile)
                writeFileWithRetry(dotDVMpreProc, sb.ToString(), true);

            return true;
        }
    }
}
