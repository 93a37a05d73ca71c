/*
 * Holds one library entry, read from an index or from library.properties, on top of the download
 * and install state it inherits, and renders it as text and HTML for the manager UI. Authors
 * splits the author field on commas once and caches the parts, and getCleanAuthor and
 * AuthorForUISmall read that cache. asFilterString builds a lower-cased search string on its first
 * call and keeps it, so later field changes do not reach it. Architecture checks look in the
 * architectures list, where "*" matches anything except in supportsArchitectureExact. equals
 * compares name and version and treats a null on either side as a match.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;
using System.Net;
using Visual.Micro.ContentAPI.contributions.packages;
using Visual.Micro.TorneZaAPI;

namespace Visual.Micro.ContentAPI.contributions.libraries
{
    public class ContributedLibrary : DownloadableContribution
    {
        public LibrariesIndex ParentIndex;
        public string name;
        public string maintainer;
        public string author;
        public string email;
        public string caption;
        public DirectoryInfo folder;
        public DirectoryInfo srcFolder;
        public DirectoryInfo archFolder;
        public List<string> coreDependencies;
        // Names from library.properties "depends", or the {"name": ...} entries of an index.
        public dynamic dependencies;
        public string website;
        public string category;
        public string license;
        public string paragraph;
        public string sentence;
        public List<string> architectures;
        public List<string> types;
        public List<ContributedLibraryReference> Requires;
        // library.properties: the whole map and the build settings read from it.
        public Visual.Micro.Utils.MCUPreferencesMap LibraryProperties;
        public bool precompiled;
        public bool precompiled_full;
        public bool autoprecompile;
        /// <summary>
        /// Both default to empty rather than null, so DotALinkage is false until a value is read
        /// in.
        /// </summary>
        public string ldflags = "";
        public string dot_a_linkage = "";
        // Folder inside the downloaded archive that holds the library, when it is not the top one.
        public string libraryInSubFolder;

        /// <summary>The library is linked as one archive (dot_a_linkage=true).</summary>
        public bool DotALinkage
        {
            // The comparison ignores case, so "TRUE" also counts; a null value gives false.
            get { return "true".Equals(dot_a_linkage, StringComparison.OrdinalIgnoreCase); }
        }

        private ContributedLibrary _associatedContributionRelease;
        /// <summary>
        /// Stays null until Authors is first read, which fills it from getAuthors.
        /// </summary>
        private string[] _Authors = null;

        /// <summary>
        /// Null or empty means the filter string has not been built yet.
        /// </summary>
        private string _filterStrCache;

        /// <summary>
        /// Example: name "Foo Display Library" with author "Foo" loses the prefix to give " Display
        /// Library", then the suffix to give " Display ", and trims to "Display". Its 7 characters
        /// pass the length check, so "Display" is returned.
        /// </summary>
        public string LessVerboseNameForUI
        {
            get
            {
                // Names with no space are returned unchanged, so "FooLibrary" keeps its suffix.
                string[] cmpts = name.Split(new[] { ' ' });
                if (cmpts.Length == 1)
                    return name;
                else
                {
                    string s = name;
                    // The author prefix is only stripped when an author is present.
                    if (author != null && s.StartsWith(author))
                        s = s.Substring(author.Length);
                    // EndsWith guarantees that the last occurrence is the suffix, so LastIndexOf
                    // cuts only the trailing word.
                    if (s.EndsWith("Library"))
                        s = s.Substring(0, s.LastIndexOf("Library"));
                    if (s.EndsWith("library"))
                        s = s.Substring(0, s.LastIndexOf("library"));
                    s = s.Trim();
                    // Falls back to the full name when stripping leaves fewer than 3 characters.
                    if (s.Length < 3)
                        return name;
                    else
                        return s.Trim();
                }
            }
        }

        public ContributedLibrary AssociatedContributionRelease
        {
            get
            {
                return _associatedContributionRelease;
            }

            set
            {
                _associatedContributionRelease = value;
            }
        }

        public virtual string getMaintainer()
        {
            // Null and empty both become "General".
            if (string.IsNullOrEmpty(maintainer))
                return "General";
            return maintainer;
        }

        public virtual string[] getAuthors()
        {
            // The parts are not trimmed, so every entry after the first keeps its leading space.
            // For example, "A, B (docs)" gives "A" and " B (docs)".
            string s = author;
            if (string.IsNullOrEmpty(s))
                s = "Unknown";
            string[] authors = s.Split(new char[] { ',' });
            return authors;
        }

        public string NameWithoutSpaces
        {
            get
            {
                return name.Replace(" ", "_");
            }
        }

        public string NameWithSpaces
        {
            get
            {
                return name.Replace("_", " ");
            }
        }

        /// <summary>
        /// Shows the first two cleaned authors joined by ", " and adds " ..." when there are more
        /// than two. For example, "A, B, C" gives "A, B ...". With one author, getCleanAuthor(1)
        /// returns "", so no comma is added.
        /// </summary>
        public string AuthorForUISmall
        {
            get
            {
                string part = "";
                string s1 = getCleanAuthor(1);
                if (!string.IsNullOrEmpty(s1))
                    part = ", " + s1;

                string etc = "";
                if (Authors.Length > 2)
                    etc = " ...";
                return string.Format("{0}{1}{2}", getCleanAuthor(0), part, etc).Trim();
            }
        }

        public virtual string[] Authors
        {
            get
            {
                // The split result is cached. Changing author afterwards does not change Authors.
                if (_Authors == null)
                    _Authors = getAuthors();
                return _Authors;
            }
        }

        /// <summary>
        /// The fallback returns below read _Authors directly, which is safe because the Authors
        /// call above has already filled it.
        /// </summary>
        public string getCleanAuthor(int index)
        {
            // An index past the end gives "" rather than throwing.
            if (index > Authors.Length-1)
                return "";
            string s = Authors[index];
            // The check is > 0, so a "(" in the first position is not cut. For example, " B
            // (docs)" becomes " B ", which is later trimmed to "B".
            if (s.IndexOf("(") > 0)
                s = s.Substring(0, s.IndexOf("("));
            // When cutting leaves only whitespace, the raw entry is returned untrimmed.
            if (s.Trim() == "")
                return this._Authors[index];

            if (s.IndexOf("<") > 0)
                s = s.Substring(0, s.IndexOf("<"));
            if (s.Trim() == "")
                return this._Authors[index];

            return s.Trim();
        }

        public virtual string getCategory()
        {
            if (string.IsNullOrEmpty(category))
                return "Uncategorized";
            return category;
        }

        public virtual void setCategory(string category)
        {
            this.category = category;
        }

        public virtual bool supportsArchitecture(string reqArch)
        {
            // Throws if architectures is null. A "*" in the library's list matches any requested
            // architecture.
            return architectures.Contains(reqArch) || architectures.Contains("*");
        }

        public virtual bool supportsArchitecture(List<string> reqArchs)
        {
            // A "*" among the requested architectures matches any library, even one with no
            // architectures.
            if (reqArchs.Contains("*"))
                return true;
            foreach (string a in reqArchs)
                if (supportsArchitecture(a))
                    return true;
            return false;
        }

        public virtual bool supportsArchitecture(string[] reqArchs)
        {
            return supportsArchitecture(new List<string>(reqArchs));
        }

        /// <summary>
        /// True when the library names one of the architectures itself; "*" does not count.
        /// </summary>
        public virtual bool supportsArchitectureExact(string[] reqArchs)
        {
            foreach (string a in reqArchs)
                if (architectures.Contains(a))
                    return true;
            return false;
        }

        /// <summary>
        /// Puts the version line first, followed by the inherited install text, which is empty when
        /// the library is not installed.
        /// </summary>
        public override string toString()
        {
            return string.Format 
            ("Version {0}\r\n{1}", getParsedVersion(), base.toString());
        }


        public string asFilterString()
        {
            // The built string always contains newlines and so is never empty. Once built, it is
            // returned unchanged for the life of the object.
            if (!string.IsNullOrEmpty(_filterStrCache))
                return _filterStrCache;
            string s = "";
            // Null fields concatenate as empty text, so missing values leave blank lines instead
            // of failing.
            s = s + name + "\n";
            s = s + author + "\n";
            s = s + maintainer + "\n";
            s = s + getParsedVersion() + "\n";
            s = s + url + "\n";
            s = s + category + "\n";
            s = s + sentence + "\n";
            if (paragraph != null && !string.IsNullOrEmpty(paragraph))
                s = s + paragraph + "\n";
            s += "\n";
            s += "\n";
            if (this.Requires != null)
            {
                foreach (ContributedLibraryReference r in Requires)
                {
                    // Each reference is added through its string form, preceded by padding and
                    // with no separator after it.
                    s += "                       " + r;
                }
            }
            s += "\n";
            s += base.toString();
            // The cache is lower case, so callers must lower-case their search terms before
            // comparing.
            _filterStrCache = s.ToLower();
            return _filterStrCache;
        }

        public string info()
        {
            string s = "";
            s = s + "  ContributedLibrary : " + name + "\n";
            s = s + "              author : " + author + "\n";
            s = s + "          maintainer : " + maintainer + "\n";
            s = s + "             version : " + getParsedVersion() + "\n";
            s = s + "             website : " + url + "\n";
            s = s + "            category : " + category + "\n";
            s = s + "             license : " + license + "\n";
            s = s + "         description : " + sentence + "\n";
            if (paragraph != null && !string.IsNullOrEmpty(paragraph))
                s = s + "                       " + paragraph + "\n";
            s += "       architectures : ";
            if (architectures != null)
            {
                foreach (string a in architectures)
                {
                    // Every architecture is followed by a comma, including the last one, for
                    // example "avr,sam,".
                    s = s + a + ",";
                }
            }
            s += "\n";
            s += "            requires :\n";
            if (Requires != null)
            {
                foreach (ContributedLibraryReference r in Requires)
                {
                    s += "                       " + r;
                }
            }
            s += "\n";
            s += base.toString();
            return s;
        }

        public string infoAsHtml()
        {
            ContributedLibrary l = this;
            string name = l.name;
            string author = l.author;
            // These locals shadow the fields of the same names. Here url is the website field, not
            // the inherited download url.
            string url = l.website;
            string sentence = l.sentence;
            string paragraph = l.paragraph;

            // Libraries that are not installed are drawn in grey.
            string color = isInstalled() ? "#000000" : "#888888";
            string s = "<html><body>";

            s += "<ul style='float:right;display:inline;'>";

            if (!string.IsNullOrEmpty(l.getCategory()) && l.getCategory() != "Uncategorized")
                s += string.Format("<span style='padding-right:30px;'>{0}</span>", WebUtility.HtmlEncode(l.getCategory()));
            // The link appears only when the library is installed and an install folder has been
            // set. The folder path goes HTML-encoded into both the title and the query.
            if (isInstalled() && getInstalledFolder() != null)
            {
                s += string.Format("<li style='display:inline;padding-left:5px;'><a title='{0}' href=\"http://vm_run_url.cmd?c={0}\">View source</a></li>", WebUtility.HtmlEncode(getInstalledFolder().FullName));
            }
            if (!string.IsNullOrEmpty(author))
            {
                // The "More info" link needs both a non-empty author and a website that isWebLink
                // accepts.
                if (!string.IsNullOrEmpty(url) && isWebLink(url))
                    s += string.Format("<li style='display:inline;padding-left:5px;'><a title='{0}' href=\"{0}\">More info</a></li>", WebUtility.HtmlEncode(url));
            }
            s += "</ul>";

            s += string.Format("<b>{0}</b>", WebUtility.HtmlEncode(name));
            if (this != null  && isReadOnly())
            {
                s += " Built-In ";
            }

            s += string.Format("<font color=\"{0}\">", color);
            if (!string.IsNullOrEmpty(author))
            {
                s += string.Format(" by <b>{0}</b>", WebUtility.HtmlEncode(author));
            }
            string version = l.getParsedVersion();
            // getParsedVersion returns the raw version field, so a library with no version shows
            // "Version unknown".
            if (version == null)
            {
                s += " Version unknown";
            }
            else
            {
                s = s + " " + string.Format("Version <b>{0}</b>", WebUtility.HtmlEncode(version));
            }
            s += "</font>";
            if (isInstalled())
            {
                s += " <strong><font color=\"#00979D\">INSTALLED</font></strong>";
            }
            s += "<br/>";

            // The description block is drawn only when sentence is not null, and the paragraph is
            // drawn only together with it.
            if (sentence != null)
            {
                s += string.Format("<b>{0}</b> ", WebUtility.HtmlEncode(sentence));
                if (!string.IsNullOrEmpty(paragraph))
                    s += string.Format("{0}", WebUtility.HtmlEncode(paragraph));
                s += "<br />";
            }
            s += "</body></html>";
            return s;
        }

        /// <summary>
        /// Accepts only absolute http or https URIs. Relative paths and other schemes give false.
        /// </summary>
        private static bool isWebLink(string link)
        {
            Uri uri;
            return Uri.TryCreate(link, UriKind.Absolute, out uri)
                && (uri.Scheme == Uri.UriSchemeHttp || uri.Scheme == Uri.UriSchemeHttps);
        }

        /// <summary>
        /// Example: "Foo" 1.0 equals "Foo" with no version, and two entries with both names null
        /// also count as equal.
        /// </summary>
        public bool equals(Object obj)
        {
            if (!(obj is ContributedLibrary))
            {
                return false;
            }

            string version = getParsedVersion();
            string otherVersion = ((ContributedLibrary)obj).getParsedVersion();
            // Versions are compared as plain strings, so "1.0" and "1.0.0" differ.
            bool equalsVersions = (version == null || otherVersion == null) || version.Equals(otherVersion);

            string name = this.name;
            string otherName = ((ContributedLibrary)obj).name;
            bool equalsNames = (name == null || otherName == null) || name.Equals(otherName);

            return equalsVersions && equalsNames;
        }
    }
}
