using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading;
using Xunit;

namespace MicroGdb.Tests
{
    // Runs MicroGdb.exe as the IDE does: MI commands on stdin, replies on stdout. The sketch is
    // built here with avr-gcc the way the builder lays out its generated .cpp (core include,
    // prototype, then the sketch text); Debian's avr-gdb debugs it and simavr, started as the
    // board's pre-init debug server, runs its hex.
    public class MicroGdbTests : IDisposable
    {
        const string Sketch = "volatile unsigned char counter;\n\nvoid step() {\n  counter++;\n}\n\nint main() {\n  for (;;) {\n    step();\n  }\n}\n";
        readonly string root = Path.Combine(Path.GetTempPath(), "microgdb-" + Guid.NewGuid().ToString("N"));
        string Build => Path.Combine(root, "build");
        readonly List<string> replies = new List<string>();
        Process relay;

        public MicroGdbTests()
        {
            Directory.CreateDirectory(Path.Combine(root, "sketch"));
            Directory.CreateDirectory(Build);
            File.WriteAllText(Path.Combine(root, "sketch", "sketch.ino"), Sketch);
            File.WriteAllText(Path.Combine(Build, "sketch.cpp"), "#include <avr/io.h>\nvoid step();\n" + Sketch);
            Run("avr-gcc", "-mmcu=atmega328p -g -O0 -o sketch.elf sketch.cpp");
            Run("avr-objcopy", "-O ihex sketch.elf sketch.hex");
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

        void Run(string file, string args)
        {
            var p = Process.Start(new ProcessStartInfo(file, args) { WorkingDirectory = Build, UseShellExecute = false });
            p.WaitForExit();
            Assert.Equal(0, p.ExitCode);
        }

        // board.buildinfo as the build leaves it; the published offsets put sketch line k at .cpp line k + 2.
        void WriteBuildInfo(bool debugServer)
        {
            File.WriteAllText(Path.Combine(Build, "board.buildinfo"), string.Join("\n",
                "build.path=" + Build, "build.source.path=" + Path.Combine(root, "sketch"), "build.project_name=sketch",
                "vm.sketch_ino_cpp_name=sketch.cpp", "PreProcessor.HeaderCount=1", "PreProcessor.PrototypeCount=2",
                "vm.last.preproc.file.0.file=sketch.ino", "vm.last.preproc.file.0.offset=1", "vm.last.preproc.file.0.linecount=11",
                "vm.last.preproc.file.0.prefix_lines=0", "compiler.path=/usr/bin/", "compiler.c.cmd=avr-gcc",
                debugServer ? "debug.tool=simavr" : "",
                "tools.simavr.pre_init.tool=server",
                "tools.simavr.server.pattern=/usr/bin/simavr -g -m atmega328p -f 16000000 \"{build.path}/{build.project_name}.hex\"",
                "tools.gdb.tcp=localhost:1234"));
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
            WriteBuildInfo(debugServer: true);
            Start();
            Send("1-gdb-set target-async on", "1^done");
            Send("2-gdb-set solib-search-path \"" + Build + ";\"", "2^done");
            Send("3-file-exec-and-symbols \"/ide/sketch.elf\"", "3^done");
            // The relay holds the connect output back until its reset commands are done.
            Send("4-target-select remote localhost:3333", "");
            string bkpt = Send("5-break-insert -f sketch.ino:4", "5^done");
            Assert.Contains("file=\"sketch.ino\",fullname=\"" + Path.Combine(root, "sketch", "sketch.ino") + "\",line=\"4\"", bkpt);
            Send("6-break-insert main", "6^done");
            string stop = Send("7-exec-run", "*stopped");
            Assert.Contains("reason=\"breakpoint-hit\"", stop);
            Assert.Contains("func=\"step\"", stop);
            Assert.Contains("file=\"sketch.ino\",fullname=\"" + Path.Combine(root, "sketch", "sketch.ino") + "\",line=\"4\"", stop);

            // A detach with its token ends the session: the relay stops gdb and the server itself.
            relay.StandardInput.WriteLine("8-target-detach");
            relay.StandardInput.Flush();
            Assert.True(relay.WaitForExit(10000), "the relay did not end on -target-detach");
            Assert.Equal(0, relay.ExitCode);
        }

        [Fact]
        public void AnUnknownCommandGetsGdbsErrorAndTheSessionGoesOn()
        {
            WriteBuildInfo(debugServer: false);
            Start();
            Send("1-gdb-set solib-search-path \"" + Build + ";\"", "1^done");
            Send("2-file-exec-and-symbols \"/ide/sketch.elf\"", "2^done");
            Assert.StartsWith("3^error,msg=\"Undefined MI command: foo-bar\"", Send("3-foo-bar", "3^"));

            // The line table of the sketch comes back in sketch lines: step()'s body is line 4,
            // and nothing lies past the sketch's 11 lines.
            string lines = Send("4-symbol-list-lines sketch.ino", "4^done");
            Assert.Contains("line=\"4\"", lines);
            Assert.DoesNotContain("line=\"12\"", lines);
            Assert.DoesNotContain("line=\"13\"", lines);

            relay.StandardInput.WriteLine("5-gdb-exit");
            relay.StandardInput.Flush();
            Assert.True(relay.WaitForExit(10000), "the relay did not end on -gdb-exit");
            Assert.Equal(0, relay.ExitCode);
        }
    }
}
