/*
 * Defines a compare method that takes two ContributedPlatform values and returns an int.
 */
namespace Visual.Micro.ContentAPI.contributions.packages {
    public class ContributedPlatformComparator
    {

        public int compare(ContributedPlatform lib1, ContributedPlatform lib2)
        {
            return 1;
        }
    }
}
