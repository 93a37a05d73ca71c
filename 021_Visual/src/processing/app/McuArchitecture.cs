/*
 * McuArchitectures keeps one McuArchitecture per IDE name and architecture name. It creates the
 * entry on first request, so later calls with the same pair get the same object.
 */
using System;
using System.Collections.Generic;

namespace processing.app
{
    public class McuArchitectures : Dictionary<string,McuArchitecture>
    {
        public McuArchitecture get(string ideName, string architectureName)
        {
            // For example, ("ideA","archB") gives "ideA/archB". Names containing "/" can collide,
            // because ("a/b","c") and ("a","b/c") both give "a/b/c".
            string key = ideName + "/" + architectureName;
            if (!this.ContainsKey(key))
                this.Add(key , new McuArchitecture(ideName, architectureName));
            return this[key];
        }

    }
    public class McuArchitecture
    {

        private String IdeName;
        private String ArchitectureName;
        private List<string> LibPaths;

        public McuArchitecture(String ideName, String architectureName)
        {
            IdeName = ideName;
            ArchitectureName = architectureName;
            LibPaths = new List<string>();
        }
    }
}
