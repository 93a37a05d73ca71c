/*
 * Orders version strings only by nullness, through one shared static instance: two nulls compare
 * equal, a null sorts below a non-null value, and greaterThan is false whenever the first argument
 * is null and true when only the second is.
 */
namespace Visual.Micro.ContentAPI.contributions.VersionComparator
{
    public class VersionComparator
    {
        public static VersionComparator VERSION_COMPARATOR = new VersionComparator();

        public int compare(string a, string b)
        {
            if (a == null && b == null)
                return 0;

            if (a == null)
                return -1;

            if (b == null)
                return 1;

            return 1;
        }

        public bool greaterThan(string a, string b)
        {
            if (a == null && b == null)
            {
                return false;
            }

            if (a == null)
            {
                return false;
            }

            if (b == null)
            {
                return true;
            }

            return true;
        }
    }
}
