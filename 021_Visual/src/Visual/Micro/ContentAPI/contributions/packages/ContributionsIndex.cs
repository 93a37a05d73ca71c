/*
 * Holds the deserialized package index: its ContributedPackage list, the file it came from, and a
 * category list gathered from every platform. Lookups walk packages by exact name, so packages
 * must be filled before any method runs.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Visual.Micro.TorneZaAPI;
using System.IO;
using Newtonsoft.Json;
using Visual.Micro.Processing.Sketch.JsonHelpers;

namespace Visual.Micro.ContentAPI.contributions.packages
{
    public class ContributionsIndex
    {
        private FileInfo _indexFile = null;
        /// <summary>
        /// {
        ///  "packages":
        ///     [
        ///         {
        ///         },{
        ///         },
        ///     ]
        ///  }
        /// </summary>
        [JsonConverter(typeof(SingleOrArrayConverter<ContributedPackage>))]
        public List<ContributedPackage> packages;
        public FileInfo indexFile
        {
            get {
                return _indexFile;
            }
            set
            {
                _indexFile = value;
            }
        }
       

		
        /// <summary>
        /// Returns the first package whose Name equals packageName (case-sensitive), or null;
        /// getPackage performs the same search.
        /// </summary>
        public ContributedPackage findPackage(string packageName)
        {
            foreach (ContributedPackage p in packages)
            {
                if (p.Name == packageName) return p;
            }
            return null;
        }
        /// <summary>
        /// Returns null when the package is missing; otherwise it defers to the package's findTool
        /// with false as the third argument.
        /// </summary>
        public ContributedTool findTool(string packageName, string _name, string version)
        {
            ContributedPackage pkg = findPackage(packageName);
            if (pkg == null) return null;
            return pkg.findTool(_name, version, false);
        }
        List<string> categories = new List<string>();
        public List<string> getCategories()
        {
            return categories;
        }
        /// <summary>
        /// Rebuilds categories in first-seen order without duplicates; getCategories returns this
        /// live list, which stays empty until this runs.
        /// </summary>
        public void fillCategories()
        {
            categories.Clear();
            foreach (ContributedPackage p in packages)
            {
                foreach (ContributedPlatform pla in p.Platforms)
                    if (!categories.Contains(pla.Category)) categories.Add(pla.Category);
            }
        }
        public ContributedPackage getPackage(string packager)
        {
            foreach (ContributedPackage p in packages) if (p.Name == packager) return p;
            return null;
        }
        public string toString()
        {
            string s = "";
            s += "Categories: ";
            // The newline is added once after the loop, not after each category.
            foreach (string cat in getCategories()) s += "'" + cat + "' "; s += "\n";
            foreach (ContributedPackage pkg in packages)
            {
                s += pkg + "\n";
            }
            return s;
        }

    }
}
