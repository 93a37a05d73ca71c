/*
 * Carries the category and name of a changed configuration property as event data, both set
 * through the constructor.
 */
using System;

namespace Visual.Micro.ApplicationProperties
{
	internal class ConfigSettingsChangedEventArgs : EventArgs
	{
		internal string PropertyCategory;
		internal string PropertyName;

		internal ConfigSettingsChangedEventArgs( string PropertyCategory, string PropertyName)
		{
			this.PropertyCategory = PropertyCategory;
			this.PropertyName =PropertyName;
		}
	}
}
