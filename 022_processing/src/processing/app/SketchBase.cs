/*
 * Holds process-wide static state for the selected MCU application: the application collection,
 * the current application, its board list and paths built from its IDE folder. setCurrentMcuApp
 * loads the applications on first use, picks the named application or else the first installed
 * one, loads it and takes its runtime board list. ReInitMCUPlatform clears these caches and runs
 * that selection again. Every content path is built from CurrentMCUApplication.IdePath, so an
 * application must be selected before those helpers are called.
 */
namespace processing.app
{
	using System;
	using System.IO;
	using System.Collections;
	using System.Windows.Forms;
	using System.Collections.Generic;
	using System.Linq;
	using System.Management;
	using Microsoft.Win32;
	using Visual.Micro.McuUtils;
	using Visual.Micro.Dialogs;
	

	public class SketchBase
	{

		public static Dictionary<string, Visual.Micro.Utils.BoardPort> discoveredPorts;
		private static Visual.Micro.MCUCommHelpers.DiscoveryManager _discoveryManager;
		private static MCUApplication _currentMCUApplication;
		private static Board _currentMCUBoard;
		public static Visual.Micro.Processing.GlobalProperties GlobalProperties;
		private static Boards _boards;
		private static IWin32Window _parentWin32window;
		public static Platform platform;
		private static DirectoryInfo librariesCoreFolder;
		public static string librariesClassPath;
		public static Preferences Preferences;
		private static MCUApplications _mcuApplications;

		public static Visual.Micro.MCUCommHelpers.DiscoveryManager discoveryManager
		{
			get
			{
				if (_discoveryManager == null)
					_discoveryManager = new Visual.Micro.MCUCommHelpers.DiscoveryManager();
				return _discoveryManager;
			}
		}

		/// <summary>
		/// Reads the backing field, not the property, so asking does not create a discovery
		/// manager; it is true only after discoveryManager has been read.
		/// </summary>
		public static bool discoveryManagerAvailable
		{
			get { return (_discoveryManager == null) ? false : true; }
		}

		public static MCUApplication CurrentMCUApplication
		{
			get { return _currentMCUApplication; }
		}

		public static IWin32Window ParentWin32window
		{
			get { return _parentWin32window; }
			set { _parentWin32window = value; }
		}

		public static string DefaultSketchCodeExtension
		{
			// REVISION comes from the version file read by the Boards getter: version 1.0.5 gives
			// 105 and ".ino", while a revision such as 23 gives ".pde".
			get { return (REVISION >= 100) ? ".ino" : ".pde"; }
		}

		public static void ReInitMCUPlatform()
		{
			ReInitMCUPlatform("", "");
		}

		public static void ReInitMCUPlatform(string defaultAppId, string customConfigPath)
		{
			if (!string.IsNullOrEmpty(customConfigPath))
				myCustomConfigPath = customConfigPath;

			// The current app id takes priority over defaultAppId and is captured before the
			// fields are cleared, so a reinit reselects the same application when it is still
			// installed.
			string sAppId = defaultAppId;
			if (!string.IsNullOrEmpty(currentMCUAppId))
				sAppId = currentMCUAppId;

			_mcuApplications = null;
			_boards = null;
			librariesCoreFolder = null;
			librariesClassPath = null;
			_currentMCUApplication = null;
			currentMCUAppId = null;
			// Any exception from the reselection is swallowed, so check CurrentMCUApplication
			// afterwards.
			try
			{
				setCurrentMcuApp(sAppId);
			}
			catch
			{
			}
		}

		public static string MicroAssemblyPath
		{
			get { return new System.IO.FileInfo(System.Reflection.Assembly.GetExecutingAssembly().Location).DirectoryName; }
		}
		public static string MicroAssemblySettingsPath
		{
			get { return new System.IO.FileInfo(System.Reflection.Assembly.GetExecutingAssembly().Location).DirectoryName + "\\Micro Platforms" ; }
		}

		public static DirectoryInfo getSettingsFolder()
		{
			return platform.getSettingsFolder();
		}
		public static FileInfo getSettingsFile(string filename)
		{
			return new FileInfo((getSettingsFolder().FullName + Path.DirectorySeparatorChar) + filename);
		}

		public static DirectoryInfo getCoreLibrariesFolder()
		{
			librariesCoreFolder = getContentFolder("libraries");
			return librariesCoreFolder;
		}

		/// <summary>
		/// Depends on getCoreLibrariesFolder having run since the last ReInitMCUPlatform, which
		/// resets the cached folder to null.
		/// </summary>
		public static string getLibrariesPath()
		{
			return librariesCoreFolder.FullName;
		}

		public static DirectoryInfo getHardwareFolder()
		{
			return getContentFolder("hardware");
		}

		public static string getHardwarePath()
		{
			return getHardwareFolder().FullName;
		}

		public static string AppToolsRootPath
		{
			get { return getHardwarePath() + Path.DirectorySeparatorChar + "tools"; }
		}

		public static string getAvrBasePath()
		{
			return GlobalProperties.AvrGccDirectory + Path.DirectorySeparatorChar;
		}

		public static bool IsValidSketchFilename(string testName)
		{
			// Checks run in order: general filename rules (which reject null and empty), no
			// spaces, at most 64 characters, and a first character that is not a digit. So
			// "1blink" and "my sketch" fail, while "blink_1" passes.
			if (!IsValidFilename(testName)) return false;
			if (testName.IndexOf(" ") > -1) return false;
			if (testName.Length > 64) return false;

			string firstChar = testName.Substring(0, 1);
			short number;
			if (short.TryParse(firstChar, out number)) return false;
			return true;
		}

		public static bool IsValidFilename(string testName)
		{
			if (testName == null) return false;
			if (testName == "") return false;

			foreach (char c in testName)
			{
				if (Path.GetInvalidPathChars().Contains(c)) return false;
			}
			foreach (char c in testName)
			{
				if (Path.GetInvalidFileNameChars().Contains(c)) return false;
			}
			return true;
		}

		public static bool HasBoards
		{
			get
			{
				// Reads only the field, so it stays false until the Boards getter or
				// setCurrentMcuApp fills the list.
				if (_boards == null) return false;
				if (_boards.BoardsList.Count == 0) return false;
				return true;
			}
		}

		public static Board DefaultBoard
		{
			get
			{
				if (!HasBoards) return null;
				return Boards.BoardsList[0];
			}
		}

		public static Boards Boards
		{
			get
			{
				// Builds a list only when none is held; after setCurrentMcuApp has supplied the
				// runtime list, this scan is skipped.
				if (_boards == null)
				{
					try
					{
						string versionFile = getContentFolder("lib").FullName + Path.DirectorySeparatorChar + "version.txt";
						aVERSION_NAME = File.ReadAllText(versionFile).TrimEnd();
						try
						{
							string[] versionParts = aVERSION_NAME.Split('.');
							// A two-part version gains a third part, so "1.0" becomes "1.0.0" and
							// yields REVISION 100 below.
							if (versionParts.Length == 2)
								aVERSION_NAME += ".0";
						}
						catch (Exception)
						{
						}
						try
						{
							REVISION = Convert.ToInt32(aVERSION_NAME.Replace(".", ""));
						}
						catch
						{
							// A version that does not reduce to an integer falls back to 101. An
							// unreadable file leaves REVISION and aVERSION_NAME unchanged through
							// the outer catch.
							REVISION = 101;
						}
					}
					catch
					{
					}

					_boards = new Boards();
					// Both the IDE and sketchbook hardware folders are scanned. A missing folder
					// is skipped and a subfolder that fails to load is ignored, so the list can
					// end up empty.
					string[] hardwarePaths = new string[] { getHardwareFolder().FullName, Preferences.getSketchbookHardwarePath };
					foreach (string hardwarePath in hardwarePaths)
					{
						DirectoryInfo hardwareFolder = new DirectoryInfo(hardwarePath);
						if (!hardwareFolder.Exists)
							continue;
						foreach (DirectoryInfo subFolder in hardwareFolder.GetDirectories())
						{
							try
							{
								_boards.AddFromPath(subFolder.FullName);
							}
							catch (Exception)
							{
							}
						}
					}
				}
				return _boards;
			}
		}

		public static List<string> BoardNames
		{
			get
			{
				List<string> names = new List<string>();
				foreach (Board board in Boards.BoardsList)
				{
					names.Add(board.BoardDesc);
				}
				return names;
			}
		}

		public static DirectoryInfo getContentFolder(string name)
		{
			// CurrentMCUApplication is null until an application is selected, so calling this
			// earlier throws.
			return new DirectoryInfo(CurrentMCUApplication.IdePath + Path.DirectorySeparatorChar + name);
		}

		public static int countLines(string what)
		{
			// Counts newline-separated segments: "a\nb" and "a\n" both give 2, and an empty string
			// gives 1.
			return what.Split('\n').Length;
		}

		public static string[] loadStringsFromFile(FileInfo fInfo)
		{
			return File.ReadAllLines(fInfo.FullName);
		}

		public static SortedList readProcessingSettingsFromFile(FileInfo inputFile)
		{
			SortedList settings = new SortedList();
			if (!inputFile.Exists)
				return settings;

			string[] lines = loadStringsFromFile(inputFile);
			for (int i = 0; i < lines.Length; i++)
			{
				// Text from the first '#' onward is dropped, so "upload.speed = 115200 # baud"
				// gives key "upload.speed" and value "115200".
				int hash = lines[i].IndexOf('#');
				string line = (hash == -1) ? lines[i].Trim() : lines[i].Substring(0, hash).Trim();
				if (line.Length == 0)
					continue;

				int equals = line.IndexOf('=');
				if (equals == -1)
				{
					Console.WriteLine("ignoring illegal line in " + inputFile);
					Console.WriteLine("  " + line);
				}
				else
				{
					string key = line.Substring(0, equals).Trim();
					string value = line.Substring(equals + 1).Trim();
					// SortedList.Add throws on a key that is already present, so a duplicate key
					// aborts the whole read.
					settings.Add(key, value);
				}
			}
			return settings;
		}

		public static string loadFile(FileInfo file)
		{
			try
			{
				return File.ReadAllText(file.FullName);
			}
			catch (Exception)
			{
				// A read failure gives the same empty string as an empty file.
				return "";
			}
		}

		public static void removeDescendants(DirectoryInfo dir)
		{
			if (!dir.Exists)
				return;
			// Deletes the folder itself along with all of its contents.
			dir.Delete(true);
		}

		public static List<string> listFiles(string path, bool relative)
		{
			return listFiles(new DirectoryInfo(path), relative);
		}

		public static List<string> listFiles(DirectoryInfo folder, bool relative)
		{
			List<string> files = new List<string>();
			string path = folder.FullName;
			// When relative is true, the folder path plus a separator is stripped from each
			// result. Otherwise the base is empty and StartsWith("") leaves full paths unchanged.
			string basePath = relative ? path + Path.DirectorySeparatorChar : "";
			listFiles(basePath, path, files);
			return files;
		}

		protected static void listFiles(string basePath, string path, List<string> vector)
		{
			DirectoryInfo folder = new DirectoryInfo(path);
			FileInfo[] files = folder.GetFiles();
			DirectoryInfo[] folders = folder.GetDirectories();
			if (files == null)
				return;

			for (int i = 0; i < files.Length; i++)
			{
				// Names starting with '.' are skipped, and a skipped folder's contents are never
				// visited.
				if (files[i].Name[0] == '.')
					continue;
				string filePath = files[i].FullName;
				if (filePath.StartsWith(basePath))
					filePath = filePath.Substring(basePath.Length);
				vector.Add(filePath);
			}
			for (int i = 0; i < folders.Length; i++)
			{
				if (folders[i].Name[0] == '.')
					continue;
				listFiles(basePath, folders[i].FullName, vector);
			}
		}

		public static void showMsgBoxInformation(string sMsg, string sTitle)
		{
			sTitle = "Visual Micro - " + sTitle;
			MessageBox.Show(sMsg, sTitle);
		}

		public static void showMsgBoxInformation(string sMsg)
		{
			showMsgBoxInformation(sMsg, "Visual Micro");
		}

		public static void showMsgBoxError(string sMsg, string sTitle)
		{
			sTitle = "Visual Micro - " + sTitle;
			MessageBox.Show(sMsg, sTitle);
		}

		public static void showMsgBoxError(string sMsg)
		{
			showMsgBoxError(sMsg, "Visual Micro");
		}



		
		public static bool HasMcuApps
		{
			// True once the collection object exists, even if it is empty; any read of
			// mcuApplications creates it.
			get { return (_mcuApplications == null) ? false : true ; }
		}
			


		public static MCUApplications mcuApplications
		{
			get 
			{
				if (_mcuApplications == null)
				{
					_mcuApplications = new MCUApplications();
				}
				return _mcuApplications;
			}
			set { _mcuApplications = value; }
		}

		public static bool mcuApplicationExists(string sAppName) { return mcuApplications.ContainsKey(sAppName); }

		public static MCUApplication mcuApplicationCurrent
		{
			// The setter changes only the id, not the field behind CurrentMCUApplication, so the
			// two can differ until setCurrentMcuApp runs.
			get { return mcuApplications[currentMCUAppId]; }
			set { currentMCUAppId = value.getName(); }
		}
		public static MCUApplication mcuApplication(string sAppId)
		{
			return mcuApplications[sAppId];
		}

		public static Dictionary<string, MCUTargetPackage> packages
		{
			get { return mcuApplicationCurrent.Packages; }
		}
			


		public static void setCurrentTargetPlatform( string sAppName, string sPackageName,  string sPlatformName)
		{
			setCurrentMcuApp(sAppName);
		}
			

		public static string getAppNameFromCaption(string sAppCaption)
		{
			// Returns the name of the first application, in enumeration order, whose caption
			// matches exactly, or an empty string.
			string sReturn = "";
			if (_mcuApplications == null)
				loadMcuApplications();
			if (mcuApplications.Count == 0) return sReturn;

			foreach (MCUApplication app in mcuApplications.Values)
			{
				if (app.getCaption() == sAppCaption)
					return app.getName();
			}
			return "";
		}
			

		public static bool setCurrentMcuApp(string sAppName)
		{
			if (_mcuApplications == null)
				loadMcuApplications();

			if (mcuApplications.Count == 0) return false;

			if (!string.IsNullOrEmpty(sAppName))
			{
				try
				{
					// An unknown name is caught here and keeps the previous current application;
					// only when there is none is the first installed application chosen below.
					_currentMCUApplication = mcuApplications.InstalledApps[sAppName];
				}
				catch (Exception)
				{
				}
			}
			try
			{
				if (_currentMCUApplication == null) _currentMCUApplication = mcuApplications.InstalledApps.ElementAt(0).Value;
				_currentMCUApplication.LoadAppIfNotLoaded();
				currentMCUAppId = _currentMCUApplication.getName();
				// Replaces any cached board list, so the Boards getter does not rescan while this
				// is non-null.
				_boards = _currentMCUApplication.runtimeBoardsList;
				return true;
			}
			catch
			{
			}
			// Returns false when no applications are loaded or when selecting or loading one
			// throws.
			return false;
		}
		private static void loadMcuApplications()
		{
			try
			{
				mcuApplications.LoadApplications();

			}
			catch (Exception ex)
			{
				Visual.Micro.vTaskDialog.Forms.VDialog.Show("Unable to load Mcu Applications", ex.ToString(), MessageBoxButtons.OK);
			}
		}


        internal static Visual.Micro.Utils.MCUPreferencesMap runtimeHostCredentials = new Visual.Micro.Utils.MCUPreferencesMap();
		private static Hashtable platformNames = new Hashtable();
		public static string McuAppAllowedHosts = "";

		/// <summary>
		/// Used until the Boards getter reads the version file, and also the fallback when the
		/// version cannot be parsed.
		/// </summary>
		public static int REVISION = 101;
		public static string aVERSION_NAME = "1.0";
		public static bool aRELEASE = false;
		public static string myCustomConfigPath = "";
		private static string currentMCUAppId = "";
	}

}
