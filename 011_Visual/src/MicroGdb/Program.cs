/*
 * Sits between a debugging front end and gdb running in MI mode: it takes the front end's command
 * lines one at a time and writes gdb's replies to standard output. Until a "-gdb-set
 * solib-search-path" command names the build folder, commands are queued and answered at once with
 * a "^done" ack. That command loads the last build's settings, may start an OpenOCD or pre-init
 * tool, starts gdb or a configured debug tool, and sends the queued commands. After that each
 * command is answered locally, rewritten or forwarded, with file names and line numbers turned
 * from sketch form to generated C++ on the way in and back on the way out. Replies arrive on gdb's
 * output-event thread, which shares the ack flag, the capture writer and the abort message with
 * the main loop, and WaitForACK and WaitForACKWithCapture block on these.
 */
using System;
using System.IO;
using System.Diagnostics;
using System.Threading;
using System.Text.RegularExpressions;

using Visual.Micro.Utils;
using Visual.Micro.Builder;
using Visual.Micro.ToolHelpers;

namespace MicroGdb
{
    public enum ResultClass
    {
        None, done, running, connected, error, exit,
    }


    class Program
    {
        /// <summary>
        /// WaitingForStart lasts until the solib-search-path command starts gdb, Running while gdb
        /// is live, and Exited once gdb's process has ended, which stops the main loop.
        /// </summary>
        enum GdbStates
        {
            WaitingForStart = 0,
            Running = 1,
            Exited = 2,
        }
        /// <summary>
        /// Set when an exec-interrupt is forwarded and cleared by the next gdb output line of any
        /// kind; while it is set, the main loop gives up after 10 s.
        /// </summary>
        static bool waitingForBreak = false;
        static GdbStates GdbState = GdbStates.WaitingForStart;
        /// <summary>
        /// True when a pre-init tool or an OpenOCD upload tool was set up; it decides whether the
        /// main loop watches that process and whether cleanup kills it.
        /// </summary>
        static bool OpenOcdEnabled = false;
        static string SketchCompiledProgramFullName = "";

        static DateTime vsBreakStepRequestTime = new DateTime();
        static DateTime lastVsMsgTime = new DateTime();
        static string GdbExeFullName;



        /// <summary>
        /// SketchPath and BuildPath come from the offset converter. FinalBuildPath is the folder
        /// named in the solib-search-path command, where board.buildinfo is read and the logs are
        /// written.
        /// </summary>
        static string SketchPath;
        static string BuildPath;
        static string FinalBuildPath;

        static BuildSettings _buildSettings;
        static CppInoOffsetConverter _cppInoConverter;

        static string SketchBuildFolder;

        static string LastStopAddress = null;
        static string LastStopMsg = null;


        static void Main(string[] args)
        {
            RunGdb();
        }

        /// <summary>
        /// Runs the whole session on the calling thread. Each pass checks the child processes and
        /// the interrupt timeout, then handles at most one front-end line. After an exception the
        /// exit code is -1, unless gdb itself ended with a nonzero code, which then replaces it.
        /// </summary>
        static void RunGdb()
        {
            bool quitAndExit = false;
            string line = null;
            Process preInitTool = null;
            int exitCode = 0;
            Exception abortError = null;
            try
            {
                // The front end gets a prompt at once, before gdb has been started.
                ConsoleWriteLine("(gdb)");

                while (GdbState != GdbStates.Exited)
                {
                    // Set by the output thread on a communication error or by a capture timeout.
                    // The loop then ends without an exception, so the exit code comes only from
                    // gdb.
                    if (mustAbortForError != null)
                        break;
                    if (GdbState == GdbStates.Running)
                    {
                        // gdb ending on its own ends the session as Exited.
                        if (process.HasExited)
                        {
                            GdbState = GdbStates.Exited;
                            break;
                        }
                        if (OpenOcdEnabled)
                        {
                            // If OpenOCD dies while gdb runs, its stderr is copied to the front
                            // end and the session stops.
                            if (preInitTool.HasExited)
                            {
                                string ocdError = preInitTool.StandardError.ReadToEnd();
                                ErrorHistory.WriteLine(ocdError);
                                OutputHistory.WriteLine("OCD has exited. Terminating debugger.");
                                Console.WriteLine(ocdError);
                                break;
                            }
                            line = null;
                            // Each pass relays one line from the OpenOCD reader when it has one,
                            // so OpenOCD's log appears between gdb replies.
                            if (OpenOcdOutputReader.ReadLine(1, ref line))
                            {
                                OutputHistory.WriteLine(line);
                                Console.WriteLine(line);
                            }
                            // This connect failure becomes an exception, ending the session with
                            // exit code -1.
                            if (line != null && line.IndexOf("CMSIS-DAP command CMD_CONNECT failed") > -1)
                                throw new Exception(line);
                        }
                    }
                    if (waitingForBreak)
                    {
                        // Ten seconds after an interrupt with no gdb output the session ends.
                        // abortError is only logged and does not set the exit code itself.
                        if ((DateTime.Now - vsBreakStepRequestTime).TotalSeconds > 10)
                        {
                            abortError = new SystemException("Tinkerbench forced the a timeout waiting for interrupt/break");
                            break;
                        }
                    }

                    // A null line means nothing came in on this pass, and the loop goes round
                    // again.
                    string input = InputReader.ReadLine(1);
                    if (input != null)
                    {
                        InputHistory.WriteLine(input);

                        if (input.Trim() == "logout")
                            break;

                        // Splits on every '-'. "12-gdb-set solib-search-path x" gives bits[0]="12"
                        // and bits[1]="gdb", so indexOfCmd=2 and command is rejoined as "set
                        // solib-search-path x". "5-break-insert f.ino:10" gives command
                        // "break-insert f.ino:10", "-exec-run" gives an empty token and
                        // "exec-run", and a line with no '-' keeps command equal to input.
                        string[] bits = input.Split('-');
                        string resultId = bits[0];

                        string command = input;
                        //process the command as vs will just add something random before it...
                        ackRequestId = resultId;
                        int indexOfCmd = 1;
                        if (bits.Length > 2 && bits[1] == "gdb")
                            indexOfCmd = 2;
                        if (bits.Length > 1)
                            command = string.Join("-", bits, indexOfCmd, bits.Length - indexOfCmd);

                        // This is a line request for a sketch file. Its token and file name let
                        // OnGdbOutput renumber the matching "^done" reply from C++ lines to sketch
                        // lines.
                        if (input.IndexOf("symbol-list-lines") > -1)
                        {
                            if (input.IndexOf(".ino") > -1 || input.IndexOf(".pde") > -1)
                            {
                                LastSymbolListId = resultId;
                                LastSymbolListFileName = command.Replace("symbol-list-lines", "").Trim();

                            }
                        }
                        if (input.IndexOf("-set solib-search-path") > -1)
                        {
                            // 17 is the length of "solib-search-path", so the value starts right
                            // after the key. Anything from the first ';' is dropped, then quotes
                            // and doubled backslashes are undone. The index is found in input but
                            // applied to its first ';' segment, which starts at the same place.
                            string val = input.Split(';')[0].Substring(input.IndexOf("solib-search-path") + 17);
                            val = val.Trim().Trim('"');
                            val = val.Replace(@"\\", @"\");
                            val = val.Trim('"');

                            FinalBuildPath = val;

                            BuildSettings = BuildSettings.GetLastBuild(val);
                            CppInoConverter = CppInoOffsetConverter.GetConverter(BuildSettings);
                            // A missing or unreadable board.buildinfo gives an empty settings map,
                            // which is treated as fatal.
                            if (BuildSettings.Count == 0)
                                throw new Exception(string.Format("Tinkerbench was unable to find the last build properties below {0}", val));

                            SketchPath = CppInoConverter.SketchPath;
                            BuildPath = CppInoConverter.BuildPath;

                            // The forwarded command is rebuilt to point gdb at BuildPath instead
                            // of the folder the front end sent, with backslashes doubled for MI
                            // quoting. The state is Running by the time it is dispatched, so it
                            // reaches gdb through the final else branch.
                            input = resultId + @"-gdb-set solib-search-path """ + (BuildPath.Replace(@"\", @"\\")) + @";""";


                            // A pre-init tool configured for debug.tool comes first. Otherwise
                            // OpenOCD is started only when upload.tool is "openocd".
                            preInitTool = ToolLoader.GetPreInitTool(BuildSettings.get("debug.tool"), BuildSettings);

                            if (preInitTool == null)
                            {
                                if (BuildSettings.get("upload.tool") == "openocd")
                                    OpenOcdEnabled = true;
                            }
                            else
                                OpenOcdEnabled = true;
                            if (OpenOcdEnabled)
                            {
                                if (preInitTool == null)
                                {
                                    string ocdUploadTool = BuildSettings.get("upload.tool");
                                    string toolPrefix = "tools." + ocdUploadTool;
                                    // The upload tool's own keys are merged into the settings so
                                    // that its pattern placeholders can be filled.
                                    Visual.Micro.Utils.MCUPreferencesMap preinitMap = BuildSettings.createSubTree(toolPrefix);
                                    BuildSettings.putAll(preinitMap);

                                    string ocd_pattern_cmd = toolPrefix + ".debug.pattern";
                                    string ocdPattern = BuildSettings.get(ocd_pattern_cmd);
                                    // Without a debug pattern the upload pattern is reused, cut
                                    // before its first " -c" so that only the part ahead of it is
                                    // run.
                                    if (string.IsNullOrEmpty(ocdPattern))
                                    {
                                        ocd_pattern_cmd = toolPrefix + ".upload.pattern";
                                        ocdPattern = BuildSettings.get(ocd_pattern_cmd);
                                        if (ocdPattern.IndexOf("-c") > -1)
                                            ocdPattern = ocdPattern.Substring(0, ocdPattern.IndexOf(" -c"));
                                    }
                                    ocdPattern = ocdPattern.Replace("{upload.verbose}", "");

                                    ocd_pattern_cmd = "vm.gdb.runtime.openocd.cmd";
                                    BuildSettings.put(ocd_pattern_cmd, ocdPattern);
                                    // The pattern is stored under a fixed key and expanded there.
                                    // The first token, with its quotes removed, is the executable,
                                    // and the rest are joined with spaces as its arguments.
                                    string[] cmdAndArgs = BuildSettings.getMergeAndEmpty(ocd_pattern_cmd);
                                    string openOcdFullName = cmdAndArgs[0].Trim('"');
                                    string argsChunk = string.Join(" ", cmdAndArgs, 1, cmdAndArgs.Length - 1);

                                    string openOcdDir = Path.GetDirectoryName(openOcdFullName);

                                    OutputHistory.WriteLine("Log:" + openOcdFullName);
                                    OutputHistory.WriteLine("Log:" + argsChunk);
                                    OutputHistory.WriteLine("Log:" + openOcdDir);
                                    preInitTool = new Process()
                                    {
                                        StartInfo = new ProcessStartInfo
                                        {
                                            FileName = openOcdFullName,
                                            Arguments = argsChunk,
                                            WorkingDirectory = openOcdDir,
                                            UseShellExecute = false,
                                            RedirectStandardOutput = true,
                                            RedirectStandardError = true,
                                        }
                                    };
                                }
                                else
                                {
                                    // A tool from ToolLoader gets its executable's folder as
                                    // working directory and redirected output, which the reader
                                    // and the exit checks below depend on.
                                    preInitTool.StartInfo.WorkingDirectory = Path.GetDirectoryName(preInitTool.StartInfo.FileName.Trim('"'));
                                    preInitTool.StartInfo.UseShellExecute = false;
                                    preInitTool.StartInfo.RedirectStandardOutput = true;
                                    preInitTool.StartInfo.RedirectStandardError = true;
                                }

                                OpenOcdOutputReader.start(preInitTool);

                                if (preInitTool == null)
                                {
                                    OutputHistory.WriteLine("Log: OpenOcd failed to start without exception");
                                    throw new Exception("Unable to create openocd process");
                                }
                                try
                                {
                                    OutputHistory.WriteLine("OCD FileName:\t" + preInitTool.StartInfo.FileName);
                                    OutputHistory.WriteLine("OCD Working Dir:\t" + preInitTool.StartInfo.WorkingDirectory);
                                    OutputHistory.WriteLine("OCD Args:\t" + preInitTool.StartInfo.Arguments);
                                    preInitTool.Start();
                                }
                                catch (Exception err)
                                {
                                    preInitTool.Kill();
                                    throw new Exception("Error starting openocd process", err);
                                }
                                // A process that has already exited is reported with its stderr
                                // and ends the session.
                                if (preInitTool.HasExited)
                                {
                                    OutputHistory.WriteLine("ERROR: OCD EXITED IMMEDIATELY!");
                                    string msg = "";
                                    try
                                    {
                                        msg = preInitTool.StandardError.ReadToEnd();
                                        Console.Error.WriteLine(msg);
                                    }
                                    catch { }

                                    throw new Exception("Openocd exited immediately\r\n" + msg);
                                }
                                // After a one-second pause, lines the reader already holds are
                                // sent to the front end until ReadLine returns false or a null
                                // line.
                                Thread.Sleep(1000);//arbitrary sleep
                                while (OpenOcdOutputReader.ReadLine(1, ref line))
                                {
                                    if (line == null)
                                        break;
                                    OutputHistory.WriteLine(line);
                                    Console.WriteLine(line);
                                }
                            }
                            string DebugTool = BuildSettings.get("debug.tool");
                            // A debug.tool other than "auto" may supply its own start command.
                            // ToolLoader returns null when that tool has no pattern, and gdb is
                            // then built from the compiler settings.
                            if (!string.IsNullOrEmpty(DebugTool) && DebugTool != "auto")
                            {
                                process = ToolLoader.GetDebugStartTool(DebugTool, BuildSettings);
                            }



                            if (process == null)
                            {
                                process = new Process()
                                {
                                    StartInfo = new ProcessStartInfo
                                    {
                                        UseShellExecute = false,
                                        RedirectStandardOutput = true,
                                        RedirectStandardError = true,
                                        RedirectStandardInput = true,
                                    }
                                };
                                string compilerLibraryPath = BuildSettings.getMergeAndToString("compiler.path");
                                DirectoryInfo di = new DirectoryInfo(compilerLibraryPath);
                                string binfolder = di.Parent.FullName;
                                var arguments = $@"-interpreter=mi -d ""{SketchPath}""";
                                // gdb is found beside the compiler by name: a compiler.c.cmd of
                                // "arm-none-eabi-gcc" becomes "arm-none-eabi-gdb", joined to
                                // compiler.path. -interpreter=mi selects the machine interface,
                                // and -d adds the sketch folder to the source search path.
                                string gdbName = BuildSettings.getMergeAndToString("compiler.c.cmd").Replace("-gcc", "-gdb").Replace("-g++", "-gdb");
                                GdbExeFullName = Path.Combine(compilerLibraryPath, gdbName);

                                process.StartInfo.FileName = GdbExeFullName;

                                process.StartInfo.Arguments = arguments;
                            }



                            // Output and error lines arrive through these events on other threads,
                            // not on this loop. The handlers are attached before the reads begin
                            // so that no line is missed.
                            process.OutputDataReceived += (sender, args) => OnGdbOutput(args.Data);
                            process.ErrorDataReceived += (sender, args) => OnGdbError(args.Data);


                            OutputHistory.WriteLine("GDB FileName:\t" + process.StartInfo.FileName);
                            OutputHistory.WriteLine("GDB Working Dir:\t" + process.StartInfo.WorkingDirectory);
                            OutputHistory.WriteLine("GDB Args:\t" + process.StartInfo.Arguments);
                            process.Start();
                            process.BeginOutputReadLine();
                            process.BeginErrorReadLine();

                            // Commands queued while waiting are now sent in order, each waiting up
                            // to 4 s for its prompt. Their replies stay in the capture and are
                            // discarded, because the front end already got dummy acks for them.
                            CommandQueueFlushToGdbWithCapture();


                            GdbState = GdbStates.Running;
                        }
                        // Until gdb starts, each command is queued and acknowledged at once. The
                        // solib command never reaches this point, because it has already set
                        // Running.
                        if (GdbState == GdbStates.WaitingForStart)
                        {
                            CommandQueueAdd(input);
                            dummyAckToVs(resultId);

                            if (input == "logout")
                                break;
                            continue;
                        }

                        // These two are answered locally and never sent to gdb.
                        if (command.IndexOf("environment-cd") == 0)
                        {
                            dummyAckToVs(resultId);
                        }
                        else if (command.IndexOf("exec-arguments") == 0)
                        {
                            dummyAckToVs(resultId);

                        }
                        else if (command.IndexOf("file-exec-and-symbols") == 0)
                        {
                            // Only the file name of the front end's path is kept. It is looked up
                            // in BuildPath and loaded with the CLI "file" command, so a path
                            // ending in "s.ino.elf" becomes BuildPath\s.ino.elf. OnGdbOutput adds
                            // this command's token to the reply's "^done".
                            var programPath = command.Substring(command.IndexOf(" ")).Trim();
                            string f = System.IO.Path.GetFileName(programPath.Replace(@"\\", @"\").Trim('"'));
                            programPath = Path.Combine(BuildPath, f);

                            process.StandardInput.WriteLine($"file \"{programPath.Replace(@"\", @"\\")}\"");
                            WaitForACK();
                        }
                        else if (command.IndexOf("target-select remote") == 0)
                        {
                            // tools.gdb.tcp, when set, replaces the default localhost:3333 target
                            // address.
                            if (!string.IsNullOrEmpty(BuildSettings.get("tools.gdb.tcp")))
                            {
                                input = input.Replace("localhost:3333", BuildSettings.get("tools.gdb.tcp"));
                            }
                            StringWriter output = WaitForACKWithCapture(input);
                            //this must be sent
                            if (!output.ToString().Contains("*stopped,frame="))
                            {
                                WaitForACKWithCapture("monitor reset halt");
                                WaitForACKWithCapture("monitor reset init");
                            }

                            // The connect reply is shown only now, after any resets, in a single
                            // write.
                            ConsoleWriteLine(output.ToString());
                        }
                        else if (command.IndexOf("interpreter-exec console") > -1)
                        {
                            // Matched anywhere in the command, unlike the prefix tests around it.
                            GdbWriteLine(input);
                        }
                        else if (command.IndexOf("exec-interrupt") == 0)
                        {
                            vsBreakStepRequestTime = System.DateTime.Now;
                            waitingForBreak = true;
                            GdbWriteLine(input);
                        }
                        else if (command.IndexOf("exec-run") == 0)
                        {
                            // exec-run becomes a CLI continue that waits up to 500 ms for its
                            // prompt. The run command itself never reaches gdb.
                            GdbWriteLineAndWaitAck("continue");
                        }
                        else if (command.IndexOf("break-disable ") == 0)
                        {
                            GdbWriteLine(input);
                        }
                        else if (command.IndexOf("break-delete ") == 0)
                        {
                            GdbWriteLine(input);
                        }
                        else if (command.IndexOf("break-insert main") == 0)
                        {
                            // This is a prefix match: any break-insert whose text continues with
                            // "main" is acknowledged here and not sent to gdb.
                            dummyAckToVs(resultId);
                        }
                        else if (command.IndexOf("break-insert") == 0)
                        {
                            GdbWriteLine(input);
                        }
                        else if (command.ToLower() == ("logout") || input.Substring(resultId.Length).ToLower() == ("-gdb-exit") || input.Substring(resultId.Length).ToLower() == ("-target-detach"))
                        {
                            // input.Substring(resultId.Length) strips the token, so "7-gdb-exit"
                            // is compared as "-gdb-exit". A quit forces exit code 0, whatever gdb
                            // returns.
                            quitAndExit = true;
                            break;
                        }
                        else
                        {
                            // Anything else is forwarded as is, apart from the sketch-to-C++
                            // conversion in GdbWriteLine.
                            GdbWriteLine(input);
                        }
                    }

                }


            }
            catch (Exception err)
            {
                abortError = err;
                ErrorHistory.WriteLine(err.ToString());
                Console.Error.WriteLine("Tinkerbench Gdb: " + err.ToString());
                exitCode = -1;
            }
            finally
            {

                // gdb is only killed if it was started. Its nonzero exit code, when readable,
                // replaces the session's code, and errors while reading it are ignored.
                if (GdbState != GdbStates.WaitingForStart && process != null)
                {
                    try
                    {
                        if (process != null)
                        {
                            if (!process.HasExited)
                                process.Kill();
                            if (process.ExitCode != 0)
                                exitCode = process.ExitCode;
                        }
                    }
                    catch { }
                }
                // OpenOCD and its reader are torn down whenever OpenOCD was enabled, even if
                // starting it failed.
                if (OpenOcdEnabled)
                {
                    try
                    {
                        OpenOcdOutputReader.stop();
                    }
                    catch { }
                    if (preInitTool != null)
                    {
                        if (!preInitTool.HasExited)
                            preInitTool.Kill();
                        preInitTool = null;
                    }
                }
            }
            if (abortError != null)
                ErrorHistory.WriteLine(abortError.ToString());
            try
            {
                // When no solib-search-path was handled, FinalBuildPath is null, Path.Combine
                // throws, and the empty catch skips the logs. Each history goes to its own file,
                // named by direction.
                string path = Path.Combine(FinalBuildPath, @"logs\gdb");
                if (!Directory.Exists(path))
                    Directory.CreateDirectory(path);
                File.WriteAllText(path + @"\vs-to-vm.dbglog", InputHistory.ToString());
                File.WriteAllText(path + @"\vm-to-gdb.dbglog", VmToGdbHistory.ToString());
                File.WriteAllText(path + @"\gdb-to-vm.dbglog", GdbOutputHistory.ToString());
                File.WriteAllText(path + @"\vm-to-vs.dbglog", OutputHistory.ToString());
                File.WriteAllText(path + @"\errors.dbglog", ErrorHistory.ToString());

            }
            catch
            {

            }
            // Only a nonzero code calls Environment.Exit; otherwise Main returns normally with 0.
            if (quitAndExit)
                exitCode = 0;
            if (exitCode != 0)
                Environment.Exit(exitCode);

        }


        /// <summary>
        /// Holds commands received before gdb starts, one per line. It is replaced by a new writer
        /// after each flush.
        /// </summary>
        static StringWriter CmdQueue = new StringWriter();
        static void CommandQueueAdd(string s)
        {
            CmdQueue.WriteLine(s);
        }
        static void CommandQueueFlushToGdbWithCapture()
        {
            // Empty lines are skipped. Every command is sent with capture, so a timeout sets the
            // abort message, but the rest are still sent and the main loop stops afterwards.
            var sr = new StringReader(CmdQueue.ToString());
            while (sr.Peek() > -1)
            {
                string cmd = sr.ReadLine();
                if (!string.IsNullOrEmpty(cmd))
                    WaitForACKWithCapture(cmd);
            }
            CmdQueue = new StringWriter();
        }
        /// <summary>
        /// Transcripts for each channel: front end to here, here to gdb, gdb's raw output, what the
        /// front end was sent, and errors. They are written to the log folder at the end of RunGdb.
        /// </summary>
        static StringWriter InputHistory = new StringWriter();
        static StringWriter VmToGdbHistory = new StringWriter();
        static StringWriter GdbOutputHistory = new StringWriter();
        static StringWriter OutputHistory = new StringWriter();
        static StringWriter TraceHistory = new StringWriter();
        static StringWriter ErrorHistory = new StringWriter();

        static void ConsoleWriteLine(string s)
        {
            OutputHistory.WriteLine(s);
            Console.WriteLine(s);
        }
        /// <summary>
        /// Used for CLI commands whose prompt should come back before the next front-end line is
        /// read. Returns false after 500 ms without an ack.
        /// </summary>
        static bool GdbWriteLineAndWaitAck(string v)
        {
            GdbWriteLine(v);
            return WaitForACK();
        }
        /// <summary>
        /// gdb or the configured debug tool. It stays null until the solib-search-path command
        /// starts it.
        /// </summary>
        static Process process = null;

        /// <summary>
        /// Every command to gdb passes through here, so sketch file names and line numbers are
        /// changed to their C++ form first. Needs a started process and a loaded converter. Returns
        /// true in all cases.
        /// </summary>
        static bool GdbWriteLine(string v)
        {
            ConvertFileNameLineNumbersToCpp(ref v);
            VmToGdbHistory.WriteLine(v);
            process.StandardInput.WriteLine(v);
            return true;
        }
        /// <summary>
        /// Reports whether InoToCpp changed the text, comparing the two strings by value.
        /// </summary>
        static bool ConvertFileNameLineNumbersToCpp(ref string output)
        {

            string copy = output;
            CppInoConverter.InoToCpp(ref output);
            if (copy != output)
                return true;
            return false;
        }
        static bool ConvertFileNameLineNumbersToIno(ref string output)
        {
            CppInoConverter.CppToIno(ref output);
            return true;
        }
        static string GetFirstAddress(string v)
        {
            var address = v.Substring(v.IndexOf("0x"));
            address = address.Substring(0, address.IndexOf("\""));
            if (address.IndexOf(":") > -1)
            {
                address = address.Substring(0, address.IndexOf(":"));
            }
            return address;
        }

        /// <summary>
        /// Runs on gdb's output-event thread for each line; a null line marks the end of gdb's
        /// output stream. The ack is decided on the raw line, and the abort and symbol checks also
        /// run before the line is converted to sketch form, given a token and routed.
        /// </summary>
        static void OnGdbOutput(string output)
        {
            // Any output, even the end-of-stream null, ends the wait after an interrupt.
            if (waitingForBreak)
                waitingForBreak = false;
            if (output == null)
            {
                GdbOutputHistory.WriteLine("null received from gdb");
                return;
            }
            // Each "(gdb)" prompt counts as an ack for the command that is waiting; for a captured
            // command only once its result record ("^..." after any token) is in the capture, so gdb's
            // start-up prompt or one left from an earlier command does not release it.
            var captured = capturedOutput;
            if (output.Trim() == "(gdb)" && (captured == null || Regex.IsMatch(captured.ToString(), @"(^|\n)\d*\^")))
            {
                ackRecieved = true;
            }
            GdbOutputHistory.WriteLine(output);
            // A "^error" about remote communication sets the abort message, which ends the main
            // loop on its next pass.
            if (output.IndexOf("^error,msg=") != -1 && output.ToLower().IndexOf("remote communication") != -1)
            {
                GdbOutputHistory.WriteLine("MicroGDB is aborting due to communications error");
                mustAbortForError = output;
            }

            // Only the reply carrying the remembered token is renumbered, and only once: clearing
            // the id keeps later replies untouched.
            if (string.IsNullOrEmpty(LastSymbolListId) == false && output.IndexOf(LastSymbolListId + "^done") == 0)
            {
                CppInoConverter.ConvertCppSymbolLineNumbers(ref output, LastSymbolListFileName);
                LastSymbolListId = "";
            }
            ConvertFileNameLineNumbersToIno(ref output);

            string s;
            // gdb gives no token on replies to commands sent without one, such as "file" or
            // "continue". The front end's latest token is added, so "^done" after request 9
            // becomes "9^done".
            if (ackRequestId != "" && output.Length > 0 && output[0] == '^')
                s = ackRequestId + output;
            else
            {
                s = output;
            }

            // While a capture is active, the line goes only to the capture and not to the front
            // end. The write is guarded because the main thread can clear the capture in between.
            if (capturedOutput != null)
            {
                try
                {

                    capturedOutput.WriteLine(s);
                }
                catch { }
            }
            else
            {
                OutputHistory.WriteLine(s);
                Console.WriteLine(s);
            }
        }
        static void ConvertSymbolLineNumbers(ref string output)
        {
        }
        static void dummyAckToVs(string firstPart)
        {
            dummyAckToVs(firstPart, "done");
        }
        /// <summary>
        /// Only a numeric token is echoed: "12" gives "12^done", while an empty or other token
        /// gives a bare "^done".
        /// </summary>
        static void dummyAckToVs(string firstPart, string result_class)
        {
            int value = 0;
            if (int.TryParse(firstPart, out value))
            {
                OutputHistory.WriteLine(firstPart + "^" + result_class);
                Console.WriteLine(firstPart + "^" + result_class);
            }
            else
            {
                OutputHistory.WriteLine("^" + result_class);
                Console.WriteLine("^" + result_class);
            }
        }

        /// <summary>
        /// Every stderr line is logged, shown on the error stream and counted as an ack, so an
        /// error releases a waiting command just as a prompt does.
        /// </summary>
        private static void OnGdbError(string err)
        {
            if (err == null)
                return;
            ErrorHistory.WriteLine(err);
            Console.Error.WriteLine(err);
            ackRecieved = true;
        }

        /// <summary>
        /// ackRecieved is set by the output and error handlers and consumed by WaitForACK.
        /// capturedOutput, when not null, diverts gdb's lines away from the front end.
        /// </summary>
        static bool ackRecieved = false;
        static string ackRequestId = "";
        static StringWriter capturedOutput = null;
        static string LastSymbolListId = "";
        static string LastSymbolListFileName = "";
        internal static BuildSettings BuildSettings
        {
            get => _buildSettings;
            set => _buildSettings = value;
        }
        internal static CppInoOffsetConverter CppInoConverter
        {
            get => _cppInoConverter;
            set => _cppInoConverter = value;
        }

        /// <summary>
        /// Returns the command's own output up to its prompt, or an empty writer if there is no ack
        /// within 4 s. It also marks the session for abort, and the main loop stops on its next pass.
        /// </summary>
        private static StringWriter WaitForACKWithCapture(string cmd)
        {
            StringWriter ret = new StringWriter();//might get set to be something more appropriate
            try
            {
                capturedOutput = new StringWriter();
                // An ack left from a command no one waited for is no reply to this one.
                ackRecieved = false;
                GdbWriteLine(cmd);
                if (WaitForACK(4000))
                    ret = capturedOutput;
                else
                {
                    ErrorHistory.WriteLine("Command timedout waiting for capture:- " + cmd);
                    mustAbortForError = "Command timedout waiting for capture:- " + cmd;
                }
            }
            catch (Exception err)
            {
                // An exception is logged and the empty writer is returned, without marking the
                // session for abort.
                ErrorHistory.WriteLine(err.ToString());
            }
            finally
            {
                // The capture always ends here, so later gdb lines go back to the front end.
                capturedOutput = null;
            }
            return ret;
        }
        private static string mustAbortForError = null;
        private static bool WaitForACK()
        {
            return WaitForACK(500);
        }

        /// <summary>
        /// Polls every 10 ms. A seen ack is consumed, so each ack releases one wait. Returns false
        /// after timeoutMS, which is 500 for plain commands and 4000 for captured ones.
        /// </summary>
        private static bool WaitForACK(int timeoutMS)
        {
            DateTime dt = DateTime.Now;
            while ((DateTime.Now - dt).TotalMilliseconds < timeoutMS)
            {
                if (ackRecieved)
                {
                    ackRecieved = false;
                    return true;
                }
                Thread.Sleep(10);
            }
            return false;
        }

    }
}
