/*
 * Groups the ContributedPlatform entries of a ContributionsIndex into rows, one per pair of parent
 * package and architecture, each row being a ContributedPlatformReleases that holds every release
 * of that pair. setIndex walks packages and then their platforms, and addContribution either
 * appends each platform to the matching row or starts a new row. Table-style accessors expose a
 * single Description column whose cell value is the whole row object. getReleasesUIFiltered
 * narrows rows by the keywords in UIKeywordFilter, and each row renders its own HTML summary of
 * the selected, installed and latest releases.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;

namespace Visual.Micro.ContentAPI.contributions.packages.ui {
    public class ContributionIndexTableModel : DownloadableUIIndexTableModelBase {

        /// <summary>
        /// Index 0 matches the single entry in columnNames.
        /// </summary>
        public int DESCRIPTION_COL = 0;

        List<ContributedPlatformReleases> contributions = new List<ContributedPlatformReleases>();
        private string[] columnNames = {
		    "Description"
	    };
        private ContributionsIndex index;

        public IEnumerable<ContributedPlatformReleases> getReleasesUIFiltered() {
            // A filter array holding only one empty string counts as no filter, so {""} returns
            // every row.
            if ((UIKeywordFilter != null && UIKeywordFilter.Length > 0) && !(UIKeywordFilter.Length == 1 && string.IsNullOrEmpty(UIKeywordFilter[0]))) {
                // Every keyword must occur, with case-sensitive Contains, in the latest release's
                // filter string. For example, {"avr","1.8"} keeps a row only if both substrings
                // appear. The query is deferred and runs when enumerated.
                return from p in getReleases() where UIKeywordFilter.All(val => p.getLatest().asFilterString().Contains(val)) select p;

            }
            return getReleases();
        }

        public ContributionsIndex getIndex() {
            return index;
        }

        /// <summary>
        /// Existing rows are not cleared, so platforms from this index are appended to any matching
        /// rows already present.
        /// </summary>
        public void setIndex(ContributionsIndex _index) {
            this.index = _index;
            foreach (ContributedPackage package in index.packages) {
                foreach (ContributedPlatform platform in package.Platforms) {
                    addContribution(platform);
                }
            }
        }

        /// <summary>
        /// Case-insensitive check that every entry of sset occurs in sstring; a null or empty set
        /// gives true.
        /// </summary>
        private bool stringContainsAll(string sstring, string[] sset) {
            if (sset == null)
                return true;
            foreach (string l in sset) {
                if (!(sstring.ToLower().Contains(l.ToLower())))
                    return false;
            }
            return true;

        }
        /// <summary>
        /// The first row with the same package instance and architecture takes the platform.
        /// Otherwise a new row is appended, so row order follows first appearance in the index.
        /// </summary>
        private void addContribution(ContributedPlatform platform) {
            foreach (ContributedPlatformReleases contribution in this.contributions) {
                if (!contribution.shouldContain(platform)) {
                    continue;
                }
                contribution.add(platform);
                return;
            }
            this.contributions.Add(new ContributedPlatformReleases(platform));
        }

        public int getColumnCount() {
            return this.columnNames.Length;
        }

        public int getRowCount() {
            return this.contributions.Count;
        }

        public string getColumnName(int column) {
            return columnNames[column];
        }

        public void setValueAt(object value, int row, int col) {
            if (col == this.DESCRIPTION_COL) {
                return;
            }
        }

        /// <summary>
        /// A row at or past the count gives null, and any column other than Description gives null.
        /// A negative row would make the list indexer throw.
        /// </summary>
        public object getValueAt(int row, int col) {
            if (row >= this.contributions.Count) {
                return null;
            }

            ContributedPlatformReleases contribution = this.contributions[row];
            if (col == this.DESCRIPTION_COL) {
                return contribution;
            }

            return null;
        }

        public Boolean isCellEditable(int row, int col) {
            return col == this.DESCRIPTION_COL;
        }

        public List<ContributedPlatformReleases> getReleases() {
            return this.contributions;
        }

        /// <summary>
        /// Unlike getValueAt, a row that is out of range makes the list indexer throw.
        /// </summary>
        public ContributedPlatformReleases getReleases(int row) {
            return this.contributions[row];
        }

        public ContributedPlatform getSelectedRelease(int row) {
            return this.contributions[row].getSelected();
        }

        public void update() {
        }

        /// <summary>
        /// One table row: all releases of one package and architecture, plus the release currently
        /// chosen for display, which defaults to the latest.
        /// </summary>
        public class ContributedPlatformReleases {

            public ContributedPlatform selected = null;

            public ContributedPackage packager;
            public string arch;
            public LinkedList<ContributedPlatform> releases;

            /// <summary>
            /// Only releases whose parsed version is non-null are recorded here, so this list can
            /// be shorter than releases.
            /// </summary>
            public LinkedList<string> versions;
            public ContributedPlatformReleases(ContributedPlatform platform) {
                this.packager = platform.getParentPackage();
                this.arch = platform.Architecture;
                this.releases = new LinkedList<ContributedPlatform>();
                this.versions = new LinkedList<string>();
                add(platform);
            }

            /// <summary>
            /// selected must be non-null, since its name is read first. The output covers the name,
            /// a built-in flag, the maintainer and the version, then the installed state, the
            /// download size, a source link for the installed folder, a notice of a newer version,
            /// the help links and the board names.
            /// </summary>
            public string infoAsHtml() {
                ContributedPlatform installed = null;
                ContributedPlatform latest = getLatest();
                // Takes the last entry by key order of "Name version". Because the keys are
                // compared as strings, "X 1.8.10" sorts before "X 1.8.9", so 1.8.9 would be
                // chosen.
                if (getInstalled() != null) installed = getInstalled().Values.Last();

                string text = "<html><body>";

                text += "<b>" + htmlEncode(selected.Name) + "</b>";

                if (selected != null && selected.isReadOnly()) {
                    text += " " + "Built-In" + " ";
                }
                string maintainer = selected.getParentPackage().Maintainer;
                if (maintainer != null && !string.IsNullOrEmpty(maintainer)) {
                    text += " " + "by" + " " + string.Format("<b>{0}</b>", htmlEncode(maintainer));
                }

                string version = selected.getParsedVersion();
                if (version == null) {
                    text += " " + "Version" + " " + "unknown";
                }
                else {
                    text += " " + "Version" + " " + string.Format("<b>{0}</b>", htmlEncode(version));
                }

                if (installed != null) {
                    var installedState = "";
                    var installedStateMsg = "";
                    var installedStateColour = "gray";
                    // Green when the selected release is both installed and latest. Red when the
                    // installed release is not the latest. Gray when the installed release is the
                    // latest but another one is selected.
                    if (selected == installed && selected == latest) {
                        installedStateColour = "green";
                    }
                    else if (installed != latest) {
                        installedStateColour = "red";
                    }

                    text += " " + string.Format("<strong><font color={0}>INSTALLED</font></strong>", installedStateColour);

                    // there's an installed version that isn't this one selection
                    if (installed != selected) {
                        // Adds the "built-in " prefix when the installed release is read-only.
                        var multipleString = installed.isReadOnly() ? "built-in " : "";
                        installedStateMsg = string.Format("{1} version {0} is installed", htmlEncode(installed.getParsedVersion()), multipleString);
                    }

                    text += string.Format("<span style='padding-left:30px;font-style:italic;'>{0}</span>", installedStateMsg);
                }
                // The size is shown only when the selected release is not the installed one and
                // its size is positive. N0 groups thousands, for example 1234567 becomes
                // "1,234,567" in a culture using commas.
                if (installed != selected && selected.iSize > 0) {
                    text += string.Format("<span style='color:blue;font-weight:200;padding-left:10px;font-style:normal;'>{0}</span>",
                                     string.Format("download size {0:N0} bytes", selected.iSize));
                }

                if (installed != null) {
                    if (installed.getInstalledFolder() != null) {
                        text += "<ul style='float:right;display:inline;'>";
                        text += string.Format("<li style='display:inline;padding-left:5px;'><a title='{0}' href=\"http://vm_run_url.cmd?c={0}\">View source</a></li>", htmlEncode(installed.getInstalledFolder().FullName));
                        text += "</ul>";
                    }
                    // The notice appears only when the latest release is neither selected nor
                    // installed. installed is non-null in this branch, so the colour always ends
                    // up red.
                    if (latest != selected && latest != installed) {
                        text += "<br/>";
                        var installedStateMsg = "";
                        var installedStateColour = "gray";
                        if (installed != null) installedStateColour = "red";
                        installedStateMsg = string.Format("Version {0} is available", htmlEncode(latest.getParsedVersion()));

                        text += string.Format("<span style='color:{1};font-style:italic;'>{0}</span>", installedStateMsg, installedStateColour);
                    }
                }
                text += "<br />";
                //linnks
                var url = selected.getParentPackage().WebsiteURL;
                if (url != null && !string.IsNullOrEmpty(url)) {
                    text += " " + string.Format("<a href=\"{0}\">More info</a>", htmlEncode(url));
                }
                url = selected.OnlineHelp;
                if (url != null && !string.IsNullOrEmpty(url)) {
                    text += "&nbsp;" + string.Format("<a href=\"{0}\">Online help</a>", htmlEncode(url));
                }
                text += "<br />";
                //boards

                text += "Boards included in this package:-&nbsp;";
                foreach (var board in selected.Boards) {
                    var bn = htmlEncode(board.Name);
                    text += bn + ", ";
                }
                // Swaps the trailing ", " for a period, if any boards were listed. For example "Uno,
                // Mega, " becomes "Uno, Mega.".
                text = (text.EndsWith(", ") ? text.Substring(0, text.Length - 2) : text) + ".";

                text += "</body></html>";

                return text;
            }

            private static string htmlEncode(string value) {
                return WebUtility.HtmlEncode(value);
            }

            /// <summary>
            /// Appends the release, records its version if one was parsed, then resets selected to
            /// the latest. Adding therefore discards any earlier select() choice.
            /// </summary>
            public void add(ContributedPlatform platform) {
                this.releases.AddLast(platform);
                string version = platform.getParsedVersion();
                if (version != null) {
                    this.versions.AddLast(version);
                }
                selected = getLatest();

            }

            public Boolean shouldContain(ContributedPlatform platform) {
                // The package is compared by reference, so an equal but separate package object
                // starts a new row.
                if (platform.getParentPackage() != this.packager)
                    return false;
                return platform.Architecture.Equals(this.arch);
            }

            /// <summary>
            /// Keys are "Name version", and null comes back instead of an empty list when nothing
            /// is installed. Two installed releases with the same name and version make Add throw.
            /// </summary>
            public SortedList<string, ContributedPlatform> getInstalled() {

                SortedList<string, ContributedPlatform> list = new SortedList<string, ContributedPlatform>();


                foreach (var c in this.releases) {
                    if (c.isInstalled())
                        list.Add(c.Name + " " + c.getParsedVersion(), c);
                }
                if (list.Count == 0) {
                    return null;
                }
                return list;
            }

            /// <summary>
            /// Starts from the last-added release and switches only on a strictly greater
            /// VersionHelper value of the version field, so ties keep the last-added one. Adding
            /// 1.6, 1.8 and then 1.7 starts at 1.7, and 1.8 beats it.
            /// </summary>
            public ContributedPlatform getLatest() {
                if (this.releases.Count == 0) return null;

                ContributedPlatform newest = null;
                newest = this.releases.Last.Value;

                foreach (var contributedPlatform in releases) {
                    if (VersionHelper.valueOf(newest.version) < VersionHelper.valueOf(contributedPlatform.version)) {
                        newest = contributedPlatform;
                    }
                }

                return newest;
            }

            public ContributedPlatform getSelected() {
                return selected;
            }

            /// <summary>
            /// Matches by reference. A value that is not among the releases leaves selected
            /// unchanged.
            /// </summary>
            public void select(ContributedPlatform value) {
                foreach (var contributedPlatform in releases) {
                    if (contributedPlatform == value) {
                        selected = contributedPlatform;
                        return;
                    }

                }
            }
        }
    }
}
