/*
 * Uploads a compiled sketch to a networked board over SSH and runs the flashing scripts on that
 * board. The constructor gets the password for the board's address from a runtime cache or by
 * prompting; when none is given it sets IsValidForUse to false and builds no credentials. Later
 * connections use the credentials the constructor builds. uploadUsingPreferences copies the hex
 * file to /tmp/sketch.hex by SCP or SFTP, chosen by the board preferences, then copies the
 * sketch's www folder if it exists and closes that connection. It then calls runAVRDude, which
 * opens its own exec session to merge the bootloader, stop the bridge and run avrdude.
 * uploadWwwUsingPreferences performs only the www copy, and an authentication failure in either
 * path clears the cached password.
 */
using System;
using System.IO;
using System.Linq;
using System.Collections.Generic;
using Visual.Micro.Dialogs;

namespace processing.app.debug {
  public class SSHUploader : Uploader {

    #region Fields & Properties

    static private List<string> FILES_NOT_TO_COPY = new List<string>{ ".DS_Store", ".Trash", "Thumbs.db", "__MACOSX"};
    /// <summary>
    /// Reloaded from the editor at the start of each upload; its LocalWWWPath entry is what links
    /// the upload methods to canUploadWWWFiles and scpFilesWWW.
    /// </summary>
    private Board boardPreferences;
    /// <summary>
    /// Built once in the constructor and left null when no password is available.
    /// </summary>
    private SshUtil.SshConnectionInfo userServerCredentials;
    /// <summary>
    /// Read from the editor on every access, so the address used for the cache key is the editor's
    /// current port.
    /// </summary>
    private Visual.Micro.Utils.BoardPort port { get { return Editor.boardPort; } }
    /// <summary>
    /// The constructor sets this to false when no password is found or entered.
    /// </summary>
    public bool IsValidForUse = true;
    #endregion

    #region Construction & Destruction

    public SSHUploader(SketchEditor Editor) {
      this.Editor = Editor;

      // Get board preferences specific for this temporary serial override
      boardPreferences = Editor.getBoardPreferences();

      // Passwords are cached per address under "runtime.pwd." followed by the address, the same
      // key getAuthorizationKey returns.
      string pass = SketchBase.runtimeHostCredentials.get(getAuthorizationKey() ?? "");
      if (string.IsNullOrEmpty(pass)) {
        // Only a non-empty answer is cached, so cancelling the prompt means the user is asked
        // again next time.
        pass = RequestSshLoginDetails.OpenDialogPromptUserPassword(port.getLabel());
        if (!string.IsNullOrEmpty(pass))
          SketchBase.runtimeHostCredentials.put(getAuthorizationKey(), pass);
      }
      if (string.IsNullOrEmpty(pass)) {
        IsValidForUse = false;
        return;
      }

      // Starts from the shared SSH credentials, which may carry an identity file, then sets host,
      // user and password for this board.
      userServerCredentials = SshUtil.GetUserCredentials();
      userServerCredentials.Host = port.getAddress();
      userServerCredentials.User = boardPreferences.get("ssh.user.name");
      userServerCredentials.Pass = pass;

    }
    #endregion


    public bool requiresAuthorization { get { return true; } }
    /// <summary>
    /// Cache key shared by the constructor and the authentication-failure handlers.
    /// </summary>
    public string getAuthorizationKey() { return "runtime.pwd." + port.getAddress(); }

    #region Implementing Uploader
    
    /// <summary>
    /// Get the protocol used for file transfer.
    /// </summary>
    /// <returns>'scp' or 'sftp'. Defaults to 'scp'</returns>
    public String GetProtocol(){
      // The comparison is exact and case-sensitive, so "SFTP" or a missing entry both give "scp".
      string protocol = boardPreferences.get("ssh.filetransfer.protocol");
      if (protocol != "scp" && protocol != "sftp") protocol = "";
      return !String.IsNullOrEmpty(protocol)? protocol : "scp";  
    }

    /// <summary>
    /// Copies only the www folder beside the sketch, into a remote folder named after the sketch's
    /// folder. Returns false when that folder is missing or the connection or login fails. A failed
    /// copy posts a warning inside scpFilesWWW, but the method still returns true.
    /// </summary>
    public Boolean uploadWwwUsingPreferences(){

      // Get board preferences specific for this temporary serial override
      boardPreferences = Editor.getBoardPreferences();

      // Get the sketch folder and its www folder
      System.IO.FileInfo sketchfileinfo = new System.IO.FileInfo(Editor.SketchFullName);
      String dir = sketchfileinfo.DirectoryName; 
      string sketchName = sketchfileinfo.Directory.Name;
      // For a sketch at C:\s\Blink\Blink.ino this gives C:\s\Blink\www, and the remote folder is
      // named Blink.
      String wwwDir = dir + @"\" + "www";
      boardPreferences.put(@"LocalWWWPath", wwwDir);

      // Check if WWW files can be uploaded
      bool canUploadWWWFiles = this.canUploadWWWFiles();

      if (!canUploadWWWFiles) {
        message("This sketch does not have a www folder");
        return false;
      }
    
      // The object used for file transfers
      Tamir.SharpSsh.SshTransferProtocolBase sshCp = null;
    
      try {
        // Initialize the SshCp
        String protocol = GetProtocol();
        // Any protocol other than scp uses SFTP; the password and identity file are each applied
        // only when present.
        if (protocol.Equals("scp")) sshCp = new Tamir.SharpSsh.Scp(userServerCredentials.Host, userServerCredentials.User);
        else  sshCp = new Tamir.SharpSsh.Sftp(userServerCredentials.Host, userServerCredentials.User);
        if (userServerCredentials.Pass != null) { sshCp.Password = userServerCredentials.Pass; }
        if (userServerCredentials.IdentityFile != null) { sshCp.AddIdentityFile(userServerCredentials.IdentityFile); }
        //Add progress event handlers
        sshCp.OnTransferStart += new Tamir.SharpSsh.FileTransferEvent(sshCp_OnTransferStart);
        sshCp.OnTransferProgress += new Tamir.SharpSsh.FileTransferEvent(sshCp_OnTransferProgress);
        sshCp.OnTransferEnd += new Tamir.SharpSsh.FileTransferEvent(sshCp_OnTransferEnd);

        verboseMessage("Connecting ...");
        sshCp.Connect();
        verboseMessage("Connected");

        // Transfer Files
        scpFilesWWW(sshCp, sketchName);

      } catch (Exception ex) {
        // Authentication outcomes are recognised by these exact exception messages.
        if (@"Auth cancel".Equals(ex.Message)) { message("Authorization cancelled"); return false; }
        if (@"Auth fail".Equals(ex.Message)) {
          message("Authorization failed. Did you enter the correct password?\r\nPassword will be prompted during the next upload");
          // Clearing the cache makes the next uploader's constructor prompt again; this instance
          // also forgets its password.
          SketchBase.runtimeHostCredentials.put(getAuthorizationKey(), "");
          userServerCredentials.Pass = "";

          return false;
        }
        message(ex.Message);
        return false;
      } finally {
        // Errors from Close are ignored so they cannot replace the result already decided.
        if (sshCp != null)
          try { sshCp.Close(); verboseMessage("Connection closed"); }
          catch (Exception ex) { }
      }
      return true;
    }

    /// <summary>
    /// Copies the hex file, then the www folder when one exists, and finally flashes the board
    /// through runAVRDude. Returns false on any transfer or login failure.
    /// </summary>
    public override bool uploadUsingPreferences(string buildPath, string className, bool verbose, bool ProgrammerUploadUsing, string mcuProgrammerOverrideName) {

        // Get board preferences specific for this temporary serial override
        boardPreferences = Editor.getBoardPreferences();

        // Get the sketch folder and its www folder
        string dir = new System.IO.FileInfo(Editor.SketchFullName).DirectoryName; 
        String wwwDir = dir + @"\" + "www";
        boardPreferences.put(@"LocalWWWPath", wwwDir);

        // SSH File uploading protocol does not support programmer uploads, only AVRDUDE
        if (ProgrammerUploadUsing){
          // The upload goes ahead over the network; programmer uploads are not available through
          // SSH.
          message("'Upload using programmer' has been ignored. Upload to network.");
        }
      
        // The object used for file transfers
        Tamir.SharpSsh.SshTransferProtocolBase sshCp = null;
      
        try {
          // Initialize the SshCp
          String protocol = GetProtocol();
          if (protocol.Equals("scp")) sshCp = new Tamir.SharpSsh.Scp(userServerCredentials.Host, userServerCredentials.User);
          else  sshCp = new Tamir.SharpSsh.Sftp(userServerCredentials.Host, userServerCredentials.User);
          if (userServerCredentials.Pass != null) { sshCp.Password = userServerCredentials.Pass; }
          if (userServerCredentials.IdentityFile != null) { sshCp.AddIdentityFile(userServerCredentials.IdentityFile); }
        
          // Checked before connecting, using the LocalWWWPath stored just above.
          bool canUploadWWWFiles = this.canUploadWWWFiles();

          //Add progress event handlers
          sshCp.OnTransferStart += new Tamir.SharpSsh.FileTransferEvent(sshCp_OnTransferStart);
          sshCp.OnTransferProgress += new Tamir.SharpSsh.FileTransferEvent(sshCp_OnTransferProgress);
          sshCp.OnTransferEnd += new Tamir.SharpSsh.FileTransferEvent(sshCp_OnTransferEnd);

          verboseMessage("Connecting ...");
          sshCp.Connect();
          verboseMessage("Connected");
        
          // Transfer Files
          scpFiles(sshCp, dir, buildPath, className);
          // The hex copy comes first; a failed www copy only adds a notice, and the program upload
          // continues.
          if (canUploadWWWFiles) if (!scpFilesWWW(sshCp, className)) message("Uploading program now ...");       
        } catch (Exception ex) {
          if (@"Auth cancel".Equals(ex.Message)) { message("Authorization cancelled"); return false; }
          if (@"Auth fail".Equals(ex.Message)) {
            message("Authorization failed. Did you enter the correct password?\r\nPassword will be prompted during the next upload");
            // Besides the runtime cache, the saved "Ssh" user setting for this key is also
            // cleared.
            Visual.Micro.LibShared.UserConfigSettings.Set("Ssh",getAuthorizationKey(), "");
            SketchBase.runtimeHostCredentials.put(getAuthorizationKey(), "");
            userServerCredentials.Pass = "";
            return false;
          }
          // Without verbose output only the first line of the error is shown.
          if (verbose) message(ex.Message); else message(getFirstLineOfMessage(ex.Message));
          return false;
        } finally {
          // The transfer session is closed before runAVRDude opens a separate exec session; close
          // errors are ignored.
          if (sshCp != null)
            try { sshCp.Close(); verboseMessage("Connection closed"); }
            catch (Exception ex) { }
        }
        // Now execute AVRDUDE on the remote server
        return runAVRDude();
    }

    /// <summary>
    /// Keeps the text before the first carriage return, e.g. "Auth fail\r\nat ..." gives "Auth
    /// fail"; a message without '\r' is returned whole.
    /// </summary>
    private string getFirstLineOfMessage(string s) {
      var lines = s.Split(new char[]{'\r'});
      return lines[0];
    }

    /// <summary>
    /// Empty or null messages are dropped; all others go to the editor's status notifications.
    /// </summary>
    private void message(string msg) {
      if (String.IsNullOrEmpty(msg)) return;
      Editor.PostStatusNotificationMessage(msg);
    }

    private void verboseMessage(string msg) {
      if (String.IsNullOrEmpty(msg)) return;
      if (!verbose) return;
      Editor.PostStatusNotificationMessage(msg);
    }

    /// <summary>
    /// Only msg is posted; the file names and direction arguments do not affect the output.
    /// </summary>
    private void verboseFileTransferMessage(string msg, string from_fn, string to_fn, bool isTransmit) {
      if (String.IsNullOrEmpty(msg)) return;
      if (!verbose) return;
      Editor.PostStatusNotificationMessage(msg);
    }

    /// <summary>
    /// Remote commands and their output are prefixed with "Exec: " and shown only in verbose mode.
    /// </summary>
    private void verboseExecMessage(string msg) {
      if (String.IsNullOrEmpty(msg)) return;
      if (!verbose) return;
      Editor.PostStatusNotificationMessage("Exec: " + msg);
    }

    #endregion

    #region Class Methods (1)

    /// <summary>
    /// Tells the remote scripts to merge the sketch file with the
    /// bootloader and to upload it.
    /// </summary>
    private bool runAVRDude() {
      // Builds the upload settings from the board preferences plus the platform's settings for the
      // tool named in upload.tool. It then runs three commands in order on one SSH exec session:
      // merge the bootloader with /tmp/sketch.hex, kill-bridge, and run-avrdude with the quiet or
      // verbose parameters. Returns true once the commands have run, without looking at their
      // output; any exception is posted as an uploader error and gives false.
      MCUTargetPlatform platform = boardPreferences.TargetPlatform;

      // Get upload tool
      Visual.Micro.Utils.MCUPreferencesMap prefs = new Visual.Micro.Utils.MCUPreferencesMap();
      prefs.putAll( boardPreferences);

      // The tool name is read from the board preferences copied in just above.
      prefs.putAll(platform.getTool(prefs.get("upload.tool")));

      // Get tool arguments
      string uploadParams = verbose ?
        prefs.get("upload.params.verbose") :
        prefs.get("upload.params.quiet");

      // Execute AVRDUDE command remotely
      Tamir.SharpSsh.SshExec sshExec = null;
      try {
        sshExec = new Tamir.SharpSsh.SshExec(userServerCredentials.Host, userServerCredentials.User);
        if (userServerCredentials.Pass != null) { sshExec.Password = userServerCredentials.Pass; }
        if (userServerCredentials.IdentityFile != null) { sshExec.AddIdentityFile(userServerCredentials.IdentityFile); }
        verboseMessage("Connecting to Run AVRDUDE");
        sshExec.Connect();
        verboseMessage("Connected");

        // Operates on the path that scpFiles wrote the hex file to.
        string cmd = "merge-sketch-with-bootloader.lua /tmp/sketch.hex";
        verboseExecMessage(cmd);
        string ret = sshExec.RunCommand(cmd);
        Editor.PostStatusNotificationMessage(ret);

        // Runs between the merge and avrdude; its output is not shown.
        cmd = "kill-bridge";
        verboseExecMessage(cmd);
        sshExec.RunCommand(cmd); 

        // Execute avrdude
        cmd = "run-avrdude /tmp/sketch.hex '" + (uploadParams ?? "").Replace("'", "'\\''") + "'";
        verboseExecMessage(cmd);
        ret = sshExec.RunCommand(cmd);
        verboseExecMessage(ret);
        return true;
      } catch (Exception ex) {
        Editor.PostUploaderExceptionMessage(ex.Message, new RunnerException(ex.Message));
      } finally {
        if (sshExec != null) {
          // The exec session is closed whether the commands succeeded or not.
          sshExec.Close();
          verboseMessage("Connection Closed");
        }
      }
      return false;
    }

    /// <summary>
    /// Sends the sketch's www files to the remote server.
    /// </summary>
    /// <returns>The status of the upload.</returns>
    private bool scpFilesWWW(Tamir.SharpSsh.SshTransferProtocolBase sshCp, string className) {
      // Returns false without copying when LocalWWWPath is unset or the folder does not exist.
      try{
        string localWWWPath = boardPreferences.get("LocalWWWPath");
        if (String.IsNullOrEmpty(localWWWPath))
          return false;
        System.IO.DirectoryInfo folder = new System.IO.DirectoryInfo(localWWWPath);
        if (!folder.Exists)
          return false;
        try {
          string remoteWWWPath = boardPreferences.get("ssh.host.wwwfiles.path");
          // The default remote root is /www/sd, so with className Blink the files go to
          // /www/sd/Blink.
          if (String.IsNullOrEmpty(remoteWWWPath)) remoteWWWPath = "/www/sd"; 
          var remotePath = remoteWWWPath + "/" + className;
          verboseMessage("Copying www files to remote " + remotePath);
          // SCP copies the whole folder recursively in one call; SFTP goes through sftpPutFolder.
          if (sshCp is Tamir.SharpSsh.Scp) ((Tamir.SharpSsh.Scp)sshCp).To(localWWWPath, remotePath, true);
          else sftpPutFolder(sshCp, localWWWPath, remotePath);
        } catch (Exception ex) {
          // A copy failure becomes a warning and a false result rather than an exception.
          message("Warning: Unable to upload files to the sd card. " + ex.Message);
          return false;
        }
        return true;
      }
      finally {
      }
    }

    /// <summary>
    /// Copies a local folder and its contents to the remote path, one file at a time.
    /// </summary>
    private void sftpPutFolder(Tamir.SharpSsh.SshTransferProtocolBase sshCp, string localPath, string remotePath) {
      // Mkdir failures, such as a folder that already exists, are ignored so the file copies can
      // still proceed.
      try { sshCp.Mkdir(remotePath); } catch (Exception) { }
      // Files are copied first, then each subfolder recursively: a local img\logo.png under
      // /www/sd/Blink ends up at /www/sd/Blink/img/logo.png.
      foreach (string file in Directory.GetFiles(localPath))
        sshCp.Put(file, remotePath + "/" + Path.GetFileName(file));
      foreach (string sub in Directory.GetDirectories(localPath))
        sftpPutFolder(sshCp, sub, remotePath + "/" + Path.GetFileName(sub));
    }

    /// <summary>
    /// Sends the sketch file to the remote server.
    /// </summary>
    /// <returns>The status of the upload.</returns>
    private bool scpFiles(Tamir.SharpSsh.SshTransferProtocolBase sshCp, string sourcePath, string buildPath, string className) {
      try{
        // For buildPath C:\b and className Blink the source is C:\b\Blink.hex; sourcePath is not
        // used, and errors from Put reach the caller's catch.
        string sourceFile = buildPath + @"\" + className + ".hex";
        // Fixed remote path that the commands in runAVRDude read.
        string targetFile = "/tmp/sketch.hex";
        verboseFileTransferMessage("Transfering sketch", sourceFile, targetFile, true);          
        sshCp.Put(sourceFile, targetFile);
        return true;
      }
      finally {
      }
    }

    /// <summary>
    /// Checks that the local www folder to upload exists.
    /// </summary>
    private bool canUploadWWWFiles() {
        // Relies on LocalWWWPath having been put into boardPreferences by the calling upload
        // method.
        String localWWWPath = boardPreferences.get(@"LocalWWWPath");
        if (String.IsNullOrEmpty(localWWWPath)) {
            return false;
        }
        DirectoryInfo wwwFiles = new DirectoryInfo(localWWWPath);
        if (!wwwFiles.Exists) {
            return false;
        }
        return true;
    }
    #endregion

    #region Overrides

    /// <summary>
    /// Bootloader burning is not supported over SSH and always throws.
    /// </summary>
    public override bool burnBootloader(Board targetBoard, string programmerName) {
      throw new RunnerException("Can't burn bootloader via SSH");
    }

        #region Events

    private void sshCp_OnTransferStart(string src, string dst, int transferredBytes, int totalBytes, string message){
      verboseMessage("Starting Transfer from '" + src + "' to '" + dst + "'");
    }
    private void sshCp_OnTransferProgress(string src, string dst, int transferredBytes, int totalBytes, string message){
      // Progress is shown as the library's message plus byte counts, e.g. "(512 of 2048)", in
      // verbose mode only.
      verboseMessage(message + " (" + transferredBytes.ToString() + " of " + totalBytes.ToString() + ")");
    }
    // Display when a transfer is done
    private void sshCp_OnTransferEnd(string src, string dst, int transferredBytes, int totalBytes, string message) {
      verboseMessage(message);
    }
    #endregion
    #endregion
  }
}
