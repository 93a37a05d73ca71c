/*
 * Holds a library's name, maintainer and version, and formats them as "Name Version (Maintainer)"
 * for display.
 */
using System;

namespace Visual.Micro.ContentAPI.contributions.libraries {
    public class ContributedLibraryReference {

        public String Name;
        public String Maintainer;
        public String Version;

        public string toString() {
            return Name + " " + Version + " (" + Maintainer + ")";
        }
    }
}
