/*
 * Refers to a tool by name, version and packager. The resolve methods look it up among
 * ContributedPackage entries by matching the tool name, the package name and the version.
 */
using System;
using System.Collections.Generic;

namespace Visual.Micro.ContentAPI.contributions.packages
{
    public class ContributedToolReference
    {
        public String Name;
        public String Version;
        public String Packager;

        /// <summary>
        /// Uses the same hyphen-trimming and padding as ContributedTool.VersionParsed, so the two
        /// normalized versions can be compared directly.
        /// </summary>
        public String VersionParsed
        {
            get
            {
                String vers = Version;
                if (vers.IndexOf("-") > 1)
                    vers = vers.Substring(0, vers.IndexOf("-"));
                try
                {
                    String[] parts = vers.Split('.');
                    if (parts.Length == 1) vers += ".0.0"; else if (parts.Length == 2) vers += ".0";
                }
                catch { };

                return vers;
            }
        }

        /// <summary>
        /// Searches the packages in list order and returns the first match. It returns null when no
        /// package contains the tool.
        /// </summary>
        public ContributedTool resolve(List<ContributedPackage> packages)
        {
            foreach (ContributedPackage pack in packages)
            {
                ContributedTool tool = resolve(pack);
                if (tool != null)
                {
                    return tool;
                }

            }
            return null;
        }

        /// <summary>
        /// Runs two passes. The first requires the version strings to be exactly equal, so an exact
        /// match is preferred. The second compares normalized versions, so a reference to "1.2" can
        /// still match a tool listed as "1.2.0".
        /// </summary>
        public ContributedTool resolve(ContributedPackage pack)
        {
            if (pack.Tools == null) return null;

            foreach (ContributedTool tool in pack.Tools)
            {
                if (tool.Name.Equals(Name) && tool.Version == Version && pack.Name.Equals(Packager))
                {
                    return tool;
                }
            }
            foreach (ContributedTool tool in pack.Tools)
            {
                if (tool.Name.Equals(Name) && tool.VersionParsed.Equals(VersionParsed) && pack.Name.Equals(Packager))
                {
                    return tool;
                }
            }
            return null;
        }

        /// <summary>
        /// Formats the three reference fields as name/version/packager pairs.
        /// </summary>
        public override String ToString() => toString();
        public String toString()
        {
            return "name=" + Name + " version=" + Version + " packager=" + Packager;
        }
    }
}
