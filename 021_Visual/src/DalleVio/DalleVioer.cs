/*
 * Runs a command-line build of a microcontroller sketch project. A map of "builder.*" arguments
 * chooses which steps run (clean, compile, upload, data upload, debugger launch JSON, bootloader
 * burn), and either constructor runs them at once through RunBuilder. RunBuilder loads the project
 * and initializes the platform, then BuilderWrapperCreate assembles a SketchEditor. That editor's
 * board preference map is filled in layers: the selected board, project settings, clock values,
 * discovered port data, menu options, an optional override file, and finally the raw arguments.
 * _BuildClean and _CompileDo each drop the cached editor and build a fresh one; _CompileDo also
 * fills and saves ProgramSettings before compiling. Builder and compiler messages arrive through
 * the consumer methods, which echo them to the console, keep them in a list and record the first
 * and last compiler error.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO.Compression;
using System.IO;
using System.Linq;
using System.Net.Sockets;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Security.Cryptography;
using Newtonsoft.Json;
using Visual.Micro.TorneZaAPI;
using Visual.Micro.TorneZaAPI.debug;
using Visual.Micro.ProgramConfiguration;
using Visual.Micro.Processing;
using Visual.Micro.Utils;
using Visual.Micro.VSInterfaces;
using Console = System.Console;

namespace DalleVio
{
    /// <summary>
    /// All work happens inside the constructors, so a caller reads the public result flags, error
    /// strings and BuilderMessageOutputCache after construction. The sketch and compiler objects
    /// report back through the message consumer methods at the end of the class.
    /// </summary>
    public class DalleVioer : SketchAddInAppBase, IdeMessageConsumer, IVMPropertyEvaluationVS
    {
        /// <summary>
        /// Set only when builder.project_path names an existing file. SelectedBoard reads its
        /// ConfigurationName directly, so board lookup relies on RunBuilder having assigned it
        /// before BuilderWrapperCreate runs.
        /// </summary>
        private DalleVioerProject CurrProject;
        /// <summary>
        /// The argument map every step reads through get and getBool. BuilderWrapperCreate also
        /// merges the whole map into the board preferences as its last layer, so any key passed
        /// here replaces the same board key set earlier.
        /// </summary>
        private DalleVioArgs vmArgs;

        /// <summary>
        /// Returns the text unchanged, so build property expressions handed to this host are never
        /// expanded.
        /// </summary>
        public string VSBuildPropertyEvaluate(object oProjectForEvaluation, string s)
        {
            return s;
        }

        /// <summary>
        /// Set when the project file is missing, or when compilerFileExceptionMessage sees the
        /// first message containing "error:". FirstError keeps that first "file:message" text and
        /// LastError the most recent one.
        /// </summary>
        public bool HasError = false;
        public string FirstError = "";
        public string LastError = "";

        /// <summary>
        /// Cached editor. When an editor is passed to the constructor it is stored here, so
        /// BuilderWrapperCreate returns it without rebuilding. _BuildClean and _CompileDo set this
        /// to null first, which forces a new editor built from the current arguments. Upload and
        /// data upload in RunBuilder go through whatever editor is cached here at that point.
        /// </summary>
        SketchEditor BuilderWrapper = null;

        /// <summary>
        /// Editor used by RunBuilder for sketch_path, debugger preparation and bootloader burning.
        /// _BuildClean and _CompileDo declare locals with the same name, so their editors never
        /// land in this field.
        /// </summary>
        SketchEditor lSketchEditor = null;

        /// <summary>
        /// Path returned by the zip export; stays null until builder.export_sources_to_zip produces
        /// a non-empty name.
        /// </summary>
        public string LastExportedFileName = null;

        /// <summary>
        /// Set when no editor could be created, in which case RunBuilder stops before any step.
        /// </summary>
        public bool hasLoaderError = false;
        public bool hasUploadError = false;
        public bool hasCompileError = false;

        public bool UseConfigurationNameForProperties = false;

        /// <summary>
        /// Comes from builder.packages_path. OnLoadMCUPlatformSpecificAPI replaces a path whose
        /// last folder is named "packages" with its parent, e.g. "D:\boards\packages" becomes
        /// "D:\boards", before using it as SketchBase.ContributionsPath.
        /// </summary>
        private string board_packages_path = null;

        /// <summary>
        /// Created in both constructors before RunBuilder, because OnLoadMCUPlatformSpecificAPI
        /// opens the base SketchEditor through it.
        /// </summary>
        private PApplet SketchApp = null;

        /// <summary>
        /// Arguments are read from the editor's own board preferences. Because BuilderWrapper is
        /// already set, RunBuilder skips app id resolution, platform loading and editor creation,
        /// and BuilderWrapperCreate returns this editor unchanged.
        /// </summary>
        public DalleVioer(SketchEditor editor)
        {
            SketchApp = new PApplet(this);
            BuilderWrapper = editor;
            lSketchEditor = editor;

            vmArgs = new DalleVioArgs(BuilderWrapper.boardPreferences);
            RunBuilder();
        }

        /// <summary>
        /// With no editor supplied, RunBuilder resolves the application id, loads the platform and
        /// creates the editor itself.
        /// </summary>
        public DalleVioer(DalleVioArgs _vmArgs)
        {
            SketchApp = new PApplet(this);
            vmArgs = _vmArgs;
            RunBuilder();
        }

        /// <summary>
        /// Runs the selected steps in a fixed order: board dump, source list dump, zip export,
        /// clean, build, upload, data upload, debugger JSON, bootloader. A failed build, upload or
        /// burn sets its flag and returns, so later steps do not run. A failed clean only
        /// suppresses its success message. When builder.project_path is empty, only the static
        /// SketchBase settings are changed.
        /// </summary>
        private void RunBuilder()
        {
            // The static SketchBase settings set here and below are shared by every object that
            // reads SketchBase, so they must be in place before the project and editor are
            // created.
            SketchBase.UseBuildFolderRootDirs = true;

            var clean = vmArgs.getBool("builder.clean");
            var build = vmArgs.getBool("builder.build");
            var upload = vmArgs.getBool("builder.upload");
            var data_upload = vmArgs.getBool("builder.data_upload");
            var gdb_dump_json = vmArgs.getBool("builder.gdb_dump_json");
            var rebuild = vmArgs.getBool("builder.rebuild");
            SketchBase.BuilderIdeLocation = vmArgs.get("builder.ide_path");
            // Strips quotes left by a shell, e.g. "\"C:\p\app.vcxproj\"" becomes C:\p\app.vcxproj,
            // before File.Exists checks it.
            var projectFileName = vmArgs.get("builder.project_path").Trim('"');
            var configuration = vmArgs.get("builder.configuration");

            board_packages_path = vmArgs.get("builder.packages_path");

            SketchBase.CurrentSolution.SolutionPortablePath = vmArgs.get("builder.portable_path");

            // BuilderWrapperCreate later replaces this with
            // AppSettings.CompilerBuildTempFolderName once it creates an editor.
            SketchBase.BuildPath = vmArgs.get("builder.build_temp_path");

            if (!string.IsNullOrEmpty(projectFileName))
            {
                // A missing project file is reported in red on the error stream, sets HasError and
                // ends the run before any step.
                if (!File.Exists(projectFileName))
                {
                    WriteConsoleError("NOT FOUND: " + projectFileName);
                    HasError = true;
                    return;
                }


                CurrProject = new DalleVioerProject(projectFileName, vmArgs);
                CurrProject.ConfigurationName = configuration;

                // Only the argument-based constructor reaches this block; an editor passed in
                // already carries its platform and board.
                if (BuilderWrapper == null)
                {
                    // With per-configuration board and port saving on and no configuration given,
                    // "Release" is used, so per-configuration properties and SelectedBoard look
                    // under that name.
                    if (string.IsNullOrEmpty(CurrProject.ConfigurationName) && AppSettings.ToolsSaveBoardPortPerConfig)
                        CurrProject.ConfigurationName = "Release";

                    // -- Get or set mcu app pref
                    var appId = vmArgs.get("builder.application_id").ToLower();
                    // When no id is passed, the lookup order is: the configuration property (if a
                    // configuration name is set), then the plain project property, then the
                    // "visualmicro" default below.
                    if (string.IsNullOrEmpty(appId))
                    {
                        if (string.IsNullOrEmpty(CurrProject.ConfigurationName))
                        {
                            appId = CurrProject.GetProjectStringProperty("visualmicro.application.name");
                        }
                        else
                        {
                            appId = CurrProject.GetProjectConfigurationStringProperty("visualmicro.application.name");
                            if (string.IsNullOrEmpty(appId))
                                appId = CurrProject.GetProjectStringProperty("visualmicro.application.name");
                        }
                    }
                    // Only "arduino18x" is remapped, to "arduino16x"; every other id passes
                    // through unchanged.
                    if (string.IsNullOrEmpty(appId)) appId = "visualmicro";
                    else if (appId == "arduino18x") appId = "arduino16x";

                    // -- Get IDE settings and dirs
                    OnLoadMCUPlatformSpecificAPI(appId);

                    // The platform must be loaded first. BuilderWrapperCreate reads the board list
                    // from SketchBase.CurrentMCUApplication and copies the base SketchEditor that
                    // OnLoadMCUPlatformSpecificAPI opens.
                    lSketchEditor = BuilderWrapperCreate(CurrProject);
                    // Every failing path of BuilderWrapperCreate writes its own message before
                    // returning null, so this branch only sets the flag and stops.
                    if (lSketchEditor == null)
                    {
                        hasLoaderError = true;
                        return;
                    }

                    // Gives later property expansion the project folder as the sketch path.
                    lSketchEditor.boardPreferences.put("sketch_path", CurrProject.ProjectDir);
                }

                // Reading the boards property throws when no application is loaded, and nothing
                // here catches that exception.
                if (vmArgs.getBool("builder.dump_boards"))
                {
                    builderMessage("--- Boards --- ");
                    // Each board is printed as "id= <id> [desc=<description>]".
                    foreach (Board o in boards)
                    {
                        builderMessage(String.Format("id= {0} [desc={1}]", o.getId(), o.BoardDescPretty));
                    }
                    builderMessage(" ");
                }
                // Prints the project's source file list as one message.
                if (vmArgs.getBool("builder.dump_source_list")) builderMessage(CurrProject.DumpSourceFileList);
                if (vmArgs.getBool("builder.export_sources_to_zip"))
                {
                    // The zip path is stored in LastExportedFileName and printed only when
                    // non-empty.
                    LastExportedFileName = CurrProject.ExportSourceFileListAsSketch();
                    if (!string.IsNullOrEmpty(LastExportedFileName)) builderMessage(String.Format("Zip created file://\"{0}\"", LastExportedFileName));
                }

                // _BuildClean rebuilds the cached editor before deleting the build output, so the
                // cleaned folder matches the current configuration name.
                if (clean) if (_BuildClean(CurrProject)) builderMessage(String.Format("Project {0} temp build files have been removed", CurrProject.ProjectName));

                // A failed compile sets hasCompileError and returns, so an upload never runs after
                // a failed build in the same call.
                if (build) if (!_CompileDo(CurrProject, rebuild))
                    {
                        hasCompileError = true;
                        return;
                    }

                if (upload)
                {
                    // Upload uses the editor cached in BuilderWrapper. After a build, that is the
                    // editor _CompileDo created.
                    if (!BuilderWrapper.Sketch.Editor.Upload(true))
                    {
                        hasUploadError = true;
                        return;
                    }
                }

                if (data_upload)
                {
                    // The data upload result is not checked, so a failure here sets no flag and
                    // later steps still run.
                    BuilderWrapper.Sketch.Editor.UploadWwwFiles(true, false);
                }

                if (gdb_dump_json)
                {
                    // Prepares a local debugger session and takes its launch properties as JSON
                    // text from MILaunchProps.
                    var llauncher = new Visual.Micro.UIDebug.DebugLauncherHelper();
                    llauncher.LaunchPrepareLocalDebugger(this, lSketchEditor.boardPreferences, CurrProject.ConfigurationName, this, CurrProject);

                    var gdbJson = llauncher.MILaunchProps;
                    var gdbJsonFile = vmArgs.get("builder.gdb_dump_json_file");

                    // With a file name given, the JSON is written there; a write failure goes to
                    // the error stream but the run continues. In both branches a "GDB Launch:"
                    // header and then the JSON are printed to standard output.
                    if (!string.IsNullOrEmpty(gdbJsonFile))
                    {
                        try { File.WriteAllText(gdbJsonFile, gdbJson); }
                        catch (Exception ex) { Console.Error.WriteLine("ERROR: " + ex.Message + ", file=" + gdbJsonFile); }
                        Console.WriteLine("GDB Launch: " + gdbJsonFile);
                    }
                    else
                    {
                        Console.WriteLine("GDB Launch:-");
                    }
                    Console.Write(gdbJson);
                }

                // Burns with the programmer named in builder.programmer; a failure sets
                // hasUploadError and ends the run.
                if (vmArgs.getBool("builder.burn_bootloader"))
                    if (!lSketchEditor.BurnBootLoader(vmArgs.get("builder.programmer"), true))
                    {
                        hasUploadError = true;
                        return;
                    }
            }
        }

        /// <summary>
        /// Creates the shared GlobalProperties on first use, so reads through AppSettings never see
        /// null. The instance lives on SketchBase, so every user of SketchBase shares it.
        /// </summary>
        GlobalProperties AppSettings
        {
            get
            {
                if (SketchBase.GlobalProperties == null) SketchBase.GlobalProperties = new GlobalProperties();
                return SketchBase.GlobalProperties;
            }
        }

        /// <summary>
        /// Returns the cached editor when there is one. Otherwise it needs a project, a primary
        /// file name and a selected board, and reports and returns null when any is missing. It
        /// then fills the board in layers where later puts win: argument flags, global settings,
        /// clock values, port data, project runtime properties, menu options, an override file, and
        /// finally every argument key. The new editor is cached in BuilderWrapper before it is
        /// returned.
        /// </summary>
        SketchEditor BuilderWrapperCreate(DalleVioerProject oProject)
        {
            if (BuilderWrapper != null)
            {
                return BuilderWrapper;
            }
            else if (oProject == null)
            {

                builderMessage("A project is required to build or upload");

                return null;
            }

            // The sketch name is the project's primary file; an empty name stops creation with a
            // message naming the project.
            var sketchFullName = GetSketchFullName(oProject);
            if (sketchFullName == "")
            {
                builderMessage("A valid sketch name could not be found for project " + oProject.ProjectName);
                return null;
            }

            Board board = null;

            // SelectedBoard throws when a named board is not installed, and that exception is not
            // caught here.
            board = SelectedBoard(oProject);

            // Null here means no board id was given or stored and SketchBase has no default board.
            if (board == null)
            {
                builderMessage("Please install Arduino board in the Micro Explorer -> Board Manager or set a valid location for an Arduino compatible IDE");
                return null;
            }

            board = new Board(board);

            {
                if (board == null)
                {
                    builderMessage("Unable to locate configuration data for this hardware. Please confirm you have the correct board package installed.");
                    return null;
                }

                // Board preferences hold strings, so each boolean argument is written as "true" or
                // "false".
                board.put("vm.runtime.compiler.showwarnings", vmArgs.getBool("builder.verbose_warnings") ? "true" : "false");
                board.put("vm.runtime.upload.verbose", vmArgs.getBool("builder.upload_verbose") ? "true" : "false");
                board.put("vm.runtime.upload.verify", vmArgs.getBool("builder.upload_verify") ? "true" : "false");
                // Points at a "Micro Platforms" folder beside the running assembly, e.g. an
                // assembly in C:\tools gives C:\tools\Micro Platforms.
                board.put("runtime.vm.ide.platforms.path", Path.Combine(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), "Micro Platforms"));
                board.put("vm.runtime.compile.skip_library_file_if_exists_in_project", GetSketchAllowLibrarySourceOverride(oProject) ? "true" : "false");

                // Writes an empty string rather than removing the key when the global setting is
                // off.
                if (AppSettings.CompilerIncludeProjectFolder) board.put("compiler.always_include_sketchfolder", "true"); else board.put("compiler.always_include_sketchfolder", "");

                // Built from the base SketchEditor opened in OnLoadMCUPlatformSpecificAPI, so
                // platform loading must have run first.
                var sk = new SketchEditor(SketchEditor);

                SketchBase.GlobalProperties.CompilerVerboseWarnings = vmArgs.getBool("builder.verbose_warnings");
                sk.VerboseMessages = vmArgs.getBool("builder.verbose");
                sk.VerboseUpload = vmArgs.getBool("builder.upload_verbose");
                sk.ParallelBuild = vmArgs.getBool("builder.parallel_build");
                // The board is fixed before SetEditorForFullCompile and LoadSketch, because
                // SetEditorForFullCompile reads the editor's board preferences.
                sk.SetFixedBoard(board);

                SetEditorForFullCompile(oProject, sk);

                sk.LoadSketch(sketchFullName);
                sk.BuildFolderBasedOnConfigurationName = true;
                // The editor's configuration comes from builder.configuration_name, which is a
                // different key from the builder.configuration applied to the project. An empty
                // value falls back to "Release".
                sk.ConfigurationName = vmArgs.get("builder.configuration_name");

                if (string.IsNullOrEmpty(sk.ConfigurationName))
                    sk.ConfigurationName = "Release";

                // Settings are keyed by the sketch path plus "Configuration.<name>", e.g.
                // "Configuration.Release".
                sk.ProgramSettings = new ProgramSettings(sketchFullName, "Configuration." + sk.ConfigurationName);

                // The port comes only from builder.serial_port and is also copied to the base
                // editor, which the protocol check below reads.
                sk.SerialUploadPortName = GetProjectPort(oProject);
                SketchEditor.SerialUploadPortName = sk.SerialUploadPortName;

                // select port -> select protocol
                var localUploadProtocol = "serial";
                // A port name with a dot after its first character, and without the "\\.\" device
                // prefix, counts as a network target: "a.b" gives network, while "COM3" and
                // "\\.\COM12" stay serial. The protocol becomes the prefix of the discovered port
                // keys below.
                if (SketchEditor.SerialUploadPortName.IndexOf(".") > 0 && SketchEditor.SerialUploadPortName.IndexOf(@"\\.\") == -1)
                {
                    localUploadProtocol = "network";
                }

                // Programmer upload is switched on only when builder.programmer is non-empty.
                sk.ProgrammerUploadUsing = false;
                sk.ProgrammerName = vmArgs.get("builder.programmer");
                if (!string.IsNullOrEmpty(sk.ProgrammerName))
                {
                    sk.ProgrammerUploadUsing = true;
                }

                // Boards that ignore the serial port during upload get no serial keys. Otherwise
                // "COM7" yields serial.port.num "7". Any failure, such as an unset port name, just
                // leaves these keys out.
                if (!board.ignoreSerialDuringUpload)
                {
                    // add to build preferences serial and vid pid
                    try
                    {
                        board.put("serial.port.file", sk.SerialUploadPortName);
                        board.put("serial.port", sk.SerialUploadPortName);

                        if (sk.SerialUploadPortName.StartsWith("COM"))
                        {
                            board.put("serial.port.num", sk.SerialUploadPortName.Replace("COM", ""));
                        }
                    }
                    catch {}
                }

                // extra.time.local and extra.time.utc are whole seconds since the Unix epoch,
                // taken from the local and the UTC clock. At UTC+2, for example, the local value
                // is 7200 larger. An exception from the time zone lookups skips the remaining time
                // keys but does not stop editor creation.
                try
                {
                    var epochStart = new DateTime(1970, 1, 1);
                    var timeutc = DateTime.UtcNow.Ticks;
                    long timestamp = (long)((timeutc - epochStart.Ticks) / 10000000.0);


                    var epoch = new DateTime(1970, 1, 1, 0, 0, 0);
                    var timestamp2 = (long)(DateTime.UtcNow - epoch).TotalSeconds;
                    var localtime = (long)(DateTime.Now - epoch).TotalSeconds;
                    board.put("extra.time.local", localtime.ToString());
                    board.put("extra.time.utc", timestamp2.ToString());

                    var timeZoneId = TimeZoneInfo.Local.Id;
                    var timeZoneInfo = TimeZoneInfo.FindSystemTimeZoneById(timeZoneId);
                    var deviceDateTime = TimeZoneInfo.ConvertTimeFromUtc(DateTime.UtcNow, timeZoneInfo);
                    var deviceTicks = (long)(deviceDateTime - epoch).TotalSeconds;

                    // The daylight-saving part of the current UTC offset in seconds, for example
                    // 3600 for UTC+1 with summer time.
                    board.put("extra.time.dst", (TimeZoneInfo.Local.GetUtcOffset(DateTime.UtcNow) - TimeZoneInfo.Local.BaseUtcOffset).TotalSeconds.ToString());
                    // The standard offset from UTC without daylight saving; UTC+2 gives 7200.
                    board.put("extra.time.zone", TimeZoneInfo.Local.BaseUtcOffset.TotalSeconds.ToString());

                }
                catch { }
                try
                {
                    // When the chosen port was discovered, each of its preferences is copied under
                    // "<protocol>.", e.g. key "vid" on a serial port becomes "serial.vid". The
                    // iserial copy and the vid/pid load are guarded separately, so a failure in
                    // one leaves the other in place.
                    if (SketchBase.discoveredPorts != null)
                    {
                        if (SketchBase.discoveredPorts.ContainsKey(sk.SerialUploadPortName))
                        {
                            if (SketchBase.discoveredPorts.ContainsKey(sk.SerialUploadPortName))
                            {
                                sk.boardPort = SketchBase.discoveredPorts[sk.SerialUploadPortName];

                                foreach (var kvp in sk.boardPort.getPrefs())
                                {
                                    board.put(localUploadProtocol + "." + kvp.Key, kvp.Value);
                                }

                                try
                                {
                                    board.put("serial.port.iserial", sk.boardPort.getPrefs().get("iserial"));
                                }
                                catch { }
                                try
                                {
                                    MCUPreferencesVidPidHelper.load(board, sk.boardPort);
                                }
                                catch { }
                            }
                        }
                    }
                }
                catch { }

                // Needs sk.Sketch, so it runs after LoadSketch has loaded the primary file.
                ApplyProjectRuntimeBoardPropertiesForBuilder(oProject, sk, board);

                // Adds the extra compiler flags, debugger options and custom menu choices; this
                // must come before the override file and arguments so those can replace them.
                CopyUserSelectedBoardOptionsToBoardPrefs(board, oProject, sk.ProgramSettings);

                {
                    var buildPath = Path.GetDirectoryName(sketchFullName);

                    // overload build properties
                    var board_txt_file = vmArgs.get("builder.board.board_txt_file");
                    // The override file is read when local board files are allowed or
                    // builder.board.board_txt_file is set. The default is "board.txt" beside the
                    // primary file, and an explicit path replaces it.
                    if (AppSettings.AllowLocalBoardsTXT || board_txt_file != "")
                        try
                        {
                            var ovr_file = Path.Combine(buildPath, "board.txt");
                            if (board_txt_file != "")
                                ovr_file = board_txt_file;
                            if (File.Exists(ovr_file))
                            {
                                if (sk.VerboseMessages)
                                {
                                    builderMessage(string.Format("Using project build property overrides from {0}", ovr_file));
                                    if (AppSettings.MicroTutorialMode)
                                    {
                                        builderMessage("\ttip: Overrides will remain for the board and session. Click 'Tools>Visual Micro>Reload toolchains' to clear all overrides (don't forget to rename or comment boards.txt)");
                                    }
                                }
                                var overrides = new MCUPreferencesMap();
                                // The file's lines are parsed into a preference map and merged,
                                // replacing same-named board keys. A read or parse error is
                                // printed and creation continues without overrides.
                                overrides.load(File.ReadAllLines(ovr_file));
                                board.putAll(overrides);
                            }
                        }
                        catch (Exception ex)
                        {
                            builderMessage(string.Format("Unable to load the local project boards.txt\r\n{0}", ex.Message));
                        }
                }

                // Every argument key is merged last, so for example passing build.f_cpu in the
                // arguments replaces the board's own value.
                board.putAll(vmArgs);

                // Replaces builder.build_temp_path, which RunBuilder assigned, with the global
                // temp folder setting.
                SketchBase.BuildPath = AppSettings.CompilerBuildTempFolderName;

                // Caching here makes the next call return this editor until _BuildClean or
                // _CompileDo clears the field.
                BuilderWrapper = sk;
                return sk;
            }
        }


        private void traceMessage(string sType, string msg, bool arg1)
        {
        }

        private void traceMessage(string sType, string msg)
        {
        }

        private void traceMessage(string s)
        {
        }

        /// <summary>
        /// Builds a fresh editor and sets its configuration name, port and source list the same way
        /// _CompileDo does, so the build folder it deletes is the one a compile would use. It then
        /// loads the sketch and calls buildClean(true). Returns false with no message of its own
        /// when the editor or sketch name is missing. Any exception is printed as "Build clean
        /// failed" and also returns false.
        /// </summary>
        private bool _BuildClean(DalleVioerProject oProject)
        {
            try
            {
                BuilderWrapper = null;
                SketchEditor lSketchEditor = null;

                lSketchEditor = BuilderWrapperCreate(oProject);
                if (lSketchEditor == null) return false;

                string sName = null;
                sName = lSketchEditor.SketchFullName;
                if (string.IsNullOrEmpty(sName)) return false;

                Board oBoard = null;
                oBoard = lSketchEditor.getBoardPreferences();

                lSketchEditor.BuildFolderBasedOnConfigurationName = true;
                lSketchEditor.ConfigurationName = vmArgs.get("builder.configuration_name");

                if (string.IsNullOrEmpty(lSketchEditor.ConfigurationName))
                    lSketchEditor.ConfigurationName = "Release";

                lSketchEditor.SerialUploadPortName = GetProjectPort(oProject);

                SetEditorForFullCompile(oProject, lSketchEditor);

                SketchBuilder oSketch = lSketchEditor.LoadSketch(sName);
                oSketch.buildClean(true);
            }
            catch (Exception ex)
            {
                builderMessage("Build clean failed: " + ex.Message);
                return false;
            }

            return true;
        }

        /// <summary>
        /// Creates a fresh editor, forces include discovery, loads the sketch and writes compile,
        /// debug, platform and board sections into ProgramSettings, saving them before building. It
        /// optionally cleans for a rebuild, runs the sketch build, and then compiles with
        /// SketchCompilerArduino. Success saves IsCompiled "1" and copies output to the project
        /// output folder. It returns false when the editor, sketch name or board preferences are
        /// missing, or when the build or compile fails; each failure after the settings are saved
        /// writes CompilerErrors "1".
        /// </summary>
        private bool _CompileDo(DalleVioerProject oProject, bool isRebuild)
        {
            DateTime processStartTime;
            processStartTime = DateTime.Now;

            traceMessage(string.Format("{0}:{1} Compile Started", DateTime.Now.Minute.ToString(), DateTime.Now.Second.ToString()));
            DateTime processStartTick = DateTime.Now;

            BuilderWrapper = null;
            SketchEditor lSketchEditor = null;

            lSketchEditor = BuilderWrapperCreate(oProject);

            if (lSketchEditor == null) return false;

            string sName = null;
            sName = lSketchEditor.SketchFullName;
            if (string.IsNullOrEmpty(sName)) return false;

            Board oBoard = null;
            oBoard = lSketchEditor.getBoardPreferences();

            var isGdb = false;
            // Set before LoadSketch: these switch on cached automatic include discovery, shared
            // project folders, and library searches inside libraries and the sketch.
            oBoard.put("vm.runtime.compiler.auto_discover_includes", "true");
            oBoard.put("vm.runtime.compiler.auto_discover_includes_cache", "true");
            oBoard.put("compiler.always_include_sharedprojectfolders", "true");
            oBoard.put("vm.preproc.lib-search.lib-in-lib", "all");
            oBoard.put("vm.preproc.lib-search.lib-in-sketch", "all");

            lSketchEditor.BuildFolderBasedOnConfigurationName = true;
            // The compile uses builder.configuration_name, or "Release" when that is empty.
            lSketchEditor.ConfigurationName = vmArgs.get("builder.configuration_name");

            if (string.IsNullOrEmpty(lSketchEditor.ConfigurationName))
                lSketchEditor.ConfigurationName = "Release";

            lSketchEditor.SerialUploadPortName = GetProjectPort(oProject);
            SetEditorForFullCompile(oProject, lSketchEditor);

            SketchBuilder oSketch = lSketchEditor.LoadSketch(sName);
            var ps = lSketchEditor.ProgramSettings;
            // Clears the board section so that ToXmlAttributes later writes only the current
            // board's attributes.
            ps.Board.RemoveAll();
            // "0" is kept, which turns recompile-if-newer off. For a normal build any other value
            // becomes "1". For a rebuild the project value passes through unchanged, e.g. "" stays
            // "".
            var rcomp = oProject.GetProjectStringProperty("VM_ReCompileIfSourceIsNewer");
            if (rcomp != "0")
            {
                if (!isRebuild)
                {
                    rcomp = "1";
                }
            }
            ps.SetCompileProperty("ReCompileIfSourceIsNewer", rcomp);

            ps.SetCompileProperty("ReCompileCoreOnMcuMacroChange", oProject.GetProjectStringProperty("VM_ReCompileCoreOnMcuMacroChange"));
            ps.SetCompileProperty("ReCompileLibsOnMcuMacroChange", oProject.GetProjectStringProperty("VM_ReCompileLibsOnMcuMacroChange"));

            ps.SetCompileProperty("IsDebugStart", "0");

            var sPreProcA = "";

            var sPreProcAA = oProject.GetProjectStringProperty("VM_ADDITIONAL_PREPROC");
            sPreProcA = ps.GetCompileProperty("ConfigurationAdditionalPreProcessor");

            // The project and configuration preprocessor lists are joined with ";" only when both
            // are non-empty: "A=1" and "B" give "A=1;B", while "" and "B" give "B".
            if (!string.IsNullOrEmpty(sPreProcAA) & !string.IsNullOrEmpty(sPreProcA))
            {
                sPreProcAA += ";";
            }

            sPreProcAA += sPreProcA;

            // Saved before the debug define is appended, so CombinedProjectAdditionalPreProcs
            // never holds _DEBUG; only AdditionalPreprocessor gets it.
            ps.SetCompileProperty("CombinedProjectAdditionalPreProcs", sPreProcAA);


            // get debug constant
            var vmDebugPreProc = ps.GetCompileProperty("ConfigurationDefineDebugConstant");
            int vmDebugPreProcInt = 0;
            // A non-numeric, zero or negative value adds nothing. "2" with "A=1" gives
            // "A=1;_DEBUG=2", and with an empty list just "_DEBUG=2".
            int.TryParse(vmDebugPreProc, out vmDebugPreProcInt);
            if (vmDebugPreProcInt > 0)
            {
                if (!string.IsNullOrEmpty(sPreProcAA))
                {
                    sPreProcAA += ";";
                }

                sPreProcAA = sPreProcAA + "_DEBUG=" + vmDebugPreProcInt.ToString();


            }



            // Marks the board build as optimized, with no serial debugging and no GDB.
            oBoard.put("build.vm.build.vmdebug", "0");
            oBoard.put("build.vm.build.isgdb", "0");

            oBoard.put("build.vm.build.optimised", "1");


            // Each of the core, library and project flags is always written: "-O0" when its
            // disable-optimization setting is true, otherwise an empty string.
            var disableCore = ps.GetCompilePropertyBoolean("ConfigurationOptimizationDisableCore");

            if (disableCore)
            {
                oBoard.put("build.vm.extra_flags.core", "-O0");
            }
            else
            {
                oBoard.put("build.vm.extra_flags.core", "");
            }

            var disableLibs = ps.GetCompilePropertyBoolean("ConfigurationOptimizationDisableLibs");
            if (disableLibs)
            {
                oBoard.put("build.vm.extra_flags.library", "-O0");
            }
            else
            {
                oBoard.put("build.vm.extra_flags.library", "");
            }

            var disableProject = ps.GetCompilePropertyBoolean("ConfigurationOptimizationDisableProject");

            if (disableProject)
            {
                oBoard.put("build.vm.extra_flags.project", "-O0");
            }
            else
            {
                oBoard.put("build.vm.extra_flags.project", "");
            }




            var autoGenPrototypes = oProject.GetProjectStringProperty("VM_AUTOGEN_PROTOTYPES");
            // Passes the project's prototype generation setting through as stored, including an
            // empty value.
            ps.SetCompileProperty("AutoGeneratePrototypes", autoGenPrototypes);

            ps.SetCompileProperty("IsGdb", isGdb ? "1" : "0");
            ps.SetCompileProperty("IsCompiled", "0");
            ps.SetCompileProperty("CompilerErrors", "0");
            ps.SetCompileProperty("ConfigurationName", lSketchEditor.ConfigurationName);

            if (lSketchEditor.BuildFolderBasedOnConfigurationName)
            {
                ps.SetCompileProperty("UseConfigurationNameInBuildFolder", "True");
            }
            else
            {
                ps.SetCompileProperty("UseConfigurationNameInBuildFolder", "False");
            }
            ps.SetCompileProperty("AdditionalPreprocessor", sPreProcAA);
            // build.vm.extra_flags was filled by CopyUserSelectedBoardOptionsToBoardPrefs during
            // editor creation, and the override file or arguments may have replaced it since.
            ps.SetCompileProperty("ExtraBuildFlags", oBoard.get("build.vm.extra_flags"));

            var vmDebuggingEnabled = false;

            var debugMode = ps.GetDebugProperty("DebugMode");
            // Debugging counts as enabled for any DebugMode other than empty or "None"; this only
            // sets DebugEnabled, and the board keys above stay at their non-debug values.
            if (!string.IsNullOrEmpty(debugMode) & debugMode != "None")
            {
                vmDebuggingEnabled = true;
            }

            var debugEnabled = "0";
            if (vmDebuggingEnabled)
                debugEnabled = "1";

            ps.SetDebugProperty("DebugEnabled", debugEnabled);
            ps.SetDebugProperty("EnableBreak", "0");

            var bCompiled = false;
            var bExited = false;

            ps.SetCompileProperty("StopOnError", vmArgs.getBool("builder.stop_on_error") ? "true" : "false");
            // Only the literal "false" disables library or core reuse; a missing or any other
            // value gives "true".
            ps.SetCompileProperty("OptimiseLibs", (vmArgs.get("builder.optimize_libraries") == "false") ? "false" : "true");
            ps.SetCompileProperty("OptimiseCore", (vmArgs.get("builder.optimize_core") == "false") ? "false" : "true");

            // The build folder comes from the loaded sketch and is also kept on the board as
            // vm.last.buildpath.
            ps.SetCompileProperty("BuildPath", oSketch.BuildPath);
            oBoard.put("vm.last.buildpath", oSketch.BuildPath);

            // The platform and board sections describe the selected board so that the saved
            // settings show which toolchain and core produced the build.
            ps.SetPlatformProperty("Name", lSketchEditor.SelectedBoard.Mcuapp.getName());
            ps.SetPlatformProperty("Package", lSketchEditor.SelectedBoard.TargetPackage.getName());
            ps.SetPlatformProperty("Platform", lSketchEditor.SelectedBoard.TargetPlatform.getName());
            ps.SetPlatformProperty("Architecture", lSketchEditor.SelectedBoard.ArchitectureName);

            ps.SetBoardProperty("debug.tool", oBoard.get("debug.tool"));
            ps.SetBoardProperty("Name", lSketchEditor.SelectedBoard.BoardName);
            ps.SetBoardProperty("Description", lSketchEditor.SelectedBoard.BoardDesc);

            ps.SetBoardProperty("CoreFolder", oSketch.corePath);
            ps.SetBoardProperty("VariantFullPath", oSketch.variantPath);
            ps.SetBoardProperty("McuIdePath", lSketchEditor.SelectedBoard.Mcuapp.IdePath);
            ps.SetBoardProperty("McuSketchBookPath", lSketchEditor.SelectedBoard.Mcuapp.getSketchbookPath);

            lSketchEditor.SelectedBoard.ToXmlAttributes(ps.Board);

            // First save, so the settings exist on disk before the debug and view options below
            // are added and saved again.
            ps.Save();

            traceMessage(string.Format("{0}:{1} Runtime settings saved ", DateTime.Now.Minute.ToString(), DateTime.Now.Second.ToString()));

            // Compares the raw string to "true" rather than using getBool. When set, the board's
            // full original definition is printed and verbose build properties are switched on.
            if (vmArgs.get("builder.dump_props") == "true")
            {
                builderMessage("Board Properties");
                builderMessage(lSketchEditor.SelectedBoard.OriginalDefinition);

                oBoard.put("vm.build.verbose_build_properties", "true");
            }
            else
            {
                oBoard.put("vm.build.verbose_build_properties", "false");
            }

            ps.SetCompileProperty("IncludeDebug", "0");
            ps.SetCompileProperty("IncludesDebug", "0");
            ps.SetCompileProperty("IsCompiled", "0");
            ps.SetCompileProperty("CompilerErrors", "0");
            ps.SetCompileProperty("SketchName", lSketchEditor.Sketch.getName());

            var rport = oProject.GetProjectStringProperty("debug.remote.portname");
            var lport = oProject.GetProjectStringProperty("debug.local.portname");

            // Project debug ports and speeds fill a setting only when ProgramSettings has no value
            // yet, so a stored value is never replaced.
            if (!string.IsNullOrEmpty(lport) & string.IsNullOrEmpty(lSketchEditor.ProgramSettings.GetDebugProperty("LocalPort")))
            {
                ps.SetDebugProperty("LocalPort", lport);
            }

            if (!string.IsNullOrEmpty(rport) & string.IsNullOrEmpty(lSketchEditor.ProgramSettings.GetDebugProperty("RemotePort")))
            {
                ps.SetDebugProperty("RemotePort", rport);
            }


            var rportspeed = oProject.GetProjectStringProperty("debug.remote.portspeed");
            var lportspeed = oProject.GetProjectStringProperty("debug.local.portspeed");

            if (!string.IsNullOrEmpty(lportspeed) & string.IsNullOrEmpty(lSketchEditor.ProgramSettings.GetDebugProperty("LocalPortSpeed")))
            {
                ps.SetDebugProperty("LocalPortSpeed", lportspeed);
            }

            if (!string.IsNullOrEmpty(rportspeed) & string.IsNullOrEmpty(lSketchEditor.ProgramSettings.GetDebugProperty("RemotePortSpeed")))
            {
                ps.SetDebugProperty("RemotePortSpeed", rportspeed);
            }

            // The auto-report view options are only ever set to "1" here. Any other project value
            // leaves the stored setting as it was.
            var vmViewDigital = oProject.GetProjectStringProperty("debug.view.DigitalPins");
            if (vmViewDigital == "1")
            {
                ps.SetDebugProperty("AutoReportDigitalPins", "1");
            }

            var vmViewAnalog = oProject.GetProjectStringProperty("debug.view.AnalogPins");
            if (vmViewAnalog == "1")
            {
                ps.SetDebugProperty("AutoReportAnalogPins", "1");
            }
            var vmViewFreeMemory = oProject.GetProjectStringProperty("debug.view.FreeMemory");
            if (vmViewFreeMemory == "1")
            {
                ps.SetDebugProperty("AutoReportFreeMemory", "1");
            }

            try
            {
                // A failure to save is ignored, and the build goes on using the settings held in
                // memory.
                ps.Save();
                traceMessage(string.Format("{0}:{1} Compile settings saved ", DateTime.Now.Minute.ToString(), DateTime.Now.Second.ToString()));
            }
            catch (Exception)
            {
            }

            // Gives the sketch builder the settings object just filled, so build and compile read
            // the same values.
            oSketch.ProgramSettings = ps;

            if (isRebuild)
            {
                oSketch.buildClean(false);
            }

            if (!bExited)
            {
                builderMessage("");
                builderMessage("Compiling '" + lSketchEditor.Sketch.getName() + "' for '" +
                               lSketchEditor.SelectedBoard.BoardDescPretty + "'");
                if (oSketch.Editor.VerboseMessages)
                {
                    builderFolderMessage("Build Folder: " + oSketch.BuildPath, oSketch.BuildPath);
                }

                // The sketch build prepares the sources; on failure CompilerErrors "1" is saved
                // and false is returned before the compiler is created.
                if (!oSketch.build(true))
                {
                    if (oSketch.FullVersionRequiredWarning)
                    {
                        builderMessage("The full version of Visual Micro is required to use local libraries.");
                        builderMessage("Please buy and support this software or move the libraries to your 'Arduino sketchbook\\libraries' folder (then click Rescan on the Micro Explorer or ReStart)");
                    }
                    builderMessage("Build Failed");
                    ps.SetCompileProperty("CompilerErrors", "1");
                    ps.Save();
                    return false;
                }

                traceMessage(string.Format("{0}:{1} Release build complete ", DateTime.Now.Minute.ToString(), DateTime.Now.Second.ToString()));

                try
                {
                    // Missing board preferences after the build end the compile with false; an
                    // exception from the check itself is ignored.
                    if (lSketchEditor.getBoardPreferences() == null)
                    {
                        return false;
                    }
                }
                catch { }



                traceMessage(string.Format("{0}:{1} Sketch intellisense force refresh complete ", DateTime.Now.Minute.ToString(), DateTime.Now.Second.ToString()));

                if (oSketch.pdePreProcessor != null)
                {
                    if (oSketch.Editor.VerboseMessages)
                    {
                        // Only with verbose messages, prints the counts of headers, prototypes and
                        // imports found by the preprocessor.
                        builderMessage("Summary: Header=" + oSketch.pdePreProcessor.headerCount.ToString() +
                                             " Prototypes=" + oSketch.pdePreProcessor.prototypeCount.ToString() + " Imports=" +
                                             oSketch.pdePreProcessor.programImports.Count.ToString());
                    }
                }

                var sk = new SketchCompilerArduino();
                // The compiler reads ps as an override. The stop-on-error and reuse options are
                // written to ps again and also set on the compiler, with reuse on unless the
                // argument is exactly "false".
                sk.ProgramSettingsOverride = ps;
                traceMessage(string.Format("{0}:{1} Arduino compiler created ", DateTime.Now.Minute.ToString(), DateTime.Now.Second.ToString()));

                ps.SetCompileProperty("StopOnError", vmArgs.getBool("builder.stop_on_error") ? "true" : "false");
                ps.SetCompileProperty("OptimiseLibs", (vmArgs.get("builder.optimize_libraries") == "false") ? "false" : "true");
                ps.SetCompileProperty("OptimiseCore", (vmArgs.get("builder.optimize_core") == "false") ? "false" : "true");

                sk.StopOnError = vmArgs.getBool("builder.stop_on_error");
                sk.SkipExistingLibraries = !(vmArgs.get("builder.optimize_libraries") == "false");
                sk.SkipExistingCore = !(vmArgs.get("builder.optimize_core") == "false");

                // This static flag is set before compiling and is not cleared in this method.
                SketchBase.IsBuilding = true;

                if (sk.compile(oSketch, oSketch.getName(), oSketch.Editor.VerboseMessages, false))
                {
                    try { oSketch.IncludePathsHaveChanged = false; } catch { }

                    traceMessage(string.Format("{0}:{1} Release compile completed ", DateTime.Now.Minute.ToString(), DateTime.Now.Second.ToString()));
                    if (!bCompiled)
                    {
                        try
                        {
                            // The output folder is builder.output_directory, or else the project's
                            // output directory. Copying is skipped when it resolves to the project
                            // folder itself, and any copy error is ignored, so a failed copy does
                            // not fail the build.
                            var sOutputDir = (string)null;
                            sOutputDir = vmArgs.get("builder.output_directory");
                            if (string.IsNullOrEmpty(sOutputDir))
                            {
                                sOutputDir = oProject.GetVSProjectOutputDirectory();
                            }

                            if (!string.IsNullOrEmpty(sOutputDir))
                            {
                                DirectoryInfo oFi = null;
                                oFi = new DirectoryInfo(sOutputDir);
                                if (!string.IsNullOrEmpty(oFi.FullName) & oFi.FullName != oProject.ProjectDir)
                                {
                                    oSketch.CopyOutputToFinalBuildFolder(oFi);
                                }
                            }
                        }
                        catch { }

                        ps.SetCompileProperty("IncludesDebug", "0");
                        // Success state saved: IsCompiled "1", CompilerErrors "0".
                        ps.SetCompileProperty("IsCompiled", "1");
                        ps.SetCompileProperty("CompilerErrors", "0");
                        ps.Save();

                        traceMessage(string.Format("{0}:{1} Exiting release compilation ", DateTime.Now.Minute.ToString(), DateTime.Now.Second.ToString()));
                        return true;
                    }
                }
                else
                {
                    // Failure state saved with the sketch name, then a "Build failed" line is
                    // printed through compilerMessage.
                    ps.SetCompileProperty("IncludesDebug", "0");
                    ps.SetCompileProperty("IsCompiled", "0");
                    ps.SetCompileProperty("CompilerErrors", "1");
                    ps.SetCompileProperty("SketchName", lSketchEditor.Sketch.getName());
                    ps.Save();

                    try
                    {
                        compilerMessage("Build failed for project '" + lSketchEditor.Sketch.getName() + "'");
                    }
                    catch { }

                    return false;
                }
            }


            var processDurationTimespan = new System.TimeSpan();
            processDurationTimespan = DateTime.Now - processStartTime;

            traceMessage(string.Format("{0}:{1} Compile Process Complete, Duration = {2} seconds ", DateTime.Now.Minute.ToString(), DateTime.Now.Second.ToString(), processDurationTimespan.TotalSeconds.ToString()));
            return true;
        }


        /// <summary>
        /// Fills board keys from user choices. build.vm.extra_flags is the project flags, a space,
        /// then the configuration flags, trimmed: "-DA" and "" give "-DA". Each tool-specific flag
        /// key is copied from its own project property. Debugger options follow. Then, for each
        /// custom menu, the chosen value is merged into the board. The catch-all means an exception
        /// part way leaves the earlier keys in place and skips the rest.
        /// </summary>
        public void CopyUserSelectedBoardOptionsToBoardPrefs(Board oBoard, DalleVioerProject oProject, ProgramSettings ps)
        {
            try
            {
                var flags = "";

                flags += oProject.GetProjectStringProperty("VM_ADDITIONAL_COMPILER_FLAGS");
                flags += " ";
                if (ps != null)
                {
                    flags += ps.GetCompileProperty("ConfigurationAdditionalCompilerFlags");
                }

                flags = flags.Trim();

                oBoard.put("build.vm.extra_flags", flags);

                flags = oProject.GetProjectStringProperty("VM_ADDITIONAL_COMPILER_CPP_FLAGS");
                oBoard.put("build.vm.extra_cpp_flags", flags);

                flags = oProject.GetProjectStringProperty("VM_ADDITIONAL_COMPILER_C_FLAGS");
                oBoard.put("build.vm.extra_c_flags", flags);

                flags = oProject.GetProjectStringProperty("VM_ADDITIONAL_COMPILER_C_ELF_FLAGS");
                oBoard.put("build.vm.extra_c_elf_flags", flags);

                flags = oProject.GetProjectStringProperty("VM_ADDITIONAL_COMPILER_S_FLAGS");
                oBoard.put("build.vm.extra_s_flags", flags);

                flags = oProject.GetProjectStringProperty("VM_ADDITIONAL_COMPILER_AR_FLAGS");
                oBoard.put("build.vm.extra_ar_flags", flags);

                flags = oProject.GetProjectStringProperty("VM_ADDITIONAL_COMPILER_EEP_FLAGS");
                oBoard.put("build.vm.extra_eep_flags", flags);

                flags = oProject.GetProjectStringProperty("VM_ADDITIONAL_COMPILER_ELF2HEX_FLAGS");
                oBoard.put("build.vm.extra_elf2hex_flags", flags);


                CopyUserSelectedDebugOptionsToBoardPrefs(oBoard, oProject);

                Dictionary<string, string> menus = null;
                if (oBoard.TargetPlatform != null & oBoard.TargetPlatform.CustomMenus != null)
                {
                    menus = oBoard.TargetPlatform.CustomMenus.getValues();
                }
                if (menus == null)
                    return;
                MCUPreferencesMap boardOptions = null;
                // The board's option map, whose subtrees hold the settings for each menu and
                // choice.
                boardOptions = oBoard.TargetPlatform.CustomBoardOptions(oBoard);

                foreach (KeyValuePair<string, string> kvp in menus)
                {
                    var id = kvp.Key;
                    var oMenu = kvp.Value;

                    // Skips menus with an empty title, the "cpu" menu, and the menu named in
                    // vm.board_menu_variation.
                    if (string.IsNullOrEmpty(oMenu) | id == "cpu" | id == oBoard.get("vm.board_menu_variation"))
                    {
                        continue;
                    }

                    var v = "";
                    // The choice comes from the project first, then from the global per-board
                    // setting.
                    v = oProject.GetProjectBoardOptionProperty(id, oBoard);

                    if (string.IsNullOrEmpty(v))
                    {
                        v = AppSettings.BoardCustomMenuOptionGetValue(oBoard, id, "");
                    }
                    if (string.IsNullOrEmpty(v))
                    {
                        try
                        {
                            // Falls back to the first key of the menu's option subtree. An empty
                            // subtree throws here, the exception is ignored and the menu is
                            // skipped.
                            v = boardOptions.createSubTree(id).First().Key;
                        }
                        catch
                        {
                        }
                    }

                    if (string.IsNullOrEmpty(v))
                    {
                        continue;
                    }

                    MCUPreferencesMap oSearch = null;
                    // The entries stored under the menu id and chosen value are merged into the
                    // board, replacing keys of the same name.
                    oSearch = boardOptions.createSubTree(id).createSubTree(v);
                    oBoard.putAll(oSearch);
                }
            }
            catch
            {
            }
        }

        /// <summary>
        /// Builds the key "customdebug_&lt;boardId&gt;_&lt;id&gt;", e.g. board "uno" and id
        /// "debugger_type" give "customdebug_uno_debugger_type". Returns "" when project or board
        /// is null.
        /// </summary>
        public string GetProjectBoardDebugOptionProperty(string mId, DalleVioerProject oProject, Board oBoard)
        {
            if (oProject == null) return "";
            if (oBoard == null) return "";
            return GetProjectConfigurationStringProperty("customdebug_" + oBoard.getId() + "_" + mId, oProject);
        }

        /// <summary>
        /// Looks up "config.&lt;ConfigurationName&gt;.&lt;name&gt;" in the arguments first and in
        /// the project otherwise. For "Release" and "x" the key is "config.Release.x"; with no
        /// configuration name it becomes "config..x".
        /// </summary>
        public string GetProjectConfigurationStringProperty(string sName, DalleVioerProject oProject)
        {
            string sConfig = "config." + oProject.ConfigurationName + ".";
            string sFullName = sConfig + sName;
            if (vmArgs.get(sFullName) != "") return vmArgs.get(sFullName);
            else return oProject.GetProjectStringProperty(sFullName);
        }

        /// <summary>
        /// Applies the debugger menus of the board. The chosen debugger type is read from the
        /// project, defaulting to "none". Only menu items that belong to that type, or that are
        /// general, are kept; each gets the project's value or the first default. Any exception
        /// ends the loop quietly, keeping keys already merged.
        /// </summary>
        private void CopyUserSelectedDebugOptionsToBoardPrefs(Board oBoard, DalleVioerProject oProject)
        {
            try
            {
                Dictionary<string, string> dbg = null;
                if (oBoard.CustomDebugMenus != null) dbg = oBoard.CustomDebugMenus.getValues();
                if (dbg == null)
                    return;
                MCUPreferencesMap oToolWithChoosenInputs = oBoard.CustomBoardDebugOptions();

                var oDbgMenuName = GetProjectBoardDebugOptionProperty("debugger_type", oProject, oBoard);
                if (oDbgMenuName == "") oDbgMenuName = "none";


                foreach (KeyValuePair<string, string> kvp in dbg)
                {
                    var sMenuItemId = kvp.Key;
                    var sMenuItemValue = kvp.Value;

                    if (sMenuItemId == "")
                    {
                        continue;
                    }

                    // Kept items are "debugger_type", "vm_disable_optimization", and ids starting
                    // with "debugger_type.<type>" or "<type>". With type "gdb", "gdb.port" is kept
                    // and "jlink.port" is skipped.
                    if (!sMenuItemId.StartsWith("debugger_type." + oDbgMenuName) & sMenuItemId != "debugger_type" & sMenuItemId != "vm_disable_optimization" & !sMenuItemId.StartsWith(oDbgMenuName))
                    {
                        continue;
                    }

                    if (string.IsNullOrEmpty(sMenuItemValue))
                    {
                        continue;
                    }

                    var vmCustomDebugProperty = "";
                    vmCustomDebugProperty = GetProjectBoardDebugOptionProperty(sMenuItemId, oProject, oBoard);

                    if (string.IsNullOrEmpty(vmCustomDebugProperty))
                    {
                        try
                        {
                            var vmDefaultMenuOption = oToolWithChoosenInputs.createSubTree(sMenuItemId);
                            // With no project value, the first key of the item's subtree is the
                            // default; an empty subtree leaves the value empty and the item is
                            // skipped.
                            if (vmDefaultMenuOption.Count > 0) vmCustomDebugProperty = vmDefaultMenuOption.First().Key;
                        }
                        catch (Exception)
                        {
                        }
                    }

                    if (string.IsNullOrEmpty(vmCustomDebugProperty))
                    {
                        continue;
                    }

                    MCUPreferencesMap oSearch = null;

                    // The value is looked up as a top-level subtree first; when that is empty, it
                    // is looked up under the item id.
                    oSearch = oToolWithChoosenInputs.createSubTree(vmCustomDebugProperty);
                    if (oSearch.Count == 0) oSearch = oToolWithChoosenInputs.createSubTree(sMenuItemId).createSubTree(vmCustomDebugProperty);

                    oBoard.putAll(oSearch);
                }
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Writes project cache and shared-project settings, then build path and primary file
        /// names. The file-based keys need a loaded sketch; if reading them throws, they are left
        /// out. ProjectDir always ends in a backslash.
        /// </summary>
        private void ApplyProjectRuntimeBoardPropertiesForBuilder(DalleVioerProject oProject, SketchEditor lSketchEditor, Board boardPreferences)
        {
            if (boardPreferences == null)
                return;

            var board = boardPreferences;
            board.put("vm.build.search_full_cache_file_names", oProject.GetProjectStringProperty("VM_FILENAMES_FULL_SEARCH_CACHE"));
            board.put("vm.build.search_full_cache_shared_proj_names", oProject.GetProjectStringProperty("VM_SHAREDPROJ_NAMES_FULL_SEARCH_CACHE"));
            board.put("vm.build.include_path_of_shared_proj_names", oProject.GetProjectStringProperty("VM_SHAREDPROJ_NAMES_TO_INCLUDE"));

            try
            {
                board.put("build.path", lSketchEditor.Sketch.BuildPath);
                board.put("build.project_name", lSketchEditor.Sketch.primaryFile.Name);
                board.put("build.project_path", lSketchEditor.Sketch.primaryFile.DirectoryName);
                board.put("ProjectDir", lSketchEditor.Sketch.primaryFile.DirectoryName + @"\");
            }
            catch { }
        }

        /// <summary>
        /// "0" disables the library source override and any other value enables it. An empty
        /// project value becomes "0" only when the global setting disallows overrides, so "" with
        /// overrides allowed returns true.
        /// </summary>
        private bool GetSketchAllowLibrarySourceOverride(DalleVioerProject oProject)
        {
            if (oProject == null) return false;
            var vmSkipSrc = oProject.GetProjectStringProperty("arduino.build.skip_library_file_if_exists_in_project");
            if (string.IsNullOrEmpty(vmSkipSrc))
            {
                if (!AppSettings.AllowLibrarySourceOverride) vmSkipSrc = "0";
            }
            return vmSkipSrc != "0";
        }

        /// <summary>
        /// Uses the project's file list when CompileFilesInProject is on, otherwise an empty list.
        /// It hands the list to the editor and clears the platform's cached libraries for the
        /// sketch. Failures in either part are ignored, and the out value sMod is not read.
        /// </summary>
        private void SetEditorForFullCompile(DalleVioerProject oProject, SketchEditor editor)
        {
            var names = new SortedList<string, string>();
            var sMod = "";
            try
            {
                if (AppSettings.CompileFilesInProject)
                {
                    names = oProject.GetFileNamesOfProject(editor.getBoardPreferences(), out sMod);
                }
            }
            catch
            {
            }
            try
            {
                editor.SetProjectSourceFileList(names.Values.ToList());
                editor.getBoardPreferences().TargetPlatform.clearCachedLibsOfSketch();
            }
            catch { }
        }

        private string GetProjectPort(DalleVioerProject oProject)
        {
            // The port always comes from builder.serial_port; the project is not consulted.
            return vmArgs.get("builder.serial_port");
        }

        Boards boards
        {
            // Throws when no application is loaded, so every board lookup needs
            // OnLoadMCUPlatformSpecificAPI to have succeeded.
            get
            {
                if (SketchBase.CurrentMCUApplication == null) throw new Exception("An IDE application key or location has not been specified");
                return SketchBase.CurrentMCUApplication.runtimeBoardsList;
            }
        }

        MCUApplication mcuApp
        {
            get
            {
                return SketchBase.CurrentMCUApplication;
            }
        }

        /// <summary>
        /// Picks builder.board_id first. Otherwise it reads the project's stored board, per
        /// configuration when a configuration name is set and saving per configuration is on.
        /// Without either, it returns SketchBase.DefaultBoard, which may be null. A name not in the
        /// list throws "Unable to find board".
        /// </summary>
        Board SelectedBoard(DalleVioerProject oProject)
        {
            if (boards == null) throw new Exception("Unable to load a list of available boards");

            string boardName = vmArgs.get("builder.board_id");
            if (string.IsNullOrEmpty(boardName))
            {
                if (!string.IsNullOrEmpty(CurrProject.ConfigurationName) && AppSettings.ToolsSaveBoardPortPerConfig)
                {
                    boardName = oProject.GetProjectConfigurationStringProperty("arduino.board.name");
                }
                else
                {
                    boardName = oProject.GetProjectStringProperty("arduino.board.name");
                }
            }

            if (!string.IsNullOrEmpty(boardName))
            {
                // IndexOfAny returns -1 when no board matches, and the same index is then used to
                // pick the board.
                if (boards.IndexOfAny(boardName) == -1) throw new Exception("Unable to find board: " + boardName);

                return boards[boards.IndexOfAny(boardName)];
            }

            return SketchBase.DefaultBoard;
        }

        private string GetSketchFullName(DalleVioerProject oProject)
        {
            return oProject.PrimaryFileFullName;
        }

        #region MicroPlatform

        /// <summary>
        /// Sets ContributionsPath from the global settings, replaced by builder.packages_path when
        /// one is given, then re-initializes platforms for the application id. Initialization
        /// errors only go to traceMessage. It always ends by opening the base SketchEditor through
        /// SketchApp, which BuilderWrapperCreate copies.
        /// </summary>
        void OnLoadMCUPlatformSpecificAPI(string defaultAppId = "")
        {
            SketchBase.ContributionsPath = AppSettings.ContributionsFolderName;
            if (!string.IsNullOrEmpty(board_packages_path))
            {
                try
                {
                    var pi = new DirectoryInfo(board_packages_path);
                    // An invalid path throws inside the try and is ignored, leaving the value as
                    // given.
                    if (pi.Name == "packages")
                    {
                        board_packages_path = pi.Parent.FullName;
                    }
                }
                catch
                {
                }
                SketchBase.ContributionsPath = board_packages_path;
            }

            var defaultBoardName = "";
            try
            {
                SketchBase.ReInitMCUPlatform(defaultAppId, defaultBoardName);
                if (SketchBase.mcuApplications.StatusMessages.Count > 0)
                {
                    traceMessage("Status", String.Join(Environment.NewLine, SketchBase.mcuApplications.StatusMessages.ToArray()), true);
                }
            }
            catch (Exception ex)
            {
                traceMessage("Error", "Unable to initialize applications and platforms configuations " + ex.Message);
            }

            try
            {
                var bk = (string.Join(Environment.NewLine, SketchBase.mcuApplications.StatusMessages.ToArray()));

                traceMessage("Status", "Available application configuations =  " + SketchBase.mcuApplications.Count.ToString());

            }
            catch
            {
                WriteConsoleError("Mcu application configurations are unavailable");
            }
            // Opens the base editor even after a failed platform load.
            SketchEditor = SketchApp.EditorOpen(this);
        }

        #endregion

        /// <summary>
        /// Empty or null messages are neither printed nor cached here; others go to standard output
        /// and the cache.
        /// </summary>
        private void WriteConsoleMsg(string msg)
        {
            if (string.IsNullOrEmpty(msg)) return;
            Console.Out.WriteLine(msg);
            builderMessageOutputCacheAppend(msg ?? "");
        }

        /// <summary>
        /// Prints in red on white, then sets white on black rather than restoring the previous
        /// colors. The text is cached even when empty.
        /// </summary>
        private void WriteConsoleError(string err)
        {
            Console.ForegroundColor = ConsoleColor.Red;
            Console.BackgroundColor = ConsoleColor.White;
            Console.Error.WriteLine(err);
            Console.ForegroundColor = ConsoleColor.White;
            Console.BackgroundColor = ConsoleColor.Black;
            builderMessageOutputCacheAppend(err ?? "");
        }

        #region IdeMessageConsumer

        /// <summary>
        /// The builder methods print through WriteConsoleMsg and then append the text to the cache
        /// themselves; a null message is cached as "".
        /// </summary>
        public void builderFileExceptionMessage(string s, RunnerException re)
        {
            WriteConsoleMsg(s);
            builderMessageOutputCacheAppend(s ?? "");
        }

        public void builderFileMessage(string s, string fn)
        {
            WriteConsoleMsg(s);
            builderMessageOutputCacheAppend(s ?? "");
        }

        public void builderFolderMessage(string s, string pn)
        {
            WriteConsoleMsg(s);
            builderMessageOutputCacheAppend(s ?? "");
        }

        public void builderMessage(string s)
        {
            WriteConsoleMsg(s);
            builderMessageOutputCacheAppend(s ?? "");
        }

        /// <summary>
        /// Grows for the object's lifetime. The property returns the list itself, so callers see
        /// later additions.
        /// </summary>
        List<string> builderMessageOutputCacheList = new List<string>();

        public List<string> BuilderMessageOutputCache
        {
            get
            {
                return builderMessageOutputCacheList;
            }
        }
        private void builderMessageOutputCacheAppend(string s)
        {
            builderMessageOutputCacheList.Add(s);
        }


        public void compilerFileExceptionMessage(string s, RunnerException re)
        {
            var msg = re.FileFullName + ":" + re.Message;
            if (re.Message.ToLower().IndexOf("error:") > -1)
            {
                if (string.IsNullOrEmpty(FirstError))
                {
                    HasError = true;
                    FirstError = msg;
                }
                LastError = msg;
                WriteConsoleError(msg.Trim());
            }
            else
            {
                Console.ForegroundColor = ConsoleColor.Yellow;
                WriteConsoleMsg(msg.Trim());
                Console.ForegroundColor = ConsoleColor.White;
            }
        }

        /// <summary>
        /// Compiler messages are printed and cached without the error check above, so they never
        /// set HasError.
        /// </summary>
        public void compilerFileMessage(string s)
        {
            WriteConsoleMsg(s);
        }

        public void compilerFileMessage(string s, string filePath)
        {
            WriteConsoleMsg(s);
        }

        public void compilerMessage(string s)
        {
            WriteConsoleMsg(s);
        }

        /// <summary>
        /// Disassembly output is printed and cached like any other message; the file or path
        /// argument is not used.
        /// </summary>
        public void disassemblyViewResult(string s)
        {
            WriteConsoleMsg(s);
        }

        public void disassemblyViewResult(string s, string fileOrpath)
        {
            WriteConsoleMsg(s);
        }

        public void statusMessage(string s)
        {
            WriteConsoleMsg(s);
        }

        /// <summary>
        /// The highlight and progress arguments are not used; each overload only prints and caches
        /// the text.
        /// </summary>
        public void statusMessage(string msg, bool highlight)
        {
            WriteConsoleMsg(msg);
        }

        public void statusMessage(string msg, bool highlight, bool progressState)
        {
            WriteConsoleMsg(msg);
        }

        public void statusMessage(string msg, bool highlight, bool progressState, string progressLabel, short progressAmount, short progressTotal)
        {
            WriteConsoleMsg(msg);
        }

        public void runBackgroundProcess(Process process)
        {
            WriteConsoleError("Running background process is not implemented yet! Please report this issue.");
        }

        /// <summary>
        /// Only the given text is printed as an error; the details held in the RunnerException are
        /// not shown.
        /// </summary>
        public void uploaderExceptionMessage(string s, RunnerException re)
        {
            WriteConsoleError(s);
        }

        public void uploaderMessage(string s)
        {
            WriteConsoleMsg(s);
        }

        #endregion
    }
}
