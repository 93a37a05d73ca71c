/*
 * Turns a debug tool's entry in the build settings into a Process ready to start. The tool's keys
 * are read from the "tools.<name>" subtree, its pattern is expanded and split into tokens, the
 * first token becomes the executable and the rest are joined with spaces as arguments. Both
 * methods first store the folder of build.source.path under build.project_path in the given
 * settings, so the pattern can use it and the settings keep that key afterwards. RunGdb uses
 * GetPreInitTool for a helper started before gdb and GetDebugStartTool in place of gdb.
 */
using System;
using Visual.Micro.Builder;
using System.Collections.Generic;
using Visual.Micro.Utils;
using System.Diagnostics;
using Visual.Micro.ToolHelpers;

namespace Visual.Micro.ToolHelpers
{
    class ToolLoader
    {
        /// <summary>
        /// Two-level lookup: the tool's pre_init.tool value names a second subtree inside
        /// "tools.&lt;debug tool&gt;". That subtree's keys are put over a map built from brd before
        /// "pattern" is read. Returns null when no pre-init tool is named. No streams are
        /// redirected here; RunGdb sets that up.
        /// </summary>
        internal static Process GetPreInitTool(string DebugTool, BuildSettings brd)
        {
            string projectPath = System.IO.Path.GetDirectoryName(brd.get("build.source.path"));
            brd.put("build.project_path", projectPath);
            string tool = "tools." + DebugTool;

            MCUPreferencesMap map = brd.createSubTree(tool);
            string preInitToolName = map.get("pre_init.tool");
            if (string.IsNullOrEmpty(preInitToolName))
                return null;

            MCUPreferencesMap toolPrefs = new MCUPreferencesMap(brd);
            toolPrefs.putAll(map.createSubTree(preInitToolName));
            string toolPattern = toolPrefs.get("pattern");
            List<string> ret = new List<string>();
            ret.InsertRange(0, CompilerStringReplacer.formatAndSplit(toolPattern, toolPrefs, true));
            string[] Pattern = new string[ret.Count];
            ret.CopyTo(Pattern, 0);

            return new Process()
            {
                StartInfo =
                {
                    CreateNoWindow = true,
                    FileName = Pattern[0],
                    Arguments =  string.Join(" ", Pattern, 1, Pattern.Length - 1),
                    UseShellExecute = false

                }
            };
        }
        /// <summary>
        /// Returns null when the tool has no pattern, and the caller then falls back to gdb. All
        /// three streams are redirected because RunGdb exchanges MI lines with this process.
        /// </summary>
        internal static Process GetDebugStartTool(string DebugTool, BuildSettings brd)
        {
            string projectPath = System.IO.Path.GetDirectoryName(brd.get("build.source.path"));
            brd.put("build.project_path", projectPath);
            string tool = "tools." + DebugTool;

            MCUPreferencesMap toolPrefs = new MCUPreferencesMap(brd);
            toolPrefs.putAll(brd.createSubTree(tool));
            string toolPattern = toolPrefs.get("pattern");
            if (string.IsNullOrEmpty(toolPattern))
                return null;
            List<string> ret = new List<string>();
            ret.InsertRange(0, CompilerStringReplacer.formatAndSplit(toolPattern, toolPrefs, true));
            string[] Pattern = new string[ret.Count];
            ret.CopyTo(Pattern, 0);

            return new Process()
            {
                StartInfo =
                {
                    CreateNoWindow = true,
                    FileName = Pattern[0],
                    Arguments =  string.Join(" ", Pattern, 1, Pattern.Length - 1),
                    UseShellExecute = false,
                    RedirectStandardOutput = true,
                    RedirectStandardError = true,
                    RedirectStandardInput = true,
                }
            };
        }



    }
}
