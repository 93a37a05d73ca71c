/*
 * Runs DalleVio.exe under mono as a separate process on a sketch written into a fresh temporary
 * folder, then checks exit codes, console text and files on disk. The constructor writes the
 * sketch, a header and a second .cpp. Each test calls DalleVio with fixed settings plus its own,
 * and Run reads both output streams. Dispose removes the sketch folder and the sketch's build
 * output under the temp folder. Build, upload, clean, zip export and three failure paths are
 * covered; upload also needs python3 and the board stub script from the repository.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.IO.Compression;
using System.Linq;
using Visual.Micro.GoHex;
using Xunit;

namespace DalleVio.Tests
{
    /// <summary>
    /// Runs the command-line builder as a user does (mono DalleVio.exe name=value ...) on Debian's
    /// arduino tree and gcc-avr, for a sketch with a second .cpp and the EEPROM library.
    /// </summary>
    public class ProgramTests : IDisposable
    {
        /// <summary>
        /// A new Guid per test instance keeps each test's sketch files apart.
        /// </summary>
        readonly string root = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "t030_" + Guid.NewGuid().ToString("N"))).FullName;
        /// <summary>
        /// The sketch name is also unique, because the build folder under the temp folder is keyed
        /// by it and lies outside root.
        /// </summary>
        readonly string name = "Blink" + Guid.NewGuid().ToString("N").Substring(0, 8);
        string Sketch => Path.Combine(root, name, name + ".ino");
        // the build folder the program's settings name: <temp>/DalleVios/<sketch>/<board>/<configuration>
        string Build => Path.Combine(Path.GetTempPath(), "DalleVios", name, "uno", "Release");

        public ProgramTests()
        {
            Directory.CreateDirectory(Path.GetDirectoryName(Sketch));
            // pause() is used before it is defined: the builder must make its prototype
            Write(name + ".ino", "#include <EEPROM.h>\n#include \"helper.h\"\nvoid setup()\n{\n  pinMode(13, OUTPUT);\n}\nvoid loop()\n{\n  blink(EEPROM.read(0));\n  pause();\n}\nvoid pause()\n{\n  delay(50);\n}\n");
            Write("helper.h", "void blink(int ms);\n");
            Write("helper.cpp", "#include <Arduino.h>\n#include \"helper.h\"\nvoid blink(int ms)\n{\n  digitalWrite(13, HIGH);\n  delay(ms);\n  digitalWrite(13, LOW);\n}\n");
        }

        /// <summary>
        /// Build is DalleVios/&lt;name&gt;/uno/Release, so two GetDirectoryName calls climb to
        /// DalleVios/&lt;name&gt;. The Exists check avoids an exception when a test never built.
        /// </summary>
        public void Dispose()
        {
            Directory.Delete(root, true);
            if (Directory.Exists(Path.GetDirectoryName(Path.GetDirectoryName(Build)))) Directory.Delete(Path.GetDirectoryName(Path.GetDirectoryName(Build)), true);
        }

        void Write(string file, string text) => File.WriteAllText(Path.Combine(root, name, file), text);

        /// <summary>
        /// The repository root, five levels above the folder the test binaries run from; it is used
        /// to find the board stub.
        /// </summary>
        static string Repo => Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../.."));

        /// <summary>Runs the program with stdin redirected; returns the exit code, stdout and stderr.</summary>
        static (int code, string output, string errors) Run(string file, string args)
        {
            // Stderr is read asynchronously while stdout is read to its end. Reading them one
            // after the other could stall if the child filled the pipe that is not being read.
            var psi = new ProcessStartInfo(file, args) { UseShellExecute = false, RedirectStandardInput = true, RedirectStandardOutput = true, RedirectStandardError = true };
            var p = Process.Start(psi);
            var errors = p.StandardError.ReadToEndAsync();
            string output = p.StandardOutput.ReadToEnd();
            p.WaitForExit();
            return (p.ExitCode, output, errors.Result);
        }

        (int code, string output, string errors) DalleVio(params string[] args)
        {
            // builder.ide_path is the program's setting for the IDE folder. Debian's core (1.8.7) needs
            // a C++ DECIMAL_DIG that Debian's gcc-avr 5.4 lacks: a project define supplies it.
            var all = new[] { "builder.project_path=" + Sketch, "builder.ide_path=/usr/share/arduino", "builder.board_id=uno",
                "VM_ADDITIONAL_PREPROC=DECIMAL_DIG=9", "builder.close=true", "builder.closeonerror=true" }.Concat(args);
            // Each argument is wrapped in quotes so paths with spaces stay one argument. The
            // test's own arguments come after the defaults, so a repeated setting such as
            // builder.project_path must take the later value; MissingProjectFailsWithoutBuilding
            // relies on this.
            return Run("mono", "\"" + Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DalleVio.exe") + "\" "
                + string.Join(" ", all.Select(a => "\"" + a + "\"")));
        }

        [Fact]
        public void BuildsTheSketchWithItsCppAndLibraryToHex()
        {
            // The test checks the library and size lines in stdout and each build product in
            // Build.
            var r = DalleVio("builder.build=true", "builder.verbose=true");

            Assert.True(r.code == 0, r.output + r.errors);
            Assert.Contains("Using library EEPROM", r.output);
            Assert.Contains("Program " + name + " size:", r.output);
            foreach (var f in new[] { name + ".ino.hex", name + ".ino.eep", name + ".ino.elf", "helper.cpp.o", "core.a" })
                Assert.True(File.Exists(Path.Combine(Build, f)), f);
        }

        [Fact]
        public void UploadsTheBuildToTheBoard()
        {
            string flash = Path.Combine(root, "flash.bin");
            // The stub takes the file to write received flash into as its argument, and prints its
            // serial port as the first line of stdout.
            var board = Process.Start(new ProcessStartInfo("python3", "\"" + Path.Combine(Repo, "stubs/AvrBoard/avr-board.py") + "\" \"" + flash + "\"") { UseShellExecute = false, RedirectStandardOutput = true });
            try
            {
                string port = board.StandardOutput.ReadLine();
                var r = DalleVio("builder.build=true", "builder.upload=true", "builder.serial_port=" + port);

                Assert.True(r.code == 0, r.output + r.errors);
                Assert.Contains("bytes of flash written", r.output + r.errors);
                var hex = new Memory();
                Assert.Null(hex.ParseIntelHex(Path.Combine(Build, name + ".ino.hex")));
                // The whole first hex segment is compared with the start of the flash file. Any
                // bytes after that length are not compared.
                byte[] sent = File.ReadAllBytes(flash), built = hex.dataSegments[0].Data;
                Assert.Equal(built, sent.Take(built.Length));
            }
            finally { board.Kill(); }
        }

        [Fact]
        public void CleanRemovesTheBuildOutput()
        {
            // Builds first so that clean has output to delete; clean then runs as its own
            // invocation.
            Assert.Equal(0, DalleVio("builder.build=true").code);
            var r = DalleVio("builder.clean=true");

            Assert.True(r.code == 0, r.output + r.errors);
            Assert.Contains("temp build files have been removed", r.output);
            foreach (var f in new[] { name + ".ino.hex", name + ".ino.elf", "helper.cpp.o", "core.a" })
                Assert.False(File.Exists(Path.Combine(Build, f)), f);
        }

        [Fact]
        public void ExportsTheSourcesAsASketchZip()
        {
            var r = DalleVio("builder.export_sources_to_zip=true");

            Assert.True(r.code == 0, r.output + r.errors);
            // Export writes into __vm/export inside the sketch folder. Single also fails if more
            // than one zip is there.
            string zip = Directory.GetFiles(Path.Combine(root, name, "__vm", "export"), "*.zip").Single();
            Assert.Contains("Zip created", r.output);
            using (var z = ZipFile.OpenRead(zip))
                Assert.Equal(new[] { name + "/" + name + ".ino", name + "/helper.cpp", name + "/helper.h" },
                    z.Entries.Where(e => e.Length > 0).Select(e => e.FullName.Replace('\\', '/')).OrderBy(n => n, StringComparer.Ordinal));
        }

        [Fact]
        public void SyntaxErrorFailsWithTheCompilersLine()
        {
            Write(name + ".ino", "void setup()\n{\n}\nvoid loop()\n{\n  int x = ;\n}\n");
            var r = DalleVio("builder.build=true");

            // Unix keeps only the low 8 bits of an exit status, so -1 reads as 255.
            Assert.Equal(255, r.code); // Environment.Exit(-1)
            Assert.Contains(name + ".ino:6:11: error: expected primary-expression", r.errors);
            Assert.Contains("Build failed", r.output);
        }

        [Fact]
        public void MissingProjectFailsWithoutBuilding()
        {
            // This second builder.project_path overrides the default one. The file does not exist,
            // so the program must stop with NOT FOUND and not build.
            var r = DalleVio("builder.project_path=" + Path.Combine(root, "none", "none.ino"), "builder.build=true");

            Assert.Equal(255, r.code);
            Assert.Contains("NOT FOUND: " + Path.Combine(root, "none", "none.ino"), r.errors);
        }

        [Fact]
        public void MissingArgsFileFails()
        {
            // A missing args file is reported with its setting name and path, and the exit code is
            // 255.
            var r = DalleVio("builder.args_file=" + Path.Combine(root, "none.txt"), "builder.build=true");

            Assert.Equal(255, r.code);
            Assert.Contains("NOT FOUND: builder.args_file " + Path.Combine(root, "none.txt"), r.errors);
        }

        [Fact]
        public void ExportsSameNamedFilesFromTwoSrcFolders()
        {
            // Two files with the same name in different src subfolders. The export must keep both
            // under their own paths rather than letting one overwrite the other.
            foreach (var dir in new[] { "one", "two" })
            {
                Directory.CreateDirectory(Path.Combine(root, name, "src", dir));
                Write(Path.Combine("src", dir, "util.h"), "int " + dir + ";\n");
            }
            var r = DalleVio("builder.export_sources_to_zip=true");

            Assert.True(r.code == 0, r.output + r.errors);
            string zip = Directory.GetFiles(Path.Combine(root, name, "__vm", "export"), "*.zip").Single();
            using (var z = ZipFile.OpenRead(zip))
            {
                var names = z.Entries.Where(e => e.Length > 0).Select(e => e.FullName.Replace('\\', '/')).ToList();
                Assert.Contains(name + "/src/one/util.h", names);
                Assert.Contains(name + "/src/two/util.h", names);
            }
        }

        [Fact]
        public void ExportsAProjectFileOutsideTheProjectFolder()
        {
            Directory.CreateDirectory(Path.Combine(root, "common"));
            File.WriteAllText(Path.Combine(root, "common", "extra.cpp"), "int extra;\n");
            // A project file whose ClCompile list includes ../common/extra.cpp, outside the sketch
            // folder. The export places it at the top of the sketch folder as name/extra.cpp.
            // helper.h, which the project does not list, is absent from the zip.
            Write(name + ".vcxproj", "<?xml version=\"1.0\" encoding=\"utf-8\"?>\n<Project xmlns=\"http://schemas.microsoft.com/developer/msbuild/2003\">\n  <ItemGroup>\n"
                + "    <None Include=\"" + name + ".ino\" />\n    <ClCompile Include=\"helper.cpp\" />\n    <ClCompile Include=\"../common/extra.cpp\" />\n  </ItemGroup>\n</Project>\n");
            var r = DalleVio("builder.project_path=" + Path.Combine(root, name, name + ".vcxproj"), "builder.export_sources_to_zip=true");

            Assert.True(r.code == 0, r.output + r.errors);
            string zip = Directory.GetFiles(Path.Combine(root, name, "__vm", "export"), "*.zip").Single();
            using (var z = ZipFile.OpenRead(zip))
                Assert.Equal(new[] { name + "/" + name + ".ino", name + "/extra.cpp", name + "/helper.cpp" },
                    z.Entries.Where(e => e.Length > 0).Select(e => e.FullName.Replace('\\', '/')).OrderBy(n => n, StringComparer.Ordinal));
        }
    }
}
