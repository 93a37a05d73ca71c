#region

using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Globalization;
using System.Windows.Forms;
using Visual.Micro.Debugger.Extensions;
using ZedGraph;
using Enumerable = System.Linq.Enumerable;

#endregion

namespace MultiPlotVisualization
{
	public class TriggerReceivedEventArgs : EventArgs
	{
		public TriggerReceivedEventArgs(string value, bool conditionMet)
		{
			TrigValue = value;
			TrigConditionMet = conditionMet;
		}

		public string TrigValue { get; set; }
		public bool TrigConditionMet { get; set; }
	}

	public class TriggerStateEventArgs : EventArgs
	{
		public TriggerStateEventArgs(MultiPlot.VisualTriggerState trigState, string imageResourceName)
		{
			ImageResourceName = imageResourceName;
			TrigState = trigState;
		}

		public string ImageResourceName { get; set; }
		public MultiPlot.VisualTriggerState TrigState { get; set; }
	}

	public class MultiPlotChart : ZedGraphControl
	{
		private Curves curves;
		private long tickStart;
		private PlotSettings plotSettings;
		private readonly int myChartIndex;
		private ImageList imageList1;
		private IContainer components;
		// Set here too: a resize while the control is built can paint before CreateChart runs.
		private ErrorTexts errorTexts = new ErrorTexts();
		private double lowestTicValue;
		private double highestTicValue;
		private PlotSettings.XAxisDisplayFormat previousTimeFormatLow = PlotSettings.XAxisDisplayFormat.Seconds;
		private PlotSettings.XAxisDisplayFormat previousTimeFormatHigh = PlotSettings.XAxisDisplayFormat.Seconds;
		private const int lineTickFactor = 8;

		public MultiPlotChart(int index)
		{
			myChartIndex = index;
			curves = new Curves();
			InitializeComponent();
		}

		public void Reset()
		{
			curves.Clear();
			GraphPane.CurveList.Clear();
			// Reset replaces the error list and sets the tic range to its empty markers so the
			// next title uses the previous formats.
			errorTexts = new ErrorTexts();
			Invalidate();
			lowestTicValue = double.MaxValue;
			highestTicValue = double.MinValue;
		}

		public bool WillChartRoll()
		{
			var drawTimeSec = getChartTime();
			Scale xScale = GraphPane.XAxis.Scale;
			return drawTimeSec > xScale.Max;
		}

		public void Redraw()
		{
			var drawTimeSec = getChartTime();
			Scale xScale = GraphPane.XAxis.Scale;
			// forward chart
			var rollTime = drawTimeSec - xScale.Max;
			// The axis only moves forward, by exactly the overshoot, so the window width set from
			// the sweep time is kept; with Max 10 and time 10.4 the window becomes 0.4 to 10.4.
			if (rollTime > 0)
			{
				xScale.Max += rollTime;
				xScale.Min += rollTime;
			}
			try
			{
				AxisChange();
			}
			catch
			{ /* AxisChange problem exception while dragging window > 1ms */
			}
			Invalidate();
		}


		public void CreateChart(PlotSettings plotSettings)
		{
			Reset();
			this.plotSettings = plotSettings;
			GraphPane.Title.Text = string.Empty;
			GraphPane.XAxis.Title.Text = "Time (s)";
			GraphPane.YAxis.Title.Text = string.Empty;
			GraphPane.XAxis.MajorGrid.IsVisible = true;
			GraphPane.XAxis.Scale.Min = 0; // To (000:00:00,000) or (hh:mm:ss,ms)
			SetXAxisRangeFromSettings();

			GraphPane.YAxis.Scale.FontSpec.FontColor = Color.Black;
			GraphPane.YAxis.Title.FontSpec.FontColor = Color.Black;
			GraphPane.YAxis.MajorTic.IsOpposite = false;
			GraphPane.YAxis.MinorTic.IsOpposite = false;
			GraphPane.YAxis.MajorGrid.IsZeroLine = true;
			GraphPane.YAxis.Scale.Align = AlignP.Inside;
			GraphPane.Border.IsVisible = false;
			GraphPane.XAxis.ScaleFormatEvent += ScaleFormatEventHandler;
			GraphPane.XAxis.ScaleTitleEvent += ScaleTitleEventHandler;
			ContextMenuBuilder += ChartContextMenuBuilder;
			CurveLineWidth = plotSettings.LineWidths;
			CurveChartType = plotSettings.ChartType;
			AxisChange();

			SetChartTimeOriginToNow();
		}

		private void ChartContextMenuBuilder(ZedGraphControl sender, ContextMenuStrip menuStrip, Point mousePt, ContextMenuObjectState objState)
		{
			var items = new List<ToolStripMenuItem>(4);
			// Items are collected first and removed after the loop, because removing from
			// menuStrip.Items while enumerating it would invalidate the enumerator.
			foreach(ToolStripMenuItem item in menuStrip.Items)
			{
				switch (item.Tag as string)
				{
					case "show_val":
					case "unzoom":
					case "undo_all":
					case "set_default":
						items.Add(item);
						break;
				}
			}

			items.ForEach(i => menuStrip.Items.Remove(i));
		}

		public void SetChartTimeOriginToNow()
		{
			// Chart time is measured from this moment and the axis restarts at 0.
			tickStart = Environment.TickCount;
			SetXAxisRangeFromSettings(0);
		}

		public double XAxisTimeBegin
		{
			get { return GraphPane.XAxis.Scale.Min; }
		}


		//	Configure the XAxis (Time) formatting and labeling
		public string ScaleFormatEventHandler(GraphPane pane, Axis axis, double val, int index)
		{
			PlotSettings.XAxisDisplayFormat format = plotSettings.XAxisTimeFormat;

			// Every label formatted during one draw widens the tracked range;
			// ScaleTitleEventHandler reads it and resets it, so the title is based on the tics of
			// the latest draw.
			lowestTicValue = Math.Min(lowestTicValue, val);
			highestTicValue = Math.Max(highestTicValue, val);

			return FormatTime(val, format);
		}

		public static string FormatTime(double val, PlotSettings.XAxisDisplayFormat format)
		{
			var h = 0;
			var mmss = string.Empty;
			format = GetEffectiveTimeFormat(val, format);
			switch (format)
			{
				case PlotSettings.XAxisDisplayFormat.Seconds:
					// Fractional seconds are truncated toward zero, so 59.9 gives "59".
					return ((int)val).ToString();
				case PlotSettings.XAxisDisplayFormat.Minutes_Seconds:
					// For 125 seconds this gives minutes 2 and seconds "05", formatted as "02:05";
					// minutes are not wrapped at 60.
					h = (int)Math.Floor(val / 60); // minutes
					var ts = TimeSpan.FromSeconds(val);
					mmss = ts.ToString(@"ss");
					break;
				case PlotSettings.XAxisDisplayFormat.Hours_Minutes_Seconds:
					// Hours are not wrapped at 24, so 90000 seconds gives "25:00:00".
					h = (int)Math.Floor(val / 3600); // hours
					ts = TimeSpan.FromSeconds(val);
					mmss = ts.ToString(@"mm\:ss");
					break;
			}
			
			// Build time string hh:mm:ss
			return string.Format(@"{0:00}{1}", h, (string.IsNullOrEmpty(mmss) ? string.Empty : ":" + mmss));
		}

		public static PlotSettings.XAxisDisplayFormat GetEffectiveTimeFormat(double val, PlotSettings.XAxisDisplayFormat format)
		{
			if (format == PlotSettings.XAxisDisplayFormat.Auto)
			{
				if (val < 60)
					return PlotSettings.XAxisDisplayFormat.Seconds;
				else if (val < 3600)
					return PlotSettings.XAxisDisplayFormat.Minutes_Seconds;
				else
					return PlotSettings.XAxisDisplayFormat.Hours_Minutes_Seconds;
			}
			return format;
		}

		public string GetFormatAbbreviation(PlotSettings.XAxisDisplayFormat format)
		{
			switch (format)
			{
				case PlotSettings.XAxisDisplayFormat.Seconds:
					return "s";
				case PlotSettings.XAxisDisplayFormat.Minutes_Seconds:
					return "mm:ss";
				case PlotSettings.XAxisDisplayFormat.Hours_Minutes_Seconds:
					return "hh:mm:ss";
				default:
					// Auto must be resolved by GetEffectiveTimeFormat before calling this, or it
					// throws.
					throw new FormatException(string.Format("illegal time format setting: '{0}'", format.ToString()));
			}
		}

		internal void OnDebugStateChanged(object sender, DebugStateChangedArgs e)
		{
			// DebugStop is treated as the return to live mode, so any frozen picture is dropped and
			// the live chart draws again.
			if (e.DebuggerState == MicroDebuggerStates.DebugStop)
			{
				// live mode is switched on -> discard the stored image
				DiscardGraphPaneImage();
				IsFrozen = false;
			}
		}


		public string ScaleTitleEventHandler(Axis axis)
		{
			PlotSettings.XAxisDisplayFormat lowFormat;
			PlotSettings.XAxisDisplayFormat highFormat;
			// MaxValue means no tic was formatted since the last reset, so the formats of the
			// previous draw are reused.
			if (lowestTicValue == double.MaxValue)
			{
				// use the previous range
				lowFormat = previousTimeFormatLow;
				highFormat = previousTimeFormatHigh;
			}
			else
			{
				// calc a new range from the last invocations data
				lowFormat = GetEffectiveTimeFormat(lowestTicValue, plotSettings.XAxisTimeFormat);
				highFormat = GetEffectiveTimeFormat(highestTicValue, plotSettings.XAxisTimeFormat);
				previousTimeFormatLow = lowFormat;
				previousTimeFormatHigh = highFormat;
			}

			// prepare for the next graph update
			lowestTicValue = double.MaxValue;
			highestTicValue = double.MinValue;

			// Both ends are shown only when the high end needs a coarser format than the low end,
			// for example a range from 30 s to 90 s gives "Time ( s | mm:ss )".
			if (PlotSettings.XAxisDisplayFormatCompare(highFormat, lowFormat) > 0)
			{
				return string.Format("Time ( {0} | {1} )", GetFormatAbbreviation(lowFormat), GetFormatAbbreviation(highFormat));
			}
			return string.Format("Time ({0})", GetFormatAbbreviation(lowFormat));
		}


		// Configure the XAxis from the time format settings of the plotSettings.
		// If no/negativ setting, the current Xaxis.Scale.Min min value is used
		public void SetXAxisRangeFromSettings(double xAxisStart = -1)
		{
			if (xAxisStart >= 0)
			{
				GraphPane.XAxis.Scale.Min = xAxisStart;
			}

			GraphPane.XAxis.Scale.Max = (GraphPane.XAxis.Scale.Min + GetXAxisSweepTime());
		}

		private int GetXAxisSweepTime()
		{
			var totalTs = plotSettings.GetXAxisSweepTime();
			// Fractions of a second in the sweep time are dropped.
			return (int)totalTs.TotalSeconds;
		}

		//	Overrides the standard plot function
		protected override void OnPaint(PaintEventArgs e)
		{
			// When frozen but no image was stored, for example because the control was hidden at
			// freeze time, the live chart is painted instead.
			if (isFrozen && DrawFrozenImage(e))
			{
				return;
			}

			base.OnPaint(e);


			// draw/update the error strings
			if (errorTexts.Count == 0) return;

			int height = (int)(e.Graphics.MeasureString(errorTexts[0], Font).Height) + 10;

			Rectangle rRcPos = ClientRectangle;
			// The block of messages is centred vertically: each row is height pixels, so the top
			// row starts half the total block height above the control's centre.
			rRcPos.Offset(0, ClientRectangle.Height/2 - (height*errorTexts.Count/2));
			rRcPos.Height = height;
			// Expired messages are dropped only after Count and the row height were taken, so the
			// layout for this paint can still reserve space for rows that are removed here.
			errorTexts.RemoveOutdatedStrings();

			foreach (string cmpError in errorTexts)
			{
				Rectangle rRcMax = new Rectangle(rRcPos.Location, rRcPos.Size);
				rRcMax.Width = Math.Min(((int)e.Graphics.MeasureString(cmpError, Font).Width) + 25, rRcPos.Width);
				rRcMax.Offset((rRcPos.Width - rRcMax.Width)/2, -5);
				// A message is drawn only when its whole box lies inside the control; a partial
				// repaint redraws the part of a box that lies in the repainted area.
				if (ClientRectangle.Contains(rRcMax))
				{
					var brush = new SolidBrush(Color.LightYellow);
					var pen = new Pen(Color.Gray);
					e.Graphics.FillRectangle(brush, rRcMax);
					e.Graphics.DrawRectangle(pen, rRcMax);
					imageList1.Draw(e.Graphics, rRcMax.Left + 2, rRcMax.Top + 1, 0);
					// Text starts 23 pixels to the right to leave room for the icon drawn at Left
					// + 2.
					rRcMax.Offset(23, 0);
					rRcMax.Width -= 23;
					SolidBrush redBrush = new SolidBrush(Color.Red);
					StringFormat stringFormat = new StringFormat
					{
						Alignment = StringAlignment.Center,
						Trimming = StringTrimming.EllipsisCharacter,
						FormatFlags = StringFormatFlags.NoWrap,
						LineAlignment = StringAlignment.Center
					};
					e.Graphics.DrawString(cmpError, Font, redBrush, rRcMax, stringFormat);
					brush.Dispose();
					pen.Dispose();
					redBrush.Dispose();
				}

				// The next row moves down by the box height even when this box was skipped, so
				// rows keep fixed positions.
				rRcPos.Offset(0, rRcMax.Height);
			}
		}

		private bool DrawFrozenImage(PaintEventArgs e)
		{
			if (graphPaneImage != null)
			{
				e.Graphics.DrawImage(graphPaneImage, new Rectangle(0, 0, Size.Width, Size.Height));
				return true;
			}
			return false;
		}

		public List<string> SetData(MultiPlot parent, List<DecodedExpression> expressions, PlotSettings.FindSettingMode findMode,
			bool addCurvePoints)
		{
			List<string> handledExpressionIds = new List<string>();
			foreach (var exp in expressions)
			{
				// Only expressions that were placed on this chart are returned, skipped ones give
				// null.
				string handledExpressionId = SetData(parent, exp, findMode, addCurvePoints);
				if (handledExpressionId != null)
				{
					handledExpressionIds.Add(handledExpressionId);
				}
			}
			return handledExpressionIds;
		}


		// plotSettings handles the search for the correct curve display settings for each expression.element:
		// If there is no pre-configured setting assigned, the function will assign new default settings.
		// If no appropriate plot target (chart) is found/configured for this expression, the method will return null
		// If an unused curve setting is found automatically in side-by-side mode (of type CurveSettings.Automatic), this CurveSetting
		// will be configured to display this curve.

		// Return value: id of the processed curve or null, if the input could not be associated with a chart
		public string SetData(MultiPlot parent, DecodedExpression expression, PlotSettings.FindSettingMode findMode,
			bool addCurvePoints)
		{
			// Any non-zero extract result means the value could not be read and nothing is drawn.
			if (expression.ExtractResult != ExpressionDecoder.ExtractValueIdAndColorResult.OK)
			{
				return null;
			}

			// Trigger values drive triggering and are never plotted as curves.
			if (plotSettings.IsTrigger(expression.ValueId))
			{
				return null;
			}

			CurveSettings curveSettings = plotSettings.FindOrCreateSettingsForValueAndChart(myChartIndex, expression, findMode);

			if (curveSettings == null)
			{
				return null;
			}

			int curveIndex = AddOrChangeCurve(curveSettings, curves.IndexOf(expression.ValueId));

			if (addCurvePoints)
			{
				AddCurvePoints(expression.PointValue, curveIndex);
			}

			return expression.ValueId;
		}


		public void AddCurvePoints(string expressionValue, int curveIndex)
		{
			var curve = curves[curveIndex];
			var listPoints = curve.PointPairs;
			var xVal = getChartTime();
			var yVal = CurveValFromString(expressionValue, out var isBinaryCompatible);

			// Once any value is not exactly "0" or "1" the curve stays non-binary until the Curve
			// object decides otherwise; "1.0" already counts as non-binary.
			curve.IsBinary = curve.IsBinary && isBinaryCompatible;

			// The step type is set only from the second point on, so a single point keeps the
			// default line style.
			if (listPoints.Count > 0)
			{
				// make a step function if the curve is binary, otherwise connect the points directly
				if (curve.CurveItem is LineItem lineCurve)
				{
					lineCurve.Line.StepType =
						(plotSettings.OptimizeBinaryCurves == PlotSettings.OptimizeBinaryCurveMode.On && curve.IsBinary)
							? StepType.ForwardStep
							: StepType.NonStep;
				}
			}

			listPoints.Add(xVal, (float)yVal);
		}

		public void OptimizeCurveMemUsage(RollingPointPairList rollingPointPairList)
		{
			throw new NotImplementedException("OptimizeCurveMemUsage not yet tested");
		}


		// use the interesting "value" and the chart time to work on the pairs
		internal static double CurveValFromString(string valueAsString, out bool isBinary)
		{
			double retVal;
			isBinary = false;
			// Unparseable values become NaN so the point is still added at the current time and
			// shows up as a gap.
			if (!double.TryParse(valueAsString, NumberStyles.Float, CultureInfo.InvariantCulture, out retVal))
			{
				retVal = double.NaN;
			}
			else
			{
				isBinary = ((valueAsString == "0") || (valueAsString == "1"));
			}
			return retVal;
		}

		internal static double CurveValFromString(string valueAsString)
		{
			bool isBinary;
			return CurveValFromString(valueAsString, out isBinary);
		}
		

		public int CurveCount
		{
			get { return curves.Count; }
		}

		internal PlotSettings.LineWidth CurveLineWidth
		{
			set
			{
				foreach (var curve in curves)
				{
					SetCurveLineWidth(curve, value);
				}
			}
		}

		private void SetCurveLineWidth(Curve curve, PlotSettings.LineWidth width)
		{
			var lineWidth = LineWidthFromSettings(width);

			var lineItem = (LineItem)curve.CurveItem;
			// hide the curve
			lineItem.Line.IsVisible = IsLineVisible(lineWidth);
			lineItem.Line.Width = lineWidth;
			lineItem.Line.IsAntiAlias = true;

			// scale the symbol with the line
			lineItem.Symbol.Size = GetTickSize(lineItem);
			lineItem.Symbol.IsAntiAlias = true;
		}

		internal PlotSettings.ChartTypes CurveChartType
		{
			set
			{
				foreach (var curve in curves)
				{
					SetCurveChartType(curve, value);
				}
			}
		}

		private void SetCurveChartType(Curve curve, PlotSettings.ChartTypes chartType)
		{
			if (curve.CurveItem is LineItem lineItem)
			{
				if (chartType != PlotSettings.ChartTypes.LineChart)
				{
					// Alpha 96 gives the semi-transparent area; any other non-line type gets an
					// opaque fill.
					var f = new Fill(Color.FromArgb((chartType == PlotSettings.ChartTypes.AreaChartSemiTransparent) ? 96 : 255, lineItem.Line.Color));
					f.Type = FillType.Solid;
					f.IsVisible = true;
					lineItem.Line.Fill = f;
				}
				else
				{
					lineItem.Line.Fill.IsVisible = false;
				}
			}
		}

		private void SetCurveLineTicks(Curve curve, PlotSettings.LineTicksStyle ticks)
		{
			var lineTickSymbol = ZedGraphSymbolTypeFromSettings(ticks, curve.CurveItem.Color);
			var lineItem = (LineItem)curve.CurveItem;
			lineItem.Symbol = lineTickSymbol;
			lineTickSymbol.Size = GetTickSize(lineItem);
			lineTickSymbol.IsAntiAlias = true;
		}

		private float GetTickSize(LineItem lineItem)
		{
			float lineTickSize;
			if (IsLineVisible(lineItem.Line.Width))
			{
				// when the line is displayed, make the tick size a little larger
				// otherwise the symbol is not visible, because it is hidden within the line
				lineTickSize = lineItem.Line.Width*lineTickFactor;
			}
			else
			{
				// use the default tick size
				lineTickSize = lineTickFactor;
			}

			// Try to compensate the smaller chart with smaller ticks
			float scaleFactor = GraphPane.CalcScaleFactor();
			switch (lineItem.Symbol.Type)
			{
				case SymbolType.Square:
				case SymbolType.Triangle:
				case SymbolType.Circle:
					lineTickSize *= 0.75f;
					break;
			}

			// Adding 0.73 means a scale factor of 0.27 divides by 1, so ticks shrink only on
			// larger panes; scale factor 1 divides the size by 1.73.
			if (scaleFactor > 0.27)
			{
				scaleFactor += 0.73f;
				lineTickSize /= scaleFactor;
			}
			return lineTickSize;
		}

		// return true, if the weight should be visible, because it is not too small/thin
		private bool IsLineVisible(float lineWidth)
		{
			return lineWidth > 0.5F;
		}

		private bool isFrozen;
		private Image graphPaneImage;

		public bool IsFrozen
		{
			get { return isFrozen; }
			set
			{
				if (isFrozen == value)
					return;

				isFrozen = value;
				if (isFrozen)
				{
					StoreGraphPaneAsImage();
				}
				else
				{
					DiscardGraphPaneImage();
				}
			}
		}

		private void StoreGraphPaneAsImage()
		{
			// Any previous image is disposed before taking a new one so only one bitmap is held.
			DiscardGraphPaneImage();
			if (Visible)
			{
				graphPaneImage = GraphPane.GetImage();
			}
		}

		private void DiscardGraphPaneImage()
		{
			if (graphPaneImage != null)
			{
				graphPaneImage.Dispose();
				graphPaneImage = null;
			}
		}

		public void RefreshStoredPaneImage()
		{
			// Make sure, the current displayed data is in-use for further display updates (in "Frozen" mode)
			if (IsFrozen)
			{
				StoreGraphPaneAsImage();
			}
		}

		private double getChartTime()
		{
			// Environment.TickCount wraps after about 24.9 days of system uptime, and the
			// difference is in milliseconds; 2500 ticks after the origin gives 2.5 seconds.
			return (Environment.TickCount - tickStart)/1000.0;
		}

		// "Wrong display of asynchronous curves in log mode": remove auto-line weight when "asynchronous" joins side-by-side mode
		// (since we don't differentiate asynchronous mode anymore)
		private int AddOrChangeCurve(CurveSettings curveSettings, int curveIndex)
		{
			CurveItem curveItem = null;
			bool nameChanged = true;
			bool chartChanged = true;
			if (curveIndex < 0)
			{
				// Not found -> add a new curve
				AddCurve(curveSettings.CurveId, 6000, curveSettings.CurveColor);
				curveIndex = curves.Count - 1;
				curveItem = curves[curveIndex].CurveItem;
			}
			else
			{
				// Found -> change the details of the curve
				var curve = curves[curveIndex];

				curveItem = curve.CurveItem;
				curveItem.Color = curveSettings.CurveColor;
				SetCurveChartType(curve, plotSettings.ChartType);
				SetCurveLineTicks(curve, curveSettings.CurveLineTicks);

				nameChanged = curveSettings.ChangedFlags.HasFlag(CurveSettings.ChangedFlagValues.CurveDisplayNameChanged);
				// The chart assignment flag is read from the plot settings as a whole, not from
				// this curve's settings.
				chartChanged = plotSettings.HasChangedFlags(CurveSettings.ChangedFlagValues.ChartAssignmentChanged);

				// if "chart assignment" changes, reset the curve -> to make "startup" glitches to disappear and ...?
				if (chartChanged)
				{
					curves[curveIndex].Reset();
				}
				
			}

			// enable the display of curve labels only if necessary
			if (chartChanged || nameChanged)
			{
				RefreshChartLabels(curveSettings, curveItem);

			}
			// Flags are cleared after use so the next update does not repeat the label refresh or
			// the curve reset.
			curveSettings.ResetPropertyChangedFlags();
			return curveIndex;
		}

		private void RefreshChartLabels(CurveSettings curveSettings, CurveItem curve)
		{
			curve.Label.Text = curveSettings.CurveDisplayName;
			// With more than one curve the legend names them; with a single curve its name goes
			// into the title instead.
			if (CurveCount > 1)
			{
				GraphPane.Legend.Border.Color = Color.Gray;
				GraphPane.Legend.IsVisible = true;
				GraphPane.Title.IsVisible = false;
			}
			else
			{
				GraphPane.Legend.IsVisible = false;
				GraphPane.Title.IsVisible = true;
				GraphPane.Title.Text = curveSettings.CurveDisplayName;
			}
		}

		// this is a coarsed and slow method to iterate all the chart labels, needed after some user operation in the
		// settings dialog (alsways legal, but better save than sorry).
		public void RefreshAllChartLabels(CurveSettings curveSettings)
		{
			int curveIndex = curves.IndexOf(curveSettings.CurveId);
			if (curveIndex >= 0)
			{
				var curveItem = curves[curveIndex].CurveItem;
				RefreshChartLabels(curveSettings, curveItem);
			}
		}

		private RollingPointPairList AddCurve(string curveId, int n, Color col)
		{
			var curve = new Curve();
			curve.CurveID = curveId;
			var list = new RollingPointPairList(n);
			curve.PointPairs = list;
			LineItem myCurve = GraphPane.AddCurve(curveId, list, col, SymbolType.None);

			curve.CurveItem = myCurve;
			var curveSettings = plotSettings.GetSettingsForCurve(curveId);
			SetCurveLineTicks(curve, curveSettings != null ? curveSettings.CurveLineTicks : PlotSettings.LineTicksStyle.None);
			SetCurveLineWidth(curve, plotSettings.LineWidths);
			SetCurveChartType(curve, plotSettings.ChartType);

			curves.Add(curve);

			return list;
		}

		//
		// LineWidth settings
		//
		private float LineWidthFromSettings(PlotSettings.LineWidth lineWidths)
		{
			if (lineWidths == PlotSettings.LineWidth.Auto)
			{
				// Auto width follows pane size, with a floor of 1 so the line never falls below
				// the visibility limit of 0.5.
				var scale = 2.5*GraphPane.CalcScaleFactor();
				float scaledLinWidthF = (float)scale;
				return Math.Max(scaledLinWidthF, 1F);
			}
			else
				return NonAutoLineWidthFromSettings(lineWidths);
		}

		public static float NonAutoLineWidthFromSettings(PlotSettings.LineWidth lineWidths)
		{
			switch (lineWidths)
			{
				case PlotSettings.LineWidth.None:
					return 0;
				case PlotSettings.LineWidth.Thin:
					return 1;
				case PlotSettings.LineWidth.Medium:
					return 2;
				case PlotSettings.LineWidth.Thick:
					return 3;
			}
			// Any other value, including Auto, falls back to width 1.
			return 1;
		}

		private Symbol ZedGraphSymbolTypeFromSettings(PlotSettings.LineTicksStyle lineTicksStyle, Color color)
		{
			SymbolType symbol;
			// The tick style is mapped to a ZedGraph symbol by enum name, so the names in
			// LineTicksStyle must match SymbolType names; a style without a match yields null.
			if (Enum.TryParse(lineTicksStyle.ToString(), out symbol))
			{
				var ret = new Symbol(symbol, color);
				ret.Fill = new Fill(color);
				return ret;
			}
			return null;
		}


		internal void RemoveCurve(string curveId)
		{
			var curveIndex = curves.IndexOf(curveId);
			if (curveIndex >= 0)
			{
				curves.RemoveAt(curveIndex);
				// Curves and GraphPane.CurveList must keep the same order, since one index is used
				// for both.
				GraphPane.CurveList.RemoveAt(curveIndex);
			}
		}

		public void RemoveAllCurvePoints()
		{
			foreach (var curve in curves)
			{
				curve.Reset();
			}
		}

		public void AddErrorText(string errorText)
		{
			errorTexts.Add(errorText);
		}

		#region Component Designer generated code

		private void InitializeComponent()
		{
			components = new System.ComponentModel.Container();
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(MultiPlotChart));
			imageList1 = new System.Windows.Forms.ImageList(components);
			SuspendLayout();
			// 
			// imageList1
			// 
			imageList1.ImageStream = ((System.Windows.Forms.ImageListStreamer)(resources.GetObject("imageList1.ImageStream")));
			imageList1.TransparentColor = System.Drawing.Color.Transparent;
			imageList1.Images.SetKeyName(0, "error_20px.png");
			// 
			// MultiPlotChart
			// 
			AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
			Name = "MultiPlotChart";
			ResumeLayout(false);

		}

		#endregion
	}

	internal class Curves : List<Curve>
	{
		public int IndexOf(string id)
		{
			var i = 0;
			foreach (var crv in this)
			{
				if (crv.CurveID == id)
				{
					return i;
				}
				++i;
			}
			return -1;
		}
	}

	public class ErrorTexts : IEnumerable<string>
	{
		private List<string> errorStrings;
		private List<DateTime> errorStringTimestamp;

		public ErrorTexts()
		{
			errorStrings = new List<string>();
			errorStringTimestamp = new List<DateTime>();
		}

		public void Add(string errorText)
		{
			// A duplicate message is not added again; only its timestamp is refreshed.
			int idx = errorStrings.IndexOf(errorText);
			if (idx < 0)
			{
				errorStrings.Add(errorText);
				errorStringTimestamp.Add(DateTime.Now);
			}
			else
			{
				// timestamp an existing string
				errorStringTimestamp[idx] = DateTime.Now;
			}
		}

		public void Clear()
		{
			errorStrings.Clear();
			errorStringTimestamp.Clear();
		}


		public string this[int idx]
		{
			get { return errorStrings[idx]; }
		}

		public int Count
		{
			get { return errorStrings.Count; }
		}

		public void RemoveOutdatedStrings()
		{
			for (int i = 0; i < errorStrings.Count; i++)
			{
				// check if the strings are too old (more than a sec)
				if ((DateTime.Now - errorStringTimestamp[i]).TotalMilliseconds > 1000)
				{
					errorStrings.RemoveAt(i);
					errorStringTimestamp.RemoveAt(i);
					// The index steps back after removal so the element moved into this slot is
					// checked too.
					i--;
				}
			}
		}

		public IEnumerator<string> GetEnumerator()
		{
			foreach (var errorString in errorStrings)
			{
				yield return errorString;
			}
		}

		IEnumerator IEnumerable.GetEnumerator()
		{
			return GetEnumerator();
		}
	}
}
