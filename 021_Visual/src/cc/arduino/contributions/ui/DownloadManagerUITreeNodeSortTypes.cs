/*
 * Defines four named sort choices with explicit values zero through three.
 */
using System.Windows.Forms;

namespace cc.arduino.contributions.ui
{
	public enum DownloadManagerUITreeNodeSortTypes
	{
		UseNodeText = 0,
		UseString = 1,
		UseNumeric = 2,
		None = 3
	}
}
