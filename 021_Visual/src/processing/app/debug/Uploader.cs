/*
 * Uploads compiled code to a board by running an external command-line tool and turning its output
 * into success or a RunnerException. Subclasses implement the two abstract operations and call
 * executeUploadCommand. That method runs the tool with a timeout, collects standard output and
 * error asynchronously, and stores any failure in the shared exception field. On a clean exit the
 * text goes through message, which blanks known noise and maps recognised error phrases to
 * readable RunnerException messages. emitResetPulse and flushSerialBuffer prepare the serial port
 * first. Everything reads the board preferences through Editor, so Editor must be set before any
 * of these run.
 */
namespace processing.app.debug {
	using System;
	using System.Collections.Generic;
	using System.Collections;
	using System.Diagnostics;
	using System.IO;
	using System.Text;
	using Visual.Micro;
	using System.IO.Ports;
	using System.Threading;
	using Visual.Micro.Utils;

	public abstract class Uploader : MessageConsumer{
		internal const string BUGS_URL = "https://developer.berlios.de/bugs/?group_id=3590";
		internal static readonly string SUPER_BADNESS = "Unknown upload error";

		private static List<string> STRINGS_TO_SUPPRESS;
		private static List<string> AVRDUDE_PROBLEMS;

		public Uploader() {
			// The lists are static, so every construction replaces them and all instances share
			// whatever the newest constructor built.
			STRINGS_TO_SUPPRESS = new List<string>() { 
				"Connecting to programmer:",
				"Found programmer: Id = \"CATERIN\"; type = S",
				"Software Version = 1.0; No Hardware Version given.",
				"Programmer supports auto addr increment.",
				"Programmer supports buffered memory access with buffersize=128 bytes.",
				"Programmer supports the following devices:",
				"Device code: 0x44",
			};
			AVRDUDE_PROBLEMS = new List<string>() {
				"Programmer is not responding",
				"programmer is not responding",
				"protocol error",
				"avrdude: ser_open(): can't open device",
				"avrdude: ser_drain(): read error",
				"avrdude: ser_send(): write error",
				"avrdude: error: buffered memory access not supported."
			};
		}

		/// <summary>
		/// When true, both command runners pass the process to LibShared.AdjustProcessForArduino
		/// before starting it. A false return from that call only posts a status message, and the
		/// process is still started.
		/// </summary>
		public bool MustSetWinPathForCommand = false;
		/// <summary>
		/// Controls whether commands and output are posted as status messages, and turns off the
		/// blanking of noise lines in message.
		/// </summary>
		internal bool verbose = false;

		/// <summary>
		/// Holds the failure of the current upload. executeUploadCommand clears it on entry and
		/// sets it from tool output, from message, or from a caught exception.
		/// </summary>
		internal RunnerException exception;

		public abstract bool uploadUsingPreferences(string buildPath, string className, bool verbose, bool ProgrammerUploadUsing, string mcuProgrammerOverrideName);

		public abstract bool burnBootloader(Board targetBoard, string programmerName);

		/// <summary>
		/// Edtor Process
		/// </summary>
		internal SketchEditor Editor;

		/// <summary>
		/// Something occured that prevented us from having a valid upload
		/// </summary>
		internal bool firstErrorFound = false;
		internal bool secondErrorFound = false;
		/// <summary>
		/// Set when message sees the text "Error". It stays true until the next
		/// executeUploadCommand resets it, so each later message call rebuilds the not-connected
		/// exception.
		/// </summary>
		internal bool notFoundError = false;

		/// <summary>
		/// Read live from the selected board each time; a null Editor or SelectedBoard makes this
		/// throw.
		/// </summary>
		internal bool ignoreSerial{
			get{
				return this.Editor.SelectedBoard.ignoreSerialDuringUpload;
			}
		}

		public string uploadedMessageExtra = "";
		/// <summary>
		/// Keeps the last text given to message after suppression, so a blanked noise line is
		/// stored as an empty string.
		/// </summary>
		private string lastMsg = "";


		/// <summary>
		/// Emit reset of microcontroller board to ready it to receive new code
		/// </summary>
		/// <returns></returns>
		internal bool emitResetPulse(string PortName){
			Board board=this.Editor.getBoardPreferences();
			try{
				if (verbose) this.verboseMessage("Serial reset");
				// The port is written into the same board object before the pattern is expanded
				// against it, so the expanded reset command sees the chosen port.
				board.put("serial.port", PortName);
				string patternCommand = board.get("tools.maplereset.pattern");

				List<string> finalCommandParameters = new List<string>();
				finalCommandParameters.Clear();
				finalCommandParameters.InsertRange(0, CompilerStringReplacer.formatAndSplit(patternCommand, board, true));
				
				string resultSTD="";
				string resultERR="";
				// The outputs are only logged. Any exception is swallowed and the method returns
				// true whatever happened.
				executeCommandPrefs(finalCommandParameters,out resultSTD, out resultERR);
				if (verbose){
					if (!string.IsNullOrEmpty(resultSTD))this.verboseMessage(resultSTD);
					if (!string.IsNullOrEmpty(resultERR))this.verboseMessage(resultERR);
				}
			}catch(Exception){
				
			}
			return true;
		}

		/// <summary>
		/// Drops DTR and RTS, waits, raises them again, then closes the port and optionally waits
		/// once more. Any failure outside the inner catches, such as opening a missing or busy
		/// port, is rethrown as a RunnerException carrying the original message.
		/// </summary>
		protected internal virtual void flushSerialBuffer(string PortName){
			//if an ignore serial setting is found then do nothing here
			if (this.ignoreSerial) return;

			Board board=this.Editor.getBoardPreferences();
			//setup a serial port to empty the buffer
			try{
				if (verbose) this.verboseMessage("Flushing the serial port");

				SerialPort portToFlush = new System.IO.Ports.SerialPort(PortName);

				string sleepValue;
				int sleepLength = 0;

				portToFlush.Open();
				try{
					portToFlush.DiscardInBuffer();
					portToFlush.DiscardOutBuffer();
				}
				catch { 	}

				portToFlush.DtrEnable = false;
				portToFlush.RtsEnable = false;

				//IDEBUS-75 allow pre flush of serial port with time delay
				try{
					sleepValue=this.Editor.getBoardPreferences().get("vm.upload.sleep.before.close.flush");
					// A blank setting means 100 ms. If the text does not parse, TryParse sets
					// sleepLength to 0, so the preset 5 is lost and no sleep happens. For example
					// "abc" gives 0, and "-20" also skips the sleep.
					if (sleepValue == "") sleepValue = "100";
					if (sleepValue != ""){
						sleepLength = 5;
						//try to get a parsable time sleep value
						int.TryParse(sleepValue, out sleepLength);
						//sleep for the required number of milliseconds
						if (sleepLength > 0) System.Threading.Thread.Sleep(new TimeSpan(0, 0, 0, 0, sleepLength));
					}
				}catch{}

				portToFlush.DtrEnable = true;
				portToFlush.RtsEnable = true;

				portToFlush.Close();
				portToFlush.Dispose();

				//IDEBUS-75 allow post flush of serial port with time delay
				try{
					// Unlike the pre-close delay, a blank value here means no delay. For example
					// "250" sleeps 250 ms after the port has been closed.
					sleepValue=this.Editor.getBoardPreferences().get("vm.upload.sleep.after.close.flush");
					if (sleepValue != ""){
						sleepLength = 5;
						//try to get a parsable time sleep value
						int.TryParse(sleepValue, out sleepLength);
						//sleep for the required number of milliseconds
						if (sleepLength > 0) System.Threading.Thread.Sleep(new TimeSpan(0, 0, 0, 0, sleepLength));
					}
				}catch{}

			}catch(System.Exception e){
				//closing the stream did not work properly
				throw new RunnerException(e.Message);
			}
		}

		/// <summary>
		/// The first element is the program and the rest are joined with single spaces as
		/// arguments, with environment variables expanded in both. Only standard output is kept,
		/// and only when the exit code is 0. A non-zero exit or any exception, including an empty
		/// collection failing at index 0, returns false with text in sOutputError.
		/// </summary>
		public virtual bool executeCommandPrefs(ICollection commandPrefs, out string sOuputStd, out string sOutputError){
			sOuputStd = "";
			sOutputError = "";

			int result = 0; // pre-initialized to quiet a warning
			string wd = Environment.CurrentDirectory;
			string slash = Path.DirectorySeparatorChar.ToString();

			string workingDirectory = wd + slash;

			try{
				string[] commandDownloader = new string[commandPrefs.Count];
				commandPrefs.CopyTo(commandDownloader, 0);

				if (verbose){
					string concatenated = string.Join(" ", commandDownloader);
					this.Editor.PostStatusNotificationMessage(concatenated);
				}

				Process p = new Process();

				p.StartInfo.CreateNoWindow = true;
				p.StartInfo.FileName = Environment.ExpandEnvironmentVariables(commandDownloader[0]);
				p.StartInfo.Arguments = Environment.ExpandEnvironmentVariables(string.Join(" ", commandDownloader, 1, commandDownloader.Length - 1));
				p.StartInfo.UseShellExecute = false;
				p.StartInfo.RedirectStandardOutput = true;

				if (this.MustSetWinPathForCommand)
				{
					if (!LibShared.AdjustProcessForArduino(this.Editor.getBoardPreferences(), p)) this.Editor.PostStatusNotificationMessage("Unable to set win path for uploader: " + p.StartInfo.FileName);
				}

				p.Start();
				// Standard output is read to the end before WaitForExit, so a child that fills the
				// pipe is not left waiting for a reader.
				string standardOutput = p.StandardOutput.ReadToEnd();
				p.WaitForExit();
				result = p.ExitCode;

				if (result != 0) {
					sOutputError = "Error running command of preferences";
					return false;
				}

				sOuputStd = standardOutput;

			} catch (Exception e) {
				sOutputError = "Command error: " + e.ToString();
				return false;
			}

			return true;
		}


		protected internal virtual bool executeCommand(string cmd, string wdir){
			try
            {
				// Starts the command without waiting or capturing output; the only failure signal
				// is the wrapped exception.
				Process.Start(cmd);
			}catch(Exception e){
				throw new Exception("Unable to run: " + cmd,e);
			}
			return true;
		}


		protected internal virtual bool executeShellCommand(string cmd, string wdir)
        {
			try{
				// The text goes to cmd.exe verbatim as its argument string, and the call returns
				// as soon as the shell has started.
				Process.Start("cmd.exe", cmd);
			}catch(Exception e){
				throw new Exception("Unable to run windows shell process for: " + cmd, e);
			}
			return true;
		}



		protected internal bool executeUploadCommand(ICollection commandDownloader)
        {
			// An empty working path leaves WorkingDirectory unset, so the tool inherits the
			// current directory.
			return executeUploadCommand(commandDownloader, "");
		}


		/// <summary>
		/// Returns true only for exit code 0. Failures that produce text are thrown as
		/// RunnerException. A non-zero exit with no output on either stream returns false.
		/// </summary>
		protected internal virtual bool executeUploadCommand(ICollection commandDownloader, string workingPath){

			firstErrorFound = false;
			secondErrorFound = false;
			notFoundError = false;
			exception = null;

			int result = 0; // pre-initialized to quiet a warning
			string lblError = "";
			string wd = Environment.CurrentDirectory;
			string slash = Path.DirectorySeparatorChar.ToString();
			string workingDirectory = wd + slash;

			try{
				string[] commandParts = new string[commandDownloader.Count];
				commandDownloader.CopyTo(commandParts, 0);

				int timeout = 0;
				// A missing, unparsable or non-positive upload.timeout falls back to 95000 ms. The
				// same value bounds each of the three waits below one after another, so the worst
				// case is about three times that.
				int.TryParse(this.Editor.getBoardPreferences().get("upload.timeout"), out timeout);
				if (!(timeout > 0)) timeout = 95000;

				using (Process process = new Process()){

					process.StartInfo.FileName = Environment.ExpandEnvironmentVariables(commandParts[0].Trim().Replace("\"", "").Replace("/", "\\"));
					if (commandParts.Length > 1) process.StartInfo.Arguments = Environment.ExpandEnvironmentVariables(string.Join(" ", commandParts, 1, commandParts.Length - 1));
					if (verbose){
						this.Editor.PostStatusNotificationMessage(process.StartInfo.FileName + " " + process.StartInfo.Arguments);
					}

					if (this.MustSetWinPathForCommand)
					{
						if (!LibShared.AdjustProcessForArduino(this.Editor.getBoardPreferences(), process)) this.Editor.PostStatusNotificationMessage("Unable to set win path for uplaoder: " + process.StartInfo.FileName);
					}
					
					//IDEBUS-54
					Visual.Micro.FileUtils.IOProcessUtils.SetOpSysPrefs(process, this.Editor.getBoardPreferences());

					// These StartInfo settings are assigned after SetOpSysPrefs, so they override
					// any values that call gave the same properties.
					process.StartInfo.CreateNoWindow = true;

					process.StartInfo.UseShellExecute = false;
					process.StartInfo.RedirectStandardOutput = true;
					process.StartInfo.RedirectStandardError = true;

					if (!string.IsNullOrEmpty(workingPath)) process.StartInfo.WorkingDirectory = workingPath;

					var output = new StringBuilder();
					var error = new StringBuilder();

					DataReceivedEventHandler outputEventHandler = null;
					using (var outputWaitHandle = new AutoResetEvent(false))
					{
						outputEventHandler = (sender, e) =>
						{
							// A null Data marks the end of the stream. Setting the handle tells
							// the waiting thread that all output lines have been appended.
							if (e.Data == null)
							{                                
								try
								{
									if(outputWaitHandle!=null)outputWaitHandle.Set();                                    
								}
								catch
								{
								}
							}
							else
							{
								output.AppendLine(e.Data);
							}
						};

						DataReceivedEventHandler errorEventHandler = null;
						using (var errorWaitHandle = new AutoResetEvent(false))
						{
							errorEventHandler = (sender, e) =>
							{
								if (e.Data == null)
								{
									try
									{
										if(errorWaitHandle!=null)errorWaitHandle.Set();                                    
									}
									catch
									{
										
									}
								}
								else
								{
									error.AppendLine(e.Data);                                    
								}
							};

							process.OutputDataReceived += outputEventHandler;
							process.ErrorDataReceived += errorEventHandler;
							
							process.Start();
							process.BeginOutputReadLine();
							process.BeginErrorReadLine();

							// Exit alone is not enough, because asynchronous reads may still be
							// delivering lines. Both end-of-stream handles must fire before
							// ExitCode is read. If any wait times out, the process is killed and
							// result is forced to 1.
							if (process.WaitForExit(timeout) && outputWaitHandle.WaitOne(timeout) && errorWaitHandle.WaitOne(timeout))
							{
								// Process completed. Check process.ExitCode here.
								result = process.ExitCode;
								process.Close();
							}
							else
							{
								// Timed out.
								try { process.Kill(); } catch { }
								process.Close();
								result = 1;
								lblError="Upload timed out waiting for a response";
							}

							// On failure, error text takes priority for the exception. If both
							// streams have text, stdout is only posted: exit 2 with stderr "x" and
							// stdout "y" throws "x" and posts "y".
							if (!string.IsNullOrEmpty(error.ToString()))
							{
								if (result != 0)
								{
									exception = new RunnerException(error.ToString());
								}
							}
							if (!string.IsNullOrEmpty(output.ToString()))
							{
								if (result != 0 && exception == null)
                                    exception = new RunnerException(output.ToString());
								else if (result != 0)
									this.Editor.PostStatusNotificationMessage(output.ToString());
							}

							// Only a clean exit routes text through message. message can still set
							// exception from a recognised phrase, and that exception is thrown
							// below despite exit code 0.
							if (result == 0 && exception == null)
							{
								// there was no upload failure or exception above
								if (!string.IsNullOrEmpty(error.ToString()))
								{
									message(error.ToString());
									this.Editor.PostStatusNotificationMessage(error.ToString());
								}
								if (!string.IsNullOrEmpty(output.ToString()))
								{
									this.message(output.ToString());
									this.Editor.PostStatusNotificationMessage(output.ToString());
								}
							}

						}
					}
				}

				if (exception != null)
				{
					throw exception;
				}

			}


			catch (Exception e) {
				// Every exception from the block, including one thrown deliberately above, is
				// replaced by a new RunnerException that keeps only the message text plus any
				// timeout note.
				var sb = new StringBuilder();
				sb.Append(e.Message);
				if (!string.IsNullOrEmpty(lblError))
                {
					sb.AppendLine();
					sb.AppendLine(lblError);
                }
				exception = new RunnerException(sb.ToString());
				throw exception;
			}

			return (result == 0);
		}

		private void verboseMessage(string s)
		{
			// Messages are dropped silently when no editor is attached.
			if (this.Editor!=null){
				this.Editor.PostUploaderMessage(s);
			}
		}

		/// <summary>
		/// ok Arduino 24 has a harsh mode where these are all cumultative problems, so they are now retired
		/// </summary>
		/// <param name="s"></param>
		public virtual void message(string s){

			// Blanked text still passes through the checks below, but an empty string matches none
			// of them.
			if (!verbose && StringUtils.stringContainsOneOf(s, STRINGS_TO_SUPPRESS)) {
				s = "";
			}

			lastMsg = s;

			// The match is case sensitive and is tested first. Because the flag persists, it
			// outranks every specific case below: "Error: Expected signature" yields the
			// not-connected message, not the wrong-microcontroller one.
			if (s.IndexOf("Error")!=-1){
				notFoundError = true;
			}

			if (notFoundError){
				exception = new RunnerException("the selected port does not exist, your board is not connected or a connection error was encountered",s);
			}else if (s.IndexOf("Garbage count exceeded") != -1) {
				exception = new RunnerException("The upload ecountered garbage please try again\r\n\tThis might be caused by a fast loop hogging the cpu combined with serial output.\r\n\tAllowing the cpu time to work might be a solution.",s);
			} else if(s.IndexOf("Device is not responding")!=-1){
				exception = new RunnerException("Device is not responding, check the right serial port is selected or RESET the board right before exporting",s);
			} else if (s.IndexOf("Programmer is not responding")!=-1 || s.IndexOf("programmer is not responding")!=-1 || s.IndexOf("protocol error")!=-1){
				exception = new RunnerException("Problem uploading to board.  See http://www.arduino.cc/en/Guide/Troubleshooting#upload for suggestions.",s);
			} else if (s.IndexOf("Expected signature") != -1) {
				exception = new RunnerException("Wrong microcontroller found.  Did you select the right board from the Tools > Board menu?",s);
			}
		}

		/// <summary>
		/// Always false; subclasses cannot change it because the method is not virtual.
		/// </summary>
		public bool requiresAuthorization()
		{
			return false;
		}

		/// <summary>
		/// Always null, in line with requiresAuthorization returning false.
		/// </summary>
		public string getAuthorizationKey()
		{
			return null;
		}
	}
}
