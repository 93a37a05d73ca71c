/*
 * A downloadable contribution tagged with a host string, counted as compatible only when that
 * string contains "mingw32" or "cygwin".
 */
using System;
using Visual.Micro.Utils;
using Visual.Micro.ZipHelpers;

namespace cc.arduino.contributions.packages
{
	public class HostDependentDownloadableContribution : DownloadableContribution
	{
		public string Host;

		public string toString()
		{
			return Host + " " + base.toString();
		}

		public bool isCompatible()
		{
			string h = Host;
			return h.IndexOf("mingw32") > -1 || h.IndexOf("cygwin") > -1;
		}
	}
}
