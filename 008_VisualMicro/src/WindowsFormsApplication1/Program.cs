using System;
using System.Windows.Forms;

namespace WindowsFormsApplication1
{
	internal static class Program
	{
		/// <summary>
		/// The main entry point for the application.
		/// </summary>
		[STAThread]
		private static void Main()
		{
			Application.EnableVisualStyles();
			// Must run before any form or control is created.
			Application.SetCompatibleTextRenderingDefault(false);
			Application.Run(new Configurator());
		}
	}
}
