/*
 * Registers an IDE add-in with each detected IDE version during installation, and withdraws those
 * registrations on rollback or uninstall. The installer framework drives AddinInstaller: Install
 * calls the base class and then ApplyAddinSettingToVs. That method probes each versioned helper
 * and records the install path and a per-version boolean in the installer's saved state. For each
 * version found, it rewrites that version's .AddIn XML to point at the installed assembly and adds
 * registry entries and project templates. RemoveAddinSettingFromVs later reads back the saved path
 * and booleans, so it undoes only the versions whose flags were stored as true. VsHelper does the
 * per-user registry and file work through GetRegValue/SetRegValue, which write only into keys that
 * already exist, so callers create subkeys first.
 */
using System;
using System.Collections;
using System.Configuration.Install;
using System.Diagnostics;
using System.IO;
using System.Windows.Forms;
using System.Xml;
using Microsoft.Win32;
using System.Collections.Generic;
using System.ComponentModel;

namespace GarroRa
{
    /// <summary>
    /// RunInstaller(true) makes installer tooling find this Installer subclass in the assembly and
    /// call its Install, Rollback and Uninstall overrides.
    /// </summary>
    [RunInstaller(true)]
    public class AddinInstaller : Installer
    {
        /// <summary>
        /// XML namespace of the .AddIn documents; UpdateTheAddinConfigFile binds it to the "def"
        /// prefix so its XPath queries can match the namespaced elements.
        /// </summary>
        private const string ExtNameSpace = "http://schemas.microsoft.com/AutomationExtensibility";
        /// <summary>
        /// Static, so one flag gates alert for every caller; while it is true each alert call opens
        /// a modal box that blocks the installer until it is dismissed.
        /// </summary>
        static bool do_debug = true;
        public AddinInstaller()
        {
        }
        /// <summary>
        /// Shows a message box only while do_debug is true; RegHelper's diagnostics go through here.
        /// </summary>
        internal static void alert(string msg)
        {
            if (do_debug)
            {
                MessageBox.Show(msg, "Visual Micro");
            }
        }
        /// <summary>
        /// The base install runs first, so the add-in settings are written only after the
        /// framework's own install step has succeeded; stateSaver is the same dictionary that
        /// Rollback and Uninstall later receive.
        /// </summary>
        public override void Install(IDictionary stateSaver)
        {
            base.Install(stateSaver);
            ApplyAddinSettingToVs(stateSaver);
        }
        /// <summary>
        /// Undo relies on the flags Install managed to store before it failed, so versions probed
        /// after the failure point are left untouched.
        /// </summary>
        public override void Rollback(IDictionary savedState)
        {
            base.Rollback(savedState);
            RemoveAddinSettingFromVs(savedState);
        }
        protected override void OnCommitted(IDictionary savedState)
        {
            base.OnCommitted(savedState);
        }
        /// <summary>
        /// Starts devenv.exe with the reset switch for the add-in and returns at once without
        /// waiting; UseShellExecute lets the shell locate devenv.exe instead of requiring a full
        /// path.
        /// </summary>
        public void RunResetAddIn()
        {
            var proc = new Process();
            proc.StartInfo.FileName = "devenv.exe";
            proc.StartInfo.Arguments = "/resetaddin Visual.Micro.Visual.Studio.Arduino.Helper";
            proc.StartInfo.UseShellExecute = true;
            proc.Start();
        }
        /// <summary>
        /// The base uninstall runs first and any error from undoing the IDE settings is swallowed,
        /// so a broken registry or template folder cannot stop the uninstall.
        /// </summary>
        public override void Uninstall(IDictionary savedState)
        {
            base.Uninstall(savedState);
            try
            {
                RemoveAddinSettingFromVs(savedState);
            }
            catch
            {
            }
        }
        /// <summary>
        /// Works through six IDE versions in a fixed order, each in its own try block, so an
        /// exception in one version's block skips only the rest of that block and the next version
        /// still runs. For each version it probes IsInstalled, stores the result under a
        /// version-specific key and, when true, points the .AddIn file at the DLL and adds the
        /// registry and template entries.
        /// </summary>
        private void ApplyAddinSettingToVs(IDictionary savedState)
        {
            // The installer must pass an InstallPath parameter; if it is absent, EndsWith throws
            // here before anything is saved, and the exception escapes Install.
            string installPath = Context.Parameters["InstallPath"];
            // The literal is two backslashes, so only a doubled trailing separator is trimmed by
            // one: "C:\App\\" becomes "C:\App\", while a single trailing backslash is kept.
            if (installPath.EndsWith("\\\\"))
                installPath = installPath.Substring(0, installPath.Length - 1);

            // Stored before any version is probed, so RemoveAddinSettingFromVs has the path even
            // when every version block later fails.
            savedState.Add("InstallPath", installPath);
            try
            {
                bool result = false;

                try
                {
                    Vs2010Helper helper = new Vs2010Helper();
                    result = helper.IsInstalled();
                    // The flag is added only after IsInstalled returns, so if the helper's
                    // constructor or IsInstalled throws, no key is stored and removal skips this
                    // version.
                    savedState.Add("VS2010Installed", result);
                    if (result)
                    {
                        string sAddinConfigFileName = "Visual.Micro.Visual.Studio.Arduino.2010.AddIn";
                        string sAddinAssemblyFileName = "Visual.Micro.Visual.Studio.Arduino.10.dll";

                        string sAddinConfigFileFullName = Path.Combine(installPath, sAddinConfigFileName);
                        string sAddinAssemblyFileFullName = Path.Combine(installPath, sAddinAssemblyFileName);

                        try
                        {
                            // UpdateTheAddinConfigFile reports its own errors and returns false;
                            // the registry steps below run whether or not the XML rewrite worked.
                            result = UpdateTheAddinConfigFile(sAddinAssemblyFileFullName, sAddinConfigFileFullName);
                        }
                        catch
                        {
                        }

                        // These three calls share one try with the probe, so if AddLookInFolders
                        // throws, the editor mappings for this version are not written.
                        helper.AddLookInFolders(installPath);
                        helper.AddDefaultEditorsPDE();
                        helper.AddDefaultEditorsINO();
                    }
                }
                catch
                {
                }
                try
                {
                    Vs2012Helper helper = new Vs2012Helper();
                    result = helper.IsInstalled();
                    savedState.Add("VS2012Installed", result);
                    if (result)
                    {
                        string sAddinConfigFileName = "Visual.Micro.Visual.Studio.Arduino.2012.AddIn";
                        string sAddinAssemblyFileName = "Visual.Micro.Visual.Studio.Arduino.12.dll";

                        string sAddinConfigFileFullName = Path.Combine(installPath, sAddinConfigFileName);
                        string sAddinAssemblyFileFullName = Path.Combine(installPath, sAddinAssemblyFileName);

                        try
                        {
                            result = UpdateTheAddinConfigFile(sAddinAssemblyFileFullName, sAddinConfigFileFullName);
                        }
                        catch
                        {
                        }

                        helper.AddLookInFolders(installPath);
                        helper.AddDefaultEditorsPDE();
                        helper.AddDefaultEditorsINO();
                        // VS2012 and VS2013 also copy project templates into the user's template
                        // folder; the VS2010 block does not.
                        helper.InstallVSProjectTemplates(installPath);
                    }
                }
                catch (Exception e)
                {
                }

                try
                {
                    Vs2013Helper helper = new Vs2013Helper();
                    result = helper.IsInstalled();
                    savedState.Add("VS2013Installed", result);
                    if (result)
                    {
                        string sAddinConfigFileName = "Visual.Micro.Visual.Studio.Arduino.2013.AddIn";
                        string sAddinAssemblyFileName = "Visual.Micro.Visual.Studio.Arduino.13.dll";

                        string sAddinConfigFileFullName = Path.Combine(installPath, sAddinConfigFileName);
                        string sAddinAssemblyFileFullName = Path.Combine(installPath, sAddinAssemblyFileName);

                        try
                        {
                            result = UpdateTheAddinConfigFile(sAddinAssemblyFileFullName, sAddinConfigFileFullName);
                        }
                        catch
                        {
                        }
                        helper.AddLookInFolders(installPath);
                        helper.AddDefaultEditorsINO();
                        helper.AddDefaultEditorsPDE();
                        helper.InstallVSProjectTemplates(installPath);
                    }
                }
                catch (Exception e)
                {
                    // Only this version's block tells the user how to add the install path to the
                    // IDE's add-in locations by hand; the 2010 and 2012 blocks fail silently.
                    MessageBox.Show(string.Format("Failed to update Visual Studio 2013 Add-in Locations\r\nPlease add path '{0}' to 'Tools>Options>Environment>Add-in Security>Locations'\r\nPlease report this to the www.visualmicro.com forum\r\n\r\n{1}", installPath, e.Message));
                }

                try
                {
                    // The Atmel blocks wrap each step in its own try, so a failed look-in folder,
                    // template copy or extension edit leaves the remaining steps to run.
                    AS62Helper helper = new AS62Helper();
                    result = helper.IsInstalled();
                    savedState.Add("AS62Installed", result);
                    if (result)
                    {
                        string sAddinConfigFileName = "Visual.Micro.Visual.Studio.Arduino.AS6.AddIn";
                        string sAddinAssemblyFileName = "Visual.Micro.AS6.dll";

                        string sAddinConfigFileFullName = Path.Combine(installPath, sAddinConfigFileName);
                        string sAddinAssemblyFileFullName = Path.Combine(installPath, sAddinAssemblyFileName);

                        try
                        {
                            result = UpdateTheAddinConfigFile(sAddinAssemblyFileFullName, sAddinConfigFileFullName);
                        }
                        catch (Exception e)
                        {
                            // Unlike the VS blocks, a failed .AddIn rewrite here is reported,
                            // although UpdateTheAddinConfigFile catches its own exceptions first.
                            MessageBox.Show("Unable to register the addin to run in Atmel Studio\r\n" + e.Message, "Visual Micro Installation Error");
                        }
                        try
                        {
                            helper.AddLookInFolders(installPath);
                        }
                        catch
                        {
                        }

                        try
                        {
                            // Templates are copied from the install root's template folder into
                            // the user's template folder read from the registry.
                            helper.InstallAtmelProjectTemplates(installPath);
                        }
                        catch
                        {
                        }

                        try
                        {
                            // Adds the sketch extensions to the value named ExtSourceAvr under
                            // each key in AtmelWT_SubPaths, regardless of which studio version
                            // triggered the call.
                            helper.AppendExtensionsToInclude_Atmel();
                        }
                        catch
                        {
                        }
                    }
                }
                catch (Exception e)
                {
                    MessageBox.Show("Error setting AS62 configuration for Visual Micro", e.Message.ToString());
                }

                try
                {
                    AS70Helper helper = new AS70Helper();
                    result = helper.IsInstalled();
                    savedState.Add("AS70Installed", result);
                    if (result)
                    {
                        // The AS70 .AddIn file and look-in folder live in this subfolder rather
                        // than in the install root.
                        var as730InstallPath = Path.Combine(installPath, "Addins\\AS70");

                        string sAddinConfigFileName = "Visual.Micro.Visual.Studio.Arduino.AS7.AddIn";
                        string sAddinAssemblyFileName = "Visual.Micro.AS7.dll";

                        string sAddinConfigFileFullName = Path.Combine(as730InstallPath, sAddinConfigFileName);
                        // The DLL path written into the subfolder's .AddIn file still points at
                        // the install root.
                        string sAddinAssemblyFileFullName = Path.Combine(installPath, sAddinAssemblyFileName);

                        try
                        {
                            result = UpdateTheAddinConfigFile(sAddinAssemblyFileFullName, sAddinConfigFileFullName);
                        }
                        catch (Exception e)
                        {
                            MessageBox.Show("Unable to register the addin to run in Atmel Studio 7.0\r\n" + e.Message, "Visual Micro Installation Error");
                        }

                        try
                        {
                            // The registered look-in folder is the subfolder, not the install
                            // root; removal deletes the same value name.
                            helper.AddLookInFolders(as730InstallPath);
                        }
                        catch
                        {
                        }
                        try
                        {
                            // Templates come from the install root, as in the AS62 block, not from
                            // the AS70 subfolder.
                            helper.InstallAtmelProjectTemplates(installPath);
                        }
                        catch
                        {
                        }

                        try
                        {
                            helper.AppendExtensionsToInclude_Atmel();
                        }
                        catch
                        {
                        }
                    }
                }
                catch (Exception e)
                {
                    MessageBox.Show("Error setting AS7 configuration for Visual Micro", e.Message.ToString());
                }
            }
            catch (Exception e)
            {
                // Catches anything the version blocks let through and shows the full exception
                // text, including the stack trace.
                MessageBox.Show(e.ToString());
            }
        }
        /// <summary>
        /// Mirrors ApplyAddinSettingToVs using only what it stored in savedState: the install path
        /// and one flag per version. It removes the look-in folder value, template files and
        /// extension entries for each version whose flag is true. Every step is wrapped so that one
        /// failure neither stops the other versions nor escapes to Rollback or Uninstall.
        /// </summary>
        private void RemoveAddinSettingFromVs(IDictionary savedState)
        {
            try
            {
                // The indexer returns null for a missing key, so installPath is null when Install
                // failed before storing it.
                string installPath = (string)savedState["InstallPath"];

                try
                {
                    // Unboxing a missing entry (null) to bool throws NullReferenceException, which
                    // this block's catch absorbs, so a version with no stored flag is skipped.
                    bool result = (bool)savedState["VS2010Installed"];
                    if (result)
                    {
                        Vs2010Helper helper = new Vs2010Helper();
                        // Both Remove calls are deliberately empty, so the editor mappings written
                        // at install remain in the registry.
                        helper.RemoveDefaultEditorsPDE();
                        helper.RemoveDefaultEditorsINO();
                        helper.RemoveLookInFolders(installPath);
                    }
                }
                catch
                {
                }
                try
                {
                    bool result = (bool)savedState["VS2012Installed"];
                    if (result)
                    {
                        Vs2012Helper helper = new Vs2012Helper();
                        helper.RemoveDefaultEditorsPDE();
                        helper.RemoveDefaultEditorsINO();
                        helper.RemoveLookInFolders(installPath);
                        helper.UnInstallVSProjectTemplates(installPath);
                    }
                }
                catch
                {
                }
                try
                {
                    bool result = (bool)savedState["VS2013Installed"];
                    if (result)
                    {
                        Vs2013Helper helper = new Vs2013Helper();
                        helper.RemoveDefaultEditorsPDE();
                        helper.RemoveDefaultEditorsINO();
                        helper.RemoveLookInFolders(installPath);
                        helper.UnInstallVSProjectTemplates(installPath);
                    }
                }
                catch
                {
                }
                try
                {
                    // Same pattern as the other Atmel blocks; it acts only when savedState holds a
                    // true AS61Installed entry.
                    bool result = (bool)savedState["AS61Installed"];
                    if (result)
                    {
                        AS61Helper helper = new AS61Helper();
                        try
                        {
                            helper.RemoveExtensionsToInclude_Atmel();
                        }
                        catch
                        {
                        }
                        try
                        {
                            helper.RemoveLookInFolders(installPath);
                        }
                        catch
                        {
                        }
                        try
                        {
                            helper.UnInstallAtmelProjectTemplates(installPath);
                        }
                        catch
                        {
                        }
                    }
                }
                catch
                {
                }

                try
                {
                    bool result = (bool)savedState["AS62Installed"];
                    if (result)
                    {
                        AS62Helper helper = new AS62Helper();
                        try
                        {
                            helper.RemoveExtensionsToInclude_Atmel();
                        }
                        catch
                        {
                        }
                        try
                        {
                            helper.RemoveLookInFolders(installPath);
                        }
                        catch
                        {
                        }
                        try
                        {
                            helper.UnInstallAtmelProjectTemplates(installPath);
                        }
                        catch
                        {
                        }
                    }
                }
                catch
                {
                }
                try
                {
                    bool result = (bool)savedState["AS70Installed"];
                    if (result)
                    {
                        AS70Helper helper = new AS70Helper();
                        try
                        {
                            helper.RemoveExtensionsToInclude_Atmel();
                        }
                        catch
                        {
                        }
                        try
                        {
                            // Built with the same Path.Combine as the install side; changing only
                            // one of them would leave the install-time value behind.
                            helper.RemoveLookInFolders(Path.Combine(installPath, "Addins\\AS70"));
                        }
                        catch
                        {
                        }
                        try
                        {
                            helper.UnInstallAtmelProjectTemplates(installPath);
                        }
                        catch
                        {
                        }
                    }
                }
                catch
                {
                }
            }
            catch (Exception ex)
            {
            }
        }
        /// <summary>
        /// Loads the .AddIn XML, sets every matched Assembly element to the DLL's full path and
        /// saves the file in place. Returns true on success. On any load, query or save error it
        /// shows the path and message and returns false, so it does not throw to its callers for
        /// those errors.
        /// </summary>
        private bool UpdateTheAddinConfigFile(string addinAssemblyFileFullName, string addinConfigFileFullName)
        {
            try
            {
                XmlDocument doc = new XmlDocument();

                // Load the file
                doc.Load(addinConfigFileFullName);

                // Set up a namespace manager
                XmlNamespaceManager nsmgr = new XmlNamespaceManager(doc.NameTable);

                // XPath 1.0 has no default namespace, so elements in ExtNameSpace can be matched
                // only through an explicit prefix such as "def".
                nsmgr.AddNamespace("def", ExtNameSpace);

                // The first Assembly element to retarget is the one under Addin; if it is absent,
                // nothing is changed for it and no error is raised.
                XmlNode addinAssemblyNode = doc.SelectSingleNode("/def:Extensibility/def:Addin/def:Assembly", nsmgr);
                if (addinAssemblyNode != null)
                {
                    addinAssemblyNode.InnerText = addinAssemblyFileFullName;
                }

                // The second Assembly element sits under the options page entry; it too is
                // optional.
                addinAssemblyNode = doc.SelectSingleNode("/def:Extensibility/def:ToolsOptionsPage/def:Category/def:SubCategory/def:Assembly", nsmgr);
                if (addinAssemblyNode != null)
                {
                    addinAssemblyNode.InnerText = addinAssemblyFileFullName;
                }

                // Overwrites the source file, so the installer needs write access to the install
                // folder; the file is saved even when neither node was found.
                doc.Save(addinConfigFileFullName);
            }
            catch (System.Exception e)
            {
                MessageBox.Show("Error attempting to write .addin file at : " + addinConfigFileFullName + "\r\n\r\n" + e.Message);
                return false;
            }
            return true;
        }
    }
    /// <summary>
    /// Per-version registry and template helper. m_imp supplies the HKCU base path and version
    /// string, and every registry access goes through Registry.CurrentUser, so changes affect only
    /// the installing user.
    /// </summary>
    public class VsHelper
    {
        /// <summary>
        /// Base HKCU path that each AtmelWT_SubPaths entry is appended to, for the ExtSourceAvr
        /// value.
        /// </summary>
        const string AtmelWT_RegBase = @"Software\Atmel\Whole Tomato\Visual Assist X\";
        /// <summary>
        /// Supplies IsInstalled, GetVersionString and the registry base path; it is created from
        /// the version passed to the constructor.
        /// </summary>
        protected VsHelperImp m_imp;
        /// <summary>
        /// Used only to build the default Documents template folder name in the VS template
        /// methods.
        /// </summary>
        protected string m_verName;
        /// <summary>
        /// HKCU-relative base path; most methods append "\" plus m_imp.GetVersionString() to reach
        /// this version's key.
        /// </summary>
        private string m_VsRegPath;
        /// <summary>
        /// Every extension method walks all four subkeys, whichever studio version the helper was
        /// built for.
        /// </summary>
        string[] AtmelWT_SubPaths = { "AtmelStudio60", "AtmelStudio61", "AtmelStudio62", "AtmelStudio7" };

        /// <summary>
        /// Copies the registry base path out of m_imp so the rest of the class uses one path
        /// source.
        /// </summary>
        public VsHelper(VsHelperImp.VSVersion eVersion)
        {
            m_imp = new VsHelperImp(eVersion);
            // Turns the enum member's name into text and drops its "eV" prefix ("2012"). The result
            // is used in the default Documents template folder name.
            m_verName = "" + eVersion;
            m_verName = m_verName.Substring(2);
            m_VsRegPath = m_imp.m_VsRegPath;
        }
        public bool IsInstalled()
        {
            return m_imp.IsInstalled();
        }
        /// <summary>
        /// Base implementation returns an empty string.
        /// </summary>
        public virtual string GetAddinTargetPath()
        {
            return "";
        }
        /// <summary>
        /// Unlike the installer's copy, this waits for devenv.exe to exit, so the caller blocks
        /// until the reset finishes.
        /// </summary>
        public void RunResetAddIn()
        {
            var proc = new Process();
            proc.StartInfo.FileName = "devenv.exe";
            proc.StartInfo.Arguments = "/resetaddin Visual.Micro.Visual.Studio.Arduino.Helper";
            proc.StartInfo.UseShellExecute = true;
            proc.Start();
            proc.WaitForExit();
        }
        /// <summary>
        /// For each of the four subkeys, reads ExtSourceAvr, makes sure it ends with ";" and
        /// appends ".pde;" and ".ino;" if missing. A failure on one subkey shows a message and
        /// moves on to the next.
        /// </summary>
        public void AppendExtensionsToInclude_Atmel()
        {
            foreach (var AtmelWT_SubPath in AtmelWT_SubPaths)
            {
                try
                {
                    var regpath = AtmelWT_RegBase + AtmelWT_SubPath;
                    var regname = "ExtSourceAvr";
                    // GetRegValue returns "" when the key or value is missing, so the edit starts
                    // from an empty list.
                    var str = GetRegValue(regpath, regname);
                    // Guarantees a separator before appending: "c;cpp" becomes "c;cpp;" and then
                    // "c;cpp;.pde;.ino;"; an empty value becomes ";.pde;.ino;".
                    if (!str.EndsWith(";")) str += ";";

                    bool changed = false;
                    var lookatstr = ".pde;";
                    // The containment test is case-insensitive, so an existing ".PDE;" counts as
                    // present and is not added again.
                    if (!str.ToLower().Contains(lookatstr.ToLower()))
                    {
                        str += lookatstr;
                        changed = true;
                    }
                    lookatstr = ".ino;";
                    if (!str.ToLower().Contains(lookatstr.ToLower()))
                    {
                        str += lookatstr;
                        changed = true;
                    }
                    // Writes only when something was appended; SetRegValue silently does nothing
                    // if the subkey does not exist, so missing studio versions are not created.
                    if (changed)
                        SetRegValue(regpath, regname, str, RegistryValueKind.String);
                }
                catch (Exception ex)
                {
                    // Catching inside the loop keeps one broken subkey from stopping the others.
                    MessageBox.Show("Visual Micro was unable to configure syntax color code for Atmel and Whole Tomato", ex.ToString());
                }
            }
        }
        /// <summary>
        /// Undoes AppendExtensionsToInclude_Atmel by cutting ".pde;" and ".ino;" out of
        /// ExtSourceAvr under each subkey. It has no try of its own, so an exception stops the loop
        /// and reaches the caller, whose catch absorbs it.
        /// </summary>
        public void RemoveExtensionsToInclude_Atmel()
        {
            foreach (var AtmelWT_SubPath in AtmelWT_SubPaths)
            {
                var regpath = AtmelWT_RegBase + AtmelWT_SubPath;
                var regname = "ExtSourceAvr";
                var str = GetRegValue(regpath, regname);
                bool changed = false;
                var lookatstr = ".pde;";
                if (str.ToLower().Contains(lookatstr.ToLower()))
                {
                    // Example: "c;cpp;.pde;.ino;" loses ".pde;" here and ".ino;" below, leaving
                    // "c;cpp;"; the ";" added at install stays.
                    str = str.Replace(lookatstr, "");
                    changed = true;
                }
                lookatstr = ".ino;";
                if (str.ToLower().Contains(lookatstr.ToLower()))
                {
                    str = str.Replace(lookatstr, "");
                    changed = true;
                }
                if (changed)
                    SetRegValue(regpath, regname, str, RegistryValueKind.String);
            }
        }
        /// <summary>
        /// Appends ";.pde" and ";.ino" to the VC "Extensions To Include" value of this version's
        /// key, writing after each append.
        /// </summary>
        public void AppendExtensionsToInclude()
        {
            string path = m_VsRegPath + "\\" + m_imp.GetVersionString() + "\\VC";
            string name = "Extensions To Include";
            string str = GetRegValue(path, name);
            string lookatstr = ";.pde";

            // Example: "cpp;h" becomes "cpp;h;.pde", and then "cpp;h;.pde;.ino" on the second
            // write.
            if (!str.ToLower().Contains(lookatstr.ToLower()))
            {
                str += lookatstr;
                SetRegValue(path, name, str, RegistryValueKind.String);
            }
            lookatstr = ";.ino";
            if (!str.ToLower().Contains(lookatstr.ToLower()))
            {
                str += lookatstr;
                SetRegValue(path, name, str, RegistryValueKind.String);
            }
        }
        /// <summary>
        /// Reverse of AppendExtensionsToInclude: cuts ";.pde" and ";.ino" out of the same value and
        /// writes after each removal.
        /// </summary>
        public void RemoveExtensionsToInclude()
        {
            string path = m_VsRegPath + "\\" + m_imp.GetVersionString() + "\\VC";
            string name = "Extensions To Include";
            string str = GetRegValue(path, name);
            string lookatstr = ";.pde";
            if (str.ToLower().Contains(lookatstr.ToLower()))
            {
                str = str.Replace(lookatstr, "");
                SetRegValue(path, name, str, RegistryValueKind.String);
            }
            lookatstr = ";.ino";
            if (str.ToLower().Contains(lookatstr.ToLower()))
            {
                str = str.Replace(lookatstr, "");
                SetRegValue(path, name, str, RegistryValueKind.String);
            }
        }

        /// <summary>
        /// Maps the .pde extension to an editor under this version's key by writing two subkeys,
        /// Default Editors\pde and FileExtensionMapping\pde. Every error is swallowed, so a failure
        /// leaves the mapping partly written without notice.
        /// </summary>
        public void AddDefaultEditorsPDE()
        {
            try
            {
                string path = m_VsRegPath + "\\" + m_imp.GetVersionString();
                // The subkey is created first because SetRegValue only opens existing keys and
                // would otherwise skip the writes below.
                CreateSubkeyIfNotExists(path, "Default Editors\\pde");

                path = m_VsRegPath + "\\" + m_imp.GetVersionString() + "\\Default Editors\\pde";
                string name = "Custom";
                string value = "{8B382828-6202-11D1-8870-0000F87579D2}";
                // The editor is identified by the GUID string stored under Custom.
                SetRegValue(path, name, value, RegistryValueKind.String);
                name = "Type";
                int val = 1;
                // Stored as a REG_DWORD with value 1.
                SetRegValue(path, name, val, RegistryValueKind.DWord);

                path = m_VsRegPath + "\\" + m_imp.GetVersionString();
                CreateSubkeyIfNotExists(path, "FileExtensionMapping\\pde");
                path = m_VsRegPath + "\\" + m_imp.GetVersionString() + "\\FileExtensionMapping\\pde";

                // An empty name addresses the key's default (unnamed) value.
                name = "";
                value = "{8B382828-6202-11D1-8870-0000F87579D2}";
                SetRegValue(path, name, value, RegistryValueKind.String);
                name = "LogViewID";
                value = "{B2F072B0-ABC1-11D0-9D62-00C04FD9DFD9}";
                SetRegValue(path, name, value, RegistryValueKind.String);
            }
            catch (Exception e)
            {
            }
        }
        /// <summary>
        /// Same registry layout and values as AddDefaultEditorsPDE, for the .ino extension.
        /// </summary>
        public void AddDefaultEditorsINO()
        {
            try
            {
                string path = m_VsRegPath + "\\" + m_imp.GetVersionString();
                CreateSubkeyIfNotExists(path, "Default Editors\\ino");

                path = m_VsRegPath + "\\" + m_imp.GetVersionString() + "\\Default Editors\\ino";
                string name = "Custom";
                string value = "{8B382828-6202-11D1-8870-0000F87579D2}";
                SetRegValue(path, name, value, RegistryValueKind.String);
                name = "Type";
                int val = 1;
                SetRegValue(path, name, val, RegistryValueKind.DWord);

                path = m_VsRegPath + "\\" + m_imp.GetVersionString();
                CreateSubkeyIfNotExists(path, "FileExtensionMapping\\ino");

                path = m_VsRegPath + "\\" + m_imp.GetVersionString() + "\\FileExtensionMapping\\ino";
                name = "";
                value = "{8B382828-6202-11D1-8870-0000F87579D2}";
                SetRegValue(path, name, value, RegistryValueKind.String);
                name = "LogViewID";
                value = "{B2F072B0-ABC1-11D0-9D62-00C04FD9DFD9}";
                SetRegValue(path, name, value, RegistryValueKind.String);
            }
            catch
            { }
        }
        public void RemoveDefaultEditorsPDE()
        {
            // Do not remove the existing VC setting as VS 2013 seems to rely on this for outline 
        }
        public void RemoveDefaultEditorsINO()
        {
            // Do not remove the existing VC setting as VS 2013 seems to rely on this for outline 
        }

        /// <summary>
        /// Records folderName as a value name under this version's AutomationOptions\LookInFolders
        /// key, creating the key path first when needed. A failure shows a message instead of
        /// throwing.
        /// </summary>
        public void AddLookInFolders(string folderName)
        {
            try
            {
                string AutomationOptionsPath = m_VsRegPath + "\\" + m_imp.GetVersionString();
                CreateSubkeyIfNotExists(AutomationOptionsPath, "AutomationOptions\\LookInFolders");
                AutomationOptionsPath = m_VsRegPath + "\\" + m_imp.GetVersionString() + "\\AutomationOptions\\LookInFolders";
                // The folder path itself is the value name and the data is empty;
                // RemoveLookInFolders deletes by that exact name.
                string name = folderName;
                string str = "";
                SetRegValue(AutomationOptionsPath, name, str, RegistryValueKind.String);
            }
            catch (Exception e)
            {
                MessageBox.Show("Unable to update Studio add-in locations. Please see the FAQ on www.visualmicro.com");
            }
        }
        /// <summary>
        /// Deletes the add-in's template zips from the user's template folder, removes its "Visual
        /// Micro" subfolder and removes an empty "Windows for IoT" folder. Returns true in every
        /// case.
        /// </summary>
        public virtual bool UnInstallVSProjectTemplates(string installPath)
        {
            var VsPath = "HKEY_CURRENT_USER\\" + m_VsRegPath + "\\" + m_imp.GetVersionString();
            // Registry.GetValue uses the Documents-based folder only when the value is missing
            // from this version's key.
            string path = Registry.GetValue(VsPath, "UserProjectTemplatesLocation", Environment.GetFolderPath(Environment.SpecialFolder.Personal) + "\\Visual Studio " + m_verName + "\\Templates\\ProjectTemplates").ToString();
            // A missing template folder means nothing was installed, so success is returned at
            // once.
            if (!Directory.Exists(path))
                return true;

            string source;
            source = installPath;
            source = source + "\\Visual Studio\\" + m_imp.GetVersionString() + "\\Project Templates";
            try
            {
                var templatesDir = new DirectoryInfo(path);
                // AllDirectories searches the whole tree, so matching zips in any subfolder are
                // deleted.
                FileInfo[] zipFiles = templatesDir.GetFiles("*.zip", System.IO.SearchOption.AllDirectories);
                foreach (var zipFile in zipFiles)
                {
                    // Only names starting with "visualmicro" in any case qualify:
                    // "VisualMicro_Blink.zip" is deleted, but "MyVisualMicro.zip" (index 2) is
                    // kept.
                    if (zipFile.Name.ToLower().IndexOf("visualmicro") != 0)
                        continue;

                    zipFile.Delete();
                }
                // Deleted recursively, including anything the user added to it.
                var featuredDir = new DirectoryInfo(path + Path.DirectorySeparatorChar + "Visual Micro");
                if (featuredDir.Exists)
                    featuredDir.Delete(true);

                try
                {
                    var iotDir = new DirectoryInfo(path + "\\Windows for IoT");
                    // GetFiles checks only direct files; if the folder still has subfolders, the
                    // non-recursive Delete throws and the empty catch keeps it.
                    if (iotDir.Exists && iotDir.GetFiles().Length == 0)
                        iotDir.Delete();
                }
                catch { }
            }
            catch (Exception ex)
            {
                MessageBox.Show("Unable to uninstall vs project templates" + Environment.NewLine + path + Environment.NewLine + ex.Message, "Visual Micro Installer!");
            }
            return true;
        }
        /// <summary>
        /// Removes from the user's template folder each file whose name matches a "visualmicro*"
        /// zip still in the install folder's template folder, then deletes the "Visual Micro"
        /// subfolder. Returns true in every case.
        /// </summary>
        public virtual bool UnInstallAtmelProjectTemplates(string installPath)
        {
            var AsPath = "HKEY_CURRENT_USER\\" + m_VsRegPath + "\\" + m_imp.GetVersionString();
            string path = Registry.GetValue(AsPath, "UserProjectTemplatesLocation", Environment.GetFolderPath(Environment.SpecialFolder.Personal) + "\\Atmel Studio\\Templates\\ProjectTemplates").ToString();
            if (!Directory.Exists(path))
                return true;

            string source;
            source = installPath;
            source += "\\Atmel Studio\\Project Templates";

            try
            {
                var installDir = new DirectoryInfo(source);

                // Depends on the install folder still existing; if it is gone, GetFiles throws,
                // the catch reports it and the "Visual Micro" subfolder below is not deleted.
                FileInfo[] atmelZipFiles = installDir.GetFiles("*.zip");
                foreach (var atmelZipFile in atmelZipFiles)
                {
                    var sourceName = atmelZipFile.FullName;
                    if (atmelZipFile.Name.ToLower().IndexOf("visualmicro") != 0)
                        continue;

                    // Deletes by name match only, so a user file with the same name as an
                    // installed template is also removed.
                    var readdestination = new FileInfo(path + "\\" + atmelZipFile.Name);
                    if (readdestination.Exists)
                        readdestination.Delete();
                }
                var atmelFeaturedDir = new DirectoryInfo(path + Path.DirectorySeparatorChar + "Visual Micro");
                if (atmelFeaturedDir.Exists)
                    atmelFeaturedDir.Delete(true);

            }
            catch (Exception ex)
            {
                MessageBox.Show("Unable to uninstall as6 project templates" + Environment.NewLine + path + Environment.NewLine + ex.Message, "Visual Micro Installer!");
            }
            return true;
        }
        /// <summary>
        /// Copies the version's template tree from the install folder into the user's template
        /// folder, creating that folder when needed. replicateFolder reports its own errors, so
        /// this returns true even if copying failed.
        /// </summary>
        public virtual bool InstallVSProjectTemplates(string installPath)
        {
            var VsPath = "HKEY_CURRENT_USER\\" + m_VsRegPath + "\\" + m_imp.GetVersionString();
            string path = Registry.GetValue(VsPath, "UserProjectTemplatesLocation", Environment.GetFolderPath(Environment.SpecialFolder.Personal) + "\\Visual Studio " + m_verName + "\\Templates\\ProjectTemplates").ToString();
            if (!Directory.Exists(path))
            {
                // CreateDirectory also creates any missing parent folders.
                Directory.CreateDirectory(path);
            }
            string source;
            source = installPath;
            source = source + "\\Visual Studio\\" + m_imp.GetVersionString() + "\\Project Templates";

            // The source folder name uses GetVersionString, while the default destination uses
            // m_verName.
            replicateFolder(source, path);
            return true;
        }
        /// <summary>
        /// Mirrors SourcePath's folder tree under DestinationPath and copies every .zip in it,
        /// overwriting existing files. Any error shows a message and stops the rest of the copy.
        /// </summary>
        void replicateFolder(string SourcePath, string DestinationPath)
        {
            try
            {
                //Now Create all of the directories
                foreach (string dirPath in Directory.GetDirectories(SourcePath, "*", System.IO.SearchOption.AllDirectories))
                {
                    // Destination paths swap the SourcePath text for DestinationPath: "C:\I\T\Sub"
                    // with destination "D:\U" becomes "D:\U\Sub"; zip files are mapped the same
                    // way.
                    string destDirPath = dirPath.Replace(SourcePath, DestinationPath);
                    // Every folder is created before any file is copied, because File.Copy does
                    // not create missing folders.
                    if (!Directory.Exists(destDirPath)) Directory.CreateDirectory(destDirPath);
                }

                //Copy all the zip files & Replaces any files with the same name
                foreach (string newPath in Directory.GetFiles(SourcePath, "*.zip",
                System.IO.SearchOption.AllDirectories))
                    File.Copy(newPath, newPath.Replace(SourcePath, DestinationPath), true);
            }
            catch (Exception ex)
            {
                // Uses the full exception text, including the stack trace.
                MessageBox.Show("VS template installation failed\r\n" + ex.ToString());
            }
        }
        /// <summary>
        /// Copies the install folder's top-level "visualmicro*" zips, then every zip in its "Visual
        /// Micro" subfolder, into the user's template folder, overwriting existing files. The outer
        /// catch silently absorbs registry and folder-creation errors, and the method returns true
        /// in every case.
        /// </summary>
        public virtual bool InstallAtmelProjectTemplates(string installPath)
        {
            //Copy the atmel files to the personal project templates folder
            try
            {
                var AsPath = "HKEY_CURRENT_USER\\" + m_VsRegPath + "\\" + m_imp.GetVersionString();
                // Falls back to a fixed Documents-based folder when the value is missing.
                string path = Registry.GetValue(AsPath, "UserProjectTemplatesLocation", Environment.GetFolderPath(Environment.SpecialFolder.Personal) + "\\Atmel Studio\\Templates\\ProjectTemplates").ToString();
                if (!Directory.Exists(path))
                {
                    Directory.CreateDirectory(path);
                }
                //Copy the atmel files to the personal project templates folder
                string source;
                source = installPath;
                source = source + "\\Atmel Studio\\Project Templates";

                try
                {
                    var installDir = new DirectoryInfo(source);

                    FileInfo[] atmelZipFiles = installDir.GetFiles("*.zip");
                    foreach (var atmelZipFile in atmelZipFiles)
                    {
                        // Same name filter as removal: the lowercase name must start with
                        // "visualmicro".
                        if (atmelZipFile.Name.ToLower().IndexOf("visualmicro") != 0)
                            continue;
                        var sourceName = atmelZipFile.FullName;
                        File.Copy(sourceName, path + "\\" + atmelZipFile.Name, true);
                    }
                    //fix for AS7 Featured projects 
                    var atmelFeaturedDir = new DirectoryInfo(installDir.FullName + Path.DirectorySeparatorChar + "Visual Micro");
                    // The destination subfolder is created before copying, since File.Copy needs
                    // the folder to exist.
                    var readdestinationDir = new DirectoryInfo(path + Path.DirectorySeparatorChar + "Visual Micro");
                    if (!readdestinationDir.Exists)
                    {
                        readdestinationDir.Create();
                    }
                    // No name filter here: every zip in the source "Visual Micro" folder is
                    // copied; if that folder is missing, GetFiles throws after the top-level
                    // copies are done.
                    atmelZipFiles = atmelFeaturedDir.GetFiles("*.zip");
                    foreach (var atmelZipFile in atmelZipFiles)
                    {
                        var sourceName = atmelZipFile.FullName;
                        File.Copy(sourceName, readdestinationDir.FullName + "\\" + atmelZipFile.Name, true);
                    }

                }
                catch (Exception ex)
                {
                    // Reports the destination path along with the message, so the user can see
                    // which folder failed.
                    MessageBox.Show("Unable to install new project templates" + Environment.NewLine + path + Environment.NewLine + ex.Message, "Visual Micro Installer!");
                }

            }
            catch { }
            return true;
        }

        /// <summary>
        /// Deletes the value named folderName from this version's LookInFolders key, if that key
        /// exists; every error is swallowed.
        /// </summary>
        public void RemoveLookInFolders(string folderName)
        {
            try
            {
                string AutomationOptionsPath = m_VsRegPath + "\\" + m_imp.GetVersionString() + "\\AutomationOptions\\LookInFolders";
                using (RegistryKey rk = Registry.CurrentUser)
                {
                    using (RegistryKey lookInFolders = rk.OpenSubKey(AutomationOptionsPath, true))
                    {
                        if (lookInFolders != null)
                        {
                            // With throwOnMissingValue false, an absent value is not an error, so
                            // repeated removal is harmless.
                            lookInFolders.DeleteValue(folderName, false);
                        }
                    }
                }
            }
            catch (Exception e)
            {

            }
        }
        #region reg helper
        /// <summary>
        /// Creates parentKeyPath\subKeyName under HKCU only when it is missing and the parent
        /// already exists. If the parent is absent, nothing is created and no error is reported.
        /// </summary>
        private void CreateSubkeyIfNotExists(string parentKeyPath, string subKeyName)
        {
            try
            {
                using (RegistryKey rk = Registry.CurrentUser)
                {
                    string subKeyPath = parentKeyPath + "\\" + subKeyName;
                    bool subKeyExists = true;
                    // Opened read-only only to test existence; the using block closes it before
                    // the parent is reopened for writing.
                    using (RegistryKey myKey = rk.OpenSubKey(subKeyPath))
                    {
                        if (null == myKey)
                        {
                            subKeyExists = false;
                        }
                    }
                    if (subKeyExists == false)
                    {
                        using (RegistryKey myKey = rk.OpenSubKey(parentKeyPath, true))
                        {
                            if (null != myKey)
                            {
                                // CreateSubKey creates any missing intermediate keys in a
                                // multi-part name such as "Default Editors\pde".
                                myKey.CreateSubKey(subKeyName);
                            }
                        }
                    }
                }
            }
            catch (Exception e)
            {
            }
        }
        /// <summary>
        /// Same existence test as CreateSubkeyIfNotExists, but it deletes the subkey and everything
        /// beneath it when present; errors are swallowed.
        /// </summary>
        private void DeleteSubkeyTreeIfExists(string parentKeyPath, string subKeyName)
        {
            try
            {
                using (RegistryKey rk = Registry.CurrentUser)
                {                   //Only close the Key after its required otherwise an exception is thrown
                    string subKeyPath = parentKeyPath + "\\" + subKeyName;
                    bool subKeyExists = true;
                    using (RegistryKey myKey = rk.OpenSubKey(subKeyPath))
                    {
                        if (null == myKey)
                        {
                            subKeyExists = false;
                        }
                    }
                    if (subKeyExists)
                    {
                        using (RegistryKey myKey = rk.OpenSubKey(parentKeyPath, true))
                        {
                            if (null != myKey)
                            {
                                myKey.DeleteSubKeyTree(subKeyName);
                            }
                        }
                    }
                }//Only close the Key after its required otherwise an exception is thrown
            }
            catch (Exception e)
            {
            }
        }
        /// <summary>
        /// Returns the named value under HKCU\regPath as a string. It returns "" when the key or
        /// value is missing or any exception occurs, and null when the value exists but is not a
        /// string.
        /// </summary>
        private string GetRegValue(string regPath, string regName)
        {
            string retValue = "";
            try
            {
                using (RegistryKey rk = Registry.CurrentUser)
                {                   //Only close the Key after its required otherwise an exception is thrown
                    // Opening with write access means a key the user may read but not write raises
                    // an exception here, which the catch turns into "".
                    using (RegistryKey myKey = rk.OpenSubKey(regPath, true))
                    {
                        if (null != myKey)
                        {
                            object regValue = myKey.GetValue(regName);
                            if (null != regValue)
                            {
                                // A non-string value, such as a DWORD, makes this null rather than
                                // "", and callers that call string methods on it will then throw.
                                retValue = regValue as string;
                            }
                        }
                    }//Only close the Key after its required otherwise an exception is thrown
                }
            }
            catch (Exception e)
            {
            }

            return retValue;
        }
        /// <summary>
        /// Writes a value into an existing HKCU key; it never creates keys and swallows every
        /// error, so callers cannot tell whether the write happened.
        /// </summary>
        private void SetRegValue(string regPath, string regName, object newRegValue, RegistryValueKind valueKind)
        {
            try
            {
                using (RegistryKey rk = Registry.CurrentUser)
                {                   //Only close the Key after its required otherwise an exception is thrown
                    // A null result means the key is missing; the write is then skipped silently.
                    using (RegistryKey wtKey = rk.OpenSubKey(regPath, true))
                    {
                        if (null != wtKey)
                        {
                            wtKey.SetValue(regName, newRegValue, valueKind);
                        }
                    }//Only close the Key after its required otherwise an exception is thrown
                }
            }
            catch (Exception e)
            {
            }
        }
        #endregion
    }
}
