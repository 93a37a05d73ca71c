/*
 * Builds one MCU application from its runtime config map. It finds the IDE install path, reads the
 * IDE preferences file and version, and scans the IDE and sketchbook hardware folders into
 * packages. It then expands each platform's boards, and their cpu variants, into one cached Boards
 * list. The constructor loads preferences only when IdePath resolves, and the version and board
 * code reads _preferences, so it depends on that step. Packages must be loaded through Packages or
 * LoadAppIfNotLoaded before runtimeBoardsList is first read, because that getter walks _packages
 * directly. Boards can also build its list straight from board files, keeping menu state across
 * files.
 */
namespace processing.app
{
    using System;
    using System.IO;
    using System.Collections.Generic;
    using Visual.Micro.Utils;

    public class MCUApplication
    {
        string
          _appId;
        /// <summary>
        /// The app's config map; get and set read and write it directly.
        /// </summary>
        MCUPreferencesMap
          _appRuntimeConfig = null;
        /// <summary>
        /// IDE preferences plus runtime keys; stays null until loadIdePreferencesTxt runs from the
        /// constructor.
        /// </summary>
        Preferences
          _preferences = null;
        /// <summary>
        /// Candidate config folders in lookup order: the custom Micro Platforms folder and then the
        /// app config folder for the app id, the same pair for ide.basedon when it is set, and the
        /// default folder last. Existence is not checked here.
        /// </summary>
        internal List<string> AllPossibleAppConfigFolders
        {
            get
            {
                string appId = getId();
                List<string> options = new List<string>();
                options.Add(SketchBase.myCustomConfigPath + "\\Micro Platforms\\" + appId);
                options.Add(AppConfigLocationFullName + "\\" + appId);

                if (@get("ide.basedon") != "")
                {
                    options.Add(SketchBase.myCustomConfigPath + "\\Micro Platforms\\" + @get("ide.basedon"));
                    options.Add(AppConfigLocationFullName + "\\" + @get("ide.basedon"));
                }
                options.Add(AppConfigLocationFullName + "\\default");
                return options;
            }
        }
        private string _appConfigPlatformRootLocationFullName;
        public string AppConfigPlatformRootLocationFullName
        {
            get
            {
                // Picks the first existing folder among the same candidates, without the default.
                // Only a found path is cached, so when none exists every call probes the disk
                // again and the result stays null.
                if (string.IsNullOrEmpty(_appConfigPlatformRootLocationFullName))
                {
                    string appConfigId = getId();
                    DirectoryInfo options;
                    options = new DirectoryInfo(SketchBase.myCustomConfigPath + "\\Micro Platforms\\" + appConfigId);
                    if (!options.Exists)
                        options = new DirectoryInfo(AppConfigLocationFullName + "\\" + appConfigId);

                    if (!options.Exists && @get("ide.basedon") != "")
                        options = new DirectoryInfo(SketchBase.myCustomConfigPath + "\\Micro Platforms\\" + @get("ide.basedon"));
                    if (!options.Exists && @get("ide.basedon") != "")
                        options = new DirectoryInfo(AppConfigLocationFullName + "\\" + @get("ide.basedon"));
                    if (options.Exists)
                        _appConfigPlatformRootLocationFullName = options.FullName;
                }
                return _appConfigPlatformRootLocationFullName;
            }
        }
        private string _appConfigFileFullName = null;
        public string AppConfigFileFullName
        {
            get
            {
                return _appConfigFileFullName;
            }
            set
            {
                _appConfigFileFullName = value;
            }
        }
        private string _appConfigLocationFullName = null;
        public string AppConfigLocationFullName
        {
            get
            {
                return _appConfigLocationFullName;
            }
            set
            {
                _appConfigLocationFullName = value;
            }
        }
        MCUApplication mcuApp { get { return this; } }
        /// <summary>
        /// Reading runtimeBoardsList here means the first call builds and caches the whole board
        /// list.
        /// </summary>
        public bool HasBoards
        {
            get
            {
                if (runtimeBoardsList == null)
                    return false;
                if (runtimeBoardsList.BoardsList.Count == 0)
                    return false;
                return true;
            }
        }
        /// <summary>
        /// Joins the board's vid and pid with no separator and compares ignoring case. For vid
        /// "0x1A2B" and pid "0x0001" the caller passes "0x1a2b0x0001" in any case. The first match
        /// wins, and "" comes back when nothing matches or there are no boards.
        /// </summary>
        protected string resolveDeviceByVendorIdProductId(string readVIDPID)
        {
            if (!HasBoards)
                return "";
            else
            {
                foreach (Board board in runtimeBoardsList.BoardsList)
                {
                    string boardVIDPID = board.get("vid") + board.get("pid");
                    if (boardVIDPID.ToUpper() == readVIDPID.ToUpper())
                        return board.BoardName;
                }
                return "";
            }
        }
        /// <summary>
        /// Uses an exact, case-sensitive id match and returns the board's description rather than
        /// its name, or "" when not found.
        /// </summary>
        public string resolveDeviceByBoardID(string boardId)
        {
            if (!HasBoards)
                return "";
            else
            {
                foreach (Board board in runtimeBoardsList.BoardsList)
                {
                    if (boardId == board.getId())
                        return board.BoardDesc;
                }
                return "";
            }
        }
        /// <summary>
        /// Cache filled once by runtimeBoardsList and never cleared, so packages loaded later do
        /// not show up in it.
        /// </summary>
        Boards _runtimeBoardsList = null;
        public Boards runtimeBoardsList
        {
            get
            {
                if (_runtimeBoardsList != null)
                    return _runtimeBoardsList;
                else
                {
                    // For every platform of every package with boards, each board map gets runtime
                    // keys: IDE path, the platform system folder, the software and its original
                    // id. It gets the IDE version only when that key is missing and the version is
                    // positive. Platform preferences are then applied only for keys the board
                    // lacks.
                    _runtimeBoardsList = new Boards();
                    foreach (processing.app.MCUTargetPackage package in _packages.Values)
                        foreach (processing.app.MCUTargetPlatform tPlatform in package.getPlatforms().Values)
                        {
                            // The check is on the package, so a package without boards skips all
                            // of its platforms.
                            if (!package.HasBoards)
                                continue;
                            foreach (string boardsId in tPlatform.getBoards().Keys)
                            {
                                MCUPreferencesMap misc = tPlatform.getBoards()[boardsId];

                                misc.put("runtime.ide.path", IdePath);
                                misc.put("build.system.path", tPlatform.getFolder().FullName + "\\system");
                                misc.put("software", _preferences.get("ide.software"));

                                if (!misc.ContainsKey("runtime.ide.version") && getIdeVersion() > 0)
                                    misc.put("runtime.ide.version", getIdeVersion().ToString());

                                misc.put("originalid", boardsId);
                                if (tPlatform.getPreferences() != null)
                                    misc.putAllWhereNotExists(tPlatform.getPreferences());

                                bool setminusKey = false;
                                MapWithSubkeys cpuMenuSettings = null;
                                // Cpu variants come from the platform's custom cpu menu entry for
                                // this board. When that entry has no values, the board's own
                                // menu.cpu subtree is used instead, and setminusKey records that
                                // variant settings must be read back from that subtree. Any
                                // failure during the lookup is swallowed, leaving cpuMenuSettings
                                // as it was.
                                if (tPlatform.CustomMenus != null)
                                {
                                    try
                                    {
                                        cpuMenuSettings = tPlatform.CustomMenus.get("cpu").get(boardsId);
                                        if (cpuMenuSettings.getValues().Count == 0)
                                        {
                                            MCUPreferencesMap cpummenu = misc.createSubTree("menu");
                                            if (cpummenu.Count > 0)
                                            {
                                                cpuMenuSettings = MapWithSubkeys.createFrom(cpummenu.createSubTree("cpu"));
                                                if (cpuMenuSettings.getKeys().Count > 0)
                                                    setminusKey = true;
                                            }

                                        }
                                    }
                                    catch
                                    {
                                    }

                                }
                                // With cpu settings, one board per variant is added and no plain
                                // board; otherwise the board is added once under its own id.
                                if (cpuMenuSettings != null && cpuMenuSettings.getValues().Count > 0)
                                {
                                    string mName = misc.get("name");
                                    // Snapshot of the board values before any variant keys are
                                    // merged.
                                    MCUPreferencesMap baseMisc = new MCUPreferencesMap(misc);
                                    foreach (string itemValue in cpuMenuSettings.getKeys())
                                    {
                                        MCUPreferencesMap thisCpu;
                                        if (setminusKey)
                                            thisCpu = misc.createSubTree("menu").createSubTree("cpu").createSubTree(itemValue);
                                        else
                                            thisCpu = new MCUPreferencesMap(cpuMenuSettings.get(itemValue).getValues());

                                        // The display text is the menu value when it is non-empty,
                                        // otherwise the key. For example, board name "Board X"
                                        // with key "fast" and value "Fast clock" gives id boardsId
                                        // + "_fast" and name "Board X w/ Fast clock".
                                        string itemName = itemValue;
                                        try
                                        {
                                            if (cpuMenuSettings.getValueOf(itemValue) != "")
                                                itemName = cpuMenuSettings.getValueOf(itemValue);
                                        }
                                        catch
                                        {
                                        }
                                        // misc is rebuilt from the board values for each variant,
                                        // so keys put by an earlier variant do not reach later ones.
                                        misc = new MCUPreferencesMap(baseMisc);
                                        misc.putAll(thisCpu);
                                        string tBoardId = boardsId + "_" + itemValue;
                                        misc["name"] = mName + " w/ " + itemName;

                                        var b = mcuApp._runtimeBoardsList.Add(misc, tBoardId, tPlatform.getFolder().FullName, package, tPlatform, this);
                                        b.Properties.Add("vm.boardsource.path", tPlatform.getFolder().FullName);
                                        b.Properties.Add("vm.platformname.name", tPlatform.getName());
                                        // The architecture is the platform name in upper case,
                                        // e.g. "xyz" gives "XYZ".
                                        b.Properties.Add("build.arch", tPlatform.getName().ToUpper());
                                        
                                    }
                                }
                                else
                                {
                                    // A board without variants keeps its original id.
                                    var b = _runtimeBoardsList.Add(misc, boardsId, tPlatform.getFolder().FullName, package, tPlatform, this);
                                    b.Properties.Add("vm.boardsource.path", tPlatform.getFolder().FullName);
                                    b.Properties.Add("vm.platformname.name", tPlatform.Name);
                                    b.Properties.Add("build.arch", tPlatform.Name.ToUpper());
                                }


                            }
                        }
                    return _runtimeBoardsList;
                }
            }
        }
        Dictionary<string, MCUTargetPackage> _packages = null;
        /// <summary>
        /// Loads the hardware packages on first read, so this, unlike _packages, can be used before
        /// any explicit load.
        /// </summary>
        public Dictionary<string, MCUTargetPackage> Packages
        {
            get
            {
                if (_packages == null)
                    loadMCUApplicationPackages();
                return _packages;
            }
        }
        /// <summary>
        /// Returns the live config map itself, so changes made through it are seen by get and set.
        /// </summary>
        public MCUPreferencesMap getAll()
        {
            return _appRuntimeConfig;
        }

        MCUApplication _basedOnApp = null;
        /// <summary>
        /// Resolved from SketchBase.mcuApplications by the ide.basedon value. A missing key is
        /// swallowed and leaves null, so the lookup is repeated on every call while it stays null.
        /// </summary>
        public MCUApplication BasedOnApp
        {
            get
            {
                if (_basedOnApp == null)
                {
                    string basedOnAppId = @get("ide.basedon");
                    try
                    {
                        _basedOnApp = SketchBase.mcuApplications[@get("ide.basedon")];
                    }
                    catch
                    {
                    }
                }
                return _basedOnApp;
            }
        }
        public bool IsInstalled = false;
        string VMSoftwareRegKey = "Software\\Visual Micro";
        /// <summary>
        /// appConfigFile supplies both the config file path and its folder, and that folder is the
        /// base for config folder lookups. Without an IdePath the constructor returns early,
        /// leaving _preferences null and IsInstalled false. Errors while reading preferences are
        /// swallowed, so IsInstalled can be true with preferences only partly set.
        /// </summary>
        public MCUApplication(string appId, MCUPreferencesMap xConfig, FileInfo appConfigFile)
        {
            _appId = appId;
            _appConfigFileFullName = appConfigFile.FullName;
            _appConfigLocationFullName = appConfigFile.DirectoryName;
            _appRuntimeConfig = xConfig;

            if (IdePath == "")
                return;

            try
            {
                loadIdePreferencesTxt();
            }
            catch (Exception)
            {
            }

            if (IdePath != "")
            {
                IsInstalled = true;
            }
        }
        bool _appHasLoaded = false;
        /// <summary>
        /// Loads packages once, and only when IdePath is set. The flag is set only after a
        /// successful load and exceptions are swallowed, so a failed load is retried on the next
        /// call.
        /// </summary>
        public void LoadAppIfNotLoaded()
        {
            try
            {
                if (!_appHasLoaded)
                {
                    if (IdePath != "")
                    {
                        loadMCUApplicationPackages();
                        _appHasLoaded = true;
                    }
                }
            }
            catch
            {
            }
        }
        private void loadIdePreferencesTxt()
        {
            // Setting this process variable before expansion lets location.preferences refer to
            // the roaming application data folder through %VM_APPDATA_ROAMING%.
            Environment.SetEnvironmentVariable("VM_APPDATA_ROAMING",
                Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), EnvironmentVariableTarget.Process);
            string preferenceslocation = Environment.ExpandEnvironmentVariables(@get("location.preferences"));
            FileInfo preferencesFile = new FileInfo(preferenceslocation);
            // The fallback is used only when the primary file is missing and the fallback exists;
            // otherwise the primary path is kept even if it is missing.
            if (!preferencesFile.Exists && @get("location.preferences_fallback") != "")
            {
                preferenceslocation = Environment.ExpandEnvironmentVariables(@get("location.preferences_fallback"));
                FileInfo preferencesFile2 = new FileInfo(preferenceslocation);
                if (preferencesFile2.Exists)
                    preferencesFile = preferencesFile2;
            }

            _preferences = new Preferences(preferencesFile);

            // These runtime values are put after the file is loaded, so they are set last.
            _preferences.put("runtime.os", "windows");
            DirectoryInfo hardwareFolder = getHardwareFolder();
            _preferences.put("runtime.hardware.path", hardwareFolder.FullName);
            _preferences.put("runtime.ide.path", IdePath);

            loadIdeREVISION();
        }
        private string getIdeVersionName()
        {
            return _preferences.get("runtime.ide.version_name");
        }
        /// <summary>
        /// Returns 0 when the stored version is missing or not an integer; it needs _preferences to
        /// be loaded.
        /// </summary>
        public int getIdeVersion()
        {
            int i = 0;
            int.TryParse(_preferences.get("runtime.ide.version"), out i);
            return i;
        }

        private void loadIdeREVISION()
        {
            // Reads version.txt from the lib folder under IdePath; if that fails, REVISION keeps
            // its placeholder text.
            string librariesFolder = getContentFolder("lib").FullName;
            string versionsPath = librariesFolder + Path.DirectorySeparatorChar + "version.txt";
            string REVISION = "Default Ide Revision";
            try
            {
                REVISION = System.IO.File.ReadAllText(versionsPath).TrimEnd();
            }
            catch
            {
            }
            // Dots are removed before parsing, so "1.6.5" gives 165 and "1.6.10" gives 1610. Text
            // that still does not parse, such as the placeholder, gives 0.
            int intver = 0;
            int.TryParse(REVISION.Replace(".", ""), out intver);
            // A zero falls back to ide.default.version from the app config and then to 101, while
            // version_name still keeps the raw text.
            if (intver == 0)
            {
                try
                {
                    if (@get("ide.default.version") != "")
                        int.TryParse(@get("ide.default.version"), out intver);
                }
                catch
                {
                }
                if (intver == 0)
                    intver = 101;
            }
            _preferences.put("runtime.ide.version_name", REVISION);
            _preferences.put("runtime.ide.version", intver.ToString());
        }

        /// <summary>
        /// IDE hardware is read before sketchbook hardware. A folder name that appears in both
        /// keeps the IDE one.
        /// </summary>
        private void loadMCUApplicationPackages()
        {
            // A new dictionary, so a repeat call rebuilds packages from scratch; the cached board
            // list is not rebuilt by this.
            _packages = new Dictionary<string, MCUTargetPackage>();
            loadHardware(getHardwareFolder());
            loadHardware(getSketchbookHardwareFolder());
        }
        /// <summary>
        /// Reads _packages directly through the dictionary indexer, so packages must already be
        /// loaded, and an unknown package name throws KeyNotFoundException.
        /// </summary>
        public MCUTargetPlatform getTargetPlatform(string packageName, string platformName)
        {
            return _packages[packageName].get(platformName);
        }
        /// <summary>
        /// Walks Packages, loading them if needed, and keeps platform names in first-seen order
        /// without duplicates.
        /// </summary>
        public List<string> getUniquePlatformNameList()
        {
            List<string> result = new List<string>();
            foreach (processing.app.MCUTargetPackage package in Packages.Values)
                foreach (processing.app.MCUTargetPlatform tPlatform in package.platforms)
                {
                    if (!result.Contains(tPlatform.getName()))
                        result.Add(tPlatform.getName());
                }

            return result;
        }
        /// <summary>
        /// Each subfolder other than cores, firmwares, bootloaders or tools, in any case, becomes a
        /// package keyed by its exact folder name. A name already present is skipped, and a missing
        /// folder adds nothing.
        /// </summary>
        private void loadHardware(DirectoryInfo folder)
        {
            if (!folder.Exists)
                return;

            List<string> reservedFolderNames = new List<string>(
                new[] { "cores", "firmwares", "bootloaders", "tools" });

            foreach (DirectoryInfo subFolder in folder.GetDirectories())
            {
                if (reservedFolderNames.IndexOf(subFolder.Name.ToLower()) != -1)
                    continue;

                if (!_packages.ContainsKey(subFolder.Name))
                    _packages.Add(subFolder.Name, new MCUTargetPackage(this, subFolder.Name, subFolder));
            }
        }
        /// <summary>
        /// An explicit location.ide.path wins, after variable expansion. Otherwise the name in
        /// location.ide.winreg is looked up under Locations, first in the global properties and
        /// then in the machine settings; without such a name the path is "". The setter writes to
        /// both the global properties and the user settings, and does nothing without that name.
        /// </summary>
        public string IdePath
        {
            get
            {
                if (@get("location.ide.path") != "")
                    return Environment.ExpandEnvironmentVariables(@get("location.ide.path"));
                {
                    string idelocationreg = @get("location.ide.winreg");
                    if (string.IsNullOrEmpty(idelocationreg))
                        return "";

                    string idepath = (string)SketchBase.GlobalProperties.Get("Locations", idelocationreg, "");
                    if (string.IsNullOrEmpty(idepath))
                    {
                        idepath = Visual.Micro.LibShared.MachineConfigSettings.GetStringOrEmpty("Locations", idelocationreg);
                    }
                    return idepath;
                }
            }
            set
            {
                string idelocationreg = @get("location.ide.winreg");
                if (string.IsNullOrEmpty(idelocationreg))
                    return;
                SketchBase.GlobalProperties.Set("Locations", idelocationreg, value);
                Visual.Micro.LibShared.UserConfigSettings.Set("Locations", idelocationreg, value);
            }
        }
        public void set(String sName, String sValue)
        {
            _appRuntimeConfig.put(sName, sValue);
        }
        /// <summary>
        /// Tries the exact key first, then the key with an "ide." prefix when the first value is
        /// null or empty. So get("appid") finds ide.appid, and get("ide.basedon") also tries
        /// "ide.ide.basedon".
        /// </summary>
        public String get(String sName)
        {
            String strVal = _appRuntimeConfig.get(sName);
            if (string.IsNullOrEmpty(strVal))
                strVal = _appRuntimeConfig.get("ide." + sName);
            return strVal;
        }

        public string DefaultSketchbookPath
        {
            get
            {
                return Environment.ExpandEnvironmentVariables(@get("location.sketchbook.default"));
            }
        }
        public DirectoryInfo getSketchbookFolder()
        {
            return new DirectoryInfo(getSketchbookPath);
        }

        public DirectoryInfo getSketchbookLibrariesFolder()
        {
            return new DirectoryInfo(getSketchbookPath + "\\libraries");
        }

        public string getId()
        {
            return @get("ide.appid");
        }
        /// <summary>
        /// Returns the same ide.appid value as getId.
        /// </summary>
        public string getName()
        {
            return @get("ide.appid");
        }
        /// <summary>
        /// Falls back to name when caption is null or empty.
        /// </summary>
        public string getCaption()
        {
            string strVal = @get("caption");
            if (string.IsNullOrEmpty(strVal))
                strVal = @get("name");
            return strVal;
        }
        public string Url
        {
            get
            {
                return @get("url");
            }
        }
        public string Hint
        {
            get
            {
                return @get("hint");
            }
        }

        /// <summary>
        /// Reads only the global properties under the name in location.sketchbook.winreg and
        /// returns "" without that name. Writes go to both the global properties and the user
        /// settings.
        /// </summary>
        public string SketchbookPathUserChoice
        {
            get
            {
                string sketchbookpathreg = @get("location.sketchbook.winreg");
                if (string.IsNullOrEmpty(sketchbookpathreg))
                    return "";
                return (string)SketchBase.GlobalProperties.Get("Locations", sketchbookpathreg, "");
            }
            set
            {
                string sketchbookpathreg = @get("location.sketchbook.winreg");
                if (string.IsNullOrEmpty(sketchbookpathreg))
                    return;
                SketchBase.GlobalProperties.Set("Locations", sketchbookpathreg, value);
                Visual.Micro.LibShared.UserConfigSettings.Set("Locations", sketchbookpathreg, value);
            }
        }

        /// <summary>
        /// Lookup order: an explicit location.sketchbook, then the user choice, then the machine
        /// settings, then the preferences key named by location.sketchbook.preferences, then the
        /// default path. The last two apply only once preferences are loaded.
        /// </summary>
        public string getSketchbookPath
        {
            get
            {

                if (@get("location.sketchbook") != "")
                    return Environment.ExpandEnvironmentVariables(@get("location.sketchbook"));

                string sketchbookpath = "";
                try
                {
                    sketchbookpath = SketchbookPathUserChoice;
                    if (string.IsNullOrEmpty(sketchbookpath))
                    {
                        sketchbookpath = Visual.Micro.LibShared.MachineConfigSettings.GetStringOrEmpty("Locations", @get("location.sketchbook.winreg"));
                    }
                }
                catch
                {
                }
                if (string.IsNullOrEmpty(sketchbookpath))
                {
                    if (_preferences != null)
                    {
                        sketchbookpath = _preferences.get(@get("location.sketchbook.preferences"));
                        if (string.IsNullOrEmpty(sketchbookpath))
                            sketchbookpath = DefaultSketchbookPath;
                    }
                }
                // Creates the folder if it is missing; failures, including an empty path, are
                // swallowed.
                try
                {
                    DirectoryInfo di = new DirectoryInfo(sketchbookpath);
                    if (!di.Exists)
                        di.Create();
                }
                catch
                {
                }
                set("location.sketchbook", sketchbookpath);
                // The result has just been stored as location.sketchbook, so later calls return at
                // the first check. An empty result is stored as "", and the full search runs again
                // next time.
                return sketchbookpath;
            }
        }

        /// <summary>
        /// Reading this runs the whole sketchbook lookup, including creating the sketchbook folder.
        /// </summary>
        public string getSketchbookHardwarePath
        {
            get
            {
                return getSketchbookPath + Path.DirectorySeparatorChar + "hardware";
            }
        }
        public DirectoryInfo getSketchbookHardwareFolder()
        {
            return new DirectoryInfo(getSketchbookHardwarePath);
        }
        public DirectoryInfo getContentFolder(string name)
        {
            string idepath = IdePath;
            return new DirectoryInfo(idepath + Path.DirectorySeparatorChar + name);
        }
        DirectoryInfo librariesCoreFolder = null;
        /// <summary>
        /// Caches the folder in librariesCoreFolder; getLibrariesPath reads only that field, so
        /// this must be called first.
        /// </summary>
        public DirectoryInfo getCoreLibrariesFolder()
        {
            return librariesCoreFolder = librariesCoreFolder = getContentFolder("libraries");
        }
        public string getLibrariesPath()
        {
            return librariesCoreFolder.FullName;
        }
        public DirectoryInfo getHardwareFolder()
        {
            return getContentFolder("hardware");
        }
        public string getHardwarePath()
        {
            return getHardwareFolder().FullName;
        }
    }

    /// <summary>
    /// Holds the board list plus programmers, hardware library folders by platform name and
    /// board-file menu maps. MCUApplication fills it through the six-argument Add, while
    /// AddFromPath reads board files itself.
    /// </summary>
    public class Boards
    {
        List<Board> _boardsList = null;
        MCUPreferencesMap _boardListMenuItems = null;
        MCUPreferencesMap _boardListCpuMenuItems = null;

        Dictionary<string, List<DirectoryInfo>> _HardwareLibs = null;

        public Dictionary<string, List<DirectoryInfo>> AllHardwareLibs
        {
            get
            {
                if (_HardwareLibs == null)
                    _HardwareLibs = new Dictionary<string, List<DirectoryInfo>>();
                return _HardwareLibs;
            }
        }

        /// <summary>
        /// Appends without a duplicate check, so the same folder added twice is listed twice.
        /// </summary>
        public void AddHardwareLibPathOfPlatform(string sName, DirectoryInfo di)
        {
            if (!AllHardwareLibs.ContainsKey(sName))
                AllHardwareLibs.Add(sName, new List<DirectoryInfo>());

            List<DirectoryInfo> platformLib = AllHardwareLibs[sName];
            platformLib.Add(di);
        }
        /// <summary>
        /// An unknown name gets an empty list stored, so querying also adds an entry.
        /// </summary>
        public List<DirectoryInfo> GetFolderPathsOfPlatform(string sName)
        {
            if (!AllHardwareLibs.ContainsKey(sName))
                AllHardwareLibs.Add(sName, new List<DirectoryInfo>());

            return AllHardwareLibs[sName];
        }

        public MCUPreferencesMap BoardListCpuMenuItems
        {
            get { return _boardListCpuMenuItems; }
            set { _boardListCpuMenuItems = value; }
        }

        public MCUPreferencesMap BoardListMenuItems
        {
            get { return _boardListMenuItems; }
            set { _boardListMenuItems = value; }
        }

        internal MCUProgrammers _programmers = null;
        public MCUProgrammers Programmers
        {
            get
            {
                if (_programmers == null)
                    _programmers = new MCUProgrammers();
                return _programmers;
            }
        }

        /// <summary>
        /// Position of the first board whose BoardName equals name exactly, or -1 when there is
        /// none.
        /// </summary>
        public int IndexOf(string name)
        {
            int idx = 0;
            foreach (Board b in BoardsList)
            {
                if (b.BoardName == name)
                    return idx;
                idx++;
            }
            return -1;
        }

        public List<Board> BoardsList
        {
            get
            {
                if (_boardsList == null)
                    _boardsList = new List<Board>();
                return _boardsList;
            }
        }
        /// <summary>
        /// setDefaults runs last, after the package, platform and app are attached.
        /// </summary>
        internal Board Add(MCUPreferencesMap src, string bName, string BoardsTxtLocation,
          MCUTargetPackage pkg, MCUTargetPlatform plt, MCUApplication app
          )
        {
            var b = Add(src, bName, BoardsTxtLocation);
            b.TargetPackage = pkg;
            b.TargetPlatform = plt;
            b.Mcuapp = app;
            b.setDefaults();
            return b;
        }
        /// <summary>
        /// The board is listed before its programmer is checked. A non-empty upload.using is
        /// matched by name in Programmers: no match marks ProgrammerInvalid, and a match links the
        /// programmer. An empty value leaves both unset.
        /// </summary>
        internal Board Add(MCUPreferencesMap src, string bName, string BoardsTxtLocation)
        {
            Board mybrd = new Board(src, bName, BoardsTxtLocation);
            BoardsList.Add(mybrd);
            mybrd.BoardsTxtLocation = BoardsTxtLocation;
            string usesProg = mybrd.get("upload.using");
            if (usesProg != "")
            {
                {
                    int pIdx = Programmers.IndexOf(usesProg);
                    if (pIdx < 0)
                        mybrd.ProgrammerInvalid = true;
                    else
                    {
                        mybrd.Programmer = Programmers.ProgrammerList[pIdx];
                    }
                }
            }
            return mybrd;
        }


        public Boards()
        {
        }
        String boardPlatformName = "";
        /// <summary>
        /// With SketchBase.REVISION of 150 or more, every boards.txt and then every vmboards.txt
        /// anywhere below the path is read, each with its folder name as the platform name. Below
        /// 150, only the given folder is read, vmboards.txt is preferred over boards.txt, the
        /// platform name is empty, and nothing happens when neither file exists.
        /// </summary>
        public void AddFromPath(String BoardsFilePath)
        {
            if (SketchBase.REVISION >= 150)
            {
                DirectoryInfo rootd = new DirectoryInfo(BoardsFilePath);
                foreach (FileInfo fileInfo in rootd.GetFiles("boards.txt", SearchOption.AllDirectories))
                {
                    _AddFromPath(fileInfo.DirectoryName, fileInfo.Name, fileInfo.FullName, fileInfo.Directory.Name);
                }
                foreach (FileInfo fileInfo in rootd.GetFiles("vmboards.txt", SearchOption.AllDirectories))
                {
                    _AddFromPath(fileInfo.DirectoryName, fileInfo.Name, fileInfo.FullName, fileInfo.Directory.Name);
                }
            }
            else
            {
                string boardsTxt = "boards.txt";
                string vmboardstxt = "vmboards.txt";
                {
                    boardsTxt = BoardsFilePath + Path.DirectorySeparatorChar + vmboardstxt;
                    FileInfo boardsFile = new FileInfo(boardsTxt);
                    if (!boardsFile.Exists)
                    {
                        boardsTxt = BoardsFilePath + Path.DirectorySeparatorChar + "boards.txt";
                        boardsFile = new FileInfo(boardsTxt);
                    }

                    if (!boardsFile.Exists)
                        return;
                    _AddFromPath(BoardsFilePath, boardsFile.Name, boardsFile.FullName, "");
                    return;
                }
            }
        }


        /// <summary>
        /// A missing file is ignored. Library subfolders are registered under platformName, and
        /// platform.txt, when present, supplies defaults that each board takes only for keys it
        /// lacks. Any error while reading the boards file is swallowed, and boards added so far are
        /// kept.
        /// </summary>
        public void _AddFromPath(String BoardsFilePath, string fileName, string _fullFileName, string platformName)
        {
            FileInfo fileInfo = new FileInfo(_fullFileName);
            if (!fileInfo.Exists)
                return;
            MCUPreferencesMap platformPrefs = new MCUPreferencesMap();

            DirectoryInfo libfolderInfo = new DirectoryInfo(BoardsFilePath + "\\libraries");
            if (libfolderInfo.Exists)
                foreach (DirectoryInfo libfinfo in libfolderInfo.GetDirectories())
                {
                    AddHardwareLibPathOfPlatform(platformName, libfinfo);
                }


            FileInfo platformFile = new FileInfo(BoardsFilePath + "\\platform.txt");
            if (platformFile.Exists)
            {
                try
                {
                    platformPrefs.load(platformFile);
                    boardPlatformName = platformPrefs.get("name");
                    // The platform name is removed so that boards lacking a name do not take the
                    // platform's; it is kept in boardPlatformName.
                    platformPrefs.Remove("name");
                }
                catch (Exception)
                {
                }
            }
                try
                {
                    MCUPreferencesMap boardFile = new MCUPreferencesMap();
                    boardFile.load(fileInfo);
                    Dictionary<string, MCUPreferencesMap> toplevelitems = boardFile.createFirstLevelMap();
                    foreach (string bName in toplevelitems.Keys)
                    {
                        MCUPreferencesMap misc = new MCUPreferencesMap(toplevelitems[bName]);

                        // The runtime keys come from the global properties and SketchBase.REVISION
                        // and overwrite any runtime.ide.version from the file. originalname keeps
                        // the file's name before any variant suffix.
                        misc.put("runtime.ide.path", SketchBase.GlobalProperties.ArduinoDirectory);
                        misc.put("build.system.path", BoardsFilePath + "\\system");
                        misc.put("software", "ARDUINO");
                        misc.put("runtime.ide.version", SketchBase.REVISION.ToString());
                        misc.put("originalname", misc.get("name"));
                        if (platformPrefs != null)
                            misc.putAllWhereNotExists(platformPrefs);

                        // The menu entry is stored rather than added as a board, and its cpu
                        // subtree drives the variants. It stays on this Boards across files, so
                        // boards read before it use the menu from an earlier file, or none.
                        if (bName == "menu")
                        {
                            BoardListMenuItems = misc;
                            BoardListCpuMenuItems = misc.createSubTree("cpu");
                        }
                        else
                        {
                            MCUPreferencesMap cpumenu = null;
                            Dictionary<string, MCUPreferencesMap> cpumenuitems = null;
                            if (BoardListCpuMenuItems != null)
                            {
                                cpumenu = BoardListCpuMenuItems.createSubTree(bName);
                                cpumenuitems = cpumenu.createFirstLevelMap();

                            }
                            // Each cpu item yields a board with id bName_item and the item key
                            // appended after " w/ ". For example, board "b1" with items "x" and
                            // "y" gives "b1_x" and "b1_y".
                            if (cpumenuitems != null && cpumenuitems.Count > 0)
                            {
                                MCUPreferencesMap baseMisc = new MCUPreferencesMap(misc);
                                foreach (string itemValue in cpumenuitems.Keys)
                                {
                                    MCUPreferencesMap thiscpu = cpumenuitems[itemValue];
                                    misc.putAll(thiscpu);
                                    string idName = bName + "_" + itemValue;
                                    misc["name"] = misc.get("name") + " w/ " + itemValue;
                                    var b = Add(misc, idName, BoardsFilePath);
                                    b.Properties.Add("vm.boardsource.path", BoardsFilePath);
                                    b.Properties.Add("vm.boardsource.name", fileName);
                                    b.Properties.Add("vm.platformname.name", platformName);
                                    b.Properties.Add("build.arch", platformName);
                                    // misc is reset after each variant, so each variant starts
                                    // from the board values with the shared runtime keys.
                                    misc = new MCUPreferencesMap(baseMisc);
                                }
                            }
                            else
                            {
                                // A board without cpu items keeps its id, and its architecture is
                                // the platform name in upper case.
                                var b = Add(misc, bName, BoardsFilePath);
                                b.Properties.Add("vm.boardsource.path", BoardsFilePath);
                                b.Properties.Add("vm.boardsource.name", fileName);
                                b.Properties.Add("vm.platformname.name", platformName);
                                b.Properties.Add("build.arch", platformName.ToUpper());
                            }
                        }
                    }
                }
                catch (Exception)
                {
                }
        }
    }
}
