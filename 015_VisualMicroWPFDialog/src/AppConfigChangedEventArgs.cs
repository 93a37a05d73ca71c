using System;

namespace Visual.Micro.WPFDialog
{
    /// <summary>
    /// Event data telling listeners whether app configuration must be reapplied.
    /// </summary>
    public sealed class AppConfigChangedEventArgs : EventArgs
    {
        public AppConfigChangedEventArgs(bool hasChanged)
        {
            AppConfigHasChanged = hasChanged;
        }

        /// <summary>
        /// true if the configurations need to be reapplied.
        /// </summary>
        public bool AppConfigHasChanged { get; private set; }
    }
}
