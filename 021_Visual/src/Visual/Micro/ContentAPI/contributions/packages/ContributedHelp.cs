namespace Visual.Micro.ContentAPI.contributions.packages
{
    /// <summary>
    /// Represents a reference to a board manager online help url.
    /// </summary>
    public class ContributedHelp
    {
        /// <summary>
        /// ContributedPackage.OnlineHelp turns a null or empty value into an empty string.
        /// </summary>
        public string online;
    }
}
