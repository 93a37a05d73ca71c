using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Visual.Micro.TorneZaAPI;

namespace Visual.Micro.IntellisenseHelper
{
    public class CoreIntellisenseInfo
    {
        public void Parse()
        {

            CLangStandardParse();
            CppLangStandardParse();
        }

        public string CLangStandard { get; set; }
        /// <summary>
        /// The -std flags win. Otherwise the predefined macro values in the definitions are
        /// checked, and gnu11 is used when nothing matches. Both strings must be non-null.
        /// </summary>
        public void CLangStandardParse()
        {
            //Default to gnu11
            string CurrentCStandard = "gnu11";
            string RawCppPreprocessorDefinitions = CppPreprocessorDefinitions;
            string ArgsString = CBuildCommandArgs;
            if (ArgsString.Contains("-std=c99")) CurrentCStandard = "c99";
            else if (ArgsString.Contains("-std=gnu99")) CurrentCStandard = "gnu99";

            else if (RawCppPreprocessorDefinitions.Contains("199409L")) CurrentCStandard = "c99";
            else if (RawCppPreprocessorDefinitions.Contains("199901L")) CurrentCStandard = "gnu99";
            else if (RawCppPreprocessorDefinitions.Contains("201112L")) CurrentCStandard = "gnu11";

            CLangStandard = CurrentCStandard;
        }

        public string CppLangStandard { get; set; }
        private void CppLangStandardParse()
        {
            CppLangStandard = CalculateCPPStandard();
        }

        /// <summary>
        /// Tries the g++ -std flag first, then the __cplusplus entry among the ';'-separated
        /// definitions, then any matching value anywhere in the definitions. If nothing is found,
        /// or the result is gnu++14, it returns gnu++1y.
        /// </summary>
        public string CalculateCPPStandard()
        {
            string RawCppPreprocessorDefinitions = CppPreprocessorDefinitions;
            string ArgsString = CppBuildCommandArgs;
            string CurrentCPPStandard = "";
            //Most important line: "Compilers must only set one of these values for any given compilation unit. 
            //A given source file must be compiled in one mode or another. Changing the C++ mode between files is wrong."
            //https://docs.microsoft.com/en-us/cpp/build/reference/std-specify-language-standard-version?view=vs-2017
            //https://docs.microsoft.com/en-us/cpp/build/reference/permissive-standards-conformance?view=vs-2017
            //https://docs.microsoft.com/en-us/cpp/build/reference/zc-cplusplus?view=vs-2017
            //  /std : C++14 Standard: ISO / IEC 14882 : 2014  -ignores __cplusplus macro 
            //  /std : C++17 Standard: ISO / IEC 14882 : 2017 (experimental)
            //  Permissive mode enabled by default: https://docs.microsoft.com/en-us/cpp/build/reference/permissive-standards-conformance?view=vs-2017#remarks
            //  Without /Zc: cplusplus flag Sets __cplusplus to 199711L.
            //  With /Zc: cplusplus Enables correct __cplusplus definition.
            //  Outside of object-oriented programming, the C++ 14 and C++17 standards are identical, 
            //  but those interested in highly optimized libraries and byte-sensitive applications should research the standards in detail.

            //Search the build common string
            //https://stackoverflow.com/questions/18138635/c11-should-i-use-std-c11-or-std-c0x/18138650#18138650
            //https://www.geeksforgeeks.org/how-to-enable-c11-in-gcc-compiler/
            if (ArgsString.Contains("-std=gnu++14")) CurrentCPPStandard = "gnu++1y";
            else if (ArgsString.Contains("-std=gnu++11")) CurrentCPPStandard = "gnu++11";
            else if (ArgsString.Contains("-std=gnu++2a")) CurrentCPPStandard = "c++2a";
            else if (ArgsString.Contains("-std=gnu++17")) CurrentCPPStandard = "c++17";

            else if (ArgsString.Contains("-std=gnu++98")) CurrentCPPStandard = "gnu++98";
            else if (ArgsString.Contains("-std=gnu++20")) CurrentCPPStandard = "gnu++20";
            else if (ArgsString.Contains("-std=c++11")) CurrentCPPStandard = "c++11";
            else if (ArgsString.Contains("-std=c++2a")) CurrentCPPStandard = "c++2a";


            if (CurrentCPPStandard == "")
            {
                //Compiler is telling us nothing, guess instead
                //std is the same thing as c++ stadard.. they are different standards organizations memembers but adhere to same standard
                string CPP_Prefix = "c"; //Compiler
                if (RawCppPreprocessorDefinitions.Contains("_GNU_SOURCE")) CPP_Prefix = "gnu";
                List<string> SplitCPPDefinitions = RawCppPreprocessorDefinitions.Split(';').ToList();
                // The trailing space in the search text matches the "__cplusplus value" form and
                // skips names that only start with __cplusplus.
                string CPPPreProcessorcplusplusDefinition = SplitCPPDefinitions.Find(x => x.Contains("__cplusplus "));
                if (!string.IsNullOrEmpty(CPPPreProcessorcplusplusDefinition))
                {
                    if (CPPPreProcessorcplusplusDefinition.Contains("201703L")) CurrentCPPStandard = "c++17";
                    else if (CPPPreProcessorcplusplusDefinition.Contains("201402L")) CurrentCPPStandard = CPP_Prefix + "++14";
                    else if (CPPPreProcessorcplusplusDefinition.Contains("201103L")) CurrentCPPStandard = CPP_Prefix + "++11";
                    else if (CPPPreProcessorcplusplusDefinition.Contains("199711L")) CurrentCPPStandard = CPP_Prefix + "++98";
                    else if (CPPPreProcessorcplusplusDefinition.Contains("201709L") || CPPPreProcessorcplusplusDefinition.Contains("202002L") || CPPPreProcessorcplusplusDefinition.Contains("202100L")) CurrentCPPStandard = "c++2a";

                }
            }


            // This search covers the whole definitions text, so a matching number in any macro can
            // decide the result.
            if (CurrentCPPStandard == "")
            {
                //We didnt find it in the build common string... so guess! this is pretty much 2018 standard library code at this point
                //major rebuild of standard library coming through 2017-2018, current std c++=11
                string CPP_Prefix = "c"; //Compiler
                if (RawCppPreprocessorDefinitions.Contains("_GNU_SOURCE")) CPP_Prefix = "gnu";
                if (RawCppPreprocessorDefinitions.Contains("201703L")) CurrentCPPStandard = "c++17";
                else if (RawCppPreprocessorDefinitions.Contains("201402L")) CurrentCPPStandard = CPP_Prefix + "++14";
                else if (RawCppPreprocessorDefinitions.Contains("201103L")) CurrentCPPStandard = CPP_Prefix + "++11";
                else if (RawCppPreprocessorDefinitions.Contains("199711L")) CurrentCPPStandard = CPP_Prefix + "++98";
                else if (RawCppPreprocessorDefinitions.Contains("201709L")) CurrentCPPStandard = "c++2a";


            }
            // gnu++14 is mapped to gnu++1y, which is also the fallback, so callers never receive
            // gnu++14.
            if (CurrentCPPStandard == "" || CurrentCPPStandard == "gnu++14")
                CurrentCPPStandard = "gnu++1y";

            return CurrentCPPStandard;
        }
        public string IncludePaths { get; set; }
        public string CBuildCommandArgs { get; set; }
        public string CBuildCompilerExe { get; set; }
        public string CppBuildCommandArgs { get; set; }
        public string CppBuildCompilerExe { get; set; }
        public string CppPreprocessorDefinitions { get; set; }
    }


    /// <summary>
    /// Caches info per folder and drops an entry when a .bat file in that folder is deleted. The
    /// watcher dictionary is not concurrent, while the cache is.
    /// </summary>
    public static class CoreIntellisenseCacheHelper
    {
        static ConcurrentDictionary<string, CoreIntellisenseInfo> CachedInfoList = new ConcurrentDictionary<string, CoreIntellisenseInfo>();
        static Dictionary<string, FileSystemWatcher> FolderWatcherList = new Dictionary<string, FileSystemWatcher>();

        public static void CacheAdd(string folderPath, CoreIntellisenseInfo info)
        {
            // Removing first makes the TryAdd below act as a replace, but this is not atomic
            // across threads.
            CacheRemove(folderPath);
            FolderWatcherCreateIfRequired(folderPath);
            CachedInfoList.TryAdd(folderPath, info);
        }

        public static CoreIntellisenseInfo CacheGet(string folderPath)
        {

            // Checking then indexing is two steps, so a removal from the watcher thread in between
            // can make the indexer throw.
            if (CachedInfoList.ContainsKey(folderPath))
                return CachedInfoList[folderPath];
            else
                return null;


        }

        public static void CacheRemove(string folderPath)
        {
            if (CachedInfoList.ContainsKey(folderPath))
            {
                CoreIntellisenseInfo outCoreIntellisenseInfo;
                CachedInfoList.TryRemove(folderPath, out outCoreIntellisenseInfo);
            }
        }
        static void FolderWatcherCreateIfRequired(string folderPath)
        {
            // A folder gets at most one watcher, and watchers are kept even after their cache
            // entry is removed.
            if (FolderWatcherList.ContainsKey(folderPath)) return;


            FileSystemWatcher watcher = new FileSystemWatcher();
            watcher.Path = folderPath;
            watcher.NotifyFilter = NotifyFilters.FileName | NotifyFilters.DirectoryName | NotifyFilters.Attributes | NotifyFilters.LastWrite | NotifyFilters.LastAccess;
            // Only deletions of .bat files in this folder raise an event, because the filter and
            // the Deleted handler are the only ones set.
            watcher.Filter = "*.bat";
            watcher.Deleted += OnDirectoryChanged;


            watcher.EnableRaisingEvents = true;
            FolderWatcherList.Add(folderPath, watcher);

        }

        private static void OnDirectoryChanged(object sender, FileSystemEventArgs e)
        {
            // The cache key is the deleted file's folder, so it must match the string given to
            // CacheAdd exactly, including case and trailing separator.
            string strFileName = Path.GetDirectoryName(e.FullPath);
            CacheRemove(strFileName);


        }


    }
}
