/*
 * Downloads the library index and installs or removes libraries in the sketchbook libraries
 * folder, all through the shared indexer and downloader. updateIndex fetches the index into a temp
 * file at most once a day unless forced, compares its text with the current index file and, when
 * it differs, sends the old file to the recycle bin, moves the new one in and rescans. install
 * downloads and extracts an archive into a temp folder, checks that the paths stay inside their
 * base folders, moves the library into place and offers to install dependencies found in the
 * index. The index check time and the download-error flag are static, so all instances share them.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using Visual.Micro.ContentAPI.contributions.packages;
using System.IO;
using Visual.Micro.McuUtils.MicroIO;
using System.Linq;
using System.Runtime.InteropServices;
using Visual.Micro.ZipHelpers;

namespace Visual.Micro.ContentAPI.contributions.libraries.ui
{
	public class LibraryInstaller
	{
		private string LIBRARY_INDEX_URL;
		private LibrariesIndexer indexer;
		private DownloadableContributionsDownloader downloader;


		public LibraryInstaller(LibrariesIndexer _indexer)
		{
			string iurl = "https://downloads.arduino.cc/libraries/library_index.json";
			if (iurl != null && !"".Equals(iurl)) 
			{
				LIBRARY_INDEX_URL = iurl;
			} 
			else {
				LIBRARY_INDEX_URL = "https://downloads.arduino.cc/libraries/library_index.json";
			}
			
			indexer = _indexer;
			//Stage path is the root of the contribution type
			var path = _indexer.getStagingFolder();
			downloader = new DownloadableContributionsDownloader(indexer);
		}

		/// <summary>
		/// Static, so the daily limit applies across instances; its default date is never today, so
		/// the first call always goes on to check.
		/// </summary>
		private static DateTime _cacheIndexTime;
		public List<string> updateIndex(ref bool IndexHasChanged)
		{
			return updateIndex(ref  IndexHasChanged, false);
		}
		/// <summary>
		/// Makes a download failure be reported once; any later non-empty download clears it.
		/// </summary>
		private static bool hasNotifiedIndexDownloadError;
		/// <summary>
		/// Returns null when there is nothing to report: the check was skipped, the index is
		/// unchanged, or it was replaced. It returns messages on a failed download or move, and
		/// sets IndexHasChanged only when the downloaded text differs.
		/// </summary>
		public List<string> updateIndex(ref bool IndexHasChanged, bool forceCheckForUpdates)
		{
			// limit update check to each day
            if (!forceCheckForUpdates)
            {
				// A call at 09:00 and another at 17:00 on the same day: the second returns null at
				// once and leaves IndexHasChanged as the caller passed it.
				if (_cacheIndexTime != null && _cacheIndexTime.Date == DateTime.Now.Date) return null;
            }
			// Stamped before downloading, so even a failed download suppresses further unforced
			// checks until the next day.
			_cacheIndexTime = DateTime.Now;
			
			IndexHasChanged = false;
			string err = "";
			var report = new List<string>();
			Uri url = new Uri(LIBRARY_INDEX_URL);
			FileInfo indexFile = indexer.getIndexFile();
			// With auto-update off and no force, an existing index is kept as is; a download only
			// happens when no index file exists yet.
			if (!(Visual.Micro.TorneZaAPI.SketchBase.AutoUpdateManagerContributionIndexes == true || forceCheckForUpdates))
			{
				if (File.Exists(indexFile.FullName))
				{
					return null;
				}
			}
			FileInfo tempFile = new FileInfo(Path.GetTempFileName());
			try
			{
				downloader.download(url, tempFile, new ProgressBar(), "Downloading libraries index...");
			}
			catch (Exception ex)
			{
				try
				{
					File.Delete(tempFile.FullName);
				}
				catch
				{
				};
				if (!hasNotifiedIndexDownloadError)
				{
					report.Add("The library installer was unable to update the index. This might be caused by network connection problems.\r\nThe existing index will be used if it exists.\r\n\r\n" + ex.Message);
					hasNotifiedIndexDownloadError = true;
				}
				return report;
			}
			// An empty download is discarded and the current index is left untouched.
			if (File.Exists(tempFile.FullName) && tempFile.Length == 0)
			{
				File.Delete(tempFile.FullName);
				return null;
			}
			hasNotifiedIndexDownloadError = false;

			try
			{
				string data = "";
				string Existingdata = "";
				// A missing index counts as empty text, so any non-empty download is treated as a
				// change.
				if (File.Exists(indexFile.FullName)) Existingdata = File.ReadAllText(indexFile.FullName);
				data = File.ReadAllText(tempFile.FullName);
				if (data == Existingdata)
				{
					try
					{
						File.Delete(tempFile.FullName);
					}
					catch { };
					return null;
				}
				IndexHasChanged = true;
			}
			catch
			{
			}

			// If reading either file threw, IndexHasChanged is still false and the index is not
			// replaced.
			if (IndexHasChanged)
			{
				try
				{
					if (File.Exists(indexFile.FullName))
					{
						// The old index is moved away first because MoveTo fails when the
						// destination file exists.
						Visual.Micro.FileUtils.FileOperationWinAPI.MoveToRecycleBinSilent(indexFile.FullName);
					}
					tempFile.MoveTo(indexFile.FullName);
				}
				catch (Exception e)
				{
					report.Add("An error occurred while updating libraries index " + indexFile.FullName + "\r\n\r\n" + e.Message);
					return report;
				}
				// The rescan runs only once the new file is in place.
				rescanLibraryIndex(new ProgressBar());
			}
			return null;
		}

		/// <summary>
		/// Throws if the library is already installed, the download or extraction fails, the libraries folder
		/// cannot be created or a name would escape its folder; returns null on success.
		/// </summary>
		public List<string> install(ContributedLibrary lib, ContributedLibrary replacedLib, bool isDependency=false)
		{
			if (lib.isInstalled())
			{
				throw new Exception("Library is already installed");
			}
			try
			{
				downloader.download(lib, new ProgressBar(), "Downloading library.");
			}
			catch (Exception ex)
			{
				throw new Exception("Download failed\r\n" + ex.Message);
			}
			DirectoryInfo destpath = indexer.getSketchbookLibrariesFolder();
			if (!destpath.Exists)
			{
			    try
			    {
			        destpath.Create();
			        if (!Directory.Exists(destpath.FullName))
			        {
			            throw new DirectoryNotFoundException("The library installation path could not be accessed: " + destpath.FullName);
			        }
			    }
			    catch
			    {
			        throw new DirectoryNotFoundException("The library installation path could not be created: " + destpath.FullName);
			    }
			}

			// Unpack library in temporary folder
			string tmpBase = GetTemporaryDirectory();
			// Spaces become underscores, so "My Lib" unpacks to "My_Lib" in both the temp and
			// destination folders.
			DirectoryInfo tmpFolder = new DirectoryInfo(Path.Combine(tmpBase, lib.name.Replace(" ", "_")));
			DirectoryInfo destFolder = new DirectoryInfo((Path.Combine(destpath.FullName, lib.name.Replace(" ", "_"))));
			// Rejects names that resolve outside their base folder or to the base itself, such as
			// "..".
			if (!IsInsideFolder(tmpBase, tmpFolder.FullName) || !IsInsideFolder(destpath.FullName, destFolder.FullName))
			{
				throw new Exception("Invalid library name: " + lib.name);
			}

			try
			{
				MicroArchiver.Extract(lib.getDownloadedFile().FullName, tmpFolder.FullName, true, false);
			}
			catch (Exception ex)
			{
				if (tmpFolder.Exists)
				{
					try
					{
						Directory.Delete(tmpFolder.FullName);
					}
					catch
					{
					}
				}
				throw new Exception("Extraction failed\r\n" + ex.Message);
			}
			// The replaced version is removed before the new folder is moved in; read-only
			// versions are left alone.
			if (replacedLib != null && replacedLib.isReadOnly() == false)
			{
				remove(replacedLib);
			}
			if (destFolder.Exists)
			{
				if (System.Windows.Forms.MessageBox.Show(String.Format("The destination folder already exists.\r\n\r\nWould you like to remove the folder and install this library?\r\n\r\nLocation: {0}", destFolder.FullName), "Library destination exists", MessageBoxButtons.YesNo) == DialogResult.Yes)
				{
					Visual.Micro.FileUtils.FileOperationWinAPI.MoveToRecycleBinSilent(destFolder.FullName);
				}
			}
			// in some cases the unpacked library is contained in a subfolder 
			// with a different name (inconsistent with library name)
			DirectoryInfo unpackedLibFolder = tmpFolder;
			try
			{
				if (!String.IsNullOrEmpty(lib.libraryInSubFolder))
				{
					unpackedLibFolder = new DirectoryInfo(tmpFolder.FullName + @"\" + lib.libraryInSubFolder);
				}
			}
			catch {}
			// The subfolder named by the library must resolve inside the extracted folder.
			if (unpackedLibFolder != tmpFolder && !IsInsideFolder(tmpFolder.FullName, unpackedLibFolder.FullName))
			{
				throw new Exception("Invalid library sub folder: " + lib.libraryInSubFolder);
			}
			DirectoryHelper.MoveDirectory(unpackedLibFolder.FullName, destFolder.FullName);

			try
			{
				if (replacedLib == null)
				{
					// Only fresh installs are recorded; upgrades that replace a library are not.
					Visual.Micro.TorneZaAPI.SketchBase.LibrariesJustInstalled.Add(destFolder.FullName);
				}



				if (lib.dependencies != null)
				{
					// Dependencies are resolved only for the library the user chose; recursive
					// installs pass isDependency, so their own dependencies are not processed.
					if (lib.dependencies.Count > 0 && !isDependency)
					{
						string depNames = "";
						Dictionary<string, ContributedLibrary> installLibs = new Dictionary<string, ContributedLibrary>();
						var missingDependencies = new List<string>();
						foreach (var _item in lib.dependencies)
						{
							string depName = _item.name.Value;
							// A name with a version constraint, such as "Foo (>=1.2)", is reduced
							// to "Foo".
							if (depName.Contains("("))
							{
								depName = depName.Substring(0, depName.IndexOf("(")).Trim();
							}


							// A dependency counts as installed if its name matches either name or
							// NameWithSpaces.
							var existingLib = indexer.getIndex().Libraries.Find(x => x.name == depName && x.isInstalled() == true);
							if (existingLib == null) {
								existingLib = indexer.getIndex().Libraries.Find(x => x.NameWithSpaces == depName && x.isInstalled() == true);
							}
							if (existingLib != null)
							{
								// Removing a key that is not present does nothing.
								installLibs.Remove(depName);
							}
							else
							{
								// FindLast takes the last matching entry in the index.
								var depedency = indexer.getIndex().Libraries.FindLast(x => x.name == depName);
								if (depedency == null) {
									depedency = indexer.getIndex().Libraries.FindLast(x => x.NameWithSpaces == depName);
								}
								if (depedency == null)
								{
									missingDependencies.Add(depName);
								}
								else
								{
									// A dependency listed twice makes Add throw, and that surfaces
									// as a dependency resolution failure below.
									installLibs.Add(depName, depedency);
									depNames = depNames + Environment.NewLine + depedency.name + " v" + depedency.version;
								}
							}
						}

                        if (missingDependencies.Count>0)
						   MessageBox.Show(string.Format("The {0} library dependencies listed will need to be installed manually: {1}{2}", missingDependencies.Count, Environment.NewLine, String.Join(Environment.NewLine, missingDependencies.ToArray())), "Library Dependencies", MessageBoxButtons.OK);

						if (installLibs.Count > 0)
						{
							var result = MessageBox.Show(string.Format("Install all {0} Missing Dependencies Automatically?{1}{2}", lib.dependencies.Count, depNames, Environment.NewLine), "Library Dependencies", MessageBoxButtons.YesNo);

							if (result == DialogResult.Yes)
							{
								foreach (var dependencylib in installLibs)
								{
									// A failing dependency install throws and stops the remaining
									// ones; the main library is already in place by then.
									install(dependencylib.Value, null,true);
								}
							}
							else
							{
								result = MessageBox.Show(string.Format("Dependencies will need to be Manually Installed."), "Library Dependencies", MessageBoxButtons.OK);
							}
						}
						
					}
				}
				
				// Dependency installs skip the rescan; the top-level call rescans once after all
				// of them.
				if (isDependency) return null;

				rescanLibraryIndex(new ProgressBar());
			}
			catch (Exception ex)
			{
				// Any error after the move is wrapped here, but the installed folder is left where
				// it is.
				throw new Exception("Library Dependency Resolution Failure: " + ex.Message);
			}
			return null;
		}

		public string GetTemporaryDirectory()
		{
			return indexer.mcuApp.CreateTempFolder();
		}

		/// <summary>
		/// The base gets a trailing separator and the compare ignores case. With base C:\tmp,
		/// C:\tmp\Lib is inside, C:\tmp itself is not (same length), and C:\tmp2\x is not (no
		/// separator after tmp).
		/// </summary>
		private static bool IsInsideFolder(string baseFolder, string path)
		{
			string basePath = Path.GetFullPath(baseFolder).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) + Path.DirectorySeparatorChar;
			string fullPath = Path.GetFullPath(path);
			return fullPath.StartsWith(basePath, StringComparison.OrdinalIgnoreCase) && fullPath.Length > basePath.Length;
		}


		/// <summary>
		/// Built-in libraries throw. Recycle-bin errors are swallowed, and the rescan still runs
		/// either way.
		/// </summary>
		public void remove(ContributedLibrary lib)
		{
			if (lib.isReadOnly())
			{
				throw new Exception("Can't delete a built-in library");
			}

			try
			{
				Visual.Micro.FileUtils.FileOperationWinAPI.MoveToRecycleBinSilent(lib.getInstalledFolder().FullName);
			}
			catch
			{
			}
			rescanLibraryIndex(new ProgressBar());
		}

		/// <summary>
		/// The progress argument is not used; the rescan goes through the indexer.
		/// </summary>
		private void rescanLibraryIndex(ProgressBar progress)
		{
			indexer.rescanLibraries();
		}



		protected void onProgress(ProgressBar progress)
		{

		}
	}
}
