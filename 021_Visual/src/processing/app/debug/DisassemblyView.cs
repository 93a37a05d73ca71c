/*
 * Finds a toolchain objdump program for a board and runs it on the sketch's built .elf file,
 * returning its standard output as text. The constructor searches the board's tools base path,
 * then the vmresolved.tools.path setting, for exactly one file ending in -objdump.exe, and if
 * neither search succeeds the command name stays null. getView then starts the process with Args
 * placed before the quoted .elf path.
 */
using System;
using System.Diagnostics;
using System.IO;

namespace processing.app.debug
{
	public class DisassemblyView : MessageConsumer
	{
		private string buildPath;
		private string sketchName;
		private string firstLine = null;
		private string viewResult;
		private string _args;
		private RunnerException exception;
		private Board _boardPreferences;
		private string _commandName;

		public string Args
		{
			get { return _args; }
			set { _args = value; }

		}

		public string CommandName
		{
			get { return _commandName; }
			set { _commandName = value; }
		}

		public DisassemblyView(string buildPath, string sketchName, string args, Board boardPreferences)
		{
			this.buildPath = buildPath;
			this.sketchName = sketchName;
			_args = args;
			_boardPreferences = boardPreferences;
			string sObj = "-objdump.exe";
			string sProcName = "";

			string path = boardPreferences.ToolsArchitectureBasePath;
			try
			{
				FileInfo file = findProgramInFolder(path, "*" + sObj, false);
				_commandName = file.FullName;
				return;
			}
			catch { }
			//if building with a user path we may not yet have a runtime.tools.
			try
			{
				FileInfo file = findProgramInFolder(boardPreferences.get("vmresolved.tools.path"), "*" + sObj, false);
				_commandName = file.FullName;
				return;
			}
			catch { }
		}

		/// <summary>
		/// Throws when no file matches, and when several match unless canGetFirst is true; both
		/// callers pass false, so a folder holding two objdump programs fails the search.
		/// </summary>
		private FileInfo findProgramInFolder(string sPath, string search, bool canGetFirst)
		{
			DirectoryInfo dir = new DirectoryInfo(sPath);
			FileInfo[] files = dir.GetFiles(search);
			if (files.Length == 0) throw new Exception(search + " not found in folder " + sPath);
			if (files.Length == 1 || canGetFirst)
			{
				var d = files[0];
				return d;
			}
			throw new Exception(search + " found more than one instance in folder " + sPath);
		}

		public virtual String getView()
		{
			string[] cmdArray;
			cmdArray = new string[2];
			int linenum = 0;
			cmdArray[0] = _commandName;
			// Example: Args "-S", buildPath C:\b and sketch s give -S "C:\b\s.elf" with a trailing
			// space on Windows.
			cmdArray[1] = _args + @" """ + buildPath + Path.DirectorySeparatorChar + sketchName + @".elf"" ";

			string view;
			try {
				exception = null;
				viewResult = "";
				firstLine = null;
				Process process = new Process();
				Visual.Micro.FileUtils.IOProcessUtils.SetOpSysPrefs(process, _boardPreferences);
				process.StartInfo.CreateNoWindow = true;
				process.StartInfo.FileName = cmdArray[0];
				process.StartInfo.Arguments = cmdArray[1];
				process.StartInfo.UseShellExecute = false;
				process.StartInfo.RedirectStandardOutput = true;
				process.Start();
				StreamReader stdout = process.StandardOutput;
				firstLine = "";
				StringWriter sw = new StringWriter();
				while (!stdout.EndOfStream)
				{
					string line = stdout.ReadLine();
					// firstLine stays empty until the first non-empty line, which is then kept.
					if (firstLine == "")
						firstLine = line;
					sw.WriteLine(line);
				}
				view = sw.ToString();
			}
			catch (Exception e)
			{
				// On any failure the error is kept in exception and the returned text is "Error: "
				// followed by the command path; linenum is still 0 here, so the message ends in 0.
				exception = new RunnerException(((e.ToString()==null)? e.GetType().FullName : e.ToString()) + linenum);
				view = "Error: " + cmdArray[0];
			}
			return view;
		}

		public virtual void message(string s)
		{
			// Records the latest received text in firstLine and appends it to viewResult.
			firstLine = s;
			viewResult += s;
		}

	}
}
