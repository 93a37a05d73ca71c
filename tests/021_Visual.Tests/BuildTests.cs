using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using DalleVio;
using Visual.Micro.GoHex;
using Xunit;

namespace Visual.Micro.Tests
{
    /// <summary>
    /// Building a sketch as the command-line builder (030) runs it: Debian's arduino tree and
    /// gcc-avr, include discovery, ctags prototypes, a library, core archive, link, hex/eep, size
    /// and the bootloader merge.
    /// </summary>
    public class BuildTests
    {
        static DalleVioer Build(string name, string ino, params string[] more)
        {
            var sketch = Directory.CreateDirectory(Path.Combine(BoardsTests.TempDir(), name)).FullName;
            File.WriteAllText(Path.Combine(sketch, name + ".ino"), ino);
            // Every sketch gets this helper pair, so each build also compiles a second source file
            // and resolves a local quoted include.
            File.WriteAllText(Path.Combine(sketch, "helper.h"), "void blink(int ms);\n");
            File.WriteAllText(Path.Combine(sketch, "helper.cpp"), "#include <Arduino.h>\n#include \"helper.h\"\nvoid blink(int ms)\n{\n  digitalWrite(13, HIGH);\n  delay(ms);\n  digitalWrite(13, LOW);\n}\n");
            var args = new[] {
                "builder.project_path=" + Path.Combine(sketch, name + ".ino"), "builder.ide_path=/usr/share/arduino",
                "builder.board_id=uno", "builder.build=true", "builder.verbose=true",
                // Debian's core (1.8.7) needs a C++ DECIMAL_DIG that Debian's gcc-avr 5.4 does not define
                "VM_ADDITIONAL_PREPROC=DECIMAL_DIG=9" };
            // Extra arguments are appended after the defaults, so a test can add upload, port or
            // board.txt settings.
            return new DalleVioer(new DalleVioArgs(args.Concat(more).ToArray()));
        }

        static string BuildFolder(string name)
        {
            // The folder depends only on the sketch name, so a second Build with the same name
            // finds the first build's hex and core archive.
            return Path.Combine(Path.GetTempPath(), "DalleVios", name, "uno", "Release");
        }

        [Fact]
        public void SketchBuildsToHexWithBootloader()
        {
            // Eight hex characters of a GUID keep sketch names, and so build folders, apart
            // between runs.
            string name = "Blink" + Guid.NewGuid().ToString("N").Substring(0, 8);
            // pause() is used before it is defined: its prototype must come from ctags
            var b = Build(name, "#include <EEPROM.h>\n#include \"helper.h\"\nvoid setup()\n{\n  pinMode(13, OUTPUT);\n}\nvoid loop()\n{\n  blink(EEPROM.read(0));\n  pause();\n}\nvoid pause()\n{\n  delay(50);\n}\n");
            // The joined log is given as the assertion message, so a failure shows the whole build
            // output.
            string log = string.Join("\n", b.BuilderMessageOutputCache);

            Assert.False(b.hasCompileError, log);
            Assert.Contains("Using library EEPROM", log);
            Assert.Contains("Program " + name + " size:", log);
            string folder = BuildFolder(name);
            Assert.True(File.Exists(Path.Combine(folder, name + ".ino.eep")));
            Assert.True(File.Exists(Path.Combine(folder, "core.a")));

            var sketch = new Memory();
            // ParseIntelHex returns null when the file parsed.
            Assert.Null(sketch.ParseIntelHex(Path.Combine(folder, name + ".ino.hex")));
            var merged = new Memory();
            Assert.Null(merged.ParseIntelHex(Path.Combine(folder, name + ".ino.with_bootloader.hex")));
            // The first segment holds the sketch, which the merge must leave byte for byte
            // unchanged.
            Assert.Equal(sketch.dataSegments[0].Data, merged.dataSegments[0].Data);
            // The merged file must also carry a segment starting at 0x7E00.
            Assert.Contains(merged.dataSegments, s => s.Address == 0x7E00);
        }

        [Fact]
        public void MacroContinuedOverWindowsLineEndsIsKeptWhole()
        {
            // the board keeps the prototypes at the first statement, which follows the macro
            string name = "crlf" + Guid.NewGuid().ToString("N").Substring(0, 8), dir = BoardsTests.TempDir();
            // This file is passed as builder.board.board_txt_file, and its lines override the
            // uno's settings.
            File.WriteAllText(Path.Combine(dir, "board.txt"), "add_prototypes_before_first_method=false\n");
            // The backslash sits right before a CRLF, so the continuation must be recognised with
            // the carriage return still present.
            var b = Build(name, "#define LED \\\r\n  13\r\nvoid setup()\r\n{\r\n  pinMode(LED, OUTPUT);\r\n}\r\nvoid loop()\r\n{\r\n}\r\n",
                "builder.board.board_txt_file=" + Path.Combine(dir, "board.txt"));

            Assert.False(b.hasCompileError, string.Join("\n", b.BuilderMessageOutputCache));
        }

        /// <summary>
        /// Starts stubs/AvrBoard's stand-in Uno on a pty (Debian's avrdude 7.1 has no dry-run
        /// programmer, so real avrdude talks to it); it writes the flash it is sent to a file.
        /// </summary>
        static Process Board(string flash, out string port)
        {
            // The script is found relative to the test output folder, five levels up.
            string script = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../../stubs/AvrBoard/avr-board.py");
            var board = Process.Start(new ProcessStartInfo("python3", "\"" + script + "\" \"" + flash + "\"") { UseShellExecute = false, RedirectStandardOutput = true });
            // The script's first output line is the pty path; ReadLine waits until it is printed.
            port = board.StandardOutput.ReadLine();
            return board;
        }

        static void AssertFlashHolds(string flash, string hexFile)
        {
            var hex = new Memory();
            Assert.Null(hex.ParseIntelHex(hexFile));
            // Each hex segment is compared with the bytes at its own address in the flash image;
            // bytes outside segments are not checked.
            byte[] sent = File.ReadAllBytes(flash);
            foreach (var segment in hex.dataSegments)
                Assert.Equal(segment.Data, sent.Skip((int)segment.Address).Take(segment.Data.Length));
        }

        [Fact]
        public void UploadSendsTheBuildAndThenTheLastBuildToTheBoard()
        {
            string name = "up" + Guid.NewGuid().ToString("N").Substring(0, 8), ino = "void setup()\n{\n}\nvoid loop()\n{\n}\n";
            // The hex path is known before the build because BuildFolder depends only on the name.
            string flash = Path.Combine(BoardsTests.TempDir(), "flash.bin"), hex = Path.Combine(BuildFolder(name), name + ".ino.hex");
            var board = Board(flash, out string port);
            try
            {
                var b = Build(name, ino, "builder.upload=true", "builder.serial_port=" + port);
                Assert.False(b.hasUploadError, string.Join("\n", b.BuilderMessageOutputCache));
                AssertFlashHolds(flash, hex);

                // Removing the file makes the second check see only what the second upload sent.
                File.Delete(flash);
                // With building off, the upload must send the hex left by the first build.
                b = Build(name, ino, "builder.build=false", "builder.upload=true", "builder.serial_port=" + port);
                Assert.False(b.hasUploadError, string.Join("\n", b.BuilderMessageOutputCache));
                AssertFlashHolds(flash, hex);
            }
            finally { board.Kill(); }
        }

        [Fact]
        public void UploadThatTimesOutEndsTheUploaderTool()
        {
            // a port nothing answers on: avrdude keeps trying it for about a minute
            var line = Process.Start(new ProcessStartInfo("python3", "-c \"import os, pty, time; m, s = pty.openpty(); print(os.ttyname(s), flush=True); time.sleep(120)\"") { UseShellExecute = false, RedirectStandardOutput = true });
            string port = line.StandardOutput.ReadLine();
            try
            {
                var b = Build("tmo" + Guid.NewGuid().ToString("N").Substring(0, 8), "void setup()\n{\n}\nvoid loop()\n{\n}\n",
                    "builder.upload=true", "builder.serial_port=" + port, "upload.timeout=1000");
                string log = string.Join("\n", b.BuilderMessageOutputCache);

                Assert.True(b.hasUploadError, log);
                Assert.Contains("Upload timed out", log);
                Assert.DoesNotContain(Directory.GetDirectories("/proc"), p => ReadCmdLine(p).Contains("-P" + port + "\0"));
            }
            finally { line.Kill(); }
        }

        static string ReadCmdLine(string proc)
        {
            // A process may exit between listing and reading, or its cmdline may be unreadable;
            // either counts as an empty command line.
            try { return File.ReadAllText(Path.Combine(proc, "cmdline")); }
            catch (IOException) { return ""; }
            catch (UnauthorizedAccessException) { return ""; }
        }

        [Fact]
        public void UploadGoesOnAfterABoardResetToolThatPrintsMuch()
        {
            string name = "rst" + Guid.NewGuid().ToString("N").Substring(0, 8), dir = BoardsTests.TempDir(), flash = Path.Combine(dir, "flash.bin");
            // the reset tool writes more than a pipe holds
            File.WriteAllText(Path.Combine(dir, "board.txt"), "reset.tool=big\ntools.big.reset.pattern=/usr/bin/head -c 200000 /dev/zero\n");
            var board = Board(flash, out string port);
            try
            {
                // Running the build in a task lets Wait bound it at 120 seconds, so a hang fails
                // the test instead of stalling it.
                var upload = Task.Run(() => Build(name, "void setup()\n{\n}\nvoid loop()\n{\n}\n", "builder.upload=true", "builder.serial_port=" + port,
                    "builder.board.board_txt_file=" + Path.Combine(dir, "board.txt")));
                Assert.True(upload.Wait(120000), "the upload did not end");
                Assert.False(upload.Result.hasUploadError, string.Join("\n", upload.Result.BuilderMessageOutputCache));
                AssertFlashHolds(flash, Path.Combine(BuildFolder(name), name + ".ino.hex"));
            }
            finally { board.Kill(); }
        }

        [Fact]
        public void BurnBootloaderWritesFusesAndTheBootloaderThroughArduinoAsIsp()
        {
            // Debian's optiboot_atmega328.hex is 532 bytes long and runs past the end of flash
            // (0x8000-0x8013), which avrdude refuses; the older 2K bootloader fits
            string dir = BoardsTests.TempDir(), flash = Path.Combine(dir, "flash.bin");
            // The bootloader file is named relative to the platform's bootloaders folder.
            File.WriteAllText(Path.Combine(dir, "board.txt"), "bootloader.file=atmega/ATmegaBOOT_168_atmega328.hex\n");
            var board = Board(flash, out string port);
            try
            {
                var b = Build("burn" + Guid.NewGuid().ToString("N").Substring(0, 8), "void setup()\n{\n}\nvoid loop()\n{\n}\n",
                    "builder.build=false", "builder.burn_bootloader=true", "builder.programmer=arduinoasisp",
                    "builder.serial_port=" + port, "builder.board.board_txt_file=" + Path.Combine(dir, "board.txt"));
                string log = string.Join("\n", b.BuilderMessageOutputCache);

                Assert.False(b.hasUploadError, log);
                Assert.Contains("-Uhfuse:w:0xDE:m", log); // the uno's fuses, read back by avrdude:
                Assert.Contains("1 byte of hfuse verified", log);
                AssertFlashHolds(flash, "/usr/share/arduino/hardware/arduino/avr/bootloaders/atmega/ATmegaBOOT_168_atmega328.hex");
            }
            finally { board.Kill(); }
        }

        [Fact]
        public void FunctionWrittenOnOneLineAfterItsUseGetsAPrototype()
        {
            // the call's "(ms)" in pause's body must not be taken for its parameter list
            var b = Build("oneline" + Guid.NewGuid().ToString("N").Substring(0, 8),
                "void setup()\n{\n}\nvoid loop()\n{\n  pause(50);\n}\nvoid pause(int ms) { delay(ms); }\n");

            Assert.False(b.hasCompileError, string.Join("\n", b.BuilderMessageOutputCache));
        }

        [Fact]
        public void ChangedDefinesRebuildTheCoreWithThem()
        {
            string name = "flags" + Guid.NewGuid().ToString("N").Substring(0, 8), ino = "void setup()\n{\n}\nvoid loop()\n{\n}\n";
            // The first build fills the folder with a core archive; the second, with the same
            // name, must not reuse it unchanged.
            Assert.False(Build(name, ino).hasCompileError);
            // Defines are separated by semicolons, so this keeps DECIMAL_DIG and adds EXTRA_FLAG.
            var b = Build(name, ino, "VM_ADDITIONAL_PREPROC=DECIMAL_DIG=9;EXTRA_FLAG=1");
            string log = string.Join("\n", b.BuilderMessageOutputCache);

            Assert.False(b.hasCompileError, log);
            // A log line carrying both the new define and core/main.cpp.o shows the core was
            // compiled again with it.
            Assert.Contains(log.Split('\n'), l => l.Contains("-DEXTRA_FLAG=1") && l.Contains("core/main.cpp.o"));
        }

        [Fact]
        public void SketchbookLibraryHeaderIncludedWithItsFolderIsFound()
        {
            // a sketchbook library whose src holds a folder of its own name, included as <Lib/part.h>
            string lib = "Lib" + Guid.NewGuid().ToString("N").Substring(0, 8);
            // The library goes into the sketchbook under HOME, with a random name so runs do not
            // meet an earlier copy.
            string src = Directory.CreateDirectory(Path.Combine(Environment.GetEnvironmentVariable("HOME"), "Arduino", "libraries", lib, "src", lib)).FullName;
            // library.properties sits at the library root, two levels above the inner folder, and
            // part.h sits in src's folder of the library's own name.
            File.WriteAllText(Path.Combine(src, "..", "..", "library.properties"), "name=" + lib + "\nversion=1.0.0\narchitectures=*\n");
            File.WriteAllText(Path.Combine(src, "..", lib + ".h"), "int part();\n");
            File.WriteAllText(Path.Combine(src, "..", lib + ".cpp"), "#include \"" + lib + ".h\"\n#include \"" + lib + "/part.h\"\nint part() { return PART; }\n");
            File.WriteAllText(Path.Combine(src, "part.h"), "#define PART 3\n");
            // The sketch includes only <lib/part.h>, so the library must be found through that
            // folder-qualified header.
            var b = Build("inc" + Guid.NewGuid().ToString("N").Substring(0, 8), "#include <" + lib + "/part.h>\nvoid setup()\n{\n}\nvoid loop()\n{\n  delay(PART);\n}\n");
            string log = string.Join("\n", b.BuilderMessageOutputCache);

            Assert.False(b.hasCompileError, log);
            Assert.Contains("Using library " + lib, log);
        }

        [Fact]
        public void CompileErrorIsReportedAtTheSketchLine()
        {
            string name = "broken" + Guid.NewGuid().ToString("N").Substring(0, 8);
            var b = Build(name, "void setup()\n{\n}\nvoid loop()\n{\n  int x = ;\n}\n");
            string log = string.Join("\n", b.BuilderMessageOutputCache);

            Assert.True(b.hasCompileError);
            // gcc's own line, not only the builder's summary
            Assert.Contains(name + ".ino:6:11: error: expected primary-expression", log);
        }
    }
}
