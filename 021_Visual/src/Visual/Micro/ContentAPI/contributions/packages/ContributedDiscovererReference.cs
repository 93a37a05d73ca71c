/*
 * Points at a discoverer tool by name and packager, and looks it up in loaded packages rather than
 * copying its definition. The list overload asks each package in turn through the single-package
 * overload and returns the first non-null result. Within one package, a tool matches only when its
 * name equals Name and the package's own name equals Packager. Among several matches, the one with
 * the greatest VersionHelper.valueOf value is chosen. ToString and toString give a short name and
 * packager summary.
 */
using System.Collections.Generic;

namespace Visual.Micro.ContentAPI.contributions.packages
{
    /// <summary>
    /// Represents a discoverer from another package.  These are references to the
    /// originally defined discoverer, copies of the definition should not happen
    /// because many packages can point to the same discovers.
    /// </summary>
    public class ContributedDiscovererReference
    {
        public string Name;
        public string Packager;

        /// <summary>
        /// An earlier package in the list wins even if a later one holds a newer version; an empty
        /// list or no match gives null.
        /// </summary>
        public ContributedTool resolve(List<ContributedPackage> packages)
        {
            foreach (ContributedPackage pack in packages)
            {
                ContributedTool t = resolve(pack);
                if (t != null)
                    return t;
            }
            return null;
        }

        public ContributedTool resolve(ContributedPackage pack)
        {
            ContributedTool temp = null;
            // A package with no tool list cannot hold a match.
            if (pack.Tools == null) return null;

            foreach (ContributedTool tool in pack.Tools)
            {
                // The packager test depends only on the package, so in a package whose name
                // differs from Packager no tool matches and the result is null.
                if (tool.Name.Equals(this.Name) && pack.Name.Equals(this.Packager))
                {
                    if (temp == null)
                        temp = tool;
                    else
                    {
                        int tv = VersionHelper.valueOf(tool.Version);
                        int ttv = VersionHelper.valueOf(temp.Version);
                        // Strict greater-than keeps the earlier tool on a tie, e.g. two tools both
                        // valued 105 leave the first one chosen.
                        if (tv > ttv)
                            temp = tool;
                    } // prefer "newer tools"
                }
            }

            if (temp != null) return temp;

            foreach (ContributedTool tool in pack.Tools)
            {
                if (tool.Name.Equals(this.Name) && pack.Name.Equals(this.Packager))
                {
                    if (temp == null)
                        temp = tool;
                    else
                    {

                        int tv = VersionHelper.valueOf(tool.Version);
                        int ttv = VersionHelper.valueOf(temp.Version);
                        if (tv > ttv)
                            temp = tool;
                    } // prefer "newer tools"
                }
            }

            if (temp != null) return temp;

            return null;
        }

        public override string ToString()
        {
            return toString();
        }
        /// <summary>
        /// Produces text of the form "name=X packager=Y", with empty values shown blank.
        /// </summary>
        public string toString()
        {
            string tmp = "";
            tmp += "name=" + this.Name;
            tmp += " packager=" + this.Packager;
            return tmp;
        }
    }
}
