/*
 * Builds the JSON launch configuration for a GDB machine-interface debug session from the board's
 * build settings and leaves the result in MILaunchProps. LaunchPrepareLocalDebugger can first wait
 * after upload. It then loads a launch JSON template from the project folder or the platform
 * folders. For script-based tooling it writes a .vmgdbinit GDB script into the build folder; that
 * script starts the debug server over a pipe. Next it fills the $(...) placeholders in each
 * top-level JSON property and rebuilds setupCommands. GetSingleDebugServerFileCommand turns one
 * server-script setting into a --file argument. An exception in the outer body clears
 * MILaunchProps.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using Visual.Micro.TorneZaAPI;
using Visual.Micro.TorneZaAPI.debug;
using Newtonsoft.Json.Linq;
using Visual.Micro.DebugHelpers;
using Visual.Micro.Utils;
using Visual.Micro.VSInterfaces;

namespace Visual.Micro.UIDebug
{
   /// <summary>
   /// Holds the result of the last LaunchPrepareLocalDebugger call in its two public fields, so one
   /// instance carries one prepared launch at a time.
   /// </summary>
   public class DebugLauncherHelper
   {
      /// <summary>
      /// Replaced on every call to LaunchPrepareLocalDebugger. The toolchain path later overwrites
      /// its GDB path and arguments and clears its debug server fields, so readers see the adjusted
      /// values, not the raw settings.
      /// </summary>
      public MILauncherProperties MILauncherProperties;
      /// <summary>
      /// Serialised launch JSON. It is empty when no template was found, when the template was
      /// empty, or when the outer body threw. It can still hold unprocessed template text if the
      /// toolchain branch returns early.
      /// </summary>
      public string MILaunchProps = "";

      // ####################################################################################################

      public void LaunchPrepareLocalDebugger(IVMPropertyEvaluationVS IDEApp, dynamic builderWrapper, string configurationName, IdeMessageConsumer MsgConsumer, dynamic oProjectForEvaluation)
      {
         try
         {
            // The dynamic values are converted to the typed locals at run time. If the wrapper
            // returns an incompatible object, the conversion throws into the outer catch, which
            // clears MILaunchProps.
            dynamic oSketch = builderWrapper.Sketch;
            SketchBuilder oBuildBuilder = oSketch;
            var BuildProperties = builderWrapper.getBoardPreferences();
            MCUPreferencesMap BuildSettings = BuildProperties;

            // Delay any launch at request
            if (BuildSettings.get("vm.ide.dbg.launch.delay_after_upload") != "")
            {
               // The setting is either a millisecond count or "true". For example, "true" becomes
               // 2000 ms and "1500" stays 1500 ms.
               var NbMillisecondsDelay = BuildSettings.get("vm.ide.dbg.launch.delay_after_upload");
               int nbms = 0;
               if (NbMillisecondsDelay == "true") NbMillisecondsDelay = "2000";
               // A non-numeric value makes TryParse fail and leaves nbms at 0, so nothing waits;
               // zero or negative values also skip the wait.
               int.TryParse(NbMillisecondsDelay, out nbms);
               if (nbms > 0)
               {
                  // Blocks the calling thread for the whole delay before any launch file is read.
                  System.Threading.Thread.Sleep(nbms);
               }
            }

            // Resolves the paths and debugger options from the build settings. A construction
            // error is only reported; preparation continues with whatever the object holds.
            MILauncherProperties = new MILauncherProperties(BuildSettings, MsgConsumer);
            if (MILauncherProperties.errorMsg != "")
            {
               MsgConsumer.builderMessage(MILauncherProperties.errorMsg);
            }


            this.MILaunchProps = "";
            // Any non-empty value forces script-based tooling, whatever text the setting contains.
            if (!string.IsNullOrEmpty(BuildSettings.get("debug.toolingsystem"))) MILauncherProperties.ToolingSystem = "gdbscript";


            // The project folder is both the search root for external launch files and the value
            // of $(WorkspaceRoot), $(ProjectDir) and $(ProjectPath).
            string strProjectPath = MILauncherProperties.ProjectPath;
            string strProjectOutputPath = MILauncherProperties.ProjectOutputPath;
            string glDebuggerExeFullName = MILauncherProperties.GDBFileFullName;

            string strDebugServerPath = MILauncherProperties.DebugServerPath;
            string strDebugServerCmd = MILauncherProperties.DebugServerCmd;
            string strDebugServerExeFullName = MILauncherProperties.DebugServerExeFullName;
            string strDebugServerAddress = MILauncherProperties.DebugServerAddress;


            // Prefers the .elf image. Backslashes become forward slashes so GDB accepts the path
            // in its arguments.
            string Debugger_File = CompilerStringReplacer.replaceFromMapping("{build.path}/{build.project_name}.elf", BuildSettings).Replace("\\", "/");  
            // The .bin path is used without checking that it exists, so Debugger_File always names
            // one of the two candidates.
            if (!File.Exists(Debugger_File)) Debugger_File = CompilerStringReplacer.replaceFromMapping("{build.path}/{build.project_name}.bin", BuildSettings).Replace("\\", "/");  // was there a .bin with debug info ?

            string config_name = configurationName;
            string prj_name = BuildSettings.get("build.project_name");
            string sMICustomFilePathName = "";
            string MICustomFilePathExpanded = "";

            // External debuggers take their launch file from the project folder, searched from
            // most to least specific. For example, board "b" and configuration "Debug" try
            // b.Debug.debugger_launch.json, then Debug.debugger_launch.json, then
            // debugger_launch.json.
            if (MILauncherProperties.DebugTool == "dbg_external")
            {
               MICustomFilePathExpanded = Path.Combine(strProjectPath, BuildSettings.getMergeAndToString("build.board") + "." + config_name + ".debugger_launch.json");
               if (!File.Exists(MICustomFilePathExpanded)) MICustomFilePathExpanded = Path.Combine(strProjectPath, config_name + ".debugger_launch.json");
               if (!File.Exists(MICustomFilePathExpanded)) MICustomFilePathExpanded = Path.Combine(strProjectPath, "debugger_launch.json");

               if (File.Exists(MICustomFilePathExpanded))
               {
                  this.MILaunchProps = File.ReadAllText(MICustomFilePathExpanded);
                  MsgConsumer.builderMessage("Launching custom debugger: file:///" + MICustomFilePathExpanded);
               }
               else
               {
                  // No external file was found, so the method returns quietly with MILaunchProps
                  // still empty and no message.
                  return;
               }
            }
            else
            {
               // use default MI GDB debugger launch properties
               sMICustomFilePathName = BuildSettings.get("tools.mi.default.launch");
               // The template path is itself a pattern, so {...} references in the setting are
               // expanded from the build settings before the file is looked up.
               MICustomFilePathExpanded = CompilerStringReplacer.replaceFromMapping(sMICustomFilePathName, BuildSettings);

               if (File.Exists(MICustomFilePathExpanded))
               {
                  this.MILaunchProps = File.ReadAllText(MICustomFilePathExpanded);
               }
               else
               {
                  // When the configured template is missing, falls back to the platform's default
                  // template under the IDE platforms folder.
                  sMICustomFilePathName = "{runtime.vm.ide.platforms.path}/default/debuggers/vm_mi/debugger_launch.json";
                  MICustomFilePathExpanded = CompilerStringReplacer.replaceFromMapping(sMICustomFilePathName, BuildSettings);

                  if (File.Exists(MICustomFilePathExpanded))
                  {
                     this.MILaunchProps = File.ReadAllText(MICustomFilePathExpanded);
                  }

                  MICustomFilePathExpanded = CompilerStringReplacer.replaceFromMapping(sMICustomFilePathName, BuildSettings);
                  if (File.Exists(MICustomFilePathExpanded))
                  {
                     this.MILaunchProps = File.ReadAllText(MICustomFilePathExpanded);
                  }

               }
            }

            // Covers both a missing default template and an existing file with no text. Both stop
            // here before JSON parsing.
            if (string.IsNullOrEmpty(this.MILaunchProps))
            {
               MsgConsumer.builderMessage("ERROR: Unable to launch the GDB debugger. The debugger is not configured (empty json result).");
               return;
            }

            // Invalid JSON throws here into the outer catch, which reports the parse error and
            // clears MILaunchProps.
            JObject oLaunchJson = JObject.Parse(MILaunchProps);
            AddSourceFileMap(oLaunchJson, oBuildBuilder);

            // Errors inside this block are reported through uploaderMessage only. The JSON is
            // still serialised afterwards with whatever substitutions finished before the failure.
            try
            {
               string strBuildPath = "{build.path}";
               strBuildPath = CompilerStringReplacer.replaceFromMapping(strBuildPath, BuildSettings).Replace("\\", "/");
               // Output path of the generated GDB script. The gdbscript argument string and the
               // toolchain GDB arguments both source this same file, so it must be written before
               // GDB starts.
               string sGDBScriptRunOpenOCD = Path.Combine(strBuildPath, ".vmgdbinit");
               string sGDBScriptTemplateRunOpenOCD = "{runtime.vm.ide.platforms.path}/default/debuggers/vm_mi/GDBScript_RunOpenOCD.txt";
               sGDBScriptTemplateRunOpenOCD = CompilerStringReplacer.replaceFromMapping(sGDBScriptTemplateRunOpenOCD, BuildSettings);
               string sDebugServerLogFile = "{build.path}/{build.project_name}_DebugOpenOCD.log";
               string sDebugGDBLogFile = "{build.path}/{build.project_name}_DebugGDB.log";
               sDebugServerLogFile = CompilerStringReplacer.replaceFromMapping(sDebugServerLogFile, BuildSettings);
               sDebugGDBLogFile = CompilerStringReplacer.replaceFromMapping(sDebugGDBLogFile, BuildSettings);

               // Script-based tooling for a built-in debug server. The server command line is
               // baked into the generated script rather than passed through the launch JSON.
               if (MILauncherProperties.ToolingSystem == "gdbscript" && MILauncherProperties.DebugTool != "dbg_external" && MILauncherProperties.DebugTool != "toolchain")
               {
                  string GDBScriptTemplateRunOpenOCDContents = File.ReadAllText(sGDBScriptTemplateRunOpenOCD);

                  // The escaped "\\n" puts a literal backslash-n into the script, which GDB's echo
                  // command prints as a newline.
                  string DebugServerSetupScripts = "echo Running Setup Actions\\n";




                  // Adapter speed defaults to 5000 unless debug.gdbscript.adapter_khz gives
                  // another value.
                  string adapter_khz = "5000";
                  string command_port_part = "";

                  if (BuildSettings.get("debug.gdbscript.adapter_khz") != "")
                  {
                     adapter_khz = BuildSettings.get("debug.gdbscript.adapter_khz");
                  }


                  // StepOver Support
                  if (MILauncherProperties.StepAction.Trim().ToLower() == "until")
                  {
                     string GDBScript_ApplyStepOver = "{runtime.vm.ide.platforms.path}/default/debuggers/vm_mi/GDBScript_until.txt";
                     GDBScript_ApplyStepOver = CompilerStringReplacer.replaceFromMapping(GDBScript_ApplyStepOver, BuildSettings);
                     DebugServerSetupScripts += File.ReadAllText(GDBScript_ApplyStepOver);
                  }

                  // ResetOnStop Support
                  if (MILauncherProperties.ResetOnStopAction.Trim().ToLower() == "true")
                  {
                     string GDBScript_ResetOnStop = "{runtime.vm.ide.platforms.path}/default/debuggers/vm_mi/GDBScript_RestartOnStop.txt";
                     GDBScript_ResetOnStop = CompilerStringReplacer.replaceFromMapping(GDBScript_ResetOnStop, BuildSettings);
                     DebugServerSetupScripts += File.ReadAllText(GDBScript_ResetOnStop);
                  }

                  string adapter_khz_part = "";
                  string ServerArgs = MILauncherProperties.DebugServerArgs;
                  // If the server arguments already set adapter_khz, the value token after it is
                  // rewritten. For example, -c "adapter_khz 1000" splits into ...,
                  // "\"adapter_khz", "1000\"" and the second token becomes 5000". If the token is
                  // written without the leading quote, IndexOf returns -1, so foundKhz is 0 and
                  // the arguments stay unchanged.
                  if (ServerArgs.Contains("adapter_khz"))
                  {
                     var args = ServerArgs.Split(' ').ToList();
                     int foundKhz = args.IndexOf("\"adapter_khz") + 1;
                     if (foundKhz > 0)
                     {
                        args[foundKhz] = adapter_khz + "\"";
                        ServerArgs = string.Join(" ", args.ToArray());
                     }
                  }
                  else
                  {
                     // When no adapter_khz is present, a -c option is prepared. It is inserted
                     // next to -d2 on the following line.
                     adapter_khz_part = " -c \"adapter_khz " + adapter_khz + "\"";
                  }

                  // The "-d2" text is the anchor. The pipe port, disabled telnet and adapter_khz
                  // options are added only if the arguments contain it. This must run before the
                  // log level replacement below, which rewrites -d2.
                  ServerArgs = ServerArgs.Replace("-d2", "-d2 -c \"gdb_port pipe; telnet_port disabled\"" + adapter_khz_part);

                  // Removing the log option only works when the arguments contain exactly -l
                  // "{<log path>}" followed by a space.
                  command_port_part = "-l \"{" + sDebugServerLogFile + "}\" ";
                  if (BuildSettings.get("debug.gdbscript.openocd.filelog") == "false")
                  {
                     ServerArgs = ServerArgs.Replace(command_port_part, "");
                  }
                  // A configured log level turns -d2 into -dN, for example loglevel 3 gives -d3.
                  // This includes the -d2 just inserted above.
                  if (BuildSettings.get("debug.gdbscript.openocd.loglevel") != "")
                  {
                     ServerArgs = ServerArgs.Replace("-d2", "-d" + BuildSettings.get("debug.gdbscript.openocd.loglevel"));
                  }

                  string sGDBParams = "";
                  // Pulls each quoted -ex command out of the GDB arguments as one script line. For
                  // example, -ex "set a" -ex "b" splits on quotes into "-ex ", "set a", " -ex ",
                  // "b", "" and produces "set a\r\nb\r\n". The i++ skips the command text just
                  // used.
                  List<String> parts = MILauncherProperties.GDBArguments.Split('"').ToList();
                  for (int i = 0; i < parts.Count; i++)
                  {
                     if (parts[i].Trim() == "-ex")
                     {
                        if (parts[i+1] != "") 
                        {
                           sGDBParams += parts[i+1].Trim() + "\r\n";
                           i++;
                        }
                     }
                  }

                  // The template uses both the $(...) and ${...} placeholder forms. Each is
                  // replaced with a literal string, so a placeholder missing from the template is
                  // simply ignored.
                  GDBScriptTemplateRunOpenOCDContents = GDBScriptTemplateRunOpenOCDContents.Replace("$(DebugServerSetupScripts)", DebugServerSetupScripts);
                  GDBScriptTemplateRunOpenOCDContents = GDBScriptTemplateRunOpenOCDContents.Replace("${DebugServerToolName}", MILauncherProperties.DebugTool);
                  GDBScriptTemplateRunOpenOCDContents = GDBScriptTemplateRunOpenOCDContents.Replace("$(DebugServerPath)", MILauncherProperties.DebugServerExeFullName.Replace("\\", "/"));
                  GDBScriptTemplateRunOpenOCDContents = GDBScriptTemplateRunOpenOCDContents.Replace("$(DebugServerCommands)", ServerArgs.Replace("\\", "/"));
                  GDBScriptTemplateRunOpenOCDContents = GDBScriptTemplateRunOpenOCDContents.Replace("$(GDBArguments)", sGDBParams);
                  GDBScriptTemplateRunOpenOCDContents = GDBScriptTemplateRunOpenOCDContents.Replace("$(GDBLogFile)", sDebugGDBLogFile);
                  // Overwrites any earlier .vmgdbinit in the build folder on every launch.
                  File.WriteAllText(sGDBScriptRunOpenOCD, GDBScriptTemplateRunOpenOCDContents);
               }
               else if(MILauncherProperties.DebugTool == "toolchain" && MILauncherProperties.DebugTool != "dbg_external")
               {
                  // Only the value "gcc" is accepted. Returning here skips serialisation, so
                  // MILaunchProps keeps the unprocessed template text.
                  if(BuildSettings.get("debug.toolchain") != "gcc")
                  {
                     MsgConsumer.builderMessage("ERROR: No debug.toolchain can be found in the Arduino 2 Configuration");
                     MILauncherProperties.errorMsg = "ERROR: No debug.toolchain can be found in the Arduino 2 Configuration";
                     return;
                  }
                  string GDBScriptTemplateRunOpenOCDContents = File.ReadAllText(sGDBScriptTemplateRunOpenOCD);

                  string DebugServerSetupScripts = "echo Running Setup Actions\\n";

                  // Builds a setting key from the server name, not a path. For example,
                  // debug.server "x" gives the key debug.server.x.path, whose value is then looked
                  // up and expanded.
                  string debugserverpath = CompilerStringReplacer.replaceFromMapping("debug.server.{debug.server}.path", BuildSettings);
                  string DebugServerPath = "";
                  if (BuildSettings.get(debugserverpath) != "")
                  {
                     DebugServerPath = CompilerStringReplacer.replaceFromMapping(BuildSettings.get(debugserverpath), BuildSettings);
                  }
                  else
                  {
                     // Without a server path this branch returns, again leaving MILaunchProps as
                     // the unprocessed template.
                     MsgConsumer.builderMessage("ERROR: No debug.tool can be found in the Arduino 2 Configuration");
                     return;
                  }

                  string pack_cmd = "";

                  string debugserver_scripts_dir = CompilerStringReplacer.replaceFromMapping("debug.server.{debug.server}.scripts_dir", BuildSettings);
                  string debugserver_scripts_dir_location = null;
                  if (!string.IsNullOrEmpty(BuildSettings.get(debugserver_scripts_dir)))
                  {
                     debugserver_scripts_dir_location = CompilerStringReplacer.replaceFromMapping(BuildSettings.get(debugserver_scripts_dir), BuildSettings);
                     // The scripts folder becomes a -s search directory.
                     // GetSingleDebugServerFileCommand also uses it to resolve relative script
                     // names.
                     pack_cmd += "-s \"" + debugserver_scripts_dir_location + "\"";
                  }

                  string ProjectDir = CompilerStringReplacer.replaceFromMapping("{build.project_path}", BuildSettings);
                  string debugserver_script = CompilerStringReplacer.replaceFromMapping("debug.server.{debug.server}.script", BuildSettings);

                  // A single script setting takes priority. Otherwise every debug.server.* key
                  // containing ".scripts." adds its own --file argument, in the order the settings
                  // map enumerates its keys.
                  if (!string.IsNullOrEmpty(BuildSettings.get(debugserver_script)))
                  {
                     pack_cmd += GetSingleDebugServerFileCommand(BuildSettings, debugserver_script, ProjectDir, debugserver_scripts_dir_location);
                  }
                  else
                  {
                     foreach (string key in BuildSettings.Keys)
                     {
                        if (key.StartsWith("debug.server.") && key.Contains(".scripts."))
                        {
                           debugserver_script = CompilerStringReplacer.replaceFromMapping(key, BuildSettings);
                           pack_cmd += GetSingleDebugServerFileCommand(BuildSettings, debugserver_script, ProjectDir, debugserver_scripts_dir_location);
                        }
                     }
                  }
                  // Not sure why STM32 folk dont specifiy this until later in the startup by default
                  pack_cmd += " -c \"gdb_port pipe\"";
                  pack_cmd += " -c \"telnet_port 0\"";

                  // Tries the prefix+"gdb.exe" name first. The "-gdb.exe" fallback is used without
                  // checking that it exists.
                  string DebugGDBPath = CompilerStringReplacer.replaceFromMapping("{debug.toolchain.path}{debug.toolchain.prefix}gdb.exe", BuildSettings);
                  if(!File.Exists(DebugGDBPath))
                  {
                     DebugGDBPath = CompilerStringReplacer.replaceFromMapping("{debug.toolchain.path}{debug.toolchain.prefix}-gdb.exe", BuildSettings);
                  }

                  if(!string.IsNullOrEmpty(DebugGDBPath))
                  {
                     this.MILauncherProperties.GDBFileFullName = DebugGDBPath;
                  }

                  // Appends to the existing arguments: paging off, a 5 second remote timeout, and
                  // sourcing the generated script.
                  MILauncherProperties.GDBArguments += "-ex \"set pagination off\" -ex \"set remotetimeout 5\" -ex \"source -s -v " + sGDBScriptRunOpenOCD + "\"";

                  string gdb_postAttachCommands = "";
                  List<string> debugappcommands = new List<string>();
                  // Post-attach commands come from numbered settings first. Only if there are none
                  // is the project's debug_custom.json read, and only for the core value tested
                  // below.
                  foreach (string key in BuildSettings.Keys)
                  {
                     if (key.StartsWith("debug.cortex-debug.custom.postAttachCommands."))
                     {
                        debugappcommands.Add(BuildSettings[key]);
                     }
                  }
                  if(debugappcommands.Count > 0)
                  {
                     // The echo lines around the commands mark their start and end in GDB's
                     // output.
                     gdb_postAttachCommands += "echo Running Arduino2 PostAttachCommands....\r\n";
                     foreach (string postattachcommand in debugappcommands)
                     {
                        gdb_postAttachCommands += postattachcommand + "\r\n";
                     }
                     gdb_postAttachCommands += "echo Arduino2 PostAttachCommands Completed\r\n";
                  }
                  else if(BuildSettings.get("build.core") == "esp32")
                  {
                     string sDebugCustomFile = Path.Combine(ProjectDir, "debug_custom.json");
                     if(File.Exists(sDebugCustomFile))
                     {
                        JObject oDebugCustom = JObject.Parse(File.ReadAllText(sDebugCustomFile));
                        if(oDebugCustom.Property("postAttachCommands") != null)
                        {
                           if(oDebugCustom.Property("postAttachCommands").HasValues)
                           {
                              // Each array element is converted to string. A non-string element
                              // throws into the inner catch and stops the rest of the formatting.
                              foreach (string postattachcommand in oDebugCustom.Property("postAttachCommands").Value)
                              {
                                 // custom state to paste in
                                 gdb_postAttachCommands += postattachcommand + "\r\n";
                              }
                           }
                        }
                     }
                  }

                  List<string> debugrestartcommands = new List<string>();
                  foreach (string key in BuildSettings.Keys)
                  {
                     if (key.StartsWith("debug.cortex-debug.custom.OverrideRestartCommands."))
                     {
                        debugrestartcommands.Add(BuildSettings[key]);
                     }
                  }

                  // Fills the same template as the script branch. Here $(GDBArguments) receives
                  // the post-attach commands instead of the -ex list.
                  GDBScriptTemplateRunOpenOCDContents = GDBScriptTemplateRunOpenOCDContents.Replace("$(DebugServerSetupScripts)", DebugServerSetupScripts);
                  GDBScriptTemplateRunOpenOCDContents = GDBScriptTemplateRunOpenOCDContents.Replace("${DebugServerToolName}", MILauncherProperties.DebugTool);
                  GDBScriptTemplateRunOpenOCDContents = GDBScriptTemplateRunOpenOCDContents.Replace("$(DebugServerPath)", DebugServerPath.Replace("\\", "/"));
                  GDBScriptTemplateRunOpenOCDContents = GDBScriptTemplateRunOpenOCDContents.Replace("$(DebugServerCommands)", pack_cmd.Replace("\\", "/"));
                  GDBScriptTemplateRunOpenOCDContents = GDBScriptTemplateRunOpenOCDContents.Replace("$(GDBArguments)", gdb_postAttachCommands);
                  GDBScriptTemplateRunOpenOCDContents = GDBScriptTemplateRunOpenOCDContents.Replace("$(GDBLogFile)", sDebugGDBLogFile);
                  File.WriteAllText(sGDBScriptRunOpenOCD, GDBScriptTemplateRunOpenOCDContents);

                  // The server now starts from the script. Clearing these fields makes the
                  // non-script substitution pass replace the server placeholders with empty text.
                  MILauncherProperties.DebugServerExeFullName = "";
                  MILauncherProperties.DebugServerArgs = "";
                  MILauncherProperties.DebugServerAddress = "";
               }

               // Each top-level property is rewritten as text. ToString on an object or array
               // yields its JSON text, so a non-string value that contains a placeholder is stored
               // back as a string.
               foreach (JProperty itemUpdate in oLaunchJson.Properties())
               {
                  string strUpdatedString = itemUpdate.Value.ToString();
                  // Properties without any "$(" are left untouched, except setupCommands, which is
                  // always rebuilt below.
                  if (!strUpdatedString.Contains("$(") && itemUpdate.Name != "setupCommands") continue;
                  strUpdatedString = strUpdatedString.Replace("$(WorkspaceRoot)", strProjectPath);
                  strUpdatedString = strUpdatedString.Replace("$(workspaceRoot)", strProjectPath); 


                  // If the GDB path contains this toolchain folder name and the same path with the
                  // other folder name exists, the path is switched for the matching core. It runs
                  // for every property but only changes the path once.
                  if (MILauncherProperties.GDBFileFullName.Contains("gcc8_4_0-esp-2021r2"))
                  {
                     if (File.Exists(MILauncherProperties.GDBFileFullName.Replace("gcc8_4_0-esp-2021r2", "gcc8_4_0-esp-2021r1")))
                     {
                        if (BuildSettings.get("build.core") == "esp32")
                        {
                           MILauncherProperties.GDBFileFullName = MILauncherProperties.GDBFileFullName.Replace("gcc8_4_0-esp-2021r2", "gcc8_4_0-esp-2021r1");
                        }
                     }
                  }




                  strUpdatedString = strUpdatedString.Replace("$(MIDebuggerPath)", MILauncherProperties.GDBFileFullName);
                  strUpdatedString = strUpdatedString.Replace("$(miDebuggerPath)", MILauncherProperties.GDBFileFullName);
                  if (MILauncherProperties.ToolingSystem == "gdbscript" && MILauncherProperties.DebugTool != "dbg_external")
                  {
                     // Strips every "\bin" or "/bin" from the GDB folder to find the toolchain
                     // root. For example, C:/tc/bin gives C:/tc, so the data directory checked is
                     // C:/tc/share/gdb.
                     string sGDBDir = MILauncherProperties.GDBFilePath.Replace("\\bin", "").Replace("/bin", "").Replace("\\", "/");
                     string sGDBShareDir = Path.Combine(sGDBDir, "share", "gdb");
                     string sGDBShareDirText = " ";
                     if (Directory.Exists(sGDBShareDir))
                     {
                        sGDBShareDirText = " --data-directory \"" + sGDBShareDir + "\" ";
                     }
                     // Quiet start, the build folder as source directory, a 10 second remote
                     // timeout (-l), an optional data directory, the image file, and then sourcing
                     // the generated script.
                     string sGDBArgs = "-q --directory \"" + strBuildPath + "\" -l 10" + sGDBShareDirText + "\"" + Debugger_File + "\" -ex \"source -s -v " + sGDBScriptRunOpenOCD + "\" ";
                     strUpdatedString = strUpdatedString.Replace("$(MIDebuggerArgs)", sGDBArgs);
                     strUpdatedString = strUpdatedString.Replace("$(miDebuggerArgs)", sGDBArgs);

                     if (itemUpdate.Name == "setupCommands")
                     {
                        // The generated script already does the setup, so setupCommands is
                        // replaced with an empty array.
                        itemUpdate.Value = new JArray();
                        continue;
                     }

                  }
                  else
                  {
                     // Without the script, the configured GDB arguments and debug server settings
                     // are passed straight into the launch JSON.
                     strUpdatedString = strUpdatedString.Replace("$(MIDebuggerArgs)", MILauncherProperties.GDBArguments);
                     strUpdatedString = strUpdatedString.Replace("$(miDebuggerArgs)", MILauncherProperties.GDBArguments);


                     strUpdatedString = strUpdatedString.Replace("$(DebugServerPath)", MILauncherProperties.DebugServerExeFullName);
                     strUpdatedString = strUpdatedString.Replace("$(debugServerPath)", MILauncherProperties.DebugServerExeFullName);
                     strUpdatedString = strUpdatedString.Replace("$(DebugServerArgs)", MILauncherProperties.DebugServerArgs);
                     strUpdatedString = strUpdatedString.Replace("$(debugServerArgs)", MILauncherProperties.DebugServerArgs);
                     strUpdatedString = strUpdatedString.Replace("$(miDebuggerServerAddress)", MILauncherProperties.DebugServerAddress);
                     strUpdatedString = strUpdatedString.Replace("$(MIDebuggerServerAddress)", MILauncherProperties.DebugServerAddress);

                     if (itemUpdate.Name == "setupCommands")
                     {
                        // Each optional GDB script is copied into the build folder and sourced as
                        // one setup command. A failed copy is skipped silently, so the array can
                        // end up empty.
                        JArray arrayCommand = new JArray();
                        if (MILauncherProperties.StepAction.Trim().ToLower() == "until")
                        {
                           try
                           {
                              string sSrc = "{runtime.vm.ide.platforms.path}/default/debuggers/vm_mi/GDBScript_until.txt";
                              string sDest = "{build.path}\\GDBScript_until.txt";
                              string sSrcOut = CompilerStringReplacer.replaceFromMapping(sSrc, BuildSettings);
                              string sDestOut = CompilerStringReplacer.replaceFromMapping(sDest, BuildSettings);
                              File.Copy(sSrcOut, sDestOut, true);
                              JObject objSetupCommand = new JObject();
                              objSetupCommand.Add("text", string.Format("source -s -v {0}", sDestOut));
                              objSetupCommand.Add("description", "Adjust GDB StepOver");
                              objSetupCommand.Add("ignoreFailures", false);
                              arrayCommand.Add(objSetupCommand);
                           }
                           catch {}
                        }

                        if (MILauncherProperties.ResetOnStopAction.Trim().ToLower() == "true")
                        {
                           try
                           {
                              string sSrc = "{runtime.vm.ide.platforms.path}/default/debuggers/vm_mi/GDBScript_RestartOnStop.txt";
                              string sDest = "{build.path}\\GDBScript_RestartOnStop.txt";
                              string sSrcOut = CompilerStringReplacer.replaceFromMapping(sSrc, BuildSettings);
                              string sDestOut = CompilerStringReplacer.replaceFromMapping(sDest, BuildSettings);
                              File.Copy(sSrcOut, sDestOut, true);
                              JObject objSetupCommand = new JObject();
                              objSetupCommand.Add("text", string.Format("source -s -v {0}", sDestOut));
                              objSetupCommand.Add("description", "Adjust GDB Kill");
                              objSetupCommand.Add("ignoreFailures", false);
                              arrayCommand.Add(objSetupCommand);
                           }
                           catch {}
                        } 

                        itemUpdate.Value = arrayCommand;
                        continue;

                     }

                  }

                  // The image path from above fills all four spellings of the target placeholder.
                  strUpdatedString = strUpdatedString.Replace("$(debugInfo.target)", Debugger_File);
                  strUpdatedString = strUpdatedString.Replace("$(DebugInfo.target)", Debugger_File);
                  strUpdatedString = strUpdatedString.Replace("$(Program)", Debugger_File);
                  strUpdatedString = strUpdatedString.Replace("$(program)", Debugger_File);
                  // $(build.path), $(buildPath) and $(OutDir) take the project output path from
                  // the launcher properties, not the {build.path} value used for the script.
                  strUpdatedString = strUpdatedString.Replace("$(build.path)", strProjectOutputPath);
                  strUpdatedString = strUpdatedString.Replace("$(buildPath)", strProjectOutputPath);
                  strUpdatedString = strUpdatedString.Replace("$(OutDir)", strProjectOutputPath);
                  strUpdatedString = strUpdatedString.Replace("$(ProjectDir)", strProjectPath);
                  strUpdatedString = strUpdatedString.Replace("$(ProjectPath)", strProjectPath);
                  strUpdatedString = strUpdatedString.Replace("$(Project)", prj_name);
                  strUpdatedString = strUpdatedString.Replace("$(build.project_name)", prj_name);


                  // Any text left after these replacements goes to the IDE's build property
                  // evaluator with the caller's project object.
                  strUpdatedString = IDEApp.VSBuildPropertyEvaluate(oProjectForEvaluation, strUpdatedString);


                  itemUpdate.Value = strUpdatedString;
               }

               // extra updates based on specific launch properties
               JProperty oVisualizerFileName = oLaunchJson.Property("visualizerFileName");
               string visualizerFileName = "";
               if (oVisualizerFileName != null) visualizerFileName = oVisualizerFileName.Value.ToString();
               string visualizerPath = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
               string MicrosoftDefaultmodelsdotnatvis_Path = visualizerPath + "\\Micro Platforms\\Default\\Debuggers\\VM_MI\\debugger_natvis.natvis";

               if (!string.IsNullOrEmpty(visualizerFileName) && File.Exists(visualizerFileName))
               {
                  string VisualizerFileData = File.ReadAllText(visualizerFileName);
                  // Board name plus variant, for example "Board(v1)". Backslashes are doubled
                  // before insertion.
                  string DebuggerHardwareInfo = BuildSettings.get("name") + "(" + BuildSettings.get("build.variant") + ")";
                  VisualizerFileData = VisualizerFileData.Replace("$(CurrentBoard)", (DebuggerHardwareInfo).Replace("\\", "\\\\"));
                  VisualizerFileData = VisualizerFileData.Replace("$(HardwareInfo)", (DebuggerHardwareInfo).Replace("\\", "\\\\"));
                  VisualizerFileData = VisualizerFileData.Replace("$(DebuggerHardwareInfo)", (DebuggerHardwareInfo).Replace("\\", "\\\\"));

                  string sTempVisualizerFileName = Path.Combine(MILauncherProperties.ProjectOutputPath, "debugger_tmp.natvis");                  
                  // Deleting first means the temporary visualizer file is fully replaced on each
                  // launch.
                  if (File.Exists(sTempVisualizerFileName)) File.Delete(sTempVisualizerFileName);
                  File.WriteAllText(sTempVisualizerFileName, VisualizerFileData);

                  if (oLaunchJson.Property("visualizerFile") != null) oLaunchJson.Property("visualizerFile").Value = sTempVisualizerFileName;
                  else oLaunchJson.Add("visualizerFile", sTempVisualizerFileName);
               }

               // a fix for gcc8.3.0 - 
               if (oLaunchJson.Property("showDisplayString") == null) oLaunchJson.Add("showDisplayString", true);
            }
            catch (Exception ex)
            {
               // Formatting errors go to the uploader output. The builder output is used for the
               // outer errors.
               MsgConsumer.uploaderMessage("ERROR: Launch properties formatting error: " + ex.Message);
            }

            // Serialises the JSON even after a formatting error, so a partly substituted
            // configuration can still be returned.
            MILaunchProps = oLaunchJson.ToString();

            // Verbose upload mode prints the final launch JSON after a blank separator line.
            if (BuildSettings.get("vm.runtime.upload.verbose") == "true")
            {
               MsgConsumer.uploaderMessage(" ");
               MsgConsumer.uploaderMessage("// MI Debugger Properties");
               MsgConsumer.uploaderMessage(MILaunchProps);
            }


         }
         catch (Exception ex)
         {
            // Clearing the field keeps a half-built configuration from being used after an
            // unexpected failure.
            this.MILaunchProps = "";
            MsgConsumer.builderMessage("ERROR: Unable to launch the GDB debugger. " + ex.Message);
         }

      }

      // ####################################################################################################

      private void AddSourceFileMap(JObject oLaunchJson, SketchBuilder skb)
      {
      }


      /// <summary>
      /// Reads the setting named by PatternToMerge, expands it, and returns " --file \"path\"". It
      /// returns an empty string when no file is found. The value is checked as given, then under
      /// ScriptDir, then under ProjectDir; only the last match emits the combined path. For
      /// example, "board/x.cfg" found under ScriptDir emits --file "board/x.cfg". The leading space
      /// lets results be appended directly.
      /// </summary>
      private string GetSingleDebugServerFileCommand(MCUPreferencesMap BuildSettings, string PatternToMerge, string ProjectDir, string ScriptDir)
      {
         string ret = "";  
         string dir_to_check = CompilerStringReplacer.replaceFromMapping(BuildSettings.get(PatternToMerge), BuildSettings);
         if (File.Exists(Path.Combine(dir_to_check)))
         {
            ret += " --file \"" + dir_to_check + "\"";
         }
         else if (!string.IsNullOrEmpty(ScriptDir) && File.Exists(Path.Combine(ScriptDir, dir_to_check)))
         {
            ret += " --file \"" + dir_to_check + "\"";
         }
         else if (File.Exists(Path.Combine(ProjectDir, dir_to_check)))
         {
            ret += " --file \"" + Path.Combine(ProjectDir, dir_to_check) + "\"";
         }

         return ret;
      }


   }

}
