/*
 * Tree nodes for the library manager: item nodes carry the release shown in the list, the release
 * the installer acts on and their release set; section nodes keep the manager UI from their last
 * redraw, reach the libraries index and model through it, and can show their child count in the
 * caption.
 */
using System;
using Visual.Micro.ContentAPI.contributions.ui;

namespace Visual.Micro.ContentAPI.contributions.libraries.ui
{
	public class LibraryUIItemNode : DownloadManagerUISortableTreeNode
	{
		private ContributedLibrary _LibraryReleaseForListItem;
		private ContributedLibrary _LibraryReleaseForInstaller;
		private LibrariesIndexTableModel.ContributedLibraryReleases _LibraryReleases;
		private bool DeleteAfterLibRemoval = false;
		// The node offers the latest release as an update of the installed one.
		public bool IsUpdateRelease;

		public ContributedLibrary LibraryReleaseForListItem
		{
			get { return _LibraryReleaseForListItem; }
			set { _LibraryReleaseForListItem = value; }
		}

		public ContributedLibrary LibraryReleaseForInstaller
		{
			get { return _LibraryReleaseForInstaller; }
			set { _LibraryReleaseForInstaller = value; }
		}

		public LibrariesIndexTableModel.ContributedLibraryReleases LibraryReleases
		{
			get { return _LibraryReleases; }
			set { _LibraryReleases = value; }
		}
	}

	public class LibraryUIListItemSectionBase : DownloadManagerUISortableTreeNode
	{
		public LibraryManagerUI managerUI;

		/// <summary>
		/// Reuses the stored managerUI; subclasses override redraw(ui) to set their own caption.
		/// </summary>
		public virtual void redraw()
		{
			redraw(managerUI);
		}

		public virtual void redraw(LibraryManagerUI ui)
		{
			managerUI = ui;
			Text = "Base library ui node";
		}

		/// <summary>
		/// Needs managerUI set first, by redraw(ui) or directly.
		/// </summary>
		public LibrariesIndex getIndex()
		{
			return managerUI.getContribModel().getIndexer().getIndex();
		}
		public LibrariesIndexTableModel getContribModel()
		{
			return managerUI.getContribModel();
		}

		internal void HandleException(String type, Exception ex)
		{
			AddError(type,ex);
		}

		public void SetTextWithItemCount(String s)
		{
			SetTextWithItemCount(s, 1);
		}

		/// <summary>
		/// "Installed" with 3 child nodes and iMin 1 becomes "Installed (3)"; with no child nodes
		/// it stays "Installed".
		/// </summary>
		public void SetTextWithItemCount(String s, int iMin)
		{
			if (Nodes.Count >= iMin)
				Text = s + " (" + Nodes.Count.ToString() + ")";
			else
				Text = s;
		}

	}
}
