/*
 * Offers a fixed, exclusive list of software type names ("Ardu", "Atto", "Matrix", "Sim (Robin)")
 * as the standard values of a string property, so a property grid can show them as a drop-down.
 */
using System.ComponentModel;

namespace Visual.Micro.ApplicationProperties
{
    public class UAVSoftwareType : StringConverter
    {
	    public override StandardValuesCollection GetStandardValues(ITypeDescriptorContext context)
	    {
		    return new StandardValuesCollection(new[] {"Ardu", "Atto", "Matrix", "Sim (Robin)"});
	    }

	    public override bool GetStandardValuesSupported(ITypeDescriptorContext context)
	    {
		    return true;
	    }
	    public override bool GetStandardValuesExclusive(ITypeDescriptorContext context)
	    {
		    return true;
	    }
	}
}
