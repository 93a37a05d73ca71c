/*
 * Provides grid-cell drop-down content made of a drop-down-list ComboBox that is owner drawn and
 * sized to the cell. Showing the control opens the list, and a user's pick closes the enclosing
 * ToolStripDropDown. Subclasses add items, draw them and override OnComboIndexChanged to read the
 * choice. ColorPickerPopup lists a sixteen-colour palette, adds the starting colour when it is not
 * among them, and exposes the result as SelectedColor.
 */
using System;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;

namespace MultiPlotVisualization
{
    /// <summary>
    /// Content of a grid cell's drop-down: an owner-drawn list whose pick closes the drop-down.
    /// </summary>
    public class GraphicalPopupBase : UserControl
    {
        protected ComboBox comboBox;
        protected Size relatedCellSize;

        public GraphicalPopupBase(int width, Size relatedCellSize, Font font)
        {
            this.relatedCellSize = relatedCellSize;
            Font = font;
            comboBox = new ComboBox
            {
                DropDownStyle = ComboBoxStyle.DropDownList,
                DrawMode = DrawMode.OwnerDrawFixed,
                ItemHeight = Math.Max(16, relatedCellSize.Height - 4),
                Font = font,
                Dock = DockStyle.Fill,
            };
            // Also fires when code sets SelectedIndex, as the ColorPickerPopup constructor does,
            // so the subclass always sees the initial selection.
            comboBox.SelectedIndexChanged += (s, e) => OnComboIndexChanged();
            // SelectionChangeCommitted fires only on a user pick, so setting the initial selection
            // in code does not close the popup. The popup is closed only when its parent is a
            // ToolStripDropDown.
            comboBox.SelectionChangeCommitted += (s, e) => (Parent as ToolStripDropDown)?.Close(ToolStripDropDownCloseReason.ItemClicked);
            Controls.Add(comboBox);
            // Only the closed combo's height is reserved, because the list itself drops below it.
            Size = new Size(width, comboBox.Height);
        }

        internal virtual void OnComboIndexChanged()
        {
        }

        protected override void OnVisibleChanged(EventArgs e)
        {
            base.OnVisibleChanged(e);
            // Opens the list as soon as the popup appears. It waits until the window handle
            // exists.
            if (Visible && IsHandleCreated) comboBox.DroppedDown = true;
        }
    }

    public class ColorPickerPopup : GraphicalPopupBase
    {
        private static readonly Color[] Palette =
        {
            Color.Black, Color.Gray, Color.Maroon, Color.Red, Color.Olive, Color.Yellow, Color.Green, Color.Lime,
            Color.Teal, Color.Cyan, Color.Navy, Color.Blue, Color.Purple, Color.Magenta, Color.Orange, Color.Brown,
        };

        /// <summary>The colour picked, else the one the popup opened with.</summary>
        public Color SelectedColor { get; set; }

        public ColorPickerPopup(Color? color, Size relatedCellSize, Font font) : base(150, relatedCellSize, font)
        {
            // A null colour gives Color.Empty and leaves nothing selected.
            SelectedColor = color ?? Color.Empty;
            comboBox.DrawItem += DrawColorItem;
            comboBox.Items.AddRange(Palette.Cast<object>().ToArray());
            if (color.HasValue)
            {
                // Compares ARGB values because Color equality also compares names. This way a red
                // made from numbers still matches the named Red.
                int index = Array.FindIndex(Palette, c => c.ToArgb() == color.Value.ToArgb());
                // A colour outside the palette is appended after the sixteen entries and selected.
                if (index < 0) index = comboBox.Items.Add(color.Value);
                comboBox.SelectedIndex = index;
            }
        }

        internal override void OnComboIndexChanged()
        {
            // An index of -1 keeps the previous colour.
            if (comboBox.SelectedIndex >= 0) SelectedColor = (Color)comboBox.SelectedItem;
        }

        private void DrawColorItem(object sender, DrawItemEventArgs e)
        {
            if (e.Index < 0) return;
            e.DrawBackground();
            Color color = (Color)comboBox.Items[e.Index];
            int y = (e.Bounds.Top + e.Bounds.Bottom) / 2;
            using (Pen pen = new Pen(color, 3f)) e.Graphics.DrawLine(pen, e.Bounds.Left + 3, y, e.Bounds.Left + 40, y);
            // Named colours show their name, and others show HTML hex such as "#123456".
            using (Brush brush = new SolidBrush(e.ForeColor))
                e.Graphics.DrawString(color.IsNamedColor ? color.Name : ColorTranslator.ToHtml(color), Font, brush, e.Bounds.Left + 46, e.Bounds.Top);
            e.DrawFocusRectangle();
        }
    }
}
