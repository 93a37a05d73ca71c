/*
 * A TreeView subclass whose only added member is an empty constructor.
 */
using System.Windows.Forms;

namespace cc.arduino.contributions.ui
{
	public class DownloadManagerUIList : TreeView
	{
		public DownloadManagerUIList()
		{ }


	}
}
