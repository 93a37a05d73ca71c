/*
 * Checks the three example visualizations through DebuggerHost: the finder must find one per
 * report name, and each, once fed report values and debug states, must draw in the colours of a
 * ThemePackage. Each test builds its own host, and so its own finder registration and window, and
 * compares screen snapshots taken before and after feeding.
 */
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using Visual.Micro.Debugger.Extensions;
using Xunit;

namespace VisualizationTests
{
    public class VisualizationExamplesTests
    {
        private static Control OpenFor(DebuggerHost host, string report, object package = null)
        {
            // Single fails the test unless exactly one extension answers to the report name.
            var info = MicroDebugDataExtensionsFinder.GetExtensionsOfBreakpointVar(report).Single();
            return host.Open(info, package);
        }

        [Fact]
        public void FinderLoadsTheThreeExamples()
        {
            using (var host = new DebuggerHost("001_VisualizationExamples/src"))
            {
                var found = MicroDebugDataExtensionsFinder.GetExtensionsOfBreakpointVars(DebuggerHost.ReportNames.ToList());
                Assert.Equal(new[] { "DigitalPins", "AnalogGraph", "PerformanceMonitor" }, found.Select(f => f.Name));
                Assert.Equal(new[] { "DigitalPinsControl", "AnalogGraphWindow", "PerformanceMonitorWindow" }, found.Select(f => host.Open(f).GetType().Name));
            }
        }

        [Fact]
        public void AnalogGraphDrawsReportedPinsInTheTheme()
        {
            using (var host = new DebuggerHost("001_VisualizationExamples/src"))
            {
                Control graph = OpenFor(host, "@ReportAnalog", new ThemePackage());
                // DarkBlue is ThemeColorBarBackground, so the graph took its background from the
                // package.
                Assert.Equal(Color.DarkBlue, graph.BackColor);
                Bitmap waiting = DebuggerHost.Snapshot(graph);
                for (int i = 0; i < 5; i++)
                    host.Feed(graph, DebuggerHost.ReportNames, "", "", (100 * i) + ":1023:" + (1023 - 200 * i), "");
                Bitmap drawn = DebuggerHost.Snapshot(graph);
                Assert.False(DebuggerHost.SameImage(waiting, drawn));

                // A value for the digital report alone must leave the graph as it was.
                host.Feed(graph, DebuggerHost.ReportNames, "", "7", "", "");
                Assert.True(DebuggerHost.SameImage(drawn, DebuggerHost.Snapshot(graph)));
                // A new DebugStart brings back the waiting picture, so the graph drops what it
                // drew.
                host.State(graph, MicroDebuggerStates.DebugStart);
                Assert.True(DebuggerHost.SameImage(waiting, DebuggerHost.Snapshot(graph)));
            }
        }

        [Fact]
        public void DigitalPinsDrawOneTilePerPinInAWideControl()
        {
            using (var host = new DebuggerHost("001_VisualizationExamples/src"))
            {
                Control pins = OpenFor(host, "@ReportDigital", new ThemePackage());
                pins.Dock = DockStyle.None;
                pins.Size = new Size(400, 20);
                host.Feed(pins, DebuggerHost.ReportNames, "", "1:128", "", "");
                Bitmap drawn = DebuggerHost.Snapshot(pins);
                // Red is ThemeColorTabSelectedForeground and DarkGreen is
                // ThemeColorToolWindowBackground; x 7 lies in the first 20-pixel tile, 27 in the
                // second, and 15 * 20 + 7 = 307 in the sixteenth.
                Assert.Equal(Color.Red.ToArgb(), drawn.GetPixel(7, 7).ToArgb());
                Assert.Equal(Color.DarkGreen.ToArgb(), drawn.GetPixel(27, 7).ToArgb());
                Assert.Equal(Color.Red.ToArgb(), drawn.GetPixel(15 * 20 + 7, 7).ToArgb());
                // a partial repaint keeps the layout of the whole control
                pins.Invalidate(new Rectangle(0, 0, 100, 20));
                pins.Update();
                var repainted = new Bitmap(pins.Width, pins.Height);
                using (Graphics g = Graphics.FromImage(repainted))
                    g.CopyFromScreen(pins.PointToScreen(Point.Empty), Point.Empty, pins.Size);
                Assert.True(DebuggerHost.SameImage(drawn, repainted));
            }
        }

        [Fact]
        public void PerformanceMonitorGraphsFreeMemoryUntilTheNextSession()
        {
            using (var host = new DebuggerHost("001_VisualizationExamples/src"))
            {
                Control monitor = OpenFor(host, "@ReportFreeMemory", new ThemePackage());
                // DarkGreen is ThemeColorToolWindowBackground, unlike the analog graph's bar
                // background.
                Assert.Equal(Color.DarkGreen, monitor.BackColor);
                Bitmap waiting = DebuggerHost.Snapshot(monitor);
                host.Feed(monitor, DebuggerHost.ReportNames, "", "", "", "1500");
                host.Feed(monitor, DebuggerHost.ReportNames, "", "", "", "1200");
                // After DebugStop the picture still differs from the waiting one, so stopping
                // keeps the graph; the following DebugStart clears it.
                host.State(monitor, MicroDebuggerStates.DebugStop);
                Bitmap drawn = DebuggerHost.Snapshot(monitor);
                Assert.False(DebuggerHost.SameImage(waiting, drawn));
                host.State(monitor, MicroDebuggerStates.DebugStart);
                Assert.True(DebuggerHost.SameImage(waiting, DebuggerHost.Snapshot(monitor)));
            }
        }
    }
}
