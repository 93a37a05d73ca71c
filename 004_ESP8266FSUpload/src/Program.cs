/*
 * Builds the settings from the command line, then fills gaps from <build.path>/board.buildinfo
 * when that file exists, and hands the merged settings to ESP8266FS to create and upload the
 * image.
 */
using System;
using System.IO;

using System.Collections.Generic;
using Visual.Micro.Utils;

namespace ESP8266FSUpload
{
    class Program
    {
        /// <summary>
        /// The one shared settings object, passed by reference to ESP8266FS.
        /// </summary>
        internal static BoardPreferences boardPreferences;
        static void Main(string[] args)
        {

            boardPreferences = new BoardPreferences(args);

            string configPath = boardPreferences.get("build.path");
            if (!String.IsNullOrEmpty(configPath))
            {

                string configFile = Path.Combine(configPath, "board.buildinfo");

                if (File.Exists(configFile))
                {

                    var preferences = new MCUPreferencesMap();
                    preferences.load(File.ReadAllLines(configFile));

                    foreach (KeyValuePair<string, string> kvp in preferences)
                    {
                        // A file entry is used only when the command line left that key missing,
                        // empty or an unresolved "{key}" placeholder, so explicit arguments always
                        // win over the file.
                        if (String.IsNullOrEmpty(boardPreferences.get(kvp.Key)))
                        {
                            boardPreferences.put(kvp.Key, kvp.Value);
                        }
                    }
                }
            }



            ESP8266FS fs = new ESP8266FS(boardPreferences);

            fs.run();
        }
    }
}
