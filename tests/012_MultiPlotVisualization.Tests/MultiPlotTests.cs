/*
 * Exercises the MultiPlot visualization. The finder groups "@Plot.<window>…" expressions into one
 * extension per window. DebuggerHost opens those extensions and feeds them values. The tests then
 * check the curves, trigger gating, partial repaints, expression decoding and the settings round
 * trip through the dialog and its XML file. Charts and Bound search control trees, so the tests
 * can reach the charts and the bound combo boxes without knowing control names.
 */
using System;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using MultiPlotVisualization;
using Visual.Micro.Debugger.Extensions;
using Xunit;

namespace VisualizationTests
{
    public class MultiPlotTests
    {
        /// <summary>
        /// Searches depth first and stops at each MultiPlotChart, so charts nested inside a chart
        /// are not returned.
        /// </summary>
        private static MultiPlotChart[] Charts(Control plot)
        {
            var found = new System.Collections.Generic.List<MultiPlotChart>();
            void Walk(Control c) { foreach (Control child in c.Controls) { if (child is MultiPlotChart m) found.Add(m); else Walk(child); } }
            Walk(plot);
            return found.ToArray();
        }

        /// <summary>
        /// Returns the first ComboBox, depth first, whose first binding targets settingName, or
        /// null when there is none.
        /// </summary>
        private static ComboBox Bound(Control parent, string settingName)
        {
            foreach (Control c in parent.Controls)
            {
                if (c is ComboBox box && box.DataBindings.Count > 0 && box.DataBindings[0].BindingMemberInfo.BindingField == settingName) return box;
                ComboBox inner = Bound(c, settingName);
                if (inner != null) return inner;
            }
            return null;
        }

        /// <summary>
        /// The plot looks for its saved settings file in this folder under the sketch's __vm
        /// folder.
        /// </summary>
        private static string SettingsFolder(DebuggerHost host)
        {
            return Path.Combine(host.SketchFolder, "__vm", "Micro Extensions", "MultiPlotVisualization");
        }

        [Fact]
        public void FinderLoadsOnePlotPerWindowAndThePlotDrawsItsCurves()
        {
            using (var host = new DebuggerHost("012_MultiPlotVisualization/src"))
            {
                // The first two names share window Motor, the third is window Other, and "x" has
                // no @Plot prefix, so it gives no extension.
                var names = new[] { "@Plot.Motor.Speed.Red speed", "@Plot.Motor.Current current", "@Plot.Other.Temp t", "x" };
                var info = MicroDebugDataExtensionsFinder.GetExtensionsOfBreakpointVars(names.ToList());
                // One extension per window, in order of first appearance.
                Assert.Equal(new[] { "MultiPlot:@Plot.Motor", "MultiPlot:@Plot.Other" }, info.Select(i => i.Name));

                Control plot = host.Open(info[0]);
                Assert.Equal("MultiPlot", plot.GetType().Name);
                Bitmap empty = DebuggerHost.Snapshot(plot);
                // Five feeds: Speed takes 0, 10, 20, 30, 40 and Current alternates 0, 1; 99 goes
                // to the Other window and 1 goes to x.
                for (int i = 0; i < 5; i++)
                    host.Feed(plot, names, (i * 10).ToString(), (i % 2).ToString(), "99", "1");
                MultiPlotChart chart = Charts(plot)[0];
                Assert.Equal(2, chart.CurveCount);
                // The curve labels come from the third segment, and ".Red" gives Speed its colour.
                Assert.Equal(new[] { "Speed", "Current" }, chart.GraphPane.CurveList.Select(c => c.Label.Text));
                Assert.Equal(Color.Red.ToArgb(), chart.GraphPane.CurveList[0].Color.ToArgb());
                Assert.Equal(5, chart.GraphPane.CurveList[1].Points.Count);
                // Once curves are drawn, the image must differ from the empty one.
                Assert.False(DebuggerHost.SameImage(empty, DebuggerHost.Snapshot(plot)));
            }
        }

        [Fact]
        public void EnabledTriggerHoldsThePlotUntilTheConditionIsMet()
        {
            using (var host = new DebuggerHost("012_MultiPlotVisualization/src"))
            {
                var names = new[] { "@Plot.W.Value v", "@Plot.W.Trigger t" };
                var info = MicroDebugDataExtensionsFinder.GetExtensionsOfBreakpointVars(names.ToList()).Single();
                var saved = new PlotSettings { TriggerEnabled = true, TriggerCondition = PlotSettings.TrigCondition.GreaterThan, TriggerThreshold = "5" };
                saved.SetPersistenceFolder(SettingsFolder(host));
                // The file name follows the window name, so the plot loads this GreaterThan 5
                // trigger when it opens.
                saved.SettingsFilename = "Multiplot.MultiPlot_@Plot.W.xml";
                saved.Save();

                Control plot = host.Open(info);
                var received = new System.Collections.Generic.List<bool>();
                ((MultiPlot)plot).TrigValueReceived += (s, e) => received.Add(e.TrigConditionMet);
                host.Feed(plot, names, "1", "4");
                // A trigger value of "x" is not numeric and counts as not met.
                host.Feed(plot, names, "2", "x");
                // Nothing is plotted while the condition has not yet been met.
                Assert.Equal(0, Charts(plot)[0].CurveCount);
                host.Feed(plot, names, "3", "5");
                host.Feed(plot, names, "4", "0");
                // Trace: 4 gives false, x gives false, 5 gives true and 0 gives false; plotting
                // starts at the third feed.
                Assert.Equal(new[] { false, false, true, false }, received);
                // Only the feeds from the met condition onward are plotted, which gives 2 points.
                Assert.Equal(2, Charts(plot)[0].GraphPane.CurveList.Single().Points.Count);
            }
        }

        [Fact]
        public void ErrorMessagesKeepTheirPlaceWhenOnlyPartOfTheChartIsRepainted()
        {
            using (var host = new DebuggerHost("012_MultiPlotVisualization/src"))
            {
                // "@Plot.W" has no curve segment, which the decoder flags as a syntax error, so
                // the chart shows an error message.
                var names = new[] { "@Plot.W.A", "@Plot.W" };
                Control plot = host.Open(MicroDebugDataExtensionsFinder.GetExtensionsOfBreakpointVars(names.ToList()).Single());
                host.Feed(plot, names, "1", "2");
                MultiPlotChart chart = Charts(plot)[0];
                Bitmap drawn = DebuggerHost.Snapshot(chart);
                // Repaints only the top half; a message drawn relative to the clip rectangle
                // rather than the control would shift and differ from the full snapshot.
                chart.Invalidate(new Rectangle(0, 0, chart.Width, chart.Height / 2));
                chart.Update();
                var repainted = new Bitmap(chart.Width, chart.Height);
                using (Graphics g = Graphics.FromImage(repainted))
                    g.CopyFromScreen(chart.PointToScreen(Point.Empty), Point.Empty, chart.Size);
                Assert.True(DebuggerHost.SameImage(drawn, repainted));
            }
        }

        [Fact]
        public void DecoderReadsWindowCurveAndColourAndFlagsBadSyntax()
        {
            var e = new ExpressionValuesChangedArgs(
                new[] { "@Plot.W.A", "@plot.W.B.#00FF00 b*2", "@Plot.W", "@Plot.W.C.NoSuchColour", "other" },
                new[] { "1", "2", "3", "4", "5" });
            var decoded = ExpressionDecoder.DecodeExpressionStrings(new MultiPlot(), e);
            // "@plot" is accepted in lower case, "@Plot.W" yields a null ValueId, and "other" is
            // dropped, leaving four results.
            Assert.Equal(new[] { "A", "B", null, "C" }, decoded.Select(d => d.ValueId));
            Assert.Equal(new[] { "1", "2", "3", "4" }, decoded.Select(d => d.PointValue));
            Assert.Equal(Color.Empty, decoded[0].CurveColor);
            // "#00FF00" parses to the same ARGB value as Color.Lime.
            Assert.Equal(Color.Lime.ToArgb(), decoded[1].CurveColor.ToArgb());
            // An unknown colour name gives a SyntaxError even though its curve name is read.
            Assert.Equal(new[] { "OK", "OK", "SyntaxError", "SyntaxError" }, decoded.Select(d => d.ExtractResult.ToString()));
        }

        [Fact]
        public void SettingsDialogSavesTheSettingsFileAndItIsReadBack()
        {
            string folder = Path.Combine(Path.GetTempPath(), "plot-" + Guid.NewGuid().ToString("N"));
            try
            {
                var settings = new PlotSettings { SettingsFilename = "Multiplot.Test.xml" };
                settings.SetPersistenceFolder(folder);
                // Creates curve settings for chart 1 from a decoded Speed expression coloured red.
                var curve = settings.FindOrCreateSettingsForValueAndChart(1, new DecodedExpression { ValueId = "Speed", CurveColor = Color.Red }, PlotSettings.FindSettingMode.FindOrCreate);
                settings.ExpressionsInUse.Add("Speed");
                int changes = 0;
                settings.PropertyChanged += (s, e) => changes++;

                using (var form = new MultiPlotSettingsForm(settings, null, null))
                {
                    form.Show();
                    foreach (string tab in new[] { "tabPageCharts", "tabPageXAxis", "tabPageTrigger", "tabPageDisplay" })
                    {
                        // Each tab is shown once so its controls are created and bound before the
                        // combos are looked up.
                        form.TabPageSelected = tab;
                        Application.DoEvents();
                    }
                    // Clears earlier flags so the next assert sees only the chart type change.
                    settings.ResetPropertyChangedFlags();
                    Bound(form, "ChartType").SelectedValue = PlotSettings.ChartTypes.AreaChartOpaque;
                    Assert.Equal(PlotSettings.ChangedFlagValues.ChartTypeChanged, settings.ChangedFlags);
                    Bound(form, "RefreshRate").SelectedValue = PlotSettings.DisplayRefreshRate.Rate5000ms;
                    curve.CurveDisplayName = "Motor speed";
                    ((Button)form.AcceptButton).PerformClick();
                    form.Close();
                }
                Assert.True(changes >= 2);

                var read = new PlotSettings { SettingsFilename = "Multiplot.Test.xml" };
                read.SetPersistenceFolder(folder);
                read.Load();
                Assert.Equal(PlotSettings.DisplayRefreshRate.Rate5000ms, read.RefreshRate);
                Assert.Equal(PlotSettings.ChartTypes.AreaChartOpaque, read.ChartType);
                CurveSettings readCurve = read.CurveSettingCollection.Single();
                // Id, display name, chart assignment and colour must all survive the save and
                // load.
                Assert.Equal(new object[] { "Speed", "Motor speed", 1, Color.Red.ToArgb() },
                    new object[] { readCurve.CurveId, readCurve.CurveDisplayName, readCurve.ChartAssignment, readCurve.CurveColor.ToArgb() });
            }
            finally
            {
                // The temp folder is removed even when an assert fails.
                if (Directory.Exists(folder)) Directory.Delete(folder, true);
            }
        }
    }
}
