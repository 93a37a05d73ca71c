/*
 * Uploads a compiled sketch to a networked board over SSH and then runs the flashing steps on the
 * board. The constructor reads a per-address password from the runtime credential cache, prompts
 * for one when none is cached, and fills userServerCredentials; if no password comes back,
 * IsValidForUse is false and the credentials stay unset. uploadUsingPreferences opens an scp or
 * sftp session, copies the hex file and, when present, the sketch's www folder, closes the
 * session, and then runAVRDude opens a separate command session. After an authentication failure
 * the cached password is blanked so that the next upload prompts again.
 */
using System;
using System.Collections.Generic;
using processing.app.debug;
using System.IO;
using Visual.Micro.JantHost;
using Visual.Micro.Utils;
using Tamir.SharpSsh;
using System.Security.Cryptography.X509Certificates;

namespace processing.app.debug
{
	public class SSHUploader : Uploader
	{
		Board boardPreferences;
		BoardPort port
		{
			// Read from the editor on each access, so the address follows the editor's currently
			// selected port.
			get { return Editor.boardPort; }
		}
		SshUtil.SshConnectionInfo userServerCredentials;

		void sshCp_OnTransferStart(string src, string dst, int transferredBytes, int totalBytes, string message)
		{
			verboseMessage("Starting Transfer from '" + src + "' to '" + dst + "'");
		}
		void sshCp_OnTransferProgress(string src, string dst, int transferredBytes, int totalBytes, string message)
		{
			verboseMessage(message + " (" + transferredBytes.ToString() + " of " + totalBytes.ToString() + ")");
		}
		void sshCp_OnTransferEnd(string src, string dst, int transferredBytes, int totalBytes, string message)
		{
			verboseMessage(message);
		}

		public bool IsValidForUse = true;

		public SSHUploader(processing.app.SketchEditor Editor)
		{
			this.Editor = Editor;
			boardPreferences=Editor.getBoardPreferences();
			// The credential key is built from the port address, so each board address keeps its
			// own cached password.
			string sshpass = SketchBase.runtimeHostCredentials.get(getAuthorizationKey());
			if(string.IsNullOrEmpty(sshpass))
			{
				sshpass = Visual.Micro.Dialogs.RequestSshLoginDetails.OpenDialogPromptUserPassword(port.getLabel());
				if(!string.IsNullOrEmpty(sshpass))
					SketchBase.runtimeHostCredentials.put(getAuthorizationKey(),sshpass);
			}

			if (string.IsNullOrEmpty(sshpass))
			{
				IsValidForUse = false;
			}
			else
			{
				userServerCredentials = SshUtil.GetUserCredentials();
				userServerCredentials.Host = port.getAddress();
				userServerCredentials.User = boardPreferences.get("ssh.user.name");
				userServerCredentials.Pass = sshpass;
			}
		}
		/// <summary>
		/// Always true: this uploader cannot work without the password gathered in the constructor.
		/// </summary>
		public bool requiresAuthorization { get { return true; } }
		public string getAuthorizationKey()
		{
			return "runtime.pwd." + port.getAddress();
		}

		public string GetProtocol()
		{
			string protocol = boardPreferences.get("ssh.filetransfer.protocol");
			// Any other value, including null, is blanked here and falls through to scp, so "ftp"
			// yields "scp".
			if (protocol != "scp" && protocol != "sftp")
				protocol = "";
			if (!string.IsNullOrEmpty(protocol))
				return protocol;
			return "scp";
		}
		public bool uploadWwwUsingPreferences()
		{
			boardPreferences = Editor.getBoardPreferences();

			FileInfo info = new FileInfo(Editor.SketchFullName);
			string SketchPath = info.DirectoryName;
			string SketchName = info.Directory.Name;
			string LocalWWWPath = SketchPath + "\\www";
			// Stored in board preferences because canUploadWWWFiles and scpFilesWWW read the local
			// www path back from there.
			boardPreferences.put("LocalWWWPath", LocalWWWPath);
			bool uploadwww = canUploadWWWFiles();
			if (!uploadwww)
			{
				message("This sketch does not have a www folder");
				return false;
			}
			else
			{

				Tamir.SharpSsh.SshTransferProtocolBase sshCp=null;
				try
				{
					// Create an instance of Scp Class.
					string protocol = GetProtocol();
					if (protocol.Equals("scp"))
						sshCp = new Scp(userServerCredentials.Host, userServerCredentials.User);
					else
						sshCp = new Sftp(userServerCredentials.Host, userServerCredentials.User);

					// Set password
					if (userServerCredentials.Pass != null) sshCp.Password = userServerCredentials.Pass;
					// Setting identity file (for public key authentication)
					if (userServerCredentials.IdentityFile != null) sshCp.AddIdentityFile(userServerCredentials.IdentityFile);
					
					sshCp.OnTransferStart += new FileTransferEvent(sshCp_OnTransferStart);
					sshCp.OnTransferProgress += new FileTransferEvent(sshCp_OnTransferProgress);
					sshCp.OnTransferEnd += new FileTransferEvent(sshCp_OnTransferEnd);
					verboseMessage("Connecting ...");

					sshCp.Connect();
					verboseMessage("Connected");
					// The remote folder is named after the sketch's directory. A www copy failure
					// posts its own warning, but this method still reaches return true.
					this.scpFilesWWW(sshCp, SketchName);
				}
				catch (Exception ex)
				{
					// Authentication outcomes are recognised only by these exact exception message
					// texts.
					if ("Auth cancel".Equals(ex.Message))
					{
						message("Authorization cancelled");
						return false;
					}
					if ("Auth fail".Equals(ex.Message))
					{
						message("Authorization failed. Did you enter the correct password?\r\nPassword will be prompted during the next upload");
						// Blanking both the cache entry and the in-memory password makes the next
						// constructor prompt again.
						SketchBase.runtimeHostCredentials.put(getAuthorizationKey(), "");
						userServerCredentials.Pass = "";
						return false;
					}
					message(ex.Message);
					
					return false;
				}
				finally
				{
					if (sshCp != null)
					{
						try
						{
							// Errors from closing are swallowed so they cannot replace the result
							// already chosen above.
							sshCp.Close();
							verboseMessage("Connection closed");
						}
						catch (Exception x)
						{

						}
					}
				}
			}
			return true;
		}
		public override bool uploadUsingPreferences(string buildPath, string className,
			bool verbose, bool ProgrammerUploadUsing,
			string mcuProgrammerOverrideName)
		{
			boardPreferences = Editor.getBoardPreferences();

			FileInfo info = new FileInfo(Editor.SketchFullName);
			string SketchPath = info.DirectoryName;
			string LocalWWWPath = SketchPath + "\\www";
			boardPreferences.put("LocalWWWPath", LocalWWWPath);

			if (ProgrammerUploadUsing)
			{
				message("'Upload using programmer' has been ignored. Upload to network.");
			}
			Tamir.SharpSsh.SshTransferProtocolBase sshCp=null;
			try
			{
				// Create an instance of Scp Class.
				string protocol = GetProtocol();
				if (protocol.Equals("scp"))
					sshCp = new Scp(userServerCredentials.Host, userServerCredentials.User);
				else
					sshCp = new Sftp(userServerCredentials.Host, userServerCredentials.User);

				// Set password
				if (userServerCredentials.Pass != null) sshCp.Password = userServerCredentials.Pass;
				// Setting identity file (for public key authentication)
				if (userServerCredentials.IdentityFile != null) sshCp.AddIdentityFile(userServerCredentials.IdentityFile);
				// Checked before connecting, using the path just stored in board preferences.
				bool uploadwww = canUploadWWWFiles();
				
				sshCp.OnTransferStart += new FileTransferEvent(sshCp_OnTransferStart);
				sshCp.OnTransferProgress += new FileTransferEvent(sshCp_OnTransferProgress);
				sshCp.OnTransferEnd += new FileTransferEvent(sshCp_OnTransferEnd);
				verboseMessage("Connecting ...");

				sshCp.Connect();
				verboseMessage("Connected");
				// The hex file goes first; a www copy follows only when the local folder exists,
				// and on its failure the user is told the program upload continues.
				this.scpFiles(sshCp, SketchPath, buildPath, className);
				if(uploadwww)
				if (!this.scpFilesWWW(sshCp, className))
					message("Uploading program now ...");
			}
			catch (Exception ex)
			{
				if("Auth cancel".Equals(ex.Message))
				{
					message("Authorization cancelled");
					return false;
				}
				if("Auth fail".Equals(ex.Message))
				{
					message("Authorization failed. Did you enter the correct password?\r\nPassword will be prompted during the next upload");
					// On this path the stored user setting under "Ssh" is blanked too, not only
					// the runtime cache.
					Visual.Micro.LibShared.UserConfigSettings.Set("Ssh", getAuthorizationKey(), (object)"");
					SketchBase.runtimeHostCredentials.put(getAuthorizationKey(), "");
					userServerCredentials.Pass="";
					return false;
				}
				// Non-verbose mode shows only the text before the first carriage return.
				if(verbose) message(ex.Message); else message(getFirstLineOfMessage(ex.Message));
				return false;
			}
			finally
			{
				if (sshCp != null)
				{
					try
					{
						sshCp.Close();
						verboseMessage("Connection closed");
					}
					catch (Exception x)
					{

					}
				}
			}

			// Reached only when the transfer succeeded and the file session is closed; flashing
			// happens in a new exec session.
			return runAVRDude();
		}
		string getFirstLineOfMessage(string s)
		{
			// Splits on '\r' only: "a\r\nb" gives "a", while a message using only '\n' comes back
			// whole.
			string[] msg=s.Split('\r');
			return msg[0];
		}
		void message(string msg)
		{
			if(string.IsNullOrEmpty(msg)) return;
			Editor.PostStatusNotificationMessage(msg);
		}
		void verboseMessage(string msg)
		{
			if(string.IsNullOrEmpty(msg)) return;
			if(!this.verbose) return;
			Editor.PostStatusNotificationMessage(msg);
		}
		/// <summary>
		/// The file names and direction are accepted but not used; only msg is posted.
		/// </summary>
		void verboseFileTransferMessage(string msg, string from_fn,string to_fn,bool isTransmit)
		{
			if(string.IsNullOrEmpty(msg)) return;
			if(!this.verbose) return;
			Editor.PostStatusNotificationMessage(msg);
		}
		void verboseExecMessage(string msg)
		{
			if(string.IsNullOrEmpty(msg)) return;
			if(!this.verbose) return;
			Editor.PostStatusNotificationMessage("Exec: " + msg);
		}
		private bool runAVRDude()
		{
			MCUTargetPlatform targetPlatform = boardPreferences.TargetPlatform;
			Visual.Micro.Utils.MCUPreferencesMap buildPreferences=new Visual.Micro.Utils.MCUPreferencesMap();
			buildPreferences.putAll(boardPreferences);
			// Tool preferences are merged over the board's, so the upload tool's keys win on
			// conflicts.
			buildPreferences.putAll(targetPlatform.getTool(buildPreferences.get("upload.tool")));
			string uploadParameters = verbose
					        	? buildPreferences.get("upload.params.verbose")
					        	: buildPreferences.get("upload.params.quiet");
			
			SshExec sshExec =null;
			try
			{
				sshExec = new SshExec(userServerCredentials.Host, userServerCredentials.User);
				if (userServerCredentials.Pass != null) sshExec.Password = userServerCredentials.Pass;
				if (userServerCredentials.IdentityFile != null) sshExec.AddIdentityFile(userServerCredentials.IdentityFile);
				
				verboseMessage("Connecting to Run AVRDUDE");
				sshExec.Connect();
				verboseMessage("Connected");

				// The three commands run in this order and all read /tmp/sketch.hex, the fixed
				// path scpFiles writes.
				string command = "merge-sketch-with-bootloader.lua /tmp/sketch.hex";
				verboseExecMessage(command);
				string msg = sshExec.RunCommand(command);
				Editor.PostStatusNotificationMessage(msg);

				command = "kill-bridge";
				verboseExecMessage(command);
				sshExec.RunCommand(command);

				// Each single quote becomes '\'' so the whole parameter string reaches the remote
				// shell as one argument: a'b becomes 'a'\''b'. A null string becomes ''.
				command = "run-avrdude /tmp/sketch.hex '" + (uploadParameters ?? "").Replace("'", "'\\''") + "'";
				verboseExecMessage(command);
				msg = sshExec.RunCommand(command);
				verboseExecMessage(msg);

				return true;
			}
			catch (Exception x)
			{
				// Failures are reported through the editor and the method falls through to return
				// false.
				Editor.PostUploaderExceptionMessage(x.Message, new RunnerException(x.Message));
			}
			finally
			{
				if (sshExec != null)
				{
					sshExec.Close();
					verboseMessage("Connection Closed");
				}
			}
			return false;
		}
		private bool scpFilesWWW(Tamir.SharpSsh.SshTransferProtocolBase sshCp,string className)
		{
			try
			{
				string LocalWWWPath=boardPreferences.get("LocalWWWPath");
				if (string.IsNullOrEmpty(LocalWWWPath))
					return false;
				System.IO.DirectoryInfo DirInfo = new System.IO.DirectoryInfo(LocalWWWPath);
				if (!DirInfo.Exists)
					return false;
				
				try
				{
					string HostWWWPath=boardPreferences.get("ssh.host.wwwfiles.path");
					// Without a configured path the files go to /www/sd, in a subfolder named by
					// className.
					if (string.IsNullOrEmpty(HostWWWPath)) HostWWWPath = "/www/sd";
					string RemoteWWWcp = HostWWWPath + "/" + className;

					verboseMessage("Copying www files to remote " + RemoteWWWcp);
					// scp copies the folder recursively in one call; sftp has no such call here,
					// so the folder is walked file by file.
					if (sshCp is Tamir.SharpSsh.Scp)
						((Tamir.SharpSsh.Scp)(object)sshCp).To(LocalWWWPath, RemoteWWWcp, true);
					else
						sftpPutFolder(sshCp, LocalWWWPath, RemoteWWWcp);
				}
				catch (Exception x)
				{
					message("Warning: Unable to upload files to the sd card. " + x.Message);
					return false;
				}
				return true;
			}
			finally
			{

			}
		}

		/// <summary>
		/// Copies a local folder and its contents to the remote path, one file at a time.
		/// </summary>
		private void sftpPutFolder(Tamir.SharpSsh.SshTransferProtocolBase sshCp,string localPath,string remotePath)
		{
			// Mkdir failures are ignored so the copy goes on into the remote folder.
			try { sshCp.Mkdir(remotePath); } catch (Exception) { }
			foreach (string file in Directory.GetFiles(localPath))
				sshCp.Put(file, remotePath + "/" + Path.GetFileName(file));
			// Files in a folder are sent before its subfolders, depth first. Remote paths are
			// always joined with '/'.
			foreach (string sub in Directory.GetDirectories(localPath))
				sftpPutFolder(sshCp, sub, remotePath + "/" + Path.GetFileName(sub));
		}

		private static List<string> FILES_NOT_TO_COPY = new List<string>{".DS_Store", ".Trash", "Thumbs.db", "__MACOSX"};
		private bool scpFiles(Tamir.SharpSsh.SshTransferProtocolBase sshCp,string sourcePath,string buildPath,string className)
		{
			try
			{

				// The local path uses a backslash separator. Any Put exception propagates to the
				// caller's catch.
				string from = buildPath + "\\" + className+".hex";
				string to = "/tmp/sketch.hex";
				this.verboseFileTransferMessage("Transfering sketch", from, to, true);
				sshCp.Put(from,to);
				return true;
			}
			finally
			{

			}
		}

		private bool canUploadWWWFiles()
		{
			string LocalWWWPath=boardPreferences.get("LocalWWWPath");
			if (string.IsNullOrEmpty(LocalWWWPath))
				return false;
			System.IO.DirectoryInfo DirInfo = new System.IO.DirectoryInfo(LocalWWWPath);
			if (!DirInfo.Exists)
				return false;
			return true;
		}
		override public bool burnBootloader(Board targetBoard,string programmerName)
		{
			throw new RunnerException("Can't burn bootloader via SSH");
		}
	}
}
