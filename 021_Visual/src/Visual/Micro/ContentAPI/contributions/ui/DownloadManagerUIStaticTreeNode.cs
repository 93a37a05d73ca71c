/*
 * Declares a list-item subtype that adds nothing to DownloadManagerUIListItem.
 */
namespace Visual.Micro.ContentAPI.contributions.ui
{
    public class DownloadManagerUIStaticTreeNode : DownloadManagerUIListItem
    {
        
    }
}
