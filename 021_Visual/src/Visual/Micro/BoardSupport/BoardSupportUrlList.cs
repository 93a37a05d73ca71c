/*
 * Builds a sorted, name-keyed list of board-support index URLs from a web page. Find downloads the
 * page as a string and passes it to CreateFromHtml, which parses it with HtmlAgilityPack. The
 * parsed list starts with one preselected built-in entry, then adds one entry for each list item
 * whose first paragraph link contains "index.json". A failure during download or parsing in Find
 * returns an empty list instead of throwing.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;

using HtmlAgilityPack;

namespace Visual.Micro.BoardSupport
{
    /// <summary>
    /// Keys are display names and must be unique, because SortedList.Add throws on a duplicate key;
    /// CreateFromHtml handles that case.
    /// </summary>
    public class BoardSupportUrlList : SortedList<string, BoardSupportUrlFound>
    {
    }

    public class BoardSupportUrlFinder
    {
        static public BoardSupportUrlList Find(string page_url)
        {
            try {
                string sHtml = new WebClient().DownloadString(page_url);
                return CreateFromHtml(sHtml);
            } catch {
            }
            return new BoardSupportUrlList();
        }

        /// <summary>
        /// Skipped or failing list items are dropped one by one, so a single malformed item does
        /// not lose the others.
        /// </summary>
        internal  static BoardSupportUrlList CreateFromHtml(string sHtml)
        {
             HtmlAgilityPack.HtmlDocument html = new HtmlAgilityPack.HtmlDocument();
             html.LoadHtml(sHtml);

            BoardSupportUrlList lst = new BoardSupportUrlList();

            // add builtin teensy
            const string teensyUrl = "https://www.pjrc.com/teensy/package_teensy_index.json";
            BoardSupportUrlFound teensy = new BoardSupportUrlFound();
            teensy.Url = teensyUrl;
            teensy.Name = " Teensy Boards";
            teensy.Overview = "Teensy built in index. Boards from https://www.pjrc.com";
            teensy.IsSelected = true;
            // The built-in entry is inserted before any scraped item, so a scraped item with the
            // same name falls back to a suffixed key.
            lst.Add(teensy.Name, teensy);

            HtmlNode doc = html.DocumentNode;
            // Descendants matches list items at any depth, not only top-level ones.
            IEnumerable<HtmlNode> divs = doc.Descendants("li");
            int i = 0;
            foreach (HtmlNode li in divs)
            {
                try
                {
                    // The counter is incremented before the checks, so it counts every list item,
                    // including skipped ones, and gives each item a distinct suffix.
                    i++;
                    // ChildNodes["p"] returns the first direct child named p, or null when there
                    // is none.
                    HtmlNode p =  li.ChildNodes["p"];
                    if (p == null)
                    {
                        continue;
                    }

                    HtmlNode a = p.ChildNodes["a"];
                    if (a == null)
                    {
                        continue;
                    }
                    string url = a.GetAttributeValue("href", "");
                    if (url.IndexOf("index.json") == -1) {
                        continue;
                    }
                    BoardSupportUrlFound found = new BoardSupportUrlFound();
                    // Starred emphasis headings become bold: "<p>*<em>Foo *</em>: bar" becomes
                    // "<p><strong>Foo</strong>: bar".
                    found.Overview = li.InnerHtml.Replace("<p>*<em>", "<p><strong>").Replace(" *</em>:", "</strong>: ");
                    // Asterisks are trimmed first and whitespace after, so "*Foo*" gives "Foo"; an
                    // empty result falls back to the placeholder name.
                    found.Name = p.FirstChild.InnerText.Trim(new char[] { '*' }).Trim();
                    if (String.IsNullOrEmpty(found.Name)) found.Name = "zzNotSet";

                    try
                    {
                        // On a duplicate name, Add throws and the entry is retried with the item
                        // counter appended, so a second "Foo" found at the fifth list item is
                        // stored as "Foo5".
                        lst.Add(found.Name, found);
                    } catch
                    {
                        lst.Add(found.Name+i.ToString(), found);
                    }

                    // Url is set after insertion, but the list holds this same object, so the
                    // stored entry still receives it.
                    found.Url = url;
                }catch {
                }
            }

             return lst;
        }
    }

}
