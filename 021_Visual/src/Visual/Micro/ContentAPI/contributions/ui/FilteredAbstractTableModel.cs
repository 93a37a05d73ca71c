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
        /// Throws ArgumentException when two contributions share a parsed version. The list is
        /// sorted by version number, so its last element, the one with the highest version, is
        /// returned, or null when the list is empty.
        /// </summary>
        protected static DownloadableContribution getLatestOf(List<DownloadableContribution> contribs)
        {
            SortedList<string, DownloadableContribution> list = new SortedList<string, DownloadableContribution>(
                Comparer<string>.Create((a, b) => VersionHelper.valueOf(a).CompareTo(VersionHelper.valueOf(b))));
            foreach (DownloadableContribution a in contribs)
            {
                list.Add(a.getParsedVersion(), a);
            }
            if (contribs.Count == 0)
            {
                return null;
            }
            return list.Values[list.Count - 1];
        }
    }
}
