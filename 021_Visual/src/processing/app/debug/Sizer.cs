/*
 * Measures a built sketch by running the board's size or objdump tool as a child process with
 * redirected standard output and reading what it prints. The computeSizeInfo methods return the
 * tool output as text. The two computeSize methods turn the output into a byte count in size: one
 * uses regexes from the board's size recipe, the other sums named columns through message. Every
 * method keeps a failure in the exception field and rethrows it after its catch. Once a
 * computeSizeInfo call sets isSizeInfo, message stops parsing, which changes what computeSize()
 * can find.
 */
namespace processing.app.debug
{
    using System;
    using System.Collections.Generic;
    using System.IO;
    using System.Diagnostics;
    using System.Text.RegularExpressions;
    using Visual.Micro.Utils;
    using Visual.Micro.FileUtils;

    public class Sizer : MessageConsumer
    {

        String buildPath;
        String sketchName;
        /// <summary>
        /// Holds the first line of tool output. message uses it as the column header row, and
        /// computeSize() throws it as the error text when no size was found.
        /// </summary>
        String firstLine;
        /// <summary>
        /// Holds the result of the last computeSize call; -1 marks that no size was found.
        /// </summary>
        Int64 size;
        RunnerException exception;
        Board boardPreferences;

        public string sizerErrorInfo = "";

        public Sizer(string buildPath, string sketchName, Board boardPreferences)
        {
            this.buildPath = buildPath;
            this.sketchName = sketchName;
            this.boardPreferences = boardPreferences;
        }

        public string sizeResult = "";
        /// <summary>
        /// Starts false; each computeSizeInfo method sets it true, and no method here clears it.
        /// </summary>
        bool isSizeInfo = false;

        /// <summary>
        /// Running totals filled by computeSize(out). They are not zeroed per call, so a second
        /// call on the same instance adds to the first call's values.
        /// </summary>
        public long textSize = 0;
        public long dataSize = 0;
        public long eepromSize = 0;

        /// <summary>
        /// Runs the board's size tool with args placed before the quoted .elf path. For build path
        /// C:\b, sketch blink and args -A, the arguments are -A "C:\b\blink.elf". The output is
        /// returned with the .elf path and the word filename removed.
        /// </summary>
        public virtual string computeSizeInfoELF(string args)
        {
            isSizeInfo = true;
            string[] cmd = new string[2];
            cmd[0] = boardPreferences.size_BuilderLocation;
            cmd[1] = " ";
            string fileName = buildPath + Path.DirectorySeparatorChar + sketchName + ".elf";

            cmd[1] = args + " \"" + fileName + "\"";
            StringWriter result = new StringWriter();
            Int32 i = 0;
            try
            {
                exception = null;
                sizeResult = "";
                firstLine = null;

                Process process = new Process();
                process.StartInfo.CreateNoWindow = true;
                process.StartInfo.FileName = cmd[0];
                process.StartInfo.Arguments = cmd[1];
                process.StartInfo.UseShellExecute = false;
                process.StartInfo.RedirectStandardOutput = true;
                IOProcessUtils.SetOpSysPrefs(process, boardPreferences);

                process.Start();

                StreamReader outreader = process.StandardOutput;

                while (!outreader.EndOfStream)
                {
                    // firstLine keeps the first output line, and every line, including that one,
                    // goes into result.
                    string s = outreader.ReadLine();
                    if (firstLine == null)
                        firstLine = s;
                    result.WriteLine(s);
                }
            }
            catch (Exception e)
            {
                exception = new RunnerException(e.ToString() == null ? e.GetType().FullName + i : e.ToString() + i);
            }

            // Any failure to start or read the process is kept in exception and rethrown here as a
            // RunnerException.
            if (exception != null)
                throw exception;

            return result.ToString().Replace(fileName, "").Replace("filename", "");
        }


        /// <summary>
        /// Runs objdump -t to list the symbol table of the .elf file; the path is quoted so a
        /// build path with spaces reaches the tool as a single argument.
        /// </summary>
        public virtual string computeSizeInfoELFDetailedObjDump(string args)
        {
            isSizeInfo = true;
            string avrBasePath = SketchBase.getAvrBasePath();
            string[] cmd = new string[2];
            cmd[0] = boardPreferences.objdump_BuilderLocation;
            cmd[1] = " ";
            string fileName = buildPath + Path.DirectorySeparatorChar + sketchName + ".elf";

            cmd[1] = "-t \"" + fileName + "\"";
            StringWriter result = new StringWriter();
            Int32 i = 0;
            try
            {
                exception = null;
                sizeResult = "";
                firstLine = null;

                Process process = new Process();
                process.StartInfo.CreateNoWindow = true;
                process.StartInfo.FileName = cmd[0];
                process.StartInfo.Arguments = cmd[1];
                process.StartInfo.UseShellExecute = false;
                process.StartInfo.RedirectStandardOutput = true;
                IOProcessUtils.SetOpSysPrefs(process, boardPreferences);

                process.Start();

                StreamReader outreader = process.StandardOutput;

                while (!outreader.EndOfStream)
                {
                    string s = outreader.ReadLine();
                    if (firstLine == null)
                        firstLine = s;
                    result.WriteLine(s);
                }
            }
            catch (Exception e)
            {
                exception = new RunnerException(e.ToString() == null ? e.GetType().FullName + i : e.ToString() + i);
            }

            if (exception != null)
                throw exception;

            return result.ToString().Replace(fileName, "").Replace("filename", "");
        }

        /// <summary>
        /// Works like computeSizeInfoELF, but the quoted .hex file is the only argument.
        /// </summary>
        public virtual string computeSizeInfoHEX()
        {
            isSizeInfo = true;

            string avrBasePath = SketchBase.getAvrBasePath();
            string[] cmd = new string[2];
            cmd[0] = boardPreferences.size_BuilderLocation;
            cmd[1] = " ";
            string fileName = buildPath + Path.DirectorySeparatorChar + sketchName + ".hex";

            cmd[1] = "\"" + fileName + "\"";
            StringWriter result = new StringWriter();
            Int32 i = 0;
            try
            {
                exception = null;
                sizeResult = "";
                firstLine = null;

                Process process = new Process();
                process.StartInfo.CreateNoWindow = true;
                process.StartInfo.FileName = cmd[0];
                process.StartInfo.Arguments = cmd[1];
                process.StartInfo.UseShellExecute = false;
                process.StartInfo.RedirectStandardOutput = true;
                IOProcessUtils.SetOpSysPrefs(process, boardPreferences);

                process.Start();

                StreamReader outreader = process.StandardOutput;

                while (!outreader.EndOfStream)
                {
                    string s = outreader.ReadLine();
                    if (firstLine == null)
                        firstLine = s;
                    result.WriteLine(s);
                }
            }
            catch (Exception e)
            {
                exception = new RunnerException(e.ToString() == null ? e.GetType().FullName + i : e.ToString() + i);
            }

            if (exception != null)
                throw exception;

            return result.ToString().Replace(fileName, "").Replace("filename", "");
        }
        /// <summary>
        /// The command comes from recipe.size.pattern: the first token is the program, and the rest
        /// are joined with spaces as its arguments. When upload.maximum_size is set, each output
        /// line is matched against recipe.size.regex and, if they are set, the data and eeprom
        /// regexes; group 1 of each match is added to the matching total. Otherwise the whole
        /// output is matched once after the process ends.
        /// </summary>
        public Int64 computeSize(out Int64 perc)
        {
            perc = 0;
            string avrBasePath = SketchBase.getAvrBasePath();
            StringWriter results = new StringWriter();
            List<string> cmd = new List<string>();
            cmd.AddRange(CompilerStringReplacer.formatAndSplit(boardPreferences.get("recipe.size.pattern"), boardPreferences, true));

            Int32 i = 0;
            try
            {
                exception = null;
                // size restarts at 0 on each call and then sums the matches from every line.
                size = 0;
                firstLine = null;

                Process process = new Process();
                process.StartInfo.CreateNoWindow = true;
                process.StartInfo.FileName = cmd[0];
                process.StartInfo.Arguments = String.Join(" ", cmd.GetRange(1, cmd.Count - 1).ToArray());
                process.StartInfo.UseShellExecute = false;
                process.StartInfo.RedirectStandardOutput = true;
                Visual.Micro.FileUtils.IOProcessUtils.SetOpSysPrefs(process, boardPreferences);

                process.Start();
                string line;
                Int64 s = 0;
                while ((line = process.StandardOutput.ReadLine()) != null)
                {
                    results.WriteLine(line);

                    if (boardPreferences.get("upload.maximum_size") == "")
                    {
                    }
                    else
                    {
                        if (boardPreferences.get("recipe.size.regex") != "")
                        {
                            Regex myRegex;
                            Match myMatch;
                            // An invalid pattern makes the Regex constructor throw. The catch
                            // below drops that line's remaining matching, and reading carries on.
                            try
                            {
                                myRegex = new Regex(boardPreferences.get("recipe.size.regex"));
                                myMatch = myRegex.Match(line);
                                // Each line that matches recipe.size.regex adds its first group.
                                // With a pattern matching both ".text 1024" and ".data 128", size
                                // becomes 1152. A group that is not a number adds 0, because
                                // TryParse leaves s at 0.
                                if (myMatch.Length > 0)
                                {
                                    s = 0;
                                    Int64.TryParse(myMatch.Groups[1].Value, out s);
                                    textSize += s;
                                    size += s;
                                }
                                // The data and eeprom patterns are tested on the same line
                                // independently, so one line can count toward size and dataSize at
                                // once.
                                if (boardPreferences.get("recipe.size.regex.data") != "")
                                {
                                    myRegex = new Regex(boardPreferences.get("recipe.size.regex.data"));
                                    myMatch = myRegex.Match(line);
                                    if (myMatch.Length > 0)
                                    {
                                        s = 0;
                                        Int64.TryParse(myMatch.Groups[1].Value, out s);
                                        dataSize = dataSize + s;
                                    }
                                }
                                if (boardPreferences.get("recipe.size.regex.eeprom") != "")
                                {
                                    myRegex = new Regex(boardPreferences.get("recipe.size.regex.eeprom"));
                                    myMatch = myRegex.Match(line);
                                    if (myMatch.Length > 0)
                                    {
                                        s = 0;
                                        Int64.TryParse(myMatch.Groups[1].Value, out s);
                                        eepromSize = eepromSize + s;
                                    }
                                }

                            }
                            catch { }
                        }
                        // Reading stops once the stream is exhausted after the current line.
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

            if (exception != null)
                throw exception;

            // With no maximum size set, an empty output throws. Otherwise recipe.size.regex is
            // matched once against the whole output, and the last capture group becomes size.
            // Regex errors are ignored and leave size unchanged.
            if (boardPreferences.get("upload.maximum_size") == "")
            {
                if (results.ToString() == "") throw new Exception("Unable to get the size of output, the board does not have a maximum size and returned an empty result from the size.exe call.");
                try
                {
                    Regex r1 = new Regex(boardPreferences.get("recipe.size.regex"));
                    Match m = r1.Match(results.ToString());
                    if (m.Length > 0)
                    {
                        Int64.TryParse(m.Groups[m.Groups.Count - 1].Value.ToString(), out size);
                    }
                }
                catch { }
            }
            // If only data figures were found, they become the size: size 0 with dataSize 300
            // returns 300.
            if (dataSize > 0 && size == 0)
                size = dataSize;
            // A size of 0 becomes -1, and -1 always ends in an exception. It is a RunnerException
            // carrying firstLine when that is set, or else an Exception listing the whole command.
            if (size == 0) size = -1;
            if (size == -1 && !String.IsNullOrEmpty(firstLine))
                throw new RunnerException(firstLine);
            if (size == -1)
                throw new Exception("Sizer return null data: " + String.Join(" ", cmd.GetRange(0, cmd.Count).ToArray()));

            return size;
        }

        /// <summary>
        /// Runs the size tool on &lt;buildPath&gt;/&lt;sketch&gt;.&lt;ext&gt;, where ext is
        /// build.command.size_of_prog_ext (default hex), and passes each output line to message,
        /// which sets size. size starts at -1, so if no line yields a positive column sum, a
        /// RunnerException carrying firstLine is thrown. This needs isSizeInfo to still be false.
        /// </summary>
        public virtual Int64 computeSize()
        {
            String avrBasePath = boardPreferences.ToolsArchitectureBasePath;
            List<string> cmd = new List<string>();
            cmd.Add(boardPreferences.size_BuilderLocation);
            cmd.Add(
                " \"" + buildPath + Path.DirectorySeparatorChar +
                sketchName + "." + boardPreferences.get("build.command.size_of_prog_ext", "hex") + "\"");
            Int32 i = 0;
            try
            {
                exception = null;
				size = -1;
                firstLine = null;

                Process process = new Process();
                process.StartInfo.CreateNoWindow = true;
                process.StartInfo.FileName = cmd[0];
                Visual.Micro.FileUtils.IOProcessUtils.SetOpSysPrefs(process, boardPreferences);
                process.StartInfo.Arguments = String.Join(" ", cmd.GetRange(1, cmd.Count - 1).ToArray());
                process.StartInfo.UseShellExecute = false;
                process.StartInfo.RedirectStandardOutput = true;

                process.Start();
                string line;
                while ((line = process.StandardOutput.ReadLine()) != null)
                {
                    message(line + "\n");
                }
                process.WaitForExit();
            }
            catch (Exception e)
            {
                exception = new RunnerException(e.ToString() == null ? e.GetType().FullName + i : e.ToString() + i);
            }

            if (exception != null)
                throw exception;
            if (size == -1)
                throw new RunnerException(firstLine);
            return size;
        }

        public virtual void message(string s)
        {
            sizeResult = sizeResult + s;
            if (isSizeInfo)
                return;
            if (firstLine == null)
                firstLine = s;
            else
            {
                string sizeBuildCommand = boardPreferences.get("build.command.size_of_tags", "dec");
                string[] sizerColumns = sizeBuildCommand.Split(';');
                string[] firstLineColumns = firstLine.Split('\t');
                string[] sLineColumns = s.Split('\t');
                for (int i = 0; i < firstLineColumns.Length; i++)
                {
                    firstLineColumns[i] = firstLineColumns[i].Trim();
                }
                for (int i = 0; i < sLineColumns.Length; i++)
                {
                    sLineColumns[i] = sLineColumns[i].Trim();
                }

                long b = 0;
                foreach (string sizerColumn in sizerColumns)
                {
                    int f = Array.IndexOf(firstLineColumns, sizerColumn);
                    if (f > -1)
                    {
                        // A tag whose column lies past the end of this line adds nothing, and a
                        // non-numeric cell adds 0.
                        if (!(sLineColumns.Length <= f))
                        {
                            long val = 0;
                            long.TryParse(sLineColumns[f], out val);
                            b += val;
                        }
                    }
                }
                // Only a positive sum replaces size, so when several data lines are read, the last
                // positive one wins.
                if (b > 0) size = b;
            }
        }
    }
}
