/*
 * Uploads a compiled sketch's hex file to an AVR board, and burns bootloaders and fuses, by
 * building avrdude or platform tool command lines from board, programmer and tool preferences.
 * uploadUsingPreferences picks a path: through the bootloader, through the editor's selected
 * programmer, or through a programmer named by a package prefix. uploadViaBootloader may first
 * touch the serial port at 1200 baud, wait for the USB port to re-enumerate and run a reset tool
 * before it uploads. Each path ends in executeUploadCommand, called directly for expanded tool
 * patterns or through avrdude(), which prepends the executable, the verbosity flags and the -p
 * part flag. verbose and uploadedMessageExtra are instance state that the upload methods set and
 * later steps read.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.IO.Ports;
using System.Linq;
using System.Threading;
using Microsoft.Win32;
using processing.app.debug;
using Visual.Micro.Utils;

namespace processing.app
{
	/// <summary>
	/// Programmers keyed by name; the value type carries a name, a description and a property list.
	/// </summary>
	public class MCUProgrammers : Dictionary<string,MCUProgrammer>
	{
		private List<MCUProgrammer> _programmerList;

		/// <summary>
		/// Builds a new list from Values on every read, so callers get a snapshot and IndexOf pays
		/// a full copy per call.
		/// </summary>
		public List<MCUProgrammer> ProgrammerList => Values.Cast<MCUProgrammer>().ToList();

		/// <summary>
		/// Returns the zero-based position of the first programmer whose Name equals name, in the
		/// order Values enumerates, or -1 when none matches or the map is empty.
		/// </summary>
		public int IndexOf(string name) {

			int count=0;
			foreach (var p in ProgrammerList) {
				if (p.Name==name) return count;
				count++;
			}
			return -1;
		}
	}
	
	/// <summary>
	/// Programmer entry that exposes its name and description through read-only properties and
	/// extends the preferences map.
	/// </summary>
	public class MCUProgrammer : MCUPreferencesMap  {
		public string ToString => _txt.ToString();

		public string Desc => _Desc;

		public string Name => this._Name;


		private string _Name = "";
		private string _Desc = "";

		private List<string> _Src;
		private StringWriter _txt;


		public SortedList Properties; 
	} // class MCUProgrammer
} // package

namespace processing.app.debug
{
	/// <summary>
	/// Uploader for AVR boards; every method reads the current board through Editor and reports
	/// progress through the editor's message methods.
	/// </summary>
	public class AvrdudeUploader : Uploader
	{
		/// <summary>
		/// bootloader.path values that mark a board with a USB bootloader; they trigger the port
		/// touch before upload and the wait for the port to return after it.
		/// </summary>
		private static string[] USB_BootloaderTypes = new string[] { "caterina-LilyPadUSB", "caterina", "caterina-Arduino_Robot" };

		/// <summary>
		/// Shared by every touchSerialPort call and set back to null once the port is closed.
		/// </summary>
		private static SerialPort sp_touch;

		public AvrdudeUploader(SketchEditor Editor) => this.Editor = Editor;

		/// <summary>
		/// Resolves which upload method to use and returns the success of the avrdude run, or of
		/// the bootloader upload.
		/// </summary>
		public override bool uploadUsingPreferences(string buildPath, string className, bool verbose, bool ProgrammerUploadUsing, string mcuProgrammerOverrideName)
		{
			MCUPreferencesMap programmerPrefs=null;
			this.verbose=verbose;
			Board IDE = Editor.getBoardPreferences();
			string upload_using = IDE.get("upload.using");
			// An override name replaces upload.using and its programmer entry is taken from the
			// target platform only when ProgrammerUploadUsing is also true; otherwise the override
			// is ignored.
			if (mcuProgrammerOverrideName != "" && ProgrammerUploadUsing) {
				upload_using = mcuProgrammerOverrideName;
				programmerPrefs = IDE.TargetPlatform.Programmers[mcuProgrammerOverrideName];
			}

			// Falls back from the board value to the global preference and then to "bootloader".
			if (upload_using == "")
			{
				upload_using = SketchBase.Preferences.get("upload.using");
				if (upload_using == "") upload_using = "bootloader";
			}
			// User has not selected a programmer or bootloader
			if (upload_using.Equals("bootloader"))
			{
				return uploadViaBootloader(buildPath, className,verbose);
			} 

			// Skipped when the override already supplied programmer preferences.
			if (programmerPrefs==null){
				if (upload_using.IndexOf(":") == -1) // Use IDE's selected programmer
				{
					programmerPrefs = Editor.SelectedBoard.Programmer;
				}
				else // Use board's selected programmer
				{
					// For a value such as "pkg:isp" the text before the colon ("pkg") is the key
					// looked up in the platform's Programmers and the text after it ("isp")
					// becomes upload_using for the command builder.
					var platformname = upload_using.Substring(0, upload_using.IndexOf(':'));
					programmerPrefs = IDE.TargetPlatform.Programmers[platformname];
					upload_using = upload_using.Substring(upload_using.IndexOf(':') + 1);
				}
			}
			// The hex file flag goes last, after the programmer's protocol, port, speed, force and
			// delay flags.
			List<string> progCommands = getProgrammerCommands(programmerPrefs, upload_using);

				progCommands.Add("-Uflash:w:\"" + buildPath + Path.DirectorySeparatorChar + className + ".hex\":i");

				return avrdude(progCommands);
		}

		/// <summary>
		/// Opens the named port at the given baud rate with DTR enabled, writes a short text and
		/// closes it; opening and closing at 1200 baud is the usual signal for USB bootloader
		/// boards to reset into their bootloader.
		/// </summary>
		private static bool touchSerialPort(string iname, int irate)
		{
			try
			{
				string[] portNames = SerialPort.GetPortNames();
				// Any failure setting the port name, opening or writing returns false; the finally
				// block still closes and disposes the port first.
				sp_touch = new SerialPort();
				try
				{
					sp_touch.PortName = iname;
					sp_touch.BaudRate = irate;
					if (sp_touch.IsOpen) sp_touch.Close();
					sp_touch.DtrEnable = true;
					sp_touch.Open();
					sp_touch.WriteTimeout = 2000;
					sp_touch.ReadTimeout = 2000;
					sp_touch.Write("tap");
				}
				catch(Exception)
				{
					return false;
				}
				finally
				{
					if (sp_touch.IsOpen) sp_touch.Close();
					try
					{
						sp_touch.Dispose();
					}
					catch
					{
						
					}
					sp_touch = null;
				}
			}
			catch
			{
				return false;
			}
			return true;
		}

		/// <summary>
		/// Uploads the hex through the board's bootloader over serial, optionally touching the
		/// port, resetting the board and waiting for the USB port to come back.
		/// </summary>
		public bool uploadViaBootloader(string buildPath, string className, bool verbose)
		{
			this.verbose = verbose;
			Board IDE = Editor.getBoardPreferences();
			List<string> parameters = new List<string>();

			string protocol = IDE.get("upload.protocol");
			// Maps the bare "stk500" protocol name to stk500v1 for the avrdude -c flag.
			if (protocol.Equals("stk500")) protocol = "stk500v1";

			var portName = Editor.SerialUploadPortName;

			// The touch runs for a listed USB bootloader, for upload.use_1200bps_touch set exactly
			// to "true", or for any non-empty value of the double-underscore key.
			if (USB_BootloaderTypes.Contains(IDE.get("bootloader.path")) || IDE.get("upload.use_1200bps_touch")=="true" || IDE.get("upload__use_1200bps_touch")!="")
			{
				string newPort = "";
				try
				{
					// The port list taken before the touch is the baseline used to spot a port
					// that appears afterwards.
					List<string> startports = new List<string>(SerialPort.GetPortNames());
					bool touchWorked = false;
					if (startports.Contains(portName))
					{
						// When the touch fails, touchWorked is set true, which skips the wait
						// below and uses the selected port as is; on success a 300 ms pause lets
						// the board drop off the bus.
						if (!touchSerialPort(portName, 1200))
						{
							touchWorked = true;
							message("Unable to 'touch' hardware serial port: " + portName + ". Now assuming selected port is bootloader port. This might still fail, have you got the correct board selected?");
						}
						else
						{
							System.Threading.Thread.Sleep(300);
						}
					}

					// Waiting is on unless upload.wait_for_upload_port is exactly "false".
					if (IDE.get("upload.wait_for_upload_port") != "false" && !touchWorked)
					{
						// if there is disconnect event, wait 
						// for it to connect again...
						int d = 0;
						// Polls every 250 ms for at most 10000 ms, 40 rounds; startports is
						// replaced by each new list, so a port that vanishes and then reappears,
						// even under the same name, counts as new.
						while (d < 10000)
						{
							SerialPort s = new SerialPort("COMX");
							s = null; // if not set you get warnings ('s' is never used), if set you get warnings ('s' is assigned but it's value is never used), wtf?

							List<string> ports = new List<string>(SerialPort.GetPortNames());
							List<string> diffports = ports.Except(startports).ToList<string>();
							if (diffports.Count > 0)
							{
								newPort = diffports[0];
								break;
							}
							startports = ports;
							System.Threading.Thread.Sleep(250);
							d = d + 250;
							// From 5000 ms on, if the originally selected port is still listed, it
							// is taken as the upload port; for example the 20th round reaches d =
							// 5000 and stops there.
							if (d >= 5000 && ports.Contains(portName))
							{
								newPort = portName;
								break;
							}
						}
					}
					else
					{
						newPort = portName;
					}

					// Reached with an empty port only after the 10000 ms wait found neither a new
					// port nor the selected one.
					if (newPort == "")
						throw new RunnerException("Couldn’t find a Leonardo on the selected port. Check that you have the correct port selected.  If it is correct, try pressing the board's reset button after initiating the upload.");

					// A changed port is used for the rest of the upload and named in the success
					// message.
					if (portName != newPort)
					{
						portName = newPort;
						uploadedMessageExtra = " via '" + portName + "'";
					}
				}
				catch (Exception e)
				{
					// Every failure in the touch or wait step, including the one above, leaves as
					// a RunnerException carrying only the message text.
					throw new RunnerException(e.Message);
				}
			}
			string bootloader = "";

			// A configured reset.tool means a separate reset command runs before the upload.
			var resetToolName = IDE.get("reset.tool");
			bool DoReset = false;
			if (resetToolName != "")
				DoReset = true;

			// With auto_reset the reset pulse is sent on the port, and a failure only posts a
			// warning, so the upload still goes ahead.
			if (IDE.get("upload.auto_reset") == "true")
			{
				Editor.PostUploaderMessage("Resetting to bootloader via Serial");
				bool usBev = emitResetPulse(portName);
				if (usBev)
				{
					if (verbose) Editor.PostUploaderMessage("Reset via USB Serial completed");
				}
				else
				{
					Editor.PostUploaderMessage("Reset via USB Serial Failed! Did you select the serial right serial port?\nAssuming the board is in perpetual bootloader mode and continuing to attempt " + resetToolName + " programming...\n");
				}
			}
			else
			{
				if (!ignoreSerial)
				{
					// Flushing runs when disable_flushing is empty or "false" in any letter case;
					// any other value turns it off.
					if (IDE.get("upload.disable_flushing") == "" || IDE.get("upload.disable_flushing").ToLower().Equals("false"))
					{
						flushSerialBuffer(portName);
					}
				}
			}

			if (DoReset)
			{
				try
				{
					bool resetDone = false;
					// The try_for_millis value, parsed to 0 when missing or not a number, limits
					// how long the reset command is repeated.
					var timeOutStr = IDE.get(("tools." + resetToolName + ".reset.try_for_millis"));
					int timeOut = 0;
					// check the _'try for millis flag'_
					int.TryParse(timeOutStr, out timeOut);
					// ok, so we have a value, we need to continue testing for device disconnect/reconnect
					if (timeOut > 0) resetDone = true;

					// path and cmd are stored as plain keys on the board map before the reset
					// pattern is expanded from that same map.
					if (string.IsNullOrEmpty(IDE.get(("tools." + resetToolName + ".path")))) IDE.put("path",IDE.ToolsBasePath); else IDE.put("path", IDE.get(("tools." + resetToolName + ".path")));
					string toolCmd = IDE.get(("tools." + resetToolName + ".cmd"));
					IDE.put("cmd", toolCmd);

					// Keeps the first four characters of upload.usbID under upload.usbID_first4,
					// for example "2341" from "2341:8036".
					if (IDE.get("upload.usbID").Length >= 4)
						IDE.put("upload.usbID_first4", IDE.getMergeAndToString("upload.usbID").Substring(0, 4));
					var searchresult = IDE.getMergeAndToString(("tools." + resetToolName + ".reset.search_for_result"));
					var searchhint = IDE.getMergeAndToString(("tools." + resetToolName + ".reset.search_for_hint"));
					if (searchhint != "") Editor.PostUploaderMessage("Searching for [" + searchhint + "]...");

					var pattern2 = IDE.get(("tools." + resetToolName + ".reset.pattern"));
					List<string> listPattern2 = new List<string>();
					listPattern2.Clear();
					listPattern2.InsertRange(0, CompilerStringReplacer.formatAndSplit(pattern2, IDE, true));

					// manage reset with 'try for millis'
					if (timeOutStr != "")
					{
						DateTime wait_started = DateTime.Now;
						
						string s = "";
						// Repeats the reset command every 100 ms until its output contains
						// searchresult, ignoring case, or the timeout passes; any error output
						// ends the loop at once.
						do
						{
							// throttle down,
							System.Threading.Thread.Sleep(100);// wait for 100ms to let the OS catch up with reality;

							string outstr2 = "";
							string errorstr2 = "";
							executeCommandPrefs(listPattern2, out outstr2, out errorstr2);
							if (!string.IsNullOrEmpty(errorstr2))
							{
								if (verbose)
									Editor.PostUploaderMessage(errorstr2 + "\r\n\t" + outstr2);
								break;
							}
							else
							{
								s = outstr2;
								if (verbose)
									Editor.PostUploaderMessage(s);
							}
							
						} while (s.ToUpper().IndexOf(searchresult.ToUpper()) == -1 && (DateTime.Now - wait_started).TotalMilliseconds < timeOut);

						// An empty searchresult is found at index 0 of any output, so it always
						// counts as found.
						if (s.ToUpper().IndexOf(searchresult.ToUpper()) == -1)
						{
							Editor.PostUploaderMessage("Couldn't find the device: [" + searchhint + "]");
							return false;
						}
						else
							Editor.PostUploaderMessage("Found it!");
					}
					else
					{
						// wait for 100ms after reset has been triggered
						System.Threading.Thread.Sleep(100);
						// Without try_for_millis the reset command runs once and its output is not
						// checked.
						string outstr = "";
						string errorstr = "";
						executeCommandPrefs(listPattern2, out outstr, out errorstr);
					}

				}
				catch (Exception e)
				{
					Editor.PostUploaderMessage("Error running reset tool: " + resetToolName + "\r\n\t" + exception.Message);
				}
			}


			// A non-empty tools.<upload.tool>.upload.pattern selects the platform style: the whole
			// command is expanded from the pattern and run by avrdude15; otherwise avrdude flags
			// are assembled by hand and run through avrdude().
			string commandName = IDE.get("upload.tool");
			string pattern = IDE.get(("tools." + commandName + ".upload.pattern"));
			if (pattern != "")
			{
				// upload.verbose is cleared first, then set from the tool's verbose or quiet
				// params according to the verbose flag.
				IDE.put("upload.verbose", "");
				if (verbose)
				{
					IDE.putAlsoIfEmpty("upload.verbose", IDE.get(("tools." + commandName + ".upload.params.verbose")));
				}
				else
				{
					IDE.putAlsoIfEmpty("upload.verbose", IDE.get(("tools." + commandName + ".upload.params.quiet")));
				}

				// Falls back to the board's tools base path when the tool has no path of its own.
				if (string.IsNullOrEmpty(IDE.get(("tools." + commandName + ".path")))) IDE.put("path",IDE.ToolsBasePath); else IDE.put("path", IDE.get(("tools." + commandName + ".path")));
				string toolCmd = IDE.get(("tools." + commandName + ".cmd"));
				IDE.put("cmd", toolCmd);

				// Without a tool-specific cmd.path, avrdude in the AVR GCC directory is used.
				string executable = IDE.get(("tools." + commandName + ".cmd.path"));
				if (string.IsNullOrEmpty(executable))
					executable = SketchBase.GlobalProperties.AvrGccDirectory + "/avrdude";
				IDE.put("cmd.path", executable); /* needed ! */

				// An empty config.path is filled from the WinAVR location when set, otherwise from
				// avrdude.conf under the hardware folder.
				if (IDE.get("config.path") == "")
				{
					if (SketchBase.GlobalProperties.WinAvrBinLocation != "")
						IDE.put("config.path", SketchBase.GlobalProperties.WinAvrBinLocation);
					else
						IDE.put("config.path", SketchBase.getHardwarePath() + "/tools/avr/etc/avrdude.conf");
				}
				// The serial port keys are set only when the board does not ignore serial during
				// upload.
				if (!IDE.ignoreSerialDuringUpload)
				{
					IDE.put("serial.port.file", portName);
					IDE.put("serial.port", portName);
				}
				parameters.Clear();
				parameters.InsertRange(0, CompilerStringReplacer.formatAndSplit(pattern, IDE, true));
			}
			else
			{
				// The port is passed in the Windows device form \\.\COMn, since bootloader is
				// empty.
				parameters.Add("-c" + protocol);
				parameters.Add("-P\\\\.\\" + bootloader + portName);
				// Convert.ToInt32 throws for a non-numeric upload.speed; -D skips avrdude's
				// automatic chip erase.
				parameters.Add("-b" + Convert.ToInt32(IDE.get("upload.speed")));
				parameters.Add("-D");

				// -V turns off avrdude's verification read-back when the editor's verify option is
				// off.
				if (!Editor.UploadVerify) parameters.Add("-V");
				parameters.Add("-Uflash:w:\"" + buildPath + Path.DirectorySeparatorChar + className + ".hex\":i");
			}
			bool result;
			if (pattern != "")
			{
				result = avrdude15(parameters);
			}
			else
			{
				result = avrdude(parameters);
			}

			// if the result was successful and we are dealing with a usb bootloader
			// we need to wait for 500ms to pass to allow the usb host (the OS) to see the change in device ids and initiate re-enumeration
			// keep looping, return as soon as the COM port re-appears, or return after a timeout of 2s 
			// (plenty of assumptions here, might be better to parse the usbID?)
			if (result && USB_BootloaderTypes.Contains(IDE.get("bootloader.path")))
			{
				// sleep for 500ms to let Windows see the disconnect/connect events + initiate re-enumeration 
				try
				{
					System.Threading.Thread.Sleep(500);
				}
				catch (Exception e)
				{

				}

				// wait for USB serial port to return
				long wait_timeout_end = (long)(DateTime.Now.TimeOfDay.TotalMilliseconds + 2000);
				// Polls every 100 ms for up to about 2000 ms for the editor's selected port, not
				// the possibly changed portName, to be listed again, and stops at the first
				// sighting.
				while (wait_timeout_end > (long)DateTime.Now.TimeOfDay.TotalMilliseconds)
				{
					List<string> ports = new List<string>(SerialPort.GetPortNames());
					if (ports.Contains(Editor.SerialUploadPortName))
					{
						try
						{
							System.Threading.Thread.Sleep(100);
						}
						catch (Exception e)
						{
						}
						// the LilyPad (and maybe other caterina boards) need to be touched (dtr low, open/close)
						// at twice their programming speed to exit the bootloader and initialize the CDC interface.
						// Otherwise they just hang and are unusable.
						// we only want to do this on normal upload, not on burn bootloader, so we check the settings.
						int serial_debug_rate = IDE.getInteger("serial.debug_rate");
						// A positive serial.debug_rate touches portName at that rate; zero or less
						// skips it.
						if (serial_debug_rate > 0)
						{
							if (verbose || IDE.getBoolean("upload.verbose")){
								uploadedMessageExtra += "Setting baud rate to " + serial_debug_rate + " on " + Editor.SerialUploadPortName;
							}

							touchSerialPort(portName, serial_debug_rate);
						}
						break;
					}
					else
					{
						try
						{
							System.Threading.Thread.Sleep(100);
						}
						catch (Exception e)
						{
						}
					}
				}
			}
			return result;
		}

		/// <summary>
		/// Checks that the board can take a bootloader, picks the legacy fuse path when
		/// bootloader.tool is empty or the platform tool path otherwise, and posts the outcome.
		/// </summary>
		public override bool burnBootloader(Board boardPreferences, string programmerName)
		{
			var b = false;
			if (!boardPreferences.CanBurnBootloader)
			{
				Editor.PostStatusNotificationMessage("This board does not support the burning of a bootloader");
				return false;
			}

			try
			{
				// The programmer is looked up by name in the board's target platform.
				var programmer = boardPreferences.TargetPlatform.Programmers[programmerName];

				Editor.PostStatusNotificationMessage("Burning bootloader to board '" + boardPreferences.BoardDesc + "' using '" + programmer["name"] + "'");
				if (boardPreferences.get("bootloader.tool") == "")
				{
					b = burnBootloader(boardPreferences, getProgrammerCommands(programmer, programmerName));
				}
				else
				{
					b = burnBootloader15(programmer, programmerName);
				}

				if (b)
				{
					Editor.PostStatusNotificationMessage("Done burning bootloader.");
				}
				else
				{
					Editor.PostStatusNotificationMessage("Error while burning bootloader.");
				}
				return b;
			}
			catch (RunnerException e)
			{
				// RunnerException shows only its message; any other exception shows its full text;
				// both return false.
				Editor.PostUploaderMessage(e.Message);
			}
			catch (Exception e)
			{
				Editor.PostUploaderMessage(e.ToString());
			}
			return false;
		}

		/// <summary>
		/// Runs avrdude twice with the same programmer flags: first chip erase, unlock bits and
		/// fuses, then, after a one second pause, the bootloader hex and lock bits.
		/// </summary>
		protected bool burnBootloader(Board boardPreferences, List<string> progCommands)
		{
			if (!boardPreferences.CanBurnBootloader)
			{
				Editor.PostStatusNotificationMessage("This board does not support the burning of a bootloader");
				return false;
			}

			List<string> parameters = new List<string>();

			parameters.Add("-e");

			// The extended fuse flag is added only when the board defines extended fuses; unlock,
			// high and low fuses are always written.
			parameters.Add("-Ulock:w:" + boardPreferences.get("bootloader.unlock_bits") + ":m");
			if (boardPreferences.get("bootloader.extended_fuses") != "")
				parameters.Add("-Uefuse:w:" + boardPreferences.get("bootloader.extended_fuses") + ":m");
			parameters.Add("-Uhfuse:w:" + boardPreferences.get("bootloader.high_fuses") + ":m");
			parameters.Add("-Ulfuse:w:" + boardPreferences.get("bootloader.low_fuses") + ":m");

			// A failed erase and fuse run stops before the bootloader is flashed.
			if (!avrdude(progCommands, parameters)) return false;

			try
			{
				System.Threading.Thread.Sleep(1000);
			}
			catch (Exception)
			{
			}

			string bootPath = boardPreferences.get("bootloader.path");
			string bootfilePath = "";
			// Without a colon the file is found under the boards.txt folder, e.g.
			// <BoardsTxtLocation>\bootloaders\caterina\<bootloader.file>. A package:path value is
			// found under the bootloaders folder of that package's platform of the board's architecture.
			if (bootPath.IndexOf(":") == -1)
			{
				bootfilePath = boardPreferences.BoardsTxtLocation;
			}
			else
			{
				// For a path such as "pkg:caterina", "pkg" selects the package, the target
				// platform's folder within it becomes the base and "caterina" remains as the
				// subfolder.
				bootfilePath = boardPreferences.Mcuapp.Packages[bootPath.Split(':')[0]].getPlatforms()[boardPreferences.TargetPlatform.Name].getFolder().FullName;
				bootPath = bootPath.Substring(bootPath.IndexOf(':') + 1);
			}

			DirectoryInfo dataFolderPath = new DirectoryInfo(bootfilePath + Path.DirectorySeparatorChar + "bootloaders");

			DirectoryInfo bootLoaderFilePath = new DirectoryInfo(dataFolderPath.FullName + Path.DirectorySeparatorChar + bootPath);

			List<string> commandBurnInfo = new List<string>();

			// The bootloader file is written as Intel hex, then the lock bits are set in the same
			// avrdude run.
			commandBurnInfo.Add("-Uflash:w:\"" + bootLoaderFilePath.FullName + Path.DirectorySeparatorChar + boardPreferences.get("bootloader.file") + "\":i");

			commandBurnInfo.Add("-Ulock:w:" + boardPreferences.get("bootloader.lock_bits") + ":m");

			return avrdude(progCommands, commandBurnInfo);
		}

		/// <summary>
		/// Builds the avrdude programmer flags from the programmer's protocol, communication,
		/// speed, force and delay preferences.
		/// </summary>
		private List<string> getProgrammerCommands(MCUPreferencesMap programmerPreferences, string programmer)
		{
			List<string> parameters = new List<string>();

			parameters.Add("-c" + programmerPreferences.get("protocol"));

			// "usb" selects -Pusb; "serial" selects the editor's upload port plus -b when a speed
			// is set; any other value adds no port flag.
			if ("usb".Equals(programmerPreferences.get("communication")))
			{
				parameters.Add("-Pusb");
			}
			else if ("serial".Equals(programmerPreferences.get("communication")))
			{

				string bootloader = "";

				parameters.Add("-P\\\\.\\" + bootloader + Editor.SerialUploadPortName);

				if (programmerPreferences.get("speed") != "")
				{
					parameters.Add("-b" + programmerPreferences.get("speed"));
				}
			}

			// -F is added only for a force value of "true" in any letter case.
			if (programmerPreferences.get("force") != "" && programmerPreferences.get("force").ToLower().Equals("true")) parameters.Add("-F");

			if (programmerPreferences.get("delay") != "") parameters.Add("-i" + programmerPreferences.get("delay"));
			return parameters;
		}

		/// <summary>
		/// Uploads through the platform's program.pattern after merging board, programmer and tool
		/// preferences with the build path and project name.
		/// </summary>
		public bool uploadUsingProgrammer15(string buildPath, string className)
		{
			var platform = boardPreferences.TargetPlatform;
			var programmerName = boardPreferences.get("programmer");
			// Programmer names with a package prefix are refused with an exception.
			if (programmerName.Contains(":")) {
				throw new Exception("Platform look from custom programmer.txt is not yet support.\r\nPlease contact support and tell them to get it fixed!");
			}

			// Merged in this order: board, then the named programmer, then the tool named by
			// program.tool, so each later map is read after the earlier ones are in place.
			var programmerPrefs = new MCUPreferencesMap();
			programmerPrefs.putAll(boardPreferences);
			programmerPrefs.putAll(platform.getProgrammer(programmerName));
			programmerPrefs.putAll(platform.getTool(programmerPrefs.getOrExcept("program.tool")));
			programmerPrefs.put("build.path", buildPath);
			programmerPrefs.put("build.project_name", className);
			if (verbose){programmerPrefs.put("program.verbose", programmerPrefs.getOrExcept("program.params.verbose"));}
			else {programmerPrefs.put("program.verbose", programmerPrefs.getOrExcept("program.params.quiet"));}

			try {
				var pattern = programmerPrefs.getOrExcept("program.pattern");
				var replaced = programmerPrefs.getMergeAndEmpty(pattern);
				return executeUploadCommand(replaced);
			}
			catch (Exception e) {
				// Any failure, including a command failure that throws, becomes a generic
				// exception without the original attached.
				throw new Exception("Error during upload using programmer");
			}
		}

		/// <summary>
		/// Burns the bootloader through the platform tool named by bootloader.tool: erase pattern
		/// first, then the bootloader pattern.
		/// </summary>
		public bool burnBootloader15(MCUPreferencesMap programmerPrefs, string programmer)
		{
			var platform = boardPreferences.TargetPlatform;

			var ideAndProg = new MCUPreferencesMap();
			ideAndProg.putAll(boardPreferences);
			ideAndProg.putAll(programmerPrefs);

			var toolProps_ = new MCUPreferencesMap();
			var toolname = ideAndProg.getOrExcept("bootloader.tool");
			toolProps_.putAll(platform.getTool(toolname));
			// An empty tool map means the platform has no such tool, which is reported by name.
			if (toolProps_.Count == 0) {
				throw new Exception(string.Format("Could not find tool {0}", toolname));
			}
			ideAndProg.putAll(toolProps_);

			if (verbose)
			{
				ideAndProg.put("erase.verbose", ideAndProg.getOrExcept("erase.params.verbose"));
				ideAndProg.put("bootloader.verbose", ideAndProg.getOrExcept("bootloader.params.verbose"));
			}
			else
			{
				ideAndProg.put("erase.verbose", ideAndProg.getOrExcept("erase.params.quiet"));
				ideAndProg.put("bootloader.verbose", ideAndProg.getOrExcept("bootloader.params.quiet"));
			}

			try {
				// need to execute !erase commands first, then !bootburn                 string
				var pattern_erase = ideAndProg.getMergeAndEmpty("erase.pattern");
				// A failed erase stops before burning; the 400 ms pause separates the two
				// commands.
				if (!executeUploadCommand(pattern_erase)) return false;
				Thread.Sleep(400);
				var pattern_boot = ideAndProg.getMergeAndEmpty("bootloader.pattern");
				return executeUploadCommand(pattern_boot);
			}
			catch (Exception e) {
				throw new Exception("Burn bootloader failed with an exception", e);
			}
		}

		/// <summary>
		/// Joins both lists into a new list, leaving the inputs unchanged, and runs one avrdude
		/// call.
		/// </summary>
		public virtual bool avrdude(List<string> p1, List<string> p2)
		{
			List<string> p3 = new List<string>(p1);
			p3.AddRange(p2);
			return avrdude(p3);
		}

		/// <summary>
		/// Always the editor's currently selected board.
		/// </summary>
		public virtual Board boardPreferences => Editor.SelectedBoard;

		/// <summary>
		/// Runs an already expanded pattern as is, without the executable, verbosity or part flags
		/// avrdude() adds.
		/// </summary>
		public virtual bool avrdude15(List<string> parameters)
		{
			return executeUploadCommand(parameters);
		}

		/// <summary>
		/// Prepends the avrdude executable, its config file, verbosity and part flags to the given
		/// parameters and runs the command.
		/// </summary>
		public virtual bool avrdude(List<string> parameters)
		{
			const string DEFAULT_FILESEPARATOR = "/";

			List<string> commandDownloader_avrd = new List<string>();

			// if no programmer_path is set, use the standard one, else us the one in the file
			string programmerPath = boardPreferences.uploaderWrapper_BuilderLocation;

			// With no uploader wrapper set, the quoted avrdude in the AVR GCC directory is used
			// with its -C config file; a wrapper gets no -C flag.
			if (programmerPath == "")
			{
				commandDownloader_avrd.Add("\"" + SketchBase.GlobalProperties.AvrGccDirectory + DEFAULT_FILESEPARATOR + "avrdude\"");
				commandDownloader_avrd.Add("-C\"" + SketchBase.GlobalProperties.AvrGccConfigFileFullName + "\"");
			}
			else
			{
				commandDownloader_avrd.Add("\"" + programmerPath + "\"");
			}

			// Four -v give the most avrdude detail when verbose; two -q otherwise quiet its
			// progress output.
			if (verbose)
			{
				commandDownloader_avrd.Add("-v");
				commandDownloader_avrd.Add("-v");
				commandDownloader_avrd.Add("-v");
				commandDownloader_avrd.Add("-v");
			}
			else
			{
				commandDownloader_avrd.Add("-q");
				commandDownloader_avrd.Add("-q");
			}

			// The part flag comes from build.mcu of the editor's board, before the caller's
			// parameters.
			commandDownloader_avrd.Add("-p" + Editor.getBoardPreferences().get("build.mcu"));

			commandDownloader_avrd.AddRange(parameters);
			return executeUploadCommand(commandDownloader_avrd);
		}
	} // class
} // namespace
