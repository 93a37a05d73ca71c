/*
 * Collects a converter run's result: a success flag that starts false, and two message logs, where
 * every standard message is also copied into the verbose log so the verbose list holds the full
 * sequence.
 */
using System.Collections.Generic;

namespace Visual.Micro.ConvertProjectToLinux
{
    public class VMConverterReturnInfo
    {
        public List<string> StdOutputMessages { get; set; }
        public List<string> VerboseOutputMessages { get; set; }
        public bool Success { get; set; }

        public VMConverterReturnInfo()
        {
            StdOutputMessages = new List<string>();
            VerboseOutputMessages = new List<string>();
            Success = false;
        }

        public void AddStdOutputMessage(string s)
        {
            StdOutputMessages.Add(s);
            VerboseOutputMessages.Add(s);
        }

        public void AddVerboseOutputMessage(string s)
        {
            VerboseOutputMessages.Add(s);
        }
    }
}
