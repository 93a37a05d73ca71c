/*
 * Base class for board uploaders. It runs external upload and reset commands as child processes,
 * watches their output and turns known failure lines into a RunnerException stored in exception.
 * executeUploadCommand is the main path: it pauses, starts the tool with stdout and stderr read
 * asynchronously, and keeps the UI loop running until the tool exits, times out or is cancelled
 * through SketchBase.IsBuilding. It then judges success from the exit code, error lines and output
 * text. flushSerialBuffer and emitResetPulse prepare the serial port, and executeCommandPrefs runs
 * helper commands synchronously. Subclasses supply uploadUsingPreferences and burnBootloader, and
 * Editor must be set before the helpers run, since they read board preferences and post messages
 * through it.
 */
using Visual.Micro.FileUtils;
using Visual.Micro.TorneZaAPI;
using Visual.Micro.Utils;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO.Ports;
using System.Management;
using System.Runtime.CompilerServices;
using System.Windows.Forms;
using System.Threading;
using System.Text;


namespace Visual.Micro.TorneZaAPI.debug
{
    public abstract class Uploader : MessageConsumer
	{
		/// <summary>
		/// Static, yet reassigned by every constructor call, so all instances share the most
		/// recently built list.
		/// </summary>
		private static List<string> STRINGS_TO_SUPPRESS;

		private static List<string> AVRDUDE_PROBLEMS;

		internal const string BUGS_URL = "https://developer.berlios.de/bugs/?group_id=3590";

		public bool MustSetWinPathForCommand = false;
		
		/// <summary>
		/// Set by message or by the upload path; executeUploadCommand throws it whenever it is
		/// non-null after the tool finishes.
		/// </summary>
		internal RunnerException exception;

		public string uploadedMessageExtra = "";

		/// <summary>
		/// Read through Editor's selected board, so Editor must be set before flushSerialBuffer
		/// runs.
		/// </summary>
		internal bool ignoreSerial { get { return Editor.SelectedBoard.ignoreSerialDuringUpload; }}
	
		internal bool verbose = false;

		internal SketchEditor Editor;

		public Uploader()
		{
			// When verbose is off, message blanks any line that contains one of these fragments.
			STRINGS_TO_SUPPRESS = new List<string>
			{
				"Connecting to programmer:",
				"Found programmer: Id = \"CATERIN\"; type = S",
				"Software Version = 1.0; No Hardware Version given.",
				"Programmer supports auto addr increment.",
				"Programmer supports buffered memory access with buffersize=128 bytes.",
				"Programmer supports the following devices:",
				"Device code: 0x44"
			};

			AVRDUDE_PROBLEMS = new List<string>
			{
				"Programmer is not responding",
				"programmer is not responding",
				"protocol error",
				"avrdude: ser_open(): can't open device",
				"avrdude: ser_drain(): read error",
				"avrdude: ser_send(): write error",
				"avrdude: error: buffered memory access not supported."
			};
		}

		internal static readonly string SUPER_BADNESS = "Unknown upload error";

		private string lastMsg = "";

		/// <summary>
		/// Stores the port under "serial.port" so that placeholder expands inside
		/// "tools.maplereset.pattern", then runs that command if it is defined. Every error is
		/// swallowed and the result is always true, so callers cannot tell whether a reset
		/// happened.
		/// </summary>
		internal bool emitResetPulse(string PortName)
		{
			Visual.Micro.TorneZaAPI.Board boardPreferences = Editor.getBoardPreferences();
			try
			{
				if (verbose)
					verboseMessage("Serial reset");

				boardPreferences.put("serial.port", PortName);
				string completecommand = boardPreferences.get("tools.maplereset.pattern");
				if (!string.IsNullOrEmpty(completecommand))
				{
					List<string> command = new List<string>();
					command.Clear();
					command.InsertRange(0, CompilerStringReplacer.formatAndSplit(completecommand, boardPreferences, true, false));
					string output = "";
					string error = "";
					executeCommandPrefs(command, out output, out error);
					if (verbose)
					{
						if (!string.IsNullOrEmpty(output)) verboseMessage(output);
						if (!string.IsNullOrEmpty(error)) verboseMessage(error);
					}
				}
			}
			catch (Exception)
			{
			}
			return true;
		}


		/// <summary>
		/// Opens the port, discards both buffers, drops DTR and RTS, waits, raises them again,
		/// closes the port and optionally waits again. Any failure is rethrown as a RunnerException
		/// carrying only the message.
		/// </summary>
		protected internal void flushSerialBuffer(string PortName)
		{
			if (ignoreSerial) return;
			Visual.Micro.TorneZaAPI.Board boardPreferences = Editor.getBoardPreferences();
			try
			{
				if (verbose)
					verboseMessage("Flushing the serial port");

				System.IO.Ports.SerialPort p = new System.IO.Ports.SerialPort(PortName);
				p.Open();
				try
				{
					p.DiscardInBuffer();
					p.DiscardOutBuffer();
				}
				catch { }
				p.DtrEnable = false;
				p.RtsEnable = false;
				
				
				try
				{
					//allow for some serial data to be sent
					string bootsleep = Editor.getBoardPreferences().get("vm.upload.sleep.before.close.flush");
					// An empty setting means 100 ms. A non-numeric value makes TryParse set c to
					// 0, so no pause happens.
					if (bootsleep == "")
						bootsleep = "100";
					if (bootsleep != "")
					{
						int c = 5;
						int.TryParse(bootsleep, out c);
						if (c > 0)
							System.Threading.Thread.Sleep(new TimeSpan(0, 0, 0, 0, c));
					}
				}
				catch { }
				p.DtrEnable = true;
				p.RtsEnable = true;
				p.Close();
				p.Dispose();
				
				try
				{
					//allow for some serial data to be sent
					string bootsleep = Editor.getBoardPreferences().get("vm.upload.sleep.after.close.flush");
					// This pause has no default; an empty setting skips it.
					if (bootsleep != "")
					{
						int c = 5;
						int.TryParse(bootsleep, out c);
						if (c > 0)
							System.Threading.Thread.Sleep(new TimeSpan(0, 0, 0, 0, c));
					}
				}
				catch { }
			}
			catch (Exception e)
			{
				throw new RunnerException(e.Message);
			}
		}
		
		/// <summary>
		/// Runs a command list whose first element is the executable, with environment variables
		/// expanded, reads its stdout and waits for it to exit. A non-zero exit returns false with a
		/// generic message and no stdout. An empty list throws and is reported as "Command error".
		/// </summary>
		public virtual bool executeCommandPrefs(ICollection commandPrefs, out string sOuputStd, out string sOutputError)
		{
			sOuputStd = "";
			sOutputError = "";

			int returnCode = 0;

			try
			{
				string[] commandDownloader = new string[commandPrefs.Count];
				commandPrefs.CopyTo(commandDownloader, 0);
				
				if (verbose)
				{
					string cmdLine = string.Join(" ", commandDownloader);
					Editor.PostStatusNotificationMessage(cmdLine);
				}

				Process process = new Process();
				process.StartInfo.CreateNoWindow = true;
				process.StartInfo.FileName = System.Environment.ExpandEnvironmentVariables(commandDownloader[0]);
				// Elements after the first are joined with spaces; a one-element list gives empty
				// arguments.
				process.StartInfo.Arguments = System.Environment.ExpandEnvironmentVariables(string.Join(" ", commandDownloader, 1, commandDownloader.Length - 1));
				
				process.StartInfo.UseShellExecute = false;
				process.StartInfo.RedirectStandardOutput = true;
				if (MustSetWinPathForCommand)
				{
					// Failure here only posts a notice; the command still runs.
					if (!LibShared.AdjustProcessForArduino(Editor.getBoardPreferences(), process)) Editor.PostStatusNotificationMessage("Unable to set win path for uploader: " + process.StartInfo.FileName);
				} 

				Visual.Micro.FileUtils.IOProcessUtils.ForThisOs(process.StartInfo);
				process.Start();
				// stdout is read to the end before WaitForExit, so a full output pipe cannot stall
				// the child before it exits.
				string stdOut = process.StandardOutput.ReadToEnd();
				process.WaitForExit();
				returnCode = process.ExitCode;
				if (returnCode != 0)
				{
					sOutputError = "Error running command of preferences";
					return false;
				}

				sOuputStd = stdOut;

			}
			catch (Exception e)
			{
				sOutputError = "Command error: " + e.ToString();
				return false;
			}

			return true;
		}
		
		/// <summary>
		/// Starts the whole string as a program and returns at once, without waiting for it or
		/// capturing output; a start failure is rethrown with the command text.
		/// </summary>
		protected internal virtual bool executeCommand(string cmd, string wdir)
		{
			try
			{
				Process.Start(cmd);
			}
			catch (Exception e)
			{
				throw new System.Exception("Unable to run: " + cmd, e);
			}
			return true;
		}

		protected internal virtual bool executeShellCommand(string cmd, string wdir)
		{
			try
			{
				// The string is handed to cmd.exe as its arguments, and the method returns once
				// the shell has started.
				Process.Start("cmd.exe", cmd);
			}
			catch (Exception e)
			{
				throw new System.Exception("Unable to run windows shell process for: " + cmd, e);
			}
			return true;
		}
		
		protected internal bool executeUploadCommand(string[] commandDownloader)
		{
			return executeUploadCommand(commandDownloader, "");
		}

		internal void uploaderMessage(string s)
		{
			Editor.PostUploaderMessage(s);
		}

		protected internal virtual bool executeUploadCommand(string[] commandDownloader, string workingPath)
		{
			// Pause before uploading, taken from "upload.pause_before_ms". An empty value means
			// 200 ms; a non-numeric or non-positive value means no pause.
			string spauseMS = Editor.getBoardPreferences().get("upload.pause_before_ms");
			if (spauseMS != "")
			{
				int ipauseMS = 0;
				int.TryParse(spauseMS, out ipauseMS);
				if (ipauseMS > 0)
				{
					Thread.Sleep(ipauseMS);
				}
			}
			else
			{
				Thread.Sleep(200);
			}
			
			// Cleared so that flags raised by message during an earlier upload do not carry over.
			firstErrorFound = false;
			secondErrorFound = false;
			notFoundError = false;

			int result = 0;
			string uisptimeoutreason = "";
			try
			{
				List<string> l = new List<string>(commandDownloader);
				// A first token of "java", in any case, is run through the shell, e.g.
				// ["java","-jar","t.jar"] becomes ["cmd","/c","java","-jar","t.jar"].
				if (l[0].ToLower() == "java")
				{
					l.Insert(0, "/c");
					l.Insert(0, "cmd");
				}
				
				string[] newcommandDownloader = l.ToArray();
				
				int timeout = 0;
				int.TryParse(Editor.getBoardPreferences().get("upload.timeout"), out timeout);
				// A missing, non-numeric or non-positive "upload.timeout" falls back to 120000 ms.
				if (!(timeout > 0)) timeout = 120000;				
				
				if (newcommandDownloader.Length == 0) 
				{
					throw new Exception("The programmer process failed because runtime arguments could not be established");
				}

				using (Process process = new Process())
				{
					process.StartInfo.FileName = Environment.ExpandEnvironmentVariables(newcommandDownloader[0].Trim().Replace("\"","").Replace("/",@"\"));
					if (newcommandDownloader.Length > 1)
						process.StartInfo.Arguments = 
							Environment.ExpandEnvironmentVariables(string.Join(" ", newcommandDownloader, 1, newcommandDownloader.Length - 1));

					if (verbose)
					{
						Editor.PostStatusNotificationMessage(process.StartInfo.FileName + " " + process.StartInfo.Arguments);
					}
					if (MustSetWinPathForCommand)
					{
						if (!LibShared.AdjustProcessForArduino(Editor.getBoardPreferences(), process)) Editor.PostStatusNotificationMessage("Unable to set win path for uplaoder: " + process.StartInfo.FileName);
					} 

					IOProcessUtils.SetOpSysPrefs(process, Editor.getBoardPreferences());
					process.StartInfo.CreateNoWindow = true;
					process.StartInfo.UseShellExecute = false;
					process.StartInfo.RedirectStandardOutput = true;
					process.StartInfo.RedirectStandardError = true;
					if (!string.IsNullOrEmpty(workingPath))
						process.StartInfo.WorkingDirectory = workingPath;
					
					using (AutoResetEvent outputWaitHandle = new AutoResetEvent(false))
					using (AutoResetEvent errorWaitHandle = new AutoResetEvent(false))
					{
						StringBuilder output = new StringBuilder();
						StringBuilder error = new StringBuilder();
						
						// Runs on a thread-pool thread. A null Data marks end of stream and
						// signals the handle; each non-empty line is kept and echoed to the
						// uploader pane. A line that starts with "error", in any case, sets result
						// to 1 and is also copied into the error text.
						process.OutputDataReceived += (sender, e) =>
						{
							if (e.Data == null)
							{
								try { if (outputWaitHandle!=null) outputWaitHandle.Set(); } catch { }
							}
							else
							{
								if (e.Data!="")
								{
									output.AppendLine(e.Data);
									uploaderMessage(e.Data);
									
							        if (e.Data.ToLower().IndexOf("error")==0)
							        {
										result = 1;
										error.AppendLine(e.Data);	
							        }
								}
							}
						};
						
						// stderr lines are collected and echoed but do not change result by
						// themselves.
						process.ErrorDataReceived += (sender, e) =>
						{
							if (e.Data == null)
							{
								try { if (errorWaitHandle!=null) errorWaitHandle.Set(); } catch { }
							}
							else
							{
								if (e.Data!="")
								{
									error.AppendLine(e.Data);
									uploaderMessage(e.Data);
								}
							}
						};
						
						// Set before the start so that anything clearing it can cancel the wait
						// loop below; the finally block resets it.
						SketchBase.IsBuilding = true;
						Visual.Micro.FileUtils.IOProcessUtils.ForThisOs(process.StartInfo);
						process.Start();
		
						// Both asynchronous reads begin straight after Start, so neither pipe can
						// fill and block the tool.
						process.BeginOutputReadLine();
						process.BeginErrorReadLine();
	
						DateTime startTime = DateTime.Now;
						bool ftimeOutExceeded = false;
						
						// Mono reports every process as not responding, so there only exit ends the wait.
						while (!process.HasExited && (process.Responding || System.IO.Path.DirectorySeparatorChar == '/')) 
						{
							// The timeout is measured from the moment the process started, not
							// from its last output.
							if ((DateTime.Now - startTime).TotalMilliseconds >= timeout) 
							{
								break;
							}
							// Pumps pending UI messages so the editor stays responsive and a
							// cancel can clear IsBuilding.
							Application.DoEvents();
							if (!SketchBase.IsBuilding) 
							{
							    break;
							}
						}
						// A tool still running here has hit the timeout or been cancelled; both
						// are reported as a timeout with result 1. The tool is ended before Close
						// releases the Process object, so it does not keep holding the port.
						if (!process.HasExited) ftimeOutExceeded = true;
						if (!ftimeOutExceeded)
						{
							result = process.ExitCode;
							try { process.Close(); } catch { }
						}
						else
						{
							try { process.Kill(); } catch { }
							try { process.Close(); } catch { }
							result = 1;
							// This reason is placed before the error text when the catch below
							// builds the final exception.
							uisptimeoutreason = "Upload timed out waiting for a response";
						}
						
						// Any stderr text together with a non-zero result gives a generic failure.
						if (!string.IsNullOrEmpty(error.ToString()))
						{
							if (result != 0)
							{
								exception = new RunnerException("The uploader process failed");
							}
						}
						// When stderr gave no exception, a failed run's stdout becomes the
						// exception text. If the output contains "TRACE " or "Received ", or has
						// no backslash, it is only posted to the uploader pane instead.
						if (!string.IsNullOrEmpty(output.ToString()))
						{
						    if (result != 0 && exception == null)
							{
								string outputText = output.ToString();
								string[] quietos = new string[] {"TRACE ", "Received "};
								bool supress = false;
								foreach (string s in quietos)
								{
									if (outputText.Contains(s)) supress = true;
								}
								if (!supress && (outputText.Contains(@"\") || outputText.Contains(@"\")) ) exception = new RunnerException(output.ToString());
								else
								    Editor.PostUploaderMessage(outputText);
							}
						}
						
						// On apparent success the text still goes through message, so a known
						// failure phrase sets exception, and the check below throws it.
						if (result == 0 && exception == null)
						{
							if (!string.IsNullOrEmpty(error.ToString()))
							{
								message(error.ToString());
							}
							if (!string.IsNullOrEmpty(output.ToString()))
							{
								message(output.ToString());
							}
						}
					}
				}
				if (exception != null)
				{
					throw exception;
				}
			}
			catch (Exception e)
			{
				// Every failure, including the one thrown just above, is rebuilt as a new
				// RunnerException from its message, with any timeout reason first.
				StringBuilder strError = new StringBuilder();
				if (!string.IsNullOrEmpty(uisptimeoutreason)) 
				{
					strError.AppendLine(uisptimeoutreason);
					strError.AppendLine("");
				}
				
				strError.AppendLine(e.Message);
				exception = new RunnerException(strError.ToString());
				throw exception;
			}
			finally
			{
				// Runs on success and failure alike, so no later wait loop starts out cancelled.
				SketchBase.IsBuilding = false;
			}
			// True only when the tool's exit code, or the outcome set above, is 0.
			return result == 0;
		}
		
		private void verboseMessage(string s)
		{
			if (Editor != null){
				Editor.PostUploaderMessage(s);	
			}
		}

		/// <summary>
		/// Reset at the start of each upload. message sets notFoundError when a line contains
		/// "Error", which is case-sensitive.
		/// </summary>
		internal bool firstErrorFound = false;
		internal bool secondErrorFound = false;
		internal bool notFoundError = false;
						
		/// <summary>
		/// Wrapper for callers that need a bool; it always returns true.
		/// </summary>
		public bool messagetask(string s) { message(s); return true; }

		/// <summary>
		/// Known phrases are checked in order and the first match sets exception with a friendlier
		/// text while keeping the original line. A later matching line replaces an earlier
		/// exception.
		/// </summary>
		public virtual void message(string s)
		{
			
			// A suppressed line becomes empty, so none of the phrase checks below can match it.
			if (!verbose && Visual.Micro.Utils.StringUtils.stringContainsOneOf(s, STRINGS_TO_SUPPRESS))
			{
				s = "";
			}

			lastMsg = s;
			if (s.IndexOf("Error") != -1)
			{
				notFoundError = true;
			}

			if (s.IndexOf("Garbage count exceeded") != -1)
			{
				exception = new RunnerException(
					"The upload ecountered garbage please try again\r\n\tThis might be caused by a fast loop hogging the cpu combined with serial output.\r\n\tAllowing the cpu time to work might be a solution.", s);
			}
			else if (s.IndexOf("Device is not responding") != -1)
			{
				exception = new RunnerException(
						"Device is not responding, check the right serial port is selected or RESET the board right before exporting", s);
			}
			else if ((s.IndexOf("Programmer is not responding") != -1) || (s.IndexOf("programmer is not responding") != -1) | (s.IndexOf("protocol error") != -1))
			{
					exception = new RunnerException(
							"Problem uploading to board.  See https://www.arduino.cc/en/Guide/Troubleshooting#upload for suggestions.", s);
			}
			else if (s.IndexOf("Expected signature") != -1)
			{
					exception = new RunnerException(
							"Wrong microcontroller found.  Did you select the right board from the Tools > Board menu?", s);
			}
		}
		
		/// <summary>
		/// No uploader here asks for authorization; getAuthorizationKey correspondingly returns
		/// null.
		/// </summary>
		public bool requiresAuthorization()
		{
			return false;
		}

		public string getAuthorizationKey()
		{
			return null;
		}

		/// <summary>
		/// Implemented by each concrete uploader; the helpers above are the building blocks they
		/// use.
		/// </summary>
		public abstract bool uploadUsingPreferences(string buildPath, string className, bool verbose, bool ProgrammerUploadUsing, string mcuProgrammerOverrideName);

		public abstract bool burnBootloader(Visual.Micro.TorneZaAPI.Board targetBoard, string programmerName);
	}
}
