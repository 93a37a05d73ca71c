/*
 * Abstract bases for port discovery and port monitor implementations. Each lifecycle member of the
 * two root bases throws NotSupportedException, so a subclass must override every member its
 * callers use. The plugin variants add constructors that record a tool name, a command array and a
 * preferences map, plus a property name for monitors and a Process slot for discovery.
 */
using System;
using System.Diagnostics;
using System.Collections.Generic;
using Visual.Micro.Utils;

namespace Visual.Micro.MCUCommHelpers
{
    /// <summary>
    /// Every member throws until overridden, so calling an operation a subclass lacks fails at once
    /// instead of silently doing nothing.
    /// </summary>
    public abstract class MCUDiscoveryBase : IMCUDiscovery
    {
        public string ToolName;
        public Type consoleType { get; set; }

        public virtual Dictionary<string, BoardPort> discovery()
        {
            throw new NotSupportedException();
        }

        public virtual void onShutdown()
        {
            throw new NotSupportedException();
        }

        public virtual void refresh()
        {
            throw new NotSupportedException();
        }

        public virtual void setPreferences(MCUPreferencesMap options)
        {
            throw new NotSupportedException();
        }

        public virtual void start()
        {
            throw new NotSupportedException();
        }

        public virtual void stop()
        {
            throw new NotSupportedException();
        }
    }

    /// <summary>
    /// Monitor counterpart of the discovery base without a discovery() member; ToolPropertyName is
    /// set here only by MCUPluginMonitorBase.
    /// </summary>
    public abstract class MCUMonitorBase : IMCUMonitor
    {
        public string ToolName;
        public string ToolPropertyName;

        public Type consoleType { get; set; }

        public virtual void onShutdown()
        {
            throw new NotSupportedException();
        }

        public virtual void refresh()
        {
            throw new NotSupportedException();
        }

        public virtual void setPreferences(MCUPreferencesMap options)
        {
            throw new NotSupportedException();
        }

        public virtual void start()
        {
            throw new NotSupportedException();
        }

        public virtual void stop()
        {
            throw new NotSupportedException();
        }
    }

    public abstract class MCUPluginMonitorBase : MCUMonitorBase
    {
        public MCUPreferencesMap ConfigPrefs { get; set; }
        public string[] ToolCmd { get; set; }

        /// <summary>
        /// Protected, so only derived classes can build one; the arguments are stored without any
        /// checks.
        /// </summary>
        protected MCUPluginMonitorBase(String toolUniqueName, string[] monitorCmd, MCUPreferencesMap prefs, string toolPropertyName)
        {
            this.ToolName = toolUniqueName;
            this.ToolCmd = monitorCmd;
            this.ConfigPrefs = prefs;
            this.ToolPropertyName = toolPropertyName;
        }

    }

    public abstract class MCUPluginDiscoveryBase : MCUDiscoveryBase
    {
        public MCUPreferencesMap ConfigPrefs { get; set; }
        public string[] ToolCmd { get; set; }
        /// <summary>
        /// Process slot left for derived classes; nothing shown here sets or starts it.
        /// </summary>
        public Process ct { get; set; }

        public MCUPluginDiscoveryBase(String toolUniqueName, string[] discCmd, MCUPreferencesMap prefs)
        {
            this.ToolName = toolUniqueName;
            this.ToolCmd = discCmd;
            this.ConfigPrefs = prefs;
        }

    }
}
