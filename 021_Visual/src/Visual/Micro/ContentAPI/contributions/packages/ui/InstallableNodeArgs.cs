namespace cc.arduino.contributions.packages.ui {
    /// <summary>
    /// Pairs a platform release with its release group so a tree click knows what to install or
    /// remove.
    /// </summary>
    public class InstallableNodeArgs {
        public cc.arduino.contributions.packages.ContributedPlatform cp;
    
        public cc.arduino.contributions.packages.ui.ContributionIndexTableModel.ContributedPlatformReleases cp_rels;
        
        public InstallableNodeArgs(cc.arduino.contributions.packages.ContributedPlatform _cp, cc.arduino.contributions.packages.ui.ContributionIndexTableModel.ContributedPlatformReleases _cp_rels) {
            this.cp = _cp;
            this.cp_rels = _cp_rels;
        }
    }
}
