/*
 * Drives ContributionInstaller and LibraryInstaller end to end. Each test builds a real zip
 * archive and writes an index whose checksum and size are computed from that archive. It then
 * parses the index, installs, checks the files on disk and isInstalled, and removes again. The
 * platform archive is reached through a file URI; the library archive comes through a one-shot
 * local HTTP listener. Another test checks that a failed unpack leaves an already installed
 * library in place, and the last checks the Windows Forms filter field.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Security.Cryptography;
using System.Threading.Tasks;
using Visual.Micro.ContentAPI.contributions.libraries;
using Visual.Micro.ContentAPI.contributions.libraries.ui;
using Visual.Micro.ContentAPI.contributions.packages;
using Xunit;

namespace Visual.Micro.Tests
{
    /// <summary>Board and library manager: install and remove a platform and a library from an index and an archive.</summary>
    public class ManagerTests
    {
        /// <summary>
        /// Puts the hash in the index's checksum form. BitConverter gives uppercase hex pairs
        /// joined by dashes, and the dashes are removed, so 0C-94 becomes 0C94.
        /// </summary>
        static string Sha256(string file)
        {
            using (var sha = SHA256.Create())
            using (var f = File.OpenRead(file))
                return BitConverter.ToString(sha.ComputeHash(f)).Replace("-", "");
        }

        /// <summary>
        /// Writes a one-platform package index whose url, checksum and size come from the archive
        /// file. It points location.contributions at the folder and returns the parsed indexer.
        /// </summary>
        static ContributionsIndexer IndexWith(string tmp, string archive)
        {
            File.WriteAllText(Path.Combine(tmp, "package_index.json"), @"{""packages"":[{""name"":""acme"",""maintainer"":""m"",""platforms"":[
 {""name"":""Acme Boards"",""architecture"":""acmeavr"",""version"":""1.0.2"",""url"":""" + new Uri(archive).AbsoluteUri + @""",""archiveFileName"":""acme.zip"",""checksum"":""SHA-256:" + Sha256(archive) + @""",""size"":""" + new FileInfo(archive).Length + @""",""boards"":[],""toolsDependencies"":[]}],
 ""tools"":[]}]}");
            var app = BoardsTests.DebianArduino(tmp);
            app.set("location.contributions", tmp);
            var indexer = new ContributionsIndexer(app);
            indexer.parseIndex(new List<string>());
            return indexer;
        }

        static string Archive(string tmp)
        {
            // The zip holds one top-level folder, acme-1.0.2. The install test expects boards.txt
            // directly in .../acmeavr/1.0.2, so the installer must strip that folder.
            var src = Directory.CreateDirectory(Path.Combine(tmp, "src", "acme-1.0.2")).FullName;
            File.WriteAllText(Path.Combine(src, "boards.txt"), "rocket.name=Acme Rocket\nrocket.build.mcu=atmega328p\n");
            File.WriteAllText(Path.Combine(src, "platform.txt"), "name=Acme\nversion=1.0.2\n");
            string zip = Path.Combine(tmp, "acme.zip");
            ZipFile.CreateFromDirectory(Path.Combine(tmp, "src"), zip);
            return zip;
        }

        [Fact]
        public void PlatformInstallsFromItsArchiveAndIsRemoved()
        {
            var tmp = BoardsTests.TempDir();
            string zip = Archive(tmp);
            var indexer = IndexWith(tmp, zip);
            var platform = indexer.getIndex().getPackage("acme").findPlatform("acmeavr");
            var installer = new ContributionInstaller(indexer);

            // The test takes a null result as success. The platform lands in
            // packages/<packager>/hardware/<architecture>/<version> under the contributions
            // folder.
            Assert.Null(installer.install(platform, null));
            var folder = Path.Combine(tmp, "packages", "acme", "hardware", "acmeavr", "1.0.2");
            Assert.True(File.Exists(Path.Combine(folder, "boards.txt")));
            Assert.True(platform.isInstalled());

            // Removing deletes the whole version folder, and the platform then no longer reports
            // itself installed.
            installer.remove(platform);
            Assert.False(Directory.Exists(folder));
            Assert.False(platform.isInstalled());
        }

        [Fact]
        public void LibraryInstallsIntoTheSketchbookAndIsRemoved()
        {
            var tmp = BoardsTests.TempDir();
            var src = Directory.CreateDirectory(Path.Combine(tmp, "src", "Blinker-1.0.0")).FullName;
            File.WriteAllText(Path.Combine(src, "library.properties"), "name=Blinker\nversion=1.0.0\narchitectures=*\n");
            File.WriteAllText(Path.Combine(src, "Blinker.h"), "void blinker();\n");
            string zip = Path.Combine(tmp, "blinker.zip");
            ZipFile.CreateFromDirectory(Path.Combine(tmp, "src"), zip);
            // the archive is served over http from this machine (the platform test's comes from a file)
            var free = new TcpListener(IPAddress.Loopback, 0);
            free.Start();
            string url = "http://127.0.0.1:" + ((IPEndPoint)free.LocalEndpoint).Port + "/";
            free.Stop();
            var http = new HttpListener();
            http.Prefixes.Add(url);
            http.Start();
            // Answers a single request, with the zip's bytes whatever path was asked for. A second
            // download would get no answer.
            Task.Run(() => { var c = http.GetContext(); var bytes = File.ReadAllBytes(zip); c.Response.OutputStream.Write(bytes, 0, bytes.Length); c.Response.Close(); });
            File.WriteAllText(Path.Combine(tmp, "library_index.json"), @"{""libraries"":[{""name"":""Blinker"",""version"":""1.0.0"",""author"":""A"",""maintainer"":""M"",""sentence"":""s"",""architectures"":[""*""],""types"":[""Contributed""],""url"":""" + url + @"blinker.zip"",""archiveFileName"":""blinker.zip"",""size"":" + new FileInfo(zip).Length + @",""checksum"":""SHA-256:" + Sha256(zip) + @"""}]}");
            var libs = Directory.CreateDirectory(Path.Combine(tmp, "sketchbook", "libraries"));
            var indexer = new LibrariesIndexer(BoardsTests.DebianArduino(tmp), new DirectoryInfo(tmp));
            indexer.parseIndex();
            // Both setters point the indexer at the sketchbook libraries folder. The install then
            // lands there as libraries/Blinker, with no version in the folder name.
            indexer.setSketchbookLibrariesFolder(libs);
            indexer.setLibrariesFolders(new List<DirectoryInfo> { libs });
            var lib = indexer.getIndex().find("Blinker", "1.0.0");

            Assert.Null(new LibraryInstaller(indexer).install(lib, null));
            // Stopped only after install returns, because the archive is downloaded during
            // install.
            http.Stop();
            Assert.True(File.Exists(Path.Combine(libs.FullName, "Blinker", "Blinker.h")));
            Assert.True(lib.isInstalled());

            new LibraryInstaller(indexer).remove(lib);
            Assert.False(Directory.Exists(Path.Combine(libs.FullName, "Blinker")));
            Assert.False(lib.isInstalled());
        }

        [Fact]
        public void LibraryWhoseArchiveCannotBeUnpackedLeavesTheInstalledReleaseInPlace()
        {
            var tmp = BoardsTests.TempDir();
            var libs = Directory.CreateDirectory(Path.Combine(tmp, "sketchbook", "libraries"));
            // Release 1.0.0 is already present in the sketchbook as Blinker with a
            // library.properties, so it counts as installed after parsing.
            var old = Directory.CreateDirectory(Path.Combine(libs.FullName, "Blinker")).FullName;
            File.WriteAllText(Path.Combine(old, "library.properties"), "name=Blinker\nversion=1.0.0\narchitectures=*\n");
            string zip = Path.Combine(tmp, "blinker.zip");
            // This file is not a zip, but its real checksum and size go into the index. The
            // download checks pass, and the failure comes from unpacking.
            File.WriteAllText(zip, "not a zip");
            File.WriteAllText(Path.Combine(tmp, "library_index.json"), @"{""libraries"":[
 {""name"":""Blinker"",""version"":""1.0.0"",""author"":""A"",""architectures"":[""*""],""types"":[""Contributed""],""url"":""http://127.0.0.1/old.zip"",""archiveFileName"":""old.zip"",""size"":1,""checksum"":""SHA-256:00""},
 {""name"":""Blinker"",""version"":""1.1.0"",""author"":""A"",""architectures"":[""*""],""types"":[""Contributed""],""url"":""" + new Uri(zip).AbsoluteUri + @""",""archiveFileName"":""blinker.zip"",""size"":" + new FileInfo(zip).Length + @",""checksum"":""SHA-256:" + Sha256(zip) + @"""}]}");
            var indexer = new LibrariesIndexer(BoardsTests.DebianArduino(tmp), new DirectoryInfo(tmp));
            indexer.parseIndex();
            indexer.setSketchbookLibrariesFolder(libs);
            indexer.setLibrariesFolders(new List<DirectoryInfo> { libs });
            var installed = indexer.getIndex().find("Blinker", "1.0.0");
            Assert.True(installed.isInstalled());

            // The second argument is the installed release being replaced. The failure must
            // surface as an exception, and the old folder must still exist afterwards.
            Assert.ThrowsAny<Exception>(() => new LibraryInstaller(indexer).install(indexer.getIndex().find("Blinker", "1.1.0"), installed));
            Assert.True(File.Exists(Path.Combine(old, "library.properties")));
        }

        [Fact]
        public void FilterFieldKeepsTheTextTypedIntoIt()
        {
            // The form is shown and the field focused so that updateStyle runs as it would for a
            // field the user is typing in. The typed text must stay rather than be replaced by the
            // placeholder text.
            using (var form = new System.Windows.Forms.Form())
            {
                var field = new Visual.Micro.ContentAPI.contributions.ui.FilterJTextField("Filter your search...");
                form.Controls.Add(field);
                form.Show();
                field.Focus();
                field.Text = "servo";
                field.updateStyle();

                Assert.Equal("servo", field.Text);
            }
        }
    }
}
