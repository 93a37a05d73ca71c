/*
 * Returns true as soon as any entry of the list occurs as a substring of the input, and false for
 * an empty list.
 */
using System.Collections.Generic;

namespace Visual.Micro.Utils
{
    internal class StringUtils {
        public static bool stringContainsOneOf(string input, List<string> listOfStrings) {
            foreach (string s in listOfStrings) {
                if (input.Contains(s)) {
                    return true;
                }
            }
            return false;
        }
    }
}
