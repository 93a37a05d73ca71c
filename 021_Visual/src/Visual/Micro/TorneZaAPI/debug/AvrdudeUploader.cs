/*
 * Uploads a compiled sketch or burns a bootloader by turning board, platform and programmer
 * preference maps into command lines for avrdude or for a tool the platform defines.
 * uploadUsingPreferences is the entry point: it picks the upload method, then hands off to
 * uploadViaBootloader, to avrdude with programmer arguments, or to uploadUsingProgrammer15 when
 * the programmer names a tool. uploadViaBootloader resets the board with a 1200 baud touch, a
 * DTR/RTS pulse or an external reset tool, settles on a port, builds arguments from a pattern or
 * from fixed avrdude flags, and runs them. burnBootloader splits the same way, into avrdude fuse
 * and flash writes or a tool's erase and bootloader patterns. The verbose field is set at the
 * start of each upload and gates diagnostic messages, and SketchBase.IsUploading is raised while
 * ports are being touched.
 */
using Microsoft.Win32;
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.IO.Ports;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Forms;
using Visual.Micro.Dialogs;
using Visual.Micro.McuUtils.MicroIO;
using Visual.Micro.TorneZaAPI;
using Visual.Micro.Utils;

namespace Visual.Micro.TorneZaAPI.debug {
	/// <summary>
	/// Uploader bound to one SketchEditor, which supplies board preferences, program settings, hook
	/// actions and every message this class posts.
	/// </summary>
	public class AvrdudeUploader:Uploader {

		/// <summary>
		/// The editor is required; uploadUsingPreferences throws when it is null.
		/// </summary>
		public AvrdudeUploader(SketchEditor Editor) {
			this.Editor=Editor;
		}

		/// <summary>
		/// Reads the verbose field, which uploadUsingPreferences and uploadViaBootloader assign, so
		/// messages posted before either runs follow its earlier value.
		/// </summary>
		private void verboseUploaderMessage(string s) {
			if(!verbose)
				return;
			Editor.PostUploaderMessage(s);
		}

		private void uploaderExceptionMessage(string s,RunnerException e) {
			if(!verbose)
				return;
			Editor.PostUploaderExceptionMessage(s,e);
		}

		/// <summary>
		/// Returns the result of whichever path runs. The bootloader path is taken when
		/// upload.using is empty or bootloader, or when no programmer is requested and the board
		/// names an upload.tool. Example: with ProgrammerUploadUsing false and upload.tool set to a
		/// tool name, the bootloader path runs even if upload.using names a programmer.
		/// </summary>
		public override bool uploadUsingPreferences(string buildPath,string className,bool verbose
			,bool ProgrammerUploadUsing,string mcuProgrammerOverrideName) {
			// Starts cleared; uploadViaBootloader raises it only around the port touch and clears
			// it again in its finally block.
			SketchBase.IsUploading=false;
			if(Editor==null)
				throw new Exception("An editor is required by the Visual Micro uploader");

			MCUPreferencesMap progPrefs=null;

			this.verbose=verbose;
			if(Editor.getBoardPreferences()==null)
				throw new Exception("A board is required by the Visual Micro uploader");
			// Set before the preupload hooks run, so any hook or pattern that reads
			// deploy.transport_type sees upload.
			Editor.getBoardPreferences().put("deploy.transport_type","upload");

			Editor.runActions("hooks.deploy.preupload");

			// Fix build.tools.nucleoFlasher.upload.pattern using quotes to prevent upload
			string toolUploadPath=Editor.getBoardPreferences().get("tools.nucleoFlasher.upload.pattern");
			// Only the exact form with a space and quotes is rewritten: a pattern ending `
			// "{node}"` becomes ` {node}`, and the edited value is written back into the board
			// preferences before prefs is built from them below.
			if(!string.IsNullOrEmpty(toolUploadPath)) {
				if(toolUploadPath.IndexOf(" \"{node}\"")>-1) {
					toolUploadPath=toolUploadPath.Replace(" \"{node}\"", " {node}");
					Editor.getBoardPreferences().put("tools.nucleoFlasher.upload.pattern",toolUploadPath);
				}
			}

			MCUPreferencesMap prefs=new MCUPreferencesMap(Editor.getBoardPreferences());

			verboseUploaderMessage("Uploader started for board "+Editor.getBoardPreferences().BoardDescPretty);

			string method=prefs.get("upload.using");
			// Both operands are plain comparisons, so the non-short-circuit & only means the
			// override applies when a name is given and programmer upload was requested.
			if(mcuProgrammerOverrideName!="" & ProgrammerUploadUsing) {
				verboseUploaderMessage("Uploader will use programmer name: "+mcuProgrammerOverrideName);
				method=mcuProgrammerOverrideName;
				var platform=Editor.getBoardPreferences().TargetPlatform;
				// When the target platform does not list the programmer, another platform that
				// does is searched for and used in its place.
				if(platform.Programmers==null||!platform.Programmers.ContainsKey(mcuProgrammerOverrideName)) {
					var anotherPlatformWithTheProgrammer=Editor.getBoardPreferences().Mcuapp.getPlatformOfProgrammerName(platform.Name,mcuProgrammerOverrideName);
					if(anotherPlatformWithTheProgrammer!=null&&!anotherPlatformWithTheProgrammer.Equals(platform)) {
						platform=anotherPlatformWithTheProgrammer;
					}
				}
				if(platform.Programmers==null||!platform.Programmers.ContainsKey(mcuProgrammerOverrideName)) {
					verboseUploaderMessage("Error - Uploader was unable to find the required programmer: "+method+" on platform "+platform.Name);
				}
				progPrefs=new MCUPreferencesMap(platform.Programmers[mcuProgrammerOverrideName]);
				// For a programmer taken from another platform, that platform's preferences fill
				// only the keys the programmer does not already define.
				if(!platform.Equals(Editor.getBoardPreferences().TargetPlatform))
					progPrefs.putAllWhereNotExists(platform.getPreferences());
			}

			// An empty upload.using is treated as bootloader.
			if(method=="" || method=="bootloader") {
				if(method=="") method="bootloader";
				verboseUploaderMessage("Upload method will be: "+method);
			}
			if(Editor.ProgramSettings.GetDebugProperty("DebugEnabled")=="1") {
				if(Editor.ProgramSettings.GetCompileProperty("ExportWebDebugger")=="1") {
					Application.DoEvents();
					Editor.runActions("hooks.vmdeploy.vm_web_debugger_preupload");
				}
			}

			if(method.Equals("bootloader") || (!ProgrammerUploadUsing && Editor.getBoardPreferences().get("upload.tool")!="")) {
				var b=uploadViaBootloader(buildPath,className,verbose);

				Editor.runActions("hooks.vmdeploy.postupload");
				Editor.runActions("hooks.deploy.postupload");

				if(Editor.ProgramSettings.GetDebugProperty("DebugEnabled")=="1") {
					if(Editor.ProgramSettings.GetCompileProperty("ExportWebDebugger")=="1") {
						Application.DoEvents();
						// The postupload web debugger hook runs on a worker task; WaitAny over
						// this single task blocks until it finishes.
						Task<bool>[] tasks={Task.Factory.StartNew(()=>Editor.runActions("hooks.vmdeploy.vm_web_debugger_postupload"))};
						Task.WaitAny(tasks);
					}
				}
				return b;
			} else {

				// A method of the form platform:name is split here. The part after the colon
				// indexes the target platform's programmers, and method keeps only the name.
				if(progPrefs==null) {
					// Without a colon the board's selected programmer is used.
					if(method.IndexOf(':')==-1) {
						progPrefs=Editor.SelectedBoard.Programmer;
					} else {
						string platform=method.Substring(0,method.IndexOf(':'));

						progPrefs=(MCUProgrammer)Editor.getBoardPreferences().TargetPlatform.Programmers[method.Substring(method.IndexOf(':')+1)];
						method=method.Substring(method.IndexOf(':')+1);
					}
				}

				// An empty program.tool means a classic avrdude programmer: its arguments come
				// from getProgrammerCommands and the hex file is appended here.
				if(progPrefs.get("program.tool")=="") {
					var progCommands=getProgrammerCommands(progPrefs,method);

					// Example: className Blink gives Blink.ino.hex in buildPath; Blink.pde.hex
					// replaces it only if that file exists, otherwise the .ino path is kept even
					// when it is missing.
					string inoPath=Path.Combine(buildPath,className+".ino")+".hex";
					if(!File.Exists(inoPath)) {
						string pdePath=Path.Combine(buildPath,className+".pde")+".hex";
						if(File.Exists(pdePath))
							inoPath=pdePath;
					}
					// avrdude memory operation: write flash from the file in Intel hex format.
					progCommands.Add("-Uflash:w:\""+inoPath+"\":i");

					var b=avrdude(progCommands);

					Editor.runActions("hooks.vmdeploy.postupload");

					if(Editor.ProgramSettings.IncludeSoftDebug) {
						if(prefs.get("vm.build.export_web_debugger")=="true") {
							Editor.runActions("hooks.vmdeploy.vm_web_debugger_postupload");
						}
					}

					return b;
				} else {
					// Any failure of the tool-based programmer upload is posted as a status
					// message, fires the errorupload hook and returns false.
					try {

						var b=uploadUsingProgrammer15(progPrefs,buildPath,className);
						Application.DoEvents();
						Editor.runActions("hooks.vmdeploy.postupload");

						if(Editor.ProgramSettings.IncludeSoftDebug) {
							if(prefs.get("vm.build.export_web_debugger")=="true") {
								Application.DoEvents();
								Editor.runActions("hooks.vmdeploy.vm_web_debugger_postupload");
							}
						}

						return b;
					} catch(Exception e) {
						Editor.PostStatusNotificationMessage(e.Message);
						Editor.runActions("hooks.vmdeploy.errorupload");
						return false;
					}
				}
			}
		}

		/// <summary>
		/// Opens the port at the given rate with DTR raised, optionally drops DTR when the board
		/// asks for it, waits 250 ms and closes it when the using block ends. Opening at 1200 baud
		/// is the usual signal for boards with a USB bootloader to reset. Any exception gives
		/// false, with a message only for failures inside the inner block.
		/// </summary>
		private bool touchSerialPort(string iname,int irate) {
			try {
				var availablePorts=SerialPort.GetPortNames();
				using(SerialPort portj=new SerialPort()) {
					try {
						portj.PortName=iname;
						if(portj.IsOpen) {
							portj.Close();
							Thread.Sleep(250);
						}
						portj.BaudRate=irate;
						portj.DtrEnable=true;
						portj.Open();
						if(boardPreferences.get("vm.1200bps_touch.SetDTRFalse")=="true") {
							portj.DtrEnable=false;
						}
						Thread.Sleep(250);
					} catch(Exception e) {
						verboseUploaderMessage("Error attempting to reset the microcontroller on port " +iname+": "+ e.Message);
						return false;
					}
				}
			} catch(Exception) {
				return false;
			}
			return true;
		}

		/// <summary>
		/// Boards whose bootloader.path is one of these get the 1200 baud touch before upload and a
		/// wait for their serial port afterwards.
		/// </summary>
		private static string[] USB_BootloaderTypes= {"caterina-LilyPadUSB","caterina","caterina-Arduino_Robot"};

		/// <summary>
		/// Resets the board into its bootloader, chooses the port, builds the upload argument list
		/// and runs it. Returns false when a reset tool cannot find its device; port discovery
		/// failures are thrown as RunnerException.
		/// </summary>
		public bool uploadViaBootloader(string buildPath,string className,bool verbose) {
			this.verbose=verbose;
			verboseUploaderMessage("Uploading via Bootloader ");

			MCUPreferencesMap prefs=new MCUPreferencesMap(Editor.getBoardPreferences());

			var progCommands=new List<string>();

			// Converts paths to 8.3 short form for tools that need it; any failure is ignored and
			// the long paths stay.
			if(prefs.get("upload.buildpath.8dot3")=="true") {
				try {
					buildPath=FileHelper.TryGetShortPathFromLongPath(buildPath);
					prefs.put("build.path",FileHelper.TryGetShortPathFromLongPath(prefs.get("build.path")));
				} catch {

				}
			}

			string protocol=prefs.get("upload.protocol");
			// stk500 is passed to avrdude as stk500v1.
			if(protocol.Equals("stk500"))
				protocol="stk500v1";

			string porty=prefs.get("serial.port");

			bool isTCP=false;

			// bootloader etc can only upload via USB or Serial
			// If they selcted a network then lets change the upload protocol.
			string SettingsUploadViaProtocol="serial";
			// A port with a dot after its first character, such as a host name, is treated as a
			// network address, while a Windows device path starting with \\.\ stays serial.
			if(prefs.get("serial.port").IndexOf(".")>0
				&& prefs.get("serial.port").IndexOf(@"\\.\")==-1
				) {
				SettingsUploadViaProtocol="network";
				// Stores the address and the network port under the upload.port keys so network
				// patterns can refer to them.
				prefs.put("upload.port.address",porty);
				prefs.put("upload.port.properties.port",prefs.get("network.port"));
				isTCP=true;
			}
			if(Editor.ProgramSettings.GetCompileProperty("IncludesDebug")=="1") {
				if(prefs.get("vm.build.export_web_debugger")=="true") {
					Application.DoEvents();
					// The hook name includes the transport, for example
					// hooks.vmdeploy.vm_web_debugger_network_preupload.
					Editor.runActions("hooks.vmdeploy.vm_web_debugger_"+SettingsUploadViaProtocol+"_preupload");
				}
			}

			// The touch applies only to serial ports, for boards with a listed USB bootloader or a
			// 1200bps touch flag under either key spelling.
			if(!isTCP && (USB_BootloaderTypes.Contains(prefs.get("bootloader.path"))
				|| prefs.get("upload.use_1200bps_touch")=="true"
				|| prefs.get("upload__use_1200bps_touch")!="")) {
				// touch the port at 1200 baud and wait for the bootloader port to appear
				string bootloaderPort="";
				try {
					SketchBase.IsUploading=true;
					// Snapshot of ports before the touch, so the port the bootloader enumerates
					// can be found by difference.
					var portsBefore=new List<string>(SerialPort.GetPortNames());
					bool touchFailed=false;
					// The touch is tried only when the selected port is present; otherwise the
					// local verbose flag is forced on so the port listings below are printed.
					if(portsBefore.Contains(porty)) {
						if(!touchSerialPort(porty,1200)) {
							touchFailed=true;
							uploaderMessage("Unable to 'touch' hardware serial port: "+porty+". Now assuming selected port is bootloader port. This might still fail, have you got the correct board selected?");
						} else {
							// After a successful touch, waits 600 ms before polling for the new
							// port.
							Thread.Sleep(600);
						}
					} else {
						Editor.PostUploaderMessage("Unable to auto-reset: "+porty+". Check that you have the correct port selected. If it is correct, try pressing the board's reset button after initiating the upload.\r\n");
						verbose=true;
					}
					// Polls every 250 ms for up to 10000 ms and takes the first port that appeared
					// since the previous poll. Example: before {COM3,COM7}, touching COM7 makes it
					// vanish and COM8 appear, so COM8 is chosen; because the snapshot is updated
					// each round, a port that vanishes and returns also counts as added.
					if(prefs.get("upload.wait_for_upload_port")!="false") {
						int waited=0;
						while(waited<10000) {
							var portsNow=new List<string>(SerialPort.GetPortNames());
							var portsAdded=portsNow.Except(portsBefore).ToList();
							string beforeText=string.Join(",",portsBefore);
							string nowText=string.Join(",",portsNow);
							if(portsAdded.Count>0) {
								bootloaderPort=portsAdded[0];
								SketchBase.mcuApplications.BootloaderPortAdd(bootloaderPort);
								if(verbose)
									uploaderMessage("PORTS {"+beforeText+"} / {"+nowText+"} => {"+bootloaderPort+"}");
								Thread.Sleep(250);
								break;
							}
							if(verbose) {
								uploaderMessage("PORTS {"+beforeText+"} / {"+nowText+"} => {}");
							}
							portsBefore=portsNow;
							Thread.Sleep(250);
							waited+=250;
							// After 5000 ms, twenty polls without a new port, the original port is
							// used if it is still listed.
							if(waited>=5000 && portsNow.Contains(porty)) {
								bootloaderPort=porty;
								break;
							}
						}
					} else {
						bootloaderPort=porty;
					}
					// No port after the full wait; the exception is caught below and rethrown as
					// RunnerException.
					if(bootloaderPort=="") {
						throw new RunnerException("Could not find NativeUSB or Leonardo on the selected port. Check that you have the correct port selected.  If it is correct, try pressing the board's reset button after initiating the upload.");
					}
					// When the bootloader came up on another port, serial.port is updated so
					// patterns expand to it, and the success message names it.
					if(porty!=bootloaderPort) {
						porty=bootloaderPort;
						uploadedMessageExtra=" via '"+porty+"'";
						prefs.put("serial.port.file",porty);
						prefs.put("serial.port",porty);
					}
				} catch(Exception ex) {
					SketchBase.IsUploading=false;
					throw new RunnerException(ex.Message);
				}
			} else {
				// Without a touch, boards with try_auto_reset and disableDTR get a 50 ms DTR/RTS
				// pulse, then optionally a wait of up to 5000 ms for the port to be listed; every
				// error is ignored.
				if(prefs.get("upload.try_auto_reset")=="true") {
					try {
						if(prefs.get("serial.disableDTR")=="true") {
							SerialPort resetPort=new SerialPort(porty);
							resetPort.Open();
							resetPort.DtrEnable=true;
							resetPort.RtsEnable=true;
							Thread.Sleep(50);
							resetPort.DtrEnable=false;
							resetPort.RtsEnable=false;
							resetPort.Close();
							resetPort=null;
							try {
								if(prefs.get("upload.wait_for_upload_port")=="true") {
									Thread.Sleep(100);
									int waited=0;
									while(waited<5000) {
										if(SerialPort.GetPortNames().ToList().IndexOf(porty)>-1) {
											break;
										}
										Thread.Sleep(250);
										waited+=250;
									}
								}
							} catch {
							}
						}
					} catch {
					}
				}
			}

			string str="";
			// A reset.tool makes the serial reset and flushing below be skipped; the tool resets
			// the board instead.
			var hasResetTool=prefs.get("reset.tool");
			bool leaveSerialPortAlone=false;
			if(hasResetTool!="")
				leaveSerialPortAlone=true;

			// When the reset pulse fails the upload still goes on, assuming the board is already
			// in its bootloader.
			if(prefs.get("upload.auto_reset")=="true"
				&& !leaveSerialPortAlone
				) {
				Editor.PostUploaderMessage("Resetting to bootloader via Serial");
				if(emitResetPulse(porty)) {
					if(verbose)
						Editor.PostUploaderMessage("Reset via USB Serial completed");
				} else
					Editor.PostUploaderMessage("Reset via USB Serial Failed! Did you select the serial right serial port?\nAssuming the board is in perpetual bootloader mode and continuing to attempt "+hasResetTool+" programming...\n");

			} else {
				// Flushing applies only to serial ports, never to network addresses.
				if(!ignoreSerial) {
					if(!isTCP)
						if(prefs.get("upload.enable_flushing")=="true") {
							flushSerialBuffer(porty);
						}
				}
			}

			// Runs the reset tool's pattern. With try_for_millis set, the command repeats every
			// 100 ms until its output contains search_for_result, ignoring case, or the time runs
			// out; any stderr output ends the loop. An empty search text matches at once. Not
			// finding it returns false; other errors are posted and the upload continues.
			if(hasResetTool!="") {
				try {
					bool shouldSearchForDevice=false;
					string tryFor=prefs.get("tools."+hasResetTool+".reset.try_for_millis");
					int tryForInteger=0;
					Int32.TryParse(tryFor,out tryForInteger);
					if(tryForInteger>0)
						shouldSearchForDevice=true;

					if(String.IsNullOrEmpty(prefs.get("tools."+hasResetTool+".path")))
						prefs.put("path",Editor.getBoardPreferences().ToolsBasePath);
					else
						prefs.put("path",prefs.get("tools."+hasResetTool+".path"));
					string CMD=prefs.get("tools."+hasResetTool+".cmd");
					prefs.put("cmd",CMD);
					// Example: a usbID of ABCD1234 stores ABCD as upload.usbID_first4.
					if(prefs.get("upload.usbID").Length>=4)
						prefs.put("upload.usbID_first4",prefs.getMergeAndToString("upload.usbID").Substring(0,4));

					var search=prefs.getMergeAndToString("tools."+hasResetTool+".reset.search_for_result");
					var searchHint=prefs.getMergeAndToString("tools."+hasResetTool+".reset.search_for_hint");
					if(searchHint!="")
						Editor.PostUploaderMessage("Searching for ["+searchHint+"]...");
					string resetPattern=prefs.get("tools."+hasResetTool+".reset.pattern");
					var resetCommand=new List<string>();
					resetCommand.Clear();
					resetCommand.InsertRange(0,resetPattern.formatAndSplit(prefs, true, false, false, false, false));

					if(tryFor!="") {
						DateTime endTime=DateTime.Now;
						string lastOut="";
						bool keepSearching;
						do {
							Thread.Sleep(100);
							string stdError="";
							string stdOut="";
							executeCommandPrefs(resetCommand,out stdOut,out stdError);
							if(!String.IsNullOrEmpty(stdError)) {
								if(verbose)
									Editor.PostUploaderMessage(stdError+"\r\n\t"+stdOut);
								break;
							}
							lastOut=stdOut;
							if(verbose)
								Editor.PostUploaderMessage(lastOut);
							keepSearching=lastOut.ToUpper().IndexOf(search.ToUpper())==-1 && (DateTime.Now-endTime).TotalMilliseconds<tryForInteger;
						} while(keepSearching);
						if(lastOut.ToUpper().IndexOf(search.ToUpper())==-1) {
							SketchBase.IsUploading=false;
							Editor.PostUploaderMessage("Couldn't find the device: ["+searchHint+"]");
							return false;
						} else
							Editor.PostUploaderMessage("Found it!");
					} else {
						Thread.Sleep(100);
						string stdError="";
						string stdOut="";
						executeCommandPrefs(resetCommand,out stdOut,out stdError);
					}
				} catch(Exception exception) {
					Editor.PostUploaderMessage("Error running reset tool: "+hasResetTool+"\r\n\t"+exception.Message);
				}
			}


			#region get the upload method
			// if we are uploading using network tcp port we upload with a differn't mechanism to attach serial ports.
			string uploadTool=prefs.get("upload.tool");
			// only for network uploads can we specify an optional network tool
			if(SettingsUploadViaProtocol=="network" && prefs.ContainsKey("upload.tool."+SettingsUploadViaProtocol)) {
				uploadTool=prefs.get("upload.tool."+SettingsUploadViaProtocol);
			}

			// A package:tool value keeps only the tool name, for example pkg:flasher becomes
			// flasher.
			var uploadToolParts=uploadTool.Split(new char[] { ':' });
			if(uploadToolParts.Length>1) {
				// remove 'package:'
				uploadTool=uploadToolParts[1];
			}

			// With no tool and no board pattern, avrdude is chosen if the preferences carry an
			// avrdude pattern.
			if(uploadTool==""&&prefs.get("upload.pattern")=="") {
				if(prefs.get("tools.avrdude.upload.pattern")!="")
					uploadTool="avrdude";
			}

			var uploadToolPrefs=prefs.createSubTree("tools."+uploadTool);
			// receipe for some variables is tools.ToolName.upload.pattern_network="network_command {0} {1}" etc.
			prefs.putAll(uploadToolPrefs);
			// let tools override platform settings
			string toolTCP_pattern=prefs.get("tools."+uploadTool+".upload.pattern");
			// upload.verbose_disabled makes the quiet parameters be used even in verbose mode.
			bool n=true;
			if(prefs.get("upload.verbose_disabled")=="true")
				n=false;
			// Tool defaults apply only when the board has no upload.pattern of its own.
			// config.path falls back from the tool's value to an existing config.path, then
			// WinAvrBinLocation, then avrdude.conf under the hardware path.
			if(toolTCP_pattern!=""&&prefs.get("upload.pattern")=="") {
				prefs.put("upload.verbose","");
				if(verbose&&n) {
					prefs.putAlsoIfEmpty("upload.verbose",prefs.get("tools."+uploadTool+".upload.params.verbose"));
				} else {
					prefs.putAlsoIfEmpty("upload.verbose",prefs.get("tools."+uploadTool+".upload.params.quiet"));
				}
				if(String.IsNullOrEmpty(prefs.get("tools."+uploadTool+".path")))
					prefs.put("path",Editor.getBoardPreferences().ToolsBasePath);
				else
					prefs.put("path",prefs.get("tools."+uploadTool+".path"));
				string CMD=prefs.get("tools."+uploadTool+".cmd");
				prefs.put("cmd",CMD);

				string CMDPATH=prefs.get("tools."+uploadTool+".cmd.path");
				if(String.IsNullOrEmpty(CMDPATH))
					CMDPATH=SketchBase.GlobalProperties.AvrGccDirectory+"/avrdude";
				prefs.put("cmd.path",CMDPATH);
				string CONFIGPATH=prefs.get("tools."+uploadTool+".config.path");
				if(!String.IsNullOrEmpty(CONFIGPATH))
					prefs.put("config.path",CONFIGPATH);
				if(prefs.get("config.path")=="") {
					if(SketchBase.GlobalProperties.WinAvrBinLocation!="")
						prefs.put("config.path",SketchBase.GlobalProperties.WinAvrBinLocation);
					else
						prefs.put("config.path",SketchBase.getHardwarePath()+"/tools/avr/etc/avrdude.conf");
				}
			}
			// A board-level upload.pattern replaces the tool pattern chosen above.
			if(prefs.get("upload.pattern")!="") {
				prefs.put("upload.verbose","");
				if(verbose & n)
				{

					prefs.putAlsoIfEmpty("upload.verbose",prefs.get("upload.params.verbose"));

				} else
				{
				   
					prefs.putAlsoIfEmpty("upload.verbose",prefs.get("upload.params.quiet"));
				}

				toolTCP_pattern=prefs.get("upload.pattern");
				BoardPort port=null;
				try
				{
					// A board port with its own preferences supplies the protocol name, replacing
					// serial or network, and is marked for config regeneration 30 seconds ahead.
					if(Editor.boardPort!=null)
					{
						if(Editor.boardPort.getPrefs()!=null)
						{ 
							port=Editor.boardPort;
							SettingsUploadViaProtocol=port.getProtocol();
							port.NewTXTConfigRequired=DateTime.Now.AddSeconds(30); // whenever uploading, regenerate prefs etc.
						}
					}
				} catch { }
				// Example: protocol network with tool flasher reads
				// tools.flasher.upload.network_pattern and falls back to
				// tools.flasher.upload.pattern when that is empty.
				if(prefs.ContainsKey("tools."+uploadTool+".upload."+SettingsUploadViaProtocol+"_pattern") || prefs.ContainsKey("upload.tool." + SettingsUploadViaProtocol)) {
					toolTCP_pattern=prefs.get("tools."+uploadTool+".upload."+SettingsUploadViaProtocol+"_pattern");
					if(String.IsNullOrEmpty(toolTCP_pattern)) {
						toolTCP_pattern=prefs.get("tools."+uploadTool+".upload.pattern");
					}
					string password=prefs.get(SettingsUploadViaProtocol+".password");
					bool hasAuth=false;

					try
					{
						// Authentication is needed when auth_upload is yes, true or on, on the
						// port or for the protocol; a password already stored with the port is
						// reused. Errors here are ignored.
						if((port!=null && port.getPrefs().get("auth_upload")=="yes") ||
						   port.getPrefs().get("auth_upload")=="true" ||
						   port.getPrefs().get("auth_upload")=="on")
						{
							hasAuth=true;
							if(string.IsNullOrEmpty(password)) // already entered and sent back from editor
							password=port.getPrefs().get("password");
						}
					} catch { }
					if(!hasAuth)
					{
						if(prefs.get(SettingsUploadViaProtocol+".auth_upload")=="yes" ||
						   prefs.get(SettingsUploadViaProtocol+".auth_upload")=="true" ||
						   prefs.get(SettingsUploadViaProtocol+".auth_upload")=="on")
						{hasAuth=true;}
					}

					try
					{
						if(hasAuth)
						{ 
							// Without a password the user is asked; a password kept on the port
							// reaches prefs through the property copy below as protocol.password.
							if(String.IsNullOrEmpty(password))
							{
								password=RequestSshLoginDetails.OpenDialogPromptUserPassword("Visual Micro | Network Authentication: " + prefs.get("serial.port"));
								if(port!=null)
								{
									port.getPrefs().put("password",password);
								}
								else
								{
									prefs.put(SettingsUploadViaProtocol+".password",password);
									prefs.put("upload.field.password",password);
								}
							}
							else
							{
								prefs.put(SettingsUploadViaProtocol+".password",password);
								prefs.put("upload.field.password",password);
							}
						}
						else
						{
							// Without authentication the password placeholders are removed, so
							// they expand to nothing in the arguments.
							toolTCP_pattern=toolTCP_pattern.Replace("{"+SettingsUploadViaProtocol+".password}","");
							toolTCP_pattern=toolTCP_pattern.Replace("{upload.field.password}","");
						}

						if(verbose)
						{
							Editor.PostUploaderMessage("Port Properties ("+SettingsUploadViaProtocol+")");
						}
					    if(port!=null)
						foreach(KeyValuePair<string,string> kvp in port.getPrefs()) {
							prefs.put(SettingsUploadViaProtocol+"."+kvp.Key,kvp.Value);
							if(verbose)
								Editor.PostUploaderMessage("\t"+kvp.Key+"="+(kvp.Key=="password"?"****":kvp.Value));
						}
					} catch { }
				}

			}
			#endregion
			if(toolTCP_pattern!="") {
				try
				{
					string upload="upload";
				   // Runs the tool install check on the expanded upload.path; any failure is
				   // ignored.
				   if(prefs.get(upload+".path")!="")
				   {
						string sPath=string.Join(" ",prefs.get(upload+".path").formatAndSplit(prefs,true,false,false,false,false));
						sPath=MicroToolHelper.MicroToolInstallHelper.ToolInstallerValidatePath(Editor.ApplicationMessageConsumer,sPath,prefs,prefs,false);
				   }
				} catch { }

				// upload.verify comes from the verify or noverify parameter and defaults to empty,
				// so its placeholder still expands.
				if(Editor.UploadVerify) {
					if(prefs.get("upload.params.verify")!="")
						prefs.put("upload.verify",prefs.get("upload.params.verify"));
				} else {
					if(prefs.get("upload.params.noverify")!="")
						prefs.put("upload.verify",prefs.get("upload.params.noverify"));
				}
				if(!prefs.ContainsKey("upload.verify"))
					prefs.put("upload.verify","");

				var commands=new List<string>();
				commands.InsertRange(0,toolTCP_pattern.formatAndSplit(prefs,true,false,false,false,false));

				progCommands.Clear();
				// The first argument, the program, is left as is; the others may be shortened to
				// 8.3 paths and lose surrounding quotes, for example "C:\a b\x.hex" becomes C:\a
				// b\x.hex.
				int argIndex=0;
				foreach(string sn in commands) {
					string k=sn;
					if(argIndex>0) { // dont convert the first one as it is the command dude or avrdude
						if(prefs.get("upload.8dot3")=="true") {
							k=FileHelper.GetShortPathOfQuotedStringOrOriginal(sn);
						}
						if(prefs.get("upload.strip_quotes")=="true") {
							if(k.StartsWith("\"") && k.EndsWith("\""))
								k=k.Trim(new char[] { '"' });
						}
					}
					progCommands.Add(k);
					argIndex++;
				}
			} else {

				// Fixed avrdude arguments: protocol arduino, port COM5 and speed 115200 give
				// -carduino, -P\\.\COM5, -b115200 and -D, which disables chip erase. A non-numeric
				// upload.speed throws from Convert.ToInt32.
				progCommands.Add("-c"+protocol);
				progCommands.Add("-P\\\\.\\"+str+porty);

				if(!String.IsNullOrEmpty(prefs.get("upload.speed")))
					progCommands.Add("-b"+Convert.ToInt32(prefs.get("upload.speed")).ToString());
				progCommands.Add("-D");

				string inoPath=Path.Combine(buildPath,className+".ino")+".hex";
				if(!File.Exists(inoPath)) {
					string pdePath=Path.Combine(buildPath,className+".pde")+".hex";
					if(File.Exists(pdePath))
						inoPath=pdePath;
				}
				progCommands.Add("-Uflash:w:\""+inoPath+"\":i");
			}


			// Boards whose id starts with mzero get avrdude's -u flag once.
			if(prefs.get("_id").StartsWith("mzero")) {
				if(uploadTool=="avrdude") {
					if(!progCommands.Contains("-u"))
						progCommands.Add("-u");
				}
			}

			// Only when the board gives no verify parameter and verification is off. An avrdude
			// command gets -V inserted after the program; IndexOf greater than 0 needs the name
			// after at least one character, as in a quoted path. Other tools lose --verify and -V.
			if(!prefs.ContainsKey("upload.params.verify")) {
				if(!Editor.UploadVerify) {
					if(progCommands[0].IndexOf("avrdude")>0 || toolTCP_pattern == "") {
						if(prefs.get("upload.no_add_-V_flag")!="true") {
							if(progCommands.IndexOf("-V")==-1)
								progCommands.Insert(1,"-V");
						}
					} else {
						if(prefs.get("upload.no_remove_v_flags")!="true") {
							if(progCommands.IndexOf("--verify")>-1) {
								progCommands.Remove("--verify");
							}
							if(progCommands.IndexOf("-V")>-1) {
								progCommands.Remove("-V");
							}
						}
					}
				}
			}

			try {
				bool b;
				// Pattern-built lists run unchanged; the fixed list goes through avrdude, which
				// adds program, config, verbosity and -p.
				if(toolTCP_pattern!="") {
					b=avrdude15(progCommands);
				} else {
					b=avrdude(progCommands);
				}
				// After a successful USB bootloader upload, waits 500 ms, then polls up to 2000 ms
				// for the editor's upload port; once listed and serial.debug_rate is above zero,
				// the port is reopened at that rate.
				if(b && USB_BootloaderTypes.Contains(prefs.get("bootloader.path"))) {
					// Found working board - now try to find the serial port it may be on
					try {
						Thread.Sleep(500);
					} catch(Exception) {
					}

					var end=(long)DateTime.Now.TimeOfDay.TotalMilliseconds+2000;
					while(end>(long)DateTime.Now.TimeOfDay.TotalMilliseconds) {
						var ports=new List<string>(SerialPort.GetPortNames());
						if(ports.Contains(Editor.SerialUploadPortName)) {

							try {
								Thread.Sleep(100);
							} catch(Exception) {
							}

							int baudRate=Editor.getBoardPreferences().getInteger("serial.debug_rate");
							if(baudRate>0) {
								if(verbose||Editor.getBoardPreferences().getBoolean("upload.verbose"))
									uploadedMessageExtra+="Setting baud rate to "+baudRate+" on "+Editor.SerialUploadPortName;
								touchSerialPort(porty,baudRate);
							}
							break;
						}
						try {
							Thread.Sleep(100);
						} catch(Exception) {
						}
					}
				}
				return b;
			} catch(Exception except) {
				throw except;
			} finally {
				SketchBase.IsUploading=false;
			}
		}


		/// <summary>
		/// The programmer is looked up among the platform's own programmers, then among all known
		/// programmers of the platform name, whose entry wins when both have it. bootloader.tool
		/// chooses between avrdude fuse writes and the tool patterns. Errors are posted and give
		/// false.
		/// </summary>
		public override bool burnBootloader(Board boardPreferences,string programmerName) {
			if(!boardPreferences.CanBurnBootloader) {
				Editor.PostStatusNotificationMessage("This board does not support the burning of a bootloader");
				return false;
			}
			try {
				MCUPreferencesMap progPrefs=null;
				if(boardPreferences.TargetPlatform.Programmers.ContainsKey(programmerName)) {
					progPrefs=boardPreferences.TargetPlatform.Programmers[programmerName];
				}
				if(boardPreferences.TargetPlatform.getAllKnownProgrammersOfPlatformName().ContainsKey(programmerName)) {
					progPrefs=boardPreferences.TargetPlatform.getAllKnownProgrammersOfPlatformName()[programmerName];
				}
				if(progPrefs==null) {
					throw new Exception("Programmer can not found for the current board: "+programmerName);
				}
				Editor.PostStatusNotificationMessage("Burning bootloader to board '"+boardPreferences.BoardDescPretty+"' using '"+progPrefs["name"]+"'");
				bool burned=false;
				if(boardPreferences.get("bootloader.tool")=="") {
					burned=burnBootloader(boardPreferences,getProgrammerCommands(progPrefs,programmerName));
				} else {
					burned=burnBootloader15(progPrefs,programmerName);
				}
				if(burned)
					Editor.PostStatusNotificationMessage("Done burning bootloader.");
				else
					Editor.PostStatusNotificationMessage("Error while burning bootloader.");
				return burned;
			} catch(RunnerException e) {
				Editor.PostUploaderMessage(e.Message);
			} catch(Exception e) {
				Editor.PostUploaderMessage(e.ToString());
			}
			return false;
		}

		/// <summary>
		/// Runs avrdude twice with the same programmer arguments: first erase, unlock bits, the
		/// extended fuse if set, high and low fuses; then, after one second, the bootloader hex and
		/// lock bits.
		/// </summary>
		protected bool burnBootloader(Board boardPreferences,List<string> progCommands) {
			if(!boardPreferences.CanBurnBootloader) {
				Editor.PostStatusNotificationMessage("This board does not support the burning of a bootloader");
				return false;
			}
			List<string> fuseCommands=new List<string>();
			fuseCommands.Add("-e");
			fuseCommands.Add("-Ulock:w:"+boardPreferences.get("bootloader.unlock_bits")+":m");
			if(boardPreferences.get("bootloader.extended_fuses")!="")
				fuseCommands.Add("-Uefuse:w:"+boardPreferences.get("bootloader.extended_fuses")+":m");
			fuseCommands.Add("-Uhfuse:w:"+boardPreferences.get("bootloader.high_fuses")+":m");
			fuseCommands.Add("-Ulfuse:w:"+boardPreferences.get("bootloader.low_fuses")+":m");
			if(!avrdude(progCommands,fuseCommands))
				return false;
			try {
				Thread.Sleep(1000);
			} catch(Exception) {
			}
			string bootloaderPath=boardPreferences.get("bootloader.path");
			string boardsTxtDir="";
			// A bootloader path of the form package:path names a folder in the bootloaders folder
			// of that package's platform of the board's architecture, as package:tool does below.
			if(bootloaderPath.IndexOf(':')==-1) {
				boardsTxtDir=boardPreferences.BoardsTxtLocation;
			} else {
				boardsTxtDir=boardPreferences.Mcuapp.Packages[bootloaderPath.Split(':')[0]].getPlatforms()[boardPreferences.TargetPlatform.Name].folder.FullName;
			}
			DirectoryInfo bootloadersDir=new DirectoryInfo(boardsTxtDir+Path.DirectorySeparatorChar.ToString()+"bootloaders");
			DirectoryInfo bootloaderDir;
			if(String.IsNullOrEmpty(bootloaderPath))
				bootloaderDir=bootloadersDir;
			else if(bootloaderPath.IndexOf(':')>-1)
				bootloaderDir=new DirectoryInfo(bootloadersDir.FullName+Path.DirectorySeparatorChar.ToString()+bootloaderPath.Substring(bootloaderPath.IndexOf(':')+1));
			else
				bootloaderDir=new DirectoryInfo(bootloadersDir.FullName+Path.DirectorySeparatorChar.ToString()+bootloaderPath);
			List<string> flashCommands=new List<string>();
			flashCommands.Add("-Uflash:w:\""+bootloaderDir.FullName+Path.DirectorySeparatorChar.ToString()+boardPreferences.get("bootloader.file")+"\":i");
			flashCommands.Add("-Ulock:w:"+boardPreferences.get("bootloader.lock_bits")+":m");
			return avrdude(progCommands,flashCommands);
		}

		/// <summary>
		/// Builds -c from protocol; usb gives -Pusb, serial gives -P\\.\ with the editor's upload
		/// port and optional -b speed, and any other value adds no -P. force equal to true in any
		/// case adds -F, and delay adds -i.
		/// </summary>
		private List<string> getProgrammerCommands(MCUPreferencesMap programmerPreferences,string programmer) {
			List<string> commands=new List<string>();
			commands.Add("-c"+programmerPreferences.get("protocol"));
			if("usb".Equals(programmerPreferences.get("communication"))) {
				commands.Add("-Pusb");
			} else
			if("serial".Equals(programmerPreferences.get("communication"))) {
				string prefix="";
				commands.Add("-P\\\\.\\"+prefix+Editor.SerialUploadPortName);
				if(programmerPreferences.get("speed")!="") {
					commands.Add("-b"+programmerPreferences.get("speed"));
				}
			}
			if(programmerPreferences.get("force")!="" && programmerPreferences.get("force").ToLower().Equals("true"))
				commands.Add("-F");
			if(programmerPreferences.get("delay")!="")
				commands.Add("-i"+programmerPreferences.get("delay"));
			return commands;
		}

		/// <summary>
		/// Joins the two lists, p1 first, and runs them as one avrdude command.
		/// </summary>
		internal virtual bool avrdude(List<string> p1,List<string> p2) {
			List<string> list=new List<string>(p1);
			list.AddRange(p2);
			return avrdude(list);
		}

		/// <summary>
		/// Read from the editor on every use, so it follows the currently selected board.
		/// </summary>
		internal virtual Board boardPreferences { get { return Editor.SelectedBoard; } }

		/// <summary>
		/// Builds prefs from the package tool, the board, the platform tool, the tools subtree for
		/// the tool, then prog_prefs, and adds build path, project name, port, verbosity and verify
		/// values before running the program or upload pattern. Any failure is rethrown wrapped
		/// with an upload-using-programmer message.
		/// </summary>
		public bool uploadUsingProgrammer15(MCUPreferencesMap prog_prefs,string buildPath,string  className) {

			var platform=boardPreferences.TargetPlatform;

			var prefs=new MCUPreferencesMap();
			


			string CURRENTTOOL=prog_prefs.get("program.tool");

			string puid="";
			// A package:tool value loads the tool from that package's platform of the same name;
			// lookup failures are ignored.
			if(CURRENTTOOL.IndexOf(":")>-1)
			{
				try{
					puid=CURRENTTOOL.Split(new char[] { ':' })[0];
					CURRENTTOOL=CURRENTTOOL.Split(new char[] { ':' })[1];
					prefs.putAll(boardPreferences.Mcuapp.Packages[puid].getPlatforms()[platform.Name].getTool(CURRENTTOOL));
				}catch{
				}
			}
			prefs.putAll(boardPreferences);
			try {
				prefs.putAll(platform.getTool(CURRENTTOOL));
			} catch {
			}
			prefs.putAll(prefs.createSubTree("tools").createSubTree(CURRENTTOOL));
			prefs.putAll(prog_prefs);
			try {
				if(prefs.get("path")!="")
				{
					string sPath = string.Join(" ", prefs.get("path").formatAndSplit(prefs, true, false, false, false, false));
					sPath = MicroToolHelper.MicroToolInstallHelper.ToolInstallerValidatePath(Editor.ApplicationMessageConsumer,sPath, boardPreferences, prefs, true);
				}
			} catch { }
			prefs.put("build.path",buildPath);
			prefs.put("build.project_name",Path.GetFileName(Editor.Sketch.primaryFile.Name));
			// The key prefix is program, or upload when only upload.pattern exists; example: no
			// program.pattern but an upload.pattern means upload.verbose, upload.verify and
			// upload.pattern are used.
			string pattern="program";
			if(prefs.get("program.pattern")=="") {
				if(prefs.get("upload.pattern")!="")
					pattern="upload";
			}
			prefs.put("deploy.transport_type",pattern);
			try {
				if(verbose)
					prefs.put(pattern+".verbose",prefs.getOrExcept(pattern+".params.verbose"));
				else
					prefs.put(pattern+".verbose",prefs.getOrExcept(pattern+".params.quiet"));
			} catch {
			}
			try {
				var port=Editor.SerialUploadPortName;
				prefs.put("serial.port.file",port);
				prefs.put("serial.port",port);
				// Example: COM12 gives serial.port.num 12.
				prefs.put("serial.port.num",port.Replace("COM",""));
			} catch {
			}
			try {
				if(prefs.get("cmd.setwinpath") == "true")
				MustSetWinPathForCommand = true;
				try {
					// Verification on stores a single space; off stores the noverify parameter,
					// and a missing key is ignored.
					if(Editor.UploadVerify)
						prefs.put(pattern+".verify"," ");
					else
						prefs.put(pattern+".verify",prefs.getOrExcept(pattern+".params.noverify"));
				} catch {
				}
				try {
					if(prefs.get(pattern+".path")!="")
					{
						string sPath = String.Join(" ", prefs.get(pattern + ".path").formatAndSplit(prefs, true, false, false, false, false));
						sPath = MicroToolHelper.MicroToolInstallHelper.ToolInstallerValidatePath(Editor.ApplicationMessageConsumer,sPath, boardPreferences, prefs, true);
					}
				} catch { }

				if(Editor.ProgramSettings.GetCompileProperty("IncludesDebug")=="1") {
					if(boardPreferences.get("vm.build.export_web_debugger")=="true") {
						Application.DoEvents();
						Editor.runActions("hooks.vmdeploy.vm_web_debugger_programmer_preupload");
					}
				}
				// assumes that only esp32 uses this and that the bootloader is already built
				try {
					// For esp32, bootloader.bin is searched in the sketch folder, the variant
					// folder, then the SDK bin folder named by boot mode and flash frequency; the
					// first found is copied over build/project.bootloader.bin.
					if(prefs.get("build.mcu")=="esp32") {
						if(prefs.get("build.bootloader_addr")=="") {
							prefs.put("build.bootloader_addr","0x1000");
						}
						string targetFile=Path.Combine(prefs.get("sketch_path"),"bootloader.bin");
						string resultFile=Path.Combine(prefs.get("build.path"),prefs.get("build.project_name") +".bootloader.bin");
						string variantFile=Path.Combine(prefs.get("runtime.platform.path"),"variants",prefs.get("build.variant"),"bootloader.bin");
						string buildFile=Path.Combine(prefs.get("runtime.platform.path"),"tools","sdk","bin","bootloader_"+ prefs.get("build.boot")+"_"+ prefs.get("build.flash_freq") +".bin");
						string foundPath=null;
						if(File.Exists(targetFile)) {
							foundPath=targetFile;
						} else if(File.Exists(variantFile)) {
							foundPath=variantFile;
						} else if(File.Exists(buildFile)) {
							foundPath=buildFile;
						}
						if(!string.IsNullOrEmpty(foundPath)) {
							try {
								File.Copy(foundPath,resultFile,true);
							} catch(Exception e) {
								Editor.PostUploaderMessage("Error copying bootloader binary for JTAG upload from "+foundPath+"\r\n"+e.Message);
							}						
						}
					}
				} catch(Exception e) {
					Editor.PostUploaderMessage("Error determining bootloader for JTAG Upload\r\n "+e.Message);
				}

				// Keeps the merged map of this upload available to other code through LastPrefs.
				LastPrefs=prefs;
				var command=prefs.getMergeAndEmpty(pattern+".pattern");
				return executeUploadCommand(command,prefs.getMergeAndToString(pattern+".start.path"));
			} catch(Exception ex) {
				throw new Exception("Error during upload using programmer\r\n"+ex.Message,ex);
			}
		}

		internal MCUPreferencesMap LastPrefs { get; private set; }
		internal virtual bool avrdude15(List<string> parameters) {
			return executeUploadCommand(parameters.ToArray());
		}

		/// <summary>
		/// Program is the uploader wrapper if set, otherwise avrdude from the AVR GCC folder with
		/// -C config; verbose adds four -v, quiet two -q, and build.mcu value X gives -pX before
		/// the caller's parameters.
		/// </summary>
		internal virtual bool avrdude(List<string> parameters) {
			var commands=new List<string>();
			string cmdPath=boardPreferences.uploaderWrapper_BuilderLocation;
			if(cmdPath=="") {
				commands.Add("\""+SketchBase.GlobalProperties.AvrGccDirectory+"/avrdude"+"\"");
				commands.Add("-C\""+SketchBase.GlobalProperties.AvrGccConfigFileFullName+"\"");
			} else {
				commands.Add("\""+cmdPath+"\"");
			}
			if(verbose) {
				commands.Add("-v");
				commands.Add("-v");
				commands.Add("-v");
				commands.Add("-v");
			} else {
				commands.Add("-q");
				commands.Add("-q");
			}
			commands.Add("-p"+Editor.getBoardPreferences().get("build.mcu"));
			commands.AddRange(parameters);

			return executeUploadCommand(commands.ToArray());
		}

		/// <summary>
		/// Merges board and programmer preferences with the bootloader.tool definition, runs the
		/// erase pattern unless program_noerase is true, pauses 400 ms, then runs the bootloader
		/// pattern. A missing tool throws to the caller; command failures return false.
		/// </summary>
		public bool burnBootloader15(MCUPreferencesMap programmerPrefs,string programmer) {

			var platform=boardPreferences.TargetPlatform;
			var prefs=new MCUPreferencesMap();
			prefs.putAll(boardPreferences);
			prefs.putAll(programmerPrefs);


			var prefs_bootloader=new MCUPreferencesMap();
			var tool_bootloader=prefs.get("bootloader.tool");

			if(String.IsNullOrEmpty(tool_bootloader))
			{
				Editor.PostUploaderMessage("Hardware does not have a bootloader.tool defined");
				return false;
			}
			// Lookup errors, including the package-specific throw, are swallowed here; the
			// empty-count check after this block reports a missing tool.
			try{
				if(tool_bootloader.Contains(":"))
				{
					var parts=tool_bootloader.Split(new char[] { ':' });
					var package=boardPreferences.Mcuapp.Packages[parts[0]];
					var toolsPlatform=package.getPlatforms()[platform.Name];
					tool_bootloader=parts[1];
					prefs_bootloader.putAll(toolsPlatform.getTool(tool_bootloader));
					if(prefs_bootloader.Count == 0)
					throw new Exception(string.Format("Could not find tool {0} from package {1}", tool_bootloader, parts[0]));
				}
				else
				{
					prefs_bootloader.putAll(platform.getTool(tool_bootloader));
				}
			}catch{
			}
			if(prefs_bootloader.Count == 0)
				throw new Exception(string.Format("Could not find tool {0}", tool_bootloader));

			prefs.putAll(prefs_bootloader);

			if(verbose) {
				prefs.put("erase.verbose",prefs.get("erase.params.verbose"));
				prefs.put("bootloader.verbose",prefs.get("bootloader.params.verbose"));
			} else {
				prefs.put("erase.verbose",prefs.get("erase.params.quiet"));
				prefs.put("bootloader.verbose",prefs.get("bootloader.params.quiet"));
			}
			try {
				string programIt = prefs.get("program_noerase");
				if (programIt != "true")
				{
					verboseUploaderMessage("Erase Pattern: " + prefs.get("erase.pattern"));
					var eraseCommand = prefs.getMergeAndEmpty("erase.pattern");
					// An erase pattern that expands to nothing skips both the erase and the pause.
					if (eraseCommand.Length != 0)
					{
						if (!executeUploadCommand(eraseCommand))
							return false;
						Thread.Sleep(400);
					}
				}

				verboseUploaderMessage("Bootloader Pattern: "+prefs.get("bootloader.pattern"));
				var bootloaderCommand=prefs.getMergeAndEmpty("bootloader.pattern");
				return executeUploadCommand(bootloaderCommand);
			} catch(Exception e) {
				Editor.PostUploaderMessage("Burn bootloader failed with an exception\r\n\t"+e.Message);
				return false;
			}
		}
	}
}
