/*
 * View model for one application's IDE settings, filled from the entry in
 * SketchBase.mcuApplications that matches the given key. The location and URL setters set IsDirty
 * only when the value actually changes. The constructor assigns through those setters and then
 * clears IsDirty, so only later edits count as changes. Setting MCUApp keeps MCUAppCaption in step
 * with the matching entry's Caption.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using static Visual.Micro.LibShared;
using System;
using Visual.Micro.TorneZaAPI;

namespace Visual.Micro.WPFDialog
{
    public class IDELocationModel: ObservableObject
    {
        string mcuApp;
        public string MCUApp
        {
            get { return mcuApp; }
            set
            {
                // SetProperty returns true only on a real change, so the caption lookup is skipped
                // when the same key is set again. A key with no entry clears the caption.
                if (SetProperty(ref mcuApp, value))
                {
                    if (SketchBase.mcuApplications.ContainsKey(value))
                    {
                        MCUAppCaption= SketchBase.mcuApplications[value].Caption;
                    }
                    else
                    {
                        MCUAppCaption = null;
                    }
                }
            }
        }
        public string DownloadUrl { get; set; }
        string mcuAppCaption;
        public string MCUAppCaption {
            get { return mcuAppCaption; }
            set { SetProperty(ref mcuAppCaption, value); }
        }

        string ideFolderLocation;
        public string IDEFolderLocation
        {
            get { return ideFolderLocation; }
            // Marks the model dirty only when the value differs, so assigning the same path leaves
            // IsDirty as it was.
            set { if (SetProperty(ref ideFolderLocation, value))
                {IsDirty= true;}
            }
        }

        string sketchBookLocation;
        public string SketchBookLocation
        {
            get { return sketchBookLocation; }
            set {
                if (SetProperty(ref sketchBookLocation, value))
                    { IsDirty = true; }
            }
        }

        string downloadedBoardsLocation;
        public string DownloadedBoardsLocation
        {
            get { return downloadedBoardsLocation; }
            set {
                if (SetProperty(ref downloadedBoardsLocation, value))
                    { IsDirty = true; }
            }
        }

        string boardManagerURLs;

        public string BoardManagerURLs
        {
            get { return boardManagerURLs; }
            set {
                if (SetProperty(ref boardManagerURLs, value))
                    { IsDirty = true; }
            }
        }
        
        /// <summary>
        /// Plain property with no change notification, so a bound view does not see later
        /// assignments.
        /// </summary>
        public bool AllowBoardsContributions { get; set; }
        
        private bool? isAutoIDE;
        public bool? IsAutoIDE
        {
            get { return isAutoIDE; }
            set { SetProperty(ref isAutoIDE, value); }
        }
        /// <summary>
        /// Raises no notification. Four setters set it, and the constructor clears it.
        /// </summary>
        public bool IsDirty { get; set; }

        string hint;
        public string Hint { 
            get { return hint; }
            set { SetProperty(ref hint, value); }
        }
        public IDELocationModel(string mcuApp=null)
        {
            // With a null or unknown key, every property keeps its default: IsAutoIDE stays null
            // and IsDirty stays false.
            if (mcuApp != null && SketchBase.mcuApplications.ContainsKey(mcuApp))
            {
                var app = SketchBase.mcuApplications[mcuApp];
                this.MCUApp = mcuApp;
                this.SketchBookLocation = app.SketchbookPathUserChoice;
                this.IDEFolderLocation = app.IdePath;
                // Searching runs only when auto-IDE is on, the stored path is exactly the empty
                // string (null does not match), and an executable name is configured.
                if (app.IsAutoIDE && app.IdePath=="" && !string.IsNullOrEmpty(app.get("ide.exe_name")))
                {
                    try
                    {
                        // Any exception from the search is swallowed, leaving IDEFolderLocation as
                        // the empty stored path.
                        var finder = new MCUIdeLocationHelper();
                        finder.AppName = app.get("ide.exe_name");
                        this.IDEFolderLocation = finder.FindIdePath();
                    }
                    catch (Exception)
                    {
                        
                    }

                }
                this.BoardManagerURLs = app.AdditionalBoardSupportUrls;
                this.DownloadedBoardsLocation = app.IdeDownloadedContributionsFolderOverride;
                this.IsAutoIDE = app.IsAutoIDE;
                this.Hint = app.Hint;
                this.DownloadUrl = app.Url;
                this.AllowBoardsContributions = false;
                // Only the exact string "true" enables contributions; "True" or "1" leave it
                // false.
                if (app.get("ide.contributions.boards.allow") == "true")
                    this.AllowBoardsContributions = true;
                // Cleared here because the setter calls above marked the model dirty while
                // loading.
                this.IsDirty = false;
            }
        }
    }
}
