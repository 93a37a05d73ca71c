/*
 * Keeps sketch libraries in a SortedList keyed by each library's KeyName, so entries iterate in
 * key order and each key appears at most once. The adding methods differ only on a duplicate key:
 * AddOrReplace swaps in the new library, while the others keep the existing one. Name lookups and
 * filters scan every entry in key order and return the first match or a new list.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Windows.Forms;

namespace processing.app
{
	public class SketchLibraryList : SortedList<string, SketchLibrary>
	{
		public SketchLibraryList(SketchLibraryList libs):base(libs)
		{
		}
		public SketchLibraryList():base()
		{
		}
		public void AddOrReplace(SketchLibrary lib)
		{
			// Removing first lets the following Add succeed, since a SortedList rejects an
			// existing key.
			if (ContainsKey(lib.KeyName)) Remove(lib.KeyName);
			Add(lib.KeyName, lib);
		}
		/// <summary>
		/// Hides the base Add: a duplicate KeyName is ignored instead of throwing, so the filter
		/// methods below can call it freely.
		/// </summary>
		public new void Add(SketchLibrary lib)
		{
			if (ContainsKey(lib.KeyName)) return;
			base.Add(lib.KeyName, lib);
		}
		public void AddRange(SketchLibraryList libs)
		{
			foreach (KeyValuePair<string, SketchLibrary> pair in libs)
			{
				var lib = pair.Value;
				// A duplicate is skipped with continue, so later libraries
				// in libs are still added.
				if (ContainsKey(lib.KeyName)) continue;
				Add(lib.KeyName, lib);
			}
		}
		public void AddRangeExcept(SketchLibraryList libs, SketchLibraryList Exceptlibs)
		{
			foreach (KeyValuePair<string, SketchLibrary> pair in libs)
			{
				var lib = pair.Value;
				if (Exceptlibs.ContainsKey(lib.KeyName)) continue;
				// Excepted keys are skipped, and an already present key is skipped as in
				// AddRange.
				if (ContainsKey(lib.KeyName)) continue;
				Add(lib.KeyName, lib);
			}
		}
		/// <summary>
		/// A linear scan matching either name or caption; with several matches the one with the
		/// lowest key wins, and null means none matched.
		/// </summary>
		public SketchLibrary getByName(string name)
		{
			foreach (KeyValuePair<string, SketchLibrary> pair in this)
			{
				var lib = pair.Value;
				if (lib.getName().Equals(name) || (lib.getCaption().Equals(name)))
					return lib;
			}
			return null;
		}
		public void addIfNotExists(SketchLibrary lib)
		{
			if (ContainsKey(lib.KeyName)) return;
			Add(lib);
		}
		public void addAllIfNotExists(SketchLibraryList c)
		{
			foreach (KeyValuePair<string, SketchLibrary> pair in c)
			{
				var lib = pair.Value;
				addIfNotExists(lib);
			}
		}
		/// <summary>
		/// The name must match exactly, and the first library in key order that also supports arch
		/// is returned.
		/// </summary>
		public SketchLibrary search(string name, string arch)
		{
			foreach (KeyValuePair<string, SketchLibrary> pair in this)
			{
				var lib = pair.Value;
				if (lib.getName().Equals(name) == false) continue;
				if (lib.supportsArchitecture(arch) == false) continue;
				return lib;
			}
			return null;
		}
		public SketchLibraryList filterByArchitecture(string reqArch)
		{
			var libs = new SketchLibraryList();
			foreach (KeyValuePair<string, SketchLibrary> pair in this)
			{
				var lib = pair.Value;
				if (lib.supportsArchitecture(reqArch))
					libs.Add(lib);
			}
			return libs;
		}
		public SketchLibraryList filterLibrariesInSubfolder(DirectoryInfo subFolder)
		{
			SketchLibraryList libs = new SketchLibraryList();
			foreach (KeyValuePair<string, SketchLibrary> pair in this)
			{
				var lib = pair.Value;
				// Matches when the library folder path starts with the subfolder path, both
				// compared in lower case; IndexOf returning 0 means a prefix match.
				if (lib.getFolder().FullName.ToLower().IndexOf(subFolder.FullName.ToLower()) == 0)
				{
					libs.Add(lib);
				}
			}
			return libs;
		}
	}
}
