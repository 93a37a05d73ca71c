/*
 * Builds a target package from a hardware folder by registering its platforms, each versioned with
 * the IDE version. When "platformswithoutpackage" is "true", a boards.txt in the folder itself
 * yields a single platform named by "default.platform" or by the folder; without that file,
 * nothing is registered. Otherwise each subfolder that holds boards.txt and has no reserved name
 * becomes a platform named after it.
 */
using System;
using System.Collections.Generic;
using System.IO;
using cc.arduino.contributions.libraries;
using cc.arduino.contributions.packages;
using processing.app;
using Visual.Micro.Utils;

namespace processing.app
{
	/**
	* Stores information about a target's software platform.
	*/
	public class MCULegacyTargetPackage : MCUTargetPackage
	{
		public MCULegacyTargetPackage(MCUApplication p, string _name, DirectoryInfo _folder)
		{
			mcuApplication = p;
			Name = _name;
			folder = _folder;

			var reservedDirs = new List<string>(new[] {"cores", "bootloaders", "tools", "libraries", "variants", "drivers"});
			if (p.get("platformswithoutpackage") == "true")
			{
				var f = new FileInfo(_folder.FullName + Path.DirectorySeparatorChar + "boards.txt");
				if (f.Exists)
				{
					var platformName = mcuApplication.get("default.platform");
					if (mcuApplication.get("ide.board_folders_are_platform_names") == "true")
						platformName = _folder.Name; //-> might break later, when more may exist
					var p2 = new MCUTargetPlatform(this, platformName, _folder);
					p2.setVersion(mcuApplication.getIdeVersion());
					p2.IsSinglePackagePlatform = true;
					_platforms.Add(platformName, p2);
					return;
				}
			}

			if (p.get("platformswithoutpackage") != "true")
			{
				foreach (var s in _folder.GetDirectories())
				{
					if (File.Exists(s.FullName + "\\boards.txt") == false)
					{
						continue;
					}
					// Reserved names are compared in lower case, so "Tools" is skipped as well.
					if (reservedDirs.IndexOf(s.Name.ToLower()) > -1)
						continue; //ignores Arduino's prebuilt target utility folders

					var name = s.Name;
					var targetPlatform = new MCUTargetPlatform(this, name, s);
					targetPlatform.setVersion(mcuApplication.getIdeVersion());
					_platforms.Add(name, targetPlatform);
				}
			}
		}

	}
}
