/*
 * Describes one package as deserialized by Newtonsoft from a JSON index: its platforms, tools,
 * maintainer details and the index it came from. Platforms and Tools accept either a single object
 * or an array in the JSON. Lookup methods search Platforms and Tools by architecture, version or
 * name. The board lists are built once from all platforms on first request and then cached.
 * toString renders the whole package as an indented text dump.
 */
namespace cc.arduino.contributions.packages {
    using Newtonsoft.Json;
    using System;
    using System.Collections;
    using System.Collections.Generic;
    using System.Runtime.CompilerServices;

    public class ContributedPackage
    {
        public string Name;
        [JsonConverter(typeof(Visual.Micro.Processing.Sketch.JsonHelpers.SingleOrArrayConverter<ContributedPlatform>))]
        public List<ContributedPlatform> Platforms;
        public string Maintainer;
        public string WebsiteURL;
        public string Email;
        private ContributionsIndex _sourceIndex;
        [JsonConverter(typeof(Visual.Micro.Processing.Sketch.JsonHelpers.SingleOrArrayConverter<ContributedTool>))]
        public List<ContributedTool> Tools;
        private ContributedHelp help;
        /// <summary>
        /// Caches filled together by buildContributedBoardsList; both stay null until the first
        /// request.
        /// </summary>
        private List<ContributedBoard> brds;
        private SortedList<string, ContributedBoard> brdsUniqueByName;

        /// <summary>
        /// Returns the first platform whose architecture matches and whose parsed version equals
        /// version. Failing that, it falls back to another platform of the same architecture, and
        /// returns null when none has it.
        /// </summary>
        public ContributedPlatform findPlatform(string architecture, string version)
        {
            // Platforms and version must not be null: the foreach and version.Equals would throw
            // NullReferenceException.
            foreach (ContributedPlatform platform in this.Platforms)
            {
                if (platform.Architecture.Equals(architecture) && version.Equals(platform.getParsedVersion()))
                {
                    return platform;
                }
            }
            ContributedPlatform result = null;
            // Fallback scan: a candidate replaces the held result whenever the held version
            // compares greater, so the platform whose version sorts first by CompareTo wins and
            // ties keep the earlier one.
            foreach (ContributedPlatform platform in this.Platforms)
            {
                if (platform.Architecture.Equals(architecture))
                {
                    if (result == null)
                    {
                        result = platform;
                    }
                    else if ((result != null) && (result.version.CompareTo(platform.version) > 0))
                    {
                        result = platform;
                    }
                }
            }
            if (result != null)
            {
                return result;
            }
            return null;
        }

        /// <summary>
        /// Both branches assign cp, so the last platform in list order whose Name matches is
        /// returned; the result is null when none matches.
        /// </summary>
        public ContributedPlatform findPlatform(string platform)
        {
            ContributedPlatform result = null;
            foreach (ContributedPlatform cp in this.Platforms)
            {
                if (cp.Name.Equals(platform))
                {
                    if (result == null)
                    {
                        result = cp;
                    }
                    else
                    {
                        result = cp;
                    }
                }
            }
            return result;
        }

        /// <summary>
        /// Uses the same exact test as the first pass of findPlatform but has no fallback: the
        /// result is null unless architecture and parsed version both match.
        /// </summary>
        public ContributedPlatform findPlatformExact(string architecture, string version)
        {
            foreach (ContributedPlatform platform in this.Platforms)
            {
                if (platform.Architecture.Equals(architecture) && version.Equals(platform.getParsedVersion()))
                {
                    return platform;
                }
            }
            return null;
        }

        /// <summary>
        /// A null Tools list returns null instead of throwing; otherwise the first tool matching
        /// both name and version is returned.
        /// </summary>
        public ContributedTool findTool(string name, string version)
        {
            if (this.Tools != null)
            {
                foreach (ContributedTool tool in this.Tools)
                {
                    if (tool.Name.Equals(name) && tool.Version.Equals(version))
                    {
                        return tool;
                    }
                }
            }
            return null;
        }

        /// <summary>
        /// Builds the caches on the first call. Later changes to Platforms are not reflected,
        /// because brds stays set and the build is skipped.
        /// </summary>
        public SortedList<string, ContributedBoard> getUniqueContributedBoardsListByName()
        {
            if (this.brdsUniqueByName == null)
            {
                this.buildContributedBoardsList();
            }
            return this.brdsUniqueByName;
        }

        /// <summary>
        /// Collects every platform's boards into brds and records the first board seen for each
        /// name in brdsUniqueByName, whose keys stay sorted. Both caches are assigned before the
        /// loop, so a second call returns brds untouched.
        /// </summary>
        private List<ContributedBoard> buildContributedBoardsList()
        {
            if (this.brds == null)
            {
                this.brds = new List<ContributedBoard>();
                this.brdsUniqueByName = new SortedList<string, ContributedBoard>();
                foreach (ContributedPlatform platform in this.Platforms)
                {
                    // A platform whose boards make AddRange or the name lookup throw, for example
                    // a null Boards list, is skipped silently; boards added before the throw stay
                    // in brds.
                    try
                    {
                        this.brds.AddRange(platform.Boards);
                        foreach (ContributedBoard board in platform.Boards)
                        {
                            if (!this.brdsUniqueByName.ContainsKey(board.Name))
                            {
                                this.brdsUniqueByName.Add(board.Name, board);
                            }
                        }
                    }
                    catch (Exception)
                    {
                    }
                }
            }
            return this.brds;
        }

        public string OnlineHelp
        {
            get
            {
                // Missing help and an empty online link both yield an empty string, never null.
                if ((this.help == null) || string.IsNullOrEmpty(this.help.online))
                {
                    return "";
                }
                return this.help.online;
            }
        }

        public ContributionsIndex sourceIndex
        {
            get
            {
                return this._sourceIndex;
            }
            set
            {
                this._sourceIndex = value;
            }
        }

        /// <summary>
        /// Lines are joined with \n. An installed platform also gets its own ToString line, then
        /// its category, its architecture with parsed version, each tool dependency and each board.
        /// One line per package tool follows the platforms.
        /// </summary>
        public string toString()
        {
            string text = "Package name      : " + this.Name + "\n";
            string str2 = text + "        maintaner : " + this.Maintainer + " (" + this.Email + ")\n";
            if (this.Platforms != null)
            {
                IEnumerator<ContributedPlatform> enumerator = this.Platforms.GetEnumerator();
                while (true)
                {
                    if (!enumerator.MoveNext())
                    {
                        break;
                    }
                    ContributedPlatform item = enumerator.Current;
                    string str3 = (str2 + "\n        Plaform   : name         : " + item.Name);
                    if (item.isInstalled())
                    {
                        str3 = str3 + "\n                    " + item.ToString();
                    }
                    str3 = str3 + "\n                    category     : " + item.Category;
                    str2 = str3 + "\n                    architecture : " + item.Architecture + " " + item.getParsedVersion() + "\n";
                    if (item.ToolsDependencies != null)
                    {
                        IEnumerator<ContributedToolReference> enumerator3 = item.ToolsDependencies.GetEnumerator();
                        while (enumerator3.MoveNext())
                        {
                            ContributedToolReference reference = enumerator3.Current;
                            str2 = str2 + "                    tool dep     : " + reference.Name + " " + reference.Version + "\n";
                        }
                    }
                    if (item.Boards != null)
                    {
                        IEnumerator<ContributedBoard> enumerator2 = item.Boards.GetEnumerator();
                        while (enumerator2.MoveNext())
                        {
                            ContributedBoard board = enumerator2.Current;
                            str2 = str2 + "                    board        : " + board.Name + "\n";
                        }
                    }
                }
            }
            if (this.Tools != null)
            {
                IEnumerator<ContributedTool> enumerator4 = this.Tools.GetEnumerator();
                while (enumerator4.MoveNext())
                {
                    ContributedTool tool = enumerator4.Current;
                    str2 = str2 + tool.toString() + "\n";
                }
            }
            return str2;
        }
    }
}
