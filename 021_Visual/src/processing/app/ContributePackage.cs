/*
 * Models a target package as a named map of platforms keyed by platform id, in two layers.
 * MCUTargetPackage keeps the name, the map and a board count, and ContributedTargetPackage adds an
 * id and methods to add, remove and test platforms. The derived class hides, rather than
 * overrides, getId, getPlatforms, platforms and get. The version that runs therefore depends on
 * the static type of the reference. CountBoards sums the boards of all platforms on first read and
 * keeps that total.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using cc.arduino.contributions.packages;
using processing.app;
using System.IO;

namespace processing.app
{
    public class MCUTargetPackage
    {
        String name;
        internal DirectoryInfo folder;
        internal MCUApplication mcuApplication;

        internal Dictionary<string, MCUTargetPlatform> _platforms = new Dictionary<string, MCUTargetPlatform>();
        /// <summary>
        /// -1 means the boards have not been counted yet.
        /// </summary>
        int _countBoards = -1;

        public string Name
        {
            get
            {
                return name;
            }
            set
            {
                name = value;
            }
        }

        public string getId()
        {
            return name;
        }

        public int CountBoards
        {
            get
            {
                // Computed once. Platforms or boards added later are not reflected in the cached
                // count.
                if (_countBoards == -1)
                {
                    _countBoards = 0;
                    foreach (MCUTargetPlatform p in platforms)
                        _countBoards += p.getBoards().Count;
                }
                return _countBoards;
            }
        }

        public bool HasBoards
        {
            get
            {
                if (CountBoards > 0)
                    return true;
                return false;
            }
        }

        public Dictionary<string, MCUTargetPlatform> getPlatforms()
        {
            return _platforms;
        }
        public MCUTargetPlatform[] platforms
        {
            get
            {
                return  _platforms.Values.ToArray();
            }
        }

        /// <summary>
        /// Returns null when no platform has that id.
        /// </summary>
        public MCUTargetPlatform get(String platform)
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


namespace cc.arduino.contributions.packages
{
    public class ContributedTargetPackage : processing.app.MCUTargetPackage
    {
        string id;

        public ContributedTargetPackage(string _id)        
        {
            id = _id;
            // The id is also stored as the name, so both getId versions agree until Name is
            // changed.
            this.Name = _id;
            // Replaces the map created by the base field initializer.
            _platforms = new Dictionary<string, processing.app.MCUTargetPlatform>();
        }

        internal void addPlatform(processing.app.MCUTargetPlatform p)
        {
            // Dictionary.Add throws if a platform with the same id is already present.
            _platforms.Add(p.getId(), p);
        }

        internal void removePlatform(String pName)
        {
            _platforms.Remove(pName);
        }

        internal Boolean hasPlatforms()
        {
            return _platforms.Count > 0;
        }

        public string getId()
        {
            return id;
        }

        public Dictionary<String, processing.app.MCUTargetPlatform> getPlatforms()
        {
            return _platforms;
        }


        public List<processing.app.MCUTargetPlatform> platforms()
        {
            // Returns a fresh list, so changing it does not change the package.
            return new List<processing.app.MCUTargetPlatform>(_platforms.Values);
        }

        public MCUTargetPlatform get(String platform)
        {
            // Unlike the base get, a missing id throws KeyNotFoundException here instead of
            // returning null.
            return _platforms[platform];
        }

        public Boolean hasPlatform(MCUTargetPlatform platform)
        {
            return _platforms.ContainsKey(platform.getId());
        }

        public string toString()
        {
            return "TargetPackage: " + getId();
        }
    }

}
