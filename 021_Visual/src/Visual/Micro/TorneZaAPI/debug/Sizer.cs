/*
 * Runs the board's size tool, or objdump, as a child process against the sketch's compiled .elf or
 * .hex file in the build folder, and turns its standard output into either text or a byte count.
 * The three text methods collect every output line and strip the file path and the word "filename"
 * before returning it. computeSize(out perc, editor) runs the board's "recipe.size.pattern"
 * command and adds up regex captures into size, textSize, dataSize and eepromSize.
 * computeSize(editor) instead feeds each line to message, which reads the first line as a
 * tab-separated header and sums the named columns. firstLine, size, exception and sizeResult are
 * shared by all methods and reset at the start of each call, so one instance should run only one
 * computation at a time.
 */
using Visual.Micro.FileUtils;
using Visual.Micro.TorneZaAPI;
using Visual.Micro.Utils;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Text.RegularExpressions;


namespace Visual.Micro.TorneZaAPI.debug
{
	public class Sizer : MessageConsumer
	{
		/// <summary>
		/// Combined with sketchName and the directory separator to form the artefact path, e.g.
		/// buildPath + separator + sketchName + ".elf".
		/// </summary>
		private string buildPath;
		private string sketchName;
		/// <summary>
		/// First stdout line of the latest run. In computeSize(editor) it is the column header that
		/// message parses, and the error text when no size could be read.
		/// </summary>
		private string firstLine;

		private long size;
		/// <summary>
		/// Set inside the catch blocks and thrown only after the catch or finally has run, so the
		/// child process is ended before the caller sees the error.
		/// </summary>
		private RunnerException exception;
		public string sizerErrorInfo = "";
		/// <summary>
		/// Raw text appended by message on every call; the text methods clear it.
		/// </summary>
		public string sizeResult = "";

		
		private Visual.Micro.TorneZaAPI.Board boardPreferences;

		public Sizer(string buildPath, string sketchName, Visual.Micro.TorneZaAPI.Board boardPreferences)
		{
			this.buildPath = buildPath;
			this.sketchName = sketchName;
			this.boardPreferences = boardPreferences;
		}

		
		/// <summary>
		/// Once any text method sets this, message only appends to sizeResult and stops parsing
		/// sizes for the rest of this instance's life.
		/// </summary>
		private bool isSizeInfo = false;

		public virtual string computeSizeInfoELF(string args, Visual.Micro.TorneZaAPI.SketchEditor editor)
		{
			isSizeInfo = true;
			// Element 0 is the tool path; element 1 is a placeholder overwritten just below with
			// the arguments.
			string[] commands = new string[] { boardPreferences.size_BuilderLocation, " "};
			string elfpath = buildPath + Path.DirectorySeparatorChar + sketchName + ".elf";
			// The path is quoted so folders with spaces stay one argument, e.g. args "-A" gives -A
			// "<build>/<sketch>.elf".
			commands[1] = args + " \"" + elfpath + "\"";

			if (editor.VerboseMessages)
			{
				editor.PostBuilderMessage("# ELF Sizer: " + commands[0] + " " + commands[1]);
			}

			StringWriter result = new StringWriter();
			int i = 0;

			Process process = new Process();
			
			
			try
			{
				exception = null;
				sizeResult = "";
				firstLine = null;
				process.StartInfo.CreateNoWindow = true;
				process.StartInfo.FileName = commands[0];
				process.StartInfo.Arguments = commands[1];
				process.StartInfo.UseShellExecute = false;
				process.StartInfo.RedirectStandardOutput = true;
				IOProcessUtils.SetOpSysPrefs(process, boardPreferences);
				
				Visual.Micro.FileUtils.IOProcessUtils.ForThisOs(process.StartInfo);
				process.Start();

				StreamReader outreader = process.StandardOutput;
				// Reads until end of stream so the whole report is captured before returning.
				while (!outreader.EndOfStream)
				{
					string _s = outreader.ReadLine();
					if (firstLine == null)
						firstLine = _s;
					result.WriteLine(_s);
				}
			}
			catch (Exception e)
			{
				// The tool is killed only on failure here; if it never started, Kill throws and
				// the empty catch ignores it.
				try { process.Kill(); }
				catch { }
				exception = new RunnerException(e.ToString() == null ? e.GetType().FullName + i : e.ToString() + i);
			}
			if (exception != null)
			{
				throw exception;
			}
			// Dropping the long path and the "filename" column header leaves only the section and
			// size figures for display.
			return result.ToString().Replace(elfpath, "").Replace("filename", "");
		}

		public virtual string computeSizeInfoELFDetailedObjDump(string args)
		{
			isSizeInfo = true;
			string avrBasePath = SketchBase.getAvrBasePath();
			string[] commands = new string[] { boardPreferences.objdump_BuilderLocation, " "};
			string elfpath = buildPath + Path.DirectorySeparatorChar + sketchName + ".elf";
			// The -t switch makes objdump print the symbol table of the .elf file.
			commands[1] = "-t \"" + elfpath + "\"";


			StringWriter result = new StringWriter();
			int i = 0;

			try
			{
				exception = null;
				sizeResult = "";
				firstLine = null;
				Process process = new Process();
				process.StartInfo.CreateNoWindow = true;
				process.StartInfo.FileName = commands[0];
				process.StartInfo.Arguments = commands[1];
				process.StartInfo.UseShellExecute = false;
				process.StartInfo.RedirectStandardOutput = true;
				IOProcessUtils.SetOpSysPrefs(process, boardPreferences);
				Visual.Micro.FileUtils.IOProcessUtils.ForThisOs(process.StartInfo);
				process.Start();

				StreamReader outreader = process.StandardOutput;
				while (!outreader.EndOfStream)
				{
					string _s = outreader.ReadLine();
					if (firstLine == null)
						firstLine = _s;
					result.WriteLine(_s);
				}
			}
			catch (Exception e)
			{
				exception = new RunnerException(e.ToString() == null ? e.GetType().FullName + i : e.ToString() + i);
			}
			if (exception != null)
			{
				throw exception;
			}
			return result.ToString().Replace(elfpath, "").Replace("filename", "");
		}

		public virtual string computeSizeInfoHEX(Visual.Micro.TorneZaAPI.SketchEditor editor)
		{
			isSizeInfo = true;
			string avrBasePath = SketchBase.getAvrBasePath();
			string[] commands = new string[] { boardPreferences.size_BuilderLocation, " "};
			string hexpath = buildPath + Path.DirectorySeparatorChar + sketchName + ".hex";
			// The .hex file is passed alone, without the extra arguments the ELF variant accepts.
			commands[1] = "\"" + hexpath + "\"";
			if (editor.VerboseMessages)
			{
				editor.PostBuilderMessage("# HEX Sizer: " + commands[0] + " " + commands[1]);
			}

			
			StringWriter result = new StringWriter();
			Process process = new Process();
			int i = 0;
			try
			{
				exception = null;
				sizeResult = "";
				firstLine = null;
				
				process.StartInfo.CreateNoWindow = true;
				process.StartInfo.FileName = commands[0];
				process.StartInfo.Arguments = commands[1];
				process.StartInfo.UseShellExecute = false;
				process.StartInfo.RedirectStandardOutput = true;
				IOProcessUtils.SetOpSysPrefs(process, boardPreferences);
				
				Visual.Micro.FileUtils.IOProcessUtils.ForThisOs(process.StartInfo);
				process.Start();

				StreamReader outreader = process.StandardOutput;
				while (!outreader.EndOfStream)
				{
					string _s = outreader.ReadLine();
					if (firstLine == null)
						firstLine = _s;
					result.WriteLine(_s);
				}
			}
			catch (Exception e)
			{
				exception = new RunnerException(e.ToString() == null ? e.GetType().FullName + i : e.ToString() + i);
			}
			finally
			{
				// Runs on success too; a tool that has already exited makes Kill throw, which is
				// ignored.
				try { process.Kill(); }
				catch { }
			}
			if (exception != null)
			{
				throw exception;
			}
			return result.ToString().Replace(hexpath, "").Replace("filename", "");
		}

		public long computeSize(out long perc, Visual.Micro.TorneZaAPI.SketchEditor editor)
		{
			perc = 0;
			string avrBasePath = SketchBase.getAvrBasePath();
			StringWriter results = new StringWriter();
			List<string> commands = new List<string>();
			// formatAndSplit expands the recipe into tokens; token 0 is the executable and the
			// rest become the argument string.
			commands.AddRange(CompilerStringReplacer.formatAndSplit(boardPreferences.get("recipe.size.pattern"), boardPreferences, true, false));

			int i = 0;
			Process process = new Process();

			try
			{
				exception = null;
				size = 0;
				firstLine = null;
				process.StartInfo.CreateNoWindow = true;
				process.StartInfo.FileName = commands[0];
				// For example, tokens ["size", "-A", "x.elf"] give FileName "size" and Arguments
				// "-A x.elf".
				process.StartInfo.Arguments = string.Join(" ", commands.GetRange(1, commands.Count - 1).ToArray());
				process.StartInfo.UseShellExecute = false;
				process.StartInfo.RedirectStandardOutput = true;
				IOProcessUtils.SetOpSysPrefs(process, boardPreferences);
				if (editor.VerboseMessages)
				{
					editor.PostBuilderMessage("");
					editor.PostBuilderMessage("# Compute Size: " + process.StartInfo.FileName
						+ " " + process.StartInfo.Arguments);
				}
				Visual.Micro.FileUtils.IOProcessUtils.ForThisOs(process.StartInfo);
				process.Start();
				string line;
				while ((line = process.StandardOutput.ReadLine()) != null)
				{
					results.WriteLine(line);
					// Per-line parsing happens only when the board defines a maximum size;
					// otherwise the whole output is parsed after the tool exits.
					if (boardPreferences.get("upload.maximum_size") != "")
					{
						string regexSize = boardPreferences.get("recipe.size.regex");
						if (regexSize != "")
						{
							try
							{
								// Group 1 must hold the number. If TryParse fails, tmp is set to
								// 0, so a non-numeric capture adds nothing. Text-section matches
								// count toward both textSize and size.
								Regex reg = new Regex(regexSize);
								Match matchRes = reg.Match(line);
								if (matchRes.Length > 0)
								{
									long tmp = 0;
									long.TryParse(matchRes.Groups[1].Value, out tmp);
									textSize += tmp;
									size += tmp;
								}
								// The data and eeprom patterns are tried on the same line but add
								// only to their own totals, not to size.
								regexSize = boardPreferences.get("recipe.size.regex.data");
								if (regexSize != "")
								{
									reg = new Regex(regexSize);
									matchRes = reg.Match(line);
									if (matchRes.Length > 0)
									{
										long tmp = 0;
										long.TryParse(matchRes.Groups[1].Value, out tmp);
										dataSize += tmp;
									}
								}
								regexSize = boardPreferences.get("recipe.size.regex.eeprom");
								if (regexSize != "")
								{
									reg = new Regex(regexSize);
									matchRes = reg.Match(line);
									if (matchRes.Length > 0)
									{
										long tmp = 0;
										long.TryParse(matchRes.Groups[1].Value, out tmp);
										eepromSize += tmp;
									}
								}
							}
							catch{}
						}
						// Ends the loop as soon as the stream is exhausted after a line has been
						// handled.
						if (process.StandardOutput.EndOfStream)
						{
							break;
						}
					}
				}

				process.WaitForExit();
			}
			catch (Exception e)
			{
				exception = new RunnerException(e.ToString() == null ? e.GetType().FullName + i : e.ToString() + i);
			}
			finally
			{
				try { process.Kill(); }
				catch { }
			}
			if (exception != null)
			{
				throw exception;
			}
			// Without a maximum size, the whole output is matched once and the last capture group
			// is taken as the size, e.g. a pattern with two groups reads group 2.
			if (boardPreferences.get("upload.maximum_size") == "")
			{
				if (results.ToString() == "")
					throw new Exception("Unable to get the size of output, the board does not have a maximum size and returned an empty result from the size.exe call.");

				try
				{
					Regex reg = new Regex(boardPreferences.get("recipe.size.regex"));
					Match matchRes = reg.Match(results.ToString());
					if (matchRes.Length > 0)
					{
						long.TryParse(matchRes.Groups[matchRes.Groups.Count - 1].Value, out size);
					}
				}
				catch 
				{
				}
			}

			// If only the data pattern matched, the data total is used as the size.
			if (dataSize > 0 && size == 0)
				size = dataSize;
			// A zero size counts as failure. The tool's first output line is thrown if there is
			// one; otherwise the message lists the command that was run.
			if (size == 0)
				size = -1;
			if (size == -1 && !string.IsNullOrEmpty(firstLine))
				throw new RunnerException(firstLine); 

			if (size == -1)
				throw new Exception("Sizer return null data: " +
					string.Join(" ", commands.GetRange(0, commands.Count).ToArray()));

			return size;
		}

		public virtual long computeSize(Visual.Micro.TorneZaAPI.SketchEditor editor)
		{
			string avrBasePath = boardPreferences.ToolsArchitectureBasePath;
			List<string> commands = new List<string>();
			// The size tool receives only the quoted artefact path. Its extension comes from
			// "build.command.size_of_prog_ext" and is "hex" when that key is unset.
			commands.Add(boardPreferences.size_BuilderLocation);
			commands.Add(" \"" +
				buildPath + Path.DirectorySeparatorChar
				+ sketchName + "." + boardPreferences.get("build.command.size_of_prog_ext", "hex") + "\"");

			int i = 0;
			Process process = new Process();

			
			try
			{
				exception = null;
				// size can only change through message; if no line produces a positive total it
				// stays -1 and firstLine is thrown below.
				size = -1;
				firstLine = null;
				process.StartInfo.CreateNoWindow = true;
				process.StartInfo.FileName = commands[0];
				IOProcessUtils.SetOpSysPrefs(process, boardPreferences);
				process.StartInfo.Arguments = string.Join(" ", commands.GetRange(1, commands.Count - 1).ToArray());
				process.StartInfo.UseShellExecute = false;
				if (editor.VerboseMessages)
				{
					editor.PostBuilderMessage("");
					editor.PostBuilderMessage("# Compute Size: " + process.StartInfo.FileName
						+ " " + process.StartInfo.Arguments);
				}
				process.StartInfo.RedirectStandardOutput = true;
				Visual.Micro.FileUtils.IOProcessUtils.ForThisOs(process.StartInfo);
				process.Start();
				string line;
				while ((line = process.StandardOutput.ReadLine()) != null)
				{
					// Each line is passed on with a newline; message does the parsing.
					message(line + "\n");
				}
				process.WaitForExit();
			}
			catch (Exception e)
			{
				exception = new RunnerException(e.ToString() == null ? e.GetType().FullName + i : e.ToString() + i);
			}
			finally
			{
				try { process.Kill(); }
				catch { }
			}
			if (exception != null)
			{
				throw exception;
			}
			if (size == -1)
				throw new RunnerException(firstLine);
			return size;
		}

		public long dataSize = 0;
		public long textSize = 0;
		public long eepromSize = 0;
		/// <summary>
		/// The first non-text call stores the header, and each later line is split on tabs and
		/// matched column by column against the ';'-separated tags in "build.command.size_of_tags"
		/// (default "dec"). Example: header "text\tdata\tbss\tdec" with line "100\t20\t5\t125"
		/// gives size 125; tags "text;data" would give 120. The last line with a positive total
		/// wins.
		/// </summary>
		public virtual void message(string s)
		{
			sizeResult += s;
			if (isSizeInfo)
				return;

			if (firstLine == null)
				firstLine = s;
			else
			{
				
				string data = boardPreferences.get("build.command.size_of_tags", "dec");
				string[] datas = data.Split(new char[1]{ ';' });
				string[] tlist = firstLine.Split(new char[1] { '\t' });
				string[] tline = s.Split(new char[1] { '\t' });
				// Trimming lets padded header names match the tags exactly and lets padded numbers
				// parse.
				for (int i = 0; i < tlist.Length; i++)
				{
					tlist[i] = tlist[i].Trim();
				}
				for (int j = 0; j < tline.Length; j++)
				{
					tline[j] = tline[j].Trim();
				}

				long tsize = 0;
				foreach (string d in datas)
				{
					int idx = Array.IndexOf(tlist, d);
					if (idx > -1)
					{
						// A line with fewer columns than the header is skipped for that tag.
						if (tline.Length > idx)
						{
							long tmp = 0;
							long.TryParse(tline[idx], out tmp);
							tsize += tmp;
						}	
					}
				}
				// Lines that sum to zero leave any earlier size unchanged.
				if (tsize > 0)
					size = tsize;
			}
		}

	}
}
