/*
 * Carries one platform release together with the release group it belongs to, so a tree node's Tag
 * can hand both to the code that handles the node.
 */
namespace Visual.Micro.ContentAPI.contributions.packages.ui {
    public class InstallableNodeArgs {
        public Visual.Micro.ContentAPI.contributions.packages.ContributedPlatform cp;
    
        public Visual.Micro.ContentAPI.contributions.packages.ui.ContributionIndexTableModel.ContributedPlatformReleases cp_rels;
        
        public InstallableNodeArgs(Visual.Micro.ContentAPI.contributions.packages.ContributedPlatform _cp, Visual.Micro.ContentAPI.contributions.packages.ui.ContributionIndexTableModel.ContributedPlatformReleases _cp_rels) {
            this.cp = _cp;
            this.cp_rels = _cp_rels;
        }
    }
}
