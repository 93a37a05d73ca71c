/*
 * Wraps per-host registry and file work for the add-in, with one helper subclass per host version.
 * VsHelperImp turns the version enum into a registry base path and a version string. Its
 * IsInstalled builds the RegHelper whose list of user hives every per-user method loops over, so
 * IsInstalled must be called on a helper before AddLookInFolders, RemoveLookInFolders or the
 * template methods. The template methods read each user's template location from the registry and
 * copy or delete zip files there. The look-in methods add or remove a value named after a folder.
 * Most errors are swallowed or shown through alert.
 */
using System;
using Microsoft.Win32;
using System.IO;
using GarroRa;

namespace GarroRa
{
    public class VsHelper
    {
        /// <summary>
        /// Built in the constructor. Its regHelper stays null until IsInstalled runs.
        /// </summary>
        protected VsHelperImp m_imp;
        protected string m_verName;
        string[] AtmelWT_SubPaths = new string[]{
            "AtmelStudio62"};
        private string m_VsRegPath;
        private const string AtmelWT_RegBase = @"Software\Atmel\Whole Tomato\Visual Assist X\";

        public VsHelper(VsHelperImp.VSVersion eVersion)
        {
            m_imp = new VsHelperImp(eVersion);
            // Drops the enum name's first letter, e.g. eV2010 becomes V2010. The result forms the
            // default templates folder name.
            m_verName = eVersion.ToString().Substring(1);
            m_VsRegPath = m_imp.m_VsRegPath;
        }

        public bool IsInstalled()
        {
            return m_imp.IsInstalled();
        }

        /// <summary>
        /// The base returns an empty string. Each subclass returns a folder under Documents,
        /// creating it if it is missing.
        /// </summary>
        public virtual string GetAddinTargetPath()
        {
            return "";
        }

        /// <summary>
        /// Waits for the launched process to exit, so the caller blocks until that run ends.
        /// </summary>
        public void RunResetAddIn()
        {
            System.Diagnostics.Process myProcess;
            myProcess = new System.Diagnostics.Process();
            myProcess.StartInfo.FileName = "devenv.exe";
            myProcess.StartInfo.Arguments = "/resetaddin Visual.Micro.Visual.Studio.Arduino.Helper";
            myProcess.StartInfo.UseShellExecute = true;
            myProcess.Start();
            myProcess.WaitForExit();
        }

        public void RemoveDefaultEditorsPDE()
        {
        }
        public void RemoveDefaultEditorsINO()
        {
        }

        public void AddLookInFolders(string folderName)
        {
            try
            {
                // For eV2010 this targets m_VsRegPath\10.0\AutomationOptions\LookInFolders in each
                // found hive. The folder path becomes the value name and the data is an empty
                // string.
                string extToolPath = m_VsRegPath + "\\" + m_imp.GetVersionString();
                m_imp.regHelper.UpdateKeyForUsers(extToolPath + "\\AutomationOptions\\LookInFolders", folderName, "");
            }
            catch (Exception ex)
            {
                AddinInstaller.alert("Unable to update Studio add-in locations. Please see the FAQ on www.visualmicro.com"); 
            }
        }

        /// <summary>
        /// Removes what InstallAtmelProjectTemplates copied, for each found user, by listing the
        /// zip files still in the install folder. If that folder is gone, GetFiles throws and the
        /// outer catch ends the loop for all remaining users. The method always returns true.
        /// </summary>
        public virtual bool UnInstallAtmelProjectTemplates(string installPath)
        {
            try
            {
                foreach (var ex in m_imp.regHelper.existedNames)
                {
                    var extToolPath = m_VsRegPath + "\\" + m_imp.GetVersionString();
                    // The value is read under each user's hive; a user without it is skipped.
                    var dest = Convert.ToString(RegHelper.GetKeyOfUser(ex, extToolPath)?.GetValue("UserProjectTemplatesLocation"));
                    if (string.IsNullOrEmpty(dest))
                        continue;

                    var source = installPath;
                    source = Path.Combine(installPath, (@"Atmel Studio\Project Templates"));

                    DirectoryInfo directory = new DirectoryInfo(source);
                    foreach (var mFile in directory.GetFiles("*.zip"))
                    {
                        var srcFile = mFile.FullName;
                        // Only names starting with visualmicro, in any letter case, go on.
                        // VisualMicro_A.zip gives index 0 and is handled, while MyVisualMicro.zip
                        // gives 2 and is skipped.
                        if (mFile.Name.ToLower().IndexOf("visualmicro")!=0)
                        {
                            continue;
                        }
                        FileInfo fi = new FileInfo(Path.Combine(dest, mFile.Name));
                        if (fi.Exists)
                            fi.Delete();

                    }

                    // The delete is recursive, so everything in that subfolder goes, not only the
                    // copied zips.
                    DirectoryInfo vMicroFolder = new DirectoryInfo(Path.Combine(dest, "Visual Micro"));
                    if (vMicroFolder.Exists)
                        vMicroFolder.Delete(true);
                }
            }
            catch (Exception ex)
            {
            }

            return true;
        }
        /// <summary>
        /// Copies this version's template tree into each found user's templates location. The
        /// location is created first because replicateFolder only creates the subfolders beneath
        /// it.
        /// </summary>
        public virtual bool InstallVSProjectTemplates(string installPath)
        {
            try
            {
                foreach (var ex in m_imp.regHelper.existedNames)
                {
                    var extToolPath = m_VsRegPath + "\\" + m_imp.GetVersionString();
                    // A user without the value gets the default location.
                    var dest = Convert.ToString(RegHelper.GetKeyOfUser(ex, extToolPath)?.GetValue("UserProjectTemplatesLocation", Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "Visual Studio " + m_verName + "\\Templates\\ProjectTemplates")));
                    if (string.IsNullOrEmpty(dest))
                        continue;
                    if (!Directory.Exists(dest))
                    {
                        Directory.CreateDirectory(dest);
                    }
                    var source = installPath;
                    // For eV2010 the source is installPath\Visual Studio\10.0\Project Templates.
                    source = Path.Combine(installPath, (@"Visual Studio\" + m_imp.GetVersionString() + @"\Project Templates"));
                    replicateFolder(source, dest);
                }
            }
            catch
            { }

            return true;
        }

        /// <summary>
        /// Mirrors the subfolders by swapping the SourcePath text for DestinationPath, e.g. src\A\B
        /// becomes dest\A\B, then copies every zip file the same way and overwrites existing
        /// copies. Replace swaps every occurrence of the text, not only the leading one. Any error
        /// stops the copy silently, which can leave a partial tree.
        /// </summary>
        private void replicateFolder(string SourcePath, string DestinationPath)
        {
            try
            {
                string[] Folders = Directory.GetDirectories(SourcePath, "*", SearchOption.AllDirectories);
                for (int i = 0; i < Folders.Length; i++)
                {
                    string Folder = Folders[i];
                    string NewFolder = Folder.Replace(SourcePath, DestinationPath);
                    if (!Directory.Exists(NewFolder)) Directory.CreateDirectory(NewFolder);
                }

                //copy files
                Folders = Directory.GetFiles(SourcePath, "*.zip", SearchOption.AllDirectories);
                for (int i = 0; i < Folders.Length; i++)
                {
                    string Folder = Folders[i];
                    File.Copy(Folder, Folder.Replace(SourcePath, DestinationPath), true);
                }
            }
            catch (Exception ex)
            {
            }
        }
        /// <summary>
        /// A user without UserProjectTemplatesLocation is skipped here, not given a default.
        /// Top-level zips are filtered by the visualmicro prefix, but every zip in the subfolder is
        /// copied. The inner catch lets a failure for one user move on to the next.
        /// </summary>
        public virtual bool InstallAtmelProjectTemplates(string installPath)
        {
            try
            {
                foreach (var ex in m_imp.regHelper.existedNames)
                {
                    var extToolPath = m_VsRegPath + "\\" + m_imp.GetVersionString();
                    var dest = Convert.ToString(RegHelper.GetKeyOfUser(ex, extToolPath)?.GetValue("UserProjectTemplatesLocation"));
                    if (string.IsNullOrEmpty(dest))
                        continue;

                    if (!Directory.Exists(dest))
                    {
                        Directory.CreateDirectory(dest);
                    }

                    var source = installPath;
                    source = Path.Combine(installPath, (@"Atmel Studio\Project Templates"));

                    try
                    {
                        DirectoryInfo directory = new DirectoryInfo(source);
                        foreach (var mFile in directory.GetFiles("*.zip"))
                        {
                            if (mFile.Name.ToLower().IndexOf("visualmicro")!=0)
                            {
                                continue;
                            }
                            var srcFile = mFile.FullName;
                            File.Copy(srcFile, Path.Combine(dest, Path.GetFileName(srcFile)), true);
                        }

                        // If the source subfolder is missing, GetFiles throws after the
                        // destination subfolder has been created, so it stays empty.
                        var vMicroSourceFolder = new DirectoryInfo(Path.Combine(directory.FullName, "Visual Micro"));
                        var vMicroFolder = new DirectoryInfo(Path.Combine(dest, "Visual Micro"));
                        if (!vMicroFolder.Exists)
                        {
                            vMicroFolder.Create();
                        }

                        foreach (var mFile in vMicroSourceFolder.GetFiles("*.zip"))
                        {
                            var srcFile = mFile.FullName;
                            File.Copy(srcFile, Path.Combine(vMicroFolder.FullName, mFile.Name), true);

                        }
                    }
                    catch (Exception)
                    {
                    }
                }
            }
            catch
            {
            }

            return true;
        }

        /// <summary>
        /// Deletes both the given name and its backslash-trimmed form, covering the untrimmed and
        /// trimmed names that AddLookInFolders receives from its two callers. Passing false lets
        /// DeleteValue ignore a value that does not exist.
        /// </summary>
        public void RemoveLookInFolders(string folderName)
        {
            try
            {
                foreach (var ex in m_imp.regHelper.existedNames)
                {
                    using (var user = RegHelper.GetUserKey(ex))
                    {
                        string extToolPath = m_VsRegPath + "\\" + m_imp.GetVersionString() + "\\AutomationOptions\\LookInFolders";
                        // The key is opened writable because DeleteValue needs it. A hive without
                        // the key is skipped.
                        using (RegistryKey keyExtTool = user.OpenSubKey(extToolPath, true))
                        {
                            if (keyExtTool != null)
                            {
                                keyExtTool.DeleteValue(folderName, false);
                                keyExtTool.DeleteValue(folderName.Trim('\\'), false);
                                keyExtTool.Close();
                            }
                        }
                        user.Close();
                    }
                }
            }
            catch (Exception ex)
            { }
        }
    }

    public class Vs2010Helper : VsHelper
    {
        public Vs2010Helper() : base(VsHelperImp.VSVersion.eV2010)
        {
        }
        /// <summary>
        /// Returns Documents\Visual Studio 2010\Addins, creating it if needed. DirectoryInfo.Create
        /// also makes any missing parent folders.
        /// </summary>
        public override string GetAddinTargetPath()
        {
            var dest = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "Visual Studio 2010\\Addins");

            DirectoryInfo km = new DirectoryInfo(dest);
            if (!km.Exists)
            {
                km.Create();
            }

            return dest;
        }
    }

    public class Vs2012Helper : VsHelper
    {
        public Vs2012Helper() : base(VsHelperImp.VSVersion.eV2012)
        {
        }
        public override string GetAddinTargetPath()
        {
            var dest = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "Visual Studio 2012\\Addins");

            DirectoryInfo km = new DirectoryInfo(dest);
            if (!km.Exists)
            {
                km.Create();
            }

            return dest;
        }
    }

    public class Vs2013Helper : VsHelper
    {
        public Vs2013Helper() : base(VsHelperImp.VSVersion.eV2013)
        {
        }
        public override string GetAddinTargetPath()
        {
            var dest = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "Visual Studio 2013\\Addins");

            DirectoryInfo km = new DirectoryInfo(dest);
            if (!km.Exists)
            {
                km.Create();
            }

            return dest;
        }
    }


    public class AS62Helper : VsHelper
    {
        public AS62Helper() : base(VsHelperImp.VSVersion.eAS62)
        {
        }
        /// <summary>
        /// Uses the same Addins folder as Vs2010Helper.
        /// </summary>
        public override string GetAddinTargetPath()
        {
            var dest = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "Visual Studio 2010\\Addins");

            DirectoryInfo km = new DirectoryInfo(dest);
            if (!km.Exists)
            {
                km.Create();
            }

            return dest;
        }
    }
    public class VsHelperImp
    {
        /// <summary>
        /// GetVersionString maps each value to a version string. eAS62 is the only one whose string
        /// starts with 6, and that selects the other registry base in m_VsRegPath.
        /// </summary>
        public enum VSVersion { eV2010, eV2012, eV2013, eAS62 };

        VSVersion m_eVersion;

        /// <summary>
        /// Created and filled by IsInstalled, and null before the first call.
        /// </summary>
        internal RegHelper regHelper;

        public VsHelperImp(VSVersion eVersion)
        {
            m_eVersion = eVersion;
        }

        /// <summary>
        /// A host counts as installed when at least one user hive has the version's FontAndColors
        /// key, e.g. m_VsRegPath\12.0\FontAndColors for eV2013. Any registry error counts as not
        /// installed. Each call replaces regHelper and its list.
        /// </summary>
        public bool IsInstalled()
        {
            string extToolPath = GetExternalToolPath();

            //Test it
            bool bResult;
            try
            {
                regHelper = new RegHelper();
                regHelper.GetUsersWhereKeyExists(extToolPath);

                // If we couldn't find any users we assume not installed
                bResult = regHelper.existedNames.Count > 0;
            }
            catch (Exception ex)
            {
                bResult = false;
            }

            return bResult;
        }

        public string m_VsRegPath
        {
            get
            {
                var v = GetVersionString();
                // IndexOf returning 0 means a leading 6: 6.2 picks the first base path, while
                // 10.0, 11.0 and 12.0 pick the second.
                if (v.IndexOf("6") == 0)
                {
                    return @"Software\Atmel\AtmelStudio";
                }
                else
                {
                    return @"Software\Microsoft\VisualStudio";
                }
            }
        }

        private string GetExternalToolPath()
        {
            string verStr = GetVersionString();
            string extToolPath = m_VsRegPath + "\\" + verStr + "\\FontAndColors";

            return extToolPath;
        }

        public string GetVersionString()
        {
            // 9.0 is returned only for an enum value the switch does not list, and all four
            // declared values are listed.
            string verStr = "9.0";
            switch (m_eVersion)
            {
                case VSVersion.eAS62:
                    {
                        verStr = "6.2";
                        break;
                    }
                case VSVersion.eV2010:
                    {
                        verStr = "10.0";
                        break;
                    }
                case VSVersion.eV2012:
                    {
                        verStr = "11.0";
                        break;
                    }
                case VSVersion.eV2013:
                    {
                        verStr = "12.0";
                        break;
                    }
            }

            return verStr;
        }

    }
}
