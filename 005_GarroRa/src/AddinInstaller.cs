/*
 * Hooks into the setup framework's install, rollback and uninstall steps to register and
 * unregister the add-in with each IDE version found in the current user's registry. Install stores
 * the install folder and one installed flag per version in the saved-state dictionary. Rollback
 * and Uninstall read those same keys back, so removal only touches the versions that were
 * configured. For each detected version, the add-in XML file is rewritten to point at the assembly
 * in the install folder, and the matching helper then adds editor mappings and search-folder
 * registry entries.
 */
using System;
using System.Collections;
using System.Configuration.Install;
using System.ComponentModel;
using System.Diagnostics;
using System.Windows.Forms;
using System.Xml;

namespace GarroRa
{
	/// <summary>
	/// RunInstaller(true) lets the setup tooling find and run this installer. The framework
	/// persists what Install puts into stateSaver and hands it back as savedState to Rollback and
	/// Uninstall.
	/// </summary>
	[RunInstaller(true)]
	public class AddinInstaller : System.Configuration.Install.Installer
	{
		/// <summary>
		/// Namespace of the add-in XML elements. It is bound to the prefix def because XPath cannot
		/// match elements in a default namespace without a prefix.
		/// </summary>
		const string ExtNameSpace = @"http://schemas.microsoft.com/AutomationExtensibility";
		private System.ComponentModel.IContainer components;

		public AddinInstaller()
		{
			// This call is required by the Designer.
			InitializeComponent();
		}


		public override	 void Install( IDictionary stateSaver )
		{
			// The base installers run first. ApplyAddinSettingToVs must fill stateSaver here,
			// because RemoveAddinSettingFromVs relies on the keys it adds.
			base.Install( stateSaver );
			ApplyAddinSettingToVs( stateSaver );
		}


		public override	 void  Rollback(System.Collections.IDictionary savedState)
        {
			// Undoes the registry changes using whatever flags Install saved before the failure.
			base.Rollback(savedState);
			RemoveAddinSettingFromVs( savedState );
		}


		protected override void OnCommitted( IDictionary savedState )
		{
			base.OnCommitted(savedState);
		}


		//////////////////////////////////////////////////////////////////////////

		public void RunResetAddIn()
		{
			// Starts the IDE executable through the shell with the reset switch for the helper
			// add-in and returns without waiting. The VsHelper version of this method waits for
			// the process to exit.
			Process process = new Process();
			process.StartInfo.FileName = @"devenv.exe";
			process.StartInfo.Arguments = @"/resetaddin Visual.Micro.Visual.Studio.Arduino.Helper";
			process.StartInfo.UseShellExecute = true;

			process.Start();
		}


		public override void Uninstall( IDictionary savedState )
		{
			base.Uninstall( savedState );
			// Same removal path as Rollback, driven by the state saved during Install.
			RemoveAddinSettingFromVs( savedState );
		}


		private void ApplyAddinSettingToVs( IDictionary savedState )
		{
			string installPath = Context.Parameters["InstallPath"];
			if( installPath.EndsWith( @"\\" ) )
				installPath = installPath.Substring( 0, installPath.Length - 1 );
			// Stored before any version is touched so removal can find the same folder. It is also
			// the value name written under LookInFolders.
			savedState.Add( "InstallPath", installPath );

			// Errors in the 2008 and 2010 blocks reach the outer catch, which shows the exception
			// and skips every later version. The later blocks each have their own catch, so a
			// failure in one does not stop the rest.
			try
			{
				bool installed;

				// 2008
				Vs2008Helper vs2008Helper = new Vs2008Helper();
				installed = vs2008Helper.IsInstalled();
				// The flag is recorded whether true or false, because removal casts this key
				// directly and expects it to exist.
				savedState.Add( "VS2008Installed", installed );
				if( installed )
				{
					string adinConfigFilename = @"Visual.Micro.Visual.Studio.Arduino.2008.AddIn";
					string adinAssemblyFilename = @"Visual.Micro.Visual.Studio.Arduino.08.dll";

					string addinConfigFileFullName = System.IO.Path.Combine( installPath, adinConfigFilename );
					string addinAssemblyFileFullName = System.IO.Path.Combine( installPath, adinAssemblyFilename );
					// Puts the absolute assembly path into the XML. For example, installPath
					// C:\App gives C:\App\Visual.Micro.Visual.Studio.Arduino.08.dll.
					UpdateTheAddinConfigFile( addinAssemblyFileFullName, addinConfigFileFullName );

					// Editor and extension mappings are added first, then the install folder is
					// registered as a search folder.
					vs2008Helper.AddDefaultEditorsPDE();
					vs2008Helper.AddDefaultEditorsINO();
					vs2008Helper.AddLookInFolders( installPath );
				}

				// 2010
				Vs2010Helper vs2010Helper = new Vs2010Helper();
				installed = vs2010Helper.IsInstalled();
				savedState.Add( "VS2010Installed", installed );
				if( installed )
				{
					string adinConfigFilename = @"Visual.Micro.Visual.Studio.Arduino.2010.AddIn";
					string adinAssemblyFilename = @"Visual.Micro.Visual.Studio.Arduino.10.dll";

					string addinConfigFileFullName = System.IO.Path.Combine( installPath, adinConfigFilename );
					string addinAssemblyFileFullName = System.IO.Path.Combine( installPath, adinAssemblyFilename );
					UpdateTheAddinConfigFile( addinAssemblyFileFullName, addinConfigFileFullName );

					vs2010Helper.AddDefaultEditorsPDE();
					vs2010Helper.AddDefaultEditorsINO();
					vs2010Helper.AddLookInFolders( installPath );
				}

				// 2012
				try
				{
					// Failures here are ignored silently. If the helper or IsInstalled throws, the
					// VS2012Installed key is not saved.
					Vs2012Helper vs2012Helper = new Vs2012Helper();
					installed = vs2012Helper.IsInstalled();
					savedState.Add( "VS2012Installed", installed );
					if( installed )
					{
						string adinConfigFilename = @"Visual.Micro.Visual.Studio.Arduino.2012.AddIn";
						string adinAssemblyFilename = @"Visual.Micro.Visual.Studio.Arduino.12.dll";

						string addinConfigFileFullName = System.IO.Path.Combine( installPath, adinConfigFilename );
						string addinAssemblyFileFullName = System.IO.Path.Combine( installPath, adinAssemblyFilename );
						UpdateTheAddinConfigFile( addinAssemblyFileFullName, addinConfigFileFullName );

						vs2012Helper.AddDefaultEditorsPDE();
						vs2012Helper.AddDefaultEditorsINO();
						vs2012Helper.AddLookInFolders( installPath );
					}
				}
				catch( System.Exception )
				{
				}

				// 2013
				try
				{
					// Same pattern as 2012. Removal checks Contains for this key, so an unsaved
					// flag counts as not installed.
					Vs2013Helper vs2013Helper = new Vs2013Helper();
					installed = vs2013Helper.IsInstalled();
					savedState.Add( "VS2013Installed", installed );
					if( installed )
					{
						string adinConfigFilename = @"Visual.Micro.Visual.Studio.Arduino.2013.AddIn";
						string adinAssemblyFilename = @"Visual.Micro.Visual.Studio.Arduino.13.dll";

						string addinConfigFileFullName = System.IO.Path.Combine( installPath, adinConfigFilename );
						string addinAssemblyFileFullName = System.IO.Path.Combine( installPath, adinAssemblyFilename );
						UpdateTheAddinConfigFile( addinAssemblyFileFullName, addinConfigFileFullName );

						vs2013Helper.AddDefaultEditorsPDE();
						vs2013Helper.AddDefaultEditorsINO();
						vs2013Helper.AddLookInFolders( installPath );
					}
				}
				catch( System.Exception )
				{
				}

				// AS61
				try
				{
					// This target gets the folder registration and the extension list, but no
					// default-editor mappings.
					AS61Helper as61Helper = new AS61Helper();
					installed = as61Helper.IsInstalled();
					savedState.Add( "AS61Installed", installed );
					if( installed )
					{
						string adinConfigFilename = @"Visual.Micro.Visual.Studio.Arduino.AS6.AddIn";
						string adinAssemblyFilename = @"Visual.Micro.AS6.dll";

						string addinConfigFileFullName = System.IO.Path.Combine( installPath, adinConfigFilename );
						string addinAssemblyFileFullName = System.IO.Path.Combine( installPath, adinAssemblyFilename );
						UpdateTheAddinConfigFile( addinAssemblyFileFullName, addinConfigFileFullName );

						try
						{
							// Wrapped separately so that a failure here still lets the extension
							// list be updated.
							as61Helper.AddLookInFolders( installPath );
						}
						catch( System.Exception )
						{
						}
						as61Helper.AppendExtensionsToInclude_Atmel();
					}
				}
				catch( System.Exception ex )
				{
					// With MessageBox.Show(text, caption), the fixed sentence is the text and the
					// exception message becomes the caption.
					MessageBox.Show( "Error setting AS6 configuration for Visual Micro", ex.Message.ToString() );
				}
			}
			catch( System.Exception ex )
			{
				MessageBox.Show( ex.ToString() );
			}
		}


		private void RemoveAddinSettingFromVs( IDictionary savedState )
		{
			try
			{
				// installPath must match the value Install saved, since it names the LookInFolders
				// value to delete.
				string installPath = (string)savedState["InstallPath"];
				// Contains guards only the 2005 and 2013 flags. The other flags are cast directly,
				// so a missing key throws, and the catch below then ends removal for every later
				// version.
				bool installed = savedState.Contains( "VS2005Installed" ) && (bool)savedState["VS2005Installed"];
				if( installed )
				{
					Vs2005Helper vs2005Helper = new Vs2005Helper();
					vs2005Helper.RemoveDefaultEditorsPDE();
					vs2005Helper.RemoveDefaultEditorsINO();
					vs2005Helper.RemoveLookInFolders( installPath );
				}

				installed = (bool)savedState["VS2008Installed"];
				if( installed )
				{
					Vs2008Helper vs2008Helper = new Vs2008Helper();
					vs2008Helper.RemoveDefaultEditorsPDE();
					vs2008Helper.RemoveDefaultEditorsINO();
					vs2008Helper.RemoveLookInFolders( installPath );
				}

				installed = (bool)savedState["VS2010Installed"];
				if( installed )
				{
					Vs2010Helper vs2010Helper = new Vs2010Helper();
					vs2010Helper.RemoveDefaultEditorsPDE();
					vs2010Helper.RemoveDefaultEditorsINO();
					vs2010Helper.RemoveLookInFolders( installPath );
				}

				installed = (bool)savedState["VS2012Installed"];
				if( installed )
				{
					Vs2012Helper vs2012Helper = new Vs2012Helper();
					vs2012Helper.RemoveDefaultEditorsPDE();
					vs2012Helper.RemoveDefaultEditorsINO();
					vs2012Helper.RemoveLookInFolders( installPath );
				}

				installed = savedState.Contains( "VS2013Installed" ) && (bool)savedState["VS2013Installed"];
				if( installed )
				{
					Vs2013Helper vs2013Helper = new Vs2013Helper();
					vs2013Helper.RemoveDefaultEditorsPDE();
					vs2013Helper.RemoveDefaultEditorsINO();
					vs2013Helper.RemoveLookInFolders( installPath );
				}

				// This target removes its extension-list entries and its search folder; no editor
				// cleanup is done.
				installed = (bool)savedState["AS61Installed"];
				if( installed )
				{
					AS61Helper as61Helper = new AS61Helper();
					as61Helper.RemoveExtensionsToInclude_Atmel();
					as61Helper.RemoveLookInFolders( installPath );
				}
			}
			catch( System.Exception )
			{
			}
		}


		/// <summary>
		/// Loads the add-in XML and sets the Assembly text under Addin and under the options-page
		/// SubCategory to the full assembly path, then saves over the same file. A missing node is
		/// skipped. Any load, query or save error shows a message and returns false.
		/// </summary>
		private bool UpdateTheAddinConfigFile( string addinAssemblyFileFullName, string addinConfigFileFullName )
        {
			try 
			{
				XmlDocument xmlDoc = new XmlDocument();
				xmlDoc.Load( addinConfigFileFullName );

				XmlNamespaceManager xmlNsMgr = new XmlNamespaceManager( xmlDoc.NameTable );
				xmlNsMgr.AddNamespace( "def", ExtNameSpace );

				// Update Addin Assembly
				XmlNode assemblyNode = xmlDoc.SelectSingleNode( @"/def:Extensibility/def:Addin/def:Assembly", xmlNsMgr );
				if( assemblyNode != null )
					assemblyNode.InnerText = addinAssemblyFileFullName;

				// Update Properties Assembly
				assemblyNode = xmlDoc.SelectSingleNode( @"/def:Extensibility/def:ToolsOptionsPage/def:Category/def:SubCategory/def:Assembly", xmlNsMgr );
				if( assemblyNode != null )
					assemblyNode.InnerText = addinAssemblyFileFullName;
				
				// Replaces the original file; nothing is written if an earlier step threw.
				xmlDoc.Save( addinConfigFileFullName );
		    }
            catch (Exception ex) 
			{
				MessageBox.Show( "Error: " + ex.ToString() );
                return false;
            }

			return true;
		}
		#region Component Designer generated code
		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			components = new System.ComponentModel.Container();
		}
		#endregion

		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			// disposing is false on the finalizer path, so the managed components are released
			// only on explicit disposal.
			if( disposing )
			{
				if(components != null)
				{
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}
    }
}
