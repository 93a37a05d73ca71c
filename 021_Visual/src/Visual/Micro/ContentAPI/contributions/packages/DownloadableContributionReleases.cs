/*
 * Pairs a name with its list of available version strings.
 */
using System.Collections.Generic;

namespace Visual.Micro.ContentAPI.contributions.packages
{
    public class DownloadableContributionReleases
    {
        public string name;
        public List<string> versions;
    }
}
