/*
 * Keeps a most-recently-used file list in two parallel lists: FileNameList holds bare file names
 * and RegValueList holds the stored values in the form "name||flag". New entries always go to
 * index 0, so the same index refers to the same entry in both lists. Loading and saving use the
 * subkey of HKEY_CURRENT_USER named by RegistryKeyName, with values File1 to FileN. Both are
 * guarded by a named mutex built from that key name, so any process using the same key name takes
 * turns.
 */
using System;
using System.Collections.Generic;
using Microsoft.Win32;
using System.Windows.Forms;
using System.Threading;

namespace Visual.Micro.Utils
{
public class MruRegHelper
{
	public List<string> FileNameList;
	public List<string> RegValueList;
	protected string registryKeyName;
	protected Mutex mruMutex;
	protected int numEntries = 0;
	protected int maxEntries = 25;


	public MruRegHelper(string registryKeyName, bool loadFromRegistry, int maxEntries)
	{
		Init(registryKeyName, loadFromRegistry, maxEntries);
	}


	// Due to the way that C# constructors work, any constructor that is
	// not unchained has to call the Init function, even if it doesn't
	// need to do anything.
	//
	protected void Init(string registryKeyName, bool loadFromRegistry, int maxEntries)
	{

		FileNameList = new List<string>();
		RegValueList = new List<string>();
		// MaxEntries is set before loading because the load loop counts down from it.
		MaxEntries   = maxEntries;

	if (registryKeyName != null) {
			RegistryKeyName = registryKeyName;
			if (loadFromRegistry) LoadFromRegistry();
		}
	}


	/// <summary>
	/// SaveToRegistry writes the entries from StartIndex up to, but not including, EndIndex.
	/// Overriding these two values changes which entries are written.
	/// </summary>
	public virtual int StartIndex
	{ 
		get { return 0; }
	}


	public virtual int EndIndex
	{
		get { return FileNameList.Count; }
	}

	public int NumEntries
	{
		get { return FileNameList.Count; }
	}


	public int MaxEntries
	{
		get { return maxEntries; } 
		set { maxEntries = value; }
	}


	public void AddFileFromUI(string filename)
	{
	if (filename == null) throw new ArgumentNullException("filename");
	if (filename.Length == 0) throw new ArgumentException("filename");

		FileNameList.Insert(0, filename);
		// Entries added from the UI are stored with a "||False" suffix, which matches the form
		// AddFileFromReg expects.
		RegValueList.Insert(0, filename+"||False");
	}


	public void AddFileFromReg(string filename)
	{
	if (filename == null) throw new ArgumentNullException("filename");
	if (filename.Length == 0) throw new ArgumentException("filename");

		// Keeps the text before the first '|', so "C:\a.ino||False" gives "C:\a.ino". A value with
		// no '|' makes IndexOf return -1, and Substring then throws ArgumentOutOfRangeException.
		FileNameList.Insert(0, filename.Substring(0, filename.IndexOf("|")));
		RegValueList.Insert(0, filename);
	}


	public string RegistryKeyName
	{
		get { return registryKeyName; }
		set {
			// Close any old reference.
			if (mruMutex != null) mruMutex.Close();

			// Create the new reference.
			registryKeyName = value.Trim();
			// A key name that is empty after trimming clears both the key and the mutex, so
			// loading and saving then do nothing.
			if (registryKeyName.Length == 0) {
				registryKeyName = null;
				mruMutex = null;
			}
			else {
				// Convert slashes (on both sides) to underscores.
				string name = registryKeyName.Replace('\\','_').Replace('/','_') + "Mutex";
				mruMutex = new Mutex(false, name);
			}
		}
	}
	

	public void LoadFromRegistry(string keyName)
	{
		RegistryKeyName = keyName;
		LoadFromRegistry();
	}


	public void LoadFromRegistry()
	{
		if (registryKeyName != null) {
			mruMutex.WaitOne();

			FileNameList.Clear();
			RegValueList.Clear();

			RegistryKey rkey = Registry.CurrentUser.OpenSubKey(registryKeyName);
			if (rkey != null) {

				// Reads from File{maxEntries} down to File1, inserting each value at the front, so
				// File1 ends up at index 0. With File1 = a, File3 = c and File2 missing, the lists
				// become [a, c].
				for (int i = maxEntries; i > 0; i--) {
					string s = (string)(rkey.GetValue("File"+ i.ToString()));
					if (s != null) AddFileFromReg(s);
				}

				rkey.Close();
			}

			mruMutex.ReleaseMutex();
		}
	}


	public void SaveToRegistry(string keyName)
	{
		RegistryKeyName = keyName;
		SaveToRegistry();
	}


	public void SaveToRegistry()
	{
		if (registryKeyName != null) {
			mruMutex.WaitOne();

			RegistryKey rkey = Registry.CurrentUser.CreateSubKey(registryKeyName);
			if (rkey != null) {

			int i=1;

				// Writes every entry in the range as File1, File2 and so on. The second loop then
				// deletes the leftover slots up to maxEntries; passing false means a missing value
				// does not throw.
				for (int j=StartIndex; j<EndIndex; j++, i++) {
				  rkey.SetValue("File"+ i.ToString(), RegValueList[j]);
				}

				for (; i<=maxEntries; i++) {
				  rkey.DeleteValue("File"+ i.ToString(), false);
				}

				rkey.Close();

			}

			mruMutex.ReleaseMutex();
		}
	}
}
}
