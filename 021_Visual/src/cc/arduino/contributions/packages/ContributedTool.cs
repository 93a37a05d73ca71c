/*
 * A tool from the package index with one download entry per host system.
 * getDownloadableContribution returns the first entry in Systems order whose isCompatible is true,
 * or null when there is none. toString prints every entry, with '*' marking the compatible ones.
 */
using System.Collections.Generic;
using Newtonsoft.Json;
using Visual.Micro.Processing.Sketch.JsonHelpers;

namespace cc.arduino.contributions.packages
{
    public class ContributedTool
    {
        public string Name;

        public string Version;

        [JsonConverter(typeof(SingleOrArrayConverter<HostDependentDownloadableContribution>))]
        public List<HostDependentDownloadableContribution> Systems;

        /// <summary>
        /// Systems must be non-null, since iterating a null list throws NullReferenceException.
        /// </summary>
        public DownloadableContribution getDownloadableContribution()
        {
            foreach (HostDependentDownloadableContribution downloadable in Systems)
            {
                if (downloadable.isCompatible())
                    return downloadable;
            }

            return null;
        }

        public string toString()
        {
            string buff = "Tool name : " + Name + " " + Version + "\n";
            foreach (HostDependentDownloadableContribution downloadable in Systems)
            {
                buff += "     sys";
                buff += downloadable.isCompatible() ? "*" : " ";
                buff = buff + " : " + downloadable + "\n";
            }

            return buff;
        }
    }
}
