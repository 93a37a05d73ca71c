/*
 * Two fixed tables turn lower-case option keys such as "root-and-src" into display labels such as
 * "Root + Src"; both tables use the key "all".
 */
using System.Collections.Generic;

namespace Visual.Micro.Processing.Sketch.MicroCompile
{
    internal static class DeepSearchOptionsLookup
    {
        public static Dictionary<string, string> LibInSketchBoardPrefMap = new Dictionary<string, string>
        {
            {"ino-code-only", "INO Code Only"},
            {"root", "Root"},
            {"root-and-src", "Root + Src"},
            {"all", "All"}
        };

        public static Dictionary<string, string> LibInLibBoardPrefMap = new Dictionary<string, string>
        {
            {"none", "None"},
            {"top-level", "Top Level"},
            {"all", "All"}
        };
    }
}
