/*
 * An HtmlDetailUI that fills its parent, hides script errors and allows drag-and-drop navigation,
 * while keeping the base class's link interception.
 */
using System.Windows.Forms;

namespace cc.arduino.contributions.ui
{
	public class InfoDetailUI : HtmlDetailUI
	{
		public InfoDetailUI()
		{
			ScriptErrorsSuppressed = true;
			AllowWebBrowserDrop = true;

			Name = "txtInfoDetail";
			Dock = DockStyle.Fill;
		}
	}
}
