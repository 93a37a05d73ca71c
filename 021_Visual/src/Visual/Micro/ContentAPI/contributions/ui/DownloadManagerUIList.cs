/*
 * Declares a download-manager list as a WinForms TreeView with no added members.
 */
using System.Windows.Forms;

namespace Visual.Micro.ContentAPI.contributions.ui 
{
    public class DownloadManagerUIList : TreeView
    {
    }
}
