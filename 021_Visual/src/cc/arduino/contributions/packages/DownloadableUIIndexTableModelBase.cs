/*
 * Holds a list of downloadable contributions plus the UI keyword filter terms.
 */
using System.Collections.Generic;

namespace cc.arduino.contributions.packages
{
    public class DownloadableUIIndexTableModelBase : List<DownloadableContribution>
    {
        public string[] UIKeywordFilter = new string[] { "" };
    }
}
