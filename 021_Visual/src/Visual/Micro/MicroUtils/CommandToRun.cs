/*
 * Holds a private command text and working directory, both starting null.
 */
using System;

namespace Visual.Micro.MicroUtils
{
	class CommandToRun
	{
		private String cmdStr = null;
		private String workingDir = null;

		public CommandToRun()
		{
		}
	}
}
