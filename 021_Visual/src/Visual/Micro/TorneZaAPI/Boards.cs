/*
 * Holds the known boards as a list and builds each new entry from a preferences map. Add fills in
 * the core header file name and links the board's upload programmer from the Programmers
 * collection, then applies the board's defaults. IndexOf and IndexOfAny find a board's position by
 * its name, id or description. The hardware library map and the programmer collection are created
 * on first access.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.CodeDom.Compiler;
using System.Xml.XPath;
using Microsoft.CSharp;
using Newtonsoft.Json.Linq;
using Visual.Micro.Utils;
namespace Visual.Micro.TorneZaAPI
{
	public class Boards :List<Board>
	{
		MCUPreferencesMap _boardListMenuItems;
		MCUPreferencesMap _boardListCpuMenuItems;

		internal MCUProgrammers _programmers;
		
		public MCUApplication mcuApp;
		List<Board> _boardsList
		{
			get { return this; }
		}
		Dictionary<string, List<DirectoryInfo>> _HardwareLibs;

		/// <summary>
		/// Created on first access, so callers never receive null here.
		/// </summary>
		public Dictionary<string,List<DirectoryInfo>> AllHardwareLibs{get{if (_HardwareLibs==null) _HardwareLibs=new Dictionary<string, List<DirectoryInfo>>();return _HardwareLibs;}}
		
		public MCUProgrammers Programmers { get { if (_programmers == null) _programmers = new MCUProgrammers(); return _programmers; } }

		/// <summary>
		/// Case-insensitive search in two passes: an exact match on name, id or description wins
		/// first, and only if none matches does a second pass accept a substring. For example,
		/// "uno" returns a board named "Uno" even if an earlier board's description contains "uno".
		/// Returns -1 when neither pass matches.
		/// </summary>
		public int IndexOfAny(String name)
		{
			int i = 0;
			string lname=name.ToLower();

			foreach( Board b in this.BoardsList )
			{
				if( ( b.BoardName.ToLower() == lname ) || ( b.getId().ToLower() == lname ) || ( b.BoardDesc.ToLower() == lname ) )
					return i;
				i++;
			}
			i = 0;
			foreach( Board b in this.BoardsList )
			{
				if( ( b.BoardName.ToLower().Contains( lname ) ) || ( b.getId().ToLower().Contains( lname ) ) || ( b.BoardDesc.ToLower().Contains( lname ) ) )
					return i;
				i++;
			}
			return -1;
		}

		/// <summary>
		/// Name and id are compared case-sensitively but the description is compared
		/// case-insensitively; the first match wins.
		/// </summary>
		public int IndexOf(String name)
		{
			int i = 0;

			foreach (Board b in this.BoardsList)
			{
				if ((b.BoardName == name) || (b.getId() == name) || ( b.BoardDesc.ToLower() == name.ToLower() ))
					return i;
                i++;
			}
			return -1;
		}

		public List<Board> BoardsList
		{
			get { return this; }
		}
		internal Board Add(MCUPreferencesMap src, String bName, String BoardsTxtLocation, MCUTargetPackage pkg, MCUTargetPlatform plt, MCUApplication app)
		{
			// The board is appended before its header and programmer are set; these later changes
			// still reach the list entry because it is the same object.
			Board argBoard=new Board(src, bName, BoardsTxtLocation, pkg, plt, app);
			BoardsList.Add(argBoard);
			//3/7/2014 - if the boards.txt doesn't specify a custom include (e.g, arm), we need to detect or override arduino.h vs wprogram.h
			if (argBoard.get("vm.core.include") == "")
			{
				if (File.Exists(argBoard.CoreFolder + "\\arduino.h"))
					argBoard.DOT_H_FILENAME = "arduino.h";
				else if (File.Exists(argBoard.CoreFolder + "\\wprogram.h"))
					argBoard.DOT_H_FILENAME = "wprogram.h";
				else
				{
					argBoard.DOT_H_FILENAME = "Arduino.h";
				}
			}
			else if (mcuApp.getIdeVersion() < 150) {
                    //1.5 adds some smarts to the build process so that it can include things (like Keyboard.h) without this being necessary...
				    argBoard.DOT_H_FILENAME = argBoard.get("vm.core.include");
			}
			argBoard.BoardsTxtLocation = BoardsTxtLocation;

			string programmer = argBoard.get("upload.using"); //returns "" if 'key' isnt set
			if (programmer != "")
			{
				// An unknown programmer name marks the board ProgrammerInvalid and leaves
				// Programmer unassigned.
				int idx = Programmers.IndexOf(programmer);
				if (idx < 0) argBoard.ProgrammerInvalid = true;
				else argBoard.Programmer = Programmers.ProgrammerList[idx];
			}




			// Defaults are applied last, after the header and programmer are set.
			argBoard.setDefaults();
			
			return argBoard;
		}

		public Boards( MCUApplication _mcuApp)
		{
			mcuApp=_mcuApp;
		}
	}
			
}
