using System;
using System.IO;
using System.Linq;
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
            File.WriteAllText(Path.Combine(sketch, "helper.h"), "void blink(int ms);\n");
            File.WriteAllText(Path.Combine(sketch, "helper.cpp"), "#include <Arduino.h>\n#include \"helper.h\"\nvoid blink(int ms)\n{\n  digitalWrite(13, HIGH);\n  delay(ms);\n  digitalWrite(13, LOW);\n}\n");
            var args = new[] {
                "builder.project_path=" + Path.Combine(sketch, name + ".ino"), "builder.ide_path=/usr/share/arduino",
                "builder.board_id=uno", "builder.build=true", "builder.verbose=true",
                // Debian's core (1.8.7) needs a C++ DECIMAL_DIG that Debian's gcc-avr 5.4 does not define
                "VM_ADDITIONAL_PREPROC=DECIMAL_DIG=9" };
            return new DalleVioer(new DalleVioArgs(args.Concat(more).ToArray()));
        }

        static string BuildFolder(string name)
        {
            return Path.Combine(Path.GetTempPath(), "DalleVios", name, "uno", "Release");
        }

        [Fact]
        public void SketchBuildsToHexWithBootloader()
        {
            string name = "Blink" + Guid.NewGuid().ToString("N").Substring(0, 8);
            // pause() is used before it is defined: its prototype must come from ctags
            var b = Build(name, "#include <EEPROM.h>\n#include \"helper.h\"\nvoid setup()\n{\n  pinMode(13, OUTPUT);\n}\nvoid loop()\n{\n  blink(EEPROM.read(0));\n  pause();\n}\nvoid pause()\n{\n  delay(50);\n}\n");
            string log = string.Join("\n", b.BuilderMessageOutputCache);

            Assert.False(b.hasCompileError, log);
            Assert.Contains("Using library EEPROM", log);
            Assert.Contains("Program " + name + " size:", log);
            string folder = BuildFolder(name);
            Assert.True(File.Exists(Path.Combine(folder, name + ".ino.eep")));
            Assert.True(File.Exists(Path.Combine(folder, "core.a")));

            var sketch = new Memory();
            Assert.Null(sketch.ParseIntelHex(Path.Combine(folder, name + ".ino.hex")));
            var merged = new Memory();
            Assert.Null(merged.ParseIntelHex(Path.Combine(folder, name + ".ino.with_bootloader.hex")));
            Assert.Equal(sketch.dataSegments[0].Data, merged.dataSegments[0].Data);
            Assert.Contains(merged.dataSegments, s => s.Address == 0x7E00);
        }

        [Fact]
        public void UploadRunsTheBoardsAvrdudeRecipe()
        {
            // avrdude 7.1 has no dry-run programmer: a script standing in for it records its
            // arguments (board.txt overrides point tools.avrdude.cmd.path at it)
            string name = "up" + Guid.NewGuid().ToString("N").Substring(0, 8);
            string dir = BoardsTests.TempDir();
            string fake = Path.Combine(dir, "avrdude");
            File.WriteAllText(fake, "#!/bin/sh\necho \"$@\" >> \"$0.args\"\n");
            System.Diagnostics.Process.Start("chmod", "+x " + fake).WaitForExit();
            File.WriteAllText(Path.Combine(dir, "board.txt"), "tools.avrdude.cmd.path=" + fake + "\n");

            var b = Build(name, "void setup()\n{\n}\nvoid loop()\n{\n}\n", "builder.upload=true",
                "builder.serial_port=/dev/ttyS0", "builder.board.board_txt_file=" + Path.Combine(dir, "board.txt"));

            Assert.False(b.hasUploadError, string.Join("\n", b.BuilderMessageOutputCache));
            string args = File.ReadAllText(fake + ".args");
            Assert.Contains("-patmega328p -carduino -P/dev/ttyS0 -b115200", args);
            Assert.Contains("-Uflash:w:" + Path.Combine(BuildFolder(name), name + ".ino.hex") + ":i", args);
        }

        [Fact]
        public void CompileErrorIsReportedAtTheSketchLine()
        {
            string name = "broken" + Guid.NewGuid().ToString("N").Substring(0, 8);
            var b = Build(name, "void setup()\n{\n}\nvoid loop()\n{\n  int x = ;\n}\n");
            string log = string.Join("\n", b.BuilderMessageOutputCache);

            Assert.True(b.hasCompileError);
            Assert.Contains(name + ".ino:6:", log);
            Assert.Contains("error", log);
        }
    }
}
