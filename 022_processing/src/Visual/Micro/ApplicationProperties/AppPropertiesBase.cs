/*
 * Reads and writes settings in the registry under a fixed software path followed by the subkey
 * given to the constructor, with each category as a child key. getProp and setProp each reset the
 * shared SubKey before touching the registry, so the key left by an earlier call is never reused.
 * Each successful write also raises the change event with the category and name.
 */
namespace Visual.Micro.ApplicationProperties
{
	public class AppPropertiesBase
	{

		internal Utility.ModifyRegistry.ModifyRegistry myRegistry;
		internal string subkey;
		internal event ConfigSettingsChangedDelegate OnConfigSettingsChanged;
		/// <summary>
		/// Does nothing when no handler is subscribed.
		/// </summary>
		internal virtual void configSettingsChanged(ConfigSettingsChangedEventArgs e)
		{
			ConfigSettingsChangedDelegate handler = OnConfigSettingsChanged;
			if (handler != null)
				handler(this, e);
		}
		
		internal AppPropertiesBase(string subkey)
		{
			this.subkey = subkey;
			myRegistry = new Utility.ModifyRegistry.ModifyRegistry();					
			myRegistry .SubKey = regKey;					
		}

		internal string regKey
		{
            get
            {
                return "SOFTWARE\\VelviLia\\" + subkey;
            }
		}
		internal object getProp(string sCat, string sName, object oValue)
		{
			

			myRegistry .SubKey = regKey + System.IO.Path.DirectorySeparatorChar + sCat;
			object value = myRegistry .Read(sName,oValue);
			return value;
		
		}

		/// <summary>
		/// The result is true whenever Write returns without throwing, and the change event is
		/// raised only after the write.
		/// </summary>
		internal bool setProp(string sCat, string sName, object oValue)
		{
			myRegistry.SubKey = regKey + System.IO.Path.DirectorySeparatorChar + sCat;
			myRegistry.Write(sName, oValue);
			configSettingsChanged(new ConfigSettingsChangedEventArgs(sCat, sName));
			return true;
		}
		
	}
}
