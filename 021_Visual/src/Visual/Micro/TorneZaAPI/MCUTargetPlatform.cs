/*
 * Loads one hardware platform of a package from its own folder and from the application's config
 * Hardware folder: boards and menus, layered platform properties, programmers, IntelliSense header
 * text and library lists, and it resolves a sketch's included headers to libraries. Every
 * constructor runs _MCUTargetPlatform, which fills boards, then merges property files into
 * preferences so that the file loaded first keeps a key. A snapshot of those properties lets
 * ApplyPlatformPropertiesForBoard restore them and reapply the inherited and final layers, the
 * programmers and the library scan for a chosen board. getlibs scans the folders from
 * getPlatformLibraryFolders, filters them by architecture and builds a header table.
 * getImportedLibsOfSketch uses that table and the name lookups, and caches its result per header
 * list. Most file reads swallow their exceptions, so a missing or broken file leaves its member at
 * the default.
 */
using System;
using System.Management;
using System.IO;
using System.Linq;
using System.Collections.Generic;
using System.Xml.Serialization;
using Visual.Micro.Utils;
using Visual.Micro.ContentAPI.contributions.packages;

namespace Visual.Micro.TorneZaAPI
{
    public class MCUTargetPlatform
    {

		#region SECTION_VARS

        /// <summary>
        /// Set to the platform name by _MCUTargetPlatform; uniqueId prefixes it with the package
        /// name.
        /// </summary>
        internal String id;
        String name;
        /// <summary>
        /// Platform root folder. boards.txt, platform.txt, programmers.txt and the libraries and
        /// cores subfolders are all read relative to it.
        /// </summary>
        internal DirectoryInfo folder = null;
        /// <summary>
        /// The boards file in use: vmboards.txt when it exists, else boards.txt. It is set to null
        /// when neither exists and no board map was passed in.
        /// </summary>
        internal FileInfo boardsFile = null;

        /// <summary>
        /// Board id mapped to that board's keys with the id part removed. Hidden, nameless and
        /// near-empty boards are dropped, and the "menu" group is taken out.
        /// </summary>
        Dictionary<string, MCUPreferencesMap> boards = null;

        /// <summary>
        /// Programmer id mapped to its settings. LoadPlatformProgrammersTXT rebuilds it each time
        /// the inherited layer is applied, and it can be the same dictionary object as another
        /// platform's.
        /// </summary>
        Dictionary<string, MCUPreferencesMap> programmers = null;
        /// <summary>
        /// Merged platform properties. The constructor fills them in layers, and
        /// ApplyPlatformPropertiesForBoard replaces them with a copy of originalPlatformProperties
        /// before it reapplies layers.
        /// </summary>
        MCUPreferencesMap preferences = null;

        MCUTargetPackage mcuTargetPackage = null;
        /// <summary>
        /// Lazily filled by the two folder-name properties below. Once set they are never cleared,
        /// so later changes on disk are not seen.
        /// </summary>
        private List<String /* short folder names */> _hardwareSubFolderNames;
        private List<String /* short folder names */> _coreSubFolderNames;
        /// <summary>
        /// The alias passed to the constructor. The three-argument constructor passes an empty
        /// string.
        /// </summary>
        public String originalName;

        /// <summary>
        /// Copy of preferences taken after the platform.txt-type files and the path overrides but
        /// before the inherited, global and final layers, so restoring it drops those three layers.
        /// </summary>
        private MCUPreferencesMap originalPlatformProperties {
            get;
            set;
        }

        private Dictionary<string, MCUPreferencesMap> originalPlatformProgrammers {
            get;
            set;
        }

        public MCUPreferencesMap OriginalPlatformProperties
        {
            get { return originalPlatformProperties; }
        }

        public Dictionary<string, MCUPreferencesMap> OriginalPlatformProgrammers
        {
            get { return originalPlatformProgrammers; }
        }
        /// <summary>
        /// Text of the first intellisense.code.h found by the constructor's path search. It stays
        /// empty when none of the candidates exists.
        /// </summary>
        public String IntellisenseCodeTEXT = "";
        public String IntellisenseCoreRedefinesCodeTEXT = "";//redefinitions for core (mostly c++ core) by external code

        /// <summary>
        /// Builds a display name from name plus, when originalName is not null, the alias and
        /// package name. For example, "avr" made by the three-argument constructor in package
        /// "arduino" gives "avr (), Pkg=arduino", because the alias is the empty string.
        /// </summary>
        public override String ToString()
        {
            String r = name;
            if (r == null)
                r = "";
            if (originalName != null)
                r += " (" + originalName + "), Pkg=" + package.getName();
            return r;
        }

        #endregion
        #region SECTION_GETTERS_SETTERS

        public void setVersion(int ver){
        	_versionInt = ver;
        }
        private int _versionInt;
        public int getVersion(){
        	return _versionInt;
        }

        public String Name {
            get { return name; }
            set { name = value; }
        }

        /// <summary>
        /// Reads the "name" property of the merged preferences, or an empty string while
        /// preferences is null.
        /// </summary>
        public String BoardsMenuCaption
        {
            get{ if(preferences!=null)return preferences.get("name"); else return "";}
        }

		/// <summary>
		/// Keys loaded from board.append.txt under the config Hardware folder, looked up first by
		/// folder name and then by platform name. It stays null when neither file exists.
		/// </summary>
		public Visual.Micro.Utils.MCUPreferencesMap boardMorePrefs = null;

        /// <summary>
        /// The "menu" group of the boards file. menuOptions splits it by its first key part, and
        /// customMenus is built from the same map.
        /// </summary>
        Visual.Micro.Utils.MCUPreferencesMap menus = null;
        Dictionary<string, MCUPreferencesMap> menuOptions = null;
        MapWithSubkeys customMenus = null;
        public MapWithSubkeys CustomMenus
        {
            get { return customMenus; }
        }

        public string BoardIdEnsureUnique(string id)
        {
            string new_id = package.getName() + "_" + getName() + "_" + id;
            new_id = id;
            return new_id;
        }

        public string LastSelectedBoardPlatformTypeKey
        {
            get;
            internal set;
        }

        /// <summary>
        /// Returns the board's keys that sit under the "menu" prefix, as createSubTree builds them
        /// from the given board map.
        /// </summary>
        public MCUPreferencesMap CustomBoardOptions(MCUPreferencesMap board)
        {
            return board.createSubTree("menu");
        }

        /// <summary>
        /// Names of the immediate subfolders of the platform folder, read on first access only.
        /// GetDirectories throws when the folder does not exist. XmlSerializer ignores this
        /// property.
        /// </summary>
        [XmlIgnoreAttribute]
        public List<String> hardwareSubFolderNames
        {
            get
            {
                if (_hardwareSubFolderNames == null)
                {
                    _hardwareSubFolderNames = new List<string>();
                    foreach (DirectoryInfo d in folder.GetDirectories())
                    {
                        _hardwareSubFolderNames.Add(d.Name);
                    }
                }
                return _hardwareSubFolderNames;
            }
        }

        /// <summary>
        /// Names of the subfolders of the platform's "cores" folder, read once. The list is empty
        /// when there is no cores folder.
        /// </summary>
        [XmlIgnoreAttribute]
        public List<String> coreSubFolderNames
        {
            get
            {
                if (_coreSubFolderNames == null)
                {
                    _coreSubFolderNames = new List<string>();
                    DirectoryInfo coresFolder = new DirectoryInfo(folder.FullName + "\\cores");
                    if (coresFolder.Exists)
                    {
                        foreach (DirectoryInfo d in coresFolder.GetDirectories())
                        {
                            _coreSubFolderNames.Add(d.Name);
                        }
                    }
                }
                return _coreSubFolderNames;
            }
        }

        [XmlIgnoreAttribute]
        public MCUTargetPackage package
        {
            get { return mcuTargetPackage; }
            set { mcuTargetPackage = value; }
        }

        private MCUTargetPlatform targetPlatform
        {
            get{return this;}
        }

        /// <summary>
        /// Reached through the owning package, so mcuTargetPackage must be set before any member
        /// that uses it runs; _MCUTargetPlatform assigns it first.
        /// </summary>
        private MCUApplication mcuApplication
        {
            get { return mcuTargetPackage.mcuApplication; }
        }

        /// <summary>
        /// Builds four candidate debugger folders per app config folder, in priority order. For a
        /// config folder X and platform "avr" this yields X\hardware\avr\debuggers,
        /// X\hardware\debuggers, X\avr\debuggers and X\debuggers, then the same four for the next
        /// folder.
        /// </summary>
        internal List<String> AllPossibleDebuggerFolders
        {
            get {
                List<String> l = this.mcuApplication.AllPossibleAppConfigFolders;
                List<String> p = new List<string>();
                foreach (String s in l)
                {
                    string firstPart = s;

                    p.Add(firstPart + @"\hardware\" + getName() + @"\debuggers");
                    p.Add(firstPart + @"\hardware\debuggers");
                    p.Add(firstPart + @"\" + getName() + @"\debuggers");
                    p.Add(firstPart + @"\debuggers");
                }
                return p;
            }
        }

        /// <summary>
        /// Returns the full path of the first listed folder that exists, so list order is priority
        /// order, or an empty string when none exists.
        /// </summary>
        private string FindFirstFolderThatExists(List<string> l)
        {
            foreach (string s in l)
            {
                DirectoryInfo di = new DirectoryInfo(s);
                if (di.Exists)
                    return di.FullName;
            }
            return "";
        }

        /// <summary>
        /// Only a non-empty result is cached, so when no debugger folder exists the search runs
        /// again on every access.
        /// </summary>
        private string _debuggersRootPath_saved = null;
        private string _debuggersRootPath
        {
            get {
                if (!string.IsNullOrEmpty(_debuggersRootPath_saved))
                    return _debuggersRootPath_saved;

                _debuggersRootPath_saved = this.FindFirstFolderThatExists(this.AllPossibleDebuggerFolders);

                return _debuggersRootPath_saved;
            }
        }

        private Dictionary<string, MCUPreferencesMap> _AllKnownProgrammers = null;
        /// <summary>
        /// Merges this platform's programmers with those of same-named platforms in every other
        /// package; the first id seen wins. The result is cached on the first call and
        /// RestoreOriginalPlatformConfig does not clear it, so later programmer reloads do not show
        /// here. When programmers is null the result is an empty dictionary, and that is cached
        /// too.
        /// </summary>
        public Dictionary<string, MCUPreferencesMap> getAllKnownProgrammersOfPlatformName()
        {
            if (_AllKnownProgrammers != null)
                return _AllKnownProgrammers;

            _AllKnownProgrammers = new Dictionary<string, MCUPreferencesMap>();

            if (programmers != null)
            {
                foreach (KeyValuePair<string, MCUPreferencesMap> kp in programmers)
                {
                    if (_AllKnownProgrammers.ContainsKey(kp.Key))
                    {
                        continue;
                    }
                    _AllKnownProgrammers.Add(kp.Key, kp.Value);
                }


                // Packages without a platform of this name, or whose entry is this instance, are
                // skipped. Another package's "avr" platform only contributes programmer ids that
                // this platform lacks.
                foreach (KeyValuePair<string, MCUTargetPackage> kp in mcuApplication.Packages)
                {
                    MCUTargetPackage pkg = kp.Value;
                    if (!pkg.getPlatforms().ContainsKey(name))
                        continue;
                    MCUTargetPlatform pl = null;
                    pl = pkg.getPlatforms()[name];
                    if (pl == null)
                        continue;

                    if (pl.Equals(this))
                        continue;

                    foreach (KeyValuePair<string, MCUPreferencesMap> kp2 in pl.programmers)
                    {
                        if (_AllKnownProgrammers.ContainsKey(kp2.Key))
                        {
                            continue;
                        }
                        _AllKnownProgrammers.Add(kp2.Key, kp2.Value);
                    }

                }
            }

            return _AllKnownProgrammers;

        }
        public Dictionary<string, MCUPreferencesMap> Programmers
        {
            get { return programmers; }
        }

        SketchLibraryList sketchlibraries = null;
        SketchLibraryList sketchlibrariesUnfiltered = null;

        #endregion
        #region SECTION_CONSTRUCTORS

        public MCUTargetPlatform(MCUTargetPackage p, String _name, DirectoryInfo _folder)
        {_MCUTargetPlatform(p, _name, _folder, "", null);
        }
        /// <summary>
        /// Platform known under an alias; the alias is kept in originalName and shown by ToString.
        /// </summary>
        public MCUTargetPlatform(MCUTargetPackage p, String _name, DirectoryInfo _folder, String aliasPlatformName)
        {
            _MCUTargetPlatform(p, _name, _folder, aliasPlatformName, null);
        }
        //used to create virtual platforms for groups of pre-existing boards
        public MCUTargetPlatform(MCUTargetPackage p, String _name, DirectoryInfo _folder, String aliasPlatformName, Dictionary<string, MCUPreferencesMap> boards)
        {
            _MCUTargetPlatform(p, _name, _folder, aliasPlatformName, boards);
        }

        /// <summary>
        /// Splits each key at its first dot into a board id and the rest, and groups the rests by
        /// id. For example, "uno.name" and "uno.upload.speed" give r["uno"] holding "name" and
        /// "upload.speed". Keys without a dot are dropped.
        /// </summary>
        Dictionary<string, MCUPreferencesMap> createFirstLevelUniqueBoardIdMap(MCUPreferencesMap pmap)
        {
            Dictionary<string, MCUPreferencesMap> r = new Dictionary<string, MCUPreferencesMap>();
            Dictionary<string, string>.KeyCollection ks = pmap.Keys;
            foreach (string k in ks)
            {
                int i = k.IndexOf('.');
                if (i == -1)
                    continue;
                string boardName = k.Substring(0, i);
                boardName = BoardIdEnsureUnique(boardName);//auto fix potential name collisions


                string restOfKey = k.Substring(i + 1);
                if (!r.ContainsKey(boardName))
                    r[boardName] = new MCUPreferencesMap();
                r[boardName][restOfKey] = pmap[k];
            }
            return r;
        }

        /// <summary>
        /// Builds the ordered list of library folders that getlibs scans, cached until
        /// RestoreOriginalPlatformConfig clears it. The order is: solution libraries, the
        /// sketchbook hardware copy, sketchbook libraries (unless the priority setting is "false"),
        /// the platform's libraries, the base platform's libraries, sketchbook libraries (when it
        /// is "false"), the debuggers root, build.core.libraries.path, solution IDE libraries, IDE
        /// content libraries, then the config Hardware\&lt;name&gt;\libraries. scanLibraries walks
        /// the folders in this order.
        /// </summary>
        public List<DirectoryInfo> getPlatformLibraryFolders()
        {
            if (_cachePlatformLibraryFolders != null)
                return _cachePlatformLibraryFolders;
            var folderToLibraryFolders = folder;

            // FindMissingLibOfAnyArchitectureByHeaderName searches this field, so this call also
            // sets that method's search roots.
            this.librariesFolders = new List<DirectoryInfo>();

            if (!string.IsNullOrEmpty(SketchBase.CurrentSolution.SolutionLibrariesPath))
            {
                this.librariesFolders.Add(new DirectoryInfo(
                    SketchBase.CurrentSolution.SolutionLibrariesPath
                ));
            }

            try {
                // Runs only when the sketchbook hardware path does not start with the platform
                // folder path. The candidate folder is added only if it exists, and any exception
                // skips it.
                if (mcuApplication.getSketchbookHardwareFolder().FullName.IndexOf(folderToLibraryFolders.FullName) != 0)
                {
                    String s = mcuApplication.getSketchbookHardwareFolder().FullName + @"\" + package.getName() + @"\" + folderToLibraryFolders + @"\libraries";
                    if (Directory.Exists(s))
                    {
                        this.librariesFolders.Add(new DirectoryInfo(s));
                    }
                }
            } catch {}

            // When the setting is missing or has any value other than "false", the sketchbook
            // libraries come before the platform's own libraries. With "false" they are added
            // further down, after the base platform libraries. Exactly one of this branch and the
            // later one runs.
            if (mcuApplication.get("vm.library.sketchbook-over-architecture.priority") != "false")
            {
                this.librariesFolders.Add(mcuApplication.getSketchbookLibrariesFolder());
            }

            try
            {
                // Added whether or not the folder exists; scanLibraries returns an empty list for
                // a missing folder.
                this.librariesFolders.Add(new DirectoryInfo(Path.Combine(folderToLibraryFolders.FullName, "libraries")));
            }
            catch { }

            try {
                // The base platform folder, set from a board's vm.base.platform.path, adds its
                // libraries only when it differs from this platform's own folder.
                if (ideHardwarePlatformBaseFolderFullName != null)
                {
                    if (ideHardwarePlatformBaseFolderFullName != folder.FullName)
                        this.librariesFolders.Add(new DirectoryInfo(Path.Combine(ideHardwarePlatformBaseFolderFullName, "libraries")));
                }
            }catch {}

            if (mcuApplication.get("vm.library.sketchbook-over-architecture.priority") == "false")
            {
                this.librariesFolders.Add(mcuApplication.getSketchbookLibrariesFolder());
            }

            try
            {
                // When no debugger folder exists the path is empty, so the DirectoryInfo
                // constructor throws and the catch leaves the entry out of the list.
                this.librariesFolders.Add(new DirectoryInfo(this._debuggersRootPath));
            }
            catch { }

	        // runtime.ide.path is stored first so that it is already in preferences when
	        // getMergeAndToString builds the path from the build.core.libraries.path value.
	        if (getPreferences().get("build.core.libraries.path")!="") {
                getPreferences().put("runtime.ide.path", mcuApplication.IdePath);
		        var path = getPreferences().getMergeAndToString("build.core.libraries.path");
                this.librariesFolders.Add(new DirectoryInfo(path));
	        }
            
            if (!string.IsNullOrEmpty(SketchBase.CurrentSolution.SolutionIDELibrariesPath))
            {
                this.librariesFolders.Add(new DirectoryInfo(
                    SketchBase.CurrentSolution.SolutionIDELibrariesPath
                ));
            }

            this.librariesFolders.Add(mcuApplication.getContentFolder("libraries"));

            try
            {
                // Added only when it exists, unlike the platform's own libraries folder above.
                string pln = mcuApplication.AppConfigPlatformRootLocationFullName + "\\" + "Hardware" + "\\" + getName();
                DirectoryInfo _libraryFolder = new DirectoryInfo(Path.Combine(pln, "libraries"));
                if (_libraryFolder.Exists)
                {
                    this.librariesFolders.Add(_libraryFolder);
                }
            }
            catch { }

            _cachePlatformLibraryFolders = this.librariesFolders;
      
            return this.librariesFolders;
        }

        /// <summary>
        /// Recomputed on every read from name, folder and preferences. For platform "AVR" in folder
        /// "avr" with compiler.cpp.cmd "avr-g++", the result is ["avr", "avr"]: the folder name is
        /// skipped as a duplicate, but the compiler prefix is not checked.
        /// vm.additional_architectures is split on commas with no trimming, so "a, b" adds "a" and
        /// " b".
        /// </summary>
        public string[] architectures
        {
            get
            {
                List<String> archs = new List<string>();

                archs.Add(getName().ToLower());//how the IDE ideologically handled architectures in the past

                if (folder!=null)
                    if(!archs.Contains(folder.Name.ToLower()))
                        archs.Add(folder.Name.ToLower());//sometimes these can be more different than the official name, so enable matching

				if(getPreferences().get("vm.additional_architectures")!="")
				{
					try{
						archs.AddRange(getPreferences().get("vm.additional_architectures").Split(','));
					}catch{}
				}
				
				try{
					//compiler.cpp.cmd=avr-g++ - new key allows for the new esp32, boards that use a unique architecture that dont advertise a new one.
					if(getPreferences().get("compiler.cpp.cmd")!=""){
						// Takes the text before the first dash, so "xtensa-esp32-elf-g++" gives
						// "xtensa". A command with no dash is added whole.
						String architecture=getPreferences().get("compiler.cpp.cmd").Split('-')[0];
						archs.Add(architecture);
					}
				}catch{}
                return archs.ToArray();
            }
        }

		/// <summary>
		/// Set by getPlatformLibraryFolders; until that first call it is null, and
		/// FindMissingLibOfAnyArchitectureByHeaderName then returns null.
		/// </summary>
		List<DirectoryInfo> librariesFolders = null;
        List<DirectoryInfo> _cachePlatformLibraryFolders = null;
        /// <summary>
        /// Maps each lowercased header file name to every filtered library that has it;
        /// popuplateAllLibHeadersWithDuplicates rebuilds it.
        /// </summary>
        Dictionary<String,List<SketchLibrary>>  allLibraryHeadersTable = null;

        #endregion

        #region LOADING_SECTION_HANDLING

        List<System.Exception> _loaderExceptions = null;

        /// <summary>
        /// Shared body of all constructors, and its order matters. The package is set first because
        /// mcuApplication reads through it, and boards and menus come next. Platform.txt-type files
        /// then fill preferences in priority order, and the snapshot is taken before the inherited,
        /// global and final layers. The inherited layer also loads programmers and scans libraries.
        /// </summary>
        void _MCUTargetPlatform(MCUTargetPackage p, String _name, DirectoryInfo _folder, String originalPlatformName, Dictionary<string, MCUPreferencesMap> use_these_boards)
        {
            mcuTargetPackage = p;
            originalName = originalPlatformName;
            this.Name = _name;
            id = _name; //until we have a better way to determine id for a platform instance

            folder = _folder;
            boards = new Dictionary<string, MCUPreferencesMap>();
            programmers = new Dictionary<string, MCUPreferencesMap>();
            preferences = new MCUPreferencesMap();


            //scan for board.append.txt
    try{ //this simple IO should not generate exceptions
            // board.append.txt is looked up under Hardware\<folder name> first and
            // Hardware\<platform name> second. Any IO error leaves boardMorePrefs null.
            FileInfo boardFileAppend = new System.IO.FileInfo(mcuApplication.AppConfigPlatformRootLocationFullName+@"\"+"Hardware"+@"\" + _folder.Name + @"\"+"board.append.txt");
            if (!boardFileAppend.Exists) boardFileAppend = new System.IO.FileInfo(mcuApplication.AppConfigPlatformRootLocationFullName + @"\" + "Hardware" + @"\" + name + @"\"+"board.append.txt");
            if (boardFileAppend.Exists)
            {
                boardMorePrefs = new MCUPreferencesMap();
                boardMorePrefs.load(File.ReadAllLines(boardFileAppend.FullName));
            }
    } catch { }
            
            try
            {

                // vmboards.txt takes precedence over boards.txt. boardsFile is set even when a
                // board map was passed in.
                boardsFile = new System.IO.FileInfo(_folder.FullName + @"\" + "vmboards.txt");
                if (!boardsFile.Exists)//using second preference
                    boardsFile = new System.IO.FileInfo(_folder.FullName + @"\" + "boards.txt");

                if (use_these_boards != null)//virtual platform (one created for groups of pre-existing boards)
                {
                    boards = use_these_boards;

                    // The append file is only merged when the supplied boards carry a "menu"
                    // group. Otherwise menus and customMenus stay null for this platform.
                    if (boards.ContainsKey("menu"))
                    {
                        string[] boardsAppendContentLines = null;

                        // Here the append file is looked up only by platform name, not by folder
                        // name.
                        FileInfo boardsFileAppend = new System.IO.FileInfo(mcuApplication.AppConfigPlatformRootLocationFullName + @"\" + "Hardware" + @"\" + name + @"\" + "boards.append.txt");
                        if (boardsFileAppend.Exists)
                            boardsAppendContentLines = File.ReadAllLines(boardsFileAppend.FullName);

                        MCUPreferencesMap full_boards_txt = new MCUPreferencesMap();
                        full_boards_txt.load(boardsFileAppend, boardsAppendContentLines);

                        Dictionary<string /* boardId */, MCUPreferencesMap /* key-value map */> uniqueSubMapsWithBoardIdsAsKeys = createFirstLevelUniqueBoardIdMap(full_boards_txt);
                        
                        // Each row of the append file is copied into the matching supplied board.
                        // A board id that appears only in the append file is skipped, so it never
                        // becomes a new board.
                        foreach (KeyValuePair<string, MCUPreferencesMap> row in uniqueSubMapsWithBoardIdsAsKeys)
                        {
                            foreach (KeyValuePair<string, string> kvp in uniqueSubMapsWithBoardIdsAsKeys[row.Key])
                            {
                                if (boards.ContainsKey(row.Key))
                                    boards[row.Key].Add(kvp.Key, kvp.Value);//add additional board rows to pre-existing boards, (w/o adding to menus though as menus are populated already)
                                else
                                {
                                    //a board id only found in the boards.append.txt file, was encountered in the wild once...
                                    full_boards_txt = full_boards_txt.RemoveAllStartingWith(row.Key);
                                    continue;
                                }
                            }
                        }
                        
                        // The menu group is taken out of boards after its parts are extracted, so
                        // afterwards boards holds only real board ids.
                        menus = boards["menu"];
                        if (menus != null)
                            menuOptions = menus.createFirstLevelMap();
                        customMenus = MapWithSubkeys.createFrom(boards["menu"]); 
                        boards.Remove("menu");
                    }
                }
                else
                {
                    // Without a supplied board map, the boards.txt content and any
                    // boards.append.txt lines are loaded into one map and then split into boards.
                    if (boardsFile.Exists)//scan all board definitions in boards.txt file
                    {
                        //load append file, needed for patching up the menu, especially for esp32/teensy which really need merging
                        string[] boardsAppendContentLines = null;

                        MCUPreferencesMap boards_txt = new MCUPreferencesMap();
                        try
                        {
                            // Search order is Hardware\<folder name>\boards.append.txt, then
                            // Hardware\<platform name>\boards.append.txt. If neither exists the
                            // lines stay null.
                            FileInfo boardsFileAppend = new System.IO.FileInfo(mcuApplication.AppConfigPlatformRootLocationFullName + @"\" + "Hardware" + @"\" + _folder.Name + @"\" + "boards.append.txt");
                            if (!boardsFileAppend.Exists)
                                boardsFileAppend = new System.IO.FileInfo(mcuApplication.AppConfigPlatformRootLocationFullName + @"\" + "Hardware" + @"\" + name + @"\" + "boards.append.txt");
                            if (boardsFileAppend.Exists)
                                boardsAppendContentLines = File.ReadAllLines(boardsFileAppend.FullName);
                        }
                        catch (System.Exception)
                        {
                        }
                        
                        boards_txt.load(boardsFile, boardsAppendContentLines);

                        boards = createFirstLevelUniqueBoardIdMap(boards_txt);

                        string _tempBoardIdPrefix = "";

                        //This is a patch on a patch. for boards with nulls in board.key lines in boards.txt, we need to add 'vendor_board_' to the beginning to make the id unique
                        //this only affects older boards. newer boards in the index have actual names as keys. we need this because we dont know the boards vendor! this smells dodgy
                        try
                        {
                            // A prefix is made only for packages other than "arduino" and "teensy"
                            // whose boards have no "menu" group. For example, package "mypkg" with
                            // platform "avr" gives "mypkg_avr_", which goes to the map's
                            // createFirstLevelUniqueBoardIdMap.
                            if ((mcuTargetPackage.getName().ToLower() != "arduino") &&
                                    (mcuTargetPackage.getName().ToLower() != "teensy") &&
                                !boards.ContainsKey("menu"))
                            {
                                _tempBoardIdPrefix = mcuTargetPackage.getName().ToLower() + "_" + getName() + "_";
                            }
                        }
                        catch
                        {

                        }

                        // Without a prefix, the board ids are the first key parts exactly as
                        // written in boards.txt.
                        if (string.IsNullOrEmpty(_tempBoardIdPrefix))
                            boards = boards_txt.createFirstLevelMap();
                        else
                            boards = boards_txt.createFirstLevelUniqueBoardIdMap(_tempBoardIdPrefix);
						
                        if (boards.Count > 0)
                        {
                            // The keys are copied to an array so boards can be changed inside the
                            // loop. A board is dropped when it has no name, holds at most one key,
                            // or has a non-empty hide value; an entry with only "uno.name" fails
                            // the count test.
                            String[] keys = boards.Keys.ToArray();
                            for (int i2 = keys.Length - 1; i2 >= 0; i2--)
                            {
                                if (keys[i2] == "menu")
                                    continue;
                                MCUPreferencesMap board = boards[keys[i2]];
                                if (board.get("name") == "")
                                {
                                    boards.Remove(keys[i2]);
                                    continue;
                                }
                                if (board.Count <= 1)
                                {
                                    boards.Remove(keys[i2]);
                                    continue;
                                }
                                if (!string.IsNullOrEmpty(board.get("hide")))
                                {
                                    boards.Remove(keys[i2]);
                                    continue;
                                }
                                
                            }
                        }

                        // Runs after the filter loop, which skips "menu", so the menu group always
                        // reaches this point when boards.txt defines one.
                        if (boards.ContainsKey("menu"))
                        {
                            menus = boards["menu"];
                            if (menus != null)
                                menuOptions = menus.createFirstLevelMap();
                            customMenus = MapWithSubkeys.createFrom(boards["menu"]);
                            boards.Remove("menu");
                        }
                    }
                    else
                    {
                        // No boards file at all: boardsFile becomes null and boards stays the
                        // empty dictionary created above.
                        boardsFile = null;
                    }
                }
            }
            catch
            {
            }


            //an intellisense.h file in a platforms root folder will be automatically included in any sketches built with that platform
            try
            {
                // Candidates in order are Hardware\<name>, Hardware\<folder name>,
                // Hardware\<Name>, the Hardware folder itself, then ..\default beside the config
                // root. The first that exists is read.
                FileInfo intellisenseCodeFile = new System.IO.FileInfo(mcuApplication.AppConfigPlatformRootLocationFullName+@"\"+"Hardware" + @"\" + getName() + @"\"+"intellisense.code.h");
                if (intellisenseCodeFile.Exists)
                {
                    IntellisenseCodeTEXT = File.ReadAllText(intellisenseCodeFile.FullName);
                }
                else
                {
                    intellisenseCodeFile = new System.IO.FileInfo(mcuApplication.AppConfigPlatformRootLocationFullName+@"\"+"Hardware" + @"\" + _folder.Name + @"\" + "intellisense.code.h");
                    if (intellisenseCodeFile.Exists)
                    {
                        IntellisenseCodeTEXT = File.ReadAllText(intellisenseCodeFile.FullName);
                    }
                    else
                    {
                        intellisenseCodeFile = new System.IO.FileInfo(mcuApplication.AppConfigPlatformRootLocationFullName+@"\"+"Hardware" + @"\" + Name + @"\" +"intellisense.code.h");
                        if (intellisenseCodeFile.Exists)
                        {
                            IntellisenseCodeTEXT = File.ReadAllText(intellisenseCodeFile.FullName);
                        }
                        else
                        {
                            intellisenseCodeFile = new System.IO.FileInfo(mcuApplication.AppConfigPlatformRootLocationFullName+@"\"+"Hardware" + @"\" +"intellisense.code.h");
                            if (intellisenseCodeFile.Exists)
                            {
                                IntellisenseCodeTEXT = File.ReadAllText(intellisenseCodeFile.FullName);
                            }
                            else
                            {
                                intellisenseCodeFile = new System.IO.FileInfo(mcuApplication.AppConfigPlatformRootLocationFullName+@"\"+".." + @"\" + "default" + @"\" + "intellisense.code.h");
                                if (intellisenseCodeFile.Exists)
                                {
                                    IntellisenseCodeTEXT = File.ReadAllText(intellisenseCodeFile.FullName);
                                }
                            }
                        }
                    }
                }

                // intellisenseCodeFile is never null here, so the redefinition file is looked for
                // beside the last candidate tried, whether or not that candidate existed.
                if (intellisenseCodeFile != null)
                {
                    String neighborFileOfIntellisenseCodefile = System.IO.Path.Combine(intellisenseCodeFile.DirectoryName, "intellisense.core.redef.code.h");
                    if (System.IO.File.Exists(neighborFileOfIntellisenseCodefile))
                    {
                        IntellisenseCoreRedefinesCodeTEXT = System.IO.File.ReadAllText(neighborFileOfIntellisenseCodefile);
                    }

                }
            }
            catch { }
            
            
            try
            {
                FileInfo mp=null;
                //highest priority platform.txt type file
                if (!string.IsNullOrEmpty(mcuApplication.AppConfigPlatformRootLocationFullName))
                {
                    // Only the first existing file of this chain is loaded, and within each folder
                    // the .win variant comes first. The Hardware-level platform.win.txt or
                    // platform.txt is used only when none of the per-platform candidates exists.
                    mp = new System.IO.FileInfo(mcuApplication.AppConfigPlatformRootLocationFullName+@"\"+"Hardware" + @"\" + getName() + @"\"+"platform.win.txt");
                    if (!mp.Exists)
                        mp = new System.IO.FileInfo(mcuApplication.AppConfigPlatformRootLocationFullName+@"\"+"Hardware" + @"\" + getName() + @"\"+"platform.txt");


                    if (!mp.Exists)
                        mp = new System.IO.FileInfo(mcuApplication.AppConfigPlatformRootLocationFullName+@"\"+"Hardware" + @"\" + _folder.Name + @"\"+"platform.win.txt");

                    //second highest priority platform.txt type file
                    if (!mp.Exists)
                        mp = new System.IO.FileInfo(mcuApplication.AppConfigPlatformRootLocationFullName+@"\"+"Hardware" + @"\" + _folder.Name + @"\"+"platform.txt");

                    if (!mp.Exists)
                        mp = new System.IO.FileInfo(mcuApplication.AppConfigPlatformRootLocationFullName+@"\"+"Hardware" + @"\" + Name + @"\"+"platform.win.txt");

                    //third highest priority platform.txt type file
                    if (!mp.Exists)
                        mp = new System.IO.FileInfo(mcuApplication.AppConfigPlatformRootLocationFullName+@"\"+"Hardware" + @"\" + Name + @"\"+"platform.txt");
                    if (mp.Exists)
                    {
                        MCUPreferencesMap parsingMap = new MCUPreferencesMap();
                        parsingMap.load(mp);
                        preferences.putAllWhereNotExists(parsingMap);

                    }
                    else
                    {
                        mp = new System.IO.FileInfo(mcuApplication.AppConfigPlatformRootLocationFullName + @"\" + "Hardware" + @"\" + "platform.win.txt");
                        if (!mp.Exists)
                            mp = new System.IO.FileInfo(mcuApplication.AppConfigPlatformRootLocationFullName + @"\" + "Hardware" + @"\" + "platform.txt");
                        if (mp.Exists)
                        {
                            MCUPreferencesMap parsingMap = new MCUPreferencesMap();
                            parsingMap.load(mp);
                            preferences.putAllWhereNotExists(parsingMap);

                        }
                    }
                }
            }
            catch { }
            
            try
            {
                FileInfo mp = null;

                // Only for IDE version 150 and above. Unlike the chain above, every one of the
                // four files that exists is loaded, in the order platform.local.win.txt,
                // platform.local.txt, platform.win.txt, platform.txt, so a key from an earlier
                // file keeps its value.
                if (mcuApplication.getIdeVersion() >= 150)
                {
                    //vm platform type
                    mp = new System.IO.FileInfo(_folder.FullName + @"\" + "platform.local.win.txt");
                    if (mp.Exists)
                    {
                        MCUPreferencesMap parsingMap = new MCUPreferencesMap();
                        parsingMap.load(mp);
                        // Copies the file's name into vm_original_platform_name. Because of
                        // putAllWhereNotExists, the first of these files that has a name decides
                        // that value.
                        if (parsingMap.get("name") != "")
                            parsingMap.put("vm_original_platform_name", parsingMap.get("name"));
                        preferences.putAllWhereNotExists(parsingMap);
                    }
                    //vm platform type
                    mp = new System.IO.FileInfo(_folder.FullName + @"\" + "platform.local.txt");
                    if (mp.Exists)
                    {
                        MCUPreferencesMap parsingMap = new MCUPreferencesMap();
                        parsingMap.load(mp);
                        if (parsingMap.get("name") != "")
                            parsingMap.put("vm_original_platform_name", parsingMap.get("name"));
                        preferences.putAllWhereNotExists(parsingMap);
                    }
                    //vm platform type
                    mp = new System.IO.FileInfo(_folder.FullName + @"\" + "platform.win.txt");
                    if (mp.Exists)
                    {
                        MCUPreferencesMap parsingMap = new MCUPreferencesMap();
                        parsingMap.load(mp);
                        if (parsingMap.get("name") != "")
                            parsingMap.put("vm_original_platform_name", parsingMap.get("name"));
                        preferences.putAllWhereNotExists(parsingMap);
                    }
                    //1.5+ platform type
                    mp = new System.IO.FileInfo(_folder.FullName + @"\" + "platform.txt");
                    if (mp.Exists)
                    {
                        MCUPreferencesMap parsingMap = new MCUPreferencesMap();
                        parsingMap.load(mp);
                        if (parsingMap.get("name") != "")
                            parsingMap.put("vm_original_platform_name", parsingMap.get("name"));
                        preferences.putAllWhereNotExists(parsingMap);
                    }
                }
            }
            catch
            {
            }

            // Path overrides are applied before the snapshot, so they survive
            // RestoreOriginalPlatformConfig.
            ApplyVMSetPlatformPathsForOverrides(preferences);

            originalPlatformProperties = new MCUPreferencesMap(preferences);

            // These three layers come after the snapshot. ApplyPlatformPropertiesForBoard later
            // reapplies the inherited and final layers on a restored copy.
            ApplyInheritedPlatformTxtProperties(preferences);
            ApplyGlobalPlatformProperties(preferences);
            ApplyFinalPlatformProperties(preferences);
        }

        /// <summary>
        /// Resets the state a board choice derives. preferences goes back to a copy of the
        /// snapshot, programmers and both library lists are dropped, and the library-folder and
        /// per-sketch caches are cleared so the next scan and lookup start fresh. programmers stays
        /// null until LoadPlatformProgrammersTXT runs.
        /// </summary>
        private void RestoreOriginalPlatformConfig()
        {
            preferences=new MCUPreferencesMap(originalPlatformProperties);
            programmers = null;
            sketchlibraries = null;
            sketchlibrariesUnfiltered = null;
			_cachePlatformLibraryFolders = null;
            clearCachedLibsOfSketch();
        }

        /// <summary>
        /// Only when Arduino2Enabled is set. It reads packages\platform.txt from the downloaded
        /// contributions folder, or from the override folder when one is set, and merges it with
        /// putAll rather than putAllWhereNotExists. Errors are swallowed.
        /// </summary>
        public void ApplyGlobalPlatformProperties( MCUPreferencesMap _preferences)
        {
            //properties from ArduinoPackages/platform.txt (preferences for entire package)
            try
            {
                if (SketchBase.CurrentMCUApplication.Arduino2Enabled)
                {

                    FileInfo packagesPlatFile = new System.IO.FileInfo(System.IO.Path.Combine(SketchBase.CurrentMCUApplication.IdeDownloadedContributionsFolderName, @"packages\platform.txt"));
                    if (!string.IsNullOrEmpty(SketchBase.CurrentMCUApplication.IdeDownloadedContributionsFolderOverride))
                    {
                        packagesPlatFile = new FileInfo(System.IO.Path.Combine(SketchBase.CurrentMCUApplication.IdeDownloadedContributionsFolderOverride, @"packages\platform.txt"));
                    }
                    if (packagesPlatFile.Exists)
                    {
                        Visual.Micro.Utils.MCUPreferencesMap parsingMap = new MCUPreferencesMap();
                        parsingMap.load(packagesPlatFile);
                        _preferences.putAll(parsingMap);
                    }
                }
            }
            catch (System.Exception)
            {
            }
        }

        /// <summary>
        /// Switching to a board: the snapshot is restored, and the base platform folder comes from
        /// the board's vm.base.platform.path, with an empty value meaning none. Then the inherited
        /// layer is reapplied, which reloads programmers and libraries, and the final layer after
        /// it. A board whose vm.base.platform.path names another platform's folder thus pulls in
        /// that folder's platform.txt and libraries folder.
        /// </summary>
        public void ApplyPlatformPropertiesForBoard(MCUPreferencesMap board)
        {
            RestoreOriginalPlatformConfig();
            this.ideHardwarePlatformBaseFolderFullName = board.get("vm.base.platform.path");
            if (string.IsNullOrEmpty(this.ideHardwarePlatformBaseFolderFullName))
                this.ideHardwarePlatformBaseFolderFullName = null;
            ApplyInheritedPlatformTxtProperties(preferences);
            ApplyFinalPlatformProperties(preferences);
        }

        /// <summary>
        /// Records the config root as vm.platform.root.path. When combine_suffix.cpp is found, its
        /// full path goes into vm.combine.suffix.resolved; Hardware\&lt;folder name&gt; is searched
        /// before the Hardware folder itself.
        /// </summary>
        void ApplyVMSetPlatformPathsForOverrides( MCUPreferencesMap _preferences)
        {
            try
            {
                _preferences.put("vm.platform.root.path", mcuApplication.AppConfigPlatformRootLocationFullName);

                FileInfo combineFile = new System.IO.FileInfo(mcuApplication.AppConfigPlatformRootLocationFullName + @"\" + "Hardware" + @"\" + folder.Name + @"\" + "combine_suffix.cpp");
                if (combineFile.Exists)
                {
                    _preferences.put("vm.combine.suffix.resolved", combineFile.FullName);
                }
                else
                {
                    combineFile = new System.IO.FileInfo(mcuApplication.AppConfigPlatformRootLocationFullName + @"\" + "Hardware" + @"\"+ "combine_suffix.cpp");
                    if (combineFile.Exists)
                    {
                        _preferences.put("vm.combine.suffix.resolved", combineFile.FullName);
                    }
                }
            }
            catch
            {
            }
        }

        void ApplyFinalPlatformProperties(MCUPreferencesMap _preferences)
        {
            // The IDE's own hardware\platform.txt holds settings for every platform of that IDE
            // (for example the ctags tool); they fill keys the platform leaves out.
            try
            {
                FileInfo idePlatformTxt = new FileInfo(Path.Combine(mcuApplication.getHardwareFolder().FullName, "platform.txt"));
                if (idePlatformTxt.Exists)
                {
                    MCUPreferencesMap parsingMap = new MCUPreferencesMap();
                    parsingMap.load(idePlatformTxt);
                    _preferences.putAllWhereNotExists(parsingMap);
                }
            }
            catch { }
            // The all-platforms defaults fill keys last, so any value from a file layer above wins
            // over them.
            if (MCUApplications.MCUAllPlatformsDefaultPreferences != null)
            {
                _preferences.putAllWhereNotExists(MCUApplications.MCUAllPlatformsDefaultPreferences);
            }
        }

        /// <summary>
        /// Merges the base platform's platform.txt when a base folder other than this platform's
        /// own is set, then reloads programmers and rescans libraries. Each step catches its own
        /// exceptions, so a failing step does not stop the next one.
        /// </summary>
        private void ApplyInheritedPlatformTxtProperties(MCUPreferencesMap _preferences)
        {
            try
            {
                if (this.ideHardwarePlatformBaseFolderFullName != null)
                {
                    if (ideHardwarePlatformBaseFolderFullName != folder.FullName)
                    {
                        FileInfo platformTXTatParentFolder = new System.IO.FileInfo(Path.Combine(ideHardwarePlatformBaseFolderFullName, "platform.txt"));
                        if (platformTXTatParentFolder.Exists)
                        {
                            Visual.Micro.Utils.MCUPreferencesMap parsingMap = new MCUPreferencesMap();
                            parsingMap.load(platformTXTatParentFolder);
                            _preferences.putAllWhereNotExists(parsingMap);
                        }
                    }
                }
            }
            catch { }

            LoadPlatformProgrammersTXT(folder);


            try
            {
                getlibs();
            }
            catch { }
        }

        internal bool IsSinglePackagePlatform = false;

        /// <summary>
        /// Rebuilds programmers in priority order, each later source adding only ids not yet
        /// present. It takes the folder's programmers.txt with the base platform's file filling
        /// gaps, or else the programmers of the first platform with the same name. Then come
        /// same-named platforms of other packages under the IDE hardware folder, then the config's
        /// programmers.txt and programmers.&lt;host&gt;.txt.
        /// </summary>
        private void LoadPlatformProgrammersTXT(DirectoryInfo _folder)
        {
            programmers = new Dictionary<string, MCUPreferencesMap>();
            try
            {
                FileInfo progFile = new System.IO.FileInfo(_folder.FullName + @"\" + "programmers.txt");
                if (progFile.Exists)
                {
                    MCUPreferencesMap fullProgrammersMap = new MCUPreferencesMap();
                    fullProgrammersMap.load(progFile);
                    // The raw programmer keys are also merged into preferences, so they can be
                    // read through getPreferences.
                    preferences.putAllWhereNotExists(fullProgrammersMap);
                    
                    try
                    {
                        if (this.ideHardwarePlatformBaseFolderFullName != null)
                        {
                            if (ideHardwarePlatformBaseFolderFullName != folder.FullName)
                            {
                                FileInfo programmers_txt_folder = new System.IO.FileInfo(Path.Combine(ideHardwarePlatformBaseFolderFullName, "programmers.txt"));
                                if (programmers_txt_folder.Exists)
                                {
                                    Visual.Micro.Utils.MCUPreferencesMap txt_folder = new MCUPreferencesMap();
                                    txt_folder.load(programmers_txt_folder);
                                    // Base platform entries are merged into the full key map
                                    // before it is split by programmer id. A base programmer
                                    // missing here is added whole, and an existing one gains only
                                    // the keys it lacks.
                                    fullProgrammersMap.putAllWhereNotExists(txt_folder);
                                }
                            }
                        }
                    }
                    catch { }

                    programmers = fullProgrammersMap.createFirstLevelMap();
                }
                else
                {
                    try
                    {
                        MCUTargetPlatform pl = mcuApplication.getFirstPlatformOfName(getName());
                        if (pl != null)
                        {
                            // Assigns the other platform's dictionary object itself, so ids added
                            // further down also appear in that platform's programmers.
                            programmers = pl.programmers;
                        }
                    }
                    catch { }
                }

                //second look at other sources of programmers for this platform name
                {
                    try
                    {
                        // Runs only when this platform's folder is outside the IDE hardware
                        // folder. It then takes programmers only from same-named platforms whose
                        // folder lies inside that folder.
                        if (folder.FullName.IndexOf(mcuApplication.getHardwareFolder().FullName) != 0)
                        {
                            foreach (KeyValuePair<string, MCUTargetPackage> kp in mcuApplication.Packages)
                            {
                                MCUTargetPackage pkg = kp.Value;
                                try
                                {
                                    if (pkg.Equals(mcuTargetPackage))
                                        continue; //of course we know about our own packages list of programmers
                                    if (!pkg.getPlatforms().ContainsKey(getName()))
                                        continue;
                                    MCUTargetPlatform pl = pkg.getPlatforms()[getName()];
                                    string plat = pl.folder.FullName;

                                    if (plat.IndexOf(mcuApplication.getHardwareFolder().FullName, StringComparison.InvariantCultureIgnoreCase) != 0)
                                        continue;//we know only that we want to add programmers that are not in the first place we looked...

                                    foreach (KeyValuePair<string, MCUPreferencesMap> kv in pl.Programmers)
                                    {
                                        if (!programmers.ContainsKey(kv.Key))
                                            programmers.Add(kv.Key, kv.Value);
                                    }
                                }
                                catch { }
                            }
                        }
                    }
                    catch { }
                }
                //second look finish

                FileInfo progFile2 = new System.IO.FileInfo(mcuApplication.AppConfigPlatformRootLocationFullName+@"\"+"Hardware" + @"\" + _folder.Name + @"\" + "programmers.txt");
                if (!progFile2.Exists)
                {
                    progFile2 = new System.IO.FileInfo(mcuApplication.AppConfigPlatformRootLocationFullName+@"\"+"Hardware" + @"\" + Name + @"\" + "programmers.txt");
                }
                if (progFile2.Exists)
                {
                    MCUPreferencesMap map = new MCUPreferencesMap();
                    map.load(progFile2);
                    foreach (KeyValuePair<string, MCUPreferencesMap> kv in map.createFirstLevelMap())
                    {
                        if (!programmers.ContainsKey(kv.Key))
                            programmers.Add(kv.Key, kv.Value);
                    }
                }


                // An empty host code falls back to "vs", which gives for example
                // Hardware\avr\programmers.vs.txt.
                String compilerGroupCode = SketchBase.McuAppAllowedHost;
				if (string.IsNullOrEmpty(compilerGroupCode))
					compilerGroupCode = "vs";//backwards compatibility
				
                progFile2 = new System.IO.FileInfo(mcuApplication.AppConfigPlatformRootLocationFullName+@"\"+"Hardware" + @"\" + _folder.Name + @"\" + "programmers." + compilerGroupCode + ".txt");
                if (!progFile2.Exists)
                {
                    progFile2 = new System.IO.FileInfo(mcuApplication.AppConfigPlatformRootLocationFullName+@"\"+"Hardware" + @"\" + Name + @"\" + "programmers." + compilerGroupCode + ".txt");
                }
                if (progFile2.Exists)
                {
                    MCUPreferencesMap map = new MCUPreferencesMap();
                    map.load(progFile2);
                    foreach (KeyValuePair<string, MCUPreferencesMap> kv in map.createFirstLevelMap())
                    {
                        if (!programmers.ContainsKey(kv.Key))
                            programmers.Add(kv.Key, kv.Value);
                    }
                }
            }
            catch { }
        }

        private void DiscoverInheritedCoreBasePath()
        {
            try
            {
                string getInheritedOverrideCoreBasePackage = "";
                if (boards.Count > 0)
                {
                    Visual.Micro.Utils.MCUPreferencesMap boardPref = boards.First().Value;
                    //discover the overrides base path based on build.core - basically the prefix
                    string cfg_core = boardPref.get("build.core");
                    if (cfg_core.IndexOf(":") > -1)
                    {
                        cfg_core = cfg_core.Split(':')[0];
                        getInheritedOverrideCoreBasePackage = cfg_core;//allows overriding distinct platform within package of a different name. we probably wont share so this maybe can go
                    }
                }

                //determine the base path
                if (!string.IsNullOrEmpty(getInheritedOverrideCoreBasePackage))
                {
                    if (mcuApplication.Packages != null)
                        if (mcuApplication.Packages.ContainsKey(getInheritedOverrideCoreBasePackage))
                            if (mcuApplication.Packages[getInheritedOverrideCoreBasePackage].platforms != null)
                                if (mcuApplication.Packages[getInheritedOverrideCoreBasePackage].getPlatforms().ContainsKey(Name))
                                {
                                    MCUTargetPlatform candidate_platform = mcuApplication.Packages[getInheritedOverrideCoreBasePackage].getPlatforms()[Name];
                                    if (candidate_platform != null)
                                    {
                                        //the ideally installed platform may exist as the second choice in the folders
                                        this.ideHardwarePlatformBaseFolderFullName = candidate_platform.folder.FullName;

                                        try
                                        {
                                            if (mcuApplication.indexer != null)
                                            {
                                                if (mcuApplication.indexer.getIndex() != null)
                                                {
                                                    ContributedPackage pkg = mcuApplication.indexer.getIndex().findPackage(candidate_platform.mcuTargetPackage.getName());
                                                    ContributedPlatform cpl = pkg.findInstalledPlatform(this.Name, "0.0.0");
                                                    if (cpl != null)
                                                    {
                                                        if (cpl.isInstalled())
                                                        {
                                                        }
                                                    }
                                                }
                                            }
                                        }
                                        catch { }
                                    }
                                }

                    if (this.ideHardwarePlatformBaseFolderFullName == null)
                    {
                        //the ideally installed platform may exist as the second choice in the folders
                        try
                        {
                            if (mcuApplication.indexer != null)
                            {
                                if (mcuApplication.indexer.getIndex() != null)
                                {
                                    ContributedPackage pkg = mcuApplication.indexer.getIndex().findPackage(getInheritedOverrideCoreBasePackage);
                                    ContributedPlatform cpl = pkg.findInstalledPlatform(this.Name, "0.0.0");
                                    if (cpl != null)
                                    {
                                        if (cpl.isInstalled())
                                        {
                                            this.ideHardwarePlatformBaseFolderFullName = cpl.getInstalledFolder().FullName;
                                        }
                                    }
                                }
                            }
                        }
                        catch{}
                    }

                    if (this.ideHardwarePlatformBaseFolderFullName == null)
                    {
                        try
                        {
                             //the ideally installed platform may exist somewhere else on the machine under a different package name!
                            if (folder.FullName.IndexOf(mcuApplication.getHardwareFolder().FullName) != 0 && folder.FullName.IndexOf(mcuApplication.IdeDownloadedContributionsFolderName ) != 0)
                            {
                                MCUTargetPlatform plat = mcuApplication.getFirstPlatformOfName(Name);
                                if (plat != null)
                                    this.ideHardwarePlatformBaseFolderFullName = plat.folder.FullName;
                            }
                        }
                        catch { }
                    }
                }
            }
            catch { }
        }


		#endregion
      
        #region INTERFACE

        /// <summary>
        /// Package "arduino" with platform "avr" gives "arduino_avr"; id is the platform name set
        /// in the constructor.
        /// </summary>
        public String uniqueId()
        {
            return package.getName() + "_" + getId();
        }
        public String getId()
        {
            return id;
        }

        public String getName()
        {
            return name;
        }

        public DirectoryInfo getFolder()
        {
            return folder;
        }

        public Dictionary<string, MCUPreferencesMap> getBoards()
        {
            return boards;
        }

        public Dictionary<string, MCUPreferencesMap> getProgrammers()
        {
            return programmers;
        }

        /// <summary>
        /// Throws KeyNotFoundException for an unknown id, as the Dictionary indexer does.
        /// </summary>
        public MCUPreferencesMap getProgrammer(String programmer)
        {
            return getProgrammers()[programmer];
        }

        /// <summary>
        /// Builds the tools.&lt;tool&gt; subtree from the merged preferences on each call, so it
        /// reflects the layers applied for the current board.
        /// </summary>
        public MCUPreferencesMap getTool(String tool)
        {
            return getPreferences().createSubTree("tools").createSubTree(tool);
        }

        public MCUPreferencesMap getPreferences()
        {
            return preferences;
        }

        /// <summary>
        /// Resolves each name with LookupLibraryByName and skips names with no match. An exception
        /// ends the loop and returns the libraries found so far.
        /// </summary>
        public SketchLibraryListUnSorted GetLibraryListOfLibraryNames(System.Collections.Generic.List<string> libNames)
        {
            SketchLibraryListUnSorted libraries = new SketchLibraryListUnSorted();

            try
            {
                foreach (string str in libNames)
                {
                    SketchLibrary sl = LookupLibraryByName(str);
                    if (sl != null)
                        libraries.Add(sl);
                }
            }
            catch { }

            return libraries;
        }


        /// <summary>
        /// Matches the trimmed, lowercased name against sketchlibraries, then retries with the
        /// suffixes -main, -master, -lib, -library and _library in that order. For example, " WiFi
        /// " becomes "wifi", and if that is absent "wifi-main" is tried next. getlibs must have run
        /// so that sketchlibraries is set.
        /// </summary>
        public SketchLibrary LookupLibraryByName(string sName)
        {
            string formattedName = sName.Trim().ToLower();

            //this can be optimized by a smarter map search, but for now it is OK

            if (sketchlibraries.ContainsKey(formattedName))
                return sketchlibraries[formattedName];

            //try for missing "-main"
            if (sketchlibraries.ContainsKey(formattedName + "-main"))
                return sketchlibraries[formattedName + "-main"];

            //try for missing "-master"
            if (sketchlibraries.ContainsKey(formattedName + "-master"))
                return sketchlibraries[formattedName + "-master"];

            //try for missing "-lib"
            if (sketchlibraries.ContainsKey(formattedName + "-lib"))
                return sketchlibraries[formattedName + "-lib"];

            //try for missing "-library"
            if (sketchlibraries.ContainsKey(formattedName + "-library"))
                return sketchlibraries[formattedName + "-library"];

            //try for missing "_library"
            if (sketchlibraries.ContainsKey(formattedName + "_library"))
                return sketchlibraries[formattedName + "_library"];

            return null;//nothing found, probably a user bug...
        }

        /// <summary>
        /// Returns the first library, in array order, whose headers include fileName, or null for a
        /// null or empty array.
        /// </summary>
        SketchLibrary GetFirstLibraryThatContainFile(string fileName, SketchLibrary[] libs)
        {
            if (libs == null)
                return null;

            if (libs.Length == 0)
                return null;

            foreach (SketchLibrary l in libs)
            {
                if (l.ContainsHeader(fileName))
                    return l;
            }

            return null;
        }

        /// <summary>
        /// Finds a library by name that also contains the given header, and each candidate counts
        /// only if it has that header. Exact and suffixed names come first, and -master is tried
        /// only when no -main entry exists. Then come libraries whose lowercased name starts with
        /// the name, ends with it (optionally plus a suffix), or contains it, first match winning.
        /// For "jpeg" and "jpeg.h", a library named "libjpeg" is found by the ends-with pass.
        /// </summary>
        SketchLibrary LookupLibraryByFileName(string sName, String fileNameWithExt)
        {
            string formattedName = sName.Trim().ToLower();
            SketchLibrary sketchLib=null;

            if (sketchlibraries.ContainsKey(formattedName))
                sketchLib= sketchlibraries[formattedName];

            if (null != sketchLib)
                if (sketchLib.ContainsHeader(fileNameWithExt))
                    return sketchLib;
            sketchLib = null;

			if (sketchlibraries.ContainsKey(formattedName + "-main"))
                sketchLib = sketchlibraries[formattedName + "-main"];
            else if (sketchlibraries.ContainsKey(formattedName + "-master"))
                sketchLib = sketchlibraries[formattedName + "-master"];
            if (null != sketchLib)
                if (sketchLib.ContainsHeader(fileNameWithExt))
                    return sketchLib;
            sketchLib = null;

            if (sketchlibraries.ContainsKey(formattedName + "-lib"))
                sketchLib = sketchlibraries[formattedName + "-lib"];
            if (null != sketchLib)
                if (sketchLib.ContainsHeader(fileNameWithExt))
                    return sketchLib;
            sketchLib = null;

            if (sketchlibraries.ContainsKey(formattedName + "-library"))
                sketchLib = sketchlibraries[formattedName + "-library"];
            if (null != sketchLib)
                if (sketchLib.ContainsHeader(fileNameWithExt))
                    return sketchLib;
            sketchLib = null;

            if (sketchlibraries.ContainsKey(formattedName + "_library"))
                sketchLib = sketchlibraries[formattedName + "_library"];
            if (null != sketchLib)
                if (sketchLib.ContainsHeader(fileNameWithExt))
                    return sketchLib;
            sketchLib = null;

            SketchLibrary[] arrayOfLib2;

            arrayOfLib2 = sketchlibraries.Values.Where(l => l.getName().ToLower().StartsWith(formattedName)).ToArray();


            //library with startswith name
            sketchLib = GetFirstLibraryThatContainFile(fileNameWithExt, arrayOfLib2);
            if (null != sketchLib)
                return sketchLib; //found our prized posession

            arrayOfLib2 = sketchlibraries.Values.Where(
                l =>
                l.getName().ToLower().EndsWith(formattedName) ||
                l.getName().ToLower().EndsWith(formattedName + "-main") ||
                l.getName().ToLower().EndsWith(formattedName + "-master") ||
                l.getName().ToLower().EndsWith(formattedName + "-lib") ||
                l.getName().ToLower().EndsWith(formattedName + "-library") ||
                l.getName().ToLower().EndsWith(formattedName + "_library")
            ).ToArray();
            //library with name with postfix like "-master"
            sketchLib = GetFirstLibraryThatContainFile(fileNameWithExt, arrayOfLib2);
            if (null != sketchLib)
                return sketchLib;//found our prized posession

            //important for libjpegex to be found with esp32 cam sketch
            arrayOfLib2 = sketchlibraries.Values.Where(
                l =>
                l.getName().ToLower().Contains(formattedName))
                .ToArray();
            //library with name that contains the name
            sketchLib = GetFirstLibraryThatContainFile(fileNameWithExt, arrayOfLib2);
            if (null != sketchLib)
                return sketchLib;//found our prized posession

            return null;//nothing found, probably a user bug...
        }

        /// <summary>
        /// Adds a dummy library for each name whose lowercase form is not yet a key and returns how
        /// many were added. ["Foo", "foo"] on an empty list adds one entry under "foo" and returns
        /// 1.
        /// </summary>
        public int CreateDummyLibsIfMissingNames(SketchLibraryListUnSorted skl, System.Collections.Generic.List<string> names, string dummyPathBase)
        {
            int added = 0;
            foreach (string s in names)
            {
                if (!skl.ContainsKey(s.ToLower()))
                {
                    SketchLibrary l = SketchLibrary.createDummyLibrary(s, dummyPathBase);
                    skl.Add(s.ToLower(), l);
                    added++;
                }
            }
            return added;
        }



        /// <summary>
        /// Folder of the base platform whose platform.txt, programmers.txt and libraries this
        /// platform inherits, or null when there is none. ApplyPlatformPropertiesForBoard sets it
        /// from the board.
        /// </summary>
        internal string ideHardwarePlatformBaseFolderFullName = null;     

        public SketchLibraryList SketchLibraries
        {
            get
            {
                return sketchlibraries;
            }
        }

        /// <summary>
        /// Searches every folder of the last library folder list recursively for headerName. The
        /// first hit in &lt;root&gt;\&lt;lib&gt; or &lt;root&gt;\&lt;lib&gt;\src gives a fallback
        /// library; deeper hits are passed over. Any exception, such as a listed folder that does
        /// not exist, ends the whole search with null.
        /// </summary>
        public SketchLibrary FindMissingLibOfAnyArchitectureByHeaderName(string headerName)
        {
            if (this.librariesFolders == null)
                return null;

            try
            {
                foreach (DirectoryInfo d in this.librariesFolders)
                {
                    string[] files = System.IO.Directory.GetFiles(d.FullName, headerName, SearchOption.AllDirectories);
                    if (files.Length == 0)
                        continue;

                    foreach (String sl in files)
                    {
                        FileInfo f = new FileInfo(sl);

                        //determine any relevant parent folder of the header file that we can identify as the librarys path root
                        DirectoryInfo libGuessFolder = null;
                        if (f.Directory.Parent.FullName == d.FullName)
                        {
                            //we look for library folder 2 levels under the ..\\[library].h file
                            libGuessFolder = f.Directory;
                        }
                        else if (f.Directory.Name.ToLower() == "src" && f.Directory.Parent.Parent.FullName == d.FullName)
                        {
                            //we look for library folder 2 levels under the ..\\src\\[library].h file
                            libGuessFolder = f.Directory.Parent;
                        }
                        if (libGuessFolder != null)
                        {
                            SketchLibrary sl2 = SketchLibrary.create(libGuessFolder);
                            sl2.isMissingLibFallBack = true;
                            return sl2;
                        }
                    }
                }
            }
            catch (Exception)
            {
            }
            return null;
        }

        /// <summary>
        /// Rebuilds both library lists. It scans the platform's library folders and keeps a
        /// reference to the scanned list as sketchlibrariesUnfiltered. Then it filters
        /// sketchlibraries by architecture and rebuilds the header table. An IOException in the
        /// scan leaves sketchlibraries as it was before the filter runs.
        /// </summary>
        internal void getlibs()
        {
            try
            {
                sketchlibraries = this.scanLibraries(getPlatformLibraryFolders());
                sketchlibrariesUnfiltered = sketchlibraries;
            }
            catch (System.IO.IOException)
            {
            }

            var architectures=this.architectures;
			sketchlibraries = sketchlibraries.filterByArchitecture(architectures, this);
            try
            {
                this.popuplateAllLibHeadersWithDuplicates();
            }
            catch (System.Exception ex)
            {
                // A failure while building the header table is recorded in LoaderExceptions
                // instead of being thrown to the caller.
                loaderExceptionAdd(new System.Exception("Platform Load: Error: populating 'all library headers' list", ex));
            }
        }

        void loaderExceptionAdd(Exception ex)
        {
            LoaderExceptions.Add(ex);
        }

        /// <summary>
        /// Created on first read, so callers can always add to it.
        /// </summary>
        public List<System.Exception> LoaderExceptions
        {
            get {
                if (_loaderExceptions == null)
                    _loaderExceptions = new List<Exception>();
                return _loaderExceptions; }
            set { _loaderExceptions = value; }
        }

        
        #endregion
        
        #region SKETCH COMPILING INTERFACE
        /// <summary>
        /// Cache for getImportedLibsOfSketch: the header list of the last call and the results
        /// built for it. clearCachedLibsOfSketch and RestoreOriginalPlatformConfig reset it.
        /// </summary>
        List<string> _importedSketchHeaderCached = null;
        SketchLibraryListUnSorted _importedSketchLibrariesCached = null;
        SketchLibraryListUnSorted _importedSketchNamedLibrariesCached = null;

        public bool _importedSketchLibsByPathFound = false;
        
        public SketchLibraryListUnSorted GetImportedNamedLibsOfSketch()
        {
            return _importedSketchNamedLibrariesCached;
        }

        private Dictionary<string, SketchLibrary> _importedSketchLibsByHeaderCached = null;
        public Dictionary<string, SketchLibrary> GetImportedSketchLibsByHeaderCached()
        {
            return _importedSketchLibsByHeaderCached;
        }

        public void clearCachedLibsOfSketch()
        {
            _importedSketchHeaderCached = null;
            _importedSketchLibrariesCached = null;
            _importedSketchNamedLibrariesCached = null;
            _importedSketchLibsByHeaderCached = null;
        }

        public SketchLibraryListUnSorted getImportedLibsOfSketch(List<string> importedSketchHeaders)
        {
            return getImportedLibsOfSketch(importedSketchHeaders,true,null);
        }

        /// <summary>
        /// Maps each included header to a library in two passes and returns the libraries. Pass one
        /// handles headers with at most one folder part: libraries already chosen, then the local
        /// list, then name lookups and the platform libraries folder. Pass two resolves what is
        /// left: a library already chosen, else the first header-table entry, else a recursive
        /// folder search. Results are cached for an equal header list when canCache is true.
        /// </summary>
        public SketchLibraryListUnSorted getImportedLibsOfSketch(List<string> importedSketchHeaders, bool canCache, SketchLibraryListUnSorted local_library_lookup_list)
        {
            if (_importedSketchHeaderCached != null&& canCache)
            {
                // The cache hits when the headers joined without a separator are equal; ["Wire.h",
                // "SPI.h"] gives "Wire.hSPI.h" both times. Order matters.
                if (string.Join("", _importedSketchHeaderCached.ToArray()) == string.Join("", importedSketchHeaders.ToArray()))
                {
                    return _importedSketchLibrariesCached;
                }
            }

            // sketchlibs is the same list object as sketchlibraries. Local libraries therefore
            // replace same-key platform entries in the platform's own list and stay there after
            // this call.
            var sketchlibs = sketchlibraries;

            if (local_library_lookup_list != null)
            {
                //create a new list with the sketch libs
                //local libs override system files. this also includes 'none' which should find the (possibly empty) array with this path

                foreach (KeyValuePair<string, SketchLibrary> kvp in local_library_lookup_list)
                {
                    if (sketchlibs.ContainsKey(kvp.Key))
                        sketchlibs.Remove(kvp.Key);
                    sketchlibs.Add(kvp.Key, kvp.Value);
                }
            }


            SketchLibraryListUnSorted liblist = new SketchLibraryListUnSorted();

            //The order is not just for advancing, the dictionary includes the sketch major used library by last.
            //This is used now to label libraries that willl not be IntelliSense using (3 different versions that where linked to those headers)
            //so be aware that changing this order could have consequences!

            SketchLibraryListUnSorted libraryListFilteredIntoHeadersOfMainSketch = new SketchLibraryListUnSorted();
			
			_importedSketchLibsByHeaderCached = new Dictionary<string, SketchLibrary>();

            //probably can be done faster with a linq query, but this is ok for now...
            List<string> importedSketchHeadersTemp = new List<string>();
            // Headers are removed from this copy as they are resolved, and whatever remains goes
            // to the second loop below.
            importedSketchHeadersTemp.AddRange(importedSketchHeaders);
            
            //second try to find the remaining library by .h and the whole folder path, unfortunately copies can exist so first one wins 
            foreach (string file in importedSketchHeaders)
            {
                bool deduceLibUnique = false;
                string libName, fileNameWithExt;
                string[] headerFilenameWithPath;
                char c = '\\';
                // The separator is '/' when present, else backslash. "Servo.h" splits into one
                // part, so the library name is the file name without .hh, .hpp or .h: "servo".
                // "Servo/Servo.h" splits into two parts, library "servo" and file "servo.h", and
                // the header is taken as naming its library.
                if (file.IndexOf("/") > -1)
                    c = '/';
                headerFilenameWithPath = file.Split(c);
                // Headers written with more than one folder part are skipped here and resolved in
                // the second loop from the header table.
                if (headerFilenameWithPath.Length > 2)
                {
                    continue;//headers with a deeper folder path are resolved by the header table further below
                }
                else if (headerFilenameWithPath.Length == 2)
                {
                    libName = headerFilenameWithPath[0].ToLower();
                    fileNameWithExt = headerFilenameWithPath[1].ToLower();
                    deduceLibUnique = true;
                }
                else
                {
                    fileNameWithExt = file;
                    libName = file.ToLower().Replace(".hh", "").Replace(".hpp", "").Replace(".h", "");
                }




                // Skips headers that have already been removed from the working copy.
                if (importedSketchHeadersTemp.IndexOf(file) == -1)
                {
                    continue;
                }

                string curRqhName = libName.ToLower();

                SketchLibrary ll = null;

                bool l_found_saver = false;
                // A library already picked for an earlier header is reused when it also contains
                // this header.
                foreach (SketchLibrary l in liblist.Values)
                {
                    ll = l;
                    if (ll.ContainsHeader(file))
                    {
                        _importedSketchLibsByHeaderCached.Add(file, ll);
                        liblist.Add(ll);
                        importedSketchHeadersTemp.Remove(file);
                        l_found_saver = true;
                        break;
                    }
                }

                if (l_found_saver)
                    continue;
                


                try
                {
                    if (local_library_lookup_list != null)
                    {
                        //<local.non.platform.includes>
                        //sometimes the only place a library can be found is in the sketch art itself
                        if (local_library_lookup_list.ContainsKey(curRqhName))
                        {
                            ll = local_library_lookup_list[curRqhName];
                            _importedSketchLibsByHeaderCached.Add(file, ll);
                            liblist.Add(ll);
                            importedSketchHeadersTemp.Remove(file);
                            continue;
                        }

                        //We also support finding the header in librarys that are different than the standardized library.h naming convention (same as single header libraries)
                        l_found_saver = false;
                        foreach (KeyValuePair<string, SketchLibrary> l in local_library_lookup_list)
                        {
                            ll = l.Value;
                            if (ll.ContainsHeader(file))
                            {
                                _importedSketchLibsByHeaderCached.Add(file, ll);
                                liblist.Add(ll);
                                importedSketchHeadersTemp.Remove(file);
                                l_found_saver = true;
                                break;
                            }
                        }

                        if (l_found_saver)
                            continue;
                        //</local.non.platform.includes>
                    }
                }
                catch { }
                
                //this is the next most likely place something goes wrong...
                //<lookup with name same as .h>
                ll = LookupLibraryByFileName(curRqhName, fileNameWithExt); //look for lib with same name as .h


                // When no library with the header matched, it falls back to a library whose key
                // equals the name. If there is none, the header stays unresolved for the second
                // loop.
                if (ll == null)
                {
                    if (!sketchlibraries.ContainsKey(curRqhName))
                    {
                        continue;
                    }
                    else
                    {
                        ll = sketchlibraries[curRqhName];//comeback lib by same name if nothing better matched
                    }
                }
                {
                    // When the header is not in the table, the platform's own libraries folder is
                    // searched directly. The first file found decides, and a "src" folder maps to
                    // its parent. A header with a folder part keeps the library of that name.
                    if (!deduceLibUnique && !this.allLibraryHeadersTable.ContainsKey(file.ToLower()))
                    {
                        string[] headerFiles = System.IO.Directory.GetFiles(this.folder.FullName + @"\libraries", file, SearchOption.AllDirectories);
                        if (headerFiles.Length > 0)
                        {
                            FileInfo f = new FileInfo(headerFiles[0]);
                            string libPath = f.Directory.FullName;
                            if (f.Directory.Name.ToLower() == "src")
                                libPath = f.Directory.Parent.FullName;
                            SketchLibrary l = SketchLibrary.create(new DirectoryInfo(libPath));
                            if (l != null)
                            {
                                ll = l;
                            }
                        }
                         
                    }
                }
                if (ll == null)
                {
                    //added for support of es32 libraries not having a .h, no use in brute forcing the names
                    if (!sketchlibrariesUnfiltered.ContainsKey(curRqhName))
                    {
                        continue;
                    }
                    else
                    {
                        ll = sketchlibrariesUnfiltered[curRqhName];//comeback lib by same name if nothing better matched
                    }
                }


                // Headers in lib/file form also go into the named-library list returned by
                // GetImportedNamedLibsOfSketch.
                liblist.Add(ll);
                if (deduceLibUnique)
                    libraryListFilteredIntoHeadersOfMainSketch.Add(ll); //we add libs further down the chain here to be able to detect last main sketch used lib by header later
                _importedSketchLibsByHeaderCached.Add(file, ll);
                importedSketchHeadersTemp.Remove(file);

                //</lookup with name same as .h>
            }


            //try and find the header names directly again
            foreach (string currentHeaderBeingResolvedAbove in importedSketchHeadersTemp)
            {
                //<single library responsible for multiple identical headers?>
                if (!this.allLibraryHeadersTable.ContainsKey(currentHeaderBeingResolvedAbove.ToLower()))
                {
                    //added for support of es32 libraries as mentioned above
                    var missingLibByHeader = FindMissingLibOfAnyArchitectureByHeaderName(currentHeaderBeingResolvedAbove);
                    // A header missing from the table is searched for in all library folders
                    // regardless of architecture. When nothing is found it stays unresolved and no
                    // map entry is added.
                    if (null != missingLibByHeader)
                    {
                        liblist.Add(missingLibByHeader);
                        if (!_importedSketchLibsByHeaderCached.ContainsKey(currentHeaderBeingResolvedAbove))
                        {
                            _importedSketchLibsByHeaderCached.Add(currentHeaderBeingResolvedAbove, missingLibByHeader);
                        }
                    }
                    continue;
                }
                //</single library responsible for multiple identical headers?>

                //<multiple libraries responsible for regular identical headers>
                var dList = this.allLibraryHeadersTable[currentHeaderBeingResolvedAbove.ToLower()];

                //we have at least one such header file in our lib...
                //is there a library among these that we already linked?
                bool found = false;
                // Every library already in liblist that provides this header is noted, and the
                // header maps to the first of them.
                foreach (SketchLibrary sll in dList)
                {
                    if (liblist.ContainsValue(sll))
                    {
                        found = true;
                        if (!this._importedSketchLibsByHeaderCached.ContainsKey(currentHeaderBeingResolvedAbove))
                            this._importedSketchLibsByHeaderCached.Add(currentHeaderBeingResolvedAbove, sll);
                    }
                }
                if (found) continue;
                //there is no such library in our list...
                //take the first library that has that header (tis where we will find it, and the most specific one for our architecture)
                //pick the first and Just add it of that list
                SketchLibrary library = dList[0];
                if (!liblist.ContainsValue(library))
                {
                    liblist.Add(library);
                    _importedSketchLibsByHeaderCached.Add(currentHeaderBeingResolvedAbove, library);
                }
                //</multiple libraries responsible for regular identical headers>
            }



            // The cache keeps a reference to the caller's header list, so changing that list
            // afterwards changes what the next cache check compares against.
            _importedSketchLibrariesCached = liblist;
            _importedSketchNamedLibrariesCached = libraryListFilteredIntoHeadersOfMainSketch;
            _importedSketchHeaderCached = importedSketchHeaders;
            return liblist;
        }

        #endregion

        #region LIBSCAN INTERFACE

        /// <summary>
        /// Rebuilds allLibraryHeadersTable from the filtered libraries: each lowercased header name
        /// lists every library that provides it, in library order. The new table is assigned before
        /// it is filled, so a failure part way leaves a partial table in place. Pre-1.5 libraries
        /// count the headers of their single source folder; the others sum over the architecture
        /// source folders. An IOException skips the rest of that library.
        /// </summary>
        void popuplateAllLibHeadersWithDuplicates()
        {
			var headersTable=new Dictionary<String, List<SketchLibrary>>();
            allLibraryHeadersTable = headersTable;
            foreach (KeyValuePair<string, SketchLibrary> l in sketchlibraries)
            {
                var ll =l.Value;

                try
                {
                    if (ll.isPre15Lib())//includes must be a flat
                    {
	                    var sourceFolderList=ll.getSrcFolder();//incude root is only the src folder
	                    
                        List<string> headers=headerListFromIncludePath(sourceFolderList);
 						ll.HeaderCount = headers.Count;
						
                        foreach (string _llheader in headers)
                        {
                            if (!headersTable.ContainsKey(_llheader.ToLower()))
                            {
                            	headersTable.Add(_llheader.ToLower(), new List<SketchLibrary>());
                            }
                            headersTable[_llheader.ToLower()].Add(ll);
                        }
                    }
                    else
                    {
						ll.HeaderCount = 0;//we use a sum of the subfolders that have headers, otherwise the 1.5 'multiple include paths' wont be accounted for.
                        foreach (var sourceFolderList in ll.getSrcFolders(this.architectures))
                        {
                            List<string> headers=headerListFromIncludePath(sourceFolderList);
 							ll.HeaderCount += headers.Count;
 							
                            foreach (string _llheader in headers)
                            {
                                if (!headersTable.ContainsKey(_llheader.ToLower()))
                                {
                                    headersTable.Add(_llheader.ToLower(), new List<SketchLibrary>());
                                }
                                headersTable[_llheader.ToLower()].Add(ll);
                            }
                        }
                    }
                }
                catch (System.IO.IOException)
                {
                }
            }
        }

        /// <summary>
        /// Lists top-level .h, then .hpp, then .hh file names and skips names that start with a
        /// dot. Subfolders are not searched.
        /// </summary>
        public List<string> headerListFromIncludePath(DirectoryInfo path)
        {
            List<string> headers = new List<string>();
            foreach (FileInfo header in path.GetFiles("*.h", SearchOption.TopDirectoryOnly))
            {
                if(header.Name.IndexOf(".")==0)
                    continue; //headers starting with a period are skipped
                headers.Add(header.Name);
            }
            foreach (FileInfo header in path.GetFiles("*.hpp", SearchOption.TopDirectoryOnly))
            {
                if(header.Name.IndexOf(".")==0)
                    continue;
                headers.Add(header.Name);
            }
            foreach (FileInfo header in path.GetFiles("*.hh", SearchOption.TopDirectoryOnly))
            {
                if(header.Name.IndexOf(".")==0)
                    continue;
                headers.Add(header.Name);
            }
            return headers;
        }

        //used to scan cores and skethbook libraries folders
        public SketchLibraryList scanLibraries(List<DirectoryInfo> folders)
        {
            SketchLibraryList list = new SketchLibraryList();
            foreach (DirectoryInfo _folder in folders)
            {
                try
                {
                    // Folders are scanned in list order and merged using this platform's
                    // architectures. An exception in one folder skips only that folder.
                    list.addAllIfNotExistsOrArchitecureMoreSpecific(scanLibraries(_folder), this.architectures);
                }
                catch { }
            }
            return list;
        }

        /// <summary>
        /// Creates one library per immediate subfolder. It skips "_exclude", "excluded libs" and
        /// dot-named folders, and before IDE version 155 also robot_motor, robot_control and
        /// robot_vision when they sit in the IDE content libraries folder. A name that fails
        /// IsValidFilename shows an error box and is skipped; other errors are printed and skip
        /// that folder. A folder that does not exist gives an empty list.
        /// </summary>
        public SketchLibraryList scanLibraries(DirectoryInfo folder)
        {
            SketchLibraryList list = new SketchLibraryList();

            if (!folder.Exists)
            {
                return list;
            }

            foreach (DirectoryInfo libFolder in folder.GetDirectories())
            {
                string _lname = libFolder.Name;
                if (_lname.ToLower() == "_exclude" || _lname.ToLower() == "excluded libs" || _lname.StartsWith(".")) continue;
 
                try
                {
                    if (this.mcuApplication.getIdeVersion() < 155)
                    {
                        if (_lname.ToLower() == "robot_motor" || _lname.ToLower() == "robot_control" || _lname.ToLower() == "robot_vision")
                        {
                            //skip beta libraries that shadow the new versions, skip them only if in the ide installation location we found them...
                            string cl = mcuApplication.getContentFolder("libraries").FullName.ToLower();
                            if (libFolder.FullName.ToLower().StartsWith(cl))
                            {
                                continue;
                            }
                        }
                    }

                    DirectoryInfo di = new DirectoryInfo(folder.FullName+@"\"+_lname);
                    if (!SketchBase.IsValidFilename(_lname))
                    {
                        SketchBase.showMsgBoxError("The library \"{0}\" cannot be used.\nLibrary names must contain only basic letters and numbers.\n(ASCII only and no spaces, and it cannot start with a number)\n" + _lname);
                        continue;
                    }


                    SketchLibrary sl = SketchLibrary.create(di);
                    if (sl != null)
                        list.addIfNotExists(sl);
                }
                catch (Exception ex)
                {
                    System.Console.WriteLine("Sketch library discovery exception: " + _lname+" - "+ex.Message);
                }
            }
            return list;
        }

        
        /// <summary>
        /// Keeps libraries whose folder path starts, ignoring case, with the IDE content libraries
        /// folder or the solution IDE libraries path. Returns an empty list before libraries are
        /// loaded.
        /// </summary>
        public SketchLibraryList getIDELibs()
        {
            if (sketchlibraries == null)
                return new SketchLibraryList();

            SketchLibraryList list = new SketchLibraryList();
            foreach (KeyValuePair<string, SketchLibrary> kp in sketchlibraries)
            {
                SketchLibrary sl = kp.Value;
                // Null entries in the list are passed over instead of being dereferenced.
                if (sl == null)
                    continue;

                if (sl.folder.FullName.StartsWith(this.mcuApplication.getContentFolder("libraries").FullName, StringComparison.InvariantCultureIgnoreCase))
                {
                    list.Add(sl);
                    continue;
                }

                if (!string.IsNullOrEmpty(SketchBase.CurrentSolution.SolutionIDELibrariesPath))
                {
                    if (sl.folder.FullName.StartsWith(
                        SketchBase.CurrentSolution.SolutionIDELibrariesPath
                        , StringComparison.InvariantCultureIgnoreCase))
                    {
                        list.Add(sl);
                    }
                }
            }
            return list;
        }
        /// <summary>
        /// Keeps libraries under this platform's libraries folder and, when it is set, the base
        /// platform's libraries folder.
        /// </summary>
        public SketchLibraryList getHardwareLibs()
        {
            if (sketchlibraries == null)
                return new SketchLibraryList();

            List<string> allowedPrefix = new List<string>();
            allowedPrefix.Add(Path.Combine(folder.FullName , "libraries"));
            if (!string.IsNullOrEmpty(this.ideHardwarePlatformBaseFolderFullName))
            {
                allowedPrefix.Add(Path.Combine(this.ideHardwarePlatformBaseFolderFullName, "libraries"));
            }


            return sketchlibraries.filterLibrariesInSubfolders(allowedPrefix.ToArray());
        }

        /// <summary>
        /// Keeps libraries under the sketchbook libraries folder and, when it is set, the solution
        /// libraries folder.
        /// </summary>
        public SketchLibraryList getUserLibs()
        {
            if (sketchlibraries == null)
                return new SketchLibraryList();

            List<string> allowedPrefix = new List<string>();
            allowedPrefix.Add(mcuApplication.getSketchbookLibrariesFolder().FullName);
            if (!string.IsNullOrEmpty(SketchBase.CurrentSolution.SolutionLibrariesPath))
            {
                allowedPrefix.Add(SketchBase.CurrentSolution.SolutionLibrariesPath);
            }

            return sketchlibraries.filterLibrariesInSubfolders(allowedPrefix.ToArray());
        }



        public string resolveDeviceAttachedTo(string serial,Dictionary<string, MCUTargetPackage> packages, String devicesListOutput)
        {
            return null;
        }

        public string preListAllCandidateDevices()
        {
            return null;
        }
        /// <summary>
        /// Pairs the nth vid value with the nth pid value of each board and joins them with an
        /// underscore in upper case. vid 0x2341 and pid 0x0043 give "0X2341_0X0043". The comparison
        /// is exact, so readVIDPID must already be upper case. Returns the first matching board's
        /// name across all packages, or null.
        /// </summary>
        protected string resolveDeviceByVendorIdProductId(Dictionary<string, MCUTargetPackage> packages, String readVIDPID)
        {
            foreach (MCUTargetPackage pkg in packages.Values)
            {
                foreach (MCUTargetPlatform plat in pkg.getPlatforms().Values)
                {
                    foreach (Board board in plat.getBoards().Values)
                    {
                        System.Collections.Generic.List<String> values = board.createSubTree("vid").Values.ToList();
                        if (values.Count > 0)
                        {
                            System.Collections.Generic.List<String> pids = board.createSubTree("pid").Values.ToList();

                            for (int i = 0; i < values.Count; i++)
                            {
                                String str = values[i] + "_" + pids[i];
                                if (str.ToUpper().Equals(readVIDPID))
                                {
                                    return board.BoardName;
                                }
                            }
                        }
                    }
                }
            }
            return null;
        }

        /// <summary>
        /// Returns the name of the first board, over all packages and platforms, whose id equals
        /// boardId exactly (case-sensitive), or null.
        /// </summary>
        public string resolveDeviceByBoardID(Dictionary<string, MCUTargetPackage> packages, String boardId)
        {
            foreach (MCUTargetPackage pkg in packages.Values)
            {
                foreach (MCUTargetPlatform plat in pkg.getPlatforms().Values)
                {
                    foreach (Board board in plat.getBoards().Values)
                    {
                        if (boardId.Equals(board.getId()))
                        {
                            return board.BoardName;
                        }
                    }
                }
            }
            return null;
        }
        #endregion

        public bool HasInvalidVIDPIDs = false;

    }
}
