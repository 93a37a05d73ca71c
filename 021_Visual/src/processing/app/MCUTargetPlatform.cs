/*
 * Loads one hardware platform from its folder and answers board, programmer, tool and library
 * questions for it. The constructor does the loading in a fixed order of separate try blocks:
 * boards and custom menus from the boards file, a base platform of the same name, IntelliSense
 * text, layered platform preferences, programmers gathered from several files and packages, and
 * finally the library scan through getlibs. Any step that throws is skipped, and later steps still
 * run on whatever earlier ones produced. The owning package supplies the application object
 * through mcuApplication. Library lookups, header matching and the header-to-library table all
 * read the sketchlibraries list that getlibs builds, and several results are cached in fields on
 * first use.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;

using Microsoft.Win32;

using Visual.Micro.Utils;


using System.Ext.dotnet;
using cc.arduino.packages.debugger;
using cc.arduino.packages.uploader;

using Visual.Micro.Host.Modes.Debugger;

namespace processing.app
{
    /// <summary>
    /// Holds the parsed state of one platform: its boards in file order, menus, programmers, merged
    /// preferences and scanned libraries, plus caches that depend on them.
    /// </summary>
    public class MCUTargetPlatform
    {

        /// <summary>
        /// Both id and name start as the constructor's name argument; only name can be changed
        /// later through the Name property, so the two may differ.
        /// </summary>
        internal string id;
        internal string name;
        /// <summary>
        /// Numeric version that is only set and read through setVersion and getVersion; it starts
        /// at 0, and nothing in this class derives it.
        /// </summary>
        private int _versionInt = 0;
        /// <summary>
        /// A platform of the same name found elsewhere that acts as a fallback: its platform.txt
        /// and programmers.txt fill keys this platform lacks, and its libraries folder is scanned
        /// too. It stays null when none is found.
        /// </summary>
        public MCUTargetPlatform ideHardwarePlatformBase;
        /// <summary>
        /// The 'menu' group of the boards file, split off so it is not treated as a board;
        /// menuOptions groups it again by menu name, and customMenus holds the same data as a
        /// MapWithSubkeys.
        /// </summary>
        private MCUPreferencesMap menus;
        private Dictionary<string, MCUPreferencesMap> menuOptions;

        private MapWithSubkeys customMenus;

        public void setVersion(int ver) { _versionInt = ver; }
        public int getVersion() { return _versionInt; }

        public string Name
        {
            get { return this.name; }
            set { this.name = value; }
        }

        /// <summary>
        /// Takes the owning package, the platform name (also used as its id) and the folder that
        /// holds the boards, platform and programmers files and the libraries.
        /// </summary>
        public MCUTargetPlatform(MCUTargetPackage p, string _name, DirectoryInfo _folder)
        {
            // The package must be stored first, because mcuApplication reads it and most later
            // steps of the constructor go through mcuApplication.
            this.mcuTargetPackage = p;
            this.name = _name;
            this.id = _name;
            this.folder = _folder;
            // Empty collections are set before any file is read, so a platform whose files are
            // missing or fail to parse still has non-null boards, boardsOrder, programmers and
            // preferences.
            this.boards = new Dictionary<string, MCUPreferencesMap>();
            this.boardsOrder = new List<string>();
            this.programmers = new Dictionary<string, MCUPreferencesMap>();
            this.preferences = new MCUPreferencesMap();

            string coreOfFirstBoard = "";
            try
            {
                // vmboards.txt is preferred, and boards.txt is used only when it is absent. When
                // neither exists, boardsFile ends as null and boards stays empty.
                boardsFile = new FileInfo(_folder.FullName + System.IO.Path.DirectorySeparatorChar + "vmboards.txt");
                if (!boardsFile.Exists)
                    boardsFile = new FileInfo(_folder.FullName + System.IO.Path.DirectorySeparatorChar + "boards.txt");

                if (boardsFile.Exists)
                {
                    MCUPreferencesMap boardPreferences = new MCUPreferencesMap();
                    boardPreferences.load(boardsFile);
                    // Entries are grouped by the text before the first dot, so keys such as
                    // 'uno.name' and 'uno.build.mcu' end up together in boards['uno'].
                    this.boards = boardPreferences.createFirstLevelMap();
                    if (boards.ContainsKey("menu"))
                    {
                        this.menus = boards["menu"];
                        if (menus != null)
                            this.menuOptions = menus.createFirstLevelMap();

                        customMenus = MapWithSubkeys.createFrom(boards["menu"]);

                        // Removing 'menu' before readBoardsOrder runs keeps it out of both the
                        // board map and the ordered list, since readBoardsOrder accepts only names
                        // still present in boards.
                        boards.Remove("menu");
                    }
                    // The file is read again line by line to recover the order of the boards as
                    // written.
                    this.boardsOrder = readBoardsOrder(boardsFile);

                }
                else
                {
                    this.boardsFile = null;
                }
            }
            catch (Exception ex)
            {
            }
            this.ideHardwarePlatformBase = null;

            try
            {
                // find the package id that we are a platform of - is there an existing package ?

                string coreName = "";

                // The first board's build.core decides which package to look in. For example,
                // 'arduino:avr' gives coreName 'arduino', while a value without a colon leaves
                // coreName empty, so only the fallback branch below can then set the base
                // platform.
                if (boards.Count > 0)
                {
                    MCUPreferencesMap board = boards.First().Value;
                    string core = board.get("build.core");
                    if (core.IndexOf(":") > -1)
                    {
                        core = core.Split(':')[0];
                        coreName = core;

                        coreOfFirstBoard = core;
                    }
                    coreOfFirstBoard = core;
                }


                // The base platform is the entry for this platform's name in the package named by
                // coreName, when both that package and that platform exist.
                if (!string.IsNullOrEmpty(coreName) && mcuApplication.Packages != null && mcuApplication.Packages.ContainsKey(coreName) && mcuApplication.Packages[coreName].platforms != null && mcuApplication.Packages[coreName].getPlatforms().ContainsKey(this.Name))
                {
                    this.ideHardwarePlatformBase = mcuApplication.Packages[coreName].getPlatforms()[this.Name];
                }
                else
                {
                    
                    // Otherwise a base is taken from the first platform with the same name, but
                    // only when this folder's path starts with neither the hardware folder nor the
                    // downloaded contributions folder; IndexOf != 0 means that folder is not a
                    // prefix.
                    if (folder.FullName.IndexOf(mcuApplication.getHardwareFolder().FullName) != 0 &&
                        folder.FullName.IndexOf(mcuApplication.IdeDownloadedContributionsFolderName) != 0)
                    {
                        this.ideHardwarePlatformBase = mcuApplication.getFirstPlatformOfName(this.Name);
                    }
                }
            }
            catch
            {
            }

            try
            {
                // The text comes from the first intellisense.code.h that exists, in this order: VM
                // root Hardware/<folder name>, Hardware/<platform name>, Hardware itself, then
                // ../default. If none exists, the field keeps its empty string.
                FileInfo info = new FileInfo(mcuApplication.AppConfigPlatformRootLocationFullName + Path.DirectorySeparatorChar + "Hardware" + Path.DirectorySeparatorChar + _folder.Name + Path.DirectorySeparatorChar + "intellisense.code.h");
                if (info.Exists) {
                    this.IntellisenseCodeTEXT = File.ReadAllText(info.FullName);
                } else {
                    info = new FileInfo(mcuApplication.AppConfigPlatformRootLocationFullName + Path.DirectorySeparatorChar + "Hardware" + Path.DirectorySeparatorChar + this.Name + Path.DirectorySeparatorChar + "intellisense.code.h");
                    if (info.Exists) {
                        this.IntellisenseCodeTEXT = File.ReadAllText(info.FullName);
                    } else {
                        info = new FileInfo(mcuApplication.AppConfigPlatformRootLocationFullName + Path.DirectorySeparatorChar + "Hardware" + Path.DirectorySeparatorChar + "intellisense.code.h");
                        if (info.Exists) {
                            this.IntellisenseCodeTEXT = File.ReadAllText(info.FullName);
                        } else {
                            info = new FileInfo(mcuApplication.AppConfigPlatformRootLocationFullName + Path.DirectorySeparatorChar + ".." + Path.DirectorySeparatorChar + "default" + Path.DirectorySeparatorChar + "intellisense.code.h");
                            if (info.Exists) {
                                this.IntellisenseCodeTEXT = File.ReadAllText(info.FullName);
                            }
                        }
                    }
                }
            }
            catch
            {
            }


            try
            {

                // 1st keep any platform that may have been inherited
                // 2nd platform settings we always expect in <core>/platform.txt
                // note: some cores may have a platform.local.txt too, which can override others
                FileInfo pTxt = null;

                // search in vm roots
                try
                {
                    // Preferences are merged with putAllWhereNotExists, so the first source to set
                    // a key wins. VM root Hardware/<folder name> is tried first, then
                    // Hardware/<platform name>, with platform.win.txt before platform.txt in each.
                    // The shared Hardware platform files are read only when neither of those
                    // exists.
                    if (!string.IsNullOrEmpty(mcuApplication.AppConfigPlatformRootLocationFullName)) {
                        pTxt = new FileInfo(mcuApplication.AppConfigPlatformRootLocationFullName + Path.DirectorySeparatorChar + "Hardware" + Path.DirectorySeparatorChar + _folder.Name + Path.DirectorySeparatorChar + "platform.win.txt");
                        if (!pTxt.Exists) {
                            pTxt = new FileInfo(mcuApplication.AppConfigPlatformRootLocationFullName + Path.DirectorySeparatorChar + "Hardware" + Path.DirectorySeparatorChar + _folder.Name + Path.DirectorySeparatorChar + "platform.txt");
                        }
                        if (!pTxt.Exists) {
                            pTxt = new FileInfo(mcuApplication.AppConfigPlatformRootLocationFullName + Path.DirectorySeparatorChar + "Hardware" + Path.DirectorySeparatorChar + this.Name + Path.DirectorySeparatorChar + "platform.win.txt");
                            if (!pTxt.Exists) {
                                pTxt = new FileInfo(mcuApplication.AppConfigPlatformRootLocationFullName + Path.DirectorySeparatorChar + "Hardware" + Path.DirectorySeparatorChar + this.Name + Path.DirectorySeparatorChar + "platform.txt");
                            }
                        }
                        if (pTxt.Exists) {
                            MCUPreferencesMap p = new MCUPreferencesMap();
                            p.load(pTxt);
                            this.preferences.putAllWhereNotExists(p);
                        } else {
                            pTxt = new FileInfo(mcuApplication.AppConfigPlatformRootLocationFullName + Path.DirectorySeparatorChar + "Hardware" + Path.DirectorySeparatorChar + "platform.win.txt");
                            if (!pTxt.Exists) {
                                pTxt = new FileInfo(mcuApplication.AppConfigPlatformRootLocationFullName + Path.DirectorySeparatorChar + "Hardware" + Path.DirectorySeparatorChar + "platform.txt");
                            }
                            if (pTxt.Exists) {
                                MCUPreferencesMap p = new MCUPreferencesMap();
                                p.load(pTxt);
                                this.preferences.putAllWhereNotExists(p);
                            }
                        }
                    }
                }
                catch {
                }

                // A platform.local file found here is merged first, and the folder's own platform
                // file is then layered beneath it.
                pTxt = new FileInfo(_folder.FullName + Path.DirectorySeparatorChar + "platform.local.win.txt");
                if (!pTxt.Exists)
                    pTxt = new FileInfo(_folder.FullName + Path.DirectorySeparatorChar + "platform.local.txt");
                if (pTxt.Exists)
                {
                    MCUPreferencesMap lp = new MCUPreferencesMap();
                    lp.load(pTxt);
                    this.preferences.putAllWhereNotExists(lp);
                }
                // The folder's own platform file comes after the VM root and local files, so it
                // only fills keys they left unset. For example, if a VM root platform.txt sets
                // compiler.path=A and this file sets compiler.path=B, the value stays A.
                pTxt = new FileInfo(_folder.FullName + Path.DirectorySeparatorChar + "platform.win.txt");
                if (!pTxt.Exists)
                    pTxt = new FileInfo(_folder.FullName + Path.DirectorySeparatorChar + "platform.txt");

                if (pTxt.Exists)
                {
                    MCUPreferencesMap p = new MCUPreferencesMap();
                    p.load(pTxt);
                    this.preferences.putAllWhereNotExists(p);
                }

            }
            catch(Exception ex)
            {
            }


            // always allow the user to override the platform file settings with their local setting, crazy but true

            try
            {
                // This file is merged with putAll instead of putAllWhereNotExists, so its keys
                // take the place of values from every file merged above. Only the plain
                // platform.local.txt name is read here, not the .win variant.
                FileInfo pTxt = new FileInfo(folder.FullName + Path.DirectorySeparatorChar + "platform.local.txt");
                if (pTxt.Exists)
                {
                    MCUPreferencesMap p = new MCUPreferencesMap();
                    p.load(pTxt);
                    this.preferences.putAll(p);
                }
            }
            catch
            {
            }



            // allow the VM hardware platform
            try
            {
                // Runs only when a base platform was found and is a different object. Its
                // platform.txt is merged after all of this platform's files, so it fills only the
                // remaining keys. When the base is null the call throws and the catch skips this
                // step.
                if (!this.ideHardwarePlatformBase.Equals(this))
                {

                    FileInfo tFile = new FileInfo(Path.Combine(this.ideHardwarePlatformBase.folder.FullName, "platform.txt"));
                    FileInfo pTxt = tFile;
                    if (pTxt.Exists)
                    {
                        MCUPreferencesMap p = new MCUPreferencesMap();
                        p.load(pTxt);
                        this.preferences.putAllWhereNotExists(p);
                    }
                }
            }
            catch
            {
            }



            try
            {
                // get platform root path
                preferences.put("vm.platform.root.path", mcuApplication.AppConfigPlatformRootLocationFullName);
#region experimental override for combine_suffix

                
                // vm.combine.suffix.resolved gets the full path of combine_suffix.cpp from VM root
                // Hardware/<folder name>, or from Hardware itself as a fallback; when neither file
                // exists the key is not set.
                FileInfo ps = new FileInfo(mcuApplication.AppConfigPlatformRootLocationFullName + Path.DirectorySeparatorChar + "Hardware" + Path.DirectorySeparatorChar + _folder.Name + Path.DirectorySeparatorChar + "combine_suffix.cpp");
                if (ps.Exists) {
                    preferences.put("vm.combine.suffix.resolved", ps.FullName);
                } else {
                    ps = new FileInfo(mcuApplication.AppConfigPlatformRootLocationFullName + Path.DirectorySeparatorChar + "Hardware" + Path.DirectorySeparatorChar + "combine_suffix.cpp");
                    if (ps.Exists) {
                        preferences.put("vm.combine.suffix.resolved", ps.FullName);
                    }
                }
#endregion
            }
            catch
            {
            }

            try
            {
                // The folder's programmers.txt is the main source. The base platform's
                // programmers.txt only adds keys it lacks, and the merged result is then grouped
                // by programmer name.
                FileInfo pTxt = new FileInfo(_folder.FullName + Path.DirectorySeparatorChar + "programmers.txt");
                if (pTxt.Exists)
                {
                    MCUPreferencesMap p = new MCUPreferencesMap();
                    p.load(pTxt);
                    try
                    {

                        if (!this.ideHardwarePlatformBase.Equals(this))
                        {

                            FileInfo tFile = new FileInfo(Path.Combine(this.ideHardwarePlatformBase.folder.FullName, "programmers.txt"));
                            if (tFile.Exists)
                            {
                                MCUPreferencesMap tPlatform = new MCUPreferencesMap();
                                tPlatform.load(tFile);
                                p.putAllWhereNotExists(tPlatform);
                            }
                        }
                    }
                    catch
                    {
                    }

                    this.programmers = p.createFirstLevelMap();
                }
                else
                {
                    try
                    {
                        // Without a local programmers.txt, the dictionary of the first same-named
                        // platform is assigned by reference, so the additions below also go into
                        // that shared object.
                        var p = mcuApplication.getFirstPlatformOfName(getName());
                        if (!p.Equals(null))
                            this.programmers = p.programmers;
                    }
                    catch
                    {
                    }
                }
                try
                {
                    // A platform whose folder lies outside the hardware folder borrows programmers
                    // from same-named platforms in other packages, but only from those whose
                    // folder is inside the hardware folder (compared without regard to case).
                    // Names already present are kept.
                    if (folder.FullName.IndexOf(mcuApplication.getHardwareFolder().FullName) != 0)
                    {

                        //find our platform in other packages
                        foreach (KeyValuePair<String, MCUTargetPackage> pair in mcuApplication.Packages)
                        {
                            var pkg = pair.Value;
                            try
                            {
                                if (pkg.Equals(mcuTargetPackage))
                                {
                                    continue;
                                }
                                // A package without a platform of this name throws
                                // KeyNotFoundException here, and the inner catch moves on to the
                                // next package.
                                var pf = pkg.getPlatforms()[getName()];
                                string pp = pf.folder.FullName;
                                if (pp.IndexOf(mcuApplication.getHardwareFolder().FullName, StringComparison.InvariantCultureIgnoreCase) != 0)
                                {
                                    continue;
                                }
                                foreach (var p2 in pf.Programmers)
                                {
                                    if (!programmers.ContainsKey(p2.Key))
                                        programmers.Add(p2.Key, p2.Value);
                                }

                            }
                            catch {
                            }
                        }

                    }
                }
                catch 
                {
                }


                // Programmers from VM root Hardware/<folder name>/programmers.txt, or from
                // Hardware/<platform name>/programmers.txt when that is missing, are added only
                // under names not yet used.
                pTxt = new FileInfo(mcuApplication.AppConfigPlatformRootLocationFullName + Path.DirectorySeparatorChar + "Hardware" + Path.DirectorySeparatorChar + _folder.Name + Path.DirectorySeparatorChar + "programmers.txt");
                if (!pTxt.Exists) {
                    pTxt = new FileInfo(mcuApplication.AppConfigPlatformRootLocationFullName + Path.DirectorySeparatorChar + "Hardware" + Path.DirectorySeparatorChar + this.Name + Path.DirectorySeparatorChar + "programmers.txt");
                }
                if (pTxt.Exists)
                {
                    MCUPreferencesMap p = new MCUPreferencesMap();
                    p.load(pTxt);
                    foreach (var pair in p.createFirstLevelMap())
                    {
                        if (!programmers.ContainsKey(pair.Key))
                            programmers.Add(pair.Key, pair.Value);
                    }
                }


                // look for host specific programmers

                string tHost = processing.app.SketchBase.McuAppAllowedHost;
                // With no allowed host set, the file name becomes programmers.vs.txt; for a host
                // 'x' it would be programmers.x.txt. As above, the folder name is tried before the
                // platform name, and existing names are not replaced.
                if (string.IsNullOrEmpty(tHost))
                {
                    tHost = "vs";
                }

                pTxt = new FileInfo(mcuApplication.AppConfigPlatformRootLocationFullName + Path.DirectorySeparatorChar + "Hardware" + Path.DirectorySeparatorChar + _folder.Name + Path.DirectorySeparatorChar + "programmers." + tHost + ".txt");
                if (!pTxt.Exists) {
                    pTxt = new FileInfo(mcuApplication.AppConfigPlatformRootLocationFullName + Path.DirectorySeparatorChar + "Hardware" + Path.DirectorySeparatorChar + this.Name + Path.DirectorySeparatorChar + "programmers." + tHost + ".txt");
                }
                if (pTxt.Exists)
                {
                    MCUPreferencesMap p = new MCUPreferencesMap();
                    p.load(pTxt);
                    foreach (var pair in p.createFirstLevelMap())
                    {
                        if (!programmers.ContainsKey(pair.Key))
                            programmers.Add(pair.Key, pair.Value);
                    }
                }
            }
            catch (Exception ex)
            {
            }

            try
            {
                // getlibs runs last because its folder list reads ideHardwarePlatformBase and the
                // application folders used above.
                getlibs();
            }
            catch 
            {
            }
        }

        /// <summary>
        /// Cached debugger root path. An empty value means no folder was found yet, so the search
        /// repeats on each access until one exists.
        /// </summary>
        private string _debuggersRootPath_saved;

        /// <summary>
        /// Lists board ids in the order they appear in the boards file, taking the text before each
        /// line's first dot. Lines without a dot, names not in boards (such as comment lines or the
        /// removed 'menu' group) and repeats of the previous accepted name are skipped. For
        /// example, the lines uno.name, uno.build.mcu, mega.name give [uno, mega]. Only consecutive
        /// repeats are dropped, so uno.name, mega.name, uno.speed give [uno, mega, uno].
        /// </summary>
        private List<string> readBoardsOrder(FileInfo boardsFile)
        {
            string[] boardFileLines = File.ReadAllLines(boardsFile.FullName);
            List<string> result = new List<string>();

            string boardNameInPreviousIteration = "-";

            foreach (string boardFileLine in boardFileLines)
            {
                int fistDotPosition = boardFileLine.IndexOf('.');
                if (fistDotPosition == -1)
                {
                    continue;
                }
                string boardName = boardFileLine.Substring(0, fistDotPosition);
                if (boardName.Equals(boardNameInPreviousIteration)) {
                    continue;
                }
                if (!boards.ContainsKey(boardName))
                {
                    continue;
                }

                boardNameInPreviousIteration = boardName;
                result.Add(boardName);
            }
            return result;
        }

        public string IntellisenseCodeTEXT = "";

        /// <summary>
        ///HACK for lots of silly units in folder search path
        /// </summary>
        internal bool IsSinglePackagePlatform = false;

        #region settings

        public string getId()
        {
            return this.id;
        }

        /**
         * Returns the platform's name.
         */
        public string getName()
        {
            return this.name;
        }


        internal DirectoryInfo folder = null;
        internal FileInfo boardsFile = null;

        /**
         * Returns the platform's folder.
         */
        public DirectoryInfo getFolder()
        {
            return this.folder;
        }

        /// <summary>
        /// Maps each board id to its settings, without the 'menu' group; getOrderedBoards gives the
        /// file order of these ids.
        /// </summary>
        Dictionary<String, MCUPreferencesMap> boards;

        /**
         * Returns the platform's boards.
         */
        public Dictionary<String, MCUPreferencesMap> getBoards()
        {
            return this.boards;
        }

        private List<string> boardsOrder;

        /**
         * Returns a list of board names in order of appearing in boards.txt
         */
        public List<string> getOrderedBoards() {
            return boardsOrder;
        }

        /// <summary>
        /// Dictionary of programmers specified in programmers.txt
        /// </summary>
        Dictionary<String, MCUPreferencesMap> programmers;

        /// <summary>
        /// Returns the programmers specified in the programmers.txt
        /// </summary>
        /// <returns></returns>
        public Dictionary<String, MCUPreferencesMap> getProgrammers()
        {
            return this.programmers;
        }


        Dictionary<String, MCUPreferencesMap> _AllKnownProgrammers = null;

        /// <summary>
        /// Returns the programmers of this platform together with those of platforms of the same name in other packages
        /// </summary>
        /// <returns></returns>
        public Dictionary<String, MCUPreferencesMap> getAllKnownProgrammersOfPlatformName()
        {
            // Built once and then cached. This platform's programmers come first, then those of
            // each same-named platform in other packages, and the first entry for a name wins. If
            // programmers is null, the result is an empty dictionary, which is also cached.
            // Changes made to any programmers map afterwards are not picked up.
            if (_AllKnownProgrammers != null) return _AllKnownProgrammers;
            _AllKnownProgrammers = new Dictionary<String, MCUPreferencesMap>();

            if (programmers != null)
            {
                foreach (var pair in programmers)
                {
                    if (_AllKnownProgrammers.ContainsKey(pair.Key))
                    {
                        continue;
                    }
                    _AllKnownProgrammers.Add(pair.Key, pair.Value);
                }
                foreach (KeyValuePair<String, MCUTargetPackage> pkg in mcuApplication.Packages)
                {
                    var package = pkg.Value;
                    if (!package.getPlatforms().ContainsKey(this.Name))
                        continue;
                    MCUTargetPlatform platform = null;
                    platform = package.getPlatforms()[this.Name];

                    if (platform == null)
                    {
                        continue;
                    }
                    if (platform.Equals(this))
                    {
                        continue;
                    }
                    foreach (var pair in platform.programmers)
                    {
                        if (_AllKnownProgrammers.ContainsKey(pair.Key))
                        {
                            continue;
                        }
                        _AllKnownProgrammers.Add(pair.Key, pair.Value);
                    }
                }

            }
            return _AllKnownProgrammers;
        }

        /// <summary>
        /// Returns the programmers specified in the programmers.txt
        /// </summary>
        /// <returns></returns>
        public Dictionary<String, MCUPreferencesMap> Programmers
        {
            get { return this.programmers; }
        }

        /// <summary>
        /// get the specified programmer.
        /// </summary>
        /// <returns></returns>
        public MCUPreferencesMap getProgrammer(String programmer)
        {
            // Throws KeyNotFoundException when the name is not a programmer of this platform;
            // check getProgrammers().ContainsKey first when unsure.
            return this.getProgrammers()[programmer];
        }

        /// <summary>
        /// get the settings of the specified tool.
        /// </summary>
        public MCUPreferencesMap getTool(String tool)
        {
            // Takes the 'tools' subtree and then the subtree of the named tool, so for 'avrdude'
            // the result holds the settings found under tools.avrdude.
            return this.getPreferences().createSubTree("tools").createSubTree(tool);
        }

        /**
         * Returns platform's preferences.
         */
        MCUPreferencesMap preferences;
        public MCUPreferencesMap getPreferences()
        {
            return this.preferences;
        }

        public bool _importedSketchLibsByPathFound;
        #endregion


        public string BoardsMenuCaption
        {
            get {
                // Returns the 'name' preference taken from the merged platform files.
                if (this.preferences != null)
                    return this.preferences.get("name");
                return "";
            }
        }


        public MapWithSubkeys CustomMenus
        {
            get { return this.customMenus; }
        }

        public MCUPreferencesMap CustomBoardOptions(MCUPreferencesMap board)
        {
            // Returns the board's 'menu' subtree, which holds the menu choices defined for that
            // board.
            return board.createSubTree("menu");
        }

        List<string> _hardwareSubFolderNames = null;
        public List<string> hardwareSubFolderNames
        {
            get
            {
                // Filled once from the immediate subfolders of the platform folder and reused
                // afterwards, so folders created later are not listed.
                if (_hardwareSubFolderNames == null)
                {
                    _hardwareSubFolderNames = new List<string>();
                        foreach (DirectoryInfo fi in this.folder.GetDirectories())
                        {
                            _hardwareSubFolderNames.Add(fi.Name);
                        }   
                }
                return _hardwareSubFolderNames;
            }
        }

        List<string> _coreSubFolderNames = null;
        public List<string> coreSubFolderNames
        {
            get
            {
                if (_coreSubFolderNames == null)
                {
                    _coreSubFolderNames = new List<string>();
                    // Looks in the 'cores' subfolder, built with a backslash separator; when that
                    // folder does not exist, the cached list stays empty.
                    DirectoryInfo coresFolders = new DirectoryInfo(this.folder.FullName + "\\cores");
                    if (coresFolders.Exists)
                    {
                        foreach (DirectoryInfo fi in coresFolders.GetDirectories())
                        {
                            _coreSubFolderNames.Add(fi.Name);
                        }
                    }
                }
                return _coreSubFolderNames;
            }
        }



        /// <summary>
        ///  Get the package that contains the current platform
        /// </summary>
        MCUTargetPackage mcuTargetPackage;
        /// <summary>
        /// Replacing the package also changes which application object mcuApplication returns.
        /// </summary>
        public MCUTargetPackage package
        {
            set
            {
                this.mcuTargetPackage = value;
            }

            get
            {
                return this.mcuTargetPackage;
            }
        }

        private MCUTargetPlatform targetPlatform
        {
            get
            {
                return this;
            }
        }

        MCUApplication mcuApplication
        {
            get
            {
                // Every use of the application goes through the owning package, so this throws
                // when the package field is null.
                return this.mcuTargetPackage.mcuApplication;
            }
        }


        /// <summary>
        /// Rebuilt on every access. For each application config root R and platform name N it adds,
        /// in order, R\hardware\N\debuggers, R\hardware\debuggers, R\N\debuggers and R\debuggers,
        /// with all candidates of earlier roots coming first.
        /// </summary>
        internal List<String> AllPossibleDebuggerFolders
        {
            get
            {
                List<string> debuggerFolders = new List<string>();

                List<String> appRootPaths = this.mcuApplication.AllPossibleAppConfigFolders;

                foreach (String appRootPath in appRootPaths)
                {
                    debuggerFolders.Add(appRootPath + "\\hardware\\" + this.getName() + "\\debuggers");
                    debuggerFolders.Add(appRootPath + "\\hardware\\debuggers");
                    debuggerFolders.Add(appRootPath + "\\" + this.getName() + "\\debuggers");
                    debuggerFolders.Add(appRootPath + "\\debuggers");
                }
                return debuggerFolders;
            }
        }

        /// <summary>
        /// Returns the full path of the first candidate that exists, or an empty string when none
        /// does.
        /// </summary>
        private string FindFirstFolderThatExists(List<string> l) {
            DirectoryInfo location;
            foreach (String p in l)
            {
                location = new DirectoryInfo(p);
                if (location.Exists)
                    return location.FullName;
            }
            return "";
        }

        private string _debuggersRootPath
        {
            get
            {
                if (!string.IsNullOrEmpty(this._debuggersRootPath_saved))
                    return this._debuggersRootPath_saved;

                // Only a non-empty result ends the searching, because an empty one leaves the
                // cache looking unset.
                _debuggersRootPath_saved = FindFirstFolderThatExists(this.AllPossibleDebuggerFolders);
                return this._debuggersRootPath_saved;
            }
        }




        #region private filesystem based properties


        private List<string> getAllPossibleMicroPlatformHardwarePaths()
        {
            List<string> _possibleBackupPaths = new List<string>();
            return _possibleBackupPaths;
        }

        /// <summary>
        /// sketchlibraries is filled by getlibs, and lookups in this class use lower-cased library
        /// names as keys.
        /// </summary>
        SketchLibraryList sketchlibraries = null;
        List<DirectoryInfo> librariesFolders = null;
        /// <summary>
        /// Maps a lower-cased header name to the libraries that provide it; built by
        /// popuplateAllLibHeadersWithDuplicates and read in pass 3 of getImportedLibsOfSketch.
        /// </summary>
        Dictionary<string, List<SketchLibrary>> allLibraryHeadersTable = null;
        List<DirectoryInfo> _cachePlatformLibraryFolders;

        /// <summary>
        /// Names that match no library are dropped. An exception stops the loop, and the libraries
        /// found up to that point are returned.
        /// </summary>
        public SketchLibraryList GetLibraryListOfLibraryNames(List<string> libNames)
        {
            SketchLibraryList result = new SketchLibraryList();
            try
            {
                foreach (string libName in libNames)
                {
                    SketchLibrary lib = LookupLibraryByName(libName);
                    if (lib != null)
                        result.Add(lib);
                }
            }
            catch
            {
            }
            return result;
        }

        /// <summary>
        /// Find a library by name, also trying the usual download suffixes
        /// </summary>
        public SketchLibrary LookupLibraryByName(string sName)
        {
            // The name is trimmed and lower-cased, then common download-folder suffixes are tried
            // in order. For example, ' ArduinoJson' checks 'arduinojson', then
            // 'arduinojson-master', '-lib', '-library' and '_library'. This reads sketchlibraries,
            // so getlibs must have filled it first.
            string key = sName.Trim().ToLower();
            if (sketchlibraries.ContainsKey(key))
                return sketchlibraries[key];
            if (sketchlibraries.ContainsKey(key + "-master"))
                return sketchlibraries[key + "-master"];
            if (sketchlibraries.ContainsKey(key + "-lib"))
                return sketchlibraries[key + "-lib"];
            if (sketchlibraries.ContainsKey(key + "-library"))
                return sketchlibraries[key + "-library"];
            if (sketchlibraries.ContainsKey(key + "_library"))
                return sketchlibraries[key + "_library"];
            return null;
        }

        /// <summary>
        /// Adds a dummy library for each name whose lower-cased form is not yet a key, stores it
        /// under that lower-cased key, and returns how many were added. For example, names Foo and
        /// foo with neither present add one entry 'foo' and return 1.
        /// </summary>
        public int CreateDummyLibsIfMissingNames(SketchLibraryList skl, List<string> names, string dummyPathBase)
        {
            int created = 0;
            foreach (string libName in names)
            {
                if (!skl.ContainsKey(libName.ToLower()))
                {
                    SketchLibrary lib = SketchLibrary.createDummyLibrary(libName, dummyPathBase);
                    skl.Add(libName.ToLower(), lib);
                    created++;
                }
            }
            return created;
        }

        public SketchLibraryList SketchLibraries
        {
            get { return this.sketchlibraries; }
        }
        
        public List<DirectoryInfo> getPlatformLibraryFolders()
        {
            // Built once and cached. Order matters because scanning keeps the first library of
            // each name: sketchbook libraries, the debuggers root, this platform's libraries, the
            // base platform's libraries, then the application's content libraries. A sketchbook
            // library therefore hides a platform library of the same name.
            if (_cachePlatformLibraryFolders != null) return this._cachePlatformLibraryFolders;
            DirectoryInfo folder = this.folder;
            librariesFolders = new List<DirectoryInfo> ();
            librariesFolders.Add(mcuApplication.getSketchbookLibrariesFolder());
            // When no debuggers folder exists, this is an empty path and no folder is added.
            string debuggersRoot = this._debuggersRootPath;
            if (!string.IsNullOrEmpty(debuggersRoot))
                librariesFolders.Add(new DirectoryInfo(debuggersRoot));

            librariesFolders.Add(new DirectoryInfo(Path.Combine(folder.FullName, "libraries")));
            if (this.ideHardwarePlatformBase != null)
	            librariesFolders.Add(new DirectoryInfo(Path.Combine(this.ideHardwarePlatformBase.folder.FullName, "libraries")));

            librariesFolders.Add(mcuApplication.getContentFolder("libraries"));

            this._cachePlatformLibraryFolders = librariesFolders;

            return librariesFolders;
        }



        internal void getlibs()
        {
            try
            {
                // An IOException here leaves sketchlibraries as it was.
                sketchlibraries = scanLibraries(this.getPlatformLibraryFolders());
            }
            catch (System.IO.IOException)
            {
            }
 

            // The scanned list is narrowed by this platform's name as architecture before the
            // header table is built from it.
            sketchlibraries = sketchlibraries.filterByArchitecture(this.getName());

            try
            {
                // Failures while building the header table are recorded in LoaderExceptions
                // instead of being thrown.
                popuplateAllLibHeadersWithDuplicates();
            }
            catch (Exception ex)
            {
                loaderExceptionAdd(new Exception("Platform Load: Error: populating 'all library headers' list", ex));
            }
        }
        private void loaderExceptionAdd(Exception ex)
        {
            this.LoaderExceptions.Add(ex);
        }

        List<System.Exception> _loaderExceptions = null;
        /// <summary>
        /// Created lazily so that callers can always add to it; the setter may replace it, and a
        /// null value becomes a new empty list on the next read.
        /// </summary>
        public List<System.Exception> LoaderExceptions
        {
            get
            {
                if (_loaderExceptions == null) _loaderExceptions = new List<System.Exception>();
                return _loaderExceptions;
            }
            set
            {
                this._loaderExceptions = value;
            }
        }

        List<string> _importedSketchHeaderCached = null;
        SketchLibraryList _importedSketchLibrariesCached = null;
        Dictionary<string, SketchLibrary> _importedSketchLibsByHeaderCached = null;
        /// <summary>
        /// Resets the three caches used by getImportedLibsOfSketch, so its next call works out the
        /// result again from the current library list.
        /// </summary>
        public void clearCachedLibsOfSketch()
        {
            this._importedSketchHeaderCached = null;
            this._importedSketchLibrariesCached = null;
            this._importedSketchLibsByHeaderCached = null;
        }
        /// <summary>
        /// Maps a sketch's include names to libraries in three passes and caches both the library
        /// list and a header-to-library map. Pass 1 matches the folder part of 'dir/header.h', or
        /// the header name without '.h', against library names. Pass 2 drops headers that an
        /// already matched library declares as its own imports. Pass 3 looks up the remaining
        /// headers in the all-headers table, and headers found nowhere are recorded as warnings in
        /// LoaderExceptions.
        /// </summary>
        public SketchLibraryList getImportedLibsOfSketch(List<string> importedSketchHeaders)
        {
            if (this._importedSketchHeaderCached != null)
            {
                // The cached result is returned when the headers, joined with no separator, equal
                // the joined headers of the previous call.
                if (string.Join("", this._importedSketchHeaderCached.ToArray()) == string.Join("", importedSketchHeaders.ToArray()))
                {
                    return this._importedSketchLibrariesCached;
                }
            }

            SketchLibraryList importedLibraries = new SketchLibraryList();

            this._importedSketchLibsByHeaderCached = new Dictionary<string, SketchLibrary>();

            string headersAsConcatinatedString = ";" + string.Join(";", importedSketchHeaders.ToArray()).ToLower() + ";";

            List<string> unmatchedHeaders = new List<string>(importedSketchHeaders);

            // pass1, match libs against user header folder

            List<string> removedHeaders = new List<string>();

            foreach (string importedHeader in importedSketchHeaders)
            {
                bool hasPathComponent = false;

                char splitter  = '\\';
                // A forward slash anywhere in the name selects '/' as the separator; otherwise '\'
                // is used.
                if (importedHeader.IndexOf("/") > -1) splitter = '/';

                string[] importedHeaderParts = importedHeader.Split(splitter);
                string dirComponent;
                string headerComponent;

                // Only a two-part path counts as dir/header. For example, 'Wire/Wire.h' gives the
                // library name 'wire', while 'Servo.h' has no separator and gives 'servo' once
                // '.h' is removed. Names with three or more parts go to the else branch and use
                // the whole string.
                if (importedHeaderParts.Length == 2)
                {
                    dirComponent = importedHeaderParts[0].ToLower();
                    headerComponent = importedHeaderParts[1].ToLower();
                    hasPathComponent = true;
                }
                else
                {
                    headerComponent = importedHeader;
                    dirComponent = importedHeader.ToLower().Replace(".h", "");
                }

                // For a header listed twice, the second occurrence lands here and its leftover
                // copy in unmatchedHeaders is removed.
                if (unmatchedHeaders.IndexOf(importedHeader) == -1 || this._importedSketchLibsByHeaderCached.ContainsKey(importedHeader))
                {
                    unmatchedHeaders.Remove(importedHeader);
                    continue;
                }
                string libraryname = dirComponent.ToLower();
                // Headers whose derived name is not a library stay in unmatchedHeaders for passes
                // 2 and 3.
                if (!sketchlibraries.ContainsKey(libraryname))
                {
                    continue;
                }

                SketchLibrary lib = sketchlibraries[libraryname];
                importedLibraries.Add(lib);
                // Each header string is added once, because a header already recorded is skipped
                // by the check above.
                this._importedSketchLibsByHeaderCached.Add(importedHeader, lib);
                unmatchedHeaders.Remove(importedHeader);
            }

            // pass2, eliminate header imports that will be matched by methods that search based on header name alone
            List<string> headerImportByLibName;
            foreach (var l in importedLibraries)
            {
                SketchLibrary lib = l.Value;
                // getHeaderFileImports is called with this platform's name, and any of its headers
                // still unmatched are removed so that pass 3 does not resolve them again.
                headerImportByLibName = lib.getHeaderFileImports(getName());
                foreach (string headerImport in headerImportByLibName)
                {
                    if (unmatchedHeaders.IndexOf(headerImport) > -1) unmatchedHeaders.Remove(headerImport);
                }
            }

            // pass3, match headers without library folder name..
            foreach (string headerImport in unmatchedHeaders)
            {
                // The lookup uses the lower-cased header name, matching how
                // popuplateAllLibHeadersWithDuplicates builds its keys.
                if (!allLibraryHeadersTable.ContainsKey(headerImport.ToLower()))
                {
                    loaderExceptionAdd(new Exception("WARNING: Missing unmatched library header: " + headerImport));
                    continue;
                }

                List<SketchLibrary> librariesWithSameHeader = allLibraryHeadersTable[headerImport.ToLower()];
                bool matched = false;
                // When several libraries provide the header, one that is already imported is
                // preferred, so no extra library is pulled in.
                foreach (SketchLibrary lib in librariesWithSameHeader)
                {
                    if (importedLibraries.ContainsValue(lib))
                    {
                        matched = true;
                        this._importedSketchLibsByHeaderCached.Add(headerImport, lib);
                        break;
                    }
                }
                if (!matched)
                {
                    // Otherwise the first library listed for the header is taken, which is the one
                    // met first while the table was filled.
                    SketchLibrary lib = librariesWithSameHeader[0];
                    if (!importedLibraries.ContainsValue(lib))
                    {
                        importedLibraries.Add(lib);
                        this._importedSketchLibsByHeaderCached.Add(headerImport, lib);
                    }
                }
            }


            this._importedSketchLibrariesCached = importedLibraries;
            // The caller's list object is stored, not a copy, so later changes to that list also
            // change what the next cache check compares against.
            this._importedSketchHeaderCached = importedSketchHeaders;

            return importedLibraries;
        }



        /// <summary>
        /// popuplate my own list of all headers installed (looking for library duplicates)
        /// </summary>
        private void popuplateAllLibHeadersWithDuplicates()
        {
            // Rebuilt from scratch. The key is the lower-cased header file name and the value
            // lists the libraries providing it in scan order, so a header shipped by two libraries
            // lists both.
            allLibraryHeadersTable = new Dictionary<string, List<SketchLibrary>>();

            foreach (KeyValuePair<String, SketchLibrary> pair in sketchlibraries) {

                SketchLibrary lib = pair.Value;

                // An IOException stops only this library's scan, and any headers already added for
                // it stay in the table.
                try
                {
                    // Pre-1.5 libraries have a single source folder; others may have several for
                    // this platform's name, and HeaderCount adds up the top-level headers of all
                    // of them.
                    if (lib.isPre15Lib())
                    {
                        List<string> headersUnqualified = headerListFromIncludePath(lib.getSrcFolder());
                        lib.HeaderCount = headersUnqualified.Count;
                        foreach (String header in headersUnqualified)
                        {
                            string headerName = header;
                            if (!allLibraryHeadersTable.ContainsKey(headerName.ToLower()))
                            {
                                allLibraryHeadersTable.Add(headerName.ToLower(), new List<SketchLibrary>());
                            }
                            allLibraryHeadersTable[headerName.ToLower()].Add(lib);
                        }

                    }
                    else
                    {
                        lib.HeaderCount = 0;
                        foreach (DirectoryInfo path in lib.getSrcFolders(getName()))
                        {

                            List<string> headersUnqualified = headerListFromIncludePath(path);
                            lib.HeaderCount += headersUnqualified.Count;
                            foreach (String header in headersUnqualified)
                            {
                                string headerName = header;
                                if (!allLibraryHeadersTable.ContainsKey(headerName.ToLower()))
                                {
                                    allLibraryHeadersTable.Add(headerName.ToLower(), new List<SketchLibrary>());
                                }
                                allLibraryHeadersTable[headerName.ToLower()].Add(lib);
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
        /// Lists the names of top-level .h and .hh files, skipping names that start with a dot;
        /// subfolders are not searched, and names keep their original case.
        /// </summary>
        public List<string> headerListFromIncludePath(DirectoryInfo path)
        {
            List<string> results = new List<string>();
            foreach (FileInfo hfileInfo in path.GetFiles("*.h", SearchOption.TopDirectoryOnly))
            {
                if (hfileInfo.Name.IndexOf(".") == 0) continue;
                results.Add(hfileInfo.Name);
            }
            foreach (FileInfo hfileInfo in path.GetFiles("*.hh", SearchOption.TopDirectoryOnly))
            {
                if (hfileInfo.Name.IndexOf(".") == 0) continue;
                results.Add(hfileInfo.Name);
            }
            
  
            return results;
        }


        /// <summary>
        /// Scan all folders in _folders.
        /// </summary>
        public SketchLibraryList scanLibraries(List<DirectoryInfo> folders)
        {
            // Folders are scanned in list order, and a library name already present is not
            // replaced; a folder whose scan throws, such as one that does not exist, is skipped.
            SketchLibraryList r = new SketchLibraryList();
            foreach (DirectoryInfo folder in folders)
            {
                try
                {
                    r.addAllIfNotExists( scanLibraries(folder) );
                }
                catch
                {
                }
            }
            return r;
        }

        /// <summary>
        /// Short description:
        /// Scans platform platform library folder. Any folder that contain one or more .h file finds is deemed to be a library
        ///  scanLibraries
        /// </summary>
        public SketchLibraryList scanLibraries(DirectoryInfo folder)
        {
            SketchLibraryList r = new SketchLibraryList();

            foreach (DirectoryInfo subfolder in folder.GetDirectories())
            {
                string subfolderName = subfolder.Name;
                // Folders named '_exclude' or 'excluded libs' in any case, and folders whose names
                // start with a dot, are not treated as libraries.
                if (subfolderName.ToLower() == "_exclude" || subfolderName.ToLower() == "excluded libs" || subfolderName.StartsWith("."))
                {
                }
                else // library!
                {
                    try
                    {
                        // Before IDE version 155, the robot_motor, robot_control and robot_vision
                        // folders inside the application's content libraries folder are skipped;
                        // copies found elsewhere are still scanned.
                        if (this.mcuApplication.getIdeVersion() < 155)
                        {
                            if (subfolderName.ToLower() == "robot_motor" || subfolderName.ToLower() == "robot_control" || subfolderName.ToLower() == "robot_vision")
                            {
                                string tipslib = mcuApplication.getContentFolder("libraries").FullName.ToLower();
                                if (subfolder.FullName.ToLower().StartsWith(tipslib))
                                {
                                    continue;
                                }
                            }
                        }

                        DirectoryInfo possibleLib = new DirectoryInfo(
                                folder.FullName + Path.DirectorySeparatorChar + subfolderName);

                        // A folder whose name the sketch rules reject triggers an error message
                        // and is skipped, and the loop goes on with the next folder.
                        if (!SketchBase.IsValidFilename(subfolderName))
                        {
                            SketchBase.showMsgBoxError("The library \"{0}\" cannot be used.\nLibrary names must contain only basic letters and numbers.\n(ASCII only and no spaces, and it cannot start with a number)\n" + subfolderName);
                            continue;
                        }
                        // A null result from create means the folder is left out. An exception for
                        // one folder is written to the console and the scan continues.
                        SketchLibrary library = SketchLibrary.create(possibleLib);
                        if (library != null)
                            r.addIfNotExists(library);
                    }
                    catch (Exception libex)
                    {
                        System.Console.WriteLine("Sketch library discovery exception: " + subfolderName + " - " + libex.Message);
                    }
                }
            }

            return r;
        }

        public SketchLibraryList getIDELibs()
        {
            // Returns all scanned libraries except the user's sketchbook ones; both this method
            // and getUserLibs return an empty list before getlibs has run.
            if (sketchlibraries == null) return new SketchLibraryList();
            SketchLibraryList r = new SketchLibraryList();
            r.AddRangeExcept(sketchlibraries, getUserLibs());
            return r;
        }

        public SketchLibraryList getUserLibs()
        {
            if (sketchlibraries == null) return new SketchLibraryList();
            // User libraries are the ones located under the sketchbook libraries folder.
            return sketchlibraries.filterLibrariesInSubfolder(mcuApplication.getSketchbookLibrariesFolder());
        }
        #endregion




        /// <summary>
        /// Return board name based on serial in use
        /// </summary>
        /// <param name="packages"></param>
        /// <param name="serial"></param>
        public string resolveDeviceAttachedTo(String serial, Dictionary<String, MCUTargetPackage> packages, string devicesListOutput) {
            return null;
        }

        /// <summary>
        /// Return list of attached devices in vmdbg
        /// </summary>
        public string preListAllCandidateDevices() {
            return null;
        }

        /// <summary>
        /// Searches every board of every platform in the given packages. The nth vid value is
        /// paired with the nth pid value as 'vid_pid', upper-cased, and compared with readVIDPID
        /// unchanged, so readVIDPID must already be in upper case. For example, vid 0x2341 and pid
        /// 0x0043 give '0X2341_0X0043'. Returns the first matching board's BoardName, or null.
        /// </summary>
        protected string resolveDeviceByVendorIdProductId(Dictionary<String, MCUTargetPackage> packages, string readVIDPID)
        {

            List<String> vids;
            List<String> pids;
            int i;
            String s;

            foreach (MCUTargetPackage pkg in packages.Values)
            {
                foreach (MCUTargetPlatform plat in pkg.getPlatforms().Values)
                {
                    foreach (Board board in plat.getBoards().Values)
                    {
                        vids = new List<String>(board.createSubTree("vid").Values);
                        if (vids.Count > 0)
                        {
                            pids = new List<String>(board.createSubTree("pid").Values);

                            for (i = 0; i < vids.Count; i++)
                            {
                                s = vids[i] + "_" + pids[i];
                                if (s.ToUpper().Equals(readVIDPID))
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
        /// Returns the BoardName of the first board, across all packages and platforms, whose id
        /// equals boardId in a case-sensitive comparison, or null when none does.
        /// </summary>
        public string resolveDeviceByBoardID(Dictionary<string, MCUTargetPackage> packages, string boardId)
        {
            foreach (var pkg in packages.Values) {
                foreach (var platform in pkg.getPlatforms().Values) {
                    foreach (Board xboard in platform.getBoards().Values) {
                        if (boardId.Equals(xboard.getId())) {
                            return xboard.BoardName;
                        }
                    }
                }
            }
            return null;
        }
    }
}
