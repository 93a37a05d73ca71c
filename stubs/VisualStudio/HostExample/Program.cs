// Host example (stubs/VisualStudio): does Visual Studio's part and no more. It loads the package
// as the shell does, hands it the stand-in services, optionally opens a sketch folder as the
// solution, asks for its commands' state as the shell does while idle, runs each command named
// on the command line by the route of a menu click, and shows
// the tool windows those commands open, each in a plain Form, until they are closed.
//   HostExample.exe [--sketch DIR] [--exit-after SECONDS] COMMAND... (a combo: NAME=VALUE picks, NAME? lists;
//   Debug.Start, Debug.AttachtoProcess ...: the IDE's own commands, as F5 etc.; Tools.Options: the options dialog)
using System;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Visual.Micro.Studio;
using VisualStudio.StandIn;

static class Program
{
    [STAThread]
    static int Main(string[] args)
    {
        string sketch = null;
        int exitAfter = 0;
        var commands = new System.Collections.Generic.List<string>();
        for (int i = 0; i < args.Length; i++)
        {
            if (args[i] == "--sketch") sketch = args[++i];
            else if (args[i] == "--exit-after") exitAfter = int.Parse(args[++i]);
            else commands.Add(args[i]);
        }

        var host = new Host(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "VisualMicroStudio.vsct"));
        host.Load(typeof(Visual_Micro_StudioPackage));
        if (sketch != null) host.OpenSketch(sketch);
        host.Idle();
        foreach (var command in commands)
        {
            // A combo: NAME=VALUE picks VALUE as the user does, NAME? lists its items; both print the shown text.
            int eq = command.IndexOf('=');
            string name = eq > 0 ? command.Substring(0, eq) : command.TrimEnd('?');
            if (name == "Tools.Options") { host.ShowOptions(); continue; } // the IDE's Tools > Options dialog
            if (host.Dte.Commands.Find(name)?.Ide == true)
            {
                // One of the IDE's own commands (Debug.Start is F5): the add-in sees it first.
                Console.WriteLine(name + ": " + (host.ExecIde(name) ? "taken over by the add-in" : "left to the IDE"));
                continue;
            }
            if (!host.Available(name)) { Console.WriteLine(name + ": not available"); continue; }
            if (eq > 0) host.Exec(name, command.Substring(eq + 1));
            else if (command.EndsWith("?"))
                foreach (var item in host.Exec(name, null, list: true) as string[] ?? new string[0])
                    Console.WriteLine("  " + item);
            else
            {
                Console.WriteLine(command + ": " + (host.Exec(command) == 0 ? "done" : "not available"));
                continue;
            }
            Console.WriteLine(name + ": " + host.Exec(name, null));
        }
        Console.WriteLine("Output panes: " + string.Join(", ", host.Dte.Panes.All.Select(p => p.Name)));
        Console.WriteLine("Status bar: " + host.Dte.StatusBar.Text);

        host.Shell.Invoke(() =>
        {
            var forms = host.UiShell.Frames.Select(f => f.Form).Where(f => f != null && f.Visible).ToList();
            // With --exit-after the host stays up that long even without windows: the add-in finishes
            // some commands (a new sketch's project) on its own timer.
            if (forms.Count == 0 && exitAfter == 0) return;
            // The shell's queued work runs from the message loop while the windows are open.
            var timer = new Timer { Interval = 20 };
            timer.Tick += (s, e) =>
            {
                host.Shell.Pump();
                if (forms.Count > 0 && host.UiShell.Frames.All(f => f.Form == null || !f.Form.Visible)) Application.ExitThread();
            };
            timer.Start();
            if (exitAfter > 0)
            {
                var stop = new Timer { Interval = exitAfter * 1000 };
                stop.Tick += (s, e) => Application.ExitThread();
                stop.Start();
            }
            Application.Run();
        });
        Console.WriteLine("Solution: " + host.Dte.Solution.FullName + " " + string.Join(" ", host.Dte.Solution.ProjectFiles));
        host.Close();
        return 0;
    }
}
