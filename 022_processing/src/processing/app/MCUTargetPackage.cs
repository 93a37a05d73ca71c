/*
 * Represents one package folder and builds its platforms during construction. When the application
 * setting platformswithoutpackage is "true" and the folder itself holds boards.txt, the whole
 * folder becomes one platform named by default.platform. Otherwise every subfolder except "cores"
 * becomes a platform keyed by its folder name. Board counts are summed across the platforms
 * lazily, and a lookup of an unknown name returns null.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;
using Microsoft.Win32;
using Visual.Micro.Richtor;

namespace processing.app
{
    public class MCUTargetPackage
    {
        private String name;

        /// <summary>
        /// Keyed by platform name and filled by the constructor.
        /// </summary>
        private Dictionary<String, MCUTargetPlatform> _platforms = new Dictionary<String, MCUTargetPlatform>();

        private System.IO.DirectoryInfo folder;
        internal MCUApplication mcuApplication;

        public MCUTargetPackage(MCUApplication p, String _name, DirectoryInfo _folder)
        {
            mcuApplication = p;
            name = _name;
            folder = _folder;

            // If platformswithoutpackage is "true" but the folder has no boards.txt, neither
            // branch adds a platform, and the package stays empty.
            if (p.get("platformswithoutpackage") == "true")
            {
                FileInfo f = new FileInfo(_folder.FullName + Path.DirectorySeparatorChar + "boards.txt");
                if (f.Exists)
                {
                    String platformname = mcuApplication.get("default.platform");
                    MCUTargetPlatform tp = new MCUTargetPlatform(this, platformname, _folder);
                    tp.IsSinglePackagePlatform = true;
                    _platforms.Add(platformname, tp);


                    return;
                }
            }
            if (p.get("platformswithoutpackage") != "true")
            {
                foreach (DirectoryInfo folder in _folder.GetDirectories())
                {
                    {
                        // The name is lowered before comparing, so "Cores" or "CORES" is skipped
                        // too.
                        if (folder.Name.ToLower() == "cores")
                        {
                            continue;
                        }

                        String platformname = folder.Name;
                        MCUTargetPlatform tp = new MCUTargetPlatform(this, platformname, folder);

                        _platforms.Add(platformname, tp);
                    }
                }
            }

        }
        /// <summary>
        /// -1 marks the count as not yet computed. Once computed, it is cached and does not follow
        /// later changes to the platforms.
        /// </summary>
        private int _countBoards = -1;
        public string Name
        {
            get { return name; }
            set { name = value; }
        }
        public int CountBoards
        {
            get
            {
                if (_countBoards == -1)
                {
                    _countBoards = 0;
                    foreach (MCUTargetPlatform platform in platforms)
                    {
                        _countBoards += platform.getBoards().Count;
                    }
                }
                return _countBoards;
            }
        }
        public bool HasBoards { get { if (CountBoards > 0) return true; else return false; } }
        public Dictionary<String, MCUTargetPlatform> getPlatforms() { return _platforms; }

        public MCUTargetPlatform[] platforms
        {
            get
            {
                return _platforms.Values.ToArray();
            }
        }
        /// <summary>
        /// An unknown name makes the dictionary indexer throw; the catch turns that, or the
        /// exception from a null name, into a null result.
        /// </summary>
        public MCUTargetPlatform get(string platform)
        {
            try
            {
                return _platforms[platform];
            }
            catch (Exception)
            {
                return null;
            }

        }
        public string getName()
        {
            return name;
        }

    }

}
