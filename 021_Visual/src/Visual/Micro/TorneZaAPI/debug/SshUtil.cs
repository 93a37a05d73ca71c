/*
 * Holds SSH connection details; GetUserCredentials returns a default structure whose four string
 * fields are all null.
 */
using Newtonsoft.Json;

namespace Visual.Micro.TorneZaAPI.debug
{
    public class SshUtil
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
            return new SshConnectionInfo();
        }
    }
}
