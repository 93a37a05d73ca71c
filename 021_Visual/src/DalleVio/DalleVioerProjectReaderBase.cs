/*
 * Holds what is known about a source project: a title and directory derived from the requested
 * path, a sorted list of source files, and sorted lists of shared projects and libraries that are
 * readers of this same type. The constructor creates every collection empty, so callers fill them
 * afterwards. IsSharedLibraryPath reads the path list to decide whether a file lies under a shared
 * library folder.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Windows.Forms;

namespace DalleVio
{
	public class DalleVioerProjectReaderBase
	{
		private string original_request_file_path;
		public string ProjectTitle = "Unknown Project";
		public string ProjDir;

		private SortedList<string,  string> _sourceFileNameList;
		public SortedList<string, string> SourceFileNameList {
			get 		{		return _sourceFileNameList;			}
			set 		{		_sourceFileNameList = value;		}
		}
		public static string[] validSourceExtensions = new[]
		{
			".ino", ".pde",
			".cpp", ".c", ".h", ".hh", ".hpp",
			".s", ".S"
		};

		public DalleVioerProjectReaderBase(string fileOrFolder)
		{
			original_request_file_path = fileOrFolder;
			// Example: "C:\x\Blink.ino" gives ProjectTitle "Project: Blink.ino" and ProjDir
			// "C:\x".
			this.ProjectTitle = string.Format("Project: {0}", Path.GetFileName(fileOrFolder));
			this.ProjDir= Path.GetDirectoryName(fileOrFolder);
			this.SourceFileNameList = new SortedList<string, string>();
			_sharedProjects= new SortedList<string, DalleVioerProjectReaderBase>();
			_sharedLibraries = new SortedList<string, DalleVioerProjectReaderBase>();
			this._sharedLibrariesPathList= new List<string>();

		}
		#region Shared Projects

		private SortedList<string, DalleVioerProjectReaderBase> _sharedProjects;
		private SortedList<string, DalleVioerProjectReaderBase> _sharedLibraries;
		private List<string> _sharedLibrariesPathList;
		public SortedList<string, DalleVioerProjectReaderBase> SharedProjects {
			get {
				return _sharedProjects;
			}
			set {
				_sharedProjects = value;
			}
		}
		public SortedList<string, DalleVioerProjectReaderBase> SharedLibraries {
			get {
				return _sharedLibraries;
			}
			set {
				_sharedLibraries = value;
			}
		}
		public List<string> SharedLibrariesPathList {
			get {
				return _sharedLibrariesPathList;
			}
			set {
				_sharedLibrariesPathList= value;
			}
		}
		public bool IsSharedLibraryPath(string tmpPath)
		{
			var dirName=Path.GetDirectoryName(tmpPath);
			// When the path list is empty, the loop does not run and the method returns false.
			foreach (var item in SharedLibrariesPathList)
			{
				// Only the tested path is lowercased, so a stored entry must itself be lowercase
				// to match. Example: "C:\Libs\A.h" becomes "c:\libs\a.h", which starts with
				// "c:\libs" but not with "C:\Libs".
				if (tmpPath.ToLower().StartsWith(item))return true;
			}
			return false;
		}
		#endregion
		#region Special Defines
		/// <summary>
		/// Starts empty; the constructor does not fill it.
		/// </summary>
		public SortedList<string, string> GlobalVariables = new SortedList<string, string>();

		#endregion
	}
}
