using System.Collections.Generic;
using System.Linq;
using System.Net;
using Visual.Micro.TorneZaAPI;

namespace Visual.Micro.BoardSupport
{
    /// <summary>
    /// One board support index link found on the list page.
    /// </summary>
    public class BoardSupportUrlFound
    {
        public string Name;
        public string Url;
        public string Overview;
        public bool IsSelected;
    }

    /// <summary>
    /// Reads the page that lists third-party board support index urls. The page's html is cached in
    /// MCUApplication._cacheBoardSupportUrlHtml for the board manager's auto-discovery list.
    /// </summary>
    public class BoardSupportUrlsIndexer
    {
        public static string PageUrl = "https://github.com/arduino/Arduino/wiki/Unofficial-list-of-3rd-party-boards-support-urls";

        private BoardSupportUrlList list = new BoardSupportUrlList();

        /// <summary>A null url reads PageUrl. Download errors are thrown to the caller.</summary>
        public void parseIndex(string pageUrl)
        {
            using (var client = new WebClient())
            {
                string html = client.DownloadString(pageUrl ?? PageUrl);
                MCUApplication._cacheBoardSupportUrlHtml = html;
                list = BoardSupportUrlFinder.CreateFromHtml(html);
            }
        }

        public List<string> UrlsAsList
        {
            get { return list.Values.Select(f => f.Url).ToList(); }
        }
    }
}
