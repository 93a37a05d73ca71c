/*
 * Builds the package index used for board and tool installation. The main package_index.json, or a
 * bundled fallback, is deserialized first. Extra *package_*index.json files named in the active
 * board support URLs are then merged into it, package by package. The merged index is matched
 * against folders on disk, which marks platforms and tools as installed and records their folders;
 * tool, discoverer and monitor dependencies are then resolved and categories filled. Callers
 * construct the indexer and call parseIndex(List<string>) once before using createTargetPackages
 * or the installed-tool queries, since those read the index field. Errors go, deduplicated, into
 * the caller's list.
 */
using System.Collections.Generic;

using System.IO;
using System;
using System.Xml.XPath;
using System.Linq;

using Visual.Micro.TorneZaAPI;
using Visual.Micro.Utils;
using Newtonsoft.Json;

namespace Visual.Micro.ContentAPI.contributions.packages{
	public class ContributionsIndexer : MicroComponentsIndexerBase {

        /// <summary>
        /// The &lt;download folder&gt;/packages directory; syncLocalPackagesFolder scans it before
        /// any other packages path.
        /// </summary>
        private DirectoryInfo packagesFolder;

        /// <summary>
        /// mcuApp is assigned before initContributionsIndexer runs because that method reads
        /// settings and folders from it.
        /// </summary>
        public ContributionsIndexer(MCUApplication _mcuApp) {
            
            mcuApp = _mcuApp;

            this.initContributionsIndexer(new DirectoryInfo(mcuApp.IdeDownloadedContributionsFolderName));
        }

        /// <summary>
        /// The merged index; it stays null until parseIndex(FileInfo) runs, so every query method
        /// depends on a parse having happened first.
        /// </summary>
        ContributionsIndex index;
        /// <summary>
        /// Holds copies of the extra index files; parseIndex refreshes them and
        /// initContributionsIndexer copies them back when the originals are missing.
        /// </summary>
        private DirectoryInfo packagesJsonBackupFolder;

        /// <summary>
        /// Derives every path from one base folder. For example, base D gives D/packages,
        /// D/package_index.json, D/.torveZaCache and D/staging/packages, unless an Arduino 2
        /// download directory overrides the staging base.
        /// </summary>
        private void initContributionsIndexer(DirectoryInfo preferencesFolder) {
            packagesFolder = new DirectoryInfo(preferencesFolder.FullName + Path.DirectorySeparatorChar + "packages");
            indexFile = new FileInfo(preferencesFolder.FullName + Path.DirectorySeparatorChar + "package_index.json");
            contributedIndexFilesFolder = new DirectoryInfo(preferencesFolder.FullName);
            packagesJsonBackupFolder = new DirectoryInfo(preferencesFolder.FullName + Path.DirectorySeparatorChar + ".torveZaCache");

            var stagingpath = preferencesFolder.FullName;
            
            // The staging base moves to the Arduino 2 download setting only when that mode is on
            // and the setting is non-empty; otherwise it stays the preferences folder.
            if (mcuApp.Arduino2Enabled) {
                var arduino2settingspath = mcuApp.get("vm.arduino2.settings.dirs.download");
                if (!string.IsNullOrEmpty(arduino2settingspath)) stagingpath = arduino2settingspath;
            }

            stagingFolder = new DirectoryInfo(stagingpath + Path.DirectorySeparatorChar + "staging" + Path.DirectorySeparatorChar + "packages");
            
            if (!indexFile.Exists){
                // if it doesn't exists replace it with the bundled version
                var bundledJsonFile = Path.Combine(mcuApp.getContentFolder("hardware").FullName, "package_index_bundled.json");
                // The bundled file is read where it lies and is not copied into the download
                // folder, and the backup restore in the else branch is skipped.
                indexFile = new FileInfo(bundledJsonFile);

            } else {
                
                //restore missing referenced json files from the backups
                try {
                    // Each comma-separated URL yields one file name. Because the catch wraps the
                    // whole loop, any exception, for example a missing backup copy, leaves the
                    // remaining URLs unprocessed.
                    string[] boardSupportUrls = mcuApp.AdditionalBoardSupportUrls.Split(',');

                    foreach (string boardSupportUrl in boardSupportUrls) {


                        string[] parts;

                        // The file name is whatever follows the last separator: a value containing
                        // the platform separator is split on it, anything else on '/', so
                        // 'a/b/package_x_index.json' gives 'package_x_index.json'.
                        if (boardSupportUrl.IndexOf(Path.DirectorySeparatorChar) > -1) parts = boardSupportUrl.Split(Path.DirectorySeparatorChar); else parts = boardSupportUrl.Split('/');

                        string jsonfilename = parts[parts.Length - 1];
                        string fileToCopy = Path.Combine(contributedIndexFilesFolder.FullName, jsonfilename);
                        string fileDestination = Path.Combine(packagesJsonBackupFolder.FullName, jsonfilename);

                        // The copy runs from the backup folder into the download folder and
                        // overwrites. On the iteration that first creates the backup folder,
                        // nothing is restored for that URL.
                        if (!packagesJsonBackupFolder.Exists) {
                            Directory.CreateDirectory(packagesJsonBackupFolder.FullName);
                        } else {
                            if (!new FileInfo(fileToCopy).Exists) {
                                File.Copy(fileDestination, fileToCopy, true);
                            }
                        }


                    }
                } catch (Exception) {


                }
            }

            
        }

        /// <summary>
        /// Caller-owned list set by parseIndex(List); while it is null, addError discards messages.
        /// </summary>
        List<string> errors = null;
        
        public void parseIndex(List<string> _errors) {
            this.errors = _errors;

            // Steps run in a fixed order: parse and merge, inherit missing tool dependencies, sync
            // with disk, resolve dependencies, then fill categories.
            this.parseIndex(this.indexFile);

            var packs = index.packages;

            foreach (ContributedPackage p in packs) {
                
                foreach (ContributedPlatform p1 in p.Platforms) {
                    try {

                        // The back-link to the owning package is set for every platform before
                        // anything else in this method reads it.
                        p1.setParentPackage(p);
                        // A platform whose Name is not 'arduino' and that declares no tool
                        // dependencies borrows the list from the 'arduino' package's platform of
                        // the same architecture. Failures, such as there being no 'arduino'
                        // package, are swallowed and the platform keeps its empty list.
                        if (p1.Name != "arduino") {
                            if (p1.ToolsDependencies == null  || p1.ToolsDependencies.Count==0) {
                                try {
                                    var plat = index.getPackage("arduino").findPlatform( p1.Architecture);
                                
                                if (plat != null) {

                                    p1.ToolsDependencies = index.getPackage("arduino").findPlatform( p1.Architecture).ToolsDependencies;
                                }
                                }catch {

                                }
                            }
                        }
                    }
                    catch {
                            
                    }
                }
            }
            // The disk sync only runs when the hardware folder exists; without it, nothing is
            // marked installed here.
            var hardwareFolder = mcuApp.getHardwareFolder();

            if (hardwareFolder != null && hardwareFolder.Exists){
                this.syncWithFilesystem(mcuApp.getHardwareFolder());
            }
            

            // Dependency resolution runs after the disk sync, so tools the sync appended to
            // package Tools lists already exist when each platform resolves against all packages.
            // A failure for one platform is swallowed and the next one continues.
            foreach (ContributedPackage p in packs) {

                foreach (ContributedPlatform p1 in p.Platforms) {

                    try {
                        
                        p1.resolveToolsDependencies(packs);
                        p1.resolveDiscovererDependencies(packs);
                        p1.resolveMonitorDependencies(packs);

                    }
                    catch {
                        
                    }
                    
                }
            }




            // Categories are filled last, from the fully merged and synced index.
            index.fillCategories();

        }

        bool isSigned(FileInfo indexFile) {
            var sigFile = new System.IO.FileInfo(System.IO.Path.Combine(indexFile.DirectoryName, indexFile.Name + ".sig"));

            if (!sigFile.Exists) {
                return false;
            }

            try {
                return true;
            } catch (Exception) {
                return false;
            }
        }

        /// <summary>
        /// Newtonsoft error hook: it records the message and the file being read, then marks the
        /// error handled so deserialization carries on past the bad element instead of throwing.
        /// </summary>
        public void HandleDeserializationError(object sender, Newtonsoft.Json.Serialization.ErrorEventArgs errorArgs) {

            var exceptionMessage = errorArgs.ErrorContext.Error.Message;

            this.addError(errorArgs.ErrorContext.Error.Message);
            this.addError(currentJsonFileName);

            errorArgs.ErrorContext.Handled = true;
        }

        /// <summary>
        /// Duplicates are dropped, so a file name recorded for several errors in the same file
        /// appears only once.
        /// </summary>
        void addError(string message) {
            if (this.errors != null) {

                if (errors.Contains(message)) return;

                errors.Add(message);
            }
        }

        /// <summary>
        /// Set before each deserialize call so HandleDeserializationError can name the file that
        /// failed.
        /// </summary>
        string currentJsonFileName;

        /// <summary>
        /// Reset to an empty list by each parseIndex(FileInfo). syncLocalPackagesFolder prepends
        /// the default packages folder to it, so that method must not run before a parse.
        /// </summary>
        List<string> AdditionalPackagesFolderPaths = null;

        void parseIndex(FileInfo indexFile) {

            AdditionalPackagesFolderPaths = new List<string>();

            var st = System.IO.File.ReadAllText(indexFile.FullName);

            JsonSerializerSettings settings = new JsonSerializerSettings ();

            this.currentJsonFileName = indexFile.FullName;

            // The main index ignores unknown JSON members and allows nesting up to 128 levels;
            // element errors go to HandleDeserializationError instead of aborting the parse.
            this.index = JsonConvert.DeserializeObject<ContributionsIndex>(st, new JsonSerializerSettings { 
                Error = HandleDeserializationError,
                MissingMemberHandling = MissingMemberHandling.Ignore,
                MaxDepth = 128
            });


            // enumerate other json files
            
            index.indexFile = indexFile;

            var jsonFileNames = new List<string>();
            var jsonFilesAdded = new List<FileInfo>();

            // extensions 
            var contributedIndexFilesFolder = getContributedIndexFilesFolder();
            // The pattern also matches package_index.json itself. That file is excluded from the
            // backup below, and from merging by the path comparison.
            foreach (var foundJsonFile in contributedIndexFilesFolder.GetFiles("*package_*index.json")) {

                // A file is merged only when its name occurs, case-insensitively, anywhere in the
                // comma-joined active URLs; for example, 'package_esp32_index.json' matches any
                // URL ending in that name.
                var indexUrls = string.Join(",", mcuApp.ActiveBoardSupportUrls).ToLower();
                if (indexUrls.ToLower().IndexOf(foundJsonFile.Name.ToLower()) > -1) {
                    jsonFileNames.Add(foundJsonFile.Name);
                    jsonFilesAdded.Add(foundJsonFile);
                }

                // replace the existing backup file with a new one.

                try {
                    // Every matching file except the main index is backed up, whether active or
                    // not, overwriting the previous copy; backup failures are ignored.
                    if (foundJsonFile.Name != "package_index.json") {
                        var fileDestination = System.IO.Path.Combine(packagesJsonBackupFolder.FullName, foundJsonFile.Name);
                        System.IO.File.Copy(foundJsonFile.FullName, fileDestination, true);
                    }
                } catch (Exception) {

                }
            }


            foreach (var otherFile in jsonFilesAdded) {

                // Skips the file already loaded as the main index; the paths are compared
                // case-insensitively.
                if (otherFile.FullName.ToLower() == indexFile.FullName.ToLower()) {
                    continue;
                }

                try {


                    ContributionsIndex otherIndex = null;


                    st = System.IO.File.ReadAllText(otherFile.FullName);

                    try {
                        try {

                            this.currentJsonFileName = otherFile.FullName;

                            // Extra index files use default member handling; if deserializing
                            // throws, the exception is logged and the file is skipped.
                            otherIndex = JsonConvert.DeserializeObject<ContributionsIndex>(st, new JsonSerializerSettings { 
                                Error = HandleDeserializationError
                            });
                        } catch (Exception exOtherFile) {

                            SilentErrorAdd("Unable to deserialize " + otherFile.FullName, exOtherFile);
                        }

                        if (otherIndex == null) {
                            continue;
                        }

                        otherIndex.indexFile = otherFile;


                        // The first index to define a package, a platform (architecture plus
                        // parsed version) or a tool (name plus version) wins, and later duplicates
                        // are dropped. Wholly new packages keep a link to the index they came
                        // from.
                        foreach (ContributedPackage p in otherIndex.packages) {
                            // first check if the package exists
                            if (this.index.findPackage(p.Name) == null) {

                                // package doesnt exist. so its ok to add

                                p.sourceIndex = otherIndex;
                                this.index.packages.Add(p);

                            } else {

                                // otherwise look up the platform and tools for updates

                                var currentPackage = this.index.findPackage(p.Name);

                                foreach (ContributedPlatform platform in p.Platforms)
                                {
                                    if (currentPackage.findPlatformExact(platform.Architecture, platform.getParsedVersion()) == null) {
                                        currentPackage.Platforms.Add(platform);
                                    }
                                }

                                foreach (ContributedTool tool in p.Tools) {
                                    if (currentPackage.findTool(tool.Name, tool.Version, false, true) == null) {
                                        currentPackage.Tools.Add(tool);
                                    }
                                }
                            }
                        }


                    } catch (Exception) {
                        
                    }

                } catch (Exception) {
                    
                }

            }
            
        }

        DirectoryInfo getContributedIndexFilesFolder() {
            return contributedIndexFilesFolder;
        }

        public void syncWithFilesystem(DirectoryInfo hardwareFolder) {
            // For the "lanroren" application the built-in hardware folder is skipped and only the
            // packages folders are scanned.
            if(mcuApp.getId()!="lanroren")
            this.syncBuiltInHardwareFolder(hardwareFolder);

            this.syncLocalPackagesFolder();
        }

        /// <summary>
        /// Each subfolder whose name equals a package name is treated as that package's built-in
        /// hardware; other folders are ignored.
        /// </summary>
        public void syncBuiltInHardwareFolder(DirectoryInfo hardwareFolder) {
            var hardwareFolders = hardwareFolder.GetDirectories();
            foreach (var dir in hardwareFolders) {
                var pack = index.findPackage(dir.Name);
                if (pack != null) {
                    this.syncBuiltInPackageWithFilesystem(pack, dir);

                    // Tools are looked up under the hardware folder's own 'tools' subfolder, not
                    // under the package folder, and the scan repeats for each matched package.
                    var toolsFolder = new DirectoryInfo(hardwareFolder.FullName + Path.DirectorySeparatorChar + "tools");


                    if (toolsFolder.Exists) {
                        var toolsDirectories = toolsFolder.GetDirectories();
                        foreach (DirectoryInfo installationFolder in toolsDirectories) {
                            //versions txt is optional
                            var builtinVersionsTxt = new FileInfo(installationFolder.FullName + Path.DirectorySeparatorChar + "builtin_tools_versions.txt");

                            // Each entry of builtin_tools_versions.txt left under the package name
                            // becomes a (tool name, version) pair synced against this tools
                            // subfolder; a failing pair does not stop the rest.
                            if (builtinVersionsTxt.Exists) {

                                var mcr = new MCUPreferencesMap();
                                mcr.load(builtinVersionsTxt);

                                mcr = mcr.createSubTree(pack.Name);


                                foreach (var kvp in mcr) {
                                    try {
                                        syncToolWithFilesystem(pack, installationFolder, kvp.Key, kvp.Value);
                                    } catch {
                                    }
                                }
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Each subfolder is an architecture, and the 'version' key in its platform.txt selects the
        /// index platform.
        /// </summary>
        void syncBuiltInPackageWithFilesystem(ContributedPackage pack, DirectoryInfo hardwareFolder) {
            foreach (DirectoryInfo dir in hardwareFolder.GetDirectories()) {
                var platformTxtFile = new FileInfo(dir.FullName + Path.DirectorySeparatorChar + "platform.txt");

                var platformPrefs = new MCUPreferencesMap();
                platformPrefs.load(platformTxtFile);

                var version = platformPrefs.get("version");

                var plat = syncHardwareWithFilesystem(pack, dir, dir.Name, version);

                if (plat != null) {
                    // Read-only is set after syncHardwareWithFilesystem, which clears it, so
                    // built-in platforms end up read-only. This also happens when the folder was
                    // empty and the platform was not marked installed.
                    plat.setReadOnly(true);
                }
            }
        }

        /// <summary>
        /// Scans the default packages folder first, then any extra paths. Missing folders are
        /// skipped, and a failure in one package is recorded without stopping the others.
        /// </summary>
        public void syncLocalPackagesFolder() {

            AdditionalPackagesFolderPaths.Insert(0, packagesFolder.FullName);

            foreach (var packagesPath in AdditionalPackagesFolderPaths) {

                var packagesFolder = new DirectoryInfo(packagesPath);

                if (!packagesFolder.Exists)  continue;

                var packageDirectories = packagesFolder.GetDirectories();
                foreach (DirectoryInfo dir in packageDirectories) {
                    ContributedPackage pack = index.findPackage(dir.Name);

                    if (pack != null) {
                        try {

                            syncPackageWithFilesystem(pack, dir);
                        } catch (Exception x) {
                            SilentErrorAdd(x.Message, x);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Expected layout is root/hardware/&lt;architecture&gt;/&lt;version&gt; and
        /// root/tools/&lt;tool&gt;/&lt;version&gt;; for example, root/hardware/avr/1.8.6 syncs
        /// architecture 'avr' at version '1.8.6'.
        /// </summary>
        void syncPackageWithFilesystem(ContributedPackage pack, DirectoryInfo root) {
            var hardwareFolder = new DirectoryInfo(root.FullName + Path.DirectorySeparatorChar + "hardware");

            try {
                if (hardwareFolder.Exists) {
                    var architectureFolders = hardwareFolder.GetDirectories();
                    foreach (DirectoryInfo dir in architectureFolders) {

                        var d = dir.GetDirectories();
                        foreach (DirectoryInfo installationFolder in d) {
                            try {
                                syncHardwareWithFilesystem(pack, installationFolder, dir.Name, installationFolder.Name);
                            } catch (Exception) {
                            }
                        }
                    }
                }
            } catch (Exception) {
                
            }

            // Unlike the hardware scan, tool errors are not caught here; they end this package's
            // sync in the caller's catch.
            DirectoryInfo toolsFolder = new DirectoryInfo(root.FullName + Path.DirectorySeparatorChar + "tools");
            if (toolsFolder.Exists) {

                DirectoryInfo[] toolsDirectories = toolsFolder.GetDirectories();
                foreach (DirectoryInfo dir in toolsDirectories) {

                    DirectoryInfo[] versions = dir.GetDirectories();
                    foreach (DirectoryInfo installationFolder in versions) {
                        syncToolWithFilesystem(pack, installationFolder, dir.Name, installationFolder.Name);
                    }
                }
            }
        }

        void syncToolWithFilesystem(ContributedPackage pack, DirectoryInfo installationFolder, string toolName, string version) {
            var path = installationFolder.FullName;
            if (!Directory.Exists(path)) return;

            //empty folders do not a tool make
            if (Directory.GetDirectories(path).Length == 0 && Directory.GetFiles(path).Length == 0) return;


            // containedInPack ends up false when the tool comes from another package or is created
            // below, and that decides whether an already-installed record may be re-pointed to
            // this folder.
            var containedInPack = true;
            var tool = pack.findTool(toolName, version, false, true);
            if (tool == null) {
                containedInPack = false;
                //tools can be used by more than one pack. look for them
                foreach (ContributedPackage otherPack in index.packages) {
                    tool = otherPack.findTool(toolName, version, false, true);
                    if (tool != null) {
                        pack.Tools.Add(tool);
                        break;
                    }
                }
            } else {
                containedInPack = true;
            }

            //not found
            if (tool == null) {
                //the tool does not exist in the index!!
                tool = new ContributedTool();
                // A tool that is on disk but in no index gets a single host entry with Host
                // 'windows', which HostDependentDownloadableContribution ranks as
                // Windows-compatible.
                tool.Name = toolName;
                tool.Version = version;

                HostDependentDownloadableContribution system = new HostDependentDownloadableContribution();
                system.Host = "windows";
                tool.Systems = new List<HostDependentDownloadableContribution>();
                tool.Systems.Add(system);

                pack.Tools.Add(tool);
			}
			
            if (tool == null) {
            } else {
                try {
                    var dc = tool.getDownloadableContribution();
                    if (dc == null) {
                        return;
                    } else {
                        // A tool borrowed from another package that is already installed keeps its
                        // existing folder; tools owned by pack, and tools not yet installed, are
                        // pointed at this folder.
                        if (dc.isInstalled()) {
                            if (!containedInPack) {
                                return;
                            }
                        }

                        dc.setInstalled(true);
                        dc.setInstalledFolder(installationFolder);
                    }
                } catch (Exception) {
                }
            }
        }


        /// <summary>
        /// Returns the index platform for the architecture and version whether or not it is
        /// installed; only an existing, non-empty folder marks it installed, writable and located
        /// there. Null means the index has no such platform.
        /// </summary>
        ContributedPlatform syncHardwareWithFilesystem(ContributedPackage pack, DirectoryInfo installationFolder, string architecture, string version) {
            var contributedPlatform = pack.findPlatform(architecture, version);
            if (contributedPlatform != null){
                if(Directory.Exists(installationFolder.FullName))
                if (Directory.GetDirectories(installationFolder.FullName).Length != 0 || Directory.GetFiles(installationFolder.FullName).Length != 0) {
                    contributedPlatform.setInstalled(true);
                    contributedPlatform.setReadOnly(false);
                    contributedPlatform.setInstalledFolder(installationFolder);
                }
            }

            return contributedPlatform;
        }

        public string toString() {
            return index.toString();
        }
        
        /// <summary>
        /// Turns installed platforms into target packages; packages with no installed platform are
        /// left out of the result.
        /// </summary>
        public List<MCUTargetPackage> createTargetPackages() {
            var plats = new List<MCUTargetPackage>();

            foreach (var p in index.packages) {
                var pack = new ContributedTargetPackage(p.Name);
                pack.mcuApplication = this.mcuApp;

                var platforms = new LinkedList<ContributedPlatform>(p.Platforms);

                foreach (var p1 in platforms) {
                    var platformArchetecture = p1.Architecture;
                    var platformInstallationFolder = p1.getInstalledFolder();

                    if (p1.isInstalled()) {
                        //boards.txt native support
                        //native support for boards.txt preference create_platforms_from_boardsTXT.<pack>
                        bool loaded = false;
                        // When the create_platforms_from_boardsTXT.<package> setting is non-empty,
                        // the package first tries to build platforms from boards.txt; the single
                        // default platform is created only if that reports nothing loaded.
                        if (!string.IsNullOrEmpty(mcuApp.get("create_platforms_from_boardsTXT."+ p.Name))) {
                            loaded = pack.LoadPlatformsByBoardFlavour(platformInstallationFolder);
                        }
                        if (!loaded) {
                            MCUTargetPlatform p2 = new ContributedTargetPlatform(platformArchetecture, platformInstallationFolder, pack, index, p1);
                            p2.setVersion(VersionHelper.valueOf(p1.getParsedVersion()));

                            // A platform of the same name that was already added is replaced, so
                            // among several installed entries with one name, the last in the
                            // package's Platforms list wins.
                            if (pack.hasPlatform(p2)) pack.removePlatform(p2.getName());
                                    
                            pack.addPlatform(p2);
                        }
                    }
                }

                if (pack.hasPlatforms()) {
                    plats.Add(pack);
                }
            }

            return plats;
        }

        /// <summary>
        /// Only installed platforms count, and each of their resolved tools is compared with
        /// ContributedTool.Equals.
        /// </summary>
        public bool isContributedToolUsed(ContributedTool tool) {
            foreach (ContributedPackage pa in this.index.packages) {
                foreach (ContributedPlatform p in pa.Platforms) {
                    if (!p.isInstalled()) continue;
                    
                    foreach (ContributedTool resolvedTool in p.getResolvedTools()) {
                        if (resolvedTool.Equals(tool)) return true;
                    }
                }
            }
            return false;
        }

        /// <summary>
        /// Collects installed tools referenced by any platform of the package, installed or not;
        /// the HashSet drops tools shared between platforms.
        /// </summary>
        public HashSet<ContributedTool> getInstalledToolsOfPackage(ContributedPackage pack) {
            var tools = new HashSet<ContributedTool>();
            var platforms = new List<ContributedPlatform>();
            foreach (ContributedPlatform platform in pack.Platforms) {
                if (platform.isInstalled()) platforms.Add(platform);
                foreach (ContributedTool tool in platform.getResolvedTools()) {
                    var dc = tool.getDownloadableContribution();
                    if (dc != null && dc.isInstalled()) tools.Add(tool);
                }
            }

            return tools;
        }

        /// <summary>
        /// Works in two passes: tools resolved by platforms, then every tool listed directly in a
        /// package, which also catches tools the disk sync added without a platform referencing
        /// them. Problems are added to the error list instead of being thrown.
        /// </summary>
        public HashSet<ContributedTool> getInstalledTools() {

            var installedTools = new HashSet<ContributedTool>();

            foreach (ContributedPackage pack in this.index.packages) {

                List<ContributedPlatform> platforms2 = new List<ContributedPlatform>();

                foreach (ContributedPlatform platform in pack.Platforms) {

                    if (platform.isInstalled()) platforms2.Add(platform);

                    var tools = platform.getResolvedTools();

                    if (tools != null)
                        foreach (ContributedTool tool in tools) {
                            if (tool == null) continue;
                            try {
                                var dc = tool.getDownloadableContribution();
                                if (dc == null) continue;
                                if (dc.isInstalled()) installedTools.Add(tool);
                            } catch (Exception e) {
                                addError("Error resolving tool for " + platform.Name + " " + e);
                            }
                        }
                }

                var plats = new Dictionary<string, ContributedPlatform>();
                foreach (ContributedPlatform p1 in platforms2) {
                    try {
                        if (plats.ContainsKey(p1.Name))
                            plats.Remove(p1.Name);
                        plats.Add(p1.Name, p1);
                    } catch (Exception x) {
                        addError("Error adding platform for " + p1.Name + " : " + x);
                    }

                }
            }


            foreach (ContributedPackage c in this.index.packages) {
                if (c.Tools != null)
                    foreach (ContributedTool t in c.Tools) {
                        try {
                            if (!installedTools.Contains(t)) {
                                var dc = t.getDownloadableContribution();

                                if (dc == null) {
                                    // A tool with no downloadable contribution is reported as
                                    // unavailable for Windows and skipped.
                                    this.addError(string.Format("Tool '{0}' in package '{1}' is unavailable for windows", t.Name, c.Name));
                                    continue;
                                }
                                if (dc.isInstalled())
                                    installedTools.Add(t);
                            }

                        } catch (Exception z) {
                            this.addError("Error resolving package tool for " + c.Name + ": " + z.Message);
                        }
                    }
            }

            return installedTools;
        }

        /// <summary>
        /// Returns null until parseIndex has run.
        /// </summary>
        public ContributionsIndex getIndex() {
            return index;
        }

        public DirectoryInfo getPackagesFolder() {
            return packagesFolder;
        }

        /// <summary>
        /// The staging folder chosen in initContributionsIndexer; it may sit under the Arduino 2
        /// download directory.
        /// </summary>
        public DirectoryInfo getStagingFolder() {
            return stagingFolder;
        }

        /// <summary>
        /// Either the downloaded package_index.json or the bundled fallback, whichever
        /// initContributionsIndexer picked.
        /// </summary>
        public FileInfo getIndexFile() {
            return indexFile;
        }


    }
}
