/*
 * Loads the package index JSON files of a downloaded-contributions folder into one merged
 * ContributionsIndex, then marks which platforms and tools are installed by scanning the built-in
 * hardware folder and the local packages folder. parseIndex must run first, since every other
 * method reads the index field it sets. After syncing, createTargetPackages turns installed
 * platforms into target packages, and getInstalledTools and isContributedToolUsed query the tools
 * those platforms resolve. stagingFolder, indexFile and mcuApp are not declared here and come from
 * MicroComponentsIndexerBase; the constructor derives all folder locations from one base folder.
 */
namespace cc.arduino.contributions.packages
{
    using Newtonsoft.Json;
    using System;
    using System.Collections.Generic;
    using cc.arduino.packages;
    using System.IO;
    using processing.app;
    using Newtonsoft.Json.Converters;
    using Newtonsoft.Json.Serialization;

    using cc.arduino.contributions;
    using cc.arduino.contributions.libraries;
    using Visual.Micro.Utils;

    public class ContributionsIndexer : MicroComponentsIndexerBase
    {
        private DirectoryInfo packagesFolder;

        private ContributionsIndex index;

        public ContributionsIndexer(MCUApplication _mcuApp)
        {
            mcuApp = _mcuApp;
            initContributionsIndexer(new DirectoryInfo(mcuApp.IdeDownloadedContributionsFolderName));
        }

        private void initContributionsIndexer(DirectoryInfo preferencesFolder)
        {
            // All three locations hang off one base folder: for base B they are B/packages,
            // B/staging/packages and B/package_index.json. Nothing here checks that they exist.
            packagesFolder = new DirectoryInfo(preferencesFolder.FullName + Path.DirectorySeparatorChar + "packages");
            stagingFolder = new DirectoryInfo(preferencesFolder.FullName + Path.DirectorySeparatorChar + "staging" + Path.DirectorySeparatorChar + "packages");
            indexFile = new FileInfo(preferencesFolder.FullName + Path.DirectorySeparatorChar + "package_index.json");
        }

        /// <summary>
        /// All index files are merged first, so tool dependencies can resolve against packages from
        /// any of them. Each platform gets its parent package set before resolving, and a failure
        /// on one platform is swallowed so the rest still resolve. fillCategories runs last, over
        /// the merged list.
        /// </summary>
        public void parseIndex()
        {
            parseIndex(indexFile);
            List<ContributedPackage> packages = index.packages;
            foreach (ContributedPackage contributedPackage in packages)
            {
                foreach (ContributedPlatform contributedPlatform in contributedPackage.Platforms)
                {
                    try {
                        contributedPlatform.setParentPackage(contributedPackage);
                        contributedPlatform.resolveToolsDependencies(packages);
                    }
                    catch { }
                }
            }
            index.fillCategories();
        }
    

        private bool isSigned(FileInfo indexFile)
        {
            FileInfo sig = new FileInfo(Path.Combine(indexFile.DirectoryName, indexFile.Name + ".sig"));
            if (!sig.Exists)
            {
                return false;
            }
            try
            {
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// The main file is read without a catch, so a missing or unreadable package_index.json
        /// throws out of parseIndex. Every other file in the same folder matching
        /// package_*index.json, for example package_x_index.json, is then merged in.
        /// </summary>
        private void parseIndex(FileInfo indexFile)
        {
            string text = File.ReadAllText((indexFile.FullName));
            index = JsonConvert.DeserializeObject<ContributionsIndex>(text);
            index.indexFile = indexFile;

            DirectoryInfo directory = indexFile.Directory;
            foreach (FileInfo f in directory.GetFiles("package_*index.json"))
            {
                // The pattern also matches the main file itself; paths are compared lower-cased so
                // that file is not merged twice.
                if (f.FullName.ToLower() == indexFile.FullName.ToLower())
                    continue; //we already processed this one!
                // A file that fails to read or parse is skipped: its packages are not merged, and
                // the other files still are.
                try
                {
                    text = File.ReadAllText(f.FullName);
                    ContributionsIndex other = JsonConvert.DeserializeObject<ContributionsIndex>(text);
                    other.indexFile = f;

                    foreach (ContributedPackage p in other.packages)
                    {
                        // A package that is new to the merged index is added whole and records
                        // which file it came from.
                        if (index.findPackage(p.Name) == null)
                        {
                            p.sourceIndex = other;
                            index.packages.Add(p);
                        }
                        else
                        {
                            ContributedPackage pack = index.findPackage(p.Name);

                            // For a package already present, only platforms whose architecture and
                            // version are not yet there, and tools whose name and version are not
                            // yet there, are appended. On a duplicate, the entry read earlier
                            // stays.
                            foreach (ContributedPlatform plat in p.Platforms)
                            {
                                if (pack.findPlatformExact(plat.Architecture, plat.getParsedVersion()) == null)
                                {
                                    pack.Platforms.Add(plat);
                                }
                            }
                            foreach (ContributedTool t in p.Tools)
                            {
                                if (pack.findTool(t.Name, t.Version) == null)
                                {
                                    pack.Tools.Add(t);
                                }
                            }
                        }
                    }
                }
                catch {}
            }
        }

        /// <summary>
        /// Built-in hardware is synced before the local packages folder. Because
        /// syncHardwareWithFilesystem clears the read-only flag, a platform found in both places
        /// ends up not read-only and pointing at its packages-folder copy.
        /// </summary>
        public void syncWithFilesystem(DirectoryInfo hardwareFolder)
        {
            syncBuiltInHardwareFolder(hardwareFolder);
            syncLocalPackagesFolder();
        }

        /// <summary>
        /// Only vendor folders whose name matches a package in the index are used. The tools folder
        /// is hardwareFolder/tools, a sibling of those vendor folders. Each tool folder's
        /// builtin_tools_versions.txt is narrowed to the keys under the package name, and each
        /// remaining key and value are passed as tool name and version.
        /// </summary>
        public void syncBuiltInHardwareFolder(DirectoryInfo hardwareFolder)
        {
            foreach (DirectoryInfo vendorFolder in hardwareFolder.GetDirectories())
            {
                ContributedPackage packageByName = index.findPackage(vendorFolder.Name);
                if (packageByName != null)
                {
                    syncBuiltInPackageWithFilesystem(packageByName, vendorFolder);
                    DirectoryInfo builtInToolsFolder = new DirectoryInfo(hardwareFolder.FullName + Path.DirectorySeparatorChar + "tools");
                    if (builtInToolsFolder.Exists)
                    {
                        foreach (DirectoryInfo toolFolder in builtInToolsFolder.GetDirectories())
                        {
                            FileInfo versionsFile = new FileInfo(toolFolder.FullName + Path.DirectorySeparatorChar + "builtin_tools_versions.txt");
                            if (versionsFile.Exists)
                            {
                                MCUPreferencesMap prefs = new MCUPreferencesMap();
                                prefs.load(versionsFile);
                                prefs = prefs.createSubTree(packageByName.Name);
                                foreach (var v in prefs)
                                {
                                    syncToolWithFilesystem(packageByName, toolFolder, v.Key, v.Value);
                                }
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// The version comes from the version key in each architecture folder's platform.txt. A
        /// platform found with that architecture and version is marked installed at that folder and
        /// then set read-only.
        /// </summary>
        private void syncBuiltInPackageWithFilesystem(ContributedPackage pack, DirectoryInfo hardwareFolder)
        {
            foreach (DirectoryInfo architectureFolder in hardwareFolder.GetDirectories())
            {
                FileInfo versionsFile = new FileInfo(architectureFolder.FullName + Path.DirectorySeparatorChar + "platform.txt");
                MCUPreferencesMap platform = new MCUPreferencesMap();
                platform.load(versionsFile);
                String version = platform.get("version");
                ContributedPlatform platformToSync = syncHardwareWithFilesystem(pack, architectureFolder, architectureFolder.Name, version);
                if (platformToSync != null)
                {
                    platformToSync.setReadOnly(true);
                }
            }
        }

        /// <summary>
        /// Expects packages/&lt;vendor&gt;/hardware/&lt;arch&gt;/&lt;version&gt; and
        /// packages/&lt;vendor&gt;/tools/&lt;tool&gt;/&lt;version&gt;; vendor folders with no
        /// matching package are ignored.
        /// </summary>
        public void syncLocalPackagesFolder()
        {
			if (!packagesFolder.Exists) return;
            DirectoryInfo[] folder = packagesFolder.GetDirectories();
            foreach (DirectoryInfo vendorFolder in folder)
            {
                ContributedPackage packageByName = index.findPackage(vendorFolder.Name);
                if (packageByName != null)
                {
                    syncPackageWithFilesystem(packageByName, vendorFolder);
                }
            }
        }

        /// <summary>
        /// Both hardware and tools must exist under root, because DirectoryInfo.GetDirectories
        /// throws DirectoryNotFoundException for a missing folder. Folder names supply the
        /// architecture and tool name, and each version folder's name is passed as the version to
        /// look up.
        /// </summary>
        private void syncPackageWithFilesystem(ContributedPackage pack, DirectoryInfo root)
        {
            DirectoryInfo hardwareFolder = new DirectoryInfo(root.FullName + Path.DirectorySeparatorChar + "hardware");
            foreach (DirectoryInfo architectureFolder in hardwareFolder.GetDirectories())
            {
                foreach (DirectoryInfo versionFolder in architectureFolder.GetDirectories())
                {
                    syncHardwareWithFilesystem(pack, versionFolder, architectureFolder.Name, versionFolder.Name);
                }
            }
            DirectoryInfo toolsFolder = new DirectoryInfo(root.FullName + Path.DirectorySeparatorChar + "tools");
            foreach (DirectoryInfo toolFolder in toolsFolder.GetDirectories())
            {
                foreach (DirectoryInfo versionFolder in toolFolder.GetDirectories())
                {
                    syncToolWithFilesystem(pack, versionFolder, toolFolder.Name, versionFolder.Name);
                }
            }
        }

        /// <summary>
        /// A tool absent from the package, or one without a downloadable contribution, is left
        /// untouched. Otherwise that contribution is marked installed at the given folder.
        /// </summary>
        private void syncToolWithFilesystem(ContributedPackage pack, DirectoryInfo installationFolder, String toolName, String version)
        {
            ContributedTool tool = pack.findTool(toolName, version);
            if (tool == null) return;

            DownloadableContribution cont = tool.getDownloadableContribution();
            if (cont == null)
            {
                return;
            }
            cont.setInstalled(true);
            cont.setInstalledFolder(installationFolder);
        }

        /// <summary>
        /// Returns the platform so the built-in caller can set it read-only after this method
        /// clears the flag. Returns null and changes nothing when the package has no such platform.
        /// </summary>
        private ContributedPlatform syncHardwareWithFilesystem(ContributedPackage pack, DirectoryInfo installationFolder, String architecture, String version)
        {
            ContributedPlatform platform = pack.findPlatform(architecture, version);
            if (platform != null)
            {
                platform.setInstalled(true);
                platform.setReadOnly(false);
                platform.setInstalledFolder(installationFolder);
            }
            return platform;
        }

        public string toString()
        {
            return index.toString();
        }

        /// <summary>
        /// Builds one target package per index package from its installed platforms only, each with
        /// its parsed version set. Packages left with no installed platform are not included in the
        /// result.
        /// </summary>
        public List<MCUTargetPackage> createTargetPackages()
        {
            List<MCUTargetPackage> target_packages = new List<MCUTargetPackage>();

            foreach  (ContributedPackage contributedPackage in index.packages)
            {
                ContributedTargetPackage targetPackage = new ContributedTargetPackage(contributedPackage.Name);
                targetPackage.mcuApplication = mcuApp; // important! Need to know what application we are working with
                LinkedList<ContributedPlatform> installedPlatforms = new LinkedList<ContributedPlatform>(contributedPackage.Platforms);


                foreach (ContributedPlatform contributedPlatformLocal in installedPlatforms)
                {
                    String architecture = contributedPlatformLocal.Architecture;
                    DirectoryInfo installationFolder = contributedPlatformLocal.getInstalledFolder();
                    if (contributedPlatformLocal.isInstalled()) {
                        MCUTargetPlatform targetPlatform = new ContributedTargetPlatform(architecture, installationFolder, targetPackage, index);
                        targetPlatform.setVersion(VersionHelper.valueOf(contributedPlatformLocal.getParsedVersion()));
                        // When hasPlatform reports the platform already added, the earlier one is
                        // removed by name, so the later entry in Platforms order takes its place.
                        if (targetPackage.hasPlatform(targetPlatform)) targetPackage.removePlatform(targetPlatform.getName());
                        targetPackage.addPlatform(targetPlatform);
                    }
                }
                if (targetPackage.hasPlatforms())
                {
                    target_packages.Add(targetPackage);
                }
            }
            return target_packages;
        }

        /// <summary>
        /// Only installed platforms count. A tool is used when any of their resolved tools is Equal
        /// to it; uninstalled platforms that resolve the same tool do not count.
        /// </summary>
        public bool isContributedToolUsed(ContributedTool tool)
        {
            foreach (ContributedPackage contributedPackage in index.packages)
            {
                foreach (ContributedPlatform contributedPlatform in contributedPackage.Platforms)
                {
                    if (!contributedPlatform.isInstalled())
                        continue;
                    foreach (ContributedTool tool2 in contributedPlatform.getResolvedTools())
                    {
                        if (tool2.Equals(tool))
                        {
                            return true;
                        }
                    }
                }
            }
            return false;
        }

        /// <summary>
        /// Within each package, installed platforms are keyed by Name and a later one replaces an
        /// earlier one. So if two installed versions share a name, only the one later in Platforms
        /// contributes tools. The tools of the remaining platforms are gathered into one set across
        /// all packages.
        /// </summary>
        public HashSet<ContributedTool> getInstalledTools()
        {
            HashSet<ContributedTool> HashSet = new HashSet<ContributedTool>();
            foreach (ContributedPackage contributedPackage in index.packages)
            {
                List<ContributedPlatform> list = new List<ContributedPlatform>();
                foreach (ContributedPlatform next in contributedPackage.Platforms)
                {
                    if (next.isInstalled())
                        list.Add(next);
                }
                Dictionary<String, ContributedPlatform> list2 = new Dictionary<String, ContributedPlatform>();
                foreach (ContributedPlatform builtInPlatform in list)
                {
                    if (list2.ContainsKey(builtInPlatform.Name)) list2.Remove(builtInPlatform.Name);
                    list2.Add(builtInPlatform.Name, builtInPlatform);
                }
                foreach (ContributedPlatform builtInPlatform in list2.Values)
                {
                    List<ContributedTool> tools = builtInPlatform.getResolvedTools();
                    foreach (ContributedTool tool in tools )
                        HashSet.Add(tool);
                }
            }
            return HashSet;
        }

        public ContributionsIndex getIndex()
        {
            return index;
        }
        public DirectoryInfo getPackagesFolder()
        {
            return packagesFolder;
        }
        public DirectoryInfo getStagingFolder()
        {
            return stagingFolder;
        }
        public FileInfo getIndexFile()
        {
            return indexFile;
        }
    }
}
