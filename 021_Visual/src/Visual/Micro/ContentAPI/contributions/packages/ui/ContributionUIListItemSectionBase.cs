/*
 * Tree node base for one section of the contribution manager list: it keeps the manager UI passed
 * to redraw, reaches the table model and its index through that UI, and sets its caption with an
 * optional child count.
 */
namespace Visual.Micro.ContentAPI.contributions.packages.ui {
    using Visual.Micro.ContentAPI.contributions.ui;
    using System;
    
    
    public class ContributionUIListItemSectionBase : Visual.Micro.ContentAPI.contributions.ui.DownloadManagerUISortableTreeNode {
        
        public ContributionManagerUI managerUI;
        
        /// <summary>
        /// Redraws with the stored managerUI, so redraw(ui) or a direct assignment must have set it
        /// first; getIndex and getContribModel also dereference it.
        /// </summary>
        public virtual void redraw() {
            this.redraw(this.managerUI);
        }
        
        public virtual void redraw(ContributionManagerUI ui) {
            this.managerUI = ui;
            this.Text = "Base library ui node";
        }
        
        public Visual.Micro.ContentAPI.contributions.packages.ContributionsIndex getIndex() {
            return this.managerUI.getContribModel().getIndex();
        }
        
        public ContributionIndexTableModel getContribModel() {
            return this.managerUI.getContribModel();
        }
        
        internal void HandleException(string type, System.Exception ex) {
            this.AddError(type, ex);
        }
        
        public void SetTextWithItemCount(string s) {
            this.SetTextWithItemCount(s, 1);
        }
        
        /// <summary>
        /// With 3 child nodes and iMin 1, "Boards" becomes "Boards (3)". With no children it stays
        /// "Boards", so the one-argument overload never shows "(0)".
        /// </summary>
        public void SetTextWithItemCount(string s, int iMin) {
            if ((this.Nodes.Count >= iMin)) {
                this.Text = (s + " (" + this.Nodes.Count.ToString() + ")");
            }
            else {
                this.Text = s;
            }
        }
    }
}
