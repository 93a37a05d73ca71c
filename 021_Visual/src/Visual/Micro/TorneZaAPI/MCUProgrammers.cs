/*
 * Stores programmer definitions in a dictionary and provides a positional lookup by name. IndexOf
 * returns a position in ProgrammerList, which callers then use to fetch the programmer. Each
 * programmer is a preferences map with read-only name and description.
 */
using System.Collections.Generic;
using System.Linq;
using System.IO;
using System.Collections;

namespace Visual.Micro.TorneZaAPI
    {
    public class MCUProgrammers : Dictionary<string,MCUProgrammer>
        {
        List<MCUProgrammer> _programmerList;
        /// <summary>
        /// Builds a new list from Values on every call, so an index from IndexOf is only meaningful
        /// while the dictionary is unchanged.
        /// </summary>
        public List<MCUProgrammer> ProgrammerList { get { return Values.ToList(); } }
        
        public int IndexOf(string name)
            {
            int i = 0;

            foreach (MCUProgrammer p in this.ProgrammerList)
                {
                if (p.Name == name) return i;
                i++;
                }
            return -1;
            }
        }
    public class MCUProgrammer : Visual.Micro.Utils.MCUPreferencesMap
        {
        List<string> _Src;
        StringWriter _txt;
        public string ToString { get { return _txt.ToString(); } }
        public SortedList Properties;
        string _Desc = "";
        public string Desc { get { return _Desc; } }
        string _Name = "";
        public string Name { get { return _Name; } }
        }//end class MCUProgrammer
}
