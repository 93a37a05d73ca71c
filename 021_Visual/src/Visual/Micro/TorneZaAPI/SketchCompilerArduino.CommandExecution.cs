/*
 * Builds compiler command lines for assembler, C and C++ sources from board preferences, runs
 * external build tools as child processes, and sends their output back to the editor. The three
 * getCommandCompiler methods choose between a full options override, a recipe pattern and a
 * built-in default. They then splice extra defines and flags into the list at a computed index.
 * execAsynchronously runs a command list with redirected streams and marks a compile error on a
 * nonzero exit or a failure, and its two event handlers receive the output lines. The two capture
 * methods instead return a tool's stdout or stderr text, and throw when the run fails. The
 * instance flags _CmdSizeWarningDone, nErrorMessagesReceived and MaxErrorMessagesReceived are
 * shared across calls.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Text;
using Visual.Micro.Utils;
using Visual.Micro.McuUtils.MicroIO;

namespace Visual.Micro.TorneZaAPI
{
	public partial class SketchCompilerArduino:SketchCompiler,debug.MessageConsumer
		{
		/// <summary>
		/// Runs the command in commandList, where element 0 is the program and the rest are joined
		/// with spaces as its arguments. It returns nothing: a nonzero exit code, a start failure
		/// or a timeout only calls SetHasCompileError. The list may be rewritten in place or
		/// replaced while the method runs.
		/// </summary>
		private void execAsynchronously(List<String> commandList, String workDir, bool useShellExecute, bool createNoWindow, bool errorDialog)
			{
			
			// Gives the UI one chance to process pending work before the process is built and
			// started.
			if (doEventsBeforeExec)
				{
				UIYield();
				}

			bool redirectError = true;
			bool redirectStandardOutput = true;
			int exitCode = 0;
			Boolean foundNnonEmptyResult=false;



			//this is a REAL hack..
			//.. we are faking cmd so we can set -dvarname="value" also we need to try to fix the building from reg
			//  this becomes cmd.... /c the commandline
			if (commandList[0].Trim().ToLower()=="cmd" || commandList[0].Trim().ToLower()=="cmd.exe")
			{
				if (commandList.Count>2)
				{
					if (commandList[1].ToLower()=="/c")
					{
						// The batch file always goes to the same path under build.path, so each
						// cmd /c call overwrites the one before it.
						string vm_sys = boardPreferences.get("build.path") + "\\.vm_sys";
						if (!System.IO.Directory.Exists(vm_sys)) System.IO.Directory.CreateDirectory(vm_sys);

						string cmd_file = boardPreferences.get("build.path") + "\\.vm_sys\\cmd_exec.bat";
						for (int i=0;i<commandList.Count;i++) {
							// Every element is converted, including the leading cmd and /c, before
							// the tail is joined into the script body.
							commandList[i]=FileHelper.TryGetShortPathFromLongPath(commandList[i]);
						}

						// Skips cmd and /c. For example, [cmd, /c, tool, -x, a] becomes the batch
						// body "tool -x a".
						string s=string.Join(" ",commandList.GetRange(2,commandList.Count-2).ToArray());
						
						if (verbose)
							{
							editor.PostStatusNotificationMessage("Exec: "+cmd_file);
							editor.PostStatusNotificationMessage(s);
							}

						// Prepends a switch of the console code page to 65001 (UTF-8), with its
						// output discarded, so the UTF-8 script text below is read as UTF-8.
						s = "chcp 65001 >NUL 2>NUL\r\n" + s;
						// Writes UTF-8 without a byte order mark, so nothing precedes chcp on the
						// first line of the batch file.
						FileHelper.WriteAllText(cmd_file,s, new System.Text.UTF8Encoding(false));
						commandList=new List<string>();
						// The quoted batch path is now the only element, so FileName becomes that
						// script and Arguments ends up empty.
						commandList.Add("\""+cmd_file+"\"");
					}
				}
			}


			//fix the defines to have an extra escape char .... seems that right quote is parsed over when double quoted define is supplied
			for (int i=0;i<commandList.Count;i++)
			{
				string arg=commandList[i];
				// First case: an unescaped quoted define. -DNAME="v" becomes -DNAME=\"v\", then it
				// is wrapped as "-DNAME=\"v\"".
				if (arg.IndexOf("-D")==0 && arg.IndexOf("=\"")>-1 && arg.EndsWith("\"") && !arg.Contains("\\\""))
				{
					arg=arg.Replace("\"","\\\"");
					arg="\""+arg+"\"";
					commandList[i]=arg;
				}
			
				else if ( arg.IndexOf("-D")==0 && arg.IndexOf("=\"")>-1 && arg.EndsWith("\""))
				{
					arg=arg.Replace("=\"","=");
					arg="\""+arg;
					commandList[i]=arg;
				}
	
			
				else if ( arg.IndexOf("\"-D")==0 && arg.IndexOf("=\"")>-1 && arg.EndsWith("\"\""))
				{
					arg=arg.Substring(1,arg.Length-2);
					commandList[i]=arg;
				}
		
			}


			editor.RefreshDisplay();
			foundNnonEmptyResult=false;

			Process process = new Process();
			process.StartInfo = new ProcessStartInfo();
			ProcessStartInfo processStartInfo = process.StartInfo;

			if (!String.IsNullOrEmpty(workDir))
			{
				//fix any majour workdir problems
				workDir=workDir.Replace("/","\\").Replace("\\\\","\\").TrimEnd(new char[] {'\\'});
				// The list is rewritten against the normalised directory before the joined length
				// is measured below.
				commandList = ShortenIncludePathsToRelative(commandList, workDir);
			}

			// The joined text is used only for the length check and verbose echo. FileName and
			// Arguments are built separately from commandList.
			var command = String.Join(" ", commandList.ToArray());
			// 32500 sits just under the 32767-character Windows command line limit. The flag makes
			// the warning appear once per instance and is shared with
			// execAsynchronouslyCaptureError.
			if (!_CmdSizeWarningDone && command.Length>32500)
				{
				_CmdSizeWarningDone=true;
				editor.PostBuilderMessage(string.Format("** Warning **: The command length is {0} which can be too large for a wndows command\r\n\tTry moving the locations of downloaded contributions and libraries closer to the root of drives. Please see the documentation https://www.lanroren.com",command.Length));
				}

			if (verbose)
				{
				editor.PostStatusNotificationMessage(command);
				}

			//if we want to see a command prompt
			processStartInfo.CreateNoWindow = createNoWindow;
			if (createNoWindow) processStartInfo.WindowStyle=ProcessWindowStyle.Hidden;

			//if there is an error running the program, display external UAC/OS error dialog
			processStartInfo.ErrorDialog = errorDialog;
			// With the cmd rewrite above, this is the quoted batch file path.
			processStartInfo.FileName = commandList[0].Replace("/", "\\");
			processStartInfo.UseShellExecute= useShellExecute;
			if (!useShellExecute)
			{
				// Operating-system preferences are applied only when no working directory was
				// supplied.
				if (String.IsNullOrEmpty(workDir)) FileUtils.IOProcessUtils.SetOpSysPrefs(process, sketch.boardPreferences);
			}

			if (!String.IsNullOrEmpty(workDir))
			{
				// A working directory that is already set is left unchanged, and a failure to
				// assign one is ignored.
				if (string.IsNullOrEmpty( process.StartInfo.WorkingDirectory))
				{
					try
					{
						process.StartInfo.WorkingDirectory=workDir;
					} catch 
					{
					}
				}
			}

			// args must be space delimited in a single string
			processStartInfo.Arguments = String.Join(" ", commandList.GetRange(1, commandList.Count - 1).ToArray());

			// A failed adjustment only posts a notice, and the process is still started.
			if (MustSetWinPathForCommand && !useShellExecute)
				{
				if (!LibShared.AdjustProcessForArduino(editor.getBoardPreferences(), process))
					editor.PostStatusNotificationMessage("Unable to set win path for compiler: " +process.StartInfo.FileName);
				}
		
			
			// Redirection and the data events require UseShellExecute to be false, so
			// shell-executed commands get no captured output. Stdout goes to
			// OnExecAsyncDataReceieved and stderr to OnExecAsyncErrorReceieved, and stderr is
			// decoded as UTF-8.
			if (!processStartInfo.UseShellExecute)
				{
				processStartInfo.RedirectStandardOutput = redirectStandardOutput;
				processStartInfo.RedirectStandardError = redirectError;
				processStartInfo.StandardErrorEncoding=Encoding.UTF8;
				process.OutputDataReceived+=new DataReceivedEventHandler(OnExecAsyncDataReceieved);
				process.ErrorDataReceived+=new DataReceivedEventHandler(OnExecAsyncErrorReceieved);
				process.EnableRaisingEvents=true;
				}
			
			// Called after every start setting is in place, so it sees the final start info.
			FileUtils.IOProcessUtils.ForThisOs(processStartInfo);
			try
				{
				process.Start();
				if (!processStartInfo.UseShellExecute)
					{
					// Asynchronous line reading can begin only after Start, and only on redirected
					// streams.
					process.BeginOutputReadLine();
					process.BeginErrorReadLine();
					}
			
				// Waits up to 300001 ms, about five minutes. If the process is still running,
				// reading ExitCode throws, and the catch below reports it as a compile error.
				// After an exit in time, the untimed wait lets the async readers deliver the last lines.
				if (process.WaitForExit(300001)) process.WaitForExit();
				exitCode = process.ExitCode;
				// Any exception from Kill on the exited process is swallowed, so it cannot reach
				// the outer catch and turn a finished run into a compile error.
				try
					{
					try
						{
						process.Kill(); 
						}
					catch{}
					}
				catch{}

				// Only zero counts as success, and the exit code itself is not returned to the
				// caller.
				if (exitCode!=0) SetHasCompileError();
				}
			
			catch (Exception ex)
				{
				if (verbose) editor.PostStatusNotificationMessage("\tProcess: " + processStartInfo.FileName + " " + processStartInfo.Arguments);
				editor.PostStatusNotificationMessage(ex.Message);
				SetHasCompileError();
				if ( process!= null)
				{
					try
					{
						 process.Kill(); 
					}
					catch
					{
					}
				}

				}
			
			}

		/// <summary>
		/// Handles each stderr line, which arrives on a thread-pool thread. Empty lines and the
		/// null that ends the stream are skipped. Other lines go through the long-path extraction
		/// and then to message for error parsing.
		/// </summary>
		private void OnExecAsyncErrorReceieved(object sender, DataReceivedEventArgs e)
			{
			if (!string.IsNullOrEmpty(e.Data))
				{

				// The slash-converted text is used for extraction and parsing, while the progress
				// checks below test the raw e.Data.
				string messageCell = e.Data.Replace("/","\\");
				try
					{
					//for extracting shortpath issue try to get the path out
					ExtractLongPathErrorLine(messageCell);
					}
				catch (Exception) {}

				try
					{
					// Upload and size progress lines written to stderr are shown as status only.
					// They are not counted and not parsed as errors.
					if (e.Data.StartsWith("Uploading: [") || e.Data.StartsWith("Uploading*") || e.Data.StartsWith("Progress*") || e.Data.StartsWith("teensy_size: ")) //skip updating the output
						{																   //also new microduino leonardo writes progress to error stream for some strange reason so we capture that here!
						editor.PostStatusNotificationMessage(e.Data);
						return;
						}
					// Lines are forwarded while the counter is at most 2000. From zero, that is
					// 2001 lines, after which the notice is posted once and further lines are
					// dropped.
					if (nErrorMessagesReceived>2000 )
						{
						if (!MaxErrorMessagesReceived)
							{
							MaxErrorMessagesReceived=true;
							editor.PostStatusNotificationMessage("\r\nNOTE: Maximum number of Error/Warning Messages reached.\t\r\nDisable torveZa > Compiler > Warnings for Core/Libraries/Project to reduce the warnings shown.\r\n");
							}
						return;
						}
					nErrorMessagesReceived++;
					message(messageCell);
					}
				catch (Exception excep)
					{
					editor.PostStatusNotificationMessage("Compiler results error format exception:" + excep.Message);
					}
				}
			}

		/// <summary>
		/// Stdout lines are shown only in verbose mode and are never passed to message, so they are
		/// not parsed for errors.
		/// </summary>
		private void OnExecAsyncDataReceieved(object sender, DataReceivedEventArgs e)
			{
			if (!string.IsNullOrEmpty(e.Data))
				{
				try
					{
					if (verbose)
						{
						editor.PostStatusNotificationMessage(e.Data	);
						}
					}
				catch (Exception excep)
					{
					editor.PostStatusNotificationMessage("Compiler results output format exception:"+excep.Message);
					}
				}
			}

		/// <summary>
		/// Runs a command synchronously and returns everything it wrote to stdout. Stderr is not
		/// redirected. Any failure, including a nonzero exit, is thrown as an exception whose
		/// message starts with "Error running preprocessor recipes".
		/// </summary>
		public String execAsynchronouslyCaptureOutput(List<String> commandList)
			{
			
			String captureOutput =null;
			int exitCode = 0;

			var command = String.Join(" ", commandList.ToArray());
			if (verbose)
				{
				editor.PostStatusNotificationMessage(command);
				}

			editor.RefreshDisplay();
			Process process = new Process();
			ProcessStartInfo processStartInfo = process.StartInfo;
			processStartInfo.CreateNoWindow = true;
			processStartInfo.ErrorDialog = false;
			processStartInfo.FileName = commandList[0].Replace("/", "\\");
			processStartInfo.UseShellExecute= false;
			// Unlike execAsynchronously, this method takes no working directory, so
			// operating-system preferences are always applied.
			FileUtils.IOProcessUtils.SetOpSysPrefs(process, sketch.boardPreferences);
			processStartInfo.Arguments = String.Join(" ", commandList.GetRange(1, commandList.Count - 1).ToArray());
			if (MustSetWinPathForCommand)
				{
				if (!LibShared.AdjustProcessForArduino(editor.getBoardPreferences(), process))
					editor.PostStatusNotificationMessage("Unable to set win path for compiler: " +process.StartInfo.FileName);

				}
			processStartInfo.RedirectStandardOutput = true;
			processStartInfo.RedirectStandardError = false;
			
			FileUtils.IOProcessUtils.ForThisOs(processStartInfo);
			try
				{
				// Process.Start returns a new Process object. Settings reach it only through
				// processStartInfo, the StartInfo object the helpers above were given through the
				// first process.
				process = Process.Start(processStartInfo);
				// ReadToEnd blocks until the tool closes its stdout, so the loop below normally
				// waits only for the exit itself.
				captureOutput = process.StandardOutput.ReadToEnd();
				if (!String.IsNullOrEmpty(captureOutput))
					{
					if (verbose) editor.PostStatusNotificationMessage(captureOutput);
					}

				// Yields to the UI on each pass until the process ends.
				while (!process.HasExited)
					{
					UIYield();
					}

				exitCode = process.ExitCode;
				process.Close();
			
				if (exitCode!=0) 
					{
					editor.PostStatusNotificationMessage("Error running output capture");
					if (process!=null) process.Close();
					// This exception is caught by the catch below and rethrown, so the caller sees
					// "Error running preprocessor recipes" followed by this message.
					throw new Exception("Error running output capture");
					}
				}
			catch (Exception excep)
				{
				if (verbose) editor.PostStatusNotificationMessage(excep.ToString());
				editor.PostStatusNotificationMessage("\tPreprocess: " + processStartInfo.FileName + " " + processStartInfo.Arguments);
				if (process!=null) process.Close();
				throw new Exception("Error running preprocessor recipes\r\n" + excep.Message);
				}           
			return captureOutput;
			}

		/// <summary>
		/// Runs a command synchronously and returns its stderr text, with CRLF after each line, or
		/// an empty string when there is none. Stdout is not redirected. The working directory and
		/// include paths are handled as in execAsynchronously, and failures are rethrown as "Error
		/// running preprocessor recipes".
		/// </summary>
		internal String execAsynchronouslyCaptureError(List<String> commandList, String workDir)
			{
			
			String captureOutput ="";
			Int32 exitCode = 0;

			editor.RefreshDisplay();
			Process process = new Process();
			ProcessStartInfo processStartInfo = process.StartInfo;

			if (!String.IsNullOrEmpty(workDir))
				{
				workDir=workDir.Replace("/","\\").Replace("\\\\","\\").TrimEnd(new char[] {'\\'});
				commandList = ShortenIncludePathsToRelative(commandList, workDir);
				}

			var command = String.Join(" ", commandList.ToArray());
			if (!_CmdSizeWarningDone && command.Length>32500)
				{
				_CmdSizeWarningDone=true;
				editor.PostBuilderMessage(string.Format("** Warning **: The command length is {0} which can be too large for a wndows command\r\n\tTry moving the locations of downloaded contributions and libraries closer to the root of drives. Please see the documentation https://www.lanroren.com",command.Length));
				}

			processStartInfo.CreateNoWindow = true;
			processStartInfo.ErrorDialog = false;
			processStartInfo.FileName = commandList[0].Replace("/", "\\");
			processStartInfo.UseShellExecute= false;
			if (String.IsNullOrEmpty(workDir)) FileUtils.IOProcessUtils.SetOpSysPrefs(process, sketch.boardPreferences);

			if (!String.IsNullOrEmpty(workDir))
				{
				if (string.IsNullOrEmpty( process.StartInfo.WorkingDirectory))
					{
					try
						{
						process.StartInfo.WorkingDirectory=workDir;
						}
					catch
						{
						}
					}
				}

			string parameters = String.Join(" ", commandList.GetRange(1, commandList.Count - 1).ToArray());
			// Arguments pass through deleteUnexpandedPropsFromString before they are echoed or
			// used. FileName is not passed through it.
			parameters = Visual.Micro.Utils.CompilerStringReplacer.deleteUnexpandedPropsFromString(parameters);

			if (verbose)
				{
				editor.PostStatusNotificationMessage(processStartInfo.FileName + " " + parameters);
				}

			
			processStartInfo.Arguments = parameters;
			if (MustSetWinPathForCommand)
				{
				if (!LibShared.AdjustProcessForArduino(editor.getBoardPreferences(), process))
					editor.PostStatusNotificationMessage("Unable to set win path for compiler: " +process.StartInfo.FileName);
				}
			processStartInfo.RedirectStandardOutput = false;
			processStartInfo.RedirectStandardError = true;
			FileUtils.IOProcessUtils.ForThisOs(processStartInfo);
			
			try
				{
				process = Process.Start(processStartInfo);

				// Reads error lines until the stream ends.
				string errorLine;
				// Only stderr is redirected, so reading it to the end cannot stall on a full
				// stdout pipe.
				while ((errorLine = process.StandardError.ReadLine()) != null)
					{
					captureOutput = captureOutput + errorLine + "\r\n";
					}

				// Waits at most 5000 ms. If the tool is still running, reading ExitCode throws and
				// the catch below rethrows.
				process.WaitForExit(5000);
				exitCode = process.ExitCode;
				if (!process.HasExited) process.Close();

				}
			catch (Exception excep)
				{
				if (verbose) editor.PostStatusNotificationMessage(excep.Message);
				editor.PostStatusNotificationMessage("\tPreprocess: " + processStartInfo.FileName + " " + processStartInfo.Arguments);
				if (process!=null) process.Close();
				throw new Exception("Error running preprocessor recipes\r\n" + excep.Message);
				}           
			// Runs the long-path extraction on the whole captured text, and ignores any failure.
			try
				{
				//for extracting shortpath issue try to get the path out
				ExtractLongPathErrorLine(captureOutput);
				}
			catch (Exception ) {}

			
			return captureOutput;
			}

		/// <summary>
		/// Returns a list which contains the proper commandline to invoke the compiler
		/// </summary>
		List<String> getCommandCompilerS(string avrBasePath, List<String> includePaths, String sourceName, String objectName, Board boardPreferences)
			{
			// Builds the assembler command list. Source and object names are stored in
			// boardPreferences before any recipe is formatted, so recipe placeholders for them
			// resolve to these values. The 8.3 setting is checked separately for sources and
			// includes.
			if (boardPreferences.get("vm.build.compile-source-8dot3")=="true")
				{
				sourceName = FileHelper.TryGetShortPathFromLongPath(sourceName);
				objectName = FileHelper.TryGetShortPathFromLongPath(objectName);
				}

			boardPreferences.put("object_file", objectName);
			boardPreferences.put("source_file", sourceName);
		
			//avr-gcc -c -g -x assembler-with-cpp -flto -MMD     -mmcu=atmega44 -DF_CPU=8000000L -DARDUINO=185  core/wiring_pulse.S -o build/core/wiring_pulse.S.o 
			List<string> baseCommandCompiler = new List<string>();
			baseCommandCompiler.Add(boardPreferences.gcc_CompilerLocation);

			bool isOverriden = false;
			
			// A non-empty build.default.s.options replaces both the recipes and the defaults. It
			// is followed by warning options, the version define, includes, the source and -o.
			string recipeAndOprions = boardPreferences.get("build.default.s.options");
			if (recipeAndOprions != "") isOverriden = true;
			if (isOverriden)
			{
				baseCommandCompiler.Add(mergeOptionsVars(recipeAndOprions));
				string warnings;
				if (verbose || SketchBase.GlobalProperties.CompilerVerboseWarnings)
				{
					warnings = "build.default.build.warnings.on";
				}
				else
				{
					warnings = "build.default.build.warnings.off";
				}
                if (boardPreferences.get(warnings) != "") baseCommandCompiler.Add(boardPreferences.get(warnings));

				baseCommandCompiler.Add("-DARDUINO=" + boardPreferences.get("runtime.ide.version"));
				for (int i = 0; i < includePaths.Count; i++)
				{
					string include_raw = includePaths[i];

					if (boardPreferences.get("vm.build.compile-includes-8dot3")=="true")
						{
						include_raw = FileHelper.TryGetShortPathFromLongPath(include_raw);
						}
					baseCommandCompiler.Add("-I\"" + include_raw + "\" ");
				}
				baseCommandCompiler.Add("\"" + sourceName + "\"");
				baseCommandCompiler.Add("-o \"" + objectName + "\"");
			}
			else
			{
				// The uppercase recipe.S.o.pattern is checked before recipe.s.o.pattern. Clearing
				// the list drops the compiler path added above, so the formatted recipe must
				// supply the whole command.
				if (boardPreferences.get("recipe.S.o.pattern") != "")
				{
					baseCommandCompiler.Clear();
					baseCommandCompiler.InsertRange(0, CompilerStringReplacer.formatAndSplit(boardPreferences.get("recipe.S.o.pattern"), boardPreferences, true, false));
				}
				else if (boardPreferences.get("recipe.s.o.pattern") != "")
					{
					baseCommandCompiler.Clear();
					baseCommandCompiler.InsertRange(0, CompilerStringReplacer.formatAndSplit(boardPreferences.get("recipe.s.o.pattern"), boardPreferences, true, false));
					}
				else
				{
					baseCommandCompiler.Add("-c");
					baseCommandCompiler.Add("-g");
					baseCommandCompiler.Add("-x assembler-with-cpp");
					baseCommandCompiler.Add(boardPreferences.BuilderMcuString);
					if (boardPreferences.get("build.f_cpu") != "") baseCommandCompiler.Add("-DF_CPU=" + boardPreferences.get("build.f_cpu"));

					if (boardPreferences.get("build.-DUSB") != "false")
					{
						baseCommandCompiler.Add("-DUSB_VID=" + boardPreferences.compiler_VID);
						baseCommandCompiler.Add("-DUSB_PID=" + boardPreferences.compiler_PID);
					}
					baseCommandCompiler.Add("-DARDUINO=" + boardPreferences.get("runtime.ide.version"));
					for (int i = 0; i < includePaths.Count; i++)
					{
						string include_raw = includePaths[i];

						if (boardPreferences.get("vm.build.compile-includes-8dot3")=="true")
							{
							include_raw = FileHelper.TryGetShortPathFromLongPath(include_raw);
							}
						baseCommandCompiler.Add("-I\"" + include_raw + "\"");
					}
					baseCommandCompiler.Add("\"" + sourceName + "\"");
					baseCommandCompiler.Add("-o \"" + objectName + "\"");
				}
			}
			// For assembler the extras are appended after the source and -o, not inserted at a
			// divider as in the C and C++ builders.
			if (boardPreferences.AdditionalSCompilerOptionsString != "") baseCommandCompiler.Add(mergeOptionsVars(boardPreferences.AdditionalSCompilerOptionsString));
			if (!String.IsNullOrEmpty(boardPreferences.getMergeAndToString("build.vm.extra_s_flags"))) baseCommandCompiler.Add(" " + boardPreferences.getMergeAndToString("build.vm.extra_s_flags"));
			if (!String.IsNullOrEmpty(boardPreferences.getMergeAndToString("build.vm.extra_flags"))) baseCommandCompiler.Add(" " + boardPreferences.getMergeAndToString("build.vm.extra_flags"));
			

			return baseCommandCompiler;
			}

		/// <summary>
		/// Splits additionalPreProc on ';' and inserts one -D element per non-blank entry, after
		/// environment expansion and with every space turned into '='. Every insert uses the same
		/// index, so the order is reversed: "A 1;B" places -DB before -DA=1. "X Y Z" becomes
		/// -DX=Y=Z. An empty string adds nothing.
		/// </summary>
		internal static void baseCompilerAddAdditionalPreProcs(List<string> baseCommandCompiler, int InsertAtIndex , string additionalPreProc)
			{
			if (additionalPreProc != "")
				{
				string[] arrProcs = additionalPreProc.Split( ';');
				foreach (string proc in arrProcs)
                    {
                    if (proc.Trim() != "") baseCommandCompiler.Insert(InsertAtIndex, "-D" + mergeOptionsVars(proc.Trim()).Replace(" ","="));
                    }
				}
			}

		/// <summary>
		/// Gives -Wall when the local or global verbose-warning flag is set, and -w otherwise. Only
		/// the built-in default C and C++ commands use it.
		/// </summary>
		private string compilerAttributeWarnings
			{
			get
				{
				if (verbose || SketchBase.GlobalProperties.CompilerVerboseWarnings)
					{
					return "-Wall";
					}
				else
					return "-w";
				}
			}
		
		/// <summary>
		/// Starts false and can be set only inside this class.
		/// </summary>
		public bool InoCodeIsSameAsLastBuild 
			{
			get; private set;
			} = false;

		/// <summary>
		/// Builds the C compile command list from the override, recipe.c.o.pattern or the built-in
		/// default. Extra defines and flags are then inserted just before the first define or
		/// include.
		/// </summary>
		List<String> getCommandCompilerC(string avrBasePath, List<String> includePaths, String sourceName, String objectName, Board boardPreferences)
		{	
			if (boardPreferences.get("vm.build.compile-source-8dot3")=="true")
				{
				sourceName = FileHelper.TryGetShortPathFromLongPath(sourceName);
				objectName = FileHelper.TryGetShortPathFromLongPath(objectName);
				}

			boardPreferences.put("object_file", objectName);
			boardPreferences.put("source_file", sourceName);
			
			List<string> baseCommandCompiler = new List<string>();
			baseCommandCompiler.Add(boardPreferences.gcc_CompilerLocation);

			bool isOverriden = false;
			string recipeAndOprions = boardPreferences.get("build.default.c.options");
			if (recipeAndOprions != "") isOverriden = true;
			if (isOverriden)
			{
				baseCommandCompiler.Add(mergeOptionsVars(recipeAndOprions));
				string warnings;
				if (verbose || SketchBase.GlobalProperties.CompilerVerboseWarnings)
				{
					warnings = "build.default.build.warnings.on";
				}
				else
				{
					warnings = "build.default.build.warnings.off";
				}
                if (boardPreferences.get(warnings) != "") baseCommandCompiler.Add(boardPreferences.get(warnings));

				baseCommandCompiler.Add("-DARDUINO=" + boardPreferences.get("runtime.ide.version"));
				for (int i = 0; i < includePaths.Count; i++)
				{
						string include_raw = includePaths[i];

					if (boardPreferences.get("vm.build.compile-includes-8dot3")=="true")
						{
						include_raw = FileHelper.TryGetShortPathFromLongPath(include_raw);
						}

					baseCommandCompiler.Add("-I\"" + include_raw + "\"");
				}
				baseCommandCompiler.Add("\"" + sourceName + "\"");
				baseCommandCompiler.Add("-o \"" + objectName + "\"");
			}
			else
			{
				string cppcmdrecipe = boardPreferences.get("recipe.c.o.pattern");
				if (cppcmdrecipe != "")
				{
                // Only a literal " -w " with spaces on both sides in the raw recipe is swapped for
                // " -Wall ", before formatting.
                if (boardPreferences.get("vm.runtime.compiler.showwarnings")=="true")
                {
                    cppcmdrecipe = cppcmdrecipe.Replace(" -w ", " -Wall ");
                }
                baseCommandCompiler.Clear();
					baseCommandCompiler.InsertRange(0, CompilerStringReplacer.formatAndSplit(cppcmdrecipe, boardPreferences, true, false));
				}
				else
				{
					baseCommandCompiler.Add("-c");
					baseCommandCompiler.Add("-g");
					baseCommandCompiler.Add("-Os");
					baseCommandCompiler.Add( compilerAttributeWarnings);
					baseCommandCompiler.Add("-ffunction-sections"); // place each function in its own section
					baseCommandCompiler.Add("-fdata-sections");

					baseCommandCompiler.Add(boardPreferences.BuilderMcuString);
					if (boardPreferences.get("build.f_cpu") != "") baseCommandCompiler.Add("-DF_CPU=" + boardPreferences.get("build.f_cpu"));
					if (boardPreferences.get("build.-MMD") != "false") baseCommandCompiler.Add("-MMD");
					if (boardPreferences.get("build.-DUSB") != "false")
					{
						baseCommandCompiler.Add("-DUSB_VID=" + boardPreferences.compiler_VID);
						baseCommandCompiler.Add("-DUSB_PID=" + boardPreferences.compiler_PID);
					}
					baseCommandCompiler.Add("-DARDUINO=" + boardPreferences.get("runtime.ide.version"));
					for (int i = 0; i < includePaths.Count; i++)
					{
						string include_raw = includePaths[i];

						if (boardPreferences.get("vm.build.compile-includes-8dot3")=="true")
							{
							include_raw = FileHelper.TryGetShortPathFromLongPath(include_raw);
							}

						baseCommandCompiler.Add("-I\"" + include_raw + "\"");
					}
					baseCommandCompiler.Add("\"" + sourceName + "\"");
					baseCommandCompiler.Add("-o \"" + objectName + "\"");
				}
			}

			// Index of the first element starting with -D, -I or "-I. When there is none, it
			// equals Count and the inserts below append at the end.
			int dividerFlagIndex=0;

			foreach (string cc in baseCommandCompiler)
				{
				if (cc.StartsWith("-D") || cc.StartsWith("-I") || cc.StartsWith("\"-I"))
					{
					break; 
					}
				dividerFlagIndex++;
				}
			
			// All later inserts use the same index, so the final order from there is the
			// type-specific extra flags, extra_flags, extra_c_flags, the additional C options,
			// then the reversed preprocessor defines, then the first define or include.
			baseCompilerAddAdditionalPreProcs(baseCommandCompiler,dividerFlagIndex,additionalPreproc);

			if (boardPreferences.AdditionalCCompilerOptionsString.Trim() != "") baseCommandCompiler.Insert(dividerFlagIndex,mergeOptionsVars(boardPreferences.AdditionalCCompilerOptionsString));
			if (!String.IsNullOrEmpty(boardPreferences.getMergeAndToString("build.vm.extra_c_flags"))) baseCommandCompiler.Insert(dividerFlagIndex," "+boardPreferences.getMergeAndToString("build.vm.extra_c_flags"));
			if (!String.IsNullOrEmpty(boardPreferences.getMergeAndToString("build.vm.extra_flags"))) baseCommandCompiler.Insert(dividerFlagIndex," "+boardPreferences.getMergeAndToString("build.vm.extra_flags"));

			//team/machine wide ... define these on the board programmer as build.vm.extra_flags.boardtype line
			//user defined machine/user only... define these in the boards button of the ide or edit the preference file/   build.vm.extra_flags.maniac=-DCUSTOM_MIRF_PIN_MOSI=3 -DCUSTOM_MIRF_PIN_CE=22 -DCUSTOM_MIRF_PIN_CSN=23 -DCUSTOM_MIRF_PIN_SCK=24
			if (!String.IsNullOrEmpty(Build_ExtraFlags_Type_Name))
				{
				// For example, a type name x reads build.vm.extra_flags.x.
				string checking=$"build.vm.extra_flags.{Build_ExtraFlags_Type_Name}";
				if (!String.IsNullOrEmpty(boardPreferences.getMergeAndToString(checking))) 
					{
					baseCommandCompiler.Insert(dividerFlagIndex," "+boardPreferences.getMergeAndToString(checking));
					}
				}

			return baseCommandCompiler;
		}

		/// <summary>
		/// Expands %NAME% environment variable references. Names that are not defined are left in
		/// the text as written.
		/// </summary>
		internal static string mergeOptionsVars(String s)
			{
			//gains us win paths instead of MinGW mangles
			return System.Environment.ExpandEnvironmentVariables(s);
			}

		/// <summary>
		/// Stores sourceName as source_file before merging, so the recipe can refer to it. The
		/// result is a new list holding only the merged recipe parts.
		/// </summary>
		internal static List<String> getCommandFromRecipe(String recipe, string avrBasePath, List<String> includePaths, String sourceName, MCUPreferencesMap properties)
			{

			properties.put("source_file", sourceName);
			List<string> baseCommandCompiler = new List<string>();
			baseCommandCompiler.InsertRange(0, properties.getMergeAndEmpty(recipe));
			return baseCommandCompiler;
			}

		/// <summary>
		/// Builds the C++ compile command list. It is like the C builder, but in the override and
		/// default paths -o comes before the source, and elide-constructors and gnu++0x are
		/// optional. It also splices extras at the last define or include, not the first.
		/// </summary>
		List<String> getCommandCompilerCPP(string avrBasePath, List<String> includePaths, String sourceName, String objectName, Board boardPreferences)
		{
			//avr-g++ -c -g -Os -fno-exceptions -ffunction-sections -fdata-sections -mmcu=atmega328p -DF_CPU=16000000L -DARDUINO=185 -I./hardware/arduino/cores/arduino -I./hardware/arduino/variants/standard -o build/cores/arduino/Tone.cpp.o ./hardware/arduino/cores/arduino/Tone.cpp

			if (boardPreferences.get("vm.build.compile-source-8dot3")=="true")
				{
				sourceName = FileHelper.TryGetShortPathFromLongPath(sourceName);
				objectName = FileHelper.TryGetShortPathFromLongPath(objectName);
				}
			
			boardPreferences.put("object_file", objectName);
			boardPreferences.put("source_file", sourceName);

			List<string> baseCommandCompiler = new List<string>();
			baseCommandCompiler.Add(boardPreferences.gPlusPlus_CompilerLocation);

			bool isOverriden = false;
			string recipeAndOprions = boardPreferences.get("build.default.cpp.options");
			if (recipeAndOprions != "") isOverriden = true;
			if (isOverriden)
			{
				baseCommandCompiler.Add(mergeOptionsVars(recipeAndOprions));
				string warnings;
				if (verbose || SketchBase.GlobalProperties.CompilerVerboseWarnings)
				{
					warnings = "build.default.build.warnings.on";
				}
				else
				{
					warnings = "build.default.build.warnings.off";
				}
                if (boardPreferences.get(warnings) != "") baseCommandCompiler.Add(boardPreferences.get(warnings));

				baseCommandCompiler.Add("-DARDUINO=" + boardPreferences.get("runtime.ide.version"));
				// These two flags are added only when the preference is exactly "true".
				if (boardPreferences.get("build.elide_constructors") == "true") baseCommandCompiler.Add("-felide-constructors");
				if (boardPreferences.get("build.gnu0x") == "true") baseCommandCompiler.Add("-std=gnu++0x");
				for (int i = 0; i < includePaths.Count; i++)
				{
					string include_raw = includePaths[i];

					if (boardPreferences.get("vm.build.compile-includes-8dot3")=="true")
						{
						include_raw = FileHelper.TryGetShortPathFromLongPath(include_raw);
						}
					baseCommandCompiler.Add("-I\"" + include_raw + "\"");
				}
				baseCommandCompiler.Add("-o \"" + objectName + "\"");
				baseCommandCompiler.Add(" \"" + sourceName + "\" ");
			}
			else
			{
				string cppcmdrecipe = boardPreferences.get("recipe.cpp.o.pattern");
				if (cppcmdrecipe != "")
				{
					baseCommandCompiler.Clear();
					baseCommandCompiler.InsertRange(0, CompilerStringReplacer.formatAndSplit(cppcmdrecipe, boardPreferences, true, false));
				}
				else
				{
					baseCommandCompiler.Add("-c");
					baseCommandCompiler.Add("-g");
					baseCommandCompiler.Add("-Os");
					baseCommandCompiler.Add("-fno-exceptions");
					baseCommandCompiler.Add("-ffunction-sections"); // place each function in its own section
					baseCommandCompiler.Add("-fdata-sections");

					baseCommandCompiler.Add(compilerAttributeWarnings);
					if (boardPreferences.BuilderMcuString != "") baseCommandCompiler.Add(boardPreferences.BuilderMcuString);
					if (boardPreferences.get("build.f_cpu") != "") baseCommandCompiler.Add("-DF_CPU=" + boardPreferences.get("build.f_cpu"));
					if (boardPreferences.get("build.-MMD") != "false") baseCommandCompiler.Add("-MMD");
					if (boardPreferences.get("build.-DUSB") != "false")
					{
						baseCommandCompiler.Add("-DUSB_VID=" + boardPreferences.compiler_VID);
						baseCommandCompiler.Add("-DUSB_PID=" + boardPreferences.compiler_PID);
					}
					baseCommandCompiler.Add("-DARDUINO=" + boardPreferences.get("runtime.ide.version"));
					if (boardPreferences.get("build.elide_constructors") == "true") baseCommandCompiler.Add("-felide-constructors");
					if (boardPreferences.get("build.gnu0x") == "true") baseCommandCompiler.Add("-std=gnu++0x");
					for (int i = 0; i < includePaths.Count; i++)
					{
						string include_raw = includePaths[i];
						
						if (boardPreferences.get("vm.build.compile-includes-8dot3")=="true")
							{
							include_raw = FileHelper.TryGetShortPathFromLongPath(include_raw);
							}

						baseCommandCompiler.Add("-I\"" + include_raw + "\"");
					}
					baseCommandCompiler.Add("-o \"" + objectName + "\"");

					baseCommandCompiler.Add(" \"" + sourceName + "\" ");

				}
			}

			// The loop does not break, so dividerFlagIndex ends on the last matching element. For
			// [g++, -c, -DARDUINO=x, -I"a", -I"b", -o "obj", "src"], that is -I"b", and the extras
			// land before it.
			int idx=0;
			int dividerFlagIndex=0;

			//find location to stuff command lines
			foreach (string cc in baseCommandCompiler)
				{
				//second include or prop define
				if (cc.StartsWith("-D") || cc.StartsWith("-I") || cc.StartsWith("\"-I"))
					{
					dividerFlagIndex=idx; 
					}
				
				idx++;
				}

			//catastrophic fail at least stuck at the very end
			if (dividerFlagIndex==0) dividerFlagIndex=baseCommandCompiler.Count-1;
			
			// Inserts stack in reverse here too: the type-specific flags end up first and the
			// preprocessor defines last, just before the element at dividerFlagIndex.
			baseCompilerAddAdditionalPreProcs(baseCommandCompiler,dividerFlagIndex,additionalPreproc);

			if (boardPreferences.AdditionalCppCompilerOptionsString.Trim() != "") baseCommandCompiler.Insert(dividerFlagIndex,mergeOptionsVars(boardPreferences.AdditionalCppCompilerOptionsString));
			if (!String.IsNullOrEmpty(boardPreferences.getMergeAndToString("build.vm.extra_cpp_flags"))) baseCommandCompiler.Insert(dividerFlagIndex," "+boardPreferences.getMergeAndToString("build.vm.extra_cpp_flags"));
			if (!String.IsNullOrEmpty(boardPreferences.getMergeAndToString("build.vm.extra_flags"))) baseCommandCompiler.Insert(dividerFlagIndex," "+boardPreferences.getMergeAndToString("build.vm.extra_flags"));

			//team/machine wide ... define these on the board programmer as build.vm.extra_flags.boardtype line
			//user defined machine/user only... define these in the boards button of the ide or edit the preference file/   build.vm.extra_flags.maniac=-DCUSTOM_MIRF_PIN_MOSI=3 -DCUSTOM_MIRF_PIN_CE=22 -DCUSTOM_MIRF_PIN_CSN=23 -DCUSTOM_MIRF_PIN_SCK=24
			if (!String.IsNullOrEmpty(Build_ExtraFlags_Type_Name))
				{
				string checking=$"build.vm.extra_flags.{Build_ExtraFlags_Type_Name}";
				if (!String.IsNullOrEmpty(boardPreferences.getMergeAndToString(checking))) 
					{
					baseCommandCompiler.Insert(dividerFlagIndex," "+boardPreferences.getMergeAndToString(checking));
					}
				}
			
			return baseCommandCompiler;
		}

		/// <summary>
		/// Creates the folder, including any missing parents, only when it does not exist yet.
		/// </summary>
		private static void createFolder(System.IO.DirectoryInfo folder)
			{
			if (!folder.Exists) folder.Create();
			}

		}
}
