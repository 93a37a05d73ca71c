/*
 * Plain holder with one public string field, online, and no logic.
 */
using cc.arduino.contributions.packages;

namespace cc.arduino.contributions.packages
{
    public class ContributedHelp
    {
        public string online;
    }
}
