/*
 * Installs and removes board platforms and their tools from downloaded archives, and refreshes the
 * local board index files from remote URLs. install downloads the platform archive and every
 * resolved tool first. It then unpacks the tools under the package's tools folder and the platform
 * under hardware\<architecture>\<version>, checking each target path with IsWithinFolder before
 * writing. Results come back as message lists, where null means success for install and
 * updateIndex. updateIndex gathers index URLs from settings and a board-support URL indexer and
 * hands each one to copyIndex, which writes only package_*_index.json files and replaces a local
 * copy only when the downloaded text differs.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Visual.Micro.TorneZaAPI;
using Visual.Micro.BoardSupport;
using Visual.Micro.ZipHelpers;

namespace Visual.Micro.ContentAPI.contributions.packages
{
	public class ContributionInstaller
	{
		/// <summary>
		/// Supplies the packages folder, the index, the settings behind mcuApp, and whether a tool
		/// is still used by another platform.
		/// </summary>
		private ContributionsIndexer indexer;
		/// <summary>
		/// Built from the same indexer in the constructor; fetches both archives and index files.
		/// </summary>
		private DownloadableContributionsDownloader downloader;

		public MCUApplication mcuApp
		{
			get { return indexer.mcuApp; }
		}

		public ContributionInstaller(ContributionsIndexer contributionsIndexer)
		{
			var tmpDir = contributionsIndexer.getStagingFolder();
			// The indexer must be assigned before the next line reads mcuApp, because that
			// property reads through it.
			indexer = contributionsIndexer;
			// PACKAGE_INDEX_URL is static, so each new instance resets it for all instances; a
			// non-empty "ide.packages.index.url" setting takes precedence over the built-in
			// default.
			if (!String.IsNullOrEmpty(mcuApp.get("ide.packages.index.url")))
			{
				PACKAGE_INDEX_URL = mcuApp.get("ide.packages.index.url");
			}
			else
			{
				PACKAGE_INDEX_URL = "https://arduino.cc/download.php?f=/packages/package_index.json";
			}
			downloader = new DownloadableContributionsDownloader(indexer);
		}

		public List<string> install(ContributedPlatform platform, object progress)
		{
			var errorList = new List<string>();
			// An already installed platform throws instead of returning an error list.
			if (platform.isInstalled())
			{
				throw new Exception("Platform is already installed!");
			}

			var toolsToInstall = new LinkedList<ContributedTool>(platform.getResolvedTools());
			
			int count = 0;
			try
			{
				// Every download finishes before anything is unpacked, so a failed download leaves
				// nothing extracted; only a fixed message is returned and the exception text is
				// dropped.
				downloader.download(platform, progress, "Downloading boards definitions.");

				count = 1;
				foreach (var tool in toolsToInstall)
				{
					string message = string.Format("Downloading tools ({0}/{1}.", count, toolsToInstall.Count);
					count++;
					downloader.download(tool.getDownloadableContribution(), progress, message);
				}
			}
			catch (Exception e)
			{
				errorList.Add(string.Format("Downloader failed to download platform and tools", new object[0]));
				return errorList;
			}
			var selectedPlatform = platform.getParentPackage();
			// extract tools to tools folder
			var platformFolder = new DirectoryInfo(indexer.getPackagesFolder().FullName + Path.DirectorySeparatorChar + selectedPlatform.Name);
			// The package name comes from index data; a name such as ".." would resolve outside
			// the packages folder and is refused.
			if (!IsWithinFolder(indexer.getPackagesFolder(), platformFolder))
			{
				errorList.Add(String.Format("Invalid package name: {0}", selectedPlatform.Name));
				return errorList;
			}
			var toolsFolder = new DirectoryInfo(platformFolder.FullName + Path.DirectorySeparatorChar + "tools");
			count = 1;
			foreach (var tool in toolsToInstall)
			{
				count++;
				// The first tool that fails to unpack stops the install; tools unpacked before it
				// stay on disk and the platform is not marked installed.
				var error = unpackTool(tool, toolsFolder);
				if (error != null)
				{
					errorList.Add(error);
					return errorList;
				}
			}

			// unpack the platform itself
			var platformPackageFolder = new DirectoryInfo(platformFolder.FullName + Path.DirectorySeparatorChar + "hardware" + Path.DirectorySeparatorChar + platform.Architecture);
			var dest = new DirectoryInfo(platformPackageFolder.FullName + Path.DirectorySeparatorChar + platform.getParsedVersion());
			// For architecture "avr" and version "1.0.0" the target is
			// packages\<package>\hardware\avr\1.0.0, which must lie strictly inside the hardware
			// folder.
			if (!IsWithinFolder(new DirectoryInfo(platformFolder.FullName + Path.DirectorySeparatorChar + "hardware"), dest))
			{
				errorList.Add(String.Format("Invalid platform architecture or version: {0} {1}", platform.Architecture, platform.getParsedVersion()));
				return errorList;
			}
			Directory.CreateDirectory(dest.FullName);
			try
			{
				MicroArchiver.Extract(platform.getDownloadedFile().FullName, dest.FullName, true);
			}
			catch (Exception e)
			{
				errorList.Add(String.Format("Unable to unpack new platform hardware sources: {2}\r\nFile: {0}\r\nDestination: {1}",
				                                platform.getDownloadedFile().FullName,
				                                dest.FullName,
				                                e.Message));
				return errorList;
			}

			// The installed flag and folder are set only after extraction has succeeded.
			platform.setInstalled(true);
			platform.setInstalledFolder(dest);

			return null;
		}

		public List<string> remove(ContributedPlatform platform)
		{
			// A null or read-only platform is left untouched, and null is returned just as on
			// success.
			if (platform == null) return null;
			if (platform.isReadOnly()) return null;

			var errorList = new LinkedList<string>();

			try
			{
				// Deletion failures are ignored; the platform is marked not installed either way.
				platform.getInstalledFolder().Delete(true);
			}
			catch
			{
			}

			platform.setInstalled(false);
			platform.setInstalledFolder(null);

			foreach (var tool in platform.getResolvedTools())
			{
				// Tools that another platform still uses stay on disk.
				if (indexer.isContributedToolUsed(tool))
				{
					continue;
				}

				var toolContribution = tool.getDownloadableContribution();
				var contributionInstallFolder = toolContribution.getInstalledFolder();
				try
				{
					// A failed delete is retried once, and a second failure is ignored.
					contributionInstallFolder.Delete(true);
				}
				catch
				{
					try
					{
						contributionInstallFolder.Delete(true);
					}
					catch
					{
					}
				}

				toolContribution.setInstalled(false);
				toolContribution.setInstalledFolder(null);

				try
				{
					// After the name\version folder is removed, the tool's name folder is deleted
					// too if nothing is left in it; the non-recursive Delete keeps other versions
					// safe.
					if (contributionInstallFolder.Parent.GetDirectories().Length == 0 && contributionInstallFolder.Parent.GetFiles().Length == 0)
					{
						contributionInstallFolder.Parent.Delete();
					}
				}
				catch(Exception )
				{
				}
			}

			return null;
		}

		/// <summary>
		/// Unpacks a downloaded tool into toolsFolder\name\version. Returns an error message, or
		/// null when the tool is installed.
		/// </summary>
		private string unpackTool(ContributedTool tool, DirectoryInfo toolsFolder)
		{
			var dlc = tool.getDownloadableContribution();

			// The destination is toolsFolder\Name\Version, and it must resolve inside toolsFolder.
			var destFolder = new DirectoryInfo(toolsFolder.FullName + Path.DirectorySeparatorChar + tool.Name + Path.DirectorySeparatorChar + tool.Version);
			if (!IsWithinFolder(toolsFolder, destFolder))
			{
				return String.Format("Invalid tool name or version: {0} {1}", tool.Name, tool.Version);
			}
			// An existing folder is cleared so the archive unpacks into an empty folder; if the
			// delete fails twice, extraction goes ahead anyway.
			if (destFolder.Exists)
			{
				try
				{
					destFolder.Delete(true);
				}
				catch
				{
					try
					{
						destFolder.Delete(true);
					}
					catch
					{
					}
				}
			}

			Directory.CreateDirectory(destFolder.FullName);
			// A fresh DirectoryInfo is created so its cached state reflects the newly created
			// folder before it is stored as the installed folder.
			destFolder = new DirectoryInfo(destFolder.FullName);

			try
			{
				MicroArchiver.Extract(dlc.getDownloadedFile().FullName, destFolder.FullName, true);
			}
			catch (Exception e)
			{
				return String.Format("Unable to unpack new platform: {2}\r\nFile: {0}\r\nDestination: {1}",
				                                dlc.getDownloadedFile().FullName,
				                                destFolder.FullName,
				                                e.Message);
			}

			dlc.setInstalled(true);
			dlc.setInstalledFolder(destFolder);
			return null;
		}

		/// <summary>
		/// The newest version of each tool of the index's "builtin" package (discovery, monitor and
		/// ctags tools) that is not installed.
		/// </summary>
		private List<ContributedTool> missingBuiltinTools()
		{
			var index = indexer.getIndex();
			var pack = index == null ? null : index.getPackage("builtin");
			if (pack == null || pack.Tools == null)
				return new List<ContributedTool>();
			// Entries are grouped by name and the highest version is kept, so "ctags" 5.8 and 6.0
			// reduce to 6.0; that entry is dropped if it is already installed or has no download.
			return pack.Tools.GroupBy(t => t.Name)
				.Select(g => g.OrderBy(t => VersionHelper.valueOf(t.Version)).Last())
				.Where(t => t.getDownloadableContribution() != null && !t.getDownloadableContribution().isInstalled())
				.ToList();
		}

		public bool HasMissingBuiltinTools()
		{
			return missingBuiltinTools().Count > 0;
		}

		/// <summary>
		/// Downloads and unpacks the missing builtin tools. Returns a message for each tool that
		/// could not be installed (empty when all were).
		/// </summary>
		public List<string> InstallMissingBuiltinTools()
		{
			var errors = new List<string>();
			// Builtin tools always go under packages\builtin\tools.
			var toolsFolder = new DirectoryInfo(Path.Combine(indexer.getPackagesFolder().FullName, "builtin", "tools"));
			foreach (var tool in missingBuiltinTools())
			{
				try
				{
					// There is no progress reporter here; a failure for one tool is recorded and
					// the loop moves on to the next.
					downloader.download(tool.getDownloadableContribution(), null, "Downloading builtin tool " + tool.Name);
					var error = unpackTool(tool, toolsFolder);
					if (error != null) errors.Add(error);
				}
				catch (Exception e)
				{
					errors.Add(tool.Name + " " + tool.Version + ": " + e.Message);
				}
			}
			return errors;
		}

		/// <summary>True when a platform installed by the boards manager (not a read-only one) exists.</summary>
		public bool HasInstalledWritablePlatforms()
		{
			var index = indexer.getIndex();
			return index != null && index.packages != null &&
				index.packages.Any(p => p.Platforms != null && p.Platforms.Any(pl => pl.isInstalled() && !pl.isReadOnly()));
		}

		/// <summary>
		/// Installs a platform and its tools; reports the platform being installed to title and the
		/// outcome to progress when asked to. Returns the errors, or null on success.
		/// </summary>
		public List<string> InstallPlatform(IProgress<string> progress, IProgress<string> title, ContributedPlatform platform, bool reportProgress, bool reportTitle)
		{
			if (reportTitle && title != null) title.Report("Installing " + platform.Name + " " + platform.getParsedVersion());
			// install gets no progress object, so only the two callbacks report anything.
			var errors = install(platform, null);
			if (reportProgress && progress != null) progress.Report(errors == null ? "Installed " + platform.Name : string.Join("\r\n", errors));
			return errors;
		}

		/// <summary>
		/// Both paths are normalised and given one trailing separator; base C:\p with folder
		/// C:\p\avr gives true, while C:\p\..\x, C:\pp and C:\p itself give false; case is ignored.
		/// </summary>
		private static bool IsWithinFolder(DirectoryInfo baseFolder, DirectoryInfo folder)
		{
			var basePath = Path.GetFullPath(baseFolder.FullName).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) + Path.DirectorySeparatorChar;
			var path = Path.GetFullPath(folder.FullName).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) + Path.DirectorySeparatorChar;
			return path.Length > basePath.Length && path.StartsWith(basePath, StringComparison.OrdinalIgnoreCase);
		}

		/// <summary>
		/// This is shared by all instances and suppresses repeat download-failure messages until a
		/// download succeeds.
		/// </summary>
		private static bool hasNotifiedIndexDownloadError = false;

		/// <summary>
		/// Identifies the main index, whose local copy is indexer.getIndexFile() rather than a file
		/// named after the URL.
		/// </summary>
		private static string PACKAGE_INDEX_URL;

		protected void onProgress(ProgressBar progress)
		{
		}

		/// <summary>
		/// Updates local platform and tools indexes to the latest version available on the download URL.
		/// The local indexes are refreshed with changes in the remote index only if a change is actually detected.
		/// </summary>
		/// <param name="IndexHasChanged">Whether or not the local index has changed at the end of this method</param>
		/// <returns> A possibly empty eList with messages that shlouch be logged as errors</returns>
		public List<string> updateIndex(ref bool IndexHasChanged, bool forceCheckForUpdates = false)
		{
			IndexHasChanged = false;
			var errorList = new List<string>();

			string task = "Downloading boards manager platform indexes...";

			//first, handle non-standard urls and extras
			List<string> urllist;

			// The setting is split on commas as-is, with no trimming or de-duplication;
			// AdditionalBoardSupportUrls then adds only entries that are non-empty and not already
			// listed.
			if (string.IsNullOrEmpty(mcuApp.get("boardsmanager.additional.urls")))
			{
				urllist = new List<string>();
			}
			else
			{
				urllist = new List<string>(mcuApp.get("boardsmanager.additional.urls").Split(','));
			}

			if (!String.IsNullOrEmpty(mcuApp.AdditionalBoardSupportUrls))
			{
				var urls = mcuApp.AdditionalBoardSupportUrls.Split(',');
				foreach (var url in urls)
				{
					if (String.IsNullOrEmpty(url)) continue;
					if (urllist.IndexOf(url) == -1) urllist.Add(url);
				}
			}

			// Any value other than "false" enables the URL indexer, and any failure inside it is
			// ignored.
			if (mcuApp.get("boardsmanager.vm.get.urls") != "false")
			{
				try
				{
					var pl = new BoardSupportUrlsIndexer();
					pl.parseIndex(null);
					var l = pl.UrlsAsList;
					foreach (var url in l)
					{
						if (urllist.IndexOf(url) > -1)
						{
							continue;
						}
						urllist.Add(url);
					}
				}
				catch
				{
				}
			}



			// The main index is added last, so it is processed after all extra URLs.
			urllist.Add(PACKAGE_INDEX_URL);

			foreach (var u in urllist)
			{
				if (String.IsNullOrEmpty(u)) continue;
				// One changed index is enough to set the flag.
				if (copyIndex(u, "", forceCheckForUpdates, errorList))
					IndexHasChanged = true;
			}

			// When there are no errors the method returns null, not an empty list.
			if (errorList.Count == 0)
				return null;
			return errorList;
		}

		/// <summary>Result of copying one remote board index into the local index folder.</summary>
		public class IndexCopyResult
		{
			public bool IndexHasChanged;
			public List<string> Errors = new List<string>();
		}

		/// <summary>
		/// Downloads one board index url into the local index folder, under the url's file name
		/// unless a name is given.
		/// </summary>
		public IndexCopyResult CopyRemoteBoardIndexToLocal(string url, string name)
		{
			var result = new IndexCopyResult();
			// This path always forces a fresh download, even when the file exists.
			result.IndexHasChanged = copyIndex(url, name, true, result.Errors);
			return result;
		}

		/// <summary>
		/// Downloads one index url. An index that exists locally is only fetched again when
		/// forceCheckForUpdates is set. Returns true when the local file changed.
		/// </summary>
		private bool copyIndex(string u, string name, bool forceCheckForUpdates, List<string> errorList)
		{
			bool changed = false;
			string task = "Downloading boards manager platform indexes...";
			try
			{
				// The file name is the text after the last '/', so a/b/package_x_index.json gives
				// package_x_index.json; a string with no '/' is used whole.
				var filename = string.IsNullOrEmpty(name) ? u.Substring(1 + u.LastIndexOf("/")) : name;

				// Names that do not match package_*_index.json are skipped silently, with no error
				// and no change.
				if (string.IsNullOrEmpty(filename) ||
				    !filename.Trim().StartsWith("package_") ||
				    !filename.Trim().EndsWith("_index.json"))
				{
					return changed;
				}


				// A malformed or relative URL throws here and is reported by the outer handler as
				// "Unable to download index".
				var url = new Uri(u);

				FileInfo indexFile;
				if (u == PACKAGE_INDEX_URL)
				{
					indexFile = indexer.getIndexFile();
				}
				else
				{
					// Additional indexes are stored in the main index file's folder under their
					// own names.
					indexFile = new FileInfo(
						indexer.getIndexFile().DirectoryName + "\\" + filename);
				}
				// When updates are not forced, an index that already exists locally causes no
				// network access.
				if (!forceCheckForUpdates && indexFile.Exists)
					return changed;

				// Downloading to a temp file leaves the local index untouched if the download
				// fails.
				var tempIndexFile = new FileInfo(Path.GetTempFileName());

				try
				{
					downloader.download(url, tempIndexFile, new ProgressBar(), task);
				}
				catch (Exception downloadException)
				{
					try
					{
						File.Delete(tempIndexFile.FullName);
					}
					catch
					{
					}

					// Only the first failure is reported until a later download succeeds.
					if (!hasNotifiedIndexDownloadError)
					{
						errorList.Add("The boards installer was unable to update the index. This might be caused by network connection problems.\r\n"
						              + "The existing index will be used.\r\n\r\n"
						              + url + "\r\n" + downloadException.Message);
						hasNotifiedIndexDownloadError = true;
					}

					return changed;
				}

				// An empty download is discarded and the existing index is kept.
				if (File.Exists(tempIndexFile.FullName) && tempIndexFile.Length == 0)
				{
					File.Delete(tempIndexFile.FullName);
					return changed;
				}
				// A non-empty download re-enables the one-time failure message.
				hasNotifiedIndexDownloadError = false;

				try
				{
					String oldIndexContent = "";
					String newIndexContent = "";
					if (indexFile.Exists)
						oldIndexContent = File.ReadAllText(indexFile.FullName);

					newIndexContent = File.ReadAllText(tempIndexFile.FullName);
					// The comparison is on exact text; identical content discards the temp file
					// and reports no change.
					if (newIndexContent == oldIndexContent)
					{
						try
						{
							File.Delete(tempIndexFile.FullName);
						}
						catch
						{
						}
						return changed;
					}
					changed = true;
				}
				catch (Exception hashException)
				{
					errorList.Add("Error comparing downloaded hardware index with installed. " + hashException.Message);
					return changed;
				}

				if (changed)
				{
					try
					{
						// The old index goes to the recycle bin instead of being deleted outright.
						if (indexFile.Exists)
							Visual.Micro.FileUtils.FileOperationWinAPI.MoveToRecycleBinSilent(indexFile.FullName);

						tempIndexFile.MoveTo(indexFile.FullName);

						try
						{
							// A .sig file beside the index is removed, because the content it
							// belonged to has just been replaced.
							var sigFile = Path.Combine(indexFile.DirectoryName, indexFile.Name + ".sig");
							if (File.Exists(sigFile)) File.Delete(sigFile);
						}
 							catch
						{
						}
					}
					catch (Exception moveError)
					{
						// Both the temp path and the target path are reported so the downloaded
						// file can still be found.
						errorList.Add("An error occurred while updating platforms index. " + moveError.Message + "\r\n" +
						              tempIndexFile.FullName + "\r\n" + indexFile.FullName);
						return changed;
					}
				}

			}
			catch(Exception se)
			{
				errorList.Add("Unable to download index: " + u + "\r\n\r\n" + se.Message);
			}
			return changed;
		}
	}
}
