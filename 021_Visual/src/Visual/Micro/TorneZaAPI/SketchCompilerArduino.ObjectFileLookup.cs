/*
 * Finds a stored temp object file path containing the given name, ignoring case; returns null when
 * none matches, and when several match, returns the second if the first lies under the build's
 * core folder.
 */
using System;
using System.Linq;
using Visual.Micro.TorneZaAPI.debug;


namespace Visual.Micro.TorneZaAPI {
	public partial class SketchCompilerArduino : SketchCompiler, MessageConsumer {

        private string deepSearchInfo_GetObjectFileFullNameIfExsts(string name) {
            // A name found at index 0 of a path does not count, because the test is strictly
            // greater than zero.
            var matches = deepSearchInfo_ExistingObjectFilePathInTemp.Where(s => s.IndexOf(name, StringComparison.OrdinalIgnoreCase) > 0).ToList();

            if (matches.Count == 0) {
                return null;
            } else if (matches.Count > 1) {
                //make sure files form core are last.
                if (matches[0].ToLower().StartsWith(buildPath + "\\core\\", StringComparison.OrdinalIgnoreCase))
                    return matches[1];
                // Only the first two matches are ever weighed; later ones are ignored.
                return matches[0];
            } else {//1
                return matches[0];
            }
        }
    }
}
