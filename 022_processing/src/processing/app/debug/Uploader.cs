/*
 * Base class for uploaders that run external command-line tools and turn their output into errors.
 * executeUploadCommand starts the upload tool and reads stdout or stderr, depending on the board
 * preference upload.errors_standard_output. It then feeds that text to message, which records the
 * last text and may set the shared exception field. After the tool exits, a stored exception or a
 * nonzero exit code is thrown as a RunnerException. emitResetPulse and flushSerialBuffer prepare
 * the serial port using board preferences, and executeCommandPrefs runs a preference-built command
 * and returns its stdout. Subclasses supply uploadUsingPreferences and burnBootloader.
 */
using System;
using System.Collections;
using System.Diagnostics;
using System.IO;
using System.Collections.Generic;
using Visual.Micro.Utils;
using System.IO.Ports;
using System.Threading;

namespace processing.app.debug
{
	public abstract class Uploader : MessageConsumer
	{
		internal const string BUGS_URL = "https://developer.berlios.de/bugs/?group_id=3590";
		internal static readonly string SUPER_BADNESS = "Unknown upload error";
		
		/// <summary>
		/// Static, so every new instance rebuilds these lists for all instances.
		/// </summary>
		private static List<string> STRINGS_TO_SUPPRESS;
		private static List<string> AVRDUDE_PROBLEMS;
		public string uploadedMessageExtra = "";
		internal RunnerException exception;
		internal bool verbose = false;
		internal SketchEditor Editor;

		/// <summary>
		/// Cleared at the start of each executeUploadCommand. notFoundError is then set by message
		/// when the text contains "Error".
		/// </summary>
		internal bool firstErrorFound;
		internal bool secondErrorFound;
		internal bool notFoundError;
		/// <summary>
		/// The last text given to message. A nonzero exit code uses it as the exception text, and
		/// when it is empty SUPER_BADNESS is used instead.
		/// </summary>
		private string lastMsg = "";

		public Uploader()
		{
			STRINGS_TO_SUPPRESS = new List<string>
			{
					"Connecting to programmer:",
					"Found programmer: Id = \"CATERIN\"; type = S",
					"Software Version = 1.0; No Hardware Version given.",
					"Programmer supports auto addr increment.",
					"Programmer supports buffered memory access with buffersize=128 bytes.",
					"Programmer supports the following devices:",
					"Device code: 0x44",
			};

			AVRDUDE_PROBLEMS = new List<string>
			{
					"Programmer is not responding",
					"programmer is not responding",
					"protocol error",
					"avrdude: ser_open(): can't open device",
					"avrdude: ser_drain(): read error",
					"avrdude: ser_send(): write error",
					"avrdude: error: buffered memory access not supported.",
			};

		}
		
		internal bool ignoreSerial
		{
			get
			{
				return Editor.SelectedBoard.ignoreSerialDuringUpload;
			}
		}
		
		/// <summary>
		/// Points the board preference serial.port at PortName, builds a command from
		/// tools.maplereset.pattern and runs it. Every failure is swallowed, and the result is true
		/// in every case.
		/// </summary>
		internal bool emitResetPulse(string PortName)
		{
			Board boardPreferences = Editor.getBoardPreferences();
			try
			{
				if (verbose) verboseMessage("Serial reset");
				boardPreferences.put("serial.port", PortName);
				string r = boardPreferences.get("tools.maplereset.pattern");
				List<string> list = new List<string>();
				list.Clear();
				// The first item of the expanded list becomes the program that executeCommandPrefs
				// starts, and the rest become its arguments.
				list.InsertRange(0, CompilerStringReplacer.formatAndSplit(r, boardPreferences, true));

				string s = "";
				string se = "";
				executeCommandPrefs(list, out s, out se);
				if (verbose)
				{
					if (!string.IsNullOrEmpty(s)) verboseMessage(s);
					if (!string.IsNullOrEmpty(se)) verboseMessage(se);
				}
			}
			catch (Exception)
			{
			}
			return true;
		}

		internal protected virtual void flushSerialBuffer(string PortName)
		{
			// Does nothing for boards that ignore serial during upload. Otherwise it opens the
			// port with DTR and RTS low, discards both buffers, raises DTR and RTS, waits, closes
			// the port and waits again.
			if (ignoreSerial) return;

			Board boardPreferences = Editor.getBoardPreferences();
			try
			{
				if (verbose) verboseMessage("Flushing the serial port");

				SerialPort sp = new SerialPort(PortName);
				sp.DtrEnable = false;
				sp.RtsEnable = false;
				sp.Open();
				
				try
				{
					sp.DiscardInBuffer();
					sp.DiscardOutBuffer();
				}
				catch{}
				sp.DtrEnable = true;
				sp.RtsEnable = true;
				try
				{
					string ss = Editor.getBoardPreferences().get("vm.upload.sleep.before.close.flush");
					// An empty before-close setting becomes 100 ms, but the after-close wait has
					// no default and is skipped when empty. TryParse sets sleepFor to 0 on bad
					// text, so "abc" means no wait rather than 5.
					if (ss == "") ss = "100";
					if (ss != "")
					{
						int sleepFor = 5;
						int.TryParse(ss, out sleepFor);
						if (sleepFor > 0) Thread.Sleep(new TimeSpan(0, 0, 0, 0, sleepFor));
					}
				}
				catch{}
				sp.Close();
				sp.Dispose();
				
				try
				{
					string ss = Editor.getBoardPreferences().get("vm.upload.sleep.after.close.flush");
					if (ss != "")
					{
						int sleepFor = 5;
						int.TryParse(ss, out sleepFor);
						if (sleepFor > 0) Thread.Sleep(new TimeSpan(0, 0, 0, 0, sleepFor));
					}
				}
				catch{}

			}
			catch (Exception e)
			{
				// Only failures outside the inner try blocks, such as opening the port, reach here
				// and are rethrown as RunnerException.
				throw new RunnerException(e.Message);
			}
		}

		/// <summary>
		/// A nonzero exit code returns false with a generic message, and stdout is then not returned.
		/// Stdout is read to the end before waiting for the process to exit.
		/// </summary>
		public virtual bool executeCommandPrefs(ICollection commandPrefs, out string sOuputStd, out string sOutputError)
		{
			sOuputStd = "";
			sOutputError = "";
			int result = 0;
			string wd = Environment.CurrentDirectory;
			string owd = wd + Path.DirectorySeparatorChar;
			try
			{
				string[] cmdArray = new string[commandPrefs.Count];
				commandPrefs.CopyTo(cmdArray, 0);
				if (verbose)
				{
					string verboseString = string.Join(" ", cmdArray);
					Editor.PostStatusNotificationMessage(verboseString);
				}

				Process process = new Process();
				process.StartInfo.CreateNoWindow = true;
				process.StartInfo.FileName = cmdArray[0];
				// The remaining items are joined with single spaces, with no quoting added.
				process.StartInfo.Arguments = string.Join(" ", cmdArray, 1, cmdArray.Length - 1);
				process.StartInfo.UseShellExecute = false;
				process.StartInfo.RedirectStandardOutput = true;

				process.Start();
				string stdOut = process.StandardOutput.ReadToEnd();
				process.WaitForExit();
				result = process.ExitCode;
				if (result != 0)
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

		protected internal virtual bool executeCommand(string cmd, string wdir)
		{
			try
			{
				Process.Start(cmd);
			}
			catch (Exception e)
			{
				throw new Exception("Unable to run: " + cmd, e);
			}
			return true;
		}

		protected internal virtual bool executeShellCommand(string cmd, string wdir)
		{
			try
			{
				Process.Start("cmd.exe", cmd);
			}
			catch (Exception e)
			{
				throw new Exception("Unable to run windows shell process for: " + cmd, e);
			}
			return true;
		}

		/// <summary>
		/// Redirects just one stream: stdout when upload.errors_standard_output is "true",
		/// otherwise stderr. The whole stream is read to its end and passed to message in a single
		/// call.
		/// </summary>
		protected internal virtual bool executeUploadCommand(ICollection commandDownloader)
		{
			firstErrorFound = false;
			secondErrorFound = false;
			notFoundError = false;

			int result = 0;
			string wd = Environment.CurrentDirectory;
			string owd = wd + Path.DirectorySeparatorChar;
			try
			{
				string[] cmdArray = new string[commandDownloader.Count];
				commandDownloader.CopyTo(cmdArray, 0);
				if (verbose)
				{
					string verboseString = string.Join(" ", cmdArray);
					Editor.PostStatusNotificationMessage(verboseString);
				}

				Process process = new Process();
				process.StartInfo.CreateNoWindow = true;
				process.StartInfo.FileName = cmdArray[0];
				process.StartInfo.Arguments = string.Join(" ", cmdArray, 1, cmdArray.Length - 1);
				process.StartInfo.UseShellExecute = false;
				if (Editor.getBoardPreferences().get("upload.errors_standard_output") == "true")
				{
					process.StartInfo.RedirectStandardOutput = true;
				}
				else
				{
					process.StartInfo.RedirectStandardError = true;
				}
				process.Start();

				if (Editor.getBoardPreferences().get("upload.errors_standard_output") == "true")
				{
					message(process.StandardOutput.ReadToEnd());
				}
				else
				{
					message(process.StandardError.ReadToEnd());
				}
				process.WaitForExit();
				result = process.ExitCode;
				// message may have set exception while the output was processed. Here it is thrown
				// without a stack trace.
				if (exception != null)
				{
					exception.hideStackTrace();
					throw exception;
				}
			}
			catch (Exception e)
			{
				exception = new RunnerException(e.Message);
				string message = e.Message;
				// A RunnerException is not written to the error stream again, and any other
				// exception is printed with its stack trace. In both cases exception is set and
				// then thrown right after.
				if (!(message != null
					 && message.IndexOf("uisp: not found") != -1
					 && message.IndexOf("avrdude: not found") != -1))
				{
					if (!(e is RunnerException))
					{
						SupportClass.WriteStackTrace(e, Console.Error);
					}
					result = -1;
				}
			}
			if (exception != null) throw exception;
			// A failing exit code that message did not classify is reported with the last output
			// text.
			if (result != 0)
			{
				if (lastMsg == "")
					lastMsg = SUPER_BADNESS;

				exception = new RunnerException(lastMsg);
				throw exception;
			}
			return result == 0;
		}

		private void verboseMessage(string s)
		{
			if (Editor != null)
				Editor.PostUploaderMessage(s);
		}

		/// <summary>
		/// Unless verbose, text containing any suppressed phrase is blanked. Branches are tested in
		/// order and the first match sets exception. Text containing "Error" only raises
		/// notFoundError, so a later call without "Error" then reports the missing serial port.
		/// Only the first three AVRDUDE_PROBLEMS entries are matched here.
		/// </summary>
		public virtual void message(string s)
		{
			if (!verbose && StringUtils.stringContainsOneOf(s, STRINGS_TO_SUPPRESS))
				s = "";
			lastMsg = s;

			Console.Error.Write(s);

			if (!(s.IndexOf("Error") == -1))
			{
				notFoundError = true;
			}
			else if( notFoundError)
			{
				exception = new RunnerException("the selected serial port " + s + " does not exist or your board is not connected", s);
			}
			else if (s.IndexOf("Garbage count exceeded") != -1)
			{
				exception = new RunnerException("The upload ecountered garbage please try again\r\n\tThis might be caused by a fast loop hogging the cpu combined with serial output.\r\n\tAllowing the cpu time to work might be a solution.", s);
			}
			else if (s.IndexOf("Device is not responding") != -1)
			{
				exception = new RunnerException("Device is not responding, check the right serial port is selected or RESET the board right before exporting", s);
			}
			else if (s.IndexOf(AVRDUDE_PROBLEMS[0]) != -1
			|| s.IndexOf(AVRDUDE_PROBLEMS[1]) != -1
			|| s.IndexOf(AVRDUDE_PROBLEMS[2]) != -1)
			{
				exception = new RunnerException("Problem uploading to board.  See http://www.arduino.cc/en/Guide/Troubleshooting#upload for suggestions.", s);
			}
			else if (s.IndexOf("Expected signature") != -1)
			{
				exception = new RunnerException("Wrong microcontroller found.  Did you select the right board from the Tools > Board menu?", s);
			}
		}

		/// <summary>
		/// Fixed answers: no authorization is required and no key is given.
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
		/// Implemented by each concrete uploader, and each may use the helpers above to run its
		/// tools.
		/// </summary>
		public abstract bool uploadUsingPreferences(string buildPath, string className, bool verbose, bool ProgrammerUploadUsing, string mcuProgrammerOverrideName);
		public abstract bool burnBootloader(Board targetBoard, string programmerName);
	}
}
