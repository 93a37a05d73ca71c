/*
 * Groups platforms from a ContributionsIndex into one ContributedPlatformReleases entry per parent
 * package and architecture, and exposes them as a single-column table of descriptions. setIndex
 * walks every package's platforms, and addContribution either appends each one to a matching group
 * or starts a new group. Each group tracks its releases, the selected release and the latest
 * release, and renders an HTML summary through infoAsHtml. getReleasesUIFiltered applies the
 * inherited UIKeywordFilter terms against each group's latest release.
 */
using cc.arduino.contributions.packages;
using cc.pelranor.contributions;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;

namespace cc.arduino.contributions.packages.ui
{
    public class ContributionIndexTableModel : DownloadableUIIndexTableModelBase
    {
        /// <summary>
        /// A null filter, an empty filter, or a filter holding one empty string returns every
        /// group. Otherwise a group stays only if its latest release's filter string contains every
        /// term. Contains is case-sensitive here, so "Avr" does not match "avr".
        /// </summary>
        public IEnumerable<ContributedPlatformReleases> getReleasesUIFiltered()
        {
            if (UIKeywordFilter == null || UIKeywordFilter.Length == 0 || (UIKeywordFilter.Length == 1 && string.IsNullOrEmpty(UIKeywordFilter[0])))
                return getReleases();

            var ff = from p in getReleases()
                     where UIKeywordFilter.All(val => p.getLatest().asFilterString().Contains(val))
                     select p;
            return ff;
        }

        public int DESCRIPTION_COL = 0;

        ContributionsIndex index;
        List<ContributedPlatformReleases> contributions = new List<ContributedPlatformReleases>();

        public ContributionsIndex getIndex()
        {
            return index;
        }

        /// <summary>
        /// Does not clear the existing groups, so platforms from this index are merged with any
        /// groups already built.
        /// </summary>
        public void setIndex(ContributionsIndex _index)
        {
            index = _index;
            foreach (var packager in index.packages)
                foreach (var platform in packager.Platforms)
                {
                    addContribution(platform);
                }
        }

        /// <summary>
        /// Lowercases both sides before each Contains test. A null set counts as a match.
        /// </summary>
        private bool stringContainsAll(string sstring, string[] sset)
        {
            if (sset == null)
                return true;
            foreach (var s in sset)
            {
                if (!sstring.ToLower().Contains(s.ToLower()))
                    return false;
            }
            return true;
        }

        /// <summary>
        /// Adds the platform to the first group whose shouldContain accepts it. Otherwise it starts
        /// a new group holding just this platform.
        /// </summary>
        private void addContribution(ContributedPlatform platform)
        {
            foreach (ContributedPlatformReleases cpr in contributions)
            {
                if (!cpr.shouldContain(platform))
                    continue;
                cpr.add(platform);
                return;
            }

            contributions.Add(new ContributedPlatformReleases(platform));
        }

        string[] columnNames = new string[] { "Description" };

        public int getColumnCount()
        {
            return columnNames.Length;
        }

        public int getRowCount()
        {
            return contributions.Count;
        }

        public string getColumnName(int column)
        {
            return columnNames[column];
        }

        public void setValueAt(object value, int row, int col)
        {
        }

        /// <summary>
        /// Returns the group only for the description column. A row at or past Count, or any other
        /// column, gives null.
        /// </summary>
        public object getValueAt(int row, int col)
        {
            if (row >= this.contributions.Count)
            {
                return null;
            }

            ContributedPlatformReleases contribution = this.contributions[row];
            if (col == DESCRIPTION_COL)
            {
                return contribution;
            }
            return null;
        }

        public bool isCellEditable(int row, int col)
        {
            return col == DESCRIPTION_COL;
        }

        public List<ContributedPlatformReleases> getReleases()
        {
            return this.contributions;
        }

        public ContributedPlatformReleases getReleases(int row)
        {
            return this.contributions[row];
        }

        public ContributedPlatform getSelectedRelease(int row)
        {
            return this.contributions[row].getSelected();
        }

        /// <summary>
        /// One package and architecture pair with all of its releases. versions holds only the
        /// versions that parse to non-null.
        /// </summary>
        public class ContributedPlatformReleases
        {
            public ContributedPackage packager;
            public string arch;
            public LinkedList<ContributedPlatform> releases;
            public LinkedList<string> versions;

            public ContributedPlatform selected = null;

            /// <summary>
            /// Builds HTML showing the name, maintainer, version, installed state, download size,
            /// links and board list for the selected release. The text values are HTML-encoded.
            /// </summary>
            public string infoAsHtml()
            {
                ContributedPlatform installed = null;
                ContributedPlatform latest = getLatest();
                // The installed release is the last entry of a SortedList keyed by name plus
                // version text, so string order decides. For example, "X 1.8.9" sorts after "X
                // 1.8.10".
                if (getInstalled() != null) installed = getInstalled().Values.Last();

                string sText = "<html><body>";
                sText += "<b>" + WebUtility.HtmlEncode(selected.Name) + "</b>";
                if (selected != null && selected.isReadOnly())
                {
                    sText += " Built-In ";
                }
                string sMaintainer = selected.getParentPackage().Maintainer; if (sMaintainer != null && !string.IsNullOrEmpty(sMaintainer)) { sText += " " + string.Format("by <b>{0}</b>", WebUtility.HtmlEncode(sMaintainer)); }
                string sVersion = selected.getParsedVersion();
                if (sVersion == null)
                {
                    sText += " Version unknown";
                }
                else
                {
                    sText += " " + string.Format("Version <b>{0}</b>", WebUtility.HtmlEncode(sVersion));
                }

                if (installed != null)
                {
                    string sStatus = "";
                    string sColour = "gray";
                    // Green when the selected release is both the installed one and the latest.
                    // Red when the installed release is not the latest. Gray otherwise.
                    if (selected == installed && selected == latest) sColour = "green"; else if (installed != latest) sColour = "red"; sText += string.Format(" <strong><font color={0}>INSTALLED</font></strong>", sColour);
                    if (installed != selected)
                    {
                        string classnameForReadOnly = "";
                        if (installed.isReadOnly())
                            classnameForReadOnly = "built-in ";
                        sStatus = string.Format("{1} version {0} is installed", WebUtility.HtmlEncode(installed.getParsedVersion()), classnameForReadOnly);
                    }
                    sText += string.Format("<span style='padding-left:30px;font-style:italic;'>{0}</span>", sStatus);
                }
                // The download size is shown only when the selected release is not the installed
                // one and its size is positive.
                if (installed != selected)
                    if (selected.size > 0)
                        sText += string.Format("<span style='color:maroon;font-weight:200;padding-left:10px;font-style:normal;'>{0}</span>", string.Format("download size {0:N0} bytes", selected.size));

                if (installed != null)
                {
                    if (installed.getInstalledFolder() != null)
                    {
                        sText += "<ul style='float:right;display:inline;'>";
                        sText += string.Format("<li style='display:inline;padding-left:5px;'><a title='{0}' href=\"http://vm_run_url.cmd?c={0}\">View source</a></li>", installed.getInstalledFolder().FullName);
                        sText += "</ul>";
                    }
                    // Adds an "is available" line only when the latest release is neither selected
                    // nor installed.
                    if (latest != selected)
                        if (latest != installed)
                        {
                            sText += "<br/>";
                            string sColourx = "gray";
                            if (installed != null) sColourx = "red";
                            sVersion = string.Format("Version {0} is available", WebUtility.HtmlEncode(latest.getParsedVersion()));
                            sText += string.Format("<span style='color:{1};font-style:italic;'>{0}</span>", sVersion, sColourx);
                        }
                }

                sText += "<br />";
                string sWebsite = selected.getParentPackage().WebsiteURL;
                if (sWebsite != null && !string.IsNullOrEmpty(sWebsite))
                {
                    sText += " " + string.Format("<a href=\"{0}\">More info</a>", WebUtility.HtmlEncode(sWebsite));
                }
                sWebsite = selected.OnlineHelp;
                if (sWebsite != null && !string.IsNullOrEmpty(sWebsite))
                {
                    sText += "&nbsp;" + string.Format("<a href=\"{0}\">Online help</a>", WebUtility.HtmlEncode(sWebsite));
                }

                sText += "<br />";
                sText += "Boards included in this package:-&nbsp;";
                int iBoardsStart = sText.Length;

                foreach (ContributedBoard cb in selected.Boards)
                {
                    sText += WebUtility.HtmlEncode(cb.Name) + ", ";
                }
                // Removes the trailing ", " only when at least one board was appended. For
                // example, boards A and B give "A, B" and then ".".
                if (sText.Length > iBoardsStart)
                    sText = sText.Substring(0, sText.Length - 2);
                sText += ".";
                sText += "</body></html>";
                return sText;
            }

            public ContributedPlatformReleases(ContributedPlatform platform)
            {
                packager = platform.getParentPackage();
                arch = platform.Architecture;
                releases = new LinkedList<ContributedPlatform>();
                versions = new LinkedList<string>();
                add(platform);
            }

            /// <summary>
            /// Requires the same parent package object (a reference comparison) and an equal
            /// architecture string.
            /// </summary>
            public bool shouldContain(ContributedPlatform platform)
            {
                if (platform.getParentPackage() != packager)
                    return false;
                return platform.Architecture.Equals(arch);
            }

            /// <summary>
            /// Each add resets the selection to the latest release, so after setIndex every group
            /// starts with its latest selected.
            /// </summary>
            public void add(ContributedPlatform platform)
            {
                releases.AddLast(platform);
                string ver = platform.getParsedVersion();
                if (ver != null)
                {
                    versions.AddLast(ver);
                }
                selected = getLatest();
            }

            /// <summary>
            /// Returns null rather than an empty list when nothing is installed. Two installed
            /// releases with the same name and version would make SortedList.Add throw.
            /// </summary>
            public SortedList<string, ContributedPlatform> getInstalled()
            {
                SortedList<string, ContributedPlatform> installed = new SortedList<string, ContributedPlatform>();
                foreach (ContributedPlatform cp in releases)
                {
                    if (cp.isInstalled())
                        installed.Add(cp.Name + " " + cp.getParsedVersion(), cp);
                }
                if (installed.Count == 0)
                {
                    return null;
                }
                return installed;
            }
            /// <summary>
            /// Starts from the last-added release and switches only to a strictly greater
            /// VersionHelper value, so on equal versions the later-added release wins. The group
            /// must hold at least one release, which the constructor guarantees.
            /// </summary>
            public ContributedPlatform getLatest()
            {
                ContributedPlatform latest = releases.Last.Value;
                foreach (ContributedPlatform cp in releases)
                {
                    if (VersionHelper.valueOf(latest.version) < VersionHelper.valueOf(cp.version))
                        latest = cp;
                }
                return latest;
            }
            public ContributedPlatform getSelected()
            {
                return selected;
            }
            /// <summary>
            /// Changes the selection only if value is one of this group's releases, compared by
            /// reference. Otherwise the selection is left as it was.
            /// </summary>
            public void select(ContributedPlatform value)
            {
                foreach (ContributedPlatform cp in releases)
                {
                    if (cp == value)
                    {
                        selected = cp;
                        return;
                    }
                }
            }
        }

        public ContributionIndexTableModel() : base() { }

        public void update()
        {
        }
    }
}
