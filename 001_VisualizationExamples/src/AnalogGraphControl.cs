/*
 * Keeps a rolling history of one debugger expression's values and draws it as one coloured line
 * per value position. SetData parses each batch into a double array and appends it to the samples
 * list, dropping the oldest entry past MaxSamples, then invalidates. OnPaint redraws the grid, the
 * axis labels, each series and a legend of the newest values from that list. ResetData empties the
 * list so the control shows its waiting text again. The protected constructor lets a subclass pick
 * another expression, caption and axis top.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using Visual.Micro.Debugger.Extensions;

namespace VisualizationExamples
{
	/// <summary>
	/// Rolling line graph of the values the debugger reports for one expression: each
	/// ':'-separated entry of "@ReportAnalog" is one analog pin (0..1023), one line per pin.
	/// </summary>
	public class AnalogGraphControl : UserControl
	{
		/// <summary>
		/// Colours repeat by series index modulo eight, so series 8 is drawn red again like series
		/// 0.
		/// </summary>
		private static readonly Color[] LineColors = { Color.Red, Color.Blue, Color.Green, Color.Orange, Color.Magenta, Color.Teal, Color.Brown, Color.Olive };
		private readonly string expressionName;
		private readonly string caption;
		private readonly double fixedMax;
		private readonly List<double[]> samples = new List<double[]>();
		/// <summary>
		/// Also fixes the horizontal spacing in OnPaint, so the lines grow from the left and reach
		/// the right edge only when 200 samples are held.
		/// </summary>
		private const int MaxSamples = 200;

		public dynamic VMRuntimePackage { get; set; }

		public AnalogGraphControl() : this("@ReportAnalog", "A", 1023) { }

		/// <param name="fixedMax">top of the value axis; 0 scales it to the largest value seen</param>
		protected AnalogGraphControl(string expressionName, string caption, double fixedMax)
		{
			this.expressionName = expressionName;
			this.caption = caption;
			this.fixedMax = fixedMax;
			// Double buffering avoids flicker from the frequent Invalidate calls, and ResizeRedraw
			// repaints everything because the whole layout depends on ClientSize.
			DoubleBuffered = true;
			ResizeRedraw = true;
		}

		public void SetData(ExpressionValuesChangedArgs e)
		{
			int idx = e.ExpressionExists(expressionName);
			// A missing expression (index -1) or an empty value adds no sample, so the history
			// only holds real readings.
			if (idx == -1 || string.IsNullOrEmpty(e.GetExpressionValue(idx))) return;
			// An unparsable entry becomes NaN rather than being dropped, so position s still
			// belongs to series s. The invariant culture makes "1.5" parse the same on any locale.
			double[] values = e.GetExpressionValues(idx)
				.Select(s => double.TryParse(s, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, out double v) ? v : double.NaN)
				.ToArray();
			samples.Add(values);
			if (samples.Count > MaxSamples) samples.RemoveAt(0);
			Invalidate();
		}

		public void ResetData()
		{
			samples.Clear();
			Invalidate();
		}

		protected override void OnPaint(PaintEventArgs e)
		{
			base.OnPaint(e);
			Graphics g = e.Graphics;
			// Leaves 30 px on the left for the axis numbers, 4 px at the top and 18 px below for
			// the legend. Math.Max keeps the size at least 1 on a tiny control.
			Rectangle area = new Rectangle(30, 4, Math.Max(1, ClientSize.Width - 34), Math.Max(1, ClientSize.Height - 22));
			using (Pen grid = new Pen(Color.FromArgb(96, ForeColor)))
				for (int i = 0; i <= 4; i++)
					g.DrawLine(grid, area.Left, area.Top + area.Height * i / 4, area.Right, area.Top + area.Height * i / 4);
			if (samples.Count == 0)
			{
				using (Brush b = new SolidBrush(ForeColor)) g.DrawString("Waiting for " + expressionName + " ...", Font, b, area.Left, area.Top);
				return;
			}
			// With fixedMax 0 the top is the largest non-NaN value but never below 1.
			// DefaultIfEmpty covers an all-NaN history, and values 0.2 and 0.5 give a top of 1.
			double max = fixedMax > 0 ? fixedMax : Math.Max(1, samples.SelectMany(s => s).Where(v => !double.IsNaN(v)).DefaultIfEmpty(1).Max());
			// Uses the longest sample, so a change in entry count keeps every line.
			int series = samples.Max(s => s.Length);
			// For example, a 398 px wide area gives dx = 398 / 199 = 2, which puts sample 199 on
			// the right edge. A single sample gets dx 0.
			float dx = samples.Count > 1 ? (float)area.Width / (MaxSamples - 1) : 0;
			using (Brush text = new SolidBrush(ForeColor))
			{
				g.DrawString(max.ToString("0"), Font, text, 0, area.Top);
				g.DrawString("0", Font, text, 0, area.Bottom - Font.Height);
				float legendX = area.Left;
				for (int s = 0; s < series; s++)
				{
					Color col = LineColors[s % LineColors.Length];
					var points = new List<PointF>();
					for (int i = 0; i < samples.Count; i++)
					{
						// Missing or NaN points are skipped, so the line joins straight across
						// such gaps.
						if (s >= samples[i].Length || double.IsNaN(samples[i][s])) continue;
						// For example, 511.5 with a top of 1023 lands half the area height above
						// the bottom.
						points.Add(new PointF(area.Left + i * dx, (float)(area.Bottom - samples[i][s] / max * area.Height)));
					}
					using (Pen p = new Pen(col, 2))
					{
						// DrawLines needs at least two points, so a lone point is drawn as a small
						// circle.
						if (points.Count > 1) g.DrawLines(p, points.ToArray());
						else if (points.Count == 1) g.DrawEllipse(p, points[0].X - 2, points[0].Y - 2, 4, 4);
					}
					double[] last = samples[samples.Count - 1];
					// Shows the newest sample, for example "A0=512" with several series or "A=512"
					// with one. A series the last sample lacks shows "A3=".
					string label = caption + (series > 1 ? s.ToString() : "") + "=" + (s < last.Length ? last[s].ToString() : "");
					using (Brush b = new SolidBrush(col)) g.DrawString(label, Font, b, legendX, area.Bottom + 2);
					legendX += g.MeasureString(label, Font).Width + 6;
				}
			}
		}
	}
}
