/*
 * Maps Windows platform names to ARM targets through one shared table, which is case-sensitive and
 * passes unknown names through unchanged.
 */
using System.Collections.Generic;
namespace Visual.Micro.ConvertProjectToLinux {
	internal static class VMConverterHelper {
		internal static Dictionary<string, string> ProjectPlatformConversions = new Dictionary<string, string> {
			{"Win32","ARM"},
			{ "x86", "ARM" },
			{"x64","ARM64"}
		};
		internal static string ConvertPlatformValue(string value) {

			if (ProjectPlatformConversions.ContainsKey(value)) {
				return ProjectPlatformConversions[value];
			}
			return value;
		}
		internal static string ConvertConfigValue(string Key,string Value) {
			// A key of "x64" wins over the value: ("x64","Win32") gives "ARM64", while
			// ("x86","Win32") maps "Win32" to "ARM".
			if (Key == "x64" && ProjectPlatformConversions.ContainsKey(Key)) {
				return ProjectPlatformConversions[Key];
			}
			return ConvertPlatformValue(Value);
		}

		/// <summary>
		/// Only exact table keys count, so "win32" is false.
		/// </summary>
		internal static bool ConfigCanBeConverted(string config) {
			if (ProjectPlatformConversions.ContainsKey(config)) return true;
			return false;
		}

	}
}
