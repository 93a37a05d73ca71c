/*
 * Runs a sketch's platform build actions and uploads it to the selected board, and sends every
 * progress line either to an IdeMessageConsumer or, when none is set, to the console. Board
 * preferences come from SelectedBoard. It uses a fixed board when one is set and otherwise the
 * entry at SelectedBoardIndex in SketchBase.Boards, and it reapplies platform properties when the
 * build core changes. runActions collects matching recipe keys, runRecipe expands each one into a
 * command line, and execAsynchronously runs it as a child process whose output comes back as
 * status messages. Upload picks a target, then sends through SSHUploader for network ports or
 * AvrdudeUploader otherwise. LoadSketch must run before any upload path, because those paths read
 * the sketch it stores.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Management;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Security;
using System.Text;
using System.Threading.Tasks;
using System.Windows.Forms;
using Visual.Micro.FileUtils;
using Visual.Micro.TorneZaAPI.debug;
using Visual.Micro.McuUtils;
using Visual.Micro.ProgramConfiguration;
using Visual.Micro.Utils;
using Visual.Micro.McuUtils.MicroToolKnownHelper;
using Visual.Micro.Dialogs;
using Visual.Micro.McuUtils.MicroIO;
namespace Visual.Micro.TorneZaAPI
{
    public class SketchEditor
    {
        /// <summary>
        /// Source file list; null until SetProjectSourceFileList is called, and null again after
        /// ClearProjectSourceFileList.
        /// </summary>
        private List<String> _ProjectSourceFileList = null;

        /// <summary>
        /// Copy constructor: it takes the applet, message consumer, verbose upload flag, upload
        /// port name and source file list from another editor. The board index, fixed board, loaded
        /// sketch and other settings start at their defaults. The list reference is shared, so both
        /// editors see the same list object.
        /// </summary>
        public SketchEditor(SketchEditor lSketchEditor)
        {
            pApplet = lSketchEditor.SketchApplication;
            messageConsumer = lSketchEditor.ApplicationMessageConsumer;

            VerboseUpload = lSketchEditor.VerboseUpload;
            SerialUploadPortName = lSketchEditor.SerialUploadPortName;
            _ProjectSourceFileList = lSketchEditor.GetProjectSourceFileList;
        }
        public void ClearProjectSourceFileList(List<string> fl)
        {
            _ProjectSourceFileList = null;
        }
        public void SetProjectSourceFileList(List<string> fl)
        {
            _ProjectSourceFileList = fl;
        }
        public List<String> GetProjectSourceFileList
        {
            get
            {
                return _ProjectSourceFileList;
            }
        }

        /// <summary>
        /// An empty name makes Upload fall back to the board's own programmer when
        /// ProgrammerUploadUsing is set; the value is also passed on to the uploaders.
        /// </summary>
        private String _ProgrammerName = "";
        public String ProgrammerName
        {
            get { return _ProgrammerName; }
            set
            {
                _ProgrammerName = value;
            }
        }

        /// <summary>
        /// When true, Upload goes through a programmer even if the selected board does not report
        /// one, using ProgrammerName or else the board's programmer.
        /// </summary>
        public bool ProgrammerUploadUsing = false;
        public bool SubstitueUnicode = false;
        public string SerialUploadPortName;
        public bool VerboseMessages = false;

        /// <summary>
        /// Index into SketchBase.Boards.BoardsList, 0 by default; -1 or any value past the end
        /// makes _SelectedBoard return null.
        /// </summary>
        private Int32 _selectedBoardIndex = 0;
        /// <summary>
        /// True only when a board is selected and its "vm.runtime.upload.verify" value is exactly
        /// "true"; any other value, or no board, gives false. Each getBoardPreferences call goes
        /// through the SelectedBoard getter and its platform-property check.
        /// </summary>
        public bool UploadVerify
        {
            get
            {
                if (getBoardPreferences() != null)
                {
                    if (getBoardPreferences().get("vm.runtime.upload.verify") == "true") return true;
                }
                return false;
            }
        }
        public Visual.Micro.ProgramConfiguration.ProgramSettings ProgramSettings = null;
        public string ConfigurationName = "";
        public string PlatformName = "";
        public bool IsLinuxProject = false;
        /// <summary>
        /// Folder of the loaded sketch, set by LoadSketch from the full file name; UploadWwwFiles
        /// passes it on as "project.path".
        /// </summary>
        private string _sketchPath = "";
        public string ProjectBuildPath = null;
        private String _SketchFullName;
        public String SketchFullName
        {
            [System.Diagnostics.DebuggerStepThrough]
            get { return _SketchFullName; }
        }
        private String sketchText;

        /// <summary>
        /// Resets the text that both getText overloads read; until then it is null.
        /// </summary>
        public void init()
        {
            sketchText = "";
        }
        public PApplet SketchApplication
        {
            get
            {
                return pApplet;
            }
        }
        /// <summary>
        /// Applet given to the constructors and exposed again through SketchApplication.
        /// </summary>
        public PApplet pApplet;

        public string SketchPath
        {
            get
            {
                return _sketchPath;
            }
        }
        /// <summary>
        /// When set, _SelectedBoard returns this board and ignores SelectedBoardIndex and the board
        /// list.
        /// </summary>
        private Board _FixedBoard = null;
        /// <summary>
        /// Upload and UploadWwwFiles set this to a discovered port or to a newly built network
        /// port, and performNetworkAuthUI reads it for the protocol and password. It keeps its
        /// value between calls.
        /// </summary>
        public Visual.Micro.Utils.BoardPort boardPort;

        /// <summary>
        /// Runs every board preference key that starts with "recipe." + recipeClass and ends with
        /// ".pattern". It returns false only when no key matches. Any exception during validation
        /// or while running is posted as a status message, and true is still returned.
        /// </summary>
        public bool runActions(string recipeClass)
        {
            try
            {
                // A SortedList keyed by the recipe name runs the recipes in string order. For
                // example, "recipe.hooks.prebuild.1.pattern" runs before "...2.pattern", and
                // "...10.pattern" also sorts before "...2.pattern".
                SortedList<String, String> recipeClassKeys = new SortedList<String, String>();
                foreach (string key in boardPreferences.Keys)
                {
                    if (key.StartsWith("recipe." + recipeClass) && key.EndsWith(".pattern"))
                    {
                        recipeClassKeys.Add(key, key);
                    }
                }
                if (recipeClassKeys.Count == 0) return false;


                // The tool for this recipe class is checked before any recipe runs; an exception
                // here skips all recipes through the catch below.
                MicroToolValidators.ValidateKnownTool(recipeClass, ApplicationMessageConsumer, this.boardPreferences);

                foreach (string recipe in recipeClassKeys.Keys)
                {
                    if (VerboseMessages || VerboseUpload) PostStatusNotificationMessage(recipe);
                    if (String.IsNullOrEmpty(recipe)) continue;
                    // Recipes run one after another, each waiting for its process. An exception
                    // thrown out of runRecipe, such as a formatting failure, ends the loop and
                    // leaves the later recipes unrun.
                    runRecipe(recipe);
                }
            }
            catch (Exception ex)
            {
                PostStatusNotificationMessage(String.Format("Error running platform build action {0}\r\n{1}", recipeClass, ex.ToString()));
            }

            return true;
        }

        /// <summary>
        /// Builds a preferences map from the board preferences plus "ide_version" and expands the
        /// recipe pattern into command tokens. Sibling keys that share the recipe's prefix change
        /// how the process is started.
        /// </summary>
        internal void runRecipe(string recipe)
        {
            Visual.Micro.Utils.MCUPreferencesMap dict = new MCUPreferencesMap(boardPreferences);
            dict.put("ide_version", boardPreferences.Mcuapp.getIdeVersion().ToString() ?? "");

            string[] cmdArray;

            String cmd = boardPreferences.getOrExcept(recipe);
            // A missing or empty pattern means there is nothing to run.
            if (String.IsNullOrEmpty(cmd)) return;


            /*
             * Refactored to enable setting of pre recipe properties.
             */
            String WorkingDirectory = null;
            bool useShellExecute = false;
            bool createNoWindow = true;
            bool errorDialog = false;
            // Keeps the name up to and including the dot before "pattern". For example,
            // "recipe.hooks.upload.1.pattern" gives "recipe.hooks.upload.1.", so the option keys
            // read are "recipe.hooks.upload.1.working_directory", "...use_shell_execute" and so
            // on.
            String recipeshort = recipe.Substring(0, recipe.LastIndexOf(".pattern") + 1);
            WorkingDirectory = boardPreferences.getMergeAndToString(recipeshort + "working_directory");
            // Shell execute and the error dialog are turned on only by the exact text "true",
            // while the window stays hidden unless the value is exactly "false".
            if (boardPreferences.get(recipeshort + "use_shell_execute") == "true")
                useShellExecute = true;
            if (boardPreferences.get(recipeshort + "create_no_window") == "false")
                createNoWindow = false;
            if (boardPreferences.get(recipeshort + "error_dialog") == "true")
                errorDialog = true;

            try
            {
                // Splits the pattern, with the map's values substituted, into argument tokens. Any
                // failure is rethrown as a RunnerException that carries the full exception text.
                cmdArray = CompilerStringReplacer.formatAndSplit(cmd, dict, true, false);

            }
            catch (Exception e)
            {
                throw new RunnerException(e.ToString());
            }
            execAsynchronously(new List<string>(cmdArray), WorkingDirectory, useShellExecute, createNoWindow, errorDialog);
            // Lets the UI handle pending messages once the child process has finished or timed
            // out.
            Application.DoEvents();
        }

        /// <summary>
        /// Starts the command, streams its output through event handlers, then blocks until the
        /// process exits or about 90 seconds pass. Failures, including a nonzero exit code, are
        /// posted as status messages in its own catch block.
        /// </summary>
        private void execAsynchronously(List<string> commandList, string workDir, bool useShellExecute, bool createNoWindow, bool errorDialog)
        {
            Application.DoEvents();
            bool redErr = true;
            bool redStd = true;

            int exitCode = 0;

            // A "cmd /c ..." command with at least one token after "/c" is rewritten as a batch
            // file. For example, ["cmd","/c","copy","a.hex","b.hex"] writes "copy a.hex b.hex" to
            // build.path\.vm_sys\cmd_exec.bat, and the list becomes just the quoted batch path.
            if (commandList[0].Trim().ToLower() == "cmd" || commandList[0].Trim().ToLower() == "cmd.exe")
            {
                if (commandList.Count > 2)
                {
                    if (commandList[1].ToLower() == "/c")
                    {
                        String syspath = boardPreferences.get("build.path") + "\\.vm_sys";
                        if (!Directory.Exists(syspath))
                            Directory.CreateDirectory(syspath);
                        String execCmdFilePath = boardPreferences.get("build.path") + "\\.vm_sys\\cmd_exec.bat";

                        for (int i = 0; i < commandList.Count; i++)
                        {
                            // Every token, including "cmd" and "/c", passes through
                            // TryGetShortPathFromLongPath before the text after "/c" is joined.
                            commandList[i] = FileHelper.TryGetShortPathFromLongPath(commandList[i]);
                        }
                        string subCmd = string.Join(" ", commandList.GetRange(2, commandList.Count - 2).ToArray());
                        if (VerboseMessages || VerboseUpload)
                        {
                            PostStatusNotificationMessage("Exec: " + execCmdFilePath);
                            PostStatusNotificationMessage(subCmd);
                        }
                        // UTF8Encoding(false) writes no byte order mark, so the batch file starts
                        // directly with the command text.
                        File.WriteAllText(execCmdFilePath, subCmd, new System.Text.UTF8Encoding(false));
                        commandList = new List<string>();
                        // Quoting keeps spaces in the build path from splitting the file name.
                        // With one token left, Arguments below becomes empty.
                        commandList.Add("\"" + execCmdFilePath + "\"");
                    }
                }
            }

            string join = String.Join(" ", commandList.ToArray());
            if (VerboseMessages || VerboseUpload)
            {
                PostStatusNotificationMessage(join);
            }

            RefreshDisplay(); //repaint so the individial command is seen while recipe actions

            Process proc = new System.Diagnostics.Process();
            ProcessStartInfo procStart = proc.StartInfo;
            procStart.CreateNoWindow = createNoWindow;
            procStart.ErrorDialog = errorDialog;
            // Forward slashes become backslashes in the executable path only; arguments are passed
            // as they are.
            procStart.FileName = commandList[0].Replace("/", "\\");
            procStart.UseShellExecute = useShellExecute;
            if (!useShellExecute)
            {
                FileUtils.IOProcessUtils.SetOpSysPrefs(proc, sketch.boardPreferences);
            }
            if (!String.IsNullOrEmpty(workDir))
            {
                try
                {
                    // A working directory that cannot be set is ignored, and the process still
                    // starts.
                    proc.StartInfo.WorkingDirectory = workDir;
                }
                catch { }
                try
                {
                    if (!useShellExecute)
                    {
                        // Puts the working directory first on PATH so that tools beside it are
                        // found first. The process environment can only be changed when
                        // UseShellExecute is false, which is why this is guarded.
                        proc.StartInfo.EnvironmentVariables["PATH"] = workDir + ";" + proc.StartInfo.EnvironmentVariables["PATH"];
                    }
                }
                catch { }
            }
            // The remaining tokens are joined with single spaces and not quoted again, so any
            // quoting must already be part of a token.
            procStart.Arguments = string.Join(" ", commandList.GetRange(1, commandList.Count - 1).ToArray());
            // Output redirection and the DataReceived events only work without the shell, so both
            // are set up only in that case.
            if (!procStart.UseShellExecute)
            {
                procStart.RedirectStandardOutput = redStd;
                procStart.RedirectStandardError = redErr;

                proc.OutputDataReceived += OnExecAsyncDataReceieved;
                proc.ErrorDataReceived += OnExecAsyncErrorReceieved;
                proc.EnableRaisingEvents = true;
            }

            try
            {
                Visual.Micro.FileUtils.IOProcessUtils.ForThisOs(proc.StartInfo);
                proc.Start();
                if (!procStart.UseShellExecute)
                {
                    // The asynchronous line reads that raise the two handlers can only start after
                    // Start.
                    proc.BeginOutputReadLine();
                    proc.BeginErrorReadLine();
                }
                // If the process is still running after 90001 ms, reading ExitCode throws
                // InvalidOperationException. The catch below then posts the message and kills the
                // process.
                proc.WaitForExit(90001); //a little more than vs
                Application.DoEvents();
                exitCode = proc.ExitCode;

                try
                {
                    proc.Close();
                }
                catch { }
                try
                {
                    proc.Kill();
                }
                catch { }
                Application.DoEvents();
                // A nonzero exit code becomes an exception so that the catch below posts it
                // together with the command line.
                if (exitCode != 0) throw new Exception("Error running hook: " + procStart.FileName + " " + procStart.Arguments);
            }
            catch (Exception e)
            {
                // In verbose mode the failing command line is shown before the error text.
                if (VerboseUpload || VerboseMessages) PostStatusNotificationMessage("\tProcess: " + procStart.FileName + " " + procStart.Arguments);
                PostStatusNotificationMessage(e.Message);
                if (proc != null)
                {
                    try
                    {
                        proc.Kill();
                    }
                    catch { }
                    proc.Close();
                }
            }
        }

        /// <summary>
        /// Error stream handler. A null or empty line, including the null that marks the end of the
        /// stream, is skipped. Lines starting with "Uploading: [", "Uploading*", "Progress*" or
        /// "Status*" are passed on unchanged; every other line has "/" turned into "\". For
        /// example, "Progress*50" stays as it is. This can run on another thread while the caller
        /// waits for exit.
        /// </summary>
        private void OnExecAsyncErrorReceieved(object sender, DataReceivedEventArgs e)
        {
            if (!String.IsNullOrEmpty(e.Data))
            {
                string data = e.Data.Replace("/", "\\");
                try
                {
                    if (e.Data.StartsWith("Uploading: [") ||
                        e.Data.StartsWith("Uploading*") ||
                        e.Data.StartsWith("Progress*") ||
                        e.Data.StartsWith("Status*"))
                    {
                        PostStatusNotificationMessage(e.Data);
                    }
                    else
                    {
                        PostStatusNotificationMessage(data);
                    }
                }
                catch (Exception ex)
                {
                    PostStatusNotificationMessage("Action/hook results error handling exception:" + ex.Message);
                }
            }
        }
        /// <summary>
        /// Standard output handler: each non-empty line is posted unchanged, and a failure while
        /// posting is itself posted as a status message.
        /// </summary>
        private void OnExecAsyncDataReceieved(object sender, DataReceivedEventArgs e)
        {
            if (!String.IsNullOrEmpty(e.Data))
            {
                try
                {
                    PostStatusNotificationMessage(e.Data);
                }
                catch (Exception ex)
                {
                    PostStatusNotificationMessage("Action/hooks results output format exception:" + ex.Message);
                }
            }
        }

        /// <summary>
        /// When true, runActions and execAsynchronously also post recipe names and command lines.
        /// BurnBootLoader overwrites it, and the copy constructor copies it.
        /// </summary>
        public bool VerboseUpload = false;

        DateTime _RefreshDisplayLast = DateTime.Now;
        public void RefreshDisplay()
        {
        }

        /// <summary>
        /// Sets only the applet and message consumer; the board, sketch and upload settings are set
        /// later through LoadSketch, SelectedBoardIndex or SetFixedBoard.
        /// </summary>
        public SketchEditor(IdeMessageConsumer messageConsumer, PApplet lApplet)
        {
            pApplet = lApplet;
            this.messageConsumer = messageConsumer;
        }

        /// <summary>
        /// Destination of every Post method; when it is null, each of them writes to the console
        /// instead.
        /// </summary>
        private IdeMessageConsumer messageConsumer;
        public IdeMessageConsumer ApplicationMessageConsumer
        {
            get { return messageConsumer; }
            set { messageConsumer = value; }
        }

        /// <summary>
        /// Set by LoadSketch; Upload and UploadWwwFiles read its build path, primary file and name.
        /// </summary>
        private SketchBuilder sketch;
        public SketchBuilder Sketch
        {
            [System.Diagnostics.DebuggerStepThrough]
            get { return sketch; }
        }

        /// <summary>
        /// Both debug flags are reset to "0" before the builder is created, so only work done while
        /// building it can set them to "1". Any other value afterwards produces the matching
        /// warning. Resetting them after construction would make both warnings appear every time.
        /// </summary>
        public SketchBuilder LoadSketch(string sketchFullFileName, Visual.Micro.ProgramConfiguration.ProgramSettings ps)
        {
            _SketchFullName = sketchFullFileName;
            _sketchPath = Path.GetDirectoryName(_SketchFullName);
            ps.SetDebugProperty("RuntimeWriterFoundSetupStart", "0");
            ps.SetDebugProperty("RuntimeWriterFoundLoopStart", "0");


            sketch = new SketchBuilder(this, sketchFullFileName, ps);

            if (ps.GetDebugProperty("RuntimeWriterFoundSetupStart") != "1")
            {
                PostBuilderMessage("WARNING: Unable to find the start of the setup() method. This is required to initialize the software debugger.");
            }
            if (ps.GetDebugProperty("RuntimeWriterFoundLoopStart") != "1")
            {
                PostBuilderMessage("WARNING: Unable to find the start of the loop() method. This is required for automatic pin reports.");
            }

            return sketch;
        }
        /// <summary>
        /// Loads the sketch without program settings, so no setup() or loop() checks are made.
        /// </summary>
        public SketchBuilder LoadSketch(string sketchFullFileName)
        {
            _SketchFullName = sketchFullFileName;
            _sketchPath = Path.GetDirectoryName(_SketchFullName);
            sketch = new SketchBuilder(this, sketchFullFileName);

            return sketch;
        }

        [System.Diagnostics.DebuggerStepThrough]
        public String getText()
        {
            return sketchText;
        }

        public int SelectedBoardIndex
        {
            [System.Diagnostics.DebuggerStepThrough]
            get { return _selectedBoardIndex; }
            set { _selectedBoardIndex = value; }
        }
        public void SetFixedBoard(Board brd)
        {
            _FixedBoard = brd;
        }

        /// <summary>
        /// The getter reapplies platform properties when the board's "build.core" differs from the
        /// platform's LastSelectedBoardPlatformTypeKey, or when that key is null. For example,
        /// changing to a board whose core is "esp8266" applies its properties once and stores
        /// "esp8266", so later reads skip the step. This check runs on every boardPreferences
        /// access.
        /// </summary>
        public Board SelectedBoard
        {
            set
            {
                _SelectedBoard = value;
            }
            get
            {
                Board lBoard = _SelectedBoard;
                if (lBoard == null) return null;
                string lboardLastSelectedBoardPlatformTypeKey = lBoard.TargetPlatform.LastSelectedBoardPlatformTypeKey;
                string BuildCore = lBoard.getNative("build.core");
                bool swap = false;
                if (lboardLastSelectedBoardPlatformTypeKey != null)
                {
                    if (BuildCore != lboardLastSelectedBoardPlatformTypeKey)
                    {
                        swap = true;
                    }
                }
                else
                {
                    swap = true;
                }
                if (swap)
                {
                    lBoard.TargetPlatform.ApplyPlatformPropertiesForBoard(lBoard);
                    lBoard.TargetPlatform.LastSelectedBoardPlatformTypeKey = BuildCore;
                }
                return lBoard;
            }
        }
        /// <summary>
        /// A fixed board takes priority. Otherwise, missing board definitions, an empty list, or an
        /// index of -1 or past the end throw inside the try and come back as null, and their
        /// messages are dropped. For example, with three boards, index 3 gives null.
        /// </summary>
        public Board _SelectedBoard
        {
            get
            {
                Board lBoard;
                if (_FixedBoard != null) lBoard = _FixedBoard;
                else
                {
                    try
                    {
                        if (SketchBase.Boards == null) throw new Exception("Hardware board definitions were not found or not loaded");
                        if (SketchBase.Boards.BoardsList == null) throw new Exception("Hardware board definitions were not found or not loaded");
                        if (SketchBase.Boards.BoardsList.Count == 0) throw new Exception("Hardware board definitions were not found or not loaded");
                        if ((SelectedBoardIndex == -1) || (SelectedBoardIndex > SketchBase.Boards.BoardsList.Count - 1)) throw new Exception("Hardware board not found or a board has not been selected. Please select a different board");
                        lBoard = SketchBase.Boards.BoardsList[SelectedBoardIndex];

                    }
                    catch (Exception)
                    {
                        lBoard = null;
                    }
                }

                return lBoard;
            }
            // Finds the board's index by its id. An unknown id (-1) falls back to index 0, the
            // first board. A fixed board set earlier still takes priority on read.
            set
            {
                SelectedBoardIndex = SketchBase.Boards.IndexOf(value.getId());
                if (SelectedBoardIndex == -1) SelectedBoardIndex = 0;
            }
        }
        /// <summary>
        /// Compares BoardName case-insensitively, and the first match sets SelectedBoardIndex. On
        /// false, when the lists are missing or nothing matches, the index is left unchanged.
        /// </summary>
        public bool SelectBoardByName(String BoardName)
        {
            if (SketchBase.Boards == null)
            {
                return false;
            }
            if (SketchBase.Boards.BoardsList == null)
            {
                return false;
            }
            int indx = 0;
            foreach (Board b in SketchBase.Boards.BoardsList)
            {
                if (b.BoardName.ToLower() == BoardName.ToLower())
                {
                    SelectedBoardIndex = indx;
                    return true;
                }
                indx++;
            }
            return false;
        }
        [System.Diagnostics.DebuggerStepThrough]
        public Board getBoardPreferences()
        {
            return SelectedBoard;
        }
        public Board boardPreferences
        {
            [System.Diagnostics.DebuggerStepThrough]
            get { return getBoardPreferences(); }
        }

        public SketchBuilder ActiveBuilder
        {
            get { return _activeBuilder; }
            set { _activeBuilder = value; }
        }

        private SketchBuilder _activeBuilder;
        public bool ParallelBuild = false;

        public bool BuildFolderBasedOnConfigurationName { get; set; }

        /// <summary>
        /// Stores the verbose flag in VerboseUpload, which stays set afterwards. It always burns
        /// through an AvrdudeUploader with the selected board and the given programmer name, and
        /// posts the outcome.
        /// </summary>
        public bool BurnBootLoader(string programmerName, bool verbose)
        {
            VerboseUpload = verbose;
            PostUploaderMessage("Burning a new bootloader");
            debug.Uploader uploader;

            uploader = new AvrdudeUploader(this);
            uploader.verbose = verbose;
            if (uploader.burnBootloader(SelectedBoard, programmerName))
            {
                PostUploaderMessage("Burn complete");
                return true;
            }
            else
            {
                PostUploaderMessage("Burn failed");
                return false;
            }
        }

        /// <summary>
        /// Returns the characters from start up to but not including stop; for example, start 2 and
        /// stop 5 gives three characters. init must have run, or the text is null.
        /// </summary>
        public String getText(int start, int stop)
        {
            return sketchText.Substring(start, stop - start);
        }

        /// <summary>
        /// Passes the text and file or path to the consumer's disassembly view, or writes just the
        /// text to the console when there is no consumer.
        /// </summary>
        public void PostDisassemblyNotificationMessage(string sMsg, string fileOrPath)
        {
            if (ApplicationMessageConsumer != null)
            {
                ApplicationMessageConsumer.disassemblyViewResult(sMsg, fileOrPath);
                RefreshDisplay();
            }
            else
            {
                Console.WriteLine(sMsg);
            }
        }
        public void PostDisassemblyNotificationMessage(string sMsg)
        {
            if (ApplicationMessageConsumer != null)
            {
                ApplicationMessageConsumer.disassemblyViewResult(sMsg);
                RefreshDisplay();
            }
            else
            {
                Console.WriteLine(sMsg);
            }
        }

        public void PostStatusProgressNotificationMessage(string sMsg, bool highlight, bool progressState)
        {
            PostStatusProgressNotificationMessage(sMsg, highlight, progressState, "", 0, 0);
        }
        /// <summary>
        /// Exceptions from the consumer are swallowed, so a status update never interrupts the
        /// caller.
        /// </summary>
        public void PostStatusProgressNotificationMessage(string sMsg, bool highlight, bool progressState, string progressLabel, Int16 progressAmount, Int16 progressTotal)
        {
            try
            {
                if (ApplicationMessageConsumer != null)
                {
                    ApplicationMessageConsumer.statusMessage(sMsg, highlight, progressState, progressLabel, progressAmount, progressTotal);
                    RefreshDisplay();
                }
                else
                {
                    Console.WriteLine(sMsg);
                }
            }
            catch { }

        }

        /// <summary>
        /// Reached only when format arguments are given. For example, ("{0} of {1}", 2, 5) posts "2
        /// of 5". A format error is thrown here, outside the try of the overload below.
        /// </summary>
        public void PostStatusNotificationMessage(string sMsg, params object[] args)
        {
            PostStatusNotificationMessage(string.Format(sMsg, args));
        }
        /// <summary>
        /// Exceptions from the consumer are swallowed here as well.
        /// </summary>
        public void PostStatusNotificationMessage(string sMsg)
        {
            try
            {
                if (ApplicationMessageConsumer != null)
                {
                    ApplicationMessageConsumer.statusMessage(sMsg);
                    RefreshDisplay();
                }
                else
                {
                    Console.WriteLine(sMsg);
                }
            }
            catch { }

        }
        /// <summary>
        /// Unlike the status methods, the compiler, builder and uploader methods do not catch
        /// exceptions from the consumer.
        /// </summary>
        public void PostCompilerMessage(string sMsg)
        {
            if (ApplicationMessageConsumer != null)
            {
                ApplicationMessageConsumer.compilerMessage(sMsg);
                RefreshDisplay();
            }
            else Console.WriteLine(sMsg);
        }
        public void PostCompilerErrorMessage(string sMsg, RunnerException re)
        {
            if (ApplicationMessageConsumer != null)
            {
                ApplicationMessageConsumer.compilerFileExceptionMessage(sMsg, re);
                RefreshDisplay();
            }
            else Console.WriteLine(sMsg);
        }

        public void PostBuilderMessage(string sMsg)
        {
            if (ApplicationMessageConsumer != null)
            {
                ApplicationMessageConsumer.builderMessage(sMsg);
                RefreshDisplay();
            }
            else Console.WriteLine(sMsg);
        }

        /// <summary>
        /// Always returns true. Unlike the other Post methods, it does not call RefreshDisplay.
        /// </summary>
        public bool PostUploaderMessage(string msg)
        {
            return _PostUploaderMessage(msg);
        }

        private bool _PostUploaderMessage(string sMsg)
        {
            if (ApplicationMessageConsumer != null)
            {
                ApplicationMessageConsumer.uploaderMessage(sMsg);
            }
            else Console.WriteLine(sMsg);
            return true;
        }
        public void PostUploaderExceptionMessage(string sMsg, RunnerException ex)
        {
            if (ApplicationMessageConsumer != null)
            {
                ApplicationMessageConsumer.uploaderExceptionMessage(sMsg, ex);
                RefreshDisplay();
            }
            else Console.WriteLine(sMsg);
        }

        /// <summary>
        /// Decides whether the upload needs a password and prompts for one when none is stored. The
        /// protocol starts as "serial", becomes "network" when "serial.port" has a dot after its
        /// first character and is not a "\\.\" device path, and is replaced by the port's protocol
        /// when boardPort has preferences.
        /// </summary>
        private void performNetworkAuthUI()
        {
            SketchEditor sedit = this;
            Board lBoard = getBoardPreferences();
            string protocol = "serial";
            if (lBoard.get("serial.port").IndexOf(".") > 0 && lBoard.get("serial.port").IndexOf(@"\\.\") == -1)
            {
                protocol = "network";
            }
            Visual.Micro.Utils.BoardPort UploadPort = null;
            if (sedit.boardPort != null)
            {
                if (sedit.boardPort.getPrefs() != null) UploadPort = sedit.boardPort;
            }
            try
            {
                if (UploadPort != null)
                {
                    protocol = UploadPort.getProtocol();
                }
            }
            catch { }
            // Password lookup order: the board's "<protocol>.password" first, then the port
            // preferences' "password" when the port asks for authentication.
            string password = lBoard.get(protocol + ".password");
            bool found = false;
            try
            {
                if ((UploadPort != null) && (UploadPort.getPrefs().get("auth_upload") == "yes" || UploadPort.getPrefs().get("auth_upload") == "true") || (UploadPort.getPrefs().get("auth_upload") == "on"))
                {
                    found = true;
                    if (String.IsNullOrEmpty(password)) password = UploadPort.getPrefs().get("password");
                }
            }
            catch { }
            if (!found)
            {
                // The board-level "<protocol>.auth_upload" flag accepts "yes", "true" or "on", the
                // same values as the port flag.
                if ((lBoard.get(protocol + ".auth_upload") == "yes" || lBoard.get(protocol + ".auth_upload") == "true") || (lBoard.get(protocol + ".auth_upload") == "on"))
                {
                    found = true;
                }
            }
            try
            {
                if (found)
                {
                    if (String.IsNullOrEmpty(password))
                    {
                        // The entered password is stored on the port preferences when a port is
                        // known, otherwise on the board under "<protocol>.password", so later
                        // calls find it and do not prompt again.
                        password = RequestSshLoginDetails.OpenDialogPromptUserPassword("Visual Micro | Network Authentication: " + lBoard.get("serial.port"));
                        if (UploadPort != null)
                        {
                            UploadPort.getPrefs().put("password", password);
                        }
                        else
                        {
                            lBoard.put(protocol + ".password", password);

                        }
                    }
                }
            }
            catch { }
        }


        /// <summary>Uploads the sketch's data (www) files to the board.</summary>
        public bool UploadFileSystem()
        {
            return UploadWwwFiles(VerboseUpload, false);
        }

        /// <summary>
        /// Takes one of two routes. When the board defines "tools.wwwfiles.cmd", it fills the board
        /// preferences with the port, paths and names and runs "recipe.wwwfiles.upload.pattern".
        /// Otherwise it sends the files to a network host through SSHUploader. LoadSketch must have
        /// run first.
        /// </summary>
        public bool UploadWwwFiles(bool verbose, bool showBuildProperties)
        {
            SketchEditor sedit = this;
            String programmerUsed = "wwwfiles";
            String key = "tools." + programmerUsed;//upload.programmer.options for shields
            //check to see if the command has been supplied
            if (getBoardPreferences().get(key + ".cmd") != "")//use the command or its path
            {

                PostBuilderMessage(getBoardPreferences().get(key + ".cmd"));
                // The variable points to the selected board object itself, so these values stay in
                // the board's preferences for later builds and uploads.
                MCUPreferencesMap oldBoardPreferences = getBoardPreferences();
                oldBoardPreferences.put("serial.port", sedit.SerialUploadPortName);
                // Runs after "serial.port" is set, so the protocol check sees the chosen port.
                performNetworkAuthUI();
                oldBoardPreferences.put("upload.verbose", VerboseUpload.ToString());
                oldBoardPreferences.put("project.path", SketchPath);
                oldBoardPreferences.put("project.name", Path.GetFileName(sketch.primaryFile.Name));
                oldBoardPreferences.put("platform.path", getBoardPreferences().TargetPlatform.folder.FullName);
                oldBoardPreferences.put("build.path", sketch.BuildPath);
                oldBoardPreferences.put("build.project_name", Path.GetFileName(sketch.primaryFile.Name));
                oldBoardPreferences.put("vm.path", System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location));
                sketch.Editor = this;
                SketchCompilerArduino sketchBuilder = new SketchCompilerArduino(sketch);
                sketchBuilder.verbose = VerboseUpload;
                sketchBuilder.boardPreferences = this.getBoardPreferences(); // Set up the configuration for the Builder
                if (SketchBase.discoveredPorts != null)
                {
                    if (SketchBase.discoveredPorts.ContainsKey(oldBoardPreferences.get("serial.port")))
                    {
                        //copy these settings for the upload command
                        sketchBuilder.boardPreferences.putAllWhereNotExists(SketchBase.discoveredPorts[oldBoardPreferences.get("serial.port")].getPrefs());
                    }
                }
                if (showBuildProperties) PostUploaderMessage("\r\n" + getBoardPreferences().ToString(true) + "\r\n\r\n");
                if (verbose)
                {
                    PostUploaderMessage("## recipe.wwwfiles.upload.pattern");
                }
                // The recipe is run through SketchCompilerArduino, with the board preferences
                // filled in above.
                sketchBuilder.runRecipe("recipe.wwwfiles.upload.pattern", null);
                return true;
            }
            else
            {
                try
                {
                    // A port name that was not discovered is treated as a network host: a new
                    // BoardPort with protocol "network" is built, and the name is added to
                    // KnownIpAddresses once.
                    string seport = sedit.SerialUploadPortName;
                    bool isSSH = false;

                    MCUPreferencesMap oldBoardPreferences = getBoardPreferences();

                    bool FoundUploadPort = false;
                    oldBoardPreferences.put("serial.port", sedit.SerialUploadPortName);

                    if (SketchBase.discoveredPorts != null)
                    {
                        if (SketchBase.discoveredPorts.ContainsKey(seport))
                        {
                            FoundUploadPort = true;
                            boardPort = SketchBase.discoveredPorts[seport];
                        }
                    }
                    if (!FoundUploadPort)
                    {
                        FoundUploadPort = true;
                        boardPort = new Visual.Micro.Utils.BoardPort();
                        boardPort.setAddress(seport);
                        boardPort.setBoardName(seport);
                        boardPort.setLabel(seport);
                        boardPort.setOriginalName(seport);
                        boardPort.setProtocol("network");
                        if (!SketchBase.KnownIpAddresses.Contains(seport)) SketchBase.KnownIpAddresses.Add(seport);
                    }


                    performNetworkAuthUI();

                    try
                    {
                        if (SketchBase.discoveredPorts != null)
                        {
                            if (SketchBase.discoveredPorts.ContainsKey(oldBoardPreferences.get("serial.port")))
                            {
                                //copy these settings for the upload command
                                sedit.boardPreferences.putAllWhereNotExists(SketchBase.discoveredPorts[oldBoardPreferences.get("serial.port")].getPrefs());
                            }
                        }
                        isSSH = true;
                        SSHUploader TCPUploderAgent = new debug.SSHUploader(sedit);

                        //cancel upload
                        if (!TCPUploderAgent.IsValidForUse)
                        {
                            PostUploaderMessage("Upload cancelled");
                            return false;
                        }

                        TCPUploderAgent.verbose = verbose;
                        PostUploaderMessage("Uploading to web server at " + boardPort.getLabel());
                        bool result = TCPUploderAgent.uploadWwwUsingPreferences();
                        if (!result)
                        {
                            PostUploaderMessage("Upload failed");
                            return false;
                        }
                        else
                        {
                            PostUploaderMessage("Upload complete. Ctrl+Click to view to the updated web server files: http://" + boardPort.getOriginalName() + "/sd/" + sketch.getName());
                            return true;
                        }
                    }
                    catch
                    {

                    }
                }
                catch (RunnerException e)
                {
                    PostUploaderExceptionMessage(e.Message, e);
                    return false;
                }
                return false;
            }
        }

        /// <summary>
        /// Records the build path and project name on the board and removes a debugger lock file. A
        /// custom run command, if set, replaces the upload. Otherwise it picks a target, uploads
        /// over the network or with avrdude, and may then upload www files. It returns true only
        /// after all of this succeeds.
        /// </summary>
        public bool Upload(bool verbose)
        {
            string uploadedMessageExtra = "";

            SketchEditor sedit = this;
            // These values must be on the board before any uploader reads its preferences; Sketch
            // comes from LoadSketch.
            SelectedBoard.put("build.path", Sketch.BuildPath);
            SelectedBoard.put("build.project_name", Sketch.primaryFile.Name);
            try
            {
                // A lock file under "__vm/vmWebDebugger" beside the sketch is deleted when it
                // exists; failures are ignored.
                string myfile = System.IO.Path.Combine(sketch.primaryFile.DirectoryName, "__vm/vmWebDebugger/running.lock");
                if (File.Exists(myfile))
                {
                    File.Delete(myfile);
                }
            }
            catch { }
            // A non-empty "build.command.run" replaces the upload. SKETCH, SKETCH_PATH and
            // SKETCH_BUILD_PATH are set for this process, and %NAME% references in the command are
            // expanded. For example, "%SKETCH_BUILD_PATH%\app.exe" becomes the build folder
            // followed by "\app.exe". The method then returns without uploading anything.
            if (SelectedBoard.get("build.command.run") != "")
            {
                Environment.SetEnvironmentVariable("SKETCH", sketch.getName(), EnvironmentVariableTarget.Process);
                Environment.SetEnvironmentVariable("SKETCH_PATH", sketch.primaryFile.DirectoryName, EnvironmentVariableTarget.Process);
                Environment.SetEnvironmentVariable("SKETCH_BUILD_PATH", sketch.BuildPath, EnvironmentVariableTarget.Process);
                string toolExec = Environment.ExpandEnvironmentVariables(SelectedBoard.get("build.command.run"));
                try
                {
                    AvrdudeUploader uploader = new AvrdudeUploader(sedit);
                    if (uploader.executeCommand(toolExec, sketch.BuildPath))
                    {
                        PostUploaderMessage("Running " + toolExec);
                        return true;
                    }
                    else
                    {
                        PostUploaderMessage("Error running '" + toolExec + "'");
                        return false;
                    }
                }
                catch (Exception e)
                {
                    PostUploaderMessage("Unable to run '" + toolExec + "'\r\n\t" + e.Message);
                    return false;
                }
            }
            // Checked only when "build.command.run" is empty; it works the same way but runs
            // through executeShellCommand.
            if (SelectedBoard.get("build.command.runcmd") != "")
            {
                Environment.SetEnvironmentVariable("SKETCH", sketch.getName(), EnvironmentVariableTarget.Process);
                Environment.SetEnvironmentVariable("SKETCH_PATH", sketch.primaryFile.DirectoryName, EnvironmentVariableTarget.Process);
                Environment.SetEnvironmentVariable("SKETCH_BUILD_PATH", sketch.BuildPath, EnvironmentVariableTarget.Process);
                string toolExec = Environment.ExpandEnvironmentVariables(SelectedBoard.get("build.command.runcmd"));

                try
                {
                    AvrdudeUploader uploader = new AvrdudeUploader(sedit);
                    if (uploader.executeShellCommand(toolExec, sketch.BuildPath))
                    {
                        PostUploaderMessage("Running file://" + toolExec);
                        return true;
                    }
                    else
                    {
                        PostUploaderMessage("Error running '" + toolExec + "'");
                        return false;
                    }
                }
                catch (Exception e)
                {
                    PostUploaderMessage("Unable to run '" + toolExec + "'\r\n\t" + e.Message);
                    return false;
                }
            }
            // Target choice: a programmer when the board has one or ProgrammerUploadUsing is set,
            // cancelling if neither ProgrammerName nor a board programmer exists. Otherwise it
            // uses "USB" for an empty serial port, or the serial port itself unless
            // ignoreSerialDuringUpload is set. For example, no programmer and "COM3" gives "COM3".
            string programmerUsed = "bootloader";
            if (SelectedBoard.HasProgrammer || ProgrammerUploadUsing)
            {
                if (ProgrammerUploadUsing)
                {
                    if (ProgrammerName == "")
                    {
                        if (SelectedBoard.Programmer == null)
                        {
                            PostUploaderMessage("'Upload Using' requires a programmer. Upload cancelled.");
                            return false;
                        }
                        programmerUsed = SelectedBoard.Programmer.Name;
                    }
                    else
                    {
                        programmerUsed = ProgrammerName;
                    }
                }
                else programmerUsed = SelectedBoard.Programmer.Name;
            }
            else
            {
                if (String.IsNullOrEmpty(SelectedBoard.get("serial.port")))
                {
                    programmerUsed = "USB";
                }
                else
                {
                    if (String.IsNullOrEmpty(SelectedBoard.get("serial.port")) && !SelectedBoard.ignoreSerialDuringUpload)
                    {
                        PostUploaderMessage("Upload requires a serial port or programmer. Upload cancelled.");
                        return false;
                    }
                    else
                    {
                        if (!SelectedBoard.ignoreSerialDuringUpload)
                        {
                            programmerUsed = SelectedBoard.get("serial.port");
                        }
                        else
                        {
                            programmerUsed = "USB";
                        }
                    }
                }
            }

            try
            {
                bool isFoundDiscoveredPort = false;
                bool isSSH = false;

                // A target name found among the discovered ports becomes boardPort.
                if (SketchBase.discoveredPorts != null)
                {
                    if (SketchBase.discoveredPorts.ContainsKey(programmerUsed))
                    {
                        isFoundDiscoveredPort = true;
                        boardPort = SketchBase.discoveredPorts[programmerUsed];
                    }
                }
                if (!isFoundDiscoveredPort)
                {
                    // An undiscovered name with a dot that is not a "\\.\" device path, such as
                    // "host.local", becomes a new network port.
                    if (programmerUsed.IndexOf(".") != -1 && programmerUsed.IndexOf(@"\\.\") == -1)
                    {
                        isFoundDiscoveredPort = true;
                        boardPort = new Visual.Micro.Utils.BoardPort();
                        boardPort.setAddress(programmerUsed);
                        boardPort.setBoardName(programmerUsed);
                        boardPort.setLabel(programmerUsed);
                        boardPort.setOriginalName(programmerUsed);
                        boardPort.setProtocol("network");
                        if (!SketchBase.KnownIpAddresses.Contains(programmerUsed)) SketchBase.KnownIpAddresses.Add(programmerUsed);
                    }
                }
                // For any name that contains a dot, the port counts as found only when
                // "upload.via_ssh" is "true"; otherwise the avrdude path below is used.
                if (!(programmerUsed.IndexOf(".") == -1))
                {
                    if (!(SelectedBoard.get("upload.via_ssh") == "true") & isFoundDiscoveredPort)
                    {
                        isFoundDiscoveredPort = false;
                    }
                }

                try
                {
                    if (isFoundDiscoveredPort)
                    {
                        // Only a port whose protocol is "network" goes through SSHUploader. On
                        // success it continues to the www step and the final message.
                        if (boardPort.getProtocol() == "network")
                        {
                            isSSH = true;
                            SSHUploader TCPUploderAgent = new debug.SSHUploader(sedit);

                            //cancel upload
                            if (!TCPUploderAgent.IsValidForUse)
                            {
                                PostUploaderMessage("Upload cancelled");
                                return false;
                            }

                            TCPUploderAgent.verbose = verbose;
                            PostUploaderMessage(string.Format("Uploading {0} to {1} on " + boardPort.getLabel(), sedit.sketch.getName(), sedit.getBoardPreferences().BoardDesc));
                            bool result = TCPUploderAgent.uploadUsingPreferences(sedit.Sketch.BuildPath, sedit.Sketch.getName(), verbose, ProgrammerUploadUsing, ProgrammerName);
                            if (!result)
                            {
                                Task[] syncAll = new Task[1];
                                // The message is posted from a thread-pool task, and WaitAny
                                // blocks until it completes. An exception inside the task is not
                                // rethrown by WaitAny.
                                syncAll[0] = Task.Factory.StartNew(() => PostUploaderMessage("Upload failed"));

                                Task.WaitAny(syncAll);
                                return false;
                            }
                        }
                    }
                }
                catch { SketchBase.IsUploading = false; throw; }
                // A dotted name can reach this point with the port still marked found only when
                // "upload.via_ssh" is "true" but the port's protocol is not "network"; that case
                // is reported as a host that cannot be reached.
                if (!isSSH)
                {
                    if (isFoundDiscoveredPort && programmerUsed.IndexOf(".") > 0)
                    {
                        PostUploaderMessage("The host has not been found on the network. (Host=" + programmerUsed + ")");
                        PostUploaderMessage("Upload failed");

                        return false;
                    }
                }
                if (!isSSH)
                {
                    string uploadText = programmerUsed;
                    try
                    {
                        // Shows the programmer's display name from the platform when an entry
                        // exists; otherwise it shows the raw target, such as "COM3".
                        uploadText = SelectedBoard.TargetPlatform.Programmers[programmerUsed].get("name");
                    }
                    catch { }
                    PostStatusNotificationMessage(string.Format("Uploading '{0}' to '{1}' using '{2}'", sedit.sketch.getName(), sedit.getBoardPreferences().BoardDescPretty, uploadText));
                    AvrdudeUploader uploader = new AvrdudeUploader(sedit);

                    // The uploader's extra text is kept for the failure report and for the final
                    // message.
                    bool result = uploader.uploadUsingPreferences(sedit.Sketch.BuildPath, sedit.Sketch.getName(), verbose, ProgrammerUploadUsing, ProgrammerName);
                    uploadedMessageExtra = uploader.uploadedMessageExtra;
                    if (!result)
                    {
                        // The uploader's own exception is shown before the extra text, and the
                        // generic error line always follows.
                        if (uploader.exception != null)
                        {
                            PostUploaderExceptionMessage(uploader.exception.Message, uploader.exception);
                        }
                        else
                        {
                            if (!String.IsNullOrEmpty(uploadedMessageExtra))
                            {
                                PostUploaderMessage(uploadedMessageExtra);
                            }
                        }

                        PostUploaderMessage("The uploader returned an error");

                        return false;
                    }
                    else
                    {
                        if (uploader.LastPrefs != null)
                        {
                            // A successful upload with recorded preferences updates
                            // uploaded.buildinfo in the build folder.
                            UpdateLastBoardUploadedInfoPrefs(sedit.Sketch.BuildPath, uploader.LastPrefs);
                        }
                    }
                }
            }
            catch (RunnerException e)
            {
                // Of the outer catches, only this one also clears IsUploading.
                // KeyNotFoundException gets a missing-key hint, and any other exception is shown
                // in full.
                SketchBase.IsUploading = false;
                PostUploaderExceptionMessage(e.Message, e);
                return false;
            }
            catch (KeyNotFoundException)
            {
                Task[] syncAll = new Task[1];
                syncAll[0] = Task.Factory.StartNew(() => PostUploaderMessage("Upload failed. Did you select the correct upload method for this board? (Missing key exception)"));

                Task.WaitAny(syncAll);
                return false;
            }
            catch (Exception ex)
            {
                Task[] syncAll = new Task[1];
                syncAll[0] = Task.Factory.StartNew(() => PostUploaderMessage("Upload failed. Did you select the correct upload method for this board?" + System.Environment.NewLine + ex.ToString()));

                Task.WaitAny(syncAll);
                return false;
            }

            // After a successful upload, "runtime.tools.fsupload" set to "auto" also uploads the
            // www files. Only an exception from that step produces the failure message, and Upload
            // still returns true.
            if (SelectedBoard.get("runtime.tools.fsupload") == "auto")
            {
                try
                {
                    
                    PostUploaderMessage("\r\n\r\n********************************************************************************");
                    PostUploaderMessage("You may need to put the board into bootloader mode again at this point");
                    PostUploaderMessage("********************************************************************************\r\n\r\n");
                    PostUploaderMessage("Automatic upload of www Files....");
                    UploadWwwFiles(verbose, false);
                }
                catch
                {
                    PostUploaderMessage("Automatic upload of www Files failed.");
                }
            }


            // The final message carries the avrdude uploader's extra text, which is empty after a
            // network upload.
            Task[] syncAll2 = new Task[1];
            syncAll2[0] = Task.Factory.StartNew(() => PostUploaderMessage("\tThe upload process has finished." + uploadedMessageExtra));

            Task.WaitAny(syncAll2);

            return true;
        }
        /// <summary>
        /// A null prefs deletes uploaded.buildinfo. Otherwise it loads board.buildinfo when that
        /// file exists, merges prefs into it and writes the result to uploaded.buildinfo. Errors
        /// are posted as uploader messages and are not thrown.
        /// </summary>
        internal void UpdateLastBoardUploadedInfoPrefs(string lBuildPath, MCUPreferencesMap prefs)
        {
            string buildpreferences_txt = Path.Combine(lBuildPath, "board.buildinfo");
            string uploadedBy_txt = Path.Combine(lBuildPath, "uploaded.buildinfo");
            try
            {

                if (prefs == null)
                {
                    try
                    {
                        if (File.Exists(uploadedBy_txt))
                        {
                            File.Delete(uploadedBy_txt);
                        }
                    }
                    catch (Exception e)
                    {
                        PostUploaderMessage("Unable to delete the previous programmer preferences: " + uploadedBy_txt + "\r\n" + e.ToString());
                    }
                    return;
                }
                else
                {

                    var textParser = new MCUPreferencesMap();
                    if (File.Exists(buildpreferences_txt))
                    {
                        textParser.load(File.ReadAllLines(buildpreferences_txt));
                    }
                    // The upload preferences are merged in only after the build info has been
                    // loaded, so both end up in the written file.
                    textParser.putAllWhereNotExists(prefs);
                    File.WriteAllText(uploadedBy_txt, textParser.ToString(true));
                }
            }
            catch (Exception e)
            {
                PostUploaderMessage("Failed to update last used programmer preferences: " + uploadedBy_txt + "\r\n" + e.ToString());
            }
        }
    }
}
