/*
 * Hosts visualization controls in a test window so tests can drive and photograph them. The
 * constructor clears the static extension finder, registers a built visualizations folder and
 * writes a one-sketch folder for the program settings. Open loads a found extension type, docks it
 * in the window, hands it the package and settings and sets DebugStart; State and Feed pass on
 * later debugger events. Snapshot and SameImage compare what reaches the screen, and Dispose
 * clears the finder and deletes the sketch folder.
 */
using System;
using System.Drawing;
using System.IO;
using System.Reflection;
using System.Windows.Forms;
using Visual.Micro.Debugger.Extensions;
using Visual.Micro.ProgramConfiguration;

namespace VisualizationTests
{
    /// <summary>
    /// Opens visualizations the way the debugger does: found by MicroDebugDataExtensionsFinder in
    /// a built "Debugger Visualizations" folder, loaded with Assembly.LoadFrom, shown in a window,
    /// initialised, then fed the expression names and values of a report.
    /// </summary>
    public sealed class DebuggerHost : IDisposable
    {
        /// <summary>
        /// Feed passes values in the same positions as these names, so a test puts the analog value
        /// third and the free-memory value fourth.
        /// </summary>
        public static readonly string[] ReportNames = { "@ReportI2C", "@ReportDigital", "@ReportAnalog", "@ReportFreeMemory" };
        public readonly string SketchFolder = Path.Combine(Path.GetTempPath(), "vis-" + Guid.NewGuid().ToString("N"));
        public readonly ProgramSettingsReader ProgramSettings;
        private readonly Form window = new Form { ClientSize = new Size(420, 240) };

        public DebuggerHost(string partBinFolder)
        {
            // The finder is static, so clearing it first keeps extensions registered by an earlier
            // host out of this one.
            MicroDebugDataExtensionsFinder.ClearAll();
            // Climbs five folders up from the test output folder, then descends into the named
            // project's Debug net48 build output.
            string visualizations = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../..", partBinFolder, "bin/Debug/net48/Debugger Visualizations");
            // A false return from AddFromPath stops the host here, with the searched path in the
            // error.
            if (!MicroDebugDataExtensionsFinder.AddFromPath(Path.GetFullPath(visualizations)))
                throw new DirectoryNotFoundException(visualizations);
            Directory.CreateDirectory(SketchFolder);
            File.WriteAllText(Path.Combine(SketchFolder, "Sketch.ino"), "void setup(){}\nvoid loop(){}\n");
            ProgramSettings = new ProgramSettingsReader(Path.Combine(SketchFolder, "Sketch.ino"), "Debug");
        }

        public Control Open(MicroDebugDataExtensionAssemblyInfo info, object package = null)
        {
            // GetType with true throws if the type is missing, and the cast below throws if the
            // type is not a Control.
            Type type = Assembly.LoadFrom(info.FullAssemblyName).GetType(info.FullTypeName, true);
            Control control = (Control)Activator.CreateInstance(type);
            control.Dock = DockStyle.Fill;
            // Only one visualization is shown at a time; any previous one is removed before the
            // new one is added.
            window.Controls.Clear();
            window.Controls.Add(control);
            window.Show();
            // The package is assigned before NotifyDebugInit, so it is already set when
            // initialisation runs.
            Extension(control).VMRuntimePackage = package;
            Extension(control).NotifyDebugInit(this, ProgramSettings, info, package);
            State(control, MicroDebuggerStates.DebugStart);
            return control;
        }

        public static IVisualizationExtensionBase Extension(Control control)
        {
            return (IVisualizationExtensionBase)control;
        }

        public void State(Control control, MicroDebuggerStates state)
        {
            Extension(control).SetDebugState(this, state);
            // Pumps pending window messages so repaints caused by the state change finish before
            // the caller takes a snapshot.
            Application.DoEvents();
        }

        public void Feed(Control control, string[] names, params string[] values)
        {
            // The arrays go by ref, so the extension may replace them; only this method's
            // parameter variables would change, not the ReportNames field.
            Extension(control).SetExpressionValues(this, ref names, ref values);
            Application.DoEvents();
        }

        /// <summary>What the control shows on the (Xvfb) screen, child controls included.</summary>
        public static Bitmap Snapshot(Control control)
        {
            // CopyFromScreen reads whatever is on screen, so the form is brought to the front and
            // the control repainted before copying; the caller owns the returned bitmap.
            control.FindForm().Activate();
            control.Refresh();
            Application.DoEvents();
            var bitmap = new Bitmap(control.Width, control.Height);
            using (Graphics g = Graphics.FromImage(bitmap))
                g.CopyFromScreen(control.PointToScreen(Point.Empty), Point.Empty, control.Size);
            return bitmap;
        }

        public static bool SameImage(Bitmap a, Bitmap b)
        {
            // Walks a's width and height and returns false at the first pixel whose colour
            // differs.
            for (int x = 0; x < a.Width; x++)
                for (int y = 0; y < a.Height; y++)
                    if (a.GetPixel(x, y) != b.GetPixel(x, y)) return false;
            return true;
        }

        public void Dispose()
        {
            window.Dispose();
            MicroDebugDataExtensionsFinder.ClearAll();
            Directory.Delete(SketchFolder, true);
        }
    }

    /// <summary>Stands in for the IDE package object that hands the theme colours to visualizations.</summary>
    public class ThemePackage
    {
        public Color ThemeColorText = Color.White;
        public Color ThemeColorBarBackground = Color.DarkBlue;
        public Color ThemeColorToolWindowForeground = Color.Yellow;
        public Color ThemeColorToolWindowBackground = Color.DarkGreen;
        public Color ThemeColorTabSelectedForeground = Color.Red;
        public Color ThemeColorTabSelectedBackground = Color.Black;
    }
}
