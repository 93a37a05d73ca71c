/*
 * Tests parsing of the board package index and the library index, and the version comparison both
 * use. Each test writes a JSON index into a fresh temporary folder and, where needed, points
 * location.contributions at it. It then parses the index and looks up platforms, tools or
 * libraries by name and version. Versions compare as numbers, not as text, so 1.8.10 ranks above
 * 1.8.9.
 */
using System.Collections.Generic;
using System.IO;
using Visual.Micro.ContentAPI.contributions;
using Visual.Micro.ContentAPI.contributions.libraries;
using Visual.Micro.ContentAPI.contributions.packages;
using Xunit;

namespace Visual.Micro.Tests
{
    /// <summary>Board and library index parsing, and the version ordering the managers rely on.</summary>
    public class IndexTests
    {
        [Fact]
        public void BundledBoardIndexIsReadWhenNoneWasDownloaded()
        {
            var tmp = BoardsTests.TempDir();
            var app = BoardsTests.DebianArduino(tmp);
            var indexer = new ContributionsIndexer(app);
            // No package_index.json was written to the temporary folder, so the indexer falls back
            // to the bundled index file.
            Assert.Equal("package_index_bundled.json", indexer.getIndexFile().Name);

            var errors = new List<string>();
            // Parse problems are reported through the list passed in; the test expects it to stay
            // empty.
            indexer.parseIndex(errors);
            Assert.Empty(errors);
            var avr = indexer.getIndex().getPackage("arduino").findPlatform("avr");
            Assert.Equal("1.8.3", avr.getParsedVersion());
            Assert.NotEmpty(avr.ToolsDependencies);
        }

        [Fact]
        public void NewestPlatformIsChosenByNumericVersion()
        {
            var tmp = BoardsTests.TempDir();
            File.WriteAllText(Path.Combine(tmp, "package_index.json"), @"{""packages"":[{""name"":""arduino"",""maintainer"":""m"",""platforms"":[
 {""name"":""AVR Boards"",""architecture"":""avr"",""version"":""1.8.9"",""url"":""http://127.0.0.1/a.tar.bz2"",""archiveFileName"":""a.tar.bz2"",""checksum"":""SHA-256:00"",""size"":""1"",""boards"":[],""toolsDependencies"":[]},
 {""name"":""AVR Boards"",""architecture"":""avr"",""version"":""1.8.10"",""url"":""http://127.0.0.1/b.tar.bz2"",""archiveFileName"":""b.tar.bz2"",""checksum"":""SHA-256:00"",""size"":""1"",""boards"":[],""toolsDependencies"":[]}],
 ""tools"":[]}]}");
            var app = BoardsTests.DebianArduino(tmp);
            // Points the indexer at the temporary folder so the package_index.json written above
            // is read instead of the bundled one.
            app.set("location.contributions", tmp);
            var indexer = new ContributionsIndexer(app);
            indexer.parseIndex(new List<string>());

            var pkg = indexer.getIndex().getPackage("arduino");
            // An empty version asks for the newest release. Compared as text, 1.8.9 would beat
            // 1.8.10 because '9' is greater than '1'; compared as numbers, 10 beats 9. A given
            // version selects that exact release.
            Assert.Equal("1.8.10", pkg.findPlatform("avr", "").getParsedVersion());
            Assert.Equal("1.8.9", pkg.findPlatform("avr", "1.8.9").getParsedVersion());
        }

        [Fact]
        public void PlatformWithOneDependencyObjectOrANullListIsRead()
        {
            var tmp = BoardsTests.TempDir();
            // Here boards is null, and the discovery and monitor dependencies are single objects
            // rather than arrays. The parser must accept both shapes without reporting errors.
            File.WriteAllText(Path.Combine(tmp, "package_index.json"), @"{""packages"":[{""name"":""acme"",""maintainer"":""m"",""platforms"":[
 {""name"":""Acme Boards"",""architecture"":""acmeavr"",""version"":""1.0.2"",""url"":""http://127.0.0.1/a.zip"",""archiveFileName"":""a.zip"",""checksum"":""SHA-256:00"",""size"":""1"",""boards"":null,""toolsDependencies"":[],
  ""discoveryDependencies"":{""packager"":""builtin"",""name"":""serial-discovery""},""monitorDependencies"":{""packager"":""builtin"",""name"":""serial-monitor""}}],
 ""tools"":[]}]}");
            var app = BoardsTests.DebianArduino(tmp);
            app.set("location.contributions", tmp);
            var indexer = new ContributionsIndexer(app);
            var errors = new List<string>();
            indexer.parseIndex(errors);

            Assert.Empty(errors);
            Assert.NotNull(indexer.getIndex().getPackage("acme").findPlatform("acmeavr"));
        }

        [Fact]
        public void VersionsCompareByTheirNumbers()
        {
            Assert.True(VersionHelper.valueOf("1.8.10") > VersionHelper.valueOf("1.8.9"));
            // Each part compares as a number, so 2 against 1 decides before 99 or 100 are looked
            // at.
            Assert.True(VersionHelper.valueOf("2.0.0") > VersionHelper.valueOf("1.99.999"));
            Assert.True(VersionHelper.valueOf("2.0.0") > VersionHelper.valueOf("1.100.0"));
            // A pre-release suffix is not part of the compared value. A leading v is dropped and
            // missing parts are filled with zero.
            Assert.Equal(VersionHelper.valueOf("1.6.21"), VersionHelper.valueOf("1.6.21-beta"));
            Assert.Equal("1.6.0", VersionHelper.getParsedVersion("v1.6"));
        }

        [Fact]
        public void MonitorReferenceResolvesToTheNewestTool()
        {
            // Two releases of serial-monitor plus an unrelated tool. resolve must match by name
            // and pick 0.13.0, which a text comparison would place below 0.9.2.
            var pack = new ContributedPackage { Name = "arduino", Tools = new List<ContributedTool> {
                new ContributedTool { Name = "serial-monitor", Version = "0.9.2" },
                new ContributedTool { Name = "serial-monitor", Version = "0.13.0" },
                new ContributedTool { Name = "other", Version = "9.0.0" } } };
            var reference = new ContributedMonitorReference { Name = "serial-monitor", Packager = "arduino" };
            Assert.Equal("0.13.0", reference.resolve(pack).Version);
        }

        [Fact]
        public void LibraryIndexIsReadWithDependencies()
        {
            var tmp = BoardsTests.TempDir();
            // Release 1.1.2 has a category and supports avr only. Release 1.2.0 has no category,
            // the * wildcard architecture and one dependency.
            File.WriteAllText(Path.Combine(tmp, "library_index.json"), @"{""libraries"":[
 {""name"":""Servo"",""version"":""1.1.2"",""author"":""A"",""maintainer"":""M"",""sentence"":""s"",""category"":""Device Control"",""architectures"":[""avr""],""types"":[""Arduino""],""url"":""http://127.0.0.1/s.zip"",""archiveFileName"":""s.zip"",""size"":1,""checksum"":""SHA-256:00""},
 {""name"":""Servo"",""version"":""1.2.0"",""author"":""A"",""maintainer"":""M"",""sentence"":""s"",""architectures"":[""*""],""types"":[""Arduino""],""url"":""http://127.0.0.1/t.zip"",""archiveFileName"":""t.zip"",""size"":1,""checksum"":""SHA-256:00"",""dependencies"":[{""name"":""Wire""}]}]}");
            var indexer = new LibrariesIndexer(BoardsTests.DebianArduino(tmp), new DirectoryInfo(tmp));
            indexer.parseIndex();

            LibrariesIndex index = indexer.getIndex();
            var newer = index.find("Servo", "1.2.0");
            // A missing category reads as Uncategorized, which then also shows up in getCategories
            // next to Device Control.
            Assert.Equal("Uncategorized", newer.getCategory());
            Assert.Equal("Wire", (string)newer.dependencies[0].name);
            // The * wildcard matches any architecture, while the avr-only release rejects samd.
            Assert.True(newer.supportsArchitecture("samd"));
            Assert.False(index.find("Servo", "1.1.2").supportsArchitecture("samd"));
            Assert.Equal(new List<string> { "Device Control", "Uncategorized" }, index.getCategories());
        }
    }
}
