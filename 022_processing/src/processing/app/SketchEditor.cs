/*
 * Holds the loaded sketch, the selected board and the upload options for one session, and routes
 * messages and uploads for it. Each Post method forwards to the IdeMessageConsumer and then pumps
 * the Windows Forms message loop so the display updates during long work. When no consumer is set,
 * the message is written to the console instead. The board is stored as an index into the shared
 * SketchBase.Boards list and looked up on each access. Upload picks one of four paths: a board run
 * command, a shell command, an SSH upload to a discovered network port, or an AvrdudeUploader
 * upload to a serial port or programmer. UploadWwwFiles sends web files over SSH.
 */
using System;
using System.Diagnostics;
using System.Windows.Forms;
using Visual.Micro.Utils;

namespace processing.app
{
    using processing.app.debug;
    using Visual.Micro.ProgramConfiguration;

	public class SketchEditor
	{
        private SketchBuilder sketch;
		private IdeMessageConsumer messageConsumer;
		/// <summary>
		/// Port name used by uploads, and also the lookup key into SketchBase.discoveredPorts.
		/// </summary>
		public string SerialUploadPortName;
		private string sketchText;
        private string _SketchFullName;
        public PApplet pApplet;
        /// <summary>
        /// Set by the upload methods to the discovered port they are using.
        /// </summary>
        public BoardPort boardPort;

        private SketchBuilder _activeBuilder;
        /// <summary>
        /// Clears the sketch text. The constructor calls it, so getText starts from an empty
        /// string.
        /// </summary>
        public void init()
        {
            sketchText = "";
         }
        public PApplet SketchApplication{ get { return pApplet; } }
        public string ProgrammerName = "";
        public bool ProgrammerUploadUsing = false;
        public bool UploadVerify = false;
        public bool SubstitueUnicode = false;

        private int _selectedBoardIndex = 0;
        public bool VerboseUpload = false;
		public SketchEditor(IdeMessageConsumer messageConsumer, PApplet lApplet)
		{
            pApplet = lApplet;
			this.messageConsumer= messageConsumer;
            init();
        }

		/// <summary>
		/// Can be replaced or set to null at any time; while it is null, every Post method writes
		/// to the console instead.
		/// </summary>
		public IdeMessageConsumer ApplicationMessageConsumer
		{
			get{return this.messageConsumer;}
			set{this.messageConsumer=value;}
		}

		public SketchBuilder Sketch
		{
			[DebuggerStepThrough]get{return this.sketch;}
		}

		public string SketchFullName
		{
			[DebuggerStepThrough]get{return this._SketchFullName;}
		}


        /// <summary>
        /// Both LoadSketch overloads record the file name and replace the current sketch with a new
        /// SketchBuilder tied to this editor. This overload also passes the program settings.
        /// </summary>
        public SketchBuilder LoadSketch(string sketchFullFileName, ProgramSettings ps)
        {
            this._SketchFullName = sketchFullFileName;
            this.sketch = new SketchBuilder(this, sketchFullFileName, ps);
            return this.sketch;
        }

        public SketchBuilder LoadSketch(string sketchFullFileName)
        {
            this._SketchFullName = sketchFullFileName;
            this.sketch = new SketchBuilder(this, sketchFullFileName);
            return this.sketch;
        }


        [DebuggerStepThrough]
        public string getText() { return this.sketchText; }

        /// <summary>
        /// Index into SketchBase.Boards.BoardsList. It is not range-checked here, so SelectedBoard
        /// throws for an index outside the list.
        /// </summary>
        public int SelectedBoardIndex { 
            [DebuggerStepThrough] 
            get 
            {
                return _selectedBoardIndex;
            }
            set 
            {
                _selectedBoardIndex = value;
            } 
        }

        /// <summary>
        /// Get the selectedBoard Preferences
        /// </summary>
        public Board SelectedBoard { [DebuggerStepThrough] get { return SketchBase.Boards.BoardsList[SelectedBoardIndex];} 
            // Setting a board that is not in the list selects index 0 instead of failing.
            set {SelectedBoardIndex = SketchBase.Boards.BoardsList.IndexOf(value);if (SelectedBoardIndex == -1)SelectedBoardIndex = 0; } }

        /// <summary>
        /// Selects the first board whose name matches, ignoring case, and returns true. With no
        /// match it returns false and leaves the selection unchanged.
        /// </summary>
        public bool SelectBoardByName(string BoardName)
        {
            int iFound = 0;
            foreach ( Board b in SketchBase.Boards.BoardsList)
            {
                if (b.BoardName.ToLower() == BoardName.ToLower())
                {
                    SelectedBoardIndex = iFound;
                    return true;
                }
                iFound++;
            }
            return false;
        }
        /// <summary>
        /// Get the selectedBoard Preferences
        /// </summary>
        [DebuggerStepThrough] 
        public Board getBoardPreferences() { 
            return SelectedBoard; 
        }
        
        /// <summary>
        /// Get/Set the ActiveBuilder
        /// </summary>
        public SketchBuilder ActiveBuilder
        {
            get
            {
                return this._activeBuilder;
            }
            set
            {
                this._activeBuilder = value;
            }
        }

        /// <summary>
        /// Burns the bootloader using a programmer
        /// </summary>
        /// <param name="programmerName">name of the programmer</param>
        /// <param name="verbose">bool UploadVerbose</param>
        public void BurnBootLoader(string programmerName, bool verbose)
        {
            // The verbose flag is kept on the editor and also passed to the uploader before
            // burning with the selected board.
            VerboseUpload = verbose;
            Uploader uploader = new AvrdudeUploader(this);
            uploader.verbose = verbose;
            if ( uploader.burnBootloader(SelectedBoard, programmerName))
            {
            }
            else
            {
            }

        }

        /// <summary>
        /// Gets a snippet of text from the sketch
        /// </summary>
        /// <param name="start">int start</param>
        /// <param name="stop">int stop</param>
        /// <returns>string</returns>
        public string getText(int start, int stop)
        {
            // Returns stop - start characters beginning at start; for example, start 2 and stop 5
            // give the characters at 2, 3 and 4. Substring throws when the range falls outside
            // sketchText.
            string sText = sketchText.Substring(start, stop - start);
            return sText;
        }


        /// <summary>
        /// Information returned during disassemly
        /// </summary>
        /// <param name="sMsg"></param>
        /// <param name="fileOrPath"></param>
        public void PostDisassemblyNotificationMessage(string sMsg , string fileOrPath )
        {

            if (ApplicationMessageConsumer != null)
            {
                ApplicationMessageConsumer.disassemblyViewResult(sMsg, fileOrPath);
                RefreshDisplay();
            }
            else
            {
                System.Console.WriteLine(sMsg);
            }

        }
        /// <summary>
        /// Information returned during disassembly
        /// </summary>
        /// <param name="sMsg"></param>
        public void PostDisassemblyNotificationMessage(string sMsg)
        {
            if (ApplicationMessageConsumer != null)
            {
                ApplicationMessageConsumer.disassemblyViewResult(sMsg);
                RefreshDisplay();
            }
            else
            {
                System.Console.WriteLine(sMsg);
            }
        }
        /// <summary>
        /// General information about task
        /// </summary>
        /// <param name="sMsg"></param>
        public void PostStatusNotificationMessage(string sMsg)
        {

            if (ApplicationMessageConsumer != null)
            {
                ApplicationMessageConsumer.statusMessage(sMsg);
                RefreshDisplay();
            }
            else
            {
                System.Console.WriteLine(sMsg);
            }
        }
        /// <summary>
        /// General messages from the build process
        /// </summary>
        /// <param name="sMsg"></param>
        public void PostCompilerMessage(string sMsg)
        {

            if (ApplicationMessageConsumer != null) 
            {
                ApplicationMessageConsumer.compilerMessage(sMsg);
                RefreshDisplay();
            }
            else System.Console.WriteLine(sMsg);
        }
        /// <summary>
        /// Informs user of compilation errors
        /// </summary>
        /// <param name="sMsg"></param>
        /// <param name="re"></param>
        public void PostCompilerErrorMessage(string sMsg, RunnerException re)
        {
            if (ApplicationMessageConsumer != null)
            {
                ApplicationMessageConsumer.compilerFileExceptionMessage(sMsg, re);
                RefreshDisplay();
            }
            else System.Console.WriteLine(sMsg);
        }

        /// <summary>
        /// messages from the build process
        /// </summary>
        /// <param name="sMsg"></param>
        public void PostBuilderMessage(string sMsg)
        {
            if (ApplicationMessageConsumer != null)
            {
                ApplicationMessageConsumer.builderMessage(sMsg);
                RefreshDisplay();
            }
            else System.Console.WriteLine(sMsg);
        }
        /// <summary>
        /// General upload messages
        /// </summary>
        /// <param name="sMsg"></param>
        public void PostUploaderMessage(string sMsg)
        {
            if (ApplicationMessageConsumer != null)
            {
                ApplicationMessageConsumer.uploaderMessage(sMsg);
                RefreshDisplay();
            }
            else System.Console.WriteLine(sMsg);
        }

        /// <summary>
        /// Upload error messages
        /// </summary>
        /// <param name="sMsg"></param>
        /// <param name="ex"></param>
        public void PostUploaderExceptionMessage(string sMsg, RunnerException ex)
        {
            if (ApplicationMessageConsumer != null)
            {
                ApplicationMessageConsumer.uploaderExceptionMessage(sMsg, ex);
                RefreshDisplay();
            }
            else System.Console.WriteLine(sMsg);
        }



        /// <summary>
        /// Application.DoEvents processes pending window messages, so output posted during a long
        /// build or upload appears before the work ends. It also lets other UI events run in
        /// between.
        /// </summary>
        public void RefreshDisplay()
        {
            Application.DoEvents();
        }

        /// <summary>
        /// Looks up SerialUploadPortName among the discovered ports and uploads the web files over
        /// SSH when it is a network port. Returns false when the port is not a network one, the SSH
        /// uploader is not usable, or the upload fails. Other paths end with the done message and
        /// true.
        /// </summary>
        public bool UploadWwwFiles(bool verbose)
        {
            SketchEditor thisSE = this;
            try
            {
                string portName = thisSE.SerialUploadPortName;
                bool isNetworkPort = false;
                try
                {
                    if ((SketchBase.discoveredPorts != null) )
                    {
                        if (SketchBase.discoveredPorts.ContainsKey(portName))
                        {
                            boardPort = SketchBase.discoveredPorts[portName];
                            if (boardPort.getProtocol() != "network")
                            {
                                thisSE.PostUploaderMessage("Please select a network host. The port '" + boardPort + "' is not valid");
                                return false;
                            }
                            isNetworkPort = true;
                            SSHUploader sUploader = new SSHUploader(thisSE);
                            if (!sUploader.IsValidForUse)
                            {
                                thisSE.PostUploaderMessage("Upload cancelled");
                                return false;

                            }
                            sUploader.verbose = verbose;
                            thisSE.PostUploaderMessage("Uploading to web server at " + boardPort.getLabel());
                            bool sSucceeded = sUploader.uploadWwwUsingPreferences();
                            if (!sSucceeded)
                            {
                                thisSE.PostUploaderMessage("Upload failed");
                                return false;
                            }


                        }
                    }
                }
                catch
                {

                }
            }
            catch (RunnerException re)
            {
                thisSE.PostUploaderExceptionMessage(re.Message, re);
                return false;
            }
            thisSE.PostUploaderMessage("Done uploading www files");
            return true;
        }

        /// <summary>
        /// Uploads either a runcommand or to the board
        /// </summary>
        /// <param name="verbose">should operation be verbose</param>
		public bool Upload(bool verbose)
		{
			SketchEditor thisSE=this;

            // A board run command takes precedence over runcmd, and either one replaces the normal
            // upload. The sketch name, folder and build path are set as process environment
            // variables first so that placeholders in the command expand. For example,
            // %SKETCH_BUILD_PATH%\%SKETCH%.exe with build path C:\b and sketch Blink becomes
            // C:\b\Blink.exe.
            if (SelectedBoard.get("build.command.run") != "")
            {
                System.Environment.SetEnvironmentVariable("SKETCH", this.sketch.getName(), EnvironmentVariableTarget.Process);
                System.Environment.SetEnvironmentVariable("SKETCH_PATH", this.sketch.primaryFile.DirectoryName, EnvironmentVariableTarget.Process);
                System.Environment.SetEnvironmentVariable("SKETCH_BUILD_PATH", this.sketch.BuildPath, EnvironmentVariableTarget.Process);
                string commandToExecute = System.Environment.ExpandEnvironmentVariables(SelectedBoard.get("build.command.run"));
                try
                {
                    Uploader uploader = new AvrdudeUploader(thisSE);
                    // run uses executeCommand, while runcmd below uses executeShellCommand. Both
                    // receive the build path, and a false result or an exception is reported and
                    // returns false.
                    if (uploader.executeCommand(commandToExecute, this.sketch.BuildPath))
                    {
                        this.PostUploaderMessage("Running " + commandToExecute);
                        return true;
                    }
                    else
                    {
                        this.PostUploaderMessage("Error running '"+commandToExecute+"'");
                        return false;
                    }
                }
                catch ( System.Exception Ex )
                {
                    this.PostUploaderMessage("Unable to run '" + commandToExecute+"'\r\n\t"+Ex.Message);
                    return false;
                }
            }
            else if (SelectedBoard.get("build.command.runcmd") != "")
            {
                System.Environment.SetEnvironmentVariable("SKETCH", this.sketch.getName(), EnvironmentVariableTarget.Process);
                System.Environment.SetEnvironmentVariable("SKETCH_PATH", this.sketch.primaryFile.DirectoryName, EnvironmentVariableTarget.Process);
                System.Environment.SetEnvironmentVariable("SKETCH_BUILD_PATH", this.sketch.BuildPath, EnvironmentVariableTarget.Process);
                string commandToExecute = System.Environment.ExpandEnvironmentVariables(SelectedBoard.get("build.command.runcmd"));
                try
                {
                    Uploader uploader = new AvrdudeUploader(thisSE);
                    if (uploader.executeShellCommand(commandToExecute, this.sketch.BuildPath))
                    {
                        this.PostUploaderMessage("Running file://" + commandToExecute);
                        return true;
                    }
                    else
                    {
                        this.PostUploaderMessage("Error running '" + commandToExecute + "'");
                        return false;
                    }
                }
                catch (System.Exception Ex)
                {
                    this.PostUploaderMessage("Unable to run '" + commandToExecute + "'\r\n\t" + Ex.Message);
                    return false;
                }
            }
            else
            {
                // With the Upload Using flag, ProgrammerName wins, and an empty name falls back to
                // the board's programmer, cancelling if the board has none. Without the flag, a
                // board with its own programmer uses that programmer. Otherwise a serial port is
                // required, unless the board ignores serial during upload, in which case the
                // target is USB.
                string targetPort = "bootloader";
                if (SelectedBoard.HasProgrammer || ProgrammerUploadUsing )
				{
                    if (ProgrammerUploadUsing)
                    {
                        if (ProgrammerName == "")
                        {
                            if (SelectedBoard.Programmer == null)
                            {
                                this.PostUploaderMessage("'Upload Using' requires a programmer. Upload cancelled.");
                                return false;
                            }
                            targetPort = SelectedBoard.Programmer.Name;
                        }
                        else
                        {
                            targetPort = ProgrammerName;
                        }
                    }
                    else
                    {
                        targetPort = SelectedBoard.Programmer.Name;
                    }
				}
				else
				{
					if ( thisSE.SerialUploadPortName == "" && !SelectedBoard.ignoreSerialDuringUpload)
					{
                        this.PostUploaderMessage("Upload requires a serial port or programmer. Upload cancelled.");
                        return false;
					}
					if ( !SelectedBoard.ignoreSerialDuringUpload)
					{
						targetPort = thisSE.SerialUploadPortName;
					}
					else
					{
						targetPort="USB";
					}
				}
				string uploadedExtraInfo="";
				try
				{
                    bool isNetworkPort = false;
                    // A target found among the discovered ports with protocol network is uploaded
                    // over SSH, and only for boards whose upload.via_ssh is "true". isNetworkPort
                    // then keeps the serial upload below from running.
                    try
                    {
                        if ((SketchBase.discoveredPorts != null))
                        {
                            if (SketchBase.discoveredPorts.ContainsKey(targetPort))
                            {
                                boardPort = SketchBase.discoveredPorts[targetPort];
                                if (boardPort.getProtocol() == "network")
                                {
                                    if (this.SelectedBoard.get("upload.via_ssh") != "true")
                                    {
                                        this.PostUploaderMessage("This board does not support network upload\r\nHave you selected the right board and port?");
                                        return false;

                                    }
                                    isNetworkPort = true;
                                    SSHUploader sUploader = new SSHUploader(thisSE);
                                    if (!sUploader.IsValidForUse)
                                    {
                                        this.PostUploaderMessage("Upload cancelled");
                                        return false;

                                    }
                                    sUploader.verbose = verbose;
                                    this.PostUploaderMessage("Uploading to "+boardPort.getLabel());
                                    bool sSucceeded = sUploader.uploadUsingPreferences(thisSE.Sketch.BuildPath, thisSE.Sketch.getName(), verbose, ProgrammerUploadUsing, ProgrammerName);
                                    if (!sSucceeded)
                                    {
                                        this.PostUploaderMessage("Upload failed");
                                        return false;
                                    }


                                }
                            }
                        }
                    }
                    catch
                    {

                    }
                    if (!isNetworkPort)
                    {
                        // An undiscovered target with a dot after its first character is taken as
                        // a network host that is missing. For example, myboard.local stops here,
                        // while COM3 goes on to the serial upload.
                        if (targetPort.IndexOf(".") > 0)
                        {
                            this.PostUploaderMessage("The host has not been found on the network. (Host="+targetPort+")");
                            this.PostUploaderMessage("Upload failed");
                            return false;
                        }
                    }
                    if (!isNetworkPort)
                    {
                        this.PostUploaderMessage("Uploading to I/O board using '" + targetPort + "'");
                        // The serial or programmer upload goes through AvrdudeUploader, and any
                        // extra text it reports is appended to the final done message.
                        Uploader uploader = new AvrdudeUploader(thisSE);
                        bool result = uploader.uploadUsingPreferences(thisSE.Sketch.BuildPath, thisSE.Sketch.getName(), verbose, ProgrammerUploadUsing, ProgrammerName);
                        uploadedExtraInfo = uploader.uploadedMessageExtra;
                        if (!result)
                        {
                            this.PostUploaderMessage("The uploader returned an error");
                            return false;
                        }
                    }

				}
				catch (RunnerException re)
				{
					// A RunnerException from the upload is posted together with its details, and
					// the upload reports false.
					thisSE.PostUploaderExceptionMessage(re.Message,re);
					return false;
				}
                
				thisSE.PostUploaderMessage("Done uploading" + uploadedExtraInfo);
			}
            return true;
		}
	}
}
