using System;
using System.Collections.Generic;

namespace DalleVio
{
    /// <summary>
    /// The builder's settings: "name=value" arguments (for example builder.project_path=...) from
    /// the command line or from an args file. Leading dashes or slashes before a name are dropped;
    /// an argument without "=" is a switch set to "true". Names are lower case.
    /// </summary>
    public class DalleVioArgs : Dictionary<string, string>
    {
        public DalleVioArgs(string[] args) : base(StringComparer.OrdinalIgnoreCase)
        {
            Add(args);
        }

        public DalleVioArgs(Dictionary<string, string> values) : base(values, StringComparer.OrdinalIgnoreCase)
        {
        }

        /// <summary>Adds or replaces settings; empty lines and lines starting with # are skipped.</summary>
        public void Add(string[] lines)
        {
            foreach (var raw in lines)
            {
                var line = raw.Trim();
                if (line.Length == 0 || line.StartsWith("#")) continue;
                line = line.TrimStart('-', '/');
                int eq = line.IndexOf('=');
                if (eq < 0) this[line.ToLower()] = "true";
                else this[line.Substring(0, eq).Trim().ToLower()] = line.Substring(eq + 1).Trim();
            }
        }

        /// <summary>The value, or "" when the setting is missing.</summary>
        public string get(string name)
        {
            string v;
            return TryGetValue(name, out v) && v != null ? v : "";
        }

        public bool getBool(string name)
        {
            return get(name).Trim('"').Equals("true", StringComparison.OrdinalIgnoreCase);
        }
    }
}
