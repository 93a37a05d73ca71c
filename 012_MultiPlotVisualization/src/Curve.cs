/*
 * Holds one plotted series as a rolling point list, its ZedGraph curve item, an ID, and a binary
 * flag.
 */
using System.Windows.Forms;
using ZedGraph;

namespace MultiPlotVisualization
{
	internal class Curve
	{
		public RollingPointPairList PointPairs;
		public CurveItem CurveItem;
		public string CurveID;
		public Curve()
		{
			Reset();
		}

		public void Reset()
		{
			// The constructor never creates PointPairs, so this guard skips clearing until a list
			// is assigned.
			if (PointPairs!=null)
			{
				PointPairs.Clear();
			}

			IsBinary = true;
		}

		public bool IsBinary { get; set; }
	}
}
