/*
 * Provides two base tree-node types, one for sections of the installed-system manager tree and one
 * for the help-reference manager tree. Each one keeps a reference to its manager UI, which
 * redraw(ui) sets and the parameterless redraw reuses. Each can also caption itself with a count
 * of its child nodes.
 */
using System;

using System.Windows.Forms;

using Visual.Micro.TorneZaAPI;
using Visual.Micro.ContentAPI.contributions.ui;

namespace Visual.Micro.MicroManager.IdeInstalledSystemManager {
    public class IdeInstalledSystemManagerUIListItemSectionBase : DownloadManagerUISortableTreeNode
    {
        public IdeInstalledSystemManagerUI managerUI;

        /// <summary>
        /// Replays redraw with the stored managerUI, so that field must already hold a value from
        /// an earlier redraw(ui) call or a direct assignment.
        /// </summary>
        public virtual void redraw()
        {
            redraw(managerUI);
        }
        public virtual void redraw(IdeInstalledSystemManagerUI ui)
        {
            managerUI = ui;
            this.Text = "Base library ui node";
        }

        internal void HandleException(string type, Exception ex)
        {
            AddError(type, ex);
        }

        public void SetTextWithItemCount(string s)
        {
            SetTextWithItemCount(s,1);
        }
        /// <summary>
        /// The count is added only once there are at least iMin children. For example, "Boards"
        /// with three children becomes "Boards (3)" when iMin is 1, and stays "Boards" when there
        /// are no children.
        /// </summary>
        public void SetTextWithItemCount(string s,int iMin)
        {
            if (Nodes.Count >= iMin)
                Text = s + " (" + (Nodes.Count).ToString() + ")";
            else
                Text = s;
        }
    }
    public class IdeHelpReferenceManagerUIListItemSectionBase : DownloadManagerUISortableTreeNode
    {
        public IdeHelpReferenceManagerUI managerUI;

        /// <summary>
        /// Same contract as the installed-system section: the stored managerUI is passed back into
        /// redraw(ui).
        /// </summary>
        public virtual void redraw()
        {
            redraw(managerUI);
        }
        public virtual void redraw(IdeHelpReferenceManagerUI ui)
        {
            managerUI = ui;
            this.Text = "Base help references ui node";
        }

        internal void HandleException(string type, Exception ex)
        {
            AddError(type, ex);
        }

        public void SetTextWithItemCount(string s)
        {
            SetTextWithItemCount(s,1);
        }
        public void SetTextWithItemCount(string s,int iMin)
        {
            if (Nodes.Count >= iMin)
                Text = s + " (" + (Nodes.Count).ToString() + ")";
            else
                Text = s;
        }
    }
}
