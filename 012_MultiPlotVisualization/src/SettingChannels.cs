/*
 * Shows the curves in use in an editable grid, one row per bound CurveSettings object, and lets
 * the user change a curve's tick style and color through popups. Load binds the curve list while
 * keeping the page's dirty state as it was. The CellPainting handler draws the tick and color
 * cells itself, with a hover highlight driven by the two hover index fields that MouseMove keeps
 * current. A click on a tick or color cell opens a popup, and its choice is written back into the
 * remembered cell when the popup closes. A click on a chart checkbox makes that chart the only one
 * set in the row.
 */
using System;
using System.Windows.Forms;
using System.Drawing;
using System.Collections.Generic;
using SuperContextMenu;
using System.Drawing.Drawing2D;
using Timer = System.Windows.Forms.Timer;
using Graphics = System.Drawing.Graphics;

namespace MultiPlotVisualization
{
   public partial class SettingChannels : SettingTabPageSubForm
   {
      /// <summary>
      /// Column and row of the cell under the mouse, or -1 for none; CellPaintDrawBackground
      /// compares against them to pick the highlight color.
      /// </summary>
      int                     mouseHoverColumnIndex;
      int                     mouseHoverRowIndex;
      /// <summary>
      /// Cell and popup of the most recently opened popup, shared with OnPopupClosed, which writes
      /// the popup's choice into this cell.
      /// </summary>
      DataGridViewCell        popupCell;
      GraphicalPopupBase      graphicalPopup;

      /// <summary>
      /// Must follow the order in which InitializeComponent adds columns to CurveGrid, because the
      /// handlers cast e.ColumnIndex to these values; index 3, for example, is the color column.
      /// </summary>
      enum ColumnIndexes
      {
         SourceColumn,
         NameColumn,
         TicksColumn,
         ColorColumn,
         ChartColumn1,
         ChartColumn2,
         ChartColumn3,
         ChartColumn4,
      }

      public SettingChannels()
      {
         // Starting at -1 means no cell is drawn highlighted until the mouse first moves over the
         // grid.
         mouseHoverColumnIndex            = -1;
         mouseHoverRowIndex               = -1;

         InitializeComponent();
      }

      private void SettingChannels_Load(object sender, EventArgs e)
      {
         if (!DesignMode)
         {
            // The dirty flag is saved here and restored after binding, so loading the grid leaves
            // IsDirty as it was, whatever the reset and the binding set it to.
            bool isDirty            = this.IsDirty;
            PlotSettings settings   = Settings as PlotSettings;
            settings.ResetPropertyChangedFlags();
            List<CurveSettings> curveSettings   = settings.GetCurvesInUse(false);
            InitializeGrid(curveSettings);
            this.IsDirty                        = isDirty;
         }
      }


      void InitializeGrid(List<CurveSettings> curveSettingsToShow)
      {
         BindingSource bindingSource         = new BindingSource();
         bindingSource.DataSource            = curveSettingsToShow;

         CurveGrid.AutoGenerateColumns       = false;
         CurveGrid.DataSource                = bindingSource;

         // This adds to the current template height, so every call to InitializeGrid makes rows
         // another 4 pixels taller.
         CurveGrid.RowTemplate.Height        += 4;
         CurveGrid.Refresh();
      }



      #region Grid Paininting and Mouseing
      void CurveGrid_CellPaint(object sender, DataGridViewCellPaintingEventArgs e)
      {
         DataGridView grid                      = sender as DataGridView;

         // Header cells have row index -1 and are left to the grid's default painting.
         if (e.RowIndex < 0)
         {
            return;
         }

         // Columns not listed here keep e.Handled false, so the grid paints the source and name
         // cells itself.
         switch (e.ColumnIndex)
         {
            case (int)ColumnIndexes.ColorColumn:
               PaintColorCell(grid, e);
               break;

            case (int)ColumnIndexes.TicksColumn:
               PaintTicksCell(grid, e);
               break;

            case (int)ColumnIndexes.ChartColumn1:
            case (int)ColumnIndexes.ChartColumn2:
            case (int)ColumnIndexes.ChartColumn3:
            case (int)ColumnIndexes.ChartColumn4:
               PaintChartRadioButtonCell(grid, e);
               break;
         }
      }



      void PaintTicksCell(DataGridView grid, DataGridViewCellPaintingEventArgs e)
      {
         DataGridViewCell cell                  = grid.Rows[e.RowIndex].Cells[e.ColumnIndex];
         // An empty cell returns without setting e.Handled, so the grid draws it normally.
         if (cell == null || cell.Value == null)
         {
            return;
         }

         // The whole state is compared for equality, so this is true only when Selected is the
         // sole flag set.
         bool isSelected               = (e.State == DataGridViewElementStates.Selected);
         CellPaintDrawBackground(e);

         // The 15 pixels taken off the right leave room for the separator and arrow that
         // CellPaintDrawDownArrow draws there.
         Size size                     = e.CellBounds.Size;
         size.Width                    -= 15;
         PlotSettings.LineTicksStyle style            = (PlotSettings.LineTicksStyle)cell.Value;
		 LineTickPopup.DrawLineTickintoRect(e.Graphics, Font, e.CellBounds, size, style, isSelected, false);

         CellPaintDrawDownArrow(e);

         e.Handled                     = true;
      }

      void PaintColorCell(DataGridView grid, DataGridViewCellPaintingEventArgs e)
      {
         DataGridViewCell    cell              = grid.Rows[e.RowIndex].Cells[e.ColumnIndex];
         if (cell == null || cell.Value == null)
         {
            return;
         }

         CellPaintDrawBackground(e);

         Color color                            = (Color)cell.Value;
         using (Pen curvePen                    = new Pen(color, 2.0f))
         {
            // The line runs across the vertical middle and stops before the separator; for a
            // 70-pixel cell starting at x = 100 it spans x = 103 to 153, the separator sits at 156
            // and the arrow at 160 to 165.
            e.Graphics.DrawLine(curvePen,
                    e.CellBounds.Left + 3,
                   (e.CellBounds.Top + e.CellBounds.Bottom)/2,
                    e.CellBounds.Right - 17,
                   (e.CellBounds.Top + e.CellBounds.Bottom)/2);

            CellPaintDrawDownArrow(e);
            e.Handled                           = true;
         }
      }



      /// <summary>
      /// Draws a small downward triangle 5 pixels wide and 3 tall near the right edge, then a
      /// vertical separator 14 pixels from the right edge, marking the cell as a drop-down.
      /// </summary>
      static void CellPaintDrawDownArrow(DataGridViewCellPaintingEventArgs e)
      {
         Point[] downArrow     = new Point[]
            {
               new Point(0, 0),
               new Point(5, 0),
               new Point(2, 3),
            };

         for (int i = 0; i < downArrow.Length; ++i )
         {
               downArrow[i].Offset(e.CellBounds.Right - 10, (e.CellBounds.Top + e.CellBounds.Bottom) / 2 - 1);
         }

         e.Graphics.FillPolygon(SystemBrushes.ControlDark, downArrow);
         e.Graphics.DrawLine(SystemPens.ControlDark,
                       e.CellBounds.Right - 14,
                       e.CellBounds.Top + 2,
                       e.CellBounds.Right - 14,
                       e.CellBounds.Bottom - 4);
      }



      /// <summary>
      /// The fill comes first and focus and border are painted over it, so the fill doesn't cover
      /// them; the caller then draws the content.
      /// </summary>
      void CellPaintDrawBackground(DataGridViewCellPaintingEventArgs e)
      {
         Color color;
         if (e.ColumnIndex == mouseHoverColumnIndex && e.RowIndex == mouseHoverRowIndex)
         {
            color                           = Color.FromArgb(229, 241, 251);
         }
         else
         {
            color                           = e.CellStyle.BackColor;
         }

         using (SolidBrush brush    = new SolidBrush(color))
         {
            e.Graphics.FillRectangle(brush, e.CellBounds);
         }

         e.Paint(e.CellBounds, DataGridViewPaintParts.Focus | DataGridViewPaintParts.Border);
      }



      /// <summary>
      /// Marks the cell handled without drawing anything, so chart cells appear empty.
      /// </summary>
      void PaintChartRadioButtonCell(DataGridView grid, DataGridViewCellPaintingEventArgs e)
      {
         e.Handled                           = true;
      }


      /// <summary>
      /// Cells are repainted only when the hovered cell changes: the old one to drop its highlight,
      /// the new one to gain it; a -1 index is skipped.
      /// </summary>
      void CurveGrid_MouseMove(object sender, MouseEventArgs e)
      {
         DataGridView grid                      = sender as DataGridView;

         int oldMouseHoverColumnIndex           = mouseHoverColumnIndex;
         int oldMouseHoverRowIndex              = mouseHoverRowIndex;

         DataGridView.HitTestInfo hitTestInfo   = grid.HitTest(e.X, e.Y);
         mouseHoverColumnIndex                  = hitTestInfo.ColumnIndex;
         mouseHoverRowIndex                     = hitTestInfo.RowIndex;

         if (oldMouseHoverColumnIndex           != mouseHoverColumnIndex ||
             oldMouseHoverRowIndex              != mouseHoverRowIndex)
         {
            if (oldMouseHoverRowIndex           >= 0 && oldMouseHoverColumnIndex >= 0)
            {
               grid.InvalidateCell(oldMouseHoverColumnIndex, oldMouseHoverRowIndex);
            }
            if (mouseHoverRowIndex              >= 0 && mouseHoverColumnIndex >= 0)
            {
               grid.InvalidateCell(mouseHoverColumnIndex, mouseHoverRowIndex);
            }
         }
      }
      #endregion Grid Paininting and Mouseing


      /// <summary>
      /// CellClick fires for a click anywhere in the cell, so the whole tick or color cell acts as
      /// a button; header clicks have row -1 and are ignored.
      /// </summary>
      void CurveGrid_CellClick(object sender, DataGridViewCellEventArgs e)
      {
         if (e.RowIndex >= 0)
         {
            ColumnIndexes columnIndex           = (ColumnIndexes)e.ColumnIndex;
            switch (columnIndex)
            {
               case ColumnIndexes.TicksColumn:
               case ColumnIndexes.ColorColumn:
                  OnPopupButtonClick(sender, e, (ColumnIndexes)e.ColumnIndex);
                  break;

            }
         }
      }

      /// <summary>
      /// Each click builds a new popup seeded with the cell's current value (null when the cell is
      /// empty) and sized from the cell, shown at the cell's top-left corner.
      /// </summary>
      void OnPopupButtonClick(object sender, DataGridViewCellEventArgs e, ColumnIndexes column)
      {
         DataGridView grid                   = sender as DataGridView;

         if (e.ColumnIndex                   >= 0 && e.RowIndex >= 0)
         {
            Rectangle popupStartRect         = grid.GetCellDisplayRectangle(e.ColumnIndex, e.RowIndex, false);
            popupCell                        = grid.Rows[e.RowIndex].Cells[e.ColumnIndex];

            if (column == ColumnIndexes.ColorColumn)
            {
               Color? color                  = null;
               if (popupCell.Value != null)
               {
                  color                      = (Color)popupCell.Value;
               }
               graphicalPopup                = new ColorPickerPopup(color, popupCell.Size, Font);
            }
            else if (column == ColumnIndexes.TicksColumn)
            {
               PlotSettings.LineTicksStyle? lineTicks = null;
               if (popupCell.Value != null)
               {
                  lineTicks                     = (PlotSettings.LineTicksStyle)popupCell.Value;
               }
               graphicalPopup                   = new LineTickPopup(lineTicks, popupCell.Size, Font);
            }
            else
            {
               // Only the tick and color columns are expected here; any other column throws.
               throw new InvalidOperationException("OnPopupButtonClick(): Column is neither Color nor Line Tick");
            }

            PopupContainer container            = new PopupContainer(graphicalPopup);
            container.Show(grid, popupStartRect.Location);
            // The closing handler relies on graphicalPopup and popupCell set above, so a later
            // click overwrites them before this popup's choice is read.
            container.Closing                  += new ToolStripDropDownClosingEventHandler(OnPopupClosed);
         }
      }

      /// <summary>
      /// Writing the choice into the cell updates the bound CurveSettings through the data binding.
      /// </summary>
      void OnPopupClosed(object sender, ToolStripDropDownClosingEventArgs e)
      {
         if (graphicalPopup is ColorPickerPopup)
         {
            popupCell.Value                     = (graphicalPopup as ColorPickerPopup).SelectedColor;
         }
         else if (graphicalPopup is LineTickPopup)
         {
            PlotSettings.LineTicksStyle beforeLineTicks        = (PlotSettings.LineTicksStyle)popupCell.Value;
            PlotSettings.LineTicksStyle? chosenLineTicks       = (graphicalPopup as LineTickPopup).SelectedLineTickStyle;
            popupCell.Value                                    = chosenLineTicks;
            PlotSettings.LineWidth chosenLineWidth             = ((PlotSettings) Settings).LineWidths;
            // The warning appears only when the line width is None and the user has just changed
            // ticks to None, the case where the curve would draw nothing; keeping ticks that were
            // already None gives no warning.
            if (chosenLineWidth == PlotSettings.LineWidth.None &&
                chosenLineTicks != beforeLineTicks             &&
                chosenLineTicks == PlotSettings.LineTicksStyle.None)
            {
               MessageBox.Show(
                  "Warning: You have chosen a line width of \"None\".\n" +
                  "If you also set line ticks to \"None\", then this curve will become invisible.\n\n" +
                  "You can change the line width in the \"Display\" tab of this settings window.",
                  "Warning",
                  MessageBoxButtons.OK,
                  MessageBoxIcon.Warning
                );
            }
         }
         else
         {
            // The popup is always one of the two built in OnPopupButtonClick; any other type
            // throws.
            throw new InvalidOperationException("OnPopupClosed(): Popup is neither ColorPickerPopup nor LineTickPopup");
         }
      }


      /// <summary>
      /// CellContentClick fires when the checkbox itself is clicked; only chart columns get past
      /// the switch.
      /// </summary>
      void CurveGrid_CellContentClick(object sender, DataGridViewCellEventArgs e)
      {
         DataGridView grid                   = sender as DataGridView;

         if (e.RowIndex < 0)
         {
            return;
         }

         switch (e.ColumnIndex)
         {
            case (int)ColumnIndexes.ChartColumn1:
            case (int)ColumnIndexes.ChartColumn2:
            case (int)ColumnIndexes.ChartColumn3:
            case (int)ColumnIndexes.ChartColumn4:
               break;

            default:
               return;
         }

         DataGridViewCell cell               = grid.Rows[e.RowIndex].Cells[e.ColumnIndex];
         // Clears every other chart checkbox in the row and sets the clicked one, so a row has at
         // most one chart; clicking a set box leaves it set. Rows whose cell holds no value are
         // left unchanged.
         if (cell.Value != null)
         {
            for (int i      = (int)ColumnIndexes.ChartColumn1; i <= (int)ColumnIndexes.ChartColumn4; ++i)
            {
               if (i != e.ColumnIndex)
               {
                  grid.Rows[e.RowIndex].Cells[i].Value  = false;
               }
            }
            cell.Value                       = true;
         }
      }
   }
}
