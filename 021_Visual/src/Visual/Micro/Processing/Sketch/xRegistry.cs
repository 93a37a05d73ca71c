/*
 * getStringValue ignores its arguments and always returns an empty string.
 */
namespace Visual.Micro.Processing.Sketch
{
    class xRegistry
    {
        string getStringValue(string rootKey, string subKeyName, string name)
        {
            return "";
        }
    }
}
