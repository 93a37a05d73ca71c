/*
 * Ties the base helper to eV2005 and overrides the add-in target with the Visual Studio
 * 2005\Addins folder under the user's Documents folder.
 */
using System;
using System.IO;


namespace GarroRa
{
    public class Vs2005Helper : VsHelper
    {
        public Vs2005Helper() : base(VsHelperImp.VSVersion.eV2005)
        {

        }

        public override string GetAddinTargetPath()
        {
            string documentsFolder = System.Environment.GetFolderPath(Environment.SpecialFolder.Personal);
            string strAddinFolder = Path.Combine(documentsFolder, @"Visual Studio 2005\Addins");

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
