/*
 * Builds the installed-system view as a tree of installed boards and libraries, plus an HTML
 * summary panel. initUI stores the MCUApplication, hooks node hover, draws the tree and shows the
 * summary; after that, hovering any node refreshes the summary. drawContribModel rebuilds the
 * whole tree from mcuApp on every call, filtered by the lowercase, space-separated terms in
 * SearchTextBox. It reads the open sketch's board through AppObject to decide whether to list that
 * board's platform libraries. Exceptions from the board lookup and from building the summary are
 * swallowed, so the view still renders.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;

using Visual.Micro.ContentAPI.contributions.ui;
using Visual.Micro.TorneZaAPI;
using System.IO;

namespace Visual.Micro.MicroManager
{
    /// <summary>
    /// mcuApp must be assigned, as initUI does, before drawContribModel runs, because every branch
    /// of the draw reads it.
    /// </summary>
    public class IdeInstalledSystemManagerUI : DownloadManagerUIBase
    {
        public Control parent_ui;

        public IdeInstalledSystemManagerUI(object _microPlatformExplorer)
            : base()
        {
            microPlatformExplorer = _microPlatformExplorer;
        }
        /// <summary>
        /// Becomes true the first time drawContribModel runs and is never reset in this class.
        /// </summary>
        bool platformBuilt = false;

        /// <summary>
        /// Aliases that let the drawing code refer to this control and to its tree view.
        /// </summary>
        IdeInstalledSystemManagerUI listBoxPlatformUI
        {
            get { return this; }
        }
        TreeView listBoxPlatform
        {
            get { return listUI; }
        }

        SketchAddInAppBase appObject;
        public SketchAddInAppBase AppObject
        {
            get { return appObject; }
            set { appObject = value; }
        }

        public SketchEditor SketchEditor;

        /// <summary>
        /// Returns the board chosen in the open sketch's preferences. It returns null when there is
        /// no app object, when there is no sketch editor, or when the lookup throws, because the
        /// empty catch turns any failure into null. drawContribModel uses null to leave out the All
        /// Libraries section.
        /// </summary>
        Board currentIDEBoard
        {
            get
            {
                Board board = null;
                try
                {
                    if (appObject != null)
                    {
                        SketchEditor sketchEditor = appObject.SketchEditor;
                        if (sketchEditor != null)
                        {
                            board = sketchEditor.getBoardPreferences();
                        }
                    }
                }
                catch { }
                return board;
            }
        }

        MCUApplication mcuApplication
        {
            get { return mcuApp; }
        }

        /// <summary>
        /// Clears the tree and rebuilds it under one root node. The root holds All Boards, then All
        /// Libraries when a current board is known, then Explore Platforms when at least one board
        /// passed the filter. The root is attached to the tree view only after all its children are
        /// built, and is then selected.
        /// </summary>
        public override void drawContribModel()
        {
            this.platformBuilt = true;
            this.listBoxPlatform.ShowNodeToolTips = true;
            this.listBoxPlatform.Nodes.Clear();

            this.listBoxPlatform.ForeColor = Color_MenuNodeFore;
            TreeNode regPackages = new TreeNode("Boards and libraries that are ready for use");

            // The root's colour, caption and tooltip follow three states checked in order. A
            // missing IDE folder takes precedence over an empty board list, and only when both
            // checks pass does the root keep its default caption.
            if (!Directory.Exists(mcuApp.IdePath))
            {
                regPackages.ForeColor = Color_DataNodeFore;
                regPackages.Text = "WARNING: The IDE Location is invalid. A location is only required when using Arduino 1x with Visual Micro. If 1x is no longer required then clear the location or select the correct location.";
                regPackages.ToolTipText = "Configuration is not complete. Please configure the correct IDE location"
                    + Constants.vbCrLf + string.Format("Found {0} packages containing {1} boards", mcuApplication.Packages.Count, mcuApplication.runtimeBoardsList.BoardsList.Count)
                    + Constants.vbCrLf + "IDE Location: " + mcuApplication.IdePath
                    + Constants.vbCrLf + "Sketchbook: " + mcuApplication.getSketchbookFolder().FullName
                    + Constants.vbCrLf + "Downloadable Contributions: " + mcuApplication.IdeDownloadedContributionsFolderName;
            }
            else if (mcuApp.runtimeBoardsList.Count == 0)
            {
                regPackages.ForeColor = Color_DataNodeFore;
                regPackages.Text = "Please use Board Manager to install hardware packages. Use the Auto-Discovery feature at the top of the Board Manager to automatically add Arduino compatible 'IDE Locations > Board Support Urls' for you. Click 'Rescan' after adding urls.";
                regPackages.ToolTipText = "Configuration is not complete. Please configure board package(s)"
                    + Constants.vbCrLf + string.Format("Found {0} packages containing {1} boards", mcuApplication.Packages.Count, mcuApplication.runtimeBoardsList.BoardsList.Count)
                    + Constants.vbCrLf + "IDE Location: " + mcuApplication.IdePath
                    + Constants.vbCrLf + "Sketchbook: " + mcuApplication.getSketchbookFolder().FullName
                    + Constants.vbCrLf + "Downloadable Contributions: " + mcuApplication.IdeDownloadedContributionsFolderName;
            }
            else
            {
                regPackages.ForeColor = Color_MenuNodeFore;

                regPackages.ToolTipText = "This list contains all boards and libraries that are already installed and ready for use"
                    + Constants.vbCrLf + string.Format("Found {0} packages containing {1} boards", mcuApplication.Packages.Count, mcuApplication.runtimeBoardsList.BoardsList.Count)
                    + Constants.vbCrLf + "IDE: " + mcuApplication.IdePath
                    + Constants.vbCrLf + "Sketchbook: " + mcuApplication.getSketchbookFolder().FullName
                    + Constants.vbCrLf + "Sketchbook Location: " + mcuApplication.getSketchbookFolder().FullName
                    + Constants.vbCrLf + "Downloadable Contributions: " + mcuApplication.IdeDownloadedContributionsFolderName;

            }
            // An empty array means no filter. The lowercased text is split on single spaces, so
            // "uno  r3" gives "uno", "" and "r3". An empty term matches anything in the IndexOf
            // tests, because IndexOf("") returns 0.
            string[] searchTerms = { };

            if (!string.IsNullOrEmpty(this.SearchTextBox.Text))
                searchTerms = this.SearchTextBox.Text.ToLower().Split(" ".ToCharArray());

            TreeNode nodeBoards = new TreeNode();
            nodeBoards.ForeColor = Color_MenuNodeFore;
            nodeBoards.Text = "All Boards";
            nodeBoards.ToolTipText = "This list is an accumulation of all installed boards that are available to the editor. Click a board to use it for the current project.\r\n\r\nThe list is filtered by the search filter. Filtering includes many common board/hardware settings such as board/platform/package name, tool, architecture, core, variant, pid, vid etc.";
            regPackages.Nodes.Add(nodeBoards);

            int nBoardTotal = 0;
            Board aboard = null;
            // nBoardTotal counts the boards that pass the filter, and aboard ends up holding the
            // last of them. When nBoardTotal is 1, aboard is the only match, and the Explore
            // Platforms section narrows to it.
            foreach (Board boardIterator in mcuApp.getRuntimeBoardsListFiltered(searchTerms))
            {
                nBoardTotal++;
                aboard = boardIterator;
                string nm = boardIterator.get("name");
                string nmCaption = boardIterator.get("name");
                TreeNode nd = new TreeNode(nmCaption);
                if (string.IsNullOrEmpty(nmCaption))
                {
                    nmCaption = nm;
                }
                nd.ForeColor = Color_DataNodeFore;

                nd.Tag = boardIterator;

                // Format slots: {0} is the platform name, {1} the platform folder whose boards.txt
                // defines the board, {2} the caption and {3} the package name.
                nd.ToolTipText = string.Format("Clicking this item when a sketch is open will switch to board '{2}'"
                    + Constants.vbCrLf + Constants.vbCrLf + "Board '{2}' in package '{3}' on platform '{0}'\r\nDefined here {1}\\boards.txt",
                    boardIterator.TargetPlatform.getName(), boardIterator.TargetPlatform.getFolder().FullName, nmCaption, boardIterator.TargetPackage.getName());
                nodeBoards.Nodes.Add(nd);

            }
            // The suffix is the number of child nodes actually added, for example "All Boards
            // (12)".
            nodeBoards.Text += " (" + nodeBoards.Nodes.Count.ToString() + ")";
            // Expands automatically only when a search is active and at least two boards match. An
            // unfiltered list stays collapsed, and so does a single match.
            if (nBoardTotal > 1)
            {
                if (searchTerms.Length != 0) nodeBoards.Expand();
            }

            // The libraries listed here come from the current board's target platform, so the
            // whole section is skipped while currentIDEBoard is null.
            if (currentIDEBoard != null)
            {
                TreeNode nodeSketchLibrariesReg = new TreeNode();
                nodeSketchLibrariesReg.Text = "All Libraries";
                nodeSketchLibrariesReg.ToolTipText = "This list is an accumulation of all installed libraries that are available to the editor. Click a library to use it with the current project or use the Examples tab to see how to manually add #include(s).\r\n\r\nThe list is filtered by the search filter.";
                regPackages.Nodes.Add(nodeSketchLibrariesReg);

                int nBoardLibraryTotal = 0;
                SketchLibrary aBoardLibrary = null;
                // Maps a library folder path to its caption, so each folder whose path contains a
                // brace is reported only once, however many times it is seen.
                Dictionary<string, string> librariesWithDuds = new Dictionary<string, string>();
                foreach (SketchLibrary iLibrary in currentIDEBoard.TargetPlatform.SketchLibraries.Values)
                {
                    // A library passes only if every term appears in its name or its info text.
                    // With "wire spi", both "wire" and "spi" must be found, each in either field,
                    // and the first term that fails rejects the library.
                    if (searchTerms.Length != 0)
                    {
                        bool fail = false;
                        foreach (string search in searchTerms)
                        {
                            if (iLibrary.name.ToLower().IndexOf(search) == -1 && iLibrary.info().ToLower().IndexOf(search) == -1)
                            {
                                fail = true;
                                break;
                            }
                        }
                        if (fail) continue;
                    }
                    nBoardLibraryTotal++;
                    aBoardLibrary = iLibrary;
                    string libName = iLibrary.name;
                    string libCaption = iLibrary.caption;
                    TreeNode nd = new TreeNode(libCaption);
                    if (string.IsNullOrEmpty(libCaption))
                    {
                        libCaption = libName;
                    }
                    nd.ForeColor = Color_DataNodeFore;
                    nd.Tag = iLibrary;
                    // The tooltip below is handed to string.Format as the format string with no
                    // arguments. A brace in the folder path would therefore be read as a format
                    // item and throw FormatException. Doubling the braces makes them literal: a
                    // folder "Lib{1}" is written as "Lib{{1}}" and displays as "Lib{1}".
                    string tagName = iLibrary.folder.FullName;
                    if (tagName.Contains("{") || tagName.Contains("}"))
                    {
                        tagName = tagName.Replace("{", "{{");
                        tagName = tagName.Replace("}", "}}");

                        if (!librariesWithDuds.ContainsKey(iLibrary.folder.FullName))
                        {
                            librariesWithDuds.Add(iLibrary.folder.FullName, libCaption);
                        }
                    }

                    nd.ToolTipText = string.Format("Clicking this item when a sketch is open will add #includes to the current project .ino source. Move them to .cpp files or remove them if not required.\r\nLocation: " + tagName);
                    nodeSketchLibrariesReg.Nodes.Add(nd);

                }
                nodeSketchLibrariesReg.Text += " (" + nodeSketchLibrariesReg.Nodes.Count.ToString() + ")";
                if (nBoardLibraryTotal > 1)
                {
                    if (searchTerms.Length != 0) nodeSketchLibrariesReg.Expand();
                }

                // After the list is built, the brace-containing folders are reported through the
                // sketch editor's builder messages: one tip line, then one line per folder.
                // AppObject and its SketchEditor were both non-null when currentIDEBoard resolved,
                // and this block uses them directly.
                if (librariesWithDuds.Count > 0)
                {

                    AppObject.SketchEditor.PostBuilderMessage("Tip: The below Libraries should have their folder names amended to remove the any non [A-Z][a-z][0-9][-_.] characters for Arduino Compatability.");
                    foreach (var name in librariesWithDuds)
                    {
                        AppObject.SketchEditor.PostBuilderMessage("\t Name: \"" + name.Value + "\" \t in Folder \"" + name.Key + "\"");
                    }
                }
            }


            // Explore Platforms appears only when at least one board passed the filter. It groups
            // content by package, then platform, then boards and libraries.
            if (nBoardTotal > 0)
            {
                TreeNode nodeSketchLibraries = new TreeNode();
                nodeSketchLibraries.Text = "Explore Platforms";
                nodeSketchLibraries.ToolTipText = "This is a list of all the installed boards and libraries for each package and/or platform\r\n\r\nThis list is filtered by your keyword search filter if there is a single board found";

                regPackages.Nodes.Add(nodeSketchLibraries);
                foreach (MCUTargetPackage package in mcuApplication.Packages.Values)
                {
                    // Packages that hold no boards are left out of the explore tree.
                    if (!package.HasBoards)
                    {
                        continue;
                    }
                    // With exactly one matching board, only that board's package is shown. If that
                    // board has a null TargetPackage, no package is skipped.
                    if (nBoardTotal == 1)
                        if (aboard.TargetPackage != null && aboard.TargetPackage.getName() != package.getName())
                        {
                            continue;
                        }

                    string pkgName = package.getName();
                    string tempLibraryName = pkgName;
                    // Upper-cases the first letter unless the second character already equals its
                    // upper-case form. "arduino" becomes "Arduino"; "ESP32" and "a1b" are left
                    // unchanged, since 'S' and '1' already equal their upper case; "a" becomes
                    // "A".
                    if (tempLibraryName.Length > 1 && tempLibraryName.Substring(1, 1) == tempLibraryName.Substring(1, 1).ToUpper())
                    {
                    }
                    else
                    {
                        tempLibraryName = tempLibraryName.Substring(0, 1).ToUpper() + tempLibraryName.Substring(1);
                    }

                    TreeNode nodeSketchLibrariesPackage = new TreeNode(tempLibraryName);
                    TreeNode nodeSketchLibrariesPackageHardwarePkg = nodeSketchLibrariesPackage;
                    nodeSketchLibrariesPackage.ForeColor = Color_DataNodeFore;
                    // Non-board nodes carry string tags with a prefix that marks their kind:
                    // "APP_PACKAGE:", "PACKAGE_PLATFORM:" or "PACKAGE_PLATFORM_BOARDS". Board and
                    // library nodes carry the object itself.
                    nodeSketchLibrariesPackage.Tag = "APP_PACKAGE:" + package.Name;
                    nodeSketchLibraries.Nodes.Add(nodeSketchLibrariesPackage);

                    foreach (MCUTargetPlatform platform in package.platforms)
                    {
                        // A platform whose folder is named "bootloaders" is not listed.
                        if (platform.getFolder().Name == "bootloaders")
                        {
                            continue;
                        }
                        if (nBoardTotal == 1)
                            if (aboard.TargetPlatform != null && aboard.TargetPlatform.getName() != platform.getName())
                            {
                                continue;
                            }

                        TreeNode nodeBoardsCurrentPlatform = null;
                        // When a package has a single platform, that platform's content goes
                        // directly under the package node instead of under an extra platform
                        // level.
                        if (package.platforms.Length == 1)
                        {
                            nodeBoardsCurrentPlatform = nodeSketchLibrariesPackageHardwarePkg;
                        }
                        else
                        {
                            nodeBoardsCurrentPlatform = new TreeNode(platform.Name);
                            nodeBoardsCurrentPlatform.ForeColor = Color_DataNodeFore;
                            nodeBoardsCurrentPlatform.Tag = "PACKAGE_PLATFORM:" + platform.getName();
                            nodeSketchLibrariesPackageHardwarePkg.Nodes.Add(nodeBoardsCurrentPlatform);
                        }

                        // The per-platform Boards list is built only when the filter did not
                        // narrow to one board. It walks the unfiltered runtime list, so it shows
                        // every board of the platform even during a search. Boards are matched to
                        // the platform by reference.
                        if (nBoardTotal != 1)
                        {
                            // Uses the platform's own caption for its boards menu, falling back to
                            // "Boards" when that caption is empty.
                            string name = platform.BoardsMenuCaption;
                            if (string.IsNullOrEmpty(name))
                            {
                                name = "Boards";
                            }
                            TreeNode nodePlatformBoards = new TreeNode(name);
                            nodePlatformBoards.ToolTipText = string.Format("{0} location {1}", platform.getName(), platform.getFolder().FullName);
                            nodePlatformBoards.Tag = "PACKAGE_PLATFORM_BOARDS";
                            nodeBoardsCurrentPlatform.Nodes.Add(nodePlatformBoards);

                            foreach (Board boardIterator in mcuApplication.runtimeBoardsList.BoardsList)
                            {
                                if (boardIterator.TargetPlatform != platform)
                                {
                                    continue;
                                }
                                string nm = boardIterator.get("name");
                                string nmCaption = boardIterator.get("name");
                                TreeNode nd = new TreeNode(nmCaption);
                                if (string.IsNullOrEmpty(nmCaption))
                                {
                                    nmCaption = nm;
                                }
                                nd.ForeColor = Color_DataNodeFore;

                                nd.Tag = boardIterator;
                                nd.ToolTipText = string.Format("Clicking this item when a sketch is open will switch to board {2} on platform {0}."
                                    + Constants.vbCrLf + Constants.vbCrLf + "Board '{2}' defined here {1}\\boards.txt"
                                    , platform.getName(), platform.getFolder().FullName, nmCaption);

                                nodePlatformBoards.Nodes.Add(nd);
                            }
                            nodePlatformBoards.Text += " (" + nodePlatformBoards.Nodes.Count.ToString() + ")";
                        }

                        // Each platform gets a Libraries node with three groups: All, for every
                        // platform library; Built-In, for those outside the sketchbook; and User,
                        // for those from getUserLibs. Each group is captioned with its count.
                        TreeNode nodeSketchLibrariesPlatform = new TreeNode("Libraries");
                        nodeBoardsCurrentPlatform.Nodes.Add(nodeSketchLibrariesPlatform);

                        TreeNode nodeSketchLibrariesPlatformAll = new TreeNode("All");
                        nodeSketchLibrariesPlatform.Nodes.Add(nodeSketchLibrariesPlatformAll);

                        foreach (KeyValuePair<string, SketchLibrary> iLibraryIterator in platform.SketchLibraries)
                        {
                            SketchLibrary aLibrary = iLibraryIterator.Value;

                            // The library named "VM_DBG" is excluded from all three groups.
                            if (aLibrary.getName() == "VM_DBG")
                            {
                                continue;
                            }

                            TreeNode nodeSketchLibrariesPlatformType = new TreeNode(aLibrary.getName());
                            nodeSketchLibrariesPlatformType.ForeColor = Color_DataNodeFore;
                            nodeSketchLibrariesPlatformType.Tag = aLibrary;
                            nodeSketchLibrariesPlatformType.ToolTipText = ("Clicking this item when a sketch is open will add an include for each of the .h header files"
                                + Constants.vbCrLf + "       of this library into current .ino sketch code"
                                + Constants.vbCrLf + Constants.vbCrLf + "To reverse this action click Undo on the Edit menu of the .ino code editor"
                                + Constants.vbCrLf + "       or remove the #include <header(s).h> from the top of the sketch code");


                            nodeSketchLibrariesPlatformType.ToolTipText += Constants.vbCrLf + Constants.vbCrLf
                                + string.Format("Library '{0}' location {1}", aLibrary.getName(), aLibrary.getFolder().FullName);
                            nodeSketchLibrariesPlatformAll.Nodes.Add(nodeSketchLibrariesPlatformType);
                        }
                        nodeSketchLibrariesPlatformAll.Text += " (" + nodeSketchLibrariesPlatformAll.Nodes.Count.ToString() + ")";

                        TreeNode nodeSketchLibrariesPlatformBuiltIn = new TreeNode("Built-In");
                        nodeSketchLibrariesPlatform.Nodes.Add(nodeSketchLibrariesPlatformBuiltIn);
                        foreach (KeyValuePair<string, SketchLibrary> iLibraryIterator in platform.SketchLibraries)
                        {
                            SketchLibrary aLibrary = iLibraryIterator.Value;

                            if (aLibrary.getName() == "VM_DBG")
                            {
                                continue;
                            }

                            // A library counts as built-in unless its folder path contains the
                            // sketchbook path, compared without case. With sketchbook
                            // "C:\Sketches", a library in "C:\sketches\libraries\Foo" is left out
                            // of Built-In.
                            if (aLibrary.getFolder().FullName.ToLower().IndexOf(mcuApplication.getSketchbookPath.ToLower())!=-1)
                            {
                                continue;
                            }

                            TreeNode nodeSketchLibrariesPlatformType = new TreeNode(aLibrary.getName());
                            nodeSketchLibrariesPlatformType.ForeColor = Color_DataNodeFore;
                            nodeSketchLibrariesPlatformType.Tag = aLibrary;
                            nodeSketchLibrariesPlatformType.ToolTipText = string.Format("Built-in library {0} location {1}", aLibrary.getName(), aLibrary.getFolder().FullName);
                            nodeSketchLibrariesPlatformType.ToolTipText = ("Clicking this item when a sketch is open will add an include for each of the .h header files"
                                + Constants.vbCrLf + "       of this library into current .ino sketch code"
                                + Constants.vbCrLf + Constants.vbCrLf + "To reverse this action click Undo on the Edit menu of the .ino code editor"
                                + Constants.vbCrLf + "       or remove the #include <header(s).h> from the top of the sketch code");


                            nodeSketchLibrariesPlatformType.ToolTipText += Constants.vbCrLf + Constants.vbCrLf
                                + string.Format("Library '{0}' location {1}", aLibrary.getName(), aLibrary.getFolder().FullName);
                            nodeSketchLibrariesPlatformBuiltIn.Nodes.Add(nodeSketchLibrariesPlatformType);
                        }
                        nodeSketchLibrariesPlatformBuiltIn.Text += " (" + nodeSketchLibrariesPlatformBuiltIn.Nodes.Count.ToString() + ")";

                        // The variable is reused for the User group, so counts and children from
                        // this point on belong to the new node.
                        nodeSketchLibrariesPlatformBuiltIn = new TreeNode("User");
                        nodeSketchLibrariesPlatform.Nodes.Add(nodeSketchLibrariesPlatformBuiltIn);
                        foreach (KeyValuePair<string, SketchLibrary> iLibraryIterator in platform.getUserLibs())
                        {
                            SketchLibrary aLibrary = iLibraryIterator.Value;

                            if (aLibrary.getName() == "VM_DBG")
                            {
                                continue;
                            }

                            TreeNode nodeSketchLibrariesPlatformType = new TreeNode(aLibrary.getName());
                            nodeSketchLibrariesPlatformType.ForeColor = Color_DataNodeFore;
                            nodeSketchLibrariesPlatformType.Tag = aLibrary;
                            nodeSketchLibrariesPlatformType.ToolTipText = ("Clicking this item when a sketch is open will add an include for each of the .h header files"
                                + Constants.vbCrLf + "       of this library into current .ino sketch code"
                                + Constants.vbCrLf + Constants.vbCrLf + "To reverse this action click Undo on the Edit menu of the .ino code editor"
                                + Constants.vbCrLf + "       or remove the #include <header(s).h> from the top of the sketch code");


                            nodeSketchLibrariesPlatformType.ToolTipText += Constants.vbCrLf + Constants.vbCrLf
                                + string.Format("Library '{0}' location {1}", aLibrary.getName(), aLibrary.getFolder().FullName);
                            nodeSketchLibrariesPlatformBuiltIn.Nodes.Add(nodeSketchLibrariesPlatformType);
                        }
                        nodeSketchLibrariesPlatformBuiltIn.Text += " (" + nodeSketchLibrariesPlatformBuiltIn.Nodes.Count.ToString() + ")";

                    }
                }

                nodeSketchLibraries.Expand();
            }

            regPackages.Expand();

            listBoxPlatform.Nodes.Add(regPackages);

            // Nodes[0] is always the root node, because the tree was cleared at the start and the
            // root is the only node added at the top level.
            this.listBoxPlatform.SelectedNode = this.listBoxPlatform.Nodes[0];

            // An empty status string clears any message left from an earlier action.
            ShowStatus("");
        }

        /// <summary>
        /// The order matters. mcuApp is stored before drawing because drawContribModel reads it.
        /// The draw runs before showContributedInfoDetail(listUI.Nodes[0]), because that node
        /// exists only once the root has been added.
        /// </summary>
        public override bool initUI(MCUApplication _mcuapp)
        {
            mcuApp = _mcuapp;
            this.parent_ui = this.Parent;

            listUI.NodeMouseHover += new TreeNodeMouseHoverEventHandler(listUI_NodeHover);
            drawContribModel();
            setInfoPanelHeight(120);
            showContributedInfoDetail(listUI.Nodes[0]);

            return true;
        }

        private void listUI_NodeHover(object sender, TreeNodeMouseHoverEventArgs e)
        {
            showContributedInfoDetail(e.Node);
        }

        /// <summary>
        /// The node argument is not passed on: infoAsHtml takes no node, so every hovered node
        /// shows the same summary. Any exception while building or showing the summary is
        /// swallowed.
        /// </summary>
        public void showContributedInfoDetail(TreeNode Node)
        {
            try
            {
                string infoHtml = infoAsHtml();

                showContributedInfoDetail(infoHtml);
            }
            catch (System.Exception)
            {
            }
        }
        /// <summary>
        /// Builds an HTML fragment: a line of package and board counts, then a list of links.
        /// Command links use the vm.cmd host with a command name in c. Folder links use the
        /// vm_run_url.cmd host with the folder path in c, and the same path also appears in the
        /// title attribute.
        /// </summary>
        public string infoAsHtml()
        {
            string detailInfo = "";

            try
            {
                string color = "#000000";
                // The inner catch lets the link list still be built if the count summary fails.
                // The outer catch returns whatever text was built up to the point of failure.
                try
                {
                    // With no packages, the summary is shown in red and uses only argument {1},
                    // the board count, in its text.
                    if (mcuApp.Packages.Count == 0)
                    {
                        color = "red";
                        detailInfo += string.Format("<font color=\"{0}\">", color);
                        detailInfo += string.Format("<b>{1}</b> boards found. Please complete the setup and ensure you have specified a valid IDE location. If you have specified an optional sketchbook folder make sure it exists. Check you have configured the IDE location against the correct type of IDE (such as:- Arduino 1.6, Arduino 1.0.x etc.)", mcuApplication.Packages.Count, mcuApplication.runtimeBoardsList.BoardsList.Count) + Constants.vbCrLf;
                        detailInfo += "</font>";
                    }
                    else
                    {
                        detailInfo += string.Format("<b>{0}</b> installed packages containing <b>{1}</b> boards and associated libraries", mcuApplication.Packages.Count, mcuApplication.runtimeBoardsList.BoardsList.Count) + Constants.vbCrLf;
                        detailInfo += string.Format("<font color=\"{0}\">", color);
                        detailInfo += string.Format(" for IDE Version <b>{0}</b>", mcuApp.getIdeVersionName());
                        detailInfo += "</font>";
                    }
                }
                catch
                {
                }

                detailInfo += "<ul style='margin-top: 3px;list-style-type: none;padding-left:10px;'>";
                // The two zip-install links are offered only once at least one package exists.
                if (mcuApp.Packages.Count > 0)
                {
                    detailInfo += string.Format("<li><a title='Manually install a sketch library that is contained in a zip file. Click the rescan button after installing libraries to refresh this list and make them ready for code development use.' href=\"http://vm.cmd?c={0}\">Install a library from a zip</a></li>", "install-lib-from-zip");
                    detailInfo += string.Format("<li><a title='Manually install new hardware that is contained in a zip file. The new hardware will appear in this list and on various menus after clicking rescan or restarting the IDE.' href=\"http://vm.cmd?c={0}\">Install new hardware from zip</a></li>", "install-hardware-from-zip");
                }
                detailInfo += string.Format("<li><a title='{0}' href=\"http://vm_run_url.cmd?c={0}\">View the sketchbook folder</a></li>", mcuApp.getSketchbookFolder().FullName);
                detailInfo += string.Format("<li><a title='{0}' href=\"http://vm_run_url.cmd?c={0}\">View the user libraries folder</a></li>", mcuApp.getSketchbookLibrariesFolder().FullName);
                detailInfo += string.Format("<li><a title='This folder will only exist if you have custom or downloaded hardware installed\r\n{0}' href=\"http://vm_run_url.cmd?c={0}\">View user hardware folder</a></li>", mcuApp.getSketchbookHardwarePath);
                detailInfo += string.Format("<li><a title='{0}' href=\"http://vm_run_url.cmd?c={0}\">View the current IDE folder</a></li>", mcuApp.IdePath);

                detailInfo += "<ul>";
            }
            catch
            {

            }
            return detailInfo;
        }

        /// <summary>
        /// vbCrLf is Environment.NewLine, which is "\r\n" on Windows.
        /// </summary>
        internal class Constants
        {
            internal static string vbCrLf = Environment.NewLine;
        }
    }
}
