/*
 * Tests toolchain helpers: preference maps that expand {placeholders} into compiler command lines,
 * and archive extraction. Also covers downloading and installing a missing tool, decoding board
 * exception dumps with an external decoder, encoding detection and watched file contents. Several
 * tests run real programs (avr-gcc, avr-nm, tar, chmod) and read the Arduino AVR files under
 * /usr/share/arduino, so they depend on those being installed. Each test gets its own temporary
 * folder, removed in Dispose. Run starts a program, waits for it and fails the test on a nonzero
 * exit code.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Net;
using System.Text;
using System.Threading;
using MicroExceptionHelper;
using MicroToolHelper;
using Visual.Micro.McuUtils.MicroIO;
using Visual.Micro.TorneZaAPI.debug;
using Visual.Micro.Utils;
using Visual.Micro.ZipHelpers;
using Xunit;

namespace Visual.Micro.Helpers.Tests
{
    public class HelperTests : IDisposable
    {
        /// <summary>
        /// The Arduino AVR platform folder, holding platform.txt, boards.txt, cores and variants.
        /// </summary>
        const string AvrDir = "/usr/share/arduino/hardware/arduino/avr";
        readonly string tmp = Path.Combine(Path.GetTempPath(), "vm020_" + Guid.NewGuid().ToString("N"));

        public HelperTests() { Directory.CreateDirectory(tmp); }
        /// <summary>
        /// Errors while removing the folder are swallowed, so a leftover file does not fail a test
        /// that passed.
        /// </summary>
        public void Dispose() { try { Directory.Delete(tmp, true); } catch { } }

        static string Run(string file, string args, string dir = null)
        {
            // Both outputs are redirected so they can go into the failure message; a
            // WorkingDirectory of "" keeps the current directory when none is given.
            var psi = new ProcessStartInfo(file, args) { UseShellExecute = false, RedirectStandardOutput = true, RedirectStandardError = true, WorkingDirectory = dir ?? "" };
            using (var p = Process.Start(psi))
            {
                // Standard output and standard error are joined into one string, used both as the
                // return value and in the failure message.
                string output = p.StandardOutput.ReadToEnd() + p.StandardError.ReadToEnd();
                p.WaitForExit();
                Assert.True(p.ExitCode == 0, file + " " + args + ": " + output);
                return output;
            }
        }

        [Fact]
        public void UnoRecipeFromBoardsAndPlatformExpandsIntoAWorkingCompilerCall()
        {
            var prefs = new MCUPreferencesMap();
            prefs.load(new FileInfo(Path.Combine(AvrDir, "platform.txt")));
            var boards = new MCUPreferencesMap();
            boards.load(new FileInfo(Path.Combine(AvrDir, "boards.txt")));
            // createSubTree("uno") takes the uno.* keys of boards.txt without that prefix, so
            // uno.build.mcu becomes build.mcu, and putAll merges them over the platform keys.
            prefs.putAll(boards.createSubTree("uno"));
            File.WriteAllText(Path.Combine(tmp, "blink.c"), "#include <Arduino.h>\nint twice(int v) { return v * 2; }\n");
            // The test sets these keys for placeholders the recipe uses, including the source file
            // and the object file.
            prefs.put("runtime.ide.version", "10819");
            prefs.put("build.arch", "AVR");
            prefs.put("includes", "\"-I" + AvrDir + "/cores/arduino\" \"-I" + AvrDir + "/variants/{build.variant}\"");
            prefs.put("source_file", Path.Combine(tmp, "blink.c"));
            prefs.put("object_file", Path.Combine(tmp, "blink.c.o"));

            // getMergeAndEmpty expands the named key's placeholders and splits the result into
            // arguments; with no flags given, the quotes around the compiler path remain, as
            // argv[0] shows.
            string[] argv = prefs.getMergeAndEmpty("recipe.c.o.pattern");

            Assert.Equal("\"/usr/bin/avr-gcc\"", argv[0]);
            Assert.Contains("-mmcu=atmega328p", argv);
            Assert.Contains("-DF_CPU=16000000L", argv);
            Assert.Contains("-DARDUINO_AVR_UNO", argv);
            // No { is left, so every placeholder found a value, including {build.variant} inside
            // includes.
            Assert.DoesNotContain(argv, a => a.Contains("{"));
            // The quotes are trimmed from the program path and the other arguments are joined into
            // one command line, so the compile really runs.
            Run(argv[0].Trim('"'), string.Join(" ", argv.Skip(1)));
            Assert.True(File.Exists(Path.Combine(tmp, "blink.c.o")));
        }

        [Fact]
        public void MergeAndEmptyHonoursTheQuoteAndClearFlags()
        {
            var prefs = new MCUPreferencesMap();
            // The non-ASCII path checks that expansion keeps such characters as they are.
            prefs.put("tool.path", "/opt/tööl");
            prefs.put("cmd", "{tool.path}/run --name=\"my file\" {unknown}");

            // With the first flag true, the inner quotes are escaped with a backslash and the
            // unknown placeholder stays as text. With the third flag true (second false), quotes
            // stay plain and {unknown} is removed.
            Assert.Equal(new[] { "/opt/tööl/run", "--name=\\\"my file\\\"", "{unknown}" }, prefs.getMergeAndEmpty("cmd", true));
            Assert.Equal(new[] { "/opt/tööl/run", "--name=\"my file\"" }, prefs.getMergeAndEmpty("cmd", false, true));
        }

        [Fact]
        public void AKeyGivenOnlyForReleaseExpandsWhenNotDebugging()
        {
            var prefs = new MCUPreferencesMap();
            // Only .release and .debug variants exist, with no plain key; the .release value is
            // expected when nothing selects debugging.
            prefs.put("compiler.optimization_flags.release", "-Os");
            prefs.put("compiler.optimization_flags.debug", "-Og");
            prefs.put("cmd", "avr-gcc {compiler.optimization_flags} -c");

            Assert.Equal(new[] { "avr-gcc", "-Os", "-c" }, prefs.getMergeAndEmpty("cmd"));
        }

        [Fact]
        public void ExpansionEndsWhenAValueHoldsItsOwnPlaceholder()
        {
            var prefs = new MCUPreferencesMap();
            prefs.put("debug.tool", "simavr");
            // This value names itself, so expanding it naively never ends; the task with a 10 s
            // wait turns a hang into a failed test.
            prefs.put("build.extra_flags", "{build.extra_flags}");
            prefs.put("cmd", "avr-gcc {build.extra_flags} -c");

            var expand = System.Threading.Tasks.Task.Run(() => prefs.getMergeAndEmpty("cmd", false, true));
            Assert.True(expand.Wait(10000), "expansion hangs");
            // The self-naming placeholder ends up removed, just as the third flag removed
            // {unknown} above.
            Assert.Equal(new[] { "avr-gcc", "-c" }, expand.Result);
        }

        [Fact]
        public void SubkeyTreeTakesADeepKeyBeforeItsParent()
        {
            var prefs = new MCUPreferencesMap();
            // The deep key is put first, so building the tree must keep "menu" both as a value and
            // as a node with children.
            prefs.put("menu.cpu.atmega328", "ATmega328P");
            prefs.put("menu", "Menus");

            // getValueOf reads a node's own value, and get moves down one level; the checks show
            // keys being split at the dots into nested nodes.
            var tree = MCUPreferencesMapWithSubkeys.createFrom(prefs);

            Assert.Equal("Menus", tree.getValueOf("menu"));
            Assert.Equal("ATmega328P", tree.get("menu").get("cpu").getValueOf("atmega328"));
        }

        // The test makes a "pkg" tree with a sub folder and a UTF-8 file name, packs it, and
        // extracts it with the single top folder moved up into the target.
        [Theory]
        [InlineData("zip")]
        [InlineData("tar.gz")]
        [InlineData("tar.bz2")]
        [InlineData("tar.xz")]
        [InlineData("tar.zst")]
        public void ArchivesOfEachKindExtractWithTheirTopFolderMovedUp(string kind)
        {
            // src holds only pkg, so pkg is the archive's single top folder.
            string src = Path.Combine(tmp, "src");
            Directory.CreateDirectory(Path.Combine(src, "pkg", "sub"));
            File.WriteAllText(Path.Combine(src, "pkg", "readme.txt"), "hello\n");
            File.WriteAllText(Path.Combine(src, "pkg", "sub", "данные.txt"), "size\n");
            string archive = Path.Combine(tmp, "pkg." + kind);
            // The zip is made by .NET with UTF-8 names and without the base folder. The tar kinds
            // are made by tar inside src, where -a picks the compressor from the suffix and zstd
            // needs its own option.
            if (kind == "zip")
                ZipFile.CreateFromDirectory(src, archive, CompressionLevel.Optimal, false, Encoding.UTF8);
            else
                Run("tar", (kind == "tar.zst" ? "--zstd -cf " : "-caf ") + archive + " pkg", src);
            string target = Directory.CreateDirectory(Path.Combine(tmp, "target")).FullName;

            // Extracting with both flags true, pkg's contents are expected straight in target, not
            // in target/pkg.
            Assert.True(MicroArchiver.Extract(archive, target, true, true));

            Assert.Equal("hello\n", File.ReadAllText(Path.Combine(target, "readme.txt")));
            Assert.Equal("size\n", File.ReadAllText(Path.Combine(target, "sub", "данные.txt")));
        }

        [Theory]
        [InlineData("a b top.txt")]
        [InlineData("a top.txt")]
        public void ArchiveWithoutASingleTopFolderKeepsAllItsContent(string entries)
        {
            string src = Path.Combine(tmp, "src");
            Directory.CreateDirectory(Path.Combine(src, "a"));
            Directory.CreateDirectory(Path.Combine(src, "b"));
            File.WriteAllText(Path.Combine(src, "a", "1.txt"), "1");
            File.WriteAllText(Path.Combine(src, "b", "2.txt"), "2");
            File.WriteAllText(Path.Combine(src, "top.txt"), "t");
            string archive = Path.Combine(tmp, "two.tar.gz");
            // "a b top.txt" packs three top items and "a top.txt" packs two; neither has a single
            // top folder, so everything must arrive as packed.
            Run("tar", "-czf " + archive + " " + entries, src);
            string target = Directory.CreateDirectory(Path.Combine(tmp, "target")).FullName;

            Assert.True(MicroArchiver.Extract(archive, target, true, true));

            Assert.True(File.Exists(Path.Combine(target, "a", "1.txt")));
            // b is expected only when it was packed.
            Assert.Equal(entries.Contains("b"), File.Exists(Path.Combine(target, "b", "2.txt")));
            Assert.True(File.Exists(Path.Combine(target, "top.txt")));
        }

        // A folder in the target where the archive has a file, then a file where it has a folder:
        // the move into the target fails, and the failure is thrown, not dropped.
        [Fact]
        public void AFileOrFolderThatCannotBeMovedIntoTheTargetIsReported()
        {
            string src = Path.Combine(tmp, "src");
            Directory.CreateDirectory(Path.Combine(src, "pkg", "sub"));
            File.WriteAllText(Path.Combine(src, "pkg", "readme.txt"), "hello\n");
            File.WriteAllText(Path.Combine(src, "pkg", "sub", "1.txt"), "1");
            string archive = Path.Combine(tmp, "pkg.tar.gz");
            Run("tar", "-czf " + archive + " pkg", src);
            // A folder named readme.txt in the target collides with the archive's readme.txt file;
            // Parent gives back the target folder itself.
            string target = Directory.CreateDirectory(Path.Combine(tmp, "target", "readme.txt")).Parent.FullName;

            Assert.ThrowsAny<Exception>(() => MicroArchiver.Extract(archive, target, true, true));
            // Then the reverse case: the folder is removed, and a file named sub is put where the
            // archive has a folder.
            Directory.Delete(Path.Combine(target, "readme.txt"));
            File.WriteAllText(Path.Combine(target, "sub"), "");
            Assert.ThrowsAny<Exception>(() => MicroArchiver.Extract(archive, target, true, true));
        }

        [Fact]
        public void MissingArchiveIsRefusedAndANonArchiveIsReported()
        {
            // A missing archive returns false, while a file that is not an archive throws.
            Assert.False(MicroArchiver.Extract(Path.Combine(tmp, "none.zip"), Path.Combine(tmp, "t1")));
            string page = Path.Combine(tmp, "error-page.zip");
            // A .zip name holding an HTML page, like one a failed download could save.
            File.WriteAllText(page, "<html>404 Not Found</html>");

            var ex = Assert.ThrowsAny<Exception>(() => MicroArchiver.Extract(page, Path.Combine(tmp, "t2")));
            // The message names the file that could not be expanded.
            Assert.Contains("Unable to expand archive " + page, ex.Message);
        }

        class ToolServerRedirect : IWebRequestCreate
        {
            /// <summary>
            /// Static port read by Create; it is set before any request is made.
            /// </summary>
            public static int Port;
            /// <summary>
            /// Keeps the request's path and query but sends it to the local server instead of the
            /// original host.
            /// </summary>
            public WebRequest Create(Uri uri) { return WebRequest.Create("http://127.0.0.1:" + Port + uri.PathAndQuery); }
        }

        [Fact]
        public void MissingToolIsDownloadedFromTheServerAndInstalled()
        {
            const string tool = "vmtesttool";
            // The tool is expected under the common application data folder, in torveza/tools; the
            // finally block deletes it again.
            string toolsDir = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "torveza", "tools");
            string src = Path.Combine(tmp, "src");
            Directory.CreateDirectory(Path.Combine(src, tool, "bin"));
            File.WriteAllText(Path.Combine(src, tool, "bin", "run.sh"), "echo ok\n");
            string zip = Path.Combine(tmp, tool + ".zip");
            ZipFile.CreateFromDirectory(src, zip);
            // The server answers two paths, the tool's info file (license, zip name, version) and
            // the zip itself; any other path gets 404.
            var files = new Dictionary<string, byte[]>
            {
                ["/downloads/tools/" + tool + "/vm-tool-info.json.txt"] = Encoding.UTF8.GetBytes("{\"licenseMessage\":\"MIT\",\"zip\":\"" + tool + ".zip\",\"version\":\"1.0\"}"),
                ["/downloads/tools/" + tool + "/" + tool + ".zip"] = File.ReadAllBytes(zip),
            };
            var listener = new HttpListener();
            // A random port from 40000 to 59999 lowers the chance of clashing with a port already
            // in use.
            ToolServerRedirect.Port = 40000 + new Random().Next(20000);
            listener.Prefixes.Add("http://127.0.0.1:" + ToolServerRedirect.Port + "/");
            listener.Start();
            var server = new Thread(() =>
            {
                try
                {
                    // Serves requests until GetContext throws, as it does after listener.Stop in
                    // the finally block; the empty catch then ends the thread quietly. The thread
                    // is a background thread, so it cannot keep the process alive.
                    while (true)
                    {
                        var ctx = listener.GetContext();
                        byte[] body;
                        ctx.Response.StatusCode = files.TryGetValue(ctx.Request.Url.AbsolutePath, out body) ? 200 : 404;
                        if (body != null) ctx.Response.OutputStream.Write(body, 0, body.Length);
                        ctx.Response.Close();
                    }
                }
                catch { }
            }) { IsBackground = true };
            server.Start();
            // Any WebRequest for an address under this prefix is created by ToolServerRedirect, so
            // requests there reach the local server.
            WebRequest.RegisterPrefix("https://tools.example/downloads/tools/", new ToolServerRedirect());
            var consumer = new Messages();
            var build = new MCUPreferencesMap();
            var dbg = new MCUPreferencesMap();
            // The debug map's path refers to the tool's runtime path, which no map defines yet.
            dbg.put("path", "{runtime.tools." + tool + ".path}/bin");
            try
            {
                // Afterwards both maps are expected to hold the same runtime path, with the tool
                // unpacked there from the served zip.
                MicroToolInstallHelper.ToolInstallerValidatePath(consumer, "{runtime.tools." + tool + ".path}/bin", build, dbg);

                string toolDir = dbg.get("runtime.tools." + tool + ".path");
                Assert.Equal(toolDir, build.get("runtime.tools." + tool + ".path"));
                Assert.Equal(Path.Combine(toolsDir, tool), toolDir.Replace('\\', '/'));
                Assert.Equal("echo ok\n", File.ReadAllText(Path.Combine(toolsDir, tool, "bin", "run.sh")));
                // A copy of the info file is expected next to the installed tool.
                Assert.True(File.Exists(Path.Combine(toolsDir, tool, "installed.vm-tool-info.json.txt")));
                // The license from the info file reaches the consumer through builderMessage.
                Assert.Contains("Installing tool. License: MIT", consumer.Lines);
            }
            finally
            {
                listener.Stop();
                try { Directory.Delete(Path.Combine(toolsDir, tool), true); } catch { }
            }
        }

        [Fact]
        public void ExceptionDumpIsDecodedWithAddr2lineIntoSourceLines()
        {
            File.WriteAllText(Path.Combine(tmp, "crash.c"), "volatile int x;\nvoid crash(void)\n{\n  x = 1;\n}\nint main(void) { crash(); return 0; }\n");
            Run("avr-gcc", "-g -O0 -mmcu=atmega328p -o crash.elf crash.c", tmp);
            // avr-nm prints address, type and name; the line ending in " crash" holds the
            // function's address in its first 8 characters.
            string sym = Run("avr-nm", "crash.elf", tmp).Split('\n').First(l => l.EndsWith(" crash"));
            // In 0x form, this address matches the stack_addresses regex 0x[0-9a-f]{8} used in the
            // dump.
            string address = "0x" + sym.Substring(0, 8);
            var prefs = new MCUPreferencesMap();
            prefs.put("compiler.path", "/usr/bin/");
            prefs.put("build.path", tmp);
            prefs.put("build.project_name", "crash");
            // The first regex captures the exception number, which indexes the message list: 0
            // IllegalInstruction, 1 SyscallCause, 2 InstructionFetchError.
            prefs.put("exceptions.serial.regex.exception_number", "Exception \\((\\d+)\\)");
            prefs.put("exceptions.serial.regex.stack_addresses", "0x[0-9a-f]{8}");
            prefs.put("exceptions.serial.messages", "IllegalInstruction,SyscallCause,InstructionFetchError");
            // The resolve pattern runs avr-addr2line on the elf built above, with the found
            // addresses put in for {stack_addresses.list}.
            prefs.put("exceptions.serial.resolve.stack_addresses.pattern", "{compiler.path}avr-addr2line -aipfC -e \"{build.path}/{build.project_name}.elf\" {stack_addresses.list}");

            string decoded = new MCUExceptionHelper(prefs).ProcessErrorText("Exception (2):\nepc1=" + address + " excvaddr=0x00000000\n");

            Assert.StartsWith("Exception:Error:2 -> InstructionFetchError\r\n", decoded);
            // Each decoded address is expected in the form file:line:::address:function.
            Assert.Contains(Path.Combine(tmp, "crash.c") + ":3:::" + address + ":crash", decoded);
        }

        [Fact]
        public void DecoderStillRunningAfterThreeSecondsIsStoppedAndReported()
        {
            string decoder = Path.Combine(tmp, "decoder.sh");
            // The script writes its process id and then execs sleep 30 in that same process, so
            // the pid file names the process to watch.
            File.WriteAllText(decoder, "#!/bin/sh\necho $$ > " + tmp + "/decoder.pid\nexec sleep 30\n");
            Run("chmod", "+x " + decoder);
            var prefs = new MCUPreferencesMap();
            prefs.put("exceptions.serial.regex.exception_number", "Exception \\((\\d+)\\)");
            prefs.put("exceptions.serial.regex.stack_addresses", "0x[0-9a-f]{8}");
            prefs.put("exceptions.serial.messages", "IllegalInstruction,SyscallCause,InstructionFetchError");
            prefs.put("exceptions.serial.resolve.stack_addresses.pattern", decoder + " {stack_addresses.list}");

            // The decoder is still running when the time runs out, so the call throws, with a
            // message holding only the exception line.
            var e = Assert.Throws<Exception>(() => new MCUExceptionHelper(prefs).ProcessErrorText("Exception (2):\nepc1=0x40201234\n"));

            Assert.Equal("Exception:Error:2 -> InstructionFetchError", e.Message);
            string proc = "/proc/" + File.ReadAllText(Path.Combine(tmp, "decoder.pid")).Trim();
            var sw = Stopwatch.StartNew();
            // Waits up to 5 s for the process to leave /proc, which shows it was stopped.
            while (Directory.Exists(proc) && sw.ElapsedMilliseconds < 5000)
                Thread.Sleep(50);
            Assert.False(Directory.Exists(proc), "the decoder is still running");
        }

        [Fact]
        public void Windows1251FileIsDetectedAndRead()
        {
            // Written as windows-1251 bytes with no byte order mark, so the encoding must be found
            // from the bytes alone.
            string text = "Привет, мир! Это текст программы для платы, записанный в кодировке Windows. Скетч мигает светодиодом каждую секунду.";
            string fn = Path.Combine(tmp, "cyr.txt");
            File.WriteAllBytes(fn, Encoding.GetEncoding("windows-1251").GetBytes(text));

            var read = FileHelper.ReadAllTextWithEncoding(fn, null, true);

            Assert.Equal(text, read.Text);
            Assert.Equal("windows-1251", read.Encoding.WebName);
        }

        [Fact]
        public void WatchedFileContentFollowsAChange()
        {
            string fn = Path.Combine(tmp, "watched.txt");
            File.WriteAllText(fn, "one");
            var manager = FileWatcherManager.Manager;
            Assert.Equal("one", manager.GetFileContent(fn));

            File.WriteAllText(fn, "two\nthree");
            var sw = Stopwatch.StartNew();
            // The change is noticed in the background, so the test polls for up to 10 s.
            while (manager.GetFileContent(fn) == "one" && sw.ElapsedMilliseconds < 10000)
                Thread.Sleep(50);

            // The new content is split at the newline into two lines.
            Assert.Equal(new[] { "two", "three" }, manager.GetFileContentLines(fn));
            // Stops watching, so the shared manager keeps no watch on a file that Dispose deletes.
            manager.StopWatchingFile(fn);
        }

        /// <summary>
        /// A message consumer that records only builder messages, where the install test expects
        /// the license line; every other message is dropped.
        /// </summary>
        class Messages : IdeMessageConsumer
        {
            public readonly List<string> Lines = new List<string>();
            public void builderMessage(string s) { Lines.Add(s); }
            public void statusMessage(string s) { }
            public void statusMessage(string msg, bool highlight) { }
            public void statusMessage(string msg, bool highlight, bool progressState) { }
            public void statusMessage(string msg, bool highlight, bool progressState, string progressLabel, short progressAmount, short progressTotal) { }
            public void disassemblyViewResult(string s) { }
            public void disassemblyViewResult(string s, string fileOrpath) { }
            public void builderFolderMessage(string s, string pn) { }
            public void builderFileMessage(string s, string fn) { }
            public void builderFileExceptionMessage(string s, RunnerException re) { }
            public void compilerMessage(string s) { }
            public void compilerFileMessage(string s) { }
            public void compilerFileMessage(string s, string filePath) { }
            public void compilerFileExceptionMessage(string s, RunnerException re) { }
            public void uploaderMessage(string s) { }
            public void uploaderExceptionMessage(string s, RunnerException re) { }
        }

        [Fact]
        public void SubkeyTreeKeepsATwoPartKey()
        {
            var prefs = new MCUPreferencesMap();
            // A key with only two parts still becomes a child node under "optimization".
            prefs.put("optimization.O0", "No optimization");

            var tree = MCUPreferencesMapWithSubkeys.createFrom(prefs);

            Assert.Equal("No optimization", tree.get("optimization").getValueOf("O0"));
        }
    }
}
