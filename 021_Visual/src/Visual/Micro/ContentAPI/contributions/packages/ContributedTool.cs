/*
 * Models one tool from a package index, deserialized with Newtonsoft.Json, as a name, a version
 * and a list of host-specific downloads. VersionParsed turns the version into a three-part dotted
 * form. getDownloadableContribution picks the host entry with the highest compatibility rank.
 */
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using Visual.Micro.Processing.Sketch.JsonHelpers;

namespace Visual.Micro.ContentAPI.contributions.packages
{
    public class ContributedTool
    {
        public String Name;
        public String Version;

        /// <summary>
        /// The SingleOrArrayConverter attribute controls how Systems is read from JSON.
        /// </summary>
        [JsonConverter(typeof(SingleOrArrayConverter<HostDependentDownloadableContribution>))]
        public List<HostDependentDownloadableContribution> Systems;

        /// <summary>
        /// Cuts the version at its first hyphen only when the hyphen is at index 2 or later, then
        /// pads it to three dotted parts. For example, "1.2-beta" becomes "1.2" and then "1.2.0",
        /// and "5" becomes "5.0.0". Version must not be null, because IndexOf runs outside the try.
        /// </summary>
        public String VersionParsed
        {
            get
            {
                String vers = Version;
                if (vers.IndexOf("-") > 1)
                    vers = vers.Substring(0, vers.IndexOf("-"));
                try
                {
                    String[] parts = vers.Split('.');
                    if (parts.Length == 1) vers += ".0.0"; else if (parts.Length == 2) vers += ".0";
                }
                catch { };

                return vers;
            }
        }

        public DownloadableContribution getDownloadableContribution()
        {
            if (Systems == null) return null;

            // Because best starts at 0, only entries with a positive rank can win. On a tie the
            // earlier entry is kept, and null is returned when no entry ranks above 0.
            int best = 0;
            DownloadableContribution result = null;
            foreach (var system in Systems)
            {
                int rank = system.getCompatibilityRank();
                if (rank > best)
                {
                    best = rank;
                    result = system;
                }
            }
            return result;
        }

        public override String ToString() => toString();
        public String toString()
        {
            String res = "Tool name : " + Name + " " + Version + "\n";
            // Unlike getDownloadableContribution, this loop needs Systems to be non-null. A "*"
            // marks each entry whose isCompatible is true.
            foreach (HostDependentDownloadableContribution sys in Systems)
            {
                res += "     sys";
                res += sys.isCompatible() ? "*" : " ";
                res += " : " + sys + "\n";
            }   
            return res;
        }
    }
}
