/*
 * Caches one McuArchitecture per IDE name and architecture name pair.
 */
namespace Visual.Micro.TorneZaAPI
{
    using System.Collections.Generic;

    public class McuArchitectures : Dictionary<string, McuArchitecture>
    {
        public McuArchitecture get(string ideName,string architectureName)
        {
            // The first request for a pair creates the entry; later requests return that same
            // instance.
            var key = ideName + "/" + architectureName;
            if (!ContainsKey(key)) Add(key, new McuArchitecture(ideName,architectureName));
            return this[key];
        }
    }
}
