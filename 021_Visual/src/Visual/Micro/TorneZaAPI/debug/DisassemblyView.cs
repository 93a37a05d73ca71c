/*
 * Finds a board's objdump tool and runs it on a sketch's compiled .elf file to produce a text
 * disassembly. The constructor resolves the tool's path once into CommandName. It searches the
 * board's tools architecture path (plus its build.toolchain value when that is set), then falls
 * back to the vmresolved.tools.path setting. If both searches fail, CommandName stays null.
 * getView builds the command line from Args, streams the tool's standard output into a log file in
 * the build folder, and returns that text, shortened if very large, or an error message.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Windows.Forms;
using Visual.Micro.FileUtils; 

namespace Visual.Micro.TorneZaAPI.debug
{ 
	public  class DisassemblyView : MessageConsumer
	{
		private string buildPath;
		private string sketchName;
		private string firstLine;
		/// <summary>
		/// Text gathered by message; getView resets it to empty on each call.
		/// </summary>
		private string viewResult;


        private string _args;
        public string Args { get {
             return _args;
         } set {
             _args = value;
         } }


        /// <summary>
        /// Holds the failure from the most recent getView call; it is cleared at the start of each
        /// call.
        /// </summary>
        private RunnerException exception;
        private Visual.Micro.TorneZaAPI.Board _boardPreferences;
        private string _commandName;

        public string CommandName { get { return _commandName; } set { _commandName = value; } }

		public DisassemblyView(string buildPath, string sketchName, string args, Visual.Micro.TorneZaAPI.Board boardPreferences)
		{
			this.buildPath = buildPath;
			this.sketchName = sketchName;
			_args = args;
			_boardPreferences = boardPreferences;

		    // With the leading "*" added below, this matches any prefixed tool name ending in
		    // -objdump.exe.
		    var extention ="-objdump.exe";
		    
		    var dir = boardPreferences.ToolsArchitectureBasePath; 
            if(!string.IsNullOrEmpty(boardPreferences.getMergeAndToString("build.toolchain")))
	            dir+=boardPreferences.getMergeAndToString("build.toolchain"); 

            try {
		        // canGetFirst is false, so finding several candidates fails the same way as
		        // finding none, and the fallback path is tried next.
		        var reso=findProgramInFolder(dir,"*" + extention, false);
		        _commandName = reso.FullName;
		        return;
		    }
		    catch
		    {
		    }

		    try
		    {
		        var reso=findProgramInFolder(boardPreferences.get("vmresolved.tools.path"),"*" + extention, false);
                _commandName = reso.FullName;
            } catch {
		    }
		}

        /// <summary>
        /// Returns the single file matching the pattern. It throws when nothing matches, or when
        /// several match and canGetFirst is false; with canGetFirst true it returns the first entry
        /// GetFiles reports.
        /// </summary>
        private FileInfo findProgramInFolder(string sPath, string search, bool canGetFirst)
		{
            DirectoryInfo _Directory = new DirectoryInfo(sPath);
            FileInfo[] arrFile = _Directory.GetFiles(search);
            if (arrFile.Length == 0)
                throw new Exception(search + " not found in folder " + sPath);
		    if (arrFile.Length != 1 && !canGetFirst)
				throw new Exception(search + " found more than one instance in folder " + sPath);
            return arrFile[0] ;
		}

	    public virtual string getView(out string outputFileLink)
	    {
	        string[] args = {
	            _commandName,
	            " "
	        };

	        var outFileName = buildPath + Path.DirectorySeparatorChar + sketchName + "_objDump.log";
	        // For example, Args "-d", buildPath "C:\b" and sketchName "s" give the arguments -d
	        // "C:\b\s.elf"; the quotes keep paths with spaces intact.
	        args[1] = _args + " \"" + buildPath + Path.DirectorySeparatorChar + sketchName + ".elf\"";
	        outputFileLink = "\"file:///"+new Uri(outFileName).AbsolutePath+"\"";
	        var n = 0;
	        try
	        {
	            exception = null;
	            viewResult = "";
	            firstLine = null;
	            var process = new Process();
	            process.SetOpSysPrefs(_boardPreferences);
	            process.StartInfo.CreateNoWindow = true;
	            process.StartInfo.FileName = args[0];
	            process.StartInfo.Arguments = args[1];
	            process.StartInfo.UseShellExecute = false;
	            process.StartInfo.RedirectStandardOutput = true;
	            Visual.Micro.FileUtils.IOProcessUtils.ForThisOs(process.StartInfo);
	            process.Start();
	            var stdout = process.StandardOutput;

	            firstLine = "";
	            var strin = new StringWriter();
	            // File.Create replaces any log from an earlier run. The output is copied before
	            // WaitForExit so the tool cannot stall on a full output pipe.
	            using (var dump = File.Create(outFileName))
	            {
	                stdout.BaseStream.CopyTo(dump);
	            }
	            process.WaitForExit();
                    
	            if (!File.Exists(outFileName))
	            {
	                strin.WriteLine("ERROR: ObjDump failed to produce the expected file result. " + outFileName);
	                strin.WriteLine("CMD: " + args[0] + " " + args[1]);
	            }
	            else
	            {
	                var s = File.ReadAllText(outFileName);
	                if (string.IsNullOrWhiteSpace(s))
	                {
	                    strin.WriteLine("ERROR: ObjDump failed to produce a result.");
	                    strin.WriteLine("CMD: " + args[0] + " " + args[1]);
	                }
	                else
	                {
	                    // Only the first 650000 characters are returned, followed by a warning and
	                    // a link to the complete log file.
	                    if (s.Length > 650000)
	                    {
	                        strin.Write(s.Substring(0, 650000));
	                        strin.WriteLine();
                            strin.WriteLine("WARNING: The remaining output has been truncated due to its size.");
                            strin.WriteLine("INFORMATION: The complete dump is here: " + outputFileLink);
	                        
	                    }
	                    else
	                    {
	                        strin.Write(s);
	                    }
	                }
	            }
	            return strin.ToString();
	        }
	        catch (Exception ex)
	        {
                // The error is stored in exception rather than rethrown, so the caller still
                // receives the error text below.
                exception = new RunnerException(ex.ToString() + n + "\r\nCMD: "+args[0] + " "  + args[1]);
	        }
            return "Error: CMD: " + args[0] + " " + args[1];
	
	    }


	    /// <summary>
	    /// Keeps the latest message as firstLine and appends it to viewResult without a separator.
	    /// </summary>
	    public virtual void message(string s)
		{
			firstLine = s;
            viewResult+=s;
		}
	}
}
