/*
 * Turns a flat preferences map with dotted keys into a tree of nested maps up to three levels
 * deep. Any deeper parts are joined back into one leaf key. Each node keeps its own values and its
 * child maps. Calling `get` on a key creates the child map and, if needed, a null value entry for
 * that key.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

using Visual.Micro.Utils;

namespace processing.app
{
    public class MapWithSubkeys
    {
        public static MapWithSubkeys createFrom(MCUPreferencesMap input)
        {
            if (input == null)
            {
                return null;
            }

            MapWithSubkeys result = new MapWithSubkeys();
            
            String[] keys;

            foreach (String key in input.Keys)
            {
                // The separator string holds a backslash and a dot, so keys split on either
                // character.
                keys = key.Split("\\.".ToCharArray());
                String value = input[key];
                if (keys.Length == 1)
                {
                    result.put(keys[0], value);
                }

                else if (keys.Length == 2)
                {
                    result.get(keys[0]).put(keys[1], value);
                }

                else if (keys.Length == 3)
                {
                    result.get(keys[0]).get(keys[1]).put(keys[2], value);
                }

                else if (keys.Length > 3)
                {
                    // For four or more parts, parts from index 3 on are joined again with dots.
                    // For example, "a.b.c.d.e" is stored as get("a").get("b").get("c") with the
                    // key "d.e".
                    StringBuilder builder = new StringBuilder();

                    for (int i = 3; i < keys.Length; i++)
                    {
                        builder.Append(keys[i]).Append(".");
                    }

                    // Removes the trailing dot added after the last part.
                    builder.Remove(builder.Length - 1, 1);

                    String lastKey = builder.ToString();

                    result.get(keys[0]).get(keys[1]).get(keys[2]).put(lastKey, value);
                }
            }

            return result;
        }

        private Dictionary<String, String> values;
        private Dictionary<String, MapWithSubkeys> maps;

        public MapWithSubkeys()
        {
            values = new Dictionary<String, String>();
            maps = new Dictionary<String, MapWithSubkeys>();
        }

        public List<String> getKeys()
        {
            // Returns a copy of the value keys. This includes keys that get() added with null
            // values.
            return values.Keys.ToList();
        }

        public Dictionary<String, String> getValues()
        {
            // Returns the live dictionary, so changes made by the caller affect this map.
            return values;
        }

        public String getValueOf(String key)
        {
            // Throws KeyNotFoundException when the key is absent.
            return values[key];
        }

        /// <summary>
        /// Creates the child map on first use. It also puts a null value for the key if none
        /// exists, so a plain value processed earlier is kept, and a later put replaces the null.
        /// </summary>
        public MapWithSubkeys get(String key)
        {
            if (!maps.ContainsKey(key))
            {
                maps.Add(key, new MapWithSubkeys());
            }

            if (!values.ContainsKey(key))
            {
                put(key, null);
            }

            return maps[key];
        }

        /// <summary>
        /// Sets the value, replacing one already present, including one that get created.
        /// </summary>
        public void put(String key, String value)
        {
            values[key] = value;
        }
    }
}
