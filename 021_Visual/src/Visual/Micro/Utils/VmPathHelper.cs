/*
 * Compares path lists and rewrites absolute paths as paths relative to a base directory. The list
 * overloads of MakeRelativePaths call MakeRelativePath, which uses Uri.MakeRelativeUri, and fall
 * back to the input path when it returns an empty string.
 */
using System;
using System.Collections.Generic;
using System.IO;

namespace Visual.Micro.Utils
{
    public class VmPathHelper
    {
        public static bool ArePathListsTheSame(List<string> l1, List<string> l2)
        {
            if (l1.Count != l2.Count)
                return false;

            // Order is ignored and duplicates are not counted, so ["a","a"] and ["a","b"] compare
            // as the same.
            foreach (string s in l1)
            {
                if (!l2.Contains(s))
                    return false;
            }
            return true;
        }

        public static List<string> MakeRelativePaths(string fromPath, List<string> toPaths)
        {
            return MakeRelativePaths(fromPath, toPaths, null);
        }

        public static List<string> MakeRelativePaths(string fromPath, List<string> toPaths, string rootPrefix)
        {
            // The trailing backslash makes Uri treat fromPath as a directory; otherwise its last
            // segment would be dropped from the base.
            if (!fromPath.EndsWith("\\"))
                fromPath += "\\";

            List<string> ret = new List<string>();

            foreach (string path in toPaths)
            {
                try
                {
                    string rPath = MakeRelativePath(fromPath, String.IsNullOrEmpty(rootPrefix) ? path : path.Replace(rootPrefix, fromPath));
                    if (string.IsNullOrEmpty(rPath))
                        rPath = path;
                    if (!String.IsNullOrEmpty(rootPrefix) && rPath != path)
                    {
                        if (!String.IsNullOrEmpty(rPath) && !(Path.IsPathRooted(rPath)))
                        {
                            rPath = rootPrefix + rPath;
                        }
                    }
                    // A path that throws in MakeRelativePath is skipped, so the result can be
                    // shorter than toPaths.
                    ret.Add(rPath);

                }
                catch (Exception)
                {
                }
            }

            return ret;
        }

        public static string MakeRelativePath(string fromPath, string toPath)
        {
            if (string.IsNullOrEmpty(fromPath)) throw new ArgumentNullException("fromPath");
            if (string.IsNullOrEmpty(toPath)) throw new ArgumentNullException("toPath");

            if (toPath.StartsWith(@"\\"))
                return "";

            toPath = toPath.Replace(@"\\", @"\");

            Uri fromUri = new Uri(fromPath);
            // A rooted path written with '\' (\usr\share on Mono) is no Uri; with the system's own
            // separator it is, as it always is on Windows.
            Uri toUri = new Uri(toPath.Replace('\\', Path.DirectorySeparatorChar));

            Uri relativeUri = fromUri.MakeRelativeUri(toUri);
            string relativePath = Uri.UnescapeDataString(relativeUri.ToString());

            if (relativePath.StartsWith(@"file://"))
            {
                return "";
            }

            return relativePath.Replace('/', Path.DirectorySeparatorChar);
        }
    }
}
