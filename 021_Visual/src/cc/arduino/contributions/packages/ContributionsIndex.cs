using System.IO;
using System.Collections.Generic;
using Newtonsoft.Json;
using Visual.Micro.Processing.Sketch.JsonHelpers;
namespace cc.arduino.contributions.packages
{
    public class ContributionsIndex
    {
        private FileInfo _indexFile;

        public FileInfo indexFile
        {
            get { return _indexFile; }
            set { _indexFile = value; }
        }

        [JsonConverter(typeof(SingleOrArrayConverter<ContributedPackage>))]
        public List<ContributedPackage> packages;

        private List<string> categories = new List<string>();

        public ContributionsIndex()
        {
        }

        /// <summary>
        /// The package with the given name
        /// </summary>
        public ContributedPackage findPackage(string packageName)
        {
            foreach (var packager in this.packages)
            {
                if (packager.Name == packageName)
                    return packager;
            }
            return null;
        }

        /// <summary>
        /// The package with the given name, and within it, the tool depedency with the given name and version. Returns null if not found.
        /// </summary>
        public ContributedTool findTool(string packageName, string name, string version)
        {
            ContributedPackage p = findPackage(packageName);
            if (p == null)
                return null;
            return p.findTool(name, version);
        }

        public List<string> getCategories()
        {
            return categories;
        }

        /// <summary>
        /// Must be called after index json file has been read, for the Category values to be available
        /// </summary>
        public void fillCategories()
        {
            this.categories.Clear();
            foreach (ContributedPackage p in this.packages)
                foreach (ContributedPlatform r in p.Platforms)
                {
                    if (!categories.Contains(r.Category)) categories.Add(r.Category);
                }
        }

        /// <summary>
        /// Given the packager name, return the wrapping object
        /// </summary>
        public ContributedPackage getPackage(string packager)
        {
            foreach (ContributedPackage p in this.packages)
                if (p.Name == packager)
                    return p;

            return null;
        }

        public string toString()
        {
            string s = "";
            s += "Categories: ";
            foreach (string c in this.getCategories())
                s += "'" + c + "' ";
            s += "\n";
            foreach (ContributedPackage p in this.packages)
                s += p + "\n";
            return s;
        }
    }
}
