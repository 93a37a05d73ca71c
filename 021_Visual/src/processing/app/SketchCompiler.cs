/*
 * Holds the build settings for a sketch and turns compiler output into editor messages. File
 * lookups split semicolon-separated path lists and keep only files with an exact extension match.
 * CreateFileTimeListXml writes a per-folder file listing to the output folder and reports whether
 * it differs from the listing written last time. message splits compiler output into lines and
 * maps each line to the sketch's code through sketch.placeException. It sorts out errors from
 * warnings, rewrites known messages, and posts the result to the editor and to OutputTrace.
 */
using System;
using System.Collections.Generic;

using System.IO;
using System.Text.RegularExpressions;
using System.Windows.Forms;

namespace processing.app
{
	public class SketchCompiler : processing.app.debug.MessageConsumer
	{
	    internal String primaryClassName;
	    internal bool verbose;
	    /// <summary>
	    /// message writes every posted line here, so it must be set before message is called.
	    /// </summary>
	    public System.IO.StringWriter OutputTrace;
	    public bool MustSetWinPathForCommand = false;
	    internal List<FileInfo> objectFiles;
	    internal String testNothing;
		
		/// <summary>
		/// Null until a sketch is assigned; setPreProcDebugConstants reads it without a check.
		/// </summary>
		internal Visual.Micro.ProgramConfiguration.ProgramSettings ps
		{
			get
			{
				if(_sketch!=null)
					return _sketch.ProgramSettings;
				return null;
			}
		}
		/// <summary>
		/// Semicolon-separated preprocessor symbols that setPreProcDebugConstants appends to.
		/// </summary>
		internal string additionalPreproc = "";

        public SketchBuilder _sketch;

		internal List<Exception> exceptions;
		public List<Exception> Exceptions { get { return exceptions; } }

		internal bool hasCompileError;
		public void SetHasCompileError(){
			hasCompileError=true;
		}

		public string ProgramSizeInfo="Unknown";

		public bool SkipExistingCore=false;

		public bool SkipExistingLibraries=false;
		public bool AllowCompilerCache=true;

		/// <summary>
		/// buildPath and buildDirectory read through sketch, so a sketch must be assigned first.
		/// </summary>
		internal string buildPath
		{
			get {
				return sketch.BuildPath;
			}
		}
		
		internal DirectoryInfo buildDirectory{
			get{
				return sketch.BuildFolder;
			}
		}

		public SketchBuilder sketch{
			get{
				return _sketch;
			}
			set{
				this._sketch=value;
			}
		}
		public SketchEditor editor {
			get {
				return this.sketch.Editor;
			}
		}

		internal bool CreateFileTimeListXml(string fileType, string sPath, string outputPath)
		{
			DirectoryInfo folder= new DirectoryInfo( sPath);
			return CreateFileTimeListXml(fileType, folder, outputPath);
		}

		/// <summary>
		/// A missing source folder throws. The method returns false only when the stored listing
		/// equals the new one and the listing call left recurse true; otherwise it deletes the old
		/// file, writes the new XML and returns true.
		/// </summary>
		internal bool CreateFileTimeListXml(string fileType, DirectoryInfo folder, string outputPath)
		{
			if(!folder.Exists)
			{
				throw new Exception("Invalid or missing source path during compiler cache\r\n"+ folder.FullName);
			}
			
			bool recurse=true;
			System.Xml.XmlDocument xmlDoc = Visual.Micro.FileUtils.FileUtils.GetCompilerCacheFileList(folder,true,ref recurse, outputPath);


			DirectoryInfo dirInfo = new DirectoryInfo(outputPath);
			if(!dirInfo.Exists)
				dirInfo.Create();
			
			// The name joins the file type with the folder's parent and own names, e.g. type
			// "core" and folder ...\avr\cores give .vm_coreavr_cores_file_info.xml, so the folder
			// must have a parent.
			string filename=outputPath+"\\.vm_" + fileType+folder.Parent.Name+"_"+folder.Name+"_file_info.xml";
			System.IO.FileInfo fi = new System.IO.FileInfo(filename);
			if(fi.Exists)
			{
				string existingXml = System.IO.File.ReadAllText(fi.FullName);
				if(existingXml==xmlDoc.OuterXml && recurse)
				{
					return false;
				}
				else{
					fi.Delete();
				}
			}

			// The file was just deleted or never existed, so appending writes the XML as its whole
			// content.
			System.IO.File.AppendAllText(filename, xmlDoc.OuterXml);
			return true;
		}

		/// <summary>
		/// Collects pde files before ino files from every folder in the path list, searching
		/// subfolders as well.
		/// </summary>
		public List<FileInfo> FindSketchSourceFilesInPath(string sPath)
		{
			List<FileInfo> sourcelist = new List<FileInfo>();
			sourcelist.AddRange(findFilesInPath(sPath, "pde", true));
			sourcelist.AddRange(findFilesInPath(sPath, "ino", true));

			return sourcelist;
		}

		/// <summary>
		/// The path may list several folders separated by semicolons. Empty entries are skipped,
		/// and missing folders are reported through the editor instead of failing, which requires a
		/// sketch with an editor.
		/// </summary>
		public FileInfo[] findFilesInPath( String path, string extension, bool recurse)
		{
			string[] pathInfo = path.Split(';');
			List<FileInfo> list = new List<FileInfo>();
			foreach (string s in pathInfo)
			{
				if (string.IsNullOrEmpty(s))
					continue;
				DirectoryInfo dInfo = new DirectoryInfo(s);
				if (dInfo.Exists)
					list.AddRange(findFilesInFolder(dInfo, extension, recurse));
				else
					editor.PostBuilderMessage("Find files path not found: " + dInfo.FullName);
			}
		
			return list.ToArray();
		}

		/// <summary>
		/// Returns null, not an empty array, when the folder is missing.
		/// </summary>
		public FileInfo[] findFilesInFolder(DirectoryInfo dInfo, string extension, bool recurse)
		{
			if (!dInfo.Exists)
				return null;

			// The extension check below repeats the pattern's filtering because a wildcard with a
			// three-letter extension can also match longer ones, e.g. *.ino may return x.inox. The
			// comparison ignores case.
			FileInfo[] files = dInfo.GetFiles("*." + extension, recurse? SearchOption.AllDirectories : SearchOption.TopDirectoryOnly);
			List<FileInfo> list= new List<FileInfo>();
			for(int i=0; i< files.Length; i++)
			{
				if( files[i].Extension.ToLower() == "."+extension.ToLower())
					list.Add(files[i]);
			}
			files=new FileInfo[list.Count];
			list.CopyTo(files);
			return files;
		}

		/// <summary>
		/// Appends the program's debug constants and adds a separating semicolon when earlier
		/// symbols don't already end with one; e.g. "A=1" followed by "B" gives "A=1;B". It does
		/// nothing when there are no constants.
		/// </summary>
		internal void setPreProcDebugConstants()
		{
			string debugConstants = ps.GetPreProcDebugConstants();
			if(debugConstants=="")
				return;

			if(additionalPreproc != "")
				if(!additionalPreproc.Trim().EndsWith(";"))
					additionalPreproc+=";";
			additionalPreproc += debugConstants;
		}

		public virtual void message(string sMessages)
		{
			message(sMessages, -1);
		}

		/// <summary>
		/// An nMaxMessages of -1 means no limit. Otherwise, once more than nMaxMessages lines have
		/// been counted, a notice is posted and the rest are dropped. Blank lines count too,
		/// because the counter advances before blank lines are skipped.
		/// </summary>
		public virtual void message(string sMessages,  short nMaxMessages)
		{
			if (sMessages == string.Empty)
				return;

			// Each newline character is a separator on its own, so a CRLF pair produces an extra
			// empty entry, and those entries are skipped below.
			string[] lines= sMessages.Split(Environment.NewLine.ToCharArray());

			if( lines.Length > 0){
				int errorCount=-1 ;
				foreach( string sLine in lines)
				{
					string outputTrace=sLine;
					errorCount++ ;
					if(nMaxMessages > -1 && errorCount > nMaxMessages)
					{
						editor.PostCompilerMessage(string.Format("Maximum of {0} errors has been exceeded. Some errors are not shown", nMaxMessages));
						return;
					}

					if(outputTrace=="")
						continue;

					bool isError=true;
					Exception runtimeError=null;

					// placeException maps the raw line to a code file and line. With a code index,
					// the line number in the text is rewritten and the file name comes from that
					// code file. Without one, the name comes from the exception's own path and
					// gets a "*" when that file doesn't exist.
					debug.RunnerException placedException = sketch.placeException(outputTrace);
                    String mymessage = "";

					mymessage = placedException.message;
					
					if (placedException.codeIndex != -1)
					{
						if( placedException.originalLineIndex != placedException.CodeLine && placedException.CodeLine != -1)
						{
							// E.g. with originalLineIndex 120 and CodeLine 15, "x.cpp:120: error"
							// becomes "x.cpp:15: error".
							outputTrace= outputTrace.Replace(":"+ placedException.originalLineIndex.ToString() + ":",":"+ placedException.CodeLine.ToString() + ":");
						}
						runtimeError= placedException;
				
						SketchCode sc= sketch.getCode( placedException.CodeIndex);
                        String fname=sc.FileName;
                        placedException.FileFullName= sc.getFile().FullName;
                        placedException.FileName = fname;
					}
					else
					{
						try
						{
                            System.IO.FileInfo fi = new FileInfo(placedException.FileFullName);
                            if (fi.Exists)
                            {
                                placedException.FileFullName = fi.FullName;
                                placedException.FileName = fi.Name;
                            }
                            else
                            {
                                placedException.FileName = fi.Name + "*";
                            }
								
							
						}
						catch(Exception){}
					}

					// Context lines such as "In member function", unused-variable notices and
					// program-memory notices are marked as non-errors and given a prefix if they
					// lack one.
					if(outputTrace.IndexOf("In member function")>=0){
						isError=false;
						if(placedException.message.IndexOf("In member function")==-1)
							placedException.message="In member function " +placedException.message;
					}
					if(placedException.message.IndexOf( "unused variable")>=0)
					{
						isError=false;
						if(placedException.message.IndexOf( "Warning")==-1)
							placedException.message="Warning: " +placedException.message;
					}
					if(placedException.message.IndexOf("only initialized variables can be placed into program memory area")>=0)
					{
						isError=false;
						placedException.message="Warning: " +placedException.message;
					}
					// Patterns are tried in order: error with and without a column number, then
					// warning, then fatal error, each with and without a column; each later
					// pattern runs only while nothing has matched.
					Regex reMsg = new Regex("([\\w\\d_]+\\.\\w+):(\\d+):\\s*error:\\s*(.*)\\s*");
					Match matches = reMsg.Match(outputTrace);
					if( matches==null || matches.Length <= 1){
						reMsg = new Regex("([\\w\\d_]+\\.\\w+):(\\d+):\\d+:\\s*error:\\s*(.*)\\s*");
						matches = reMsg.Match(outputTrace);
					}
					if(matches==null || matches.Length <= 1){
						reMsg = new Regex("([\\w\\d_]+\\.\\w+):(\\d+):\\s*warning:\\s*(.*)\\s*");
						matches = reMsg.Match(outputTrace);
                        if (matches != null)
                            if (matches.Length > 1)
                                isError = false;
					}
					if(matches==null || matches.Length <= 1){
						reMsg = new Regex("([\\w\\d_]+\\.\\w+):(\\d+):\\d+:\\s*warning:\\s*(.*)\\s*");
						matches = reMsg.Match(outputTrace);
                        if (matches != null)
                            if (matches.Length > 1)
                                isError = false;
					}
                    if (matches == null || matches.Length <= 1)
                    {
                        isError = false;
                        reMsg = new Regex("([\\w\\d_]+\\.\\w+):(\\d+):\\s*fatal error:\\s*(.*)\\s*");
                        matches = reMsg.Match(outputTrace);
                        if (matches != null)
                            if (matches.Length > 1)
                                isError = false;
                    }
                    if (matches == null || matches.Length <= 1)
                    {
                        isError = false;
                        reMsg = new Regex("([\\w\\d_]+\\.\\w+):(\\d+):\\d+:\\s*fatal error:\\s*(.*)\\s*");
                        matches = reMsg.Match(outputTrace);
                        if (matches != null)
                            if (matches.Length > 1)
                                isError = false;
                    }


                    if (lines != null)
                    {
                        // On a match, the file name group and its colon are removed from the
                        // matched text; e.g. "main.cpp:12: error: x" becomes "12: error: x".
                        if (matches.Length > 1)
                        {
                            string nline = "";
                            if (matches.Length > 1)
                                nline = matches.Groups[1].Value;
                            String msg = matches.Groups[0].Value;
                            msg = msg.Replace(nline + ":", "");

                            if(!string.IsNullOrEmpty(msg))
                                placedException.message = msg;
                        }
                    }
                    // Known messages are replaced with guidance text. For most of them,
                    // placedException becomes a new exception that holds only the guidance, and
                    // extra explanation is appended to mymessage.
                    if (placedException.message == "SPI.h: No such file or directory")
                    {
                        placedException.message = "Please import the SPI library from the Sketch > Import Library menu.\nAs of Arduino 0019, the Ethernet library depends on the SPI library.\nYou appear to be using it or another library that depends on the SPI library.";
                        mymessage += "\nAs of Arduino 0019, the Ethernet library depends on the SPI library.\nYou appear to be using it or another library that depends on the SPI library.";
                    }

                    if (placedException.message.Equals("'BYTE' was not declared in this scope"))
                    {
                        placedException = new processing.app.debug.RunnerException("The 'BYTE' keyword is no longer supported.\nAs of Arduino 1.0, the 'BYTE' keyword is no longer supported.\nPlease use Serial.write() instead.\n\n");
                        mymessage += "\nAs of Arduino 1.0, the 'BYTE' keyword is no longer supported.\nPlease use Serial.write() instead.\n\n";
                    }

                    if (placedException.message.Equals("no matching function for call to 'Server::Server(int)'"))
                    {
                        placedException = new processing.app.debug.RunnerException("The Server class has been renamed EthernetServer.");
                        mymessage += "\nAs of Arduino 1.0, the Server class in the Ethernet library has been renamed to EthernetServer.\n\n";
                    }

                    if (placedException.message.Equals("no matching function for call to 'Client::Client(byte [4], int)'"))
                    {
                        placedException = new processing.app.debug.RunnerException("The Client class has been renamed EthernetClient.");
                        mymessage += "\nAs of Arduino 1.0, the Client class in the Ethernet library has been renamed to EthernetClient.\n\n";
                    }

                    if (placedException.message.Equals("'Udp' was not declared in this scope"))
                    {
                        placedException = new processing.app.debug.RunnerException("The Udp class has been renamed EthernetUdp.");
                        mymessage += "\nAs of Arduino 1.0, the Udp class in the Ethernet library has been renamed to EthernetUdp.\n\n";
                    }

                    if (placedException.message.Equals("'class TwoWire' has no member named 'send'"))
                    {
                        placedException = new processing.app.debug.RunnerException("Wire.send() has been renamed Wire.write().");
                        mymessage += "\nAs of Arduino 1.0, the Wire.send() function was renamed to Wire.write() for consistency with other libraries.\n\n";
                    }

                    if (placedException.message.Equals("'class TwoWire' has no member named 'receive'"))
                    {
                        placedException = new processing.app.debug.RunnerException("Wire.receive() has been renamed Wire.read().");
                        mymessage += "\nAs of Arduino 1.0, the Wire.receive() function was renamed to Wire.read() for consistency with other libraries.\n\n";
                    }


                    // Removes ": : " fragments and trims colons and spaces from both ends; e.g. ":
                    // foo :" becomes "foo".
                    placedException.message = placedException.message.Replace(": : ","").Trim(new char[]{':', ' '});
					// The trace and the editor get mymessage, which is the text from
					// placeException plus any appended explanation, while the cleaned message
					// travels inside placedException.
					OutputTrace.WriteLine(mymessage);
					editor.PostCompilerErrorMessage(mymessage, placedException);
					
				}
			}
			 
		}

		public bool StopOnError=false;
	}
}
