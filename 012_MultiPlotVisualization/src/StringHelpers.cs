using System.IO;
using System.Linq;

namespace MultiPlotVisualization
{
    public static class StringHelpers
    {
        /// <summary>Replaces each character a file name may not hold on any system with '_'.</summary>
        public static string MakeSafeFilename(string name)
        {
            char[] bad = Path.GetInvalidFileNameChars().Concat(":*?\"<>|\\/").ToArray();
            return new string(name.Select(c => bad.Contains(c) ? '_' : c).ToArray());
        }
    }
}
