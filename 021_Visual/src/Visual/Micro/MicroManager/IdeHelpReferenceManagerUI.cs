/*
 * Builds the help-reference tree for an IDE panel and an HTML summary of the installed packages.
 * drawContribModel picks a reference folder under the IDE path, trying a primary setting and then
 * a fallback setting. It walks that folder recursively, or, when no folder exists, reads a JSON
 * listing from the platform config. Both routes keep only the leaves that match the words typed in
 * the search box. initUI must run first, because it stores the application object that every path
 * lookup and the info HTML read. Hovering over a node refreshes the info panel.
 */
using HtmlAgilityPack;
using Newtonsoft.Json.Linq;
using System;
using System.Data;
using System.IO;
using System.Windows.Forms;
using Visual.Micro.ContentAPI.contributions.ui;
using Visual.Micro.TorneZaAPI;

namespace Visual.Micro.MicroManager
{
    public class IdeHelpReferenceManagerUI : DownloadManagerUIBase
    {
        /// <summary>
        /// Set in initUI to the control's Parent at that moment, so it stays null if the control
        /// has no parent yet.
        /// </summary>
        public Control parent_ui;
        public IdeHelpReferenceManagerUI(object _microPlatformExplorer)
            : base()
        {
            this.microPlatformExplorer = _microPlatformExplorer;
        }

        IdeHelpReferenceManagerUI listBoxHelpReferenceUI
        {
            get
            {
                return this;
            }
        }

        /// <summary>
        /// Alias for the base class's listUI tree, so both names refer to the same TreeView.
        /// </summary>
        TreeView listBoxHelp
        {
            get
            {
                return this.listUI;
            }
        }

        /// <summary>
        /// Reads mcuApp, which is null until initUI assigns it, so drawContribModel and infoAsHtml
        /// need initUI to run first.
        /// </summary>
        MCUApplication mcuApplication
        {
            get
            {
                return mcuApp;
            }
        }

        public override void drawContribModel()
        {
            listBoxHelp.ShowNodeToolTips = true;
            listBoxHelp.Nodes.Clear();
            DirectoryInfo di;
            // Defaults to the IDE folder itself; a non-empty "help.reference.path" is appended
            // with the separator, e.g. IdePath "C:\ide" plus "reference" gives "C:\ide\reference".
            string reference_path = mcuApplication.IdePath;
            if (!string.IsNullOrEmpty(mcuApplication.get("help.reference.path")))
            {
                reference_path = mcuApplication.IdePath + System.IO.Path.DirectorySeparatorChar + mcuApplication.get("help.reference.path");
            }
            di = new DirectoryInfo(reference_path);

            // The fallback is only tried when the first folder is missing; if
            // "help.reference.path2" is empty, di still points at the missing folder and the JSON
            // branch below is used.
            if (!di.Exists)
            {
                if (!string.IsNullOrEmpty(mcuApplication.get("help.reference.path2")))
                {
                    reference_path = mcuApplication.IdePath + System.IO.Path.DirectorySeparatorChar + mcuApplication.get("help.reference.path2");
                    di = new DirectoryInfo(reference_path);
                }
            }

            TreeNode nd = new TreeNode("Reference");
            listBoxHelp.Nodes.Add(nd);
            listBoxHelp.ShowNodeToolTips = true;

            if (di.Exists)
            {
                nd.ToolTipText = di.FullName;
                this.AddHelpItemsToNode(di, nd);
            }
            else
            {
                // If the JSON listing is missing too, the root node keeps no children and no
                // tooltip.
                string referenceListJsonConfigPath = Path.Combine(mcuApplication.AppConfigPlatformRootLocationFullName, "hardware", "ReferenceListing.json");
                if (File.Exists(referenceListJsonConfigPath))
                {
                    nd.ToolTipText = "Reference";
                    this.AddHelpItemsToNodeFromJSON(referenceListJsonConfigPath, nd);
                }
            }

            // The root is selected and expanded whether or not it received any children.
            listBoxHelp.SelectedNode = nd;
            nd.Expand();

            listBoxHelp.BorderStyle = BorderStyle.None;
            listBoxHelp.HotTracking = true;
        }

        private void AddHelpItemsToNodeFromJSON(string jsonPath, TreeNode nd)
        {

            string[] lstTerms = new string[] { };
            // The search text is lower-cased and split on single spaces; with an empty search box
            // lstTerms stays an empty array.
            if (!string.IsNullOrEmpty(this.SearchTextBox.Text)) lstTerms = this.SearchTextBox.Text.ToLower().Split(" ".ToCharArray());

            // All categories are grouped under one fixed vendor node, which is added to nd even
            // when no category survives the filter.
            TreeNode vendor = new TreeNode("www.arduino.cc");
            vendor.Expand();

            using (StreamReader r = File.OpenText(jsonPath))
            {
                JObject jsonObject = JObject.Parse(r.ReadToEnd());

                foreach (JToken jToken in jsonObject.Children())
                {
                    // Each top-level property name becomes a category and its items are read
                    // from the property itself. Its value must be an array of objects that each have "name"
                    // and "url".
                    TreeNode codeCategory = new TreeNode(((JProperty)jToken).Name);
                    codeCategory.ToolTipText = ((JProperty)jToken).Name;


                    // Elements are cast to JObject and read with GetValue, and nothing here
                    // catches the exceptions that a non-object element or a missing "name" or
                    // "url" raises, so they propagate out of drawContribModel.
                    foreach (JObject codeListingItem in ((JProperty)jToken).Value)
                    {

                        string key = codeListingItem.GetValue("name").ToString();
                        if (this.isKeywordMatch(key, lstTerms))
                        {
                            TreeNode itemListing = new TreeNode(key);
                            // The URL is kept in Tag so the item can be opened later; the visible
                            // text is only the name.
                            itemListing.Tag = codeListingItem.GetValue("url").ToString();
                            itemListing.ToolTipText = key;

                            codeCategory.Nodes.Add(itemListing);
                            codeCategory.Expand();
                        }
                    }

                    // Categories with no matching items are dropped, so a search can hide a whole
                    // category.
                    if (codeCategory.Nodes.Count > 0) vendor.Nodes.Add(codeCategory);
                }

            }

            nd.Nodes.Add(vendor);
        }

        private void AddHelpItemsToNode(DirectoryInfo hf, TreeNode nd)
        {
            string[] lstTerms = new string[] { };
            if (!string.IsNullOrEmpty(this.SearchTextBox.Text)) lstTerms = this.SearchTextBox.Text.ToLower().Split(" ".ToCharArray());

            // Recurses into each subfolder with a fresh node, and attaches that node only if
            // something was added below it.
            DirectoryInfo[] dirItems = hf.GetDirectories("*.*");
            foreach (DirectoryInfo dirItem in dirItems)
            {
                // Hidden dot folders, asset folders with exact names, and any folder whose name
                // contains the jQuery host are not shown.
                if(dirItem.Name.StartsWith("."))
                {
                    continue;
                }
                if (dirItem.Name == "skins")
                {
                    continue;
                }
                if (dirItem.Name.IndexOf("code.jquery.com") > -1)
                {
                    continue;
                }
                if (dirItem.Name == "fonts")
                {
                    continue;
                }
                if (dirItem.Name == "font")
                {
                    continue;
                }
                if (dirItem.Name == "css")
                {
                    continue;
                }
                TreeNode dirItemNode = new TreeNode(dirItem.Name);
                dirItemNode.ToolTipText = dirItem.FullName;

                this.AddHelpItemsToNode(dirItem, dirItemNode);

                // IsExpanded works as a "has content" flag here: a node is expanded only when a
                // matching file or a non-empty subfolder was added to it, so folders left empty
                // after filtering are dropped.
                if (dirItemNode.IsExpanded)
                {
                    nd.Nodes.Add(dirItemNode);
                    nd.Expand();
                }
            }
            FileInfo[] fileItems = hf.GetFiles("*.*");
            foreach (FileInfo fileItem in fileItems)
            {
                // The test uses the full path, so a match anywhere in the parent folders, in any
                // case, also skips the file.
                if ((fileItem.FullName.ToLower().IndexOf("linux") > -1) || (fileItem.FullName.ToLower().IndexOf("macosx") > -1)) continue;
                // ".md" is compared without lower-casing while the other extensions are
                // lower-cased, so "Index.HTML" is kept but "README.MD" is not.
                if (fileItem.Extension == ".md" || fileItem.Extension.ToLower() == ".htm" || fileItem.Extension.ToLower() == ".html" || fileItem.Extension.ToLower() == ".doc" || fileItem.Extension.ToLower() == ".pdf")
                {
                    if (this.isKeywordMatch(fileItem.Name, lstTerms))
                    {
                        TreeNode fileItemNode = new TreeNode(fileItem.Name);
                        // The full path is kept in Tag so the document can be opened later.
                        fileItemNode.Tag = fileItem.FullName;
                        fileItemNode.ToolTipText = fileItem.FullName;
                        nd.Nodes.Add(fileItemNode);
                        nd.Expand();
                    }
                }
            }
        }

        /// <summary>
        /// The order matters: store the application, record the parent, hook hover, draw the tree,
        /// then show info for Nodes[0], the "Reference" root that drawContribModel always adds.
        /// Always returns true.
        /// </summary>
        public override bool initUI(MCUApplication _mcuapp)
        {
            this.mcuApp = _mcuapp;

            this.parent_ui = this.Parent;

            listBoxHelp.NodeMouseHover += new System.Windows.Forms.TreeNodeMouseHoverEventHandler(this.listUI_NodeHover);
            this.drawContribModel();
            this.setInfoPanelHeight(10);
            this.showContributedInfoDetail(listUI.Nodes[0]);
            return true;
        }

        void listUI_NodeHover(object sender, System.Windows.Forms.TreeNodeMouseHoverEventArgs e)
        {
            this.showContributedInfoDetail(e.Node);

        }


        /// <summary>
        /// Builds the HTML with infoAsHtml and hands it to the string overload for display.
        /// </summary>
        public void showContributedInfoDetail(TreeNode Node)
        {
            string sTxt = infoAsHtml();
            showContributedInfoDetail(sTxt);

        }
        /// <summary>
        /// The header sits in an inner try and the link list in an outer try; both swallow
        /// exceptions, so a failure returns whatever HTML was built so far, possibly without the
        /// closing list tag.
        /// </summary>
        public string infoAsHtml()
        {
            string sHtml = "";

            try
            {
                string colorFontString = "#000000";
                try
                {
                    // With zero packages the header becomes a red setup warning instead of the
                    // package and board counts.
                    if (mcuApp.Packages.Count == 0)
                    {
                        colorFontString = "red";
                        sHtml += string.Format("<font color=\"{0}\">", colorFontString);
                        sHtml += string.Format("<b>{1}</b> boards found. Please complete the setup and ensure you have specified a valid IDE location. If you have specified an optional sketchbook folder make sure it exists. Check you have configured the IDE location against the correct type of IDE (such as:- Arduino 1.6, Arduino 1.0.x etc.)", mcuApplication.Packages.Count, mcuApplication.runtimeBoardsList.BoardsList.Count) + Constants.vbCrLf;
                        sHtml += "</font>";
                    }
                    else
                    {
                        sHtml += string.Format("<b>{0}</b> installed packages containing <b>{1}</b> boards and associated libraries", mcuApplication.Packages.Count, mcuApplication.runtimeBoardsList.BoardsList.Count) + Constants.vbCrLf;
                        sHtml += string.Format("<font color=\"{0}\">", colorFontString);
                        sHtml += string.Format(" for IDE Version <b>{0}</b>", mcuApp.getIdeVersionName());
                        sHtml += "</font>";
                    }
                }
                catch { }

                sHtml += "<ul style='margin-top: 3px;list-style-type: none;padding-left:10px;'>";

                // Links for installing from a zip are offered only when at least one package is
                // loaded; the folder links below are always added.
                if (mcuApp.Packages.Count > 0)
                {
                    sHtml += string.Format("<li><a title='Manually install a sketch library that is contained in a zip file. Click the rescan button after installing libraries to refresh this list and make them ready for code development use.' href=\"http://vm.cmd?c={0}\">Install a library from a zip</a></li>", "install-lib-from-zip");
                    sHtml += string.Format("<li><a title='Manually install new hardware that is contained in a zip file. The new hardware will appear in this list and on various menus after clicking rescan or restarting the IDE.' href=\"http://vm.cmd?c={0}\">Install new hardware from zip</a></li>", "install-hardware-from-zip");
                }
                // Each folder path appears both as the hover title and as the c query value of the
                // pseudo URL.
                sHtml += string.Format("<li><a title='{0}' href=\"http://vm_run_url.cmd?c={0}\">View the sketchbook folder</a></li>", mcuApp.getSketchbookFolder().FullName);
                sHtml += string.Format("<li><a title='{0}' href=\"http://vm_run_url.cmd?c={0}\">View the user libraries folder</a></li>", mcuApp.getSketchbookLibrariesFolder().FullName);
                sHtml += string.Format("<li><a title='This folder will only exist if you have custom or downloaded hardware installed\r\n{0}' href=\"http://vm_run_url.cmd?c={0}\">View user hardware folder</a></li>", mcuApp.getSketchbookHardwarePath);
                sHtml += string.Format("<li><a title='{0}' href=\"http://vm_run_url.cmd?c={0}\">View the current IDE folder</a></li>", mcuApp.IdePath);
                
                sHtml += "</ul>";
            }
            catch { }

            return sHtml;
        }

        /// <summary>
        /// vbCrLf is Environment.NewLine, appended after each header sentence.
        /// </summary>
        internal class Constants
        {
            internal static string vbCrLf = System.Environment.NewLine;
        }
    }
}
