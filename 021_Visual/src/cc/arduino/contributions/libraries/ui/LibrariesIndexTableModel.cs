/*
 * Groups library releases by name into a sorted map and serves them as rows of a one-column table.
 * updateContributions clears the map and refills it from the indexer's index and from installed
 * libraries. Each library passes through addContribution, which either appends it to the group for
 * that name or starts a new group. setIndexer has to come first, because every rebuild reads the
 * indexer. Rows are positions in the map's key order, so a row number holds only until the next
 * rebuild.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace cc.arduino.contributions.libraries.ui
{
    public class LibrariesIndexTableModel : cc.arduino.contributions.packages.DownloadableUIIndexTableModelBase
    {
        private LibrariesIndexer indexer;

        public LibrariesIndexer getIndexer()
        {
            return indexer;
        }

        /// <summary>
        /// Assigning the indexer rebuilds the rows at once; a null indexer makes
        /// updateContributions throw when it calls getIndex.
        /// </summary>
        public void setIndexer(LibrariesIndexer _index)
        {
            this.indexer = _index;
            updateContributions();
        }

        /// <summary>
        /// Case-insensitive test that s holds every filter term as a substring. A null or empty s
        /// gives false even with null filters, while null filters or an empty array give true.
        /// Example: "Servo Motor" with ["servo", "mot"] is true.
        /// </summary>
        private bool stringContainsAll(string s, String[] filters)
        {
            if (string.IsNullOrEmpty(s))
            {
                return false;
            }

            if (filters == null)
            {
                return true;
            }

            foreach (string fl in filters)
            {
                if (!s.ToLower().Contains(fl.ToLower()))
                {
                    return false;
                }
            }

            return true;
        }

        public int DESCRIPTION_COL = 0;

        /// <summary>
        /// Keyed by the library name as given, compared case-sensitively, so there is one group per
        /// distinct name and the SortedList order defines the row numbers.
        /// </summary>
        private SortedList<string, ContributedLibraryReleases> contributions = new SortedList<string, ContributedLibraryReleases>();

        private String[] columnNames = 
        {
            "Description"
        };

        private System.Predicate<ContributedLibrary> selectedCategoryFilter = null;

        private String[] selectedFilters = null;

        /// <summary>
        /// Releases with exactly the same name join one group in arrival order; a new name gets a
        /// group whose constructor adds lib as its first and selected release.
        /// </summary>
        private void addContribution(ContributedLibrary lib)
        {
            if (this.contributions.ContainsKey(lib.name))
                this.contributions[lib.name].add(lib);
            else
                this.contributions.Add(lib.name, new ContributedLibraryReleases(lib));
        }

        public int getColumnCount()
        {
            return columnNames.Length;
        }

        public int getRowCount()
        {
            return this.contributions.Count;
        }

        public String getColumnName(int column)
        {
            return columnNames[column];
        }

        public void setValueAt(object value, int row, int col)
        {
            if (col == DESCRIPTION_COL)
            {
            }
        }

        public bool isCellEditable(int row, int col)
        {
            return col == DESCRIPTION_COL;
        }

        /// <summary>
        /// Returns every group when there is no keyword filter, which includes the single empty
        /// term that splitting an empty string on spaces produces. Otherwise it keeps the groups
        /// whose latest release's filter string contains every term.
        /// </summary>
        public IEnumerable<ContributedLibraryReleases> getReleasesUIFiltered()
        {
            if (this.UIKeywordFilter == null || this.UIKeywordFilter.Length == 0 || this.UIKeywordFilter.Length == 1 && string.IsNullOrEmpty(this.UIKeywordFilter[0]))
                return getReleases();
            else
            {
                // Where is deferred, so the terms and releases are read each time the result is
                // enumerated. Example: ["wifi", "esp"] keeps a group only if its latest filter
                // string contains both, compared case-sensitively.
                var r = getReleases().Where(p => this.UIKeywordFilter.All(val => p.getLatest().asFilterString().Contains(val)));
                return r;
            }
        }

        public List<LibrariesIndexTableModel.ContributedLibraryReleases> getReleases()
        {
            return new List<ContributedLibraryReleases>(this.contributions.Values);
        }

        public LibrariesIndexTableModel.ContributedLibraryReleases getReleases(int row)
        {
            return this.contributions.Values[row];
        }

        public ContributedLibrary getSelectedRelease(int row)
        {
            return this.contributions.Values[row].getSelected();
        }

        public void update()
        {
            updateContributions();
        }

        private void applyFilterToLibrary(ContributedLibrary lib)
        {
            addContribution(lib);
        }

        public void updateLibrary(ContributedLibrary lib)
        {
            int ixLibraryReleases = -1;


            foreach (LibrariesIndexTableModel.ContributedLibraryReleases r in this.contributions.Values)
            {
                if (r.shouldContain(lib))
                    ixLibraryReleases = this.contributions.Values.IndexOf(r);

            }

            // Rebuilds every group from the indexer, so a newly installed or updated lib shows up;
            // each group is a new object afterwards, with its selection reset to the latest
            // release.
            updateContributions();

            foreach (LibrariesIndexTableModel.ContributedLibraryReleases r in this.contributions.Values)
            {
                if (r.shouldContain(lib))
                {
                    if (ixLibraryReleases == -1)
                    {
                        //detect if this was the selected index when no library releases have been found and copy to the new libaryrelease
                        ixLibraryReleases = this.contributions.Values.IndexOf(r);
                    }
                    else
                    {
                    }

                    return;
                }
            }
        }

        /// <summary>
        /// Index libraries go in first, then installed ones, and the same name merges into one
        /// group. Example: index entries Servo 1.1 and Servo 1.2 make one group of two releases.
        /// </summary>
        private void updateContributions()
        {
            this.contributions.Clear();
            foreach (ContributedLibrary lib in this.indexer.getIndex().Libraries)
            {
                applyFilterToLibrary(lib);
            }

            // Only installed libraries without an AssociatedContributionRelease are added here,
            // each as a release under its own name.
            foreach (processing.app.SketchLibrary lib in this.indexer.getInstalledLibraries().Values)
            {
                if (lib.AssociatedContributionRelease == null)
                    applyFilterToLibrary(lib);
            }
        }

        /// <summary>
        /// All releases of one library name, in the order they were added, plus the release the UI
        /// has selected; name and versions come from the base class.
        /// </summary>
        public class ContributedLibraryReleases : cc.arduino.contributions.packages.DownloadableContributionReleases
        {
            public LinkedList<ContributedLibrary> releases;

            public ContributedLibrary selected;

            /// <summary>
            /// versions and releases are created before add so that add can append to them, and add
            /// leaves this first library selected.
            /// </summary>
            public ContributedLibraryReleases(ContributedLibrary library)
            {
                this.name = library.name;
                this.versions = new List<string>();
                releases = new LinkedList<ContributedLibrary>();
                selected = null;
                this.add(library);
            }

            public bool shouldContain(ContributedLibrary lib)
            {
                return lib.name.Equals(name);
            }

            public void add(ContributedLibrary library)
            {
                releases.AddLast(library);
                // Only releases with a non-null parsed version are listed in versions, so versions
                // can be shorter than releases.
                string version = library.getParsedVersion();
                if (version != null)
                {
                    versions.Add(version);
                }

                // Every add resets the selection to the highest version, overriding any earlier
                // select call.
                selected = getLatest();
            }

            /// <summary>
            /// Returns the installed release whose "name version" key sorts last as a string, or
            /// null when none is installed. Example: with Servo 1.1 and 1.2 installed, "Servo 1.2"
            /// sorts last and is returned.
            /// </summary>
            public ContributedLibrary getInstalled()
            {
                SortedList<string, ContributedLibrary> releasesMap = new SortedList<string, ContributedLibrary>();
                foreach (ContributedLibrary release in releases)
                {
                    if (release.isInstalled())
                        releasesMap[release.name + " " + release.getParsedVersion()] = release;
                }

                if (releasesMap.Count == 0)
                {
                    return null;
                }
                return releasesMap.Values[releasesMap.Count - 1];
            }

            /// <summary>
            /// latest takes the first release and then any release with a higher version, so the
            /// highest version is returned.
            /// </summary>
            public ContributedLibrary getLatest()
            {
                ContributedLibrary latest = null;
                foreach (ContributedLibrary release in releases)
                {
                    if (latest == null || VersionHelper.valueOf(latest.version) < VersionHelper.valueOf(release.version))
                        latest = release;
                }

                if (latest == null)
                    latest = releases.Last.Value;

                return latest;
            }

            public ContributedLibrary getSelected()
            {
                return this.selected;
            }

            /// <summary>
            /// Matches by reference; a value that is not one of this group's releases leaves the
            /// selection unchanged.
            /// </summary>
            public void select(ContributedLibrary value)
            {
                foreach (ContributedLibrary release in releases)
                {
                    if (release == value)
                    {
                        selected = release;
                        return;
                    }
                }

            }

            /// <summary>
            /// Orders by lowercased name, so "servo" and "Servo" compare equal here although they
            /// are separate keys in the map.
            /// </summary>
            public int compareTo(LibrariesIndexTableModel.ContributedLibraryReleases o)
            {
                return name.ToLower().CompareTo(o.name.ToLower());
            }

            /// <summary>
            /// Builds the row's HTML for the selected release. It shows the category, a link list,
            /// the name with a built-in marker, the author and version, and an INSTALLED badge. It
            /// adds a newer-release note, the sentence and paragraph, and a built-in override note.
            /// selected must be set, which add guarantees.
            /// </summary>
            public string infoAsHtml()
            {
                ContributedLibrary installed = getInstalled();
                ContributedLibrary latest = getLatest();

                string name = selected.name;
                string author = selected.author;
                string website = selected.website;
                string sentence = selected.sentence;
                string paragraph = selected.paragraph;

                string color = (getInstalled() != null) ? "#000000" : "#888888";

                string htmlDoc = "<html><body>";
                if (!string.IsNullOrEmpty(selected.getCategory()) && selected.getCategory() != "Uncategorized")
                    htmlDoc += String.Format("<span style='padding-right:30px;'>{0}</span>", htmlEncode(selected.getCategory()));
                htmlDoc += "<ul style='float:right;display:inline;'>";
                if (installed != null)
                {
                    if (installed.getInstalledFolder() != null)
                    {
                        htmlDoc += String.Format("<li style='display:inline;padding-left:5px;'><a title='{0}' href=\"http://vm_run_url.cmd?c={0}\">View source</a></li>", htmlEncode(installed.getInstalledFolder().FullName));
                    }
                }
                else
                {
                    LibrariesIndexer _librariesIndexer = latest.mcuApp.librariesIndexer;

                    bool ignoreURL = false;
                    // When nothing is installed, an archive already in the staging folder gets a
                    // 'downloaded' link and suppresses the 'downloadable' link built from
                    // latest.url.
                    if (latest.mcuApp.librariesIndexer.getStagingFolder() != null && !string.IsNullOrEmpty(latest.ArchiveFileName))
                    {
                        string downloadPath = System.IO.Path.Combine(latest.mcuApp.librariesIndexer.getStagingFolder().FullName, latest.ArchiveFileName);
                        if (System.IO.File.Exists(downloadPath))
                        {
                            htmlDoc += String.Format("<li style='display:inline;padding-left:5px;'><a title='{0}' href=\"http://vm_run_url.cmd?c={0}\">downloaded</a></li>", htmlEncode(downloadPath));
                            ignoreURL = true;
                        }
                    }

                    if (!string.IsNullOrEmpty(latest.url) && !ignoreURL)
                    {
                        htmlDoc += String.Format("<li style='display:inline;padding-left:5px;'><a title='{0}' href=\"http://vm_run_url.cmd?c={0}\">downloadable</a></li>", htmlEncode(latest.url));
                    }
                }

                if (author != null && !string.IsNullOrEmpty(author))
                {
                    Uri websiteUri;
                    // The website link appears only when an author is given and the website parses
                    // as an absolute http or https URI; any other value is dropped silently.
                    if (!string.IsNullOrEmpty(website) && Uri.TryCreate(website, UriKind.Absolute, out websiteUri) && (websiteUri.Scheme == Uri.UriSchemeHttp || websiteUri.Scheme == Uri.UriSchemeHttps))
                        htmlDoc += String.Format("<li style='display:inline;padding-left:5px;'><a title='{0}' href=\"{0}\">More info</a></li>", htmlEncode(website));
                }

                htmlDoc += "</ul>";
                htmlDoc += "<br/>";
                htmlDoc += string.Format("<b>{0}</b>", htmlEncode(name));
                if (this != null && selected.isReadOnly())
                {
                    htmlDoc += " Built-In ";
                }

                htmlDoc += string.Format("<font color=\"{0}\">", color);
                if (author != null && !string.IsNullOrEmpty(author))
                {
                    htmlDoc += string.Format(" by <b>{0}</b>", htmlEncode(author));
                }

                string selectedVersion = selected.getParsedVersion();
                if (selectedVersion == null)
                {
                    htmlDoc += " Version unknown";
                }
                else
                {
                    htmlDoc += " " + string.Format("Version <b>{0}</b>", htmlEncode(selectedVersion));
                }

                htmlDoc += "</font>";


                if (installed != null)
                {
                    string installedInfo = "";
                    string installedVerString = "";
                    string selectedInstalledInfo = "gray";
                    // Green when the selected release is both installed and latest. Red when the
                    // installed release is not the latest, as with installed 1.1 and latest 1.2.
                    // Gray otherwise, meaning the installed latest release with another one
                    // selected.
                    if (selected == installed && selected == latest)
                        selectedInstalledInfo = "green";
                    else if (installed != latest)
                        selectedInstalledInfo = "red";

                    htmlDoc += string.Format(" <strong><font color={0}>INSTALLED</font></strong>", selectedInstalledInfo);


                    // When the selection differs from the installed release, the text names the
                    // installed version, prefixed with "built-in" for a read-only install.
                    if (selected != installed)
                    {
                        string builtInType = "";
                        if (installed.isReadOnly())
                            builtInType = "built-in ";
                        installedVerString = string.Format("{1} version {0} is installed", htmlEncode(installed.getParsedVersion()), builtInType);

                    }

                    htmlDoc += string.Format("<span style='padding-left:30px;font-style:italic;'>{0}</span>", installedVerString);
                }

                htmlDoc += "<br/>";
                // A newer release is announced only when it is neither selected nor installed; it
                // is red as an update when something is installed and gray otherwise.
                if (latest != selected && latest != installed)
                {
                    string selectedLatestColor = "gray";
                    if (installed != null)
                        selectedLatestColor = "red";

                    string installedVerString = string.Format("Version {0} is available", htmlEncode(latest.getParsedVersion()));

                    htmlDoc += string.Format("<span style='color:{1};font-style:italic;'>{0}</span>", installedVerString, selectedLatestColor);
                    htmlDoc += "<br/>";
                }

                if (sentence != null)
                {
                    htmlDoc += string.Format("<b>{0}</b> ", htmlEncode(sentence));

                    if (paragraph != null && !string.IsNullOrEmpty(paragraph))
                        htmlDoc += string.Format("{0}", htmlEncode(paragraph));
                }


                // Checks the first release in list order: the note appears when that release is
                // read-only and the installed one is not.
                if (releases.First.Value.isReadOnly() && !installed.isReadOnly())
                    htmlDoc += string.Format("<br /><span style='color:gray;font-style:italic;'>note: currently installed release overrides the built-in ide library</span>");

                htmlDoc += "</body></html>";

                return htmlDoc;
            }

            /// <summary>
            /// Null stays null, which String.Format prints as empty. Apostrophes become &amp;#39;
            /// because the generated title attributes are quoted with single quotes.
            /// </summary>
            private static string htmlEncode(string text)
            {
                if (text == null)
                    return null;
                return System.Net.WebUtility.HtmlEncode(text).Replace("'", "&#39;");
            }
        }
    }
}
