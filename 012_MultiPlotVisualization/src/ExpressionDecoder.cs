using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using Visual.Micro.Debugger.Extensions;

namespace MultiPlotVisualization
{
    /// <summary>One @Plot value as the plot uses it.</summary>
    public class DecodedExpression
    {
        public string ValueId;
        public string PointValue;
        /// <summary>Color.Empty when the expression names no colour.</summary>
        public Color CurveColor = Color.Empty;
        public string PlotExpression;
        public ExpressionDecoder.ExtractValueIdAndColorResult ExtractResult;
    }

    /// <summary>
    /// Reads the debugger's expressions of the form "@Plot.Window.ValueId[.Colour] [expression]":
    /// the text after the first space is the board's expression, the window part names the plot
    /// window, ValueId names the curve ("Trigger" is the trigger signal) and the optional colour is
    /// a colour name or #RRGGBB.
    /// </summary>
    public static class ExpressionDecoder
    {
        public enum ExtractValueIdAndColorResult
        {
            OK = 0,
            SyntaxError,
        }

        /// <summary>
        /// Returns the @Plot expressions of the batch, with their values; other names are left out.
        /// When the plot watches given windows ("@Plot.Window") and not all of them ("@Plot."), only
        /// those windows' values are kept.
        /// </summary>
        public static List<DecodedExpression> DecodeExpressionStrings(MultiPlot plot, ExpressionValuesChangedArgs e)
        {
            var watched = plot.MicroExtAssembInfo.WatchExpressions ?? new List<string>();
            var windows = watched.Contains(MultiPlot.PlotKeyword + ".") ? new List<string>()
                : watched.Where(w => w.Split('.').Length == 2 && !w.EndsWith(".")).ToList();
            var result = new List<DecodedExpression>();
            for (int i = 0; i < e.ExpressionNames.Length; i++)
            {
                string name = (e.ExpressionNames[i] ?? "").Trim();
                string[] parts = name.Split(' ')[0].Split('.');
                if (!parts[0].Equals(MultiPlot.PlotKeyword, StringComparison.OrdinalIgnoreCase)) continue;
                if (windows.Count > 0 && (parts.Length < 2 ||
                    !windows.Any(w => w.Equals(parts[0] + "." + parts[1], StringComparison.OrdinalIgnoreCase)))) continue;

                var decoded = new DecodedExpression
                {
                    PlotExpression = name,
                    PointValue = e.ExpressionValues != null && i < e.ExpressionValues.Length ? e.ExpressionValues[i] : null,
                    ExtractResult = ExtractValueIdAndColorResult.SyntaxError,
                };
                if (parts.Length == 3 || parts.Length == 4)
                {
                    decoded.ValueId = parts[2];
                    if (parts.Length == 4)
                    {
                        try { decoded.CurveColor = ColorTranslator.FromHtml(parts[3]); }
                        catch (Exception) { decoded.CurveColor = Color.Empty; }
                    }
                    if (decoded.ValueId != "" && (parts.Length == 3 || decoded.CurveColor.A != 0))
                        decoded.ExtractResult = ExtractValueIdAndColorResult.OK;
                }
                result.Add(decoded);
            }
            return result;
        }
    }
}
