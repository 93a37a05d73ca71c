/*
 * Holds the state of one sketch build and turns raw compiler output into editor messages;
 * EncodeHelper separately reports the process's text encoding settings. SketchCompiler reads
 * settings from ProgramSettingsOverride when set, else from the attached SketchBuilder. It finds
 * source files by extension across semicolon-separated folder lists, writes per-folder file-time
 * XML snapshots and appends debug preprocessor constants. Compiler text enters through message,
 * which classifies it as debug-related or not, splits it into lines, maps each line to a
 * RunnerException through the sketch, rewrites its file, line and wording, and posts it to the
 * editor. A sketch must be assigned first, since paths, the editor and message parsing all go
 * through it.
 */
using System;
using System.CodeDom.Compiler;
using System.IO;
using System.Runtime.InteropServices;
using System.Collections.Generic;
using System.Diagnostics;
using System.Text.RegularExpressions;
using System.Windows.Forms;
using Microsoft.Win32;
using Visual.Micro.TorneZaAPI.debug;
namespace Visual.Micro.TorneZaAPI
{
    public static class EncodeHelper
    {
        [System.Runtime.InteropServices.DllImport("kernel32.dll", SetLastError = true, CharSet = System.Runtime.InteropServices.CharSet.Auto)]
        static extern System.IntPtr GetModuleHandle(string lpModuleName);
        
        /// <summary>
        /// Builds a multi-line text report of code pages, one "label: value" row per line, each
        /// ending in CRLF; culture values come from the current thread's culture.
        /// </summary>
        public static string PrintInteropMode()
        {
            string res = "";

#pragma warning disable 0618
            // Any exception here is swallowed, so the report still carries the remaining rows.
            try { res += string.Format("DefaultCodePage:                      {0}\r\n", System.Text.Encoding.Default.CodePage); } catch { }
#pragma warning restore 0618
            // SystemDefaultCharSize is 2 for the wide-character platform default and 1 for
            // single-byte, printed as "W" or "A".
            res += "DefaultCharWidth:                     " + (System.Runtime.InteropServices.Marshal.SystemDefaultCharSize == 2 ? "W" : "A") + "\r\n";

            res += string.Format("Encoding.Default.CodePage:            {0}\r\n", System.Text.Encoding.Default.CodePage);
            res += string.Format("Console.OutputEncoding.CodePage:      {0}\r\n", System.Console.OutputEncoding.CodePage);
            res += string.Format("Console.InputEncoding.CodePage:       {0}\r\n", System.Console.InputEncoding.CodePage);
            res += string.Format("CurrentCulture TextInfo.ANSICodePage: {0}\r\n", System.Globalization.CultureInfo.CurrentCulture.TextInfo.ANSICodePage);
            res += string.Format("CurrentCulture TextInfo.OEMCodePage:  {0}\r\n", System.Globalization.CultureInfo.CurrentCulture.TextInfo.OEMCodePage);

            return res;
        }

    }

    public class SketchCompiler : MessageConsumer
    {
        internal List<FileInfo> objectFiles;
        internal List<FileInfo> objectFilesLibs;
        internal string testNothing;


        internal System.Collections.Generic.List<String> extraCmdParams = null;
        /// <summary>
        /// Resolution order is ProgramSettingsOverride, then the attached sketch's ProgramSettings,
        /// then null; callers such as setPreProcDebugConstants dereference it without a check.
        /// </summary>
        internal Visual.Micro.ProgramConfiguration.ProgramSettings ps { get { if (ProgramSettingsOverride != null) return ProgramSettingsOverride; if (_sketch != null) return _sketch.ProgramSettings; return null; } }
        internal bool AllowLibraryDebugging = false;

        public bool doEventsBeforeExec = false;
        public bool MustSetWinPathForCommand = false;

        internal string additionalPreproc = "";
        public string ProgramSizeInfo = "Unknown";

        /// <summary>
        /// Count and cap flag for received error messages; message itself does not read them, it
        /// uses its own per-call counter.
        /// </summary>
        internal int nErrorMessagesReceived = 0;
        internal bool MaxErrorMessagesReceived = false;

        public SketchBuilder _sketch;
        internal List<Exception> exceptions;

        public List<Exception> Exceptions { get { return exceptions; } }
        public void SetHasCompileError()
        {
            hasCompileError = true;
        }

        internal bool skipExistingCompiledProjectSources = true;
        public bool SkipExistingCore = false;
        public bool SkipExistingLibraries = false;
        public bool AllowCompilerCache = true;
        public bool CompileIfSourceIsNewerThanObjectFile = false;
        public bool StopOnError = false;
        internal int FileRealCompileCount = 0;
        private bool _hasCompileError;
        internal bool PossibleLongPathError = false;
        public Visual.Micro.ProgramConfiguration.ProgramSettings ProgramSettingsOverride;
        internal String FileMissingFrom = null;
        internal String FileMissing = null;

        /// <summary>
        /// Maps a found file's full path to the search-path entry it was found under; the first
        /// root recorded for a file is kept.
        /// </summary>
        internal Dictionary<string, string> FoundFileWithRoot = new Dictionary<string, string>();
        public System.IO.StringWriter OutputTrace;
        internal string primaryClassName;
        internal bool verbose;
        internal bool debugNotSupportedErrorEncountered;
        internal bool hasDebugError;
        internal bool hasNonDebugError;


        internal string _savedDebugConstants = "";


        //
        // constructor
        //
        public SketchCompiler()
            : base()
        {
            // Created here so OutputTrace is non-null for any compiler built through this
            // constructor.
            OutputTrace = new System.IO.StringWriter();
        }



        /// <summary>
        /// Read from the sketch's board preferences on every access, so it reflects the current
        /// board and throws if no sketch is attached.
        /// </summary>
        internal String buildPathCore
        {
            get
            {
                return sketch.boardPreferences.get("build.path_core");
            }
        }

        internal String buildPathVariant
        {
            get
            {
                // The result is not normalized: a core path "C:\b\core" yields
                // "C:\b\core\..\variant", which the file system resolves to "C:\b\variant".
                return Path.Combine(buildPathCore, "..\\variant");
            }
        }

        internal String buildPath
        {
            get
            {
                return sketch.BuildPath;
            }
        }

        internal DirectoryInfo buildDirectory
        {
            get { return sketch.BuildFolder; }
        }

        public SketchBuilder sketch
        {
            get
            {
                return _sketch;
            }
            set { _sketch = value; }
        }

        public SketchEditor editor
        {
            get
            {
                return sketch.Editor;
            }
        }


        /// <summary>
        /// While the application is shutting down, this reports an error regardless of the stored
        /// flag and also sets StopOnError, so build loops that poll it stop early.
        /// </summary>
        internal bool hasCompileError
        {
            get
            {
                if (SketchBase.IsShuttingDown)
                {
                    StopOnError = true;
                    return true;
                }
                return _hasCompileError;
            }
            set { _hasCompileError = value; }
        }

        internal bool CreateFileTimeListXml(string fileType, string sPath , string outputPath )
        {
            var di = new System.IO.DirectoryInfo(sPath);
            return CreateFileTimeListXml(fileType,di, outputPath);
        }

        /// <summary>
        /// Returns true only when a new snapshot file was written, and false when the folder is
        /// missing or the stored snapshot already matches.
        /// </summary>
        internal bool CreateFileTimeListXml(string fileType, DirectoryInfo folder, string outputPath )
        {
            if (!folder.Exists)
                return false;
            bool result = true;
            // The list call may clear result; a cleared result forces a rewrite even when the XML
            // text is identical.
            var xmlDoc = Visual.Micro.FileUtils.FileUtils.GetCompilerCacheFileList(folder, true, ref result, outputPath);

            var di = new DirectoryInfo(outputPath);
            if (!di.Exists)
                di.Create();

            // The name joins fileType, the parent folder name and the folder name; for fileType
            // "lib" and folder C:\src\libs\Wire it becomes
            // outputPath\.vm_liblibs_Wire_file_info.xml.
            string sFile = outputPath + "\\.vm_" + fileType + folder.Parent.Name + "_" + folder.Name + "_file_info.xml";

            FileInfo fi = new FileInfo(sFile);
            if (fi.Exists)
            {
                string s = System.IO.File.ReadAllText(fi.FullName); //if unchanged
                if (s == xmlDoc.OuterXml && result )
                {
                    return false;
                }
                // Deleting first matters because AppendAllText below would otherwise add the new
                // XML after the old content.
                fi.Delete();
            }

            System.IO.File.AppendAllText(sFile, xmlDoc.OuterXml);
            return true;
        }


        /// <summary>
        /// Sketch sources are matched by the pde and ino extensions, searched recursively under
        /// every entry of sPath.
        /// </summary>
        public List<FileInfo> FindSketchSourceFilesInPath(string sPath)
        {
            List<FileInfo> filesInSourcePath = new List<FileInfo>();
            filesInSourcePath.AddRange(findFilesInPath(sPath, "pde", true));
            filesInSourcePath.AddRange(findFilesInPath(sPath, "ino", true));
            return filesInSourcePath;
        }
        // path can contain more than1 path, seperate by semicolon
        private void FoundFileWithRootAddFromFileList(string rootPath, FileInfo[] files)
        {
            foreach (FileInfo fi in files)
            {
                if (!FoundFileWithRoot.ContainsKey(fi.FullName))
                    FoundFileWithRoot.Add(fi.FullName, rootPath);
            }
        }
        /// <summary>
        /// Entries are processed in order and empty entries are skipped. The first entry whose
        /// folder does not exist posts a message and ends the loop, so later entries are ignored
        /// while files already found are still returned.
        /// </summary>
        public FileInfo[] findFilesInPath(string path, string extension, bool recurse)
        {
            string[] paths = path.Split(';');
            List<FileInfo> files = new List<FileInfo> { };

            foreach (String p in paths)
            {
                if (String.IsNullOrEmpty(p))
                {
                    continue;
                }
                DirectoryInfo dInfo = new DirectoryInfo(p);
                if (Directory.Exists(dInfo.FullName))
                {
                    FileInfo[] newfiles = findFilesInFolder(dInfo, extension, recurse);
                    files.AddRange(newfiles);
                    // Records each new file with its root so later lookups can tell which
                    // search-path entry supplied it.
                    FoundFileWithRootAddFromFileList(p, newfiles);
                }
                else
                {
                    editor.PostBuilderMessage("Find '" + extension + "'files path not found: " + dInfo.FullName);
                    break;
                }
            }
            return files.ToArray();
        }

        /// <summary>
        /// Returns null rather than an empty array when the folder is missing; findFilesInPath only
        /// calls it after checking that the folder exists.
        /// </summary>
        public FileInfo[] findFilesInFolder(DirectoryInfo dInfo, String extension, bool recurse)
        {

            if (!Directory.Exists(dInfo.FullName))
            {
                editor.PostStatusNotificationMessage("ERROR: Find '" + extension + "' files requires the path to exist: " + dInfo.FullName);
                return null;
            }
            // The GetFiles pattern is only a coarse filter: on Windows it ignores case, and a
            // three-character extension pattern can also match longer extensions, so each result
            // is checked again below.
            FileInfo[] list = (dInfo).GetFiles("*." + extension, recurse ? (System.IO.SearchOption.AllDirectories) : (System.IO.SearchOption.TopDirectoryOnly));

            List<FileInfo> files = new List<FileInfo>();
            for (int i = 0; i < list.Length; i++)
            {
                // "S" alone is compared case-sensitively, so "boot.S" is kept and "boot.s" is
                // dropped; other extensions compare lowercased, so "ino" accepts "Main.INO".
                if (extension == "S")
                {
                    if (list[i].Extension == "." + extension) //because extensions are case intensitive, and a lot of (other) stuf ends with .s
                    {
                        files.Add(list[i]);
                    }
                }
                else
                {
                    if (list[i].Extension.ToLower() == "." + extension.ToLower()) //because extensions are case intensitive, and a lot of (otheer) stuf ends with .s
                    {
                        files.Add(list[i]);
                    }
                }
            }
            list = new FileInfo[files.Count];
            files.CopyTo(list);
            return list;
        }

        /// <summary>
        /// Appends the settings' debug constants to additionalPreproc, with ';' as the separator.
        /// For example, "A=1" plus "DBG=1" gives "A=1;DBG=1", while "A=1;" plus "DBG=1" gives
        /// "A=1;DBG=1" with no extra separator.
        /// </summary>
        internal void setPreProcDebugConstants()
        {
            string s = ps.GetPreProcDebugConstants();
            if (s == "")
                return;
            if (additionalPreproc != "")
                if (!additionalPreproc.Trim().EndsWith(";"))
                    s = ";" + s;
            additionalPreproc += s;
            // The saved value includes the leading ';' when one was added, so it matches exactly
            // the text appended.
            _savedDebugConstants = s;
        }


        //
        // Message com from the compiler process.
        //
        private bool msg_trace = false;
        /// <summary>
        /// -1 means no limit on the number of lines posted.
        /// </summary>
        public virtual void message(string sMessages)
        {
            message(sMessages, -1);
        }

        public virtual void message(string sMessages, short nMaxMessages)
        {
            if (msg_trace)
            {
                editor.PostBuilderMessage(sMessages);
            }
            if (sMessages == string.Empty)
                return;
            // Until a non-debug error has been seen, a message that mentions the debug header
            // together with a type or attribute failure, or the serial vector pattern, only marks
            // debugging as unsupported. The first message that does not match sets
            // hasNonDebugError, and later debug-file mentions then set hasDebugError as well.
            if (!hasNonDebugError)
            {
                if (((sMessages.IndexOf("HardwareSerial") > -1) && (sMessages.IndexOf("__vector_18") > -1))
                    || (((sMessages.IndexOf("VM_DBG.h") > -1) || (sMessages.IndexOf("VM_DBG.h") > -1))
                        && ((sMessages.IndexOf("does not name a type") > -1) || (sMessages.IndexOf("__attribute__") > -1) || (sMessages.IndexOf("VisualMicroDebu") > -1) || (sMessages.IndexOf("unknown type name") > -1))))//unknown type name '__attribute__((noreturn)) void_debugger_load'?
                {
                    debugNotSupportedErrorEncountered = true;
                }
                else
                {
                    hasNonDebugError = true;
                }
            }
            else
            {
                if ((sMessages.IndexOf("VM_DBG.h") > -1) || (sMessages.IndexOf("VM_DBG.cpp") > -1) || sMessages.IndexOf("VisualMicroDebug") > -1)
                {
                    hasDebugError = true;
                    debugNotSupportedErrorEncountered = true;
                }
            }

            // Splitting on the characters of the newline string separates '\r' and '\n'
            // individually, so each CRLF leaves an empty entry between the two halves; those
            // entries are counted and then skipped below.
            string[] messageLines = sMessages.Split(Environment.NewLine.ToCharArray());
            if (messageLines.Length <= 0)
                return; // short circuit

            int num_err = -1;

            // this nugly shit parses the error lines
            foreach (string message in messageLines)
            {
                // Unless verbose, lines that mention debug files or debug transport and reader
                // code are dropped before counting, so they never reach the editor.
                if (!verbose)
                    if ((((message.IndexOf("VM_DBG.h")) > -1) || ((message.IndexOf("VM_DBG.cpp")) > -1) || ((message.IndexOf("VisualMicroDebug")) > -1) || ((message.IndexOf("transport->")) > -1) || ((message.IndexOf("VisualMicroDebug")) > -1) || ((message.IndexOf("no_lvalue_err()")) > -1)) || (message.IndexOf("reader->") > -1))
                        continue;

                string outString = message;

                num_err++;
                // The counter starts at 0 for the first counted line, so with nMaxMessages 2 the
                // fourth counted line posts the limit notice and stops the loop.
                if (nMaxMessages > -1 && num_err > nMaxMessages)
                {
                    editor.PostCompilerMessage(string.Format("Maximum of {0} errors has been exceeded. Some errors are not shown", nMaxMessages));
                    break;
                }

                if (outString == "")
                    continue;

                bool isError = true;
                Exception cause = null;
                // placeException maps the raw line to a RunnerException that carries the sketch
                // code index, the original and mapped line numbers, and the message text.
                RunnerException re = sketch.placeException(outString);
                string InternalInfo = "";
                InternalInfo = re.Message;

                if (re.codeIndex != -1)
                {
                    // When the line belongs to sketch code and its generated line differs from the
                    // user's line, the number in the text is swapped, so "x.cpp:120:" becomes
                    // "x.cpp:45:" for CodeLine 45.
                    if (re.originalLineIndex != re.CodeLine && re.CodeLine != -1)
                    {
                        outString = outString
                            .Replace(":" + re.originalLineIndex.ToString() + ":", ":" + re.CodeLine.ToString() + ":");
                    }
                    cause = re;
                    var code = sketch.getCode(re.CodeIndex);
                    string configFile = code.FileName;
                    re.FileFullName = code.getFile().FullName;
                    re.FileName = configFile;
                }
                else
                {
                    // For a line outside the sketch code, the reported file is resolved on disk; a
                    // file that does not exist gets '*' appended to its name. Exceptions from a
                    // malformed path are ignored and the names are left as they were.
                    try
                    {
                        FileInfo fi = new FileInfo(re.FileFullName);
                        if (fi.Exists)
                        {
                            re.FileFullName = fi.FullName;
                            re.FileName = fi.Name;
                        }
                        else
                        {
                            re.FileName = fi.Name + "*";
                        }
                    }
                    catch (Exception)
                    {
                    }
                }

                // Context lines such as "In member function" and some known warnings get a fixed
                // prefix so they read as notes rather than errors.
                if (outString.IndexOf("In member function") >= 0)
                {
                    isError = false;
                    if (re.Message.IndexOf("In member function") == -1)
                        re.Message = "In member function " + re.Message;
                }

                if (re.Message.IndexOf("unused variable") >= 0)
                {
                    isError = false;
                    if (re.Message.IndexOf("Warning") == -1)
                        re.Message = "Warning: " + re.Message;
                }

                if (re.Message.IndexOf("only initialized variables can be placed into program memory area") >= 0)
                {
                    isError = false;
                    re.Message = "Warning: " + re.Message;
                }

                // Patterns are tried in a fixed order: "file:line: error:", then with a column,
                // then the warning forms, then the fatal error forms; the first that matches is
                // used. A failed Match has Length 0, so "Length <= 1" means no match. The file
                // group has no path separators, so "C:\p\main.cpp:12: error: x" matches from
                // "main.cpp".
                Regex r = new Regex(@"([\w\d_]+\.\w+):(\d+):\s*error:\s*(.*)\s*", RegexOptions.None);

                Match m = r.Match(outString);

                if ((m == null) || (m.Length <= 1))
                {
                    r = new Regex(@"([\w\d_]+\.\w+):(\d+):\d+:\s*error:\s*(.*)\s*", RegexOptions.None);
                    m = r.Match(outString);
                }

                if ((m == null) || (m.Length <= 1))
                {
                    r = new Regex(@"([\w\d_]+\.\w+):(\d+):\s*warning:\s*(.*)\s*", RegexOptions.None);
                    m = r.Match(outString);
                    if (m != null)
                        if (m.Length > 1)
                            isError = false;
                }

                if ((m == null) || (m.Length <= 1))
                {
                    r = new Regex(@"([\w\d_]+\.\w+):(\d+):\d+:\s*warning:\s*(.*)\s*", RegexOptions.None);
                    m = r.Match(outString);
                    if (m != null)
                        if (m.Length > 1)
                            isError = false;
                }

                if ((m == null) || (m.Length <= 1))
                {
                    isError = false;
                    r = new Regex(@"([\w\d_]+\.\w+):(\d+):\s*fatal error:\s*(.*)\s*", RegexOptions.None);
                    m = r.Match(outString);
                    if (m != null)
                        if (m.Length > 1)
                            isError = false;
                }

                if ((m == null) || (m.Length <= 1))
                {
                    isError = false;
                    r = new Regex(@"([\w\d_]+\.\w+):(\d+):\d+:\s*fatal error:\s*(.*)\s*", RegexOptions.None);
                    m = r.Match(outString);
                    if (m != null)
                        if (m.Length > 1)
                            isError = false;
                }


                string compilerText = re.Message;
                if ((messageLines) != null)
                {
                    // On a match, the message becomes the matched text minus "file:", and
                    // compilerText keeps only the wording. For "main.cpp:12:5: error: 'x' was not
                    // declared", the message is "12:5: error: 'x' was not declared" and
                    // compilerText is "'x' was not declared".
                    if (m.Length > 1)
                    {
                        string fileName = "";
                        if (m.Length > 1)
                            fileName = m.Groups[1].Value;
                        string msg = m.Groups[0].Value;
                        msg = msg.Replace(fileName + ":", "");

                        if (!string.IsNullOrEmpty(msg)) re.Message = msg;
                        compilerText = m.Groups[3].Value.Trim();
                    }
                }

                // The search is case-insensitive. A match within the first four characters is
                // replaced by a breakpoint hint; otherwise the text is cut before "MicroDebug."
                // and a note about debug support is appended.
                if (re.Message.ToLower().IndexOf(@"microdebug.") > -1)
                {
                    if (re.Message.ToLower().IndexOf(@"microdebug.") <= 3)
                    {
                        re.Message = "    The error above might originate in the breakpoint 'Action' or 'Condition'? The breakpoint location might be invalid?";
                    }
                    else
                    {
                        // The cut uses the exact casing "MicroDebug."; if only a different casing
                        // was present, IndexOf returns -1 and Substring throws, which leaves the
                        // message uncut.
                        try { re.Message = re.Message.Substring(0, re.Message.IndexOf(@"MicroDebug.")); } catch { }
                        re.Message = re.Message.Replace(@"MicroDebug.", "");
                        re.Message = re.Message.Replace(@"outPacketStart();", "");
                        re.Message += "\r\n    debugger: The error shown above might be caused by invalid breakpoint syntax or the board is not yet supported for debugging.";
                        re.Message += "\r\n                 If this is an unsupported debug board then switch the tool bar from 'Debug' to 'Release' and try the build again.";
                    }
                }
                // The checks below compare the compiler's own wording, without the file, line and
                // error prefix that the message keeps.
                if (compilerText == "SPI.h: No such file or directory")
                {
                    re.Message =
                        "Please import the SPI library from the Sketch > Import Library menu.\nAs of Arduino 0019, the Ethernet library depends on the SPI library.\nYou appear to be using it or another library that depends on the SPI library.";
                    InternalInfo +=
                        "\nAs of Arduino 0019, the Ethernet library depends on the SPI library.\nYou appear to be using it or another library that depends on the SPI library.";
                }
                if (compilerText == "'BYTE' was not declared in this scope")
                {
                    // Replacing re here means the posted exception carries only the hint text,
                    // without the file and line set earlier.
                    re = new RunnerException(
                        "The 'BYTE' keyword is no longer supported.\nAs of Arduino 1.0, the 'BYTE' keyword is no longer supported.\nPlease use Serial.write() instead.\n\n");
                    InternalInfo +=
                        "\nAs of Arduino 1.0, the 'BYTE' keyword is no longer supported.\nPlease use Serial.write() instead.\n\n";
                }
                if (compilerText == "no matching function for call to 'Server::Server(int)'")
                {
                    re = new RunnerException("The Server class has been renamed EthernetServer.");
                    InternalInfo +=
                        "\nAs of Arduino 1.0, the Server class in the Ethernet library has been renamed to EthernetServer.\n\n";
                }
                if (compilerText == "no matching function for call to 'Client::Client(byte [4], int)'")
                {
                    re = new RunnerException("The Client class has been renamed EthernetClient.");
                    InternalInfo +=
                        "\nAs of Arduino 1.0, the Client class in the Ethernet library has been renamed to EthernetClient.\n\n";
                }
                if (compilerText == "'Udp' was not declared in this scope")
                {
                    re = new RunnerException("The Udp class has been renamed EthernetUdp.");
                    InternalInfo +=
                        "\nAs of Arduino 1.0, the Udp class in the Ethernet library has been renamed to EthernetUdp.\n\n";
                }
                if (compilerText == "'class TwoWire' has no member named 'send'")
                {
                    re = new RunnerException("Wire.send() has been renamed Wire.write().");
                    InternalInfo +=
                        "\nAs of Arduino 1.0, the Wire.send() function was renamed to Wire.write() for consistency with other libraries.\n\n";
                }
                if (compilerText == "'class TwoWire' has no member named 'receive'")
                {
                    re = new RunnerException("Wire.receive() has been renamed Wire.read().");
                    InternalInfo +=
                        "\nAs of Arduino 1.0, the Wire.receive() function was renamed to Wire.read() for consistency with other libraries.\n\n";
                }
                // Only the text of re is trimmed; the message is posted only when InternalInfo has
                // more than two characters, using the trimmed InternalInfo as its text.
                re.Message = TrimString(re.Message);
                if (InternalInfo.Length > 2)
                    editor.PostCompilerErrorMessage(TrimString(InternalInfo), re);
            }
        }


        /// <summary>
        /// Strips leading and trailing space, backslash, colon, comma, semicolon, period and
        /// apostrophe, then whitespace, then colons. For example, "\tfoo:" keeps its tab after the
        /// first pass, becomes "foo:" after Trim(), and "foo" after the last step.
        /// </summary>
        public static string TrimString(string s)
        {
            return s.Trim(@" \:,;.'".ToCharArray()).Trim().Trim(':');
        }

    }

}
