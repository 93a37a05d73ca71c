using System.Reflection;

namespace Visual.Micro
{
	/// <summary>
	///     Arguments for creating a tool window in the IDE
	/// </summary>
	public class IdeCreateToolWindowArgs
	{
		/// <summary>
		///     Identifies the tool window
		/// </summary>
		public string Assembly, ClassName, Caption;

		/// <summary>
		///     The location of the tool window
		/// </summary>
		public string GuidPosition;

		/// <summary>
		///     The control to host in the tool window and the window objects
		/// </summary>
		public object ControlObject, window, windowFrame;
	}
}
