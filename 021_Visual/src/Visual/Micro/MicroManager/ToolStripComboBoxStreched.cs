/*
 * Lets a toolstrip combo box stretch over the width that other visible items leave free, shared
 * evenly when several stretched boxes sit on one strip.
 */
using System.Drawing;
using System.Windows.Forms;

namespace Visual.Micro.MicroManager
{
    public class ToolStripComboBoxStreched : ToolStripComboBox
    {
        public override Size GetPreferredSize(Size constrainingSize)
        {
            // Overflow menus and vertical strips keep the default size.
            if (this.IsOnOverflow || (this.Owner.Orientation == Orientation.Vertical))
                return this.DefaultSize;

            int foundWidth = this.Owner.DisplayRectangle.Width;

            if (this.Owner.OverflowButton.Visible)
                foundWidth -= this.Owner.OverflowButton.Width + this.Owner.OverflowButton.Margin.Horizontal;

            int found = 0;
            foreach (ToolStripItem tsi in this.Owner.Items)
            {
                if (tsi.IsOnOverflow)
                    continue;
                // Stretched boxes count only their margins, since their width is the one being
                // computed.
                if (tsi is ToolStripComboBoxStreched)
                {
                    found ++;
                    foundWidth -= tsi.Margin.Horizontal;
                }
                else
                {
                    foundWidth -= tsi.Width + tsi.Margin.Horizontal;
                }
            }

            // Example: 400 pixels left with two stretched boxes gives each 200.
            if (found > 1) foundWidth /=found;

            // Never narrower than the default width.
            if (foundWidth < this.DefaultSize.Width) foundWidth = this.DefaultSize.Width;

            Size size = base.GetPreferredSize(constrainingSize);
            size.Width = foundWidth;

            return size;
        }
    }
}
