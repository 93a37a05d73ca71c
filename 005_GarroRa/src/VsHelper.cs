/*
 * Reads and writes per-user registry settings under a versioned IDE key to register file
 * extensions, editor mappings and search folders, and to undo some of them. VsHelperImp maps a
 * version enum to a version string and a base path, and reports a version as installed when its
 * FontAndColors key exists. Most VsHelper paths are built as base path, backslash, version string,
 * then a subkey. All reads and writes go through GetRegValue, SetRegValue and
 * CreateSubkeyIfNotExists, which swallow errors and skip absent keys. The per-version subclasses
 * only choose the enum value and a documents subfolder for add-ins.
 */
using System;
using System.Configuration.Install;
using Microsoft.Win32;
using System.Diagnostics;
using System.IO;
using System.Windows.Forms;

namespace GarroRa
{
	public class VsHelperImp
	{
		/// <summary>
		/// Each member maps to a version string in GetVersionString; for example, eV2013 gives 12.0
		/// and eAS61 gives 6.1.
		/// </summary>
		public enum VSVersion
		{ 
			eV2005 = 0, 
			eV2008 = 1, 
			eV2010 = 2, 
			eV2012 = 3,
			eAS61 = 4,
			eV2013 = 5
		};

		/// <summary>
		/// Fixed at construction; every path and the installed check derive from it.
		/// </summary>
		VSVersion	m_eVersion;


		public VsHelperImp( VSVersion eVersion )
		{
			m_eVersion = eVersion;
		}


		/// <summary>
		/// Treats the version as present if HKCU\&lt;base&gt;\&lt;version&gt;\FontAndColors can be
		/// opened. The key is opened for writing, so a key that denies writing, or any other
		/// exception, reports false.
		/// </summary>
		public bool IsInstalled()
		{
			string path = GetExternalToolPath();
			try
			{
				using( RegistryKey key = Registry.CurrentUser )
				{
					using( RegistryKey subkey = key.OpenSubKey( path, true ) )
					{
						if( subkey != null )
							return true;
					}
				}
			}
			catch( Exception )
			{
			}
			return false;
		}


		public string m_VsRegPath
		{
			get
			{
				// A version string starting with 6 selects the first base path. For example, 6.1
				// picks it, while 10.0 has no 6 at index 0 and picks the second.
				return	( GetVersionString().IndexOf( "6" ) == 0 ) ?
						@"Software\Atmel\AtmelStudio" :
						@"Software\Microsoft\VisualStudio";
			}
		}


		string GetExternalToolPath()
		{
			string version = GetVersionString();

			// For eV2010 this gives the second base path followed by \10.0\FontAndColors.
			string path = m_VsRegPath + "\\" 
						  + version + @"\FontAndColors";

			return path;
		}


		public string GetVersionString()
		{
			// The 9.0 default applies only to values outside the enum, since each member has its
			// own case.
			string version = @"9.0";
			switch( m_eVersion )
			{
				case VSVersion.eV2005:	version = @"8.0";	break;
				case VSVersion.eV2008:	version = @"9.0";	break;
				case VSVersion.eV2010:	version = @"10.0";	break;
				case VSVersion.eV2012:	version = @"11.0";	break;
				case VSVersion.eV2013:	version = @"12.0";	break;
				case VSVersion.eAS61:	version = @"6.1";	break;
			}
			return version;
		}
	}


	public class VsHelper
	{
		/// <summary>
		/// Each AtmelWT_SubPaths entry is appended directly to this base, so the base must keep its
		/// trailing backslash.
		/// </summary>
		const string AtmelWT_RegBase = @"Software\Atmel\Whole Tomato\Visual Assist X\";
		readonly string[] AtmelWT_SubPaths = { @"AtmelStudio60", @"AtmelStudio61" };

		protected VsHelperImp m_imp;
		/// <summary>
		/// Copied from m_imp once in the constructor and not changed afterwards.
		/// </summary>
		string	m_VsRegPath;



		public VsHelper( VsHelperImp.VSVersion eVersion )
		{
			m_imp = new VsHelperImp( eVersion );
			m_VsRegPath = m_imp.m_VsRegPath;
		}


		public bool IsInstalled()
		{
			return m_imp.IsInstalled();
		}


		/// <summary>
		/// The base returns an empty string; each subclass returns a documents subfolder and
		/// creates it when absent.
		/// </summary>
		public virtual string GetAddinTargetPath()
		{
			return @"";
		}


		public void RunResetAddIn()
		{
			// Starts the IDE executable through the shell and blocks until that process exits.
			Process process = new Process();
			process.StartInfo.FileName = @"devenv.exe";
			process.StartInfo.Arguments = @"/resetaddin Visual.Micro.Visual.Studio.Arduino.Helper";
			process.StartInfo.UseShellExecute = true;

			process.Start();
			process.WaitForExit();
		}


		/// <summary>
		/// Adds .pde; and .ino; to the semicolon-separated ExtSourceAvr value under each subpath.
		/// Matching is case-insensitive, and the value is written only when something was added.
		/// For example, .c;.h becomes .c;.h;.pde;.ino;, and an absent value becomes ;.pde;.ino;. An
		/// error for one subpath shows a message and moves on to the next.
		/// </summary>
		public void AppendExtensionsToInclude_Atmel()
		{
			foreach (string atmelWTSubPath in this.AtmelWT_SubPaths) {
				try
				{
					var regPath = AtmelWT_RegBase + atmelWTSubPath;
					var regName = "ExtSourceAvr";

					string path = GetRegValue(regPath, regName);

					// Forcing a trailing separator keeps the appended entries apart; for example,
					// .c becomes .c; before .pde; is added.
					if (!path.EndsWith(";")) {
						path += ";";
					}

					var needsToBeWritten = false;

					var search = ".pde;";
					if (!path.ToLower().Contains(search.ToLower())) {
						path += search;
						needsToBeWritten = true;
					}

					search = ".ino;";
					if (!path.ToLower().Contains(search.ToLower())) {
						path += search;
						needsToBeWritten = true;
					}

					if (needsToBeWritten) {
						SetRegValue(regPath, regName, path, RegistryValueKind.String);
					}
				}
				catch( System.Exception ex )
				{
					MessageBox.Show( @"Visual Micro was unable to configure syntax color code for Atmel and Whole Tomatoe", ex.ToString() );
				}
			}
		}


		/// <summary>
		/// Removes the two entries from ExtSourceAvr in each subpath and writes back only if one
		/// was found. There is no per-subpath catch here, so an exception propagates to the caller.
		/// </summary>
		public void RemoveExtensionsToInclude_Atmel()
		{
			foreach (string atmelWTSubPath in this.AtmelWT_SubPaths) {
				var regPath = AtmelWT_RegBase + atmelWTSubPath;
				var regName = "ExtSourceAvr";

				string path = GetRegValue(regPath, regName);

				var needsToBeWritten = false;

				var search = ".pde;";
				if (path.ToLower().Contains(search.ToLower())) {
					path = path.Replace(search, "");
					needsToBeWritten = true;
				}

				search = ".ino;";
				if (path.ToLower().Contains(search.ToLower())) {
					path = path.Replace(search, "");
					needsToBeWritten = true;
				}

				if ( needsToBeWritten ) {
					SetRegValue( regPath, regName, path, RegistryValueKind.String );
				}
			}
		}

		/// <summary>
		/// Appends ;.pde and ;.ino to Extensions To Include under &lt;base&gt;\&lt;version&gt;\VC,
		/// with the separator in front, writing after each addition. For example, .c;.cpp becomes
		/// .c;.cpp;.pde;.ino, and an empty or missing value becomes ;.pde;.ino.
		/// </summary>
		public void AppendExtensionsToInclude()
		{
			string regPath	= m_VsRegPath + "\\" 
							+ m_imp.GetVersionString() + @"\VC";
			string regName	= @"Extensions To Include";

			string path		= GetRegValue( regPath, regName );
			string search	= @";.pde";
			if( !path.ToLower().Contains( search.ToLower() ) )
			{
				path += search;
				SetRegValue( regPath, regName, path, RegistryValueKind.String );
			}

			search	= @";.ino";
			if( !path.ToLower().Contains( search.ToLower() ) )
			{
				path += search;
				SetRegValue( regPath, regName, path, RegistryValueKind.String );
			}
		}


		/// <summary>
		/// Removes every exact ;.pde and ;.ino occurrence; for example, .c;.pde;.ino becomes .c.
		/// </summary>
		public void RemoveExtensionsToInclude()
		{
			string regPath	= m_VsRegPath + "\\" 
							+ m_imp.GetVersionString() + @"\VC";
			string regName	= @"Extensions To Include";

			string path		= GetRegValue( regPath, regName );
			string search	= @";.pde";
			if( path.ToLower().Contains( search.ToLower() ) )
			{
				path = path.Replace( search, "" );
				SetRegValue( regPath, regName, path, RegistryValueKind.String );
			}

			search	= @";.ino";
			if( path.ToLower().Contains( search.ToLower() ) )
			{
				path = path.Replace( search, "" );
				SetRegValue( regPath, regName, path, RegistryValueKind.String );
			}
		}


		/// <summary>
		/// Creates Default Editors\pde and FileExtensionMapping\pde under
		/// &lt;base&gt;\&lt;version&gt; and fills them with fixed GUID strings and a Type DWORD of
		/// 1. Each key is created before its values are written because SetRegValue does nothing
		/// when the key is absent.
		/// </summary>
		public void AddDefaultEditorsPDE()
		{
			// Default Editors
			string mainPath = m_VsRegPath + "\\" + m_imp.GetVersionString();
			CreateSubkeyIfNotExists( mainPath, @"Default Editors\pde" );

			// Default Editors - Custom  {8B382828-6202-11D1-8870-0000F87579D2}
			string regPath	= m_VsRegPath + "\\" 
							+ m_imp.GetVersionString() + @"\Default Editors\pde";
			string regName	= @"Custom";
			string editor	= @"{8B382828-6202-11D1-8870-0000F87579D2}";

			SetRegValue( regPath, regName, editor, RegistryValueKind.String );

			// Default Editors - Type 1
			regName	= @"Type";
			int type= 1;

			SetRegValue( regPath, regName, type, RegistryValueKind.DWord );


			// FileExtensionMapping
			mainPath = m_VsRegPath + "\\" + m_imp.GetVersionString();
			CreateSubkeyIfNotExists( mainPath, @"FileExtensionMapping\pde" );

			// FileExtensionMapping Default  {8B382828-6202-11D1-8870-0000F87579D2}
			regPath	= m_VsRegPath + "\\" 
					    + m_imp.GetVersionString() + @"\FileExtensionMapping\pde";
			// An empty name writes the key's default value.
			regName	= @"";
			editor	= @"{8B382828-6202-11D1-8870-0000F87579D2}";

			SetRegValue( regPath, regName, editor, RegistryValueKind.String );

			// FileExtensionMapping LogViewID {B2F072B0-ABC1-11D0-9D62-00C04FD9DFD9}
			regName	= @"LogViewID";
			editor	= @"{B2F072B0-ABC1-11D0-9D62-00C04FD9DFD9}";

			SetRegValue( regPath, regName, editor, RegistryValueKind.String );
		}


		/// <summary>
		/// Same entries as AddDefaultEditorsPDE, for the ino extension.
		/// </summary>
		public void AddDefaultEditorsINO()
		{
			// Default Editors
			string mainPath = m_VsRegPath + "\\" + m_imp.GetVersionString();
			CreateSubkeyIfNotExists( mainPath, @"Default Editors\ino" );

			// Default Editors - Custom  {8B382828-6202-11D1-8870-0000F87579D2}
			string regPath	= m_VsRegPath + "\\" 
				+ m_imp.GetVersionString() + @"\Default Editors\ino";
			string regName	= @"Custom";
			string editor	= @"{8B382828-6202-11D1-8870-0000F87579D2}";

			SetRegValue( regPath, regName, editor, RegistryValueKind.String );

			// Default Editors - Type 1
			regName	= @"Type";
			int type= 1;

			SetRegValue( regPath, regName, type, RegistryValueKind.DWord );


			// FileExtensionMapping
			mainPath = m_VsRegPath + "\\" + m_imp.GetVersionString();
			CreateSubkeyIfNotExists( mainPath, @"FileExtensionMapping\ino" );

			// FileExtensionMapping Default  {8B382828-6202-11D1-8870-0000F87579D2}
			regPath	= m_VsRegPath + "\\" 
					    + m_imp.GetVersionString() + @"\FileExtensionMapping\ino";
			regName	= @"";
			editor	= @"{8B382828-6202-11D1-8870-0000F87579D2}";

			SetRegValue( regPath, regName, editor, RegistryValueKind.String );

			// FileExtensionMapping LogViewID {B2F072B0-ABC1-11D0-9D62-00C04FD9DFD9}
			regName	= @"LogViewID";
			editor	= @"{B2F072B0-ABC1-11D0-9D62-00C04FD9DFD9}";

			SetRegValue( regPath, regName, editor, RegistryValueKind.String );
		}


		public void RemoveDefaultEditorsPDE()
		{
			// Keep registrations to support uninstall/reinstall scenrios
		}


		public void RemoveDefaultEditorsINO()
		{
			// Keep registrations to support uninstall/reinstall scenrios
		}


		/// <summary>
		/// Registers folderName as a value name, with empty data, under
		/// AutomationOptions\LookInFolders. RemoveLookInFolders deletes by the same name, so
		/// callers must pass the identical string.
		/// </summary>
		public void AddLookInFolders( string folderName )
		{
			string mainPath = m_VsRegPath + "\\" 
												+ m_imp.GetVersionString();
			CreateSubkeyIfNotExists( mainPath, @"AutomationOptions\LookInFolders" );

			string regPath	= m_VsRegPath + "\\" 
				+ m_imp.GetVersionString() + @"\AutomationOptions\LookInFolders";
			string regName	= folderName;
			string imagesPath	= @"";

			SetRegValue( regPath, regName, imagesPath, RegistryValueKind.String );
		}


		public void RemoveLookInFolders( string folderName )
		{
			try
			{
				string systemKeyPath = m_VsRegPath + "\\" 
					+ m_imp.GetVersionString() + @"\AutomationOptions\LookInFolders";

				using( RegistryKey key = Registry.CurrentUser )
				using( RegistryKey subkey = key.OpenSubKey( systemKeyPath, true ) )
				{
					if( subkey != null )
					{
						// The false argument makes a missing value a no-op instead of an
						// exception.
						subkey.DeleteValue( folderName, false );
					}
				}
			}
			catch( Exception )
			{
			}
		}
		
		/// <summary>
		/// Creates subKeyName only under a parent that already exists. CreateSubKey builds
		/// intermediate levels such as Default Editors, then pde, but nothing is created when the
		/// parent itself is absent. Errors are swallowed.
		/// </summary>
		void CreateSubkeyIfNotExists( string parentKeyPath, string subKeyName )
		{
			try
			{
				using( RegistryKey key = Registry.CurrentUser )
				{
					string systemKeyPath = parentKeyPath + @"\" + subKeyName;
					bool bSubkeyExists = true;

					using( RegistryKey subkey = key.OpenSubKey( systemKeyPath ) )
					{
						if( subkey == null )
							bSubkeyExists = false;
					}

					if( !bSubkeyExists )
					{
						using( RegistryKey subkey = key.OpenSubKey( parentKeyPath, true ) )
						{
							if( subkey != null )
							{
								subkey.CreateSubKey( subKeyName );
							}
						}
					}
				}
			}
			catch( Exception )
			{
			}
		}

		/// <summary>
		/// Counterpart of CreateSubkeyIfNotExists that removes subKeyName and all its descendants
		/// when present.
		/// </summary>
		void DeleteSubkeyTreeIfExists( string parentKeyPath, string subKeyName )
		{
			try
			{
				using( RegistryKey key = Registry.CurrentUser )
				{
					string systemKeyPath = parentKeyPath + @"\" + subKeyName;
					bool bSubkeyExists = true;

					using( RegistryKey subkey = key.OpenSubKey( systemKeyPath ) )
					{
						if( subkey == null )
							bSubkeyExists = false;
					}

					if( bSubkeyExists )
					{
						using( RegistryKey subkey = key.OpenSubKey( parentKeyPath, true ) )
						{
							if( subkey != null )
							{
								subkey.DeleteSubKeyTree( subKeyName );
							}
						}
					}
				}
			}
			catch( Exception )
			{
			}
		}

		/// <summary>
		/// Returns the value as a string, or an empty string when the key or value is missing or
		/// opening it for writing throws. A value of another type yields null because of the as
		/// cast.
		/// </summary>
		string GetRegValue( string regPath, string regName )
		{
			string regValue		= @"";

			try
			{
				using( RegistryKey key = Registry.CurrentUser )
				{
					using( RegistryKey subkey = key.OpenSubKey( regPath, true ) )
					{
						if( subkey != null )
						{
							object regObj	= subkey.GetValue( regName );
							if( regObj != null )
							{
								regValue		= regObj as string;
							}
						}
					}
				}
			}
			catch( Exception )
			{
			}

			return regValue;
		}

		/// <summary>
		/// Writes only into an existing key. When the key is missing or the write fails, nothing
		/// happens and no error reaches the caller.
		/// </summary>
		void SetRegValue( string regPath, string regName, object newRegValue, RegistryValueKind valueKind )
		{
			try
			{
				using( RegistryKey key = Registry.CurrentUser )
				{
					using( RegistryKey subkey = key.OpenSubKey( regPath, true ) )
					{
						if( subkey != null )
						{
							subkey.SetValue( regName, newRegValue, valueKind );
						}
					}
				}
			}
			catch( Exception )
			{
			}
		}
	}

	public class Vs2005Helper : VsHelper
	{
		public Vs2005Helper() : base( VsHelperImp.VSVersion.eV2005 ) {}

		/// <summary>
		/// Returns the add-in folder under the user's documents, creating it first if it does not
		/// exist.
		/// </summary>
		public override string GetAddinTargetPath()
		{
			string path;

			path = Path.Combine( 
				Environment.GetFolderPath( Environment.SpecialFolder.Personal ),
				@"Visual Studio 2005\Addins" );

			DirectoryInfo dirInfo = new DirectoryInfo( path );
			if( !dirInfo.Exists )
				dirInfo.Create();

			return path;
		}
	}


	public class Vs2008Helper : VsHelper
	{
		public Vs2008Helper() : base( VsHelperImp.VSVersion.eV2008 ) {}

		public override string GetAddinTargetPath()
		{
			string path;

			path = Path.Combine( 
				Environment.GetFolderPath( Environment.SpecialFolder.Personal ),
				@"Visual Studio 2008\Addins" );

			DirectoryInfo dirInfo = new DirectoryInfo( path );
			if( !dirInfo.Exists )
				dirInfo.Create();

			return path;
		}
	}


	public class Vs2010Helper : VsHelper
	{
		public Vs2010Helper() : base( VsHelperImp.VSVersion.eV2010 ) {}

		public override string GetAddinTargetPath()
		{
			string path;

			path = Path.Combine( 
				Environment.GetFolderPath( Environment.SpecialFolder.Personal ),
				@"Visual Studio 2010\Addins" );

			DirectoryInfo dirInfo = new DirectoryInfo( path );
			if( !dirInfo.Exists )
				dirInfo.Create();

			return path;
		}
	}


	public class Vs2012Helper : VsHelper
	{
		public Vs2012Helper() : base( VsHelperImp.VSVersion.eV2012 ) {}

		public override string GetAddinTargetPath()
		{
			string path;

			path = Path.Combine( 
				Environment.GetFolderPath( Environment.SpecialFolder.Personal ),
				@"Visual Studio 2012\Addins" );

			DirectoryInfo dirInfo = new DirectoryInfo( path );
			if( !dirInfo.Exists )
				dirInfo.Create();

			return path;
		}
	}


	public class Vs2013Helper : VsHelper
	{
		public Vs2013Helper() : base( VsHelperImp.VSVersion.eV2013 ) {}

		public override string GetAddinTargetPath()
		{
			string path;

			path = Path.Combine( 
				Environment.GetFolderPath( Environment.SpecialFolder.Personal ),
				@"Visual Studio 2013\Addins" );

			DirectoryInfo dirInfo = new DirectoryInfo( path );
			if( !dirInfo.Exists )
				dirInfo.Create();

			return path;
		}
	}


	public class AS61Helper : VsHelper
	{
		public AS61Helper() : base( VsHelperImp.VSVersion.eAS61 ) {}

		public override string GetAddinTargetPath()
		{
			string path;

			path = Path.Combine( 
				Environment.GetFolderPath( Environment.SpecialFolder.Personal ),
				@"Visual Studio 2010\Addins" );

			DirectoryInfo dirInfo = new DirectoryInfo( path );
			if( !dirInfo.Exists )
				dirInfo.Create();

			return path;
		}
	}
}
