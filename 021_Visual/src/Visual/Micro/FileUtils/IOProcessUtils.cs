using System;
using System.Diagnostics;
using System.IO;
using System.Text.RegularExpressions;
using Visual.Micro.Utils;

namespace Visual.Micro.FileUtils
{
	/// <summary>
	/// Starting programs and documents for the board tools and the manager panels.
	/// </summary>
	public static class IOProcessUtils
	{
		/// <summary>
		/// Applies the board's process settings to a tool that is about to start: the tool runs in
		/// the IDE folder (runtime.ide.path) when that folder exists. Callers that pass their own
		/// working directory skip this.
		/// </summary>
		public static void SetOpSysPrefs(this Process process, MCUPreferencesMap boardPreferences)
		{
			if (process == null || boardPreferences == null) return;
			string idePath = boardPreferences.get("runtime.ide.path");
			if (!string.IsNullOrEmpty(idePath) && Directory.Exists(idePath))
				process.StartInfo.WorkingDirectory = idePath;
		}

		/// <summary>
		/// Where paths are not Windows paths, the program path loses its quotes and the Windows
		/// separators in the program path, working folder and arguments become '/' (a backslash
		/// before a quote stays an escape), and the Windows null device "nul" becomes /dev/null. A batch
		/// file runs through /bin/sh: its command, then the arguments (e.g. its redirections), adapted
		/// the same way. Call it just before the process starts.
		/// </summary>
		public static void ForThisOs(ProcessStartInfo psi)
		{
			if (Path.DirectorySeparatorChar == '\\') return;
			psi.FileName = psi.FileName.Trim('"').Replace('\\', '/');
			if (psi.FileName.EndsWith(".bat")) { psi.Arguments = "-c '" + File.ReadAllText(psi.FileName) + psi.Arguments + "'"; psi.FileName = "/bin/sh"; }
			if (!string.IsNullOrEmpty(psi.WorkingDirectory)) psi.WorkingDirectory = psi.WorkingDirectory.Replace('\\', '/');
			if (!string.IsNullOrEmpty(psi.Arguments)) psi.Arguments = Regex.Replace(psi.Arguments, @"\\+(?!"")", "/").Replace("\"nul\"", "/dev/null");
		}

		/// <summary>Opens a url, document or program with the system's handler for it.</summary>
		public static void launch(string target)
		{
			if (string.IsNullOrEmpty(target)) return;
			Process.Start(new ProcessStartInfo(target) { UseShellExecute = true });
		}
	}

	public static class FileOperationWinAPI
	{
		/// <summary>
		/// Moves a file or folder to the recycle bin without asking. Where the system has no
		/// recycle bin the file or folder is deleted.
		/// </summary>
		public static void MoveToRecycleBinSilent(string path)
		{
			bool windows = Environment.OSVersion.Platform == PlatformID.Win32NT;
			if (Directory.Exists(path))
			{
				if (windows)
					Microsoft.VisualBasic.FileIO.FileSystem.DeleteDirectory(path, Microsoft.VisualBasic.FileIO.UIOption.OnlyErrorDialogs, Microsoft.VisualBasic.FileIO.RecycleOption.SendToRecycleBin);
				else
					Directory.Delete(path, true);
			}
			else if (File.Exists(path))
			{
				if (windows)
					Microsoft.VisualBasic.FileIO.FileSystem.DeleteFile(path, Microsoft.VisualBasic.FileIO.UIOption.OnlyErrorDialogs, Microsoft.VisualBasic.FileIO.RecycleOption.SendToRecycleBin);
				else
					File.Delete(path);
			}
		}
	}
}
