/*
 * Tests that build an IDE application pointed at /usr/share/arduino, load its boards and platform,
 * and check the merged board settings, the per-CPU board expansion, recipe expansion and
 * bootloader path lookup. Each test calls DebianArduino, then LoadAppIfNotLoaded, and only then
 * Find, which reads the loaded board list. TempDir is also used by BuildTests for its sketches and
 * board.txt overrides.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Visual.Micro.TorneZaAPI;
using Visual.Micro.TorneZaAPI.debug;
using Visual.Micro.Utils;
using Xunit;

namespace Visual.Micro.Tests
{
    /// <summary>Loading an IDE's boards and platform (Debian's arduino tree) and expanding recipes.</summary>
    public class BoardsTests
    {
        internal static string TempDir()
        {
            // The "N" format gives 32 hex digits with no hyphens, so every call gets a fresh
            // folder and parallel tests never share files.
            return Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "t021_" + Guid.NewGuid().ToString("N"))).FullName;
        }

        /// <summary>An IDE application as applications2.txt describes one, pointed at /usr/share/arduino.</summary>
        internal static MCUApplication DebianArduino(string tmp)
        {
            new PApplet(null); // as the program starts: sets up the global settings
            var cfg = new MCUPreferencesMap();
            cfg.put("ide.appid", "arduino10x");
            cfg.put("location.ide.path", "/usr/share/arduino");
            // Debian's lib/version.txt ("1.8.19+dfsg1-1") does not parse to a number
            cfg.put("ide.default.version", "1819");
            // Preferences and sketchbook go into the test's own temp folder, so the user's own
            // files are neither read nor written.
            cfg.put("location.preferences", Path.Combine(tmp, "preferences.txt"));
            cfg.put("location.sketchbook", Path.Combine(tmp, "sketchbook"));
            // The application is handed an applications2.txt that exists but is empty.
            File.WriteAllText(Path.Combine(tmp, "applications2.txt"), "");
            return new MCUApplication("arduino10x", cfg, new FileInfo(Path.Combine(tmp, "applications2.txt")));
        }

        static Board Find(MCUApplication app, string id)
        {
            // Single throws if no board or more than one board has the id, so a lookup fails when
            // expansion yields duplicates or nothing.
            return app.runtimeBoardsList.BoardsList.Single(b => b.BoardName == id);
        }

        [Fact]
        public void LoadsBoardsOfTheIdeWithPlatformSettings()
        {
            var app = DebianArduino(TempDir());
            Assert.True(app.IsInstalled);
            app.LoadAppIfNotLoaded();
            Assert.Empty(app.global_errors);

            var uno = Find(app, "uno");
            Assert.Equal("atmega328p", uno.get("build.mcu"));
            // This is the location.ide.path given in DebianArduino, carried into each board's
            // settings.
            Assert.Equal("/usr/share/arduino", uno.get("runtime.ide.path"));
            Assert.Equal("arduino", uno.get("target_package"));
            // platform.txt fills what boards.txt leaves out
            Assert.StartsWith("\"{compiler.path}{compiler.c.cmd}\"", uno.get("recipe.c.o.pattern"));
        }

        [Fact]
        public void EachCpuOptionBecomesABoardWithItsOwnSettings()
        {
            var app = DebianArduino(TempDir());
            app.LoadAppIfNotLoaded();

            // A CPU option's id is the board id and the option key joined by an underscore: mega
            // and atmega1280 give mega_atmega1280.
            var m1280 = Find(app, "mega_atmega1280");
            var m2560 = Find(app, "mega_atmega2560");
            Assert.Equal("atmega1280", m1280.get("build.mcu"));
            Assert.Equal("atmega2560", m2560.get("build.mcu"));
            Assert.Equal("wiring", m2560.get("upload.protocol"));
            Assert.Equal("arduino", m1280.get("upload.protocol"));
            // the menu label is appended and " or Mega 2560" is cut from the board's name
            Assert.Equal("Arduino Mega w/ ATmega1280", m1280.get("name"));
            // the options stay selectable on the board
            Assert.Equal("ATmega1280", m1280.TargetPlatform.CustomBoardOptions(m1280).get("cpu.atmega1280"));
        }

        [Fact]
        public void RecipeExpandsToTheBoardsCompilerCommand()
        {
            var app = DebianArduino(TempDir());
            app.LoadAppIfNotLoaded();
            var prefs = new MCUPreferencesMap(Find(app, "uno"));
            prefs.put("includes", "\"-I/cores/arduino\"");
            prefs.put("object_file", "/b/x.c.o");

            // The pattern's placeholders are filled from prefs (includes, object_file and the
            // uno's settings), with /s/x.c as the source file.
            List<string> cmd = SketchCompilerArduino.getCommandFromRecipe("recipe.c.o.pattern", "", new List<string>(), "/s/x.c", prefs);

            // The compiler path keeps the quotes the pattern puts around it.
            Assert.Equal("\"/usr/bin/avr-gcc\"", cmd[0]);
            Assert.Contains("-mmcu=atmega328p", cmd);
            Assert.Contains("-DF_CPU=16000000L", cmd);
            Assert.Contains("-DARDUINO_AVR_UNO", cmd);
            Assert.Contains("\"-I/cores/arduino\"", cmd);
            // The last three tokens are the quoted source, -o and the quoted object file, in that
            // order.
            Assert.Equal(new[] { "\"/s/x.c\"", "-o", "\"/b/x.c.o\"" }, cmd.Skip(cmd.Count - 3));
        }

        /// <summary>Keeps the flash arguments avrdude would be given, instead of running it.</summary>
        class ArgsUploader : AvrdudeUploader
        {
            /// <summary>
            /// Arguments from every call are appended, so after one burn this holds that call's
            /// flash arguments.
            /// </summary>
            internal List<string> Args = new List<string>();
            internal ArgsUploader() : base(null) { }
            /// <summary>
            /// Only p2 is kept, and returning true lets burnBootloader go on as if avrdude had
            /// succeeded.
            /// </summary>
            internal override bool avrdude(List<string> p1, List<string> p2) { Args.AddRange(p2); return true; }
            internal bool Burn(Board board) { return burnBootloader(board, new List<string>()); }
        }

        [Fact]
        public void BootloaderPathNamingAPackageIsFoundInItsPlatformsBootloaders()
        {
            var app = DebianArduino(TempDir());
            app.LoadAppIfNotLoaded();
            var uno = Find(app, "uno");
            // The package:folder form makes the lookup use the arduino package's platform folder,
            // giving hardware/arduino/avr/bootloaders/atmega.
            uno.put("bootloader.path", "arduino:atmega");
            uno.put("bootloader.file", "ATmegaBOOT_168_atmega328.hex");
            var uploader = new ArgsUploader();

            Assert.True(uploader.Burn(uno));
            // The trailing :i is avrdude's format letter for Intel hex.
            Assert.Contains("-Uflash:w:\"/usr/share/arduino/hardware/arduino/avr/bootloaders/atmega/ATmegaBOOT_168_atmega328.hex\":i", uploader.Args);
        }
    }
}
