/*
 * Names a monitor tool by name and packager and finds it among packages on demand, so many
 * packages can share one definition. The list overload asks each package in order through the
 * single-package overload, stopping at the first one that returns a tool. In a single package,
 * candidates are tools whose name equals Name inside a package whose name equals Packager. The
 * highest VersionHelper.valueOf value among them is returned. The string methods report only the
 * two reference fields.
 */
using System.Collections.Generic;

namespace Visual.Micro.ContentAPI.contributions.packages
{
    /// <summary>
    /// Represents a monitor from another package.  These are references to the
    /// originally defined tools, copies of the definition should not happen
    /// because many packages can point to the same monitors.
    /// </summary>
    public class ContributedMonitorReference
    {
        public string Name;
        public string Packager;

        /// <summary>
        /// Order of the list decides the result: the first package yielding a tool is used, and
        /// null comes back when none do.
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
            // A package whose Tools is null yields null straight away.
            if (pack.Tools == null) return null;

            foreach (ContributedTool tool in pack.Tools)
            {
                // Since pack.Name is the same for every tool in the loop, a mismatched packager
                // rules out the whole package.
                if (tool.Name.Equals(this.Name) && pack.Name.Equals(this.Packager))
                {
                    if (temp == null)
                        temp = tool;
                    else
                    {
                        int tv = VersionHelper.valueOf(tool.Version);
                        int ttv = VersionHelper.valueOf(temp.Version);
                        // Equal values do not replace the current pick, so the first of several
                        // same-valued tools stays.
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
        /// Builds "name=X packager=Y" from the two fields.
        /// </summary>
        public string toString()
        {
            return "name=" + Name +
                " packager=" + Packager;
        }
    }
}
