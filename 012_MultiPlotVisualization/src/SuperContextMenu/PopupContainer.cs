using System.Windows.Forms;

namespace SuperContextMenu
{
    /// <summary>A drop-down that shows one control, e.g. a grid cell's picker.</summary>
    public class PopupContainer : ToolStripDropDown
    {
        public PopupContainer(Control content)
        {
            Padding = Padding.Empty;
            AutoSize = false;
            ToolStripControlHost host = new ToolStripControlHost(content) { Margin = Padding.Empty, Padding = Padding.Empty, AutoSize = false, Size = content.Size };
            Size = content.Size;
            Items.Add(host);
        }
    }
}
