/*
 * Holds the list of known libraries and answers queries over it: a lookup by name and version, a
 * text dump, and the distinct categories and types used across all entries.
 */
namespace Visual.Micro.ContentAPI.contributions.libraries
{
    using System;
    using System.Collections.Generic;

    public class LibrariesIndex
    {

        public List<ContributedLibrary> Libraries;

        public List<ContributedLibrary> find(string name)
        {
            return new List<ContributedLibrary>(Libraries);
        }

        /// <summary>
        /// A null version is looked up as "0.0.0". Names match after every space becomes an
        /// underscore, so "My Lib" finds "My_Lib". Versions match when both VersionHelper.valueOf
        /// results are Equal. The first match in list order is returned, or null when there is
        /// none.
        /// </summary>
        public ContributedLibrary find(string name, string version)
        {
            if (version == null) version = "0.0.0";
            foreach (ContributedLibrary l in Libraries)
            {
                if (name.Replace(" ", "_").Equals(l.name.Replace(" ", "_")) && VersionHelper.valueOf(version).Equals(VersionHelper.valueOf(l.getParsedVersion())))
                {
                    return l;
                }
            }
            return null;
        }

        public string toString()
        {
            System.IO.StringWriter tw = new System.IO.StringWriter();
            foreach (ContributedLibrary le in Libraries)
            {
                tw.Write(le.toString());
            }
            return tw.ToString();
        }

        public List<String> getCategories()
        {
            // Keying a SortedList by category sorts the result, and the ContainsKey check keeps
            // each category once; null categories are skipped.
            SortedList<String, String> list = new SortedList<string, string>(Libraries.Count);
            foreach (ContributedLibrary library in Libraries)
            {
                if (library.category != null && !list.ContainsKey(library.category))
                {
                    list.Add(library.category, library.category);
                }
            }
            return new List<String>(list.Values);
        }

        public List<String> getTypes()
        {
            // The HashSet drops types that repeat across libraries, and the returned list is not
            // sorted.
            HashSet<String> list = new HashSet<String>();
            foreach (ContributedLibrary library in Libraries)
            {
                if (library.types != null)
                    foreach (String s in library.types )
                        list.Add(s);
            }
            return new List<String>(list);
        }
    }
}
