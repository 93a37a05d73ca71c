/*
 * A list of downloadable contributions that also carries a public, replaceable keyword filter
 * array.
 */
using System.Collections.Generic;


namespace Visual.Micro.ContentAPI.contributions.packages{
	public class DownloadableUIIndexTableModelBase : List<DownloadableContribution>{
		public string[] UIKeywordFilter = { "" };
		public DownloadableUIIndexTableModelBase() {
        }
	}
}
