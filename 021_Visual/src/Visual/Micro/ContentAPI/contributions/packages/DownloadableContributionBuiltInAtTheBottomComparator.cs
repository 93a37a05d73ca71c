/*
 * Orders downloadable contributions so read-only ones sort after writable ones, while equal
 * read-only flags compare as equal.
 */
namespace Visual.Micro.ContentAPI.contributions.packages{
    public class DownloadableContributionBuiltInAtTheBottomComparator {

        public int compare(DownloadableContribution p1, DownloadableContribution p2) {

            if (p1.isReadOnly() == p2.isReadOnly()) {
                return 0;
            } else if (p1.isReadOnly())
                return 1;
            return -1;
        }
    }

}
