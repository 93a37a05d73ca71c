/*
 * Extracts archives into a folder, picking a decoder from the file name: .tar.gz, .tar.bz2, .gz,
 * .tar, .bz2, .xz, .zst, and zip for anything else. Tar-based formats all end in
 * ExtractTarByEntry, which fixes up entry names, rebases paths onto directories already seen in
 * the same archive through the static lastDirNames list, skips entries that resolve outside the
 * target, and restores modification times. The four-argument Extract can extract into a temp
 * folder and then move a single top folder's contents up into the target, replacing what is
 * already there. Xz and zstd data are decompressed to an intermediate .tar file first, while .gz
 * and .bz2 alone produce one file named after the archive.
 */
using System;
using System.IO;
using System.Collections.Generic;
using ICSharpCode.SharpZipLib.GZip;
using ICSharpCode.SharpZipLib.Zip;
using ICSharpCode.SharpZipLib.Core;
using ICSharpCode.SharpZipLib.BZip2;

using XZInputStream = SharpCompress.Compressors.Xz.XZStream;
using System.Windows.Forms;
using ICSharpCode.SharpZipLib.Tar;
using Zstandard.Net;
using Visual.Micro.McuUtils.MicroIO;
using System.Threading;
using System.Linq;

namespace Visual.Micro.ZipHelpers
{
    public class MicroArchiver
    {
        /// <summary>
        /// Directory entry names seen so far in the tar being extracted; reset at the start of each
        /// stream-based ExtractTarByEntry call and, being static, shared by every caller.
        /// </summary>
        static List<string> lastDirNames;

        /// <summary>
        /// Returns the single recorded directory that ends with sPartName, ignoring case, and ""
        /// when there is no match, more than one match, or no record. With "pkg\a\" and "pkg\b\"
        /// recorded, "a\" gives "pkg\a\"; if "x\a\" were also recorded the answer would be "".
        /// </summary>
        static string getDirNameFromKnown(string sPartName)
        {
            if (string.IsNullOrEmpty(sPartName) ||
                lastDirNames == null)
            {
                return "";
            }
            string uniqueDir = "";
            int count = 0;
            foreach (var oldDir in lastDirNames)
            {
                if (oldDir == null) continue;
                if (oldDir.EndsWith(sPartName, StringComparison.OrdinalIgnoreCase))
                {
                    count++;
                    if (count == 1)
                    {
                        uniqueDir = oldDir;
                    }
                    else
                    {
                        return "";
                    }
                }
            }
            return uniqueDir;
        }
        /// <summary>
        /// Tar names arrive with one char per byte; when a name holds bytes above 0x7F it is
        /// re-read as UTF-8 and replaced only if the strict decode succeeds and yields characters
        /// above 0xFF. For instance raw chars C3 A9 decode to U+00E9, which is not above 0xFF, so
        /// the two-char raw name is kept.
        /// </summary>
        static string normalizeTarEntryName(string rawName)
        {
            if (string.IsNullOrEmpty(rawName))
            {
                return rawName;
            }

            bool hasHighByte = false;
            for (int i = 0; i < rawName.Length; i++)
            {
                int ch = rawName[i];
                if (ch > 0xFF)
                {
                    // Already decoded (unlikely from TarInputStream, but safe)
                    return rawName;
                }
                if (ch > 0x7F)
                {
                    hasHighByte = true;
                }
            }

            // Pure ASCII reads the same in any of these encodings and needs no decoding.
            if (!hasHighByte)
            {
                return rawName;
            }

            // Reconstruct bytes from chars and try to decode as UTF-8 (used by GNU tar and modern systems)
            byte[] raw = new byte[rawName.Length];
            for (int i = 0; i < rawName.Length; i++)
            {
                raw[i] = (byte)rawName[i];
            }

            string utf8Decoded;
            try
            {
                // throwOnInvalidBytes is true, so malformed sequences throw instead of turning
                // into replacement characters.
                utf8Decoded = new System.Text.UTF8Encoding(false, true).GetString(raw);
            }
            catch (System.Text.DecoderFallbackException)
            {
                // Not valid UTF-8, keep the original name
                return rawName;
            }

            if (string.IsNullOrEmpty(utf8Decoded) || utf8Decoded == rawName)
            {
                return rawName;
            }

            // Check that the decoded name actually contains characters beyond Latin-1
            bool containsNonAscii = false;
            for (int i = 0; i < utf8Decoded.Length; i++)
            {
                if (utf8Decoded[i] > 0xFF)
                {
                    containsNonAscii = true;
                    break;
                }
            }

            if (!containsNonAscii)
            {
                return rawName;
            }

            return utf8Decoded;
        }

        /// <summary>
        /// Compares full paths against the base with a trailing separator added, ignoring case, and
        /// uses the current directory for an empty base. Base "C:\t" gives "C:\t\", so "C:\t2\x" is
        /// outside even though it shares the text "C:\t".
        /// </summary>
        static bool isWithinDir(string path, string baseDir)
        {
            string basePath = Path.GetFullPath(string.IsNullOrEmpty(baseDir) ? Directory.GetCurrentDirectory() : baseDir);
            if (!basePath.EndsWith(Path.DirectorySeparatorChar.ToString()))
            {
                basePath += Path.DirectorySeparatorChar;
            }
            return Path.GetFullPath(path).StartsWith(basePath, StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        /// Opens the tar file and extracts it through the stream overload, closing the tar stream
        /// afterwards.
        /// </summary>
        public static void ExtractTarByEntry(string tarFileName, string targetDir, bool asciiTranslate)
        {
            using (FileStream inStream = new FileStream(tarFileName, FileMode.Open, FileAccess.Read))
            {
                TarInputStream tarIn = new TarInputStream(inStream);
                ExtractTarByEntry(tarIn, targetDir, asciiTranslate);
                tarIn.Close();
            }
        }
        public static void ExtractTarByEntry(TarInputStream tarIn, string targetDir, bool asciiTranslate)
        {
            // Rebasing must only see directories from this archive, so the list starts empty for
            // each call.
            lastDirNames = new List<string>();
            TarEntry entry;
            while ((entry = tarIn.GetNextEntry()) != null)
            {
                // Entry names use '/', which is swapped for the platform separator before any of
                // the lookups below.
                string name = normalizeTarEntryName(entry.Name).Replace('/', Path.DirectorySeparatorChar);
                if (entry.IsDirectory)
                {
                    // For a nested directory entry, the parent part (through the last separator of
                    // the trimmed name) is looked up, and if one recorded directory ends with it
                    // the entry is rebuilt on that directory; the resulting name is then recorded.
                    if (name.LastIndexOf(Path.DirectorySeparatorChar) > 0)
                    {
                        string oldDir = name.Substring(0, name.Trim(Path.DirectorySeparatorChar).LastIndexOf(Path.DirectorySeparatorChar) + 1);
                        oldDir = getDirNameFromKnown(oldDir);
                        if (oldDir != "")
                        {
                            name = oldDir + name.Substring(name.Trim(Path.DirectorySeparatorChar).LastIndexOf(Path.DirectorySeparatorChar) + 1);
                        }
                    }
                    lastDirNames.Add(name);
                }
                else
                {
                    // Files are rebased the same way: the folder part up to the last backslash is
                    // matched against recorded directories. With "root\lib\" recorded, an entry
                    // "lib\x.h" becomes "root\lib\x.h"; names with no recorded match keep their
                    // path.
                    string[] aParts = name.Split('\\');

                    string lastDir = "";
                    if (name.IndexOf("\\") > -1)
                    {
                        lastDir = name.Substring(0, name.LastIndexOf("\\") + 1);
                    }
                    if (!string.IsNullOrEmpty(lastDir) && getDirNameFromKnown(lastDir) != "")
                    {
                        name = getDirNameFromKnown(lastDir) + aParts[aParts.Length - 1];
                    }

                    // Path.Combine would discard targetDir when the second part is rooted, so the
                    // root is stripped to keep the entry under the target.
                    if (Path.IsPathRooted(name))
                    {
                        name = name.Substring(Path.GetPathRoot(name).Length);
                    }
                    string outName = Path.Combine(targetDir, name);
                    // Entries whose full path ends up outside targetDir, for example through "..",
                    // are skipped without any message.
                    if (!isWithinDir(outName, targetDir))
                    {
                        continue;
                    }
                    string dirName = Path.GetDirectoryName(outName);
                    if (!Directory.Exists(dirName))
                    {
                        Directory.CreateDirectory(dirName);
                    }

                    // FileMode.Create overwrites an existing file of the same name.
                    FileStream outStr = new FileStream(outName, FileMode.Create);
                    if (asciiTranslate)
                    {
                        CopyWithAsciiTranslate(tarIn, outStr);
                    }
                    else
                    {
                        tarIn.CopyEntryContents(outStr);
                    }
                    outStr.Close();
                    try
                    {
                        // The tar time is marked as UTC before being applied; a failure to set it
                        // leaves the file's current time and extraction goes on.
                        DateTime outDate = DateTime.SpecifyKind(entry.ModTime, DateTimeKind.Utc);
                        File.SetLastWriteTime(outName, outDate);
                    }
                    catch
                    {

                    }
                }
            }
        }
        /// <summary>
        /// Only the first read decides the mode: if any of its first 200 bytes is below 8, between
        /// 14 and 31, or 255, the whole entry is copied raw. Otherwise each LF not already preceded
        /// by CR gets one, with cr carried across buffers, so "a\nb\r\n" becomes "a\r\nb\r\n".
        /// </summary>
        private static void CopyWithAsciiTranslate(TarInputStream tarIn, Stream outStream)
        {
            byte[] buffer = new byte[4096];
            bool isAscii = true;
            bool cr = false;
            int numRead = tarIn.Read(buffer, 0, buffer.Length);
            int max = Math.Min(200, numRead);
            for (int i = 0; i < max; i++)
            {
                byte b = buffer[i];
                if (b < 8 || (b > 13 && b < 32) || b == 255)
                {
                    isAscii = false;
                    break;
                }
            }
            while (numRead > 0)
            {
                if (isAscii)
                {
                    // Convert LF without CR to CRLF. Handle CRLF split over buffers.
                    for (int i = 0; i < numRead; i++)
                    {
                        byte b = buffer[i];       // assuming plain ASCII file
                        if (b == '\n' && !cr)
                        {
                            outStream.WriteByte((byte)'\r');
                        }
                        cr = (b == '\r');
                        outStream.WriteByte(b);
                    }
                }
                else
                {
                    outStream.Write(buffer, 0, numRead);
                }
                numRead = tarIn.Read(buffer, 0, buffer.Length);
            }
        }

        /// <summary>
        /// Shows a modal file picker filtered to .zip and returns the chosen path, or null when the
        /// dialog is not confirmed.
        /// </summary>
        public static string ChooseZip()
        {
            OpenFileDialog dialog = new OpenFileDialog();
            dialog.DefaultExt = "zip";
            dialog.Filter = "ZIP files (*.zip)|*.zip|All files (*.*)|*.*";
            dialog.Title = "Find a Zip file";
            if (dialog.ShowDialog() != DialogResult.OK)
            {
                return null;
            }
            return dialog.FileName;
        }

        /// <summary>
        /// Returns false when no file is chosen, the file is missing, or the dialog throws;
        /// extraction errors are rethrown wrapped with both paths.
        /// </summary>
        public static bool PromptExtractZip(string targetDir)
        {
            string compressedFileName;
            try
	        {	 
		        compressedFileName = ChooseZip();
                if (string.IsNullOrEmpty(compressedFileName))
                {
                    return false;
                }
                if (!File.Exists(compressedFileName))
                {
                    return false;
                }
	        }
	        catch
	        {
                return false;
	        }

            try
            {
                Extract(compressedFileName, targetDir);
            }
            catch (Exception ex)
            {
                throw new Exception(string.Format("Unable to extract {0} to {1}\r\n{2}", compressedFileName, targetDir, ex.Message), ex);
            }

            return true;
        }

        public class MicroTGZ
        {
            /// <summary>
            /// Gzip-decompresses the stream on the fly and extracts it as tar without line-ending
            /// translation.
            /// </summary>
            public static bool Extract(string compressedFileName, string targetDir)
            {
                FileInfo fileInfo = new FileInfo(compressedFileName);
                FileStream inStream = File.OpenRead(compressedFileName);
                Stream gzipStream = new GZipInputStream(inStream);
                TarInputStream tarIn = new TarInputStream(gzipStream);
                ExtractTarByEntry(tarIn, targetDir, false);
                tarIn.Close();
                gzipStream.Close();
                inStream.Close();
                return true;
            }

        }


        /// <summary>
        /// Extracts in place, with no moving of a single top folder.
        /// </summary>
        public static bool Extract(string compressedFileName, string targetDir)
        {
            return Extract(compressedFileName, targetDir, false);
        }
        /// <summary>
        /// Moves a single top folder's contents up when asked, going through a temp folder in that
        /// case.
        /// </summary>
        public static bool Extract(string compressedFileName, string targetDir, bool ifResultIsOneDirThenMoveContentsToTargetDir)
        {
            return Extract(compressedFileName, targetDir, ifResultIsOneDirThenMoveContentsToTargetDir, true);
        }
        public static bool Extract(string compressedFileName, string targetDir, bool ifResultIsOneDirThenMoveContentsToTargetDir, bool ifResultIsOneDirThenUseTempDir)
        {
            bool ok = false;
            string tempDir = targetDir;
            bool usesTempDir = false;
            // The temp folder is used only when both flags are set; its path comes from a fresh
            // temp file name with dots replaced by underscores, so it differs from that file.
            if (ifResultIsOneDirThenUseTempDir & ifResultIsOneDirThenMoveContentsToTargetDir)
            {
                // first extract to temp dir
                tempDir = Path.GetTempFileName().Replace(".", "_");
                usesTempDir = true;
            }
            try
            {
                FileInfo fiZip;
                fiZip = new FileInfo(compressedFileName);
                // A missing archive returns false instead of throwing.
                if (!fiZip.Exists)
                {
                    return false;
                }
                string extToLower = fiZip.Extension.ToLower();
                // Compound suffixes are tested first because FileInfo.Extension of "x.tar.gz" is
                // only ".gz".
                if (fiZip.FullName.ToLower().EndsWith(".tar.gz"))
                {
                    MicroTGZ.Extract(compressedFileName, tempDir);
                }
                else if (fiZip.FullName.ToLower().EndsWith(".tar.bz2"))
                {
                    MicroTarBZip2.Extract(compressedFileName, tempDir);
                }
                else if (extToLower == ".gz")
                {
                    MicroGZip.Extract(compressedFileName, tempDir);
                }
                else if (extToLower == ".tar")
                {
                    MicroTAR.Extract(compressedFileName, tempDir);
                }
                else if (extToLower == ".bz2")
                {
                    MicroBZip2.Extract(compressedFileName, tempDir);
                }
                else if (extToLower == ".xz")
                {
                    MicroXZ.Extract(compressedFileName, tempDir);
                }
                else if (extToLower == ".zst")
                {
                    MicroZSTD.Extract(compressedFileName, tempDir);
                }
                else
                {
                    MicroZip.Extract(compressedFileName, tempDir);
                }
                if (ifResultIsOneDirThenMoveContentsToTargetDir)
                {
                    Thread.Sleep(250);
                    DirectoryInfo root = new DirectoryInfo(tempDir);
                    // move all files and dirs from the (only) directory in temp to target;
                    // from a temp dir, any other layout is moved up as it stands
                    var topDirs = root.GetDirectories();
                    // In place, contents move up only when exactly one top folder exists. From a
                    // temp folder they always move: a lone top folder with no loose files beside
                    // it is emptied into the target, and any other layout, such as folders "a" and
                    // "b", is moved up from the temp root itself.
                    if (topDirs.Length == 1 || usesTempDir)
                    {
                        var subFolder = topDirs.Length == 1 && (!usesTempDir || root.GetFiles().Length == 0) ? topDirs[0] : root;
                        foreach (FileInfo file in subFolder.GetFiles())
                        {
                            try
                            {
                                string dest = Path.Combine(targetDir, file.Name);
                                // FileInfo.MoveTo does not overwrite, so an existing target file
                                // is deleted first.
                                if (File.Exists(dest))
                                {
                                    File.Delete(dest);
                                }
                                file.MoveTo(dest);
                            }
                            catch (Exception innerEx)
                            {
                                throw;
                            }
                        }
                        
                        foreach (DirectoryInfo dir in subFolder.GetDirectories())
                        {
                            string newDir = Path.Combine(targetDir, dir.Name);
                            // An existing target folder is removed before the move, retried once
                            // and then with the "\\?\" long-path prefix; if all attempts fail the
                            // error is ignored and the move that follows may throw.
                            if (Directory.Exists(newDir))
                            {
                                // if its not overwritable then just...
                                try
                                {
                                    Directory.Delete(newDir, true);
                                }
                                catch
                                {
                                    try
                                    {
                                        Directory.Delete(newDir, true);
                                    }
                                    catch (Exception innerEx)
                                    {
                                        try
                                        {
                                            Directory.Delete("\\\\?\\" + newDir, true);
                                        }
                                        catch (Exception evenmoreInnerEx)
                                        {

                                        }
                                    }
                                }

                            }
                                try
                                {
                                    System.Threading.Thread.Sleep(50);
                                    DirectoryHelper.MoveDirectory(dir.FullName, newDir);
                                }
                                catch (Exception innerEx)
                                {
                                    throw;
                                }
                        }
                        try
                        {
                            // A source folder that still has content gets a note file instead of
                            // being deleted; in place, an emptied single top folder is removed
                            // from the target.
                            if (subFolder.GetFiles().Length > 0 || subFolder.GetDirectories().Length > 0)
                            {
                                File.WriteAllText(Path.Combine(subFolder.FullName, "_vm_error_unable_to_remove_this_folder.txt"), "The folder is not empty. We were expecting one folder to be expanded from this archive and to copy up to target.");
                            }
                            else
                            {
                                subFolder.Delete(true);
                            }
                        }
                        catch
                        {

                        }
                        // Temp-folder cleanup errors are ignored, so leftovers may remain in the
                        // temp location.
                        if (usesTempDir)
                        {
                            // empty and remove the temp dir
                            try
                            {
                                Directory.Delete(tempDir, true);
                            }
                            catch 
                            {

                            }
                        }
                    }
                }
                ok = true;
            }
            catch (Exception ex)
            {
                // Wraps any failure with both paths, the message and the full text of the original
                // exception, keeping it as the inner exception.
                throw new Exception(string.Format("Unable to expand archive {0} into {1}\r\n\r\nError: {2}\r\n\r\n{3}", compressedFileName, targetDir, ex.Message, ex.ToString()), ex);

            }
            return ok;
        }

        public class MicroTarBZip2
        {
            /// <summary>
            /// Streaming tar.bz2 extraction with no size check and no intermediate file.
            /// </summary>
            public static void Extract2(string compressedFileName, string targetDir)
            {
                FileStream inStream = File.OpenRead(compressedFileName);
                Stream gzipStream = new BZip2InputStream(inStream);
                TarInputStream tarIn = new TarInputStream(gzipStream);
                ExtractTarByEntry(tarIn, targetDir,false);
                tarIn.Close();
                gzipStream.Close();
                inStream.Close();
            }

            public static bool Extract(string compressedFileName, string targetDir)
            {
                FileInfo fi = new FileInfo(compressedFileName);
                // Archives of at least 353807368 bytes are fully decompressed first to
                // "<archive>.tar" beside the archive, extracted from there and deleted; smaller
                // ones are streamed directly.
                if (fi.Length >= 353807368L)
                {
                    FileStream source = File.OpenRead(compressedFileName);
                    FileStream destination = File.OpenWrite(compressedFileName + ".tar");
                    // With isStreamOwner false the streams stay open here and are closed
                    // explicitly before the tar file is read.
                    BZip2.Decompress(source, destination, false);
                    source.Close();
                    destination.Close();
                    ExtractTarByEntry(compressedFileName + ".tar", targetDir, false);
                    File.Delete(compressedFileName + ".tar");
                }
                else
                {

                    FileStream inStream = File.OpenRead(compressedFileName);
                    Stream gzipStream = new BZip2InputStream(inStream);
                    TarInputStream tarIn = new TarInputStream(gzipStream);
                    ExtractTarByEntry(tarIn, targetDir, false);
                    tarIn.Close();
                    gzipStream.Close();
                    inStream.Close();
                }
                return true;
            }
        }

        public class MicroZip
        {
            /// <summary>
            /// Returns true whenever FastZip finishes without throwing; errors propagate to the
            /// caller.
            /// </summary>
            public static bool Extract(string compressedFileName, string targetDir)
            {
                bool ok = false;
                FastZip fz = new FastZip();
                fz.ExtractZip(compressedFileName, targetDir, null);
                ok = true;
                return ok;
            }
        }
        public class MicroTAR
        {
            /// <summary>
            /// Plain tar extraction without line-ending translation.
            /// </summary>
            public static bool Extract(string compressedFileName, string targetDir)
            {
                FileStream inStream = File.OpenRead(compressedFileName);
                TarInputStream tarIn = new TarInputStream(inStream);
                ExtractTarByEntry(tarIn, targetDir, false);
                tarIn.Close();
                inStream.Close();
                return true;
            }
        }

        public class MicroBZip2
        {
            public static bool Extract(string compressedFileName, string targetDir)
            {
                // Writes one file named after the archive minus its last extension, so
                // "data.bin.bz2" becomes targetDir\data.bin; isStreamOwner true lets Decompress
                // close both streams.
                BZip2.Decompress(File.OpenRead(compressedFileName), File.Create(Path.Combine(targetDir, Path.GetFileNameWithoutExtension(compressedFileName))), true);
                return true;
            }
        }

        public class MicroGZip
        {
            public static bool Extract(string compressedFileName, string targetDir)
            {
                string fnOut = null;
                return Extract(compressedFileName, targetDir,ref fnOut);
            }
            /// <summary>
            /// Extracts a gzip file into the target folder, naming the output after the archive without its extension
            /// </summary>
            /// <param name="gzipFileName">file system path of gzip file to extract</param>
            /// <param name="targetDir">base folder to extract file to</param>
            /// <returns>true if file decompress without error</returns>
            public static bool Extract(string gzipFileName, string targetDir, ref string fnOut)
            {
                bool ok = false;
                byte[] dataBuffer = new byte[4096];
                using (System.IO.Stream fsInStream = new System.IO.FileStream(gzipFileName, System.IO.FileMode.Open, System.IO.FileAccess.Read))
                {
                    using (ICSharpCode.SharpZipLib.GZip.GZipInputStream gzipStream = new ICSharpCode.SharpZipLib.GZip.GZipInputStream(fsInStream))
                    {


                        // "fw.hex.gz" becomes targetDir\fw.hex, and the same path is handed back
                        // through fnOut.
                        fnOut = System.IO.Path.Combine(targetDir, System.IO.Path.GetFileNameWithoutExtension(gzipFileName));
                        using (System.IO.FileStream fsOutStream = System.IO.File.Create(fnOut))
                        {
                            ICSharpCode.SharpZipLib.Core.StreamUtils.Copy(gzipStream, fsOutStream, dataBuffer);
                        }
                        ok = true;
                    }
                }
                return ok;
            }

        }

        public class MicroXZ
        {
            /// <summary>
            /// Xz content is always treated as a tar: it is decompressed to "&lt;archive
            /// name&gt;.tar" inside a new folder under the temp path and then extracted from there.
            /// </summary>
            public static bool Extract(string compressedFileName, string targetDir)
            {
                bool ok = false;
                try {
                    FileInfo fi = new FileInfo(compressedFileName);
                    FileStream inFile = new FileStream(compressedFileName, FileMode.Open);
                    // The folder name comes from a fresh temp file name with dots replaced, so it
                    // does not collide with that file.
                    string tempPath = Path.GetTempFileName().Replace(".", "_");
                    if (!Directory.Exists(tempPath))
                    {
                        Directory.CreateDirectory(tempPath);
                    }
                    string tempFile = Path.Combine(tempPath, fi.Name + ".tar");
                    BinaryWriter writer = new BinaryWriter(new FileStream(tempFile, FileMode.OpenOrCreate, FileAccess.Write, FileShare.None));
                    using (XZInputStream decompressor = new XZInputStream(inFile))
                    {
                        byte[] bytes = new byte[2048];
                        int readBytes = 0;
                        do
                        {
                            readBytes = decompressor.Read(bytes, 0, bytes.Length);
                            // The loop also writes the final zero-length read, which adds nothing
                            // to the file.
                            writer.Write(bytes, 0, readBytes);
                        }
                        while (readBytes != 0);
                    }
                    inFile.Close();
                    writer.Close();
                    ExtractTarByEntry(tempFile, targetDir, false);
                    // Only the intermediate tar is deleted; its temp folder is left in place.
                    File.Delete(tempFile);
                    ok = true;
                }
                catch (Exception ex)
                {
                    ok = false;
                    throw new Exception(string.Format("Unable to extract {0} to {1}\r\n{2}", compressedFileName, targetDir, ex.Message), ex);
                }
                return ok;
            }
        }
        public class MicroZSTD
        {

            public static bool Extract(string compressedFileName, string targetDir)
            {
                bool ok = false;
                try
                {
                    using (var sourceStream = new FileStream(compressedFileName, FileMode.Open))
                    {
                        BinaryWriter writer = new BinaryWriter(new FileStream(compressedFileName + ".tar", FileMode.OpenOrCreate, FileAccess.Write, FileShare.None));

                        // The whole decompressed content is buffered in memory before being
                        // written to "<archive>.tar" beside the archive.
                        MemoryStream ms = new MemoryStream();
                        using (var decompressionStream = new ZstandardStream(sourceStream, System.IO.Compression.CompressionMode.Decompress, false))
                        {
                            decompressionStream.CopyTo(ms);
                            writer.Write(ms.ToArray());
                        }
                        sourceStream.Close();
                        writer.Close();
                    }
                    // The intermediate tar is extracted and then deleted; any failure is rethrown
                    // with both paths in the message.
                    ExtractTarByEntry(compressedFileName + ".tar", targetDir, false);
                    File.Delete(compressedFileName + ".tar");
                    ok = true;
                }
                catch (Exception ex)
                {
                    ok = false;
                    throw new Exception(string.Format("Unable to extract {0} to {1}\r\n{2}", compressedFileName, targetDir, ex.Message), ex);
                }
                return ok;
            }
        }
    }
}
