using Microsoft.Win32;

namespace Utility.ModifyRegistry
{
	/// <summary>
	/// Reads and writes named values under SubKey of the current user's registry.
	/// </summary>
	public class ModifyRegistry
	{
		public string SubKey { get; set; }

		/// <summary>Returns the stored value, or defaultValue when the key or value is missing.</summary>
		public object Read(string name, object defaultValue)
		{
			using (RegistryKey key = Registry.CurrentUser.OpenSubKey(SubKey))
			{
				return key == null ? defaultValue : key.GetValue(name, defaultValue);
			}
		}

		public void Write(string name, object value)
		{
			using (RegistryKey key = Registry.CurrentUser.CreateSubKey(SubKey))
			{
				key.SetValue(name, value);
			}
		}
	}
}
