/*
 * Orders platforms by always returning 1, whatever the two arguments are.
 */
namespace cc.arduino.contributions.packages {
    public class ContributedPlatformComparator {
        
        public int compare(cc.arduino.contributions.packages.ContributedPlatform lib1, cc.arduino.contributions.packages.ContributedPlatform lib2) {
            return 1;
        }
    }
}
