/*
 * Holds SketchLibrary entries and adds name-based lookup, duplicate-free adding, sorting, and
 * architecture and folder filters. The filters build and return new lists and leave this list
 * unchanged. Name matching uses exact, case-sensitive equality everywhere except sort.
 */
using System;
using System.Collections.Generic;
using System.IO;
namespace processing.app {
    public class SketchLibraryList : List<SketchLibrary> {
        public SketchLibraryList(SketchLibraryList libs) : base(libs) { }
        public SketchLibraryList() : base() { }
        /// <summary>
        /// Returns the first library in list order whose name or caption equals the given string
        /// exactly, or null if none does.
        /// </summary>
        public SketchLibrary getByName(string name) {
            foreach (var lib in this)
                if (lib.getName().Equals(name) || lib.getCaption().Equals(name))
                    return lib;
            return null;
        }
        /// <summary>
        /// Checks only the new library's name, but because getByName also matches captions, a
        /// library whose name equals an existing caption is skipped too.
        /// </summary>
        public void addIfNotExists(SketchLibrary lib) {
            var exist = getByName(lib.getName());
            if (exist != null) return;
            Add(lib);
        }
        public void addAllIfNotExists(List<SketchLibrary> c) {
            foreach (SketchLibrary lib in c) addIfNotExists(lib);
        }
        /// <summary>
        /// Sorts in place by name, ordinal and case-insensitive.
        /// </summary>
        public void sort() {
            this.Sort((x, y) => StringComparer.OrdinalIgnoreCase.Compare(x.getName(), y.getName()));
        }
        /// <summary>
        /// Unlike getByName, this ignores captions and returns the first exact name match that
        /// supports the architecture, or null.
        /// </summary>
        public SketchLibrary search(string name, string arch) {
            foreach (SketchLibrary lib in this) {
                if (!lib.getName().Equals(name))
                    continue;
                if (!lib.supportsArchitecture(arch))
                    continue;

                return lib;
            }
            return null;
        }
        public SketchLibraryList filterByArchitecture(string reqArch) {
            var filteredLibs = new SketchLibraryList();
            foreach (SketchLibrary lib in this) {
                if (lib.supportsArchitecture(reqArch))
                    filteredLibs.Add(lib); 
            }
            return filteredLibs;
        }
        public SketchLibraryList filterLibrariesInSubfolder(DirectoryInfo subFolder) {
            var filteredLibs = new SketchLibraryList();
            foreach (SketchLibrary lib in this) {
                // Keeps a library when its lowercased folder path starts with the lowercased
                // subfolder path, e.g. C:\Libs\Servo under c:\libs.
                if (lib.getFolder().FullName.ToLower().IndexOf(subFolder.FullName.ToLower()) == 0)
                    filteredLibs.Add(lib);
            }
            return filteredLibs;
        }
    }
}
