/*
 * Rebuilds the board platform installer tree under this root node. redraw adds three groups: all
 * platforms, installed platforms and available updates. It then walks each filtered release from
 * the contribution model once, adding a package node with its sorted versions and their boards, an
 * installed node when an installed version is found, and an update node when that version differs
 * from the latest. Each node's Tag carries an InstallableNodeArgs that pairs a platform with its
 * release. Each section runs in its own try block, so a failure in one leaves the others in place.
 */
using System.Linq;
using Visual.Micro.ContentAPI.contributions.packages.ui;

namespace Visual.Micro.ContentAPI.contributions.packages.ui {

	public class ContributionUIListItemRoot : ContributionUIListItemSectionBase {




		/// <summary>
		/// managerUI must be stored first, because showBoardNodesOfPackage reads
		/// managerUI.listUI.Font.
		/// </summary>
		public override void redraw(ContributionManagerUI ui) {
            this.managerUI = ui;

			var rootNode = this;
			rootNode.Text = "Board Platform Installer";
			rootNode.ToolTipText = "This list contains a list of downloable board installation packages managed by arduino.cc\r\n\r\nThe information panel when hovering this tree shows if a package (or version of a package) is available for download\r\nNames are shown in a lighter color if they are installed\r\nClick to automatically download (when required) and install or to uninstall\r\nDownloaded packages are stored in a staging area and remain after uninstall";

			var allPlatformsNode = new System.Windows.Forms.TreeNode();
			allPlatformsNode.Text = "All Platforms";
			allPlatformsNode.ToolTipText = "All board packages displayed by platform";
			rootNode.Nodes.Add(allPlatformsNode);

			var installedPlatformsNode = new System.Windows.Forms.TreeNode();
			installedPlatformsNode.Text = "Installed Platforms";
			installedPlatformsNode.ToolTipText = "Currently installed board packages. Click a package to uninstall packages that are not built into the IDE.";
			rootNode.Nodes.Add(installedPlatformsNode);

			var availableUpdates = new System.Windows.Forms.TreeNode();
			availableUpdates.Text = "Available Updates";
			availableUpdates.ToolTipText = "New releases for packages that are currently installed. Click a package to install it.";
			rootNode.Nodes.Add(availableUpdates);

			// Collects the latest platform of each release for which no version reports being
			// installed.
			var notInstalledPackages = new System.Collections.Generic.List<InstallableNodeArgs>();

			foreach (var release in getContribModel().getReleasesUIFiltered()) {
				ContributedPlatform latest = release.getLatest();
				var packageNode = new System.Windows.Forms.TreeNode();
				// Only the latest platform's name reaches the label, because the format string
				// uses {0} alone.
				packageNode.Text = string.Format("{0}",
									latest.Name,
									release.packager.Name,
									release.packager.Maintainer
									);
				// This Tag is replaced by an InstallableNodeArgs in both branches below.
				packageNode.Tag = release;
				allPlatformsNode.Nodes.Add(packageNode);


				ContributedPlatform installed = null;
				string versiondetails = "";
				try {
					if (installedPlatformsNode != null) {
						// The first installed version is taken; if it is read-only and more than
						// one version is installed, the last entry is used instead, so an added
						// version is preferred over a built-in one.
						var installedVersionsAvail = release.getInstalled();
						if (installedVersionsAvail != null) {
							// First throws on an empty collection; the catch below then leaves
							// installed null, and the package is treated as not installed.
							installed = installedVersionsAvail.Values.First();
							if (installed != null) {
								if (installed.isReadOnly() && installedVersionsAvail.Count > 1) {
									installed = release.getInstalled().Values.Last();
								} 
							}
						}
					}
				} catch {
					//yes this does happen a lot
				};

				// Installed packages are drawn gray, and their Tag points at the installed version
				// rather than the latest.
				if (installed != null) {
					packageNode.Tag = new InstallableNodeArgs(installed, release);
					packageNode.ForeColor = System.Drawing.Color.Gray;
					versiondetails += "installed version " + installed.getParsedVersion() + ", ";
				} else {
					packageNode.Tag = new InstallableNodeArgs(latest, release);
				}
				// A tooltip example is "Foo installed version 1.6.0, latest version is 1.8.0".
				versiondetails += "latest version is " + latest.getParsedVersion();
				packageNode.ToolTipText = string.Format("{0} {1}", latest.Name, versiondetails);

				try {
					// An update entry appears only when a version is installed and it does not
					// equal the latest.
					if (installed != null && !installed.Equals(latest)) {
						var update = latest;
						var updateNode = new System.Windows.Forms.TreeNode();
						updateNode.Tag = new InstallableNodeArgs(update, release);
						string installed2 = update.isInstalled() ? "" : "";
						string isbuiltin = update.isReadOnly() ? " built-in" : "";
						// Arguments {0}, {2} and {3} give labels such as "Foo built-in version
						// 1.8.0".
						updateNode.Text = string.Format("{0}{2} version {3} {1}", update.Name, installed2, isbuiltin, update.getParsedVersion());
						if (update.isInstalled()) updateNode.ForeColor = System.Drawing.Color.Gray;
						string uploadreleasing = "";
						if (!latest.Equals(installed))
							uploadreleasing = " is an available update for installed version " + installed.getParsedVersion();
						updateNode.ToolTipText = string.Format("{0} {2} {5}", update.Name, installed2, isbuiltin, update.getParsedVersion(), update.getParentPackage().Maintainer, uploadreleasing);
						availableUpdates.Nodes.Add(updateNode);
					}
				} catch {
				}

				try {
					var installedVersions = release.getInstalled();
					// A tooltip example is "Foo version 1.6.0 by Bar. The latest version is 1.8.0.
					// Click to uninstall"; read-only versions get no uninstall hint.
					if (installed != null) {
						var installedRelease = installed;
						var installedNode = new System.Windows.Forms.TreeNode();
						string installed2 = installedRelease.isInstalled() ? "" : "";
						if (installedRelease.isInstalled()) installedNode.ForeColor = System.Drawing.Color.Gray;
						string uploadreleasing = "";
						if (!latest.Equals(installedRelease))
							uploadreleasing = ". The latest version is " + latest.getParsedVersion();
						installedNode.Tag = new InstallableNodeArgs(installedRelease, release);
						var isbuiltin = installedRelease.isReadOnly() ? " built-in" : "";
						if (!installedRelease.isReadOnly()) uploadreleasing += ". Click to uninstall";
						installedNode.Text = string.Format("{0}{2} version {3}", installedRelease.Name, installed2, isbuiltin, installedRelease.getParsedVersion(), installedRelease.getParentPackage().Maintainer);
						installedNode.ToolTipText = string.Format("{0}{2} version {3} by {4}{5}", installedRelease.Name, installed2, isbuiltin, installedRelease.getParsedVersion(), installedRelease.getParentPackage().Maintainer, uploadreleasing);
						installedPlatformsNode.Nodes.Add(installedNode);
					}
				} catch {

				}

				try {
					bool thisPackageIsInstalled = false;
					// Versions are sorted newest first by the value of VersionHelper.valueOf, so
					// the highest version is listed at the top under its package.
					var version_sorted = from item in release.releases
										 orderby VersionHelper.valueOf(item.version) descending
										 select item;

					// Each version becomes a "Version x" child, drawn gray if installed, with its
					// boards beneath it.
					foreach (var platform in version_sorted) {
						var platformNode = new System.Windows.Forms.TreeNode();
						platformNode.Tag = platform;
						platformNode.Tag = new InstallableNodeArgs(platform, release);
						string installed2 = platform.isInstalled() ? "" : "";
						string builtin = platform.isReadOnly() ? "" : "";
						platformNode.Text = string.Format("Version {3}", platform.Name, installed2, builtin, platform.getParsedVersion());
						if (platform.isInstalled()) platformNode.ForeColor = System.Drawing.Color.Gray;
						string uploadreleasing = "";
						if (!latest.Equals(platform))
							uploadreleasing = ". The latest version is " + latest.getParsedVersion();
						platformNode.ToolTipText = string.Format("{0}{2} version {3} {5}", platform.Name, installed2, builtin, platform.getParsedVersion(), platform.getParentPackage().Maintainer, uploadreleasing);
						if (platform.isInstalled()) {
							thisPackageIsInstalled = true;
						}
						packageNode.Nodes.Add(platformNode);

						showBoardNodesOfPackage(platformNode, platform);
					}

					// Only packages with no installed version in any release entry are listed as
					// not installed, offered at their latest version.
					if (!thisPackageIsInstalled)
						notInstalledPackages.Add(new InstallableNodeArgs(latest, release));
				} catch {

				}

			}

			// Builds a "Not Installed" node with one child per collected package.
			if (notInstalledPackages.Count > 0) {
				var allPlatformsList = new System.Windows.Forms.TreeNode("Not Installed");
				allPlatformsList.ToolTipText = "This is a list of board packages that are not installed on this computer.";
				foreach (var notInstalledPackage in notInstalledPackages) {
					var platform = notInstalledPackage.cp;

					var platformNode = new System.Windows.Forms.TreeNode();
					platformNode.Tag = platform;
					// The Tag starts as the bare platform and is replaced by the args pair only
					// when that platform reports not installed.
					if (!platform.isInstalled()) platformNode.Tag = notInstalledPackage;
					string installer = "Click to install or upgrade ";
					string builtinPrefix = platform.isReadOnly() ? " built-in " : "";
					platformNode.Text = string.Format("{0} version {3}", platform.Name, installer, builtinPrefix, platform.getParsedVersion(), platform.getParentPackage().Maintainer);
					platformNode.ToolTipText = string.Format("{1}{0}{2} version {3}", platform.Name, installer, builtinPrefix, platform.getParsedVersion(), platform.getParentPackage().Maintainer);
					allPlatformsList.Nodes.Add(platformNode);

				}
			}

			// Counts are appended only after all children are added, so each title shows its final
			// total.
			installedPlatformsNode.Expand();
			tmpSetTextWithItemCount(installedPlatformsNode);
			availableUpdates.Expand();
			tmpSetTextWithItemCount(availableUpdates);
			allPlatformsNode.Expand();
			tmpSetTextWithItemCount(allPlatformsNode);
			rootNode.Expand();
		}

		/// <summary>
		/// Adds one italic child node per board of the given version, using a font derived from the
		/// manager list's font.
		/// </summary>
		private void showBoardNodesOfPackage(System.Windows.Forms.TreeNode nd, ContributedPlatform cp) {
			try {
				var minifont = new System.Drawing.Font(managerUI.listUI.Font, System.Drawing.FontStyle.Italic);
				foreach (var board in cp.Boards) {

					var boardNode = new System.Windows.Forms.TreeNode(board.Name);
					boardNode.NodeFont = minifont;
					boardNode.ToolTipText = board.Name;
					nd.Nodes.Add(boardNode);
				}
			} catch {
				//if the package.json is corrupt and couldnt be parsed
				//.. installed versions will not have data
			}
		}




		/// <summary>
		/// Appends the number of direct children, so "Installed Platforms" with three entries reads
		/// "Installed Platforms (3)"; calling it twice would append a second count.
		/// </summary>
		private void tmpSetTextWithItemCount(System.Windows.Forms.TreeNode nd) {
			nd.Text += string.Format(" ({0})", nd.Nodes.Count);
		}
	}
}
