/*
 * Uploads a built hex image or burns a bootloader by building avrdude argument lists or
 * pattern-driven tool commands from board and programmer preference maps. uploadUsingPreferences
 * chooses the route. The bootloader route goes to uploadViaBootloader. A programmer without
 * program.tool uses getProgrammerCommands plus avrdude, and any other programmer uses
 * uploadUsingProgrammer15. uploadViaBootloader may touch the serial port and search for a new
 * port, run an optional reset tool, run the upload command and then wait for the port to return.
 * Every avrdude route ends in executeUploadCommand, and the verbose flag stored by the entry
 * points steers both messages and arguments.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Management;
using System.Security.Cryptography;
using System.Threading;
using System.Xml.Serialization;
using cc.arduino.packages.uploader;
using processing.app;
using processing.app.debug;
using Visual.Micro.Utils;
using Visual.Micro.Debugger;
using System.IO.Ports;
namespace processing.app.debug
{
    public class AvrdudeUploader : Uploader
    {
        /// <summary>
        /// This static field is shared by all instances. touchSerialPort creates it, then closes,
        /// disposes and nulls it within the same call, so it holds a port only during one touch.
        /// </summary>
        static SerialPort sp_touch;

        /// <summary>
        /// These bootloader.path values trigger the port touch and search before the upload and the
        /// wait for the port after a successful upload.
        /// </summary>
        private static string[] USB_BootloaderTypes = { "caterina-LilyPadUSB", "caterina", "caterina-Arduino_Robot" };
        public AvrdudeUploader(SketchEditor Editor)
        {
        this.Editor = Editor;
        }

        void uploaderMessage(string s)
        {
            Editor.PostUploaderMessage(s);
        }
        /// <summary>
        /// The message is dropped unless verbose is set, so each upload entry point stores its
        /// verbose argument before posting anything.
        /// </summary>
        void verboseUploaderMessage(string s)
        {
        if (!verbose) return;
        Editor.PostUploaderMessage(s);
        }
    /// <summary>
    /// The board's upload.using value is the default method. A non-empty override replaces it only
    /// when ProgrammerUploadUsing is true. In that case the programmer preferences come from the
    /// board's platform or, when that platform lacks the name, from the platform the app reports
    /// for that programmer. An empty or 'bootloader' method leads to uploadViaBootloader.
    /// </summary>
    public override bool uploadUsingPreferences(string buildPath, string className, bool verbose, bool ProgrammerUploadUsing, string mcuProgrammerOverrideName)
    {
        // The checks run first because every route posts its messages through Editor and reads the
        // board preferences.
        if(Editor==null)throw new Exception ("An editor is required by the Contoso uploader");
        MCUPreferencesMap prog_prefs = null;
        this.verbose = verbose;
        if(Editor.getBoardPreferences() == null)throw new Exception ("An board is required by the Contoso uploader");
        MCUPreferencesMap prefs = new MCUPreferencesMap(Editor.getBoardPreferences());
        verboseUploaderMessage("Uploader started for board " + Editor.getBoardPreferences().BoardDesc);
        string mcuProgrammerName = prefs.get("upload.using");
        if(mcuProgrammerOverrideName!="" && ProgrammerUploadUsing) 
        {
            verboseUploaderMessage("Uploader will use programmer name: " + mcuProgrammerOverrideName);
            mcuProgrammerName = mcuProgrammerOverrideName;
            var platformPreferences = Editor.getBoardPreferences().TargetPlatform;
            // Another platform is searched only when the board's own platform has no programmer
            // under this name.
            if (platformPreferences.Programmers ==null || !platformPreferences.Programmers.ContainsKey (mcuProgrammerOverrideName)) 
            {
                var progPlat = Editor.getBoardPreferences().Mcuapp.getPlatformOfProgrammerName(platformPreferences.Name, mcuProgrammerOverrideName);
                if (progPlat != null && !progPlat.Equals (platformPreferences)) 
                {
                    platformPreferences = progPlat;
                }
            }
            if( platformPreferences.Programmers ==null || !platformPreferences.Programmers.ContainsKey(mcuProgrammerOverrideName)) 
            {
                verboseUploaderMessage("Error - Uploader was unable to find the required programmer: " + mcuProgrammerName + " on platform " + platformPreferences.Name);
            }
            
            prog_prefs = new MCUPreferencesMap(platformPreferences.Programmers[mcuProgrammerOverrideName]);
            // When the programmer comes from another platform, that platform's keys are added only
            // where the programmer map lacks them, so programmer values take precedence.
            if(!platformPreferences.Equals(Editor.getBoardPreferences().TargetPlatform))
                prog_prefs.putAllWhereNotExists(platformPreferences.getPreferences());
        }
        // An empty upload.using is treated as 'bootloader'. The message is posted only in these
        // two cases.
        if (mcuProgrammerName == "" || mcuProgrammerName == "bootloader") 
        {
            if (mcuProgrammerName == "")
                mcuProgrammerName = "bootloader";
            verboseUploaderMessage("Upload method will be: " + mcuProgrammerName);
        }
        if (mcuProgrammerName.Equals("bootloader")) return uploadViaBootloader(buildPath, className, verbose);
        // Without an override, a name without a colon uses the selected board's programmer
        // preferences.
        if (prog_prefs == null) 
        {
            if (mcuProgrammerName.IndexOf(':') == -1) 
            {
                prog_prefs = Editor.SelectedBoard.Programmer;
            } 
            else 
            {
                // The text after the colon becomes the programmer name and is used as the
                // programmer key.
                string pgmPlatformName = mcuProgrammerName.Substring(0,mcuProgrammerName.IndexOf(':'));
                mcuProgrammerName = mcuProgrammerName.Substring(mcuProgrammerName.IndexOf(':') + 1);
                prog_prefs = (MCUProgrammer)Editor.getBoardPreferences().TargetPlatform.Programmers[mcuProgrammerName];
            }
        }
        // An empty program.tool selects the classic avrdude route, which is programmer flags plus
        // a flash write in Intel hex format (':i'). For example, buildPath C:\b and className
        // Blink on Windows give -Uflash:w:"C:\b\Blink.hex":i.
        if (prog_prefs.get("program.tool") == "") 
        {
            List<string> parameters;
            parameters = getProgrammerCommands(prog_prefs, mcuProgrammerName);
            parameters.Add("-Uflash:w:\"" + buildPath + Path.DirectorySeparatorChar + className + ".hex\":i");
            return avrdude(parameters);
        } 
        else 
        {
            // Exceptions from the pattern route become a status notification and a false result
            // instead of propagating.
            try 
            {
                return uploadUsingProgrammer15(prog_prefs, buildPath, className);
            } 
            catch (Exception re) 
            {
                Editor.PostStatusNotificationMessage(re.Message);
                return false;
            }
        }
    }
        /// <summary>
        /// Opens the named port at the given baud with DTR enabled, writes a short string, and then
        /// closes and disposes the port in the finally block. It returns false on any exception and
        /// true otherwise. Callers use it at 1200 baud before bootloader uploads and at
        /// serial.debug_rate after them.
        /// </summary>
        static bool touchSerialPort(string iname, int irate)
        {
            try
            {
                string[] p = System.IO.Ports.SerialPort.GetPortNames();
                sp_touch = new SerialPort();
                try
                {
                    sp_touch.PortName = iname;
                    sp_touch.BaudRate = irate;

                    if (sp_touch.IsOpen) sp_touch.Close();
                    sp_touch.DtrEnable = true;
                    sp_touch.Open();
                    // The timeouts bound the following write and any later read to 2 seconds.
                    sp_touch.WriteTimeout = 2000;
                    sp_touch.ReadTimeout = 2000;
                    sp_touch.Write("tap");
                }
                catch (Exception IgnorE) { return false; }
                finally
                {
                    if (sp_touch.IsOpen) sp_touch.Close();
                    try
                    {
                        sp_touch.Dispose();
                    }
                    catch { }
                    sp_touch = null;
                }
            }
            catch { return false; }
            return true;
        }
    /// <summary>
    /// Uploads through the board's serial bootloader, and the order of steps matters. The port
    /// touch and search decide COM first. Then come an optional reset pulse or buffer flush, an
    /// optional reset tool, the upload command, and finally a wait for the upload port to come
    /// back.
    /// </summary>
    public bool uploadViaBootloader(string buildPath, string className, bool verbose)
    {
        this.verbose = verbose;
        verboseUploaderMessage("Uploading via Bootloader ");
        MCUPreferencesMap prefs = new MCUPreferencesMap(Editor.getBoardPreferences());
        List<string> argv = new List<string>();
        // stk500 is rewritten to stk500v1, which is used only as the -c argument of the fixed-flag
        // route.
        string protocol = prefs.get("upload.protocol");
        if (protocol.Equals("stk500"))
            protocol = "stk500v1";

        string F = "";

        // COM starts as the editor's selected upload port and may be replaced below by a newly
        // appearing port.
        string COM = Editor.SerialUploadPortName;

        // Any of three settings turns on the touch-and-search step: a bootloader.path in
        // USB_BootloaderTypes, upload.use_1200bps_touch equal to 'true', or a non-empty
        // upload__use_1200bps_touch value.
        if (USB_BootloaderTypes.Contains(prefs.get("bootloader.path")) || prefs.get("upload.use_1200bps_touch") == "true" ||
                                        prefs.get("upload__use_1200bps_touch") != "")
        {
            #region handle usb?
            F = "";
            try
            {
                // This snapshot of port names is the baseline against which new ports are found by
                // set difference.
                var com_ports_0 = new List<string>(System.IO.Ports.SerialPort.GetPortNames());
                bool shortcut = false;
                // The touch is skipped when the selected port is absent. A failed touch sets
                // shortcut, which skips the search and keeps COM as the upload port.
                if(com_ports_0.Contains(COM)) 
                {
                    if (!touchSerialPort(COM, 1200)) 
                    {
                        shortcut = true;
                        message("Unable to 'touch' hardware serial port: " + COM + ". Now assuming selected port is bootloader port. This might still fail, have you got the correct board selected?");
                    } 
                    else
                    {
                        // Short pause after a successful touch before the port polling starts.
                        Thread.Sleep(300);
                    }
                }
                // Polls every 250 ms, with index counting the elapsed sleep time, so there are at
                // most 40 rounds (10000 / 250). The first port missing from the previous poll
                // becomes F. Setting upload.wait_for_upload_port to 'false' skips the search and
                // uses COM directly.
                if( prefs.get ("upload.wait_for_upload_port") != "false" && !shortcut)
                {
                    int index = 0;
                    while (index < 10000)
                    {
                        // for smaller boards arduino quickly adds the COM port then renames it after the user code executes
                        // so this is now wait for any new ports or for the existing one to come back
                        var t1 = new SerialPort("COMX");
                        t1 = null;

                        var com_ports = new List<string>(System.IO.Ports.SerialPort.GetPortNames());

                        var listA = com_ports;
                        var listB = com_ports_0;
                        var newPorts = listA.Except(listB).ToList();
                        if (newPorts.Count > 0)
                        {
                            F = newPorts[0];
                            break;
                        }

                        // Comparing against the previous poll rather than the first snapshot lets
                        // a port that disappeared and came back count as new.
                        com_ports_0 = com_ports;
                        Thread.Sleep(250); //for bootloader entry and exit - handles micro - 250 seems to be the sweet spot, 300 is slower. 100 also sometimes fails for me
                        index += 250;
                        // index reaches 5000 after 20 rounds. From then on each round also accepts
                        // the original COM if it is listed again.
                        if (index >= 5000) // and at some point we give up on the COM name returning same
                            if (com_ports.Contains(COM))
                            {
                                F = COM; break;
                            }
                    }
                }
                else
                {
                    F = COM;
                }

                // F stays empty when the search runs out with no new port and no returning COM.
                // That exception and any other exception in this block are rethrown as
                // RunnerException with the same message.
                if (F == "") throw new RunnerException("Couldn’t find Leonardo on the selected port. Check that you have the correct port selected.  If it is correct, try pressing the board's reset button after initiating the upload.");
                // A different port found by the search becomes the upload port for every later
                // step, and ' via ...' text is stored in uploadedMessageExtra.
                if (COM != F)
                {
                    COM = F;
                    uploadedMessageExtra = " via '" + COM + "'";
                }
            }
            catch (Exception e)
            {
                throw new RunnerException(e.Message);
            }
            #endregion
        }
        var tyExect = "";

        #region reset 1
        // A non-empty reset.tool enables the tool-based reset step, which runs after the serial
        // reset or flush below.
        var resetTool = prefs.get("reset.tool");
        bool doReset1Tool = false;
        if(resetTool!="") doReset1Tool = true;
        // When auto_reset is 'true', a reset pulse is sent on COM, and a failure is only reported
        // before the upload continues. Otherwise, unless ignoreSerial is set, the serial buffer is
        // flushed when upload.disable_flushing is empty or 'false'.
        if(prefs.get("upload.auto_reset") == "true") 
        {
            Editor.PostUploaderMessage("Resetting to bootloader via Serial");
            if (emitResetPulse(COM))
            {
                if(verbose) 
                    Editor.PostUploaderMessage ("Reset via USB Serial completed");
            }
            else
            {
                Editor.PostUploaderMessage ("Reset via USB Serial Failed! Did you select the serial right serial port?\nAssuming the board is in perpetual bootloader mode and continuing to attempt " + resetTool + " programming...\n"); 
            }
        }
        else if (!ignoreSerial)
        {
            if (prefs.get("upload.disable_flushing") == "" || prefs.get("upload.disable_flushing").ToLower().Equals("false")) 
            {
                flushSerialBuffer(COM);
            }
        }
        if (doReset1Tool) 
        {
            try 
            {
                // The retry loop below is gated on the raw string being non-empty. A value that
                // does not parse leaves 0, so the do-while body then runs once.
                bool waitForSearchFor = false;
                string reset_try_for_millis = prefs.get("tools." + resetTool + ".reset.try_for_millis");
                int res_try_for_millis = 0;
                int.TryParse(reset_try_for_millis, out res_try_for_millis);
                if(res_try_for_millis>0)
                    waitForSearchFor = true;
                // The tool's own path, or the board's tools base path when the tool has none,
                // becomes 'path' for pattern expansion. 'cmd' likewise comes from the tool entry.
                if (string.IsNullOrEmpty(prefs.get("tools." + resetTool + ".path")))
                    prefs.put("path", Editor.getBoardPreferences().ToolsBasePath);
                else
                    prefs.put("path", prefs.get("tools." + resetTool + ".path"));
                var exect = prefs.get("tools." + resetTool + ".cmd");
                prefs.put("cmd", exect);
                // upload.usbID_first4 receives the first four characters of the merged usbID, so a
                // usbID of ABCD1234 gives ABCD.
                if (prefs.get("upload.usbID").Length >= 4)
                    prefs.put("upload.usbID_first4", prefs.getMergeAndToString("upload.usbID").Substring(0, 4));

                // The tool's stdout is searched case-insensitively for search_for_result.
                // search_for_hint appears only in messages.
                var result = prefs.getMergeAndToString("tools." + resetTool + ".reset.search_for_result");
                var searchPortFor = prefs.getMergeAndToString("tools." + resetTool + ".reset.search_for_hint");
                if(searchPortFor!="")Editor.PostUploaderMessage ("Searching for [" + searchPortFor + "]...");
                var pattern_1 = prefs.get("tools." + resetTool + ".reset.pattern");

                List<string> params_1 = new List<string>();
                params_1.Clear();
                // The reset pattern is expanded with prefs and split into separate arguments.
                params_1.InsertRange(0, CompilerStringReplacer.formatAndSplit (pattern_1, prefs, true));
                
                // Runs the reset tool about every 100 ms until its stdout contains the expected
                // result or try_for_millis has elapsed, and any stderr output ends the loop. With
                // try_for_millis 3000 and no match, the tool runs at most about 30 times and the
                // method then returns false without uploading. An empty search_for_result matches
                // any output, so the loop stops after the first run.
                if (reset_try_for_millis  != "")
                {
                    var Startd = DateTime.Now;
                    var mss = "";
                    do
                    {
                        Thread.Sleep(100);
                        String stdout1 = "";
                        String stderr1 = "";
                        executeCommandPrefs(params_1, out stdout1, out stderr1);
                        if (!String.IsNullOrEmpty(stderr1))
                        {
                            if (verbose) Editor.PostUploaderMessage(stderr1 + "\r\n\t" + stdout1);
                            break;
                        }
                        mss = stdout1;
                        if (verbose) Editor.PostUploaderMessage(mss);
                    } while (mss.ToUpper().IndexOf(result.ToUpper()) == -1 && ((DateTime.Now - Startd).TotalMilliseconds < res_try_for_millis));
                    if(mss.ToUpper().IndexOf(result.ToUpper()) == -1)
                    {
                    Editor.PostUploaderMessage("Couldn't find the device: [" + searchPortFor + "]");
                        return false;
                    }
                    Editor.PostUploaderMessage("Found it!");
                }
                else
                {
                    // Without try_for_millis the tool runs once and its output is not checked.
                    Thread.Sleep(100);
                    String stdout1 = "";
                    String stderr1 = "";
                    executeCommandPrefs(params_1, out stdout1, out stderr1);
                }
            } 
            catch (Exception excpt) 
            {
                // An exception from the reset tool is reported, and the upload still proceeds.
                Editor.PostUploaderMessage("Error running reset tool: " + resetTool + "\r\n\t" + excpt.Message);
            }
        }
        #endregion
        #region programmer
        // A 'package:tool' upload.tool keeps only the part after the colon. The tools.<tool>
        // entries are merged into prefs before the pattern is read.
        var uploadTool = prefs.get("upload.tool");
        var uploadToolWithSuffix = uploadTool.Split(new char[] { ':' });
        if (uploadToolWithSuffix.Length > 1)
            uploadTool = uploadToolWithSuffix[1];
        var programmerProps = prefs.createSubTree("tools." + uploadTool);
        prefs.putAll(programmerProps);
        //regular IDE
        var pattern = prefs.get("tools." + uploadTool + ".upload.pattern");
        // A non-empty tools.<tool>.upload.pattern selects the pattern route. Otherwise fixed
        // avrdude flags are built.
        if (pattern != "")
        {
            prefs.put("upload.verbose", ""); //no need to see the verbose output here
            if (verbose)
            {
                // upload.verbose, cleared just above, is filled from the tool's params.verbose or
                // params.quiet depending on the verbose flag.
                prefs.putAlsoIfEmpty("upload.verbose", prefs.get("tools." + uploadTool + ".upload.params.verbose"));
            }
            else
            {
                prefs.putAlsoIfEmpty("upload.verbose", prefs.get("tools." + uploadTool + ".upload.params.quiet"));
            }
            
            if (string.IsNullOrEmpty(prefs.get("tools." + uploadTool + ".path")))
                prefs.put("path", Editor.getBoardPreferences().ToolsBasePath);
            else
                prefs.put("path", prefs.get("tools." + uploadTool + ".path"));
            var exect = prefs.get("tools." + uploadTool + ".cmd");
            prefs.put("cmd", exect);

            // cmd.path falls back to avrdude in the global avr-gcc directory. config.path comes
            // from the tool, then from WinAvrBinLocation, then from avrdude.conf under the
            // hardware path.
            var cmd_path = prefs.get("tools." + uploadTool + ".cmd.path");
            if (string.IsNullOrEmpty(cmd_path))
                cmd_path = SketchBase.GlobalProperties.AvrGccDirectory + "/avrdude";
            prefs.put("cmd.path", cmd_path);

            var config_path = prefs.get("tools." + uploadTool + ".config.path");
            if (!string.IsNullOrEmpty(config_path))
                prefs.put("config.path", config_path);
            if (prefs.get("config.path") == "") 
            {
                if (SketchBase.GlobalProperties.WinAvrBinLocation != "")
                    prefs.put("config.path", SketchBase.GlobalProperties.WinAvrBinLocation);
                else
                    prefs.put("config.path", SketchBase.getHardwarePath() + "/tools/avr/etc/avrdude.conf");
            }

            // Serial keys are set only when the board does not ignore serial during upload.
            // serial.port.num strips 'COM', so COM7 gives 7.
            if (!Editor.getBoardPreferences().ignoreSerialDuringUpload)
            {
                prefs.put("serial.port.file", COM); //we do this so it works with net and usb ports
                prefs.put("serial.port", COM);
                prefs.put("serial.port.num" , COM.Replace("COM",""));
            }
            argv.Clear();
            argv.InsertRange(0, CompilerStringReplacer.formatAndSplit(pattern, prefs, true));
        }
        else
        {
            // On the fixed-flag route, -P uses the Windows device path form \\.\COMn. -b is added
            // only when upload.speed is non-empty, and that value must parse as an integer. -D
            // disables automatic chip erase, and -V disables verification when the editor's
            // UploadVerify is false.
            argv.Add("-c" + protocol);
            argv.Add("-P\\\\.\\" + tyExect + COM);
            if (!string.IsNullOrEmpty(prefs.get("upload.speed")))
                argv.Add("-b" + Convert.ToInt32(prefs.get("upload.speed")));
            argv.Add("-D");
            if (Editor.UploadVerify == false)
                argv.Add("-V");
            argv.Add("-Uflash:w:\"" + buildPath + Path.DirectorySeparatorChar + className + ".hex\":i");
        }
        bool result1;
        // The pattern route runs the expanded command as it stands. The fixed route goes through
        // avrdude(), which adds the executable, config, verbosity and -p part in front.
        if (pattern != "")
        {
            result1 = avrdude15(argv);
        }
        else
        {
            result1 = avrdude(argv);
        }
        #endregion

        #region 2nd reset
        // After a successful upload to a board with a USB bootloader path, waits up to 2 seconds
        // for the editor's selected port to reappear. When serial.debug_rate is positive, it then
        // touches COM at that rate.
        if(result1 && USB_BootloaderTypes.Contains(prefs.get("bootloader.path"))) 
        {
            #region look for programming port and set baud rate if needed

            try
            {
                System.Threading.Thread.Sleep(500); //to make sure Leo has released the port
            }
            catch (Exception E)
            {
            }

            var timeout6 = DateTime.Now.TimeOfDay.TotalMilliseconds + 2000;
            while (timeout6 > DateTime.Now.TimeOfDay.TotalMilliseconds)
            {
                if (new List<string>(System.IO.Ports.SerialPort.GetPortNames()).Contains(Editor.SerialUploadPortName))
                {
                    try
                    {
                        System.Threading.Thread.Sleep(100); //to make sure Leo has released the port
                    }
                    catch (Exception E)
                    {
                    }

                    // COM may be the port found by the earlier search, while the presence check
                    // above uses the editor's selected port name.
                    var irate = Editor.getBoardPreferences().getInteger("serial.debug_rate");
                    if (irate > 0)
                    {
                        if (verbose || Editor.getBoardPreferences().getBoolean("upload.verbose"))
                            uploadedMessageExtra += "Setting baud rate to " + irate + " on " + Editor.SerialUploadPortName;
                        touchSerialPort(COM, irate);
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


            #endregion
        }
        #endregion
        return result1;
    }

    /// <summary>
    /// Checks CanBurnBootloader, then looks up the programmer on the board's target platform. An
    /// empty bootloader.tool selects the classic avrdude sequence, and any other value selects the
    /// pattern-based burnBootloader15. Exceptions are reported to the uploader and yield false.
    /// </summary>
    public override bool burnBootloader(Board boardPreferences, string programmerName) 
    {
        if (!boardPreferences.CanBurnBootloader) 
        {
            Editor.PostStatusNotificationMessage("This board does not support the burning of a bootloader");
            return false;
        }
        try 
        {
            MCUPreferencesMap programmerPreferences = boardPreferences.TargetPlatform.Programmers[programmerName];
            Editor.PostStatusNotificationMessage("Burning bootloader to board '" + boardPreferences.BoardDesc + "' using '" + programmerPreferences["name"] + "'");
            bool result = false;
            if (boardPreferences.get("bootloader.tool") == "") 
            {
                result = burnBootloader(boardPreferences, getProgrammerCommands(programmerPreferences, programmerName));
            } 
            else 
            {
                result = burnBootloader15(programmerPreferences, programmerName);
            }
            if(result)
                Editor.PostStatusNotificationMessage("Done burning bootloader.");
            else
                Editor.PostStatusNotificationMessage("Error while burning bootloader.");
            return result;
        } 
        catch (RunnerException re) 
        {
            Editor.PostUploaderMessage(re.Message);
        } 
        catch (Exception e) 
        {
            Editor.PostUploaderMessage(e.ToString());
        }
        return false;
    }
    /// <summary>
    /// Makes two avrdude runs with the same programmer flags. The first erases the chip and writes
    /// the lock and fuse bits. After a 1 second pause, the second writes the bootloader hex and the
    /// lock bits. A failed first run returns before the flash write, and the extended fuse is
    /// written only when bootloader.extended_fuses is non-empty.
    /// </summary>
    protected bool burnBootloader(Board boardPreferences, List<string> progCommands) 
    {
        if (!boardPreferences.CanBurnBootloader) 
        {
            Editor.PostStatusNotificationMessage("This board does not support the burning of a bootloader");
            return false;
        }
        List<string> erase_params = new List<string>();
        // erase the chip
        erase_params.Add("-e");
        // lock and fuse the chip
        erase_params.Add("-Ulock:w:" + boardPreferences.get("bootloader.unlock_bits") + ":m");
        if (boardPreferences.get("bootloader.extended_fuses") != "")
            erase_params.Add("-Uefuse:w:" + boardPreferences.get("bootloader.extended_fuses") + ":m");
        erase_params.Add("-Uhfuse:w:" + boardPreferences.get("bootloader.high_fuses") + ":m");
        erase_params.Add("-Ulfuse:w:" + boardPreferences.get("bootloader.low_fuses") + ":m");
        if (!avrdude(progCommands, erase_params)) 
            return false;
        try 
        {
            Thread.Sleep(1000);
        } 
        catch (Exception ignored) 
        {
        }
        string path = boardPreferences.get("bootloader.path");
        string effectiveBoardsTxtLocation = "";
        // A bootloader.path of the form package:path names a folder in the bootloaders folder of
        // that package's platform of the board's architecture.
        if (path.IndexOf(':') == -1) 
        {
            effectiveBoardsTxtLocation = boardPreferences.BoardsTxtLocation;
        } 
        else
        {
            effectiveBoardsTxtLocation = boardPreferences.Mcuapp.Packages[path.Split(':')[0]].getPlatforms()[boardPreferences.TargetPlatform.Name].getFolder().FullName;
        }
        // The hex file sits in <location>/bootloaders/<path>, using the part after the colon when
        // the path has one, and an empty path uses the bootloaders folder itself. For example, a
        // path of pkg:caterina gives .../bootloaders/caterina, and bootloader.file is appended to
        // that.
        DirectoryInfo bootloaderRoot = new DirectoryInfo(effectiveBoardsTxtLocation + Path.DirectorySeparatorChar + "bootloaders");
        DirectoryInfo bootloader;
        if (string.IsNullOrEmpty(path)) 
        {
            bootloader = bootloaderRoot;
        } 
        else if (path.IndexOf(':') > -1) 
        {
            bootloader = new DirectoryInfo(bootloaderRoot.FullName + Path.DirectorySeparatorChar + path.Substring(path.IndexOf(':') + 1));
        } 
        else 
        {
            bootloader = new DirectoryInfo(bootloaderRoot.FullName + Path.DirectorySeparatorChar + path);
        }
        List<string> upload_params = new List<string>();
        
        upload_params.Add("-Uflash:w:\"" + bootloader.FullName + Path.DirectorySeparatorChar + boardPreferences.get("bootloader.file") + "\":i");
        upload_params.Add("-Ulock:w:" + boardPreferences.get("bootloader.lock_bits") + ":m");
        return avrdude(progCommands, upload_params);
    }

    /// <summary>
    /// Builds the programmer flags, starting with -c protocol. Usb communication adds -Pusb. Serial
    /// communication adds the Windows device path of the selected serial port, plus -b speed when
    /// speed is set. Other communication values add no port. -F is added only for a force value of
    /// 'true' (case-insensitive), and -i only when a delay is set.
    /// </summary>
    private List<string> getProgrammerCommands(MCUPreferencesMap programmerPreferences, string programmer) 
    {
        List<string> parameters = new List<string>();
        parameters.Add("-c" + programmerPreferences.get("protocol"));
    
        if ("usb".Equals(programmerPreferences.get("communication"))) 
        {
            parameters.Add("-Pusb");
        } 
        else if ("serial".Equals(programmerPreferences.get("communication"))) 
        {
            var s = "";
            parameters.Add("-P\\\\.\\" + s + Editor.SerialUploadPortName);
            if (programmerPreferences.get("speed") != "") 
            {
                parameters.Add("-b" + programmerPreferences.get("speed"));
            }
        }
        if (programmerPreferences.get("force") != "" && programmerPreferences.get("force").ToLower().Equals("true"))
            parameters.Add("-F");
        if (programmerPreferences.get("delay") != "") 
        {
            parameters.Add("-i" + programmerPreferences.get("delay"));
        }
        return parameters;
    }
    /// <summary>
    /// Merges into tool_prefs, in this order, the package tool for a 'package:tool' program.tool,
    /// board prefs, programmer prefs, the target platform's tool and the tools.&lt;tool&gt;
    /// subtree. It then adds the build path, project name, verbosity and serial port keys, and
    /// expands and runs program.pattern from program.start.path.
    /// </summary>
    public bool uploadUsingProgrammer15(MCUPreferencesMap prog_prefs, string buildPath, string className)
    {
        MCUTargetPlatform platform = boardPreferences.TargetPlatform;
        MCUPreferencesMap tool_prefs = new MCUPreferencesMap();
        var programmerUploadTool = prog_prefs.get("program.tool");
        var programmerUploadPckg = "";
        // A failed package-tool lookup is swallowed, so only the later maps contribute.
        if (programmerUploadTool.IndexOf(":") > -1)
        {
            try
            {
                programmerUploadPckg = programmerUploadTool.Split(':')[0];
                programmerUploadTool = programmerUploadTool.Split(':')[1];
                tool_prefs.putAll(boardPreferences.Mcuapp.Packages[programmerUploadPckg].getPlatforms()[platform.Name].getTool(programmerUploadTool));
            }
            catch { }
        }
        tool_prefs.putAll(boardPreferences);
        tool_prefs.putAll(prog_prefs);
        try { tool_prefs.putAll(platform.getTool(programmerUploadTool)); }
        catch { }

        tool_prefs.putAll(tool_prefs.createSubTree("tools").createSubTree(programmerUploadTool));
        tool_prefs.put("build.path", buildPath);
        tool_prefs.put("build.project_name", className);

        // If reading the params key fails, the exception is swallowed and program.verbose stays
        // unset.
        try
        {
            if (verbose)
                tool_prefs.put("program.verbose", tool_prefs.getOrExcept("program.params.verbose"));
            else
                tool_prefs.put("program.verbose", tool_prefs.getOrExcept("program.params.quiet"));
        }
        catch { }
        try
        {
            var COM = Editor.SerialUploadPortName;
            tool_prefs.put("serial.port.file", COM);
            tool_prefs.put("serial.port", COM);
            tool_prefs.put("serial.port.num", COM.Replace("COM",""));
        }
        catch { }

        try
        {
            // A cmd.setwinpath value of 'true' sets MustSetWinPathForCommand on this uploader
            // before the command runs. It is not cleared here.
            if (tool_prefs.get("cmd.setwinpath") == "true") MustSetWinPathForCommand = true;
            // program.pattern is read inside the try, so a failure here is rethrown wrapped in the
            // upload error message with the original exception as its inner exception.
            var pattern = tool_prefs.getOrExcept("program.pattern");
            string[] format = tool_prefs.getMergeAndEmpty("program.pattern");
            return executeUploadCommand(format, tool_prefs.getMergeAndToString("program.start.path"));
        }
        catch (Exception e)
        {
            throw new Exception("Error during upload using programmer\r\n" + e.Message, e);
        }
    }
    /// <summary>
    /// Merges board prefs, programmer prefs and the platform's entry for bootloader.tool, and
    /// throws when that entry is empty. It sets the erase and bootloader verbosity keys from
    /// params.verbose or params.quiet. It runs erase.pattern when that expands to anything, waits
    /// 400 ms, then runs bootloader.pattern. A failed erase returns false before burning, and
    /// exceptions are wrapped.
    /// </summary>
    public bool burnBootloader15(MCUPreferencesMap programmerPrefs, string programmer)
    {
        MCUTargetPlatform platform = boardPreferences.TargetPlatform;
        MCUPreferencesMap tool_prefs = new MCUPreferencesMap(); //for tools
        tool_prefs.putAll(boardPreferences);
        tool_prefs.putAll(programmerPrefs);

        MCUPreferencesMap selected_tool_prefs = new MCUPreferencesMap();
        var bootloaderTool = tool_prefs.getOrExcept("bootloader.tool");
        selected_tool_prefs.putAll(platform.getTool(bootloaderTool));
        if (selected_tool_prefs.Count == 0) throw new Exception(string.Format("Could not find tool {0}", bootloaderTool));
        tool_prefs.putAll(selected_tool_prefs);
        if (verbose)
        {
            tool_prefs.put("erase.verbose", tool_prefs.getOrExcept("erase.params.verbose"));
            tool_prefs.put("bootloader.verbose", tool_prefs.getOrExcept("bootloader.params.verbose"));
        }
        else
        {
            tool_prefs.put("erase.verbose", tool_prefs.getOrExcept("erase.params.quiet"));
            tool_prefs.put("bootloader.verbose", tool_prefs.getOrExcept("bootloader.params.quiet"));
        }

        try
        {
            var eraseCmds = tool_prefs.getMergeAndEmpty("erase.pattern");
            if (eraseCmds.Length > 0)
            {
                if (!executeUploadCommand(eraseCmds)) return false;
                Thread.Sleep(400);
            }

            var burnCmds = tool_prefs.getMergeAndEmpty("bootloader.pattern");

            return executeUploadCommand(burnCmds);
        }
        catch (Exception e)
        {
            throw new Exception("Burn bootloader failed with an exception", e);
        }
    }
    /// <summary>
    /// p1 comes before p2, so programmer flags precede the operation flags in the command.
    /// </summary>
    public virtual bool avrdude(List<string> p1, List<string> p2) 
    {
        List<string> pp = new List<string>(p1);
        pp.AddRange(p2);
        return avrdude(pp);
    }
    
    /// <summary>
    /// Read on every access, so it follows the editor's current board selection.
    /// </summary>
    public virtual Board boardPreferences
    {
        get { return Editor.SelectedBoard; }
    }

    /// <summary>
    /// Runs an already complete command list with nothing added in front.
    /// </summary>
    public virtual bool avrdude15(List<string> parameters)
    {
        return executeUploadCommand(parameters);
    }
    /// <summary>
    /// Starts the command with the quoted avrdude from the avr-gcc directory plus -C config, or
    /// with the quoted wrapper builder alone when one is set. Verbose adds four -v, otherwise two
    /// -q are added, and -p comes from build.mcu. For example, non-verbose with mcu atmega328p
    /// gives "…/avrdude" -C"…" -q -q -patmega328p, followed by the caller's arguments.
    /// </summary>
    public virtual bool avrdude(List<string> parameters) 
    {
        List<string> commandA = new List<string>();
        string builder = boardPreferences.uploaderWrapper_BuilderLocation;
        if (builder == "") 
        {
            commandA.Add("\"" + SketchBase.GlobalProperties.AvrGccDirectory + "/avrdude" + "\"");
            commandA.Add("-C\"" + SketchBase.GlobalProperties.AvrGccConfigFileFullName + "\"");
        } 
        else 
        {
            commandA.Add("\"" + builder + "\"");
        }
        if (verbose) 
        {
            commandA.Add("-v");
            commandA.Add("-v");
            commandA.Add("-v");
            commandA.Add("-v");
        } 
        else 
        {
            commandA.Add("-q");
            commandA.Add("-q");
        }
        commandA.Add("-p" + Editor.getBoardPreferences().get("build.mcu"));
        commandA.AddRange(parameters);
        return executeUploadCommand(commandA);
    }
}
}
