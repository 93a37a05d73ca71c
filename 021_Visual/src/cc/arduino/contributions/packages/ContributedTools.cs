/*
 * Models a platform's references to tools and the boards it lists; resolve turns a reference into
 * the actual tool by searching the parsed packages.
 */
namespace cc.arduino.contributions.packages
{
    using System;
    using System.Collections.Generic;
    using cc.arduino.contributions;
    
    public class ContributedToolReference
    {
        public String Name;
        public String Version;
        public String Packager;

        public string toString()
        {
            return "name=" + Name + " version=" + Version + " packager=" + Packager;
        }

        /// <summary>
        /// Tool name, tool version and owning package name must all be equal, compared
        /// case-sensitively. The first hit in package order wins, and null is returned if nothing
        /// matches.
        /// </summary>
        public ContributedTool resolve(List<ContributedPackage> packages)
        {
            foreach (ContributedPackage a in packages)
            {
                foreach (ContributedTool b in a.Tools) { if (b.Name.Equals(Name) && b.Version.Equals(Version) && a.Name.Equals(Packager)) return b; }
            }
            return null;
        }
    }

    public class ContributedBoard
    {
        public String Name;
    }
}
