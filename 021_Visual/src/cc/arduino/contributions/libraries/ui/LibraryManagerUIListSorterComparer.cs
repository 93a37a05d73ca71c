/*
 * Orders tree nodes for a list: when both nodes are sortable and the first is in numeric mode,
 * SortInt decides; otherwise the node text decides.
 */
using cc.arduino.contributions.ui;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Windows.Forms;

namespace cc.arduino.contributions.libraries.ui
{
    public class LibraryManagerUIListSorterComparer : IComparer
    {
        public int Compare(object x, object y)
        {
            TreeNode node1 = x as TreeNode;
            TreeNode node2 = y as TreeNode;
            if(!(node1 is DownloadManagerUISortableTreeNode) || !(node2 is DownloadManagerUISortableTreeNode))
                return String.Compare(node1.Text,node2.Text);

            DownloadManagerUISortableTreeNode n1 = (DownloadManagerUISortableTreeNode)node1;
            DownloadManagerUISortableTreeNode n2 = (DownloadManagerUISortableTreeNode)node2;
            // Only n1's SortType is checked; the SortInt difference sorts ascending, so 3 versus 7
            // gives -4 and 3 comes first.
            if(n1.SortType==DownloadManagerUITreeNodeSortTypes.UseNumeric)
                return n1.SortInt - n2.SortInt;
            else
                return String.Compare(node1.Text, node2.Text);
        }
    }
}
