/*
 * Hosts the library manager panel, which loads a library index, shows it as a tree, and installs
 * or removes library releases when the user clicks tree labels. Setup first makes sure an index
 * file exists on disk, then parses it and asks the installer to refresh it from the publisher, and
 * finally rebuilds the table model and tree. The indexer, installer and model are shared fields.
 * setIndexer replaces the installer and discards the model, and drawContribModel recreates the
 * model lazily through getContribModel. Label clicks go through listUI_NodeMouseClick to
 * onInstallPressed or onRemovePressed, which call the installer. On success the handler recolours
 * nodes and sets static SketchBase flags asking for a rescan and toolchain reload.
 */
using Visual.Micro.TorneZaAPI;
using System;
using System.Collections.Generic;
using System.Collections.Concurrent;
using System.IO;
using System.Windows.Forms;
using Visual.Micro.Utils;
using Visual.Micro.ZipHelpers;
using Visual.Micro.ContentAPI.contributions.ui;

namespace Visual.Micro.ContentAPI.contributions.libraries.ui
{
    /// <summary>
    /// Built on DownloadManagerUIBase, which supplies listUI, the search box, the Check For Updates
    /// button, the status line and the info panel used throughout.
    /// </summary>
    public class LibraryManagerUI : DownloadManagerUIBase
    {
        /// <summary>
        /// Rebuilt on every drawContribModel call and added as the only top-level node of listUI.
        /// </summary>
        private LibraryUIListItemRoot rootNode;

        /// <summary>
        /// Created lazily by getContribModel. Setting it to null forces the next access to build a
        /// fresh model from the current indexer.
        /// </summary>
        private LibrariesIndexTableModel contribModel;
        /// <summary>
        /// Created only in setIndexer and onIndexesUpdated with a non-null indexer. Until then it
        /// stays null, and an install or remove call throws an exception, which the catch blocks
        /// there show in a message box.
        /// </summary>
        private LibraryInstaller installer;
        /// <summary>
        /// Captures Parent as it is when initLibraryManagerUI runs. Later re-parenting does not
        /// update it.
        /// </summary>
        public Control parent_ui;
        /// <summary>
        /// Replaced on every initIndexer call while the library manager is allowed, and mirrored
        /// onto mcuApp.librariesIndexer.
        /// </summary>
        private LibrariesIndexer librariesIndexer;

        /// <summary>
        /// Only stores the explorer reference. initLibraryManagerUI must run before the panel loads
        /// an index or reacts to clicks.
        /// </summary>
        public LibraryManagerUI(object _microPlatformExplorer)
        {
            this.microPlatformExplorer = _microPlatformExplorer;
        }

        /// <summary>
        /// Returns the same instance until the field is reset to null, which setIndexer and
        /// onIndexesUpdated do so that a rebuilt indexer gets a new model.
        /// </summary>
        internal LibrariesIndexTableModel getContribModel()
        {
            if (this.contribModel == null) this.contribModel = new LibrariesIndexTableModel();
            return contribModel;
        }

        /// <summary>
        /// The index is created first so that the model exists before infoAsHtml reads its release
        /// count for the initial summary.
        /// </summary>
        public void initLibraryManagerUI(MCUApplication _mcuapp, object _microPlatformExplorer)
        {
            this.microPlatformExplorer = _microPlatformExplorer;
            this.mcuApp = _mcuapp;
            this.parent_ui = this.Parent;
            try
            {
                // createIndex already catches and shows its own errors. This outer catch discards
                // anything that escapes it, so setup continues.
                createIndex();
            }
            catch
            {
            }
            try
            {
                // Removing a delegate that targets the same method and instance drops an earlier
                // subscription, so calling this method again does not fire the tree handlers twice
                // per event.
                this.listUI.NodeMouseClick -= new TreeNodeMouseClickEventHandler(listUI_NodeMouseClick);
                this.listUI.NodeMouseHover -= new TreeNodeMouseHoverEventHandler(listUI_NodeHover);
            }
            catch
            {
            }
            this.listUI.NodeMouseClick += new TreeNodeMouseClickEventHandler(listUI_NodeMouseClick);
            this.listUI.NodeMouseHover += new TreeNodeMouseHoverEventHandler(listUI_NodeHover);
            this.CheckForUpdatesButton.Visible = true;
            this.CheckForUpdatesButton.Click +=
                new EventHandler(this.OnCheckForUpdatesClicked);
            // Shows the summary HTML until a node is hovered.
            this.showContributedInfoDetail(this.infoAsHtml());

            try
            {
                // Sizing errors are ignored so that they do not stop the sorter from being
                // installed.
                this.setInfoPanelHeight(120);
            }
            catch
            {
            }

            // Assigning a comparer makes the TreeView sort its nodes with it, including nodes that
            // drawContribModel adds later.
            this.listUI.TreeViewNodeSorter = new LibraryManagerUIListSorterComparer();
        }

        /// <summary>
        /// Rebuilds the indexer from disk and runs a forced update check. Any failure is shown as
        /// the full exception text.
        /// </summary>
        private void OnCheckForUpdatesClicked(object sender, EventArgs e)
        {
            try
            {
                initIndexer();
                setIndexer(this.librariesIndexer, true);
            }
            catch (Exception d)
            {
                MessageBox.Show(d.ToString());
            }
        }

        /// <summary>
        /// Same sequence as the update button, but without forcing the check. It is used once
        /// during setup.
        /// </summary>
        private void createIndex()
        {
            try
            {
                initIndexer();
                setIndexer(this.librariesIndexer);
            }
            catch (Exception d)
            {
                MessageBox.Show(d.ToString());
            }
        }

        /// <summary>
        /// Does nothing when allowLibraryManager is false, leaving librariesIndexer as it was,
        /// possibly null, in which case setIndexer skips the installer and model. Every exception
        /// is swallowed, so a failure part way leaves a partly configured indexer.
        /// </summary>
        private void initIndexer()
        {
            try
            {
                if (this.mcuApp.allowLibraryManager)
                {
                    // The folder is created up front so that both the indexer and the extraction
                    // below have a target directory.
                    DirectoryInfo cfg_folder = new DirectoryInfo(this.mcuApp.IdeDownloadedContributionsFolderName);
                    if (!cfg_folder.Exists)
                    {
                        cfg_folder.Create();
                    }
                    this.librariesIndexer = new LibrariesIndexer(this.mcuApp, cfg_folder);
                    // Published on mcuApp so that getIndexer and other code reading the app see
                    // the same instance.
                    this.mcuApp.librariesIndexer = this.librariesIndexer;
                    FileInfo index_file = this.librariesIndexer.getIndexFile();
                    // The fallbacks run only when no index file exists yet. A bundled copy is
                    // tried first, then a minimal empty index.
                    if (!File.Exists(index_file.FullName))
                    {
                        // Looks for library_index.xz in the app's "dist" content folder and
                        // extracts it next to the expected index file.
                        FileInfo compressed_index = new FileInfo(mcuApp.getContentFolder("dist").FullName + Path.DirectorySeparatorChar + "library_index.xz");
                        if (compressed_index.Exists)
                        {
                            try
                            {
                                // Extraction failures are ignored. The existence check that
                                // follows decides whether the empty index is still needed.
                                MicroArchiver.Extract(compressed_index.FullName, index_file.DirectoryName);
                            }
                            catch
                            {
                            }
                        }
                        // Writing an empty libraries array gives parseIndex a valid document even
                        // when no bundled index was available.
                        if (!File.Exists(index_file.FullName))
                        {
                            try
                            {
                                StringWriter writer = new StringWriter();
                                writer.Write("{ \"libraries\" : [ ] }");
                                File.WriteAllText(index_file.FullName, writer.ToString());
                            }
                            catch (IOException)
                            {
                            }
                        }
                    }
                    // Parsing happens only after the file has been found, extracted or written. If
                    // the write above failed, the parse error is swallowed by the outer catch.
                    this.librariesIndexer.parseIndex();

                    // The sketchbook folder is set on its own and also included in the folder
                    // list, with the core libraries folder listed first.
                    this.librariesIndexer.setSketchbookLibrariesFolder(this.mcuApp.getSketchbookLibrariesFolder());
                    this.librariesIndexer.setLibrariesFolders(
                        new List<DirectoryInfo>(
                            new DirectoryInfo[]
                            {
                                this.mcuApp.getCoreLibrariesFolder(), this.mcuApp.getSketchbookLibrariesFolder()
                            }));
                }
            }
            catch
            {
            }
        }

        /// <summary>
        /// The guards run in order. Each failing one shows a message and returns before the
        /// installer is touched.
        /// </summary>
        public void onRemovePressed(ContributedLibrary lib)
        {
            if (lib == null) return;

            // Read-only libraries are built in. The user is pointed to installing another release
            // instead.
            if (lib.isReadOnly())
            {
                MessageBox.Show(
                    "This is a built-in library. Built-in libraries cannot be removed" + "\r\n\r\n" +
                    "Tip: As an alternative you can install a different release");
                return;
            }

            if (lib.mcuApp == null)
            {
                MessageBox.Show(string.Format("{0} is not intialized correctly. App assignment is missing.", lib.name),
                    "Unable to remove this library");
                return;
            }

            if (lib.getInstalledFolder() == null)
            {
                MessageBox.Show(string.Format("{0} is not installed", lib.name),
                    "Unable to remove this library");
                return;
            }

            // Case-insensitive prefix test on the full paths. For example, an installed folder
            // under "C:\Sketch\libraries" matches a sketchbook folder "c:\sketch\libraries",
            // because IndexOf returns 0.
            if (lib.getInstalledFolder().FullName.ToLower().IndexOf(this.mcuApp.getSketchbookLibrariesFolder().FullName
                    .ToLower()) != 0)
            {
                MessageBox.Show(string.Format("{0} is not located below the sketch book libraries folder", lib.name),
                    "Unable to remove this library");
                return;
            }

            // Any answer other than Yes cancels before the status line changes.
            if (MessageBox.Show($"Removing this library means sketch code that relies on this library will fail. \r\n\r\nAre you sure that you want to send this library to the recycle bin?",
                    "Remove library. Are you sure?", MessageBoxButtons.YesNo) != DialogResult.Yes) return;
            // The placeholders are swapped in the format string, so the version ({1}) is printed
            // before the name ({0}).
            ShowStatus(string.Format(
                "Please wait. Un-installing version {1} of {0}",
                lib.name,
                lib.getParsedVersion()));

            List<string> result = new List<string>();
            try
            {
                // Installer errors are reported in a message box, and execution continues to the
                // status update below.
                installer.remove(lib);
            }
            catch (Exception err)
            {
                MessageBox.Show("Unable to remove the library: " + err.Message);
            }
            finally
            {
            }

            if (result != null && result.Count > 0)
                MessageBox.Show(result[0]);
            else
            {
                this.redraw();
            }

            // Set whether or not the removal succeeded. The caller checks isInstalled afterwards
            // to decide whether to update the tree.
            ShowStatus("Library configuration changes ready for use");
        }

        /// <summary>
        /// platformToRemove is the currently installed release, or null when nothing of this
        /// library is installed. It is passed to the installer along with the release to install.
        /// </summary>
        public void onInstallPressed(ContributedLibrary platformToInstall, ContributedLibrary platformToRemove)
        {
            List<string> result = new List<string>();

            ShowStatus(string.Format(
                "Please wait. Installing version {1} of {0}",
                platformToInstall.name,
                platformToInstall.getParsedVersion()));

            try
            {
                // Installer errors are shown in a message box. The caller later checks isInstalled
                // to see whether the install took effect.
                installer.install(
                    platformToInstall, platformToRemove, false);
            }
            catch (Exception err)
            {
                MessageBox.Show("Unable to install the new library: " + err.Message);
            }
            finally
            {
            }

            if (result != null && result.Count > 0)
                MessageBox.Show(result[0]);
            else
            {
                this.redraw();
            }
            this.redraw();

            ShowStatus("Installed libraries are ready for use");
        }

        /// <summary>
        /// Each hover refreshes the info panel. While a reload flag set by an earlier install or
        /// removal is still raised, the status line reminds the user to wait.
        /// </summary>
        private void listUI_NodeHover(object sender, TreeNodeMouseHoverEventArgs e)
        {
            this.showContributedInfoDetail(e.Node);
            if (SketchBase.ToolChainReloadRequired)
                ShowStatus("Please wait while the configuration is reloaded");
        }

        /// <summary>
        /// Only clicks on a node's text act. Clicks elsewhere on the row fall through to the lazy
        /// release loading in the else branch.
        /// </summary>
        private void listUI_NodeMouseClick(object sender, TreeNodeMouseClickEventArgs e)
        {
            TreeViewHitTestInfo hitTest = e.Node.TreeView.HitTest(e.Location);
            if (hitTest.Location == TreeViewHitTestLocations.Label)
            {
                // Release nodes carry InstallableNodeArgs. When the release is not installed the
                // click installs it, and when it is installed the click removes it.
                if (e.Node.Tag is InstallableNodeArgs)
                {
                    InstallableNodeArgs installableNodeArgs = (InstallableNodeArgs) e.Node.Tag;
                    ContributedLibrary selected_cp = installableNodeArgs.cp;
                    LibrariesIndexTableModel.ContributedLibraryReleases cp_rels = installableNodeArgs.cp_rels;
                    // The installed release of the same library, or null. It drives the overwrite
                    // warning and is passed to onInstallPressed to be replaced.
                    ContributedLibrary installed = cp_rels.getInstalled();
                    if (!selected_cp.isInstalled())
                    {
                        // An empty url marks a release that is installed by hand and not tracked
                        // by this tool, so only its folder is reported.
                        if (string.IsNullOrEmpty(selected_cp.url))
                        {
                            MessageBox.Show(
                                string.Format(
                                    "This library version was installed manually and can not be managed using this tool.\r\n\r\nClick the 'view source' link in the information box and remove the folder using windows explorer\r\n\r\nLibrary: {0}\r\nLocation: {1}",
                                    selected_cp.name, selected_cp.getInstalledFolder().FullName),
                                "Library maintenance cancelled");
                        }
                        else
                        {
                            // Warns only when the installed copy is writable and has no url,
                            // because installing over it replaces sources the tool did not manage.
                            if (installed != null && !installed.isReadOnly() && String.IsNullOrEmpty(installed.url))
                            {
                                if (MessageBox.Show(
                                        string.Format(
                                            "The currently installed version of this library was installed manually.\r\nInstalling a new library release using this tool will overwrite the currently installed library version.\r\n\r\nContinue and overwrite the sources of library {0} library?",
                                            selected_cp.name),
                                        "Warning - Overwrite manually installed library?", MessageBoxButtons.OKCancel,
                                        MessageBoxIcon.Warning) != DialogResult.OK) return;
                            }

                            if (MessageBox.Show(
                                    string.Format(
                                        "Install {0} library?\r\n\r\nversion: {1}\r\nmaintainer: {2}\r\nwww: {3}",
                                        selected_cp.name, selected_cp.getParsedVersion(), selected_cp.maintainer, selected_cp.url),
                                    "Install Zentrix libraries", MessageBoxButtons.OKCancel,
                                    MessageBoxIcon.Question) == DialogResult.OK)
                            {
                                // The chosen release is selected in its release set before
                                // installing.
                                cp_rels.select(selected_cp);
                                if (installed != null)
                                    this.onInstallPressed(selected_cp, installed);
                                else
                                    this.onInstallPressed(selected_cp, null);
                                // The tree is changed only if the install took effect. A failed
                                // install leaves colours and flags untouched.
                                if (selected_cp.isInstalled())
                                {
                                    if (e.Node.Parent != null)
                                    {
                                        // Resets the colour of sibling releases of the same
                                        // library that are neither read-only nor installed. The
                                        // loop stops at the first tagged sibling with a different
                                        // name, so only the leading run of same-name siblings is
                                        // scanned.
                                        foreach (TreeNode parentNode in e.Node.Parent.Nodes)
                                        {
                                            if (parentNode.Tag != null && parentNode.Tag is InstallableNodeArgs)
                                            {
                                                InstallableNodeArgs installedcp_rels =
                                                    (InstallableNodeArgs) parentNode.Tag;
                                                if (selected_cp.name != installedcp_rels.cp.name)
                                                {
                                                    break;
                                                }

                                                if (!installedcp_rels.cp.isReadOnly() &&
                                                    !installedcp_rels.cp.isInstalled())
                                                    parentNode.ForeColor = System.Drawing.Color.Black;
                                            }
                                        }
                                    }

                                    // Gray marks the installed release. The static flags let other
                                    // code know that the apps need a silent rescan and the
                                    // toolchain a reload.
                                    e.Node.ForeColor = System.Drawing.Color.Gray;
                                    SketchBase.MCUAppsSilentRescanRequired = true;
                                    SketchBase.ToolChainReloadRequired = true;
                                }
                            }
                        }
                    }
                    else
                    {
                        if (string.IsNullOrEmpty(selected_cp.url))
                        {
                            MessageBox.Show(
                                string.Format(
                                    "This library version was installed manually and can not be removed using this tool.\r\n\r\nClick the 'view source' link in the information box and remove the folder using windows explorer\r\n\r\nLibrary: {0}\r\nLocation: {1}",
                                    selected_cp.name, selected_cp.getInstalledFolder().FullName),
                                "Library maintenance cancelled");
                        }
                        else
                        {
                            // Removal happens first, then the release state is checked again to
                            // see whether it really went away before the node and flags are
                            // updated.
                            this.onRemovePressed(selected_cp);
                            if (!selected_cp.isReadOnly() && !selected_cp.isInstalled())
                            {
                                e.Node.ForeColor = System.Drawing.Color.Black;
                                SketchBase.MCUAppsSilentRescanRequired = true;
                                SketchBase.ToolChainReloadRequired = true;
                            }
                        }
                    }
                }
                else if (e.Node.Tag is ContributedLibrary)
                {
                    // Nodes tagged with a library directly support only removal. Clicking an
                    // uninstalled one does nothing.
                    ContributedLibrary library = (ContributedLibrary) e.Node.Tag;
                    if (library.isInstalled())
                    {
                        if (string.IsNullOrEmpty(library.url))
                        {
                            MessageBox.Show(
                                string.Format(
                                    "This library version was installed manually and can not be removed using this tool.\r\n\r\nClick the 'view source' link in the information box and remove the folder using windows explorer\r\n\r\nLibrary: {0}\r\nLocation: {1}",
                                    library.name, library.getInstalledFolder().FullName),
                                "Library maintenance cancelled");
                        }
                        else
                        {
                            // This runs while library is still installed, so the condition is false
                            // here and the colour is left unchanged.
                            if (!library.isReadOnly() && !library.isInstalled()) e.Node.ForeColor = System.Drawing.Color.Black;
                            this.onRemovePressed(library);
                        }
                    }
                }
                else
                {
                    // Level 0 is the root, so only nested group nodes toggle on a label click.
                    if (e.Node.Level > 0)
                    {
                        if (e.Node.IsExpanded)
                            e.Node.Collapse();
                        else
                            e.Node.Expand();
                    }
                }
            }
            else
            {
                try
                {
                    // Release nodes are filled in lazily. A node with at most one child and a tag
                    // has its children cleared and rebuilt from its release set.
                    if (e.Node.Nodes.Count <= 1 && e.Node.Tag != null)
                    {
                        e.Node.Nodes.Clear();
                        InstallableNodeArgs installableNodeArgs = (InstallableNodeArgs) e.Node.Tag;
                        ContributedLibrary selected_cp = installableNodeArgs.cp;
                        LibrariesIndexTableModel.ContributedLibraryReleases cp_rels = installableNodeArgs.cp_rels;
                        // Assumes the clicked node is a LibraryUIItemNode. A failed cast, or a tag
                        // that is not InstallableNodeArgs, is swallowed by the catch below.
                        LibraryUIListItemSectionAllLibraries.TreeAddLibraryReleasesNodes(cp_rels,
                            (LibraryUIItemNode) e.Node);
                    }
                }
                catch
                {
                }
            }
        }

        private void redraw()
        {
        }

        /// <summary>
        /// Rebuilds the installer and model from the current indexer, then redraws the tree. Each
        /// stage's errors are swallowed independently.
        /// </summary>
        private void onIndexesUpdated()
        {
            if (this.librariesIndexer != null)
            {
                this.installer = new LibraryInstaller(this.librariesIndexer);
                try
                {
                    this.contribModel = null;
                    getContribModel().setIndexer(this.librariesIndexer);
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
        }

        /// <summary>
        /// Same as the two-argument form with a non-forced update check.
        /// </summary>
        public void setIndexer(LibrariesIndexer indexer)
        {
            setIndexer(indexer, false);
        }

        public void setIndexer(LibrariesIndexer indexer, bool forceCheckForUpdates)
        {
            // Discarded first, so every path below ends with a model built from the latest
            // indexer.
            this.contribModel = null; // force a new model
            if (indexer != null)
            {
                try
                {
                    this.installer = new LibraryInstaller(indexer);
                    bool indexFileUpdated = false;
                    try
                    {
                        ShowStatus("Checking IDE publisher's repository for an updated library index");
                        List<string> warnings = null;
                        // The installer reports through the ref flag whether it downloaded a newer
                        // index file. Any warnings are shown in a single list.
                        warnings = this.installer.updateIndex(ref indexFileUpdated, forceCheckForUpdates);
                        if (warnings != null)
                            ShowFinalListOfMessages(warnings, "Downloading updated library index");
                        // After a download, the indexer is rebuilt from the new file. The nested
                        // call runs a non-forced check with this new indexer (the field, not the
                        // parameter), and then onIndexesUpdated rebuilds the installer and model
                        // and redraws before returning.
                        if (indexFileUpdated)
                        {
                            indexFileUpdated = false;
                            initIndexer();
                            setIndexer(librariesIndexer);
                            onIndexesUpdated();
                            return;
                        }
                    }
                    catch (Exception err)
                    {
                        // A failed download is only reported on the status line. The method goes
                        // on to build the model from the index already on disk.
                        ShowStatus("Library index download failed. " + err.ToString());
                    }
                }
                catch
                {
                }
            }

            if (indexer != null)
            {
                try
                {
                    // Model failures are wrapped and rethrown. createIndex and the update button
                    // handler show them in a message box.
                    getContribModel().setIndexer(indexer);
                }
                catch (Exception err)
                {
                    throw new Exception("Unable to set library indexer: " + err.Message, err);
                }
            }

            try
            {
                // Drawing failures are swallowed, leaving the previous tree in place.
                drawContribModel();
            }
            catch
            {
            }
        }

        /// <summary>
        /// Rebuilds the whole tree from the model using the current search text as a keyword
        /// filter.
        /// </summary>
        public override void drawContribModel()
        {
            ShowStatus("Click Rescan after installing or removing libraries");
            // The filter is lowercased and split on spaces. For example, "Servo Motor" becomes
            // ["servo", "motor"], and two spaces in a row produce an empty entry between the
            // words.
            getContribModel().UIKeywordFilter = SearchTextBox.Text.ToLower().Split(" ".ToCharArray());

            this.rootNode = new LibraryUIListItemRoot();
            // The new root fills itself from this panel before it replaces the old tree, so the
            // list is cleared only once the new nodes are ready.
            this.rootNode.redraw(this);
            listUI.Nodes.Clear();
            listUI.Nodes.Add(this.rootNode);
        }

        /// <summary>
        /// Builds the summary HTML: the number of libraries in the model, the IDE version name, and
        /// three links whose c query parameter carries either a command name or a folder path for
        /// the info panel to act on.
        /// </summary>
        public string infoAsHtml()
        {
            string linkColorStr = "#000000";
            string DescriptionInfoStr = ("");
            DescriptionInfoStr +=
                string.Format("<b>{0}</b>{1}", getContribModel().getReleases().Count.ToString(),
                    " libraries found");
            // The format string has no placeholders, so this only opens a font tag in the link
            // colour.
            DescriptionInfoStr += string.Format($"<font color=\"{linkColorStr}\">");
            DescriptionInfoStr += (
                string.Format(" for IDE version <b>{0}</b>", this.mcuApp.getIdeVersionName()));
            DescriptionInfoStr += ("</font>");
            DescriptionInfoStr +=
                ("<ul style='margin-top: 3px;list-style-type: none;padding-left:10px;'>");
            DescriptionInfoStr += (string.Format(
                $"<li><a title='Manually install a sketch library that is contained in a zip file' href=\"http://vm.cmd?c={"install-lib-from-zip"}\">Install a library from a zip</a></li>"));
            DescriptionInfoStr += (string.Format(
                "<li><a title='{0}' href=\"http://vm_run_url.cmd?c={0}\">View the user libraries folder</a></li>",
                this.mcuApp.getSketchbookLibrariesFolder().FullName));
            DescriptionInfoStr += (string.Format(
                "<li><a  title='{0}' href=\"http://vm_run_url.cmd?c={0}\">View the current IDE folder</a></li>",
                this.mcuApp.IdePath));
            DescriptionInfoStr += ("</ul>");

            return DescriptionInfoStr;
        }

        /// <summary>
        /// Skips the update when this node is already the one shown. Otherwise it shows the node's
        /// HTML, or the panel summary when the node has none or building it fails.
        /// </summary>
        public void showContributedInfoDetail(TreeNode Node)
        {
            if (getInfoDetailTag() is TreeNode)
                if (getInfoDetailTag().Equals(Node))
                    return;

            string DescriptionInfoStr = "";

            if (Node.Tag is InstallableNodeArgs)
            {
                try
                {
                    InstallableNodeArgs installableNodeArgs = (InstallableNodeArgs) Node.Tag;
                    ContributedLibrary selected_cp = installableNodeArgs.cp;
                    LibrariesIndexTableModel.ContributedLibraryReleases cp_rels = installableNodeArgs.cp_rels;
                    // Selecting the hovered release in its release set makes the set's HTML
                    // describe that release, so hovering also changes the selection.
                    cp_rels.select(selected_cp);
                    DescriptionInfoStr = cp_rels.infoAsHtml();
                }
                catch
                {
                }
            }
            else
            {
                try
                {
                    if (Node.Tag is ContributedLibrary)
                    {
                        ContributedLibrary info = (ContributedLibrary) Node.Tag;
                        DescriptionInfoStr = info.infoAsHtml();
                    }
                }
                catch
                {
                }
            }

            // Group nodes and nodes whose HTML came back empty fall back to the panel summary.
            if (string.IsNullOrEmpty(DescriptionInfoStr))
                DescriptionInfoStr = this.infoAsHtml();

            this.showContributedInfoDetail(DescriptionInfoStr);

            string ToolTipStr = (Node.ToolTipText);
            if (string.IsNullOrEmpty(ToolTipStr))
                ToolTipStr = Node.Text;
        }

        /// <summary>
        /// Reads the app's indexer, which initIndexer sets together with the field. It returns
        /// whatever the app holds, which is null until initIndexer has built one.
        /// </summary>
        public LibrariesIndexer getIndexer()
        {
            return this.mcuApp.librariesIndexer;
        }

        /// <summary>
        /// Accepts only file drops, and shows them as a copy operation.
        /// </summary>
        private void LibraryManagerUI_DragEnter(object sender, DragEventArgs e)
        {
            if (e.Data.GetDataPresent(DataFormats.FileDrop))
            {
                e.Effect = DragDropEffects.Copy;
            }
            else
            {
                e.Effect = DragDropEffects.None;
            }
        }

        /// <summary>
        /// For each dropped path that is an existing file, reads the whole file as text and shows
        /// it in a message box. Directories fail File.Exists and are skipped.
        /// </summary>
        private void LibraryManagerUI_DragDrop(object sender, DragEventArgs e)
        {
            if (e.Data.GetDataPresent(DataFormats.FileDrop))
            {
                string[] paths = (string[]) e.Data.GetData(DataFormats.FileDrop);
                foreach (string path in paths)
                {
                    if (File.Exists(path))
                    {
                        using (TextReader tr = new StreamReader(path))
                        {
                            MessageBox.Show(tr.ReadToEnd());
                        }
                    }
                }
            }
        }
    }
}
