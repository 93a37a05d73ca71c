/*
 * Base for a group of releases: the shared name and its version strings.
 */
using System.Collections.Generic;
using Newtonsoft.Json;
using processing.app;

namespace cc.arduino.contributions.packages
{
    public class DownloadableContributionReleases
    {
        public string name;

        public List<string> versions;
    }
}
