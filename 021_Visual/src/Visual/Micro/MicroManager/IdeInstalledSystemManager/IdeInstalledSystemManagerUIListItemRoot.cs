/*
 * Supplies the installed-system list's root item, whose redraw stores the given UI and shows a
 * fixed caption; InstallableNodeArgs holds nothing.
 */
using Newtonsoft.Json.Linq;
using System.Windows.Forms;

namespace Visual.Micro.MicroManager.IdeInstalledSystemManager
{
    public class InstallableNodeArgs
    {
    }

    public class IdeInstalledSystemManagerUIListItemRoot : IdeInstalledSystemManagerUIListItemSectionBase
    {
        public override void redraw( IdeInstalledSystemManagerUI ui )
        {
            managerUI = ui;
            base.Text = "IDE installed overview root";

        }
    }
}
