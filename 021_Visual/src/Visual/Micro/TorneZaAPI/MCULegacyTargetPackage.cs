/*
 * Builds the target platforms of a hardware folder laid out without package index data. With
 * platformswithoutpackage set to "true" the folder itself becomes at most one platform; otherwise
 * each suitable subfolder holding a boards.txt becomes a platform, or several when
 * create_platforms_from_boardsTXT for this package name is set. MCULegacyTargetPlatform only
 * changes how a platform prints.
 */
using System;
using System.Collections.Generic;
using System.IO;
using Visual.Micro;


namespace Visual.Micro.TorneZaAPI
{
    public class MCULegacyTargetPackage : MCUTargetPackage
    {
        public MCULegacyTargetPackage(MCUApplication p, string _name, DirectoryInfo _folder)
        {
            mcuApplication = p;
            Name = _name;
            folder = _folder;
            // Subfolders with these names, compared in lower case, are never treated as platforms.
            var platformFolderNames = new List<string>(new[] {"cores", "bootloaders", "examples", "tools", "libraries", "variants", "drivers", "c2000", "reference", "help"});

            if (p.get("platformswithoutpackage") == "true")
            {
                
                // boards.local.txt is preferred, with boards.txt as the fallback.
                var boardsTxt = new FileInfo(_folder.FullName + Path.DirectorySeparatorChar + "boards.local.txt");
                if (!boardsTxt.Exists) boardsTxt = new FileInfo(_folder.FullName + Path.DirectorySeparatorChar + "boards.txt");
                if (boardsTxt.Exists)
                {

                    var platformTxt = new FileInfo(_folder.FullName + Path.DirectorySeparatorChar + "platform.txt");
                    // A platform.txt here under an IDE version below 150 leaves the package with
                    // no platforms.
                    if (platformTxt.Exists && mcuApplication.getIdeVersion() < 150) return; 
                    
                    var tpName = mcuApplication.get("default.platform");
                    if (mcuApplication.get("ide.board_folders_are_platform_names") == "true") tpName = _folder.Name;
                    var tp = new MCUTargetPlatform(this, tpName, _folder);
                    tp.setVersion(mcuApplication.getIdeVersion());
                    tp.IsSinglePackagePlatform = true;
                    _platforms.Add(tpName, tp);
                    // Returning skips the subfolder scan; if no boards file was found in this
                    // mode, the check below also skips it and the package stays empty.
                    return;            
                }
            }
            if (p.get("platformswithoutpackage") != "true") foreach (DirectoryInfo directory in _folder.GetDirectories())
                {
                    if (!File.Exists(directory.FullName + "\\boards.txt"))  { continue; }

                    if (platformFolderNames.IndexOf(directory.Name.ToLower()) > -1)
                    {
                        continue;
                    }

                    // A subfolder is skipped when <packages>\<Name>\Hardware\<subfolder> exists
                    // with a boards.txt anywhere below it, e.g. package "x" with subfolder "avr"
                    // checks packages\x\Hardware\avr; lookup errors are ignored and the subfolder
                    // kept.
                    if (!SketchBase.AlwaysLoadIdeHardwareIfContributionExists) if (mcuApplication.indexer != null)
                    {
                        try
                        {
                            var packages = mcuApplication.indexer.getPackagesFolder().FullName;
                            var possibleLocation = packages + "\\" + Name + "\\Hardware\\" + directory.Name;
                            if (Directory.Exists(possibleLocation))
                            {

                                if (Directory.GetFiles(possibleLocation, "boards.txt", SearchOption.AllDirectories).Length != 0)
                                {
                                    continue;
                                }
                            }
                        }
                        catch
                        {
                        }
                    }

                    // try to make multiple platforms here
                    bool didMakePlatform = false;
                    
                    var tpName = directory.Name;
                    if (!string.IsNullOrEmpty(mcuApplication.get("create_platforms_from_boardsTXT." + Name)))
                    {
                        didMakePlatform = LoadPlatformsByBoardFlavour(directory);
                    }
                    // If splitting by board flavour made nothing, or was not asked for, one
                    // platform named after the subfolder is added.
                    if (!didMakePlatform)
                    { 
                        var tp = new MCUTargetPlatform(this, tpName, directory);
                        tp.setVersion(mcuApplication.getIdeVersion());
                        _platforms.Add(tpName, tp);
                    }
                }                
        }
    }

    public class MCULegacyTargetPlatform : MCUTargetPlatform
    {
        public MCULegacyTargetPlatform(MCUTargetPackage p, string _name, DirectoryInfo _folder) : base(p,_name,_folder)
        {

        }

        public override string ToString()
        {
            // Appends the owning package name so legacy platforms can be told apart in text
            // output.
            return base.ToString() + " - Legacy, Pkg=" + package.getName();
        }

    }
}
