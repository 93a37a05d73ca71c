/*
 * Uploads a compiled sketch, and an optional www folder beside the sketch, to a networked board
 * over SSH, then runs the board's flashing command remotely. The constructor looks up the password
 * in a runtime cache keyed by port address, prompts once if it is missing, caches any non-empty
 * answer, and sets IsValidForUse to false when no password is given. uploadUsingPreferences opens
 * an SCP or SFTP client chosen by GetProtocol, copies the hex to /tmp/sketch.hex and then the www
 * files, and closes that connection. runAVRDude then opens a separate SSH shell session to merge
 * the sketch, stop the bridge and run the upload pattern. The file client is held as dynamic, so
 * the scpFiles and scpFilesWWW overloads are picked at run time by the client's actual type;
 * authentication failures blank the cached password.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace Visual.Micro.TorneZaAPI.debug {
   public class SSHUploader : Uploader {
      /// <summary>
      /// Set to false only by the constructor, when neither the cache nor the prompt supplies a
      /// password; in that case userServerCredentials is left null.
      /// </summary>
      public bool IsValidForUse = true;
      /// <summary>
      /// Replaced with a fresh copy from the editor at the start of each upload; the upload methods
      /// also write LocalWWWPath into it for scpFilesWWW to read back.
      /// </summary>
      private Visual.Micro.TorneZaAPI.Board boardPreferences;
      /// <summary>
      /// Built once in the constructor from the port address, the ssh.user.name preference and the
      /// password; Pass is blanked after an authentication failure.
      /// </summary>
      private SshUtil.SshConnectionInfo userServerCredentials;

      public SSHUploader(Visual.Micro.TorneZaAPI.SketchEditor Editor) {
         this.Editor = Editor;
         boardPreferences = Editor.getBoardPreferences();

         // The cache key is "runtime.pwd." followed by the port address, so each board address
         // keeps its own password for the session.
         string PasswordInCache = Visual.Micro.TorneZaAPI.SketchBase.runtimeHostCredentials.get(getAuthorizationKey());
         if (string.IsNullOrEmpty(PasswordInCache)) {
            // The prompt is reached only on a cache miss or an empty cached value, which is what
            // an earlier authentication failure leaves behind.
            PasswordInCache = Visual.Micro.Dialogs.RequestSshLoginDetails.OpenDialogPromptUserPassword(port.getLabel());
            if (!string.IsNullOrEmpty(PasswordInCache)) {
               // An empty answer is not cached, so a cancelled prompt does not block a later
               // attempt from prompting again.
               Visual.Micro.TorneZaAPI.SketchBase.runtimeHostCredentials.put(getAuthorizationKey(), PasswordInCache);
            }
         }
         // Re-checked after the prompt: an empty result here means the user gave nothing, and the
         // uploader is marked unusable without any credentials built.
         if (string.IsNullOrEmpty(PasswordInCache)) {
            IsValidForUse = false;
            return;
         } else {
            userServerCredentials = SshUtil.GetUserCredentials();
            userServerCredentials.Host = port.getAddress();
            userServerCredentials.User = boardPreferences.get("ssh.user.name");
            userServerCredentials.Pass = PasswordInCache;
         }
      }
      private Visual.Micro.Utils.BoardPort port {
         get {
            return Editor.boardPort;
         }
      }
      /// <summary>
      /// Always true for this uploader, since every connection needs the password held under
      /// getAuthorizationKey.
      /// </summary>
      public bool requiresAuthorization {
         get {
            return true;
         }
      }
      public string getAuthorizationKey() {
         return "runtime.pwd." + port.getAddress();
      }

      /// <summary>
      /// Only the exact lowercase values "scp" and "sftp" are accepted; anything else, including
      /// null, "SFTP" or "ftp", falls through to the default. For example "sftp" returns "sftp",
      /// while "SFTP" is cleared to "" and becomes "scp".
      /// </summary>
      public string GetProtocol() {
         string protocolInUse = boardPreferences.get("ssh.filetransfer.protocol");

         if (protocolInUse != "scp" && protocolInUse != "sftp")
            protocolInUse = "";

         if (!string.IsNullOrEmpty(protocolInUse))
            return protocolInUse;
         else
            return "scp";
      }

      /// <summary>
      /// Copies only the www folder, with no sketch upload or flashing. Reaching the final return
      /// means connecting and copying raised no exception; the boolean from scpFilesWWW is not
      /// consulted, because it posts its own warnings.
      /// </summary>
      public bool uploadWwwUsingPreferences() {
         boardPreferences = Editor.getBoardPreferences(); //grab fresh prefs

         FileInfo fi = new FileInfo(Editor.SketchFullName);
         string folderPath = fi.DirectoryName;
         // Here the remote folder name is the sketch's directory name, not the sketch file name.
         string className = fi.Directory.Name;
         string LocalWWWPath = folderPath + "\\" + "www";
         // Stored in the preferences because scpFilesWWW reads the local path from there rather
         // than taking it as a parameter.
         boardPreferences.put("LocalWWWPath", LocalWWWPath);
         // Declared dynamic so one variable can hold either client type and the matching
         // scpFilesWWW overload is bound at run time.
         dynamic sshCp = null;
         try {
            string protocolInUse = GetProtocol();

            if (protocolInUse.Equals("scp"))
               sshCp = new Renci.SshNet.ScpClient(userServerCredentials.Host, userServerCredentials.User, userServerCredentials.Pass);
            else
               sshCp = new Renci.SshNet.SftpClient(userServerCredentials.Host, userServerCredentials.User, userServerCredentials.Pass);

            verboseMessage("Connecting ...");
            sshCp.Connect();
            verboseMessage("Connected");

            // Requires userServerCredentials to have been built; when IsValidForUse is false it is
            // null and creating the client fails first.
            scpFilesWWW(sshCp, className);
         } catch (Renci.SshNet.Common.SshAuthenticationException ex) {
            // This typed catch must stay ahead of the general one; it blanks both the cache and
            // the in-memory password so the next constructor prompts again.
            message(ex.Message);
            //bad password
            Visual.Micro.TorneZaAPI.SketchBase.runtimeHostCredentials.put(getAuthorizationKey(), ""); //clear
            userServerCredentials.Pass = "";
            return false;
         } catch (Exception ex) {
            // Failures without the SSH exception type are sorted by exact message text; "Auth
            // cancel" keeps the cached password, "Auth fail" clears it.
            if ("Auth cancel".Equals(ex.Message)) {
               message("Authorization cancelled");
               return false;
            } else if ("Auth fail".Equals(ex.Message)) {
               message("Authorization failed. Did you enter the correct password?\r\nPassword will be prompted during the next upload");
               //bad password
               Visual.Micro.TorneZaAPI.SketchBase.runtimeHostCredentials.put(getAuthorizationKey(), ""); //clear
               userServerCredentials.Pass = "";
               return false;
            } else {
               message(ex.Message);
               return false;
            }
         } finally {
            if (sshCp != null) {
               try {
                  dynamic viaSsh = sshCp;
                  // Close is called through dynamic dispatch, and any error is swallowed so a
                  // failed close cannot replace the method's result or exception.
                  viaSsh.Close();
                  verboseMessage("Connection closed");

               }
               catch (Exception) { }
            }
         }
         return true;
      }

      /// <summary>
      /// Runs in two phases: file transfer over SCP/SFTP inside the try, then remote flashing
      /// through runAVRDude on its own connection after the transfer client is closed. Returns
      /// false on any transfer failure without attempting to flash.
      /// </summary>
      public override bool uploadUsingPreferences(string buildPath, string className, bool verbose, bool ProgrammerUploadUsing, string mcuProgrammerOverrideName) {
         boardPreferences = Editor.getBoardPreferences(); //grab fresh prefs

         // board is another reference to boardPreferences, so the tool settings merged below land
         // in the stored preferences too.
         Visual.Micro.TorneZaAPI.Board board = boardPreferences;
         Visual.Micro.TorneZaAPI.MCUTargetPlatform TargetPlatform = board.TargetPlatform;
         FileInfo fi = new FileInfo(Editor.SketchFullName);
         string folderPath = fi.DirectoryName;
         string LocalWWWPath = folderPath + "\\" + "www";
         boardPreferences.put("LocalWWWPath", LocalWWWPath);

         // The programmer option has no meaning over the network, so it is reported and the normal
         // network upload proceeds.
         if (ProgrammerUploadUsing) {
            message("'Upload using programmer' has been ignored. Upload to network.");
         }

         dynamic sshCp = null;
         try {
            string protocolInUse = GetProtocol();
            if (protocolInUse.Equals("scp"))
               sshCp = new Renci.SshNet.ScpClient(userServerCredentials.Host, userServerCredentials.User, userServerCredentials.Pass);
            else
               sshCp = new Renci.SshNet.SftpClient(userServerCredentials.Host, userServerCredentials.User, userServerCredentials.Pass);

            verboseMessage("Connecting ...");
            sshCp.Connect();
            verboseMessage("Connected. Sending file(s) to the remote.");
            string uploadToolName = board.get("upload.tool");
            board.putAll(TargetPlatform.getTool(uploadToolName));
            // SketchOnly is true when the platform defines no "<tool>_remote" tool. In that case a
            // fixed run-avrdude pattern on /tmp/sketch.hex is used; otherwise the remote tool's
            // settings override those just merged.
            bool SketchOnly = TargetPlatform.getTool(uploadToolName + "_remote").Count == 0;
            if (SketchOnly) {
               board.put("upload.pattern", "/usr/bin/run-avrdude /tmp/sketch.hex");
            } else {
               board.putAll(TargetPlatform.getTool(uploadToolName + "_remote"));
            }

            // The hex with the bootloader is used only for a platform with a remote tool, and only
            // if that file was built; otherwise the compiled sketch is located from the board
            // preferences.
            FileInfo HexFileWithBootloader = new FileInfo(Path.Combine(buildPath, className + ".ino.with_bootloader.hex"));
            FileInfo HexFile = null;
            if (!SketchOnly && HexFileWithBootloader.Exists) {
               HexFile = HexFileWithBootloader;
            } else {
               CompilerUtils compilerUtils = new CompilerUtils();
               HexFile = compilerUtils.findCompiledSketch(board);
            }

            // Always sends the hex to /tmp/sketch.hex, the fixed path the later merge and
            // run-avrdude commands expect; failures here propagate to the outer catch.
            scpFiles(sshCp, folderPath, HexFile.DirectoryName, HexFile.Name);
            // The www copy has its own try so that its failure is only reported and the program
            // upload still goes ahead.
            try {
               // The notice is posted only when scpFilesWWW returns false, meaning there was no
               // local www folder or the copy failed.
               if (!scpFilesWWW(sshCp, className))
                  message("Uploading program now ...");
            } catch (Exception ex) {
               message(ex.Message);
            }

         } catch (Exception ex) {
            if ("Auth cancel".Equals(ex.Message)) {
               message("Authorization cancelled");
               return false;
            } else if ("Auth fail".Equals(ex.Message) || ex is Renci.SshNet.Common.SshAuthenticationException) {
               message("Authorization failed. Did you enter the correct password?\r\nPassword will be prompted during the next upload");
               Visual.Micro.LibShared.UserConfigSettings.Set("Ssh", getAuthorizationKey(), "");
               Visual.Micro.TorneZaAPI.SketchBase.runtimeHostCredentials.put(getAuthorizationKey(), ""); //clear
               userServerCredentials.Pass = "";
               return false;
            } else {
               // Without verbose output only the text before the first carriage return is shown,
               // which keeps multi-line SSH errors short.
               if (verbose)
                  message(ex.Message);
               else
                  message(getFirstLineOfMessage(ex.Message));
               return false;
            }
         } finally {
            if (sshCp != null) {
               try {
                  dynamic viaSsh = sshCp;
                  viaSsh.Close();
                  verboseMessage("Connection closed");
               }
               catch (Exception) { }
            }
         }
         // Reached only when the transfer phase raised nothing; flashing then uses a fresh SSH
         // session.
         return runAVRDude();
      }

      /// <summary>
      /// Splits on '\r' only: "a\r\nb" gives "a", while a message using bare '\n' line breaks is
      /// returned whole.
      /// </summary>
      private string getFirstLineOfMessage(string s) {
         string[] lines = s.Split(new char[] { '\r' });
         return lines[0];
      }

      private void sshCp_OnTransferStart(string src, string dst, int transferredBytes, int totalBytes, string message) {
         verboseMessage("Starting Transfer from '" + src + "' to '" + dst + "'");
      }

      private void sshCp_OnTransferProgress(string src, string dst, int transferredBytes, int totalBytes, string message) {
         // For example, message "Uploading" with 512 of 2048 bytes posts "Uploading (512 of
         // 2048)", and only when verbose is set.
         verboseMessage(message + " (" + transferredBytes.ToString() + " of " + totalBytes.ToString() + ")");
      }

      private void sshCp_OnTransferEnd(string src, string dst, int transferredBytes, int totalBytes, string message) {
         verboseMessage(message);
      }

      /// <summary>
      /// Null or empty text is dropped, so callers can pass exception messages without checking
      /// them first.
      /// </summary>
      private void message(string msg) {
         if (string.IsNullOrEmpty(msg))
            return;
         Editor.PostStatusNotificationMessage(msg);
      }

      private void verboseMessage(string msg) {
         if (string.IsNullOrEmpty(msg))
            return;
         if (!verbose)
            return;
         Editor.PostStatusNotificationMessage(msg);
      }

      /// <summary>
      /// Only msg is posted; the file names and direction are accepted but not included in the
      /// text.
      /// </summary>
      private void verboseFileTransferMessage(string msg, string from_fn, string to_fn, bool isTransmit) {
         if (string.IsNullOrEmpty(msg))
            return;
         if (!verbose)
            return;
         Editor.PostStatusNotificationMessage(msg);
      }

      private void verboseExecMessage(string msg) {
         if (string.IsNullOrEmpty(msg))
            return;
         if (!verbose)
            return;
         // Prefixed with "Exec: " so remote commands and their output stand apart from connection
         // messages.
         Editor.PostStatusNotificationMessage("Exec: " + msg);
      }

      /// <summary>
      /// Static and shared by all instances; holds common desktop metadata file and folder names.
      /// </summary>
      private static List<string> FILES_NOT_TO_COPY = new List<string>() { ".DS_Store", ".Trash", "Thumbs.db", "__MACOSX" };

      private bool runAVRDude() {
         Visual.Micro.TorneZaAPI.MCUTargetPlatform platform = boardPreferences.TargetPlatform;
         // The preferences are copied into a new map, so the verbose and pattern settings below
         // are put into targetPrefs rather than into boardPreferences.
         Visual.Micro.Utils.MCUPreferencesMap targetPrefs = new Visual.Micro.Utils.MCUPreferencesMap();
         targetPrefs.putAll(boardPreferences);

         string uploadTool = targetPrefs.get("upload.tool");
         targetPrefs.putAll(platform.getTool(uploadTool));

         // Repeats the SketchOnly test from uploadUsingPreferences so that both methods pick the
         // same upload pattern for the same tool.
         bool SketchOnly = platform.getTool(uploadTool + "_remote").Count == 0;
         // upload.verbose is filled from the verbose or quiet parameter set, ready for
         // substitution into the upload pattern.
         string verboseOrQuiet = verbose ? targetPrefs.get("upload.params.verbose") : targetPrefs.get("upload.params.quiet");
         targetPrefs.put("upload.verbose", verboseOrQuiet);
         if (SketchOnly) {
            targetPrefs.put("upload.pattern", "/usr/bin/run-avrdude /tmp/sketch.hex");
         } else {
            targetPrefs.putAll(platform.getTool(uploadTool + "_remote"));
         }

         Renci.SshNet.SshClient viaSsh = null;
         try {
            viaSsh = new Renci.SshNet.SshClient(userServerCredentials.Host, userServerCredentials.User, userServerCredentials.Pass);
            verboseMessage("Connecting via ssh to run '" + targetPrefs.get("upload.tool") + "'");
            viaSsh.Connect();
            verboseMessage("Connected");
            string command = "";
            if (SketchOnly) {
               // Only when no remote tool is defined, the uploaded /tmp/sketch.hex is merged with
               // the bootloader on the board before flashing, and the command output is always
               // posted.
               command = "merge-sketch-with-bootloader.lua /tmp/sketch.hex";
               verboseExecMessage(command);
               var result = viaSsh.RunCommand(command).Result;

               Editor.PostStatusNotificationMessage(result);
            }

            // Runs before the upload command, and its output is ignored.
            command = "kill-bridge";
            verboseExecMessage(command);
            viaSsh.RunCommand(command);

            command = targetPrefs.getOrExcept("upload.pattern");

            // The pattern's placeholders are substituted from targetPrefs, and the resulting
            // pieces are joined with single spaces into one shell command line.
            command = string.Join(" ", Visual.Micro.Utils.CompilerStringReplacer.formatAndSplit(command, targetPrefs, true, false));
            verboseExecMessage(command);

            var uploadOutput = viaSsh.RunCommand(command).Result;
            // Command output is shown only in verbose mode; returning true means the command ran,
            // not that flashing succeeded, since the output is not examined.
            verboseExecMessage(uploadOutput);

            return true;
         } catch (Exception ex) {
            // Errors are passed to the editor as an uploader exception instead of being rethrown,
            // and the method returns false.
            Editor.PostUploaderExceptionMessage(ex.Message, new RunnerException(ex.Message));
         } finally {
            if (viaSsh != null) {
               viaSsh.Disconnect();
               verboseMessage("Connection Closed");
            }
         }
         return false;
      }

      /// <summary>
      /// SCP variant: uploads the whole local www directory in one call to
      /// "&lt;ssh.host.wwwfiles.path or /www/sd&gt;/&lt;className&gt;". For example, className
      /// "Blink" with no path preference goes to "/www/sd/Blink". Returns false without connecting
      /// if LocalWWWPath is unset or the folder is missing.
      /// </summary>
      private bool scpFilesWWW(Renci.SshNet.ScpClient sshCp, string className) {
         try {
            string LocalWWWPath = boardPreferences.get("LocalWWWPath");
            if (string.IsNullOrEmpty(LocalWWWPath))
               return false;

            var directory = new DirectoryInfo(LocalWWWPath);
            if (directory.Exists == false)
               return false;

            try {
               string ssh_host_wwwfiles_path = boardPreferences.get("ssh.host.wwwfiles.path");
               if (string.IsNullOrEmpty(ssh_host_wwwfiles_path))
                  ssh_host_wwwfiles_path = "/www/sd";
               string destination = ssh_host_wwwfiles_path + "/" + className;
               verboseMessage("Copying www files to remote " + destination);

               DirectoryInfo source = new DirectoryInfo(LocalWWWPath);
               sshCp.Upload(source, destination);
            } catch (Exception ex) {
               message("Warning: Unable to upload files to the sd card. Ensure the sd card is inserted and that it contains the required 'arduino\\www' folder: " + ex.Message);
               return false;
            }

            return true;
         } finally {
         }
      }
      /// <summary>
      /// SFTP variant of the same copy: creates the destination folder if it is missing, then sends
      /// each file from the top level of the www folder one by one; subfolders are not copied.
      /// </summary>
      private bool scpFilesWWW(Renci.SshNet.SftpClient sshCp, string className) {
         try {
            string LocalWWWPath = boardPreferences.get("LocalWWWPath");
            if (string.IsNullOrEmpty(LocalWWWPath))
               return false;

            var directory = new DirectoryInfo(LocalWWWPath);
            if (directory.Exists == false)
               return false;

            try {
               string ssh_host_wwwfiles_path = boardPreferences.get("ssh.host.wwwfiles.path");
               if (string.IsNullOrEmpty(ssh_host_wwwfiles_path))
                  ssh_host_wwwfiles_path = "/www/sd";
               string destination = ssh_host_wwwfiles_path + "/" + className;
               verboseMessage("Copying www files to remote " + destination);
               verboseMessage("Copying www files to remote " + destination);

               if (!sshCp.Exists(destination))
                  sshCp.CreateDirectory(destination);
               foreach (FileInfo wwwFile in directory.GetFiles()) {
                  // Each file is read fully into memory before it is sent.
                  MemoryStream asStreamOfBytes = new MemoryStream(File.ReadAllBytes(wwwFile.FullName));
                  sshCp.UploadFile(asStreamOfBytes, destination + "/" + wwwFile.Name);
               }
            } catch (Exception ex) {
               message("Warning: Unable to upload files to the sd card. " + ex.Message);
               return false;
            }

            return true;
         } finally {
         }
      }
      /// <summary>
      /// SFTP variant: reads the hex at buildPath/fileName into memory and writes it to
      /// /tmp/sketch.hex; exceptions propagate to the caller's catch.
      /// </summary>
      private bool scpFiles(Renci.SshNet.SftpClient sshCp, string sourcePath, string buildPath, string fileName) {
         try {
            string src_filename = Path.Combine(buildPath, fileName);
            string dst_filename = "/tmp/sketch.hex";
            verboseFileTransferMessage("Transfering sketch", src_filename, dst_filename, true);
            verboseMessage("Copying www files to remote " + dst_filename);
            MemoryStream asStreamOfBytes = new MemoryStream(File.ReadAllBytes(src_filename));
            sshCp.UploadFile(asStreamOfBytes, dst_filename);
            return true;
         } finally {
         }
      }
      /// <summary>
      /// SCP variant: sends the same hex to /tmp/sketch.hex straight from the local file.
      /// </summary>
      private bool scpFiles(Renci.SshNet.ScpClient sshCp, string sourcePath, string buildPath, string fileName) {
         try {
            string src_filename = Path.Combine(buildPath, fileName);
            string dst_filename = "/tmp/sketch.hex";
            verboseFileTransferMessage("Transfering sketch", src_filename, dst_filename, true);
            FileInfo sourceFile = new FileInfo(src_filename);
            sshCp.Upload(sourceFile, dst_filename);
            return true;
         } finally {
         }
      }

      /// <summary>
      /// Returns true only when the local www folder exists and the board's
      /// "special-storage-available" command prints some non-empty output; any non-empty output
      /// counts as available.
      /// </summary>
      private bool canUploadWWWFiles() {
         string LocalWWWPath = boardPreferences.get("LocalWWWPath");
         if (string.IsNullOrEmpty(LocalWWWPath))
            return false;

         var directory = new DirectoryInfo(LocalWWWPath);
         if (directory.Exists == false) {
            return false;
         }

         Renci.SshNet.SshClient sshCp = null;
         try {
            sshCp = new Renci.SshNet.SshClient(userServerCredentials.Host, userServerCredentials.User, userServerCredentials.Pass);
            verboseMessage("Connecting to test for special storage (SD card)");
            sshCp.Connect();
            verboseMessage("Connected");

            var result = sshCp.RunCommand("special-storage-available").Result;

            if (string.IsNullOrEmpty(result)) {
               message("Problem accessing board folder /www/sd");
               return false;
            }

            return true;
         } catch (Exception ex) {
            // The messages name /www/sd even when ssh.host.wwwfiles.path points elsewhere.
            message("Error accessing board folder /www/sd\r\n" + ex.Message);
            return false;
         } finally {
            if (sshCp != null) {
               sshCp.Disconnect();
               verboseMessage("Connection Closed");
            }
         }
      }

      /// <summary>
      /// Always throws: bootloader burning is not supported over SSH.
      /// </summary>
      public override bool burnBootloader(Visual.Micro.TorneZaAPI.Board targetBoard, string programmerName) {
         throw new RunnerException("Can't burn bootloader via SSH");
      }

   }
}
