/*
 * Holds every board read from board definition files, plus the shared data those boards need.
 * AddFromPath decides which boards.txt or vmboards.txt files to read and passes each one to
 * _AddFromPath. _AddFromPath registers the platform's library folders, merges platform.txt
 * defaults into each board, and turns each first-level key of the file into one Board, or into one
 * Board per cpu menu option. Each board goes through Add, which fixes its core header and looks up
 * its programmer in Programmers. The cpu menu is held in instance state once a "menu" key is met,
 * and it applies to keys read after it, including those of later files.
 */
namespace processing.app {
    using System;
    using System.Collections;
    using System.Collections.Generic;
    using System.IO;
    using System.Runtime.CompilerServices;
    using System.Windows.Forms;
    using Visual.Micro.Utils;
    
    
    public class Boards : System.Collections.Generic.List<processing.app.Board> {
        
        /// <summary>
        /// Application object whose preferences choose the folder layout in AddFromPath.
        /// </summary>
        public processing.app.MCUApplication mcuApp;
        
        /// <summary>
        /// Name from the last platform.txt read; each file overwrites it.
        /// </summary>
        private string boardPlatformName = "";
        
        internal processing.app.MCUProgrammers _programmers;
        
        private Visual.Micro.Utils.MCUPreferencesMap _boardListMenuItems;
        
        private Visual.Micro.Utils.MCUPreferencesMap _boardListCpuMenuItems;
        
        /// <summary>
        /// Maps a platform name to the library folders found under its libraries directory.
        /// </summary>
        private System.Collections.Generic.Dictionary<string, System.Collections.Generic.List<System.IO.DirectoryInfo>> _HardwareLibs;
        
        private System.Collections.Generic.List<processing.app.Board> _boardsList {
            get {
                return this;
            }
        }
        
        public System.Collections.Generic.Dictionary<string, System.Collections.Generic.List<System.IO.DirectoryInfo>> AllHardwareLibs {
            get {
                if ((this._HardwareLibs == null)) {
                    this._HardwareLibs = new Dictionary<string, System.Collections.Generic.List<System.IO.DirectoryInfo>>();
                }
                return this._HardwareLibs;
            }
        }
        
        public Visual.Micro.Utils.MCUPreferencesMap BoardListCpuMenuItems {
            get {
                return this._boardListCpuMenuItems;
            }
            set {
                this._boardListCpuMenuItems = value;
            }
        }
        
        public Visual.Micro.Utils.MCUPreferencesMap BoardListMenuItems {
            get {
                return this._boardListMenuItems;
            }
            set {
                this._boardListMenuItems = value;
            }
        }
        
        public processing.app.MCUProgrammers Programmers {
            get {
                if ((this._programmers == null)) {
                    this._programmers = new MCUProgrammers();
                }
                return this._programmers;
            }
        }
        
        /// <summary>
        /// Linear search on BoardName; returns the first matching position, or -1.
        /// </summary>
        public int IndexOf(string name) {
            int num = 0;
            foreach (processing.app.Board item in this.BoardsList) {
                if ((item.BoardName == name)) {
                    return num;
                }
                num = (num + 1);
            }
            return -1;
        }
        
        public System.Collections.Generic.List<processing.app.Board> BoardsList {
            get {
                return this;
            }
        }
        
        /// <summary>
        /// Creates the platform's list on first use and then appends, so the same folder can be
        /// added twice.
        /// </summary>
        public void AddHardwareLibPathOfPlatform(string sName, System.IO.DirectoryInfo di) {
            if (!this.AllHardwareLibs.ContainsKey(sName)) {
                this.AllHardwareLibs.Add(sName, new List<DirectoryInfo>());
            }
            List<DirectoryInfo> infos = this.AllHardwareLibs[sName];
            infos.Add(di);
        }
        
        /// <summary>
        /// Asking for an unknown platform stores an empty list as a side effect. The list returned
        /// is the stored one, so adding to it changes AllHardwareLibs.
        /// </summary>
        public System.Collections.Generic.List<System.IO.DirectoryInfo> GetFolderPathsOfPlatform(string sName) {
            if (!this.AllHardwareLibs.ContainsKey(sName)) {
                this.AllHardwareLibs.Add(sName, new List<DirectoryInfo>());
            }
            return this.AllHardwareLibs[sName];
        }
        
        /// <summary>
        /// Appends the new Board before configuring it. An empty vm.core.include is filled by
        /// probing the core folder: with arduino.h present the header is "arduino.h", otherwise
        /// "wprogram.h". The choice is written back so later reads see it. A non-empty upload.using
        /// that Programmers doesn't know marks the board ProgrammerInvalid rather than failing.
        /// setDefaults runs last, after package, platform and application are set.
        /// </summary>
        internal processing.app.Board Add(Visual.Micro.Utils.MCUPreferencesMap src, string bName, string BoardsTxtLocation, processing.app.MCUTargetPackage pkg, processing.app.MCUTargetPlatform plt, processing.app.MCUApplication app) {
            processing.app.Board obj;
            string upload_using;
            int pi;
            
            obj = new processing.app.Board(src, bName, BoardsTxtLocation);
            this.BoardsList.Add(obj);
            obj.TargetPackage = pkg;
            obj.TargetPlatform = plt;
            obj.Mcuapp = app;
            if ((obj.@get("vm.core.include") == "")) {
                if (File.Exists((obj.CoreFolder + "\\arduino.h"))) {
                    obj.DOT_H_FILENAME = "arduino.h";
                }
                else {
                    obj.DOT_H_FILENAME = "wprogram.h";
                }
                obj.put("vm.core.include", obj.DOT_H_FILENAME);
            }
            else {
                obj.DOT_H_FILENAME = obj.@get("vm.core.include");
            }
            obj.BoardsTxtLocation = BoardsTxtLocation;
            upload_using = obj.@get("upload.using");
            if ((upload_using != "")) {
                pi = this.Programmers.IndexOf(upload_using);
                if ((pi < 0)) {
                    obj.ProgrammerInvalid = true;
                }
                else {
                    obj.Programmer = this.Programmers.ProgrammerList[pi];
                }
            }
            obj.setDefaults();
            return obj;
        }
        
        /// <summary>
        /// Runs the same steps as the six-argument Add, but sets no package, platform or
        /// application and skips setDefaults. _AddFromPath uses this overload.
        /// </summary>
        internal processing.app.Board Add(Visual.Micro.Utils.MCUPreferencesMap src, string bName, string BoardsTxtLocation) {
            processing.app.Board obj;
            string upload_using;
            int pi;
            
            obj = new processing.app.Board(src, bName, BoardsTxtLocation);
            this.BoardsList.Add(obj);
            if ((obj.@get("vm.core.include") == "")) {
                if (File.Exists((obj.CoreFolder + "\\arduino.h"))) {
                    obj.DOT_H_FILENAME = "arduino.h";
                }
                else {
                    obj.DOT_H_FILENAME = "wprogram.h";
                }
                obj.put("vm.core.include", obj.DOT_H_FILENAME);
            }
            else {
                obj.DOT_H_FILENAME = obj.@get("vm.core.include");
            }
            obj.BoardsTxtLocation = BoardsTxtLocation;
            upload_using = obj.@get("upload.using");
            if ((upload_using != "")) {
                pi = this.Programmers.IndexOf(upload_using);
                if ((pi < 0)) {
                    obj.ProgrammerInvalid = true;
                }
                else {
                    obj.Programmer = this.Programmers.ProgrammerList[pi];
                }
            }
            return obj;
        }
        
        public Boards(processing.app.MCUApplication _mcuApp) {
            this.mcuApp = _mcuApp;
            this.boardPlatformName = "";
        }
        
        /// <summary>
        /// With revision 150 or later, or with the ide.board_folders_are_platform_names preference
        /// set to "true", every boards.txt and then every vmboards.txt below the path is read. Each
        /// file's folder name becomes its platform name, so .../avr/boards.txt loads under "avr",
        /// and a folder holding both files is read twice. Otherwise only the path itself is
        /// checked, vmboards.txt wins over boards.txt, and the platform name is empty.
        /// </summary>
        public void AddFromPath(string BoardsFilePath) {
            System.IO.DirectoryInfo dir;
            System.IO.FileInfo[] fileArray;
            int i;
            System.IO.FileInfo fi;
            string fileName;
            System.IO.FileInfo file;
            
            if (((SketchBase.REVISION >= 150) 
                        || (this.mcuApp.@get("ide.board_folders_are_platform_names") == "true"))) {
                dir = new System.IO.DirectoryInfo(BoardsFilePath);
                fileArray = dir.GetFiles("boards.txt", System.IO.SearchOption.AllDirectories);
                for (i = 0; (i < fileArray.Length); i = (i + 1)) {
                    fi = fileArray[i];
                    this._AddFromPath(fi.DirectoryName, fi.Name, fi.FullName, fi.Directory.Name);
                }
                fileArray = dir.GetFiles("vmboards.txt", System.IO.SearchOption.AllDirectories);
                for (i = 0; (i < fileArray.Length); i = (i + 1)) {
                    fi = fileArray[i];
                    this._AddFromPath(fi.DirectoryName, fi.Name, fi.FullName, fi.Directory.Name);
                }
            }
            else {
                fileName = (BoardsFilePath + System.IO.Path.DirectorySeparatorChar.ToString() + "vmboards.txt");
                file = new System.IO.FileInfo(fileName);
                if (!file.Exists) {
                    fileName = (BoardsFilePath + System.IO.Path.DirectorySeparatorChar.ToString() + "boards.txt");
                    file = new System.IO.FileInfo(fileName);
                }
                if (!file.Exists) {
                    return;
                }
                this._AddFromPath(BoardsFilePath, file.Name, file.FullName, "");
            }
        }
        
        /// <summary>
        /// Reads one definition file into boards. A missing file returns at once. Otherwise any
        /// exception while reading boards ends this file silently and keeps the boards already
        /// added.
        /// </summary>
        public void _AddFromPath(string BoardsFilePath, string fileName, string _fullFileName, string platformName) {
            System.IO.FileInfo file;
            Visual.Micro.Utils.MCUPreferencesMap common_props;
            System.IO.DirectoryInfo librariesPath_di;
            System.IO.DirectoryInfo[] directoryArray;
            int i;
            System.IO.DirectoryInfo di;
            Visual.Micro.Utils.MCUPreferencesMap temp_props;
            System.IO.FileInfo txtfi;
            Visual.Micro.Utils.MCUPreferencesMap boardFile;
            Visual.Micro.Utils.MCUPreferencesMap boardPropsBranch;
            System.Collections.Generic.Dictionary<string, Visual.Micro.Utils.MCUPreferencesMap> boardMap;
            System.Collections.Generic.IEnumerator<string> enumerator;
            string level1_key;
            Visual.Micro.Utils.MCUPreferencesMap menuPropsBranch;
            System.Collections.Generic.Dictionary<string, Visual.Micro.Utils.MCUPreferencesMap> subMenuMap;
            string menuName;
            Visual.Micro.Utils.MCUPreferencesMap subMenu;
            string newMenuKey;
            processing.app.Board boardInstance;
            
            file = new System.IO.FileInfo(_fullFileName);
            if (!file.Exists) {
                return;
            }
            common_props = new MCUPreferencesMap();
            // Each subfolder of libraries is recorded under platformName before any board is read.
            librariesPath_di = new System.IO.DirectoryInfo((BoardsFilePath + "\\libraries"));
            if (librariesPath_di.Exists) {
                directoryArray = librariesPath_di.GetDirectories();
                for (i = 0; (i < directoryArray.Length); i = (i + 1)) {
                    di = directoryArray[i];
                    this.AddHardwareLibPathOfPlatform(platformName, di);
                }
            }
            txtfi = new System.IO.FileInfo((BoardsFilePath + "\\platform.txt"));
            if (txtfi.Exists) {
                try {
                    common_props.load(txtfi);
                    this.boardPlatformName = common_props.@get("name");
                    // name is removed so the platform's name is not merged into boards below; a
                    // failed load is ignored.
                    common_props.Remove("name");
                }
                catch (Exception) {
                }
            }
            try {
                boardFile = new Visual.Micro.Utils.MCUPreferencesMap();
                boardFile.load(file);
                boardPropsBranch = boardFile;
                boardMap = boardPropsBranch.createFirstLevelMap();
                enumerator = boardMap.Keys.GetEnumerator();
                while (enumerator.MoveNext()) {
                    level1_key = enumerator.Current;
                    // Each first-level key gets its own copy of its branch plus runtime values;
                    // originalname keeps the name before any menu suffix is added.
                    temp_props = new Visual.Micro.Utils.MCUPreferencesMap(boardMap[level1_key]);
                    temp_props.put("runtime.ide.path", SketchBase.GlobalProperties.ArduinoDirectory);
                    temp_props.put("build.system.path", (BoardsFilePath + "\\system"));
                    temp_props.put("software", "ARDUINO");
                    temp_props.put("runtime.ide.version", SketchBase.REVISION.ToString());
                    temp_props.put("originalname", temp_props.@get("name"));
                    if (common_props != null) {
                        // Only keys the board lacks are taken from platform.txt, so board values
                        // win.
                        temp_props.putAllWhereNotExists(common_props);
                    }
                    // The "menu" entry is stored rather than turned into a board, so boards
                    // enumerated before it get no cpu options.
                    if ((level1_key == "menu")) {
                        this.BoardListMenuItems = temp_props;
                        this.BoardListCpuMenuItems = temp_props.createSubTree("cpu");
                    }
                    else {
                        menuPropsBranch = null;
                        subMenuMap = null;
                        if ((this.BoardListCpuMenuItems != null)) {
                            // The options for this board are the first level below its key in the
                            // cpu menu.
                            menuPropsBranch = this.BoardListCpuMenuItems.createSubTree(level1_key);
                            subMenuMap = menuPropsBranch.createFirstLevelMap();
                        }
                        // Each option becomes a separate board: option values override the
                        // board's, the key becomes the board key plus "_" plus the option, and the
                        // name gets " w/ " plus the option. Example: key b with option x and name
                        // N gives key b_x and name "N w/ x".
                        if (((subMenuMap != null) 
                                    && (subMenuMap.Count > 0))) {
                            Visual.Micro.Utils.MCUPreferencesMap baseProps = new Visual.Micro.Utils.MCUPreferencesMap(temp_props);
                            foreach (string subkeys in subMenuMap.Keys) {
                                menuName = subkeys;
                                subMenu = subMenuMap[subkeys];
                                temp_props.putAll(subMenu);
                                newMenuKey = (level1_key + ("_" + menuName));
                                temp_props["name"] = (temp_props.@get("name") + (" w/ " + menuName));
                                boardInstance = this.Add(temp_props, newMenuKey, BoardsFilePath);
                                boardInstance.Properties.Add("vm.boardsource.path", BoardsFilePath);
                                boardInstance.Properties.Add("vm.boardsource.name", fileName);
                                boardInstance.Properties.Add("vm.platformname.name", platformName);
                                // Option boards use platformName as is for build.arch, while plain
                                // boards below store it upper-cased.
                                boardInstance.Properties.Add("build.arch", platformName);
                                // Reset to the base entry so the next option does not inherit this
                                // one; the reset copy keeps the common and runtime values added
                                // above.
                                temp_props = new Visual.Micro.Utils.MCUPreferencesMap(baseProps);
                            }
                        }
                        else {
                            // A board without cpu options is added once under its own key.
                            boardInstance = this.Add(temp_props, level1_key, BoardsFilePath);
                            boardInstance.Properties.Add("vm.boardsource.path", BoardsFilePath);
                            boardInstance.Properties.Add("vm.boardsource.name", fileName);
                            boardInstance.Properties.Add("vm.platformname.name", platformName);
                            boardInstance.Properties.Add("build.arch", platformName.ToUpper());
                        }
                    }
                }
            }
            catch (Exception) {
            }
        }
    }
}
