/*
 * Converts '?' and '*' wildcards into a regex and reports whether the pattern matches anywhere in
 * the input.
 */
using System;
using System.Text.RegularExpressions;

namespace Visual.Micro.TorneZaAPI
{
    public class LibStringMatchers
    {
        public static bool wildcardMatch(string input , string pattern)
		{
			Regex regex = new Regex(pattern.Replace("?", ".?").Replace("*", ".*?"));
			Match match = regex.Match(input);
			return match.Success;
		}
    }
}
