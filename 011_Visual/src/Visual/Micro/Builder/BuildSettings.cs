/*
 * Loads the settings of a finished build from the board.buildinfo file in its output folder.
 */
using System.IO;
using Visual.Micro.Utils;

namespace Visual.Micro.Builder
{
    class BuildSettings : MCUPreferencesMap
    {
        internal static BuildSettings GetLastBuild(string finalBuildPath)
        {
            BuildSettings ret = new BuildSettings();
            try
            {
                var buildInfoFile = Path.Combine(finalBuildPath, "board.buildinfo");
                var fileContent = File.ReadAllLines(buildInfoFile);
                ret.load(fileContent);
            }
            catch { }
            return ret;
        }
    }
}
