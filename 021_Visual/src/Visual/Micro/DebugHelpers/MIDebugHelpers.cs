using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;

namespace Visual.Micro.DebugHelpers
{
    /// <summary>
    /// Clean-up for the MI (GDB) debugger: the debug tools it starts (gdb, the debug server) are
    /// children of the IDE process and can outlive a failed or stopped session.
    /// </summary>
    public static class MIDebugHelpers
    {
        /// <summary>
        /// Kills the running child processes of this process and returns their names, comma
        /// separated ("" when there were none).
        /// </summary>
        public static string KillChildDebuggingProcesses()
        {
            var killed = new List<string>();
            int self = Process.GetCurrentProcess().Id;
            foreach (var p in Process.GetProcesses())
            {
                try
                {
                    if (p.Id == self || ParentId(p.Id) != self) continue;
                    string name = p.ProcessName;
                    p.Kill();
                    p.WaitForExit(2000);
                    killed.Add(name);
                }
                catch { }
                finally { p.Dispose(); }
            }
            return string.Join(", ", killed);
        }

        // The parent id is the fourth field of /proc/<pid>/stat, after the name in parentheses.
        private static int ParentId(int pid)
        {
            string stat = File.ReadAllText("/proc/" + pid + "/stat");
            string[] rest = stat.Substring(stat.LastIndexOf(')') + 2).Split(' ');
            return int.Parse(rest[1]);
        }
    }
}
