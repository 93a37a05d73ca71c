/*
 * Builds a SPIFFS filesystem image from a sketch's data folder with mkspiffs and writes it to an
 * ESP8266 or ESP31B board. It uses espota over the network when the port looks like a dotted
 * address, and esptool over serial otherwise. run starts the one pipeline in createAndUpload,
 * which reads every setting from the Board preferences given to the constructor, checks them,
 * finds the tools, creates the image, and uploads it only if creation exited with zero. Each
 * external tool runs through listenOnProcess, which streams its output to the console and returns
 * the exit code.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using System.Diagnostics;
using System.Security.Cryptography;
using Visual.Micro.TorneZaAPI;

namespace ESP8266FSUpload
{

	public class ESP8266FS
	{

		/// <summary>
		/// Source of every setting read here, such as paths, port, flash layout and upload options;
		/// it is the only state the class keeps.
		/// </summary>
		Board boardPreferences;

		internal ESP8266FS(Board _boardPreferences)
		{
			boardPreferences = _boardPreferences;
		}

		#region Public

		public string getMenuTitle()
		{
			return "ESP8266 Sketch Data Upload";
		}

		/// <summary>
		/// Runs arguments[0] as the executable and joins the remaining items with single spaces, so
		/// callers must wrap paths that contain spaces in quotes. Stdout and stderr lines go to the
		/// console as they arrive. The call blocks until the process exits and returns its exit
		/// code, or -1 if starting or running it throws.
		/// </summary>
		int listenOnProcess(string[] arguments)
		{
			try
			{
				var process = new System.Diagnostics.Process();

				process.StartInfo.FileName = arguments[0];
				process.StartInfo.CreateNoWindow = true;
				process.StartInfo.UseShellExecute = false;
				process.StartInfo.RedirectStandardError = true;
				process.StartInfo.RedirectStandardOutput = true;
				process.EnableRaisingEvents = true;
				process.OutputDataReceived += new DataReceivedEventHandler(SPIFFSDataReceived);
				process.ErrorDataReceived += new DataReceivedEventHandler(SPIFFSErrorReceived);

				var paramsList = new List<string>();
				paramsList = arguments.ToList<string>();
				paramsList.RemoveAt(0);
				if (boardPreferences.getBool("upload.verbose"))
					Console.Out.WriteLine("\"{0}\" {1}", process.StartInfo.FileName, string.Join(" ", paramsList.ToArray()));

				process.StartInfo.Arguments = string.Join(" ", paramsList);
				process.Start();

				// Asynchronous reads can only begin after Start; without them the output handlers
				// never receive any lines.
				process.BeginErrorReadLine();
				process.BeginOutputReadLine();
				process.WaitForExit();

				return process.ExitCode;
			}
			catch (Exception e)
			{
				Console.Error.WriteLine(e.Message);
				return -1;
			}
		}

		private void SPIFFSErrorReceived(object sender, DataReceivedEventArgs e)
		{
			// Null data marks the end of the stream; empty lines are also dropped.
			if (!String.IsNullOrEmpty(e.Data))
				Console.Error.WriteLine(e.Data);
		}

		private void SPIFFSDataReceived(object sender, DataReceivedEventArgs e)
		{
			if (!String.IsNullOrEmpty(e.Data))
				Console.WriteLine(e.Data);
		}

		/// <summary>
		/// Runs an upload tool and reports only success or failure: any nonzero exit code,
		/// including -1 from a failed start, prints the failure line.
		/// </summary>
		private void sysExec(string[] arguments)
		{
			try
			{

				int retcode = listenOnProcess(arguments);
				if (retcode != 0)
				{
					Console.Out.WriteLine("SPIFFS Upload failed!");
				}
				else
				{
					Console.Out.WriteLine("SPIFFS Image Uploaded");
				}
			}
			catch (Exception)
			{
				Console.Out.WriteLine("SPIFFS Upload failed!");
			}
		}

		/// <summary>
		/// Returns the MD5 of the UTF-8 bytes of sIn as 32 lowercase hex characters, two per byte.
		/// </summary>
		private string md5Hex(string sIn)
		{
			MD5CryptoServiceProvider md5 = new System.Security.Cryptography.MD5CryptoServiceProvider();
			byte[] bytes = Encoding.UTF8.GetBytes(sIn);
			bytes = md5.ComputeHash(bytes);
			StringBuilder s = new StringBuilder();
			foreach (byte b in bytes)
			{
				s.Append(b.ToString("x2").ToLower());
			}
			return s.ToString();
		}

		/// <summary>
		/// Creates, if needed, a folder under build.path named by md5Hex of project.name plus
		/// ".spiffs", so each project gets a fixed folder whose name is only hex digits. On any
		/// error it logs the problem and returns an empty string.
		/// </summary>
		private string getBuildFolderPath()
		{
			try
			{
				DirectoryInfo di = new DirectoryInfo(Path.Combine(boardPreferences.get("build.path"),md5Hex( boardPreferences.get("project.name") +".spiffs")));
				di.Create();
				return di.FullName;
			}
			catch (Exception ex)
			{
				Console.Error.WriteLine("FS upload unable to stablish build path {0}. Path={1}, File={2}", ex.Message, boardPreferences.get("build.path"), md5Hex(boardPreferences.get("project.name")));
			}
			return "";
		}

		/// <summary>
		/// Reads a numeric preference: a missing or empty value gives 0, a lowercase "0x" prefix is
		/// parsed as hex, and anything else is parsed as decimal. For example, "0x300000" gives
		/// 3145728. Malformed text throws, which createAndUpload catches.
		/// </summary>
		private long getIntPref(String name)
		{
			String d = boardPreferences.get(name);
			if (String.IsNullOrEmpty(d))
				return 0;
			else if (d.StartsWith("0x"))
				return Convert.ToInt32(d.Substring(2), 16);
			else
				return int.Parse(d);
		}

		/// <summary>
		/// Stops with a console message at the first failed check, in this order: platform, flash
		/// range, number parsing, mkspiffs, port and upload tool, data folder, then the
		/// empty-folder prompt. The image must be created successfully before any upload is tried.
		/// </summary>
		private void createAndUpload()
		{
			string platformPath = boardPreferences.get("platform.path");
			// Only esp8266 (exact case) or esp31b (any case) go on.
			if (boardPreferences.get("target_platform") != "esp8266" && boardPreferences.get("target_platform").ToLower() != "esp31b")
			{
				Console.WriteLine("SPIFFS Not Supported on " + boardPreferences.get("target_platform"));
				return;
			}
			else
				if (boardPreferences.get("build.spiffs_start") == "" || boardPreferences.get("build.spiffs_end") == "")
			{
				Console.WriteLine("SPIFFS Not Defined for " + boardPreferences.get("board.name"));
				return;
			}
			else
			{
				long spiffsStart;
				long spiffsEnd;
				long spiffsPageSize;
				long spiffPageSize;

				try
				{
					spiffsStart = getIntPref("build.spiffs_start");
					spiffsEnd = getIntPref("build.spiffs_end");
					// Zero means the preference was missing or empty, so the defaults of a
					// 256-byte page and a 4096-byte block apply.
					if((spiffsPageSize =getIntPref("build.spiffs_pagesize"))==0)
						spiffsPageSize=256;

					spiffPageSize  = getIntPref("build.spiffs_blocksize");
					if ( spiffPageSize  == 0 )
						spiffPageSize = 4096;
				}
				catch (Exception ex)
				{
					Console.WriteLine(ex.ToString());
					return;
				}


				string mkspiffsCmd = "mkspiffs.exe";
				// mkspiffs.exe is searched in platform.path/tools, then
				// platform.path/tools/mkspiffs, then runtime.tools.mkspiffs.path; the first file
				// that exists is used.
				FileInfo mkspiffsCmdFile =
						new FileInfo(Path.Combine(platformPath + "/tools" ,mkspiffsCmd ));
				if (!mkspiffsCmdFile.Exists)
				{
					mkspiffsCmdFile =
						new FileInfo(Path.Combine(platformPath + "/tools/mkspiffs", mkspiffsCmd));
					if (!mkspiffsCmdFile.Exists)
					{
						mkspiffsCmdFile =
							new FileInfo(Path.Combine(boardPreferences.get("runtime.tools.mkspiffs.path"),mkspiffsCmd ));
						if ( !mkspiffsCmdFile.Exists)
						{
							Console.Error.WriteLine("SPIFFS Error: mkspiffs not found!");
							return;
						}
					}
				}

				bool espota = false;
				DirectoryInfo toolsDir = new DirectoryInfo(platformPath + "/tools");
				FileInfo espotaCmdFile = null;
				DirectoryInfo subToolsDir = new DirectoryInfo(platformPath + "/tools");
				FileInfo esptoolCmdFile = null;

				String serialPort = boardPreferences.get("serial.port");
				if (String.IsNullOrEmpty(serialPort))
				{
					Console.Error.WriteLine("SPIFFS Error: serial port not defined!");
					return;
				}
				else
				{
					// A port value with exactly four dot-separated parts, such as an IPv4 address,
					// selects the network upload through espota.py. Anything else, such as a COM
					// port, selects esptool.
					if (serialPort.Split('.').Length == 4)
					{
						espota = true;
						String espotaCmd = "espota.py";
						espotaCmdFile =
							new FileInfo(Path.Combine(platformPath + "/tools" , espotaCmd));
						if (!espotaCmdFile.Exists)
						{
							Console.Error.WriteLine("SPIFFS Error: espota not found!");
							return;
						}
					}
					else
					{
						// then try to locate esptool

						String esptoolCmd = boardPreferences.get("tools.esptool.cmd");
						// The esptool file name comes from tools.esptool.cmd and is searched in
						// the same order as mkspiffs, using the tools/esptool subfolder and
						// runtime.tools.esptool.path.
						esptoolCmdFile =
							new FileInfo(Path.Combine(platformPath + "/tools" ,esptoolCmd));
						if (!esptoolCmdFile.Exists)
						{
							esptoolCmdFile =
								new FileInfo(Path.Combine(platformPath + "/tools/esptool" ,esptoolCmd));
							if (!esptoolCmdFile.Exists)
							{
								esptoolCmdFile =
									new FileInfo(Path.Combine(boardPreferences.get("runtime.tools.esptool.path") ,esptoolCmd));
								if ( !esptoolCmdFile.Exists)
								{
									Console.Error.WriteLine("SPIFFS Error: esptool not found!");
									return;
								}
							}
						}
					}

					// Verify that there are files in the sketch data folder
					int fileCount = 0;
					// The www folder under project.path is preferred; data is used only when www
					// does not exist.
					var spiffsDir = 
						new DirectoryInfo(Path.Combine(boardPreferences.get("project.path"),"www"));
					if (!spiffsDir.Exists)
						spiffsDir =
							new DirectoryInfo(Path.Combine(boardPreferences.get("project.path"), "data"));
					if (!spiffsDir.Exists)
					{
						Console.WriteLine("Local data folder not found: " + spiffsDir.FullName);
						// Without a data folder there is nothing to upload.
						return;
					}
					if (spiffsDir.Exists)
					{
						var fileInfos = spiffsDir.GetFiles("*.*", SearchOption.AllDirectories);
						if (fileInfos.Length != 0)
						{
							foreach (var fi in fileInfos)
							{
								// Names that start with a dot are neither counted nor listed, so a
								// folder holding only such files counts as empty.
								if (!fi.Name.StartsWith("."))
								{
									fileCount++;
									Console.WriteLine(fi.FullName);
								}
							}
						}
					}

					String dataPath = spiffsDir.FullName;
					String toolBinaryPath = mkspiffsCmdFile.FullName;
					string project = boardPreferences.get("project.name");
					String imageFile = getBuildFolderPath() + "/"+project +".spiffs.bin";
					String resetMethod = boardPreferences.get("upload.resetmethod");
					String uploadSpeed = boardPreferences.get("upload.speed");
					// The address goes to esptool as the raw preference text, not as the parsed
					// number.
					String spiffsAddress = boardPreferences.get("build.spiffs_start");

					// With no counted files the user must answer Yes; any other answer cancels
					// before mkspiffs runs.
					if (fileCount == 0 &&
						System.Windows.Forms.MessageBox.Show("No files have been found in your data folder!\nAre you sure you want to create an empty SPIFFS image?",
						"SPIFFS Create", MessageBoxButtons.YesNo, MessageBoxIcon.Question) != System.Windows.Forms.DialogResult.Yes)
					{
						Console.Error.WriteLine("SPIFFS Warning: mkspiffs cancelled!");
						return;
					}

					Console.Out.WriteLine("SPIFFS Creating Image...");
					Console.Out.WriteLine("[SPIFFS] data   : " + dataPath);
					// Size is shown in KB: a start of 0x300000 and an end of 0x3FB000 give 1028096
					// bytes, printed as 1004.
					Console.Out.WriteLine("[SPIFFS] size   : " + ((spiffsEnd - spiffsStart) / 1024));
					Console.Out.WriteLine("[SPIFFS] page   : " + spiffsPageSize);
					Console.Out.WriteLine("[SPIFFS] block  : " + spiffPageSize);

					try
					{
						// mkspiffs gets the data folder, page size, block size and image size in
						// bytes (end minus start), then the output image path. Paths are quoted
						// because listenOnProcess joins arguments with spaces.
						int retcode = listenOnProcess(
							new string[]
							{
									toolBinaryPath ,
									"-c",quotes(dataPath),
									"-p",""+spiffsPageSize ,
									"-b",""+spiffPageSize,
									"-s",""+ (spiffsEnd - spiffsStart) ,
									quotes( imageFile)
							});
						// A nonzero exit means there is no usable image, so the upload is skipped.
						if (retcode != 0)
						{
							Console.Error.WriteLine("SPIFFS Create Failed!");
							return;
						}
					}
					catch (Exception e)
					{
						Console.Error.WriteLine("SPIFFS Create Failed!\r\n{0}", e.ToString());
						return;
					}

					Console.Out.WriteLine("SPIFFS Uploading Image...");
					Console.Out.WriteLine("[SPIFFS] upload : " + imageFile);

					if (espota)
					{
						String pythonCmd = "python.exe";
						Console.Out.WriteLine("[SPIFFS] IP     : " + serialPort);

						// espota.py is run through python.exe, with -i giving the address and -f
						// the image file.
						sysExec(new[]{
							pythonCmd,
							quotes(espotaCmdFile.FullName),
							"-i", serialPort,
							"-s",
							"-f", quotes(imageFile)
						});

					}
					else
					{
						Console.Out.WriteLine("[SPIFFS] address: " + spiffsAddress);
						Console.Out.WriteLine("[SPIFFS] reset  : " + resetMethod);
						Console.Out.WriteLine("[SPIFFS] port   : " + serialPort);
						Console.Out.WriteLine("[SPIFFS] speed  : " + uploadSpeed);
						// esptool receives the reset method, baud rate, port, flash address and
						// image file through its -cd, -cb, -cp, -ca and -cf options.
						sysExec(new String[]{
								esptoolCmdFile.FullName,
								"-cd", resetMethod,
								"-cb", uploadSpeed,
								"-cp", serialPort, 
								"-ca", spiffsAddress,
								"-cf", quotes(imageFile)
						});
					}
				}
			}
		}

		/// <summary>
		/// Public entry point; all work and all error reporting happen inside createAndUpload.
		/// </summary>
		public void run()
		{
			createAndUpload();
		}

		/// <summary>
		/// Wraps s in double quotes without escaping any quotes inside it.
		/// </summary>
		private string quotes(String s)
		{
			return String.Format("\"{0}\"", s);
		}
#endregion


	}
}
