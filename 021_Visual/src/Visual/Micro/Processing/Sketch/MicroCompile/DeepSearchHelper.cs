/*
 * Tallies, per file category, how many includes were found and how many milliseconds were spent
 * scanning sketch sources and library files. It then reports the narrowest deep-search setting
 * that still covers every category that yielded includes, and the time and file count that setting
 * would skip. The constructor classifies each sketch file once through DeepSearchSourceFile.
 * AddLibraryToLibList must run for a library before AddIncludesFoundToLibFile reports on it,
 * because the latter indexes LibraryFiles[lib] directly. When disabled, every Add method returns
 * at once and each getter returns "all" or 0.
 */
using System;
using System.Collections.Generic;
using System.IO;
using Newtonsoft.Json;
using Visual.Micro.TorneZaAPI;

namespace Visual.Micro.Processing.Sketch.MicroCompile
{
    public class DeepSearchHelper
    {
        /// <summary>
        /// Keyed by the path exactly as given in SrcFileList, so AddIncludesFoundToSketchFile must
        /// pass the same string or it throws KeyNotFoundException.
        /// </summary>
        Dictionary<string, DeepSearchSourceFile> SourceFiles;//Key is source file FullName
        /// <summary>
        /// The inner key is the path after DeepSearchLibraryFile.CleanPath has reduced it to a
        /// directory, not the path passed in.
        /// </summary>
        Dictionary<SketchLibrary, Dictionary<string, DeepSearchLibraryFile>> LibraryFiles = new Dictionary<SketchLibrary, Dictionary<string, DeepSearchLibraryFile>>();
        bool Enabled = false;

        /// <summary>
        /// Each array is indexed by the int value of a FileType enum and sized from the enum's name
        /// count, which relies on those values running from zero without gaps.
        /// </summary>
        int[] SourceFileTypeIncludes;
        int[] SourceFileTypeTimes;
        int[] SourceFileTypeCounts;
        int[] LibFileTypeIncludes;
        int[] LibFileTypeCounts;
        int[] LibFileTypeTimes;

        /// <summary>
        /// The setting strings the getters return are members of these lists, which run from the
        /// narrowest scope to the widest.
        /// </summary>
        public List<string> LibInSketchOptionWeighting = new List<string>() { { "ino-code-only" }, { "root" }, { "root-and-src" }, { "all" } };
        public List<string> LibInLibOptionWeighting = new List<string>() { { "none" }, { "top-level" }, { "all" } };
        public DeepSearchHelper(List<string> SrcFileList, string ProjectRoot, bool enabled)
        {
            Enabled = enabled;
            SourceFiles = new Dictionary<string, DeepSearchSourceFile>();

            SourceFileTypeIncludes = new int[Enum.GetNames(typeof(DeepSeachSourceFileType)).Length];
            SourceFileTypeTimes = new int[Enum.GetNames(typeof(DeepSeachSourceFileType)).Length];
            SourceFileTypeCounts = new int[Enum.GetNames(typeof(DeepSeachSourceFileType)).Length];
            LibFileTypeIncludes = new int[Enum.GetNames(typeof(DeepSearchLibraryFileType)).Length];
            LibFileTypeTimes = new int[Enum.GetNames(typeof(DeepSearchLibraryFileType)).Length];
            LibFileTypeCounts = new int[Enum.GetNames(typeof(DeepSearchLibraryFileType)).Length];

            // A duplicate path in SrcFileList makes Dictionary.Add throw ArgumentException, and
            // every file adds one to the count for its category.
            foreach (var item in SrcFileList)
            {
                SourceFiles.Add(item, new DeepSearchSourceFile(item, ProjectRoot));
                SourceFileTypeCounts[(int)SourceFiles[item].FileType]++;
            }
        }

        public void AddLibraryToLibList(SketchLibrary lib)
        {
            if (!Enabled) return;
            if (!LibraryFiles.ContainsKey(lib)) LibraryFiles.Add(lib, new Dictionary<string, DeepSearchLibraryFile>());
        }

        public void AddIncludesFoundToLibFile(SketchLibrary lib, string path, int includesFound, long ElapsedTicks)
        {
            if (!Enabled) return;
            // Ticks become whole milliseconds with truncation, e.g. 25,000 ticks is 2.5 ms and
            // becomes 2.
            int ElapsedMillis = (int)new TimeSpan(ElapsedTicks).TotalMilliseconds;
            // The first report for a directory creates its record and counts it once in
            // LibFileTypeCounts; later reports for that directory only add includes and time.
            if (!LibraryFiles[lib].ContainsKey(path))
            {
                LibraryFiles[lib].Add(path, new DeepSearchLibraryFile(lib, path));
                LibFileTypeCounts[(int)LibraryFiles[lib][path].FileType]++;
            }

            LibraryFiles[lib][path].IncludesFound += includesFound;
            // The per-file time keeps only the latest report, while LibFileTypeTimes adds every
            // report.
            LibraryFiles[lib][path].ElapsedMillis = ElapsedMillis;
            LibFileTypeIncludes[(int)LibraryFiles[lib][path].FileType] += includesFound;
            LibFileTypeTimes[(int)LibraryFiles[lib][path].FileType] += ElapsedMillis;
        }

        public void AddIncludesFoundToSketchFile(string SrcFile, int AddedIncludes, long ElapsedTicks)
        {
            if (!Enabled) return;
            int ElapsedMillis = (int)new TimeSpan(ElapsedTicks).TotalMilliseconds;

            // An unknown SrcFile throws KeyNotFoundException; the file's own totals and its
            // category totals both accumulate.
            SourceFiles[SrcFile].IncludesFound += AddedIncludes;
            SourceFileTypeIncludes[(int)SourceFiles[SrcFile].FileType] += AddedIncludes;
            SourceFiles[SrcFile].ElapsedMillis += ElapsedMillis;
            SourceFileTypeTimes[(int)SourceFiles[SrcFile].FileType] += ElapsedMillis;
        }

        /// <summary>
        /// Returns the widest category that yielded any include, checked from widest to narrowest.
        /// For example, includes only from ino and root files give "root". INOFile includes are
        /// never examined, so the fallback is "ino-code-only".
        /// </summary>
        public string GetMinimumDeepSearchSketchSetting()
        {
            string LibInSketch = "all";
            if (!Enabled) return LibInSketch;

            if (SourceFileTypeIncludes[(int)DeepSeachSourceFileType.OtherFile] > 0)
            {
                LibInSketch = "all";
            }
            else if (SourceFileTypeIncludes[(int)DeepSeachSourceFileType.SrcFile] > 0)
            {
                LibInSketch = "root-and-src";
            }
            else if (SourceFileTypeIncludes[(int)DeepSeachSourceFileType.RootFile] > 0)
            {
                LibInSketch = "root";
            }
            else // Assume ino right to default
            {
                LibInSketch = "ino-code-only";
            }
            return LibInSketch;
        }

        /// <summary>
        /// Adds the milliseconds spent on the categories the suggested setting would leave out,
        /// then converts to seconds rounded to two places. For example, under "root" with 1234 ms
        /// in src files and 566 ms in other files, this returns 1800 / 1000 = 1.8.
        /// </summary>
        public double GetTimeSavedChangingSketchSetting()
        {
            double retVal = 0;
            if (!Enabled) return retVal;

            if (SourceFileTypeIncludes[(int)DeepSeachSourceFileType.OtherFile] > 0)
            {
                retVal = 0;
            }
            else if (SourceFileTypeIncludes[(int)DeepSeachSourceFileType.SrcFile] > 0)
            {
                retVal += SourceFileTypeTimes[(int)DeepSeachSourceFileType.OtherFile];
            }
            else if (SourceFileTypeIncludes[(int)DeepSeachSourceFileType.RootFile] > 0)
            {
                retVal += SourceFileTypeTimes[(int)DeepSeachSourceFileType.OtherFile];
                retVal += SourceFileTypeTimes[(int)DeepSeachSourceFileType.SrcFile];
            }
            else
            {
                retVal += SourceFileTypeTimes[(int)DeepSeachSourceFileType.OtherFile];
                retVal += SourceFileTypeTimes[(int)DeepSeachSourceFileType.SrcFile];
                retVal += SourceFileTypeTimes[(int)DeepSeachSourceFileType.RootFile];
            }
            // Dividing by the float 1000.0f promotes it to double, so the result stays a double.
            if (retVal > 0) return Math.Round(retVal / 1000.0f, 2);
            else return retVal;
        }

        /// <summary>
        /// Uses the same category choice as GetTimeSavedChangingSketchSetting but adds file counts
        /// from the constructor instead of times.
        /// </summary>
        public double GetFilesSavedChangingSketchSetting()
        {
            double retVal = 0;
            if (!Enabled) return retVal;

            if (SourceFileTypeIncludes[(int)DeepSeachSourceFileType.OtherFile] > 0)
            {
                retVal = 0;
            }
            else if (SourceFileTypeIncludes[(int)DeepSeachSourceFileType.SrcFile] > 0)
            {
                retVal += SourceFileTypeCounts[(int)DeepSeachSourceFileType.OtherFile];
            }
            else if (SourceFileTypeIncludes[(int)DeepSeachSourceFileType.RootFile] > 0)
            {
                retVal += SourceFileTypeCounts[(int)DeepSeachSourceFileType.OtherFile];
                retVal += SourceFileTypeCounts[(int)DeepSeachSourceFileType.SrcFile];
            }
            else
            {
                retVal += SourceFileTypeCounts[(int)DeepSeachSourceFileType.OtherFile];
                retVal += SourceFileTypeCounts[(int)DeepSeachSourceFileType.SrcFile];
                retVal += SourceFileTypeCounts[(int)DeepSeachSourceFileType.RootFile];
            }

            return retVal;
        }


        /// <summary>
        /// The library counterpart of the sketch setting: "none" results when neither library
        /// category yielded an include.
        /// </summary>
        public string GetMinimumDeepSearchLibSetting()
        {
            string LibInLib = "all";
            if (!Enabled) return LibInLib;

            if (LibFileTypeIncludes[(int)DeepSearchLibraryFileType.OtherFile] > 0)
            {
                LibInLib = "all";
            }
            else if (LibFileTypeIncludes[(int)DeepSearchLibraryFileType.RootOrSrcFile] > 0)
            {
                LibInLib = "top-level";

            }
            else
            {
                LibInLib = "none";
            }
            return LibInLib;

        }

        /// <summary>
        /// Under "top-level" only other-file time is saved, and under "none" root-or-src time is
        /// added as well, returned in seconds as above.
        /// </summary>
        public double GetTimeSavedChangingLibSetting()
        {
            double retVal = 0;
            if (!Enabled) return retVal;

            if (LibFileTypeIncludes[(int)DeepSearchLibraryFileType.OtherFile] > 0)
            {
                retVal = 0;
            }
            else if (LibFileTypeIncludes[(int)DeepSearchLibraryFileType.RootOrSrcFile] > 0)
            {
                retVal += LibFileTypeTimes[(int)DeepSearchLibraryFileType.OtherFile];
            }
            else
            {
                retVal += LibFileTypeTimes[(int)DeepSearchLibraryFileType.OtherFile];
                retVal += LibFileTypeTimes[(int)DeepSearchLibraryFileType.RootOrSrcFile];
            }
            if (retVal > 0) return Math.Round(retVal / 1000.0f, 2);
            else return retVal;
        }

        /// <summary>
        /// Counts library directories recorded under each category, not individual source files,
        /// because records are keyed by cleaned directory.
        /// </summary>
        public double GetFilesSavedChangingLibSetting()
        {
            // retVal is an int and widens to double on return.
            int retVal = 0;
            if (!Enabled) return retVal;

            if (LibFileTypeIncludes[(int)DeepSearchLibraryFileType.OtherFile] > 0)
            {
                retVal = 0;
            }
            else if (LibFileTypeIncludes[(int)DeepSearchLibraryFileType.RootOrSrcFile] > 0)
            {
                retVal += LibFileTypeCounts[(int)DeepSearchLibraryFileType.OtherFile];
            }
            else
            {
                retVal += LibFileTypeCounts[(int)DeepSearchLibraryFileType.OtherFile];
                retVal += LibFileTypeCounts[(int)DeepSearchLibraryFileType.RootOrSrcFile];
            }
            return retVal;
        }
    }


    /// <summary>
    /// Holds per-file totals for one sketch source file together with its category relative to the
    /// project root.
    /// </summary>
    class DeepSearchSourceFile
    {
        public int IncludesFound;
        public string SourcePath;
        public DeepSeachSourceFileType FileType;
        public int ElapsedMillis;

        public DeepSearchSourceFile()
        {
        }
        /// <summary>
        /// The order of checks matters: a .ino extension (case-insensitive) wins even for a file in
        /// the root. A file directly in the root is RootFile. Any directory whose full path begins
        /// with the root path joined with "src" is SrcFile.
        /// </summary>
        public DeepSearchSourceFile(string SourceFilePath, string RootPath)
        {

            FileInfo FilePath = new FileInfo(SourceFilePath);
            DirectoryInfo ProjectRootDir = new DirectoryInfo(RootPath);
            IncludesFound = 0;
            SourcePath = SourceFilePath;
            if (FilePath.Extension.ToLower() == ".ino")
            {
                FileType = DeepSeachSourceFileType.INOFile;
            }
            else if (FilePath.Directory.FullName.ToString() == ProjectRootDir.FullName.ToString())
            {
                FileType = DeepSeachSourceFileType.RootFile;
            }
            else if (FilePath.Directory.FullName.ToString().StartsWith(Path.Combine(ProjectRootDir.FullName.ToString(), "src")))
            {
                FileType = DeepSeachSourceFileType.SrcFile;
            }
            else
            {
                FileType = DeepSeachSourceFileType.OtherFile;
            }
        }
    }

    /// <summary>
    /// The FileType here hides the inherited sketch-file FileType. Code holding a
    /// DeepSearchLibraryFile reads the library category, and the base field keeps its default.
    /// </summary>
    class DeepSearchLibraryFile : DeepSearchSourceFile
    {
        public DeepSearchLibraryFileType FileType;

        public DeepSearchLibraryFile()
        {
        }

        /// <summary>
        /// Returns the parent directory of whatever FileInfo accepts. If FileInfo throws, it falls
        /// back to DirectoryInfo's full path, and if that throws too, it returns the input
        /// unchanged.
        /// </summary>
        static string CleanPath(string path)
        {
            try
            {
                FileInfo fileInfo = new FileInfo(path);
                path = fileInfo.Directory.FullName;

            }
            catch
            {
                try
                {
                    DirectoryInfo directoryInfo = new DirectoryInfo(path);
                    path = directoryInfo.FullName;

                }
                catch
                {

                }
            }
            return path;

        }
        public DeepSearchLibraryFile(SketchLibrary lib, string SourceFilePath)
        {
            SourceFilePath = CleanPath(SourceFilePath);
            // Exact string comparison against the library folder or its src folder, so a directory
            // nested deeper inside src counts as OtherFile.
            if (lib.folder.FullName == SourceFilePath || lib.srcFolder.FullName == SourceFilePath)
            {
                FileType = DeepSearchLibraryFileType.RootOrSrcFile;
            }
            else
            {
                FileType = DeepSearchLibraryFileType.OtherFile;
            }
        }
    }

    class DeepSearchHelperTips
    {
        public DeepSearchTip LibInSketch;
        public DeepSearchTip LibInLib;

        public DeepSearchHelperTips()
        {
            LibInSketch = new DeepSearchTip();
            LibInLib = new DeepSearchTip();
        }
    }

    class DeepSearchTip
    {
        public DeepSearchTip()
        {
        }
    }
}
