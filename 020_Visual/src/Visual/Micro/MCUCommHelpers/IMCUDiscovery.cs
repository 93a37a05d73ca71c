/*
 * Contract for a discovery service with a start, stop and refresh lifecycle whose discovery()
 * returns BoardPort values keyed by string.
 */
using System.Collections.Generic;
using Visual.Micro.Utils;

namespace Visual.Micro.MCUCommHelpers
{
    public interface IMCUDiscovery
    {
        void onShutdown();
        void setPreferences(MCUPreferencesMap options);
        void start();
        void stop();
        void refresh();
        Dictionary<string, BoardPort> discovery();
    }
}
