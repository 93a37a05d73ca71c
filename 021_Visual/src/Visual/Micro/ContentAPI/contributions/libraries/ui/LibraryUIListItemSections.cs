/*
 * Fills the section nodes of the library manager tree. Each redraw first stores the ui in
 * managerUI, then walks getContribModel().getReleasesUIFiltered(), choosing one release per
 * library group (the latest, the installed one or the first). For each chosen release it builds a
 * LibraryUIItemNode that carries a release for the list, a release for the installer, the group,
 * and an InstallableNodeArgs tag. The node is added either straight under the section or under a
 * child node keyed by category, maintainer or author. A failure on one group goes to
 * HandleException and the loop moves on; a failure in the enumeration itself ends the loop. After
 * the loop, the section title is set from its node count.
 */
using System;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using Visual.Micro.ContentAPI.contributions.ui;

namespace Visual.Micro.ContentAPI.contributions.libraries.ui
{
    public class LibraryUIListItemSectionAllLibraries : LibraryUIListItemSectionBase
    {

        /// <summary>
        /// Adds one node per filtered library group, and marks groups that have an installed
        /// release in gray. Groups with more than one release get an expander and a release count
        /// in their text.
        /// </summary>
        public override void redraw(LibraryManagerUI ui)
        {
            managerUI = ui;

            try
            {

                foreach (LibrariesIndexTableModel.ContributedLibraryReleases cpr in getContribModel().getReleasesUIFiltered())
                {
                    try
                    {

                        ContributedLibrary clib = cpr.getLatest();

                        LibraryUIItemNode thisNode = new LibraryUIItemNode();
                        // The node joins the section before its properties are set, so an
                        // exception later in this iteration leaves a partly filled node in the
                        // tree.
                        Nodes.Add(thisNode);

                        thisNode.Text = String.Format("{0} by {1}", clib.LessVerboseNameForUI, clib.AuthorForUISmall);

                        if (cpr.getInstalled() != null)
                        {
                            // When the installed release is built-in and older than the latest
                            // one, the latest is selected so a click offers it for install. For
                            // example, built-in 1.0 with latest 1.2 selects 1.2. Otherwise the
                            // installed release stays selected.
                            if (cpr.getInstalled().isReadOnly() && !cpr.getInstalled().Equals(clib))
                                cpr.select(clib);
                            else
                                cpr.select(cpr.getInstalled());
                            thisNode.ForeColor = System.Drawing.Color.Gray;
                        }
                        else
                        {
                            cpr.select(clib);
                        }


                        // The selected release feeds both the list item and the installer, so here
                        // the context menu and an install act on the same release.
                        ContributedLibrary selected = cpr.getSelected();
                        thisNode.LibraryReleaseForListItem = selected; //used by context menu
                        thisNode.LibraryReleaseForInstaller = selected;
                        thisNode.LibraryReleases = cpr;

                        thisNode.Tag = new InstallableNodeArgs(selected, cpr);


                        // The first check sets the built-in-but-not-latest text. The chain that
                        // follows replaces it unless every one of its conditions fails, and only
                        // the installed, read-only, not-latest case reaches that point.
                        string thisNodeToolTip = "";
                        if (selected.isInstalled() && selected.isReadOnly() && !clib.Equals(selected))
                            thisNodeToolTip = "This is a built-in IDE library. Click to install the latest release if available. ";
                        if (selected.isInstalled() && selected.isReadOnly() && clib.Equals(selected))
                            thisNodeToolTip = "This is a built-in IDE library. It can not be removed.";
                        else if (!selected.isInstalled())
                            thisNodeToolTip = "Click here to install. ";
                        else if (selected.isInstalled() && !selected.isReadOnly())
                            thisNodeToolTip = "Click here to uninstall. ";
                        // Example: a group selecting release Servo 1.1.2 that is not installed
                        // gets "Servo version 1.1.2. Click here to install. ".
                        thisNode.ToolTipText = String.Format("{0} version {1}. {2}", selected.name, selected.getParsedVersion(), thisNodeToolTip);



                        // A group with zero or one release has nothing to expand into, so any
                        // child nodes are removed.
                        if (cpr.releases.Count <= 1)
                        {
                            thisNode.Nodes.Clear();
                        }
                        else
                        {
                            // The placeholder child only makes the TreeView draw an expander. The
                            // count is then appended, so five releases give text such as "Servo by
                            // X (5)".
                            thisNode.Nodes.Add("Loading");  //simple way to have the + and TreeNode expander to to the subnodes
                            thisNode.Text = thisNode.Text + " (" + cpr.releases.Count.ToString() + ")";

                        }
                    }

                    catch (Exception ex)
                    {
                        HandleException("redraw release", ex);
                    }

                }
            }
            catch (Exception ex)
            {
                HandleException("redraw releases", ex);
            }

            // Uses the count of direct child nodes, for example "All (120)" for 120 groups, rather
            // than SetTextWithItemCount.
            Text = String.Format("All ({0})", Nodes.Count.ToString());

        }


        /// <summary>
        /// Adds one sortable child under relNode for each release of cpr, in list order, and leaves
        /// any nodes already under relNode in place. relNode must already sit in a TreeView that
        /// has at least one root node, because non-installed releases borrow that root's text
        /// color.
        /// </summary>
        internal static void TreeAddLibraryReleasesNodes(LibrariesIndexTableModel.ContributedLibraryReleases cpr, LibraryUIItemNode relNode)
        {
            foreach (ContributedLibrary release in cpr.releases)
            {
                DownloadManagerUISortableTreeNode rel = new DownloadManagerUISortableTreeNode();
                // Gives the sorter comparer a number derived from the parsed version, which it
                // uses when the node's SortType is UseNumeric.
                rel.SortInt = VersionHelper.valueOf(release.getParsedVersion());
                rel.Tag = release;
                if (release.isInstalled())
                {
                    rel.ForeColor = System.Drawing.Color.Gray;
                }
                else
                {
                    rel.ForeColor = relNode.TreeView.Nodes[0].ForeColor;
                }

                // This replaces the plain release set as Tag a few lines above, so the stored
                // value is the release paired with its group.
                rel.Tag = new InstallableNodeArgs(release, cpr);



                string installed = release.isInstalled() ? "" : "";
                string read_only = release.isReadOnly() ? " built-in" : "";
                // Produces name, version, an optional " built-in" suffix and the author, followed
                // by a line break. For example, a read-only Servo 1.1.2 becomes "Servo 1.1.2
                // built-in by X " and then the line break.
                rel.Text = String.Format("{0} {3}{2} by {4} {1}\r\n", release.name, installed, read_only, release.getParsedVersion(), release.AuthorForUISmall, release.maintainer); 

                string toolTipText = "";
                // Only releases that are neither installed nor built-in are offered for install in
                // the tooltip.
                if (!release.isInstalled() && !release.isReadOnly())
                    toolTipText = "Click to install";

                rel.ToolTipText = String.Format("{0} version {1}. {2}", release.name, release.getParsedVersion(), toolTipText);

                relNode.Nodes.Add(rel);

            }
        }
    }

    public class LibraryUIListItemSectionNewReleases : LibraryUIListItemSectionBase
    {

        /// <summary>
        /// Lists only groups that have an installed release different from the latest one. Each
        /// node targets the latest release for both list and installer and is flagged as an update.
        /// </summary>
        public override void redraw(LibraryManagerUI ui)
        {
            managerUI = ui;

            try
            {

                foreach (LibrariesIndexTableModel.ContributedLibraryReleases cpr in getContribModel().getReleasesUIFiltered())
                {
                    try
                    {
                        ContributedLibrary installed = cpr.getInstalled();
                        ContributedLibrary clib = cpr.getLatest();
                        if (installed != null)
                        {
                            if (!installed.Equals(clib))
                            {
                                LibraryUIItemNode thisNode = new LibraryUIItemNode();
                                thisNode.LibraryReleaseForListItem = clib; //used by context menu
                                thisNode.LibraryReleaseForInstaller = clib;
                                thisNode.LibraryReleases = cpr;
                                thisNode.IsUpdateRelease = true;

                                thisNode.Tag = new InstallableNodeArgs(clib, cpr);


                                string duplicate = "";
                                // Example: installed 1.0 with latest 1.2 gives "The currently
                                // installed version of the Servo library is 1.0. Click here to
                                // install version 1.2".
                                thisNode.ToolTipText = String.Format("The currently installed version of the {0} library is {1}. Click here to install version {2}", cpr.name, installed.getParsedVersion(), clib.getParsedVersion());
                                string read_only = installed.isReadOnly() ? "" : "";
                                // The visible text is the short name and author only; the version
                                // appears in the tooltip.
                                thisNode.Text = String.Format("{0}{2} by {4} {1}", clib.LessVerboseNameForUI, duplicate, read_only, clib.getParsedVersion(), clib.AuthorForUISmall, clib.maintainer);

                                Nodes.Add(thisNode);
                            }

                        }
                       
                    }

                    catch (Exception ex)
                    {
                        HandleException("redraw release", ex);
                    }

                }
            }
            catch (Exception ex)
            {
                HandleException("redraw releases", ex);
            }

            SetTextWithItemCount("Available Updates");
            // A short update list of one to three entries is shown expanded. Four or more stay as
            // the base class leaves them.
            if (Nodes.Count > 0 && Nodes.Count <= 3) //if 3 nodes or fewer stay expanded otherwise collapse
                Expand();

        }

    }

    public class LibraryUIListItemSectionCategory : LibraryUIListItemSectionBase
    {

    }

    public class LibraryUIListItemSectionCategories : LibraryUIListItemSectionBase
    {

        /// <summary>
        /// Groups the latest release of each library under one child node per category and counts
        /// items per category as it goes.
        /// </summary>
        public override void redraw(LibraryManagerUI ui)
        {
            managerUI = ui;

            try
            {

                foreach (LibrariesIndexTableModel.ContributedLibraryReleases cpr in getContribModel().getReleasesUIFiltered())
                {
                    try
                    {
                        // Despite its name, this holds the latest release, not necessarily the
                        // installed one, and every node below uses it.
                        ContributedLibrary installed = cpr.getLatest();
                        if (installed != null)
                        {
                            LibraryUIItemNode thisNode = new LibraryUIItemNode();
                            thisNode.LibraryReleaseForListItem = installed; //used by context menu
                            thisNode.LibraryReleaseForInstaller = installed;
                            thisNode.LibraryReleases = cpr;

                            thisNode.Tag = new InstallableNodeArgs(installed, cpr);


                            string read_only = installed.isInstalled() ? "" : "";
                            string read_only2 = installed.isReadOnly() ? " built-in" : "";
                            thisNode.Text = String.Format("{0}{2} by {4} {1}", installed.LessVerboseNameForUI, read_only, read_only2, installed.getParsedVersion(), installed.AuthorForUISmall, installed.maintainer);
                            // The gray color follows the group's installed release, even when that
                            // is not the release this node shows.
                            if (cpr.getInstalled() != null)
                                thisNode.ForeColor = System.Drawing.Color.Gray;
                            string toolTipText = "";
                            if (!installed.isInstalled() && !installed.isReadOnly())
                                toolTipText = "Click to install";

                            thisNode.ToolTipText = String.Format("{0} version {1}. {2}", installed.name, installed.getParsedVersion(), toolTipText);

                            // Category nodes are found by their Name key. TreeNodeCollection key
                            // lookup ignores case, so "Display" and "display" share the node
                            // created by the first one seen.
                            if (!Nodes.ContainsKey(installed.getCategory()))
                            {
                                LibraryUIListItemSectionCategory category = new LibraryUIListItemSectionCategory();
                                category.Text = installed.getCategory();
                                category.Name = installed.getCategory();
                                Nodes.Add(category);
                            }

                            // The category title is rebuilt after every addition, so it stays
                            // current however many libraries join that category.
                            Nodes[installed.getCategory()].Nodes.Add(thisNode);
                            ((LibraryUIListItemSectionBase)Nodes[installed.getCategory()]).SetTextWithItemCount(installed.getCategory());

                        }

                    }

                    catch (Exception ex)
                    {
                        HandleException("redraw release", ex);
                    }
                }
                }
            catch (Exception ex)
            {
                HandleException("redraw releases", ex);
            }
            SetTextWithItemCount("Categories");

        }

    }

    /// <summary>
    /// Lists groups whose installed release is built-in, or whose first release is built-in when
    /// nothing is installed. The list item shows that release, while the tag and installer point at
    /// the latest release.
    /// </summary>
    public class LibraryUIListItemSectionBuiltIn : LibraryUIListItemSectionBase
    {
        public override void redraw(LibraryManagerUI ui)
        {
            managerUI = ui;

            try
            {

                foreach (LibrariesIndexTableModel.ContributedLibraryReleases cpr in getContribModel().getReleasesUIFiltered())
                {
                    try
                    {
                        ContributedLibrary clib;
                        ContributedLibrary installed = cpr.getInstalled();
                        // With nothing installed, the first release in the linked list is used. An
                        // empty list makes First null, and the resulting exception is caught
                        // below, skipping the group.
                        if (installed == null)
                            clib = cpr.releases.First.Value; //source release in this case
                        else
                            clib = installed;

                        if (clib != null)
                        {
                            if (clib.isReadOnly())
                            {
                                ContributedLibrary latest = cpr.getLatest();

                                LibraryUIItemNode thisNode = new LibraryUIItemNode();
                                thisNode.LibraryReleaseForListItem = clib; //used by context menu
                                thisNode.LibraryReleaseForInstaller = latest;
                                thisNode.LibraryReleases = cpr;

                                // The installer works from the tag, so a click installs the latest
                                // release rather than the built-in one shown.
                                thisNode.Tag = new InstallableNodeArgs(latest, cpr); //signal installer to use this release

                                string read_only = latest.isInstalled() ? "" : "";
                                string read_only2 = clib.isReadOnly() ? "" : "";
                                thisNode.Text = String.Format("{0}{2} by {4} {1}", clib.LessVerboseNameForUI, read_only, read_only2, clib.getParsedVersion(), clib.AuthorForUISmall, clib.maintainer);
                                if (latest.isInstalled())
                                    thisNode.ForeColor = System.Drawing.Color.Gray;

                                string clibToolTip = "";
                                // The built-in text appears only when the latest release is itself
                                // the installed built-in one. An uninstalled newer release instead
                                // produces an offer naming its version, for example "The latest
                                // version is 1.2, click here to install it.".
                                if (latest.isInstalled() && latest.isReadOnly() && latest.Equals(clib))
                                    clibToolTip = "This is a built-in IDE library.";
                                else if (!latest.isInstalled())
                                    clibToolTip = string.Format("The latest version is {0}, click here to install it.", latest.getParsedVersion());

                                thisNode.ToolTipText = String.Format("{0} version {1}. {2}", clib.name, clib.getParsedVersion(), clibToolTip);

                                Nodes.Add(thisNode);
                            }

                        }
                    }

                    catch (Exception ex)
                    {
                        HandleException("redraw release", ex);
                    }

                }
            }
            catch (Exception ex)
            {
                HandleException("redraw releases", ex);
            }
            SetTextWithItemCount("Built-in IDE libraries");
        }

    }
    /// <summary>
    /// Lists only libraries whose author, compared in lower case, is "arduino". Each node shows and
    /// installs the latest release.
    /// </summary>
    public class LibraryUIListItemSectionArduino : LibraryUIListItemSectionBase
    {
        public override void redraw(LibraryManagerUI ui)
        {
            managerUI = ui;

            try
            {

                foreach (LibrariesIndexTableModel.ContributedLibraryReleases cpr in getContribModel().getReleasesUIFiltered())
                {
                    try
                    {
                        ContributedLibrary clib = cpr.getLatest();

                        if (clib != null)
                        {

                            ContributedLibrary latest = cpr.getLatest();

                            // A null author throws here; the per-group catch reports it and the
                            // group is skipped.
                            if (clib.author.ToLower()  == "arduino")
                            {

                                if (clib.Equals(latest))
                                {

                                    LibraryUIItemNode thisNode = new LibraryUIItemNode();
                                    thisNode.LibraryReleaseForListItem = clib; //used by context menu
                                    thisNode.LibraryReleaseForInstaller = latest;
                                    thisNode.LibraryReleases = cpr;

                                    thisNode.Tag = new InstallableNodeArgs(latest, cpr);


                                    string read_only = clib.isInstalled() ? "" : "";
                                    string read_only2 = clib.isReadOnly() ? " built-in" : "";
                                    thisNode.Text = String.Format("{0}{2} by {4} {1}", clib.LessVerboseNameForUI, read_only, read_only2, clib.getParsedVersion(), clib.AuthorForUISmall, clib.maintainer);
                                    if (cpr.getInstalled() != null)
                                        thisNode.ForeColor = System.Drawing.Color.Gray;

                                    string clibToolTip = "";
                                    // A group counts as built-in when the latest release is
                                    // installed and is also the first release in the list, and
                                    // that first release is read-only.
                                    if (latest.isInstalled() && cpr.releases.First.Value.isReadOnly() && latest.Equals(cpr.releases.First.Value))
                                        clibToolTip = "This is a built-in IDE library";
                                    else if (!latest.isInstalled() )
                                        clibToolTip = string.Format("The latest version is {0}, click here to install it.", latest.getParsedVersion());

                                    thisNode.ToolTipText = String.Format("{0} version {1}. {2}", clib.name, clib.getParsedVersion(), clibToolTip);

                                    Nodes.Add(thisNode);
                                }

                            }
                        }

                    }

                    catch (Exception ex)
                    {
                        HandleException("redraw release", ex);
                    }

                }
            }
            catch (Exception ex)
            {
                HandleException("redraw releases", ex);
            }
            SetTextWithItemCount("Arduino");

        }

    }
    public class LibraryUIListItemSectionMaintainer : LibraryUIListItemSectionBase
    {

    }
    /// <summary>
    /// Groups the latest release of each library under one child node per maintainer, created on
    /// first sight and keyed by the maintainer string.
    /// </summary>
    public class LibraryUIListItemSectionMaintainers : LibraryUIListItemSectionBase
    {

        public override void redraw(LibraryManagerUI ui)
        {
            managerUI = ui;

            try
            {

                foreach (LibrariesIndexTableModel.ContributedLibraryReleases cpr in getContribModel().getReleasesUIFiltered())
                {
                    try
                    {
                        ContributedLibrary clib = cpr.getLatest();

                        if (clib != null)
                        {

                            ContributedLibrary latest = cpr.getLatest();

                                LibraryUIItemNode thisNode = new LibraryUIItemNode();
                                thisNode.LibraryReleaseForListItem = clib; //used by context menu
                                thisNode.LibraryReleaseForInstaller = clib;
                                thisNode.LibraryReleases = cpr;

                                thisNode.Tag = new InstallableNodeArgs(clib, cpr);


                                string read_only = clib.isInstalled() ? "" : "";
                                string read_only2 = clib.isReadOnly() ? " built-in" : "";
                                thisNode.Text = String.Format("{0}{2} by {4} {1}", clib.LessVerboseNameForUI, read_only, read_only2, clib.getParsedVersion(), clib.AuthorForUISmall, clib.maintainer);
                            if (cpr.getInstalled() != null)
                                thisNode.ForeColor = System.Drawing.Color.Gray;

                            string clibToolTip = "";
                                if (latest.isInstalled() && cpr.releases.First.Value.isReadOnly() && latest.Equals(cpr.releases.First.Value))
                                    clibToolTip = "This is a built-in IDE library";
                                else if (!latest.isInstalled())
                                    clibToolTip = string.Format("The latest version is {0}, click here to install it.", latest.getParsedVersion());

                                thisNode.ToolTipText = String.Format("{0} version {1}. {2}", clib.name, clib.getParsedVersion(), clibToolTip);

                                // If creating the maintainer node fails, the lookup below finds no
                                // node and throws, so the outer catch skips this library.
                                if (!Nodes.ContainsKey(clib.maintainer))
                                {
                                    try
                                    {
                                        LibraryUIListItemSectionMaintainer maintainer = new LibraryUIListItemSectionMaintainer();
                                        maintainer.Text = clib.maintainer;
                                        maintainer.ToolTipText = clib.maintainer;
                                        maintainer.Name = clib.maintainer;
                                        Nodes.Add(maintainer);
                                    }

                                    catch (Exception ex)
                                    {
                                        HandleException(string.Format("Adding maintainer: {0}", clib.maintainer), ex);
                                    }
                                }
                                Nodes[clib.maintainer].Nodes.Add(thisNode);
                                ((LibraryUIListItemSectionBase)Nodes[clib.maintainer]).SetTextWithItemCount(clib.maintainer);
                        }

                    }

                    catch (Exception ex)
                    {
                        HandleException("redraw release",ex);
                    }

                }
            }
            catch (Exception ex)
            {
                HandleException("redraw releases", ex);
            }
            SetTextWithItemCount("Maintainers");

            // The section is expanded only when exactly one maintainer group exists.
            if (Nodes.Count > 0 && Nodes.Count == 1) //if less than 2 nodes stay expanded otherwise collapse
                Expand();

        }

    }
    public class LibraryUIListItemSectionAuthor : LibraryUIListItemSectionBase
    {

    }

    /// <summary>
    /// Groups the latest release of each library under one child node per author. The group key is
    /// the full author string, while the group title uses AuthorForUISmall.
    /// </summary>
    public class LibraryUIListItemSectionAuthors : LibraryUIListItemSectionBase
    {

        public override void redraw(LibraryManagerUI ui)
        {
            managerUI = ui;

            try
            {

                foreach (LibrariesIndexTableModel.ContributedLibraryReleases cpr in getContribModel().getReleasesUIFiltered())
                {
                    try
                    {
                        ContributedLibrary clib = cpr.getLatest();
                        if (clib != null)
                        {

                            ContributedLibrary latest = cpr.getLatest();

                            LibraryUIItemNode thisNode = new LibraryUIItemNode();
                            thisNode.LibraryReleaseForListItem = clib; //used by context menu
                            thisNode.LibraryReleaseForInstaller = latest;
                            thisNode.LibraryReleases = cpr;

                            // Here the tag uses clib while the installer field uses latest. Both
                            // come from getLatest, so both name the same release.
                            thisNode.Tag = new InstallableNodeArgs(clib, cpr);


                            string read_only = clib.isInstalled() ? "" : "";
                            string read_only2 = clib.isReadOnly() ? " built-in" : "";
                            thisNode.Text = String.Format("{0}{2} version {3} by {4} {1}", clib.LessVerboseNameForUI, read_only, read_only2, clib.getParsedVersion(), clib.AuthorForUISmall, clib.maintainer);
                            if (cpr.getInstalled() != null)
                                thisNode.ForeColor = System.Drawing.Color.Gray;
                            else
                                thisNode.ForeColor = this.TreeView.Nodes[0].ForeColor;

                            string clibToolTip = "";
                            if (latest.isInstalled() && cpr.releases.First.Value.isReadOnly() && latest.Equals(cpr.releases.First.Value))
                                clibToolTip = "This is a built-in IDE library";
                            else if (!latest.isInstalled() && !latest.Equals(clib))
                                clibToolTip = string.Format("The latest version is {0}, click here to install it.", latest.getParsedVersion());

                            thisNode.ToolTipText = String.Format("{0} version {1}. {2}", clib.name, clib.getParsedVersion(), clibToolTip);

                            // The release object itself is changed, not only the node, so every
                            // later reader of clib.author sees "Unknown Author". This also gives
                            // empty authors a shared group key.
                            if (string.IsNullOrEmpty(clib.author))
                                clib.author = "Unknown Author";
                            if (!Nodes.ContainsKey(clib.author))
                            {
                                LibraryUIListItemSectionAuthor author = new LibraryUIListItemSectionAuthor();
                                author.ToolTipText = clib.author ?? "";
                                author.Name = clib.author ?? "";
                                Nodes.Add(author);
                            }

                            // The author node's Text is set only here, from AuthorForUISmall with
                            // the item count, and it is refreshed on every addition.
                            Nodes[clib.author].Nodes.Add(thisNode);
                            ((LibraryUIListItemSectionBase)Nodes[clib.author]).SetTextWithItemCount(clib.AuthorForUISmall);
                        }

                    }

                    catch (Exception ex)
                    {
                        HandleException("redraw release", ex);
                    }

                }
            }
            catch (Exception ex)
            {
                HandleException("redraw releases", ex);
            }
            SetTextWithItemCount("Authors");

            // As with maintainers, the section expands only when there is a single author group.
            if (Nodes.Count > 0 && Nodes.Count == 1) //if less than 2 nodes stay expanded otherwise collapse
                Expand();

        }
    }
}
