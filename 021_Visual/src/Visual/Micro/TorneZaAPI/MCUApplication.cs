/*
 * Models one IDE installation and the boards it offers. Settings come from the application's own
 * config map first, then from the IDE's preferences.txt, which the constructor loads together with
 * the IDE version and an optional platform key rewrite map. initPackages fills the package
 * dictionary from the IDE's hardware folder, the contributed package index and the sketchbook
 * hardware folder. The runtimeBoardsList getter then turns every platform's boards into one cached
 * list, merging in platform and tool settings and expanding cpu menu options into separate boards.
 * It reads _packages directly, so the packages must be loaded through Packages or
 * LoadAppIfNotLoaded before it is first read. Helpers also install a library or hardware folder
 * from a zip into the sketchbook.
 */
namespace Visual.Micro.TorneZaAPI {
	#region imports
	using System;
	using System.Collections;
	using System.Collections.Generic;
	using System.Diagnostics;
	using System.IO;
	using System.Linq;


	using Visual.Micro;
	using Visual.Micro.Utils;
	using static Visual.Micro.LibShared;
    using Visual.Micro.McuUtils.MicroIO;
using Visual.Micro.McuUtils;
    using System.Windows.Forms;
    using Visual.Micro.ZipHelpers;
	#endregion

	/// <summary>
	/// A domain model of target platform (ie Sam, Avr.)
	/// Some IDE's must/should include multiple hardware targets.
	/// </summary>
	public class MCUApplication	{
		/// <summary>Html of the board support url list page, read by BoardSupportUrlsIndexer.</summary>
		public static string _cacheBoardSupportUrlHtml;
		/// <summary>
		/// Set true by the constructor only when IdePath resolves to a non-empty folder name.
		/// </summary>
		public bool IsInstalled = false;
		/// <summary>Problems found while the packages were last loaded (see initPackages).</summary>
		public List<string> global_errors;
		/// <summary>When this application was created or last loaded its packages.</summary>
		public DateTime LoadedTimeStamp = DateTime.Now;
		/// <summary>
		/// Assigned only by the four-argument constructor; BasedOnApp falls back to
		/// SketchBase.mcuApplications while it is null.
		/// </summary>
		private MCUApplications applications;
		private string _appId;
		private Visual.Micro.Utils.MCUPreferencesMap _appRuntimeConfig;
		/// <summary>
		/// IDE preferences read from preferences.txt, plus runtime.* keys added in code; stays null
		/// when the constructor finds no IdePath, which is why get() and some properties test it.
		/// </summary>
		private Preferences _preferences;

		/// <summary>
		/// Null until initPackages replaces it with a new dictionary; the Packages getter triggers
		/// that load on first use.
		/// </summary>
		private Dictionary<string, MCUTargetPackage> _packages = null; //key is the packageName (arduino, Benel, etc)
		/// <summary>
		/// Filled once by the runtimeBoardsList getter and returned as-is on every later read.
		/// </summary>
		private Boards _runtimeBoardsList = null;

		private string _appConfigFileFullName;
		private string _appConfigLocationFullName;
		private string _appConfigPlatformRootLocationFullName;
		/// <summary>
		/// The last contributions folder resolved, so the folder creation attempt and its error box
		/// run only when the resolved path changes.
		/// </summary>
		private string lastContribFolderNameCache = "";

		/// <summary>
		/// Makes a unique temp folder, lets the user extract a zip into it, and requires exactly
		/// one top-level folder, which becomes the library. That folder is moved to
		/// sketchbook\libraries\&lt;folder name&gt;. Returns the install path, or null when the
		/// user cancels, extraction or detection fails, the name is already taken, or the move
		/// fails; every case except cancel is reported in a message box.
		/// </summary>
		public string ExtractLibraryFromZip()
		{
			string temp = Path.GetTempFileName();
			// Derives a free folder name from a fresh temp file name: for example "tmp1A2B.tmp"
			// gives the folder "tmp1A2B_tmp" beside it.
			var tempDir = new DirectoryInfo(Path.Combine(Path.GetDirectoryName(temp), Path.GetFileName(temp).Replace(".", "_")));
			DirectoryInfo libDir = null;
			try {
				tempDir.Create();
				// The empty file created by GetTempFileName is only needed for its unique name, so
				// it is removed once the folder exists.
				File.Delete(temp);
				if (!MicroArchiver.PromptExtractZip(tempDir.FullName))
					return null;
				DirectoryInfo[] dirs = tempDir.GetDirectories();
				// Zero or several top-level folders are rejected; the IOException is caught below
				// and its message shown to the user.
				if(dirs.Length != 1) {
					throw new IOException("Zip doesn't contain a library");
				}
				libDir = dirs[0];
			}
			catch(Exception ex) {
				MessageBox.Show(String.Format("Extract and detection of a library from this zip failed\r\n\r\n{0}", ex.Message));
				return null;
			}

			string libname = libDir.Name;
			var installLocation = new DirectoryInfo(Path.Combine(getSketchbookLibrariesFolder().FullName, libDir.Name));
			// An existing library folder of the same name is never overwritten; the install stops
			// instead.
			if (installLocation.Exists) {
				MessageBox.Show(String.Format("A library named {0} already exists", libDir.Name), "Library Installation Failed");
				return null;
			}
			else {
				// move 
				try {
					DirectoryHelper.MoveDirectory(libDir.FullName, installLocation.FullName);
					MessageBox.Show(String.Format("The new library has been installed.\r\n\r\nPlease click Rescan or restart the ide after you have finished installing new libraries\r\n\r\nInstalled to {0}", installLocation.FullName), "Library Installation Complete");
				}
				catch(Exception ) {
					MessageBox.Show(String.Format("Unable to move library from temp to {0}", installLocation.FullName));
					return null;
				}
				// Cleanup failures are ignored because the library has already been moved into
				// place.
				try {
					tempDir.Delete(true);
				}
				catch {
				}
				return installLocation.FullName;
			}
		}

		/// <summary>
		/// Follows the same extract, single-folder and move steps as ExtractLibraryFromZip, but
		/// installs into the sketchbook hardware folder. After the move it inspects the top level
		/// of the installed folder only to choose which message to show; the files themselves are
		/// not changed.
		/// </summary>
		public string ExtractHardwareFromZip()
		{
			string temp = Path.GetTempFileName();
			var tempDir = new DirectoryInfo(Path.Combine(Path.GetDirectoryName(temp), Path.GetFileName(temp).Replace(".", "_")));
			DirectoryInfo libDir = null;
			try {
				tempDir.Create();
				File.Delete(temp);
				if (!MicroArchiver.PromptExtractZip(tempDir.FullName))
					return null;
				DirectoryInfo[] dirs = tempDir.GetDirectories();
				if(dirs.Length != 1) {
					throw new IOException("Zip doesn't contain any hardware");
				}
				libDir = dirs[0];
			}
			catch(Exception ex) {
				MessageBox.Show(String.Format("Extraction and detection of hardware in this zip failed\r\n\r\n{0}", ex.Message));
				return null;
			}

			string libname = libDir.Name;
			string extractedDirPath = libDir.FullName;

			// Destination is <sketchbook>\hardware\<top-level folder name>; an existing folder of
			// that name stops the install.
			var installLocation = new DirectoryInfo(Path.Combine(getSketchbookHardwarePath, libDir.Name));
			if (installLocation.Exists) {
				MessageBox.Show(String.Format("Hardware named {0} already exists in destination path {1}", libDir.Name, getSketchbookHardwarePath), "Hardware Installation Failed");
				return null;
			}
			else {
				// move 
				try {
					DirectoryHelper.MoveDirectory(libDir.FullName, installLocation.FullName);

					string sketchboardHardwarePath = installLocation.FullName;
					// boards.txt together with platform.txt at the top level gives the
					// mixed-format warning; boards.txt alone is reported as the older flat format;
					// no boards.txt is taken to mean the boards sit in architecture subfolders.
					if (File.Exists(Path.Combine(sketchboardHardwarePath, "boards.txt"))) {
						if (File.Exists(Path.Combine(sketchboardHardwarePath, "platform.txt")))
							MessageBox.Show(String.Format("The new hardware has been installed but it might need to be moved to an architecture specific sub directory.\r\n\r\nThe resulting hardware folder contains a boards.txt and a platform.txt in the top level folder which indicates a possible mix of formats.\r\n\r\nExample: If this new hardware is Arduino 1.5+ format for avr, then the sources (boards.txt folder) should be in 'SketchBook\\Hardware\\[New-Hardware-Name]\\avr'\r\n\r\nPlease click Rescan or restart the ide after you have finished installing new hardware or libraries\r\n\r\nInstalled to {0}", installLocation.FullName), "Hardware Installation Complete");
						else
							MessageBox.Show(String.Format("The new hardware has been installed and appears to be in Arduino 1.0 format.\r\n\r\nPlease click rescan or restart the ide after you have finished installing new hardware or libraries\r\n\r\nInstalled to {0}", installLocation.FullName), "Hardware Installation Complete");
					}
					else {
						MessageBox.Show(String.Format("The new hardware has been installed and appears to be Arduino 1.5+ format.\r\n\r\nPlease click rescan or restart the ide after you have finished installing new hardware or libraries\r\n\r\nInstalled to {0}", installLocation.FullName), "Hardware Installation Complete");
					}
				}
				catch(Exception ) {
					MessageBox.Show(String.Format("Unable to move hardware from temp to {0}", installLocation.FullName));
					return null;
				}
				try {
					tempDir.Delete(true);
				}
				catch {
				}
				return installLocation.FullName;
			}
		}

		/// <summary>
		/// Lists candidate config folders in priority order without checking that they exist. For
		/// appid "x" based on "y" this gives &lt;custom&gt;\Micro Platforms\x, &lt;config&gt;\x,
		/// &lt;custom&gt;\Micro Platforms\y, &lt;config&gt;\y and finally &lt;config&gt;\default.
		/// </summary>
		internal List<string> AllPossibleAppConfigFolders {
			get {
				string appName = getId();
				List<string> l = new List<string>();
				l.Add(SketchBase.myCustomConfigPath + "\\Micro Platforms\\" + appName);
				l.Add(AppConfigLocationFullName + "\\" + appName);
				if(get("ide.basedon") != "") {
					l.Add(SketchBase.myCustomConfigPath + "\\Micro Platforms\\" + get("ide.basedon"));
					l.Add(AppConfigLocationFullName + "\\" + get("ide.basedon"));
				}
				l.Add(AppConfigLocationFullName + "\\default");
				return l;
			}
		}

		/// <summary>
		/// The targets look in hardware/tools for stuff
		/// </summary>
		/// <value>The myapp config root.</value>
		public string AppConfigPlatformRootLocationFullName {
			// Tries the same candidates as AllPossibleAppConfigFolders, except default, and keeps
			// the first that exists. When none exists the field stays empty, the getter returns
			// that value, and the search runs again on the next read.
			get {
				// check if has been set exlicitly first. Command Line?
				if(string.IsNullOrEmpty(_appConfigPlatformRootLocationFullName)) {
					DirectoryInfo root;

					string appName = getId();
					//look for the first one that exists
					root = new DirectoryInfo(SketchBase.myCustomConfigPath + "\\Micro Platforms\\" + appName);
					if(!root.Exists) root = new DirectoryInfo(AppConfigLocationFullName + "\\" + appName);
					if(!root.Exists && get("ide.basedon") != "") root = new DirectoryInfo(SketchBase.myCustomConfigPath + "\\Micro Platforms\\" + get("ide.basedon"));
					if(!root.Exists && get("ide.basedon") != "") root = new DirectoryInfo(AppConfigLocationFullName + "\\" + get("ide.basedon"));

					if(root.Exists) _appConfigPlatformRootLocationFullName = root.FullName;
				}
				return _appConfigPlatformRootLocationFullName;
			}
		}

		public string AppConfigFileFullName {
			get {
				return _appConfigFileFullName;
			}
			set {
				_appConfigFileFullName = value;
			}
		}

		public string AppConfigLocationFullName {
			get {
				return _appConfigLocationFullName;
			}
			set {
				_appConfigLocationFullName = value;
			}
		}

		/// <summary>
		/// Returns this instance; runtimeBoardsList reaches the board cache through it.
		/// </summary>
		private MCUApplication mcuApp {
			get {
				return this;
			}
		}

		// Boards loaded from hardware
		public bool HasBoards {
			// Reading runtimeBoardsList here builds the board cache on first use, so this check
			// can trigger the full board expansion.
			get {
				if(runtimeBoardsList == null)
					return false;
				else if (runtimeBoardsList.BoardsList.Count == 0)
					return false;
				else
					return true;
			}
		}

		/// <summary>
		/// "Arduino_UNO":"Arduino UNO" or "mystery_board":"non removable"
		/// 
		/// </summary>
		/// <param name="sDesc">Description.</param>
		/// <returns>-1 if not found</returns>

		public int resolveBoardByDescription(string sDesc){
			// Compares after removing spaces, "w/", "/w", slashes, backslashes and parentheses
			// from both sides. For example "Board Name w/ Fast (16MHz)" and "BoardName Fast 16MHz"
			// both reduce to "BoardNameFast16MHz". Returns the index of the first match in
			// BoardsList.
			if (!HasBoards)
				return -1;
			else {
				for (int i=0 ; i < runtimeBoardsList.BoardsList.Count; i++) {
					Board board  =runtimeBoardsList.BoardsList [i];
					if (board.BoardDesc.Replace(" ", "").Replace("w/", "").Replace("/w", "").Replace("/", "").Replace("\\","").Replace("(","").Replace(")","") == sDesc.Replace(" ", "").Replace("w/", "").Replace("/w", "").Replace("/", "").Replace("\\","").Replace("(","").Replace(")",""))
						return i;
					}
				return -1;
			}
		}

		/// <summary>
		/// The first board whose vid/pid pairs list the port's "0xVID_0xPID", or null.
		/// </summary>
		public Board resolveBoardByDeviceyVendorIdProductId(string vidpid){
			// A null or empty vidpid returns null without scanning the boards.
			if (!HasBoards || string.IsNullOrEmpty(vidpid))
				return null;
			return runtimeBoardsList.BoardsList.FirstOrDefault(b => b.Is_VID_PID_Valid(vidpid));
		}

		/// <summary>
		/// Joins a board's vid and pid values with no separator and compares the result
		/// case-insensitively. For example vid "0x2341" and pid "0x0043" match "0X23410X0043".
		/// Returns the first matching BoardName, or "" when nothing matches.
		/// </summary>
		protected string resolveDeviceByVendorIdProductId(string readVIDPID){
			if (!HasBoards)
				return "";
			else {
				foreach (Board board  in runtimeBoardsList.BoardsList) {
					string boardVIDPID = board.get("vid")+ board.get("pid");
					if (boardVIDPID.ToUpper() == readVIDPID.ToUpper ())
						return board.BoardName;
				}
				return "";
			}
		}

		/// <summary>
		/// Case-sensitive match on the board id; returns that board's description, or "" when none
		/// matches.
		/// </summary>
		public string resolveDeviceByBoardID(string boardId){
			if (!HasBoards)
				return "";
			else {
				foreach (Board board  in runtimeBoardsList.BoardsList) {
					if (boardId == board.getId()) {
						return board.BoardDesc;
					}
				}
				return "";
			}
		}

		public IEnumerable<Board> getRuntimeBoardsListFiltered(string[] UIKeywordFilter){
			
			// A null filter, an empty filter or a single empty keyword returns the whole board
			// list unfiltered.
			if (UIKeywordFilter == null || UIKeywordFilter.Length==0 || (UIKeywordFilter.Length==1 && string.IsNullOrEmpty(UIKeywordFilter[0])))
				return runtimeBoardsList;
			else {
				IEnumerable<Board> result = null;
				// Keeps boards whose filter string contains every keyword, using case-sensitive
				// Contains. For example ["uno", "16"] keeps only boards that contain both. The
				// query is deferred, so it runs again on each enumeration.
				result = runtimeBoardsList.Where(p =>
					UIKeywordFilter.All(val => p.asFilterString().Contains(val)));
				return result;

			}

		}

		/// <summary>
		/// Loaded from &lt;IDE&gt;\Hardware\platform.keys.rewrite.txt. It stays null when that file
		/// is absent, which turns off key rewriting and, together with ignore_unless_rewrite_found,
		/// the boards manager.
		/// </summary>
		Visual.Micro.Utils.MCUPreferencesMap IdeHardwareRewritePropertyMap = null;
		private void RewriteIdePlatformKeys(MCUTargetPlatform plat){
			if(IdeHardwareRewritePropertyMap == null) return;

			Visual.Micro.Utils.MCUPreferencesMap theMap = IdeHardwareRewritePropertyMap;

			// Entries under "old" hold the value to look for; the entry with the same key under
			// "new" holds the replacement.
			Visual.Micro.Utils.MCUPreferencesMap replacingMap = theMap.createSubTree("old");
			Visual.Micro.Utils.MCUPreferencesMap replacedMap = theMap.createSubTree("new");
			foreach (KeyValuePair<string, string> entry in replacingMap) {
				KeyValuePair<string, string> r = entry;
				// Drops the text up to the first dot to get the platform key: for example entry
				// key "3.recipe.x" targets platform key "recipe.x".
				string key = r.Key.Substring(r.Key.IndexOf(".") + 1);
				// Only replaces a value that currently equals the expected old value, so platforms
				// that already differ are left untouched.
				if( plat.getPreferences().ContainsKey(key) && r.Value.Equals(plat.getPreferences().get(key))) {
					plat.getPreferences().put(key, replacedMap.get(r.Key));
				}
			}

			Visual.Micro.Utils.MCUPreferencesMap addingMap = theMap.createSubTree("added");
			foreach (KeyValuePair<string, string> entry in addingMap) {
				KeyValuePair<string, string> r = entry;
				string key = r.Key;
				// An added key such as "tools.prog.cmd" is written only when the platform already
				// has keys under "tools" and under "tools.prog", and does not yet have the exact
				// key.
				string[] keyBits = key.Split('.');
				string platformsBit = keyBits[0];
				string boardBit = keyBits[0]+"."+keyBits[1];
				if( plat.getPreferences().createSubTree(platformsBit).Count>0 && plat.getPreferences().createSubTree(boardBit).Count>0 && !plat.getPreferences().ContainsKey(key)) {
					plat.getPreferences().put(key, r.Value);
				}
			}
		}
		private void RewriteIdePlatformKeysLoad(){
			// The rewrite map lives in the IDE's own hardware folder; without that file the map
			// stays null.
			string mapPath = IdePath + "\\Hardware\\platform.keys.rewrite.txt";
			if(System.IO.File.Exists(mapPath)){
				IdeHardwareRewritePropertyMap = new Visual.Micro.Utils.MCUPreferencesMap();
				IdeHardwareRewritePropertyMap.load(new FileInfo(mapPath));
			}
		}

		/// <summary>
		/// Builds the board list only once. It first applies the rewrite map to every platform,
		/// then turns each board of each platform into one or more Board entries. Each board's own
		/// settings are merged with runtime paths, package and platform ids, platform settings and
		/// tool paths, and board values always take precedence over merged ones. When the platform
		/// defines cpu menu options for a board, each option becomes its own board.
		/// </summary>
		public Boards runtimeBoardsList {
			get {
				if(_runtimeBoardsList != null) {
					return _runtimeBoardsList;
				}
				else {
					//fixup platform.txt being overwritten by other platforms by loading custom rewrite map
					foreach(MCUTargetPackage package in _packages.Values) {
						foreach(MCUTargetPlatform platform in package.getPlatforms().Values) {
							RewriteIdePlatformKeys(platform);
						}
					}

				// Cache the boards list
					_runtimeBoardsList = new Boards(this);

					foreach(MCUTargetPackage package in _packages.Values) {
						foreach(MCUTargetPlatform platform in package.getPlatforms().Values) {
							// Platforms of a package without boards are skipped; the check is made
							// per platform, but its result comes from the package.
							if(package.HasBoards == false) continue;
                            // create board instances
							foreach(string boardId in platform.getBoards().Keys) {
								Visual.Micro.Utils.MCUPreferencesMap bprefs = platform.getBoards()[boardId];
								bprefs.put("runtime.ide.path", IdePath);
								bprefs.put("build.system.path", platform.getFolder().FullName + "\\system");
								bprefs.put("software", _preferences.get("ide.software"));
								// A runtime.ide.version set by the board itself is kept; otherwise
								// the detected version is added only when it is known (greater
								// than 0).
								if(!bprefs.ContainsKey("runtime.ide.version") && getIdeVersion() > 0) {
									bprefs.put("runtime.ide.version", getIdeVersion().ToString());
								}
								bprefs.put("target_package", package.getId());
								bprefs.put("target_platform", platform.getId());
								DirectoryInfo hardwarePath = platform.getFolder();
                                // The hardware path is the parent of the platform folder, for
                                // example <...>\hardware\pkg for the platform folder
                                // <...>\hardware\pkg\plat.
                                bprefs.put("runtime.hardware.path", hardwarePath.Parent.FullName);//arduino 1.5 stops here getFolder.getParentFile()
								bprefs.put("originalid", boardId);

								if(platform.getPreferences() != null) {
									// putAllWhereNotExists adds only missing keys, so a board's
									// own value overrides the platform value with the same key.
									bprefs.putAllWhereNotExists(platform.getPreferences());
								}

								//all boards have ide brand
								bprefs.putAllWhereNotExists(_preferences.processingPrefsList, "runtime.tools.");

								bool rebuildCpuMenu = false;
								MapWithSubkeys cpu2 = null;
								// When the platform's cpu menu has no values for this board, the
								// cpu options are taken from the board's own menu.cpu.* keys, and
								// rebuildCpuMenu marks that source. Any exception here, such as a
								// missing cpu menu, leaves cpu2 as it was and the board falls to
								// the single-board branch below.
								if(platform.CustomMenus != null)
									try {
										cpu2 = platform.CustomMenus.get("cpu").get(boardId);
										if(cpu2.getValues().Count == 0) {
											Visual.Micro.Utils.MCUPreferencesMap menu = bprefs.createSubTree("menu");
											if(menu.Count > 0) {
												cpu2 = MapWithSubkeys.createFrom(menu.createSubTree("cpu"));
												if(cpu2.getKeys().Count > 0) {
													rebuildCpuMenu = true;
												}
											}
										}
									}
									catch(Exception ) {
									}
								if(cpu2 != null && cpu2.getValues().Count > 0) {
									string boardName = bprefs.get("name");
									// Snapshot of the merged board settings taken before any
									// variant is applied; each variant starts again from this
									// copy.
									Visual.Micro.Utils.MCUPreferencesMap boardPrefs = new Visual.Micro.Utils.MCUPreferencesMap(bprefs);
									foreach(string key in cpu2.getKeys()) {
										Visual.Micro.Utils.MCUPreferencesMap lprefs;
										if(rebuildCpuMenu) {
											lprefs = bprefs.createSubTree("menu").createSubTree("cpu").createSubTree(key); //createSubTree
										}
										else {
											lprefs = new Visual.Micro.Utils.MCUPreferencesMap(cpu2.get(key).getValues());
										}
										// Uses the option key as its description unless the menu
										// gives a non-empty caption for it.
										string menuDesc = key;
										try {
											if(cpu2.getValueOf(key) != "")
												menuDesc = cpu2.getValueOf(key);
										}
										catch {
										}
										// bprefs is rebuilt from the board values for each variant,
										// so keys from one option do not reach later options.
										bprefs = new Visual.Micro.Utils.MCUPreferencesMap(boardPrefs);
										bprefs.putAll(lprefs);
										// Variant ids join the board id and the option key: board
										// "b1" with option "fast" becomes "b1_fast".
										string vmBoardId = boardId + "_" + key;
										try {
											// Cuts a name at " or mega 2560" (case-insensitive)
											// when it occurs after the first character: "X or Mega
											// 2560" becomes "X".
											int tc = boardName.ToLower().IndexOf(" or mega 2560");
											if(tc > 0)
												boardName = boardName.Substring(0, tc);

										}
										catch {
										}
										// The displayed name adds the option, for example "X w/
										// Fast CPU".
										bprefs["name"] = boardName + " w/ " + menuDesc;
										Board b = mcuApp._runtimeBoardsList.Add(bprefs, vmBoardId, platform.getFolder().FullName, package, platform, this);
										b.Properties.Add("vm.boardsource.path", platform.getFolder().FullName);
										b.Properties.Add("runtime.platform.path", platform.getFolder().FullName);

										b.Properties.Add("vm.platformname.name", platform.getName());
										b.Properties.Add("build.arch", platform.getName().ToUpper());
										// A system folder beside the board's cores overrides the
										// build.system.path set earlier from the platform folder.
										if(Directory.Exists(b.CoresParentFolderFullPath + "\\system"))
											b.put("build.system.path", b.CoresParentFolderFullPath + "\\system");
									}
								}
								else {
									Board board;
                                    board = _runtimeBoardsList.Add(bprefs, boardId, platform.getFolder().FullName, package, platform, this);

									board.Properties.Add("vm.boardsource.path", platform.getFolder().FullName);
									board.Properties.Add("runtime.platform.path", platform.getFolder().FullName);
									board.Properties.Add("vm.platformname.name", platform.Name);
									board.Properties.Add("build.arch", platform.Name.ToUpper());
									if(Directory.Exists(board.CoresParentFolderFullPath + "\\system"))
										board.put("build.system.path", board.CoresParentFolderFullPath + "\\system");
								}
							}
						}
					}
					return _runtimeBoardsList;
				}
			}
		}

		public Dictionary<string, MCUTargetPackage> Packages {
			get {
				// Lazy load: the first read runs initPackages.
				if(_packages == null) loadMCUApplicationPackages();
				return _packages;
			}
		}

		public Visual.Micro.Utils.MCUPreferencesMap getAll() {
			return _appRuntimeConfig;
		}

		MCUApplication _basedOnApp;
		public MCUApplication BasedOnApp {
			get {
				if(_basedOnApp == null) {
					string b = get("ide.basedon");
					try {
						// Looks up the application named by ide.basedon, in the owning collection
						// or else in the global one. A failed lookup leaves the field null, so it
						// is tried again on the next read.
						_basedOnApp = (applications ?? SketchBase.mcuApplications)[get("ide.basedon")];
					}
					catch {
					}
				}
				return _basedOnApp;
			}
		}

		bool _appHasLoaded = false;
		DirectoryInfo librariesCoreFolder;

		/// <summary>
		/// Stores the id and config file locations and keeps the config map. The config must be
		/// assigned before IdePath is read, because IdePath resolves through get(). When an IDE
		/// path is found, preferences.txt, the IDE version and the rewrite map are loaded, each
		/// ignoring its own failure, and the application is marked installed. Packages are not
		/// loaded here.
		/// </summary>
		public MCUApplication(string appId, Visual.Micro.Utils.MCUPreferencesMap xConfig, FileInfo appConfigFile) {
			this._appId = appId;
			this._appConfigFileFullName = appConfigFile.FullName;
			this._appConfigLocationFullName = appConfigFile.DirectoryName;
			this._appRuntimeConfig = xConfig;

			if(IdePath == "") {
			}
			else {
				try { loadIdePreferencesTxt(); }
				catch(Exception ) {
				}

				try {
					RewriteIdePlatformKeysLoad();
				}
				catch {
				}
				if(IdePath != "") {
					IsInstalled = true;
				}
			}
		}

		public MCUApplication(string appId, Visual.Micro.Utils.MCUPreferencesMap xConfig, FileInfo appConfigFile, MCUApplications apps)
			: this(appId, xConfig, appConfigFile) {
			applications = apps;
		}

		/// <summary>
		/// Loads packages at most once per instance, and only when an IDE path is known. An
		/// exception leaves _appHasLoaded false, so the next call tries again.
		/// </summary>
		public void LoadAppIfNotLoaded() {
			try {
				if(_appHasLoaded == false) {
					if(IdePath != "") {
						loadMCUApplicationPackages();
						_appHasLoaded = true;
						LoadedTimeStamp = DateTime.Now;
					}
				}
			}
			catch {
			}
		}

		/// <summary>
		/// Directory part of the expanded location.preferences path; "" when that path cannot be
		/// parsed.
		/// </summary>
		public string IdePreferencesFolderPath {
			get {
				try {
					return Path.GetDirectoryName(IdePreferencesFileName);
				}
				catch {
					return "";
				}
			}
		}

		/// <summary>
		/// Chooses the first non-empty of: the user's override for this application,
		/// SketchBase.ContributionsPath, the expanded location.contributions setting, and the IDE
		/// preferences folder. The folder is created when missing, but only the first time a given
		/// path is resolved, and a failure is shown in a message box.
		/// </summary>
		public string IdeDownloadedContributionsFolderName {
			get {
				string res = IdeDownloadedContributionsFolderOverride;
				if(string.IsNullOrEmpty(res))
					res = SketchBase.ContributionsPath;
				if(string.IsNullOrEmpty(res))
					res = Environment.ExpandEnvironmentVariables(@get("location.contributions"));
				if(string.IsNullOrEmpty(res))
					res = IdePreferencesFolderPath;
				if(lastContribFolderNameCache != res) {
					lastContribFolderNameCache = res;
					try {
						if(!Directory.Exists(res))
							Directory.CreateDirectory(res);
					}
					catch(Exception ex) {
						MessageBox.Show("Unable to create contributions folder " + res + "\r\n" + ex.Message, "Board Studio");
					}
				}
				return res;
			}
		}

		// e.g. %APPDATA%\Arduino\preferences.txt
		public string IdePreferencesFileName {
			get {
				// Expands environment variables in the configured path, for example
				// %APPDATA%\...\preferences.txt.
				return Environment.ExpandEnvironmentVariables(@get("location.preferences"));
			}
		}

		private void loadIdePreferencesTxt() {
			// Defines VM_APPDATA_ROAMING for this process before any location is expanded, so
			// config paths can refer to the roaming application data folder.
			Environment.SetEnvironmentVariable("VM_APPDATA_ROAMING", Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), EnvironmentVariableTarget.Process);

			var preferencesLoc = Environment.ExpandEnvironmentVariables(@get("location.preferences"));
			var pref = new FileInfo(preferencesLoc);
			// The fallback file is used only when the primary is missing and the fallback exists;
			// otherwise Preferences receives the missing primary file.
			if (!pref.Exists && @get("location.preferences_fallback") != "") {
				preferencesLoc = Environment.ExpandEnvironmentVariables(@get("location.preferences_fallback"));
				var fallbackPref = new FileInfo(preferencesLoc);
				if (fallbackPref.Exists)
					pref = fallbackPref;
			}

			_preferences = new Preferences(pref);
			_preferences.put("runtime.os", "windows");

			var hardwareFolder = getHardwareFolder();
			_preferences.put("runtime.hardware.path", hardwareFolder.FullName);
			_preferences.put("runtime.ide.path", IdePath);

			// Runs last, because it writes the version keys into the _preferences object created
			// above.
			loadIdeREVISION();
		}

		public string getIdeVersionName() {
			return _preferences.get("runtime.ide.version_name");
		}

		public int getIdeVersion() {
			int o = 0;
			// Returns 0 when the key is missing or not a number; after loadIdeREVISION the stored
			// value is never 0.
			int.TryParse(_preferences.get("runtime.ide.version"), out o);
			return o;
		}

		/// <summary>
		/// Reads the first line of &lt;IDE&gt;\lib\version.txt, cuts it at the first "-" and
		/// removes the dots to get an integer. For example "1.0.4-standalone" gives version_name
		/// "1.0.4" and version 104. If the result is 0 it falls back to ide.default.version, then
		/// to 101. An unreadable file leaves the name "Default Ide Revision".
		/// </summary>
		private void loadIdeREVISION() {
			// version.txt
			string libDir = getContentFolder("lib").FullName;
			var revFile = libDir + Path.DirectorySeparatorChar + "version.txt";
			string revision = "Default Ide Revision";

			try {
				revision = File.ReadAllText(revFile).TrimEnd();
				if(!string.IsNullOrEmpty(revision)) revision = revision.Split('\n')[0];
				if(revision.IndexOf("-") != -1) revision = revision.Substring(0, revision.IndexOf("-"));// "1.0.4-standalone";
			}
			catch {
			}

			int rev = 0;
			int.TryParse(revision.Replace(".", ""), out rev);

			if(rev == 0) {
				try {
					if(@get("ide.default.version") != "")
						int.TryParse(@get("ide.default.version"), out rev);
				}
				catch {
				}
				if(rev == 0)
					rev = 101;
			}
			_preferences.put("runtime.ide.version_name", revision);
			_preferences.put("runtime.ide.version", rev.ToString());
		}

		private void loadMCUApplicationPackages() {
    // load the targetPackages
			this.initPackages();
		}

		public MCUTargetPlatform getPlatformOfProgrammerName(string platformName, string programmerName) {
			// Searches packages in dictionary order for a platform with the given name that also
			// defines the programmer; an error inside one package skips only that package.
			if(this.Packages.Equals(null))
				return null;
			else {
				foreach(KeyValuePair<string, MCUTargetPackage> entry in this.Packages) {
					try {
						if(entry.Value.Equals(null))
							continue;
						MCUTargetPackage package = entry.Value;
						foreach(MCUTargetPlatform platform in package.platforms) {
							if(platform.getName() == platformName)
								if(platform.Programmers != null && platform.Programmers.ContainsKey(programmerName))
									return platform;
						}
					}
					catch {
					}
				}
				return null;
			}
		}

		/// <summary>
		/// Returns the first platform with this name, scanning packages in dictionary order; null
		/// when none matches.
		/// </summary>
		public MCUTargetPlatform getFirstPlatformOfName(string platformName) {
			if(this.Packages.Equals(null))
				return null;
			else {
				foreach(KeyValuePair<string, MCUTargetPackage> entry in this.Packages) {
					try {
						if(entry.Value.Equals(null))
							continue;
						MCUTargetPackage package = entry.Value;
						foreach(MCUTargetPlatform platform in package.platforms) {
							if(platform.getName() == platformName)
								return platform;
						}
					}
					catch {
					}
				}
				return null;
			}
		}

		public MCUTargetPlatform getTargetPlatform(string packageName, string platformName) {
			// Reads _packages directly, so packages must already be loaded; an unknown package
			// name throws KeyNotFoundException.
			return _packages[packageName].get(platformName);
		}

		/// <summary>
		/// Distinct platform names in the order they are first seen across packages.
		/// </summary>
		public List<String> getUniquePlatformNameList() {
			List<String> platformNamesList = new List<string>();
			foreach(MCUTargetPackage package in this.Packages.Values) {
				foreach(MCUTargetPlatform platform in package.platforms) {
					if(!platformNamesList.Contains(platform.getName()))
						platformNamesList.Add(platform.getName());
				}
			}
			return platformNamesList;
		}

		/// <summary>
		/// Loads the content of a hardware folder.
		/// </summary>
		/// <param name="folder">Folder.</param>
		private void loadHardware(DirectoryInfo folder) {
			// Registers each subfolder as a legacy package keyed by the folder name, skipping the
			// reserved names in any letter case (for example "Cores"). A name that is already
			// registered is not replaced, so the source loaded earlier keeps it; keys are
			// case-sensitive, so "Foo" and "foo" both register.
			if(!folder.Exists)
				return;

			List<String> reservedFolderNamesLowercase = new List<string>(new string[]{ "cores", "firmwares", "bootloaders", "tools" }); //tools legacy - most tools shouldnt be here - we want moving onto regular contribution tools
			foreach(DirectoryInfo subFolder in folder.GetDirectories()) {
				if(reservedFolderNamesLowercase.IndexOf(subFolder.Name.ToLower()) != -1)
					continue;
				if(!_packages.ContainsKey(subFolder.Name))
					_packages.Add(subFolder.Name, new MCULegacyTargetPackage(this, subFolder.Name, subFolder));
			}
		}

		/// <summary>
		/// Created by initPackages only when the boards manager is allowed; otherwise it keeps its
		/// earlier value, which starts as null.
		/// </summary>
		public Visual.Micro.ContentAPI.contributions.packages.ContributionsIndexer indexer;
        public Visual.Micro.ContentAPI.contributions.libraries.LibrariesIndexer librariesIndexer;

		/// <summary>
		/// Gets the full folder name of the IDE. eg "c:\program files (x86)\Arduino"
		/// </summary>
		/// <value>The path.</value>
		public string IdePath {
			// Resolves the IDE folder in this order: the expanded location.ide.path setting,
			// SketchBase.BuilderIdeLocation, the per-user setting named by location.ide.winreg,
			// and the machine-wide setting with that name. Returns "" when no setting name is
			// configured.
			get {
				if(@get("location.ide.path") != "")
					return Environment.ExpandEnvironmentVariables(@get("location.ide.path"));
				// The command-line builder's builder.ide_path names the IDE for every application.
				else if(!string.IsNullOrEmpty(SketchBase.BuilderIdeLocation))
					return SketchBase.BuilderIdeLocation;
				else {
					var settingName = @get("location.ide.winreg");
					if(string.IsNullOrEmpty(settingName))
						return "";
					var result = (string)SketchBase.GlobalProperties.Get("Locations", settingName, "");
					if(string.IsNullOrEmpty(result)) {
						result = MachineConfigSettings.GetStringOrEmpty("Locations", settingName);
					}
					return result;
				}
			}
			set {
				// Writes to both the global and the user settings under the location.ide.winreg
				// name; the value is ignored when no name is configured. It has no effect on reads
				// while location.ide.path is set, because that setting is checked first.
				var settingName = @get("location.ide.winreg");
				if(string.IsNullOrEmpty(settingName))
					return;
				SketchBase.GlobalProperties.Set("Locations", settingName, value);
				UserConfigSettings.Set("Locations", settingName, value);
			}
		}

		public void set(string sName, string sValue) {
			// Values written here take precedence in get(), because the application config is read
			// first.
			_appRuntimeConfig.put(sName, sValue);
		}

		/// <summary>
		/// Lookup order: the name itself, then "ide." + name in the application config, then the
		/// name in the IDE preferences. For example get("location.preferences") tries
		/// "location.preferences", then "ide.location.preferences", then preferences.txt.
		/// </summary>
		public string get(string sName) {
			var sResult = _appRuntimeConfig.get(sName);
			if(string.IsNullOrEmpty(sResult))
				sResult = _appRuntimeConfig.get("ide." + sName);
			if (_preferences != null)
				if(string.IsNullOrEmpty(sResult))
					sResult = _preferences.get(sName);
			return sResult;
		}

		public string DefaultSketchbookPath {
			get {
				return Environment.ExpandEnvironmentVariables(get("location.sketchbook.default"));
			}
		}

		public DirectoryInfo getSketchbookFolder() {
			return new  DirectoryInfo(getSketchbookPath);
		}

		public DirectoryInfo getSketchbookLibrariesFolder() {
		  return new DirectoryInfo(getSketchbookPath + "\\libraries");
		}

		public string getId() {
			return @get("ide.appid");
		}

		/// <summary>
		/// Returns ide.appid, the same value as getId; the display text comes from getCaption.
		/// </summary>
		public string getName() {
		  return @get("ide.appid");
		}

		public string getCaption() {
			// Uses the caption setting, falling back to name when caption is empty.
			var appcaption = @get("caption");
			if(string.IsNullOrEmpty(appcaption))
				appcaption = @get("name");
			return appcaption;
		}

		public string Caption => getCaption();

		public string Url
		{
			get {
				return @get ("url");
			}
		}
		public string Hint
		{
			get {
				return @get ("hint");
			}
		}

		public string SketchbookPathUserChoice {
			// Reads the folder the user chose, stored under the setting name given by
			// location.sketchbook.winreg; "" when no such name is configured.
			get {
				var settingName = @get("location.sketchbook.winreg");
				if(string.IsNullOrEmpty(settingName))
					return "";
				else
					return (string)SketchBase.GlobalProperties.Get("Locations", settingName, "");
			}
			set {
				var settingName = @get("location.sketchbook.winreg");
				if(string.IsNullOrEmpty(settingName))
					return;
				SketchBase.GlobalProperties.Set("Locations", settingName, value);
				UserConfigSettings.Set("Locations", settingName, value);
			}
		}

		public string AdditionalBoardSupportUrls {
			get {
				// Stored per application under "<appid> Additional Board Support Urls" as
				// comma-separated text, which ActiveBoardSupportUrls splits.
				var settingName = getId() + " Additional Board Support Urls";
				if(string.IsNullOrEmpty(settingName))
					return "";
				else
					return (string)SketchBase.GlobalProperties.Get("Locations", settingName, "");
			}
			set {
				var settingName = getId() + " Additional Board Support Urls";
				if(string.IsNullOrEmpty(settingName))
					return;
				SketchBase.GlobalProperties.Set("Locations", settingName, value);
				UserConfigSettings.Set("Locations", settingName, value);
			}
		}

		/// <summary>
		/// A packages folder the user chose for this application instead of the IDE's own.
		/// </summary>
		public string IdeDownloadedContributionsFolderOverride {
			get {
				return (string)SketchBase.GlobalProperties.Get("Locations", getId() + " Contributions Folder", "");
			}
			set {
				var settingName = getId() + " Contributions Folder";
				SketchBase.GlobalProperties.Set("Locations", settingName, value);
				UserConfigSettings.Set("Locations", settingName, value);
			}
		}

		/// <summary>
		/// The board index urls in use: the IDE's boardsmanager.additional.urls and the urls added
		/// for this application, each once.
		/// </summary>
		public List<string> ActiveBoardSupportUrls {
			get {
				var urls = new List<string>();
				// Splits both lists on commas, trims each url and keeps the first occurrence of
				// each one (case-sensitive): "a.json, b.json" plus "b.json,c.json" gives a.json,
				// b.json, c.json.
				foreach(var u in (get("boardsmanager.additional.urls") + "," + AdditionalBoardSupportUrls).Split(',')) {
					var url = u.Trim();
					if(url != "" && !urls.Contains(url))
						urls.Add(url);
				}
				return urls;
			}
		}

		/// <summary>
		/// The application's config gives the IDE location itself (location.ide.path), so the
		/// user does not choose it.
		/// </summary>
		public bool IsAutoIDE {
			get { return !string.IsNullOrEmpty(get("location.ide.path")); }
		}

		/// <summary>This application's folder in the shared cache of built cores.</summary>
		public string BuildFolderCoreCache {
			get { return Path.Combine(SketchBase.SharedCoresCachePathRoot, getId()); }
		}

		/// <summary>Shows the problems of the last package load, if there were any.</summary>
		public void ShowFinalListOfMessages(string title) {
			if(global_errors != null && global_errors.Count > 0)
				MessageBox.Show(string.Join("\r\n", global_errors), title);
		}

		/// <summary>Forgets the board support url list read from the web.</summary>
		public void clearCachedBoardUrls() {
			_cacheBoardSupportUrlHtml = null;
		}

		/// <summary>An application of the Arduino 2 IDE family.</summary>
		public bool Arduino2Enabled {
			// An exact, case-sensitive match on the application id.
			get { return getId() == "arduino20x"; }
		}

		/// <summary>
		/// The folder of the ctags program: the installed ctags tool, else the one in the IDE's
		/// tools-builder folder.
		/// </summary>
		public string CTagsExePath {
			get {
				// An installed ctags tool path, from createToolPreferences, takes precedence over
				// the IDE's bundled copy.
				var installed = _preferences == null ? "" : _preferences.get("runtime.tools.ctags.path");
				if(!string.IsNullOrEmpty(installed))
					return installed;
				var builderCtags = new DirectoryInfo(Path.Combine(IdePath, "tools-builder", "ctags"));
				if(builderCtags.Exists) {
					// Picks the last subfolder in name order as the newest version; returns ""
					// when neither source exists.
					var newest = builderCtags.GetDirectories().OrderBy(d => d.Name).LastOrDefault();
					if(newest != null)
						return newest.FullName;
				}
				return "";
			}
		}

		/// <summary>
		/// Gives a board the IDE path and the installed tools' runtime.tools.* paths it does not
		/// have yet.
		/// </summary>
		public void appendHardwareFolderPrefs(Visual.Micro.Utils.MCUPreferencesMap boardPreferences) {
			// Always overwrites runtime.ide.path, while tool paths are added only where the board
			// has none.
			boardPreferences.put("runtime.ide.path", IdePath);
			if(_preferences != null)
				boardPreferences.putAllWhereNotExists(_preferences.processingPrefsList, "runtime.tools.");
		}

		/// <summary>Creates and returns a new empty folder for temporary files.</summary>
		public string CreateTempFolder() {
			// Creates vm_ followed by 32 hex digits under the system temp folder, so each call
			// gives a distinct folder.
			var dir = Path.Combine(Path.GetTempPath(), "vm_" + Guid.NewGuid().ToString("N"));
			Directory.CreateDirectory(dir);
			return dir;
		}

		/// <summary>
		/// Uses location.sketchbook when it is set. Otherwise it tries the user's choice, then the
		/// machine-wide setting, then the IDE preference whose key is named by
		/// location.sketchbook.preferences, then the default sketchbook path. The folder is created
		/// if missing, ignoring errors. The result is stored back into location.sketchbook, so
		/// later reads take the first branch.
		/// </summary>
		public string getSketchbookPath {
			get {
				if(get("location.sketchbook") != "") {
					return Environment.ExpandEnvironmentVariables(get("location.sketchbook"));
				}
				else {
					string sketchbookPath = "";

					try {
						sketchbookPath = SketchbookPathUserChoice;
						if(string.IsNullOrEmpty(sketchbookPath)) {
							sketchbookPath = MachineConfigSettings.GetStringOrEmpty("Locations", get("location.sketchbook.winreg"));
						}
					}
					catch {
					}
					if(string.IsNullOrEmpty(sketchbookPath)) {
						// Without loaded IDE preferences the path stays empty here, and "" is
						// stored and returned.
						if(_preferences != null) {
							sketchbookPath = _preferences.get(get("location.sketchbook.preferences"));
							if(string.IsNullOrEmpty(sketchbookPath))
								sketchbookPath = DefaultSketchbookPath;
						}
					}
					try {
						var o = new DirectoryInfo(sketchbookPath);
						if(!o.Exists)
							o.Create();
					}
					catch {
					}
					set("location.sketchbook", sketchbookPath);
					return sketchbookPath;
				}
			}
		}

		public string getSketchbookHardwarePath {
			get {
				// Resolves the sketchbook path, which may create the sketchbook folder, and
				// appends "hardware".
				return getSketchbookPath + Path.DirectorySeparatorChar + "hardware";
			}
		}

		public DirectoryInfo getSketchbookHardwareFolder() {
			return new DirectoryInfo(getSketchbookHardwarePath);
		}

		public DirectoryInfo getContentFolder(string name) {
			return new DirectoryInfo(IdePath + Path.DirectorySeparatorChar + name);
		}

		public DirectoryInfo getCoreLibrariesFolder() {
			// Sets librariesCoreFolder. getLibrariesPath reads that field, so this method must be
			// called before getLibrariesPath.
			librariesCoreFolder = getContentFolder("libraries");
			return librariesCoreFolder;
		}

		public string getLibrariesPath() {
			return librariesCoreFolder.FullName;
		}

		public DirectoryInfo getHardwareFolder() {
			return getContentFolder("hardware");
		}

		public string getHardwarePath() {
			return getHardwareFolder().FullName;
		}

		/// <summary>
		/// All three allow* properties read ide.contributions.boards.allow and accept only the
		/// exact text "true"; only allowBoardsManager adds a further condition.
		/// </summary>
		public bool allowLibraryManager {
			get {
				if (@get("ide.contributions.boards.allow") == "true")
				{
					return true;
				}
				else
					return false;
			}
		}

		public bool allowBoardsManagerAny {
			get {
				if (@get("ide.contributions.boards.allow") == "true")
				{
					return true;
				}
				else
					return false;
			}
		}

		public bool allowBoardsManager {
			get {
				if (@get("ide.contributions.boards.allow") == "true")
				{
					// With ignore_unless_rewrite_found set to "true", the boards manager is
					// allowed only when platform.keys.rewrite.txt was loaded.
					if(@get("ide.contributions.boards.ignore_unless_rewrite_found") == "true")
					{
						if(IdeHardwareRewritePropertyMap == null) return false;
					}
					return true;
				}
				else
					return false;
			}
		}

		/// <summary>
		/// The load order matters: built-in hardware first, then contributed packages, which
		/// replace same-id platforms, then sketchbook hardware, which only adds new package names.
		/// Failures are collected into global_errors and returned.
		/// </summary>
		public List<string> initPackages() {
			List<string> failure = new List<string>();
			// global_errors is the same list object as failure, so errors added below are the ones
			// ShowFinalListOfMessages shows.
			global_errors = failure;
			bool indexerLoaded = false;
			FileInfo indexFile = null;

			try {
				if (allowBoardsManager) {
					indexer = new Visual.Micro.ContentAPI.contributions.packages.ContributionsIndexer(this);
					indexFile = indexer.getIndexFile();
					if(File.Exists(indexFile.FullName))
						indexerLoaded = true;
					else {
						// Creates the index file's folder and its parent so the file can be copied
						// or downloaded there later.
						if (!indexFile.Directory.Exists) {
							if(!indexFile.Directory.Parent.Exists)
								indexFile.Directory.Parent.Create();
							indexFile.Directory.Create();
						}
					}
					// 1.6.7 onwards has a local copy of the file in the ide's dist folder. Copy this to the local appdata cache folder 
					if(!File.Exists(indexFile.FullName) && Directory.Exists(indexFile.Directory.FullName)) {
						var localIndexSource = new FileInfo(getContentFolder("dist").FullName + Path.DirectorySeparatorChar + "package_index.json");
						if(localIndexSource.Exists) {
							File.Copy(localIndexSource.FullName, indexFile.FullName);
							indexerLoaded = true;
						}
						else {
						}
					}
				}

				if(indexerLoaded) {
					// Index parse problems are added to failure, and then the index is matched
					// against the IDE's hardware folder.
					indexer.parseIndex(failure);
					indexer.syncWithFilesystem(getHardwareFolder());
				}
			}
			catch {
			}

			// A fresh dictionary is used for each load, so packages from an earlier load are
			// dropped.
			_packages = new Dictionary<string, MCUTargetPackage>();
			try {
				loadHardware(getHardwareFolder());
			}
			catch(Exception ex) {
				failure.Add("Unable to load ide built-in hardware");
			}
			try {
				if(indexerLoaded) {
					loadContributedHardware(indexer);
					// Tool paths are rebuilt only when a contribution index was loaded.
					createToolPreferences(indexer);
				}
			}
			catch {
			}
			try {
				// Loaded last, so sketchbook folders only add package names that the IDE and the
				// contributions have not already used.
				loadHardware(getSketchbookHardwareFolder());
			}
			catch(Exception ex) {
				failure.Add("Unable to load sketchbook hardware");
			}
			return failure;
		}

		/// <summary>
		/// A contributed package with a new id is added whole. For an id that already exists, each
		/// contributed platform replaces the existing platform with the same id or is added beside
		/// it. For example, contributed package "p" with platform "x" replaces the built-in p's "x"
		/// but keeps its other platforms.
		/// </summary>
		private void loadContributedHardware(Visual.Micro.ContentAPI.contributions.packages.ContributionsIndexer indexer) {
			var contributedPackages = indexer.createTargetPackages();
			foreach(MCUTargetPackage package in contributedPackages) {
				if(!_packages.ContainsKey(package.getId()))
					_packages.Add(package.getId(), package);
				else
				{
					var existing = _packages[package.getId()];
					foreach(MCUTargetPlatform platform in package.platforms) {
						if(existing.getPlatforms().ContainsKey(platform.getId()))
							existing.getPlatforms().Remove(platform.getId());
						existing.getPlatforms().Add(platform.getId(), platform);
					}
				}
			}
		}

		private void createToolPreferences(Visual.Micro.ContentAPI.contributions.packages.ContributionsIndexer indexer) {
			string runtimeToolsPrefix = "runtime.tools.";
			// Removes every runtime.tools.* key first, so tools that are no longer installed lose
			// their paths.
			_preferences.removeAllKeysWithPrefix(runtimeToolsPrefix);
			var tools = indexer.getInstalledTools();
			foreach(var tool in tools) {
				var installed = tool.getDownloadableContribution().getInstalledFolder().FullName;
				// Each installed tool gets two keys: tool "gcc" version "7.3" gives
				// runtime.tools.gcc.path and runtime.tools.gcc-7.3.path, both set to the install
				// folder.
				_preferences.put(runtimeToolsPrefix + tool.Name + ".path", installed);
				_preferences.put(runtimeToolsPrefix + tool.Name + "-" + tool.Version + ".path", installed);
			}
		}
	}
}
