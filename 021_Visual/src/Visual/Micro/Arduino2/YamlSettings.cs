/*
 * Reads a YAML settings file into a tree of plain property classes whose property names match the
 * YAML keys as written, such as board_manager and directories. Parse returns null when the file is
 * missing or reading or deserializing fails, so callers must check for null.
 */
using System.IO;
using YamlDotNet.Serialization;

namespace Visual.Micro.Arduino2
{
	public class YamlSettingsNodeBoardManager {
		public string[] additional_urls { get; set; }
	}

	public class YamlSettingsNodeDirectories{
		public YamlSettingsNodeBuiltIn builtin { get; set; }
		public string data { get; set; }
		public string downloads { get; set; }
		public string user { get; set; }
	}

	public class YamlSettingsNodeBuiltIn {
		public string libraries { get; set; }
		public string tools { get; set; }
	}

	public class YamlSettings {
		public YamlSettingsNodeBoardManager board_manager { get; set; }
		public YamlSettingsNodeDirectories directories { get; set; }

		public static YamlSettings Parse(string fn) {
			try {
				if (!File.Exists(fn))
					return null;

				var body = File.ReadAllText(fn, System.Text.Encoding.UTF8);

				// IgnoreUnmatchedProperties makes keys with no matching property be skipped rather
				// than failing the whole parse; sections absent from the file leave their
				// properties null.
				var deserialize = new DeserializerBuilder()
									.IgnoreUnmatchedProperties()
									.Build();

				return deserialize.Deserialize<YamlSettings>(body);
			}
			catch {
				return null;
			}
		}
	}

}
