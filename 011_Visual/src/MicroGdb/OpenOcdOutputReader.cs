using System.Collections.Concurrent;
using System.Diagnostics;
using System.Threading;

namespace MicroGdb
{
    /// <summary>
    /// Collects the debug server's stdout lines on a background thread. start() is called before
    /// the process is started, so the thread waits until its output stream can be opened.
    /// </summary>
    static class OpenOcdOutputReader
    {
        static BlockingCollection<string> lines = new BlockingCollection<string>();
        static volatile bool stopped;

        internal static void start(Process server)
        {
            if (server == null)
                return;
            stopped = false;
            lines = new BlockingCollection<string>();
            var queue = lines;
            new Thread(() =>
            {
                try
                {
                    System.IO.StreamReader output = null;
                    while (output == null && !stopped)
                    {
                        try { output = server.StandardOutput; }
                        catch (System.InvalidOperationException) { Thread.Sleep(10); }
                    }
                    string line;
                    while (!stopped && (line = output.ReadLine()) != null)
                        queue.Add(line);
                }
                catch { }
            }) { IsBackground = true }.Start();
        }

        /// <summary>
        /// True with the next line in line when one arrives within ms milliseconds.
        /// </summary>
        internal static bool ReadLine(int ms, ref string line)
        {
            string next;
            if (!lines.TryTake(out next, ms))
                return false;
            line = next;
            return true;
        }

        internal static void stop()
        {
            stopped = true;
        }
    }
}
