/*
 * Supplies a fixed picklist of four names for a string property; because the list is exclusive, a
 * property editor using this converter accepts only those names.
 */
namespace Visual.Micro.ApplicationProperties
{
	using System.ComponentModel;
	 
	using System.ComponentModel.Design;
	using Microsoft.Win32;

	public class UAVSoftwareType : System.ComponentModel.StringConverter
	{				
		public  override TypeConverter.StandardValuesCollection GetStandardValues(ITypeDescriptorContext context)
		{		
			return new StandardValuesCollection(new string[] {"Ardu", "Atto", "Matrix", "Sim (Jason)"});
		}
		
		public override bool GetStandardValuesSupported(ITypeDescriptorContext context)
		{    
			// true indicates a picklist
			return true;
		}
		public override bool GetStandardValuesExclusive(ITypeDescriptorContext context)
		{    
			// true preventing a write-in.        
			return true;		
		}
	}
}
