/*
 * Builds a docked manager panel: a search tool strip at the top, a tree list above an HTML detail
 * pane in a split container, and a status strip with a progress bar at the bottom. Subclasses fill
 * the list by overriding drawContribModel; the base version only shows a placeholder node. Typing
 * in the search box sets a flag and starts an 800 ms timer, and on the next tick the list is
 * redrawn only if the text differs from the last drawn filter. The status methods write to the
 * bottom label and pump the message loop, so text appears while work continues on the UI thread.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.IO;
using Visual.Micro.ContentAPI.contributions.ui;
using Visual.Micro.ContentAPI.contributions.packages;

namespace Visual.Micro.ContentAPI.contributions.ui
{
    public class DownloadManagerUIBase : ToolStripContainer
    {
        /// <summary>
        /// Set by initUI.
        /// </summary>
        public Visual.Micro.TorneZaAPI.MCUApplication mcuApp;
        /// <summary>
        /// Panel1 holds the tree list and Panel2 holds the detail pane.
        /// </summary>
        internal System.Windows.Forms.SplitContainer bodyContainer;
        DownloadManagerUIList _listUI;
        /// <summary>
        /// Starts empty, so a timer tick with an empty search box does not redraw.
        /// </summary>
        private string _lastDrawnFilter = "";
        /// <summary>
        /// Set on each keystroke and cleared by the next timer tick.
        /// </summary>
        bool filterKeywordChanged = false;
        System.Windows.Forms.Timer uiTimer = null;
        InfoDetailUI ctlInfoDetail;
        ToolStripLabel lblStatusText;
        public ToolStripTextBox SearchTextBox;
        public ToolStripButton ReloadIdeButton;
        public ToolStripButton SearchTextButton;
        public ToolStripButton CheckForUpdatesButton;
        /// <summary>The explorer window that hosts this panel (late bound).</summary>
        public dynamic microPlatformExplorer;
        /// <summary>Node colours set by the host; Color.Empty keeps the list's own colours.</summary>
        public System.Drawing.Color Color_DataNodeFore = System.Drawing.Color.Empty;
        public System.Drawing.Color Color_MenuNodeFore = System.Drawing.Color.Empty;
        public System.Drawing.Color Color_MenuNodeBack = System.Drawing.Color.Empty;
        ToolStripProgressBar progressStatus;
        private ToolTip toolTip;

        /// <summary>
        /// Virtual so that subclasses can extend setup. The base version only stores the
        /// application and reports success.
        /// </summary>
        public virtual bool initUI(Visual.Micro.TorneZaAPI.MCUApplication _mcuapp)
        {
            mcuApp = _mcuapp;
            return true;
        }
   
        /// <summary>
        /// The timer is created on first read, so the private field may be null until the search
        /// box first changes.
        /// </summary>
        private System.Windows.Forms.Timer UITimer
        {
            get
            {
                if (uiTimer == null)
                    UITimerCreate();
                return uiTimer;
            }
            set
            {
                uiTimer = value;
            }
        }

        private void UITimerCreate()
        {
            uiTimer = new System.Windows.Forms.Timer();
            // In milliseconds. This is the delay between typing and the filtered redraw.
            uiTimer.Interval = 800;
            uiTimer.Tick += new EventHandler(OnUITimerTick);
        }

        public DownloadManagerUIList listUI
        {
            get
            {
                return _listUI;
            }
            set
            {
                _listUI = value;
            }
        }

        public InfoDetailUI InfoDetailUI
        {
            get
            {
                return ctlInfoDetail;
            }
        }

        public object getInfoDetailTag()
        {
            return ctlInfoDetail.Tag;
        }

        public void setToolTip(Control ctl, string stip)
        {
            setToolTip(ctl, stip, "");
        }
        /// <summary>
        /// A null tip is replaced by defaultText; the two-argument overload passes "".
        /// </summary>
        public void setToolTip(Control ctl, string stip, string defaultText)
        {
            if (stip == null)
                stip = defaultText;
            toolTip.SetToolTip(ctl, stip);
        }

        /// <summary>
        /// True when the text holds every search term, ignoring case; no terms match everything.
        /// </summary>
        public bool isKeywordMatch(string text, string[] terms)
        {
            // Example: text "Servo Motor Library" with terms ["servo","lib"] matches, while
            // ["servo","stepper"] does not. Terms match as substrings, empty terms are skipped,
            // and null text is treated as "".
            if (terms == null) return true;
            string t = (text ?? "").ToLower();
            foreach (string term in terms)
                if (!string.IsNullOrEmpty(term) && !t.Contains(term.ToLower())) return false;
            return true;
        }

        public void setInfoPanelHeight(int h)
        {
            // Fixing Panel2 makes it keep its height when the control is resized. Example: a
            // height of 400, splitter width 4 and h 100 give a splitter distance of 296.
            bodyContainer.FixedPanel = FixedPanel.Panel2;
            bodyContainer.SplitterDistance = bodyContainer.Height - bodyContainer.SplitterWidth - h;
        }

        private void CancelMouse(object sender, MouseEventArgs e)
        {
        }

        private void topToolStrip_EndDrag(object sender, EventArgs e)
        {
            // After a drag the strip is put back in the top panel, so it cannot be docked anywhere
            // else.
            ToolStrip tstp = (ToolStrip)sender;
            if (tstp.Parent != TopToolStripPanel)
                tstp.Parent = TopToolStripPanel;
        }

        private void bottomToolStrip_EndDrag(object sender, EventArgs e)
        {
            // The bottom strip is likewise always returned to the bottom panel.
            ToolStrip tstp = (ToolStrip)sender;
            if (tstp.Parent != BottomToolStripPanel)
                tstp.Parent = BottomToolStripPanel;
        }

        public DownloadManagerUIBase()
        {
            base.TopToolStripPanelVisible = true;

            toolTip = new System.Windows.Forms.ToolTip(); ;
            
            //
            // bodyContainer
            //
            bodyContainer = new System.Windows.Forms.SplitContainer();
            this.bodyContainer.Name = "bodyContainer";
            this.bodyContainer.Orientation = System.Windows.Forms.Orientation.Horizontal;
            this.bodyContainer.Dock = System.Windows.Forms.DockStyle.Fill;
            this.bodyContainer.Panel2.AutoScroll = true;
            this.bodyContainer.Panel1MinSize = 30;
            this.bodyContainer.Panel2MinSize = 20;
            ContentPanel.Controls.Add(this.bodyContainer);
            //
            // listUI
            //
            listUI = new Visual.Micro.ContentAPI.contributions.ui.DownloadManagerUIList();
            // Every selection is cancelled, so list nodes are never marked as selected.
            this.listUI.BeforeSelect += new System.Windows.Forms.TreeViewCancelEventHandler(this.listUI_BeforeSelect);
            this.listUI.BorderStyle = System.Windows.Forms.BorderStyle.None;
            this.listUI.Dock = System.Windows.Forms.DockStyle.Fill;
            this.listUI.HotTracking = true;
            this.listUI.ShowNodeToolTips = true;
            this.bodyContainer.Panel1.Controls.Add(this.listUI);
            // This node stays until drawContribModel clears the list.
            System.Windows.Forms.TreeNode __waitNode = new System.Windows.Forms.TreeNode();
            __waitNode.Text = "Checking for updates. Please wait ...";
            listUI.Nodes.Add(__waitNode);
            //
            // ctlInfoDetail
            //
            ctlInfoDetail = new Visual.Micro.ContentAPI.contributions.ui.InfoDetailUI();
            // Gives the detail pane a reference back to this panel.
            ctlInfoDetail.managerUI = this;
            ctlInfoDetail.IsWebBrowserContextMenuEnabled = false;
            this.bodyContainer.Panel2.Controls.Add(ctlInfoDetail);

            this.TopToolStripPanelVisible = true;

            ToolStrip ts = new ToolStrip();
            ts.EndDrag += topToolStrip_EndDrag;
            TopToolStripPanel.Controls.Add(ts);

            ToolStripLabel lblURL = new ToolStripLabel();
            lblURL.Text = "Search";
            
            SearchTextBox = new ToolStripTextBox();
            SearchTextBox.AutoToolTip = true;
            SearchTextBox.ToolTipText = "Entering one or more words seperated by spaces will filter the list";

            SearchTextButton = new ToolStripButton();
            SearchTextButton.AutoToolTip = true;

            SearchTextButton.Text = "Refresh";
            SearchTextButton.ToolTipText = "Click to refresh the list";

            ReloadIdeButton = new ToolStripButton();
            ReloadIdeButton.AutoToolTip = true;
            
            ReloadIdeButton.Text = "Reload";
            // Hidden until a caller sets Visible; clicking it only sets a reload flag.
            ReloadIdeButton.Visible = false;
            ReloadIdeButton.ToolTipText = "Click to reload allowing library installation changes to ne used in the code editor";

            // Shown by the managers that can check their index for updates.
            CheckForUpdatesButton = new ToolStripButton();
            CheckForUpdatesButton.AutoToolTip = true;
            CheckForUpdatesButton.Text = "Check for updates";
            CheckForUpdatesButton.Visible = false;

            // Only the search box text drives the timed redraw; Refresh redraws at once.
            SearchTextBox.TextChanged += new EventHandler(OnFilterKeyWordsChanged);
            ReloadIdeButton.Click += new EventHandler(OnReloadClicked); 
            SearchTextButton.Click += new EventHandler(OnRefreshClicked);

            ts.Items.AddRange(new ToolStripItem[] { lblURL, SearchTextBox, SearchTextButton, CheckForUpdatesButton, ReloadIdeButton });

            this.BottomToolStripPanelVisible = true;

            ToolStrip ts2 = new ToolStrip();
            ts2.EndDrag += bottomToolStrip_EndDrag;
            BottomToolStripPanel.Controls.Add(ts2);

            lblStatusText = new System.Windows.Forms.ToolStripLabel();
            lblStatusText.Text = "Ready";

            progressStatus = new System.Windows.Forms.ToolStripProgressBar();
            progressStatus.Visible = false;

            ts2.Items.AddRange(new System.Windows.Forms.ToolStripItem[] { lblStatusText, progressStatus });
        }

        public void ShowFinalListOfMessages(List<string> msgs, string dTitle)
        {
            StringWriter s = new StringWriter();
            try
            {
                // Walks from the last message to the first. Example: ["a","b"] shows "b" then "a"
                // in the box and leaves "a" on the label. Empty entries are skipped.
                for (int i=msgs.Count-1; i >= 0; i--)
                {
                    string msg = msgs[i];
                    if (string.IsNullOrEmpty(msg))
                        continue;
                    lblStatusText.Text = msg;
                    s.WriteLine(msg);
                }
            }
            catch { }
            // The message box appears only if at least one non-blank message was written.
            if (string.IsNullOrEmpty(s.ToString().Trim()))
                return;
            Application.DoEvents();
            MessageBox.Show(s.ToString(), dTitle);
        }
        public void ShowStatus(List<string> msgs, bool alertIfOne)
        {
            // The progress bar is hidden even when there are no messages.
            progressStatus.Visible = false;
            if (msgs == null)
                return;
            if (msgs.Count == 0)
                return;
            if (msgs.Count == 1)
            {
                // With a single message, alertIfOne chooses between a modal box and the status
                // label.
                if (alertIfOne)
                {
                    MessageBox.Show(msgs[0]);
                }
                else
                {
                    ShowStatus(msgs[0]);
                }
                Application.DoEvents();
            }
            else
            {
                // Several messages are cycled on the label from last to first, with a 500 ms
                // blocking pause each. For example, 4 messages hold the UI thread about 2 s and
                // leave msgs[0] showing.
                for (int i=msgs.Count-1; i >= 0; i--)
                {
                    string msg = msgs[i];
                    lblStatusText.Text = msg;
                    System.Threading.Thread.Sleep(500);
                    Application.DoEvents();
                }
            }
        }
        public void ShowStatus(string msg)
        {
            progressStatus.Visible = false;
            // An empty message resets the label to "Ready".
            lblStatusText.Text = (msg == "") ? "Ready" : msg;
            Application.DoEvents();
        }
        public void ShowStatus(string msg, int progress)
        {
            progressStatus.Visible = false;
            lblStatusText.Text = msg;
            // The value must lie within the bar's Minimum and Maximum, 0 to 100 by default, or the
            // assignment throws.
            progressStatus.Value = progress;
        }

        /// <summary>
        /// Wraps an HTML fragment in a full page with a small-font style. The fragment is inserted
        /// as is, not encoded.
        /// </summary>
        public void showInfoDetailSnippet(string s)
        {
            StringWriter sw = new StringWriter();
            sw.WriteLine("<!doctype html>");
            sw.WriteLine("<html lang=\"en-GB\"><head><meta content=\"IE=edge\" http-equiv=\"X-UA-Compatible\">");
            sw.WriteLine("<meta content=\"text/html; charset=UTF-8\" http-equiv=\"content-type\">");
            sw.WriteLine("<style>body{overflow-y:auto;font-size:10px;line-height:12px;font-family:'Segoe UI',Tahoma,Helvetica,Sans-Serif;font-weight:400}</style>");
            sw.WriteLine("</head>\r\n<body>");
            sw.WriteLine(s);
            sw.WriteLine("</body>\r\n</html>");
            ctlInfoDetail.DocumentText = sw.ToString();
        }

        /// <summary>
        /// Expects a complete HTML document and shows it unchanged.
        /// </summary>
        public void showInfoDetail(string s)
        {
            ctlInfoDetail.DocumentText = s;
        }
        public void showContributedInfoDetail(string s)
        {
            StringWriter sw = new StringWriter();
            sw.WriteLine("<!doctype html>");
            sw.WriteLine("<html lang=\"en-GB\"><head><meta content=\"IE=edge\" http-equiv=\"X-UA-Compatible\">");
            sw.WriteLine("<meta content=\"text/html; charset=UTF-8\" http-equiv=\"content-type\">");
            // When intFeatures is 0 or the panel is disabled, the page gets a silver background
            // and a red notice above the content. The same test is repeated below for the notice.
            if (Visual.Micro.TorneZaAPI.SketchBase.intFeatures == 0 || !Enabled)
                sw.WriteLine("<style>body{background-color:silver;overflow-y:auto;font-size:10px;line-height:12px;font-family:'Segoe UI',Tahoma,Helvetica,Sans-Serif;font-weight:400}</style>");
            else
                sw.WriteLine("<style>body{overflow-y:auto;font-size:10px;line-height:12px;font-family:'Segoe UI',Tahoma,Helvetica,Sans-Serif;font-weight:400}</style>");
            sw.WriteLine("</head>\r\n<body>");
            if (Visual.Micro.TorneZaAPI.SketchBase.intFeatures == 0 || !Enabled)
                sw.WriteLine("<span style='color:red'>Some features are only available in the full version</span><br /><br />");
            sw.WriteLine(s);
            sw.WriteLine("</body>\r\n</html>");
            ctlInfoDetail.DocumentText = sw.ToString();
        }

        private void listUI_BeforeSelect(object sender, TreeViewCancelEventArgs e)
        {
            e.Cancel = true;
        }
        /// <summary>
        /// Sets the control's Text, not DocumentText, unlike showInfoDetail, whose name differs
        /// only in case.
        /// </summary>
        public void ShowInfoDetail(string msg)
        {
            ctlInfoDetail.Text = msg;
        }

        /// <summary>
        /// Subclasses override this method to fill the list. The base version clears the list and
        /// leaves one explanatory node.
        /// </summary>
        public virtual void drawContribModel()
        {
            TreeNode __genericNode = new TreeNode();
            listUI.Nodes.Clear();
            __genericNode.Text = "This is the generic handler for the manager ui. This event needs to be handled by the caller!";
            listUI.Nodes.Add(__genericNode);
        }

        private void redrawIfFilterChanged()
        {
            if (_lastDrawnFilter != SearchTextBox.Text)
            {
                // The filter is recorded before drawing, so a draw that throws is not retried for
                // the same text.
                _lastDrawnFilter = SearchTextBox.Text;
                redraw();
            }
        }

        private void redraw()
        {
            try
            {
                // Any exception from drawContribModel is caught and its message is put on the
                // status label.
                ShowStatus("Please wait. Reloading the list view ...");
                drawContribModel();
            }
            catch (Exception e)
            {
                ShowStatus(e.Message);
            }
        }
        public virtual void OnFilterKeyWordsChanged(object sender, EventArgs e)
        {
            filterKeywordChanged = true;
            // Setting Enabled and calling Start both turn the timer on.
            UITimer.Enabled = true;
            UITimer.Start();
        }
        public void OnRefreshClicked(object sender, EventArgs e)
        {
            // Redraws whether or not the filter changed, and leaves _lastDrawnFilter as it is.
            redraw();
        }

        public void OnReloadClicked(object sender, EventArgs e)
        {
            ShowStatus("Please wait. Reloading tool chain configuration ...");
            // Only raises the static flag; the reload itself happens wherever that flag is read.
            Visual.Micro.TorneZaAPI.SketchBase.ToolChainReloadRequired = true;
        }

        private void OnUITimerTick(object sender, EventArgs e)
        {
            if (filterKeywordChanged)
            {
                // The timer is only started together with this flag, so the first tick after
                // typing stops it and redraws if the text changed.
                filterKeywordChanged = false;
                UITimer.Enabled = false;
                UITimer.Stop();
                redrawIfFilterChanged();
            }
        }
    }
}
