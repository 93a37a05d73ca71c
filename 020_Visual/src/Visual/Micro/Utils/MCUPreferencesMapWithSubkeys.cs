/*
 * Rebuilds a flat preference map into a tree of nested maps up to three levels deep, splitting
 * each key into parts. Each node holds its own values and child maps. get creates a missing child
 * and records its key with a null value, so parent names appear in getKeys.
 */
using System.Collections.Generic;
using System.Linq;

namespace Visual.Micro.Utils
{
	public class MCUPreferencesMapWithSubkeys
	{
		/// <summary>
		/// Same as the input, just with subkeys.
		/// </summary>
		/// <param name="input"></param>
		/// <returns></returns>
		public static MCUPreferencesMapWithSubkeys createFrom(MCUPreferencesMap input)
		{
			if (input == null)
				return null;

            var ret = new MCUPreferencesMapWithSubkeys();

            foreach (var key in input.Keys)
			{
				// Only keys of one to three parts are kept; keys of four or more parts are dropped.
				var paths = key.Split("\\.".ToCharArray());
			    var val = input[key];
				// Both '\' and '.' separate parts. "build.board"=X yields values["build"]=null
				// plus a child build holding board=X.
				switch (paths.Length)
				{
					case 1:
						ret.put(paths[0], val);
						break;
					case 2:
						ret.get(paths[0]).put(paths[1], val);
						break;
					case 3:
						ret.get(paths[0]).get(paths[1]).put(paths[2], val);
						break;
					default:
						break;
				}
			}

			return ret;
		}

		private Dictionary<string, string> values;
		private Dictionary<string, MCUPreferencesMapWithSubkeys> maps;

		public MCUPreferencesMapWithSubkeys()
		{
			values = new Dictionary<string, string>();
			maps = new Dictionary<string, MCUPreferencesMapWithSubkeys>();
		}

		public List<string> getKeys()
		{
			return values.Keys.ToList();
		}
        public Dictionary<string, string> getValues()
        {
            return values;
        }
        public string getValueOf(string key) {
			return values[key];
		}
		public MCUPreferencesMapWithSubkeys get(string key)
		{
			if (!maps.ContainsKey(key)) maps.Add(key, new MCUPreferencesMapWithSubkeys());
			// An existing value is left alone, so a value for "build" survives whether it is read
			// before or after "build.board".
			if (!values.ContainsKey(key)) this.put(key, null);
			return maps[key];
		}
		public void put(string key, string value)
		{
			values[key] = value;
		}
	}
}
