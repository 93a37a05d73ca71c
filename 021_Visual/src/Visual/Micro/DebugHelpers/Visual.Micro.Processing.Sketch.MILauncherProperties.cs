/*
 * Gathers the settings needed to launch a debug session from one build preference map. The
 * constructor runs three steps in order: it reads the project names and paths, resolves the
 * debugger (GDB) settings, and then resolves the debug server settings. The GDB step must come
 * first, because it merges launch-reason options into BuildSettings, chooses DebugServerTool and
 * returns the merged map that the server step reads. Each step sits in its own empty catch, so a
 * failure leaves the affected public fields at their defaults and does not stop the later steps.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using Visual.Micro.TorneZaAPI.debug;
using Visual.Micro.Utils;

namespace Visual.Micro.DebugHelpers
{
    public class MILauncherProperties
    {
        /// <summary>
        /// Set to true only as the last statement of GetDebugServerSettings2, so it stays false
        /// when no server tool is named or when anything before that line throws.
        /// </summary>
        public bool DebugServerEnabled = false;
        public IdeMessageConsumer MsgConsumer;
        public MCUPreferencesMap BuildSettings;
        public string ProjectName;
        public string ProjectPath;
        public string ProjectOutputPath;
        public string DebugTool = "";
        public string DebugServerTool = "";
        public string DebugServerCmd = "";
        public string DebugServerPath = "";
        public string DebugServerAddress = "";
        public string DebugServerExeFullName = "";
        public string DebugServerArgs = "";
        public string DebugServerWorkingDirectory = "";

        public string StepAction = "";
        public string ResetOnStopAction = "";

        public string GDBFileName = "";
        public string GDBFilePath = "";
        public string GDBArguments = "";

        public string DebugServerTargetScript = "";
        public string DebugServerInterfaceScript = "";

        public string GDBFileFullName = "";

        public string ToolingSystem = "";


        public IEnumerable<string> GDBArgsAsArray = null;

        /// <summary>
        /// Holds either the start message of an external debugger or a not-found message from
        /// GetGDBSettings2, and stays empty otherwise.
        /// </summary>
        public string errorMsg = "";

        public string found_debug_tool_name = "";

        public MILauncherProperties(MCUPreferencesMap lBuildSettings, IdeMessageConsumer _MsgConsumer)
        {
            MsgConsumer = _MsgConsumer;
            BuildSettings = lBuildSettings;

            try
            {
                GetProjectSettings();
            }
            catch
            {
            }

            // A null result here means there is no debug tool, the tool is external, or the GDB
            // step threw; in each of these cases the server step is skipped.
            MCUPreferencesMap lGDBbuildSettings = null;

            try
            {
                lGDBbuildSettings = GetGDBSettings2();
            }
            catch
            {
            }

            try
            {
                if (lGDBbuildSettings != null)
                {
                    GetDebugServerSettings2(lGDBbuildSettings);

                }
            }
            catch
            {
            }
        }

        /// <summary>
        /// Writes build.project_path back into the shared BuildSettings, so the maps that later
        /// steps build from BuildSettings also carry that key.
        /// </summary>
        private void GetProjectSettings()
        {
            ProjectName = BuildSettings.get("sketch_name");
            ProjectOutputPath = BuildSettings.get("build.path");
            ProjectPath = BuildSettings.get("sketch_path");

            StepAction = BuildSettings.get("vs-cmd.Debug.StepOverGDB");
            ResetOnStopAction = BuildSettings.get("vs-cmd.Debug.ResetOnStop");

            BuildSettings.put("build.project_path", BuildSettings.get("sketch_path"));
        }

        /// <summary>
        /// Builds one merged map from four layers, where later putAll calls override earlier ones.
        /// The layers are the tools.&lt;server&gt; subtree, its debug subtree, the server's own
        /// subtree inside the debugger map, and then the vmserver or server subtree. It returns at
        /// once when no server tool was chosen.
        /// </summary>
        private void GetDebugServerSettings2(MCUPreferencesMap dbgSettings)
        {
            if (String.IsNullOrEmpty(DebugServerTool))
                return;
            var lData = new MCUPreferencesMap(BuildSettings);
            // get tool name
            string ToolKey = "tools." + DebugServerTool;
            var rPrefsMap = lData.createSubTree(ToolKey);
            lData.putAll(rPrefsMap);

            // get special properties of debugger
            rPrefsMap = rPrefsMap.createSubTree("debug");
            lData.putAll(rPrefsMap);

            rPrefsMap = dbgSettings.createSubTree(DebugServerTool);
            lData.putAll(rPrefsMap);

            var server = dbgSettings.createSubTree("vmserver");
            // The vmserver subtree takes priority, and the plain server subtree is used only when
            // vmserver yields no entries.
            if (server.Count == 0)
            {
                server = dbgSettings.createSubTree("server");
            }

            lData.putAll(server);

            // Copies the verbose setting only when it is non-empty, so an existing debug.verbose
            // value is not cleared.
            if(lData.@get("params.verbose")!="")
                lData.put("debug.verbose", lData.@get("params.verbose"));


            // From here on, every lookup uses the fully merged map and not the caller's map.
            dbgSettings = lData;



            // formatAndSplit expands the value against the merged map into tokens, which are
            // joined back with single spaces.
            DebugServerPath = string.Join(" ", CompilerStringReplacer.formatAndSplit(dbgSettings.get("path"), dbgSettings, true, false, false, false, false));

            DebugServerTargetScript = string.Join(" ", CompilerStringReplacer.formatAndSplit(dbgSettings.get("openocdscript"), dbgSettings, true, false, false, false, false));

            // The path is validated after placeholder expansion and before it is combined with the
            // command name.
            DebugServerPath = MicroToolHelper.MicroToolInstallHelper.ToolInstallerValidatePath(MsgConsumer, DebugServerPath, BuildSettings, dbgSettings,true);
            DebugServerCmd = string.Join(" ", CompilerStringReplacer.formatAndSplit(dbgSettings.get("cmd"), dbgSettings, true, false, false, false, false));
            DebugServerAddress = string.Join(" ", CompilerStringReplacer.formatAndSplit(dbgSettings.get("address"), dbgSettings, true, false, false, false, false));
            DebugServerArgs = string.Join(" ", CompilerStringReplacer.formatAndSplit(dbgSettings.get("args"), dbgSettings, true, false, false, false, false));

            // special cases
            if (DebugServerAddress.ToLower() == "none" || dbgSettings.get("address_no_default").ToLower() == "true")
            {
                DebugServerAddress = "";
            }
            else
            {
                if (string.IsNullOrEmpty(DebugServerAddress))
                {
                    if (!string.IsNullOrEmpty(DebugServerCmd))
                    {
                        DebugServerAddress = dbgSettings.get("vm.dbg.default.server_address");
                        if (string.IsNullOrEmpty(DebugServerAddress))
                            DebugServerAddress = "localhost:3333";
                    }
                }
            }

            // If DebugServerCmd is an absolute path, Path.Combine returns it unchanged and
            // DebugServerPath is ignored.
            DebugServerExeFullName = Path.Combine(DebugServerPath, DebugServerCmd);

            try
            {
                // When no args are given, the pattern is used after dropping its first token. For
                // example, a pattern expanding to "srv -f a.cfg" yields "-f a.cfg". An empty split
                // throws, and the exception is swallowed, which leaves the args empty.
                if (string.IsNullOrEmpty(DebugServerArgs))
                {
                    if (dbgSettings.get("pattern") != "")
                    {
                        var args = CompilerStringReplacer.formatAndSplit(dbgSettings.get("pattern"), dbgSettings, true, false, false, false, false);
                        DebugServerArgs = string.Join(" ", args, 1, args.Length - 1);
                    }
                }
            }
            catch
            {
            }

            DebugServerEnabled = true;
        }

        private MCUPreferencesMap GetGDBSettings2()
        {
            // The options for the launch reason are merged into BuildSettings itself, so they can
            // override debug.tool and they also reach the server step.
            var launch_reason = BuildSettings.get("vm.debug.launch.reason");
            var lOptions = BuildSettings.createSubTree("vs-cmd." + launch_reason);
            if (lOptions != null) {
                BuildSettings.putAll(lOptions);
            }

            string lTool = BuildSettings.get("debug.tool");
            if (string.IsNullOrEmpty(lTool))
                return null;

            DebugTool = lTool;

            // An external debugger produces only a message. Returning null means no GDB paths are
            // resolved and no server settings are built.
            if (lTool == "dbg_external")
            {
                errorMsg = BuildSettings.getMergeAndToString(lTool + ".start_message");
                return null;
            }

            lTool = "tools." + lTool;

            var lData = new MCUPreferencesMap(BuildSettings);
            var rPrefsMap = BuildSettings.createSubTree(lTool);

            // The missing-tool message is only recorded and the method continues; the toolchain
            // tool is exempt because it may have no tools subtree.
            if (rPrefsMap.Count == 0&&lTool!= "tools.toolchain")
                errorMsg = "ERROR: Debug tool not found: '" + lTool;

            lData.putAll(BuildSettings.createSubTree(lTool));

            // get special properties of debugger
            lData.putAll(lData.createSubTree("debug"));


            DebugServerInterfaceScript = string.Join(" ", CompilerStringReplacer.formatAndSplit(lData.get("server.build.openocddebugger"), lData, true, false, false, false, false));

            // the GDB stuff
            GDBFileName = string.Join(" ", CompilerStringReplacer.formatAndSplit(lData.get("cmd"), lData, true, false, false, false, false));
            GDBFilePath = string.Join(" ", CompilerStringReplacer.formatAndSplit(lData.get("path"), lData, true, false, false, false, false));

            // get application base path
            var fi = new FileInfo(Assembly.GetExecutingAssembly().Location);

            // create our path to the resources folder based on our application base path

            string alternative_gdbfilepath = string.Join(" ", CompilerStringReplacer.formatAndSplit(lData.get("alternative.path"), lData, true, false, false, false, false));
            alternative_gdbfilepath = Path.Combine(fi.DirectoryName, alternative_gdbfilepath);
            string alternative_gdbfilefullname = Path.Combine(alternative_gdbfilepath, GDBFileName);

            // This address survives only when the server step does not run, because that step
            // reassigns it without condition.
            DebugServerAddress = string.Join(" ", CompilerStringReplacer.formatAndSplit(lData.get("address"), lData, true, false, false, false, false));

            GDBFileFullName = Path.Combine(GDBFilePath, GDBFileName);

            // modify the GDB command and GDB path if the esp32 is used with a gdb 12 toolchain
            string toolchain_bin_path = string.Join(" ", CompilerStringReplacer.formatAndSplit(lData.get("debug.toolchain.path"), lData, true, false, false, false, false));
            // For this core with a toolchain path under a gdb 12 folder, GDB names with the two
            // listed prefixes are redirected. In each case the matching runtime tool is validated,
            // and GDB is taken from that tool's bin folder.
            if (lData.get("build.core")=="esp32"&& toolchain_bin_path.Contains(@"gdb\12."))
            {
                if (GDBFileName.StartsWith("xtensa-"))
                {
                    MicroToolHelper.MicroToolInstallHelper.ToolInstallerValidatePath(MsgConsumer, "{runtime.tools.xtensa-esp-elf-gdb-11.2-20220823.path}", BuildSettings, lData,true);

                    toolchain_bin_path = lData.get("runtime.tools.xtensa-esp-elf-gdb-11.2-20220823.path");
                    GDBFilePath = Path.Combine(toolchain_bin_path, "bin");
                    GDBFileFullName = Path.Combine(GDBFilePath, GDBFileName);
                }
                if (GDBFileName.StartsWith("riscv32-"))
                {
                    MicroToolHelper.MicroToolInstallHelper.ToolInstallerValidatePath(MsgConsumer, "{runtime.tools.riscv32-esp-elf-gdb-11.2-20220823.path}", BuildSettings, lData, true);
                    toolchain_bin_path = lData.get("runtime.tools.riscv32-esp-elf-gdb-11.2-20220823.path");
                    GDBFilePath = Path.Combine(toolchain_bin_path, "bin");
                    GDBFileFullName = Path.Combine(GDBFilePath, GDBFileName);
                }
            }

            // When the resolved file is missing, the code tries these in order: the name with
            // .exe, the name with .bat, then the same name inside the toolchain bin folder if that
            // folder exists. For the one GDB name checked below, an existing alternative file then
            // replaces whatever was chosen.
            if (!File.Exists(GDBFileFullName))
            {
                if (File.Exists(GDBFileFullName + ".exe"))
                {
                    GDBFileFullName += ".exe";
                }else if (File.Exists(GDBFileFullName+ ".bat"))
                {
                    GDBFileFullName += ".bat";
                }else if (Directory.Exists(toolchain_bin_path))
                {
                    GDBFileFullName = Path.Combine(toolchain_bin_path, GDBFileName);
                }

                // Special case where the avr-gdb.exe is not installed but the gdb.exe is a 32 bit
                if (File.Exists(alternative_gdbfilefullname) && GDBFileName == "avr-gdb.exe")
                {
                    GDBFileFullName = alternative_gdbfilefullname;
                }
            }

            var args = CompilerStringReplacer.formatAndSplit(lData.get("args"), lData, true, false, false, false, false);


            GDBArguments = string.Join(" ", args);

            // The server tool name is taken from the first non-empty key among the six keys
            // checked, in the order listed.
            DebugServerTool = lData.get("vmserver");
            if (String.IsNullOrEmpty(DebugServerTool)) DebugServerTool = lData.get("vmserver.tool");
            if (String.IsNullOrEmpty(DebugServerTool)) DebugServerTool = lData.get("server");
            if (String.IsNullOrEmpty(DebugServerTool)) DebugServerTool = lData.get("server.tool");
            if (String.IsNullOrEmpty(DebugServerTool)) DebugServerTool = lData.get("debug_server");
            if (String.IsNullOrEmpty(DebugServerTool)) DebugServerTool = lData.get("pre_init.tool");

            // Unlike the server step, this copy runs even when the value is empty, so it can clear
            // debug.verbose.
            lData.put("debug.verbose", lData.get("params.verbose"));
            ToolingSystem = lData.get("toolingsystem");
            // The returned map becomes the server step's input, which looks up the DebugServerTool
            // subtree inside it.
            return lData;
        }
    }
}
