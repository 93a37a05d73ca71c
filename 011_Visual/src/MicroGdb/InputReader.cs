using System;
using System.Collections.Concurrent;
using System.Threading;

namespace MicroGdb
{
    /// <summary>
    /// Reads the IDE's commands from stdin on a background thread, so the relay loop can poll
    /// for a line with a timeout and keep serving GDB and the debug server in between.
    /// </summary>
    static class InputReader
    {
        static readonly BlockingCollection<string> lines = new BlockingCollection<string>();
        static Thread reader;

        /// <summary>
        /// Returns the next line, or null when none arrives within ms milliseconds (and once
        /// stdin has ended).
        /// </summary>
        internal static string ReadLine(int ms)
        {
            if (reader == null)
            {
                reader = new Thread(() =>
                {
                    string line;
                    while ((line = Console.In.ReadLine()) != null)
                        lines.Add(line);
                }) { IsBackground = true };
                reader.Start();
            }
            string next;
            return lines.TryTake(out next, ms) ? next : null;
        }
    }
}
