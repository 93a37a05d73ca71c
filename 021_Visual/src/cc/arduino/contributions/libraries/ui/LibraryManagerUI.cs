/*
 * Drives the library manager panel: it builds a libraries indexer from the application's folders,
 * refreshes the index, and shows the releases as a tree whose nodes install or remove libraries
 * when their label is clicked. initLibraryManagerUI must run first, because it stores the
 * application object, builds the indexer through createIndex and wires the tree's click, hover and
 * sort handlers. setIndexer creates the installer and asks it to update the index, and when the
 * index changed it rebuilds the indexer and starts again. It then hands the indexer to a newly
 * created table model and redraws the tree. Hovering a node fills the info panel with HTML for
 * that release, with a summary of all libraries used as the fallback.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;
using System.Drawing;
using System.Windows.Forms;
using System.Collections;

using processing.app;
using ResizingUI;
using cc.arduino.contributions.libraries;
using cc.arduino.contributions.packages;

namespace cc.arduino.contributions.libraries.ui {
    public class LibraryManagerUI : cc.arduino.contributions.ui.DownloadManagerUIBase {

        /// <summary>
        /// Root of the tree, replaced on every drawContribModel call so the tree is rebuilt from
        /// the model each time.
        /// </summary>
        LibraryUIListItemRoot rootNode;
        /// <summary>
        /// Table model created on demand by getContribModel. Setting it to null forces a new model
        /// on the next access, which is how a changed indexer takes effect.
        /// </summary>
        LibrariesIndexTableModel contribModel;

        /// <summary>
        /// Created from the indexer in setIndexer and onIndexesUpdated; the install and remove
        /// paths call into it.
        /// </summary>
        LibraryInstaller installer;
        public Control parent_ui;
        LibrariesIndexer librariesIndexer;

        /// <summary>
        /// Returns the cached model, creating an empty one on first use or after the field was
        /// reset to null.
        /// </summary>
        internal LibrariesIndexTableModel getContribModel() {
            if (contribModel == null)
                contribModel = new LibrariesIndexTableModel();

            return contribModel;
        }

        /// <summary>
        /// Must be called before any handler runs, since mcuApp is set here and used throughout.
        /// createIndex runs before the tree handlers are attached so that the first tree draw
        /// already has an indexer.
        /// </summary>
        public void initLibraryManagerUI(MCUApplication _mcuapp) {

            mcuApp = _mcuapp;

            parent_ui = this.Parent;
            createIndex();

            this.setInfoPanelHeight(240);

            this.listUI.NodeMouseClick += new TreeNodeMouseClickEventHandler(listUI_NodeMouseClick);
            this.listUI.NodeMouseHover += new TreeNodeMouseHoverEventHandler(listUI_NodeHover);
            // Tree nodes are ordered by this comparer instead of by their label text.
            this.listUI.TreeViewNodeSorter = new LibraryManagerUIListSorterComparer() as IComparer;

            // Shows the summary HTML before any node has been hovered.
            showContributedInfoDetail(infoAsHtml());
        }
        /// <summary>
        /// Any exception from building or refreshing the indexer is shown in a message box instead
        /// of escaping from initialisation.
        /// </summary>
        private void createIndex() {
            try {
                initIndexer();
                setIndexer(librariesIndexer);
            }
            catch (Exception e) {
                MessageBox.Show(e.ToString());
            }
        }

        /// <summary>
        /// Builds the indexer only when the application allows the library manager; otherwise
        /// librariesIndexer keeps its previous value. Every failure inside is swallowed, so callers
        /// must cope with a null indexer.
        /// </summary>
        private void initIndexer() {
            try {
                if (mcuApp.allowLibraryManager) {

                    // The download folder is created if missing, because the indexer is rooted
                    // there.
                    DirectoryInfo userDownloadedContribuitonsFolder = new DirectoryInfo(mcuApp.IdeDownloadedContributionsFolderName);
                    if (!userDownloadedContribuitonsFolder.Exists) {
                        userDownloadedContribuitonsFolder.Create();
                    }

                    librariesIndexer = new LibrariesIndexer(mcuApp, userDownloadedContribuitonsFolder);
                    mcuApp.librariesIndexer = librariesIndexer;

                    FileInfo indexFile = librariesIndexer.getIndexFile();
                    // When no index file exists yet, the bundled dist/library_index.json is copied
                    // in, and if that is absent an index with an empty libraries array is written,
                    // so parseIndex has a file to read even on a first run.
                    if (!File.Exists(indexFile.FullName)) {
                        FileInfo defaultIndex = new FileInfo(mcuApp.getContentFolder("dist").FullName + Path.DirectorySeparatorChar + "library_index.json");
                        if (defaultIndex.Exists) {
                            System.IO.File.Copy(defaultIndex.FullName, indexFile.FullName);
                        }
                        else {
                            try {
                                System.IO.StringWriter templateJson = new System.IO.StringWriter();
                                templateJson.Write("{ \"libraries\" : [ ] }");
                                File.WriteAllText(indexFile.FullName, templateJson.ToString());
                            }
                            catch (IOException) {
                            }
                        }
                    }

                    librariesIndexer.parseIndex();

                    librariesIndexer.setSketchbookLibrariesFolder(mcuApp.getSketchbookLibrariesFolder());
                    // The core libraries folder is listed before the sketchbook libraries folder;
                    // the sketchbook folder is also set on its own line above as the sketchbook
                    // libraries location.
                    librariesIndexer.setLibrariesFolders(new List<DirectoryInfo>(new DirectoryInfo[] { mcuApp.getCoreLibrariesFolder(), mcuApp.getSketchbookLibrariesFolder() }));
                }
            }
            catch {
            }
        }


        /// <summary>
        /// Removes an installed library after a chain of checks. Each check shows a message and
        /// returns: for a built-in (read-only) library, a library with no application assigned, one
        /// that is not installed, one outside the sketchbook libraries folder, and finally when the
        /// user declines the confirmation.
        /// </summary>
        public void onRemovePressed(ContributedLibrary lib) {
            ContributedLibrary contribLib = lib as ContributedLibrary;
            if (contribLib == null)
                return;

            if (contribLib.isReadOnly()) {
                MessageBox.Show("This is a built-in library. Built-in libraries cannot be removed\r\n\r\nTip: As an alternative you can install a different release");
                return;
            }
            if (lib.mcuApp == null) {
                MessageBox.Show(string.Format("{0} is not intialized correctly. App assignment is missing.", contribLib.name), "Unable to remove this library");
                return;
            }
            else if (lib.getInstalledFolder() == null) {
                MessageBox.Show(string.Format("{0} is not installed", contribLib.name), "Unable to remove this library");
                return;
            }
            else if (lib.getInstalledFolder().FullName.ToLower().IndexOf(mcuApp.getSketchbookLibrariesFolder().FullName.ToLower()) != 0) {
                MessageBox.Show(string.Format("{0} is not located below the sketch book libraries folder", contribLib.name), "Unable to remove this library");
                return;
            }
            else {
                if (MessageBox.Show(string.Format("Removing this library means sketch code that relies on this library will fail. \r\n\r\nAre you sure that you want to send this library to the recycle bin?", contribLib.name), "Remove library. Are you sure?", MessageBoxButtons.YesNo) != DialogResult.Yes) {
                    return;
                }
            }

            ShowStatus(string.Format("Please wait. Un-installing version {1} of {0}", contribLib.name, contribLib.getParsedVersion()));
            List<string> r = new List<string>();
            try {
                try {
                    // Installer errors are reported in a message box and not rethrown, so the
                    // status line below is updated either way.
                    installer.remove(contribLib);
                }
                catch (Exception e) {
                    MessageBox.Show("Unable to remove the library: " + e.Message);
                }
            }
            finally {
            }
            if (r != null && r.Count > 0)
                MessageBox.Show(r[0]);
            else
                redraw();

            // The build system only picks up the change after a rescan or a restart.
            ShowStatus("To apply changes to the current build system, click the rescan button or re-start the ide.");

        }


        /// <summary>
        /// Installs platformToInstall and passes the currently installed release, or null, as
        /// platformToRemove so the installer can replace it. As with removal, exceptions are shown
        /// to the user and then swallowed.
        /// </summary>
        public void onInstallPressed(ContributedLibrary platformToInstall, ContributedLibrary platformToRemove) {

            System.Collections.Generic.LinkedList<String> results = new System.Collections.Generic.LinkedList<string>();
            ShowStatus(string.Format("Please wait. Installing version {1} of {0}", platformToInstall.name, platformToInstall.getParsedVersion()));
            try {
                try {
                    installer.install(platformToInstall, platformToRemove);
                }
                catch (Exception e) {
                    MessageBox.Show("Unable to install the new library: " + e.Message);
                }

            }
            finally {
            }
            if (results != null && results.Count > 0)
                MessageBox.Show(results.First.Value);
            else
                redraw();
            redraw();
            ShowStatus("To apply changes to the current build system, click the rescan button or re-start the ide.");
        }

        /// <summary>
        /// Refreshes the info panel for the hovered node and notes in the status line when the
        /// toolchain configuration must reload.
        /// </summary>
        void listUI_NodeHover(object sender, TreeNodeMouseHoverEventArgs e) {
            showContributedInfoDetail(e.Node);
            if (SketchBase.ToolChainReloadRequired)
                ShowStatus("Please wait while the configuration is reloaded");
        }
        /// <summary>
        /// Acts only when the click lands on a node's label, so clicks on the expand glyph or on
        /// empty space do nothing here. Nodes tagged with InstallableNodeArgs install or remove
        /// that release, nodes tagged with a ContributedLibrary offer removal, and any other node
        /// below the root toggles its expansion.
        /// </summary>
        void listUI_NodeMouseClick(object sender, TreeNodeMouseClickEventArgs e) {

            TreeViewHitTestInfo hitTest = e.Node.TreeView.HitTest(e.Location);

            if (hitTest.Location != TreeViewHitTestLocations.Label)
                return;

            if (e.Node.Tag is InstallableNodeArgs) {
                InstallableNodeArgs nArgs = (InstallableNodeArgs)e.Node.Tag;
                ContributedLibrary cp = nArgs.cp;
                LibrariesIndexTableModel.ContributedLibraryReleases cp_rs = nArgs.cp_rels;

                ContributedLibrary installed = cp_rs.getInstalled();

                // Release that is not installed: one without a url was placed by hand and cannot
                // be managed here; any other is installed after the user confirms.
                if (!cp.isInstalled()) {
                    if (string.IsNullOrEmpty(cp.url)) {
                        MessageBox.Show(string.Format("This library version was installed manually and can not be managed using this tool.\r\n\r\nClick the 'view source' link in the information box and remove the folder using windows explorer\r\n\r\nLibrary: {0}\r\nLocation: {1}", cp.name, cp.getInstalledFolder().FullName), "Library maintenance cancelled");
                    }
                    else {
                        if (installed != null) {
                            // A writable installed release without a url was installed by hand, so
                            // the user must agree before its sources are overwritten.
                            if (!installed.isReadOnly() && string.IsNullOrEmpty(installed.url)) {
                                if (MessageBox.Show(string.Format(
                                    "The currently installed version of this library was installed manually.\r\nInstalling a new library release using this tool will overwrite the currently installed library version.\r\n\r\nContinue and overwrite the sources of library {0} library?",
                                    cp.name),
                                    "Warning - Overwrite manually installed library?", MessageBoxButtons.OKCancel, MessageBoxIcon.Warning) != DialogResult.OK) {
                                    return;
                                }
                            }
                        }

                        if (MessageBox.Show(string.Format(
                            "Install {0} library?\r\n\r\nversion: {1}\r\nmaintainer: {2}\r\nwww: {3}",
                            cp.name, cp.getParsedVersion(), cp.maintainer, cp.url),
                            "Install Brightfield libraries", MessageBoxButtons.OKCancel, MessageBoxIcon.Question) == DialogResult.OK) {

                            // The release is selected in its release set before it is installed.
                            cp_rs.select(cp);

                            if (installed != null)
                                onInstallPressed(cp, installed);
                            else
                                onInstallPressed(cp, null);

                            // After a successful install, the clicked node turns gray to mark it
                            // installed. Sibling nodes that are writable and not installed are
                            // drawn black, and the loop stops at the first sibling whose library
                            // name differs.
                            if (cp.isInstalled()) {
                                if (e.Node.Parent != null) {
                                    foreach (TreeNode n in e.Node.Parent.Nodes) {
                                        if (n.Tag != null && n.Tag is InstallableNodeArgs) {
                                            InstallableNodeArgs nn=(InstallableNodeArgs)n.Tag;
                                            if (cp.name != nn.cp.name){
                                                    break;
                                                }


                                            if (!nn.cp.isReadOnly() && !nn.cp.isInstalled())
                                                n.ForeColor = Color.Black;
                                        }
                                    }
                                }
                                e.Node.ForeColor = Color.Gray;
                            }

                        }
                    }
                }
                else {
                    // Installed release: a hand-installed one is only reported; otherwise removal
                    // runs, and the node turns black if the release is no longer installed
                    // afterwards.
                    if (string.IsNullOrEmpty(cp.url)) {
                        MessageBox.Show(string.Format("This library version was installed manually and can not be removed using this tool.\r\n\r\nClick the 'view source' link in the information box and remove the folder using windows explorer\r\n\r\nLibrary: {0}\r\nLocation: {1}", cp.name, cp.getInstalledFolder().FullName), "Library maintenance cancelled");
                    }
                    else {
                        onRemovePressed(cp);
                        if (!cp.isReadOnly() && !cp.isInstalled())
                            e.Node.ForeColor = Color.Black;
                    }
                }
            }
            else if (e.Node.Tag is ContributedLibrary) {
                ContributedLibrary cp = (ContributedLibrary)e.Node.Tag;
                // Only installed libraries react here; a library node that is not installed
                // ignores the click.
                if (cp.isInstalled()) {
                    if (string.IsNullOrEmpty(cp.url)) {
                        MessageBox.Show(string.Format("This library version was installed manually and can not be removed using this tool.\r\n\r\nClick the 'view source' link in the information box and remove the folder using windows explorer\r\n\r\nLibrary: {0}\r\nLocation: {1}", cp.name, cp.getInstalledFolder().FullName), "Library maintenance cancelled");
                    }
                    else {
                        if (!cp.isReadOnly() && !cp.isInstalled())
                            e.Node.ForeColor = Color.Black;
                        onRemovePressed(cp);
                    }
                }
            }
            else {
                // Level 0 is the root node, which a click never collapses or expands.
                if (e.Node.Level > 0) {
                    if (e.Node.IsExpanded)
                        e.Node.Collapse();
                    else
                        e.Node.Expand();
                }
            }
        }

        void redraw() {
        }

        /// <summary>
        /// Rebuilds the installer and the model from the current indexer and then redraws. Failures
        /// in either step are swallowed so the panel stays usable.
        /// </summary>
        void onIndexesUpdated() {
            if (librariesIndexer != null) {
                installer = new LibraryInstaller(librariesIndexer);
                try {
                    contribModel = null;
                    this.getContribModel().setIndexer(this.librariesIndexer);
                }
                catch {
                }
            }
            try {
                drawContribModel();
            }
            catch {
            }
        }
        public void setIndexer(LibrariesIndexer indexer) {

            // Clearing the model first makes the later getContribModel call build a fresh model
            // for the new indexer.
            this.contribModel = null;

            if (indexer != null) {
                try {
                    installer = new LibraryInstaller(indexer);

                    bool doIt = false;
                    try {
                        ShowStatus("Checking arduino.cc for updated library index");
                        List<string> r = null;
                        // updateIndex sets doIt when a new index was fetched. In that case the
                        // indexer is rebuilt from disk, setIndexer runs again with it, and this
                        // call returns early so the model is not set a second time.
                        r = installer.updateIndex(ref doIt);
                        // Messages returned by the update, if any, are shown together as a final
                        // list.
                        if (r != null)
                            ShowFinalListOfMessages(r, "Downloading updated library index");

                        if (doIt) {
                            doIt = false;
                            initIndexer();
                            setIndexer(librariesIndexer);
                            onIndexesUpdated();

                            return;
                        }
                    }
                    catch (Exception e) {
                        ShowStatus("Library index download failed. " + e.ToString());
                    }
                }
                catch {
                }
            }
            // Unlike a failed index download, a failure to attach the indexer to the model is
            // rethrown with added context.
            if (indexer != null) {
                try {
                    this.getContribModel().setIndexer(indexer);
                }
                catch (Exception e) {
                    throw new Exception("Unable to set library indexer: " + e.Message, e);
                }
            }
            try {
                drawContribModel();
            }
            catch {
            }
        }

        /// <summary>
        /// The search box text, lowercased and split on spaces, becomes the model's keyword filter;
        /// e.g. "Servo Motor" gives the words "servo" and "motor". The root node then builds its
        /// children from this panel, and it replaces the old tree.
        /// </summary>
        public override void drawContribModel() {
            ShowStatus("");
            getContribModel().UIKeywordFilter = this.SearchTextBox.Text.ToLower().Split(" ".ToCharArray());

            rootNode = new LibraryUIListItemRoot();
            rootNode.redraw(this);

            listUI.Nodes.Clear();

            listUI.Nodes.Add(rootNode);
        }


        /// <summary>
        /// Builds the summary shown when no release is selected: the number of releases in the
        /// model, the IDE version, and three links whose c parameter carries either a command name
        /// or a folder path.
        /// </summary>
        public string infoAsHtml() {

            string lblUrlColor = "#000000";
            string retValue = "";

            retValue += string.Format("<b>{0}</b>{1}", getContribModel().getReleases().Count.ToString(), " libraries found");
            retValue += string.Format("<font color=\"{0}\">", lblUrlColor);
            retValue += string.Format(" for Ide version <b>{0}</b>", mcuApp.getIdeVersionName());
            retValue += "</font>";

            retValue += "<ul style='margin-top: 3px;list-style-type: none;padding-left:10px;'>";

            retValue += String.Format("<li><a title='Manually install a sketch library that is contained in a zip file' href=\"http://vm.cmd?c={0}\">Install a library from a zip</a></li>", "install-lib-from-zip");
            retValue += String.Format("<li><a style='' title='{0}' href=\"http://vm_run_url.cmd?c={0}\">View the user libraries folder</a></li>", mcuApp.getSketchbookLibrariesFolder().FullName);
            retValue += String.Format("<li><a style='' title='{0}' href=\"http://vm_run_url.cmd?c={0}\">View the current ide folder</a></li>", mcuApp.IdePath);
            retValue += "</ul>";

            return retValue;
        }

        /// <summary>
        /// Does nothing when the node already shown is hovered again. A release node uses its
        /// release set's HTML after selecting the release, and a library node uses the library's
        /// own HTML. When neither gives text, or building it throws, the summary from infoAsHtml is
        /// shown instead.
        /// </summary>
        public void showContributedInfoDetail(TreeNode Node) {
            if (getInfoDetailTag() is TreeNode)
                if (getInfoDetailTag().Equals(Node))
                    return;

            String str = "";
            if (Node.Tag is InstallableNodeArgs) {
                try {
                    InstallableNodeArgs nArgs = (InstallableNodeArgs)Node.Tag;
                    ContributedLibrary cp = nArgs.cp;
                    LibrariesIndexTableModel.ContributedLibraryReleases cp_rs = nArgs.cp_rels;
                    // Selecting here changes which release the set holds as selected, the same
                    // step the click handler takes before installing.
                    cp_rs.select(cp);
                    str = cp_rs.infoAsHtml();
                }
                catch {
                }
            }
            else {
                try {
                    if (Node.Tag is ContributedLibrary) {
                        ContributedLibrary cp = (ContributedLibrary)Node.Tag;
                        str = cp.infoAsHtml();
                    }
                }
                catch {
                }
            }

            if (string.IsNullOrEmpty(str))
                str = infoAsHtml();
            this.showContributedInfoDetail(str);

            String tooltip = Node.ToolTipText;
            if (String.IsNullOrEmpty(tooltip))
                tooltip = Node.Text;
        }

        /// <summary>
        /// Reads the indexer stored on the application by initIndexer, not this panel's own field.
        /// </summary>
        public LibrariesIndexer getIndexer() {
            return this.mcuApp.librariesIndexer;
        }

        /// <summary>
        /// Accepts a drag only when it carries files, and shows the copy cursor for it.
        /// </summary>
        void LibraryManagerUI_DragEnter(object sender, DragEventArgs e) {
            if (e.Data.GetDataPresent(DataFormats.FileDrop)) {
                e.Effect = DragDropEffects.Copy;
            }
            else {
                e.Effect = DragDropEffects.None;
            }
        }

        /// <summary>
        /// Shows the text of each dropped path that exists as a file in a message box. Folders and
        /// missing paths are skipped, and the reader is disposed even if showing the text throws.
        /// </summary>
        void LibraryManagerUI_DragDrop(object sender, DragEventArgs e) {
            if (e.Data.GetDataPresent(DataFormats.FileDrop)) {
                string[] s = (string[])e.Data.GetData(DataFormats.FileDrop);
                foreach (var file in s) {
                    if (File.Exists(file)) {
                        TextReader tr = new StreamReader(file);
                        try {
                            MessageBox.Show(tr.ReadToEnd());
                        }
                        finally {
                            if (tr != null) ((IDisposable)tr).Dispose();
                        }
                    }
                }
            }
        }

    }
}
