/*
 * Tree node that carries a sort key and the kind of key to sort on, starting with the node's text.
 */
namespace cc.arduino.contributions.ui {
    using cc.arduino.contributions.ui;
    
    
    public class DownloadManagerUISortableTreeNode : cc.arduino.contributions.ui.DownloadManagerUIListItem {
        
        private string _SortString;
        
        private int _SortNum;
        
        public DownloadManagerUITreeNodeSortTypes SortType = DownloadManagerUITreeNodeSortTypes.UseNodeText;
        
        /// <summary>
        /// A null string reverts to text sorting, but a non-null string leaves SortType as it was.
        /// </summary>
        public string SortString {
            get {
                return this._SortString;
            }
            set {
                this._SortString = value;
                if ((this._SortString == null)) {
                    this.SortType = DownloadManagerUITreeNodeSortTypes.UseNodeText;
                }
            }
        }
        
        /// <summary>
        /// Any assignment, including 0, switches to numeric sorting.
        /// </summary>
        public int SortInt {
            get {
                return this._SortNum;
            }
            set {
                this._SortNum = value;
                this.SortType = DownloadManagerUITreeNodeSortTypes.UseNumeric;
            }
        }
    }
}
