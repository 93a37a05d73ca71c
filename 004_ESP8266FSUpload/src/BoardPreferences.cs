/*
 * Holds board settings read from "-key=value" command-line arguments, keyed in lower case. get
 * treats a missing key, or a value that is just the key in braces, as an empty string, and the
 * typed getters build on get.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace ESP8266FSUpload
{
    class BoardPreferences : Dictionary<string, string>
    {
        internal BoardPreferences(string[] program_args)
        {
            foreach (string arg in program_args)
            {
                // Only arguments with a leading dash and an equals sign are kept; the key is split
                // at the first '=', so "-A=b=c" gives key "a" and value "b=c".
                if (arg.StartsWith("-") && arg.Contains("="))
                {
                    string key = arg.Substring(1, arg.IndexOf("=") - 1);
                    string val = arg.Substring(arg.IndexOf("=") + 1);
                    // Add throws on a repeated key, and keys differing only in case count as
                    // repeats.
                    this.Add(key.ToLower(), val);
                }
            }
        }


        internal string get(string name)
        {
            string key = name.ToLower();
            // An unresolved placeholder such as "{serial.port}" for key "serial.port" is reported
            // as empty.
            if (this.ContainsKey(key) && this[key].ToLower() != ("{" + key + "}"))
            {
                return this[key];
            }

            return "";
        }

        internal int getInt(string name)
        {
            int res;
            // A failed parse leaves res at 0, so a missing or non-numeric value reads as 0.
            Int32.TryParse(get(name), out res);
            return res;
        }

        internal long getLong(string name)
        {
            long res;
            Int64.TryParse(get(name), out res);
            return res;
        }

        internal bool getBool(string name)
        {
            string val = get(name).ToLower();
            return val == "true" || val == "1" || val == "yes" || val == "on";
        }

        /// <summary>
        /// Inserts or overwrites under the lower-cased name, so get finds it whatever case the
        /// caller used.
        /// </summary>
        internal void put(string name, string pval)
        {
            if (this.ContainsKey(name.ToLower()))
            {
                this[name.ToLower()] = pval;
            }
            else
            {
                this.Add(name.ToLower(), pval);
            }

        }
    }
}
