// STAND-IN for the outside flat-style tab control (FlatTabControl). A WinForms TabControl that
// draws its tabs flat in the colours the caller sets (my*Color). Only the members the program uses.
using System.Drawing;
using System.Windows.Forms;

namespace Visual.Micro.FlatTabControl
{
    public class FlatTabControl : TabControl
    {
        private Color _back = SystemColors.Control, _fore = SystemColors.ControlText, _border = SystemColors.ControlDark;
        private Color _selBack = SystemColors.Window, _selFore = SystemColors.WindowText;

        public FlatTabControl()
        {
            DrawMode = TabDrawMode.OwnerDrawFixed;
        }

        public Color myBackColor { get => _back; set { _back = value; Invalidate(); } }
        public Color myForeColor { get => _fore; set { _fore = value; Invalidate(); } }
        public Color myBorderColor { get => _border; set { _border = value; Invalidate(); } }
        public Color mySelectedTabBackColor { get => _selBack; set { _selBack = value; Invalidate(); } }
        public Color mySelectedTabForeColor { get => _selFore; set { _selFore = value; Invalidate(); } }

        protected override void OnDrawItem(DrawItemEventArgs e)
        {
            bool selected = e.Index == SelectedIndex;
            using (var back = new SolidBrush(selected ? _selBack : _back))
            using (var border = new Pen(_border))
            {
                e.Graphics.FillRectangle(back, e.Bounds);
                e.Graphics.DrawRectangle(border, e.Bounds);
            }
            TextRenderer.DrawText(e.Graphics, TabPages[e.Index].Text, Font, e.Bounds, selected ? _selFore : _fore,
                TextFormatFlags.HorizontalCenter | TextFormatFlags.VerticalCenter | TextFormatFlags.EndEllipsis);
        }
    }
}
