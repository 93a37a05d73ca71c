/*
 * Turns free-form version strings into a three-part major.minor.patch form. getVersionIntegers
 * keeps only digits and dots, splits on dots and reads the first three parts, using 0 for any part
 * that is missing or unparsable. getParsedVersion formats those parts as text, and valueOf packs
 * them into one integer.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace Visual.Micro.ContentAPI.contributions 
{
    public class VersionHelper
    {
        public static String getParsedVersion(String ver) {
            try {
                if(ver.Contains("-"))
                {
                    // A suffix after the first hyphen is dropped, so "2.1.0-beta" is read as
                    // "2.1.0".
                    ver = ver.Split('-')[0];
                }
                return string.Join(".", getVersionIntegers(ver).Select(x => x.ToString()).ToArray());
            } catch {
                // ignored
            }
            // Any exception, such as a null input failing at Contains, gives this default.
            return "0.0.0";
        }

        /// <summary>
        /// Packs major, minor and patch into one number, so "1.2.3" gives 1000000 + 2000 + 3 =
        /// 1002003; minor and patch below 1000 keep their order. Null or empty input gives 0.
        /// </summary>
        public static int valueOf(String ver) {
            if(string.IsNullOrEmpty(ver))
                return 0;
            List<int> versionIntegers = getVersionIntegers(ver);
            return (versionIntegers[0] * 1000000) + (versionIntegers[1] * 1000) + versionIntegers[2];
        }

        private static String clearVerAllRubbish(string ver)
        {
            String result = String.Empty;
            foreach (char c in ver)
            {
                if (c >= '0' && c <= '9' || c == '.') result += c;
            }
            // Leading and trailing dots are trimmed, so "v.1.2" becomes ".1.2" and then "1.2".
            return result.Trim(". ".ToCharArray());
        }

        private static List<int> getVersionIntegers(String ver) {
            ver = clearVerAllRubbish(ver);
            List<int> intVers = new List<int>();
            var strings = ver.Split('.');
            var element = 0;
            // Each slot starts at 0, and a failed TryParse also leaves 0, so "1..3" gives 1, 0, 3;
            // parts past the third are ignored.
            if (strings.Length >= 1)
                int.TryParse(strings[0], out element);

            intVers.Add(element);
            element = 0;

            if (strings.Length >= 2)
                int.TryParse(strings[1], out element);

            intVers.Add(element);
            element = 0;

            if (strings.Length >= 3)
                int.TryParse(strings[2], out element);

            intVers.Add(element);
            return intVers;
        }
    }
}
