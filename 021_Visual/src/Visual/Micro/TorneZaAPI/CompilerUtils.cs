using System;
using System.IO;
using System.Linq;
using Visual.Micro.Utils;

namespace Visual.Micro.TorneZaAPI
{
	public class CompilerUtils
	{
		static readonly string[] compiledSketchPaths = {
			"{build.path}/sketch/{build.project_name}.with_bootloader.hex",
			"{build.path}/sketch/{build.project_name}.hex",
			"{build.path}/{build.project_name}.with_bootloader.hex",
			"{build.path}/{build.project_name}.hex",
			"{build.path}/sketch/{build.project_name}.bin",
			"{build.path}/{build.project_name}.bin",
		};

		/// <summary>
		/// The built program file of the board's last build: the first that exists of the hex (with
		/// bootloader first) and bin files in the build folder or its sketch subfolder.
		/// </summary>
		public FileInfo findCompiledSketch(MCUPreferencesMap prefs)
		{
			var found = compiledSketchPaths
				.Select(p => new FileInfo(CompilerStringReplacer.replaceFromMapping(p, prefs)))
				.FirstOrDefault(f => f.Exists);
			if (found == null) throw new InvalidOperationException("No compiled sketch found");
			return found;
		}
	}
}
