/*
 * Makes sure a named tool is present in a per-tool folder under the common application data
 * directory, fetching or updating it over HTTP. A static list of names lets later calls in the
 * same process skip the network once the folder exists. Otherwise a JSON info file is downloaded
 * and its text compared with the stored installed copy; on any difference the archive it names is
 * downloaded, extracted through MicroArchiver, and the info file renamed to become the new
 * installed marker. Download failures are reported through the message consumer and still return
 * the folder, while any other exception yields an empty string.
 */
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Net;
using System.IO;
using Visual.Micro;
using Visual.Micro.TorneZaAPI.debug;
using Visual.Micro.Utils;

namespace MicroToolHelper
{
    public class MicroToolDownloader
    {
        /// <summary>
        /// Tool names handled so far in this process; being static, the list lasts across all
        /// calls.
        /// </summary>
        static List<string> _hasCheckedForTool = new List<string>();
        /// <summary>
        /// Returns false the first time a name is seen, recording it, and true on every later call,
        /// so the first call for each tool always checks for updates.
        /// </summary>
        private static bool hasCheckedForTool(string toolName)
        {
            if (_hasCheckedForTool.Contains(toolName))
            {
                return true;
            }
            _hasCheckedForTool.Add(toolName);
            return false;
        }
        public static string DownloadIfNotExists(IdeMessageConsumer oStatusApp, Visual.Micro.Utils.MCUPreferencesMap lBuildSettings, string toolName)
        {
            string vmtoolsDir = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) +"\\torveza\\tools\\";
            string toolDir = vmtoolsDir +toolName;
            try
            {
                // The network is skipped only when the tool was checked earlier in this process
                // and its folder still exists.
                if (hasCheckedForTool(toolName) && Directory.Exists(toolDir))
                {
                    return toolDir;
                }
                // check that base tool directory exists
                if (!Directory.Exists(toolDir))
                {
                    Directory.CreateDirectory(toolDir);
                }
                // check for latest tool info, find download url and license, store latest install info
                string infoUrl = "https://tools.example/downloads/tools/" + toolName + "/";
                string toolInfoFileName = "vm-tool-info.json.txt";
                string toolInfoFilePath = Path.Combine(toolDir, toolInfoFileName);
                string installedInfoFilePath = Path.Combine(toolDir, "installed." + toolInfoFileName);
                // Stays empty when nothing has been installed yet, so any downloaded info then
                // counts as new.
                string installedInfo = "";
                if (File.Exists(installedInfoFilePath))
                {
                    installedInfo = File.ReadAllText(installedInfoFilePath);
                }
                using (WebClient browser = new WebClient())
                {
                    string toolInfoUrl = infoUrl + toolInfoFileName;
                    browser.Headers.Add("User-Agent", "VisualMicroToolDownloaderClient/1.0");
                    try
                    {
                        browser.DownloadFile(toolInfoUrl, toolInfoFilePath);
                    }
                    catch (Exception e1)
                    {
                        oStatusApp.builderMessage("Unable to check for latest OCD at " + toolInfoUrl);
                        oStatusApp.builderMessage(e1.Message);
                        // If the info file can't be fetched, the folder is returned with whatever
                        // it already holds.
                        return toolDir;
                    }
                }
                if(File.Exists(toolInfoFilePath))
                {
                    string latestInfo = File.ReadAllText(toolInfoFilePath);
                    JObject o = JObject.Parse(latestInfo);
                    string license = (string)o.SelectToken("licenseMessage");
                    string zip = (string)o.SelectToken("zip");
                    // A missing zip entry falls back to "<toolName>.zip" in the same download
                    // location.
                    if (string.IsNullOrEmpty(zip))
                    {
                        zip = toolName + ".zip";
                    }
                    string version = (string)o.SelectToken("version");
                    if (string.IsNullOrEmpty(version))
                    {
                        version = toolName;
                    }
                    string archivePath = toolDir + "\\" + zip;
                    // Reinstalls whenever the downloaded info text differs in any way from the
                    // stored copy; identical text means the installed tool is current.
                    if (latestInfo != installedInfo)
                    {
                        // do the install.
                        oStatusApp.builderMessage(" ");
                        oStatusApp.builderMessage(" ");
                        if (lBuildSettings.get("vm.runtime.upload.verbose") == "true")
                        {
                            oStatusApp.builderMessage("Downloading tool to " + archivePath);
                        }
                        oStatusApp.builderMessage("Installing tool. License: " + license);
                        try
                        { 
                            using (WebClient browser = new WebClient())
                            {
                                browser.Headers.Add("User-Agent", "VisualMicroToolDownloaderClient/1.0");
                                browser.DownloadFile(infoUrl + zip, archivePath);
                            }
                        }
                        catch (Exception e2)
                        {
                            oStatusApp.builderMessage("Unable to download latest version of the tool to " + archivePath);
                            oStatusApp.builderMessage(e2.Message);
                            return toolDir;
                        }
                        // Extraction targets the tools root rather than the tool folder, so the
                        // archive's own paths decide where its files land.
                        Visual.Micro.ZipHelpers.MicroArchiver.Extract(archivePath, vmtoolsDir);
                        if (File.Exists(installedInfoFilePath))
                        {
                            File.Delete(installedInfoFilePath);
                        }
                        // The info file becomes the installed marker only after extraction has
                        // finished, so a run that fails earlier keeps the old marker and the next
                        // run tries again.
                        File.Move(toolInfoFilePath, installedInfoFilePath);
                        File.Delete(archivePath);
                    }
                }
                return toolDir;
            }
            catch
            {

            }
            // Reached only when an exception was swallowed above; the install helper treats the
            // empty string as a failed download.
            return "";
        }

    }
}
