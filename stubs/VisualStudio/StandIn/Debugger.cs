// Stand-in for Visual Studio's debugger as the add-in engine and the package call it
// (stubs/VisualStudio): DTE.Debugger (mode and the editor's breakpoints), the IDE's own commands
// that the engine intercepts before they run (CommandEvents.BeforeExecute: F5 is Debug.Start),
// and the debugger service a launch provider hands its targets to (the launch is recorded, no
// debug engine runs here).
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using EnvDTE;
using EnvDTE80;
using Microsoft.VisualStudio;
using Microsoft.VisualStudio.Shell.Interop;

namespace VisualStudio.StandIn
{
    public sealed partial class Dte
    {
        public DebuggerModel Debugger { get; } = new DebuggerModel();
        public CommandEventsModel CommandEvents { get; } = new CommandEventsModel();

        /// <summary>The IDE's own commands the engine looks for by name (command set, id).</summary>
        internal static readonly CommandTable.Entry[] IdeCommands =
        {
            new CommandTable.Entry { Guid = VSConstants.GUID_VSStandardCommandSet97, ID = (int)VSConstants.VSStd97CmdID.Start, Name = "Debug.Start", Ide = true },
            new CommandTable.Entry { Guid = VSConstants.GUID_VSStandardCommandSet97, ID = (int)VSConstants.VSStd97CmdID.StartNoDebug, Name = "Debug.StartWithoutDebugging", Ide = true },
            new CommandTable.Entry { Guid = VSConstants.GUID_VSStandardCommandSet97, ID = (int)VSConstants.VSStd97CmdID.Stop, Name = "Debug.StopDebugging", Ide = true },
            new CommandTable.Entry { Guid = VSConstants.GUID_VSStandardCommandSet97, ID = (int)VSConstants.VSStd97CmdID.DebugProcesses, Name = "Debug.AttachtoProcess", Ide = true },
        };

        public sealed class CommandEventsModel
        {
            public event _dispCommandEvents_BeforeExecuteEventHandler BeforeExecute;
            public event _dispCommandEvents_AfterExecuteEventHandler AfterExecute;

            /// <summary>Raises BeforeExecute as the IDE does before it runs its command; true when a handler cancelled it.</summary>
            public bool Raise(CommandTable.Entry command)
            {
                bool cancel = false;
                BeforeExecute?.Invoke(command.Guid.ToString("B").ToUpperInvariant(), command.ID, null, null, ref cancel);
                if (!cancel) AfterExecute?.Invoke(command.Guid.ToString("B").ToUpperInvariant(), command.ID, null, null);
                return cancel;
            }
        }

        public sealed class DebuggerModel
        {
            public List<BreakpointModel> List { get; } = new List<BreakpointModel>();
            public dbgDebugMode CurrentMode { get; set; } = dbgDebugMode.dbgDesignMode;
            public Breakpoints Breakpoints => Proxy.Of<Breakpoints>(this, typeof(IEnumerable));
            public void Stop(bool waitForDesignMode) => CurrentMode = dbgDebugMode.dbgDesignMode;
            public void StepInto(bool waitForBreakOrEnd) { }

            // Breakpoints collection
            public int Count => List.Count;
            public Breakpoint Item(object index) => index is int i ? Proxy.Of<Breakpoint2>(List[i - 1]) : throw new ArgumentException("No breakpoint " + index);
            public IEnumerator GetEnumerator() => List.Select(b => Proxy.Of<Breakpoint2>(b)).GetEnumerator();
            public Breakpoints Add(string function, string file, int line, int column, string condition, dbgBreakpointConditionType conditionType,
                string language, string data, int dataCount, string address, int hitCount, dbgHitCountType hitCountType)
            {
                Set(file, line).Condition = condition;
                return Breakpoints;
            }

            /// <summary>A breakpoint set in the editor's margin at a file's line (a tracepoint when it has a message).</summary>
            public BreakpointModel Set(string file, int line, string message = "")
            {
                var bp = new BreakpointModel(this) { File = file, FileLine = line, Message = message, Name = System.IO.Path.GetFileName(file) + ", line " + line };
                List.Add(bp);
                return bp;
            }
        }

        public sealed class BreakpointModel
        {
            readonly DebuggerModel owner;
            public BreakpointModel(DebuggerModel owner) { this.owner = owner; }
            public string Name { get; set; }
            public string Tag { get; set; } = "";
            public string File { get; set; }
            public int FileLine { get; set; }
            public int FileColumn => 1;
            public string FunctionName { get; set; } = "";
            public string Condition { get; set; } = "";
            public string Message { get; set; } = "";
            public string Language => "C++";
            public bool Enabled { get; set; } = true;
            public bool BreakWhenHit { get; set; }
            public int CurrentHits { get; set; }
            public void Delete() => owner.List.Remove(this);
        }
    }

    /// <summary>The shell's debugger: what a launch provider hands to it is kept as it came.</summary>
    public sealed class ShellDebugger
    {
        public List<VsDebugTargetInfo4> Launched { get; } = new List<VsDebugTargetInfo4>();

        public void LaunchDebugTargets4(uint count, VsDebugTargetInfo4[] targets, VsDebugTargetProcessInfo[] results)
            => Launched.AddRange(targets.Take((int)count));
    }
}

namespace VisualStudio.StandIn
{
    /// <summary>
    /// The solution build manager's debug launch (F5 after a build): the startup project's debugger,
    /// as its .vcxproj.user names it (DebuggerFlavor), is the launch provider the package exports
    /// for that name; the provider hands its targets to the shell's debugger.
    /// </summary>
    public sealed class SolutionBuildManager
    {
        readonly Host host;
        public SolutionBuildManager(Host host) { this.host = host; }

        public int DebugLaunch(uint flags)
        {
            string project = host.Dte.Solution.ProjectFiles.FirstOrDefault();
            string user = project + ".user";
            if (project == null || !System.IO.File.Exists(user)) return VSConstants.E_FAIL;
            string flavor = System.Xml.Linq.XDocument.Load(user).Descendants().FirstOrDefault(e => e.Name.LocalName == "DebuggerFlavor")?.Value;
            var type = host.Package.GetType().Assembly.GetTypes().FirstOrDefault(t =>
                t.GetCustomAttributes(typeof(Microsoft.VisualStudio.ProjectSystem.Debug.ExportDebuggerAttribute), false)
                 .Cast<Microsoft.VisualStudio.ProjectSystem.Debug.ExportDebuggerAttribute>().Any(a => a.DebuggerRuleName == flavor));
            if (type == null) return VSConstants.E_FAIL;
            var configured = new Microsoft.VisualStudio.ProjectSystem.ConfiguredProject(new Microsoft.VisualStudio.ProjectSystem.UnconfiguredProject(project), null);
            var provider = (Microsoft.VisualStudio.ProjectSystem.Debug.IDebugLaunchProvider)Activator.CreateInstance(type, configured);
            Microsoft.VisualStudio.Shell.ThreadHelper.JoinableTaskFactory.Run(() => provider.LaunchAsync(Microsoft.VisualStudio.ProjectSystem.Debug.DebugLaunchOptions.None));
            return 0;
        }
    }
}
