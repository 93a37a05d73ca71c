using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading;
using Xunit;

namespace MicroGdb.Tests
{
    // Runs MicroGdb.exe as the IDE does: MI commands on stdin, replies on stdout. A two-tab sketch
    // is built by the project's builder (DalleVio.exe) as the add-in builds it for GDB, with -Og, and
    // DWARF at the link (Debian's gcc-avr writes stabs for -g, which its LTO drops); its board.buildinfo
    // names simavr as the pre-init debug server. Debian's avr-gdb debugs it.
    public class MicroGdbTests : IDisposable
    {
        readonly string root = Path.Combine(Path.GetTempPath(), "microgdb-" + Guid.NewGuid().ToString("N"));
        string Sketch => Path.Combine(root, "Gdb");
        // the builder's build folder: <temp>/DalleVios/<sketch>/<board>/<configuration>, its temp here is root
        string Build => Path.Combine(root, "DalleVios", "Gdb", "uno", "Release");
        readonly List<string> replies = new List<string>();
        Process relay;

        public MicroGdbTests()
        {
            Directory.CreateDirectory(Sketch);
            File.WriteAllText(Path.Combine(Sketch, "Gdb.ino"), "volatile unsigned char counter;\n\nvoid setup() {\n}\n\nvoid loop() {\n  step();\n}\n");
            File.WriteAllText(Path.Combine(Sketch, "helpers.ino"), "void step() {\n  counter++;\n}\n");
            var args = new[] { "builder.project_path=" + Path.Combine(Sketch, "Gdb.ino"), "builder.ide_path=/usr/share/arduino", "builder.board_id=uno",
                "builder.build=true", "builder.close=true", "builder.closeonerror=true", "VM_ADDITIONAL_PREPROC=DECIMAL_DIG=9",
                "VM_ADDITIONAL_COMPILER_FLAGS=-Og", "VM_ADDITIONAL_COMPILER_C_ELF_FLAGS=-gdwarf-2", "debug.tool=simavr", "tools.simavr.pre_init.tool=server",
                "tools.simavr.server.pattern=/usr/bin/simavr -g -m atmega328p -f 16000000 {build.path}/{build.project_name}.hex", "tools.gdb.tcp=localhost:1234" };
            var psi = new ProcessStartInfo("mono", "\"" + Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DalleVio.exe") + "\" " + string.Join(" ", args.Select(a => "\"" + a + "\"")))
                { UseShellExecute = false, RedirectStandardInput = true, RedirectStandardOutput = true };
            psi.EnvironmentVariables["TMPDIR"] = root;
            var builder = Process.Start(psi);
            string output = builder.StandardOutput.ReadToEnd();
            builder.WaitForExit();
            Assert.True(builder.ExitCode == 0, output);
        }

        public void Dispose()
        {
            // logout makes the relay stop gdb and the debug server before it ends.
            if (relay != null && !relay.HasExited)
            {
                try { relay.StandardInput.WriteLine("logout"); } catch { }
                if (!relay.WaitForExit(5000))
                    relay.Kill();
            }
            Directory.Delete(root, true);
        }

        void Start()
        {
            string exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "MicroGdb.exe");
            relay = new Process { StartInfo = new ProcessStartInfo("mono", "\"" + exe + "\"") { UseShellExecute = false, RedirectStandardInput = true, RedirectStandardOutput = true, RedirectStandardError = true } };
            relay.OutputDataReceived += (s, e) => { if (e.Data != null) lock (replies) { replies.Add(e.Data); Monitor.PulseAll(replies); } };
            relay.ErrorDataReceived += (s, e) => { };
            relay.Start();
            relay.BeginOutputReadLine();
            relay.BeginErrorReadLine();
        }

        // Sends one command and returns the first reply line that starts with expected.
        string Send(string command, string expected)
        {
            int seen;
            lock (replies) seen = replies.Count;
            relay.StandardInput.WriteLine(command);
            relay.StandardInput.Flush();
            var until = DateTime.Now.AddSeconds(20);
            lock (replies)
            {
                while (true)
                {
                    string hit = replies.Skip(seen).FirstOrDefault(r => r.StartsWith(expected));
                    if (hit != null)
                        return hit;
                    Assert.True(DateTime.Now < until, "no reply " + expected + " to " + command + ":\n" + string.Join("\n", replies));
                    Monitor.Wait(replies, 200);
                }
            }
        }

        [Fact]
        public void StopsAtABreakpointOnASketchLineAndReportsTheSketchLine()
        {
            Start();
            Send("1-gdb-set target-async on", "1^done");
            Send("2-gdb-set solib-search-path \"" + Build + ";\"", "2^done");
            Send("3-file-exec-and-symbols \"/ide/Gdb.ino.elf\"", "3^done");
            // The relay holds the connect output back until its reset commands are done.
            Send("4-target-select remote localhost:3333", "4^connected");
            string helpers2 = "fullname=\"" + Path.Combine(Sketch, "helpers.ino") + "\",line=\"2\"";
            Assert.Contains(helpers2, Send("5-break-insert -f helpers.ino:2", "5^done"));
            Send("6-break-insert main", "6^done");
            string stop = Send("7-exec-run", "*stopped");
            Assert.Contains("reason=\"breakpoint-hit\"", stop);
            Assert.Contains(helpers2, stop);
            string frames = Send("8-stack-list-frames", "8^done");
            Assert.Contains(helpers2, frames);
            Assert.Contains("fullname=\"" + Path.Combine(Sketch, "Gdb.ino") + "\",line=\"7\"", frames);

            // A detach with its token ends the session: the relay stops gdb and the server itself.
            relay.StandardInput.WriteLine("9-target-detach");
            relay.StandardInput.Flush();
            Assert.True(relay.WaitForExit(10000), "the relay did not end on -target-detach");
            Assert.Equal(0, relay.ExitCode);
        }

        [Fact]
        public void AnUnknownCommandGetsGdbsErrorAndTheSessionGoesOn()
        {
            Start();
            Send("1-gdb-set solib-search-path \"" + Build + ";\"", "1^done");
            Send("2-file-exec-and-symbols \"/ide/Gdb.ino.elf\"", "2^done");
            Assert.StartsWith("3^error,msg=\"Undefined MI command: foo-bar\"", Send("3-foo-bar", "3^"));

            // The line table of a sketch tab comes back in its own lines: step()'s body is line 2,
            // and nothing lies past the tab's 3 lines.
            string lines = Send("4-symbol-list-lines helpers.ino", "4^done");
            Assert.Contains("line=\"2\"", lines);
            Assert.DoesNotContain("line=\"4\"", lines);

            relay.StandardInput.WriteLine("5-gdb-exit");
            relay.StandardInput.Flush();
            Assert.True(relay.WaitForExit(10000), "the relay did not end on -gdb-exit");
            Assert.Equal(0, relay.ExitCode);
        }
    }
}
