/*
 * Supplies the help-reference list's root item, whose redraw stores the given UI and shows a fixed
 * caption; HelpReferenceNodeArgs holds nothing.
 */
using Newtonsoft.Json.Linq;
using System.Windows.Forms;

namespace Visual.Micro.MicroManager.IdeInstalledSystemManager
{
    public class HelpReferenceNodeArgs
    {
    }

    public class IdeHelpReferenceManagerUIListItemRoot : IdeHelpReferenceManagerUIListItemSectionBase
    {
        public override void redraw(IdeHelpReferenceManagerUI ui)
        {
            managerUI = ui;
            base.Text = "Help references overview root";
        }
    }
}
