/*
 * Expands {key} placeholders in command-line templates from a string dictionary and splits the
 * result into argument tokens that keep their quoting. formatAndSplit copies the dictionary under
 * a lock, runs replaceFromMapping until the text stops changing, can strip leftover placeholders,
 * escapes backslashes or double quotes, and then tokenizes with quotedSplitRegExVer.
 * replaceFromMapping has two modes, chosen by whether the map holds the
 * vm.settings.mapping-replacer-v1 key: a legacy mode that looks up only keys found in the text,
 * with .windows, .release and .debug variants, and a direct mode that substitutes every map entry.
 * quotedSplit and Pre15_quotedSplit are tokenizers that split on single spaces.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;

namespace Visual.Micro.Utils
{
    /// <summary>
    /// All members are static and hold no shared state; the only lock is around copying the
    /// caller's dictionary in formatAndSplit.
    /// </summary>
    public class CompilerStringReplacer
    {
        /// <summary>
        /// Removes any "{}" left in the string.
        /// </summary>
        /// <param name="str"></param>
        /// <returns></returns>
        public static string deleteUnexpandedPropsFromString(string str)
        {
            // The lazy match removes each brace pair that holds at least one character separately,
            // so "a{x}b{y}" becomes "ab". A bare "{}" is not matched on its own, and '.' does not
            // cross a newline.
            return Regex.Replace(str, "\\{.+?\\}", "");
        }


        /// <summary>
        /// A fourth boolean argument binds here as shortPaths, not as bDoubleQuotedArgs, because C#
        /// prefers this overload since it needs no default to fill.
        /// </summary>
        public static string[] formatAndSplit(string src, Dictionary<string, string> dict, bool recursive,
            bool shortPaths = false)
        {
            return formatAndSplit(src, dict, recursive, false, shortPaths);
        }

        public static string[] formatAndSplit(string src, Dictionary<string, string> dict, bool recursive,
            bool bDoubleQuotedArgs, bool shortPaths = false)
        {
            // For target_package SeekFree, escapeStrings is false, so backslashes are left single.
            // Every other package keeps the default true and gets them doubled. clearUnused is
            // false on both paths.
            if (dict.ContainsKey("target_package") && dict["target_package"] == "SeekFree")
            {
                return formatAndSplit(src, dict, recursive, bDoubleQuotedArgs, false, shortPaths, false);
            }

            return formatAndSplit(src, dict, recursive, bDoubleQuotedArgs, false, shortPaths);
        }

        /// <summary>
        /// Placeholders are expanded before splitting, so quote characters inside substituted
        /// values take part in the split and the escaping.
        /// </summary>
        public static string[] formatAndSplit(string src, Dictionary<string, string> dict, bool recursive,
            bool bDoubleQuotedArgs, bool clearUnused, bool shortPaths = false, bool escapeStrings = true)
        {
            string formatted;
            Dictionary<string, string> dictCopy;
            lock (dict)
            {
                // Expansion reads this snapshot rather than the live dictionary. Writers elsewhere
                // exclude it only if they lock the same object.
                dictCopy = new Dictionary<string, string>(dict);
            }

            // At most 10 passes. If a value holds a placeholder, such as a="{b}/x" with b="y", one
            // pass can leave "{b}/x" and the next gives "y/x"; the pass after that sees no change
            // and stops.
            for (var i = 0; i < 10; i++)
            {
                formatted = replaceFromMapping(src, dictCopy, "{", "}", false, shortPaths);

                // Without recursive exactly one pass runs. With it, the loop ends as soon as a
                // pass returns its own input.
                if (recursive == false || formatted.Equals(src))
                {
                    src = formatted;
                    break;
                }

                src = formatted;
            }

            if (clearUnused)
            {
                // Runs after expansion, so it removes only placeholders that no key resolved
                // within the passes.
                src = deleteUnexpandedPropsFromString(src);
            }

            // This branch splits first and escapes each token; the other branch escapes the whole
            // text and then splits.
            if (bDoubleQuotedArgs)
            {
                var quotedSplitted = quotedSplitRegExVer(src, "\"'", false);
                var quotedDoubleSplitted = new List<string>();

                for (var i = 0; i < quotedSplitted.Length; i++)
                {
                    var arg = quotedSplitted[i];
                    // Only the first token gets doubled backslashes; later tokens keep theirs as
                    // they are.
                    if (i == 0)
                    {
                        //first argument is the executable, don't add additional double-quotes!
                        if (escapeStrings)
                            quotedDoubleSplitted.Add(arg.Replace("\\", @"\\"));
                        else
                            quotedDoubleSplitted.Add(arg);
                    }
                    else
                    {
                        // Every double quote in a later token is escaped, including the wrapping
                        // ones, so the token "a b" becomes \"a b\".
                        quotedDoubleSplitted.Add(arg.Replace("\"", "\\\""));
                    }
                }

                return quotedDoubleSplitted.ToArray();
            }
            else
            {
                // Doubling applies before splitting, so C:\tools\gcc becomes C:\\tools\\gcc in
                // whichever token holds it.
                if (escapeStrings)
                    src = src.Replace("\\", @"\\");
            }

            // Both quote characters are active, and empty quoted arguments are dropped.
            return quotedSplitRegExVer(src, "\"'", false);
        }

        /// <summary>
        /// The regex cuts src into runs, and a state machine joins runs that open with a quote
        /// character until one ends with the same character. Quoted groups are rewritten to use
        /// double quotes, unquoted runs pass through unchanged, and an unclosed quote throws.
        /// </summary>
        public static string[] quotedSplitRegExVer(string src, string quoteChars, bool acceptEmptyArguments)
        {
            // Each match is one or more adjacent pieces, each a "..." section, a '...' section, or
            // a run with no whitespace or double quote, so -DNAME="a b" stays one match. A single
            // quote may sit inside the last kind, so 'a b splits into 'a and b.
            var pattern = "(\"[^\"]*\"|'[^']*'|[^\\s\"]+)+";
            var mc = Regex.Matches(src, pattern);
            var Parts = new List<string>();
            foreach (Match m in mc)
            {
                Parts.Add(m.Value);
            }

            var lstStrings = new List<string>();
            // mixed approach, search until closing unescaped quoting character, but don't remove the quotes
            string tmpString = null;
            string searchQuote = null;
            foreach (var part in Parts)
            {
                if (part.Trim() == "")
                {
                    continue;
                }

                var str = part;
                // searchQuote is null between arguments and holds the opening quote character
                // while a quoted group is built across parts.
                if (string.IsNullOrEmpty(searchQuote))
                {
                    var startChar = (string.IsNullOrEmpty(str)) ? null : str.Substring(0, 1);
                    // A run passes through untouched unless its first character is in quoteChars,
                    // so a quote in the middle, as in -DNAME="a b", starts no group.
                    if (startChar == null || !quoteChars.Contains(startChar))
                    {
                        if (string.IsNullOrEmpty(str) && !acceptEmptyArguments)
                        {
                            continue;
                        }

                        lstStrings.Add(str);
                        continue;
                    }

                    searchQuote = startChar;
                    // The opening quote is dropped here and the closing one below; the content is
                    // quoted again once the group closes.
                    str = str.Substring(1);
                    tmpString = "";
                }

                // A part that doesn't end with the opening quote keeps the group open. Its text is
                // kept with one trailing space, which joins it to the next part.
                if (!str.EndsWith(searchQuote))
                {
                    tmpString = tmpString + str + " ";
                }
                else
                {
                    // Closing part: removing its last character leaves tmpString holding just the
                    // content between the quotes.
                    tmpString = tmpString + str.Substring(0, str.Length - 1);

                    if (tmpString.Trim().Length > 0 || acceptEmptyArguments)
                    {
                        if (!string.IsNullOrEmpty(searchQuote))
                        {
                            if (searchQuote == "\"")
                            {
                                // Double-quoted arguments therefore come out exactly as they went
                                // in: "a b" stays "a b".
                                tmpString = "\"" + tmpString + "\"";
                            }
                            else if (searchQuote == "'")
                            {
                                // step 1: escape all existing quotes
                                tmpString = tmpString.Replace("\"", "\\\"");
                                // For single-quoted text that holds escaped double quotes, an
                                // extra double quote is placed just before the first escaped quote
                                // and another right after the last one.
                                var i = tmpString.IndexOf("\\\"");
                                if (i > -1)
                                {
                                    // double quote is not the first character
                                    if (i > -1)
                                    {
                                        if (i > 0)
                                        {
                                            tmpString = tmpString.Substring(0, i) + "\"" + tmpString.Substring(i);
                                        }
                                        else
                                        {
                                            tmpString = "\"" + tmpString;
                                        }
                                    }

                                    // if there is a last character, check whether this also needs to be quoted
                                    i = tmpString.LastIndexOf("\\\"");
                                    // Example: '-DV="1"' has content -DV="1", which is escaped to
                                    // -DV=\"1\". A quote is then put before the first \" and after
                                    // the last one, giving -DV="\"1\"".
                                    if (i > -1)
                                    {
                                        tmpString = tmpString.Substring(0, i + 2) + "\"" + tmpString.Substring(i + 2);
                                    }
                                }
                                else
                                {
                                    // Single-quoted text without double quotes is only rewrapped:
                                    // 'x y' becomes "x y".
                                    tmpString = "\"" + tmpString + "\"";
                                }
                            }
                        }

                        // if string is not empty OR acceptEmptyArguments == true 
                        if (!(string.IsNullOrEmpty(tmpString) && !acceptEmptyArguments))
                        {
                            lstStrings.Add(tmpString);
                        }
                    }

                    searchQuote = null;
                }
            }

            if (searchQuote != null)
            {
                // Reached when the text ends inside a group, such as 'abc with no closing quote;
                // callers get an exception, not a partial list.
                throw new Exception("Invalid quoting: no closing [" + searchQuote + "] char found.");
            }

            return lstStrings.ToArray();
        }

        /// <summary>
        /// Same state machine as quotedSplitRegExVer, but src is cut on single spaces. A quote in
        /// the middle of a part starts no group, so -DNAME="a b" yields -DNAME="a and b". Empty
        /// parts from repeated spaces are skipped outside quotes unless acceptEmptyArguments.
        /// </summary>
        public static string[] quotedSplit(string src, string quoteChars, bool acceptEmptyArguments)
        {
            var lstStrings = new List<string>();

            // mixed approach, search until closing unescaped quoting character, but don't remove the quotes
            string tmpString = null;
            string searchQuote = null;
            foreach (var part in src.Split(' '))
            {
                var str = part;
                if (string.IsNullOrEmpty(searchQuote))
                {
                    var startChar = (string.IsNullOrEmpty(str)) ? null : str.Substring(0, 1);
                    if (startChar == null || !quoteChars.Contains(startChar))
                    {
                        if (string.IsNullOrEmpty(str) && !acceptEmptyArguments)
                        {
                            continue;
                        }

                        lstStrings.Add(str);
                        continue;
                    }

                    searchQuote = startChar;
                    str = str.Substring(1);
                    tmpString = "";
                }

                if (!str.EndsWith(searchQuote))
                {
                    // The trailing space restores the separator that Split removed. 'a  b' splits
                    // into 'a, an empty part and b', and the added spaces rebuild the content as
                    // "a  b".
                    tmpString = tmpString + str + " ";
                }
                else
                {
                    tmpString = tmpString + str.Substring(0, str.Length - 1);

                    if (tmpString.Trim().Length > 0 || acceptEmptyArguments)
                    {
                        if (!string.IsNullOrEmpty(searchQuote))
                        {
                            if (searchQuote == "\"")
                            {
                                tmpString = "\"" + tmpString + "\"";
                            }
                            else if (searchQuote == "'")
                            {
                                // step 1: escape all existing quotes
                                tmpString = tmpString.Replace("\"", "\\\"");
                                var i = tmpString.IndexOf("\\\"");
                                if (i > -1)
                                {
                                    // double quote is not the first character
                                    if (i > -1)
                                    {
                                        if (i > 0)
                                        {
                                            tmpString = tmpString.Substring(0, i) + "\"" + tmpString.Substring(i);
                                        }
                                        else
                                        {
                                            tmpString = "\"" + tmpString;
                                        }
                                    }

                                    // if there is a last character, check whether this also needs to be quoted
                                    i = tmpString.LastIndexOf("\\\"");
                                    if (i > -1)
                                    {
                                        tmpString = tmpString.Substring(0, i + 2) + "\"" + tmpString.Substring(i + 2);
                                    }
                                }
                                else
                                {
                                    tmpString = "\"" + tmpString + "\"";
                                }
                            }
                        }

                        // if string is not empty OR acceptEmptyArguments == true 
                        lstStrings.Add(tmpString);
                    }

                    searchQuote = null;
                }
            }

            if (searchQuote != null)
            {
                throw new Exception("Invalid quoting: no closing [" + searchQuote + "] char found.");
            }

            return lstStrings.ToArray();
        }

        /// <summary>
        /// retained for back compatibility.
        /// </summary>
        /// <param name="src"></param>
        /// <param name="escapeChar"></param>
        /// <param name="acceptEmptyArguments"></param>
        /// <returns></returns>
        public static string[] Pre15_quotedSplit(string src, char escapeChar, bool acceptEmptyArguments)
        {
            // Older tokenizer with one group character. Parts that start with escapeChar open a
            // group and parts that end with it close it, and the content is wrapped in double
            // quotes with nothing inside escaped. With a single quote, "a 'b c' d" gives a, "b c"
            // and d.
            var escapeStr = escapeChar.ToString() ?? "";

            var lstStrings = new List<string>();

            string tmpString = null;
            var finding = false;
            foreach (var part in src.Split(' '))
            {
                var str = part;
                if (!finding)
                {
                    // Outside a group, whitespace-only parts, including the empty ones left by
                    // double spaces, are dropped unless acceptEmptyArguments.
                    if (!str.StartsWith(escapeStr))
                    {
                        if (str.Trim().Length == 0 && !acceptEmptyArguments)
                        {
                            continue;
                        }

                        lstStrings.Add(str);
                        continue;
                    }

                    finding = true;
                    str = str.Substring(1);
                    tmpString = "";
                }

                if (!str.EndsWith(escapeStr))
                {
                    tmpString = tmpString + str + " ";
                }
                else
                {
                    tmpString = tmpString + str.Substring(0, str.Length - 1);

                    if (tmpString.Trim().Length > 0 || acceptEmptyArguments)
                    {
                        if (finding)
                        {
                            tmpString = "\"" + tmpString + "\"";
                        }

                        lstStrings.Add(tmpString);
                    }

                    finding = false;
                }
            }

            if (finding)
            {
                throw new Exception("Invalid quoting: no closing '" + (escapeChar.ToString()) + "' char found.");
            }

            return lstStrings.ToArray();
        }

        /// <summary>
        ///     Will resolve all instances of {key} found in src. Using values from map.
        /// </summary>
        /// <param name="src"></param>
        /// <param name="map"></param>
        /// <returns></returns>
        public static string replaceFromMapping(string src, Dictionary<string, string> map)
        {
            return replaceFromMapping(src, map, "{", "}");
        }

        /// <summary>
        ///     Will resolve all instances of {key} found in src. Using values from map.
        /// </summary>
        /// <param name="src"></param>
        /// <param name="map"></param>
        /// <param name="doubleEscape"></param>
        /// <returns></returns>
        public static string replaceFromMapping(string src, Dictionary<string, string> map, bool doubleEscape)
        {
            return replaceFromMapping(src, map, "{", "}", doubleEscape);
        }

        /// <summary>
        ///     Will resolve all instances of <param name="leftDelimiter">key</param>key<param name="rightDelimiter">key</param> found in src. Using values from map.
        /// </summary>
        /// <param name="src"></param>
        /// <param name="map"></param>
        /// <param name="leftDelimiter"></param>
        /// <param name="rightDelimiter"></param>
        /// <returns></returns>
        public static string replaceFromMapping(string src, Dictionary<string, string> map, string leftDelimiter,
            string rightDelimiter)
        {
            // Each shorter overload ends in the six-parameter form, with useShortPaths false.
            return replaceFromMapping(src, map, leftDelimiter, rightDelimiter, false);
        }

        /// <summary>
        ///     Will resolve all instances of <param name="leftDelimiter">key</param>key<param name="rightDelimiter">key</param> found in <param name="src"></param>. Using values from <param name="map"></param>.
        /// </summary>
        /// <param name="src"></param>
        /// <param name="map"></param>
        /// <param name="leftDelimiter"></param>
        /// <param name="rightDelimiter"></param>
        /// <returns></returns>
        public static string replaceFromMapping(string src, Dictionary<string, string> map, string leftDelimiter,
            string rightDelimiter, bool doubleEscape, bool useShortPaths = false)
        {
            // foundString is the text that gets returned. The legacy branch finds keys on a
            // separate scratch string and then applies the substitutions to this copy of src.
            var foundString = new StringBuilder(src);

            //backcompat with legacy mapping
            if (!map.ContainsKey("vm.settings.mapping-replacer-v1"))
            {
                // Legacy mode: only keys that appear in the text are looked up. They are first
                // discovered on current, then substituted into foundString.
                var allMatches = new List<string>();

                var current = src;
                // The loop repeats until no innermost {...} remains, so nested placeholders
                // resolve from the inside out. Unknown keys are replaced with a marker, and up to
                // 10 passes stop a value that holds its own placeholder from looping forever.
                var passes = 0;
                // The pattern matches only innermost placeholders, with no brace inside. In
                // "{a.{b}}" the first pass finds b; once b is substituted in current, the outer
                // key shows up in the next pass.
                while (passes++ < 10 && Regex.IsMatch(current, "\\{([^{}]+)\\}"))
                {
                    foreach (Match m in Regex.Matches(current, "\\{([^{}]+)\\}"))
                    {
                        var suffix = m.Groups[1].Value;
                        // allMatches keeps every key in the order found, duplicates included, and
                        // that is the order of substitution into foundString below.
                        allMatches.Add(suffix);
                        string v = null;
                        // A .windows variant takes priority over every other form of the key.
                        if (map.ContainsKey(suffix + ".windows"))
                        {
                            v = map[suffix + ".windows"];
                        }
                        else if (map.ContainsKey("debug.tool")
                                 && (map.ContainsKey(suffix + ".release") || map.ContainsKey(suffix + ".debug")))
                        {
                            // With debug.tool set and a .release or .debug variant present,
                            // no_debug or universal picks .release when it exists; otherwise
                            // .debug is used when it exists.
                            if ((map["debug.tool"] == "no_debug" || map["debug.tool"] == "universal")
                                && map.ContainsKey(suffix + ".release"))
                            {
                                v = map[suffix + ".release"];
                            }
                            else if (map.ContainsKey(suffix + ".debug"))
                            {
                                v = map[suffix + ".debug"];
                            }
                        }
                        else if (m.Value == "{" + suffix + "}" && !map.ContainsKey("debug.tool"))
                        {
                            if (map.ContainsKey(suffix + ".release"))
                            {
                                v = map[suffix + ".release"];
                            }
                        }
                        else if (map.ContainsKey(suffix))
                        {
                            v = map[suffix];
                        }

                        if (v != null)
                        {
                            var val = v;

                            // Any exception from the check or the conversion is caught and
                            // ignored, and val keeps the unconverted value.
                            try
                            {
                                // Round-tripping through ASCII turns each non-ASCII character into
                                // '?'. The comparison is therefore true only for a value with such
                                // a character, such as a path under C:\Users\José, and only then
                                // is a short path requested for a .path key.
                                if (useShortPaths && suffix.EndsWith(".path")
                                                  && Encoding.ASCII.GetString(Encoding.ASCII.GetBytes(val)) != val)
                                {
                                    val = Visual.Micro.McuUtils.MicroIO.FileHelper.TryGetShortPathFromLongPath(val);
                                }
                            }
                            catch (Exception e)
                            {
                            }

                            // A "::" in a value becomes one space, so "-O2::-g" substitutes as
                            // "-O2 -g" and later splits into two arguments.
                            if (!string.IsNullOrEmpty(val) && val.IndexOf("::") != -1)
                            {
                                val = val.Replace("::", " ");
                            }

                            if (doubleEscape)
                            {
                                // doubleEscape doubles each backslash in the substituted value, so
                                // C:\a becomes C:\\a. The template text itself is not touched.
                                current = current.Replace("{" + suffix + "}",
                                    val.Replace("\\", "\\\\")); // code warriors trac MUST be double escaped
                            }
                            else
                            {
                                current = current.Replace("{" + suffix + "}", val);
                            }
                        }
                        else
                        {
                            // The marker is written only to current, so discovery does not match
                            // the key again; it never reaches foundString or the returned text.
                            current = current.Replace("{" + suffix + "}", "__RESOLVED_INVALID_MATCH__");
                        }
                    }
                }

                // Substitution into foundString follows discovery order. With a.windows="{b}/x"
                // and b="y", {a} first becomes {b}/x and then {b} becomes y, giving y/x in one
                // call. A repeated key usually finds nothing left to replace.
                foreach (var key in allMatches)
                {
                    string kValue = null;
                    // Resolution order here: key.windows; then the debug.tool choice between
                    // .release and .debug; then .release when debug.tool is absent; then the bare
                    // key.
                    if (map.ContainsKey(key + ".windows"))
                    {
                        kValue = map[key + ".windows"];
                    }
                    else if (map.ContainsKey("debug.tool") && (map.ContainsKey(key + ".release") || map.ContainsKey(key + ".debug")))
                    {
                        if ((map["debug.tool"] == "no_debug" || map["debug.tool"] == "universal") && map.ContainsKey(key + ".release"))
                        {
                            kValue = map[key + ".release"];
                        }
                        else if (map.ContainsKey(key + ".debug"))
                        {
                            kValue = map[key + ".debug"];
                        }
                    }
                    else if (!map.ContainsKey("debug.tool") && map.ContainsKey(key + ".release"))
                    {
                        kValue = map[key + ".release"];
                    }
                    else if (map.ContainsKey(key))
                    {
                        kValue = map[key];
                    }

                    if (kValue != null)
                    {
                        var val = kValue;

                        try
                        {
                            if (useShortPaths && key.EndsWith(".path")
                                              && Encoding.ASCII.GetString(Encoding.ASCII.GetBytes(val)) != val)
                            {
                                val = Visual.Micro.McuUtils.MicroIO.FileHelper.TryGetShortPathFromLongPath(val);
                            }
                        }
                        catch (Exception e)
                        {
                        }

                        // Substitution uses the caller's delimiters, though discovery above always
                        // matched braces.
                        var keyFinal = leftDelimiter + key + rightDelimiter;

                        if (!string.IsNullOrEmpty(val) && val.IndexOf("::") != -1)
                        {
                            val = val.Replace("::", " ");
                        }

                        if (doubleEscape)
                        {
                            foundString.Replace(keyFinal, val.Replace("\\", "\\\\")); // code warriors trac MUST be double escaped
                        }
                        else
                        {
                            foundString.Replace(keyFinal, val);
                        }
                    }
                }
            }
            else
            {
                // Direct mode substitutes every map entry in enumeration order, whatever the text
                // contains. A placeholder inside a value resolves only if its key comes later in
                // the enumeration or in a further formatAndSplit pass.
                foreach (var kvp in map)
                {
                    var val = kvp.Value;

                    try
                    {
                        if (useShortPaths && kvp.Key.EndsWith(".path")
                                          && Encoding.ASCII.GetString(Encoding.ASCII.GetBytes(val)) != val)
                        {
                            val = Visual.Micro.McuUtils.MicroIO.FileHelper.TryGetShortPathFromLongPath(val);
                        }
                    }
                    catch (Exception e)
                    {
                    }

                    var key = "";
                    if (kvp.Key.EndsWith(".windows"))
                    {
                        // The .windows suffix is stripped, so compiler.path.windows fills
                        // {compiler.path}. If compiler.path is also in the map, whichever entry
                        // comes first in the enumeration fills the placeholder, because the later
                        // Replace finds nothing.
                        key = kvp.Key.Substring(0, kvp.Key.LastIndexOf(".windows"));
                    }
                    else
                    {
                        key = kvp.Key;
                    }

                    key = leftDelimiter + key + rightDelimiter;

                    if (!string.IsNullOrEmpty(val) && val.IndexOf("::") != -1)
                    {
                        val = val.Replace("::", " ");
                    }

                    if (doubleEscape)
                    {
                        foundString.Replace(key, val.Replace("\\", "\\\\")); // code warriors trac MUST be double escaped
                    }
                    else
                    {
                        foundString.Replace(key, val);
                    }
                }
            }


            return foundString.ToString();
        }
    }

    /// <summary>
    /// Lets a template string expand itself: template.formatAndSplit(prefs, ...).
    /// </summary>
    public static class CompilerStringReplacerExtensions
    {
        /// <summary>
        /// Forwards to the seven-parameter static overload, so every flag and default matches
        /// CompilerStringReplacer.formatAndSplit.
        /// </summary>
        public static string[] formatAndSplit(this string src, Dictionary<string, string> dict, bool recursive,
            bool bDoubleQuotedArgs, bool clearUnused, bool shortPaths = false, bool escapeStrings = true)
        {
            return CompilerStringReplacer.formatAndSplit(src, dict, recursive, bDoubleQuotedArgs, clearUnused, shortPaths, escapeStrings);
        }
    }
}
