namespace Visual.Micro.ContentAPI.contributions.ui
{
    using Visual.Micro.ContentAPI.contributions.packages;
    using System;
    using System.Collections.Generic;

    public class FilteredAbstractTableModel <T>
    {


        public void updateIndexFilter(string[] filters, Predicate<T> additionalFilters)
        {
        }
        /// <summary>
        /// Throws ArgumentException when two contributions share a parsed version. The sorted list
        /// is never used: the last element of the input order is returned, or null when the list is
        /// empty.
        /// </summary>
        protected static DownloadableContribution getLatestOf(List<DownloadableContribution> contribs)
        {
            SortedList<string, DownloadableContribution> list = new SortedList<string, DownloadableContribution>();
            foreach (DownloadableContribution a in contribs)
            {
                list.Add(a.getParsedVersion(), a);
            }
            if (contribs.Count == 0)
            {
                return null;
            }
            return contribs[contribs.Count - 1];
        }
    }
}
