/*
 * When a tool path does not exist and still holds an unresolved {runtime.tools.NAME.path}
 * placeholder, obtains tool NAME through MicroToolDownloader, records its folder under
 * runtime.tools.NAME.path in both settings maps, and returns the debug settings' "path" value
 * re-expanded. In every other case, including errors, which are reported to the message consumer,
 * the input path is returned unchanged.
 */
using System;
using System.IO;
using Visual.Micro.Utils;
using Visual.Micro.TorneZaAPI.debug;

namespace MicroToolHelper
{
    public class MicroToolInstallHelper
    {
        public static String ToolInstallerValidatePath(IdeMessageConsumer oStatusApp, string toolPath, MCUPreferencesMap BuildSettings, MCUPreferencesMap dbgSettings, bool encodeStrings = true)
        {
            if (toolPath != "")
            {
                try
                {
                    if (!Directory.Exists(toolPath))
                    {
                        if (toolPath.Contains("{runtime.tools.") && toolPath.Contains(".path}"))
                        {
                            // 15 is the length of "{runtime.tools.", so
                            // "{runtime.tools.xyz.path}/bin" yields "xyz" once the text from
                            // ".path}" onward is cut below.
                            string toolname = toolPath.Substring(toolPath.IndexOf("{runtime.tools.") + 15);
                            toolname = toolname.Substring(0, toolname.IndexOf(".path}"));
                            string toolDir = MicroToolDownloader.DownloadIfNotExists(oStatusApp, dbgSettings, toolname);
                            if (!String.IsNullOrEmpty(toolDir))
                            {
                                // Both maps get the same folder so later expansions in build and
                                // debug settings agree.
                                dbgSettings.put("runtime.tools." + toolname + ".path",  toolDir);
                                BuildSettings.put("runtime.tools." + toolname + ".path", toolDir);
                                // The result is the debug settings' own "path" value expanded
                                // again, not toolPath with its placeholder replaced.
                                return String.Join(" ", CompilerStringReplacer.formatAndSplit(dbgSettings.get("path"), dbgSettings, true, false, false,false,encodeStrings));
                            }
                        }
                    }
                }
                catch(Exception e)
                {
                    oStatusApp.builderMessage("Tool download helper failed: " + toolPath+ "\r\n"+e.ToString());
                }
            }
            return toolPath;
        }
    }
}
