/*
 * Fills the root of the board package tree. redraw adds "All", "Installed" and "Available Updates"
 * children, then walks each release group the model returns after UI filtering. Under "All" it
 * adds a node named after the latest release, with one child per release version and that
 * release's boards below each version. Installed groups also get an entry under "Installed", and
 * one under "Available Updates" when the installed release is not the latest. Each step for a
 * group swallows its own exceptions, so one bad group does not stop the rest, and counts are
 * appended to the section captions at the end.
 */
namespace cc.arduino.contributions.packages.ui {
    using cc.arduino.contributions.packages;
    using System;
    using System.Collections.Generic;
    using System.Drawing;
    using System.Linq;
    using System.Windows.Forms;
    
    
    public class ContributionUIListItemRoot : ContributionUIListItemSectionBase {
        
        /// <summary>
        /// Section nodes are appended to any existing children. The Tag of each release node is an
        /// InstallableNodeArgs pairing the release to act on with its group.
        /// </summary>
        public override void redraw(ContributionManagerUI ui) {
            this.managerUI = ui;
            System.Windows.Forms.TreeNode nd = this;
            this.Text = "Boards Installer (Beta)";
            this.ToolTipText = "This list contains a list of downloable board installation packages managed by arduino.cc\r\n\r\nThe information panel when hovering this tree shows if a package (or version of a package) is available for download\r\nNames are shown in a lighter color if they are installed\r\nClick to automatically download (when required) and install or to uninstall\r\nDownloaded packages are stored in a staging area and remain after uninstall";
            System.Windows.Forms.TreeNode node = new System.Windows.Forms.TreeNode();
            node.Text = "All";
            node.ToolTipText = "All board packages displayed by platform";
            nd.Nodes.Add(node);
            System.Windows.Forms.TreeNode nodeInstalled = new System.Windows.Forms.TreeNode();
            nodeInstalled.Text = "Installed";
            nodeInstalled.ToolTipText = "Currently installed board packages. Click a package to uninstall packages that are not built into the ide.";
            nd.Nodes.Add(nodeInstalled);
            System.Windows.Forms.TreeNode nodeUpdates = new System.Windows.Forms.TreeNode();
            nodeUpdates.Text = "Available Updates";
            nodeUpdates.ToolTipText = "New releases for packages that are currently installed. Click a package to install it.";
            nd.Nodes.Add(nodeUpdates);
            // Groups with no installed release, each paired with its latest release.
            List<ui.InstallableNodeArgs> notinstalled = new List<ui.InstallableNodeArgs>();
            foreach (ContributionIndexTableModel.ContributedPlatformReleases pkg in this.getContribModel().getReleasesUIFiltered())
            {
                ContributedPlatform pInstalled, pLatest;
                pLatest = pkg.getLatest();
                System.Windows.Forms.TreeNode ndreleases = new System.Windows.Forms.TreeNode();
                // Only {0} is in the format string, so the caption is just the latest release's
                // name; the packager arguments do not appear.
                ndreleases.Text = string.Format("{0}", pLatest.Name, pkg.packager.Name, pkg.packager.Maintainer);
                // Replaced below by an InstallableNodeArgs in both branches.
                ndreleases.Tag = pkg;
                node.Nodes.Add(ndreleases);
                pInstalled = null;
                string toolTip = "";

                try
                {
                    // First throws when the installed list is empty, and the empty catch then
                    // leaves pInstalled null, which the rest of the loop reads as not installed.
                    // When the first installed release is read-only and more entries exist, the
                    // last entry in key order is used instead.
                    pInstalled = pkg.getInstalled().Values.First();
                    if (pInstalled.isReadOnly()
                    && pkg.getInstalled().Count > 1)
                    {
                        pInstalled = pkg.getInstalled().Values.Last();
                    }
                }
                catch
                {
                }


                // Example: installed 1.6.0 and latest 1.6.2 give the tooltip "<name> installed
                // version 1.6.0, latest version is 1.6.2". With nothing installed, the tag points
                // at the latest release instead.
                if (pInstalled != null)
                {
                    ndreleases.Tag = new InstallableNodeArgs(pInstalled, pkg);
                    ndreleases.ForeColor = System.Drawing.Color.Gray;
                    toolTip += "installed version " + pInstalled.getParsedVersion() + ", ";
                }
                else
                {
                    ndreleases.Tag = new InstallableNodeArgs(pLatest, pkg);
                }
                toolTip += "latest version is " + pLatest.getParsedVersion();
                ndreleases.ToolTipText = string.Format("{0} {1}", pLatest.Name, toolTip);


                //if is installed then add updates to the updates node
                try
                {
                    // An update entry appears only when some release is installed and that release
                    // is not equal to the latest; the entry's tag holds the latest release.
                    if ((pInstalled != null) &&
                        !pInstalled.Equals(pLatest))
                    {
                        ContributedPlatform ninstalled = pLatest;
                        System.Windows.Forms.TreeNode nnodeupdates = new System.Windows.Forms.TreeNode();
                        nnodeupdates.Tag = new InstallableNodeArgs(ninstalled, pkg);
                        // Both branches are empty, so {1} adds nothing to the caption.
                        string installedIndicator = ninstalled.isInstalled() ? "" : "";
                        string builtIndicator = ninstalled.isReadOnly() ? " built-in" : "";
                        // The caption reads "<name> built-in version <v> " for a read-only release
                        // and "<name> version <v> " otherwise.
                        nnodeupdates.Text = string.Format("{0}{2} version {3} {1}",
                                                          ninstalled.Name,
                                                          installedIndicator,
                                                          builtIndicator,
                                                          ninstalled.getParsedVersion()
                                                          );
                        if (ninstalled.isInstalled())
                            nnodeupdates.ForeColor = System.Drawing.Color.Gray;

                        string availableUpgrade = "";
                        if (!pLatest.Equals(pInstalled))
                            availableUpgrade = " is an available update for installed version " + pInstalled.getParsedVersion();

                        // The tooltip shows only arguments 0, 2 and 5, but the maintainer is still
                        // evaluated. An exception while building these arguments skips the Add
                        // below, so no update node is added for the group.
                        nnodeupdates.ToolTipText = string.Format("{0} {2} {5}",
                                                          ninstalled.Name,
                                                          installedIndicator,
                                                          builtIndicator,
                                                          ninstalled.getParsedVersion(),
                                                          ninstalled.getParentPackage().Maintainer,
                                                          availableUpgrade
                                                          );
                        nodeUpdates.Nodes.Add(nnodeupdates);
                    }
                }
                catch
                {
                }

                //installed material goes under Installed
                try
                {
                    SortedList<string, ContributedPlatform> installedkeys = pkg.getInstalled();
                    if (pInstalled != null)
                    {
                        // The Installed entry tags the release chosen above, not the latest.
                        ContributedPlatform ninstalled = pInstalled;
                        System.Windows.Forms.TreeNode nninstalled = new System.Windows.Forms.TreeNode();
                        string installedIndicator = ninstalled.isInstalled() ? "" : "";
                        if (ninstalled.isInstalled())
                            nninstalled.ForeColor = System.Drawing.Color.Gray;

                        string availableUpgrade = "";
                        if (!pLatest.Equals(ninstalled))
                            availableUpgrade = ". The latest version is " + pLatest.getParsedVersion();

                        nninstalled.Tag = new InstallableNodeArgs(ninstalled, pkg);

                        string builtIndicator = ninstalled.isReadOnly() ? " built-in" : "";
                        // Example: a non-built-in 1.6.0 with latest 1.6.2 gets the tooltip "<name>
                        // version 1.6.0 by <maintainer>. The latest version is 1.6.2. Click to
                        // uninstall". Built-in releases get no uninstall hint.
                        if (!ninstalled.isReadOnly())
                            availableUpgrade += ". Click to uninstall";
                        nninstalled.Text = string.Format("{0}{2} version {3}", ninstalled.Name, installedIndicator, builtIndicator, ninstalled.getParsedVersion());

                        nninstalled.ToolTipText = string.Format("{0}{2} version {3} by {4}{5}", ninstalled.Name, installedIndicator, builtIndicator, ninstalled.getParsedVersion(),
                                                                ninstalled.getParentPackage().Maintainer, availableUpgrade);
                        nodeInstalled.Nodes.Add(nninstalled);
                    }
                }
                catch
                {
                }

                try
                {
                    // Set when any release of the group is installed; a group with none goes to
                    // notinstalled with its latest release.
                    bool bInstalled = false;

                    // An exception here stops the walk for this group. The releases added so far
                    // stay, and the notinstalled check below is skipped.
                    foreach (ContributedPlatform plt in pkg.releases)
                    {
                        ContributedPlatform ncp = plt;
                        System.Windows.Forms.TreeNode nnd = new System.Windows.Forms.TreeNode();
                        // Overwritten on the next line, so the tag ends up as InstallableNodeArgs.
                        nnd.Tag = ncp;
                        nnd.Tag = new InstallableNodeArgs(ncp, pkg);
                        string installedIndicator = ncp.isInstalled() ? "" : "";
                        string builtIndicator = ncp.isReadOnly() ? "" : "";
                        // Only {3} is used, so the caption is "Version <v>".
                        nnd.Text = string.Format("Version {3}", ncp.Name, installedIndicator, builtIndicator, ncp.getParsedVersion());
                        if (ncp.isInstalled())
                            nnd.ForeColor = System.Drawing.Color.Gray;

                        string availableUpgrade = "";
                        if (!pLatest.Equals(ncp))
                            availableUpgrade = ". The latest version is " + pLatest.getParsedVersion();

                        nnd.ToolTipText = string.Format("{0}{2} version {3} {5}", ncp.Name, installedIndicator, builtIndicator, ncp.getParsedVersion(),
                                                        ncp.getParentPackage().Maintainer, availableUpgrade);
                        if (ncp.isInstalled())
                        {
                            bInstalled = true;
                        }
                        ndreleases.Nodes.Add(nnd);
                        // Boards hang under the version node, not under the group node.
                        showBoardNodesOfPackage(nnd, ncp);
                    }
                    if (!bInstalled)
                        notinstalled.Add(new InstallableNodeArgs(pLatest, pkg));
                }
                catch
                {
                }



            }


            // Builds a "Not Installed" node with one child per collected group. Each child's
            // caption is "<name> version <v>" and its tooltip starts with "Click to install or
            // upgrade ".
            if (notinstalled.Count > 0)
            {
                System.Windows.Forms.TreeNode ndnotinstalled = new System.Windows.Forms.TreeNode("Not Installed");
                ndnotinstalled.ToolTipText = "This is a list of board packages that are not installed on this computer.";
                foreach (ui.InstallableNodeArgs cp in notinstalled)
                {
                    ContributedPlatform pkg = cp.cp;
                    System.Windows.Forms.TreeNode nRelease = new System.Windows.Forms.TreeNode();
                    // The tag stays the bare platform only if the latest release reports itself
                    // installed; otherwise it is the InstallableNodeArgs.
                    nRelease.Tag = pkg;
                    if (!pkg.isInstalled())
                    nRelease.Tag = cp;
                    string installedIndicator = "Click to install or upgrade ";
                    string builtIndicator = pkg.isReadOnly() ? " built-in " : "";
                    nRelease.Text = string.Format("{0} version {3}", pkg.Name, installedIndicator, builtIndicator, pkg.getParsedVersion(), pkg.getParentPackage().Maintainer);
                    nRelease.ToolTipText = string.Format("{1}{0}{2} version {3}", pkg.Name, installedIndicator, builtIndicator, pkg.getParsedVersion(), pkg.getParentPackage().Maintainer);

                    ndnotinstalled.Nodes.Add(nRelease);
                }
            }

            // Counts are appended after all children exist, for example "Available Updates (2)";
            // empty sections still show "(0)".
            nodeInstalled.Expand();
            tmpSetTextWithItemCount(nodeInstalled);
            nodeUpdates.Expand();
            tmpSetTextWithItemCount(nodeUpdates);
            node.Expand();
            tmpSetTextWithItemCount(node);
            nd.Expand();
        }
        
        /// <summary>
        /// Adds one italic leaf per board of the release, using the list control's font. Any
        /// exception, for example from a null Boards list, ends the loop quietly and keeps the
        /// boards added so far.
        /// </summary>
        private void showBoardNodesOfPackage(System.Windows.Forms.TreeNode nd, cc.arduino.contributions.packages.ContributedPlatform cp) {
            try {
                Font f = new Font(this.managerUI.listUI.Font, FontStyle.Italic)                ;
                foreach (ContributedBoard brd in cp.Boards) {
                    TreeNode ndboard = new TreeNode(brd.Name);
                    ndboard.NodeFont = f;
                    ndboard.ToolTipText = brd.Name;
                   nd.Nodes.Add(ndboard);
                }
            }
            catch {}
        }
        
        /// <summary>
        /// Appends rather than replacing, so each call adds another count to the caption. Unlike
        /// SetTextWithItemCount, it shows zero counts too.
        /// </summary>
        private void tmpSetTextWithItemCount(TreeNode nd) {
            nd.Text += string.Format(" ({0})", nd.Nodes.Count);
        }
    }
}
