/*
 * Builds a one-column table model of libraries from a LibrariesIndexer, grouping every release
 * that shares a name into one ContributedLibraryReleases entry kept in a list sorted by that name.
 * setIndexer must run before update or updateLibrary, because updateContributions reads the
 * indexer. A rebuild clears the list, adds each library from the index, then adds installed
 * libraries that have no associated contribution release. Row numbers are positions in the sorted
 * list. Each entry tracks its releases, their parsed versions and a selected release, which
 * defaults to the latest, and renders an HTML summary with install and download status.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Windows.Forms;
using Visual.Micro.ContentAPI.contributions.packages;

namespace Visual.Micro.ContentAPI.contributions.libraries.ui
{
    public class LibrariesIndexTableModel : DownloadableUIIndexTableModelBase
    {
        /// <summary>
        /// Stays null until setIndexer is called, and updateContributions dereferences it.
        /// </summary>
        LibrariesIndexer indexer;

        public LibrariesIndexer getIndexer()
        {
            return indexer;
        }

        /// <summary>
        /// Assigning the indexer immediately triggers a full rebuild of the rows.
        /// </summary>
        public void setIndexer(LibrariesIndexer _index)
        {
            indexer=_index;
            updateContributions();
        }

        /// <summary>
        /// Case-insensitive match that needs every filter as a substring. A null or empty s gives
        /// false even with no filters, while null or empty filters give true for a non-empty s. For
        /// example, "WiFi Shield" with filters "wifi" and "SHIELD" gives true.
        /// </summary>
        bool stringContainsAll(string s,string[] filters)
        {
            if( string.IsNullOrEmpty(s) ) return false;
            if( filters==null ) return true;

            foreach( string filter in filters )
                if( !(s.ToLower().Contains(filter.ToLower())) ) return false;

            return true;
        }

        /// <summary>
        /// Index of the only column, so it is both the description column and the only editable
        /// one.
        /// </summary>
        public int DESCRIPTION_COL = 0;
        /// <summary>
        /// Keyed by library name, so releases with the same name merge into one row, and row order
        /// follows key order.
        /// </summary>
        private SortedList<string, ContributedLibraryReleases> contributions = new SortedList<string, ContributedLibraryReleases>();
        private string[] columnNames = { "Description" };

        private void addContribution(ContributedLibrary lib)
        {
            // The first release of a name creates the entry, and later ones are appended to it,
            // which also resets that entry's selection to its latest release.
            if (contributions.ContainsKey(lib.name))
                contributions[lib.name].add(lib);
            else
                contributions .Add(lib.name, new ContributedLibraryReleases(lib));
        }

        #region TableModel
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

        /// <summary>
        /// Accepts the edit call but writes nothing, so cell edits never reach the library data.
        /// </summary>
        public void setValueAt(Object value, int row, int col)
        {
            if (col == DESCRIPTION_COL)
            {
                // noop: just do not update the source data
            }
        }

        public bool isCellEditable(int row, int col)
        {
            return (col == DESCRIPTION_COL);
        }


        #endregion

        #region extraAccessors
        public IEnumerable<ContributedLibraryReleases> getReleasesUIFiltered()
        {
            // A null filter, an empty array or a single empty keyword skips filtering, so a blank
            // search shows every entry.
            if (UIKeywordFilter == null || UIKeywordFilter.Length == 0 || (UIKeywordFilter.Length == 1 && string.IsNullOrEmpty(UIKeywordFilter[0])))
                return getReleases();

            // Each keyword must appear in the latest release's filter string, and this Contains is
            // case-sensitive, unlike stringContainsAll. Where is deferred, so the keywords are
            // read when the result is enumerated, not when this method returns.
            IEnumerable<ContributedLibraryReleases> filteredlist = getReleases().Where(p => UIKeywordFilter.All(val => p.getLatest().asFilterString().Contains(val)));

            return filteredlist;
        }


        public List<ContributedLibraryReleases> getReleases()
        {
            // Returns a copy of the values, so a later rebuild or change to the sorted list does
            // not alter a list already handed out.
            return new List<ContributedLibraryReleases>(contributions.Values);
        }

        public ContributedLibraryReleases getReleases(int row)
        {
            // Row is a position in name-sorted order, and an out-of-range row throws from the
            // SortedList values list.
            return contributions.Values[row];
        }

        public ContributedLibrary getSelectedRelease(int row)
        {
            return contributions.Values[row].getSelected();
        }

        public void update()
        {
            updateContributions();
        }
        #endregion

        void applyFilterToLibrary(ContributedLibrary lib)
        {
            addContribution(lib);
        }

        /// <summary>
        /// Records where an entry matching the library's name sits, rebuilds everything, then looks
        /// for the match again. Names are unique keys, so at most one entry matches in each pass.
        /// </summary>
        public void updateLibrary(ContributedLibrary lib)
        {
            int index = -1;
            foreach (var lrelease in contributions.Values)
            {
                if (lrelease.shouldContain(lib))
                    index = contributions.Values.IndexOf(lrelease);
            }
            updateContributions();
            foreach (var lrelease in contributions.Values)
            {
                if (lrelease.shouldContain(lib))
                {
                    if (index == -1)
                    {
                        index = contributions.Values.IndexOf(lrelease);
                    }
                    return;
                }
            }
        }

        private void updateContributions()
        {
            // Clearing first keeps a rebuild from appending the same releases twice to existing
            // entries.
            contributions.Clear();
            foreach (ContributedLibrary lib in indexer.getIndex().Libraries)
            {
                try
                {
                }
                catch
                { }
                applyFilterToLibrary(lib);
            }
            // Installed libraries with no contribution release still get a row. If one shares a
            // name with an index library, it joins that entry as another release.
            foreach (ContributedLibrary lib in indexer.getInstalledLibraries().Values)
            {
                if (lib.AssociatedContributionRelease == null)
                    applyFilterToLibrary(lib);
            }
        }

        /// <summary>
        /// Holds all releases of one library name plus the currently selected one, and builds the
        /// info panel HTML for them.
        /// </summary>
        public class ContributedLibraryReleases : DownloadableContributionReleases
        {
            public LinkedList<ContributedLibrary> releases;
            public ContributedLibrary selected;

            public ContributedLibraryReleases(ContributedLibrary library)
            {
                name = library.name;
                versions = new List<string>();
                releases = new LinkedList<ContributedLibrary>();
                selected = null;
                add(library);
            }

            public bool shouldContain(ContributedLibrary lib)
            {
                // Exact, case-sensitive name comparison, matching how entries are keyed.
                return lib.name.Equals(name);
            }

            public void add(ContributedLibrary library)
            {
                releases.AddLast(library);

                // Every release is kept in releases, but only those with a parsed version add to
                // versions, so the two lists can differ in length.
                String version = library.getParsedVersion();
                if (version != null)
                {
                    versions.Add(version);
                }
                // Any earlier select call is discarded whenever a release is added.
                selected = getLatest();
            }

            public ContributedLibrary getInstalled()
            {
                // Keys are the name plus the parsed version, compared as strings, so the last key
                // is the greatest string and not the greatest version. For example, "1.10" sorts
                // before "1.9". Equal keys overwrite each other, and null is returned when nothing
                // is installed.
                SortedList<string, ContributedLibrary> r = new SortedList<string, ContributedLibrary>();
                foreach (ContributedLibrary rel in releases)
                {
                    if (rel.isInstalled())
                        r[rel.name + " " + rel.getParsedVersion()] = rel;
                }
                if (r.Count == 0)
                {
                    return null;
                }
                return r.Values[r.Count - 1];
            }

            /// <summary>
            /// Starts from the last-added release and moves only to one with a strictly higher
            /// VersionHelper value. For example, with 1.0, 2.0 and 1.5 added in that order, it
            /// starts at 1.5, skips 1.0 and takes 2.0.
            /// </summary>
            public ContributedLibrary getLatest()
            {
                if (releases.Count == 0) return null;

                ContributedLibrary platform = null;
                {
                    platform = releases.Last.Value;
                    foreach (ContributedLibrary p in releases)
                    {
                        if (VersionHelper.valueOf(platform.version) < VersionHelper.valueOf(p.version))
                            platform = p;
                    }
                }
                return platform;
            }

            public ContributedLibrary getSelected()
            {
                return selected;
            }

            /// <summary>
            /// Matches by reference only among this entry's releases, and a value not in the list
            /// leaves the selection unchanged.
            /// </summary>
            public void select(ContributedLibrary value)
            {
                foreach (ContributedLibrary rel in releases)
                {
                    if (rel == value)
                    {
                        selected = rel;
                        return;
                    }
                }
            }

            /// <summary>
            /// Case-insensitive name order, which is separate from the key comparer the model's
            /// SortedList uses.
            /// </summary>
            public int compareTo(ContributedLibraryReleases o)
            {
                return name.ToLower().CompareTo(o.name.ToLower());
            }

            /// <summary>
            /// Relies on selected being non-null, which the constructor's add guarantees, and
            /// HTML-encodes the text fields it inserts.
            /// </summary>
            public string infoAsHtml()
            {
                ContributedLibrary installedLibrary = getInstalled();
                ContributedLibrary latestLibrary = getLatest();

                String libName = selected.name;
                String author = selected.author;
                String website = selected.website;
                String reportIssues = selected.sentence;
                String helpOnline = selected.paragraph;
                // With nothing installed, the author and version line is drawn in gray instead of
                // black.
                var inactiveFade = (getInstalled() == null);
                var inactiveData = "#888888";
                var active = "#000000";
                string cInactiveData = inactiveFade ? inactiveData : active;

                String content = "<html><body>";

                // The category is shown unless it is empty or the literal "Uncategorized".
                if (!String.IsNullOrEmpty(selected.getCategory()) && selected.getCategory() != "Uncategorized")

                    content += string.Format("<span style='padding-right:30px;'>{0}</span>", WebUtility.HtmlEncode(selected.getCategory()));

                content += "<ul style='float:right;display:inline;'>";
                if (installedLibrary != null)
                {
// The installed folder path is placed in both the link title and its c parameter.
if(installedLibrary.getInstalledFolder()!=null)
{
                            content += string.Format("<li style='display:inline;padding-left:5px;'><a title='{0}' href=\"http://vm_run_url.cmd?c={0}\">View source</a></li>", WebUtility.HtmlEncode(installedLibrary.getInstalledFolder().FullName));
                        }
                }
                else
                {
                    bool found = false;
                    // Any exception while checking the staging folder is swallowed, leaving found
                    // false so the downloadable link can still appear.
                    try
                    {
                        if (latestLibrary.mcuApp.librariesIndexer.getStagingFolder() != null && !string.IsNullOrEmpty(latestLibrary.GetArchiveName()))
                        {
                            string c = System.IO.Path.Combine(latestLibrary.mcuApp.librariesIndexer.getStagingFolder().FullName,latestLibrary.GetArchiveName());
                            if (System.IO.File.Exists(c))
                            {
                                content += string.Format("<li style='display:inline;padding-left:5px;'><a title='{0}' href=\"http://vm_run_url.cmd?c={0}\">downloaded</a></li>", WebUtility.HtmlEncode(c));
                                found = true;
                            }
                        }
                    }
                    catch (Exception)
                    {
                    }
                            // The downloadable link appears only when the archive was not found in
                            // staging and the latest release has a URL.
                            if (!string.IsNullOrEmpty(latestLibrary.url) && !found)
                            {
                                content += string.Format("<li style='display:inline;padding-left:5px;'><a title='{0}' href=\"http://vm_run_url.cmd?c={0}\">downloadable</a></li>", WebUtility.HtmlEncode(latestLibrary.url));
                        }
                }

                // The "More info" link needs both an author and a website.
                if (author != null && !string.IsNullOrEmpty(author))
                {
                    if (!string.IsNullOrEmpty(website))
                        content += string.Format("<li style='display:inline;padding-left:5px;'><a title='{0}' href=\"{0}\">More info</a></li>", WebUtility.HtmlEncode(website));
                }
                content += "</ul>";
                content += "<br/>";

                content += string.Format("<b>{0}</b>", WebUtility.HtmlEncode(libName));
                if (this != null && selected.isReadOnly())
                {
                    content += " Built-In ";
                }
                content += string.Format("<font color=\"{0}\">", cInactiveData);
                if (author != null && !string.IsNullOrEmpty(author))
                {
                    content += string.Format(" by <b>{0}</b>", WebUtility.HtmlEncode(author));
                }
                string v = selected.getParsedVersion();
                if (v == null)
                {
                    content += " Version unknown";
                }
                else
                {
                    content += " " + string.Format("Version <b>{0}</b>", WebUtility.HtmlEncode(v));
                }
                content += "</font>";
                if (installedLibrary != null)
                {
                    string ret = "";
                    string extraText = "";
                    string cInstalledFlag = "gray";
                    // Green when the selected release is both installed and latest. Red when the
                    // installed release is not the latest. Gray when the installed release is the
                    // latest but another release is selected.
                    if (selected == installedLibrary && selected == latestLibrary)
                        cInstalledFlag = "green";
                    else if (installedLibrary != latestLibrary)
                        cInstalledFlag = "red";

                    content += string.Format(" <strong><font color={0}>INSTALLED</font></strong>", cInstalledFlag);
                    // Names the installed version only when the user is looking at a different
                    // release.
                    if (installedLibrary != selected)
                    {
                        string rm = "";
                        if (installedLibrary.isReadOnly()) rm = "built-in ";
                        extraText = string.Format("{1} version {0} is installed", WebUtility.HtmlEncode(installedLibrary.getParsedVersion()), rm);
                    }

                    content += string.Format("<span style='padding-left:30px;font-style:italic;'>{0}</span>", extraText);
                }
                content += "<br/>";
                // Announces a newer version when the latest is neither selected nor installed, in
                // red if an older release is installed and gray otherwise.
                if (latestLibrary != selected && latestLibrary != installedLibrary)
                {
                    string cLibrary = "gray";
                    if (installedLibrary != null) cLibrary = "red";

                    string latest = string.Format("Version {0} is available", WebUtility.HtmlEncode(latestLibrary.getParsedVersion()));
                    content += string.Format("<span style='color:{1};font-style:italic;'>{0}</span>", latest, cLibrary);
                    content += "<br/>";
                }
                // The sentence is shown in bold, followed by the paragraph if it is not empty.
                if (reportIssues != null)
                {
                    content += string.Format("<b>{0}</b> ", WebUtility.HtmlEncode(reportIssues));
                    if (helpOnline != null && !string.IsNullOrEmpty(helpOnline)) content += string.Format("{0}", WebUtility.HtmlEncode(helpOnline));
                }
                // Shows the override note when the first-added release is read-only and the
                // installed release is not.
                if (releases.First.Value.isReadOnly() && !installedLibrary.isReadOnly())
                    content += string.Format("<br /><span style='color:gray;font-style:italic;'>note: currently installed release overrides the built-in IDE library</span>");

                content += "</body></html>";
                return content;
            }

        }
    }
}
