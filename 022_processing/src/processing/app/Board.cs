/*
 * Holds one board's settings as a key/value map and turns them into folder paths, tool locations
 * and compiler option strings for a build. A board is built either from its raw definition lines,
 * with the board-name prefix stripped from each key, or from a ready map under a given id. Folder
 * searches run lazily on property reads and store their results back into the same map under keys
 * containing "vmresolved", so later reads skip the disk search. Core-related paths depend on
 * CoreFolder having run first, and tool paths depend on ToolsArchitectureBasePath and
 * ArchitectureName, which can also set process environment variables, add keys or show message
 * boxes as side effects. A small helper class at the end matches strings against `?` and `*`
 * wildcard patterns through a regular expression.
 */
using System;
using System.IO;
using System.Collections;
using System.Xml;
using Visual.Micro.Xml;
using System.Text.RegularExpressions;
using System.Windows.Forms;
using System.Collections.Generic;
using Visual.Micro.Debugger;
using Visual.Micro.Network.Discovery;
using Visual.Micro.Utils;

namespace processing.app
{
    public class Board : MCUPreferencesMap
    {
        /// <summary>
        /// Raw definition lines passed to the line-based constructor, kept as given.
        /// </summary>
        private List<string> _Src;
        private string _boardName = "";
        private string id = "";

        internal string BoardsTxtLocation;
        /// <summary>
        /// Copy of every raw line. GetAllPossibleMcuDefinesForCacheControl searches it as plain
        /// text; it stays null for boards built from a map.
        /// </summary>
        private StringWriter _txt;
        private string _boardDesc = "";

        private MCUTargetPlatform _targetPlatform;
        private MCUTargetPackage _targetPackage;
        private MCUApplication _mcuapp;

        public MCUTargetPlatform TargetPlatform
        {
            get { return this._targetPlatform; }
            set { this._targetPlatform = value; }
        }

        public MCUTargetPackage TargetPackage
        {
            get { return this._targetPackage; }
            set { this._targetPackage = value; }
        }

        public MCUApplication Mcuapp
        {
            get { return this._mcuapp; }
            // Setting the application object also merges its settings into this board's map
            // through putAllWhereNotExists, so later get calls can read them alongside the board's
            // own keys.
            set
            {
                this._mcuapp = value;
                this.putAllWhereNotExists(_mcuapp.getAll());
            }
        }

        public MCUPreferencesMap Properties { get { return this; } }

        /// <summary>
        /// Writes every property as an attribute on the given node. A key that fails to write is
        /// skipped without stopping the loop, and the method returns true whatever happens.
        /// </summary>
        public bool ToXmlAttributes(XmlNode xBoard)
        {
            foreach (string sk in Properties.Keys)
            {
                try
                {
                    XmlHelper.SetAttribute(xBoard, sk, Properties[sk].ToString());
                }
                catch
                {
                }
            }
            return true;
        }

        public bool ProgrammerInvalid = false;
        public bool HasProgrammer
        {
            get
            {
                if (_Programmer != null)
                    return true;
                return false;
            }
        }
        MCUProgrammer _Programmer;
        public MCUProgrammer Programmer
        {
            get
            {
                return _Programmer;
            }
            set
            {
                _Programmer = value;
            }
        }

        public string OriginalDefinition { get { return this.ToString(); } }
        /// <summary>
        /// Goes through get, so the build.core prefix trimming and the empty-string-for-missing
        /// rule apply here too.
        /// </summary>
        public string PropertyValue(string sPropertyName)
        {
            return get(sPropertyName);
        }

        public bool HasVariant
        {
            get
            {
                string compVariant = get("build.variant");

                if (compVariant != "") return true;
                return false;

            }
        }

        /// <summary>
        /// Semicolon-separated list of headers to include first, cached under
        /// vm.master.include.filenames. When nothing is cached, it lists every .h file in the
        /// resolved variant folder, then adds the core header unless build.nocore is "true".
        /// Example: a variant folder holding one header gives
        /// "&lt;variant&gt;\x.h;&lt;core&gt;\arduino.h;". An empty result is stored too, but an
        /// empty cache fails the check above, so that case is rebuilt on every read.
        /// </summary>
        public string boardForcedIncludeFileNames
        {
            get
            {
                string compOptions = get("vm.master.include.filenames");

                if (compOptions != "") return compOptions;
                StringWriter sw = new StringWriter();
                if (HasVariant && !string.IsNullOrEmpty(boardVariantFullPath))
                {
                    DirectoryInfo d = new DirectoryInfo(boardVariantFullPath);
                    foreach (FileInfo f in d.GetFiles("*.h"))
                    {
                        sw.Write(f.FullName);
                        sw.Write(";");
                    }
                }


                if (get("build.nocore") != "true")
                {
                    sw.Write(CoreFolder + "\\" + includeCoreHeaderName);
                    sw.Write(";");
                }
                put("vm.master.include.filenames", sw.ToString());
                return sw.ToString();
            }
        }

        /// <summary>
        /// Returns null when build.variant is unset, the cached build.variant.vmresolved when
        /// present, and otherwise searches candidate folders in a fixed order. The first folder
        /// that exists is cached and returned; "" means none was found. A value like "a:b" searches
        /// for folder "b".
        /// </summary>
        public string boardVariantFullPath
        {
            get
            {
                string variant = get("build.variant");
                if (variant == "")
                {
                    return null;
                }
                string fromPointer = get("build.variant.vmresolved");
                if (fromPointer != "")
                    return fromPointer;
                string[] tlv = variant.Split(':');
                string VarFolder = "";
                string vName = variant;
                if (tlv.Length > 1)
                {
                    VarFolder = tlv[0];
                    vName = tlv[1];
                    variant = vName;
                }

                // Each candidate sits in its own try block, so a path that throws, such as one
                // with invalid characters, only moves the search on to the next candidate.
                DirectoryInfo d1;
                string sdir = "";
                try
                {
                    sdir = BoardsTxtLocation + "\\variants\\" + variant;
                    d1 = new DirectoryInfo(sdir);
                    if (d1.Exists)
                    {
                        Properties.Add("build.variant.vmresolved", d1.FullName);
                        return d1.FullName;
                    }
                }
                catch
                { }
                try
                {
                    sdir = BoardsTxtLocation + "\\" + variant;
                    d1 = new DirectoryInfo(sdir);
                    if (d1.Exists)
                    {
                        Properties.Add("build.variant.vmresolved", d1.FullName);
                        return d1.FullName;
                    }
                }
                catch
                { }
                try
                {
                    sdir = BoardPlatformBasePath + "\\variants\\" + variant;
                    d1 = new DirectoryInfo(sdir);
                    if (d1.Exists)
                    {
                        Properties.Add("build.variant.vmresolved", d1.FullName);
                        return d1.FullName;
                    }
                }
                catch
                { }
                // CoreParentFolderFullPath and CoresParentFolderFullPath are only non-empty after
                // CoreFolder has stored its resolved keys. Without those keys, this candidate and
                // the last one start from an empty base string.
                try
                {
                    sdir = CoreParentFolderFullPath + "\\variants\\" + variant;
                    d1 = new DirectoryInfo(sdir);
                    if (d1.Exists)
                    {
                        Properties.Add("build.variant.vmresolved", d1.FullName);
                        return d1.FullName;
                    }
                }
                catch
                { }

                try
                {
                    sdir = CoreFolder + "\\variants\\" + variant;
                    d1 = new DirectoryInfo(sdir);
                    if (d1.Exists)
                    {
                        Properties.Add("build.variant.vmresolved", d1.FullName);
                        return d1.FullName;
                    }
                }
                catch
                { }

                try
                {
                    sdir = CoresParentFolderFullPath + "\\variants\\" + variant;
                    d1 = new DirectoryInfo(sdir);
                    if (d1.Exists)
                    {
                        Properties.Add("build.variant.vmresolved", d1.FullName);
                        return d1.FullName;
                    }
                }
                catch
                { }




                return "";

            }
        }
        /// <summary>
        /// DOT_H_FILENAME is assigned only in the constructors, so this name reflects the core
        /// folder as it was at construction time.
        /// </summary>
        public string includeCoreHeaderName
        {
            get
            {
                return DOT_H_FILENAME;
            }
        }
        /// <summary>
        /// An empty value counts the same as a missing key, so a property explicitly set to "" also
        /// returns defaultValue.
        /// </summary>
        public string get(string sPropertyName, string defaultValue)
        {
            string val = get(sPropertyName);
            if (val == "")
                val = defaultValue;
            return val;
        }


        /// <summary>
        /// Returns "" for a missing or null entry and for any exception during lookup, so callers
        /// compare with "" instead of null. For keys ending in "build.core", only the text before
        /// the first colon is kept: "arduino:avr" becomes "arduino". A leading colon is left alone
        /// because IndexOf must be greater than 0.
        /// </summary>
        public string get(string sPropertyName)
        {
            string t;
            try
            {
                if (Properties[sPropertyName] == null)
                {
                    return "";
                }
                t = Properties[sPropertyName].ToString();
                if (sPropertyName.EndsWith("build.core"))
                {
                    if (t.IndexOf(":") > 0)
                        t = t.Substring(0, t.IndexOf(":"));
                }
                return t;
            }
            catch (Exception)
            {
                
            }
            return "";
        }


        /// <summary>
        /// Same lookup as get without the build.core trimming. The path code below uses it so it
        /// can split "vendor:core" itself.
        /// </summary>
        public string getNative(string sPropertyName)
        {
            string t;
            try
            {
                if (Properties[sPropertyName] == null)
                {
                    return "";
                }
                t = Properties[sPropertyName].ToString();
                return t;
            }
            catch (Exception)
            {
            }
            return "";
        }

        public string BoardDesc { get { return _boardDesc; } }
        public string BoardName { get { return _boardName; } }

        /// <summary>
        /// TryParse leaves 0 on failure, so a missing or non-numeric value gives 0.
        /// </summary>
        public int getInteger(string attribute)
        {
            int d = 0;
            int.TryParse(get(attribute), out d);
            return d;
        }

        /// <summary>
        /// The comparisons are exact and case-sensitive. Only these six strings give false, so
        /// "False" or "OFF" count as true, and so does any other non-empty text.
        /// </summary>
        public bool getBoolean(string attribute)
        {
            string atr = get(attribute);
            if (atr == "false" || atr == "" || atr == "0"
                || atr == "no" || atr == "off" || atr == "-1")
                return false;
            return true;
        }

        /// <summary>
        /// Gives the literal text "null", not a null reference, when build.vid is unset. The same
        /// holds for build.pid below.
        /// </summary>
        public string compiler_VID
        {
            get
            {
                if (get("build.vid") == "") return "null";
                return get("build.vid");
            }
        }
        public string compiler_PID
        {
            get
            {
                if (get("build.pid") == "") return "null";
                return get("build.pid");
            }
        }

        /// <summary>
        /// A raw build.core of "vendor:core" gives the hardware path joined with "vendor", e.g.
        /// &lt;hardware&gt;\arduino for "arduino:avr". A value without a colon gives the folder of
        /// the board definition file.
        /// </summary>
        public string BoardPlatformBasePath
        {
            get
            {
                string PropValue = getNative("build.core");

                string[] tlv = PropValue.Split(':');
                string theBoardBasePath = "";

                if (tlv.Length > 1)
                {
                    theBoardBasePath = SketchBase.getHardwarePath() + Path.DirectorySeparatorChar + tlv[0];
                }
                else
                    theBoardBasePath = BoardsTxtLocation;
                return theBoardBasePath;


            }
        }
        /// <summary>
        /// Reads only the cached grandparent of the core folder that CoreFolder stores. It returns
        /// "" until CoreFolder has resolved successfully.
        /// </summary>
        public string CoresParentFolderFullPath
        {
            get
            {
                string pname = CoreFolder;
                if (Properties.ContainsKey("build.core.coresparentfolder.vmresolved"))
                    return get("build.core.coresparentfolder.vmresolved");
                return "";
            }
        }
        /// <summary>
        /// Reads only the cached parent of the core folder that CoreFolder stores. It returns ""
        /// until CoreFolder has resolved successfully.
        /// </summary>
        public string CoreParentFolderFullPath
        {
            get
            {
                string pname = CoreFolder;
                if (Properties.ContainsKey("build.core.parentfolder.vmresolved"))
                    return get("build.core.parentfolder.vmresolved");
                return "";
            }
        }
        /// <summary>
        /// Resolves the core folder once and caches it together with its parent and grandparent.
        /// For example, C:\hw\x\cores\c also stores C:\hw\x\cores and C:\hw\x. When no candidate
        /// exists, "" is returned and nothing is cached, so the next read searches again.
        /// </summary>
        public string CoreFolder
        {
            get
            {
                
                string propValue="";
                if (Properties.ContainsKey("build.core.vmresolved"))
                {
                    propValue = get("build.core.vmresolved");
                    return propValue;
                }
                DirectoryInfo d = coreFolderParse();
                if (d == null)
                    return "";
                Properties.Add("build.core.vmresolved", d.FullName);
                Properties.Add("build.core.parentfolder.vmresolved", d.Parent.FullName);
                Properties.Add("build.core.coresparentfolder.vmresolved", d.Parent.Parent.FullName);
                return d.FullName;
            }
        }

        /// <summary>
        /// Tries four candidate core folders in order and returns the first that exists, or null.
        /// The core name is the part after the colon of the raw build.core, or the whole value. For
        /// "v:c" the candidates are &lt;platform base&gt;\cores\c, &lt;hardware&gt;\v\cores\c,
        /// &lt;hardware&gt;\c\cores\c, and &lt;hardware&gt;\c\&lt;architecture&gt;\cores\c.
        /// </summary>
        DirectoryInfo coreFolderParse()
        {
            string PropValue = getNative("build.core");

            string[] tlv = PropValue.Split(':');
            if (tlv.Length > 1)
            {
                PropValue = tlv[1];
            }
            string theBoardBasePath = BoardPlatformBasePath + Path.DirectorySeparatorChar +
                "cores" + Path.DirectorySeparatorChar +
                PropValue;
            DirectoryInfo ret = new DirectoryInfo(theBoardBasePath);
            if (ret.Exists)
                return ret;

            theBoardBasePath = SketchBase.getHardwarePath() + Path.DirectorySeparatorChar +
             tlv[0] + Path.DirectorySeparatorChar +
             "cores" + Path.DirectorySeparatorChar +
             PropValue;
           ret = new DirectoryInfo(theBoardBasePath);
            if (ret.Exists)
                return ret;

            theBoardBasePath = SketchBase.getHardwarePath() + Path.DirectorySeparatorChar +
             PropValue + Path.DirectorySeparatorChar +
             "cores" + Path.DirectorySeparatorChar +
             PropValue;
            ret = new DirectoryInfo(theBoardBasePath);
            if (ret.Exists)
                return ret;

            // This last candidate reads ArchitectureName, which may add build.architecture and
            // related keys to the map while it resolves.
            theBoardBasePath = SketchBase.getHardwarePath() + Path.DirectorySeparatorChar +
             PropValue + Path.DirectorySeparatorChar +
             "\\" + ArchitectureName + Path.DirectorySeparatorChar +
             "cores" + Path.DirectorySeparatorChar +
             PropValue;
            ret = new DirectoryInfo(theBoardBasePath);
            if (ret.Exists)
                return ret;
            

            return null;
        }

        /// <summary>
        /// Runs the line-based constructor first, so the properties and DOT_H_FILENAME are set
        /// before the programmer is attached.
        /// </summary>
        internal Board(List<string> txtLines, MCUProgrammer p, string boardsTxtlocation): this(txtLines,boardsTxtlocation)

        {
            Programmer = p;
        }
        /// <summary>
        /// Parses "key=value" lines into the map. Lines without '=' are still copied to _txt but
        /// add no property. The split happens at the first '=', so a value may itself contain '='.
        /// </summary>
        internal Board(List<string> txtLines, string boardsTxtlocation)
        {
            BoardsTxtLocation = boardsTxtlocation;
            _txt = new StringWriter();
            _Src = txtLines;

            foreach (string ln in _Src)
            {
                _txt.WriteLine(ln);
                if (ln.IndexOf("=") == -1)
                {
                }
                else
                {
                    string[] boardKey = { ln.Substring(0, ln.IndexOf("=")), ln.Substring(ln.IndexOf("=") + 1) };

                    // A name line is one whose first dot starts ".name=". For "uno.name=Arduino
                    // Uno", the board name becomes "uno" and the description "Arduino Uno", while
                    // "uno.menu.x.name=y" is not treated as a name line.
                    if (ln.IndexOf(".name=") != -1 && ln.IndexOf(".") == ln.IndexOf(".name="))
                    {
                        _boardName = boardKey[0].Replace(".name", "");
                        _boardDesc = boardKey[1];

                    }
                    if (boardKey.Length == 2)
                    {
                        // Removes every occurrence of "<board>." from the key, so
                        // "uno.build.mcu=atmega328p" is stored as build.mcu. id is not set here
                        // and stays "" for boards built this way.
                        this.Properties.Add(boardKey[0].Replace(_boardName + "." , ""), boardKey[1]);
                    }



                }
            }
            // Reading CoreFolder here resolves and caches the core paths as a side effect. The
            // variant search and the other core-relative properties depend on that cache.
            if (File.Exists(CoreFolder + "\\arduino.h"))
                DOT_H_FILENAME = "arduino.h";
            else
                DOT_H_FILENAME = "wprogram.h";

        }
        public string DOT_H_FILENAME;

        /// <summary>
        /// Copies an existing map whose keys have no board prefix, which is why the description can
        /// be read from plain "name". The board name doubles as id, which setDefaults uses.
        /// </summary>
        internal Board(MCUPreferencesMap pmap, string bName, string boardsTxtlocation)
        {
            this.putAll(pmap);
            id = bName;
            _boardName = bName;
            _boardDesc = get("name");
            BoardsTxtLocation = boardsTxtlocation;

            // The header name is stored as "vm.core.include" only when that key is absent.
            // Otherwise DOT_H_FILENAME is taken from that key for boards built from a map.
            if (get("vm.core.include") == "")
            {
                if (File.Exists(CoreFolder + "\\arduino.h"))
                    DOT_H_FILENAME = "arduino.h";
                else
                    DOT_H_FILENAME = "wprogram.h";
                this.Add("vm.core.include", DOT_H_FILENAME);
            }
            else
                DOT_H_FILENAME = get("vm.core.include");

        }

        /// <summary>
        /// Adds build.board only when it is missing, built from the platform id and the board id
        /// and upper-cased. For example, "avr" and "uno" give "AVR_UNO". TargetPlatform must be set
        /// before calling, since it is dereferenced without a check.
        /// </summary>
        internal void setDefaults()
        {
            if (!this.ContainsKey("build.board"))
            {
                string boardid = TargetPlatform.getId() + "_" + id;
                boardid = boardid.ToUpper();
                put("build.board", boardid);
            }
        }

        /// <summary>
        /// A bootloader can be burned when bootloader.tool is set. Otherwise both bootloader.path
        /// and bootloader.file must be set, and the path must not be the text "undefined".
        /// </summary>
        public bool CanBurnBootloader
        {
            get
            {
                if (get("bootloader.tool") == "" && (get("bootloader.path") == "" || get("bootloader.file") == "" || get("bootloader.path") == "undefined"))
                    return false;
                return true;
            }
        }

        public string getId()
        {
            return id;
        }

        /// <summary>
        /// Filled only as a side effect of ArchitectureCodeEditorIncludeFolders, when it finds a
        /// gcc version folder.
        /// </summary>
        private string toolchain_gcc_version = "";
        private string toolchain_codeeditor_include_paths = "";
        private bool toolchain_codeeditor_include_paths_resolved=false;
        /// <summary>
        /// Reading the include folders is what fills the version, so this getter triggers that work
        /// once and discards the paths. If intellisense.include.paths is set, that work returns
        /// early and the version stays "".
        /// </summary>
        public string ToolChainVersion
        {
            get
            {
                if (!toolchain_codeeditor_include_paths_resolved)
                {
                    string foo = ArchitectureCodeEditorIncludeFolders;
                }
                return toolchain_gcc_version;
            }
        }

        /// <summary>
        /// An explicit intellisense.include.paths value wins and is never cached. Otherwise the
        /// toolchain layout is probed once, and the result is reused because of the resolved flag.
        /// </summary>
        public string ArchitectureCodeEditorIncludeFolders
        {
            get
            {
                if (get("intellisense.include.paths") != "")
                {
                    return getMergeAndToString("intellisense.include.paths");
                }
                if (toolchain_codeeditor_include_paths_resolved) return toolchain_codeeditor_include_paths;

                toolchain_codeeditor_include_paths_resolved = true;

                

                string foo = "";

                try
                {
                    // Reading ToolsArchitectureBasePath may set environment variables or show a
                    // message box. When it is empty and the toolset is cygwin, the cygwin bin
                    // folder is used instead, and an empty cygwin setting ends the probe with "".
                    string tbp = ToolsArchitectureBasePath;
                    if (tbp == "") if(get("build.toolset")!="")
                    {
                        if (get("build.toolset").ToLower() == "cygwin")
                        {
                            tbp = SketchBase.GlobalProperties.CygwinBinDirectory;
                            if (tbp == "")
                                return foo;
                        }
                    }
                    DirectoryInfo d = new DirectoryInfo(tbp);
                    d = d.Parent;//strip off the /bin (tools)

                    // From the parent of the tools folder, e.g. a folder named
                    // "g++_arm_none_eabi", two include candidates are added: one for
                    // "arm-none-eabi" and one for "arm_none_eabi".
                    string gName = d.Name.Replace("g++_", "").Replace("_", "-");
                    foo = foo + d.FullName + "\\" + gName + "\\include;";

                    gName = d.Name.Replace("g++_", "");
                    foo = foo + d.FullName + "\\" + gName + "\\include;";

                    // Walks lib\gcc\<first subfolder>\<first subfolder> and stops with the paths
                    // gathered so far at any missing level. The last folder counts as a gcc
                    // version only if its name has at least three dot-separated parts, such as
                    // "4.8.3".
                    d = new DirectoryInfo(d.FullName + "\\lib");
                    if (!d.Exists) return foo;
                    d = new DirectoryInfo(d.FullName + "\\gcc");
                    if (!d.Exists) return foo;
                    if (d.GetDirectories().Length == 0) return foo;
                    d = d.GetDirectories()[0];
                    if (d.GetDirectories().Length == 0) return foo;
                    d = d.GetDirectories()[0];

                    if (d.Name.Split('.').Length < 3) return foo;
                    toolchain_gcc_version = d.Name;


                    // The version's include folder is added twice, once without and once with a
                    // trailing backslash.
                    if (d.GetDirectories("include").Length == 1)
                    {
                        foo = foo + d.GetDirectories("include")[0].FullName + ";";
                        foo = foo + d.GetDirectories("include")[0].FullName + "\\;";
                    }



                }
                catch (Exception)
                {
                    //we carry on with what we got
                }

                //need to add some white listed paths for the core
                string vmPlatformName = get("vm.platformname.name");
                string vmBoardsourcepath = get("vm.boardsource.path");

                // For the "sam" platform, CMSIS and system library folders under
                // vm.boardsource.path are added. For example, this platform adds "\system\libsam"
                // and "\system\libsam\include".
                if (vmPlatformName == "sam")
                {
                    string ss = vmBoardsourcepath;
                    foo = foo + ss + "\\system\\CMSIS\\CMSIS\\Include\\;";
                    foo = foo + ss + "\\system\\CMSIS\\Device\\ATMEL\\;";
                    foo = foo + ss + "\\system\\lib" + vmPlatformName + ";";
                    foo = foo + ss + "\\system\\lib" + vmPlatformName + "\\include;";

                }



                toolchain_codeeditor_include_paths = foo;

                return foo;
            }
        }
        /// <summary>
        /// Order of sources: build.architecture, then the parent folder name of an existing
        /// compiler.path, then the application's ide.default.platform, and finally "avr". The
        /// compiler.path case caches its result; e.g. C:\t\arm\bin gives "arm" and stores C:\t\arm
        /// as vmresolved.tools.path.
        /// </summary>
        public string ArchitectureName
        {
            get
            {
                string bArchitecture = get("build.architecture");
                if (bArchitecture != "") return bArchitecture;
                if (get("compiler.path") != "")
                {
                    string FolderValue = getMergeAndToString("compiler.path");
                    DirectoryInfo dr = new DirectoryInfo(FolderValue);
                    if (dr.Exists)
                    {
                        put("build.architecture",dr.Parent.Name);
                        put("vmresolved.compiler.path",dr.FullName);
                        put("vmresolved.tools.path", dr.Parent.FullName);
                        return get("build.architecture");
                    }
                }


                string  platformName = "";
                if (Mcuapp != null)
                    platformName = Mcuapp.get("ide.default.platform");

                if (string.IsNullOrEmpty(platformName)) platformName = "avr";
                return platformName;

            }
        }
        public string ToolsBasePath { get { return SketchBase.AppToolsRootPath; } }

        /// <summary>
        /// Every read republishes the result as the process environment variable
        /// SKETCH_TOOLCHAIN_PATH.
        /// </summary>
        public string ToolsArchitectureBasePath
        {
            get
            {

                string val = _ToolsArchitectureBasePath;
                Environment.SetEnvironmentVariable("SKETCH_TOOLCHAIN_PATH", val, System.EnvironmentVariableTarget.Process);
                return val;
            }
        }

        /// <summary>
        /// Sources are tried in order: build.toolchain.path, cygwin, compiler.path, the WinAVR
        /// location for avr, the sketchbook's hardware\tools\&lt;architecture&gt;\bin, and the
        /// application tools root. The tool-name getters append file names directly to this result.
        /// </summary>
        public string _ToolsArchitectureBasePath
        {
            get
            {
                if (Properties.ContainsKey("build.toolchain.path"))
                {
                    // These two variables are set before expansion, so a build.toolchain.path such
                    // as "%SKETCH_HARDWARE_PATH%\tools\arm\bin" resolves.
                    Environment.SetEnvironmentVariable("SKETCH_HARDWARE_PATH", SketchBase.getHardwarePath(), System.EnvironmentVariableTarget.Process);
                    Environment.SetEnvironmentVariable("SKETCH_BOOK_PATH", SketchBase.getSettingsFolder().FullName, System.EnvironmentVariableTarget.Process);

                    return Environment.ExpandEnvironmentVariables(get("build.toolchain.path"));

                }

                if(get("toolchain.name").ToLower()=="cygwin")
                {
                    if (SketchBase.GlobalProperties.CygwinDirectory != "")
                    {
                        return Environment.ExpandEnvironmentVariables(SketchBase.GlobalProperties.CygwinBinDirectory);
                    }
                }
                    
                if (get("compiler.path") != "")
                    return Environment.ExpandEnvironmentVariables(getMergeAndToString("compiler.path"));

                 
                if (ArchitectureName == "avr")
                    if (SketchBase.GlobalProperties.WinAvrBinLocation != "")
                        return SketchBase.GlobalProperties.WinAvrBinLocation + "\\";
                DirectoryInfo d = new DirectoryInfo(SketchBase.Preferences.getSketchbookFolder().FullName + "\\hardware\\tools\\" + ArchitectureName + "\\bin");
                if (!d.Exists)
                    d = new DirectoryInfo(SketchBase.AppToolsRootPath + "\\" + ArchitectureName + "\\bin");
                // A cached vmresolved.compiler.path replaces either folder chosen just above.
                if (!string.IsNullOrEmpty(get("vmresolved.compiler.path"))) d = new DirectoryInfo(get("vmresolved.compiler.path"));
                // A missing folder only triggers a message box; the path is still returned and
                // used.
                if (!d.Exists)
                {
                    SketchBase.showMsgBoxInformation("Unable to determine a valid tools/architecture location for this board\r\n" + d.FullName, "Visual Micro - Board Property Error");

                }

                // Only this final branch adds a trailing backslash. The earlier branches return
                // their values as given, apart from the WinAVR branch, which appends its own.
                if (!d.FullName.EndsWith("\\"))
                    return d.FullName + "\\";

                return d.FullName;
            }
        }




        /// <summary>
        /// Falls back to "avr-g++" when build.command.g++ is unset or empty, and replaces any '?'
        /// in the name with the gcc major version.
        /// </summary>
        public string gPlusPlus_CompilerLocation
        {
            get
            {
                string cLocation = get("build.command.g++", "avr-g++");
                return ToolsArchitectureBasePath + convertToolNameVersion(cLocation);

            }
        }

        /// <summary>
        /// Unlike the compiler and size commands, the ar, objcopy and objdump names are used
        /// without '?' version substitution.
        /// </summary>
        public string ar_BuilderLocation
        {
            get
            {
                string cLocation = get("build.command.ar", "avr-ar");
                return ToolsArchitectureBasePath + cLocation;

            }
        }

        public string objcopy_BuilderLocation
        {
            get
            {
                string cLocation = get("build.command.objcopy", "avr-objcopy");
                return ToolsArchitectureBasePath + cLocation;
            }
        }

        public string objdump_BuilderLocation
        {
            get
            {
                string cLocation = get("build.command.objdump", "avr-objdump");
                return ToolsArchitectureBasePath + cLocation;
            }
        }
        /// <summary>
        /// Either spelling of the key enables the flag, but only with the exact value "true".
        /// </summary>
        public bool ignoreSerialDuringUpload
        {
            get
            {
                if (get("upload.serial.ignore") == "true") return true;
                if (get("upload.serial_ignore") == "true") return true;
                return false;
            }
        }

        public string size_BuilderLocation
        {
            get
            {
                string cLocation = get("build.command.size", "avr-size");
                return ToolsArchitectureBasePath + convertToolNameVersion(cLocation);

            }
        }

        /// <summary>
        /// Replaces every '?' with the first character of the detected gcc version. For example,
        /// "gcc-?" with version "4.8.3" becomes "gcc-4". The name is unchanged when no version was
        /// found, and the first call may trigger the include-folder probe.
        /// </summary>
        private string convertToolNameVersion(string sName)
        {
            if (ToolChainVersion == "")
                return sName;
            string tolchainVer = ToolChainVersion.Substring(0, 1);
            return sName.Replace("?", tolchainVer);
        }

        /// <summary>
        /// With no build.command.link set, linking uses the same gcc location as C compilation.
        /// </summary>
        public string link_CompilerLocation
        {
            get
            {
                string cLocation = get("build.command.link");
                if (cLocation == "") return gcc_CompilerLocation;
                return ToolsArchitectureBasePath + convertToolNameVersion(cLocation);

            }
        }

        public string gcc_CompilerLocation
        {
            get
            {
                string cLocation = get("build.command.gcc", "avr-gcc");
                return ToolsArchitectureBasePath + convertToolNameVersion(cLocation);

            }
        }
        /// <summary>
        /// Produces "" when either exclude flag is "true", "-mcpu=&lt;cpu&gt;" when build.cpu is
        /// set, and otherwise "-mmcu=&lt;mcu&gt;". That last form gives just "-mmcu=" if build.mcu
        /// is also missing.
        /// </summary>
        public string BuilderMcuString
        {
            get
            {
                if (get("build.mcu.exclude") == "true" || get("build.ccu.exclude") == "true") return "";
                if (get("build.cpu") != "") return "-mcpu=" + get("build.cpu");
                return "-mmcu=" + get("build.mcu");
            }
        }
        /// <summary>
        /// Looks for "&lt;name&gt;.exe" in the application tools root. If it is absent, a message
        /// box is shown and "" is returned.
        /// </summary>
        public string uploaderWrapper_BuilderLocation
        {
            get
            {
                string scriptName = get("upload.avrdude_wrapper");
                if (scriptName == "") return "";
                FileInfo f = new FileInfo(ToolsBasePath + Path.DirectorySeparatorChar + scriptName + ".exe");
                if (f.Exists) return f.FullName;
                SketchBase.showMsgBoxInformation("Uploader wrapper not found\r\n\r\n" + f.FullName, "Unable to start upload");
                return "";

            }
        }

        /// <summary>
        /// Resolved the same way as the uploader wrapper: an .exe in the tools root, a message box
        /// and "" when it is missing.
        /// </summary>
        public string BuilderPostCompilScriptEXE
        {
            get
            {
                string scriptName = get("build.post_compile_script");
                if (scriptName == "") return "";
                FileInfo f = new FileInfo(ToolsBasePath + Path.DirectorySeparatorChar + scriptName + ".exe");
                if (f.Exists) return f.FullName;
                SketchBase.showMsgBoxInformation("Post compiler script not found\r\n\r\n" + f.FullName, "post compiler exe not found");
                return "";

            }
        }

        /// <summary>
        /// Built on the first call and returned as the same list afterwards, even if properties
        /// change later.
        /// </summary>
        private List<string> _allPossibleMcuDefines = null;
        private SortedList<string, string> _allPossibleMcuDefinesNameValuePairs = null;
        /// <summary>
        /// Collects every build.define and build.f_cpu value as a define. For example,
        /// "-DARDUINO_X" becomes "ARDUINO_X" and build.f_cpu "16000000L" becomes "F_CPU=16000000L".
        /// The raw-text check skips the key scan only when _txt exists and contains neither word.
        /// </summary>
        public List<string> GetAllPossibleMcuDefinesForCacheControl()
        {
            if (_allPossibleMcuDefines != null) return _allPossibleMcuDefines;
            _allPossibleMcuDefines = new List<string>();
            _allPossibleMcuDefinesNameValuePairs= new SortedList<string, string>();
            try
            {
                if (_txt != null && _txt.ToString().IndexOf("build.define") == -1 && _txt.ToString().IndexOf("build.f_cpu") == -1)
                    return _allPossibleMcuDefines;

                foreach (string k in Properties.Keys)
                {
                    string val = Properties[k].ToString();
                    // The key match is a case-insensitive substring test, and build.define is
                    // checked before build.f_cpu. An exception ends the loop and keeps the entries
                    // gathered so far.
                    if (k.ToLower().IndexOf("build.define") > -1) // build+define
                    {
                        if (val.ToString().ToUpper().StartsWith("-D")) val = val.Substring(2);
                        _allPossibleMcuDefinesNameValuePairs.Add(k, val);
                        _allPossibleMcuDefines.Add(val);
                    }
                    else if (k.ToLower().IndexOf("build.f_cpu") > -1)
                    {
                        _allPossibleMcuDefinesNameValuePairs.Add(k, "F_CPU=" + val);
                        _allPossibleMcuDefines.Add("F_CPU=" + val);
                    }
                }
            }
            catch
            {
            }
            return _allPossibleMcuDefines;
        }

        /// <summary>
        /// The script path is relative to the core folder and is quoted after -T. A missing file
        /// shows a message box but still produces the option.
        /// </summary>
        public string BuilderLinkerScriptOption
        {
            get
            {
                string scriptName = get("build.linkscript");
                if (scriptName == "") return "";
                FileInfo f = new FileInfo(CoreFolder + Path.DirectorySeparatorChar + get("build.linkscript"));
                if (!f.Exists)
                {
                    SketchBase.showMsgBoxInformation("The linker script can not be found for this board\r\n\r\n" + f.FullName, "Build Error - Linker Script Not Found");
                }
                return "-T" + "\"" + f.FullName + "\"";
            }
        }

        /// <summary>
        /// Each language's options are the shared build.option1..N values followed by its own
        /// numbered series.
        /// </summary>
        public string AdditionalSCompilerOptionsString
        {
            get
            {
                return AdditionalBuildOptionsString + " " + AdditionalOptionsString("build.soption");
            }
        }

        public string AdditionalCCompilerOptionsString
        {
            get
            {
                return AdditionalBuildOptionsString + " " + AdditionalOptionsString("build.coption");
            }
        }

        public string AdditionalCppCompilerOptionsString
        {
            get
            {
                return AdditionalBuildOptionsString + " " + AdditionalOptionsString("build.cppoption");
            }
        }

        public string AdditionalBuildLinkerOptionsString
        {
            get
            {
                return AdditionalOptionsString("build.linkoption");
            }
        }

        public string AdditionalBuildLinkerObjectsString
        {
            get
            {
                return AdditionalOptionsString("build.additionalobject");
            }
        }
        private string AdditionalBuildOptionsString
        {
            get
            {
                return AdditionalOptionsString("build.option");
            }
        }

        /// <summary>
        /// Appends to the caller's list without clearing it. Each build.optionN that starts with
        /// "-D" after leading whitespace has environment variables expanded and every "-D" removed.
        /// For example, "-DFOO=1" adds "FOO=1". The scan ends at the first missing number and
        /// always returns true.
        /// </summary>
        public bool getPreProcessorsForCodeSense(List<string> preProcList)
        {
            int idx = 1;
            string loop = "build.option" + idx.ToString();
            while (get(loop) != "")
            {
                string s = get(loop);
                if (s.TrimStart().IndexOf("-D") == 0)
                    preProcList.Add(Environment.ExpandEnvironmentVariables(s).Replace("-D", ""));
                idx++;
                loop = "build.option" + idx.ToString();
            }
            return true;
        }

        /// <summary>
        /// Joins root1, root2, and so on, each with a leading space, stopping at the first missing
        /// or empty entry. For example, option1="-Os" and option2="-g" give " -Os -g", and a gap at
        /// 2 hides 3 and beyond.
        /// </summary>
        private string AdditionalOptionsString(string sRootPropertyName)
        {
            StringWriter sw = new StringWriter();
            int idx = 1;
            string loop = sRootPropertyName + idx.ToString();
            while (get(loop) != "")
            {
                sw.Write(" " + get(loop));
                idx++;
                loop = sRootPropertyName + idx.ToString();
            }

            return sw.ToString();
        }


    }


    public class LibStringMatchers
    {
        /// <summary>
        /// '?' becomes ".?" (zero or one character) and '*' becomes ".*?". The regex is not
        /// anchored, so the pattern can match anywhere in the input; "Wire*" matches "MyWireLib".
        /// Other characters keep their regex meaning, so '.' matches any character.
        /// </summary>
        public static bool wildcardMatch(string input, String pattern)
        {
            Regex regex =
              new Regex(pattern.Replace("?", ".?").Replace("*", ".*?"));
            Match match = regex.Match(input.ToString());
            return match.Success;
        }
    }
}
