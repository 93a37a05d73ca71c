using System.IO;
using Visual.Micro.TorneZaAPI;

namespace Visual.Micro.WPFDialog
{
    /// <summary>
    /// Checks behind the dialog's validation rules. Each returns null when the value is acceptable,
    /// otherwise the error text (the callers put "Solution ", "Sketch " or "Error: " in front).
    /// </summary>
    public static class ValidationHelpers
    {
        /// <summary>The sketch file-name rules of SketchBase.IsValidSketchFilename, one message per rule.</summary>
        public static string ValidateArduinoFileName(string name)
        {
            if (string.IsNullOrEmpty(name)) return "name is required.";
            if (!SketchBase.IsValidFilename(name)) return "name contains characters that are not allowed in a file name.";
            if (name.IndexOf(' ') > -1) return "name must not contain spaces.";
            if (name.Length > 64) return "name must not be longer than 64 characters.";
            if (name[0] >= '0' && name[0] <= '9') return "name must not start with a number.";
            return null;
        }

        /// <summary>An empty path is allowed (the location is left unset); any other must be an existing folder.</summary>
        public static string ValidateFolderPath(string path)
        {
            if (string.IsNullOrEmpty(path) || Directory.Exists(path)) return null;
            return "This is not a valid location. Please correct or remove this folder path.";
        }
    }
}
