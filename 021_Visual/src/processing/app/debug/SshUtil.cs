/*
 * Holds an SSH Host, User, Pass and IdentityFile; GetUserCredentials returns a struct with every
 * field null.
 */
using Visual.Micro.Utils;

namespace processing.app.debug
{
	public	class SshUtil
		{
			public struct SshConnectionInfo
			{
				public string Host;
				public string User;
				public string Pass;
				public string IdentityFile;
			}

			public static SshConnectionInfo GetUserCredentials()
			{
				var p = new SshConnectionInfo();
				return p;
			}

		}
}
