/*
 * Holds the state of one open sketch for uploading: the loaded SketchBuilder, the selected board's
 * index into the shared board list, the serial port name and the programmer options. Each status,
 * compiler, builder and uploader message goes to an IdeMessageConsumer when one is set, or to the
 * console otherwise. LoadSketch must run before Upload or UploadWwwFiles, because both read the
 * sketch's build path and name. Upload tries three paths in order: a board-defined run command, a
 * board-defined shell command, or a real upload. A real upload resolves a port or programmer name
 * and hands it to an SSH uploader for network ports or an avrdude uploader otherwise.
 */
using processing.app.debug;
using System;
using System.Collections.Generic;
using System.IO;
using Visual.Micro.ProgramConfiguration;
using Visual.Micro.Utils;


namespace processing.app
{
    public class SketchEditor
    {
        List<string> _ProjectSourceFileList;
       
 
        
        
        /// <summary>
        /// Keeps the caller's list object itself, so later changes the caller makes to that list
        /// show through this field.
        /// </summary>
        public void setprojectSourceFileList(List<string> fl)
        {
            _ProjectSourceFileList = fl;
        }

       
        /// <summary>
        /// Replaced by each LoadSketch call; Upload and UploadWwwFiles read its name and build
        /// path, so they need a sketch loaded first.
        /// </summary>
        SketchBuilder sketch;
        IdeMessageConsumer messageConsumer;
        /// <summary>
        /// Used as a key into SketchBase.discoveredPorts. An empty string means no port was chosen,
        /// which Upload rejects unless the board ignores serial during upload.
        /// </summary>
        public string SerialUploadPortName;
        /// <summary>
        /// Emptied by init; both getText overloads read from it.
        /// </summary>
        string sketchText;
        public PApplet pApplet;
        /// <summary>
        /// Left holding whichever port Upload or UploadWwwFiles resolved last.
        /// </summary>
        public BoardPort boardPort;

       
        public void init()
        {
            sketchText = "";
        }


        public PApplet SketchApplication
        {
            get { return pApplet; }
        }
 

        /// <summary>
        /// Only read when ProgrammerUploadUsing is true; empty means fall back to the selected
        /// board's own programmer.
        /// </summary>
        public string ProgrammerName = "";
        /// <summary>
        /// When true, Upload takes the programmer branch even if the board has no programmer of its
        /// own, and the flag is also passed on to the uploaders.
        /// </summary>
        public bool ProgrammerUploadUsing = false; 
        public bool UploadVerify = false;
        public bool SubstitueUnicode = false;

        /// <summary>
        /// Index into SketchBase.Boards.BoardsList; it starts at 0, the first board, and
        /// SelectedBoard treats -1 or a too-large value as no selection.
        /// </summary>
        int _selectedBoardIndex = 0; 
              string _sketchPath = "";


        public bool VerboseUpload = false;
        /// <summary>
        /// Runs init after storing both references, so a new editor always starts with empty sketch
        /// text.
        /// </summary>
        public SketchEditor(IdeMessageConsumer messageConsumer, PApplet lApplet)
        {
            pApplet = lApplet;
            this.messageConsumer = messageConsumer;
            init();
        }

        public IdeMessageConsumer ApplicationMessageConsumer
        {
            get
            {
                return messageConsumer;
            }

            set
            {
                messageConsumer = value;
            }

        }

        public SketchBuilder Sketch
        {
            [System.Diagnostics.DebuggerStepThrough]
            get
            {
                return sketch;
            }
        }

        string _SketchFullName;
        public string SketchFullName
        {
            [System.Diagnostics.DebuggerStepThrough]
            get
            {
                return _SketchFullName;
            }
        }
        public string SketchPath
        {
            get
            {
                return _sketchPath;

            }
        }

        


        /// <summary>
        /// Records the full file name and its directory, e.g. "C:\s\Blink\Blink.ino" gives
        /// SketchPath "C:\s\Blink", then replaces the current builder. ActiveBuilder is separate
        /// and is not changed here.
        /// </summary>
        public SketchBuilder LoadSketch(string sketchFullFileName, ProgramSettings ps ) 
        {
            _SketchFullName = sketchFullFileName;

            _sketchPath = Path.GetDirectoryName(_SketchFullName);


            sketch = new SketchBuilder(this, sketchFullFileName, ps);

            return sketch;
        }
        /// <summary>
        /// Same as the overload above, but builds the sketch without passing program settings.
        /// </summary>
        public SketchBuilder LoadSketch(string sketchFullFileName)
        {
            _SketchFullName = sketchFullFileName;

            _sketchPath = Path.GetDirectoryName(_SketchFullName);


            sketch = new SketchBuilder(this, sketchFullFileName);

            return sketch;
        }
          
        [System.Diagnostics.DebuggerStepThrough]
        public String getText()
        {
            return sketchText;

        }

        /// <summary>
        /// The setter does no range check; SelectedBoard validates the index each time it is read.
        /// </summary>
        public int SelectedBoardIndex { 
            [System.Diagnostics.DebuggerStepThrough]
            get { return _selectedBoardIndex; }
            set { _selectedBoardIndex = value;}
        
        }

        /// <summary>
        /// Returns null instead of throwing: the exceptions below are caught right here, so their
        /// messages never reach callers. With 3 boards, index 3 fails 3 &gt; 2 and yields null; an
        /// index such as -2 passes the checks, the list indexer throws, and the catch again yields
        /// null.
        /// </summary>
        public Board SelectedBoard
        {
            [System.Diagnostics.DebuggerStepThrough]
            get {
                Board b;
                try
                {

                    if (SketchBase.Boards.BoardsList == null)
                        throw new System.Exception("Hardware board definitions were not found or not loaded");
                    if (SketchBase.Boards.BoardsList.Count == 0)
                        throw new System.Exception("Hardware board definitions were not found or not loaded");

                    if (this.SelectedBoardIndex == -1 || this.SelectedBoardIndex > SketchBase.Boards.BoardsList.Count-1 )
                        throw new System.Exception("Hardware board not found or a board has not been selected. Please select a different board");
                    b = SketchBase.Boards.BoardsList[this.SelectedBoardIndex];
                    return b;
                }
                catch (System.Exception) { }
                return null;
            }
            // A board not found in the list gives IndexOf -1, which falls back to index 0, the
            // first board.
            set {

                this.SelectedBoardIndex = SketchBase.Boards.BoardsList.IndexOf(value);
                if (this.SelectedBoardIndex == -1)
                    this.SelectedBoardIndex = 0; 
            }
     
        }

        /// <summary>
        /// Compares names case-insensitively by lowering both sides, so the first match wins. When
        /// nothing matches it returns false and leaves the current selection as it was.
        /// </summary>
        public bool SelectBoardByName(string BoardName)
        {
            int cc = 0;
            foreach (Board b in SketchBase.Boards.BoardsList)
            {
                if (b.BoardName.ToLower() == BoardName.ToLower())
                {
                    this.SelectedBoardIndex = cc;
                    return true; 
                }
                cc++;
            }
            return false; 
        }


        [System.Diagnostics.DebuggerStepThrough]
        public Board getBoardPreferences()
        {
            return this.SelectedBoard;

        }




        public SketchBuilder ActiveBuilder
        {
            get
            {
                return _activeBuilder;
            }

            set
            {
                _activeBuilder = value;
            }
        }

        /// <summary>
        /// Also stores the verbose flag on the editor itself, so later uploads inherit it until it
        /// is set again.
        /// </summary>
        public void BurnBootLoader(string programmerName, bool verbose)
        {
            VerboseUpload = verbose; 
            Uploader uploader = new AvrdudeUploader(this);
            uploader.verbose = verbose;
            uploader.burnBootloader(SelectedBoard, programmerName);
        }

     

        /// <summary>
        /// Treats stop as exclusive: start 2, stop 5 returns the three characters at 2, 3 and 4. A
        /// stop below start or past the text length makes Substring throw.
        /// </summary>
        public String getText(int start, int stop)
        {
            return sketchText.Substring(start, stop - start);
        }

        /// <summary>
        /// Every Post method below follows this pattern: forward to the consumer, then pump the UI
        /// so the text appears at once; with no consumer, the text goes to standard output instead.
        /// </summary>
        public void PostDisassemblyNotificationMessage(string sMsg, string fileOrPath)
        {
            if (ApplicationMessageConsumer != null)
            {
                ApplicationMessageConsumer.disassemblyViewResult(sMsg, fileOrPath);
                RefreshDisplay();
            }
            else
                System.Console.WriteLine(sMsg);

        }
        public void PostDisassemblyNotificationMessage(string sMsg)
        {
            if (ApplicationMessageConsumer != null)
            {
                ApplicationMessageConsumer.disassemblyViewResult(sMsg);
                RefreshDisplay();
            }
            else
                System.Console.WriteLine(sMsg);

        }
        public void PostStatusNotificationMessage(string sMsg)
        {
            if (ApplicationMessageConsumer != null)
            {
                ApplicationMessageConsumer.statusMessage(sMsg);
                RefreshDisplay();
            }
            else
                System.Console.WriteLine(sMsg);

        }

        public void PostCompilerMessage(string sMsg)
        {
            if (ApplicationMessageConsumer != null)
            {
                ApplicationMessageConsumer.compilerMessage(sMsg);
                RefreshDisplay();
            }
            else
                System.Console.WriteLine(sMsg);
        }

        public void PostCompilerErrorMessage(string sMsg, RunnerException re)
        {
            if (ApplicationMessageConsumer != null)
            {
                ApplicationMessageConsumer.compilerFileExceptionMessage(sMsg, re);
                RefreshDisplay();
            }

            else
                System.Console.WriteLine(sMsg);
        }

        public void PostBuilderMessage(string sMsg)
        {
            if (ApplicationMessageConsumer != null)
            {
                ApplicationMessageConsumer.builderMessage(sMsg);
                RefreshDisplay();
            }
            else
                System.Console.WriteLine(sMsg);
        }


        public void PostUploaderMessage(string sMsg)
        {
            if (ApplicationMessageConsumer != null)
            {
                ApplicationMessageConsumer.uploaderMessage(sMsg);
                RefreshDisplay();
            }
            else
                System.Console.WriteLine(sMsg);
        }

        public void PostUploaderExceptionMessage(string sMsg, RunnerException ex)
        {
            if (ApplicationMessageConsumer != null)
            {
                ApplicationMessageConsumer.uploaderExceptionMessage(sMsg, ex);
                RefreshDisplay();
            }
            else
                System.Console.WriteLine(sMsg);
        }

        /// <summary>
        /// DoEvents handles pending window messages so output repaints while long uploads run on
        /// the UI thread. It can also let other UI events run in the middle of an operation.
        /// </summary>
        public void RefreshDisplay()
        {
            System.Windows.Forms.Application.DoEvents();
        }

        
        SketchBuilder _activeBuilder;
        /// <summary>
        /// Needs SerialUploadPortName to be a discovered port whose protocol is "network". The bare
        /// catch below swallows any exception from the lookup or the upload, and then the method
        /// returns false without posting a message, as it also does when discoveredPorts is null.
        /// </summary>
        public bool UploadWwwFiles(bool verbose)
        {

            SketchEditor m_editor = this;

            try
            {
                String portName = m_editor.SerialUploadPortName;
                bool ok = false;
                try
                {
                    if (SketchBase.discoveredPorts != null)
                    {
                        if (SketchBase.discoveredPorts.ContainsKey(portName))
                        {
                            boardPort = SketchBase.discoveredPorts[portName];
                            if (boardPort.getProtocol() != "network")
                            {
                                PostUploaderMessage("Please select a network host. The port '" + boardPort + "' is not valid");
                                return false;
                            }
                            ok = true;
                            SSHUploader lup = new SSHUploader(m_editor);
                            if (lup.IsValidForUse == false)
                            {
                                PostUploaderMessage("Upload cancelled");
                                return false;
                            }
                            lup.verbose = verbose;
                            PostUploaderMessage("Uploading to web server at " + boardPort.getLabel());
                            bool status = lup.uploadWwwUsingPreferences();
                            if (status == false)
                            {
                                PostUploaderMessage("Upload failed");
                                return false;
                            }

                            PostUploaderMessage("Upload complete. The updated web server is available here http://" + boardPort.getOriginalName() + ".local/sd/" + Sketch.getName());
                            return true;

                        }
                        else
                        {
                            PostUploaderMessage("Www upload failed. The network host was not found at " + portName);
                            return false;
                        }
                    }
                }
                catch
                {
                    
               
                }

            }
            catch (RunnerException re)
            {
                this.PostUploaderExceptionMessage(re.Message, re);
                return false;
            }
            return false;
        }

        /// <summary>
        /// Returns true only when a board command ran successfully or the chosen uploader reported
        /// success; every failure posts an uploader message and returns false.
        /// </summary>
        public bool Upload(bool verbose)
        {
            SketchEditor m_editor = this;

            if (SelectedBoard == null)
            {
                PostUploaderMessage("Hardware board not found or a board has not been selected. Upload cancelled.");
                return false;
            }
            // A non-empty "build.command.run" setting replaces uploading entirely. The three
            // variables are set on the process first, so the command can use %SKETCH%,
            // %SKETCH_PATH% or %SKETCH_BUILD_PATH%; "%SKETCH_BUILD_PATH%\run.bat" expands to the
            // build path followed by "\run.bat". Being process-wide, the values stay set for later
            // child processes.
            if (SelectedBoard.get("build.command.run") != "")
            {
                // RUN Command where nothing gets uploaded
                Environment.SetEnvironmentVariable("SKETCH", sketch.getName(), EnvironmentVariableTarget.Process);
                Environment.SetEnvironmentVariable("SKETCH_PATH", sketch.primaryFile.DirectoryName, EnvironmentVariableTarget.Process); 
                Environment.SetEnvironmentVariable("SKETCH_BUILD_PATH", sketch.BuildPath, EnvironmentVariableTarget.Process);
                 
                string command = SelectedBoard.get("build.command.run");
                command = System.Environment.ExpandEnvironmentVariables(command);
               
                try
                {
                    AvrdudeUploader avrdudeUploader = new AvrdudeUploader(m_editor);
                    if (avrdudeUploader.executeCommand(command, sketch.BuildPath))
                    {
                        PostUploaderMessage("Running " + command);
                        return true;
                    }
                    else
                    {
                        PostUploaderMessage("Error running '" + command + "'");
                        return false;
                    }
                }
                catch (System.Exception e)
                {
                    PostUploaderMessage("Unable to run '" + command + "'\r\n\t" + e.Message);
                    return false;
                }
            }

            // Reached only when "build.command.run" is empty; it works the same way but runs the
            // command through executeShellCommand.
            if (SelectedBoard.get("build.command.runcmd") != "")
            {
                // RUNCMD Command where nothing gets uploaded
                Environment.SetEnvironmentVariable("SKETCH", sketch.getName(), EnvironmentVariableTarget.Process);
                Environment.SetEnvironmentVariable("SKETCH_PATH", sketch.primaryFile.DirectoryName, EnvironmentVariableTarget.Process);
                Environment.SetEnvironmentVariable("SKETCH_BUILD_PATH", sketch.BuildPath, EnvironmentVariableTarget.Process);

                string command = SelectedBoard.get("build.command.runcmd");
                command = System.Environment.ExpandEnvironmentVariables(command);

                try
                {
                    AvrdudeUploader avrdudeUploader = new AvrdudeUploader(m_editor);
                    if (avrdudeUploader.executeShellCommand(command, sketch.BuildPath))
                    {
                        PostUploaderMessage("Running file://" + command);
                        return true;
                    }
                    else
                    {
                        PostUploaderMessage("Error running '" + command + "'");
                        return false;
                    }
                }
                catch (System.Exception e)
                {
                    PostUploaderMessage("Unable to run '" + command + "'\r\n\t" + e.Message);
                    return false;
                }
            }


            // Ends up as a programmer name, a serial port name or "USB", and is then resolved
            // against the discovered ports.
            string uploadUsing = "bootloader";

            // An explicit ProgrammerName wins, then the board's programmer. A board with its own
            // programmer uses it even when ProgrammerUploadUsing is false.
            if (SelectedBoard.HasProgrammer || this.ProgrammerUploadUsing == true)
            {
                if (this.ProgrammerUploadUsing == true)
                {
                    if (this.ProgrammerName == "")
                    {
                        if (SelectedBoard.Programmer == null)
                        {
                            PostUploaderMessage("'Upload Using' requires a programmer. Upload cancelled.");
                            return false;
                        }
                        uploadUsing = SelectedBoard.Programmer.Name;
                    }
                    else
                        uploadUsing = this.ProgrammerName;
                }
                else
                    uploadUsing = SelectedBoard.Programmer.Name;
            }
            else
            {
                // An empty port name is accepted only for boards that ignore serial during upload,
                // which then upload with "USB".
                if (m_editor.SerialUploadPortName == "" && SelectedBoard.ignoreSerialDuringUpload == false)
                {
                    PostUploaderMessage("Upload requires a serial port or programmer. Upload cancelled.");
                    return false;
                }
                if (SelectedBoard.ignoreSerialDuringUpload == false)
                    uploadUsing = m_editor.SerialUploadPortName;
                else
                    uploadUsing = "USB";
            }

            string extra = "";

            
            
            try
            {
                bool isNetwork = false;
                bool ok = false;
                // Resolution order: discovered ports first. Failing that, any name containing a
                // dot is taken as a network host and wrapped in a new BoardPort whose address,
                // label and names are all that string.
                if (SketchBase.discoveredPorts != null)
                {
                    if (SketchBase.discoveredPorts.ContainsKey(uploadUsing))
                    {
                        ok = true;
                        boardPort = SketchBase.discoveredPorts[uploadUsing];
                    }
                }
                if (!ok)
                {
                    if (uploadUsing.IndexOf(".") != -1)
                    {

                        ok = true;
                        boardPort = new BoardPort();
                        boardPort.setAddress(uploadUsing);
                        boardPort.setBoardName(uploadUsing);
                        boardPort.setLabel(uploadUsing);
                        boardPort.setOriginalName(uploadUsing);
                        boardPort.setProtocol("network");
                    }


                }
                // Exceptions raised before isNetwork is set are swallowed here and fall through to
                // the checks below; once the SSH attempt has started they reach the outer handlers.
                try
                {
                    if (ok)
                    {
                        // Network upload also requires the board setting "upload.via_ssh" to equal
                        // "true" exactly.
                        if (boardPort.getProtocol() == "network")
                        {
                            if (SelectedBoard.get("upload.via_ssh") != "true")
                            {
                                PostUploaderMessage("This board does not support network upload\r\nHave you selected the right board and port?");
                                return false;
                            }
                            isNetwork = true;
                            // we are using Secure Shell (SSH) to upload
                            SSHUploader sshUploader = new SSHUploader(m_editor);
                            if (sshUploader.IsValidForUse == false)
                            {

                                PostUploaderMessage("Upload cancelled");
                                return false;

                            }
                            sshUploader.verbose = verbose;
                            PostUploaderMessage("Uploading to " + boardPort.getLabel());
                            // Sends the build path, sketch name and programmer choice; the
                            // uploader works out the rest from preferences.
                            bool status = sshUploader.uploadUsingPreferences(m_editor.Sketch.BuildPath, m_editor.Sketch.getName(), verbose, this.ProgrammerUploadUsing, this.ProgrammerName);
                           
                            
                            if (status == false)
                            {
                                PostUploaderMessage("Upload failed");
                                return false;
                            }

                        }

                    }

                }
                catch
                {
                    // Errors raised before isNetwork becomes true are dropped here so the avrdude
                    // path below can still run; once SSH has been chosen they reach the outer
                    // handlers instead.
                    if (isNetwork)
                        throw;
                }
                if (isNetwork == false)
                {
                    // Catches a dotted name that did not end up on the SSH path, e.g. a discovered
                    // port with a non-network protocol. The check uses > 0, so a name that starts
                    // with a dot is not caught here.
                    if (uploadUsing.IndexOf(".") > 0)
                    {
                        PostUploaderMessage("The host has not been found on the network. (Host=" + uploadUsing + ")");
                        PostUploaderMessage("Upload failed");
                        return false;

                    }
                }
              
                if (isNetwork == false)
                {
                    
                    // Shows the programmer's "name" setting when uploadUsing is a programmer key.
                    // For a serial port such as "COM3" the lookup fails and the empty catch keeps
                    // "COM3" as the label.
                    string uploadMethod =uploadUsing;
                    try
                    {
                        uploadMethod = SelectedBoard.TargetPlatform.Programmers[uploadUsing].get("name");
                    }
                    catch { }

                    PostUploaderMessage("Uploading to I/O board using '" + uploadMethod+"'");

                    AvrdudeUploader avrdudeUploader = new AvrdudeUploader(m_editor);
                    bool status = avrdudeUploader.uploadUsingPreferences(m_editor.Sketch.BuildPath, m_editor.Sketch.getName(), verbose, this.ProgrammerUploadUsing, this.ProgrammerName);
                    // Extra text from the uploader, appended to the final "Done uploading"
                    // message.
                    extra = avrdudeUploader.uploadedMessageExtra;

                    

                    if (status == false)
                    {
                        PostUploaderMessage("The uploader returned an error");
                        return false;
                    }
                }
            }
            catch (RunnerException re)
            {
                PostUploaderExceptionMessage(re.Message, re);
                return false;
            }
            catch (KeyNotFoundException)
            {
                PostUploaderMessage("Upload failed. Did you select the correct upload method for this board? (Missing key exception)");
                return false; 
            }
            catch (System.Exception ex)
            {
                PostUploaderMessage("Upload failed. Did you select the correct upload method for this board?" + Environment.NewLine + ex.ToString());
                return false;
            }
            // Reached only after a successful avrdude upload, or an SSH upload that did not report
            // failure.
            PostUploaderMessage("Done uploading" + extra);
            return true;
        }
    }
}
