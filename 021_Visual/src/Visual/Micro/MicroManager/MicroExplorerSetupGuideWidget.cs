/*
 * A browser control that fills its parent, shows pages of a documentation site by name, and
 * redirects links aimed at localhost onto that site.
 */
using System;
using System.ComponentModel;
using System.Windows.Forms;

namespace Visual.Micro.MicroManager
{
	[DesignerCategory("")]
	public class MicroExplorerSetupGuideWidget : WebBrowser
	{
		string VmDocUrl = "https://www.docs-site.example/documentation/";
		public MicroExplorerSetupGuideWidget()
		{
			Dock = DockStyle.Fill;
			Navigating += OnNavigating;
		}
		void NavigateVmDoc(string sName)
		{
			var url = VmDocUrl + sName;
			// Navigates only when the target differs from the current address, so repeated calls
			// don't reload the page.
			if (Url==null || Url.ToString()!=url.ToString())
				Navigate(url);

		}
		public void ShowVmDocIndex()
		{
			NavigateVmDoc("index.html");
		}
		public void ShowVmDocFirstStepsSetupGuide()
		{
			NavigateVmDoc("First-steps.html");
		}

		internal void OnNavigating(object sender, WebBrowserNavigatingEventArgs e)
		{
			var url = e.Url.ToString();
			if (url.IndexOf("http://localhost/") == 0)
			{
				var localRelative = url.Replace("http://localhost/", VmDocUrl);
				e.Cancel = true;
				Navigate(localRelative);
			}
		}
	}
}
