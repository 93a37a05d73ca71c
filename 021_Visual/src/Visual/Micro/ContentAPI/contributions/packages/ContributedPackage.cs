/*
 * Models one package from a contributions index, with JSON fields mapped by Newtonsoft attributes
 * and lists of platforms and tools. The platform lookups pick by architecture and version, falling
 * back to the highest version of that architecture when no exact version matches. findTool picks
 * tools by name and version, optionally returning a same-named tool when no version fits. The
 * name-keyed board map is built lazily from every platform and cached. getInstalledTools gathers
 * installed tools from each platform's resolved tools, and toString dumps the package as indented
 * text.
 */
using Newtonsoft.Json;
using System.Collections.Generic;
using System.IO;
using Visual.Micro.Processing.Sketch.JsonHelpers;

namespace Visual.Micro.ContentAPI.contributions.packages
{
    /// <summary>
    /// Contributed packages are organized by package name.
    /// An offical arduino package will be called "arduino".
    /// </summary>
    public class ContributedPackage
    {
        private ContributionsIndex _sourceIndex;

        [JsonProperty(PropertyName = "name")]
        public string Name;
        [JsonProperty(PropertyName = "maintainer")]
        public string Maintainer;
        [JsonProperty(PropertyName = "websiteURL")]
        public string WebsiteURL;
        [JsonProperty(PropertyName = "email")]
        public string Email;

        [JsonConverter(typeof(SingleOrArrayConverter<ContributedPlatform>))]
        public List<ContributedPlatform> Platforms;

        [JsonConverter(typeof(SingleOrArrayConverter<ContributedTool>))]
        public List<ContributedTool> Tools;
        private ContributedHelp help;

        private List<ContributedBoard> brds;
        private SortedList<string, ContributedBoard> brdsUniqueByName = null;

        public ContributionsIndex sourceIndex
        {
            set { _sourceIndex = value; }
            get { return _sourceIndex; }
        }
        /// <summary>
        /// Gives an empty string instead of null when there is no help entry or its URL is empty,
        /// so callers need no null check.
        /// </summary>
        public string OnlineHelp { get { if (help == null || string.IsNullOrEmpty(help.online)) return ""; else return help.online; } }

        /// <summary>
        /// Only an exact hit counts: the architecture must be equal and version must equal the
        /// platform's parsed version string; otherwise null, with no fallback.
        /// </summary>
        public ContributedPlatform findPlatformExact(string architecture, string version)
        {
            foreach (ContributedPlatform p in this.Platforms)
            {
                if (p.Architecture.Equals(architecture))
                    if (version.Equals(p.getParsedVersion()))
                        return p;
            }
            return null;
        }

        /// <summary>
        /// Tries up to three passes: exact architecture and parsed version, then the highest
        /// System.Version among platforms of that architecture regardless of install state, and
        /// only if that parsing throws, a scan restricted to installed platforms. Any other
        /// exception, such as from a null Platforms list, is swallowed and gives null.
        /// </summary>
        public ContributedPlatform findInstalledPlatform(string architecture, string version)
        {
            try
            {
                foreach (ContributedPlatform p in this.Platforms)
                {
                    if (p.Architecture.Equals(architecture))
                        if (version.Equals(p.getParsedVersion()))
                            return p;
                }
                ContributedPlatform latest = null;
                try
                {
                    foreach (ContributedPlatform p in this.Platforms)
                    {
                        if (p.Architecture.Equals(architecture))
                            if (latest == null)
                                latest = p;
                            else
                                if (System.Version.Parse(latest.version).CompareTo(System.Version.Parse(p.version)) < 0) latest = p;
                    }
                    if (latest != null)
                        return latest;
                }
                catch { latest = null; }

                foreach (ContributedPlatform p in this.Platforms)// slower scan over installed platforms
                {
                    if (!p.isInstalled()) continue;
                    if (p.Architecture.Equals(architecture))
                        if (latest == null)
                            latest = p;
                        else
                            if (latest.version.CompareTo(p.version) < 0) latest = p;
                }

                if (latest != null) return latest;
            }
            catch
            {
                
            }
            return null;
        }
        /// <summary>
        /// Same first two steps as findInstalledPlatform, but with no outer catch and a
        /// string-comparison fallback over every platform of the architecture, installed or not;
        /// null only when no platform has that architecture.
        /// </summary>
        public ContributedPlatform findPlatform(string architecture, string version)
        {
            foreach (ContributedPlatform p in this.Platforms)
            {
                if (p.Architecture.Equals(architecture))
                    if (version.Equals(p.getParsedVersion()))
                        return p;
            }
            ContributedPlatform latest = null;
            try
            {
                foreach (ContributedPlatform p in this.Platforms)
                {
                    if (p.Architecture.Equals(architecture))
                        if (latest == null)
                            latest = p;
                        else
                            if (System.Version.Parse(latest.version).CompareTo(System.Version.Parse(p.version)) < 0) latest = p;
                }
                if (latest != null) 
                    return latest;
            }
            catch { }

            foreach (ContributedPlatform p in this.Platforms)
            {
                if (p.Architecture.Equals(architecture))
                    if (latest == null)
                        latest = p;
                    else
                        if (latest.version.CompareTo(p.version) < 0) latest = p;
            }

            if (latest != null)
                return latest;

            return null;
        }

        /// <summary>
        /// Matches architecture ignoring case, or the platform name exactly, and returns the last
        /// match in list order rather than the newest version; null if nothing matches.
        /// </summary>
        public ContributedPlatform findPlatform(string platform)
        {
            ContributedPlatform latest = null;
            foreach (ContributedPlatform p in this.Platforms)
            {
                if (p.Architecture.ToLower() != platform.ToLower() && !p.Name.Equals(platform))
                    continue;

                if (latest == null)
                    latest = p;
                else
                    latest = p;
            }
            return latest;
        }

        public ContributedTool findTool(string name, string version, bool return_any)
        {
            return findTool(name, version, return_any, false);
        }

        /// <summary>
        /// In exact mode a tool needs Version equal to version as given; otherwise VersionParsed or
        /// the parsed form from VersionHelper.getParsedVersion may also match. The first match
        /// returns at once.
        /// </summary>
        public ContributedTool findTool(string name, string version, bool return_any, bool exact_tool_version_match)
        {
            if (this.Tools == null)
                return null;
            ContributedTool ct_ret_any = null;
            foreach (ContributedTool t in this.Tools)
            {
                if (exact_tool_version_match)
                {
                    if (t.Name.Equals(name) && t.Version == version)
                        return t;
                }
                else
                {
                    if (t.Name.Equals(name) && (t.VersionParsed == version || t.Version == version || t.VersionParsed.Equals(VersionHelper.getParsedVersion(version))))
                        return t;
                }

                // With return_any set, the last same-named tool before any version match is kept,
                // e.g. tools x 1.0 and x 2.0 queried for 3.0 return x 2.0.
                if (t.Name.Equals(name))
                {
                    if (return_any)
                    {
                        ct_ret_any = t;
                    }
                }
            }
            if (return_any) return ct_ret_any;

            return null;	
        }

        /// <summary>
        /// Builds a list of boards, unique by name.
        /// </summary>
        /// <returns></returns>
        public SortedList<string, ContributedBoard> getUniqueContributedBoardsListByName()
        {
            // Built on first call and then cached, so later changes to Platforms or their Boards
            // are not reflected.
            if (brdsUniqueByName == null)
                buildContributedBoardsList();
            return brdsUniqueByName;
        }

        /// <summary>
        /// Builds a list of boards.
        /// </summary>
        /// <returns></returns>
        private List<ContributedBoard> buildContributedBoardsList()
        {
            // brds and brdsUniqueByName are filled together, so a non-null brds means the map is
            // ready too.
            if (brds != null)
                return brds;
            brds = new List<ContributedBoard>();
            brdsUniqueByName = new SortedList<string, ContributedBoard>();
            foreach (ContributedPlatform parch in this.Platforms)
            {
                try
                {
                    // A platform whose Boards is null makes AddRange throw, and the empty catch
                    // skips that platform.
                    brds.AddRange(parch.Boards);
                    foreach (ContributedBoard c in parch.Boards)
                    {
                        // The first board seen for a name is kept and later duplicates from other
                        // platforms are dropped; SortedList keeps the keys in sorted order.
                        if (!brdsUniqueByName.ContainsKey(c.Name))
                            brdsUniqueByName.Add(c.Name, c);
                    }
                }
                catch
                {
                }
            }
            return brds;
        }

        /// <summary>
        /// forces a tool installation lookup rebuild
        /// </summary>
        /// <returns></returns>
        public HashSet<ContributedTool> getInstalledTools()
        {
            // Builds a fresh set on every call, checking the resolved tools of each platform
            // whether or not that platform is installed.
            ContributedPackage index = this;
            // A set, so the same tool instance reached through several platforms is stored once.
            HashSet<ContributedTool> tools = new HashSet<ContributedTool>();
            List<ContributedPlatform> platforms = new List<ContributedPlatform>();
            foreach (ContributedPlatform p in index.Platforms) //check if there is an installed tool from another platform
            {
                if (p.isInstalled()) platforms.Add(p);
                foreach (ContributedTool tool in p.getResolvedTools())
                {
                    // Null entries from getResolvedTools are skipped, and an exception from the
                    // install check skips only that tool.
                    if (tool == null) continue;
                    try
                    {
                        if (tool.getDownloadableContribution().isInstalled())
                            tools.Add(tool);
                    }
                    catch
                    {
                    }
                }
            }

            return tools;
        }

        public override string ToString()
        {
            return toString();
        }
        /// <summary>
        /// Writes the package name and maintainer, then for each platform its name, installed
        /// version when installed, category, architecture with parsed version, tool dependencies
        /// and boards, then one line per tool from its own toString.
        /// </summary>
        public string toString()
        {
            StringWriter sw = new StringWriter();
            sw.Write("Package name      : " + this.Name + "\n");
            sw.Write("        maintaner : " + this.Maintainer + " (" + this.Email + ")\n");
            if (this.Platforms != null)
            {
                foreach (ContributedPlatform p in this.Platforms)
                {
                    sw.Write("\n" + "        Plaform   : name         : " + p.Name);
                    if (p.isInstalled())
                    {
                        // This line uses the raw version field, while the architecture line uses
                        // getParsedVersion.
                        sw.Write("\n" + "                    installed : " + p.version);
                    }
                    sw.Write("\n" + "                    category     : " + p.Category);
					sw.Write("\n" + "                    architecture : " + p.Architecture + " " + p.getParsedVersion() + "\n");
                    if (p.ToolsDependencies != null)
                    {
                        foreach (ContributedToolReference td in p.ToolsDependencies)
                        {
                            sw.Write("                    tool dep     : " + td.Name + " " + td.Version + "\n");
                        }
                    }
                    if (p.Boards != null)
                    {
                        foreach (ContributedBoard b in p.Boards)
                            sw.Write("                    board        : " + b.Name + "\n");
                    }
                }
            }

            if (this.Tools != null)
            {
                foreach (ContributedTool t in this.Tools)
                    sw.Write(t.toString() + "\n");
            }

            return sw.ToString();
        }
    }
}
