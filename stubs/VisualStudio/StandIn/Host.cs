// Stand-in for Visual Studio as the host of the package (stubs/VisualStudio): puts the DTE and
// shell services in place, loads the package as the shell does, opens a sketch folder as a
// solution, and sends a named command to the package by the route of a menu click.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using EnvDTE;
using Microsoft.VisualStudio;
using Microsoft.VisualStudio.Shell;
using Microsoft.VisualStudio.Shell.Interop;
using IOleCommandTarget = Microsoft.VisualStudio.OLE.Interop.IOleCommandTarget;
using OLECMDF = Microsoft.VisualStudio.OLE.Interop.OLECMDF;

namespace VisualStudio.StandIn
{
    public sealed class Host
    {
        public Shell Shell { get; }
        public Dte Dte { get; private set; }
        public UiShell UiShell { get; } = new UiShell();
        public ShellDebugger Debugger { get; } = new ShellDebugger();
        public object Package { get; private set; }
        readonly List<IVsSolutionEvents> solutionSinks = new List<IVsSolutionEvents>();

        public Host(string vsctPath)
        {
            Shell = Shell.Start();
            Shell.Invoke(() =>
            {
                Dte = new Dte(Shell, new CommandTable(vsctPath));
                Dte.Executed += (name, args) => { if (name == "Tools.Options") ShowOptions(); };
                Shell.Add(typeof(DTE), Dte.Object);
                Shell.Add(typeof(SDTE), Dte.Object);
                Shell.Add(typeof(SVsUIShell), Proxy.Of<IVsUIShell>(UiShell, typeof(IVsUIShell5)));
                Shell.Add(typeof(SVsProfferCommands), Proxy.Of<IVsProfferCommands4>(new ProfferCommands(), typeof(IVsProfferCommands3)));
                Shell.Add(typeof(SVsSolution), Proxy.Of<IVsSolution>(new SolutionService(this), typeof(IVsSolution2)));
                Shell.Add(typeof(SVsSolutionBuildManager), Proxy.Of<IVsSolutionBuildManager2>(new SolutionBuildManager(this)));
                Shell.Add(typeof(SVsShellDebugger), Proxy.Of<IVsDebugger4>(Debugger, typeof(IVsDebugger)));
                Shell.Add(typeof(EnvDTE.IVsExtensibility), Proxy.Of<EnvDTE.IVsExtensibility>(null));
                Shell.Add(typeof(SLocalRegistry), Proxy.Of<ILocalRegistry4>(new LocalRegistry()));
            });
        }

        /// <summary>Creates the package and loads it as the shell does when its autoload context is met.</summary>
        public void Load(Type packageType) => Shell.Invoke(() =>
        {
            Package = Activator.CreateInstance(packageType);
            Shell.LoadPackage((IVsPackage)Package);
        });

        /// <summary>The shell's work while idle: it asks the package for the state of the commands it shows
        /// (the first such query starts the add-in engine, before a user can open Tools > Options).</summary>
        public void Idle() { foreach (var entry in Dte.Commands.Entries.Where(e => !e.Ide)) QueryStatus(entry.Name); }

        /// <summary>Opens the folder's sketch as a one-project solution and tells the listeners.</summary>
        public void OpenSketch(string folder) => Shell.Invoke(() =>
        {
            folder = Path.GetFullPath(folder);
            Dte.Solution.FullName = Path.Combine(folder, Path.GetFileName(folder) + ".sln");
            Dte.Solution.ProjectFiles.Add(Path.Combine(folder, Path.GetFileName(folder) + ".vcxproj"));
            foreach (var sink in solutionSinks.ToArray()) sink.OnAfterOpenSolution(null, 0);
        });

        /// <summary>
        /// Tools > Options: the package's option pages (ProvideOptionPage) in a property grid; OK applies
        /// them as the options dialog does (the page's apply handler), Cancel leaves them.
        /// </summary>
        public void ShowOptions() => Shell.Invoke(() =>
        {
            var pages = Package.GetType().GetCustomAttributes(typeof(ProvideOptionPageAttribute), true).Cast<ProvideOptionPageAttribute>()
                .Select(a => { ((IVsPackage)Package).GetAutomationObject(a.CategoryName + "." + a.PageName, out var page); return page; }).OfType<DialogPage>().ToList();
            using (var form = new System.Windows.Forms.Form { Text = "Options", Width = 700, Height = 600 })
            {
                var grid = new System.Windows.Forms.PropertyGrid { Dock = System.Windows.Forms.DockStyle.Fill, SelectedObjects = pages.ToArray() };
                var ok = new System.Windows.Forms.Button { Text = "OK", Dock = System.Windows.Forms.DockStyle.Bottom, DialogResult = System.Windows.Forms.DialogResult.OK };
                var cancel = new System.Windows.Forms.Button { Text = "Cancel", Dock = System.Windows.Forms.DockStyle.Bottom, DialogResult = System.Windows.Forms.DialogResult.Cancel };
                form.Controls.AddRange(new System.Windows.Forms.Control[] { grid, ok, cancel });
                if (form.ShowDialog() != System.Windows.Forms.DialogResult.OK) return;
                var apply = typeof(DialogPage).GetMethod("OnApply", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance);
                foreach (var page in pages) apply.Invoke(page, new[] { Activator.CreateInstance(apply.GetParameters()[0].ParameterType, true) });
            }
        });

        /// <summary>Runs a command of the command table as a menu click does: the shell calls the package's Exec.</summary>
        public int Exec(string commandName) => Shell.Invoke(() =>
        {
            var entry = Dte.Commands.Find(commandName) ?? throw new ArgumentException("No command " + commandName);
            if (!Available(commandName)) return (int)Microsoft.VisualStudio.OLE.Interop.Constants.OLECMDERR_E_DISABLED;
            var guid = entry.Guid;
            return ((IOleCommandTarget)Package).Exec(ref guid, (uint)entry.ID, 0, IntPtr.Zero, IntPtr.Zero);
        });

        /// <summary>Runs one of the IDE's own commands (F5 is Debug.Start) as the IDE does: its
        /// CommandEvents.BeforeExecute goes first; true when a handler took the command over.</summary>
        public bool ExecIde(string commandName) => Shell.Invoke(() =>
            Dte.CommandEvents.Raise(Dte.Commands.Find(commandName) ?? throw new ArgumentException("No command " + commandName)));

        /// <summary>Drives a toolbar combo as the shell does: with a value, the user picks that item
        /// (the VARIANT goes in by pvaIn); with none, the shell asks for the shown text, or, with
        /// list, for the items (the combo's list command). Returns what comes back in pvaOut.</summary>
        public object Exec(string commandName, object value, bool list = false) => Shell.Invoke(() =>
        {
            var entry = Dte.Commands.Find(commandName) ?? throw new ArgumentException("No command " + commandName);
            if (!Available(commandName)) return null; // a hidden or disabled combo cannot be opened
            var guid = entry.Guid;
            IntPtr varIn = value == null ? IntPtr.Zero : Marshal.AllocHGlobal(32), varOut = IntPtr.Zero;
            try
            {
                if (value != null) Marshal.GetNativeVariantForObject(value, varIn);
                else
                {
                    varOut = Marshal.AllocHGlobal(32);
                    for (int i = 0; i < 32; i++) Marshal.WriteByte(varOut, i, 0);
                }
                ((IOleCommandTarget)Package).Exec(ref guid, (uint)(list ? entry.ListID : entry.ID), 0, varIn, varOut);
                return varOut == IntPtr.Zero ? null : Marshal.GetObjectForNativeVariant(varOut);
            }
            finally
            {
                if (varIn != IntPtr.Zero) Marshal.FreeHGlobal(varIn);
                if (varOut != IntPtr.Zero) Marshal.FreeHGlobal(varOut);
            }
        });

        /// <summary>Asks the package for a command's state as the shell does when it draws it; returns the OLECMDF flags.</summary>
        public uint QueryStatus(string commandName) => Shell.Invoke(() =>
        {
            var entry = Dte.Commands.Find(commandName) ?? throw new ArgumentException("No command " + commandName);
            var guid = entry.Guid;
            var cmds = new[] { new Microsoft.VisualStudio.OLE.Interop.OLECMD { cmdID = (uint)entry.ID } };
            ((IOleCommandTarget)Package).QueryStatus(ref guid, 1, cmds, IntPtr.Zero);
            return cmds[0].cmdf;
        });

        /// <summary>The shell shows and runs a command only when its package does not report it
        /// hidden (OLECMDF_INVISIBLE) or supported but disabled (OLECMDF_SUPPORTED without OLECMDF_ENABLED).</summary>
        public bool Available(string commandName)
        {
            uint flags = QueryStatus(commandName);
            return (flags & (uint)OLECMDF.OLECMDF_INVISIBLE) == 0
                && (flags & (uint)(OLECMDF.OLECMDF_SUPPORTED | OLECMDF.OLECMDF_ENABLED)) != (uint)OLECMDF.OLECMDF_SUPPORTED;
        }

        /// <summary>Closes as the shell does: the DTE's shutdown event, then the package is disposed.</summary>
        public void Close() => Shell.Invoke(() =>
        {
            Dte.Shutdown.BeginShutdown();
            (Package as IDisposable)?.Dispose();
            foreach (var frame in UiShell.Frames) { frame.Form?.Dispose(); (frame.Tool as IDisposable)?.Dispose(); }
        });

        sealed class SolutionService
        {
            readonly Host host;
            public SolutionService(Host host) { this.host = host; }
            public int AdviseSolutionEvents(IVsSolutionEvents sink, out uint cookie)
            {
                host.solutionSinks.Add(sink);
                cookie = (uint)host.solutionSinks.Count;
                return 0;
            }
            public int UnadviseSolutionEvents(uint cookie)
            {
                if (cookie > 0 && cookie <= host.solutionSinks.Count) host.solutionSinks[(int)cookie - 1] = null;
                host.solutionSinks.RemoveAll(s => s == null);
                return 0;
            }
            /// <summary>A .sln on disk opens with the projects it lists; a folder's sketch otherwise.</summary>
            public int OpenSolutionFile(uint options, string file)
            {
                if (!File.Exists(file)) { host.OpenSketch(Path.GetDirectoryName(file)); return 0; }
                host.Dte.Solution.Open(file);
                foreach (var sink in host.solutionSinks.ToArray()) sink.OnAfterOpenSolution(null, 0);
                return 0;
            }
        }

        /// <summary>No command bars are made here, so none is found.</summary>
        sealed class ProfferCommands
        {
            public int FindCommandBar(object toolbarSet, ref Guid cmdSet, uint id, out object bar) { bar = null; return VSConstants.E_FAIL; }
        }

        /// <summary>The user settings root lies in the (Mono) registry under HKEY_CURRENT_USER.</summary>
        sealed class LocalRegistry
        {
            public int GetLocalRegistryRootEx(uint regType, out uint rootHandle, out string root)
            {
                rootHandle = unchecked((uint)__VsLocalRegistryRootHandle.RegHandle_CurrentUser);
                root = @"Software\VisualStudioStandIn\17.0";
                return 0;
            }
        }
    }
}
