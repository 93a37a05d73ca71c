using System;
using System.Windows.Forms;

namespace cc.arduino.contributions.ui
{
	/// <summary>
	/// Browser panel whose clicked links are cancelled and handled here as commands or pages opened
	/// outside the panel.
	/// </summary>
	public class HtmlDetailUI : WebBrowser
	{
		public DownloadManagerUIBase managerUI;

		public processing.app.MCUApplication mcuApp { get { return managerUI.mcuApp; } }

		private bool bCancel = false;
		private string lastClickedHRef = "";
		public HtmlDetailUI()
		{
			Navigating += new WebBrowserNavigatingEventHandler(OnNavigating);
			DocumentCompleted += new WebBrowserDocumentCompletedEventHandler(OnDocumentCompleted);
		}

		// The OnDocumentComplete event is raised after the document has
		// been completely loaded and parsed.
		// Attaching our link handler for clicks has to be done after
		// the document is loaded, otherwise the document's own link click
		// handler would be called after ours, defeating our purpose.
		private void OnDocumentCompleted(object sender, WebBrowserDocumentCompletedEventArgs e)
		{
			for (int i = 0; i < Document.Links.Count; ++i)
			{
				// Attaching the click handler. Note that this is not the same as reassigning e.g. the html's onclick event.
				Document.Links[i].Click += new HtmlElementEventHandler(OnLinkClick);
			}
		}

		// This function is called by the runtime when one of the document's
		// links is clicked while the document containing the handler is loaded.
		private void OnLinkClick(object sender, EventArgs e)
		{
			HtmlElement element = (HtmlElement)sender;
			string id = element.Id;
			string href = element.GetAttribute("href");
			if (!String.IsNullOrEmpty(href))
			{
				// Only links with an href arm the cancel flag; the navigation that follows the
				// click is then intercepted.
				bCancel = true;
				lastClickedHRef = href;
			}
		}

		// We use this event to capture link attempts while the document is being loaded.
		private void OnNavigating(object sender, WebBrowserNavigatingEventArgs e)
		{
			if (bCancel)
			{
				try
				{
					e.Cancel = true;
					bCancel = false;
					// With intFeatures at 0 every link opens BuyVmUrl instead of its own target.
					if (processing.app.SketchBase.intFeatures == 0)
					{
						Visual.Micro.FileUtils.IOProcessUtils.launch(processing.app.SketchBase.BuyVmUrl);
						return;
					}


					// Url is the current document, so about:blank or an empty value falls back to
					// the href recorded on click.
					string clickedSource = Url.ToString();
					if (clickedSource == "about:blank" || clickedSource == "") clickedSource = lastClickedHRef;
					if (clickedSource == "") return;
					// Command links carry their command after "c="; an unknown command is ignored
					// and nothing is opened.
					if (clickedSource.IndexOf("http://vm.cmd/?c=") > -1)
					{
						clickedSource = clickedSource.Replace("http://vm.cmd/?c=", "");

						if (clickedSource == "install-lib-from-zip")
							mcuApp.ExtractLibraryFromZip();
						else
							if (clickedSource == "install-hardware-from-zip")
							mcuApp.ExtractHardwareFromZip();
						else
							if (clickedSource == "reload-mcu-app") processing.app.SketchBase.ToolChainReloadRequired = true;
						return;
					}

					if (clickedSource.IndexOf("http://vm_run_url.cmd/?c=") > -1)
					{
						clickedSource = clickedSource.Replace("http://vm_run_url.cmd/?c=", "");
						// Only absolute http or https addresses are launched; anything else is
						// dropped.
						if (IsWebAddress(clickedSource))
							Visual.Micro.FileUtils.IOProcessUtils.launch(clickedSource);
						return;
					}
					else
					{
						if (IsWebAddress(clickedSource))
							Visual.Micro.FileUtils.IOProcessUtils.launch(clickedSource);
						return;
					}

				}
				catch (Exception ee)
				{
					MessageBox.Show("An error occurred clicking this link\r\n\r\n" + ee.Message);
				}
			}

		}

		private static bool IsWebAddress(string url)
		{
			Uri uri;
			return Uri.TryCreate(url, UriKind.Absolute, out uri)
				&& (uri.Scheme == Uri.UriSchemeHttp || uri.Scheme == Uri.UriSchemeHttps);
		}
	}
}
