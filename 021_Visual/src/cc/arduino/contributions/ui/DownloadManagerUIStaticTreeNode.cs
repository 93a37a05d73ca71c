/*
 * A list item subclass that adds nothing beyond an empty constructor.
 */
using System.Windows.Forms;

namespace cc.arduino.contributions.ui
{
	public class DownloadManagerUIStaticTreeNode : DownloadManagerUIListItem
	{
		public DownloadManagerUIStaticTreeNode()
		{
		}


	}
}
