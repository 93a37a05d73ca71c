/*
 * A combo-box popup lists every LineTicksStyle value and draws each entry itself: a 16-pixel strip
 * cut from a sprite sheet plus the value's name, or the word "None". The constructor hooks the
 * owner-draw handler, stores the starting style and fills the combo, preselecting the entry equal
 * to that style. OnComboIndexChanged copies the chosen entry back into SelectedLineTickStyle. The
 * public static DrawLineTickintoRect takes a flag that switches between the drop-down layout and
 * an image-only layout sized to the cell.
 */
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.Linq;
using System.Windows.Forms;

namespace MultiPlotVisualization
{
    public class LineTickPopup : GraphicalPopupBase
    {
        public PlotSettings.LineTicksStyle? SelectedLineTickStyle { get; set; }
        private PlotSettings.LineTicksStyle? initialLineTickStyle;

        public LineTickPopup(PlotSettings.LineTicksStyle? lineTickStyle, Size relatedCellSize,Font font) : base(150,relatedCellSize,font)
        {
            comboBox.DrawItem += new DrawItemEventHandler(comboBox_DrawLineTickItem);
            SelectedLineTickStyle = lineTickStyle;
            initialLineTickStyle = lineTickStyle;
            FillCombo();
        }

        private void FillCombo()
        {
            // Stays null when the style is null or matches no enum value, so the combo is left
            // with no selection.
            int? desiredIndex = null;
            Type enumType = typeof(PlotSettings.LineTicksStyle);
            foreach (var enumVal in Enum.GetValues(typeof(PlotSettings.LineTicksStyle)))
            {
                PlotSettings.LineTicksStyle val = (PlotSettings.LineTicksStyle) enumVal;
                comboBox.Items.Add(val);
                if (SelectedLineTickStyle == val)
                    desiredIndex = comboBox.Items.Count - 1;
            }
            if (desiredIndex != null)
                comboBox.SelectedIndex = desiredIndex.Value;
        }

        internal override void OnComboIndexChanged()
        {
            // SelectedIndex is -1 when nothing is chosen; returning keeps the previous style
            // instead of indexing Items with -1.
            if (comboBox.SelectedIndex < 0)
                return;
            SelectedLineTickStyle = (PlotSettings.LineTicksStyle) comboBox.Items[comboBox.SelectedIndex];
        }

        void comboBox_DrawLineTickItem(object sender, DrawItemEventArgs e)
        {
            Graphics graphics = e.Graphics;

            // A negative index means there is no item to draw, so the background is not painted
            // either.
            if (e.Index < 0)
            {
                return;
            }
            e.DrawBackground();

            bool isSelected = (e.State & (DrawItemState.Focus | DrawItemState.HotLight | DrawItemState.Selected)) != 0;
            ComboBox c = sender as ComboBox;
            PlotSettings.LineTicksStyle itemValue = (PlotSettings.LineTicksStyle) c.Items[e.Index];

            // The width used to centre the image is the cell width less 15, matching the 15 pixels
            // trimmed from the item bounds in drop mode.
            Size s = base.relatedCellSize;
            s.Width -= 15;
            DrawLineTickintoRect(e.Graphics, this.Font, e.Bounds, s, itemValue, isSelected, true);
        }

        public static void DrawLineTickintoRect(Graphics graphics, Font font, Rectangle bounds, Size relatedCellSize, PlotSettings.LineTicksStyle itemValue, bool isSelected, bool comboDropMode)
        {
            var brush = isSelected ? SystemBrushes.HighlightText : SystemBrushes.ControlText;
            var drawBounds = new Rectangle(bounds.Location, bounds.Size);

            // In drop mode the item's own bounds shrink by 15; otherwise the width is forced to
            // the cell width.
            if (comboDropMode)
                drawBounds.Width -= 15;
            else
                drawBounds.Width = relatedCellSize.Width;

            StringFormat sf = new StringFormat();
            sf.LineAlignment = StringAlignment.Center;

            sf.Alignment = StringAlignment.Center;

            int seg = drawBounds.Width/5;
            Bitmap sheet = isSelected? Properties.Resources.LineTicks_Invert : Properties.Resources.LineTicks ;
            // Each style occupies one 16-pixel row of the sheet at y = value × 16, so the value 2
            // selects rows 32 to 47.
            Rectangle srcRect = new Rectangle(0, (int) itemValue*16, sheet.Width, 16);
            Bitmap b = sheet.Clone(srcRect, PixelFormat.Undefined);
            // Offset of the label from the left edge: with a width of 100 and a 40-pixel strip,
            // seg is 20 and numSize is 80.
            int numSize = seg*2 + b.Width;

            sf.Alignment = StringAlignment.Center;

            if (itemValue == PlotSettings.LineTicksStyle.None)
            {
                
                if (comboDropMode)
                {
                    sf.Alignment = StringAlignment.Center;
                    Rectangle bb = new Rectangle(drawBounds.Left, drawBounds.Y, relatedCellSize.Width, drawBounds.Height);
                    graphics.DrawString("None", font, brush, bb, sf);
                }
                else
                {
                    graphics.DrawString("None", font, brush, drawBounds, sf);
                }
                
            }
            else
            {
                if (comboDropMode)
                {
                    // Centred within the cell width rather than drawBounds, so images line up with
                    // the cell's own rendering.
                    graphics.DrawImage(b, drawBounds.Left + (relatedCellSize.Width - b.Width)/2,
                                       drawBounds.Top + (drawBounds.Height - b.Height)/2);

                    // Moves the label to the right of the image area and left-aligns it there.
                    drawBounds.Width -= numSize;
                    drawBounds.Offset(numSize, 0);
                    sf.Alignment = StringAlignment.Near;
                    graphics.DrawString(itemValue.ToString(), font, brush, drawBounds, sf);
                }
                else
                {
                    // Outside drop mode only the image is drawn, centred in the cell width.
                    graphics.DrawImage(b, drawBounds.Left + (drawBounds.Width - b.Width)/2,
                                       drawBounds.Top + (drawBounds.Height - b.Height)/2);
                }
                
            }
        }
    }
}
