/*
 * Provides WinForms parts for a download manager view: tree nodes that show a progress suffix,
 * collect per-item errors and carry a sort key, and a browser control that intercepts link clicks
 * in its HTML. A click on a link with an href marks the next navigation for cancellation. The
 * navigating handler then runs an in-app command, launches an external URL or opens the store
 * page, instead of letting the browser move away.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using Newtonsoft.Json.Linq;
using Visual.Micro.FileUtils;
using Visual.Micro.TorneZaAPI;

namespace Visual.Micro.ContentAPI.contributions.ui
{
	public class DownloadManagerUIListItem : TreeNode
	{
        string lastProgressString ="";
        private Dictionary<string,Exception> _errors;

        /// <summary>
        /// Removes the previous suffix before appending the new one, so only one shows. For
        /// example, ShowProgress(40,"%") after ShowProgress(20,"%") turns "Lib (20%)" into "Lib
        /// (40%)".
        /// </summary>
        public void ShowProgress(int i,string sUnitName)
        {
                string progressString = " ("+i.ToString()+sUnitName+")";
                if (!string.IsNullOrEmpty(lastProgressString)) Text = Text.Replace(lastProgressString,"");
                Text = Text+progressString;
                lastProgressString = progressString;
        }
        


        public Dictionary<string,Exception> Errors
        {
            get
            {
                // Created on first read, so clearErrorMessages, which sets null, leaves an empty
                // dictionary behind.
                if (_errors==null) _errors = new Dictionary<string, Exception>();
                return _errors;
            }
            set { _errors = value; }
        }
        public void AddError(string s)
        {
            // The message is the key, so adding the same message twice makes Dictionary.Add throw
            // ArgumentException.
            Errors.Add(s, new Exception(s) );
        }
        public void AddError(string s,Exception ex)
        {
            Errors.Add(s, ex);
        }

        public string[] getErrorMessages()
        {
            return Errors.Keys.ToArray();
        }

        public void clearErrorMessages()
        {
            Errors = null;
        }

    }

    /// <summary>
    /// A custom type of <see cref="TreeNode"/> that can be sorted by text or specifically specified sort text or by numeric value
    /// </summary>
    public class DownloadManagerUISortableTreeNode:DownloadManagerUIListItem
    {
        /// <summary>
        /// How we want this node to be sorted using the custom comparer.
        /// </summary>
        private string _SortString = null;
        private int _SortNum = 0;
        /// <summary>
        /// Specify some sort text to sort on.
        /// </summary>
        public string SortString
        { 
            get { return _SortString; }
            // Only null switches back to text sorting; a non-null value leaves SortType as it was.
            set { _SortString = value; if (_SortString==null) SortType = DownloadManagerUITreeNodeSortTypes.UseNodeText;}
        }
            /// <summary>
            /// Specify a numeric number to sort on
            /// </summary>
            public int SortInt {
                get { return _SortNum; }
                // Any assignment, including 0, switches the node to numeric sorting.
                set { _SortNum = value; SortType = DownloadManagerUITreeNodeSortTypes.UseNumeric; }
        }

        public DownloadManagerUITreeNodeSortTypes SortType = DownloadManagerUITreeNodeSortTypes.UseNodeText;

    }



    public class HtmlDetailUI:WebBrowser
    {
        public DownloadManagerUIBase managerUI;
        /// <summary>
        /// Reads through managerUI, so that field must be assigned before a command link calls into
        /// mcuApp.
        /// </summary>
        public MCUApplication mcuApp { get { return managerUI.mcuApp; } }


        public HtmlDetailUI()
        {
            Navigating += OnNavigating;
            DocumentCompleted += OnDocumentCompleted;
        }

        /// <summary>
        /// Set by a link click and consumed by the next Navigating event; navigations not started
        /// from a link click pass through untouched.
        /// </summary>
        private bool bCancel = false;
        private string lastClickedHRef = "";

        private void OnDocumentCompleted(object sender, WebBrowserDocumentCompletedEventArgs e)
        {
            for (int i = 0; i < this.Document.Links.Count; i++)
            {
                // Handlers are attached again after every load, because each load brings a new set
                // of link elements.
                this.Document.Links[i].Click += OnLinkClick;
            }
        }

        private void OnLinkClick(object sender, EventArgs e)
        {

            HtmlElement link = (HtmlElement)sender;
            string sTabIndex = link.Id;
            string sHref = link.GetAttribute("href");
			// Links without an href leave the flag clear, so their navigation proceeds normally.
			if(!string.IsNullOrEmpty(sHref))
			{
				bCancel = true;
				lastClickedHRef = sHref;
			}
        }


        private void OnNavigating(object sender, WebBrowserNavigatingEventArgs e)
        {
            if (bCancel)
            {
                try
                {
					// Cancelling first keeps the browser on the current page whichever branch
					// follows, even if one of them throws.
					e.Cancel = true;
                    bCancel = false;
		    // When intFeatures is zero, every intercepted link opens the store page and nothing
		    // else runs.
		    if (TorneZaAPI.SketchBase.intFeatures == 0) 
                	{
                	   IOProcessUtils.launch(TorneZaAPI.SketchBase.BuyVmUrl);// jump to the store page
                	    return;
		    }

                    string s = e.Url == null ? "" : e.Url.ToString();
                    // When the target has no real URL, such as about:blank, fall back to the href
                    // captured on click.
                    if (s == "about:blank" || s == "") s = lastClickedHRef;
                    if (s == "") return;
					// The text after the command prefix must match one of three names exactly. Any
					// other command is ignored, and the return stops it from being launched as a
					// URL.
					if (s.IndexOf("http://vm.cmd/?c=") > -1)
					{
						s = s.Replace("http://vm.cmd/?c=", "");
						if (s == "install-lib-from-zip")
							mcuApp.ExtractLibraryFromZip();
						else if (s == "install-hardware-from-zip")
							mcuApp.ExtractHardwareFromZip();
                        else if (s == "reload-mcu-app")
                            TorneZaAPI.SketchBase.ToolChainReloadRequired = true;
						return;
					}
					if (s.IndexOf("http://vm_run_url.cmd/?c=") > -1)
					{
						// Stripping the prefix leaves the embedded target address, which still has
						// to pass IsLaunchableLink.
						s = s.Replace("http://vm_run_url.cmd/?c=", "");
						if (IsLaunchableLink(s))
							IOProcessUtils.launch(s);
					}
					else
					{
						if (IsLaunchableLink(s))
							IOProcessUtils.launch(s);
					}
                }
				catch (Exception ex)
                {
                    // Failures from launching or from commands are shown to the user instead of
                    // escaping the event handler.
                    MessageBox.Show("An error occurred clicking this link\r\n\r\n" + ex.Message);
                }
            }
        }

        private static bool IsLaunchableLink(string s)
        {
            Uri uri;
            // Relative paths fail here, and the scheme check rejects anything other than http,
            // https or mailto, such as file.
            if (!Uri.TryCreate(s, UriKind.Absolute, out uri)) return false;
            return uri.Scheme == Uri.UriSchemeHttp || uri.Scheme == Uri.UriSchemeHttps || uri.Scheme == Uri.UriSchemeMailto;
        }
    }// end of HtmlDetailUI

}
