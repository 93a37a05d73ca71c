/*
 * Runs avr-objdump with the given arguments on the sketch's .elf file in the build path and
 * returns everything it writes to standard output as one string. If a failure raises an exception,
 * that failure is stored as a RunnerException and a short "Error:" string naming the tool is
 * returned instead. As a MessageConsumer, message appends each received string to viewResult and
 * records it in firstLine.
 */
using System;
using System.Diagnostics;
using System.IO;
namespace processing.app.debug
{
    /**
     * Disassembly view.
     */
    public class DisassemblyView : MessageConsumer
    {
        string buildPath;
        string sketchName;
        string firstLine;
        String viewResult;

        string _args;

        RunnerException exception;

        public DisassemblyView(string buildPath, string sketchName, string args)
        {
            this.buildPath = buildPath;
            this.sketchName = sketchName;
            this._args = args;
        }

        public virtual string getView()
        {
            string avrBasePath = SketchBase.getAvrBasePath();
            // The tool path comes from the AVR base path. The arguments are the caller's args
            // followed by the quoted elf path, e.g. args "-d", build "b" and sketch "s" give -d
            // "b\s.elf" with a trailing space.
            String[] commandDownloader = { avrBasePath + "avr-objdump", _args + " \"" + buildPath + Path.DirectorySeparatorChar.ToString() + sketchName + ".elf\" " };
            int result = 0;
            string output;

            try
            {
                // Clears the state left by an earlier call.
                this.exception = null;
                this.viewResult = "";
                this.firstLine = null;

                var proc = new Process();
                {
                    proc.StartInfo.CreateNoWindow = true;
                    proc.StartInfo.FileName = commandDownloader[0];
                    proc.StartInfo.Arguments = commandDownloader[1];
                    proc.StartInfo.UseShellExecute = false;

                    // Only standard output is redirected and read.
                    proc.StartInfo.RedirectStandardOutput = true;

                    proc.Start();

                    var processOutput = proc.StandardOutput;

                    firstLine = "";
                    var sb = new StringWriter();
                    // Reads until the stream ends.
                    while (!processOutput.EndOfStream)
                    {
                        var outputLine = processOutput.ReadLine();
                        // firstLine stays empty while lines are empty, so it ends up holding the
                        // first non-empty line.
                        if (firstLine == "")
                            firstLine = outputLine;
                        sb.WriteLine(outputLine);
                    }

                    output = sb.ToString();
                }
            }
            catch (Exception e)
            {
                // The message gets result appended, which this method leaves at 0.
                exception = new RunnerException((e.ToString() == null ? (e.GetType().FullName + result) : (e.ToString() + result)));
                return "Error: " + commandDownloader[0];
            }

            return output;
        }

        /// <summary>
        /// Each message replaces firstLine and is added to viewResult.
        /// </summary>
        public virtual void message(string s)
        {
            this.firstLine = s;
            this.viewResult += s;
        }
    }
}
