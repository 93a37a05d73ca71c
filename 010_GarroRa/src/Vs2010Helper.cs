/*
 * Ties the base helper to eV2010 and overrides the add-in target with the Visual Studio
 * 2010\Addins folder under the user's Documents folder.
 */
using System;
using System.IO;

namespace GarroRa
{
    public class Vs2010Helper : VsHelper
    {
        public Vs2010Helper() : base(VsHelperImp.VSVersion.eV2010)
        {

        }

        public override string GetAddinTargetPath()
        {


            string documentsFolder = System.Environment.GetFolderPath(Environment.SpecialFolder.Personal);
            string strAddinFolder = Path.Combine(documentsFolder, @"Visual Studio 2010\Addins");

            DirectoryInfo di = new DirectoryInfo(strAddinFolder);
            // Creates the folder when it is absent, so any returned path names a folder that
            // exists.
            if (!di.Exists)
            {
                di.Create();
            }

            return strAddinFolder;
        }
    }

}
