/*
 * Turns a flat MCUPreferencesMap into a tree of at most four levels. Each key is split into parts,
 * and every intermediate level is created lazily through get. Each node stores its own string
 * values plus a map of child nodes. get also records the key in the node's values with a null
 * value, so getKeys lists branch names as well as leaves.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using Visual.Micro.Utils;
namespace processing.app
{
    /*
     * A map of Map of Map
     */
    public class MapWithSubkeys
    {

        Dictionary<string, string> values;
        Dictionary<string, MapWithSubkeys> maps;

        public static MapWithSubkeys createFrom(MCUPreferencesMap input)
        {
            if (input == null)
            {
                return null;
            }

            MapWithSubkeys res = new MapWithSubkeys();
            foreach (string key in input.Keys)
            {
                // The separator array holds both '\' and '.', so either character splits the key.
                string[] parts = key.Split("\\.".ToCharArray());
                string value = input[key];
                //Put the value at the right location, creating the intermediary maps if needed
                if (parts.Length == 1)
                {
                    res.put(parts[0], value);
                }
                else if (parts.Length == 2)
                {
                    res.get(parts[0]).put(parts[1], value);
                }
                else if (parts.Length == 3)
                {
                    res.get(parts[0]).get(parts[1]).put(parts[2], value);
                }
                else if (parts.Length > 3)
                {
                    // Parts beyond the third are joined back with dots as one key. For example,
                    // "a.b.c.d.e" stores its value under key "d.e" in node a→b→c.
                    var sb = new StringBuilder();
                    for (int i = 3; i < parts.Length; i++)
                    {
                        sb.Append(parts[i]).Append(".");
                    }
                    // remove last '.'
                    sb.Remove(sb.Length - 1, 1);
                    string prkey = sb.ToString();
                    res.get(parts[0]).get(parts[1]).get(parts[2]).put(prkey, value);
                }
            }

            return res;

        }

        public MapWithSubkeys()
        {
            values = new Dictionary<string, string>();
            maps = new Dictionary<string, MapWithSubkeys>();
        }

        public List<string> getKeys()
        {
            return values.Keys.ToList<string>();
        }

        public Dictionary<string, string> getValues()
        {
            return values;
        }

        /// <summary>
        /// Uses the dictionary indexer, so an absent key throws KeyNotFoundException.
        /// </summary>
        public string getValueOf(string key)
        {
            return values[key];
        }

        /**
         * Lazy loading of sub-level
         */
        public MapWithSubkeys get(string key)
        {
            if (!maps.ContainsKey(key))
            {
                //Lazy loading : initialize 
                maps.Add(key, new MapWithSubkeys());
            }
            if (!values.ContainsKey(key))
            {
                //We ensure that the key is in the keyset, even if its value is null
                put(key, null);
            }
            return maps[key];
        }

        /// <summary>
        /// Overwrites any existing value, including the null that get puts in for branch keys.
        /// </summary>
        public void put(string key, string value)
        {
            values[key] = value;
        }
    }
}
