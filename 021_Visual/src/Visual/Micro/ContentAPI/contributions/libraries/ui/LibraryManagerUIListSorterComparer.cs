/*
 * Orders TreeView nodes for the library manager: when both nodes are
 * DownloadManagerUISortableTreeNode and the first asks for numeric sorting, they are ordered by
 * SortInt, and every other pair is ordered by Text using string.Compare.
 */
using Visual.Micro.ContentAPI.contributions.ui;
using System.Collections;
using System.Windows.Forms;

namespace Visual.Micro.ContentAPI.contributions.libraries.ui
{
    public class LibraryManagerUIListSorterComparer : IComparer
    {
        public int Compare(object x, object y)
        {
            TreeNode a = x as TreeNode;
            TreeNode b = y as TreeNode;

            if (!(a is DownloadManagerUISortableTreeNode) || !(b is DownloadManagerUISortableTreeNode))
            {
                return string.Compare(a.Text, b.Text);
            }
            else
            {
                DownloadManagerUISortableTreeNode aa = (DownloadManagerUISortableTreeNode)a;
                DownloadManagerUISortableTreeNode bb = (DownloadManagerUISortableTreeNode)b;
                if (aa.SortType == DownloadManagerUITreeNodeSortTypes.UseNumeric)
                {
                    // The difference gives the sign IComparer needs. For example, 102 - 110 = -8
                    // puts a before b. Only aa's SortType decides which branch is taken.
                    return aa.SortInt - bb.SortInt;
                }
                else
                {
                    return string.Compare(a.Text, b.Text);
                }
            }
        }
    }
}
