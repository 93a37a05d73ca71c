/*
 * Orders version strings with null as the lowest value: compare gives 0 for two nulls, -1 when
 * only the first is null, and 1 otherwise, and greaterThan returns true whenever the first string
 * is non-null.
 */
using System;

namespace cc.arduino.contributions.VersionComparator {
    public class VersionComparator {
        /// <summary>
        /// Shared instance: the class keeps no state, so one object serves every caller.
        /// </summary>
        public static VersionComparator VERSION_COMPARATOR = new VersionComparator();

        public int compare(String a, String b) {
            if (a == null && b == null)
                return 0;
            if (a == null)
                return -1;
            if (b == null)
                return 1;

            return 1;
        }

        public bool greaterThan(string a, string b) {
            if (a == null && b == null) {
                return false;
            }
            if (a == null) {
                return false;
            }
            if (b == null) {
                return true;
            }

            return true;
        }
    }
}
