namespace VisualizationExamples
{
	/// <summary>
	/// Free memory over time: the first entry of "@ReportFreeMemory" is the number of free bytes
	/// the board reports; the value axis follows the largest value seen.
	/// </summary>
	public class PerformanceMonitorControl : AnalogGraphControl
	{
		public PerformanceMonitorControl() : base("@ReportFreeMemory", "Free bytes", 0) { }
	}
}
