// Stand-in for Visual Studio's automation model (EnvDTE: DTE, Solution, Commands, Windows and
// output panes, StatusBar, Events) as the package and the add-in engine call it (stubs/VisualStudio).
// Members nobody calls are not written (see Proxy); event sources accept handlers and stay silent,
// except DTEEvents.OnBeginShutdown, which the host raises when it closes.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Xml.Linq;
using EnvDTE;
using EnvDTE80;
using IOleServiceProvider = Microsoft.VisualStudio.OLE.Interop.IServiceProvider;

namespace VisualStudio.StandIn
{
    public sealed partial class Dte
    {
        readonly Shell shell;
        public DTE2 Object { get; }
        public CommandTable Commands { get; }
        public SolutionModel Solution { get; } = new SolutionModel();
        public StatusBarModel StatusBar { get; } = new StatusBarModel();
        public OutputPanes Panes { get; } = new OutputPanes();
        public ShutdownEvents Shutdown { get; } = new ShutdownEvents();
        public ExtenderProviders Extenders { get; } = new ExtenderProviders();
        /// <summary>A Visual Studio command run by name (DTE.ExecuteCommand); the host answers those it has.</summary>
        public event Action<string, string> Executed;

        public Dte(Shell shell, CommandTable commands)
        {
            this.shell = shell;
            Commands = commands;
            Object = Proxy.Of<DTE2>(new Members(this), typeof(DTE), typeof(IOleServiceProvider));
        }

        /// <summary>The members of DTE that are called, on the object the proxy forwards to.</summary>
        public sealed class Members
        {
            readonly Dte dte;
            public Members(Dte dte) { this.dte = dte; }
            /// <summary>
            /// Version is fixed here, whereas in Visual Studio DTE.Version reports the version of
            /// the running IDE.
            /// </summary>
            public string Version => "17.0";
            /// <summary>
            /// FileName gives the path of the assembly that holds Dte, whereas in Visual Studio
            /// DTE.FileName is the path of the IDE's own executable.
            /// </summary>
            public string FileName => typeof(Dte).Assembly.Location;
            public DTE DTE => (DTE)dte.Object;
            public DTE2 Application => dte.Object;
            public Solution Solution => Proxy.Of<Solution>(dte.Solution, typeof(IEnumerable));
            public Commands Commands => Proxy.Of<Commands2>(dte.Commands, typeof(IEnumerable));
            public StatusBar StatusBar => Proxy.Of<StatusBar>(dte.StatusBar);
            public EnvDTE.Windows Windows => Proxy.Of<Windows2>(new WindowsModel(dte));
            public Events Events => Proxy.Of<Events2>(new EventsModel(dte));
            public ObjectExtenders ObjectExtenders => Proxy.Of<ObjectExtenders>(dte.Extenders);
            public EnvDTE.Debugger Debugger => Proxy.Of<Debugger2>(dte.Debugger);
            // The host shows no main window: dialogs owned by it get no owner window (handle 0).
            public Window MainWindow => Proxy.Of<Window>(new MainWindowModel());
            public void ExecuteCommand(string name, string args) => dte.Executed?.Invoke(name, args);
            public int QueryService(ref Guid sid, ref Guid riid, out IntPtr ppv) => ((IOleServiceProvider)dte.shell).QueryService(ref sid, ref riid, out ppv);
        }

        public sealed partial class SolutionModel
        {
            public List<string> ProjectFiles { get; } = new List<string>();
            public string FullName { get; set; } = "";
            public bool IsOpen => FullName != "" || ProjectFiles.Count > 0;
            public Projects Projects => Proxy.Of<Projects>(new ListModel<Project>(ProjectFiles.Select(f => Proxy.Of<Project>(new ProjectModel(f))).ToList()), typeof(IEnumerable));
            public SolutionBuild SolutionBuild => Proxy.Of<SolutionBuild2>(new BuildModel(this));
            public int Count => ProjectFiles.Count;
            public IEnumerator GetEnumerator() => Projects.GetEnumerator();
        }

        public sealed partial class ProjectModel
        {
            public ProjectModel(string file) { FullName = file; }
            public string FullName { get; }
            public string FileName => FullName;
            public string Name => Path.GetFileNameWithoutExtension(FullName);
        }

        public sealed class MainWindowModel { public IntPtr HWnd => IntPtr.Zero; }

        public sealed class BuildModel
        {
            readonly SolutionModel solution;
            public BuildModel(SolutionModel solution) { this.solution = solution; }
            // The solution's first project starts (F5) unless another is chosen, by its unique name.
            public object StartupProjects => solution.ProjectFiles.Count == 0 ? null : new object[] { solution.ProjectFiles[0] };
            public SolutionConfiguration ActiveConfiguration => Proxy.Of<SolutionConfiguration2>(new ConfigurationModel());
        }

        /// <summary>
        /// Name is always Debug here, whereas in Visual Studio the active solution configuration is
        /// whichever one the user has chosen.
        /// </summary>
        public sealed class ConfigurationModel { public string Name => "Debug"; }

        public sealed class ListModel<T>
        {
            readonly List<T> items;
            public ListModel(List<T> items) { this.items = items; }
            public int Count => items.Count;
            public T Item(object index) => index is int i ? items[i - 1]
                : items.FirstOrDefault(x => index is string s && (x as Project)?.UniqueName == s) ?? throw new ArgumentException("No item " + index);
            public IEnumerator GetEnumerator() => items.GetEnumerator();
        }

        public sealed class StatusBarModel
        {
            public string Text { get; set; } = "";
            /// <summary>
            /// Highlight, Progress and Animate have empty bodies, so only Text is kept, whereas
            /// Visual Studio's status bar shows the highlight, a progress bar with its label and
            /// the chosen animation.
            /// </summary>
            public void Highlight(bool highlight) { }
            public void Progress(bool inProgress, string label, int amountCompleted, int total) { }
            public void Animate(bool on, object animationType) { }
            public void Clear() => Text = "";
        }

        /// <summary>The extender providers registered for a category (CATID), by cookie.</summary>
        public sealed class ExtenderProviders
        {
            public Dictionary<int, (string Catid, string Name, IExtenderProvider Provider)> Registered { get; } = new Dictionary<int, (string, string, IExtenderProvider)>();
            int next;
            public int RegisterExtenderProvider(string catid, string name, IExtenderProvider provider, string localizedName)
            {
                Registered[++next] = (catid, name, provider);
                return next;
            }
            public void UnregisterExtenderProvider(int cookie) => Registered.Remove(cookie);
        }

        public sealed class ShutdownEvents
        {
            public event _dispDTEEvents_OnBeginShutdownEventHandler OnBeginShutdown;
            public void BeginShutdown() => OnBeginShutdown?.Invoke();
        }

        sealed class EventsModel
        {
            readonly Dte dte;
            public EventsModel(Dte dte) { this.dte = dte; }
            public DTEEvents DTEEvents => Proxy.Of<DTEEvents>(dte.Shutdown, typeof(_dispDTEEvents_Event));
            public CommandEvents CommandEvents => Proxy.Of<CommandEvents>(dte.CommandEvents, typeof(_dispCommandEvents_Event));
        }

        sealed class WindowsModel
        {
            readonly Dte dte;
            public WindowsModel(Dte dte) { this.dte = dte; }
            public Window Item(object index)
            {
                // Solution Explorer: its hierarchy has no nodes here.
                if (Constants.vsWindowKindSolutionExplorer.Equals(index as string, StringComparison.OrdinalIgnoreCase))
                    return Proxy.Of<Window2>(new { Caption = "Solution Explorer", Object = (object)Proxy.Of<UIHierarchy>(null) });
                // Any window kind other than Solution Explorer and Output throws here, whereas
                // Visual Studio's Windows.Item finds any open window by its kind or caption.
                if (!Constants.vsWindowKindOutput.Equals(index as string, StringComparison.OrdinalIgnoreCase))
                    throw new ArgumentException("No window " + index);
                return Proxy.Of<Window2>(new OutputWindowModel(dte));
            }
        }

        sealed class OutputWindowModel
        {
            readonly Dte dte;
            public OutputWindowModel(Dte dte) { this.dte = dte; }
            public object Object => Proxy.Of<OutputWindow>(this);
            public string Caption => "Output";
            public bool Visible { get; set; }
            public void Activate() { }
            public OutputWindowPanes OutputWindowPanes => Proxy.Of<OutputWindowPanes>(dte.Panes, typeof(IEnumerable));
        }
    }

    /// <summary>The output window's panes; what each pane is given is kept and echoed to the console.</summary>
    public sealed class OutputPanes
    {
        readonly List<Pane> panes = new List<Pane>();
        public IReadOnlyList<Pane> All => panes;
        public string Text(string name) => panes.FirstOrDefault(p => p.Name == name)?.Text ?? "";
        public int Count => panes.Count;
        public OutputWindowPane Item(object index)
        {
            var pane = index is int i ? panes.ElementAtOrDefault(i - 1) : panes.FirstOrDefault(p => p.Name == index as string);
            if (pane == null) throw new ArgumentException("No pane " + index);
            return pane.Object;
        }
        public OutputWindowPane Add(string name)
        {
            var pane = new Pane(name);
            panes.Add(pane);
            return pane.Object;
        }
        public IEnumerator GetEnumerator() => panes.Select(p => p.Object).GetEnumerator();

        public sealed class Pane
        {
            readonly StringBuilder text = new StringBuilder();
            public Pane(string name) { Name = name; Object = Proxy.Of<OutputWindowPane>(this); }
            public OutputWindowPane Object { get; }
            public string Name { get; }
            public string Text { get { lock (text) return text.ToString(); } }
            public void OutputString(string s) { lock (text) text.Append(s); Console.Write("[" + Name + "] " + s); }
            public void Clear() { lock (text) text.Clear(); }
            public void Activate() { }
        }
    }

    /// <summary>
    /// The shell's commands, read from the package's command table (.vsct) as the shell reads its
    /// compiled form: each button and combo with its command set, id and command name.
    /// </summary>
    public sealed class CommandTable
    {
        public sealed class Entry
        {
            public Guid Guid; public int ID; public string Name;
            public int ListID; // a combo's item-list command (idCommandList), 0 for a button
            public bool Ide; // one of the IDE's own commands (Debugger.cs), named without the package's prefix
            public string FullName => Ide ? Name : "VisualMicro." + Name;
        }

        public List<Entry> Entries { get; } = new List<Entry>();

        public CommandTable(string vsctPath)
        {
            var doc = XDocument.Load(vsctPath);
            XNamespace ns = doc.Root.Name.Namespace;
            var guids = new Dictionary<string, Guid>();
            var ids = new Dictionary<string, int>();
            foreach (var g in doc.Descendants(ns + "GuidSymbol"))
            {
                guids[(string)g.Attribute("name")] = new Guid((string)g.Attribute("value"));
                foreach (var s in g.Elements(ns + "IDSymbol"))
                    ids[(string)g.Attribute("name") + "/" + (string)s.Attribute("name")] = Convert.ToInt32((string)s.Attribute("value"), 16);
            }
            foreach (var c in doc.Descendants().Where(e => e.Name == ns + "Button" || e.Name == ns + "Combo"))
            {
                string set = (string)c.Attribute("guid");
                Entries.Add(new Entry
                {
                    Guid = guids[set],
                    ID = ids[set + "/" + (string)c.Attribute("id")],
                    Name = (string)c.Element(ns + "Strings").Element(ns + "CommandName"),
                    ListID = c.Attribute("idCommandList") == null ? 0 : ids[set + "/" + (string)c.Attribute("idCommandList")],
                });
            }
            Entries.AddRange(Dte.IdeCommands);
        }

        public Entry Find(string name) => Entries.FirstOrDefault(e => e.Name == name);

        public Command Item(object index, int id)
        {
            Guid guid = index is Guid g ? g : Guid.Empty;
            if (index is string s && !Guid.TryParse(s, out guid))
            {
                var byName = Entries.FirstOrDefault(e => e.FullName == s || e.Name == s);
                if (byName != null) return Proxy.Of<Command>(new CommandModel(byName));
            }
            var entry = Entries.FirstOrDefault(e => e.Guid == guid && e.ID == id);
            if (entry == null) throw new ArgumentException("No command " + index + ":" + id);
            return Proxy.Of<Command>(new CommandModel(entry));
        }

        public int Count => Entries.Count;
        public IEnumerator GetEnumerator() => Entries.Select(e => Proxy.Of<Command>(new CommandModel(e))).GetEnumerator();

        sealed class CommandModel
        {
            readonly Entry entry;
            public CommandModel(Entry entry) { this.entry = entry; }
            public string Name => entry.FullName;
            public string Guid => entry.Guid.ToString("B").ToUpperInvariant();
            public int ID => entry.ID;
            /// <summary>
            /// IsAvailable is always true here, whereas in Visual Studio it follows the command's
            /// current enabled state in the given context.
            /// </summary>
            public bool IsAvailable => true;
        }
    }
}
