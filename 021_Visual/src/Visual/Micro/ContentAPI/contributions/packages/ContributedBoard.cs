/*
 * Holds a single board name; ToString returns that name followed by " (name only)".
 */
namespace Visual.Micro.ContentAPI.contributions.packages
{
    /// <summary>
    /// represents a board.
    /// </summary>
    public class ContributedBoard
    {
        public string Name;

        public override string ToString()
        {
            return Name + " (name only)";
        }
    }
}
