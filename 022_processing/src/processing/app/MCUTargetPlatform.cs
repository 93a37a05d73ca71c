/*
 * Represents one hardware platform folder and loads everything describing it when constructed:
 * board definitions and their file order, custom menus, programmers, merged platform preferences,
 * optional IntelliSense header text and the usable libraries. The constructor runs these loads as
 * independent try blocks that swallow errors. A failed step leaves its collection empty or at its
 * default, and the next step still runs. Several steps reach the application through the owning
 * package. Library scanning combines the sketchbook, debugger, platform and application content
 * folders, filtered by the platform name as architecture. The resolve methods search all packages'
 * platforms to map a board id or VID/PID pair back to a board name.
 */
using System;
using System.IO;
using System.Collections.Generic;
using Visual.Micro.Utils;
using System.Linq;
using Visual.Micro.Attributes;
using BuildServices.VisualMicro;

namespace processing.app
{
	public class MCUTargetPlatform
	{
		private							string								id;
		private							string								name;
		/// <summary>
		/// Holds the boards file's "menu" entry, which is taken out of the board dictionary so it
		/// is not treated as a board.
		/// </summary>
		private							MapWithSubkeys						customMenus;
		private							DirectoryInfo						folder;
		private							FileInfo							boardsFile;
		private							Dictionary<string,MCUPreferencesMap>	boards;
		/// <summary>
		/// Board ids in the order they first appear in the boards file, since the dictionary does
		/// not keep that order.
		/// </summary>
		private							List<string>						boardsOrder;
		private							Dictionary<string,MCUPreferencesMap>	programmers;
		private							MCUPreferencesMap						preferences;
		private							MCUTargetPackage					mcuTargetPackage;
		private							List<string>						_hardwareSubFolderNames;
		private							List<string>						_coreSubFolderNames;
		
		public	string						Name { get{return name;} set{name=value;}}

		public string BoardsMenuCaption 
		{
			get
			{
				if(preferences!=null)
					return preferences.get("name");
				else
					return "";
			}
		}
		public MapWithSubkeys				CustomMenus 
		{
			get
			{
				return customMenus;
			}
		}
		public MCUPreferencesMap CustomBoardOptions(MCUPreferencesMap board)
		{
			return board.createSubTree("menu");
		}

		public List<string> hardwareSubFolderNames
		{
			get
			{
				// Immediate subfolder names are listed once and cached, so folders added later are
				// not seen by this instance.
				if(_hardwareSubFolderNames==null)
				{
					//this would detect Hardware sub folder, UWP\Parts, STM etc..
					_hardwareSubFolderNames = new List<string>();
					foreach(DirectoryInfo di in folder.GetDirectories())
						_hardwareSubFolderNames.Add(di.Name);
				}
				return _hardwareSubFolderNames;
			}
		}
		public List<string> coreSubFolderNames
		{
			get
			{
				// The same lazy caching applies to subfolders of <platform>\cores. A missing cores
				// folder yields an empty list, which is still cached.
				if(_coreSubFolderNames==null)
				{
					_coreSubFolderNames = new List<string>();
					//this would detect cores folders winUWP, StellarisWarePackage etc..
					DirectoryInfo di  = new DirectoryInfo(folder.FullName+@"\cores");
					if(di.Exists)
					{
						foreach(DirectoryInfo sdi in di.GetDirectories())
							_coreSubFolderNames.Add(sdi.Name);
					}
				}
				return _coreSubFolderNames;
			}
		}
		public MCUTargetPackage				package
		{
			get
			{
				return mcuTargetPackage;
			}
			set
			{
				mcuTargetPackage=value;
			}
		}
		private MCUTargetPlatform			targetPlatform{get{return this;}}
		private MCUApplication				mcuApplication
		{
			get
			{
				return mcuTargetPackage.mcuApplication;
			}
		}

		/// <summary>
		/// There are four candidates per application config folder, most specific first:
		/// hardware\&lt;platform&gt;\debuggers, hardware\debuggers, &lt;platform&gt;\debuggers,
		/// then debuggers. The order matters because the first existing folder wins.
		/// </summary>
		internal List<string>				AllPossibleDebuggerFolders 
		{
			get
			{
				List<string>		possibleFoldersHardware=mcuApplication.AllPossibleAppConfigFolders;
				List<string>		possibleFolders=new List<string>();
				foreach(string p in possibleFoldersHardware)
				{
					possibleFolders.Add(p+@"\hardware\"+getName()+@"\debuggers");
					possibleFolders.Add(p+@"\hardware\debuggers");
					possibleFolders.Add(p+@"\"+getName()+@"\debuggers");
					possibleFolders.Add(p+@"\debuggers");
				}
				return possibleFolders;
			}
		}
		private string FindFirstFolderThatExists(List<string> l)
		{
			foreach(string s in l)
			{
				DirectoryInfo di=new DirectoryInfo(s);
				if(di.Exists)
					return di.FullName;
			}
			return "";
		}
		private string _debuggersRootPath_saved;
		private string _debuggersRootPath
		{
			get
			{
				// Only a non-empty result is cached, so when no candidate exists the directory
				// checks run again on every access.
				if(!string.IsNullOrEmpty(_debuggersRootPath_saved))
					return _debuggersRootPath_saved;
				_debuggersRootPath_saved=FindFirstFolderThatExists(AllPossibleDebuggerFolders);
				return _debuggersRootPath_saved;
			}
		}
	
		List<string> getAllPossibleMicroPlatformHardwarePaths()
		{
			List<string>			l=new List<string>();
			return l;
		}
		
		public string				IntellisenseCodeTEXT="";

		internal bool				IsSinglePackagePlatform=false;

		public							MCUTargetPlatform(MCUTargetPackage p,string _name, DirectoryInfo _folder)
										{
											mcuTargetPackage=p;
											name=_name;
											id=_name;
											folder=_folder;
											boards=new Dictionary<string,MCUPreferencesMap>();
											boardsOrder=new List<string>();
											programmers=new Dictionary<string,MCUPreferencesMap>();
											preferences=new MCUPreferencesMap();

											try
											{
												// vmboards.txt takes precedence over boards.txt.
												// When neither exists, boardsFile becomes null and
												// boards stays an empty dictionary.
												boardsFile=new FileInfo(_folder.FullName+Path.DirectorySeparatorChar+"vmboards.txt");
												if(!boardsFile.Exists)
													boardsFile=new FileInfo(_folder.FullName+Path.DirectorySeparatorChar+"boards.txt");

												if(boardsFile.Exists)
												{
													MCUPreferencesMap foundBoards=new MCUPreferencesMap();
													foundBoards.load(boardsFile);
													boards=foundBoards.createFirstLevelMap();
													if(boards.ContainsKey("menu"))
													{
														customMenus=MapWithSubkeys.createFrom(boards["menu"]);
														boards.Remove("menu");
													}
													// The order is read only after boards is filled,
													// because readBoardsOrder keeps only ids present in
													// boards.
													boardsOrder = readBoardsOrder(boardsFile);
												}
												else
												{
													boardsFile=null;
												}
											}
											catch(Exception e)
											{
											}

											FileInfo	platformTXTFile;
											try
											{
												// The platform-specific Hardware\<folder
												// name>\intellisense.code.h under the app config
												// root is tried first, then the shared
												// Hardware\intellisense.code.h. If neither exists,
												// the text stays empty.
												platformTXTFile=new FileInfo(mcuApplication.AppConfigPlatformRootLocationFullName+Path.DirectorySeparatorChar+@"Hardware"+Path.DirectorySeparatorChar+_folder.Name+Path.DirectorySeparatorChar+"intellisense.code.h");
												if(platformTXTFile.Exists)
												{
													IntellisenseCodeTEXT=File.ReadAllText(platformTXTFile.FullName);
												}
												else
												{
													platformTXTFile=new FileInfo(mcuApplication.AppConfigPlatformRootLocationFullName+Path.DirectorySeparatorChar+@"Hardware"+Path.DirectorySeparatorChar+"intellisense.code.h");
													if(platformTXTFile.Exists)
													{
														IntellisenseCodeTEXT=File.ReadAllText(platformTXTFile.FullName);
													}
												}
											}
											catch
											{

											}
											// putAllWhereNotExists keeps the first value loaded
											// for a key, so load order sets priority. The app
											// config's platform-specific file (platform.win.txt
											// over platform.txt), or the shared Hardware one when
											// no specific file exists, beats the platform folder's
											// own file loaded next. For example, a key found in
											// both the app config file and <folder>\platform.txt
											// keeps the app config value.
											try
											{
												//take the most specific entry only platform.win.txt
												if(!string.IsNullOrEmpty(mcuApplication.AppConfigPlatformRootLocationFullName))
												{
													platformTXTFile=new FileInfo(mcuApplication.AppConfigPlatformRootLocationFullName+Path.DirectorySeparatorChar+@"Hardware"+Path.DirectorySeparatorChar+_folder.Name+Path.DirectorySeparatorChar+@"platform.win.txt");
													if(!platformTXTFile.Exists)
														platformTXTFile=new FileInfo(mcuApplication.AppConfigPlatformRootLocationFullName+Path.DirectorySeparatorChar+@"Hardware"+Path.DirectorySeparatorChar+_folder.Name+Path.DirectorySeparatorChar+"platform.txt");
													if(platformTXTFile.Exists)
													{
														MCUPreferencesMap		storePreferences=new MCUPreferencesMap();
														storePreferences.load(platformTXTFile);
														preferences.putAllWhereNotExists((Dictionary<string,string>)storePreferences);
													}
													else
													{
														platformTXTFile=new FileInfo(mcuApplication.AppConfigPlatformRootLocationFullName+Path.DirectorySeparatorChar+@"Hardware"+Path.DirectorySeparatorChar+@"platform.win.txt");
														if(!platformTXTFile.Exists)
															platformTXTFile=new FileInfo(mcuApplication.AppConfigPlatformRootLocationFullName+Path.DirectorySeparatorChar+@"Hardware"+Path.DirectorySeparatorChar+"platform.txt");
														if(platformTXTFile.Exists)
														{
															MCUPreferencesMap		storePreferences=new MCUPreferencesMap();
															storePreferences.load(platformTXTFile);
															preferences.putAllWhereNotExists((Dictionary<string,string>)storePreferences);
														}
													}
												}
											}
											catch
											{

											}
											try
											{
												platformTXTFile=new FileInfo(_folder.FullName+Path.DirectorySeparatorChar+"platform.win.txt");
												if(!platformTXTFile.Exists)
													platformTXTFile=new FileInfo(_folder.FullName+Path.DirectorySeparatorChar+"platform.txt");
												if(platformTXTFile.Exists)
												{
													MCUPreferencesMap		storePreferences=new MCUPreferencesMap();
													storePreferences.load(platformTXTFile);
													preferences.putAllWhereNotExists((Dictionary<string,string>)storePreferences);
												}
											}
											catch(Exception e)
											{

											}
											try
											{
												// These use put, so they overwrite any same-named
												// key loaded from platform files.
												preferences.put("vm.platform.root.path",mcuApplication.AppConfigPlatformRootLocationFullName);
												// combine_suffix.cpp is looked up platform-specific
												// first, then shared, and the key is set only when a
												// file is found.
												platformTXTFile=new FileInfo(mcuApplication.AppConfigPlatformRootLocationFullName+Path.DirectorySeparatorChar+@"Hardware"+Path.DirectorySeparatorChar+_folder.Name+Path.DirectorySeparatorChar+"combine_suffix.cpp");
												if(platformTXTFile.Exists)
												{
													preferences.put("vm.combine.suffix.resolved",platformTXTFile.FullName);
												}
												else
												{
													platformTXTFile=new FileInfo(mcuApplication.AppConfigPlatformRootLocationFullName+Path.DirectorySeparatorChar+@"Hardware"+Path.DirectorySeparatorChar+"combine_suffix.cpp");
													if(platformTXTFile.Exists)
													{
														preferences.put("vm.combine.suffix.resolved",platformTXTFile.FullName);
													}
												}
											}
											catch
											{
											}

											try
											{
												// Programmers come only from the platform folder;
												// without programmers.txt the dictionary stays
												// empty.
												FileInfo	programersFile=new FileInfo(_folder.FullName+Path.DirectorySeparatorChar+"programmers.txt");
											
												if(programersFile.Exists)
												{
													MCUPreferencesMap tmp=new MCUPreferencesMap();
													tmp.load(programersFile);
													programmers=tmp.createFirstLevelMap();
												}
											}
											catch(Exception e)
											{

											}
											try
											{
												// Libraries are scanned last, via folders resolved
												// through mcuApplication and the debugger path.
												getlibs();
											}
											catch
											{
											}
										}

		/// <summary>
		/// Each line's text before its first dot is taken as a board id. Lines without a dot, ids
		/// not in boards (such as menu) and consecutive repeats are skipped. For example, uno.name,
		/// uno.upload.tool, mega.name gives [uno, mega]. A board whose lines resume after another
		/// board's lines is added again.
		/// </summary>
		private List<string> readBoardsOrder(FileInfo boardsFile)
		{
			string[] boardsLines	= File.ReadAllLines(boardsFile.FullName);
			List<string> boardsOrder	= new List<string>();
			
			string currentBoard		= "-";
			foreach(string line in boardsLines)
			{
				int idx = line.IndexOf('.');
				if (idx == -1)
				{
					continue;
				}

				string boardId = line.Substring(0, idx);
				if (boardId.Equals(currentBoard) || !boards.ContainsKey(boardId))
				{
					continue;
				}
				
				currentBoard = boardId;
				boardsOrder.Add(boardId);
			}

			return boardsOrder;
		}

		public	string					getId()
										{
											return id;
										}
		public	string					getName()
										{
											return name;
										}
		public	DirectoryInfo			getFolder()
										{
											return folder;
										}
		public	Dictionary<string,MCUPreferencesMap>	getBoards()
										{
											return boards;
										}
		public List<string>					getOrderedBoards()
										{
											return boardsOrder;
										}
		public	Dictionary<string,MCUPreferencesMap>	getProgrammers()
										{
											return programmers;
										}

		public	Dictionary<string,MCUPreferencesMap>	Programmers
		{
			get
			{
				return programmers;
			}
		}
		/// <summary>
		/// The dictionary indexer throws KeyNotFoundException for an unknown programmer name.
		/// </summary>
		public	MCUPreferencesMap				getProgrammer(string programmer)
										{
											return getProgrammers()[programmer];
										}
		public	MCUPreferencesMap		getTool(string tool)
		{
			return getPreferences().createSubTree("tools").createSubTree(tool);
		}
		public	MCUPreferencesMap				getPreferences()
										{
											return preferences;
										}
		private SketchLibraryList		sketchlibraries;
		private List<DirectoryInfo>		librariesFolders;
		private Dictionary<string,SketchLibrary>	importToLibraryTable;

		public SketchLibraryList		SketchLibraries
		{
			get
			{
				return sketchlibraries;
			}
		}
		public Dictionary<string,SketchLibrary>			ImportToLibraryTable
		{
			get
			{
				return importToLibraryTable;
			}
		}

		/// <summary>
		/// Folders are returned in scan order: sketchbook libraries, the debuggers root when one
		/// was found, the platform's own libraries folder, then the application content libraries.
		/// scanLibraries merges them in this order with addAllIfNotExists, and each call replaces
		/// the librariesFolders field.
		/// </summary>
		private List<DirectoryInfo>		getPlatformLibraryFolders()
		{
			DirectoryInfo					platformFolder=folder;
			
			librariesFolders=new List<DirectoryInfo>();
			librariesFolders.Add(mcuApplication.getSketchbookLibrariesFolder());
			if(!string.IsNullOrEmpty(_debuggersRootPath))
				librariesFolders.Add(new DirectoryInfo(_debuggersRootPath));
			librariesFolders.Add(new DirectoryInfo(platformFolder.FullName + @"\libraries"));
			librariesFolders.Add(mcuApplication.getContentFolder("libraries"));
			return librariesFolders;
		}
		private void getlibs()
		{
			try
			{
				sketchlibraries=scanLibraries(getPlatformLibraryFolders());
			}
			catch(IOException ignore)
			{
			}
			//remove all architectures that don't apply to the current platform
			string							assemblyName=getName();
			sketchlibraries						= sketchlibraries.filterByArchitecture(assemblyName);

			// Maps a header file name to the library that provides it. Libraries are visited in
			// list order and the first to claim a name keeps it, so if two libraries both ship
			// config.h, config.h maps to the earlier one.
			importToLibraryTable	=new Dictionary<string,SketchLibrary>();
			//add a hookup from the header files to their library path
			foreach(SketchLibrary sl in sketchlibraries)
			{
				try
				{
					// Pre-1.5 libraries give one source folder; others give the folders returned
					// for this architecture, and all of them feed the same table. An IOException
					// skips only the current library.
					if(sl.isPre15Lib())
					{
						List<string>	lr=headerListFromIncludePath(sl.getSrcFolder());
						foreach(string s in lr)
						{
							string	name=s;
							if(!importToLibraryTable.ContainsKey(name))
								importToLibraryTable.Add(name,sl);	//add it only if it doesn't exist in the hash map
						}
					}
					else
					{
						foreach(DirectoryInfo di in sl.getSrcFolders(assemblyName))
						{
							List<string>	lr=headerListFromIncludePath(di);
							foreach(string s in lr)
							{
								string	name=s;
								if(!importToLibraryTable.ContainsKey(name))
									importToLibraryTable.Add(name,sl);	//add it only if it doesn't exist in the hash map
							}
						}
					}
				}
				catch(IOException ignore)
				{

				}
			}
		}
		
		/// <summary>
		/// Only the folder's top level is searched, for files matching *.h whose name does not
		/// start with a dot. Names are returned without a path, for example Servo.h.
		/// </summary>
		public List<string>				headerListFromIncludePath(DirectoryInfo path)
		{
			List<string>					l=new List<string>();
			foreach(FileInfo fi in path.GetFiles("*.h",SearchOption.TopDirectoryOnly))
				if(fi.Name.IndexOf(".")!=0)					//skip hidden files
					l.Add(fi.Name);
			return l;
		}

		/// <summary>
		/// Each folder is scanned on its own, so a folder that throws is skipped and the others
		/// still contribute.
		/// </summary>
		public	SketchLibraryList				scanLibraries(List<DirectoryInfo> folders)
		{
			SketchLibraryList	li=new SketchLibraryList();
			foreach(DirectoryInfo di in folders)
			{
				try
				{
					li.addAllIfNotExists(scanLibraries(di));
				}
				catch
				{
					//ignore
				}
			}
			return li;
		}

		public	SketchLibraryList				scanLibraries(DirectoryInfo folder)
		{
			SketchLibraryList		li=new SketchLibraryList();
			foreach(DirectoryInfo di in folder.GetDirectories())
			{
				try
				{
					string			name=di.Name;

					// For IDE versions below 155, robot_motor, robot_control and robot_vision are
					// skipped when they lie inside the application's content libraries folder;
					// this is tested by a lowercase path prefix.
					if(mcuApplication.getIdeVersion()<155)
					{
						if(name.ToLower()=="robot_motor" || name.ToLower()=="robot_control" || name.ToLower()=="robot_vision")
						{
							string		allowedPath=mcuApplication.getContentFolder("libraries").FullName.ToLower();
							if(di.FullName.ToLower().StartsWith(allowedPath))
								continue;
						}
					}

					DirectoryInfo			libPath=new DirectoryInfo(folder.FullName+@"\"+name);
					// An invalid name shows an error box and its folder is skipped. A null from
					// SketchLibrary.create adds nothing, and any other exception is written to the
					// console before the scan moves on.
					if(!SketchBase.IsValidFilename(name))
					{
						SketchBase.showMsgBoxError("The library \"{0}\" cannot be used.\nLibrary names must contain only basic letters and numbers.\n(ASCII only and no spaces, and it cannot start with a number)\n"+name);
						continue;
					}
					SketchLibrary			lib=SketchLibrary.create(libPath);
					if(lib!=null)
						li.addIfNotExists(lib);
				}
				catch(Exception er)
				{
					Console.WriteLine(er.Message);
				}
			}
			return li;
		}
		/// <summary>
		/// Returns every scanned library except the user libraries; Except also drops duplicates.
		/// Both this and getUserLibs return an empty list when libraries were never scanned.
		/// </summary>
		public SketchLibraryList			getIDELibs()
		{
			if(sketchlibraries==null)
				return new SketchLibraryList();
			SketchLibraryList					libs=new SketchLibraryList();
			libs.AddRange(  sketchlibraries.Except(getUserLibs())  );
			return libs;
		}
		public SketchLibraryList			getUserLibs()
		{
			if(sketchlibraries==null)
				return new SketchLibraryList();

			return sketchlibraries.filterLibrariesInSubfolder(mcuApplication.getSketchbookLibrariesFolder());
		}

		public	void					getLibs()
		{
			try
			{
				SketchLibraryList	libs=getIDELibs();
				SketchLibraryList	Usrlibs=getUserLibs();
			}
			catch
			{
			}
		}
		public string			resolveDeviceAttachedTo(string serial,Dictionary<string,MCUTargetPackage> packages,string devicesListOutput)
		{
			return null;
		}
		public string			preListAllCandidateDevices()
		{
			return null;
		}

		/// <summary>
		/// Walks every package, platform and board in enumeration order. It pairs the board's vid
		/// and pid subtree values by position and joins each pair as VID_PID, uppercased. For
		/// example, 0x2341 and 0x0043 give 0X2341_0X0043, the shape ToVIDAndPID_0x builds.
		/// readVIDPID is not uppercased here, so callers pass it in that form. It returns the first
		/// matching board name, or null.
		/// </summary>
		protected string				resolveDeviceByVendorIdProductId(Dictionary<string,MCUTargetPackage> packages,string readVIDPID)
		{
			foreach(MCUTargetPackage pack in packages.Values)
			{
				foreach(MCUTargetPlatform platf in pack.getPlatforms().Values)
				{
					foreach(Board board in platf.getBoards().Values)
					{
						List<string>			vids=new List<string>(((Dictionary<string,string>)board.createSubTree("vid")).Values);
						if(vids.Count>0)
						{
							List<string>		pids=new List<string>(((Dictionary<string,string>)board.createSubTree("pid")).Values);
							for(int i=0;i<vids.Count;i++)
							{
								string			vidpid=vids[i]+"_"+pids[i];
								if(vidpid.ToUpper().Equals(readVIDPID))
								{
									return board.BoardName;
								}
							}
						}
					}
				}
			}
			return null;
		}

		/// <summary>
		/// Looks for an exact, case-sensitive board id match across every package; the first match
		/// wins, otherwise null.
		/// </summary>
		public string					resolveDeviceByBoardID(Dictionary<string,MCUTargetPackage> packages,string boardId)
		{
			foreach(MCUTargetPackage pack in packages.Values)
			{
				foreach(MCUTargetPlatform platf in pack.getPlatforms().Values)
				{
					foreach(Board board in platf.getBoards().Values)
					{

						if(boardId.Equals(board.getId()))
						{
							return board.BoardName;
						}
					}
				}
			}
			return null;
		}

	}
}
