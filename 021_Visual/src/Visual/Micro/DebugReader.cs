/*
 * Declares an empty internal class in this namespace, with no members.
 */
namespace Visual.Micro
{
    internal class DebugReader
    {
    }
}
