namespace cc.arduino.contributions.packages.ui {
    using cc.arduino.contributions.ui;
    
    
    /// <summary>
    /// Tree node that carries the platform release shown in the list, the one to install, and the
    /// group of releases it belongs to.
    /// </summary>
    public class ContributionUIItemNode : cc.arduino.contributions.ui.DownloadManagerUISortableTreeNode {
        
        private cc.arduino.contributions.packages.ContributedPlatform _PlatformReleaseForListItem;
        
        private cc.arduino.contributions.packages.ContributedPlatform _PlatformReleaseForInstaller;
        
        private cc.arduino.contributions.packages.ui.ContributionIndexTableModel.ContributedPlatformReleases _PlatformReleases;
        
        public cc.arduino.contributions.packages.ContributedPlatform PlatformReleaseForListItem {
            get {
                return this._PlatformReleaseForListItem;
            }
            set {
                this._PlatformReleaseForListItem = value;
            }
        }
        
        public cc.arduino.contributions.packages.ContributedPlatform PlatformReleaseForInstaller {
            get {
                return this._PlatformReleaseForInstaller;
            }
            set {
                this._PlatformReleaseForInstaller = value;
            }
        }
        
        public cc.arduino.contributions.packages.ui.ContributionIndexTableModel.ContributedPlatformReleases PlatformReleases {
            get {
                return this._PlatformReleases;
            }
            set {
                this._PlatformReleases = value;
            }
        }
        
        private bool DeleteAfterLibRemoval;
    }
}
