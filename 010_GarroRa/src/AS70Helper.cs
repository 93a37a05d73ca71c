/*
 * Ties the base helper to eAS70 and adds no overrides of its own.
 */
namespace GarroRa
{
    public class AS70Helper : VsHelper
    {
        public AS70Helper()
            : base(VsHelperImp.VSVersion.eAS70)
        {
        }
    }
}
