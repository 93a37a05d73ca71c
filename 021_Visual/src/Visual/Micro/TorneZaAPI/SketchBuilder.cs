/*
 * Turns a sketch project into a prepared build folder and reports on the result. Construction
 * reads board preferences from the editor, collects the project's source files into an ordered
 * code list and fixes the sketch name. The build folder is worked out once and then cached. A
 * build copies project sources into that folder. preprocess then joins the .ino and .pde files
 * into one unit through PdePreprocessor, resolves libraries and writes the remaining sources
 * alongside. The preprocessor kept from that call supplies the header and prototype counts that
 * error placement uses to map compiler lines back to project files. The include-path, saved
 * intellisense and size methods read the same build folder and board properties.
 */
using System.Diagnostics;
using System.Diagnostics.CodeAnalysis;
using System.Runtime.InteropServices;
using Renci.SshNet;

#pragma warning disable 108
#pragma warning disable 162
#pragma warning disable 219
#pragma warning disable 414
#pragma warning disable 649
#pragma warning disable 1591
#pragma warning disable 1998

namespace Visual.Micro.TorneZaAPI {
	using System;
	using System.Collections.Generic;
	using System.Text;
	using System.Diagnostics;
	using System.IO;
	using System.Windows.Forms;
	using Visual.Micro.McuUtils;
	using MicroIO = Visual.Micro.McuUtils.MicroIO;
	using System.Management;
	using System.Linq;
	using Visual.Micro.TorneZaAPI.debug;
	using Visual.Micro.TorneZaAPI;
using Visual.Micro.Processing.Sketch;
using Visual.Micro.ProgramConfiguration;
using Visual.Micro.TorneZaAPI.Utils;
	using System.Xml.Serialization;

	public class SketchBuilder{
/// <summary>
/// Created empty by InitSketchBuilder, so it stays null when the editor had no board preferences at
/// construction.
/// </summary>
public System.Collections.Generic.List<string> LastBuildExceptions;


		Visual.Micro.ProgramConfiguration.ProgramSettings _ProgramSettings=null;
		public Visual.Micro.ProgramConfiguration.ProgramSettings ProgramSettings
		{
			get
			{
				return _ProgramSettings;
			}
			set
			{
				_ProgramSettings=value;
			}
		}

		/// <summary>
		/// Breakpoint manager whose per-file breakpoints load attaches to each SketchCode; when it
		/// is null, code is loaded without breakpoint data.
		/// </summary>
		Visual.Micro.BreakPointManager.BreakPointManager _BreakPoints=null;
		public Visual.Micro.BreakPointManager.BreakPointManager BreakPoints
		{
			get
			{
				return _BreakPoints;
			}
			set
			{
				_BreakPoints=value;
			}
		}

		List<System.IO.DirectoryInfo> _lookupPaths=new List<System.IO.DirectoryInfo>();


		/// <summary>
		/// Requested path from the BuildPath setter. BuildFolder only consults it while
		/// tempBuildFolder is still null, and then rewrites it to the final resolved path.
		/// </summary>
		string tempBuildPath;
		 /// <summary>
		 /// Cached build directory. Once BuildFolder has resolved it, later BuildPath assignments
		 /// no longer change where builds go.
		 /// </summary>
		 DirectoryInfo tempBuildFolder;

public System.Collections.Generic.SortedList<string,string> LocalSketchLibraryPathList;

		 SketchEditor _editor;

		 /// <summary>
		 /// Main sketch file given to the constructor. Its name gives the sketch name, and its
		 /// folder is the project folder that must differ from the build path.
		 /// </summary>
		 public System.IO.FileInfo primaryFile;
		 /// <summary>
		 /// Sketch name: the primary file name minus its last four characters, e.g. "Blink.ino"
		 /// gives "Blink". It is used for the name.cpp property and for the build subfolder.
		 /// </summary>
		 string name;

		 /// <summary>
		 /// Project folder that load scans when no project file list is supplied; it can also be
		 /// added as an include path.
		 /// </summary>
		 DirectoryInfo folder;

		 /// <summary>
		 /// Cache for setCurrentCode; together with currentIndex it lets a repeated selection be
		 /// skipped.
		 /// </summary>
		 SketchCode current;
		 int currentIndex;

		 /// <summary>
		 /// Preprocessor from the latest preprocess call. placeException and _build read its
		 /// headerCount and nPrototypeLines, so preprocess must have run before either of them.
		 /// </summary>
		 public PdePreprocessor pdePreProcessor;

		 /// <summary>
		 /// Number of entries in code after load; loops that index code.Values by position stop
		 /// here.
		 /// </summary>
		 int codeCount; 
		 /// <summary>
		 /// Loaded sources keyed so the primary file comes first ("0001") and the others follow as
		 /// "0002_&lt;name&gt;_&lt;n&gt;". The ordinal comparer keeps that order independent of
		 /// culture.
		 /// </summary>
		 SortedList<string,SketchCode> code;
		 
		
		/// <summary>
		/// Lower-cased file names of loaded sources outside the _micro-api folders. It stays null
		/// until load runs, and IsFileNameInCurrentProject checks names against it.
		/// </summary>
		List<string> _codeFileNameOnlyList=null;
		List<string> codeFileNameOnlyList
		{
			get
			{
				return _codeFileNameOnlyList;
			}
			set
			{
				_codeFileNameOnlyList=value;
			}
		}

		 public SortedList<string,SketchCode> CodeList
		 {
			get
			{
				return code;
			}
		}

		 /// <summary>
		 /// Build path handed to the latest preprocess call.
		 /// </summary>
		 string classPath;
		 /// <summary>
		 /// Libraries the sketch imports, keyed by lower-case name. preprocess or
		 /// setImportLibraries sets the list, and project-local and shared libraries are added to
		 /// it.
		 /// </summary>
		 SketchLibraryListUnSorted importedLibraries;
		 /// <summary>
		 /// Libraries taken from the project itself or from shared library paths during preprocess;
		 /// they are also added to importedLibraries.
		 /// </summary>
		 SketchLibraryListUnSorted localLibs;

		 Board _board;

		 /// <summary>
		 /// Extra include directories, rebuilt by load. They are the folders of listed project
		 /// files that lie outside the sketch folder and not under a shared project path, plus the
		 /// vm.build.include_path_of_shared_proj_paths entries.
		 /// </summary>
		 List<string> UniqueCodeShortCutPathsList=null;

		/// <summary>
		/// Set once the local core or local variant message has been posted, so verbose output
		/// reports each only once per builder.
		/// </summary>
		bool localCorePathNotified=false;
		bool localVariantsPathNotified=false;
		Visual.Micro.TorneZaAPI.debug.Sizer sizer;

		/// <summary>
		/// Raised by the save methods when a stored include path list changes; it is reset only
		/// through the public setter.
		/// </summary>
		bool includePathsHaveChanged=false;
		/// <summary>
		/// Set in preprocess once a source with the sketch's name.cpp name is seen; from then on
		/// builder.noino stays "true" for the rest of the loop.
		/// </summary>
		bool isUsingCppInsteadOfIno=false;

		/// <summary>
		/// Set when a project-local library is skipped because local libraries are not supported.
		/// </summary>
		public bool FullVersionRequiredWarning=false;

		string OverridenBuildFolder;

	/// <summary>
	/// Runs the board's C++ compile recipe as a preprocessor run and returns its raw output. First
	/// it stores gcc flags under a board property: C++ input, dump macro definitions, preprocess
	/// only and verbose. It then expands the recipe into an argument list, executes it with output
	/// captured and posts that output as status messages.
	/// </summary>
	public string GenerateCompilerStatementRawForIntellisense()
		{
			var mcu =boardPreferences;
			mcu.put("vm.compiler.raw.intellisense.flags","-xc++ -dM -E -v ");
			List<string> l=
			mcu.getMergeAndEmpty(boardPreferences.@get("recipe.cpp.o.pattern"))
			.ToList()
			;

			System.IO.StringWriter sOutText=new StringWriter();

			var sRowData= IOProcessHelper.OnExecAsynchronouslyCapture(Editor.Sketch,l,sOutText,true,false);

			Editor.PostStatusNotificationMessage("Intellisense raw");
			Editor.PostStatusNotificationMessage(sRowData);

			return sRowData;
		}

		 public SketchEditor Editor
		 {			
			get { return _editor; }
			set { _editor=value; }
		 }

		 /// <summary>
		 /// Writes sOut to sPath joined with sFileName by the platform separator, and returns the
		 /// written file's full path.
		 /// </summary>
		 private string saveFile(string sOut,string sPath,string sFileName)
		 {
			string SavedFilePath=sPath;
			var savedFile=new System.IO.FileInfo(SavedFilePath+ System.IO.Path.DirectorySeparatorChar + sFileName);
			MicroIO.FileHelper.WriteAllText(savedFile.FullName,sOut);

			return savedFile.FullName;
		 }

		 /// <summary>
		 /// Returns a new array on each call, so callers can change it without affecting others.
		 /// load compares lower-cased file extensions against it.
		 /// </summary>
		 public string[] getExtensions()
		 {
				return new string [] { ".ino", ".pde", ".c", ".cpp", ".inc", ".s",".h",".hh",".hpp",".ipp"};
		 }

		 /// <summary>
		 /// Same extension list as getExtensions, available without an instance.
		 /// </summary>
		 public static string[] ValidSourceCodeFileExtensions
		 {
		 	get
		 	{
				return new string [] { ".ino", ".pde", ".c", ".cpp", ".inc", ".s",".h",".hh",".hpp",".ipp"};
		 	}
		 }


		 public string getName()
		 {
	 		return name;
		 }

		 /// <summary>
		 /// Both list properties return the editor's project source list, asked again on each
		 /// access.
		 /// </summary>
		 public List<string> SketchFileListOverrides
		 {
			get
			{
				return _editor.GetProjectSourceFileList;
			}
		}

		 private List<string> _fileListOverrides
		 {
			get
			{
				return _editor.GetProjectSourceFileList;
			}
		}

		 /// <summary>
		 /// Groups the project's listed source files by directory. It skips internal __vm and
		 /// micro-api folders, dot-prefixed names and files under shared library paths. When
		 /// preserveSourceLocation is false, paths are moved from the sketch folder into the build
		 /// folder, and files under a shared project path move to the build root. Example: with
		 /// sketch C:\P\S and build B, C:\P\S\src\a.cpp becomes B\src\a.cpp and is listed under key
		 /// B\src.
		 /// </summary>
		 public Dictionary<string,List<FileInfo>> SketchFilesGroupedByDirectory(bool preserveSourceLocation)
		 {
		    var filesByDirectory=new Dictionary<string,List<FileInfo>>(  );
			
			foreach(string path in _fileListOverrides) {
				string sPath=path;
				// Plain text replace of the sketch path; a file outside the sketch folder keeps
				// its original path.
				if (!(preserveSourceLocation))
					sPath=sPath.Replace(_editor.SketchPath, BuildPath);
						
				FileInfo srcFile = new FileInfo(sPath);
				if (srcFile.FullName.IndexOf("__vm\\") > -1 )
					continue;
				if (srcFile.FullName.IndexOf("\\micro-api\\") > -1 )
					continue;
						if (srcFile.FullName.IndexOf("\\_micro-api\\") > -1 )
					continue;
				if (srcFile.FullName.IndexOf("\\micro-api-readonly\\") > -1 )
					continue;
						if (srcFile.FullName.IndexOf("\\_micro-api-readonly\\") > -1 )
					continue;
				if (srcFile.Name.StartsWith("."))
					continue;
				if (srcFile.DirectoryName.StartsWith("."))
					continue;

				// Shared library prefixes are compared case-insensitively and must match from the
				// first character of the directory path.
				string sharedLibraryPaths = boardPreferences.@get("vm.runtime.compiler.shared_library_paths");
				if (!string.IsNullOrEmpty(sharedLibraryPaths))
				{
					bool isSharedLibrary=false;
					foreach (string sLib in sharedLibraryPaths.Split(";".ToCharArray()))
					{
						if (srcFile.DirectoryName.ToLower().IndexOf(sLib.ToLower()) == 0)
						{
							isSharedLibrary=true;
							break;
						}
					}
					if (isSharedLibrary)
						continue;
				}

                if (!preserveSourceLocation) {
					// The first shared project prefix that matches wins, and the file is re-rooted
					// at the build path.
					if (boardPreferences.@get("vm.runtime.compiler.shared_project_paths")!="")
				{
				string[] lOut = boardPreferences.@get("vm.runtime.compiler.shared_project_paths").Split(";".ToCharArray());

				foreach (string n in lOut)
					{

				if (srcFile.FullName.IndexOf(n) == 0)
				{
					sPath = srcFile.FullName.Replace(n, BuildPath);
				srcFile = new FileInfo(sPath);

					break;
				}
				}
				}
				
				}
				
				// Keys are the final directory names, so files remapped into the same build folder
				// end up in one group.
				if (!(filesByDirectory.ContainsKey(srcFile.DirectoryName)))
				{
					var moreFiles=new List<FileInfo>();
					filesByDirectory.Add(srcFile.DirectoryName, moreFiles);
				} 
				filesByDirectory[srcFile.DirectoryName].Add(srcFile);
			}

			return filesByDirectory;
		}
		 public bool SketchHasFileListOverrides
		 {
			get
			{
				return HasFileListOverride;
			}
		}
		 /// <summary>
		 /// True only for a non-null, non-empty project file list. This makes load use that list
		 /// instead of scanning the sketch folder, and enables local library discovery in
		 /// preprocess.
		 /// </summary>
		 public bool HasFileListOverride
		 {
		 	 get
		 	{
				if (_fileListOverrides == null)
					return false;
				else if(_fileListOverrides.Count==0)
					return false;
				else
				return true;
		 	}
		 }

		public bool AllowLibsInSketchParent=false;
		/// <summary>
		/// Passed to writePrefix. preprocess turns it off when the AutoGeneratePrototypes compile
		/// property is "0" or when the project supplies its own name.cpp.
		/// </summary>
		public bool AutoGeneratePrototypes=true;

		/// <summary>
		/// Set by load when a source file has the sketch's name.cpp name. preprocess then skips
		/// writing the combined file and skips adding header offsets.
		/// </summary>
		public bool ProjectHasProjectNameCppOverrideSource=false;


		/// <summary>
		/// Stays true until BuildFolder finds a matching version marker or has cleaned once; while
		/// it is true, an existing build folder is deleted when resolved.
		/// </summary>
		private bool IsMajorChange = true;


		/// <summary>
		/// Prototypes handed to the preprocessor. When set, preprocess keeps the current
		/// importedLibraries instead of recomputing them.
		/// </summary>
		public List<SketchCompilerCTagsRunner.CTag> GccE_Prototypes=null;

		
		/// <summary>
		/// Builds without program settings or a breakpoint manager, so SketchCode entries are
		/// created without breakpoint data.
		/// </summary>
		public SketchBuilder(SketchEditor leditor,string path) 
		{
			Editor=leditor;
			primaryFile = new FileInfo(path);
			InitSketchBuilder();
		}

		/// <summary>
		/// Settings and the breakpoint manager are stored before InitSketchBuilder so that load can
		/// attach breakpoints; ps must not be null.
		/// </summary>
		public SketchBuilder(SketchEditor leditor,string path,Visual.Micro.ProgramConfiguration.ProgramSettings ps) 
		{	
			_ProgramSettings=ps;
			Editor=leditor;
			primaryFile = new FileInfo(path);
			
			BreakPoints=ps.RuntimeBreakPointManager;
			
			InitSketchBuilder();
		}


		/// <summary>
		/// Board captured at initialisation; null when the editor had none.
		/// </summary>
		internal Board BuilderBoard
		{
			get
			{
				return _board;
			}
		}

		/// <summary>
		/// Captures the board, derives the sketch name and project folder, then loads the code
		/// list. Without board preferences it returns at once, leaving name, folder and code unset.
		/// The name.cpp property is stored before load because load compares file names with it.
		/// Example: "Blink.ino" gives name "Blink" and vm.sketch_ino_cpp_name "Blink.cpp". A
		/// primary file name shorter than four characters makes Substring throw.
		/// </summary>
		void InitSketchBuilder()
		{
			

			if(Editor.getBoardPreferences()==null)
			{
				return;

			}
			_board=Editor.getBoardPreferences();

			LastBuildExceptions=new List<string>();

			var sFileName=primaryFile.Name;
			name =sFileName.Substring(0,sFileName.Length-4);

			_board.put("vm.sketch_ino_cpp_name",name+".cpp");

			
			folder = new DirectoryInfo(primaryFile.DirectoryName);
			load();
		}

		/// <summary>
		/// Copies build outputs from BuildFolder to outDir, creating outDir when needed. The
		/// verbose destination line is best-effort, because a Uri failure is ignored.
		/// </summary>
		public void CopyOutputToFinalBuildFolder(System.IO.DirectoryInfo outDir)
		{
			if(!Directory.Exists(outDir.FullName))
				Directory.CreateDirectory(outDir.FullName);
	
			if(Editor.VerboseMessages)
			{
				Editor.PostBuilderMessage("# Copy build result to 'Project>Property Pages>Intermediate Directory'");
				try
				{
					Editor.PostBuilderMessage("# Destination: \"file:///"+new Uri(outDir.FullName).AbsolutePath.ToString()+"\"");
				}catch{}
				Editor.PostBuilderMessage("");
			}

			bool deep=false;
			_CopyOutputToFinalBuildFolder(BuildFolder,outDir,deep);

		}

		private void BuildCleanFinalOutputFolder()
		{

		}

		/// <summary>
		/// Copies files from every subfolder of from_folder whose extension is in the output list,
		/// keeping their relative paths. Files with .ino. or .pde. in the name are also copied
		/// without it, e.g. Blink.ino.hex is also written as Blink.hex.
		/// </summary>
		private void _CopyOutputToFinalBuildFolder(System.IO.DirectoryInfo from_folder,System.IO.DirectoryInfo to_folder,bool deep)
		{
			if(!to_folder.Exists)
				to_folder.Create();

			var extensions= new List<string>()
			{
				".elf",".hex",".bin",".buildinfo",".map",".d",".o",".so",".a",".lst",".eep"
			};

			foreach(var file in from_folder.GetFiles("*.*",SearchOption.AllDirectories))
			{
				// The destination is formed by replacing the source root text with the destination
				// root.
				string destfile=file.FullName.Replace(from_folder.FullName,to_folder.FullName); 
				if(extensions.IndexOf(Path.GetExtension(destfile).ToLower())==-1)
					continue;

				var destFolder=Path.GetDirectoryName(destfile);
				if(!Directory.Exists(destFolder))
					Directory.CreateDirectory(destFolder);
				File.Copy(file.FullName,destfile,true);
				if(destfile.Contains(".ino.") ||destfile.Contains(".pde.") )
					File.Copy(file.FullName,destfile.Replace(".ino.",".").Replace(".pde.","."),true);
			}


			
			
		}


		/// <summary>
		/// Shortcut that passes allLibPaths as false.
		/// </summary>
		public string AllIncludedPathsString(bool isLinuxOrFolderOnly)
		{
			return AllIncludedPathsString(false,isLinuxOrFolderOnly);
		}
		/// <summary>
		/// Adds path to a semicolon list unless it is empty, a debugger folder or already present.
		/// Slashes become backslashes before the checks. Presence is an exact, case-sensitive match
		/// bounded by semicolons: if s holds "C:\a;", the search text ";C:\a;;" contains ";C:\a;",
		/// so C:\a is not added again.
		/// </summary>
		public static void appendPathToIntellisenseStringWriterIfNotExists(string path,StringWriter s)
		{
			if(string.IsNullOrEmpty(path))
					return;
			path=path.Replace("/","\\");
			if(path.ToLower().IndexOf("\\debuggers\\vm_dbg")>-1)
				return;
			if(path.ToLower().IndexOf("\\micro platforms\\default\\debuggers")>-1)
				return;
			if ((";"+s.ToString()+";").IndexOf(";"+path+";")==-1)
			{
				s.Write(path);
				s.Write(";");
			}
		}

		/// <summary>
		/// Builds the semicolon-separated include list. The order is: project folders, core and
		/// variant, includes saved from the last build, imported library sources, platform library
		/// folders, extra shortcut folders, compiler-property includes, toolchain includes, then
		/// extra board paths. With isLinuxOrFolderOnly true, core, variant and compiler-property
		/// includes are left out. Library-type paths are then gathered separately and placed after
		/// the variant or core entry.
		/// </summary>
		public string AllIncludedPathsString(bool allLibPaths,bool isLinuxOrFolderOnly) {


			StringWriter incpath_sw=new StringWriter(); 
			StringWriter incpath_lib_as_last_sw=new StringWriter(); 

			// Board preferences can be missing, so the project-folder section is guarded.
			if(_editor.getBoardPreferences()!=null)
			{
				if(_editor.getBoardPreferences().@get("compiler.always_include_sketchfolder")=="true")
				{
					appendPathToIntellisenseStringWriterIfNotExists(folder.FullName,incpath_sw);
				}
				if (_editor.getBoardPreferences().@get("vm.runtime.compiler.shared_project_paths")!="")
				{
				string[] lOut = _editor.getBoardPreferences().@get("vm.runtime.compiler.shared_project_paths").Split(";".ToCharArray());

				foreach (string s in lOut)
					appendPathToIntellisenseStringWriterIfNotExists(s,incpath_sw);
				}
			}

			if(!isLinuxOrFolderOnly)
			{
				if(Directory.Exists(this.corePath))
				{
				
					// The core path is written directly, without the duplicate check, so it
					// appears exactly as corePath returns it, slashes unchanged.
					incpath_sw.Write(this.corePath+";");
					foreach(DirectoryInfo fFolder in new DirectoryInfo(this.corePath).GetDirectories())
					appendPathToIntellisenseStringWriterIfNotExists(fFolder.FullName,incpath_sw);
				}
				if(_editor.getBoardPreferences()!=null)
				{
				if (_editor.getBoardPreferences().HasVariant)
					{
					appendPathToIntellisenseStringWriterIfNotExists(variantPath,incpath_sw);
					}
				}
			}

			// Include paths saved by the last discovery build are reused only when they lie under
			// a libraries folder or match a shared library path.
			string[] savedIncludes = LoadSavedIntellisenseIncludes();
			if(savedIncludes!=null)
			{
				string[] libs = boardPreferences.@get("vm.runtime.compiler.shared_library_paths").ToLower().Split(";".ToCharArray());
				foreach (string s in savedIncludes)
				{
					if(s.ToLower().IndexOf("\\vm_dbg\\")>-1 && s.ToLower().IndexOf("debugger")>-1)
						continue;
					if(s.ToLower().IndexOf("\\micro platform\\")>-1 && s.ToLower().IndexOf("debuggers")>-1)
						continue;
					bool isLibNamesPath=false;
					// Strips any trailing characters from the set \, s, r, c from the lower-cased
					// path, then compares the result with the lower-cased shared library list.
					isLibNamesPath=libs.Contains(s.ToLower().TrimEnd("\\src".ToCharArray()));
					if (s.ToLower().IndexOf("\\libraries\\") >-1 |isLibNamesPath)
						appendPathToIntellisenseStringWriterIfNotExists(s,incpath_sw);
				}
			}

            foreach (var the_lib in getImportedLibraries()) {
				var l =the_lib.Value;
				// Library source folders are resolved for the board's architectures, falling back
				// to the "*" wildcard. A library with neither is reported and skipped.
				var srcs = l.getSrcFolders(this.boardPreferences.TargetPlatform.architectures);
				if(srcs==null)
					srcs = l.getSrcFolders("*".Split(";".ToCharArray()));

				if (srcs == null)
				{
					Editor.PostBuilderMessage(string.Format("Library {0} does not have any source folders!", l.name));
				}
                else {
					foreach (var src in srcs)
					{
					var sUltility="";
					var newval=src.FullName;

					if (!isLinuxOrFolderOnly)
						{
							appendPathToIntellisenseStringWriterIfNotExists(newval,incpath_sw);
					}else
					{
							appendPathToIntellisenseStringWriterIfNotExists(newval,incpath_lib_as_last_sw);

					}
					try{
					// A utility subfolder inside each source folder is added when it exists. If
					// Path.Combine fails, the value stays empty and Directory.Exists returns
					// false.
					sUltility=Path.Combine(newval, "utility");
					}catch{}
				if(Directory.Exists(sUltility))
					if (!isLinuxOrFolderOnly)
						{
							appendPathToIntellisenseStringWriterIfNotExists(sUltility,incpath_sw);
					}else
					{
							appendPathToIntellisenseStringWriterIfNotExists(sUltility,incpath_lib_as_last_sw);
					}
					}
				}
			}

			// Platform library folders are added from last to first, reversing the order the
			// platform returns.
			if (SketchBase.CompilerIncludeLibraryLocations) {
				var parent_fols = _editor.getBoardPreferences().TargetPlatform.getPlatformLibraryFolders();
				for (int x = parent_fols.Count - 1; x >= 0; x--) {
					var pFol = parent_fols[x];
					if (!isLinuxOrFolderOnly) {
						appendPathToIntellisenseStringWriterIfNotExists(pFol.FullName, incpath_sw);

					} else {
						appendPathToIntellisenseStringWriterIfNotExists(pFol.FullName, incpath_lib_as_last_sw);
					}
				}
			}

			// Extra folders from load. Blank entries, such as the one an empty shortcut property
			// leaves, are skipped.
			if(UniqueCodeShortCutPathsList!=null)
				if(UniqueCodeShortCutPathsList.Count>0)
				{
					foreach(string s in UniqueCodeShortCutPathsList)
					{
						if(!string.IsNullOrEmpty(s.Trim()))
						{
							if (!isLinuxOrFolderOnly)
							{
								appendPathToIntellisenseStringWriterIfNotExists(s,incpath_sw);
							}else
							{
								appendPathToIntellisenseStringWriterIfNotExists(s,incpath_lib_as_last_sw);

							}
						}
					}
				}

			List<string> aIncludes=null;
			if(!isLinuxOrFolderOnly)
			{
				if(boardPreferences.@get("recipe.cpp.o.pattern")!="")
				{
					// Include paths named in the compile recipe are added, except debugger folders
					// and anything containing the build path, which is compared case-sensitively.
					aIncludes=boardPreferences.GetIncludePathsFromCompilerProperty();
					if(aIncludes!=null && aIncludes.Count>0)
					{
						foreach (string s in aIncludes)
						{
							if(s.ToLower().IndexOf("\\vm_dbg\\")>-1 && s.ToLower().IndexOf("debugger")>-1)
								continue;
							if(s.ToLower().IndexOf("\\micro platform\\")>-1 && s.ToLower().IndexOf("debuggers")>-1)
								continue;

							if(s.IndexOf(BuildPath)==-1)
							{
								appendPathToIntellisenseStringWriterIfNotExists(s,incpath_sw);
							}
						}
					}
				}
			}

			// Toolchain includes come from the first matching case: cygwin toolset, an explicit
			// toolchain path, a non-avr architecture, intellisense.include.paths, or else the avr
			// folders.
			if (boardPreferences.@get("build.toolset").ToLower() == "cygwin")
			{
				if (SketchBase.GlobalProperties.CygwinUsrDirectory != "")
					incpath_sw.Write(Environment.ExpandEnvironmentVariables(SketchBase.GlobalProperties.CygwinUsrDirectory) + "\\include;");
				incpath_sw.Write(boardPreferences.ArchitectureCodeEditorIncludeFolders);
				string toolchain = boardPreferences.@get("build.toolset").ToUpper();
				// Builds an environment variable name from the toolset: "arm-none-eabi" becomes
				// %ARMNONEEABI_GCC_INCLUDE_PATHS%. ExpandEnvironmentVariables returns an unset
				// name unchanged, so the result is compared with os_path_item.
				string os_path_item = "%" + toolchain.Replace("-", "").Replace(".", "").Replace("+", "") + "_GCC_INCLUDE_PATHS%";
				string path = Environment.ExpandEnvironmentVariables(os_path_item);
				if (path != "" && path != os_path_item)
					incpath_sw.Write(path.TrimEnd(";".ToCharArray()) + ";");
				incpath_sw.Write(boardPreferences.ArchitectureCodeEditorIncludeFolders.Replace("/", "\\"));
			} else
				if (boardPreferences.@get("build.toolchain.path") != "")
			{
				appendPathToIntellisenseStringWriterIfNotExists(Path.Combine(boardPreferences.@get("build.toolchain.path").Replace("/", "\\"), "include"),incpath_sw);
			} else if (boardPreferences.ArchitectureName != "avr")
			{
				if (isLinuxOrFolderOnly)
				{
					incpath_sw.Write(boardPreferences.@get("vm.intelli.gcc.include_paths").Replace("/", "\\"));
				} else {
					incpath_sw.Write(boardPreferences.ArchitectureCodeEditorIncludeFolders.Replace("/", "\\"));
				}
			} else if (boardPreferences.@get("intellisense.include.paths") != "")
			{
				if (isLinuxOrFolderOnly)
				{
					incpath_sw.Write(boardPreferences.@get("vm.intelli.gcc.include_paths").Replace("/", "\\"));
				}
				else {
					var vals = boardPreferences.getMergeAndToString("intellisense.include.paths");
					// When the IDE version value is 106010 or above, the avr\4.8.1 folder segment
					// in these values is rewritten to avr\4.9.2.
					if (boardPreferences.Mcuapp.getIdeVersion() >= 106010)
					{
						if( vals.Contains(@"avr\4.8.1"))
							vals=vals.Replace(@"avr\4.8.1",@"avr\4.9.2");
					}
					
					incpath_sw.Write(vals.Replace("/", "\\"));
				}
			} else {
				// Without a configured WinAvr location, the include folders are derived from the
				// lower-cased avr bin path by replacing tools\avr\bin, e.g. ...\tools\avr\bin
				// becomes ...\tools\avr\avr\include. The versioned gcc include is added only when
				// a toolchain version is known.
				if (SketchBase.GlobalProperties.WinAvrLocation == "" )
				{
					incpath_sw.Write(this.avrBasePath.ToLower().Replace(@"tools\avr\bin", @"tools\avr\avr\include") + ";");
					incpath_sw.Write(this.avrBasePath.ToLower().Replace(@"tools\avr\bin", @"tools\avr\avr\include\avr") + ";");
					incpath_sw.Write(this.avrBasePath.ToLower().Replace(@"tools\avr\bin", @"tools\avr\avr") + ";");
					if (!string.IsNullOrEmpty(boardPreferences.ToolChainVersion))
						incpath_sw.Write(this.avrBasePath.ToLower().Replace(@"tools\avr\bin", @"tools\avr\lib\gcc\avr\" + boardPreferences.ToolChainVersion + @"\include") + ";");
				} else {
					incpath_sw.Write(SketchBase.GlobalProperties.WinAvrLocation + "\\avr\\include;");
					incpath_sw.Write(SketchBase.GlobalProperties.WinAvrLocation + "\\avr\\include\\avr;");
					incpath_sw.Write(SketchBase.GlobalProperties.WinAvrLocation + "\\avr;");

					incpath_sw.Write(SketchBase.GlobalProperties.WinAvrGccVersionedPath+";");
				}
			}
			if(!isLinuxOrFolderOnly)
			{
				if(_editor.getBoardPreferences()!=null)
				{
				if(!string.IsNullOrEmpty(_editor.getBoardPreferences().@get("intellisense.include.paths.more")))
					{			
						incpath_sw.Write(_editor.getBoardPreferences().getMergeAndToString("intellisense.include.paths.more"));
						incpath_sw.Write(";");
					}
				}
			}

			// Folder-only mode splices the library-type list in after the variant entry, or after
			// the core folder when no variant entry is found. When neither is found, or it is the
			// last entry, the list is appended instead. Example: [S, V, X] with library text
			// "L1;L2;" gives [S, V, L1, L2, "", X], and the empty item collapses away below.
			if(isLinuxOrFolderOnly)
			{
				int fol_index=-1;
				var vals = new List<string>(incpath_sw.ToString().Trim(";".ToCharArray()).Replace(";;", ";").Replace(";;", ";")
					.Split(";".ToCharArray()));
				if (_editor.getBoardPreferences().HasVariant)
				{
					
					fol_index= vals.IndexOf(variantPath);
				}
				if(fol_index==-1)
				{
					fol_index= vals.IndexOf(boardPreferences.CoreFolder);
				}
				if(fol_index==-1 || fol_index== vals.Count-1)
				{
					vals.AddRange(incpath_lib_as_last_sw.ToString().Split(";".ToCharArray()) );
				}
				else{
					vals.InsertRange(fol_index+1,incpath_lib_as_last_sw.ToString().Split(";".ToCharArray()) );
				}
				    

					
				incpath_sw=new StringWriter() ;
					incpath_sw.Write(string.Join(";",vals));
					
			}
			// Two replace passes collapse runs of up to four separators: ";;;;" becomes ";;" and
			// then ";".
			return incpath_sw.ToString().Trim(";".ToCharArray()).Replace(";;", ";").Replace(";;", ";");
		}

		


		 /// <summary>
		 /// Makes a file name safe for the build. Digits, ASCII letters and dots are kept and
		 /// everything else becomes an underscore. A leading digit gets an underscore prefix, and
		 /// the result is cut to 63 characters. Example: "3d-demo.ino" becomes "_3d_demo.ino".
		 /// origName must be non-empty, because its first character is read directly.
		 /// </summary>
		 internal static string sanitizeName(string origName) {
			char[] c = origName.ToCharArray();
			StringWriter sb = new StringWriter();
			if (c[0] >= '0' && c[0] <= '9') {
				sb.Write('_');
			}
			for (int i = 0; i < c.Length; i++) {
				if ((c[i] >= '0' && c[i] <= '9') ||
						(c[i] >= 'a' && c[i] <= 'z') ||
						(c[i] >= 'A' && c[i] <= 'Z') ||
						(c[i] == '.')) //for extensions
				{
					sb.Write(c[i]);
					} else {
					sb.Write('_');
				}
			}
			if (sb.ToString().Length > 63) //use 63 because GCC added a 64th "." + pdename for compile1
			{
				var sNewString= sb.ToString().Substring(0, 63);
				sb=new StringWriter();
				sb.Write(sNewString);
			}
			return sb.ToString();
		 }

		 internal static bool isSanitaryName(string name) {
			return true;
		 }

		 /// <summary>
		 /// True when the lower-cased name matches a file loaded into the project; false before
		 /// load has run. A match means an outside source of that name is ignored.
		 /// </summary>
		 internal bool IsFileNameInCurrentProject(string fileNameOnly)
		 {
		    if (codeFileNameOnlyList == null)
		        return false;
		    if (codeFileNameOnlyList.Contains(fileNameOnly.ToLower()))
		    {
			    if (Editor.VerboseMessages)
			    {
				    Editor.PostBuilderMessage(string.Format(" Ignoring external source '{0}' because it exists locally in the project.", fileNameOnly));
			    }
		    	return true;
		    }
		    return false;
		 }

		 /// <summary>
		 /// Rebuilds the code list and the related lists. Candidate files come from the project
		 /// file list when one exists, otherwise from the project folder without its subfolders.
		 /// Hidden and unsupported files are dropped. The primary file is keyed first and the
		 /// others by name plus a running count. Missing files are reported and skipped. Each
		 /// remaining file becomes a SketchCode, with its breakpoints attached when a breakpoint
		 /// manager exists.
		 /// </summary>
		 protected void load()
		 {

			UniqueCodeShortCutPathsList=new List<string>();

			string[] tmpExtensions=getExtensions();

			code = new SortedList<string,SketchCode>(StringComparer.Ordinal);

			codeFileNameOnlyList=new List<string>();
			FileInfo[] files ;

			if (this.HasFileListOverride)
			{
				System.Collections.Generic.List<FileInfo> fil = new System.Collections.Generic.List<FileInfo>();
				foreach (string s in _fileListOverrides)
				{
					FileInfo fI = new FileInfo(s);
					// Listed files in internal and read-only support folders are not loaded as
					// sketch code.
					if (s.IndexOf("\\__vm\\") > -1 )
						continue;
					if (s.IndexOf("\\visual micro\\") > -1 )
						continue;
						if (s.IndexOf("\\_sketch-api-readonly\\") > -1 )
						continue;
						if (s.IndexOf("\\_micro-api-readonly\\") > -1 )
						continue;
					if(fI.Name.StartsWith("."))
						continue;
					if (!(tmpExtensions.Contains(fI.Extension.ToLower())))
						continue;
					
					fil.Add(fI);
					// A file outside the project folder needs its folder on the include path,
					// unless that folder contains a shared project path text (case-insensitive).
					if(fI.DirectoryName.IndexOf(folder.FullName)==-1)
					{
					bool b=true;
					if (boardPreferences.@get("vm.runtime.compiler.shared_project_paths").Trim()!="")
					{
					string[] lOut = boardPreferences.@get("vm.runtime.compiler.shared_project_paths").ToLower().Split(";".ToCharArray());

					foreach (string s2 in lOut)
						{

						if(fI.DirectoryName.ToLower().Contains(s2.ToLower()))
						{
							b = false;
						}
					}
					}
					if (b)
						if(UniqueCodeShortCutPathsList.IndexOf(fI.DirectoryName)==-1)
							UniqueCodeShortCutPathsList.Add(fI.DirectoryName); //the sketch is added in another way
				}
				}
				files = fil.ToArray();
			} else
			{
				files = folder.GetFiles();
			}

			// An empty property yields a single empty entry, which AllIncludedPathsString later
			// skips.
			string[] shortcuts=boardPreferences.@get("vm.build.include_path_of_shared_proj_paths").Trim(";".ToCharArray()).Split(";".ToCharArray());
			foreach (string slib in shortcuts)
			{
				 if(!UniqueCodeShortCutPathsList.Contains(slib))
				 {
					 UniqueCodeShortCutPathsList.Add(slib);	
				 }
			}

			SortedList<string,FileInfo> filesorderby = new SortedList<string,FileInfo>();

			codeCount = 0;
			// Get list of files with no duplicates
			foreach (FileInfo fI in files)
			{
				if (fI.Name.StartsWith("."))
					continue;
				if( Array.IndexOf(getExtensions(), fI.Extension.ToLower()) == -1 ) 
					continue;
				// A project file with the sketch's name.cpp name replaces the generated combined
				// source.
				if(fI.Name.ToLower()==_editor.boardPreferences.@get("vm.sketch_ino_cpp_name").ToLower())
				{
					ProjectHasProjectNameCppOverrideSource=true;	
				}

					try{
				// Keys sort the primary file first. The count suffix keeps same-named files from
				// different folders apart, e.g. a.cpp added second gets "0002_a.cpp_1". A second
				// file with the primary file's name hits the existing "0001" key, throws, and is
				// reported instead.
				if (fI.Name==primaryFile.Name)
					filesorderby.Add("0001",fI);
				else
				{
					filesorderby.Add("0002_"+fI.Name+"_"+filesorderby.Keys.Count.ToString(),fI);
                }
						}
						catch(Exception e)
						{
							Editor.PostBuilderMessage("BuildLoad: Error adding sketch code"+fI.Name+" : "+e.Message);
						}
			}

			foreach(KeyValuePair<string,FileInfo> kvp in filesorderby)
			{
				var fI= kvp.Value;
				if (!(fI.Exists))
				{
					Editor.PostBuilderMessage("Ignoring source code that is included in the project but can not be located: " + fI.FullName);
					continue;
				}
				
				var codeIdentifier=kvp.Key;

				if (isSanitaryName(fI.Name.Replace(fI.Extension, ""))) {
						try{
						if(BreakPoints!=null)
						{
							// Files in the _micro-api support folders are loaded but kept out of
							// the name list, so they do not block external sources of the same
							// name.
							if(!fI.DirectoryName.ToLower().StartsWith(Editor.SketchPath.ToLower()+"\\_micro-api") && !fI.DirectoryName.ToLower().StartsWith(Editor.SketchPath.ToLower()+"\\src\\_micro-api"))
								codeFileNameOnlyList.Add(fI.Name.ToLower());
							code.Add(codeIdentifier, new SketchCode(fI,this,ProgramSettings,BreakPoints.BreakPointsOfFile(fI.FullName)));
						}
						else
						{
							if(!fI.DirectoryName.ToLower().StartsWith(Editor.SketchPath.ToLower()+"\\_micro-api") && !fI.DirectoryName.ToLower().StartsWith(Editor.SketchPath.ToLower()+"\\src\\_micro-api"))
								codeFileNameOnlyList.Add(fI.Name.ToLower());
							code.Add(codeIdentifier, new SketchCode(fI,this,ProgramSettings));
						}
					}
					catch(Exception e)
					{
						Editor.PostBuilderMessage("BuildLoad: Error adding "+codeIdentifier+" : "+e.Message);
					}
				}
			}
			codeCount = code.Count;
		 }

		public string avrBasePath {
			get {
				return SketchBase.getAvrBasePath();
			}
		}
		
		/// <summary>
		/// Board variant folder, or the project's src/_micro-api/variants/&lt;variant folder
		/// name&gt; when local cores are supported and that folder exists. Example: a board variant
		/// ...\variants\standard makes it look for
		/// &lt;project&gt;/src/_micro-api/variants/standard. Errors while probing fall back to the
		/// board variant.
		/// </summary>
		public string variantPath {			
			get {
				Board lBoard=Editor.getBoardPreferences();
				string vb = lBoard.boardVariantFullPath;
				if (SketchBase.SupportLocalCore)
				{
				try{
				var localVariantPath=System.IO.Path.Combine(new string[] { primaryFile.DirectoryName +"/src/_micro-api/variants/"+System.IO.Path.GetFileNameWithoutExtension(vb)});
						if(Directory.Exists(localVariantPath))
							{
							if(Editor.VerboseMessages  && !(localVariantsPathNotified))
								Editor.PostBuilderMessage(string.Format("Using Local Variant {0}",localVariantPath));
							localVariantsPathNotified=true;
							vb=localVariantPath;
							}
					}
					catch{}
				}
				return vb;
			}
				
		}

		/// <summary>
		/// Core folder from the board, or the project's src/_micro-api/core when local cores are
		/// supported and that folder exists. Errors while probing keep the board core.
		/// </summary>
		public string corePath {
			get {
				Board lBoard=Editor.getBoardPreferences();
				string coreName = lBoard.@get("build.core");
				string loc = lBoard.CoreFolder;
				if (SketchBase.SupportLocalCore)
				{
				try{
				var sLocalCore=System.IO.Path.Combine(new string[] { primaryFile.DirectoryName +"/src/_micro-api/core"});
						if(Directory.Exists(sLocalCore))
							{
							if(Editor.VerboseMessages && !(localCorePathNotified))
								Editor.PostBuilderMessage(string.Format("Using Local Core {0}",sLocalCore));
							localCorePathNotified=true;
							loc=sLocalCore;
							}
					}
					catch{}
				}
				return loc;
			}
		}


		 /// <summary>
		 /// Core objects go into a core subfolder, while libraries and sketch sources share the
		 /// build root.
		 /// </summary>
		 public String BuildPathCore {
			get {
				return System.IO.Path.Combine(BuildPath, "core");
			}
		}
		 public String BuildPathLibraries {
			get {
				return BuildPath;
			}
		}
		 public String BuildPathSketch {
			get {
				return BuildPath;
			}
		}
		 /// <summary>
		 /// Full path of BuildFolder, shortened to an 8.3 path when vm.build.path-8dot3 is "true".
		 /// The setter only records a requested path, which takes effect only if BuildFolder has
		 /// not been resolved yet.
		 /// </summary>
		 public String BuildPath {
			get {
				string path= BuildFolder.FullName;
				if(boardPreferences.@get("vm.build.path-8dot3")=="true")
				{
					path=MicroIO.FileHelper.TryGetShortPathFromLongPath(path);
				}
				return path;
			}
			set {
				tempBuildPath=value;
			}
		}

		/// <summary>
		/// Version text read from the build folder's marker file; loaded at most once per builder.
		/// </summary>
		private string aVERSION_NAME {get;set;}

		 public System.IO.DirectoryInfo BuildFolder {
			get {
				if (tempBuildFolder == null) {
					if(tempBuildPath == null) {

						if(string.IsNullOrEmpty(Editor.ProjectBuildPath))
						{
							if(string.IsNullOrEmpty(SketchBase.BuildPath))
							{

								// A non-recursive delete removes this older default folder only
								// when it is empty; any failure is ignored.
								var sDefault=System.IO.Path.Combine(System.IO.Path.GetTempPath(),"VMicroBuilds");
							
								if(Directory.Exists(sDefault))
								{	
								try
								{
									Directory.Delete(sDefault);
								}catch{}
								}
								tempBuildPath = System.IO.Path.Combine(System.IO.Path.GetTempPath(),"DalleVios");

							}
							else
								tempBuildPath=SketchBase.BuildPath;
							// Each parent level is created before the next segment is appended.
							tempBuildFolder=new DirectoryInfo(tempBuildPath);
							if(!tempBuildFolder.Exists)
								tempBuildFolder.Create();

							tempBuildPath=tempBuildPath+Path.DirectorySeparatorChar +name;
							tempBuildFolder=new DirectoryInfo(tempBuildPath);
							if(!tempBuildFolder.Exists)
								tempBuildFolder.Create();
							
							tempBuildPath=tempBuildPath+Path.DirectorySeparatorChar +Editor.getBoardPreferences().BoardName;
							
							if(Editor.BuildFolderBasedOnConfigurationName)
							{
								tempBuildPath=tempBuildPath+Path.DirectorySeparatorChar +Editor.ConfigurationName;
							}
						}
						else
						{	//building specific configuration
							tempBuildPath=Editor.ProjectBuildPath;
						}


						var deleteOldCompilerInfo=false;

						tempBuildFolder=new DirectoryInfo(tempBuildPath);
						// The marker is read once; if it matches the current version, the folder
						// is kept for reuse.
						if(tempBuildFolder.Exists)
						{
							var mapFolderInfo=new DirectoryInfo(tempBuildFolder.FullName+Path.DirectorySeparatorChar+".vm_sys");

							if(string.IsNullOrEmpty(aVERSION_NAME))
							{
								if(mapFolderInfo.Exists)
								{
									FileInfo fiVersion=new FileInfo(mapFolderInfo.FullName+Path.DirectorySeparatorChar+"arduino_version.txt");
									if(fiVersion.Exists)
									{
										aVERSION_NAME=File.ReadAllText(fiVersion.FullName);
										if (aVERSION_NAME == SketchBase.aVERSION_NAME)
											IsMajorChange = false;
									}
								}
							}


							// A major change deletes the whole folder, so old outputs do not mix
							// with the new build. If the delete fails, the locked items are listed
							// further down.
							if(IsMajorChange)
							{
								IsMajorChange=false;
								if(tempBuildFolder.Exists)
								{
									try
									{
										tempBuildFolder.Delete(true);
									}catch(Exception bd){
										deleteOldCompilerInfo=true;
										try{
											if (tempBuildFolder.GetFiles().Length != 0 || tempBuildFolder.GetDirectories().Length != 0)
												Editor.PostBuilderMessage("A clean Visual Micro build is required but the temporary build folder was in use and could not be deleted\r\n\tPlease close all documents that are located in this folder " + new Uri(tempBuildFolder.FullName).AbsoluteUri.ToString());
										}catch
										{
											Editor.PostBuilderMessage("A clean Visual Micro build is required but the temporary build folder was in use and could not be deleted\r\n\tPlease close all documents that are located in this folder " + new Uri(tempBuildFolder.FullName).AbsoluteUri.ToString());
										}
									}
								}
							}
						}

						tempBuildFolder=new DirectoryInfo(tempBuildPath);
						if(!tempBuildFolder.Exists)
							System.IO.Directory.CreateDirectory(tempBuildFolder.FullName);

						// just in case...
						tempBuildFolder=new DirectoryInfo(tempBuildPath); 
						// If the folder still cannot be created, a message is posted and the
						// missing folder is returned and kept.
						if(!tempBuildFolder.Exists)
						{
							Editor.PostBuilderMessage("Unable to create temp build folder"+tempBuildFolder.FullName);
							return tempBuildFolder;
						}

						if(!System.IO.Directory.Exists(tempBuildFolder.FullName))
						{
							try{ 
								System.IO.Directory.CreateDirectory(tempBuildFolder.FullName);
							}catch(Exception d){
								
							}
						}


						// The marker is written only into an empty folder, so a reused folder
						// keeps its existing marker.
						if(tempBuildFolder.GetFiles().Length==0 && tempBuildFolder.GetDirectories().Length==0)
						{
							try{
								DirectoryInfo dinfo=new DirectoryInfo(tempBuildFolder.FullName+Path.DirectorySeparatorChar+".vm_sys");
								dinfo.Create();
								FileInfo fiVersion=new FileInfo(dinfo.FullName+Path.DirectorySeparatorChar+"arduino_version.txt");
								File.WriteAllText(fiVersion.FullName,SketchBase.aVERSION_NAME);

						}catch(Exception o){}
						}else if(deleteOldCompilerInfo)
						{
							if(tempBuildFolder.GetFiles().Length!=0)
							{
								Editor.PostBuilderMessage("\t\tLocked Files:");
								foreach(FileInfo fl in tempBuildFolder.GetFiles())
								{
									Editor.PostBuilderMessage("\t\t\t" +new Uri(fl.FullName).AbsoluteUri.ToString());
								}
							}
							if(tempBuildFolder.GetDirectories().Length!=0)
							{
								Editor.PostBuilderMessage("\t\tLocked Folders:");
								foreach(DirectoryInfo fol in tempBuildFolder.GetDirectories())
								{
									Editor.PostBuilderMessage("\t\t\t" +new Uri(fol.FullName).AbsoluteUri.ToString());
								}
							}
							Editor.PostBuilderMessage("\r\n");
						}
					}


					// This also covers a path requested through the BuildPath setter, which skips
					// the version check.
					tempBuildFolder=new DirectoryInfo(tempBuildPath);
					if(!tempBuildFolder.Exists) {
						tempBuildFolder.Create();
					}

				if(tempBuildFolder.GetFiles().Length==0 && tempBuildFolder.GetDirectories().Length==0)
					{
						try{
							DirectoryInfo dinfo=new DirectoryInfo(tempBuildFolder.FullName+Path.DirectorySeparatorChar+".vm_sys");
							dinfo.Create();
							FileInfo fiVersion=new FileInfo(dinfo.FullName+Path.DirectorySeparatorChar+"arduino_version.txt");
							File.WriteAllText(
	fiVersion.FullName ,SketchBase.aVERSION_NAME);
						}catch(Exception o){}
					}

				}

				return tempBuildFolder;

		}
		 }

		 /// <summary>
		 /// Selects a code entry by position. A repeated call for the same index is ignored, and an
		 /// index outside code.Values throws.
		 /// </summary>
		 public void setCurrentCode(int which) {
			if (currentIndex == which &&  current != null) return;
			
				current = code.Values[which];
				currentIndex = which;
		 }

		 /// <summary>
		 /// Uses a new PdePreprocessor for every call, replacing the one that error placement
		 /// reads.
		 /// </summary>
		 public void preprocess(string buildPath,bool PreProcessOnly)
		 {
			pdePreProcessor = new PdePreprocessor(_editor);
			preprocess(buildPath, pdePreProcessor,PreProcessOnly);
		 }

		/// <summary>
		/// Header names found by the last preprocessor; a prior preprocess call is required.
		/// </summary>
		public List<string> ImportedHeaderNameList
		{
			get
			{
				return pdePreProcessor.getExtraImports();
			}
		}
		
		 /// <summary>
		 /// Both platform properties look up the current board's target platform on every use.
		 /// </summary>
		 internal MCUTargetPlatform CurrentPlatform
		 {
		 	 get
		 	{
				return currentPlatform;
		 	}
		 }

		 private MCUTargetPlatform currentPlatform
		 {
		 	 get
		 	{
				return boardPreferences.TargetPlatform;
		 	}
		 }

		 /// <summary>
		 /// Prepares sources for compiling. The .ino/.pde files and a name.cpp are joined in code
		 /// order into one text with #line markers. The preprocessor writes the prefix and
		 /// prototypes. Libraries are resolved, including project-local ones. Then the other source
		 /// files are written into the build folder. Each sketch file's line offset in the joined
		 /// text is kept for later error mapping.
		 /// </summary>
		 public void preprocess(string buildPath, PdePreprocessor preprocessor,bool PreProcessOnly)
		 {
			preprocessor.GccE_Prototypes=GccE_Prototypes;

			string[] sizetags=null;	//not implementing for arduino.

			classPath = buildPath;

			// figure out the contents of the code and imports
			StringWriter bigCode = new StringWriter();

			int bigCount = 0;
			// builder.noino is written as "false" until a name.cpp file is seen, then as "true"
			// for that file, and later files leave it unchanged.
			foreach (SketchCode sc in code.Values)
			{
				if(_editor.boardPreferences.@get("vm.sketch_ino_cpp_name").ToLower() == sc.FileName.ToLower() )
				{
					isUsingCppInsteadOfIno=true;
					boardPreferences.put("builder.noino","true");
				}else
				{
					if (!isUsingCppInsteadOfIno)
						boardPreferences.put("builder.noino","false");
				}

			   if (sc.isExtension(".pde") || sc.isExtension(".ino") || _editor.boardPreferences.@get("vm.sketch_ino_cpp_name").ToLower() == sc.FileName.ToLower()) {

					// The offset is in lines and counts only the earlier files' own lines. For
					// example, if Blink.ino has 20 lines and comes first, the next .ino gets
					// offset 20.
					sc.setPreprocOffset( bigCount);
				if(sc.getExtension().ToLower()==".ino" || sc.getExtension().ToLower()==".cpp" || sc.getExtension().ToLower()==".c")
				{
					// #line markers make compiler messages refer to the original file path;
					// backslashes are doubled for the C string.
					bigCode.WriteLine(string.Format("#line 1 \"{0}\"",sc.FileFullName.Replace("\\","\\\\")));
				
				
				if(bigCount==0)
				{	
					bigCode.WriteLine(string.Format("#line 1 \"{0}\"",sc.FileFullName.Replace("\\","\\\\")));
				}
				}
					//adds the cleaned up text to the final output
					string programText= sc.getProgram();
					// Each sketch file is compared with the expected encoding, which must be set
					// before this call; a mismatch only produces a warning.
					if (InoFileEncoding.BodyName != sc.Encoding.BodyName || InoFileEncoding.CodePage != sc.Encoding.CodePage)
					Editor.PostBuilderMessage(string.Format("WARNING: The encoding of file '{0}' ({1}, CodePage={2}) does not match '{3}' ({4}, CodePage={5}). UTF8 without signature is recommended.\r\n",sc.FileName,sc.Encoding.BodyName,sc.Encoding.CodePage,Editor.SketchFullName,InoFileEncoding.BodyName,InoFileEncoding.CodePage));

					 bigCode.Write(programText);
					 bigCode.Write('\n');

					 bigCount += sc.getLineCount();
					 
				}
			}

			String sDebugPreProcExternalCode="";
			// Program settings can turn prototype generation off and add debug headers to the
			// prefix. A project-supplied name.cpp also turns prototypes and ctags off.
			if(ProgramSettings!=null)
			{
			if( _ProgramSettings.GetCompileProperty("AutoGeneratePrototypes")=="0" )
			{
			AutoGeneratePrototypes=false;
			
			if(string.IsNullOrEmpty(_editor.boardPreferences.@get("vm.ctags")) )
				_editor.boardPreferences.put("vm.ctags","false");
			}

			if(isUsingCppInsteadOfIno)
			{
					AutoGeneratePrototypes=false;
					_editor.boardPreferences.put("vm.ctags","false");
			}

				string sDebugPreProcCode="";
				if(ProgramSettings.IncludeSoftDebug)
				{
					// I2C reporting needs the Wire header in the prefix.
					if (_ProgramSettings.GetCompileProperty("ReportI2C") == "1" || _ProgramSettings.GetDebugProperty("AutoReportI2CScan") == "1")
						sDebugPreProcCode += "#include <Wire.h>\n";

					switch (_ProgramSettings.RemoteDebugTransportType)
					{
						// For the software serial transport without a remote port, a
						// SoftwareSerial instance is declared on the configured pins, defaulting
						// to RX 7 and TX 8. A "uart" remote port only adds a UART header.
						case "SoftwareSerial":
							var remotePort = _ProgramSettings.GetDebugProperty("RemotePort");
							
							if(remotePort=="")
							{
								string ss_pinRX = _ProgramSettings.GetDebugProperty("PinRX");
								string ss_pinTX = _ProgramSettings.GetDebugProperty("PinTX");
								if (ss_pinRX == "")
									ss_pinRX="7";
								if (ss_pinTX == "")
									ss_pinTX = "8";

								sDebugPreProcCode += "#include <SoftwareSerial.h>\n";
								sDebugPreProcCode += "SoftwareSerial VM_DBG_Transport = SoftwareSerial(" + ss_pinRX + "," + ss_pinTX + "); \n";	
							}
							else
							
							if(remotePort=="uart")
							{	
								sDebugPreProcCode +="#include \"Cosa/UART.hh\"\n";
							}

							break;
						
						default:
							break;
					}
				}
				

					// The debug prefix is used only when IncludeDebug is not "0", and the debug
					// library header is then appended to it.
					if(ProgramSettings.GetCompileProperty("IncludeDebug")!="0")
					{
						sDebugPreProcExternalCode=sDebugPreProcCode;
						sDebugPreProcExternalCode+="\n#include <"+_ProgramSettings.RemoteDebugLibHName+">\n";
					}
				
			}

			int headerOffset = 0;
			try {
			    // writePrefix returns the number of lines placed before the sketch code; this
			    // number is later added to each .ino/.pde offset. Any failure is rethrown with a
			    // build-folder hint and the original as the inner exception.
			    headerOffset = preprocessor.writePrefix(bigCode.ToString(),buildPath, name,sizetags
				,sDebugPreProcExternalCode,AutoGeneratePrototypes,PreProcessOnly);
			} catch (Exception ex) {
				var sMsg = "Build folder disappeared, could not be written or there was an internal problem combining pde/ino files\r\nOR\r\n" + ex.Message;
				throw new Exception(sMsg, ex);
			}
			
			// When the project supplies its own name.cpp, the combined file is not written.
			if(!ProjectHasProjectNameCppOverrideSource)
			{
			try
				{
					string coreIO=preprocessor.write(PreProcessOnly);
				}
				catch (FileNotFoundException fnfe)
				{
					Console.Write(fnfe.StackTrace.ToString());
					throw new Exception("Build folder disappeared or could not be written", fnfe);
				}
				catch(Exception fii)
				{
					Console.WriteLine("Uncaught exception type:" + fii.GetType().ToString());
					throw fii;
				}
			}

			// Imported libraries come from the headers the preprocessor found, unless prototypes
			// were supplied from a gcc run.
			if(GccE_Prototypes==null)
				importedLibraries = currentPlatform.getImportedLibsOfSketch(preprocessor.getExtraImports());
			string[] extensions=getExtensions();
			localLibs = new SketchLibraryListUnSorted();
			// With a project file list, shared library paths and libraries under
			// _micro-api\libraries become local libraries. Each replaces any imported entry with
			// the same lower-case name or that name plus -master.
			if (HasFileListOverride)
			{
			 var headerNames = new List<string>();
				try
				{
			   foreach(var hName in preprocessor.getExtraImports() )
			   headerNames.Add(hName.ToLower().Replace(".hh","").Replace(".hpp","").Replace(".h",""));

				}
				catch { }
				if (boardPreferences.@get("vm.runtime.compiler.shared_library_paths") !="")
				{			
					List<string> sharedLibs=null;
					  sharedLibs=boardPreferences
					  .@get("vm.runtime.compiler.shared_library_paths")
					  .Split(";".ToCharArray())
					  .ToList()
					  ;
					foreach(string path in sharedLibs)
					{
						if(string.IsNullOrEmpty(path))
							continue;
						try{
							DirectoryInfo libPath=new DirectoryInfo(path);

							if(!localLibs.ContainsKey(libPath.Name.ToLower()) && ! localLibs.ContainsKey(libPath.Name.ToLower().TrimEnd("-master".ToCharArray())))
							{
								try{
								if (importedLibraries.Keys.Contains( libPath.Name.ToLower()  .ToLower()))
									{
										importedLibraries.Remove(libPath.Name.ToLower());
									}
								if (importedLibraries.Keys.Contains( libPath.Name.ToLower()  .ToLower()+"-master"))
									{
										importedLibraries.Remove(libPath.Name.ToLower()+"-master");
									}
						    	SketchLibrary sl = SketchLibrary.create(libPath);
								importedLibraries.Add(libPath.Name.ToLower(),sl );
								localLibs.Add(libPath.Name.ToLower(), sl);
								}catch{}
							}
						}
						catch{}
					}
				}

				foreach (string sf in _fileListOverrides)
				{
					if (sf.ToLower().IndexOf("\\_micro-api\\libraries\\")==-1)
						continue;

					FileInfo overrideFile = new FileInfo(sf);
					if (!extensions.Contains(overrideFile.Extension.ToLower()))
						continue;
					if(overrideFile.Name.StartsWith("."))
						continue;
					if(overrideFile.Directory.Name.StartsWith("."))
						continue;
					DirectoryInfo libPath=null;
					// The library folder is the file's folder when it sits directly under
					// libraries, or that folder's parent when the file is in a src folder of such
					// a library. So libraries\Foo\Foo.cpp and libraries\Foo\src\Foo.cpp both give
					// Foo.
					if(overrideFile.Directory.Parent.Name.ToLower()=="libraries")
						libPath = overrideFile.Directory;
						else if (overrideFile.Directory.Name.ToLower() == "src" && overrideFile.Directory.Parent.Parent.Name.ToLower() == "libraries")
						{
						libPath = overrideFile.Directory.Parent;
						}
					if (libPath == null)
						continue;
					if(!localLibs.ContainsKey(libPath.Name.ToLower()) && ! localLibs.ContainsKey(libPath.Name.ToLower().TrimEnd("-master".ToCharArray())))
					{
						// When local libraries are not supported, the library is skipped, a
						// message is posted and FullVersionRequiredWarning is set.
						if(!SketchBase.SupportLocalLibraries)
							
						{
							Editor.PostBuilderMessage(string.Format("Local library '{0}' has been ignored. Please buy this software or move the libraries in this project to your Arduino sketchbook/libraries folder (then click Rescan on the Micro Explorer or Restart)", libPath.Name));							
							FullVersionRequiredWarning=true;
						}
						else
						{
							try{
								if (importedLibraries.Keys.Contains( libPath.Name.ToLower()  .ToLower()))
									{
										importedLibraries.Remove(libPath.Name.ToLower());
									}
								if (importedLibraries.Keys.Contains( libPath.Name.ToLower()  .ToLower()+"-master"))
									{
										importedLibraries.Remove(libPath.Name.ToLower()+"-master");
									}
						    SketchLibrary l = SketchLibrary.create(libPath);
							importedLibraries.Add(libPath.Name.ToLower(),l );
							localLibs.Add(libPath.Name.ToLower(), l);
						}catch{}
					}
					}
				}
			}

			// Platform load errors are shown only for verbose upload.
			if(currentPlatform.LoaderExceptions!=null && _editor.VerboseUpload)
			{
				if(currentPlatform.LoaderExceptions.Count>0)
				{
					foreach(Exception e in currentPlatform.LoaderExceptions)
						_editor.PostBuilderMessage( e.Message);
				}
			}

			// Except in preprocess-only runs, non-sketch sources are written into the build
			// folder, while .ino/.pde files only get the header offset added.
			if(!PreProcessOnly)
			foreach(SketchCode sc in code.Values)
			{
				if(sc.isExtension(".c") || sc.isExtension(".s") || sc.isExtension(".ipp") || sc.isExtension(".hpp") || sc.isExtension(".cpp")
					|| sc.isExtension(".inc") || sc.isExtension(".hh") || sc.isExtension(".h"))
				{
					var file = sc.getFileName();
						try {
							string dataPath = buildPath;
							string newPath;
							string sourceCode;

							string sbuildedfilepath;;

						// With a project file list, the build path mirrors the sketch path. A file
						// outside the sketch folder normally goes to the build root. Under a
						// shared library path it goes to <build>\<library folder name>. Under a
						// shared project path it is re-rooted at the build path, and its project
						// list entry is swapped for the new path.
						if (HasFileListOverride)
						{
							sbuildedfilepath = sc.getFile().FullName.Replace(_editor.SketchPath, this.BuildPath);
							if (sbuildedfilepath.ToLower().IndexOf(BuildPath.ToLower()) != 0)
							{
								sbuildedfilepath = Path.Combine(this.BuildPath, sc.getFile().Name);

								if (boardPreferences.@get("vm.runtime.compiler.shared_library_paths") != "")
								{
									string[] sharedLibs = boardPreferences.@get("vm.runtime.compiler.shared_library_paths").Split(";".ToCharArray());
									foreach (string slib in sharedLibs)
									{
										if (sc.getFile().DirectoryName.IndexOf(slib) == 0)
										{
											DirectoryInfo libPath = new DirectoryInfo(slib);
											sbuildedfilepath = sc.getFile().FullName.Replace(slib, buildPath + Path.DirectorySeparatorChar + libPath.Name);

											sc.BuildFullName = sbuildedfilepath;
											sc.LibraryPath = slib;
											sc.IsLibrary = true;
											break;
										}
									}
								}
								if (!sc.IsLibrary)
								{
									if (boardPreferences.@get("vm.runtime.compiler.shared_project_paths") != "")
									{
										string[] sharedLibs = boardPreferences.@get("vm.runtime.compiler.shared_project_paths").Split(";".ToCharArray());
										foreach (string slib in sharedLibs)
										{
											if (sc.getFile().FullName.IndexOf(slib) == 0)
											{
												sbuildedfilepath = sc.getFile().FullName.Replace(slib, buildPath);
												sc.BuildFullName = sbuildedfilepath;

												if (_fileListOverrides.Contains(sc.getFile().FullName))
													_fileListOverrides.Remove(sc.getFile().FullName);
												if (!_fileListOverrides.Contains(sbuildedfilepath))
													_fileListOverrides.Add(sbuildedfilepath);
												break;
											}
										}
									}
								}
							}


							FileInfo newFile = new FileInfo(sbuildedfilepath);
							dataPath = newFile.Directory.FullName;
							
							Editor.RefreshDisplay();
							if (!(newFile.Directory.Exists))
								newFile.Directory.Create();
						}

						// The destination is the chosen folder plus the code's file name; without
						// a project file list, that folder is buildPath itself.
						newPath= dataPath + Path.DirectorySeparatorChar+ file;
							sourceCode = sc.getProgram();
							
							// When IsGdb is not "0", or IncludeDebug is "0" or "1", C, C++, header
							// and .ino files without a leading #line get one that points at the
							// original file. The file named by build.opt.name is left alone.
							if (ProgramSettings!=null )
							{
							if( _ProgramSettings.GetCompileProperty("IsGdb") != "0" || _ProgramSettings.GetCompileProperty("IncludeDebug")=="0" || _ProgramSettings.GetCompileProperty("IncludeDebug")== "1")
							{
								if(sc.getExtension().ToLower()==".ino" || sc.getExtension().ToLower()==".cpp" || sc.getExtension().ToLower()==".c" || sc.getExtension().ToLower()==".h" )
								{
									if(!sourceCode.StartsWith("#line") && boardPreferences.@get("build.opt.name")!=sc.FileName)
									{
										sourceCode=string.Format("#line 1 \"{0}\"",sc.FileFullName.Replace("\\","\\\\"))+" \n"+sourceCode;
									}
								}
							}
							}
							

							// Line endings are normalised: CRLF becomes space-LF, and a backslash
							// before CRLF becomes backslash-LF-space, so a line continuation still
							// ends its line.
							sourceCode=sourceCode.Replace("\\\r\n" , "\\\n ").Replace("\r\n", " \n");

							bool reallyWriteFile=true;
							
							try
							{
							// The existing build copy is normalised the same way. If the results
							// are equal, the write is skipped and the file's timestamp stays
							// untouched; an unreadable or missing copy is simply written.
							if(File.ReadAllText(newPath,sc.Encoding).Replace("\\\r\n" , "\\\n ").Replace("\r\n", " \n")==sourceCode)
								reallyWriteFile=false;
							}catch{}

							if(reallyWriteFile)
							{
								// the file may be read only, unset to allow the write
								try
								{
									// A read-only build copy is made writable before it is
									// overwritten.
									File.SetAttributes(newPath,FileAttributes.Normal);
								} catch (Exception ero) {}

								File.WriteAllText(newPath,sourceCode,sc.Encoding);
							}
						} catch (Exception e) {
							// A failure on any file aborts preprocess, with the file name attached
							// to the exception.
							throw new Exception("Problem moving " + file + " to the build folder" , e);
						}
					} else if (sc.isExtension(".pde") || sc.isExtension(".ino") ) {
						if(!ProjectHasProjectNameCppOverrideSource)
							sc.addPreprocOffset(headerOffset);
				}
			}
		 }

		 /// <summary>
		 /// Source folders of the local libraries for the board's architectures. A library that
		 /// cannot be resolved is reported and adds nothing. Returns an empty list before
		 /// preprocess has run.
		 /// </summary>
		 public List<string> getIncludePathListOfLocalLibraries()
		 {
		 	if(localLibs==null)
		 		return new List<string>();
		 	
		 	List<string> lOut = new List<string>();
		 	foreach(SketchLibrary l in localLibs.Values)
		 	{
		 		try{
		 		var srcs = l.getSrcFolders(Editor.getBoardPreferences().TargetPlatform.architectures);
					if(srcs==null)
					{
						Editor.PostBuilderMessage(string.Format("\r\nUnable to resolve platform '{1}' against library {0} ",l.folder.FullName,Editor.getBoardPreferences().TargetPlatform.Name));
					}else{
		 		foreach(var src in srcs)
		 		{
					lOut.Add(src.FullName);

		 		}
					}
		 		}catch(Exception e)
		 		{
					try
					{
						Editor.PostBuilderMessage(string.Format("Unknown error resoling the {0} library for architecture '{1}': {2}",l.name,Editor.getBoardPreferences().TargetPlatform.Name,e.Message));
					}catch{}
		 		}
		 	}
		 	return lOut;
		 }

		 public SketchLibraryListUnSorted getLocalLibraries()
		 {
		 	return localLibs;
		 }


		/// <summary>
		/// Turns a compile recipe into a preprocessor recipe: it adds the macros flags and sends
		/// output to the preprocessed file. Example: "{compiler.cpp.flags} -o {object_file}"
		/// becomes "{compiler.cpp.flags} {preproc.macros.flags} -o {preprocessed_file_path}".
		/// </summary>
		internal string GeneratePreprocPatternFromCompile(string compilePattern)
		{
			var intellisense = compilePattern
				.Replace(@"{compiler.cpp.flags}", @"{compiler.cpp.flags} {preproc.macros.flags}")
				.Replace(@"{object_file}", @"{preprocessed_file_path}");
			return intellisense;

		}

		/// <summary>
		/// Same rewrite as GeneratePreprocPatternFromCompile, but adds the defines flags instead.
		/// </summary>
		internal string GeneratePreprocDefinesPatternFromCompile(string compilePattern)
		{
			var intellisense = compilePattern
				.Replace(@"{compiler.cpp.flags}", @"{compiler.cpp.flags} {preproc.defines.flags}")
				.Replace(@"{object_file}", @"{preprocessed_file_path}");
			return intellisense;

		}
		/// <summary>
		/// ctags prototype discovery needs include discovery to be on and vm.ctags not to be
		/// "false".
		/// </summary>
		internal bool UseGccCtagsPrototypesDiscoveryParser()
		{
			if(!UseGccIncludeDiscoveryParser())
				return false;

			if(boardPreferences.@get("vm.ctags")=="false")
				return false;

			return true; 
		}

		/// <summary>
		/// Reports whether include auto-discovery is on. As side effects, it merges hardware folder
		/// preferences into the board, ignoring errors. It also creates recipe.preproc.macros from
		/// the compile recipe when the board has a compile recipe and macro flags but no macro
		/// recipe.
		/// </summary>
		internal bool UseGccIncludeDiscoveryParser()
		{
			var bOut=false;

			try
			{
				boardPreferences.Mcuapp.appendHardwareFolderPrefs(boardPreferences);
			}catch{}
			if (boardPreferences.@get("recipe.cpp.o.pattern") != "" && boardPreferences.@get("preproc.macros.flags") != "")
			{
				if(boardPreferences.@get("recipe.preproc.macros")==""  )
					boardPreferences.put("recipe.preproc.macros",GeneratePreprocPatternFromCompile(boardPreferences.@get("recipe.cpp.o.pattern")));
			}
			if(boardPreferences.@get("vm.runtime.compiler.auto_discover_includes")=="true")
				bOut=true;

			return bOut;
		}

		/// <summary>
		/// True only when vm.runtime.compiler.auto_discover_includes_only_when_adding_libraries is
		/// "true".
		/// </summary>
		private bool allowDeepSearchOnlyIfLibsAdded
		{
			get
			{
				if(boardPreferences.@get("vm.runtime.compiler.auto_discover_includes_only_when_adding_libraries")=="true")
					return true;

				return false;
			}
		}

		/// <summary>
		/// These are #included LibraryNames only
		/// </summary>
		/// <returns></returns>
		public SketchLibraryListUnSorted getImportedNamedLibraries()
		{
			SketchLibraryListUnSorted iLibs;

			if(currentPlatform.GetImportedNamedLibsOfSketch()==null)
				iLibs = new SketchLibraryListUnSorted();
				else
			iLibs=currentPlatform.GetImportedNamedLibsOfSketch();
			
			if(!UseGccIncludeDiscoveryParser())
			{
				if (boardPreferences.@get("vm.runtime.compiler.shared_library_paths")!="")
				{
					
					
					List<string> sharedLibs=null;

					  sharedLibs = boardPreferences.@get("vm.runtime.compiler.shared_library_paths").Split(";".ToCharArray()).ToList();
					foreach(string path in sharedLibs)
					{
						if(string.IsNullOrEmpty(path))
							continue;
						try{
							SketchLibrary sl = SketchLibrary.create(new DirectoryInfo(path));
							importedLibraries.Add(path.ToLower(),sl);
						localLibs.Add(path.ToLower(), sl);
						}catch{}
					}
				}

				if (localLibs != null)
				{
					if (localLibs.Count > 0)
					{
						foreach (SketchLibrary sl in localLibs.Values)
						{
							if (sl != null)
								iLibs.Add(sl);
						}
					}
				}
			}
			return iLibs;
		}

		 /// <summary>
		 /// Returns the current import list, which is null until preprocess or setImportLibraries
		 /// supplies one.
		 /// </summary>
		 public SketchLibraryListUnSorted getImportedLibraries()
		 {
			if(ProgramSettings!=null)
			{
				if(ProgramSettings.GetCompileProperty("IncludeDebug")=="1")
				{
				}
			}
		 	return importedLibraries;
		 }

		 /// <summary>
		 /// Replaces the import list; preprocess keeps this list when GccE_Prototypes is set.
		 /// </summary>
		 internal void setImportLibraries(SketchLibraryListUnSorted skl)
		 {
		 	importedLibraries = skl;
		 }


		
		 public virtual int CodeCount {
			get { return codeCount;}
		}


	public virtual RunnerException placeException(String message)
	{

		message= message.Replace("`","").Replace("'","");
		RunnerException rex;

		var  dotJavaFilename="";
		 var dotJavaLine = -1;
		 int dotJavaColumn = -1;
		 var position = 0;

		// Include-chain lines are turned into file:line form: "In file included from C:\a\b.h:3,"
		// becomes "C:\a\b.h:3:In file included from ".
		var errorStartsWith= new string[]{"                 from ","In file included from "};

		foreach (var s in errorStartsWith)
		{
			
			if(message.IndexOf(s)==0)
			{
				message=message.Replace("*:\\",":\\");
					message=message.Replace(s,"");
				if(message.EndsWith(","))
				{
					message=message.Substring(0,message.Length-1);
				}

				if(! message.EndsWith(":"))
				 	message+=":";

				message += s;
			}
		}

		// Driver errors that name an object file get a fake line so they parse as
		// file:line:column: "avr-g++: Blink.cpp.o: missing" becomes "Blink.cpp:1:-1: missing".
		if(message.IndexOf("avr-gcc: ")==0 || message.IndexOf("avr-g++: ")==0)
		{
		message=message.Substring(message.IndexOf(":")+2);

			message= message.Replace(".cpp.o", ".cpp:1:-1");
			message= message.Replace(".c.o", ".c:1:-1");
			message= message.Replace(".s.o", ".s:1:-1");
		}

		string[] parts = message.Split(":".ToCharArray());
		var partsCount = parts.Length;
		// A trailing empty part, left by a line ending in a colon, is not counted.
		if (parts.Length > 1 && parts[parts.Length - 1] == "")
		{
			partsCount = parts.Length - 1;
		}
		
		// clean up:
		// Errors thrown as:
		// file:linenumber: messagetext
		// so error string is split on ":", and the parts are remade together

		var bIsError=false;
		var bIsWarning=false;
		if (partsCount > 1)
		{
			// A single-character first part is a drive letter, so it is joined back onto the path
			// and parsing starts one part later.
			if(parts[0].Length==1)
			{ //maybe we ack drive letter when turning into msg text
				parts[1]=parts[0]+":"+parts[1];
				position++;
			}
			else
			{
				if(partsCount >2)
				{
					// A line that starts with error or warning sets the message type. Outside
					// verbose mode, a drive letter after it is rejoined and parsing skips two
					// parts.
					if(parts[0].Trim().ToLower().IndexOf("error")==0 ||parts[0].Trim().ToLower().IndexOf("warning")==0)
					{
						if(parts[0].Trim().ToLower().IndexOf("error")==0)
							bIsError=true;
						if(parts[0].Trim().ToLower().IndexOf("warning")==0)
							bIsWarning=true;
						
						if(! _editor.VerboseMessages)
						{
							if(parts[1].Trim().Length==1)
							{ //maybe we ack drive letter when turning into msg text
							parts[2]=parts[1].Trim()+":"+parts[2].Trim();
							position+=2;
							}
						}
					}
				}
			}
		}

	// The message text starts at the last counted part, or at the fourth part when there are six
	// or more parts; numeric parts are left out of it.
	var iMessageStart=partsCount -1;
	if(parts.Length>=6)
		iMessageStart=3;
		
		var sb = "";
		for (var ix = iMessageStart; ix < parts.Length; ix++) {
			var convert = parts[ix];
			var parsedInt = 0;
			if (int.TryParse(convert, out parsedInt)) {
				// nada
			} else {

				if(convert.ToLower()=="error")
				{
					bIsError=true;
				}

				if(convert.ToLower()=="warning")
				{
					bIsWarning=true;
				}

				sb += convert + " ";
			}
		}

		//ok so let look for something like "file:linenumber:message"
		if (partsCount > 1 + position) {
			// Reads the file, then the line and column if they parse as integers; a line that does
			// not parse leaves -1.
			dotJavaFilename = parts[position];


			if (parts.Length > 2 + position) {
				if (int.TryParse(parts[1 + position], out dotJavaLine)) {
					
					if (partsCount > 3+ position) {
						if (!int.TryParse(parts[2+ position], out dotJavaColumn))
							dotJavaColumn = -1;
					}
				} else {
					dotJavaLine = -1;
				}
			}
		}

		{
		// Without a line or column, the whole message minus the file name becomes the text.
		if (dotJavaLine == -1 && dotJavaColumn == -1 && partsCount > 2  && dotJavaFilename!="" )
				{
					sb= message.Replace(dotJavaFilename,"");
				}
			}

		rex=placeException(sb.Trim(), dotJavaFilename, dotJavaLine, dotJavaColumn);
		rex.originalLineIndex=	dotJavaLine;

		// Lines that begin an error block are preceded by a blank compiler message.
		if ((message.ToLower().IndexOf("in function") > -1) ||
			(message.ToLower().IndexOf("in file included from") > -1) ||
			(message.ToLower().IndexOf("error:") > -1 ) ||
			(message.ToLower().IndexOf(":warning:") > -1)) {

			// Visual blank line when errors occur
			Editor.PostCompilerMessage(" ");
		}

		// The second-to-last part, if it is not a number, becomes the message type. It is replaced
		// by "?" when that word already appears in the text, and an error or warning flag found
		// earlier takes precedence.
		if(partsCount>2)
		{
			var parsedInt = 0;
			if (!int.TryParse(parts[partsCount-2], out parsedInt))
			{
				rex.MessageType=parts[partsCount-2].Trim();
				if (sb.IndexOf(rex.MessageType) > -1)
					rex.MessageType ="?";
			}
		}
		try{
		    if(bIsError)
				rex.MessageType="Error";
			if(bIsWarning)
				rex.MessageType="Warning";
		}catch{}

		return rex;
		}

		public virtual RunnerException placeException(String message, String dotJavaFilename, int dotJavaLine) 
		{
			return placeException(message,dotJavaFilename,dotJavaLine,-1);
		}

		/// <summary>
		/// Maps a file and line from compiler output to a project file. A non-sketch source matched
		/// by file name gets its index and the line minus its debug prefix lines. Any other file
		/// except the combined name.cpp keeps its line, with the build path swapped for the project
		/// folder. Lines in the combined file are traced back to the .ino/.pde they came from.
		/// </summary>
		public virtual RunnerException placeException(String message, String dotJavaFilename, int dotJavaLine,int columnIndex) 
		{
		    // keep this since some errors WILL reference the combined .cpp file itself
		int offender = 0;
			for(int iCodeIndex=0;iCodeIndex<CodeCount;iCodeIndex++)
			{
				var sc = code.Values[iCodeIndex];

				if (sc.isExtension(".pde") || sc.isExtension(".ino"))
				{

				}
				else
				{
					// Matching uses the trailing file name after a slash or backslash, so the
					// first code entry with that name wins.
					if(dotJavaFilename.EndsWith(@"\"+ sc.getFileName() )|| dotJavaFilename.EndsWith("/"+ sc.getFileName() ) )
					{
						offender = iCodeIndex;
						dotJavaLine = dotJavaLine - sc.dbg_preprog_line_count;

						return new RunnerException(message, offender, dotJavaLine - 0, columnIndex);
					}
				}
			}
			

			var inBuiltDbg_CodeIno_Name = _editor.boardPreferences.@get("vm.sketch_ino_cpp_name");
		if (dotJavaFilename != inBuiltDbg_CodeIno_Name && //catch gcc src link errors
			  !dotJavaFilename.EndsWith(@"\" + inBuiltDbg_CodeIno_Name) &&
				 !dotJavaFilename.EndsWith("/" + inBuiltDbg_CodeIno_Name) && 
				 !dotJavaFilename.EndsWith(@"/" + inBuiltDbg_CodeIno_Name + ".o")  )  {
				// The error is with a source file... keep the same line numbers!
			     dotJavaFilename = dotJavaFilename.Replace(this.BuildPath, primaryFile.DirectoryName);


				return new RunnerException(message, dotJavaFilename, dotJavaLine, columnIndex, false);
			} else
			{
			// An "In function '...'" message without a line is placed on the first .ino/.pde line
			// that contains the text up to the next quote, counting lines from 1.
			if(dotJavaLine==-1 && (message.IndexOf(@": In function '") > -1 ||  message.IndexOf(@": In function `") > -1)) 
			{
				//some errors have no line numbers, but specify the function that the error occurs in
				
				var s = message.Replace(": In function '","");
				s = s.Replace(": In function `", "");
				int ind= s.IndexOf("'");
				if(ind>0)
				{
				s = s.Substring(0,ind);
				
				offender=0;
				
				for(int n=0;n<CodeCount;n++)
				{
					var sc=code.Values[n];
					if (sc.getFile().Extension == ".pde" ||  sc.getFile().Extension == ".ino" )
					{
						
						var foundAt=sc.getProgram().IndexOf(s);
						if(foundAt>-1)
						{	
							var lines=sc.getProgram().Split("\n".ToCharArray());
							for(var x=0;x<lines.Length;x++)
							{
								var sline=lines[x];
								if(sline.IndexOf(s)>-1)
								{
									offender=n;
									dotJavaLine = x+1;
									return new RunnerException(message, offender, dotJavaLine, columnIndex,false);
								}
							}
						}
					}

				}
			  }
			}
				offender=0;
				int lineIndex=-1;
				for(int n=0;n<CodeCount;n++)
				{
					var sc=code.Values[n];
					if (sc.getFile().Extension == ".pde" ||  sc.getFile().Extension == ".ino" )
					{
						
					if(dotJavaLine>=
						
					(sc.PreprocOffset + 
						(pdePreProcessor.headerCount + 
							pdePreProcessor.nPrototypeLines)+sc.dbg_preprog_line_count)
						
						)
					{
						offender=n;
						if(dotJavaLine>pdePreProcessor.headerCount+pdePreProcessor.nPrototypeLines+sc.dbg_preprog_line_count)
							lineIndex = dotJavaLine - 
								(pdePreProcessor.nPrototypeLines + sc.PreprocOffset+sc.dbg_preprog_line_count) + 1;
						else
							lineIndex = dotJavaLine;
						dotJavaFilename = sc.getFile().FullName;
					}
						}
					}
				if (offender== -1)
					throw new Exception("Unable to match error to locate in-built code.ino");
				
				return new RunnerException(message, offender, lineIndex, columnIndex, false,dotJavaFilename);
			}
		}


	 /// <summary>
	 /// Returns the libraries named in lib_names.txt in the build's .vmpreproc folder. Returns null
	 /// when that file does not exist, and an empty list if reading fails.
	 /// </summary>
	 public SketchLibraryListUnSorted LoadSavedIntellisenseLibrariesFromLastBuild()
		 {
		 SketchLibraryListUnSorted lOut = new SketchLibraryListUnSorted();
try	 {
			 {

				string vmpreproc = Path.Combine(BuildPath, ".vmpreproc");
			
				string includespath = Path.Combine(vmpreproc, "lib_names.txt");
				if (!(File.Exists(includespath)))
				
				
					return null; //we dont write that file if there is only one file


				var lines=
					File.ReadAllLines(includespath);
				
				return boardPreferences.TargetPlatform.GetLibraryListOfLibraryNames(new  List<string>(lines));
			}
		 }
		 catch
		 {}
		 return lOut;
		 }

		 

		 /// <summary>
		 /// Returns the includes_paths.txt lines from the last build. When
		 /// ide.vm_intellisense.use_d_paths is "true" and the dependency-based list has lines, that
		 /// list is returned instead. Returns null when the files are missing or unreadable.
		 /// </summary>
		 internal string[] LoadSavedIntellisenseIncludes()
		 {

	 try	 {
			 {
				 string vmpreproc = Path.Combine(BuildPath, ".vmpreproc");
				 if(!Directory.Exists(vmpreproc))
				 return null; //we dont write that file if there is only one file

				string includespath = Path.Combine(vmpreproc, "includes_paths.txt");
				if (!(File.Exists(includespath)))
					return null; //we dont write that file if there is only one file

				var lines=
					File.ReadAllLines(includespath);
				if(boardPreferences.@get("ide.vm_intellisense.use_d_paths")=="true")
				{
					var sd= Path.Combine(vmpreproc, "dep_includes_paths.txt");
					if(File.Exists(sd))
					{
						var linesd=
							File.ReadAllLines(sd);
						if(linesd.Length>0)
						{
							lines=linesd;
						}
					}
				}
				return lines;
			}
		 }
		 catch
		 {
			 return null;
		 }
		 }


		 /// <summary>
		 /// Records the imported library names and their header file names. Then it rewrites
		 /// includes_paths.txt only when the list differs, and sets IncludePathsHaveChanged.
		 /// Example: stored lines a and b against a new list a, b both join to "a;b", so nothing is
		 /// written. All write errors are ignored.
		 /// </summary>
		 internal void SaveIntellisenseIncludes(List<string> includePaths)
		 {
			 string vmpreproc = Path.Combine(BuildPath, ".vmpreproc");
				
			 if(!Directory.Exists(vmpreproc))
			 	Directory.CreateDirectory(vmpreproc);

				// this is used by the ide for the final build
			 try
			 {
				 if (getImportedLibraries() != null)
				 {
				 	var sw=new StringWriter();
				 	var sw2=new StringWriter();
					foreach (SketchLibrary sl in getImportedLibraries().Values)
					{
						sw.WriteLine(sl.getName());
						// Lists only files directly in each library's source folder whose
						// extension starts with .h.
						foreach (var fl in sl.srcFolder.GetFiles())
						{
							if(fl.Extension.ToLower().StartsWith(".h"))
							{
								sw2.WriteLine(fl.Name);
							}
						}
					}

					var lib_name = Path.Combine(vmpreproc, "lib_names.txt");
					MicroIO.FileHelper.WriteAllText(lib_name,sw.ToString());
					var lib_headers = Path.Combine(vmpreproc, "lib_headers.txt");
					
					MicroIO.FileHelper.WriteAllText(lib_headers,sw2.ToString());

					
				}
			} catch { }


			try
			{
						var sIncPaths=Path.Combine(vmpreproc, "includes_paths.txt"); 
							
						string[] aExisting=null;
					if (File.Exists(sIncPaths))
					aExisting=File.ReadAllLines(sIncPaths);
				
					bool bSavePaths=false;

					if (aExisting == null)
						bSavePaths = true;
					else
						if (string.Join(";",aExisting) != string.Join(";",includePaths))
							bSavePaths = true;
						else
							bSavePaths = false;

					if (bSavePaths)
					{
					
					MicroIO.FileHelper.WriteAllLines(sIncPaths,includePaths.ToArray());
						IncludePathsHaveChanged = true;

					}
			}
			catch{}

		 }

		 /// <summary>
		 /// Writes gcc's defines output into .vmpreproc; that folder must already exist.
		 /// </summary>
		 internal void SavePreprocDefines(string sDefinesCode)
		 {
			string vmpreproc = Path.Combine(BuildPath, ".vmpreproc");
				
			var sFile=Path.Combine(vmpreproc, "gcc-e-defines.h"); 
			MicroIO.FileHelper.WriteAllText(sFile,sDefinesCode);
		 }

		 /// <summary>
		 /// Saves the unique include folders taken from dependency files, using the same change
		 /// check as SaveIntellisenseIncludes. When the list changes, it also writes the header
		 /// file list and a text of #include "name" lines, one per header, using the file name
		 /// only.
		 /// </summary>
		 internal void SaveIntellisenseIncludesFromDepedency(SketchCompilerDepFileSplitter.CompilerFilePathList cpInfo)
		 {
			string vmpreproc = Path.Combine(BuildPath, ".vmpreproc");
			
		List<string> includePathsDP=cpInfo.UniquePathList;
			 
			if(!Directory.Exists(vmpreproc))
			 	Directory.CreateDirectory(vmpreproc);

			 try
			 {
					var files=Path.Combine(vmpreproc, "dep_includes_paths.txt"); 
							
						string[] aExisting=null;
						if (File.Exists(files))
						aExisting=File.ReadAllLines(files);
				
					bool bSavePaths=false;

					if (aExisting == null)
						bSavePaths = true;
					else
						if (string.Join(";",aExisting) != string.Join(";",includePathsDP))
							bSavePaths = true;
						else
							bSavePaths = false;

					if (bSavePaths)
					{
					File.WriteAllLines(files,cpInfo.UniquePathList);
					IncludePathsHaveChanged=true;

					var dincludes=Path.Combine(vmpreproc, "dep_includes_headers.txt"); 
					File.WriteAllLines(dincludes,cpInfo.FileNames);
					var inctext=new StringWriter();
					foreach(var s in cpInfo.FileNames)
					{
						inctext.WriteLine("#include \"{0}\"",Path.GetFileName(s));
					}
					var dincludes2=Path.Combine(vmpreproc, "dep_include_header_files.txt"); 
					File.WriteAllText(dincludes2,inctext.ToString());

					}
			}
			catch{}
		 }
		 
		/**
		 * Gets all the sketch code.  Useful for ctags operations
		 */
		 public virtual SortedList<string,SketchCode> getCode() {
			return code;
		}

		 
		/**
		 * Get access to a specific piece of code.  Useful for tracking
		 * line number information when errors occur.
		 */
		 public virtual SketchCode getCode(int index) {
			return code.Values[index];
		}
		 

		/**
		 * Get the index number for a particular file in a sketch.  This is used
		 * when figuring out which tab to isolate when displaying error line
		 * numbers. If the sketch has three tabs, this will return 1 for the
		 * second tab, etc. If it's not a valid file, it'll return -1.
		 */
		 public virtual int getCodeIndex(SketchCode who) {
			for (int i = 0; i < codeCount; i++) {
				// Comparison is by reference, so only the same SketchCode instance is found.
				if (who == code.Values[i]) {
					return i;

				}
			}
			return -1;
		}


		 /// <summary>
		 /// Runs the full build, including copying and writing sources, through _build(bool).
		 /// </summary>
		 public  bool build(bool verbose) {
			 return _build(true);
		 }
		 /// <summary>
		 /// Uses the same build folder in preprocess-only mode: project sources are not copied and
		 /// the other sources are not written. Only the combined sketch and library resolution run.
		 /// </summary>
		 public  bool buildForIntellisenseOnly(bool verbose)
		 {
			 bool PreProcessOnly = true;
			return _build(BuildFolder.FullName,verbose,PreProcessOnly);

		 }
		 
		 /// <summary>
		 /// Removes a &lt;name&gt;.cpp.interim file from the recorded build.path, builds, then
		 /// stores in board properties the build paths, the preprocessor counts and a per-file line
		 /// map. Example: files of 10 and 5 lines get linestart 0 and lineend 10, then linestart 10
		 /// and lineend 15. Line counts come from splitting on \n, so text ending with a newline
		 /// counts one extra line.
		 /// </summary>
		 public  bool _build(bool verbose) {

			
			bool PreProcessOnly=false;
			bool bOK=false;
			

			if(System.IO.File.Exists(System.IO.Path.Combine(boardPreferences.@get("build.path") ,boardPreferences.@get("vm.sketch_ino_cpp_name") +".interim") ))
			{
				System.IO.File.Delete(System.IO.Path.Combine(boardPreferences.@get("build.path") ,boardPreferences.@get("vm.sketch_ino_cpp_name") +".interim"));
			}
			bOK=	_build(BuildFolder.FullName,verbose,PreProcessOnly);

			boardPreferences.put("build.source.path",Path.GetDirectoryName(_editor.SketchFullName));
			boardPreferences.put("build.path",BuildPath);
			boardPreferences.put("PreProcessor.HeaderCount",pdePreProcessor.headerCount.ToString());
			boardPreferences.put("PreProcessor.PrototypeCount",pdePreProcessor.nPrototypeLines.ToString());
			
		
			
			int Index=0;
			int TotalLines=0;
			foreach(SketchCode sc in CodeList.Values)
			{
				var fileIndex=string.Format("vm.last.preproc.file.{0}.",Index.ToString());
				int lineCount=sc.getProgram().Split("\n".ToCharArray()).Length;
				boardPreferences.put(fileIndex+"file",sc.FileName);
				boardPreferences.put(fileIndex+"offset",sc.PreprocOffset);
				boardPreferences.put(fileIndex+"length",sc.getProgram().Length);
				boardPreferences.put(fileIndex+"linecount",lineCount);
				boardPreferences.put(fileIndex+"linestart",TotalLines);
				boardPreferences.put(fileIndex+"lineend",lineCount+TotalLines);
				boardPreferences.put(fileIndex+"prefix_lines",sc.dbg_preprog_line_count);
				TotalLines+=lineCount ;
				Index++;
			}

			return bOK;
		 }


		 
		 /// <summary>
		 /// Sets the build path and rejects one equal to the project folder. Outside
		 /// preprocess-only mode, it copies project C/C++ sources and headers from all subfolders
		 /// into the same relative place in the build folder. Hidden files and files in __vm or
		 /// _micro-api folders are skipped. Then it preprocesses.
		 /// </summary>
		 public bool _build(string lbuildPath,bool verbose,bool PreProcessOnly) {
			
			 
			BuildPath = lbuildPath;
			
				//couldn't delete this directory.
				if(primaryFile.DirectoryName.ToLower()==BuildPath.ToLower())
				{
					throw new Exception("Project path and build path must be different.  Build path must be a temp folder!!");
				}

			if(!PreProcessOnly)
			{
				string resourcePath = primaryFile.DirectoryName;

			string[] extensions = new string[] { ".h", ".hh", ".hpp", ".c", ".cpp" };


			var fiarrLibFiles = primaryFile.Directory.GetFiles("*.*", SearchOption.AllDirectories);
			foreach (var fiLib in fiarrLibFiles)
			{
				if (fiLib.Name.StartsWith("."))
					continue;
				if (fiLib.DirectoryName.StartsWith("."))
					continue;

				if (!extensions.Contains(fiLib.Extension.ToLower()))
					continue;

				if (fiLib.FullName.Contains("\\__vm\\"))
					continue;
				if (fiLib.FullName.Contains("\\_micro-api\\"))
					continue;
				if (fiLib.FullName.Contains("\\_micro-api-readonly\\"))
					continue;
							


				string sourceFolderName = fiLib.DirectoryName;

				string strDir = fiLib.FullName.Replace(resourcePath, BuildPath);
				
				// Meeting a source inside the build folder itself stops the whole copy loop.
				if(sourceFolderName == BuildPath.TrimEnd("\\".ToCharArray()))
					break;
				
				try {
					try
					{
						if(File.Exists(strDir))
						{
							var bOwnEncodingOK=boardPreferences.getBool("vm.compiler.use_file_own_encoding");
							var sSrcRaw = MicroIO.FileHelper.ReadAllText(fiLib.FullName, bOwnEncodingOK).Replace("\r\n", " \n");

							string sLine="";
			
							if (fiLib.Extension.ToLower() == ".ino" || fiLib.Extension.ToLower() == ".cpp" || fiLib.Extension.ToLower() == ".c" || fiLib.Extension.ToLower() == ".h")
							{
								sLine = String.Format("#line 1 \"{0}\" \n", fiLib.FullName.Replace("\\", "\\\\"));
							}
							var sRaw = sLine + sSrcRaw;

							var cpyFileData = MicroIO.FileHelper.ReadAllText(strDir, bOwnEncodingOK).Replace("\r\n", " \n");

							// A build copy equal to the source, with or without the added #line
							// header, is left alone.
							if ((cpyFileData == sSrcRaw)  || (cpyFileData == sRaw))
							{
								//everything is the same, no point looking deeper.
								continue;
							}
						}
					}catch{}

					

						if (!(Directory.Exists(Path.GetDirectoryName(strDir))))
							Directory.CreateDirectory(Path.GetDirectoryName(strDir));

						File.Copy(fiLib.FullName, strDir, true);
						
						
						try
						{
						
						// The copy gets the current time as its last write time and normal
						// attributes; failures are ignored.
						File.SetLastWriteTime(strDir,DateTime.Now);
							File.SetAttributes(strDir, FileAttributes.Normal);
						}
						catch{}

				} catch {
				}
			}
			}
			preprocess(lbuildPath, PreProcessOnly);

			return true;
		}

		 

		/**
		 * Cleanup temporary files used during a build/run.
		 */
		 public  void buildClean(bool cleanAll) {
			DirectoryInfo dir = new DirectoryInfo(BuildPath) ;
		if(dir.Exists) 
			{
			
			try{
				Directory.Delete(Path.Combine(BuildPath,".vmpreproc"), true);
			}catch{
				
				}
				try{
				Directory.Delete(Path.Combine(BuildPath,".vmintelli"), true);
				}catch{
				
				}
			string[] mask=new string[]{"*.cpp","*.c","*.s","*.h","*.hh","*.hhp","*.ipp",
				"*.hex","*.bin","*.map","*.elf","*.a"} ;
			foreach(string s in mask)
			
			{
				try
				{
				foreach(FileInfo fl in dir.GetFiles(s,SearchOption.AllDirectories))
				{
					var fil=new FileInfo(fl.FullName.Replace(fl.Extension,  fl.Extension +  ".o"));
					try{
					if(fil.Exists)
						fil.Delete();
					  }catch{}
					try{
					fil=new FileInfo(fl.FullName.Replace(fl.Extension,  fl.Extension +  ".d"));
						if(fil.Exists)
						fil.Delete();
					}catch{}
						try{
					fl.Delete();
						}catch{}
				}
				}
				catch
				{}
			}
			}
		}

	  /// <summary>
	  /// Sizes the ELF output with a new Sizer; a RunnerException from it is rethrown as a plain
	  /// Exception carrying its message.
	  /// </summary>
	  protected internal virtual String sizeELF(string buildPath,string suggestedClassName ,string args ,SketchEditor editor) 
{

	  var elfSizer = new Visual.Micro.TorneZaAPI.debug.Sizer(buildPath ,suggestedClassName, boardPreferences);
	  try
	  {
		  return elfSizer.computeSizeInfoELF(args,editor);

	  } catch (debug.RunnerException e) {
		  throw new Exception("Couldn't determine program size information: " + e.Message );
	  }

	 
}
		
		protected internal virtual string sizeHEX(string buildPath, string suggestedClassName, SketchEditor editor) 
		{
			var hexSizer = new debug.Sizer(buildPath, suggestedClassName, boardPreferences);
		try
		{
			return hexSizer.computeSizeInfoHEX(editor);

		} catch (debug.RunnerException e) {
			throw new Exception("Couldn't determine program size information: " + e.Message );
		}

		
	}



	  /// <summary>
	  /// Asked from the editor on every access, so a board change there is seen at once.
	  /// </summary>
	  protected internal virtual Board boardPreferences 
	  {
		  get
		  {
			return Editor.getBoardPreferences();
		  }
	  }

		/// <summary>
		/// Set by size(); null until it runs.
		/// </summary>
		public Visual.Micro.TorneZaAPI.debug.Sizer ProgramSize
		{
			get
			{
				return sizer;
			}
		}

		/// <summary>
		/// Describes data memory use against upload.maximum_data_size. It is empty when there is no
		/// data size, no valid maximum, or an error. Going over the maximum throws and keeps the
		/// text in MemoryToLargeError. Example: 1500 of 2048 bytes gives 73%.
		/// </summary>
		public string dataSizeInfo
		{
			get
			{
				 long maximum_data_size=0;
				 double dDivideData;
				try{
				if(ProgramSize.dataSize==0)
					return "";
				var sMaxDataSize=Editor.getBoardPreferences().@get("upload.maximum_data_size");
				long.TryParse(sMaxDataSize, out maximum_data_size);
				
					if (maximum_data_size==0)
						return "";

				dDivideData = ((double) ProgramSize.dataSize / (double)maximum_data_size) * 100;
				}
				catch
				{
				return "";
				}

				if (ProgramSize.dataSize > maximum_data_size)
				{
					MemoryToLargeError="Memory Usage Too High. The size is " + ProgramSize.dataSize + " bytes (of a " + maximum_data_size + " byte maximum).";
					throw new Exception(MemoryToLargeError);
				}

				string sMsg=string.Format("Minimum Memory Usage: {0} bytes ({2:0}% of a {1} byte maximum)",
						ProgramSize.dataSize, maximum_data_size, dDivideData);
			
					if(ProgramSize.eepromSize> 0)
						sMsg+=" (eeprom used=" + ProgramSize.eepromSize + " bytes)";
				return sMsg;
			}
		}
		/// <summary>
		/// Arduino became Intelligent an allowed Include path discovery so we must reset the intellisense engine if the paths changed
		/// </summary>
		public bool IncludePathsHaveChanged
		{
			get
			{
				return includePathsHaveChanged;
			}
			set
			{
				includePathsHaveChanged=value;
			}
		}

		public string ProjectBuildPathSuffix
		{
			get;
			private set;
		}


		public string SizeToLargeError
		{
			get;
			private set;
		}

		public string MemoryToLargeError
		{
			get;
			private set;
		}

		/// <summary>
		/// Expected encoding for sketch files; preprocess warns about files whose encoding differs.
		/// </summary>
		public Encoding InoFileEncoding
		{
			get;
			internal set;
		}
	   /// <summary>
	   /// Computes the program size, checks it against the board maximum and returns a usage line.
	   /// The maximum comes from upload.maximum_size, unless the build's partitions.csv has an app
	   /// row, whose size column then overrides it. Example: 1048576 bytes of a 1310720 maximum
	   /// reports 80%.
	   /// </summary>
	   protected internal virtual string size(string buildPath,  string suggestedClassName, SketchEditor editor)
		{
	   
			long iChangeInCode=0;
			int iMaxSizeOfSketch=0;
			string mSize=Editor.getBoardPreferences().@get("upload.maximum_size");
			int.TryParse(mSize, out iMaxSizeOfSketch);

			try
			{
				string s_partitions_working = Path.Combine(Editor.getBoardPreferences().@get("build.source.path"), "partitions.csv");
				string s_partitions_compiled = Path.Combine(Editor.getBoardPreferences().@get("build.path"), "partitions.csv");
				if (File.Exists(s_partitions_working) && File.Exists(s_partitions_compiled))
				{
					// The app size field accepts hex, M, K or plain decimal: 0x140000 is 1310720,
					// 1M is 1048576 and 640K is 655360. A parse error leaves the earlier maximum.
					var lines = File.ReadAllLines(s_partitions_compiled);
					foreach (var s in lines)
					{
						if (!s.Trim().StartsWith("#"))
						{
							var x = s.Split(",".ToCharArray());
							if (x[1].Trim()== "app")
							{
								var size = x[4].Trim();
								if (size.StartsWith("0x"))
								{
									iMaxSizeOfSketch = Convert.ToInt32(size, 16);
									break;
								}
								else if (size.EndsWith("M"))
								{
									var i = Convert.ToInt32(size.Trim('M'));
									i *= 1024;
									i *= 1024;
									iMaxSizeOfSketch = i;
									break;
								} else if (size.EndsWith("K"))
								{
									var i = Convert.ToInt32(size.Trim('K'));
									i *= 1024;
									iMaxSizeOfSketch = i;
									break;
								}
								else
								{
									var i = Convert.ToInt32(size);
									iMaxSizeOfSketch=i;
									break;
								}

							}
						}
					}

				}
			}
			catch{}


			
			
			sizer = new Visual.Micro.TorneZaAPI.debug.Sizer(buildPath, suggestedClassName, boardPreferences);
			// A board with an empty size recipe reports nothing. With a recipe, a failing size run
			// returns a short program line in verbose mode and rethrows otherwise.
			if( boardPreferences.ContainsKey("recipe.size.pattern"))
			{
				if(boardPreferences.@get("recipe.size.pattern")=="")
					return "";

				try
				{
					long status;
					
					iChangeInCode = sizer.computeSize(out  status,editor);
                }
                catch (Exception e)
				{
					if(Editor.VerboseMessages)
				{
						string sOut = null;
						var sCmd = "";
						sCmd = System.IO.Path.GetFileNameWithoutExtension(primaryFile.FullName) +" ";
						sOut = string.Format("Program : {0}", sCmd);
						sOut = "\r\n" + sOut;
						return sOut;
				}
					throw e;
				}
			}
			else
			{
				try
				{
					iChangeInCode = sizer.computeSize(editor);
				} catch (Visual.Micro.TorneZaAPI.debug.RunnerException e) {
					throw new Exception("Couldn't determine program size: " + e.Message);
				}
			}

			// Going over the maximum throws and keeps the text in SizeToLargeError.
			if (iChangeInCode > iMaxSizeOfSketch)
			{
				SizeToLargeError="Program too big. The size is " + iChangeInCode + " bytes (of a " + iMaxSizeOfSketch + " byte maximum). Ensure debugging is OFF and/or see http://www.arduino.cc/en/Guide/Troubleshooting#size for tips on reducing it.";
				throw new Exception(SizeToLargeError);
			}
				

			var dDivide = ((double) iChangeInCode / (double)iMaxSizeOfSketch) * 100;

			var sCmdx = "";
			if(Editor.VerboseMessages)
				sCmdx = System.IO.Path.GetFileNameWithoutExtension(primaryFile.FullName)+" ";

			var sOutx= string.Format("Program {3}size: {0} bytes (used {2:0}% of a {1} byte maximum)",
					iChangeInCode, iMaxSizeOfSketch, dDivide,sCmdx);
			if(Editor.VerboseMessages)
				sOutx = "\r\n" + sOutx;

			return sOutx;
		}

	}
}
