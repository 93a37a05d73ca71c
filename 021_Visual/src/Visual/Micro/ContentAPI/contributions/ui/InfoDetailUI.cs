/*
 * Sets up an HTML detail view that suppresses script errors, allows dropped content and fills its
 * parent.
 */
using System.Windows.Forms;

namespace Visual.Micro.ContentAPI.contributions.ui
{
    public class InfoDetailUI : HtmlDetailUI
    {
        public InfoDetailUI()
        {
            ScriptErrorsSuppressed = true;
            AllowWebBrowserDrop = true;
            this.Name = "txtInfoDetail";
            this.Dock = DockStyle.Fill;
        }
    }
}
