/*
 * Declares the handler signature for config-settings-changed events, which takes a sender and a
 * ConfigSettingsChangedEventArgs.
 */
using System.Management;

namespace Visual.Micro.ApplicationProperties
{
    internal delegate void ConfigSettingsChangedDelegate(object sender,ConfigSettingsChangedEventArgs e);
}
