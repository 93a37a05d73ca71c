/*
 * A settings page that binds four owner-drawn drop-down lists to a PlotSettings object: refresh
 * rate, binary curve optimization, line width and chart type. On Load, each Initialize…Combo
 * method fills its combo from a tuple array or an enum-derived key/value list. It then adds a
 * binding that writes the selection back to the matching property as soon as it changes. The
 * DrawItem handlers paint each entry, and several of them cut 16-pixel-high strips from a resource
 * bitmap by item index, so item order must match the image rows. Choosing line width None disables
 * the chart type combo and can warn about curves that would become invisible.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using System.Drawing;

namespace MultiPlotVisualization
{
	public class SettingsDisplay : SettingTabPageSubForm
	{
		/// <summary>
		/// Filled in Load by an as-cast of Settings, so it is null if Settings is not a
		/// PlotSettings.
		/// </summary>
		PlotSettings plotSettings;
		/// <summary>
		/// Set on the first click of the line width combo, so the invisible-curve warning only
		/// appears after the user has clicked that combo, not on value changes made before then.
		/// </summary>
		bool comboBoxLineWidthWasEverClicked;

		private ComboBox comboBoxRefreshRate;
		private Label labelRefreshRate;
		private Label labelOptimizeBinary;
		private ComboBox comboBoxOptimizeBinary;
		private ToolTip toolTip1;
		private ComboBox comboBoxLineWidth;
		private Label labelLineWidth;
		private Label labelChartType;
		private ComboBox comboBoxChartType;
		private System.ComponentModel.IContainer components = null;

		public SettingsDisplay()
		{
			InitializeComponent();
		}

		private void SettingsDisplay_Load(object sender, EventArgs e)
		{
			plotSettings = Settings as PlotSettings;

			// Binding the combos can change their selected values, so IsDirty is saved and
			// restored around the setup; this keeps opening the page from counting as an edit.
			bool wasDirty = IsDirty;
			InitializeRefreshRateCombo();
			InitializeOptimizeBinaryCombo();
			InitializeLineWidthCombo();
			InitializeChartTypeCombo();
			IsDirty = wasDirty;
		}

		private void InitializeRefreshRateCombo()
		{
			var comboBoxSource = new[]
			{
				Tuple.Create("at rate of incoming data", PlotSettings.DisplayRefreshRate.AsDataComesIn),
				Tuple.Create("fixed 50 ms", PlotSettings.DisplayRefreshRate.Rate50ms),
				Tuple.Create("fixed 100 ms", PlotSettings.DisplayRefreshRate.Rate100ms),
				Tuple.Create("fixed 250 ms", PlotSettings.DisplayRefreshRate.Rate250ms),
				Tuple.Create("fixed 500 ms", PlotSettings.DisplayRefreshRate.Rate500ms),
				Tuple.Create("fixed 1000 ms", PlotSettings.DisplayRefreshRate.Rate1000ms),
				Tuple.Create("fixed 2000 ms", PlotSettings.DisplayRefreshRate.Rate2000ms),
				Tuple.Create("fixed 5000 ms", PlotSettings.DisplayRefreshRate.Rate5000ms),
			};
			// DisplayMember and ValueMember name the Tuple properties: Item1 is the shown label
			// and Item2 becomes SelectedValue.
			comboBoxRefreshRate.DisplayMember = "Item1";
			comboBoxRefreshRate.ValueMember = "Item2";
			comboBoxRefreshRate.DataSource = comboBoxSource;
			// The bound property is named by a string ("RefreshRate"), so renaming the property
			// breaks the binding only at run time.
			BindingSource bindingSource = new BindingSource { DataSource = plotSettings };
			comboBoxRefreshRate.DataBindings.Add(new Binding("SelectedValue", bindingSource, "RefreshRate"));
			// OnPropertyChanged pushes each new selection into the settings at once, instead of
			// waiting for validation.
			comboBoxRefreshRate.DataBindings["SelectedValue"].DataSourceUpdateMode = DataSourceUpdateMode.OnPropertyChanged;
		}

		private void InitializeOptimizeBinaryCombo()
		{
			var comboBoxSource = new[]
			{
				Tuple.Create("Disabled", PlotSettings.OptimizeBinaryCurveMode.Off),
				Tuple.Create("Enabled", PlotSettings.OptimizeBinaryCurveMode.On),
			};
			comboBoxOptimizeBinary.DisplayMember = "Item1";
			comboBoxOptimizeBinary.ValueMember = "Item2";
			// Off and On sit at indexes 0 and 1, which comboBoxOptimizeBinary_DrawItem uses to
			// pick rows of the BinOptimize image.
			comboBoxOptimizeBinary.DataSource = comboBoxSource;
			BindingSource bindingSource = new BindingSource { DataSource = plotSettings };
			comboBoxOptimizeBinary.DataBindings.Add(new Binding("SelectedValue", bindingSource, "OptimizeBinaryCurves"));
			comboBoxOptimizeBinary.DataBindings["SelectedValue"].DataSourceUpdateMode = DataSourceUpdateMode.OnPropertyChanged;
		}

		private void InitializeLineWidthCombo()
		{
			// Lists every LineWidth value as a name/value pair in Enum.GetValues order, which is
			// the order of the underlying values.
			var comboBoxSource = Enum.GetValues(typeof(PlotSettings.LineWidth)).Cast<PlotSettings.LineWidth>().ToDictionary(obj => obj.ToString(), obj => obj).ToList();

			comboBoxLineWidth.DisplayMember = "Key";
			comboBoxLineWidth.ValueMember = "Value";
			comboBoxLineWidth.DataSource = comboBoxSource;
			// Settings as PlotSettings is the same object that Load stored in plotSettings.
			BindingSource bindingSource = new BindingSource { DataSource = Settings as PlotSettings };
			comboBoxLineWidth.DataBindings.Add(new Binding("SelectedValue", bindingSource, "LineWidths"));
			comboBoxLineWidth.DataBindings["SelectedValue"].DataSourceUpdateMode = DataSourceUpdateMode.OnPropertyChanged;
		}

		private void InitializeChartTypeCombo()
		{
			// Each item's position in this list is also its row in the ChartType image used by
			// comboBoxChartTypeDrawItem.
			var comboBoxSource = Enum.GetValues(typeof(PlotSettings.ChartTypes)).Cast<PlotSettings.ChartTypes>().ToDictionary(obj => obj.ToString(), obj => obj).ToList();

			comboBoxChartType.DisplayMember = "Key";
			comboBoxChartType.ValueMember = "Value";
			comboBoxChartType.DataSource = comboBoxSource;
			BindingSource bindingSource = new BindingSource { DataSource = Settings as PlotSettings };
			comboBoxChartType.DataBindings.Add(new Binding("SelectedValue", bindingSource, "ChartType"));
			comboBoxChartType.DataBindings["SelectedValue"].DataSourceUpdateMode = DataSourceUpdateMode.OnPropertyChanged;
		}

		private void comboBoxOptimizeBinary_DrawItem(object sender, DrawItemEventArgs e)
		{
			var sourceComboBox = sender as ComboBox;
			// Index is -1 when there is no item to paint, for example in the empty edit area.
			if (e.Index < 0) return;

			e.DrawBackground();

			// An entry counts as highlighted if it is focused, hot or selected, which switches to
			// the highlight text brush and the inverted image.
			bool isSelected = (e.State & (DrawItemState.Focus | DrawItemState.HotLight | DrawItemState.Selected)) != 0;
			var brush = isSelected ? SystemBrushes.HighlightText : SystemBrushes.ControlText;

			string text = ((Tuple<string, PlotSettings.OptimizeBinaryCurveMode>)sourceComboBox.Items[e.Index]).Item1;
			var comboImageSource = isSelected ? Properties.Resources.BinOptimize_Invert : Properties.Resources.BinOptimize;
			// Each entry's icon is a 16-pixel-high band of the bitmap; for example, index 1
			// (Enabled) takes pixel rows 16 to 31.
			var rectangle = new Rectangle(0, e.Index * 16, comboImageSource.Width, 16);
			var comboImage = comboImageSource.Clone(rectangle, System.Drawing.Imaging.PixelFormat.Undefined);

			var format = new StringFormat();
			format.LineAlignment = StringAlignment.Center;
			format.Alignment = StringAlignment.Near;

			e.Graphics.DrawString(text, Font, brush, e.Bounds, format);
			// The icon is placed 4 pixels after the measured text width, so it follows the label
			// whatever its length.
			float textSize = e.Graphics.MeasureString(text, Font).Width;
			// Centers the icon vertically; with 24-pixel bounds and a 16-pixel image the offset is
			// (24 − 16) / 2 = 4.
			e.Graphics.DrawImage(comboImage, textSize + 4, e.Bounds.Top + (e.Bounds.Height - comboImage.Height) / 2);

			e.DrawFocusRectangle();
		}

		void comboBoxLineWidth_SelectedValueChanged(object sender, EventArgs e)
		{
			// SelectedValue is null while no item is selected, and the enum cast below would throw
			// on null.
			if (comboBoxLineWidth.SelectedValue == null)
				return;
			
			var selectedValue = (PlotSettings.LineWidth)comboBoxLineWidth.SelectedValue;
			// Chart type is disabled only while line width is None and is enabled again for any
			// other value.
			comboBoxChartType.Enabled = (selectedValue != PlotSettings.LineWidth.None);
			
			if (selectedValue == PlotSettings.LineWidth.None)
			{
				// There is at least one curve with LineTicks == None
				if (plotSettings.CurveSettingCollection.Any(cs => cs.CurveLineTicks == PlotSettings.LineTicksStyle.None) &&
				    comboBoxLineWidthWasEverClicked)
				{
					// Shown every time None is chosen after a click while some curve has LineTicks
					// None, so choosing it again warns again.
					MessageBox.Show(
						"Warning: At least one of your curves has no line ticks.\n" +
						"Without line ticks and with line width set to \"None\",\n" +
						"these curves will become invisible.\n\n" +
						"You can set line ticks in the \"Curves\" tab of this settings window.",
						"Warning",
						MessageBoxButtons.OK, MessageBoxIcon.Warning);
				}
			}
		}

		private void comboBoxLineWidth_DrawItem(object sender, DrawItemEventArgs e)
		{
			var sourceComboBox = sender as ComboBox;
			if (e.Index < 0) return;

			e.DrawBackground();

			// Items are the KeyValuePair entries built in InitializeLineWidthCombo, so the cast
			// must match that list's type.
			var enumVal = ((KeyValuePair<string, PlotSettings.LineWidth>)sourceComboBox.Items[e.Index]).Value;
			bool isSelected = (e.State & (DrawItemState.Focus | DrawItemState.HotLight | DrawItemState.Selected)) != 0;
			var brush = isSelected ? SystemBrushes.HighlightText : SystemBrushes.ControlText;

			var format = new StringFormat();
			format.LineAlignment = StringAlignment.Center;
			format.Alignment = StringAlignment.Near;

			switch (enumVal)
			{
				case PlotSettings.LineWidth.Auto:
					e.Graphics.DrawString("Auto", Font, brush, e.Bounds, format);
					break;
				case PlotSettings.LineWidth.None:
					e.Graphics.DrawString("None", Font, brush, e.Bounds, format);
					break;
				default:
					// Any width other than Auto or None is drawn as a sample line through the
					// vertical middle, inset 2 pixels on each side. Its pen width comes from
					// MultiPlotChart.NonAutoLineWidthFromSettings.
					var pen = new Pen(brush, MultiPlotChart.NonAutoLineWidthFromSettings(enumVal));
					e.Graphics.DrawLine(pen, new Point(e.Bounds.Left + 2, e.Bounds.Top + e.Bounds.Height / 2), new Point(e.Bounds.Right - 2, e.Bounds.Top + e.Bounds.Height / 2));
					pen.Dispose();
					break;
			}

			e.DrawFocusRectangle();
		}

		/// <summary>
		/// Paints LineTicksStyle entries: None is drawn as centered text, and every other style
		/// uses the image row that matches its item index.
		/// </summary>
		private void comboBoxTicks_DrawItem(object sender, DrawItemEventArgs e)
		{
			var comboBox = sender as ComboBox;
			if (e.Index < 0) return;

			e.DrawBackground();

			bool isSelected = (e.State & (DrawItemState.Focus | DrawItemState.HotLight | DrawItemState.Selected)) != 0;
			var brush = isSelected ? SystemBrushes.HighlightText : SystemBrushes.ControlText;

			var ticks = ((KeyValuePair<string, PlotSettings.LineTicksStyle>)comboBox.Items[e.Index]).Value;
			if (ticks == PlotSettings.LineTicksStyle.None)
			{
				var format = new StringFormat();
				format.LineAlignment = StringAlignment.Center;
				format.Alignment = StringAlignment.Center;
				e.Graphics.DrawString("None", Font, brush, e.Bounds, format);
			}
			else
			{
				var ticksImageSource = isSelected ? Properties.Resources.LineTicks_Invert : Properties.Resources.LineTicks;
				var rectangle = new Rectangle(0, e.Index * 16, ticksImageSource.Width, 16);
				var ticksImage = ticksImageSource.Clone(rectangle, System.Drawing.Imaging.PixelFormat.Undefined);
				e.Graphics.DrawImage(ticksImage,
					e.Bounds.Left + (e.Bounds.Width - ticksImage.Width) / 2,
					e.Bounds.Top + (e.Bounds.Height - ticksImage.Height) / 2);
			}

			e.DrawFocusRectangle();
		}

		private void comboBoxRefreshRate_DrawItem(object sender, DrawItemEventArgs e)
		{
			var sourceComboBox = sender as ComboBox;
			if (e.Index < 0) return;

			e.DrawBackground();

			bool isSelected = (e.State & (DrawItemState.Focus | DrawItemState.HotLight | DrawItemState.Selected)) != 0;
			var brush = isSelected ? SystemBrushes.HighlightText : SystemBrushes.ControlText;
			string text = ((Tuple<string, PlotSettings.DisplayRefreshRate>)sourceComboBox.Items[e.Index]).Item1;

			// Draws with no StringFormat, so the text starts at the top-left of the bounds instead
			// of being centered vertically.
			e.Graphics.DrawString(text, Font, brush, e.Bounds);

			e.DrawFocusRectangle();
		}

		private void comboBoxChartTypeDrawItem(object sender, DrawItemEventArgs e)
		{
			var sourceComboBox = sender as ComboBox;
			if (e.Index < 0) return;

			e.DrawBackground();

			bool isSelected = (e.State & (DrawItemState.Focus | DrawItemState.HotLight | DrawItemState.Selected)) != 0;
			var brush = isSelected ? SystemBrushes.HighlightText : SystemBrushes.ControlText;
			var chartType = ((KeyValuePair<string, PlotSettings.ChartTypes>)sourceComboBox.Items[e.Index]).Value;
			var comboImageSource = isSelected ? Properties.Resources.ChartType_Invert : Properties.Resources.ChartType;
			var rectangle = new Rectangle(0, e.Index * 16, comboImageSource.Width, 16);
			var comboImage = comboImageSource.Clone(rectangle, System.Drawing.Imaging.PixelFormat.Undefined);

			// Entries are drawn grayed while the combo is disabled, which happens when line width
			// is None.
			if (e.State.HasFlag(DrawItemState.Disabled))
				ControlPaint.DrawImageDisabled(e.Graphics, comboImage,
					e.Bounds.Left + (e.Bounds.Width - comboImage.Width) / 2, e.Bounds.Top + (e.Bounds.Height - comboImage.Height) / 2, e.BackColor);
			else
				e.Graphics.DrawImage(comboImage, e.Bounds.Left + (e.Bounds.Width - comboImage.Width) / 2, e.Bounds.Top + (e.Bounds.Height - comboImage.Height) / 2);

			e.DrawFocusRectangle();
		}

		private void comboBoxLineWidth_Click(object sender, EventArgs e)
		{
			comboBoxLineWidthWasEverClicked = true;
		}

		protected override void Dispose(bool disposing)
		{
			// components owns toolTip1, so disposing it also disposes the tooltip.
			if (disposing && (components != null))
			{
				components.Dispose();
			}
			base.Dispose(disposing);
		}

		/// <summary>
		/// Every combo is OwnerDrawFixed, so the DrawItem handlers paint all of its entries. Every
		/// combo is also DropDownList, so the user can only pick listed values and cannot type.
		/// </summary>
		private void InitializeComponent()
		{
			this.components = new System.ComponentModel.Container();
			this.toolTip1 = new ToolTip(this.components);
			this.comboBoxChartType = new ComboBox();
			this.comboBoxLineWidth = new ComboBox();
			this.comboBoxOptimizeBinary = new ComboBox();
			this.comboBoxRefreshRate = new ComboBox();
			this.labelChartType = new Label();
			this.labelLineWidth = new Label();
			this.labelOptimizeBinary = new Label();
			this.labelRefreshRate = new Label();
			this.SuspendLayout();
			// 
			// toolTip1
			// 
			this.toolTip1.IsBalloon = true;
			// 
			// comboBoxChartType
			// 
			this.comboBoxChartType.DrawMode = DrawMode.OwnerDrawFixed;
			this.comboBoxChartType.DropDownStyle = ComboBoxStyle.DropDownList;
			this.comboBoxChartType.FormattingEnabled = true;
			this.comboBoxChartType.Location = new Point(141, 100);
			this.comboBoxChartType.Name = "comboBoxChartType";
			this.comboBoxChartType.Size = new Size(92, 32);
			this.comboBoxChartType.TabIndex = 25;
			this.toolTip1.SetToolTip(this.comboBoxChartType, "Chooses between line charts and\r\nopaque or semitransparent area charts");
			this.comboBoxChartType.DrawItem += new DrawItemEventHandler(this.comboBoxChartTypeDrawItem);
			// 
			// comboBoxLineWidth
			// 
			this.comboBoxLineWidth.DrawMode = DrawMode.OwnerDrawFixed;
			this.comboBoxLineWidth.DropDownStyle = ComboBoxStyle.DropDownList;
			this.comboBoxLineWidth.FormattingEnabled = true;
			this.comboBoxLineWidth.Location = new Point(141, 60);
			this.comboBoxLineWidth.Name = "comboBoxLineWidth";
			this.comboBoxLineWidth.Size = new Size(92, 32);
			this.comboBoxLineWidth.TabIndex = 21;
			this.toolTip1.SetToolTip(this.comboBoxLineWidth, "Sets the line width\r\n\"Auto\" chooses the optmum line width depending on the chart's size\r\n\"None\" disables drawing of lines (Line ticks only)");
			this.comboBoxLineWidth.DrawItem += new DrawItemEventHandler(this.comboBoxLineWidth_DrawItem);
			this.comboBoxLineWidth.SelectedValueChanged += new EventHandler(this.comboBoxLineWidth_SelectedValueChanged);
			this.comboBoxLineWidth.Click += new EventHandler(this.comboBoxLineWidth_Click);
			// 
			// comboBoxOptimizeBinary
			// 
			this.comboBoxOptimizeBinary.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
			this.comboBoxOptimizeBinary.DrawMode = DrawMode.OwnerDrawFixed;
			this.comboBoxOptimizeBinary.DropDownStyle = ComboBoxStyle.DropDownList;
			this.comboBoxOptimizeBinary.FormattingEnabled = true;
			this.comboBoxOptimizeBinary.Location = new Point(141, 140);
			this.comboBoxOptimizeBinary.Name = "comboBoxOptimizeBinary";
			this.comboBoxOptimizeBinary.Size = new Size(230, 32);
			this.comboBoxOptimizeBinary.TabIndex = 3;
			this.toolTip1.SetToolTip(this.comboBoxOptimizeBinary, "If enabled, makes binary curves (LOW and HIGH)\r\nappear rectangular (like on an oscilloscope)\r\nrather than triangular");
			this.comboBoxOptimizeBinary.DrawItem += new DrawItemEventHandler(this.comboBoxOptimizeBinary_DrawItem);
			// 
			// comboBoxRefreshRate
			// 
			this.comboBoxRefreshRate.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
			this.comboBoxRefreshRate.DrawMode = DrawMode.OwnerDrawFixed;
			this.comboBoxRefreshRate.DropDownStyle = ComboBoxStyle.DropDownList;
			this.comboBoxRefreshRate.FormattingEnabled = true;
			this.comboBoxRefreshRate.Location = new Point(141, 20);
			this.comboBoxRefreshRate.Name = "comboBoxRefreshRate";
			this.comboBoxRefreshRate.Size = new Size(230, 32);
			this.comboBoxRefreshRate.TabIndex = 0;
			this.toolTip1.SetToolTip(this.comboBoxRefreshRate, "Sets how often the charts shall be refreshed");
			this.comboBoxRefreshRate.DrawItem += new DrawItemEventHandler(this.comboBoxRefreshRate_DrawItem);
			// 
			// labelChartType
			// 
			this.labelChartType.AutoSize = true;
			this.labelChartType.Location = new Point(17, 103);
			this.labelChartType.Name = "labelChartType";
			this.labelChartType.Size = new Size(100, 25);
			this.labelChartType.TabIndex = 24;
			this.labelChartType.Text = "Chart Type:";
			// 
			// labelLineWidth
			// 
			this.labelLineWidth.AutoSize = true;
			this.labelLineWidth.Location = new Point(17, 63);
			this.labelLineWidth.Name = "labelLineWidth";
			this.labelLineWidth.Size = new Size(100, 25);
			this.labelLineWidth.TabIndex = 20;
			this.labelLineWidth.Text = "Line Width:";
			// 
			// labelOptimizeBinary
			// 
			this.labelOptimizeBinary.Location = new Point(17, 143);
			this.labelOptimizeBinary.Name = "labelOptimizeBinary";
			this.labelOptimizeBinary.Size = new Size(122, 57);
			this.labelOptimizeBinary.TabIndex = 2;
			this.labelOptimizeBinary.Text = "Optimize binary curves:";
			// 
			// labelRefreshRate
			// 
			this.labelRefreshRate.AutoSize = true;
			this.labelRefreshRate.Location = new Point(17, 23);
			this.labelRefreshRate.Name = "labelRefreshRate";
			this.labelRefreshRate.Size = new Size(109, 25);
			this.labelRefreshRate.TabIndex = 1;
			this.labelRefreshRate.Text = "Refresh rate:";
			// 
			// SettingsDisplay
			// 
			this.AutoScaleDimensions = new SizeF(10F, 25F);
			this.AutoScaleMode = AutoScaleMode.Font;
			this.Controls.Add(this.comboBoxChartType);
			this.Controls.Add(this.labelChartType);
			this.Controls.Add(this.comboBoxLineWidth);
			this.Controls.Add(this.labelLineWidth);
			this.Controls.Add(this.comboBoxOptimizeBinary);
			this.Controls.Add(this.labelOptimizeBinary);
			this.Controls.Add(this.labelRefreshRate);
			this.Controls.Add(this.comboBoxRefreshRate);
			this.Font = new Font("Segoe UI", 9F, FontStyle.Regular, GraphicsUnit.Point, ((byte)(0)));
			this.Margin = new Padding(3, 4, 3, 4);
			this.Name = "SettingsDisplay";
			this.Size = new Size(374, 219);
			this.Load += new EventHandler(this.SettingsDisplay_Load);
			this.ResumeLayout(false);
			this.PerformLayout();
		}
	}
}
