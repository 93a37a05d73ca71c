/*
 * Keeps sketch libraries keyed by each library's KeyName, one type sorted by key and one in a
 * plain dictionary, with add and merge helpers that skip or replace a repeated key instead of
 * letting the base Add throw. Add and the range adds keep the first library seen for a key,
 * AddOrReplace keeps the last, and the architecture-aware addIfNotExists swaps an entry only for
 * one that matches the platform exactly. The filters return new lists holding the same library
 * objects, so a change to a library, such as the "*" that filterByArchitecture appends, shows in
 * every list holding it.
 */
using System;
using System.Collections.Generic;
using System.IO;
using Visual.Micro.TorneZaAPI;

namespace Visual.Micro.TorneZaAPI
{
    /// <summary>
    /// Enumeration follows the sorted KeyName order, so getByName and the filters visit libraries
    /// in that order.
    /// </summary>
    public class SketchLibraryList : SortedList<string, SketchLibrary>
    {
        public SketchLibraryList(SketchLibraryList libs):base(libs) { }
        public SketchLibraryList():base() { }

        /// <summary>
        /// Removing first lets the base Add(key, value) succeed, since it throws on an existing
        /// key; the newest library for a KeyName wins.
        /// </summary>
        public void AddOrReplace (SketchLibrary lib)
        {
            if (ContainsKey(lib.KeyName)) Remove(lib.KeyName);
            this.Add(lib.KeyName, lib);
        }

        /// <summary>
        /// Unlike AddOrReplace, the library already stored under this KeyName is kept and lib is
        /// dropped.
        /// </summary>
        public void Add(SketchLibrary lib)
        {
            if (ContainsKey(lib.KeyName)) return;
            this.Add(lib.KeyName, lib);
        }

        /// <summary>
        /// Skips a KeyName already present, so later entries in libs are still added.
        /// </summary>
        public void AddRange(SketchLibraryList libs)
        {
            foreach (KeyValuePair<string, SketchLibrary> kvp in libs)
            {
                SketchLibrary l = kvp.Value;
                if (ContainsKey(l.KeyName)) continue;
                this.Add(l.KeyName, l);
            }
        }

        /// <summary>
        /// Names in Exceptlibs are skipped, and so are names already held here.
        /// </summary>
        public void AddRangeExcept(SketchLibraryList libs,SketchLibraryList Exceptlibs)
        {
            foreach (KeyValuePair<string, SketchLibrary> kvp in libs)
            {
                SketchLibrary l = kvp.Value;
                if (Exceptlibs.ContainsKey(l.KeyName)) continue;
                if (ContainsKey(l.KeyName)) continue;
                this.Add(l.KeyName, l);
            }
        }

        /// <summary>
        /// A linear scan that compares name with getName() or getCaption() using case-sensitive
        /// Equals; the key is not consulted, and null comes back when nothing matches.
        /// </summary>
        public SketchLibrary getByName(string name)
        {
            foreach (KeyValuePair<string, SketchLibrary> kvp in this)
            {
                SketchLibrary l = kvp.Value;
                if (l.getName().Equals(name) || l.getCaption().Equals(name)) return l;
            }
            return null;
        }

        /// <summary>
        /// An existing entry is replaced only when it does not support platform_architectures
        /// exactly and lib does; if both or neither match exactly, the stored library stays. A key
        /// not yet present is simply added.
        /// </summary>
        public void addIfNotExists(SketchLibrary lib, string[] platform_architectures)
        {
            if (ContainsKey(lib.KeyName))
            {
                SketchLibrary l = this[lib.KeyName];
                if (l.supportsArchitectureExact(platform_architectures)) return;
                if (!lib.supportsArchitectureExact(platform_architectures)) return;
                this.Remove(l.KeyName);
                
            }
            this.Add(lib);
        }

        public void addIfNotExists(SketchLibrary lib)
        {
            if (ContainsKey(lib.KeyName)) return;
            this.Add(lib);
        }

        /// <summary>
        /// Removal goes by each value's KeyName, which equals the key for entries added through
        /// these helpers.
        /// </summary>
        public void removeWhereExists(SketchLibraryList c)
        {
            foreach (KeyValuePair<string, SketchLibrary> kvp in c)
            {
                SketchLibrary l = kvp.Value;
                if (ContainsKey(l.KeyName)) this.Remove(l.KeyName);
            }
        }
        public void addAllIfNotExistsOrArchitecureMoreSpecific(SketchLibraryList c,string[] platform_architecures)
        {
            foreach (KeyValuePair<string, SketchLibrary> kvp in c)
            {
                SketchLibrary l = kvp.Value;
                addIfNotExists(l, platform_architecures);
            }
        }
        
        /// <summary>
        /// Libraries whose folder begins with the platform folder followed by \libraries are kept
        /// whatever their declared architectures; all others pass only if supportsArchitecture
        /// accepts reqArch.
        /// </summary>
        public SketchLibraryList filterByArchitecture(string[] reqArch, MCUTargetPlatform mcuplatform)
        {
            SketchLibraryList newlist = new SketchLibraryList();
            foreach (KeyValuePair<string, SketchLibrary> kvp in this)
            {
                SketchLibrary l = kvp.Value;
                // An exception while reading the folders is swallowed, and the library falls
                // through to the ordinary architecture test below.
                try
                {
                    if (l.folder.FullName.IndexOf(mcuplatform.getFolder().FullName + "\\libraries") == 0)
                    {
                        // The IndexOf guard means repeated filtering appends "*" at most once.
                        if (l.architectures.IndexOf("*") == -1) l.architectures.Add("*");
                        newlist.Add(l);
                        continue;
                    } 
                }
                catch (Exception e) { }
                if (l.supportsArchitecture(reqArch)) newlist.Add(l);
            }
            return newlist;
        }

        public  SketchLibraryList filterLibrariesInSubfolders (string[] subFolders)
        {
            SketchLibraryList newlist = new SketchLibraryList();
            foreach (string subFolder in subFolders)
            {
                foreach (KeyValuePair<string, SketchLibrary> kvp in this)
                {
                    SketchLibrary l = kvp.Value;
                    // A case-insensitive prefix test; because newlist.Add ignores a repeated
                    // KeyName, a library lying under several of subFolders appears once.
                    if (l.getFolder().FullName.ToLower().IndexOf(subFolder.ToLower()) == 0)  newlist.Add(l);
                }
            }
            return newlist;
        }

        public SketchLibraryList filterLibrariesInSubfolder(DirectoryInfo subFolder)
        {
            SketchLibraryList newlist = new SketchLibraryList();
            foreach (KeyValuePair<string, SketchLibrary> kvp in this)
            {
                SketchLibrary l = kvp.Value;
                if (l.getFolder().FullName.ToLower().IndexOf(subFolder.FullName.ToLower()) == 0) newlist.Add(l);
            }
            return newlist;
        }

    }

    /// <summary>
    /// Same helpers over a Dictionary, so order is not sorted and getByName returns whichever match
    /// the dictionary yields first.
    /// </summary>
    public class SketchLibraryListUnSorted : Dictionary<string, SketchLibrary>
    {
        public SketchLibraryListUnSorted(SketchLibraryList libs):base(libs) { }
        public SketchLibraryListUnSorted():base() { }

        public void AddOrReplace(SketchLibrary lib)
        {
            if (ContainsKey(lib.KeyName)) Remove(lib.KeyName);
            this.Add(lib.KeyName, lib);
        }

        public void Add(SketchLibrary lib)
        {
            if (ContainsKey(lib.KeyName)) return;
            this.Add(lib.KeyName, lib);
        }

        /// <summary>
        /// Skips a KeyName already present, so later entries in libs are still added.
        /// </summary>
        public void AddRange(SketchLibraryListUnSorted libs)
        {
            foreach (KeyValuePair<string, SketchLibrary> kvp in libs)
            {
                SketchLibrary l = kvp.Value;
                if (ContainsKey(l.KeyName)) continue;
                this.Add(l.KeyName, l);
            }
        }

        /// <summary>
        /// Names in Exceptlibs are skipped, and so are names already held here.
        /// </summary>
        public void AddRangeExcept(SketchLibraryListUnSorted libs, SketchLibraryListUnSorted Exceptlibs)
        {
            foreach (KeyValuePair<string, SketchLibrary> kvp in libs)
            {
                SketchLibrary l = kvp.Value;
                if (Exceptlibs.ContainsKey(l.KeyName)) continue;
                if (ContainsKey(l.KeyName)) continue;
                this.Add(l.KeyName, l);
            }
        }

        public SketchLibrary getByName(string name)
        {
            foreach (KeyValuePair<string, SketchLibrary> kvp in this)
            {
                SketchLibrary l = kvp.Value;
                if (l.getName().Equals(name) || l.getCaption().Equals(name)) return l;
            }
            return null;
        }

        public void addIfNotExists(SketchLibrary lib)
        {
            if (ContainsKey(lib.KeyName)) return;
            this.Add(lib);
        }

        public void removeWhereExists(SketchLibraryListUnSorted c)
        {
            foreach (KeyValuePair<string, SketchLibrary> kvp in c)
            {
                SketchLibrary l = kvp.Value;
                if (ContainsKey(l.KeyName)) this.Remove(l.KeyName);
            }
        }
        /// <summary>
        /// Keeps the first library per KeyName; unlike the sorted list, no architecture check is
        /// made.
        /// </summary>
        public void addAllIfNotExists(SketchLibraryListUnSorted c) {
            foreach (KeyValuePair<string, SketchLibrary> kvp in c)
            {
                SketchLibrary l = kvp.Value;
                addIfNotExists(l);
            }
        }
        
    }
}
