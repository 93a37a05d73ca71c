/*
 * Holds one contributed library together with the releases group it was listed under; the
 * constructor sets both, and they are kept as public fields.
 */
using Visual.Micro.ContentAPI.contributions.libraries.ui;


namespace Visual.Micro.ContentAPI.contributions.libraries.ui {
  public class InstallableNodeArgs {
    public ContributedLibrary cp;
    public LibrariesIndexTableModel.ContributedLibraryReleases cp_rels;
    public InstallableNodeArgs(ContributedLibrary _cp,
        LibrariesIndexTableModel.ContributedLibraryReleases _cp_rels) {
      cp = _cp;
      cp_rels = _cp_rels;
    }
  }
}
