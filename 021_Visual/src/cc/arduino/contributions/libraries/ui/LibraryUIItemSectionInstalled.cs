/*
 * Builds the library manager's tree: a root node whose redraw creates one section per view
 * (installed, available updates, Arduino-authored, authors, maintainers, categories and all
 * libraries) and asks each section to redraw itself. Each section walks the same filtered release
 * list from getContribModel().getReleasesUIFiltered(), picks one release per library, and adds
 * LibraryUIItemNode children. Each child's Tag is an InstallableNodeArgs holding that release and
 * its release set. Libraries with an installed release are drawn in gray, and each tooltip tells
 * what a click will do. The grouping sections add intermediate nodes keyed by Name and refresh
 * their counts after every insert, and an exception on one library is handled before the loop
 * moves on.
 */
using System;
using System.Windows.Forms;
using System.Drawing;
using cc.arduino.contributions.ui;
using Microsoft.Win32;
using Newtonsoft.Json.Linq;
using System.Linq;
using cc.arduino.contributions.libraries;
using cc.arduino.contributions;
using Visual.Micro.SolutionManager;


namespace cc.arduino.contributions.libraries.ui
{
	public class LibraryUIListItemRoot : LibraryUIListItemSectionBase
	{
		public override void redraw(LibraryManagerUI ui)
		{
			managerUI = ui;
			// Clearing first makes redraw repeatable: each call rebuilds every section from the
			// current model instead of appending to the previous tree.
			Nodes.Clear();
			Text = "Library Installer (Beta)";
			
			ToolTipText=@"This list contains a combined list of all downloable and all installed (discovered) libraries

Info panel when hovering each library shows if a library is available for download
Names are shown in a lighter color if they are installed
Click to automatically download (when required) and install or to uninstall
Downloaded libraries are stored in a staging area and remain after uninstall";

			LibraryUIListItemRoot nodeSource = this;

			// iSortInt numbers the sections in creation order, starting at 1 for Installed.
			int iSortInt = 1;
			LibraryUIListItemSectionInstalled nodeInstalled = new LibraryUIListItemSectionInstalled();
			nodeInstalled.SortInt = iSortInt;
			nodeInstalled.redraw(managerUI);
			// Installed, Available Updates and Arduino are attached only when they found at least
			// one library; Authors, Maintainers, Categories and All are always attached, even when
			// empty.
			if (nodeInstalled.Nodes.Count > 0)
				nodeSource.Nodes.Add(nodeInstalled);
			iSortInt++;

			LibraryUIListItemSectionNewReleases nodeNewReleases = new LibraryUIListItemSectionNewReleases();
			nodeNewReleases.SortInt = iSortInt;
			nodeNewReleases.redraw(managerUI);
			if (nodeNewReleases.Nodes.Count > 0)
				nodeSource.Nodes.Add(nodeNewReleases);
			iSortInt++;

			LibraryUIListItemSectionArduino nodeArduino = new LibraryUIListItemSectionArduino();
			nodeArduino.redraw(managerUI);
			if (nodeArduino.Nodes.Count > 0)
				nodeSource.Nodes.Add(nodeArduino);
			nodeArduino.SortInt = iSortInt;
			iSortInt++;

			LibraryUIListItemSectionAuthors nodeAuthors = new LibraryUIListItemSectionAuthors();
			nodeAuthors.redraw(managerUI);
			nodeSource.Nodes.Add(nodeAuthors);
			nodeAuthors.SortInt = iSortInt;
			iSortInt++;

			LibraryUIListItemSectionMaintainers nodeContributors = new LibraryUIListItemSectionMaintainers();
			nodeContributors.redraw(managerUI);
			nodeSource.Nodes.Add(nodeContributors);
			nodeContributors.SortInt = iSortInt;
			iSortInt++;

			LibraryUIListItemSectionCategories nodeCategories = new LibraryUIListItemSectionCategories();
			// Categories and All are attached before their redraw, while the earlier sections
			// redraw first so that their child count can decide whether they are attached.
			nodeSource.Nodes.Add(nodeCategories);
			nodeCategories.redraw(managerUI);
			nodeCategories.SortInt = iSortInt;
			iSortInt++;

			LibraryUIListItemSectionAllLibraries nodeAll = new LibraryUIListItemSectionAllLibraries();
			nodeSource.Nodes.Add(nodeAll);
			nodeAll.redraw(managerUI);
			nodeAll.SortInt = iSortInt;

			// The list counts as unfiltered when UIKeywordFilter is null, has no entries, or holds
			// a single null or empty string; for example a filter of [""] is unfiltered, while
			// ["servo"] is filtered.
			bool bNotFiltered = false;
			var a = getContribModel().UIKeywordFilter;
			if(  a==null || a.Count()==0
				||(a.Count()==1 && String.IsNullOrEmpty(a[0]))
				)bNotFiltered =true;

			// This replaces the SortInt given to All above with 0.
			nodeAll.SortInt = 0;
			if (bNotFiltered)
			{
				// Without a filter only Categories and the root open; with a keyword filter All
				// opens and Categories opens down through every category group, so matches show
				// without further clicks.
				nodeCategories.Expand();
				nodeSource.Expand();
			}
			else
			{
				nodeAll.Expand();
				nodeCategories.ExpandAll();
				nodeSource.Expand();
			}


		}
	}

	public class LibraryUIListItemSectionInstalled : LibraryUIListItemSectionBase
	{
		public override void redraw(LibraryManagerUI ui)
		{
			managerUI = ui;
			try
			{
				foreach (LibrariesIndexTableModel.ContributedLibraryReleases libReleases in getContribModel().getReleasesUIFiltered())
				{
					try
					{
						// Only libraries with an installed release get a node here, and both the
						// list item and the installer target are that installed release, so a
						// click acts on the installed version.
						var libInstalled = libReleases.getInstalled();
						if (libInstalled != null)
						{
							var libLatest = libReleases.getLatest();
							var node = new LibraryUIItemNode();
							node.LibraryReleaseForListItem = libInstalled;
							node.LibraryReleaseForInstaller = libInstalled;
							node.LibraryReleases = libReleases;
							node.Tag = new InstallableNodeArgs(libInstalled, libReleases);
							var s1 = libInstalled.isInstalled() ? "" : "";
							var s2 = libInstalled.isReadOnly() ? " built-in" : "";
							// Only arguments 0, 2 and 4 appear in the format, giving "Name
							// built-in by Author " for a read-only release; s1 is empty in both
							// branches.
							node.Text = string.Format("{0}{2} by {4} {1}\r\n", (libInstalled.LessVerboseNameForUI), s1, s2, libInstalled.getParsedVersion(), libInstalled.AuthorForUISmall, libInstalled.getMaintainer());
							var upgradeMessage = "";
							// Read-only marks a built-in copy; a writable install whose first
							// listed release is read-only gets the revert message, and any other
							// install gets the uninstall message.
							if (libInstalled.isReadOnly())
								upgradeMessage = "This is a built-in ide library. ";
							else if (!libInstalled.isReadOnly() && libReleases.releases.First.Value.isReadOnly())
								upgradeMessage = "Click to revert to the built-in version";
							else upgradeMessage = "Click here to uninstall this library version. ";
							node.ForeColor = Color.Gray;
							node.ToolTipText = String.Format("{0} version {1}. {2} ", libInstalled.name, libInstalled.getParsedVersion(), upgradeMessage);
							Nodes.Add(node);
						}
					}
					catch (Exception ex) { HandleException("redraw release", ex); }
				}
			}
			catch (Exception ex) { HandleException("redraw releases", ex); }
			SetTextWithItemCount("Installed", 2);
			// A section with one to three entries opens automatically; an empty or longer one
			// stays collapsed.
			if (Nodes.Count > 0 && Nodes.Count <= 3)
				Expand();
		}
	}

	public class LibraryUIListItemSectionAllLibraries : LibraryUIListItemSectionBase
	{
		public override void redraw(LibraryManagerUI ui)
		{
			managerUI = ui;
			try
			{
				// Every library in the filtered list gets a node in this section, whether
				// installed or not.
				foreach (LibrariesIndexTableModel.ContributedLibraryReleases libReleases in getContribModel().getReleasesUIFiltered())
				{
					try
					{
						var libLatest = libReleases.getLatest();
						var node = new LibraryUIItemNode();
						// The node is attached before its text is set, so a failure later in this
						// iteration still leaves a partly filled node in the section.
						Nodes.Add(node);
						node.Text = string.Format("{0} by {1}", libLatest.LessVerboseNameForUI, libLatest.AuthorForUISmall);
						if (libReleases.getInstalled() != null)
						{
							// Selection rule: with no install, or with a built-in install that
							// differs from the latest, the latest release is selected; otherwise
							// the installed release is selected. The selection feeds the list
							// item, installer target and Tag below.
							if (libReleases.getInstalled().isReadOnly()
								&& !libReleases.getInstalled().Equals(libLatest))//the installed version is no longer available at the node level
								libReleases.select(libLatest); //use the latest instead
							else
								libReleases.select(libReleases.getInstalled());
							node.ForeColor = Color.Gray;
						}
						else
						{
							libReleases.select(libLatest);
						}
					var libSelected = libReleases.getSelected();
						node.LibraryReleaseForListItem = libSelected;
						node.LibraryReleaseForInstaller = libSelected;
						node.LibraryReleases = libReleases;
						node.Tag = new InstallableNodeArgs(libSelected, libReleases);
						var upgradeMessage = "";

						// Trace for a built-in selected release that is not the latest: the first
						// if sets the install-latest message, the second if fails on Equals, and
						// both else-if tests fail because the release is installed and read-only,
						// so that message stands.
						if (libSelected.isInstalled() && libSelected.isReadOnly() && !libLatest.Equals(libSelected))
							upgradeMessage = "This is a built-in ide library. Click to install the latest release if available. ";
						if (libSelected.isInstalled() && libSelected.isReadOnly() && libLatest.Equals(libSelected))
							upgradeMessage = "This is a built-in ide library. It can not be removed.";
						else if (!libSelected.isInstalled())
							upgradeMessage = "Click here to install. ";
						else if (libSelected.isInstalled() && !libSelected.isReadOnly())
							upgradeMessage = "Click here to uninstall. ";
						node.ToolTipText = String.Format("{0} version {1}. {2}", libSelected.name, libSelected.getParsedVersion(), upgradeMessage);

						// One child per release, each with its own InstallableNodeArgs so a click
						// on a child targets that exact release; its SortInt is the number
						// VersionHelper derives from the parsed version.
						foreach (var lib in libReleases.releases)
						{
							var sub_node = new DownloadManagerUISortableTreeNode();
							sub_node.SortInt = VersionHelper.valueOf(lib.getParsedVersion());
							sub_node.Tag = lib;
							if (lib.isInstalled())
							{
								sub_node.ForeColor = Color.Gray;
							}
							sub_node.Tag = new InstallableNodeArgs(lib, libReleases);
							var s1 = lib.isInstalled() ? "" : "";
							var s2 = lib.isReadOnly() ? " built-in" : "";
							sub_node.Text = string.Format("{0} {3}{2} by {4} {1}\r\n", lib.name, s1, s2, lib.getParsedVersion(), lib.AuthorForUISmall, lib.maintainer);
							var upgradeMessageSub = "";

							// Child tooltips carry a click hint only for releases that are neither
							// installed nor read-only.
							if (!lib.isInstalled() && !lib.isReadOnly())
								upgradeMessageSub = "Click to install";
							sub_node.ToolTipText = String.Format("{0} version {1}. {2}", lib.name, lib.getParsedVersion(), upgradeMessageSub);

							node.Nodes.Add(sub_node);
						}
						// A single release adds nothing beyond the parent, so its child is
						// removed; with more, the count is appended, e.g. three releases give
						// "Name by Author (3)".
						if (node.Nodes.Count == 1)
						{
							node.Nodes.Clear();
						}
						else
						{
							node.Text = node.Text + " (" + node.Nodes.Count.ToString() + ")";
						}
					}
					catch (Exception ex) { HandleException("redraw release", ex); }
				}
			}
			catch (Exception ex) { HandleException("redraw releases", ex); }
			// The count is of library nodes, not releases, because release nodes sit under each
			// library node.
			Text = String.Format("All ({0})", Nodes.Count.ToString());			
		}
	}

	public class LibraryUIListItemSectionNewReleases : LibraryUIListItemSectionBase
	{
		public override void redraw(LibraryManagerUI ui)
		{
			managerUI = ui;
			try
			{
				foreach (LibrariesIndexTableModel.ContributedLibraryReleases libReleases in getContribModel().getReleasesUIFiltered())
				{
					try{
					var libInstalled = libReleases.getInstalled();
					var libLatest = libReleases.getLatest();
					// Only installed libraries whose installed release differs from the latest
					// qualify; the node offers the latest release, so a click installs the newer
					// version.
					if (libInstalled != null)
					{
						if (!libInstalled.Equals(libLatest))
						{
							var node = new LibraryUIItemNode();
							node.LibraryReleaseForListItem = libLatest;
							node.LibraryReleaseForInstaller = libLatest;
							node.LibraryReleases = libReleases;
							node.Tag = new InstallableNodeArgs(libLatest, libReleases);
							var upgradeMessage = "";
							node.ToolTipText = String.Format("The currently installed version of the {0} library is {1}. Click here to install version {2}", libReleases.name, libInstalled.getParsedVersion(), libLatest.getParsedVersion());
							var s2 = libInstalled.isReadOnly() ? "" : "";
							// upgradeMessage and s2 are empty strings here, so the text is the
							// name, " by ", the author and a trailing space.
							node.Text = string.Format("{0}{2} by {4} {1}"
													, libLatest.LessVerboseNameForUI
													, upgradeMessage
													, s2
													, libLatest.getParsedVersion()
													, libLatest.AuthorForUISmall
													, libLatest.maintainer);
							Nodes.Add(node);
						}
					}
					}
					catch (Exception ex) { HandleException("redraw release", ex); }
				}
			}
			catch (Exception ex) { HandleException("redraw releases", ex); }
			SetTextWithItemCount("Available Updates", 2);
			if (Nodes.Count > 0 && Nodes.Count <= 3)
				Expand();
		}
	}

	public class LibraryUIListItemSectionCategory : LibraryUIListItemSectionBase
	{
	}

	public class LibraryUIListItemSectionCategories : LibraryUIListItemSectionBase
	{
		public override void redraw(LibraryManagerUI ui)
		{
			managerUI = ui;
			try
			{
				foreach (LibrariesIndexTableModel.ContributedLibraryReleases libReleases in getContribModel().getReleasesUIFiltered())
				{
					try{
						var libLatest = libReleases.getLatest();
						// A library without a latest release is skipped.
						if (libLatest != null)
						{
							var node = new LibraryUIItemNode();
							node.LibraryReleaseForListItem = libLatest;
							node.LibraryReleaseForInstaller = libLatest;
							node.LibraryReleases = libReleases;
							node.Tag = new InstallableNodeArgs(libLatest, libReleases);
							var s1 = libLatest.isInstalled() ?"" : "";
							var s2 = libLatest.isReadOnly()? " built-in":"";

							node.Text = string.Format("{0}{2} by {4} {1}"
								, libLatest.LessVerboseNameForUI
								, s1
								, s2
								, libLatest.getParsedVersion()
								, libLatest.AuthorForUISmall 
								,libLatest.maintainer
								);
							// Gray marks any installed release of the library, even when the
							// installed one is not this latest release.
							if(libReleases.getInstalled() != null)
								node.ForeColor =Color.Gray;
							var upgradeMessage = "";
							if (!libLatest.isInstalled() && !libLatest.isReadOnly())
								upgradeMessage = "Click to install";
							node.ToolTipText = String.Format("{0} version {1}. {2}", libLatest.name, libLatest.getParsedVersion(), upgradeMessage);

							// Category groups use the category as Name, which is the key that
							// TreeNodeCollection.ContainsKey and the string indexer look up, so
							// libraries sharing a category land in one group.
							if (!Nodes.ContainsKey(libLatest.getCategory()))
							{
								LibraryUIListItemSectionCategory category = new LibraryUIListItemSectionCategory();
								category.Text = libLatest.getCategory();
								category.Name = libLatest.getCategory();
								Nodes.Add(category);
							}
							// The group's text is recomputed after every insert, so it always
							// counts the libraries added so far.
							Nodes[libLatest.getCategory()].Nodes.Add(node);
							((LibraryUIListItemSectionBase)Nodes[libLatest.getCategory()]).SetTextWithItemCount(libLatest.getCategory(), 2);
						}
					}
					catch (Exception ex) { HandleException("redraw release", ex); }
				}
			}
			catch (Exception ex) { HandleException("redraw releases", ex); }
			SetTextWithItemCount("Categories", 2);
		}
	}

	public class LibraryUIListItemSectionBuiltIn : LibraryUIListItemSectionBase
	{
		public override void redraw(LibraryManagerUI ui)
		{
			managerUI = ui;
			try
			{
				foreach (LibrariesIndexTableModel.ContributedLibraryReleases libReleases in getContribModel().getReleasesUIFiltered())
				{
					try
					{
						var libInstalled = libReleases.getInstalled();
						ContributedLibrary lib;
						// Without an install, the first listed release is examined instead; only
						// read-only results are shown, so this section holds built-in libraries.
						if (libInstalled == null)
							lib = libReleases.releases.First.Value;
						else
							lib = libInstalled;
						if (lib != null)
						{
							if (lib.isReadOnly())
							{
								var libLatest = libReleases.getLatest();
								var node = new LibraryUIItemNode();
								node.LibraryReleaseForListItem = lib;
								// The list item shows the built-in release, while the installer
								// target and Tag use the latest release, so clicking acts on the
								// latest.
								node.LibraryReleaseForInstaller = libLatest;
								node.LibraryReleases = libReleases;
								node.Tag = new InstallableNodeArgs(libLatest, libReleases);
								var s1 = libLatest.isInstalled() ? "": "";
								node.Text = string.Format("{0}{2} by {4} {1}"
														  , lib.LessVerboseNameForUI
														  , s1
														  , ""
														  , lib.getParsedVersion(), lib.AuthorForUISmall, lib.maintainer);
								if (libLatest.isInstalled())
									node.ForeColor = Color.Gray;
								var upgradeMessage = "";
								// The built-in message needs the latest release to be installed,
								// read-only and equal to the shown one; if the latest is not
								// installed the tooltip offers it, and otherwise there is no
								// message.
								if (libLatest.isInstalled() && libLatest.isReadOnly() && libLatest.Equals(lib))
									upgradeMessage = "This is a built-in ide library.";
								else if (!libLatest.isInstalled())
									upgradeMessage = string.Format("The latest version is {0}, click here to install it.", libLatest.getParsedVersion());
								node.ToolTipText = String.Format("{0} version {1}. {2}", lib.name, lib.getParsedVersion(), upgradeMessage);
								Nodes.Add(node);
							}
						}
					}
					catch (Exception ex) { HandleException("redraw release", ex); }
				}
			}
			catch (Exception ex) { HandleException("redraw releases", ex); }
			SetTextWithItemCount("Built-in ide libraries", 2);
		}
	}

	public class LibraryUIListItemSectionArduino : LibraryUIListItemSectionBase
	{
		public override void redraw(LibraryManagerUI ui)
		{
			managerUI = ui;
			try
			{
				foreach (LibrariesIndexTableModel.ContributedLibraryReleases libReleases in getContribModel().getReleasesUIFiltered())
				{
					try {
						var libLatest = libReleases.getLatest();
						if (libLatest != null)
						{
							var libInstaller = libReleases.getLatest();
							// The author check is case-insensitive through ToLower; a null author
							// throws, and the per-library catch handles it and moves on to the
							// next library.
							if (libLatest.author.ToLower() == "arduino" && libLatest.Equals(libInstaller))
							{
								var node = new LibraryUIItemNode();
								node.LibraryReleaseForListItem = libLatest;
								node.LibraryReleaseForInstaller = libInstaller;
								node.LibraryReleases = libReleases;
								node.Tag = new InstallableNodeArgs(libInstaller, libReleases);
								var s1 = libLatest.isInstalled() ? "" : "";
								var s2 = libLatest.isReadOnly() ? " built-in" : "";
								node.Text = string.Format("{0}{2} by {4} {1}"
														  , libLatest.LessVerboseNameForUI
														  , s1
														  , s2
														  , libLatest.getParsedVersion(), libLatest.AuthorForUISmall, libLatest.maintainer);
								if (libReleases.getInstalled() != null)
									node.ForeColor =Color.Gray;
								var upgradeMessage = "";
								// The built-in message applies when the latest release is
								// installed and is itself the read-only first listed release.
								if (libInstaller.isInstalled() && libReleases.releases.First.Value.isReadOnly() && libInstaller.Equals(libReleases.releases.First.Value))
									upgradeMessage = "This is a built-in ide library";
								else if (!libInstaller.isInstalled())
									upgradeMessage = string.Format("The latest version is {0}, click here to install it.", libInstaller.getParsedVersion());

								node.ToolTipText = String.Format("{0} version {1}. {2}", libLatest.name, libLatest.getParsedVersion(), upgradeMessage);
								
								Nodes.Add(node);
							}

						}
					}
					catch (Exception ex) { HandleException("redraw release", ex); }
				}
			}
			catch (Exception ex) { HandleException("redraw releases", ex); }
			SetTextWithItemCount("Arduino", 2);
		}
	}

	public class LibraryUIListItemSectionMaintainer : LibraryUIListItemSectionBase
	{
		public LibraryUIListItemSectionMaintainer()
		{
		}
	}

	public class LibraryUIListItemSectionMaintainers : LibraryUIListItemSectionBase
	{
		public override void redraw(LibraryManagerUI ui)
		{
			managerUI = ui;
			try
			{
				foreach (LibrariesIndexTableModel.ContributedLibraryReleases libReleases in getContribModel().getReleasesUIFiltered())
				{
					try
					{
						var libLatest = libReleases.getLatest();
						if (libLatest != null)
						{
							var libInstaller = libReleases.getLatest();
							var node = new LibraryUIItemNode();
							node.LibraryReleaseForListItem = libLatest;
							node.LibraryReleaseForInstaller = libLatest;
							node.LibraryReleases = libReleases;
							node.Tag = new InstallableNodeArgs(libLatest, libReleases);
							var s1 = libLatest.isInstalled() ?"" : "";
							var s2 = libLatest.isReadOnly() ? " built-in" : "";
							node.Text = string.Format("{0}{2} by {4} {1}"
									, libLatest.LessVerboseNameForUI
									, s1
									, s2
									, libLatest.getParsedVersion()
									, libLatest.AuthorForUISmall
									,libLatest.maintainer
								);
							if (libReleases.getInstalled() != null)
								node.ForeColor =Color.Gray;
							var upgradeMessage = "";
							if (libInstaller.isInstalled() && libReleases.releases.First.Value.isReadOnly() && libInstaller.Equals(libReleases.releases.First.Value))
								upgradeMessage = "This is a built-in ide library";
							else if (!libInstaller.isInstalled())
								upgradeMessage = string.Format("The latest version is {0}, click here to install it.", libInstaller.getParsedVersion());
							node.ToolTipText = String.Format("{0} version {1}. {2}", libLatest.name, libLatest.getParsedVersion(), upgradeMessage);

							// Maintainer groups are keyed by Name so one group collects all
							// libraries of a maintainer; creating a group has its own catch, which
							// reports the maintainer name.
							if (!Nodes.ContainsKey(libLatest.maintainer))
							{
								try
								{
									LibraryUIListItemSectionMaintainer maintainer = new LibraryUIListItemSectionMaintainer();
									maintainer.Text = libLatest.maintainer;
									maintainer.ToolTipText = libLatest.maintainer;
									maintainer.Name = libLatest.maintainer;
									Nodes.Add(maintainer);
								}
								catch(Exception ex) {HandleException(String.Format("Adding maintainer: {0}", libLatest.maintainer), ex); }
							}

							Nodes[libLatest.maintainer].Nodes.Add(node);
							((LibraryUIListItemSectionBase)Nodes[libLatest.maintainer]).SetTextWithItemCount(libLatest.maintainer, 2);
						}
					}
					catch (Exception ex) { HandleException("redraw release", ex); }
				}
			}
			catch (Exception ex) { HandleException("redraw releases", ex); }
			SetTextWithItemCount("Maintainers", 2);
			// Only a section with exactly one maintainer group opens automatically.
			if (Nodes.Count > 0 && Nodes.Count == 1)
				Expand();
		}
	}

	public class LibraryUIListItemSectionAuthor : LibraryUIListItemSectionBase
	{
		public LibraryUIListItemSectionAuthor()
		{
		}
	}

	public class LibraryUIListItemSectionAuthors : LibraryUIListItemSectionBase
	{
		public override void redraw(LibraryManagerUI ui)
		{
			managerUI = ui;
			try
			{
				foreach (LibrariesIndexTableModel.ContributedLibraryReleases libReleases in getContribModel().getReleasesUIFiltered())
				{
					try
					{
						var libLatest = libReleases.getLatest();
						if (libLatest != null)
						{
							var libInstaller = libReleases.getLatest();
							var node = new LibraryUIItemNode();
							node.LibraryReleaseForListItem = libLatest;
							node.LibraryReleaseForInstaller = libInstaller;
							node.LibraryReleases = libReleases;
							node.Tag = new InstallableNodeArgs(libLatest, libReleases);
							var s1 = libLatest.isInstalled() ?  "" : "";
							var s2 = libLatest.isReadOnly() ? " built-in" : "";
							// Unlike the other sections, this text includes the version, e.g.
							// "Name built-in version 1.2.0 by Author " for a read-only release.
							node.Text = string.Format("{0}{2} version {3} by {4} {1}"
									, libLatest.LessVerboseNameForUI
									, s1
									, s2
									, libLatest.getParsedVersion()
									, libLatest.AuthorForUISmall
									, libLatest.maintainer
								);
							if (libReleases.getInstalled() != null)
								node.ForeColor =Color.Gray;
							var upgradeMessage = "";
							if (libInstaller.isInstalled() && libReleases.releases.First.Value.isReadOnly() && libInstaller.Equals(libReleases.releases.First.Value))
								upgradeMessage = "This is a built-in ide library";
							else if (!libInstaller.isInstalled() && !libLatest.Equals(libInstaller))
								upgradeMessage = string.Format("The latest version is {0}, click here to install it.", libInstaller.getParsedVersion());
							node.ToolTipText = String.Format("{0} version {1}. {2}", libLatest.name, libLatest.getParsedVersion(), upgradeMessage);

							// Groups are keyed by the full author string, but their visible text
							// comes from AuthorForUISmall, set only through SetTextWithItemCount
							// below.
							if (!Nodes.ContainsKey(libLatest.author))
							{
								LibraryUIListItemSectionAuthor author = new LibraryUIListItemSectionAuthor();
								author.ToolTipText = libLatest.author;
								author.Name = libLatest.author;
								Nodes.Add(author);
							}
							Nodes[libLatest.author].Nodes.Add(node);
							((LibraryUIListItemSectionBase)Nodes[libLatest.author]).SetTextWithItemCount(libLatest.AuthorForUISmall, 2);
						}
					}
					catch (Exception ex) { MessageBox.Show("Error drawing authors"); HandleException("redraw release", ex); }
				}
			}
			catch (Exception ex) { HandleException("redraw releases", ex); }
			SetTextWithItemCount("Authors", 2);
			if (Nodes.Count > 0 && Nodes.Count == 1)
				Expand();
		}
	}

}
