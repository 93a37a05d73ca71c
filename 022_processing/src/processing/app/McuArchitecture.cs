/*
 * Caches architecture descriptions keyed by IDE name and architecture name, creating each one on
 * first request so repeated calls share one instance.
 */
using System.Collections.Generic;

namespace processing.app {
	public class McuArchitectures : Dictionary<string,McuArchitecture> {

		/// <summary>
		/// The key joins both names with a slash, so ("ide", "avr") becomes "ide/avr".
		/// </summary>
		public McuArchitecture get(string ideName,string architectureName)
		{
			string			key=ideName+"/"+architectureName;
			if(!this.ContainsKey(key))
				this.Add(key,new McuArchitecture(ideName,architectureName));
			return this[key];
		}
	}


	public class McuArchitecture {
		
		string										IdeName;
		string										ArchitectureName;
		List<string>								LibPaths;

		public McuArchitecture(string ideName,string architectureName)
		{
			IdeName=ideName;
			ArchitectureName=architectureName;
			LibPaths=new List<string>();
		}
	}

}
