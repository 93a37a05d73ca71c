/*
 * Orders contributions so read-only ones sort after writable ones; two with the same read-only
 * state compare equal.
 */
namespace cc.arduino.contributions.packages {
    public class DownloadableContributionBuiltInAtTheBottomComparator {
        public int compare(DownloadableContribution p1, DownloadableContribution p2) {
            if (p1.isReadOnly() == p2.isReadOnly()) {
                return 0;
            }

            return p1.isReadOnly() ? 1 : -1;
        }
    }
}
