/*
 * Shows a tree of board platforms and board-support index URLs, lets the user install or remove a
 * platform by clicking a label, and shows details of the hovered node in an HTML info panel.
 * initContributionManagerUI must run before the tree events fire: it stores the application and
 * the explorer and calls setIndexer, which builds the installer and the model that
 * drawContribModel renders. The explorer's dynamic PackagesInstalling counter is shared state.
 * onInstallPressed raises it around a background install, and drawContribModel, onRemovePressed
 * and the hover handler read it to show progress. When it drops back to zero after installs, they
 * set the SketchBase rescan and reload flags. Index refreshes go through setIndexer, then
 * installer.updateIndex, then either onIndexesUpdated or a redraw from the index already in
 * memory.
 */
using System;
using System.Windows.Forms;
using Visual.Micro.ContentAPI.contributions.ui;
using Visual.Micro.ContentAPI.contributions;
using System.Collections.Generic;
using System.Drawing;
using Visual.Micro.BoardSupport;
using System.Threading.Tasks;
using System.Threading;
using System.IO;
using Visual.Micro.TorneZaAPI;

namespace Visual.Micro.ContentAPI.contributions.packages.ui
{
    /// <summary>
    /// listUI, SearchTextBox, CheckForUpdatesButton, ShowStatus, mcuApp and microPlatformExplorer
    /// are not declared in this class, so they come from DownloadManagerUIBase.
    /// </summary>
    public class ContributionManagerUI : DownloadManagerUIBase
    {
        /// <summary>
        /// Built again on every drawContribModel call and always added as the last top-level node
        /// of listUI.
        /// </summary>
        private ContributionUIListItemRoot rootNode;
        /// <summary>
        /// Created lazily by getContribModel; setIndexer and onIndexesUpdated set it to null so the
        /// next access starts from an empty model.
        /// </summary>
        private ContributionIndexTableModel contribModel;
        /// <summary>
        /// Replaced whenever setIndexer gets a non-null indexer and in onIndexesUpdated;
        /// onInstallPressed, onRemovePressed and the check-for-updates path all use whichever
        /// instance is current.
        /// </summary>
        private ContributionInstaller installer;
        /// <summary>
        /// Taken from Parent during initContributionManagerUI and not read elsewhere in this class.
        /// </summary>
        public Control parent_ui;

        /// <summary>
        /// Remembers that an earlier pass saw PackagesInstalling above zero. The first later pass
        /// that sees zero clears it and sets the rescan and toolchain reload flags exactly once.
        /// </summary>
        private bool isInstallingPackages = false;

        /// <summary>
        /// Stores only the explorer; mcuApp stays unset until initContributionManagerUI runs.
        /// </summary>
        public ContributionManagerUI(dynamic _microPlatformExplorer)
            : base()
        {
            microPlatformExplorer = _microPlatformExplorer;
        }

        /// <summary>
        /// Must be called once the control is created and parented, because it captures Parent and
        /// wires the tree and button events.
        /// </summary>
        public void initContributionManagerUI(MCUApplication _mcuapp , dynamic _microPlatformExplorer)
        {
            mcuApp = _mcuapp;
            parent_ui = this.Parent;
            microPlatformExplorer = _microPlatformExplorer;
            // Lets pending window messages run before setIndexer, which may block while the index
            // is updated.
            Application.DoEvents();
           
            try
            {
                bool found = false;
                // Does not force a remote check. The found result is ignored here because the tree
                // is redrawn either way.
                setIndexer(_mcuapp.indexer, ref found);
                listUI.NodeMouseClick += new TreeNodeMouseClickEventHandler(listUI_NodeMouseClick);
                listUI.NodeMouseHover += new TreeNodeMouseHoverEventHandler(listUI_NodeHover);
                CheckForUpdatesButton.Visible = true;
                CheckForUpdatesButton.Click += new System.EventHandler(this.OnCheckForUpdatesClicked);
                // Fills the info panel with the package, platform and board summary from
                // infoAsHtml.
                showContributedInfoDetail(this.infoAsHtml());

            }
            catch (Exception e)
            {
                // Any failure in the setup above is shown as the full exception text, and the
                // handlers wired before the failure stay attached.
                MessageBox.Show(e.ToString());
            }
            try
            {
                // Kept in its own try so the panel height is still applied after a setup failure;
                // errors here are ignored.
                setInfoPanelHeight(120);
            }
            catch
            {
            }

        }

        /// <summary>
        /// Forces a remote index check. found is true only when the installer reports a changed
        /// index, and only then is the toolchain reload requested.
        /// </summary>
        public void OnCheckForUpdatesClicked (object sender, EventArgs e)
        {
            bool found = false;
            setIndexer(mcuApp.indexer, ref found, true);
            if (found)
            {
                SketchBase.ToolChainReloadRequired = true;
            }
            else
            {
                ShowStatus("No changes were found. BSP index files were up to date");
            }
        }

        /// <summary>
        /// Lazy accessor; any caller that nulls contribModel gets a fresh model on its next call.
        /// </summary>
        internal ContributionIndexTableModel getContribModel()
        {
            if (contribModel == null)
                contribModel = new ContributionIndexTableModel();
            return contribModel;
        }


        /// <summary>
        /// Removes one installed platform after the user confirms, then updates the status from the
        /// shared install counter.
        /// </summary>
        public void onRemovePressed(ContributedPlatform platformToRemove)
        {
            if (platformToRemove == null)
                return;
            // Read-only platforms are refused with a message and are never passed to the
            // installer.
            if (platformToRemove.isReadOnly())
            {
                MessageBox.Show("This is a built-in platform. Built-in platforms cannot be removed\r\n\r\nTips: As an alternative you can install a different release. If you already have a different release installed you can uninstall it to use this release.");
                return;
            }


            // Any answer other than Yes, including closing the dialog, cancels the removal.
            if (MessageBox.Show(String.Format("Removing this platform means you will no longer be able to use {0} boards of version {1}.\r\n\r\nAre you sure that you want to remove this platform?",
                platformToRemove.Name, platformToRemove.getParsedVersion()),
                "Remove platform. Are you sure?", MessageBoxButtons.YesNo) != DialogResult.Yes)
                return;
            ShowStatus(String.Format("Please wait. Un-installing version {1} of {0}", platformToRemove.Name, platformToRemove.getParsedVersion()));
            // Starts as an empty list, so when remove throws, the exception's message box is shown
            // and the code below still takes the redraw branch.
            List<string> errors = new List<string>();
            try
            {
                errors = installer.remove(platformToRemove);
            }
            catch (Exception e)
            {
                MessageBox.Show("Unable to remove the platform: " + e.Message);
            }
            finally
            {

            }
            // Only the first reported error is shown, both in the status bar and in a message box;
            // the tree is not redrawn in that case.
            if (errors != null && errors.Count > 0)
            {
                ShowStatus(errors[0]);
                MessageBox.Show(errors[0]);
            }
            else
            {
                redraw();
            }
            // Zero means no install is still running. If an earlier pass saw installs in progress,
            // the rescan and reload flags are raised now that they have finished.
            if (microPlatformExplorer.PackagesInstalling == 0)
            {
                ShowStatus("Ready");
                if (isInstallingPackages)
                {
                    isInstallingPackages = false;
                    SketchBase.MCUAppsSilentRescanRequired = true;
                    SketchBase.ToolChainReloadRequired = true;
                }
            }
            else
            {
                isInstallingPackages = true;
                ShowStatus(string.Format("Downloading or unpacking {0} package(s)",microPlatformExplorer.PackagesInstalling));
            }
        }

        /// <summary>
        /// Installs platformToInstall on a background task. If that succeeds, it removes
        /// platformToRemove when one is given and it is not read-only. oProgress goes straight to
        /// installer.install; the click handler passes the clicked tree node.
        /// </summary>
        public void onInstallPressed(ContributedPlatform platformToInstall, ContributedPlatform platformToRemove, dynamic oProgress)
        {
            List<string> errors = new List<string>();

            // The count shown is one more than the current value because the counter is raised
            // just below.
            if (microPlatformExplorer != null)
            {//multiple platforms can be installed at the same time. We don't want the background task to finish until all are done.
                ShowStatus(string.Format("Downloading or unpacking {0} package(s)", microPlatformExplorer.PackagesInstalling + 1));
            }
            else
            {
                ShowStatus(String.Format("Please wait. Installing version {1} of {0}", platformToInstall.Name, platformToInstall.getParsedVersion()));
            }
            try
            {
                {
                    // The explorer is dynamic, so the counter is read and written through a
                    // dynamic local.
                    dynamic _microPlatformExplorer = microPlatformExplorer;
                    _microPlatformExplorer.PackagesInstalling = microPlatformExplorer.PackagesInstalling + 1;

                    // Pluggable discovery is cleared before the install starts, when a discovery
                    // manager exists.
                    if (SketchBase.discoveryManagerAvailable)
                    {
                        SketchBase.discoveryManager.RemovePluggables();
                    }

                    // The installer runs on the thread pool. Its result is written to errors from
                    // that thread, and the loop below reads it.
                    Task installTask = Task.Run(() =>
                    {
                        errors = installer.install(platformToInstall, oProgress);
                    });

                    // Polls every 100 ms and calls DoEvents so the UI stays responsive. It stops
                    // when the task completes or faults, when errors becomes null (the install
                    // returned null), or when errors is non-empty. Because DoEvents runs here,
                    // another click can start a nested onInstallPressed on the UI thread, which is
                    // how PackagesInstalling can exceed one.
                    while (!installTask.IsCompleted && !installTask.IsFaulted && errors != null)
                    {
                        if (errors != null && errors.Count > 0)
                        {
                            break;
                        }
                        System.Windows.Forms.Application.DoEvents();
                        Thread.Sleep(100);
                    }

                    // A faulted task is turned into a one-item error list holding the innermost
                    // exception's message.
                    if (installTask.IsFaulted)
                    {
                        errors = new List<string> { installTask.Exception.GetBaseException().Message };
                    }

                    // A null result is treated as success. An empty list is neither success nor
                    // failure: no old release is removed and no error is shown.
                    if (errors == null)
                    {
                        //success install
                        if (platformToRemove != null && !platformToRemove.isReadOnly())
                        {
                            try
                            {
                                ShowStatus(String.Format("Removing previous version {0}", platformToRemove.getParsedVersion()));
                                installer.remove(platformToRemove);
                            }
                            catch (Exception e)
                            {
                                MessageBox.Show(String.Format("Unable to uninstall existing release: {0}\r\n\r\n{1}", platformToRemove.version, e.Message));
                            }
                        }
                    }
                }
            }
            catch (Exception e)
            {
                MessageBox.Show("Unable to install the new platform: " + e.Message);
            }
            finally
            {
                // Lowers the counter in finally so it is restored whether the install succeeded,
                // failed or threw after the increment.
                dynamic _microPlatformExplorer = microPlatformExplorer;
               _microPlatformExplorer.PackagesInstalling = microPlatformExplorer.PackagesInstalling - 1;
            }
            // Only the first error is shown. The tree is redrawn only when no other install is
            // still counted, so nested installs trigger a single redraw when the last one
            // finishes.
            if (errors != null && errors.Count > 0)
                MessageBox.Show(errors[0]);
            else
            {
                if (microPlatformExplorer.PackagesInstalling <= 0)
                    redraw();
            }
        }

        /// <summary>
        /// Shows the pending install count first, then the node details. The reload message comes
        /// last so it stays in the status bar while a reload is pending.
        /// </summary>
        private void listUI_NodeHover(object sender, TreeNodeMouseHoverEventArgs e)
        {
            if (microPlatformExplorer.PackagesInstalling != 0)
            {
                ShowStatus(string.Format("Downloading or unpacking {0} package(s)", microPlatformExplorer.PackagesInstalling));
            }
            // Returns early when this node is already the one shown, so repeated hover events do
            // not rebuild the panel.
            showContributedInfoDetail(e.Node);
            if (SketchBase.ToolChainReloadRequired)
            {
                ShowStatus("Please wait while the configuration is reloaded");
            }
        }
        /// <summary>
        /// Acts on tag type: InstallableNodeArgs installs or removes, ContributedPlatform removes,
        /// and BoardSupportUrlFound toggles the URL in AdditionalBoardSupportUrls.
        /// </summary>
        private void listUI_NodeMouseClick(object sender, TreeNodeMouseClickEventArgs e)
        {
            // Only clicks on the label text count; clicks on the expand glyph, indent or blank row
            // area are ignored.
            TreeViewHitTestInfo info = e.Node.TreeView.HitTest(e.Location);
            if (info.Location != TreeViewHitTestLocations.Label)
                return;
            if (e.Node.Tag is InstallableNodeArgs)
            {
                InstallableNodeArgs info_bits = (InstallableNodeArgs)e.Node.Tag;
                var platformToInstall = info_bits.cp;
                var rels = info_bits.cp_rels;
                if (!platformToInstall.isInstalled())
                {
                    if (MessageBox.Show(
                        String.Format("Install {0} boards?\r\n\r\nversion: {1}\r\nmaintainer: {2}\r\nwww: {3}",
                            platformToInstall.Name,
                             platformToInstall.getParsedVersion(),
                                 platformToInstall.getParentPackage().Maintainer,
                                platformToInstall.getParentPackage().WebsiteURL),
                            "Install Contoso boards",
                        MessageBoxButtons.OKCancel,
                        MessageBoxIcon.Question) == DialogResult.OK)
                    {
                        // Selects the clicked release in its release set. If a release is already
                        // installed, the first installed one is passed as the platform to replace.
                        rels.select(platformToInstall);
                        if (rels.getInstalled() != null && rels.getInstalled().Count > 0)
                            onInstallPressed(platformToInstall , rels.getInstalled().Values[0], e.Node);
                        else
                        {
                            //we know that the platform is not already installed so we dont need to pass this argument - it will just attempt to remove none installed platform.
                            onInstallPressed(platformToInstall , null, e.Node);
                        }
                    }
                    // Returns after the dialog whatever the answer, so a cancelled install does
                    // nothing else.
                    return;
                }
                else
                {
                    onRemovePressed(platformToInstall);
                }
            }
            else if (e.Node.Tag is ContributedPlatform)
            {
                var platformToInstall = (ContributedPlatform)e.Node.Tag;
                onRemovePressed(platformToInstall);
            }
            else if (e.Node.Tag is BoardSupportUrlFound)
            {
                var urlfound = (BoardSupportUrlFound)e.Node.Tag;
                // IndexOf is a case-sensitive substring test, so the URL counts as present if it
                // appears anywhere in the comma-separated list.
                if (mcuApp.AdditionalBoardSupportUrls.IndexOf(urlfound.Url) != -1)
                {
                    // Removing "b" from "a,b,c": the first Replace gives "a,c" and the second has
                    // nothing to do. Removing "c" from "a,b,c": the first Replace finds no "c,",
                    // the second gives "a,b," and Trim leaves "a,b".
                    mcuApp.AdditionalBoardSupportUrls = mcuApp.AdditionalBoardSupportUrls.Replace(urlfound.Url + ",", "");
                    mcuApp.AdditionalBoardSupportUrls = mcuApp.AdditionalBoardSupportUrls.Replace(urlfound.Url, "");
                    mcuApp.AdditionalBoardSupportUrls = mcuApp.AdditionalBoardSupportUrls.Trim(new[] { ',' });
                    // Black marks a URL that is no longer in the list, matching how
                    // drawContribModel colours nodes that are not added.
                    e.Node.ForeColor = Color.Black;
                    e.Node.ToolTipText = urlfound.Name + " - click to make this hardware available for installation and/or update notifications";
                    try
                    {
                        // Only for .json URLs: deletes the cached index named after the URL's last
                        // path segment in the indexer's index folder, together with its .sig and
                        // .sig.tmp files. Every failure is ignored, so the URL is removed from the
                        // list even if the files remain.
                        var cache_folder = mcuApp.indexer.indexFile.DirectoryName;
                        var cache_file = Path.GetFileName(urlfound.Url);
                        if (urlfound.Url.ToLower().EndsWith(".json"))
                        {
                            var fullName = Path.Combine(cache_folder, cache_file);
                            if (File.Exists(fullName))
                            {
                                File.Delete(fullName);
                                try
                                {
                                    File.Delete(fullName + ".sig.tmp");
                                }
                                catch
                                {
                                }
                                try
                                {
                                    File.Delete(fullName + ".sig");
                                }
                                catch
                                {
                                }
                            }
                        }
                    }
                    catch
                    {

                    }
                }
                else
                {
                    // A URL already in the boardsmanager.additional.urls setting (matched without
                    // regard to case) is left alone: it is not added again and the node keeps its
                    // look.
                    if (mcuApp.get("boardsmanager.additional.urls").ToLower().IndexOf(urlfound.Url.ToLower()) != -1)
                    {
                        return;
                    }

                    // A comma is added only when the list already has entries, so the list never
                    // starts with a separator.
                    if (!string.IsNullOrEmpty(mcuApp.AdditionalBoardSupportUrls))
                    {
                        mcuApp.AdditionalBoardSupportUrls += ",";
                    }
                    mcuApp.AdditionalBoardSupportUrls += urlfound.Url;
                    e.Node.ForeColor = Color.Gray;
                    e.Node.ToolTipText = urlfound.Name + " - available for installation";
                    try
                    {
                        // A separate installer downloads the new index at once, passing an empty
                        // name. A changed index requests a toolchain reload. Failures are ignored
                        // and the URL stays in the list.
                        ContributionInstaller ci = new ContributionInstaller(mcuApp.indexer);
                        string name = "";



                        var taskGetRemoteIndexFile = ci.CopyRemoteBoardIndexToLocal(urlfound.Url, name);
                        if (taskGetRemoteIndexFile.IndexHasChanged)
                        {
                            SketchBase.ToolChainReloadRequired = true;
                        }
                    }
                    catch
                    {

                    }
                }

            }

        }//listUI_NodeMouseClick()

        /// <summary>
        /// Refreshes the summary, tells the user to rescan or restart, then rebuilds the tree.
        /// </summary>
        public void redraw()
        {
            showContributedInfoDetail(this.infoAsHtml());
            ShowStatus("To apply changes to the current code editor, click the Rescan button or restart the IDE");
            drawContribModel();
        }
        /// <summary>
        /// Same as the three-argument form without forcing a remote check.
        /// </summary>
        public bool setIndexer(ContributionsIndexer indexer, ref bool indexChanged)
        {
            return setIndexer(indexer, ref indexChanged, false);
        }
        /// <summary>
        /// Always returns true, so callers rely on indexChanged. When the installer reports a
        /// changed index, onIndexesUpdated rebuilds everything and the method returns early.
        /// Otherwise, including after an exception, the tree is redrawn from the index already in
        /// memory and the wait cursor is reset.
        /// </summary>
        public bool setIndexer(ContributionsIndexer indexer, ref bool indexChanged, bool forceCheckForUpdates)
        {
            // Nulled first so both paths below start from a new model.
            contribModel = null;

            try
            {

                if (indexer != null)
                {
                    try
                    {
                        if (forceCheckForUpdates)
                            ShowStatus("Checking arduino.cc for updated contribution index");
                        installer = new ContributionInstaller(indexer);
                        Cursor.Current = System.Windows.Forms.Cursors.WaitCursor;
                        System.Windows.Forms.Application.DoEvents();
                        // indexChanged is passed by reference and set by the installer; any
                        // non-null message list is shown to the user.
                        List<string> message = installer.updateIndex(ref indexChanged, forceCheckForUpdates);
                        if (message != null)
                            ShowFinalListOfMessages(message, "Updating contribution index");
                        if (indexChanged)
                        {
                            onIndexesUpdated();
                            Cursor.Current = System.Windows.Forms.Cursors.Default;
                            return true;
                        }
                    }
                    catch
                    {
                    }
                    finally
                    {
                        System.Windows.Forms.Application.DoEvents();
                    }
                }

                {
                    //redraw index from memory
                    if (indexer != null)
                    {
                        try
                        {
                            getContribModel().setIndex(indexer.getIndex());
                        }
                        catch
                        {
                        }

                    }
                    try
                    {
                        drawContribModel();
                    }
                    catch
                    {

                    }
                    Cursor.Current = System.Windows.Forms.Cursors.Default;
                }
            }
            catch
            {
            }
            return true;
        }
        /// <summary>
        /// Updates the shared install status, then rebuilds the whole tree: an optional
        /// auto-discovery group first, the platform root last.
        /// </summary>
        override public void drawContribModel()
        {
            // Same handling as onRemovePressed: zero after a pass that saw pending installs raises
            // the rescan and reload flags and reports the packages as ready.
            if (microPlatformExplorer.PackagesInstalling == 0)
            {
                if (isInstallingPackages)
                {
                    SketchBase.MCUAppsSilentRescanRequired = true;
                    SketchBase.ToolChainReloadRequired = true;
                    isInstallingPackages = false;
                    ShowStatus("Packages are ready for use");
                }
            }
            else
            {
                isInstallingPackages = true;
                ShowStatus(string.Format("Downloading or unpacking {0} package(s)", microPlatformExplorer.PackagesInstalling));
            }


            // The platform model filters by space-separated keywords, for example "esp 32" becomes
            // ["esp", "32"].
            getContribModel().UIKeywordFilter = SearchTextBox.Text.ToLower().Split(" ".ToCharArray());
            // A new root is handed this panel so it can fill itself from the current model before
            // being added below.
            rootNode = new ContributionUIListItemRoot();
            rootNode.redraw(this);
            listUI.Nodes.Clear();

            // The auto-discovery group appears only when the board-support URL HTML has been
            // cached.
            if (MCUApplication._cacheBoardSupportUrlHtml != null)
            {
                var mainnode = new TreeNode();

                mainnode.Text = "Board Support Package Auto-Discovery";
                listUI.Nodes.Add(mainnode);
               var urlList=            BoardSupportUrlFinder.CreateFromHtml(MCUApplication._cacheBoardSupportUrlHtml);
                foreach (var urlfound in urlList.Values)
                {
                    // Unlike the keyword filter above, this matches the whole search text as one
                    // case-insensitive substring of the entry's Overview.
                    var incSearch = true;
                    if (SearchTextBox.Text != "")
                    {
                       if (urlfound.Overview.ToLower().IndexOf(SearchTextBox.Text.ToLower()) == -1)
                        {
                            incSearch = false;
                        }
                    }
                    if (!incSearch)
                    {
                        continue;
                    }
                    var temp = urlfound.Url;
                    try
                    {
                        // Fallback label is the last path segment, for example
                        // ".../package_x_index.json" gives "package_x_index.json"; a URL with no
                        // slash is used whole.
                        temp = urlfound.Url.Substring(urlfound.Url.LastIndexOf("/") + 1);
                    }catch
                    {
                    }
                    TreeNode node = new TreeNode();
                    // The "zzNotSet" marker or a blank name falls back to the file-name label;
                    // otherwise the "&amp;" entity in the name is turned back into "&".
                    if (urlfound.Name == "zzNotSet"  || string.IsNullOrEmpty(urlfound.Name.Trim()))
                    {
                        node.Text = temp;
                    }else
                    {
                        node.Text = urlfound.Name.Replace("&amp;", "&");
                    }
                    node.ToolTipText = node.Text;
                    // Grey marks a URL already in either list. Only the tooltip text says which
                    // list, because the click handler treats the two lists differently.
                    if (mcuApp.AdditionalBoardSupportUrls.IndexOf(urlfound.Url) != -1)
                    {
                        node.ForeColor = Color.Gray;
                        node.ToolTipText = node.ToolTipText + " - this Board Support Package  (index.json) is available for installation and update monitoring.";
                    }
                    else
                    {
                        if (mcuApp.get("boardsmanager.additional.urls").IndexOf(urlfound.Url) != -1)
                        {
                            node.ForeColor = Color.Gray;
                            node.ToolTipText = node.ToolTipText + " - this Board Support Package (index.json) has been made available for installation and update monitoring via the Arduino IDE. Contoso will check for updates and use this package. Removing this package must be done using Arduino IDE File>Preferences.";
                        }
                        else
                        {
                            node.ToolTipText = node.ToolTipText + " - click to make this Board Support Package (index.json) available for installation and/or update notifications.";
                        }
                    }

                    // The full URL always goes on its own tooltip line, whatever label was chosen.
                    node.ToolTipText = node.ToolTipText + "\r\n" + urlfound.Url;

                    node.Tag = urlfound;
                    mainnode.Nodes.Add(node);
                }
                // The count is taken after search filtering, so it shows only the entries listed.
                mainnode.Text = mainnode.Text + " (" + mainnode.Nodes.Count.ToString() + ")";
                mainnode.ToolTipText = "Packages can contain one or more hardware platforms.\r\nPress the Rescan button after making changes.\r\nAdd/remove packages (page_*_index.json) using this list or manually add .json urls using the 'Configure' button.\r\nNot all hardware in this list has been tested with Contoso.\r\nSome hardware will be designed for the very latest Arduino IDE and some for older IDE's.\r\nPlease read the appropriate wiki pages for each url.\r\nThis list comprises the Board Support urls that have been added to the officially verified arduino.cc unofficial boards support list:-\r\nhttps://github.com/arduino/Arduino/wiki/Unofficial-list-of-3rd-party-boards-support-urls\r\n\r\nnote: After a oackage has been discovered the first time, by removing from this list it is possible to stop discovery (auto update check) but for a package to remain installed.";

            }

            // Added after the auto-discovery group, so the platforms always appear below it.
            listUI.Nodes.Add(rootNode);


        }

        /// <summary>
        /// Builds the summary HTML: totals of packages, platforms and boards across every indexed
        /// package, the IDE version, and links to install from zip or open folders.
        /// </summary>
        public string infoAsHtml()
        {
            string str = "";
            try
            {
                String fontColor = "#000000";
                int packageCount = 0;
                int platformCount = 0;
                int boardCount = 0;
                try
                {
                    // Counts stay zero when there is no indexer. A failure part-way keeps whatever
                    // was counted before it.
                    if (mcuApp.indexer != null)
                    {
                        packageCount = mcuApp.indexer.getIndex().packages.Count;
                        foreach (ContributedPackage package in mcuApp.indexer.getIndex().packages)
                        {

                            // Boards are counted by unique name within each package and then
                            // summed across packages.
                            boardCount += package.getUniqueContributedBoardsListByName().Count;
                            platformCount += package.Platforms.Count;
                        }
                    }
                }
                catch
                {
                }
                str += string.Format("Found <b>{0}</b> packages containing <b>{1}</b> platforms and <b>{2}</b> boards", packageCount, platformCount, boardCount);
                str += string.Format("<font color=\"{0}\">", fontColor);
                str += string.Format(" for Ide Version <b>{0}</b>", mcuApp.getIdeVersionName());
                str += "</font>";
                str += "<ul style='margin-top: 3px;list-style-type: none;padding-left:10px;'>";
                // Each link carries its command or folder path in the c query parameter of a
                // pseudo-URL rather than pointing to a web page.
                str += string.Format("<li><a title='Manually install new hardware that is contained in a zip file. The new hardware will not appear in this list but will appear in the editor when selecting hardware for a sketch project.' href=\"http://vm.cmd?c={0}\">Install new hardware from zip</a></li>", "install-hardware-from-zip");
                str += string.Format("<li><a title='{0}' href=\"http://vm_run_url.cmd?c={0}\">View user hardware folder</a></li>", mcuApp.getSketchbookHardwarePath);
                str += string.Format("<li><a title='{0}' href=\"http://vm_run_url.cmd?c={0}\">View downloaded packages</a></li>", mcuApp.IdeDownloadedContributionsFolderName);
                str += string.Format("<li><a title='{0}' href=\"http://vm_run_url.cmd?c={0}\">View the current IDE folder</a></li>", mcuApp.IdePath);
                str += "</ul>";
            }
            catch
            {
            }
            // If building the string throws, whatever was built so far is returned, possibly an
            // empty string.
            return str;
        }

        /// <summary>
        /// Chooses HTML for the node by its tag. Installable entries select their release and use
        /// its own HTML, platforms get a plain text block, and discovered URLs show their Overview.
        /// Anything else, or an empty result, falls back to the summary from infoAsHtml.
        /// </summary>
        public void showContributedInfoDetail(TreeNode Node)
        {

            // Compares with the tag stored by the info panel so the same node is not rendered
            // twice in a row.
            if (getInfoDetailTag() is TreeNode)
                if (getInfoDetailTag().Equals(Node))
                    return;
            var html = "";
            if (Node.Tag is InstallableNodeArgs)
            {
                try
                {
                    InstallableNodeArgs info_bits = (InstallableNodeArgs)Node.Tag;
                    var platformToInstall = info_bits.cp;
                    var rels = info_bits.cp_rels;
                    // Selecting here changes the release set's current selection simply by
                    // hovering, the same way a click does.
                    rels.select(platformToInstall);
                    html = rels.infoAsHtml();
                }
                catch
                {


                }
            }
            else
            {
                try
                {
                    if (Node.Tag is ContributedPlatform)
                    {
                        var platformToInstall = (ContributedPlatform)Node.Tag;
                        html = string.Format("{0} boards?\r\n\r\nMaintainer\r\n\t{2}\r\nWww\r\n\t{3}\r\nVersion\r\n\t{4}\r\n\r\nBoards\r\n\t{5}",
                                      platformToInstall.Name,
                                      platformToInstall.getParsedVersion(),
                                      platformToInstall.getParentPackage().Maintainer,
                                      platformToInstall.getParentPackage().WebsiteURL,
                                      platformToInstall.toString(),
                                      platformToInstall.getBoardsListAsString(", "));
                    }
                    else if (Node.Tag is BoardSupportUrlFound)
                    {

                        var urlfound = (BoardSupportUrlFound)Node.Tag;
                        html = urlfound.Overview;
                    }
                }
                catch
                {

                }
            }
            // Errors above are swallowed and leave html empty, so the summary is shown instead.
            if (string.IsNullOrEmpty(html))
                html = this.infoAsHtml();
            showContributedInfoDetail(html);
            var tip = Node.ToolTipText;
            if (string.IsNullOrEmpty(tip))
                tip = Node.Text;
        }


        /// <summary>
        /// Runs after the index has changed. It reinitialises the application's packages (the
        /// returned list is ignored), builds a new installer and model from the application's
        /// indexer, and redraws. If the application reports global errors, they replace the summary
        /// in the info panel.
        /// </summary>
        private void onIndexesUpdated()
        {
            List<string> temp = null;
            temp = mcuApp.initPackages();
            ContributionsIndexer maker_index = mcuApp.indexer;

            if (maker_index != null)
            {
                installer = new ContributionInstaller(maker_index);

                try
                {
                    contribModel = null;
                    // contribModel is nulled just before so the index is loaded into a fresh
                    // model.
                    getContribModel().setIndex(maker_index.getIndex());

                }
                catch
                {
                }

            }
            try
            {
                this.drawContribModel();
            }
            catch
            {

            }
            try
            {
                // Errors are joined one per line and shown in the info panel instead of being
                // popped up.
                if (mcuApp.global_errors != null && mcuApp.global_errors.Count > 0)
                {
                    showContributedInfoDetail(string.Join("\r\n", mcuApp.global_errors));
                    return;
                }
            }
            catch { };
            return;
        }
    }
}
