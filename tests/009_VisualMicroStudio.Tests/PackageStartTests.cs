using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading;
using Microsoft.VisualStudio.OLE.Interop;
using Microsoft.VisualStudio.Shell.Interop;
using Microsoft.VisualStudio.ProjectSystem;
using Microsoft.VisualStudio.ProjectSystem.Debug;
using Microsoft.Win32;
using Visual.Micro.Settings.Abstractions;
using Visual.Micro.Settings.VS;
using Visual.Micro.Studio;
using Visual.Micro.Visual.Studio.Arduino;
using VisualStudio.StandIn;
using System.Windows.Forms;
using Xunit;

// The package is loaded once per process, as Visual Studio does; the tests share that start.
public class PackageStartTests : IClassFixture<PackageStartTests.Exit>
{
    /// <summary>When the tests are done the host closes as Visual Studio exits (package, windows and
    /// toolbars disposed on its main thread), before the test domain unloads.</summary>
    public sealed class Exit : IDisposable
    {
        public void Dispose() { if (started.IsValueCreated) started.Value.Close(); }
    }

    const int OLECMDERR_E_NOTSUPPORTED = (int)Microsoft.VisualStudio.OLE.Interop.Constants.OLECMDERR_E_NOTSUPPORTED;
    const int OLECMDERR_E_UNKNOWNGROUP = (int)Microsoft.VisualStudio.OLE.Interop.Constants.OLECMDERR_E_UNKNOWNGROUP;
    static readonly Lazy<Host> started = new Lazy<Host>(Start);

    // Mono's registry writes a changed key out 3 s later, on a timer; timers still pending when the
    // test domain unloads can hang the unload, so it waits for them.
    static PackageStartTests() => AppDomain.CurrentDomain.DomainUnload += (s, e) => Thread.Sleep(3500);

    static Host Start()
    {
        // A first start: the add-in has not run on this machine yet.
        using (var ui = Registry.CurrentUser.CreateSubKey(@"Software\Visual Micro\Options\User Interface"))
            foreach (var name in ui.GetValueNames().Where(n => n.StartsWith("Has Run Once")))
                ui.DeleteValue(name);
        var sketch = Path.Combine(Path.GetTempPath(), "vm-start-" + Guid.NewGuid().ToString("N"), "Blink");
        Directory.CreateDirectory(sketch);
        File.WriteAllText(Path.Combine(sketch, "Blink.ino"), "void setup() {}\nvoid loop() {}\n");
        var host = new Host(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "VisualMicroStudio.vsct"));
        host.Load(typeof(Visual_Micro_StudioPackage));
        // A first start opens the add-in's IDE-locations dialog; the user types Debian's IDE folder
        // (with a trailing '/') into the IDE location box, leaves the box and clicks Yes.
        new Thread(() =>
        {
            for (int i = 0; i < 600; i++, Thread.Sleep(100))
                foreach (Form form in Application.OpenForms.Cast<Form>().ToList())
                    if (form.Text == "Configure IDE Locations") { form.BeginInvoke((Action)(() => EnterIdeFolder(form, "/usr/share/arduino/"))); return; }
        }) { IsBackground = true }.Start();
        host.OpenSketch(sketch);
        return host;
    }

    static void EnterIdeFolder(Form dialog, string folder)
    {
        var controls = All(dialog).ToList();
        var label = controls.OfType<Label>().Single(l => l.Text.StartsWith("* Enter the IDE folder location"));
        var table = (TableLayoutPanel)label.Parent;
        var box = table.GetControlFromPosition(0, table.GetRow(label) + 1);
        var yes = controls.OfType<Button>().Single(b => b.Text == "Yes");
        box.Focus();
        box.Text = folder;
        yes.Focus();
        yes.PerformClick();
    }

    static System.Collections.Generic.IEnumerable<Control> All(Control parent) =>
        parent.Controls.Cast<Control>().SelectMany(c => new[] { c }.Concat(All(c)));

    static string WaitForPane(Host host, string pane, string text)
    {
        for (int i = 0; i < 100 && !host.Dte.Panes.Text(pane).Contains(text); i++) Thread.Sleep(100);
        return host.Dte.Panes.Text(pane);
    }

    [Fact]
    public void OpeningASketchStartsTheEngineBehindTheLicence()
    {
        var host = started.Value;
        Assert.NotNull(Helper.AddInApp);
        Assert.Same(host.Package, Helper.VSPackage);
        // The licence stand-in refuses, so the first start asks for a licence instead of enabling the tools.
        Assert.False(Helper.AddInApp.DebugToolEnabled);
        Assert.Contains("Please start a trial", WaitForPane(host, "Micro Build", "Please start a trial"));
        // The IDE folder typed on the first start is kept with its root.
        for (int i = 0; i < 100 && new AddInToolsOptions().ArduinoDirectory == ""; i++) Thread.Sleep(100);
        Assert.Equal("/usr/share/arduino", new AddInToolsOptions().ArduinoDirectory);
        // Settings go to the IDE's settings store.
        Assert.IsType<VsSettingsStore>(Settings.Current);
        Settings.Current.SetString("examples.folder", "/tmp/examples");
        Assert.Equal("/tmp/examples", new VsSettingsStore(host.Shell, "VisualMicro").GetString("examples.folder"));
    }

    [Fact]
    public void AMenuCommandOpensItsToolWindow()
    {
        var host = started.Value;
        Assert.Equal(0, host.Exec("ToolsPlatformExplorer"));
        var frame = host.UiShell.Frames.Single(f => f.Tool is MicroPlatformExplorer);
        Assert.True(host.Shell.Invoke(() => frame.Form.Visible));
    }

    [Fact]
    public void CommandsOutsideTheTableAreRefused()
    {
        var host = started.Value;
        var target = (IOleCommandTarget)host.Package;
        var set = new Guid("301e87df-4b93-4c75-9387-f1e86d69c556");
        Assert.Equal(OLECMDERR_E_NOTSUPPORTED, host.Shell.Invoke(() => target.Exec(ref set, 0x7FFF, 0, IntPtr.Zero, IntPtr.Zero)));
        var other = Guid.NewGuid();
        var cmds = new[] { new OLECMD { cmdID = 0x1458 } };
        Assert.Equal(OLECMDERR_E_UNKNOWNGROUP, host.Shell.Invoke(() => target.QueryStatus(ref other, 1, cmds, IntPtr.Zero)));
    }

    [Fact]
    public void AFailedDebugLaunchKillsTheChildDebugProcesses()
    {
        var shell = started.Value.Shell;
        shell.Invoke(() => { });
        var child = Process.Start(new ProcessStartInfo("sleep", "30") { UseShellExecute = false });
        var provider = new VisualMicroDebuggerLaunchProvider(new ConfiguredProject(new UnconfiguredProject("/tmp/Blink.vcxproj"), null));
        // Without the shell's debugger the launch faults.
        var debugger = shell.GetService(typeof(SVsShellDebugger));
        shell.Add(typeof(SVsShellDebugger), null);
        try
        {
            var e = Assert.Throws<Exception>(() => provider.LaunchAsync(DebugLaunchOptions.None).GetAwaiter().GetResult());
            Assert.Contains("child debug processes killed: sleep", e.Message);
            Assert.True(child.WaitForExit(5000));
        }
        finally { shell.Add(typeof(SVsShellDebugger), debugger); }
    }
}
