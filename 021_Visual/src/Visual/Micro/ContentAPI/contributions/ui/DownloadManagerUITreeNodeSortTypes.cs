/*
 * Lists three ways to sort download-manager tree nodes, plus None.
 */
using System.Windows.Forms;

namespace Visual.Micro.ContentAPI.contributions.ui
{
    public enum DownloadManagerUITreeNodeSortTypes
    {
        UseNodeText,
        UseString,
        UseNumeric,
        None
    }
}
