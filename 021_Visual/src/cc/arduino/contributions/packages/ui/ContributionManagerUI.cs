/*
 * Drives the board-platform manager panel: it binds to the application's contributions indexer,
 * refreshes the index, builds a tree of platforms and turns clicks on tree labels into install or
 * remove actions. initContributionManagerUI must run first, because it stores the application
 * object that infoAsHtml reads and, through setIndexer, creates the installer that the install and
 * remove handlers call. getContribModel creates the table model lazily, and the model is dropped
 * whenever the index is reloaded, so the next draw builds it from the new index. After an install
 * or removal, redraw refreshes the summary, posts a rescan hint and rebuilds the tree. Most
 * failures are either shown in a message box or caught and ignored.
 */
using System;
using System.Windows.Forms;


using cc.arduino.contributions.ui;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using cc.arduino.contributions;
using Visual.Micro;
namespace cc.arduino.contributions.packages.ui {
  public class ContributionManagerUI : DownloadManagerUIBase {

    /// <summary>
    /// Root of the tree shown in listUI; drawContribModel replaces it with a new instance on every
    /// call.
    /// </summary>
    ContributionUIListItemRoot rootNode;
    /// <summary>
    /// Null means the next getContribModel call builds a fresh, empty model that still needs
    /// setIndex.
    /// </summary>
    ContributionIndexTableModel contribModel;
    /// <summary>
    /// Bound to the current indexer in setIndexer or onIndexesUpdated; every install and remove
    /// goes through it.
    /// </summary>
    private ContributionInstaller installer;

    public Control parent_ui;

    /// <summary>
    /// Stores the application object, loads the index, wires the tree's click and hover handlers
    /// and shows the summary HTML until a node is hovered.
    /// </summary>
    public void initContributionManagerUI(processing.app.MCUApplication _mcuapp) {
      mcuApp = _mcuapp;

      parent_ui = Parent;

      // Lets pending window messages run so the panel can paint before the index check in
      // setIndexer, which can be slow.
      Application.DoEvents();
      try {
        setIndexer(_mcuapp.indexer);
      }
      catch (Exception ex_) {
        MessageBox.Show(ex_.ToString());
      }

      listUI.NodeMouseClick += new TreeNodeMouseClickEventHandler(listUI_NodeMouseClick);
      listUI.NodeMouseHover += new TreeNodeMouseHoverEventHandler(listUI_NodeHover);
      showContributedInfoDetail(infoAsHtml());

      // The info panel is given a fixed height of 240.
      setInfoPanelHeight(240);
    }


    /// <summary>
    /// Lazily creates the model, so callers never receive null even right after contribModel has
    /// been cleared.
    /// </summary>
    internal ContributionIndexTableModel getContribModel() {
      if (contribModel == null)
        contribModel = new ContributionIndexTableModel();
      return contribModel;
    }

    /// <summary>
    /// Removes a platform after confirmation; read-only (built-in) platforms are refused with an
    /// explanation and nothing is changed.
    /// </summary>
    public void onRemovePressed(ContributedPlatform platformToRemove) {
      if (platformToRemove == null) return;

      if (platformToRemove.isReadOnly()) {
        MessageBox.Show("This is a built-in platform. Built-in platforms cannot be removed\r\n\r\nTips: As an alternative you can install a different release. If you already have a different release installed you can uninstall it to use this release.");
        return;
      }

      if (MessageBox.Show(string.Format("Removing this platform means you will no longer be able to use {0} boards of version {1}.\r\n\r\nAre you sure that you want to remove this platform?", platformToRemove.Name, platformToRemove.getParsedVersion()), "Remove platform. Are you sure?", MessageBoxButtons.YesNo) != DialogResult.Yes)
        return;

      ShowStatus(string.Format("Please wait. Un-installing version {1} of {0}", platformToRemove.Name,  platformToRemove.getParsedVersion()));
      List<string> errorMessage = new List<string>();
      // If remove throws, errorMessage is still the empty list created above, so the error box is
      // followed by a redraw.
      try {
        errorMessage = installer.remove(platformToRemove);
      } catch (Exception e) {
        MessageBox.Show("Unable to remove the platform: " + e.Message);
      }
      finally {
      }

      // Only the first returned error is shown, both in the status line and in a box, and the
      // status is cleared afterwards.
      if (errorMessage != null && errorMessage.Count > 0) {
        ShowStatus(errorMessage[0]);
        MessageBox.Show(errorMessage[0]);
        ShowStatus("");
      }
      else {
        this.redraw();
      }
    }


    /// <summary>
    /// Installs platformToInstall and, only when install returns null, removes the previously
    /// installed release passed as platformToRemove, unless that release is read-only. A non-null
    /// but empty list from install skips the removal and still leads to a redraw.
    /// </summary>
    public void onInstallPressed(ContributedPlatform platformToInstall, ContributedPlatform platformToRemove) {
        LinkedList<String>  errorMessages = new LinkedList<String>();
        ShowStatus(string.Format("Please wait. Installing version {1} of {0}", platformToInstall.Name, platformToInstall.getParsedVersion()));
        try {
          errorMessages = installer.install(platformToInstall);
          if (errorMessages == null) {
            if (platformToRemove != null && !platformToRemove.isReadOnly()) {
              try {
                ShowStatus(string.Format("Removing previous version {0}", platformToRemove.getParsedVersion()));
                installer.remove(platformToRemove);
              } catch (Exception e) {
                // A failed removal of the old release is reported, but the new install stands and
                // the redraw below still happens.
                MessageBox.Show(string.Format("Unable to uninstall existing release: {0}\r\n\r\n{1}", platformToRemove.version, e.Message));
              }
            }
          }
        } catch (Exception ex) {
          MessageBox.Show("Unable to install the new platform: " + ex.Message);
        } finally {
        }

        // If install threw, errorMessages is still the empty list from above, so the view is
        // redrawn after the error box.
        if (errorMessages != null && errorMessages.Count > 0)
          System.Windows.Forms.MessageBox.Show(errorMessages.First.Value);
        else
          this.redraw();
    }

    /// <summary>
    /// Hovering shows the node's details; while the toolchain reload flag is set, the status line
    /// also asks the user to wait.
    /// </summary>
    void listUI_NodeHover(object sender, TreeNodeMouseHoverEventArgs e) {
      showContributedInfoDetail(e.Node);
      if (processing.app.SketchBase.ToolChainReloadRequired)
        ShowStatus("Please wait while the configuration is reloaded"); 
    }


    void listUI_NodeMouseClick(object sender, TreeNodeMouseClickEventArgs e) {
      // Only clicks on the node's text count; clicks on the expander or the empty part of the row
      // do nothing.
      var hittest = e.Node.TreeView.HitTest(e.Location);
      if (hittest.Location != TreeViewHitTestLocations.Label) return;

      if (e.Node.Tag is InstallableNodeArgs) {
        InstallableNodeArgs info = (InstallableNodeArgs)e.Node.Tag;
        ContributedPlatform platform = info.cp;
        ContributionIndexTableModel.ContributedPlatformReleases rels = info.cp_rels;
        // For a release that is not installed: ask, select it in its group, then install it and
        // pass the group's first installed release, if there is one, to be removed.
        if (!platform.isInstalled()) {
          if (MessageBox.Show(string.Format("Install {0} boards?\r\n\r\nversion: {1}\r\nmaintainer: {2}\r\nwww: {3}", platform.Name, platform.getParsedVersion(), platform.getParentPackage().Maintainer, platform.getParentPackage().WebsiteURL), "Install Visual Micro boards", MessageBoxButtons.OKCancel, MessageBoxIcon.Question) == DialogResult.OK) {
            rels.select(platform);
            if (rels.getInstalled() != null && rels.getInstalled().Count > 0)
              onInstallPressed(platform, rels.getInstalled().Values[0]);
            else
              onInstallPressed(platform, null);
          }
        }
        else {
          // Clicking an installed release offers to remove it.
          onRemovePressed(platform);
        }
      }
      else if (e.Node.Tag is ContributedPlatform) {
        ContributedPlatform platform = (ContributedPlatform)e.Node.Tag;
        onRemovePressed(platform);
      }
    }



    /// <summary>
    /// Called after a successful install or removal: refreshes the summary, asks the user to rescan
    /// and rebuilds the tree.
    /// </summary>
    public void redraw() {
      showContributedInfoDetail(infoAsHtml());
      ShowStatus("To apply changes to the current code editor, click the Rescan button or restart the ide");
      drawContribModel();
    }

    /// <summary>
    /// Binds the panel to an indexer: it creates the installer and asks it to update the index.
    /// When updateIndex reports a change, control passes to onIndexesUpdated, which reloads
    /// packages and draws. Otherwise the current index is loaded into a fresh model and drawn. The
    /// exceptions of every step are swallowed, so a null indexer or a failed update still ends with
    /// whatever tree can be drawn.
    /// </summary>
    public void setIndexer(ContributionsIndexer indexer) {
      contribModel = null;
      try {
        if (indexer != null) {
          try {
            ShowStatus("Checking arduino.cc for updated contribution index");
            installer = new ContributionInstaller(indexer);
            bool updated = false;
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor;
            Application.DoEvents();

            // updated is set through ref; the returned messages are shown when not null, whether
            // or not anything changed.
            List<string> messages = installer.updateIndex(ref updated);
            if (messages != null)
              ShowFinalListOfMessages(messages, "Updating contribution index");
            if (updated) {
              updated = false;
              onIndexesUpdated();
              // The finally block below still runs on this return, so the wait cursor is restored.
              return;
            }
          } catch {
          }
          finally {
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default;
            Application.DoEvents();
          }
        }

        if (indexer != null)
          try {
            getContribModel().setIndex(indexer.getIndex());
          } catch {
          }

        try {
          drawContribModel();
        } catch {
        }
      } catch {
      }
    }

    /// <summary>
    /// Rebuilds the tree from the model using the current search text, replacing any nodes already
    /// shown.
    /// </summary>
    public override void drawContribModel() {
      ShowStatus("");
	  // Split with an empty separator array splits on whitespace, so a search for "Arduino AVR"
	  // becomes the keywords "arduino" and "avr".
	  getContribModel().UIKeywordFilter = SearchTextBox.Text.ToLower().Split("".ToCharArray());
      rootNode = new ContributionUIListItemRoot();
      rootNode.redraw(this);

      // Nodes are cleared before the new root is added, so this method leaves exactly one root in
      // the tree.
      listUI.Nodes.Clear();
      listUI.Nodes.Add(rootNode);
    }



    /// <summary>
    /// Builds the summary HTML: package, platform and board totals, the IDE version and links to
    /// the user hardware, download and IDE folders. Any failure returns whatever text was built so
    /// far, or an empty string.
    /// </summary>
    public string infoAsHtml() {
      string ret = "";
      try {
        string fontcolor = "#000000";
        int packagesCount = 0;
        int platformCount = 0;
        int boardsCount = 0;
        // Counting errors are swallowed, so the totals can be partial or zero while the rest of
        // the HTML is still built.
        try {
          if (mcuApp.indexer != null) {
            packagesCount = mcuApp.indexer.getIndex().packages.Count;
            foreach (ContributedPackage package in mcuApp.indexer.getIndex().packages) {
              boardsCount += package.getUniqueContributedBoardsListByName().Count;
              platformCount += package.Platforms.Count;
            }
          }
        } catch {
        }

        ret += string.Format("Found <b>{0}</b> packages containing <b>{1}</b> platforms and <b>{2}</b> boards"
          ,packagesCount, platformCount, boardsCount);
        ret += string.Format(@"<font color=""{0}"">", fontcolor);
        ret += string.Format(" for Ide Version <b>{0}</b>", mcuApp.getIdeVersionName());
        ret += @"</font>";
        ret += @"<ul style='margin-top: 3px;list-style-type: none;padding-left:10px;'>";
        ret += string.Format("<li><a title='Manually install new hardware that is contained in a zip file. The new hardware will not appear in this list but will appear in the editor when selecting hardware for a sketch project.' href=\"http://vm.cmd?c={0}\">{1}</a></li>", "install-hardware-from-zip", "Install new hardware from zip");
        // Each folder link carries its path both as the tooltip and as the c parameter of the
        // link.
        ret += string.Format("<li><a title='{0}' href=\"http://vm_run_url.cmd?c={0}\">View user hardware folder</a></li>", mcuApp.getSketchbookHardwarePath);
        ret += string.Format("<li><a title='{0}' href=\"http://vm_run_url.cmd?c={0}\">View downloaded packages</a></li>", mcuApp.IdeDownloadedContributionsFolderName);
        ret += string.Format("<li><a title='{0}' href=\"http://vm_run_url.cmd?c={0}\">View the current ide folder</a></li>", mcuApp.IdePath);
        ret += @"</ul>";

      } catch {
      }
      return ret;
    }



    /// <summary>
    /// Fills the info panel for a hovered node, returning early when that node is already the one
    /// shown. A release node shows its group's HTML, and a bare platform node shows a text summary.
    /// Any other node, or any failure, falls back to infoAsHtml.
    /// </summary>
    public void showContributedInfoDetail(System.Windows.Forms.TreeNode Node) {
      if (getInfoDetailTag() is System.Windows.Forms.TreeNode)
        if (getInfoDetailTag().Equals(Node))
          return;

      string html = "";
      if (Node.Tag is InstallableNodeArgs) {
        try {
        InstallableNodeArgs infoNode = (InstallableNodeArgs)Node.Tag;
        ContributedPlatform cp = infoNode.cp;
        ContributionIndexTableModel.ContributedPlatformReleases rels = infoNode.cp_rels;
          // Selects this release in its group before the group's HTML is produced, the same call
          // the click handler makes before installing.
          rels.select(cp);
          html = rels.infoAsHtml();
        }
        catch {
        }
      } else if (Node.Tag is ContributedPlatform) {
        try {
          ContributedPlatform cp = (ContributedPlatform)Node.Tag;
          html = string.Format("{0} boards?\r\n\r\nMaintainer\r\n\t{2}\r\nWww\r\n\t{3}\r\nVersion\r\n\t{4}\r\n\r\nBoards\r\n\t{5}", cp.Name, cp.getParsedVersion(), cp.getParentPackage().Maintainer, cp.getParentPackage().WebsiteURL, cp.toString(), cp.getBoardsListAsString(", "));
        }
        catch {
        }
      }
      if (string.IsNullOrEmpty(html))
        html = infoAsHtml();
      showContributedInfoDetail(html);
      string itemNameTip = Node.ToolTipText;
      if (string.IsNullOrEmpty(itemNameTip))
        itemNameTip = Node.Text;
    }


    /// <summary>
    /// After an index download, reloads the application's packages, binds a new installer to the
    /// resulting indexer and rebuilds the model and tree. If the reloaded indexer is null, the old
    /// installer and model stay and only the draw runs.
    /// </summary>
    private void onIndexesUpdated() {
      mcuApp.initPackages();
      ContributionsIndexer index = mcuApp.indexer;
      if (index != null) {
        installer = new ContributionInstaller(index);

        try {
          contribModel = null;
          getContribModel().setIndex(index.getIndex());
        } catch {
        }
      }

      try {
        drawContribModel();
      } catch {
      }
    }
  }
}
