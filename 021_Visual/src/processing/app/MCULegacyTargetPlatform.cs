/*
 * Target platform subtype whose constructor only forwards package, name and folder to its base.
 */
namespace processing.app {
    public class MCULegacyTargetPlatform : processing.app.MCUTargetPlatform {
        
        public MCULegacyTargetPlatform(processing.app.MCUTargetPackage p, string _name, System.IO.DirectoryInfo _folder) : 
                base(p, _name, _folder) {
        }
    }
}
