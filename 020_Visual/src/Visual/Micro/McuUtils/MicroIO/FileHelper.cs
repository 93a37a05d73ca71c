/*
 * Static helpers for text files, Windows paths and encodings. Two methods call the kernel32
 * GetShortPathName API to replace a path with its short form when one exists, and return the input
 * otherwise. All reading goes through ReadAllTextWithEncoding, which picks an encoding (explicit,
 * detected by the Ude charset detector, or UTF-8 without BOM) and lets a byte order mark override
 * it. The line readers split that text and pass on the encoding it reports. Writers use UTF-8
 * without a BOM unless given an encoding.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;

namespace Visual.Micro.McuUtils.MicroIO
{
    public class FileHelper
    {

        [DllImport("kernel32.dll", CharSet = CharSet.Auto, SetLastError = true)]
        private static extern uint GetShortPathName(
            [MarshalAs(UnmanagedType.LPTStr)] string lpszLongPath,
            [MarshalAs(UnmanagedType.LPTStr)] StringBuilder lpszShortPath,
            uint cchBuffer);

        /// <summary>
        /// Returns the short form only when the API filled the 2048-character buffer with something
        /// non-blank that differs from the input. An unknown path leaves the buffer empty, so the
        /// input comes back unchanged.
        /// </summary>
        public static string TryGetShortPathFromLongPath(string sPath)
        {
            string pathToReturn = sPath;
            System.Text.StringBuilder shortPathBuffer = new System.Text.StringBuilder(2048);
            GetShortPathName(pathToReturn, shortPathBuffer, Convert.ToUInt32(shortPathBuffer.Capacity));
            string spath = shortPathBuffer.ToString();
            if (string.IsNullOrWhiteSpace(spath))
                return sPath;
            else if (pathToReturn != spath)
                return spath;
            return sPath;
        }

        /// <summary>
        /// Acts only on strings wrapped in double quotes that name an existing file or directory,
        /// and returns their short path with the quotes removed, so a quoted path under Program
        /// Files becomes an unquoted 8.3-style path. Any other input, and any exception, returns
        /// the input as given.
        /// </summary>
        public static string GetShortPathOfQuotedStringOrOriginal(string sPath)
        {
            if (string.IsNullOrEmpty(sPath))
                return sPath;
            if (!sPath.StartsWith("\"") || !sPath.EndsWith("\""))
                return sPath;
            try
            {

                var trimmedPath = sPath.Trim('"');
                if (Directory.Exists(trimmedPath) || File.Exists(trimmedPath))
                {
                    string longPath = trimmedPath;
                    StringBuilder sb = new StringBuilder(256);
                    GetShortPathName(longPath, sb, (uint)sb.Capacity);
                    string shortPath = sb.ToString();
                    if (!string.IsNullOrEmpty(shortPath) && longPath != shortPath)
                        return shortPath;
                }
            }
            catch
            {
                return sPath;
            }
            return sPath;
        }

        public class FileTextWithEncoding
        {
            public string Text { get; set; }
            public Encoding Encoding { get; set; }
        }


        /// <summary>
        /// The encoding is chosen in this order: overrideEncoding if given; else, when
        /// DetectEncoding is set, the charset the detector names; else UTF-8 without BOM. Detection
        /// failures, including names that Encoding.GetEncoding rejects, are swallowed and fall
        /// through to UTF-8.
        /// </summary>
        public static FileTextWithEncoding ReadAllTextWithEncoding(string fn, Encoding overrideEncoding = null, bool DetectEncoding = false)
        {

            if (DetectEncoding && overrideEncoding == null)
            {
                try
                {
                    Encoding detectedEncoding = null;
                    using (var fileStream = File.OpenRead(fn))
                    {
                        var cdet = new Ude.CharsetDetector();
                        cdet.Feed(fileStream);
                        cdet.DataEnd();
                        if (cdet.Charset != null)
                            detectedEncoding = Encoding.GetEncoding(cdet.Charset);
                    }
                    if (detectedEncoding != null)
                        overrideEncoding = detectedEncoding;
                }
                catch { }
            }
            if (overrideEncoding == null)
                overrideEncoding = new UTF8Encoding(false);

            var f = new FileTextWithEncoding();
            // Passing true lets a byte order mark win over the chosen encoding, so CurrentEncoding
            // read after ReadToEnd can differ from overrideEncoding; a UTF-16 file with a BOM
            // reports UTF-16 even when UTF-8 was requested.
            using (var sr = new StreamReader(fn, overrideEncoding, true))
            {
                f.Text = sr.ReadToEnd();
                f.Encoding = sr.CurrentEncoding;
                sr.Close();
            }
            return f;
        }

        public static string ReadAllText(string fn, bool UseFileEncoding)
        {
            return ReadAllTextWithEncoding(fn, null, UseFileEncoding).Text;
        }

        public static string ReadAllText(string fn, Encoding encoding)
        {
            return ReadAllTextWithEncoding(fn, encoding).Text;
        }


        public class FileTextLinesWithEncoding
        {
            public string[] TextLines { get; set; }
            public Encoding Encoding { get; set; }
        }

        public static FileTextLinesWithEncoding ReadAllLinesWithEncoding(string fn, Encoding encoding)
        {
            var f = ReadAllTextWithEncoding(fn, encoding);
            var textf = new FileTextLinesWithEncoding();
            textf.Encoding = f.Encoding;
            // CRLF is listed first, so it counts as one break. A trailing newline leaves a final
            // empty entry: "a\r\nb\n" gives ["a", "b", ""].
            textf.TextLines = f.Text.Split(new string[] { "\r\n", "\r", "\n" }, StringSplitOptions.None);
            return textf;
        }



        /// <summary>
        /// Lines come from StreamReader.ReadLine, which drops the empty entry after a final
        /// newline, so "a\nb\n" gives ["a", "b"].
        /// </summary>
        public static FileTextLinesWithEncoding ReadAllLinesWithEncodingDotD(string fn, Encoding encoding)
        {
            var f = ReadAllTextWithEncoding(fn, encoding);
            var textf = new FileTextLinesWithEncoding();
            textf.Encoding = f.Encoding;
            try
            {
                List<string> lines = new List<string>();
                // Re-encodes the decoded text with the reported encoding. GetBytes adds no BOM, so
                // the reader decodes it back with that same encoding.
                using (var rd = new StreamReader(new MemoryStream(textf.Encoding.GetBytes(f.Text)), textf.Encoding))
                {
                    while (!rd.EndOfStream)
                    {
                        lines.Add(rd.ReadLine());
                    }
                }
                textf.TextLines = lines.ToArray();
            }
            catch
            {
                // Runs only if line reading throws. Each backslash-space-newline becomes "|", then
                // Split() with no separators breaks on any whitespace, which gives words rather
                // than lines.
                textf.TextLines = f.Text.Replace("\\ \n", "|").Split();
            }

            return textf;
        }
        public static FileTextLinesWithEncoding ReadAllLinesWithANSIEncoding(string fn)
        {
            return ReadAllLinesWithEncoding(fn, Encoding.Default);
        }

        public static FileTextLinesWithEncoding ReadAllLinesWithANSIEncodingDotD(string fn)
        {
            return ReadAllLinesWithEncodingDotD(fn, Encoding.Default);
        }

        /// <summary>
        /// A null encoding with detection off reads as UTF-8 without BOM unless the file has a BOM.
        /// </summary>
        public static string[] ReadAllLines(string fn) { return ReadAllLines(fn, null); }
        public static string[] ReadAllLines(string fn, Encoding encoding)
        {
            return ReadAllLinesWithEncoding(fn, encoding).TextLines;
        }

        public static void WriteAllText(string fn, string v)
        {
            File.WriteAllText(fn, v, new UTF8Encoding(false));
        }

        public static void WriteAllLines(string fn, string[] v)
        {
            // Joins with bare "\n" and adds no trailing newline. File.WriteAllText without an
            // encoding writes UTF-8 without a BOM.
            File.WriteAllText(fn, string.Join("\n", v));
        }



        public static void WriteAllText(string fn, string v, Encoding encoding)
        {
            File.WriteAllText(fn, v, encoding);
        }

    }
}
