/*
 * Builds the library installer tree shown by the manager UI: a root node holding section nodes,
 * plus the section that lists installed libraries. The root's redraw stores the given manager UI,
 * creates each section, and calls that section's redraw with the same UI so it fills its own child
 * nodes. It then attaches the section and gives it an increasing sort number. The current keyword
 * filter decides how much of the tree opens. Each installed library becomes a gray node whose
 * tooltip explains what a click will do.
 */
using System;
using System.Drawing;
using System.Linq;
using static Visual.Micro.ContentAPI.contributions.libraries.ui.LibraryUIListItemRoot;

namespace Visual.Micro.ContentAPI.contributions.libraries.ui
{
    public class LibraryUIListItemRoot : LibraryUIListItemSectionBase
    {
        public override void redraw(LibraryManagerUI ui)
        {
            managerUI = ui;
            // Clearing first means repeated redraws rebuild the sections instead of appending
            // duplicates.
            Nodes.Clear();
            this.Text = "Library Installer";
            this.ToolTipText = "This list contains a combined list of all downloadable and all installed (discovered) libraries\r\n\r\nInfo panel when hovering each library shows if a library is available for download\r\nNames are shown in a lighter color if they are installed\r\nClick to automatically download (when required) and install or to uninstall\r\nDownloaded libraries are stored in a staging area and remain after uninstall";
            // Sections are numbered in creation order: Installed 1, New Releases 2, Arduino 3,
            // Authors 4, Maintainers 5, Categories 6, All Libraries 7.
            int sortInt = 1;
            {
                LibraryUIListItemSectionInstalled node = new LibraryUIListItemSectionInstalled();
                node.SortInt = sortInt;
                node.redraw(managerUI);
                // The first three sections are attached only when their redraw produced at least
                // one child, so an empty Installed list does not show up.
                if (node.Nodes.Count > 0) this.Nodes.Add(node);
            }// repeat
            sortInt++;
            {
                LibraryUIListItemSectionNewReleases node = new LibraryUIListItemSectionNewReleases();
                node.SortInt = sortInt;
                node.redraw(managerUI);
                if (node.Nodes.Count > 0) this.Nodes.Add(node);
            }// repeat
            sortInt++;
            {
                LibraryUIListItemSectionArduino node = new LibraryUIListItemSectionArduino();
                node.redraw(managerUI);
                if (node.Nodes.Count > 0) this.Nodes.Add(node);
                node.SortInt = sortInt;
            } // repeat
            sortInt++;
            {

                LibraryUIListItemSectionAuthors node = new LibraryUIListItemSectionAuthors();
                node.redraw(managerUI);
                // Authors, Maintainers, Categories and All Libraries are attached even when their
                // redraw adds no children.
                this.Nodes.Add(node);
                node.SortInt = sortInt;
            } // repeat
            sortInt++;
            {
                LibraryUIListItemSectionMaintainers node = new LibraryUIListItemSectionMaintainers();
                node.redraw(managerUI);
                this.Nodes.Add(node);
                node.SortInt = sortInt;
            } // repeat
            sortInt++;
            {

                LibraryUIListItemSectionCategories node = new LibraryUIListItemSectionCategories();
                this.Nodes.Add(node);
                node.redraw(managerUI);
                node.SortInt = sortInt;
            } // repeat
            sortInt++;
            {
                LibraryUIListItemSectionAllLibraries node = new LibraryUIListItemSectionAllLibraries();
                this.Nodes.Add(node);
                node.redraw(managerUI);
                node.SortInt = sortInt;// repeat
            }
            bool showAll = false;
            var filter = getContribModel().UIKeywordFilter;
            // The filter counts as active when it has entries, unless it is a single null or empty
            // string. For example, ["servo"] sets showAll, while [""] or an empty array does not.
            if (filter != null && filter.Length > 0 && !(filter.Length == 1 && String.IsNullOrEmpty(filter[0]))) showAll = true;
            if (showAll)
            {
                LibraryUIListItemSectionAllLibraries all = this.Nodes.OfType<LibraryUIListItemSectionAllLibraries>().FirstOrDefault();
                // Both branches then lower All Libraries from 7 to 0, which is below every other
                // section's number.
                if (all != null) all.SortInt = 0;
                all.Expand();
                LibraryUIListItemSectionCategories categories = this.Nodes.OfType<LibraryUIListItemSectionCategories>().FirstOrDefault();
                // With an active filter, every level of Categories is opened so the matches are
                // visible. Without one, only its first level opens.
                if (categories != null) categories.ExpandAll();
                this.Expand();
            }
            else
            {
                LibraryUIListItemSectionAllLibraries all = this.Nodes.OfType<LibraryUIListItemSectionAllLibraries>().FirstOrDefault();
                if (all != null) all.SortInt = 0;
                LibraryUIListItemSectionCategories categories = this.Nodes.OfType<LibraryUIListItemSectionCategories>().FirstOrDefault();
                if (categories != null) categories.Expand();
                this.Expand();
            }
        }
    }

    public class LibraryUIListItemSectionInstalled : LibraryUIListItemSectionBase
    {
        public override void redraw(LibraryManagerUI ui)
        {
            managerUI = ui;
            try
            {
                // Only releases that pass the UI filter are considered, and those without an
                // installed version are skipped.
                foreach (var release in getContribModel().getReleasesUIFiltered())
                {
                    // The inner catch reports a failure for one release and moves on to the next.
                    // The outer catch covers a failure while getting the filtered list itself.
                    try
                    {
                        ContributedLibrary installed = release.getInstalled();
                        if (installed != null)
                        {
                            ContributedLibrary compat = release.getLatest();
                            LibraryUIItemNode node = new LibraryUIItemNode();
                            node.LibraryReleaseForListItem = installed;
                            node.LibraryReleaseForInstaller = installed;
                            node.LibraryReleases = release;
                            // The tag pairs the installed version with its release group, so click
                            // handling can act on this exact version.
                            node.Tag = new InstallableNodeArgs(installed, release);
                            string installIndicator = installed.isInstalled() ? "" : "";
                            string builtinIndicator = installed.isReadOnly() ? " built-in" : "";
                            node.Text = $"{installed.LessVerboseNameForUI}{builtinIndicator} by {installed.AuthorForUISmall} {installIndicator}\r\n";
                            string actionInfo = "";
                            // A built-in version gets only a note. A user-installed version whose
                            // group's first entry is built-in offers to revert to it. Any other
                            // version offers to uninstall.
                            if (installed.isReadOnly()) actionInfo = "This is a built-in IDE library. ";
                            else if (!installed.isReadOnly() && release.releases.First.Value.isReadOnly()) actionInfo = "Click to revert to the built-in version";
                            else
                                actionInfo = "Click here to uninstall this library version. ";
                            // Installed names are drawn in gray, which is the lighter color the
                            // root tooltip describes.
                            node.ForeColor = System.Drawing.Color.Gray;
                            node.ToolTipText = $"{installed.name} version {installed.getParsedVersion()}. {actionInfo} ";
                            this.Nodes.Add(node);
                        }
                    }
                    catch (Exception ex)
                    {
                        this.HandleException("redraw release", ex);
                    }
                }
            }
            catch (Exception ex)
            {
                this.HandleException("redraw releases", ex);
            }
            SetTextWithItemCount("Installed", 2);
            // The section opens by itself only when it holds one to three libraries, so a long
            // list stays collapsed.
            if (Nodes.Count > 0 && Nodes.Count <= 3) Expand();
        }
    }
}
