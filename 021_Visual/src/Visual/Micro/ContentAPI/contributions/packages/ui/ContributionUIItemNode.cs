/*
 * Stores two platform releases and a release group on a sortable tree node. It adds no behaviour
 * of its own. Each getter and setter reads or writes its own backing field directly, with no
 * checks or derived state, so a value is stored exactly as given and callers must keep the three
 * values consistent themselves.
 */
namespace Visual.Micro.ContentAPI.contributions.packages.ui {
    using Visual.Micro.ContentAPI.contributions.ui;
    
    
    /// <summary>
    /// Tree node that carries the platform release shown in the list, the one to install, and the
    /// group of releases it belongs to.
    /// </summary>
    public class ContributionUIItemNode : Visual.Micro.ContentAPI.contributions.ui.DownloadManagerUISortableTreeNode {
        
        /// <summary>
        /// Kept separate from the installer release, and nothing here ties the two together, so
        /// setting one leaves the other unchanged.
        /// </summary>
        private Visual.Micro.ContentAPI.contributions.packages.ContributedPlatform _PlatformReleaseForListItem;
        
        private Visual.Micro.ContentAPI.contributions.packages.ContributedPlatform _PlatformReleaseForInstaller;
        
        private Visual.Micro.ContentAPI.contributions.packages.ui.ContributionIndexTableModel.ContributedPlatformReleases _PlatformReleases;
        
        public Visual.Micro.ContentAPI.contributions.packages.ContributedPlatform PlatformReleaseForListItem {
            get {
                return this._PlatformReleaseForListItem;
            }
            set {
                this._PlatformReleaseForListItem = value;
            }
        }
        
        public Visual.Micro.ContentAPI.contributions.packages.ContributedPlatform PlatformReleaseForInstaller {
            get {
                return this._PlatformReleaseForInstaller;
            }
            set {
                this._PlatformReleaseForInstaller = value;
            }
        }
        
        /// <summary>
        /// The setter replaces only the group reference and does not update either release field to
        /// match.
        /// </summary>
        public Visual.Micro.ContentAPI.contributions.packages.ui.ContributionIndexTableModel.ContributedPlatformReleases PlatformReleases {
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
