/*
 * Lifecycle contract that takes preferences and has start, stop, refresh and shutdown calls, but
 * no query method.
 */
using Visual.Micro.Utils;

namespace Visual.Micro.MCUCommHelpers
{
    public interface IMCUMonitor
    {
        void onShutdown();
        void setPreferences(MCUPreferencesMap options);
        void start();
        void stop();
        void refresh();
    }
}
