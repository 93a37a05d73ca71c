/*
 * Registers an add-in with its IDE hosts during setup, and undoes that on rollback or uninstall.
 * Install records the install folder and, for each host, whether its helper found the host
 * installed, into the installer's saved state. Rollback and Uninstall read those same keys back,
 * so removal only touches hosts that were found at install time. For each host that was found, the
 * add-in's XML descriptor gets its assembly path rewritten and the folder is added to each user's
 * add-in search locations. For AS62 the project templates are copied as well, with each step
 * wrapped on its own so one failure does not stop the next.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Configuration.Install;
using System.Diagnostics;
using System.IO;
using System.Xml;

namespace GarroRa
{
	[System.ComponentModel.RunInstaller(true)]
	public class AddinInstaller : Installer
	{
		private const string ExtNameSpace = "http://schemas.microsoft.com/AutomationExtensibility";
		/// <summary>
		/// alert shows a dialog only while this is true, and it starts out true.
		/// </summary>
		static bool do_debug = true;
		public AddinInstaller()
		{
		}

		public override void Install(IDictionary stateSaver)
		{
			base.Install(stateSaver);
			// This runs after base.Install. Every key it adds to stateSaver is read back later by
			// RemoveAddinSettingFromVs.
			ApplyAddinSettingToVs(stateSaver);
		}

		internal static void alert(string msg)
		{
			if (do_debug)
			{
				System.Windows.Forms.MessageBox.Show(msg, "Visual Micro");
			}
		}

		public override void Rollback(IDictionary savedState)
		{
			base.Rollback(savedState);
			// Only hosts recorded as installed are undone. If Install stopped before a host's key
			// was saved, that host's block throws and is skipped.
			RemoveAddinSettingFromVs(savedState);
		}
		protected override void OnCommitted(IDictionary savedState)
		{
			base.OnCommitted(savedState);
		}
		
		/// <summary>
		/// Launches devenv.exe through the shell with the /resetaddin switch. It returns without
		/// waiting, unlike VsHelper.RunResetAddIn.
		/// </summary>
		public void RunResetAddIn()
		{
			Process myProcess;
			myProcess = new Process();
			myProcess.StartInfo.FileName = "devenv.exe";
			myProcess.StartInfo.Arguments = "/resetaddin Visual.Micro.Visual.Studio.Arduino.Helper";
			myProcess.StartInfo.UseShellExecute = true;
			myProcess.Start();
		}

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

		private void ApplyAddinSettingToVs(IDictionary savedState)
		{
			// The InstallPath parameter is required, because a null value throws at EndsWith
			// outside any try and fails Install. A path ending in two backslash characters is
			// shortened by one character.
			string installPath = Context.Parameters["InstallPath"];
			if (installPath.EndsWith("\\\\"))
			{
				installPath = installPath.Substring(0, installPath.Length - 1);
			}

			// This is saved before the host checks, so removal still gets the folder if a check
			// fails. IDictionary.Add throws on a key that already exists.
			savedState.Add("InstallPath", installPath);

			bool ret;
			try
			{
				try
				{
					// IsInstalled must run first, because it fills the helper's per-user list that
					// AddLookInFolders and InstallAtmelProjectTemplates loop over.
					AS62Helper helper = new AS62Helper();
					ret = helper.IsInstalled();
					savedState.Add("AS62Installed", ret);

					if (ret)
					{
						var addinConfigFileName = "Visual.Micro.Visual.Studio.Arduino.AS6.AddIn";
						var addinAssemblyFile = "Visual.Micro.AS6.dll";

						string addinConfigFileFullName = Path.Combine(installPath, addinConfigFileName);
						string addinAssemblyFileFullName = Path.Combine(installPath, addinAssemblyFile);

						try
						{
							ret = UpdateTheAddinConfigFile(addinAssemblyFileFullName, addinConfigFileFullName);
						}
						catch (Exception ex)
						{
							System.Windows.Forms.MessageBox.Show("Unable to register the addin to run in Atmel Studio\r\n" + ex.Message, "Visual Micro Installation Error");
						}

						try
						{
							// The folder is added here with backslashes trimmed, but untrimmed for
							// VS2010. RemoveLookInFolders deletes both forms.
							helper.AddLookInFolders(installPath.Trim('\\'));
						}
						catch
						{
						}

						try
						{
							helper.InstallAtmelProjectTemplates(installPath);
						}
						catch
						{
						}
					}
				}
				catch (Exception ex)
				{
                  alert("Error setting AS62 configuration for Visual Micro\r\n" + ex.Message.ToString());
				}

				try
				{
					Vs2010Helper helper = new Vs2010Helper();
					ret = helper.IsInstalled();
					savedState.Add("VS2010Installed", ret);

					if (ret)
					{
						var addinConfigFileName = "Visual.Micro.Visual.Studio.Arduino.2010.AddIn";
						var addinAssemblyFile = "Visual.Micro.Visual.Studio.Arduino.10.dll";

						string addinConfigFileFullName = Path.Combine(installPath, addinConfigFileName);
						string addinAssemblyFileFullName = Path.Combine(installPath, addinAssemblyFile);

						try
						{
							ret = UpdateTheAddinConfigFile(addinAssemblyFileFullName, addinConfigFileFullName);
						}
						catch
						{}

						helper.AddLookInFolders(installPath);
					}
				}
				catch
				{
                  alert("VS 2010 failed");
				}
			}
			catch(Exception ex)
			{

			}
		}
		/// <summary>
		/// A key missing from savedState casts null to bool, which throws and skips only that
		/// host's block.
		/// </summary>
		private void RemoveAddinSettingFromVs(IDictionary savedState)
		{

			try
			{
				string installPath = (string)savedState["InstallPath"];

				bool installed;
				try
				{
					installed = (bool)savedState["VS2010Installed"];
					if (installed)
					{
						Vs2010Helper helper = new Vs2010Helper();
						// The result is ignored. The call is still needed because it builds the
						// per-user list that RemoveLookInFolders iterates, and that list is null
						// until then.
						helper.IsInstalled();
						helper.RemoveLookInFolders(installPath);
					}
				}
				catch
				{
				}

				try
				{
					installed = (bool)savedState["AS62Installed"];
					if (installed)
					{
						AS62Helper helper = new AS62Helper();
						helper.IsInstalled();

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
			}
			catch (Exception ex)
			{ }
		}


		/// <summary>
		/// Rewrites the descriptor in place and returns false on any error, such as a missing file.
		/// The prefix def is bound to the descriptor's namespace because XPath cannot match
		/// namespaced elements without a prefix. Each of the two Assembly elements is updated only
		/// if it is present, e.g. its text becomes installPath joined with the DLL name.
		/// </summary>
		private bool UpdateTheAddinConfigFile(string addinAssemblyFileFullName, string addinConfigFileFullName)
		{
			try
			{
				XmlDocument doc = new XmlDocument();
				// With no resolver, Load does not fetch external resources that the file
				// references.
				doc.XmlResolver = null;
				// Load file
				doc.Load(addinConfigFileFullName);
				XmlNamespaceManager manager = new XmlNamespaceManager(doc.NameTable);
				manager.AddNamespace("def", ExtNameSpace);
				XmlNode node = doc.SelectSingleNode("/def:Extensibility/def:Addin/def:Assembly", manager);
				if (node != null)
					node.InnerText = addinAssemblyFileFullName;

				node = doc.SelectSingleNode("/def:Extensibility/def:ToolsOptionsPage/def:Category/def:SubCategory/def:Assembly", manager);
				if (node != null)
					node.InnerText = addinAssemblyFileFullName;

				doc.Save(addinConfigFileFullName);
			}
			catch (Exception ex)
			{
				return false;
			}
			return true;
		}
	}
}
