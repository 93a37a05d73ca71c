/*
 * Turns raw crash text read from a board's serial output into readable diagnostics, with every
 * setting taken from the MCUPreferencesMap given to the constructor. ProcessErrorText first builds
 * a summary line from the exception number found by one regex and a message table. It then
 * collects the unique stack addresses found by a second regex and stores them in a preferences
 * sub-tree. From that sub-tree it expands a command pattern and runs the resulting program with a
 * 3-second limit. The program's output is reformatted into colon-separated lines and appended to
 * the summary.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Text.RegularExpressions;
using Visual.Micro.Utils;
using System.Collections.Generic;
using System.Threading.Tasks;
using System.Threading;

namespace MicroExceptionHelper
{
    public class MCUExceptionHelper
    {
        MCUPreferencesMap brd;
        public MCUExceptionHelper(MCUPreferencesMap _brd)
        {
            this.brd = _brd;
        }

        /// <summary>
        /// Message table indexed by exception number: the exceptions.serial.messages setting is
        /// either a path to an existing file, read one message per line, or an inline list split on
        /// commas. The value is rebuilt on every access, so each read goes back to the setting and
        /// the file.
        /// </summary>
        private string[] ExceptionText
        {
            get
            {
                string[] exceptionText = null;
                string exceptionTextLocation = brd.getMergeAndToString("exceptions.serial.messages");

                if (File.Exists(exceptionTextLocation) && exceptionTextLocation != "")
                {
                    exceptionText = File.ReadAllLines(exceptionTextLocation);
                }
                else
                {
                    exceptionText = exceptionTextLocation.Split(',');
                }
                return exceptionText;
            }
        }

        /// <summary>
        /// Keeps every match of the stack_addresses regex once, in first-seen order, and returns
        /// null rather than an empty array when nothing matches.
        /// </summary>
        private string[] GetStrackTraceAddresses(string rawErrorText)
        {
            Regex r = new Regex(brd.get("exceptions.serial.regex.stack_addresses"), RegexOptions.Compiled);
            List<string> list = new List<string>();
            foreach (Match m in r.Matches(rawErrorText))
            {
                if (!list.Contains(m.Value))
                {
                    list.Add(m.Value);
                }
            }
            if (list.Count == 0)
            {
                return null;
            }
            return list.ToArray();
        }
        /// <summary>
        /// Builds the summary from capture group 1 of the exception_number regex: a captured "3"
        /// gives "Exception:Error:3 -&gt; " plus entry 3 of ExceptionText, an index outside the
        /// table gives "Unknown Exception", and text without a match yields just
        /// "Exception:Error:".
        /// </summary>
        private string ProcessException(string rawErrorText)
        {
            Regex r = new Regex(brd.get("exceptions.serial.regex.exception_number"), RegexOptions.Compiled);
            Match m = r.Match(rawErrorText);
            string txt = "Exception:Error:";

            if (m.Success)
            {
                var e = ExceptionText;

                int number = int.Parse(m.Groups[1].Value);
                txt += m.Groups[1].Value + " -> ";
                if (number >= 0 && number < ExceptionText.Length)
                {
                    txt += ExceptionText[number];
                }
                else
                {
                    txt += "Unknown Exception";
                }
            }
            else
            {
                txt = txt ?? "";
            }
            return txt;
        }

        /// <summary>
        /// Rewrites decoder output line by line, so "x: y at p: q" becomes "p:q:::x:y". Lines
        /// without " at ", or whose part before " at " has no colon (the index error is caught),
        /// are kept trimmed, empty lines are dropped, and every kept line ends in "\n".
        /// </summary>
        private string ConvertAddressOutputToGccErrorFormat(string sIn)
        {
            string[] aLines = sIn.Split('\n');
            string sOut = "";
            foreach (string sLine in aLines)
            {
                if (!string.IsNullOrEmpty(sLine))
                {
                    if (sLine.IndexOf(" at ") == -1)
                    {
                        sOut = sOut + sLine.Trim() + "\n";
                    }
                    else
                    {
                        try
                        {
                            string[] lineParts = sLine.Substring(0, sLine.IndexOf(" at ")).Trim().Split(':');
                            string fn = lineParts[0].Trim();
                            string ln = lineParts[1].Trim();
                            string sNewLine = sLine.Substring(sLine.IndexOf(" at ") + 4);
                            sOut = sOut + sNewLine.Trim().Replace(": ", ":") + ":::" + fn + ":" + ln + "\n";
                        }
                        catch
                        {
                            sOut = sOut + sLine.Trim() + "\n";
                        }
                    }
                }
            }
            return sOut;
        }

        /// <summary>
        /// Returns null for null or empty input, and only the summary when no stack addresses are
        /// found.
        /// </summary>
        public string ProcessErrorText(string errorText)
        {
            if (string.IsNullOrEmpty(errorText)) return null;
            string strackInfo = ProcessException(errorText);

            string[] addresses = GetStrackTraceAddresses(errorText);
            if (addresses == null) return strackInfo;
            if (addresses.Length == 0) return strackInfo;

            // The addresses, joined by spaces, go under stack_addresses.list in the
            // exceptions.serial.resolve sub-tree, which is then put onto a new map built from the
            // board settings so that expanding stack_addresses.pattern can refer to them.
            MCUPreferencesMap tree = brd.createSubTree("exceptions.serial.resolve");
            tree.put("stack_addresses.list", String.Join(" ", addresses));

            MCUPreferencesMap stackDecodeMap = new MCUPreferencesMap(brd);
            stackDecodeMap.putAll(tree);

            // The first element of the expanded pattern is the program to run; the argument string
            // is all elements joined with that program text removed.
            string[] args = stackDecodeMap.getMergeAndEmpty("stack_addresses.pattern");
            string file = args[0];
            string arguments = String.Join(" ", args).Replace(file, "");

            string primaryBuffer = "";
            Process ps = new Process();
            ps.StartInfo.FileName = file;
            ps.StartInfo.Arguments = arguments;
            ps.StartInfo.RedirectStandardOutput = true;
            ps.StartInfo.RedirectStandardError = true;
            ps.StartInfo.UseShellExecute = false;
            ps.StartInfo.CreateNoWindow = true;

            try
            {
                ps.Start();
                // Standard output is drained on its own thread while waiting, so a program that
                // writes a lot cannot stall on a full pipe before it exits.
                Thread primaryBufferThread = new Thread(() => primaryBuffer = ps.StandardOutput.ReadToEnd());
                primaryBufferThread.Start();
                // A program still running after 3 seconds is killed, and the TimeoutException is
                // rewrapped by the catch below.
                if (!ps.WaitForExit(3000))
                {
                    ps.Kill();
                    throw new TimeoutException(file + " did not exit within 3 seconds");
                }
                primaryBufferThread.Join(3000);

                // Decoded lines are appended only for a non-negative exit code; otherwise the
                // summary alone is returned.
                if (ps.ExitCode > -1)
                {
                    return strackInfo + "\r\n" + ConvertAddressOutputToGccErrorFormat(primaryBuffer);
                }
            }
            catch (Exception e)
            {
                // Start, timeout and read failures all surface as an Exception whose message is
                // the summary and whose inner exception holds the cause.
                throw new Exception(strackInfo, e);
            }
            return strackInfo;
        }

        /// <summary>
        /// Reads the stream in chunks of up to 256 characters and hands each chunk to the callback
        /// until ReadAsync returns 0 at end of stream.
        /// </summary>
        static async Task ConsumeOutput(StreamReader reader, Action<string> callback)
        {
            var buffer = new char[256];
            int readCount;

            while ((readCount = await reader.ReadAsync(buffer, 0, buffer.Length)) > 0)
            {
                var text = new string(buffer, 0, readCount);
                callback(text);
            }
        }
    }
}
