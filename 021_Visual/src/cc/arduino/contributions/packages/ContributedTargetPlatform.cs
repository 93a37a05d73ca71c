/*
 * Target platform for a contributed package; its constructor passes parent, name and folder to the
 * legacy base in the base's parent-first order.
 */
namespace cc.arduino.contributions.packages {
    using processing.app;
    
    
    public class ContributedTargetPlatform : processing.app.MCULegacyTargetPlatform {
        
        public ContributedTargetPlatform(string _name, System.IO.DirectoryInfo _folder, processing.app.MCUTargetPackage parent, cc.arduino.contributions.packages.ContributionsIndex index) : 
                base(parent, _name, _folder) {
        }
    }
}
