/*
 * Describes one platform entry read from JSON through Newtonsoft; Boards and ToolsDependencies
 * accept either a single object or an array through SingleOrArrayConverter. setParentPackage must
 * run before OnlineHelp, asFilterString or info, since each of them reads the parent.
 * resolveToolsDependencies turns tool references into tools from a package list, and
 * getResolvedTools hands out copies of that result.
 */
using System.Collections.Generic;
using System.IO;
using Newtonsoft.Json;
using Visual.Micro.Processing.Sketch.JsonHelpers;

namespace cc.arduino.contributions.packages
{
    public class ContributedPlatform : DownloadableContribution
    {
        private ContributedHelp help;

        /// <summary>
        /// Stays null until resolveToolsDependencies runs, so null means not resolved while an
        /// empty list means nothing resolved.
        /// </summary>
        private List<ContributedTool> resolvedTools = null;

        public string Name;

        public string Category;

        public string Architecture;

        [JsonConverter(typeof(SingleOrArrayConverter<ContributedToolReference>))]
        public List<ContributedToolReference> ToolsDependencies;

        [JsonConverter(typeof(SingleOrArrayConverter<ContributedBoard>))]
        public List<ContributedBoard> Boards;

        private ContributedPackage parentPackage;

        /// <summary>
        /// Filled by the first asFilterString call and never refreshed, so later edits to the
        /// fields are not reflected; an empty result is rebuilt on each call.
        /// </summary>
        private string _filterStrCache;

        /// <summary>
        /// Uses this platform's own online help when it is set, and otherwise falls back to the
        /// parent package's value or to empty.
        /// </summary>
        public string OnlineHelp
        {
            get
            {
                if (help == null || string.IsNullOrEmpty(help.online))
                {
                    if (getParentPackage().OnlineHelp != "")
                        return getParentPackage().OnlineHelp;
                    return "";
                }
                return help.online;
            }
        }

        /// <summary>
        /// Writes each board name followed by sep, then trims every character of sep from both
        /// ends. Example: sep ", " with Uno and Mega builds "Uno, Mega, " and returns "Uno, Mega".
        /// </summary>
        public string getBoardsListAsString(string sep)
        {
            StringWriter buff = new StringWriter();
            foreach (ContributedBoard board in Boards)
            {
                buff.Write(board.Name);
                buff.Write(sep);
            }

            return buff.ToString().Trim(sep.ToCharArray());
        }

        public ContributedPlatform(processing.app.MCUApplication _mcuApp)
        {
            mcuApp = _mcuApp;
        }

        /// <summary>
        /// Returns null before resolution, and otherwise a new list, so callers cannot change the
        /// stored one.
        /// </summary>
        public List<ContributedTool> getResolvedTools()
        {
            if (resolvedTools == null)
            {
                return null;
            }

            return new List<ContributedTool>(resolvedTools);
        }

        public void resolveToolsDependencies(List<ContributedPackage> packages)
        {
            // Each call starts a fresh list, so repeated resolution does not pile up tools; with
            // no dependencies the result is empty rather than null.
            resolvedTools = new List<ContributedTool>();
            if (ToolsDependencies == null)
            {
                return;
            }

            foreach (ContributedToolReference toolReference in ToolsDependencies)
            {
                ContributedTool tool = toolReference.resolve(packages);
                if (tool == null)
                {
                    continue;
                }

                // A tool reference that can't be resolved is not added.
                resolvedTools.Add(tool);
            }
        }

        public ContributedPackage getParentPackage()
        {
            return parentPackage;
        }

        public void setParentPackage(ContributedPackage parentPackage)
        {
            this.parentPackage = parentPackage;
        }

        /// <summary>
        /// Builds lowercased search text from several parts: the parent package's name, maintainer
        /// and email, the category, architecture and version, and each tool dependency's name and
        /// version. Board names are joined with no separator, so Uno and Mega read as "unomega".
        /// </summary>
        public string asFilterString()
        {
            if (!string.IsNullOrEmpty(this._filterStrCache))
                return this._filterStrCache;

            string buff = "";
            ContributedPlatform p = this;
            buff += p.Name;
            if (p.isInstalled())
            {
                buff += "\n                    " + p;
            }

            buff = getParentPackage().Name + "\n";
            buff = buff + getParentPackage().Maintainer + getParentPackage().Email + "\n";
            buff += p.Category;
            buff = buff + p.Architecture + " " + p.getParsedVersion() + "\n";
            if (p.ToolsDependencies != null)
            {
                foreach (ContributedToolReference tr in p.ToolsDependencies)
                {
                    buff = buff + tr.Name + " " + tr.Version + "\n";
                }
            }

            if (p.Boards != null)
            {
                foreach (ContributedBoard board in p.Boards)
                    buff += board.Name;
            }

            _filterStrCache = buff.ToLower();
            return _filterStrCache;

        }

        /// <summary>
        /// Multi-line indented report over the same fields as asFilterString, with one line per
        /// tool dependency and per board; it is rebuilt on each call.
        /// </summary>
        public string info()
        {
            string buff = "";
            ContributedPlatform p = this;
            buff = buff + "Plaform   : name         : " + p.Name;
            if (p.isInstalled())
            {
                buff += "\n                    " + p;
            }

            buff = "                    Package name      : " + getParentPackage().Name + "\n";
            buff = buff + "                    maintaner : " + getParentPackage().Maintainer + " (" + getParentPackage().Email + ")\n";
            buff = buff + "\n                    category     : " + p.Category;
            buff = buff + "\n                    architecture : " + p.Architecture + " " + p.getParsedVersion() + "\n";
            if (p.ToolsDependencies != null)
            {
                foreach (ContributedToolReference tr in p.ToolsDependencies)
                {
                    buff = buff + "                    tool dep     : " + tr.Name + " " + tr.Version + "\n";
                }
            }

            if (p.Boards != null)
            {
                foreach (ContributedBoard board in p.Boards)
                    buff = buff + "                    board        : " + board.Name + "\n";
            }

            return buff;
        }

        public string toString()
        {
            return getParsedVersion() + " " + base.toString();
        }
    }
}
