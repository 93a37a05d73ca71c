/*
 * Turns compiler output into located, user-facing error reports, and also supports the build's
 * file cache and sketch discovery. message splits each chunk of compiler text into lines and has
 * the sketch place each line as a RunnerException. It then fills in the file the line refers to,
 * rewrites the text from the first error or warning pattern that matches, and replaces some known
 * messages with guidance. Finally it writes the details to OutputTrace and posts them through the
 * sketch's editor. CreateFileTimeListXml stores an XML listing of a source folder and reports
 * whether it changed. Build paths, settings and the editor are all reached through the assigned
 * sketch, so it must be set before they are used.
 */
using System;
using System.Collections.Generic;
using System.Text.RegularExpressions;
using System.IO;
using System.Xml;
using processing.app.debug;
using Visual.Micro.FileUtils;
using Visual.Micro.ProgramConfiguration;

namespace processing.app
{
    public class SketchCompiler : MessageConsumer
    {
        internal List<FileInfo> objectFiles;
        internal string testNothing;
        internal SketchBuilder _sketch;
        /// <summary>
        /// A list of possible exceptions caused by compiling the sketch
        /// </summary>
        internal List<Exception> exceptions;
        internal bool hasCompileError;
        /// <summary>
        /// Returns null while no sketch is assigned. setPreProcDebugConstants dereferences it
        /// directly, so it needs a sketch first.
        /// </summary>
        internal ProgramSettings ps { get { if (_sketch != null) return _sketch.ProgramSettings; else return null; } }
        /// <summary>
        /// Receives the details text of every compiler line that message handles, so it must be
        /// assigned before message runs.
        /// </summary>
        public StringWriter OutputTrace;

        public List<Exception> Exceptions {get {return exceptions;}}
        public void SetHasCompileError()
        {
            this.hasCompileError = true;
        }

        /// <summary>
        /// The build path chosen for the sketch
        /// </summary>       
        internal string buildPath { get { return this.sketch.BuildPath; } }
        
        /// <summary>
        /// DirectoryInfo for the build, converted from the string definition outside
        /// </summary>
        internal DirectoryInfo buildDirectory { get { return this.sketch.BuildFolder; } }

        internal string primaryClassName;
       
        /// <summary>
        /// A flag to determine whether or not to trigger arduino verbose mode
        /// </summary>
        internal bool verbose;
        /// <summary>
        /// The sketch object tied to this compile
        /// </summary>
        public SketchBuilder sketch
        {
            get
            {
                return _sketch;
            }
            set
            {
                this._sketch = value;
            }
        }
        public SketchEditor editor
        {
            get{
                return this.sketch.Editor;
            }
        }
        internal bool CreateFileTimeListXml(string fileType, string sPath, string outputPath)
        {
            DirectoryInfo folder = new DirectoryInfo(sPath);
            return CreateFileTimeListXml(fileType, folder, outputPath);

        }
        /// <summary>
        /// Returns true when a new listing file was written. Returns false when the stored listing
        /// equals the current one and every file was found. The file name is built from the type,
        /// the folder's parent and the folder; for example, type core and folder ...\cores\arduino
        /// give .vm_corecores_arduino_file_info.xml in outputPath. A missing source folder throws,
        /// and a missing output folder is created.
        /// </summary>
        internal bool CreateFileTimeListXml( string fileType, DirectoryInfo folder, string outputPath)
        {
            if (!folder.Exists)
            {
                throw new Exception("Invalid or missing source path during compiler cache\r\n" + folder.FullName);
            }
            bool sAllFound = true;

            XmlDocument fileList = FileUtils.GetCompilerCacheFileList(folder, true, ref sAllFound, outputPath);

            DirectoryInfo ooutputPathInfo = new DirectoryInfo(outputPath);
            if (!ooutputPathInfo.Exists) ooutputPathInfo.Create();

            string fileLogFileName = outputPath + "\\.vm_" + fileType + folder.Parent.Name + "_" + folder.Name + "_file_info.xml";

            FileInfo oFile = new FileInfo(fileLogFileName);
            if (oFile.Exists)
            {
                string previousphysicalFileList = File.ReadAllText(oFile.FullName);
                // Keeping the old file needs both an identical listing and a complete file set. If
                // any file was not found, the listing is rewritten even when the text matches.
                if ((previousphysicalFileList == fileList.OuterXml) && sAllFound) 
                {                    
                    //no point in overwriting and resaving if nothing has changed
                    return false;
                }
                // Deleting first makes the AppendAllText below write a fresh file instead of
                // adding to the old listing.
                oFile.Delete();
            }

            // create a new one
            File.AppendAllText(fileLogFileName, fileList.OuterXml);
            return true;

        }

        /// <summary>
        /// Collects .pde files first and then .ino files, searching all subfolders of sPath.
        /// </summary>
        public List<FileInfo> FindSketchSourceFilesInPath ( string sPath)
        {
            List<FileInfo> responseList = new List<FileInfo>();
            responseList.AddRange(findFilesInPath(sPath, "pde", true));
            responseList.AddRange(findFilesInPath(sPath, "ino", true));
            return responseList;
        }


        /// <summary>
        /// Explore a folder to find all files of a given extension
        /// </summary>
        /// <param name="path">The folder to search</param>
        /// <param name="extension">The extension to filter</param>
        /// <param name="recurse">Should we recurse into subfolders </param>
        /// <returns>An array of FileInfo filtered and information about files found</returns>
        public static FileInfo[] findFilesInPath(String path, String extension, bool recurse)
        {
            DirectoryInfo dInfo = new DirectoryInfo(path);
            return findFilesInFolder(dInfo, extension, recurse);
        }

        /// <summary>
        /// Explore a folder to find all files of a given extension
        /// </summary>
        /// <param name="dInfo">The folder to search</param>
        /// <param name="extension">The extension to filter</param>
        /// <param name="recurse">Should we recurse into subfolders </param>
        /// <returns>An array of FileInfo filtered and information about files found</returns>
        public static FileInfo[] findFilesInFolder(DirectoryInfo dInfo, String extension, bool recurse)
        {
            // Returns null, not an empty array, for a folder that does not exist. When the folder
            // exists but nothing matches, the result is an empty array.
            if (!dInfo.Exists) return null;
            FileInfo[] finalList = dInfo.GetFiles("*." + extension, recurse ? SearchOption.AllDirectories : SearchOption.TopDirectoryOnly);
            List<FileInfo> FilesInfo = new List<FileInfo>();
            // On Windows, GetFiles with a three-letter extension pattern also matches longer
            // extensions that start with it. Each result is therefore checked for an exact,
            // case-insensitive extension: a.PDE is kept and a.pdex is dropped.
            for (int i = 0; i < finalList.Length; i++)
                if (finalList[i].Extension.ToLower() == ("." + extension.ToLower()))
                    FilesInfo.Add(finalList[i]);

            finalList = new FileInfo[FilesInfo.Count];
            FilesInfo.CopyTo(finalList);
            return finalList;
        }

        internal string additionalPreproc = "";

        /// <summary>
        /// Appends the settings' debug preprocessor constants to additionalPreproc, adding ';'
        /// between old and new text. For example, "A=1" plus "B=2" gives "A=1;B=2". When
        /// additionalPreproc is empty no separator is added, and empty constants leave it
        /// unchanged.
        /// </summary>
        internal void setPreProcDebugConstants()
        {
            string DebugPreProcConstants = ps.GetPreProcDebugConstants();
            if (DebugPreProcConstants == "") return;

            if (additionalPreproc != "") if (!additionalPreproc.Trim().EndsWith(";")) additionalPreproc += ";";
            additionalPreproc += DebugPreProcConstants;
        }

        public string ProgramSizeInfo = "Unknown";
        public bool SkipExistingCore = false;
        public bool SkipExistingLibraries = false;
        public bool AllowCompilerCache = true;
        public bool StopOnError = false;


		/// <summary>
		/// invoked when arduino compiler emits a message
		/// </summary>
		/// <param name="sMessages">the compiler emitted message</param>
		public virtual void message(string sMessages)
		{
			// ignore if this is an arduino message resulting in blank lines
			if (sMessages == string.Empty ) return;
			// Splitting on each character of the newline sequence leaves an empty entry between \r
			// and \n. The empty-line check below skips those entries.
			string [] sSplitCompilerMessages = sMessages.Split(Environment.NewLine.ToCharArray());
			if (sSplitCompilerMessages.Length > 0)
			{
                int iLineNumber = -1;
                foreach (string sMessage in sSplitCompilerMessages)
                {
                    iLineNumber++;
                    if (sMessage == "") continue;

                    bool showMessageOnSplash = true;
                    Exception ex1 = null;

					// placeException maps the raw line to a RunnerException. A codeIndex other
					// than -1 means the line refers to one of the sketch's code files, whose full
					// path and name are copied onto the exception.
					RunnerException re = sketch.placeException(sMessage);
                    // sDetails keeps the placed message as first reported. The later rewrites
                    // change only re.message, and sDetails is the text that goes to OutputTrace
                    // and to the editor.
                    string sDetails = "";
                    sDetails = re.message;
                    if (re.codeIndex != -1)
					{
                        ex1 = re;
						SketchCode cd = sketch.getCode(re.CodeIndex);
						string sFile = cd.FileName;
                        // need the full file path locate the file
                        re.FileFullName = cd.getFile().FullName;
                        re.FileName = sFile;
					}
					else
					{
						// not easy to locate sketch file - hope its in files
                        try
                        {

                            // For lines not tied to sketch code, the reported file is kept when it
                            // exists; otherwise a trailing '*' is added to its name. A path that
                            // FileInfo rejects leaves the names unchanged.
                            FileInfo fIO = new FileInfo(re.FileFullName);
                            if (fIO.Exists)
                            {
                                re.FileFullName = fIO.FullName;
                                re.FileName = fIO.Name;
                            }
                            else
                            {
                                re.FileName = fIO.Name + "*";
                            }
                        }
                        catch (Exception)
                        { 
                        }
					}
                    if (sMessage.IndexOf("In member function") >= 0)
                    {
                        showMessageOnSplash = false;
                        if (re.message.IndexOf("In member function") == -1) re.message = "In member function " + re.message;
                    }
                    if (re.message.IndexOf("unused variable") >= 0)
                    {
                        showMessageOnSplash = false;
                        if (re.message.IndexOf("Warning") == -1) re.message = "Warning: " + re.message;
                    }
                    if (re.message.IndexOf("only initialized variables can be placed into program memory area") >= 0)
                    {
                        showMessageOnSplash = false;
                        re.message = "Warning: " + re.message;
                    }


                    // Patterns are tried in turn until one matches: error without a column, error
                    // with a column, then the same two for warnings. Group 1 allows no path
                    // separators, so for a full path only the file name at its end is captured.
                    // Example: "Blink.ino:12:5: error: 'x' was not declared in this scope" fails
                    // the first pattern and matches the second, with group 1 Blink.ino and group 3
                    // 'x' was not declared in this scope.
                    Regex regexCompilerError = new Regex(@"([\w\d_]+\.\w+):(\d+):\s*error:\s*(.*)\s*");
                    Match matchCompilerError = regexCompilerError.Match(sMessage);
                    // Regex.Match returns an unsuccessful match with Length 0 rather than null, so
                    // Length <= 1 is what moves on to the next pattern.
                    if (matchCompilerError == null || matchCompilerError.Length <= 1)
                    {
                        regexCompilerError = new Regex(@"([\w\d_]+\.\w+):(\d+):\d+:\s*error:\s*(.*)\s*");
                        matchCompilerError = regexCompilerError.Match(sMessage);
                    }
                    if (matchCompilerError == null || matchCompilerError.Length <= 1)
                    {
                        regexCompilerError = new Regex(@"([\w\d_]+\.\w+):(\d+):\s*warning:\s*(.*)\s*");
                        matchCompilerError = regexCompilerError.Match(sMessage);
                        if (matchCompilerError != null)if (matchCompilerError.Length > 1) showMessageOnSplash = false;
                    }
                    if (matchCompilerError == null || matchCompilerError.Length <= 1)
                    {
                        regexCompilerError = new Regex(@"([\w\d_]+\.\w+):(\d+):\d+:\s*warning:\s*(.*)\s*");
                        matchCompilerError = regexCompilerError.Match(sMessage);
                        if (matchCompilerError != null) if (matchCompilerError.Length > 1) showMessageOnSplash = false;
                    }
                    if (sSplitCompilerMessages != null)
                    {
                        // When a pattern matched, re.message becomes the compiler's own text with
                        // any "file:" prefix removed. An empty text leaves the placed message in
                        // place.
                        if (matchCompilerError.Length > 1)
                        {
                            string sincFileName = "";
                            if (matchCompilerError.Length > 1) sincFileName = matchCompilerError.Groups[1].Value;

                            string sMatchedReMessage = matchCompilerError.Groups[3].Value.Trim();
                            //  Remove the file full name from the error message
                            sMatchedReMessage = sMatchedReMessage.Replace( sincFileName + ":", "");
                            if (!String.IsNullOrEmpty(sMatchedReMessage)) re.message = sMatchedReMessage;
                        }
                    }

					// These exact-text checks run after the rewrite above. A located message has
					// been reduced to the compiler's own text, so they can match it directly.
					if ( re.message == "SPI.h: No such file or directory" )
					{
						re.message = "Please import the SPI library from the Sketch > Import Library menu.\nAs of Arduino 0019, the Ethernet library depends on the SPI library.\nYou appear to be using it or another library that depends on the SPI library.";
                        sDetails += "\nAs of Arduino 0019, the Ethernet library depends on the SPI library.\nYou appear to be using it or another library that depends on the SPI library.";
					}
					// This check and the ones after it replace re with a new RunnerException built
					// from guidance text alone, so the file fields set above are not copied to it.
					// The longer explanation is added to sDetails instead.
					if ( re.message == "'BYTE' was not declared in this scope" )
					{
						re = new RunnerException("The 'BYTE' keyword is no longer supported.\nAs of Arduino 1.0, the 'BYTE' keyword is no longer supported.\nPlease use Serial.write() instead.\n\n");
                        sDetails += "\nAs of Arduino 1.0, the 'BYTE' keyword is no longer supported.\nPlease use Serial.write() instead.\n\n";
					}
					if ( re.message == "no matching function for call to 'Server::Server(int)'" )
					{
						re = new RunnerException("The Server class has been renamed EthernetServer.");
                        sDetails += "\nAs of Arduino 1.0, the Server class in the Ethernet library has been renamed to EthernetServer.\n\n";
					}
					if ( re.message == "no matching function for call to 'Client::Client(byte [4], int)'" )
					{
						re = new RunnerException("The Client class has been renamed EthernetClient.");
                        sDetails += "\nAs of Arduino 1.0, the Client class in the Ethernet library has been renamed to EthernetClient.\n\n";
					}
					if ( re.message == "'Udp' was not declared in this scope" )
					{
						re = new RunnerException("The Udp class has been renamed EthernetUdp.");
                        sDetails += "\nAs of Arduino 1.0, the Udp class in the Ethernet library has been renamed to EthernetUdp.\n\n";
					}
					if (re.message == "'class TwoWire' has no member named 'send'") 
					{
						re = new RunnerException("Wire.send() has been renamed Wire.write().");
                        sDetails += "\nAs of Arduino 1.0, the Wire.send() function was renamed to Wire.write() for consistency with other libraries.\n\n";
					}
					if (re.message == "'class TwoWire' has no member named 'receive'")	
					{
						re = new RunnerException("Wire.receive() has been renamed Wire.read().");
                        sDetails += "\nAs of Arduino 1.0, the Wire.receive() function was renamed to Wire.read() for consistency with other libraries.\n\n";
					}
                    //  Remove harmful ... characters from the compiler output.
                    re.message = re.message.Replace(": : ","").Trim(new char[]{':',' '});
                    // The trace receives sDetails, which holds the placed text plus any guidance,
                    // not the rewritten re.message. editor resolves through sketch.Editor.
                    OutputTrace.WriteLine(sDetails);
                    this.editor.PostCompilerErrorMessage(sDetails, re);
				}
			}
		}

    }
}
