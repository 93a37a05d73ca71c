/*
 * Splits a command line into arguments at spaces that lie outside double quotes, and can strip one
 * pair of enclosing quotes from a string. SplitCommandLine gives the private Split iterator a
 * predicate that tracks quoting, then trims each piece and drops the empty ones.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace Visual.Micro.Studio
{
    public static class CommandLineHelper
    {
        public static IEnumerable<string> SplitCommandLine(string commandLine)
        {
            bool inQuotes = false;
            // inQuotes flips on each quote character as the lazy Split is enumerated, so a "b c"
            // d yields a, "b c" and d; the quotes are kept and the empty piece from the double
            // space is dropped.
            return commandLine.Split(c =>
                              {
                                  if (c == '\"')
                                      inQuotes = !inQuotes;
                                  return !inQuotes && c == ' ';
                              })
                              .Select(arg => arg.Trim())
                              .Where(arg => !string.IsNullOrEmpty(arg));
        }

        public static string TrimMatchingQuotes(this string input, char quote)
        {
            // The length check stops a lone quote character from being treated as both the opening
            // and the closing quote; "" becomes an empty string.
            if ((input.Length >= 2) &&
                (input[0] == quote) && (input[input.Length - 1] == quote))
                return input.Substring(1, input.Length - 2);

            return input;
        }

        private static IEnumerable<string> Split(this string str,
                                      Func<char, bool> controller)
        {
            int nextPiece = 0;

            for (int c = 0; c < str.Length; c++)
            {
                if (controller(str[c]))
                {
                    yield return str.Substring(nextPiece, c - nextPiece);
                    nextPiece = c + 1;
                }
            }

            yield return str.Substring(nextPiece);
        }

    }
}
