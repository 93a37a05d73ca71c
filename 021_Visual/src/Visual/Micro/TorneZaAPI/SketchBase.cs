/*
 * Holds process-wide static state for the sketch build host: feature flags, build and content
 * paths, the loaded set of MCU applications, the selected application and its board list, plus
 * small file and settings helpers. ReInitMCUPlatform clears the cached applications, boards and
 * library paths and then calls setCurrentMcuApp. That call loads the application list on demand,
 * picks the named installed app or else the first one, loads it and caches its runtimeBoardsList
 * in _boards. Boards, BoardNames, DefaultBoard and getContentFolder all read from that selection,
 * so they depend on setCurrentMcuApp having succeeded. CurrentSolution records folders found
 * beside an opened solution and raises ToolChainReloadRequired when that set changes.
 */
namespace Visual.Micro.TorneZaAPI
{
	using System;
	using System.Collections;
	using System.Collections.Generic;
	using System.ComponentModel;
	using System.IO;
	using System.Linq;
	using System.Windows.Forms;
	using System.Reflection;

	using Visual.Micro.Utils;
	using Visual.Micro.Processing.Sketch;
	using ContentAPI.contributions;

	using Visual.Micro.ContentAPI.contributions.packages;
	using Visual.Micro.Utils.LicenseShared;

	public class SketchBase
	{

		public static double VM_VER_MINOR = 1;
		public const string VM_VER_MAJOR = "2.2026.0422";

		public static DateTime MustUpgradeBy = new DateTime(3122, 10, 6);
		internal static string[] InvalidKeys = new string[] {"INVALID-KEY-PLACEHOLDER-1", "INVALID-KEY-PLACEHOLDER-2"};

		public const string WWW_LANROREN = "https://www.lanroren.com/";
		public const string WWW_LANROREN_FORUM = "https://www.lanroren.com/forums/";
		public const string WWW_LANROREN_HELP_GDB = "https://www.lanroren.com/page/Install-Arduino-GDB-for-Visual-Studio.aspx";
		public const string WWW_LANROREN_HELP_PROJPROPERTIES = "https://www.lanroren.com/page/User-Guide.aspx?doc=Project-Properties-Reference.html";
		public const string WWW_LANROREN_SHOP = "https://www.lanroren.com/page/shop.aspx";
		public const string  WWW_LANROREN_HELP_LOCAL_PROJ_API_SOURCE  = "https://www.lanroren.com/page/Local-Project-Arduino-API-Source.aspx";
		public const string WWW_LANROREN_CMD_PAYPAL_CLICKED = "https://www.lanroren.com/page/shop.aspx?source=ide";
		public const string WWW_LANROREN_CMD_WEBSEARCH = "https://www.lanroren.com/WinAppResources/ReferenceWebSearchArduino.html";
		public const string WWW_LANROREN_HELP_REASONS_TO_BUY = "https://www.lanroren.com/page/Reasons-to-buy-Boardsmith.aspx"; 

		internal static bool AlwaysLoadIdeHardwareIfContributionExists = false;
		internal static bool AlwaysAddProjectFolderAsInclude = true;

		public static bool DebuggerIsBusy
		{
			get;
			set;
		}

		public static object UIHostPackage
		{
			get;
			set;
		}

		public static bool IsUploading = false;
		internal static Dictionary<string, Visual.Micro.Processing.Sketch.MicroCompile.DeepSearchHelperTips> DeepSearchAssistantTips = new Dictionary<string, Visual.Micro.Processing.Sketch.MicroCompile.DeepSearchHelperTips>();

		public static string VS_VER = "";

		public static bool SupportLocalLibraries = false;
		public static bool SupportLocalCore = false;
		public static bool SupportDebug = false;
		public static bool SupportBronze = false;
		public static bool SupportSilver = false;
		public static bool SupportGold = false;
		public static bool SupportSerialReconnect = false;
		public static bool SupportSerialCStr = false;
		public static bool SupportSharedLibProjects = true;
		public static bool SupportGdb = false;
		public static bool SupportPaidMenus = true;
		public static bool SupportPaidSerialViewerOptions = true;
		public static bool SupportFastBuild = true;
		public static bool SupportNoRequiredUpdate = false;

		public static bool IsBuilding = false;

		public static bool IsValidSession;

		/// <summary>
		/// Returns the integer before the first '.', so "17.4" gives 17 and "16" gives 16; a
		/// non-numeric leading part makes int.Parse throw a FormatException.
		/// </summary>
		public static int VSVersionAsInt(string vsVer)
		{
			string[] vmVer = vsVer.Split('.');
			return int.Parse(vmVer[0]);
		}

		public static int nInitialBoardItems = 3;

		public static bool CompatibilitySupportSrcFolder = true;
		public static bool CompatibilitySupportSrcLibraries = true;
		public static bool CompatibilitySupportSrcCore = true;
		public static bool CompatibilitySupportAllProjectItems = true;
		public static List<string> KnownIpAddresses = new List<string> ();

		#region PortDiscovery
		
		public static Dictionary<string, BoardPort> discoveredPorts;
		private static MCUCommHelpers.PortDiscoveryManager _discoveryManager;

		public static bool ToolChainReloadRequired = false;


		/// <summary>
		/// Created on first read, so merely reading this property starts a discovery manager
		/// instance.
		/// </summary>
		public static MCUCommHelpers.PortDiscoveryManager discoveryManager 
		{
			get {
				if (_discoveryManager == null) {
					_discoveryManager = new MCUCommHelpers.PortDiscoveryManager ();
				}
				return _discoveryManager;
			}
		}

		/// <summary>
		/// Reports whether the discovery manager has been created, without creating it as a side
		/// effect, unlike reading discoveryManager.
		/// </summary>
		public static bool discoveryManagerAvailable {
			get {
				if (_discoveryManager == null)
					return false;
				return true;
			}
		}

		#endregion

		public static bool serialFriendlyNames = true;

		public static int intFeatures = 0;

		#region License

		public static string BuyVmUrl = "https://www.lanroren.com/page/Reasons-to-buy-Boardsmith.aspx?t=bm";

		public static string obsType = "";
		public static string obsTypeID = "";

		private static ActivationManager _ProductManager;

		/// <summary>
		/// Created lazily on first read; assigning null makes the next read build a fresh
		/// ActivationManager.
		/// </summary>
		public static ActivationManager ProductManager
		{
			get
			{
				if (_ProductManager == null) _ProductManager = new ActivationManager();
				return _ProductManager;
			}
			set
			{
				_ProductManager = value;
			}
		}

		#endregion

		public static string VS_ENV_Font = "";
		public static float VS_ENV_FontSize = 9f;

		public static bool IsShuttingDown = false;

		/// <summary>
		/// Null until setCurrentMcuApp selects an app, and null again after ReInitMCUPlatform until
		/// its reselection succeeds.
		/// </summary>
		public static MCUApplication CurrentMCUApplication
		{
			get { return _currentMCUApplication; }
		}

		internal static MCUPreferencesMap runtimeHostCredentials = new MCUPreferencesMap();
		public static string McuAppAllowedHost = "";

		#region Versioning

		/// <summary>
		/// DefaultSketchCodeExtension reads this: values of 100 or more give ".ino", so the default
		/// of 101 yields ".ino".
		/// </summary>
		public static int REVISION = 101;
		public static string aVERSION_NAME = "1.0";
		public static bool aRELEASE = false;

		private static Hashtable platformNames = new Hashtable();

		#endregion


		public static string myCustomConfigPath = "";

		public static void ReInitMCUPlatform()
		{
			ReInitMCUPlatform("", "");
		}

		/// <summary>
		/// An empty customConfigPath keeps the previous myCustomConfigPath. The currently selected
		/// app id takes priority over defaultAppId, so with "ide" selected and default "x", "ide"
		/// is reselected.
		/// </summary>
		public static void ReInitMCUPlatform(string defaultAppId, string customConfigPath)
		{
			if (!String.IsNullOrEmpty(customConfigPath)) myCustomConfigPath = customConfigPath;
			string appId = defaultAppId;
			// The current id must be captured here, before it is set to null below.
			if (!String.IsNullOrEmpty(currentMCUAppId)) appId = currentMCUAppId;
			// Nulling the collection makes setCurrentMcuApp reload every application through
			// loadMcuApplications.
			_mcuApplications = null;
			_boards = null;
			librariesCoreFolder = null;

			//very important we clear the runtimePaths for each app as they store the libs and core path from last compile
			librariesClassPath = null;
			_currentMCUApplication = null;
			currentMCUAppId = null;
			// Exceptions from reselection are swallowed, so after a failure CurrentMCUApplication
			// and Boards can stay null.
			try
			{
				setCurrentMcuApp(appId);
			}
			catch
			{
				
			}

		}

		private static MCUApplication _currentMCUApplication;

		public static Visual.Micro.Processing.GlobalProperties GlobalProperties;

		private static Boards _boards;

		private static IWin32Window _parentWin32window;

		public static IWin32Window ParentWin32window
		{
			get
			{
				return _parentWin32window;
			}
			set
			{
				_parentWin32window = value;
			}
		}

		public static string DefaultSketchCodeExtension
		{
			get
			{
				if (REVISION >= 100) return ".ino";
				return ".pde";
			}
		}

		static DirectoryInfo librariesCoreFolder = null;
		public static string librariesClassPath = null;

		/// <summary>
		/// Re-resolves the folder from the current application on each call and caches it for
		/// getLibrariesPath.
		/// </summary>
		public static DirectoryInfo getCoreLibrariesFolder()
		{
			librariesCoreFolder = getContentFolder("libraries");
			return librariesCoreFolder;
		}

		/// <summary>
		/// Reads the cached folder only, so getCoreLibrariesFolder must run after any
		/// ReInitMCUPlatform, which resets the cache to null.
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

		/// <summary>
		/// With a hardware path of C:\ide\hardware this gives C:\ide\hardware\tools.
		/// </summary>
		public static string AppToolsRootPath
		{
			get {
				return getHardwarePath() + Path.DirectorySeparatorChar + "tools";
			}
		}

		public static string getAvrBasePath() 
		{
			return GlobalProperties.AvrGccDirectory + Path.DirectorySeparatorChar;
		}

		/// <summary>
		/// A sketch name must pass IsValidFilename, contain no space, be at most 64 characters, and
		/// not start with a digit.
		/// </summary>
		public static bool IsValidSketchFilename(string testName)
		{
			if (!IsValidFilename(testName)) return false;
			else if (testName.IndexOf(" ") > -1) return false;
			else if (testName.Length > 64) return false;
			else
			{
				string firstChar = testName.Substring(0, 1);
				short i;
				// Parsing the single first character rejects names that begin with a digit:
				// "2blink" fails, "blink2" passes.
				if (Int16.TryParse(firstChar, out i)) return false;
			}
			return true;
		}

		/// <summary>
		/// Null or empty names fail. Any character from the invalid path set or the invalid file
		/// name set fails too, so a name containing a directory separator, such as "a/b", is
		/// rejected.
		/// </summary>
		public static bool IsValidFilename(string testName)
		{
			if (testName == null) return false;
			else if (testName == "") return false;
			else
			{
				foreach (char c in testName)
				{
					if (Path.GetInvalidPathChars().Contains(c))
						return false;
				}

				foreach (char c in testName)
				{
					if (Path.GetInvalidFileNameChars().Contains(c))
						return false;

				}
			}
			return true;
		}

		/// <summary>
		/// False both when no app has been selected (_boards null) and when the selected app has no
		/// boards.
		/// </summary>
		public static bool HasBoards
		{
			get
			{
				if (_boards == null) return false;
				if (_boards.BoardsList.Count == 0) return false;
				return true;
			}
		}

		/// <summary>
		/// Returns the first board in list order, or null instead of throwing when there are none.
		/// </summary>
		public static Board DefaultBoard
		{
			get
			{
				if (!HasBoards)return null;
				return Boards.BoardsList [ 0 ];
			}
		}

		public static Boards Boards
		{
			get
			{
				return _boards;
			}
		}

		private static List<string> _BoardNamesRecentlyUsed;
		public static List<string> BoardNamesWithPlatformGroups;
		static List<string> BoardPlatformGroupNames;
		static List<MCUTargetPlatform> BoardPlatformGroups;

		public static List<string> BoardNamesRecentlyUsed
		{
			get
			{
				if (_BoardNamesRecentlyUsed == null) _BoardNamesRecentlyUsed = new List<string>();
				return _BoardNamesRecentlyUsed;
			}
		}

		/// <summary>
		/// Returns the plain board descriptions in list order. As a side effect it rebuilds
		/// BoardNamesWithPlatformGroups: a header the first time each target platform is met, then
		/// each board prefixed by a tab. Boards A and B on platform P and C on Q give "P", "\tA",
		/// "\tB", "Q", "\tC". Requires Boards to be non-null.
		/// </summary>
		public static List<string> BoardNames
		{
			get
			{
				List<string> BoardOut = new List<string>();

				BoardNamesWithPlatformGroups = new List<string>();
				BoardPlatformGroupNames = new List<string>();
				BoardPlatformGroups = new List<MCUTargetPlatform>();

				foreach (Board board in Boards.BoardsList)
				{
					BoardOut.Add(board.BoardDesc);
					try
					{
						// Headers are emitted only on a platform's first appearance, so if its
						// boards are not contiguous, later boards are listed under whichever
						// header precedes them.
						if (BoardPlatformGroups.IndexOf(board.TargetPlatform) == -1)
						{
							var name = board.TargetPlatform.BoardsMenuCaption;
							if (String.IsNullOrEmpty(name))
							{
								name = board.TargetPlatform.Name;
							}
							try
							{
								// For a platform under the sketchbook hardware folder, the header
								// gets two tabs and the relative path with forward slashes. For
								// example, sketchbook hardware C:\sb\hardware and platform folder
								// C:\sb\hardware\vendor\avr give "Name\t\t/vendor/avr".
								if (board.TargetPlatform.getFolder().FullName.IndexOf(board.Mcuapp.getSketchbookHardwarePath) > -1)
								{
									name += "\t\t" + board.TargetPlatform.getFolder().FullName.Replace(board.Mcuapp.getSketchbookHardwarePath, "").Replace("\\", "/");
								}
								else
								{
									// The exact type comparison means only
									// ContributedTargetPlatform itself, not a subclass, gets the "
									// v" version suffix.
									if (board.TargetPlatform.GetType() == typeof(ContributedTargetPlatform))
									{
										ContributedTargetPlatform targetPlatform = (ContributedTargetPlatform)board.TargetPlatform;
										var ctp = targetPlatform.contributedPlatform;
										name += " v" + ctp.getParsedVersion();
									}
								}
							}
							catch { }

							BoardPlatformGroupNames.Add(name);
							BoardPlatformGroups.Add(board.TargetPlatform);
							// A null platform name appears as "" in the display list, while
							// BoardPlatformGroupNames keeps the null.
							BoardNamesWithPlatformGroups.Add(name ?? "");
						}
					}
					catch
					{

					}

					// Runs even when the header logic threw, so every board always appears in both
					// lists.
					BoardNamesWithPlatformGroups.Add("\t" + board.BoardDesc);

				}
				return BoardOut;
			}
		}

		/// <summary>
		/// Delegates to the selected application, so it needs a successful setCurrentMcuApp first;
		/// CurrentMCUApplication is null otherwise.
		/// </summary>
		public static DirectoryInfo getContentFolder(string name)
		{
			return CurrentMCUApplication.getContentFolder(name);
		}

		/// <summary>
		/// Counts '\n' characters plus one: "a\nb\n" gives 3 and "" gives 1.
		/// </summary>
		public static int countLines(string what)
		{
			return what.Split('\n').Length;
		}

		public static string[] loadStringsFromFile(FileInfo fInfo)
		{
			return File.ReadAllLines(fInfo.FullName);
		}

		public static bool InSetupMode = false;

		/// <summary>
		/// Parses key=value lines. A '#' starts a comment anywhere on a line, blank lines are
		/// skipped, and lines without '=' are logged and skipped. A missing file yields an empty
		/// list.
		/// </summary>
		public static SortedList<string, string> readProcessingSettingsFromFile(FileInfo inputFile)
		{
			SortedList<string, string> settingsFile = new SortedList<string, string>();

			if (!inputFile.Exists)
				return settingsFile;

			string[] loadedSettings = loadStringsFromFile(inputFile);
			for (int i = 0; i < loadedSettings.Length; i++)
			{
				int commentStart = loadedSettings[i].IndexOf('#');
				string textLine = (commentStart == -1) ? loadedSettings[i].Trim() : loadedSettings[i].Substring(0, commentStart).Trim();

				if (textLine.Length == 0) continue;

				int equalsIndex = textLine.IndexOf('=');
				if (equalsIndex == -1)
				{
					Console.WriteLine("ignoring illegal line in " + inputFile);
					Console.WriteLine("  " + textLine);
					continue;
				}

				// The split is at the first '=', so "a = b=c # x" gives key "a" and value "b=c".
				string name = textLine.Substring(0, equalsIndex).Trim();
				string value = textLine.Substring(equalsIndex + 1).Trim();

				// SortedList.Add throws ArgumentException on a repeated key, so a file defining a
				// name twice aborts the whole read.
				settingsFile.Add(name, value);

			}
			return settingsFile;
		}

		/// <summary>
		/// Any read failure returns "", so callers cannot tell an unreadable file from an empty
		/// one.
		/// </summary>
		public static string loadFile(FileInfo file)
		{
			try
			{
				return File.ReadAllText(file.FullName);
			}
			catch (Exception )
			{
				return "";
			}
		}

		/// <summary>
		/// Deletes the directory itself recursively, not only its contents; a directory that does
		/// not exist is left alone.
		/// </summary>
		public static void removeDescendants(DirectoryInfo dir)
		{
			if (!dir.Exists)
				return;
			dir.Delete(true);
		}


		public static List<string> listFiles(string path, bool relative)
		{
			return listFiles(new DirectoryInfo(path), relative);
		}

		/// <summary>
		/// When relative is true, the folder path plus a separator is stripped from each result, so
		/// C:\a\sub\f.c listed from C:\a becomes "sub\f.c". When false, full paths are returned.
		/// </summary>
		public static List<string> listFiles(DirectoryInfo folder, bool relative)
		{
			List<string> vector = new List<string>();
			string path = folder.FullName;
			String basePath = (relative) ? (path + Path.DirectorySeparatorChar) : "";
			listFiles(basePath, path, vector);
			return vector;
		}

		/// <summary>
		/// Adds files before recursing into subfolders, depth first. Any file or folder whose name
		/// starts with '.' is skipped, and the contents of skipped folders are never visited.
		/// </summary>
		protected static void listFiles(string basePath,
				 string path, List<string> vector)
		{
			DirectoryInfo folder = new DirectoryInfo(path);
			FileInfo[] list = folder.GetFiles();
			DirectoryInfo[] folderList = folder.GetDirectories();

			// if a bad folder or something like that, this might come back null
			if (list == null) return;

			for (int i = 0; i < list.Length; i++)
			{
				if (list[i].Name[0] == '.') continue;

				FileInfo file = list[i];
				String newPath = file.FullName;
				if (newPath.StartsWith(basePath))
				{
					newPath = newPath.Substring(basePath.Length);
				}
				vector.Add(newPath);
			}

			for (int i = 0; i < folderList.Length; i++)
			{
				if (folderList[i].Name[0] == '.') continue;
				DirectoryInfo subfolder = folderList[i];
				listFiles(basePath, subfolder.FullName, vector);
			}
		}

		#region Messages Utilities
		///###################################################################################################
		///### Messages Utilities
		///###################################################################################################
		public static void showMsgBoxInformation(string sMsg, string sTitle)
		{
			sTitle = "Boardsmith - " + sTitle;

			MessageBox.Show(sMsg);
		}

		public static void showMsgBoxInformation(string sMsg)
		{
			showMsgBoxInformation(sMsg, "Boardsmith");
		}

		public static void showMsgBoxError(string sMsg, string sTitle)
		{
			sTitle = "Boardsmith - " + sTitle;

			MessageBox.Show(sMsg);
		}

		public static void showMsgBoxError(string sMsg)
		{
			showMsgBoxError(sMsg, "Boardsmith");
		}
		#endregion

		public static string MicroAssemblyPath
		{
			get
			{
				return new FileInfo(Assembly.GetExecutingAssembly().Location).DirectoryName;
			}
		}

		/// <summary>
		/// Appends the folder name with a literal backslash rather than Path.Combine, to the
		/// directory holding the executing assembly.
		/// </summary>
		public static string MicroAssemblySettingsPath {
			get {
				return new FileInfo(Assembly.GetExecutingAssembly().Location).DirectoryName + @"\Micro Platforms";
			}
		}

		#region Application (Platform) Management
		///###################################################################################################
		///### Application (Platform) Management
		///###################################################################################################

		public const string COMPILER_VER = "2";
		private static MCUApplications _mcuApplications = null;

		/// <summary>
		/// True once the collection object exists, even if it is empty; reading mcuApplications is
		/// enough to make this true.
		/// </summary>
		public static bool HasMcuApps
		{
			get
			{
				if (_mcuApplications != null) return true;
				return false;
			}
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
			set
			{
				_mcuApplications = value;
			}
		}

		public static bool mcuApplicationExists(string sAppName)
		{
			return mcuApplications.ContainsKey(sAppName);
		}

		/// <summary>
		/// The getter indexes the collection by currentMCUAppId. The setter only records the name
		/// and leaves _currentMCUApplication and _boards untouched, so CurrentMCUApplication can
		/// differ from this until setCurrentMcuApp runs.
		/// </summary>
		public static MCUApplication mcuApplicationCurrent
		{
			get
			{
				return mcuApplications[currentMCUAppId];
			}
			set
			{
				currentMCUAppId = value.getName();
			}
		}

		public static MCUApplication mcuApplication(string sAppId)
		{
			return mcuApplications[sAppId];
		}

		public static Dictionary<string, MCUTargetPackage> packages
		{
			get
			{
				return mcuApplicationCurrent.Packages;
			}
		}
		private static string currentMCUAppId = "";


		public static string AutoIdeNameKey = "ide";

		/// <summary>
		/// Only the app name is used; the package and platform names do not affect the selection.
		/// </summary>
		public static void setCurrentTargetPlatform(string sAppName, string sPackageName, string sPlatformName)
		{
			setCurrentMcuApp(sAppName);
		}

		/// <summary>
		/// Loads applications if needed and returns the name of the first app whose caption matches
		/// exactly, or "" if none does.
		/// </summary>
		public static string getAppNameFromCaption(string sAppCaption)
		{
			string sRet = "";
			if (_mcuApplications == null) loadMcuApplications();
			if (mcuApplications.Count == 0) return sRet;
			foreach (MCUApplication mcuApp in mcuApplications.Values)
			{
				if (mcuApp.getCaption() == sAppCaption) return mcuApp.getName();
			}
			return "";
		}

		public static bool MCUAppsSilentRescanRequired = false;
		public static bool CompilerIncludeLibraryLocations = false;
		public static bool AutoUpdateManagerContributionIndexes = false;
		public static bool AllowDuplicateBoards = false;

		public static List<string> LibrariesJustInstalled = new List<string>();

		/// <summary>
		/// Returns false with no change to the selection when no apps are loaded, none are
		/// installed, or setup mode is on. Otherwise it selects, loads and caches the app and its
		/// boards, and returns true.
		/// </summary>
		public static bool setCurrentMcuApp(string sAppName)
		{
			if (_mcuApplications == null) loadMcuApplications();
			if (mcuApplications.Count == 0)
				return false;

			if (mcuApplications.InstalledApps.Count == 0 || InSetupMode)
			{
				mcuApplications.StatusMessageAdd("To see Arduino built-in hardware and libs, configure the location of an Arduino IDE using 'Configure Arduino Locations'");
				return false;
			}

			// If the app name is supplied, use that
			if (!String.IsNullOrEmpty(sAppName))
			{
				// An unknown name is only reported, not treated as failure; selection then falls
				// through to the fallback below.
				try
				{
					_currentMCUApplication = mcuApplications.InstalledApps[sAppName];
				}
				catch (Exception ex)
				{
					mcuApplications.StatusMessageAdd("Error: Getting current application " + sAppName + "\r\n" + ex.ToString());
				}
			}
			// Otherwise use the first on the list
			try
			{
				// The fallback applies only when nothing is selected. A failed lookup on a direct
				// call therefore keeps the previously current app, whereas after ReInitMCUPlatform
				// the first installed entry is used.
				if (_currentMCUApplication == null)
				{
					_currentMCUApplication = mcuApplications.InstalledApps.First().Value;
				}
				_currentMCUApplication.LoadAppIfNotLoaded();

				// The id is recorded only after the app has loaded, so a load failure leaves the
				// previous id in place.
				currentMCUAppId = _currentMCUApplication.getName();

				//CRITICAL 
				//THIS ACCESSES ALL PROPERTIES OF MCUAPP so by the time it is finished it must be ready
				_boards = _currentMCUApplication.runtimeBoardsList;

				// There may be app specific errors which need to be loaded into the main error list
				try
				{
					// Copies the app's own errors into the shared status list that the other
					// status messages use.
					if (_currentMCUApplication.global_errors != null && _currentMCUApplication.global_errors.Count > 0)
					{
						mcuApplications.StatusMessages.AddRange(_currentMCUApplication.global_errors);
					}
				}
				catch { }

			}
			catch (Exception ex)
			{

				mcuApplications.StatusMessageAdd("Unable to select the current application\r\n" + ex.ToString());
				return false;
			}
			return true;
		}

		/// <summary>
		/// Load errors are shown in a dialog instead of being thrown, so callers carry on with a
		/// possibly empty collection; setCurrentMcuApp then returns false.
		/// </summary>
		public static void loadMcuApplications()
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


		#endregion

		/// <summary>
		/// The setter writes both the MCUPreferencesMap static and the local field; the getter
		/// reads only the local field.
		/// </summary>
		public static bool UseBuildFolderRootDirs
		{
			get
			{
				
				return useBuildFolderRootDirs;
			}
			set
			{
				MCUPreferencesMap.UseBuildFolderRootDirs = value;
				useBuildFolderRootDirs = value;
			}
		}

		public static string BuilderIdeLocation;
		public static string BuildPath;
		static string contributionsPath;
		public static string BuildPathCores;

		/// <summary>
		/// With BuildPathCores D:\b this is D:\b\VMBCore; when it is unset, VMBCore goes under the
		/// user temp folder.
		/// </summary>
		public static string SharedCoresCachePathRoot
		{
			get {
				if (!string.IsNullOrEmpty(BuildPathCores))
					return Path.Combine(BuildPathCores, "VMBCore");
				return Path.Combine(Path.GetTempPath(), "VMBCore");
			}
		}

		public static string ContributionsPath
		{
			get
			{
				return contributionsPath;
			}
			set
			{
				contributionsPath = value;
			}
		}

		private static bool useBuildFolderRootDirs;

		/// <summary>
		/// Tracks folders found next to the open solution. These are all static, so only one
		/// solution's paths are held at a time.
		/// </summary>
		public static class CurrentSolution
		{
			internal static string SolutionPortablePath { get; set; }
			internal static string SolutionIDEPath { get; set; }
			internal static string SolutionSketchBookPath { get; set; }

			public static string SolutionPath { get; set; }

			public static string SolutionIDELibrariesPath { get; set; }
			public static string SolutionLibrariesPath { get; set; }

			/// <summary>
			/// Reopening the same solution path returns early and keeps the detected paths and the
			/// reload flag as they are.
			/// </summary>
			public static void OnOpened(string solutionFullName)
			{
				if (!String.IsNullOrEmpty(SolutionPath))
				{
					if (SolutionPath == solutionFullName)
					{
						return;
					}
				}

				bool update = false;

				// if we have info that I'm aware of now, make sure we check for changes later
				if (!(string.IsNullOrEmpty(SolutionIDELibrariesPath) && string.IsNullOrEmpty(SolutionLibrariesPath)) || !string.IsNullOrEmpty(SolutionPortablePath))
				{
					update = true;
				}

				OnClearRuntimePaths();

				SolutionPath = solutionFullName;
				var directory = Path.GetDirectoryName(solutionFullName);
				if (!String.IsNullOrEmpty(directory))
				{
					if (Directory.Exists(directory))
					{

						// A portable folder also sets the sketchbook path and creates its
						// sketchbook subfolder when it is missing.
						var arduinoFolderPortable = Path.Combine(directory, "arduino-portable");
						if (Directory.Exists(arduinoFolderPortable))
						{
							SolutionPortablePath = arduinoFolderPortable;
							SolutionSketchBookPath = Path.Combine(arduinoFolderPortable, "sketchbook");
							if (!Directory.Exists(SolutionSketchBookPath)) 
								Directory.CreateDirectory(SolutionSketchBookPath);
							update = true;
						}
						var arduinoFolderIDE = Path.Combine(directory, "arduino-ide");
						if (Directory.Exists(arduinoFolderIDE))
						{
							SolutionIDEPath = arduinoFolderIDE;
							update = true;
						}
						// Computed even when arduino-ide is absent; Directory.Exists then fails
						// and nothing is set.
						var LibIDE = Path.Combine(arduinoFolderIDE, "libraries");
						if (Directory.Exists(LibIDE))
						{
							SolutionIDELibrariesPath = LibIDE;
							update = true;
						}
						var Lib = Path.Combine(directory, "arduino-solution", "libraries");
						if (Directory.Exists(Lib))
						{
							SolutionLibrariesPath = Lib;
							update = true;
						}
						// Assigned after the portable check, so an arduino-solution sketchbook
						// overrides the portable sketchbook path.
						var solutionSketchbook = Path.Combine(directory, "arduino-solution", "sketchbook");
						if (Directory.Exists(solutionSketchbook))
						{
							SolutionSketchBookPath = solutionSketchbook;
							update = true;
						}
					}
				}
				if (update) // some references are done at compile start, we need to restart
				{
					SketchBase.ToolChainReloadRequired = true;
				}
			}

			/// <summary>
			/// Resets every solution path but leaves ToolChainReloadRequired as it is, so a pending
			/// reload survives closing the solution.
			/// </summary>
			public static void OnClearRuntimePaths()
			{
				SolutionPath = null;

				SolutionLibrariesPath = null;
				SolutionIDELibrariesPath = null;

				SolutionPortablePath = null;
				SolutionIDEPath = null;
				SolutionSketchBookPath = null;

			}

		}

	}
}
