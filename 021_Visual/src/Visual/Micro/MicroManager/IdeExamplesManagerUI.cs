/*
 * Builds a tree view of example sketches from two sources, and keeps one of them current in the
 * background. The first source is the platform's library folders; the second is a cache of
 * built-in examples under the common application data folder. drawContribModel scans both places,
 * filters source files by extension and search words, and tags each leaf with its path. initUI
 * draws the tree from what is already on disk and then starts a background refresh, which asks the
 * GitHub latest-release API at most every 30 days unless the refresh button forces it. A static
 * flag under a lock allows one refresh at a time; a successful install stores the release tag and
 * times in settings, then redraws the tree on the UI thread.
 */
using System;
using System.CodeDom;
using System.CodeDom.Compiler;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Globalization;
using System.IO;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System.IO.Compression;
using System.Linq;
using System.Net;
using System.Net.Security;
using System.Threading.Tasks;
using System.Windows.Forms;
using Visual.Micro.ContentAPI.contributions.ui;
using Visual.Micro.MicroManager;
using Visual.Micro.TorneZaAPI;
using Visual.Micro.Settings.Abstractions;

namespace Visual.Micro.MicroManager
{
	[DesignerCategory("")]
	public class IdeExamplesManagerUI : DownloadManagerUIBase
	{
		/// <summary>
		/// Latest-release endpoint; the response is read only for its tag_name and zipball_url
		/// fields.
		/// </summary>
		private const string BuiltinExamplesLatestReleaseUrl = "https://api.github.com/repos/arduino/arduino-examples/releases/latest";
		/// <summary>
		/// Settings keys; the two UTC keys hold round-trip ("O") strings written by
		/// StoreBuiltinExamplesUtcValue.
		/// </summary>
		private const string BuiltinExamplesLastCheckedUtcKey = "IdeExamplesManagerUI.BuiltinExamples.LastCheckedUtc";
		private const string BuiltinExamplesLastUpdatedUtcKey = "IdeExamplesManagerUI.BuiltinExamples.LastUpdatedUtc";
		/// <summary>
		/// Holds the tag of the installed release, which is compared case-insensitively with the
		/// latest tag to decide whether to download.
		/// </summary>
		private const string BuiltinExamplesReleaseTagKey = "IdeExamplesManagerUI.BuiltinExamples.ReleaseTag";
		/// <summary>
		/// Used as the name of the cache folder under the IDE path, and as the folder searched for
		/// one level inside the extracted archive.
		/// </summary>
		private const string BuiltinExamplesSourceRelativePath = "examples";
		/// <summary>
		/// Minimum age of the last successful check before an automatic, non-forced refresh asks
		/// the API again.
		/// </summary>
		private static readonly TimeSpan BuiltinExamplesRefreshInterval = TimeSpan.FromDays(30);
		/// <summary>
		/// Static, so the lock and the flag are shared by every instance and at most one refresh
		/// task runs in the process at a time.
		/// </summary>
		private static readonly object builtinExamplesRefreshSync = new object();
		private static bool builtinExamplesRefreshInProgress;
		/// <summary>
		/// Created and closed through Invoke/BeginInvoke and read from the refresh task; set to
		/// null once closed, so the next show creates a new dialog.
		/// </summary>
		private BuiltinExamplesProgressDialog builtinExamplesProgressDialog;

		public Control parent_ui;
		private SketchAddInAppBase appObject;
	public SketchEditor SketchEditor;
	/// <summary>
	/// Lower-case extensions of files listed as viewable sources; each file's extension is
	/// lower-cased before the lookup, so ".INO" matches too.
	/// </summary>
	private string[] codeFileExtensions = new[]
	{
		".ino",
		".pde",
		".cpp",
		".c",
		".h",
		".hh",
		".ipp",
		".hpp",
		".s",
		".inc"
	};

	/// <summary>
	/// vbCrLf here is Environment.NewLine, used in tooltips and message text.
	/// </summary>
	internal class Constants
	{
		internal static string vbCrLf = Environment.NewLine;
	}

	/// <summary>
	/// Only stores the explorer; the app object and the MCU application arrive later through
	/// AppObject and initUI.
	/// </summary>
	public IdeExamplesManagerUI(object _microPlatformExplorer)
	{
		microPlatformExplorer = _microPlatformExplorer;
	}

	private IdeExamplesManagerUI listBoxExamplesUI
	{
		get { return this; }
	}

	/// <summary>
	/// Alias for the base class's listUI tree.
	/// </summary>
	private TreeView listBoxExamples
	{
		get { return this.listUI; }
	}

	public SketchAddInAppBase AppObject
	{
		get
		{
			return (this.appObject);
		}
		set
		{
			this.appObject = value;
		}
	}

	/// <summary>
	/// Returns null when no app object or editor is set, or when fetching the preferences throws.
	/// Callers that read TargetPlatform or BoardDescPretty from it must guard with try, as
	/// drawContribModel does.
	/// </summary>
	private Board currentIDEBoard
	{
		get
		{
			Board BoardPreferences = null;
			try
			{
				if ((this.appObject != null))
				{
					SketchEditor SketchEditor = this.appObject.SketchEditor;
					if ((SketchEditor != null))
					{
						BoardPreferences = SketchEditor.getBoardPreferences();
					}
				}
			}
			catch
			{
			}
			return (BoardPreferences);
		}
	}

	private MCUApplication mcuApplication
	{
		get
		{
			return (this.mcuApp);
		}
	}

	/// <summary>
	/// Rebuilds the whole tree on each call: a "Library Examples" root from the platform library
	/// folders and an "IDE Examples" root from the cache. The search text is lower-cased and split
	/// on spaces into words; an empty box means no filtering. Nodes left with no children are
	/// dropped, so a search shows only matching branches, and kept branches are expanded while
	/// search text is present.
	/// </summary>
	public override void drawContribModel()
	{
		// search terms
		string[] searchTerms = { };
		if (!string.IsNullOrEmpty(SearchTextBox.Text)) searchTerms = SearchTextBox.Text.ToLower().Split(" ".ToCharArray());

		// Clearing first means each redraw replaces every node, including ones the user had
		// expanded.
		listBoxExamples.Nodes.Clear();
		listBoxExamples.ShowNodeToolTips = true;

		List<DirectoryInfo> TargetPaths = new List<DirectoryInfo>();
		TreeNode selectedboardPackageNode = null; // when valid, this node will be expanded

		try
		{
			// With no board or platform, the exception is swallowed and the list stays empty, so
			// only an empty "Library Examples" root appears.
			TargetPaths.AddRange(currentIDEBoard.TargetPlatform.getPlatformLibraryFolders());
		}
		catch (Exception)
		{
		}

		//lib examples are prepared by the platform
		//-----------------------------------------
		TreeNode LibrariesNode = new TreeNode("Library Examples");
		listBoxExamples.ShowNodeToolTips = true;
		// Added before the IDE root, so Nodes[0] exists at the end of this method and in initUI
		// even when no folders are found.
		listBoxExamples.Nodes.Add(LibrariesNode);

		int i = 0;
		while (i < TargetPaths.Count)
		{
			string libFolderPath = TargetPaths[i].FullName;

			DirectoryInfo PackagesRootInfo = new DirectoryInfo(libFolderPath);
			if (!PackagesRootInfo.Exists) { i++; continue; } // no dirs

			TreeNode node = new TreeNode();

			// The path is split on backslashes to make a short label. For example,
			// "C:\a\b\c\libraries" has five parts, more than three, so the label becomes
			// "b\c\libraries" while the tooltip keeps the full path.
			var packagName = libFolderPath.Split('\\');
			var libExampleName = new List<string>();
			if (packagName.Length > 3)
			{
				// always show the last 3 elements in the path..
				for (var idx = packagName.Length - 1; idx >= packagName.Length - 3; idx--)
				{
					libExampleName.Insert(0, packagName[idx]);
				}
			}
			else
			{
				// or less if that's all there is
				libExampleName.AddRange(packagName);
			}

			node.Text = string.Join(@"\", libExampleName.ToArray());
			node.ToolTipText = libFolderPath;

			// mark when this is the selected board path
			if (selectedboardPackageNode == null)
			{
				selectedboardPackageNode = node;
				try
				{
					node.Text = currentIDEBoard.BoardDescPretty;
					node.ToolTipText += "\r\n\r\nClick the Refresh button to show examples for the current IDE/Project board";
				}
				catch (Exception) { }
			}


			//start scanning examples - spit on lib subfolder level
			foreach (DirectoryInfo library in PackagesRootInfo.GetDirectories())
			{
				DirectoryInfo libraryRootInfo = new DirectoryInfo(Path.Combine(library.FullName, "examples"));
				if (!libraryRootInfo.Exists)
				{
					continue; // library hase no example subfolder
				}

				//check for empty folder
				if (libraryRootInfo.GetDirectories().Length == 0)
				{
					continue;
				}

				TreeNode subNode = new TreeNode(library.Name);
				node.Nodes.Add(subNode);

				foreach (DirectoryInfo subFolder in libraryRootInfo.GetDirectories())
				{
					// full search filtering - check if the library name itself contains the search terms
					var searchterm = SearchTextBox.Text.ToLower();
					if (!string.IsNullOrEmpty(searchterm))
					{
						if (isKeywordMatch(libFolderPath, searchTerms)) searchterm = "";
						if (isKeywordMatch(subFolder.Name, searchTerms)) searchterm = "";
					}

					// A folder with no files directly in it is taken as a category whose
					// subfolders are sketches or further categories; a folder with files is itself
					// a sketch.
					if (subFolder.GetFiles().Length == 0)
					{
						//found a 2. level
						var level2Node = new TreeNode(subFolder.Name);

						//look for level 3.. 
						foreach (DirectoryInfo level2Folder in subFolder.GetDirectories())
						{
							// The same rule one level down: no files means another category level,
							// whose subfolders are the sketch folders.
							if (level2Folder.GetFiles().Length == 0)
							{
								TreeNode level3Node = new TreeNode(level2Folder.Name);
								level3Node.ToolTipText = level2Folder.FullName;

								foreach (DirectoryInfo level3Folder in level2Folder.GetDirectories())
								{
									//level3 node name match - or parent level2 name
									TreeNode example = new TreeNode(level3Folder.Name);
									// The tag is a fixed prefix followed by the full path, so
									// folder nodes and source-file nodes can be told apart by Tag
									// alone.
									example.Tag = "EXAMPLE_FOLDER_" + level3Folder.FullName;
									example.ToolTipText = "Click here to open or create a project using this example" + Constants.vbCrLf + "Alternatively, expand this item for simple source views";

									foreach (var source_file in level3Folder.GetFiles())
									{
										if (Array.IndexOf(codeFileExtensions, source_file.Extension.ToLower()) == -1)
										{
											continue;
										}
										// During a search a file is kept if its own name matches,
										// or failing that, if its sketch folder or its parent
										// category name matches.
										if (!string.IsNullOrEmpty(searchterm) && !isKeywordMatch(source_file.Name, searchTerms))
										{
											if (!isKeywordMatch(level3Folder.Name, searchTerms) && !isKeywordMatch(level2Folder.Name, searchTerms)) { continue; }
										}
										var sub = new TreeNode(source_file.Name);
										sub.ForeColor = Color.Green;
										sub.Tag = "EXAMPLE_SOURCE_" + source_file.FullName;
										sub.ToolTipText = "Click here to view this source without opening a sketch project";
										example.Nodes.Add(sub);
									}
								    // A sketch with no listed files, because of their extensions
								    // or the filter, gets no node.
								    if (example.Nodes.Count > 0)
								        level3Node.Nodes.Add(example);
								}
								// only add the level-3 node, if it has subnodes
								if (level3Node.Nodes.Count > 0)
								{
									level2Node.Nodes.Add(level3Node);
									level3Node.Expand();
								}
							}
							else
							{
								TreeNode example = new TreeNode(level2Folder.Name);
								example.Tag = "EXAMPLE_FOLDER_" + level2Folder.FullName;
								example.ToolTipText = "Click here to open or create a project using this example" + Constants.vbCrLf + "Alternatively, expand this item for simple source views";

								foreach (var source_file in level2Folder.GetFiles())
								{
									if (Array.IndexOf(codeFileExtensions, source_file.Extension.ToLower()) == -1)
									{
										continue;
									}
									if (!string.IsNullOrEmpty(searchterm) && !isKeywordMatch(source_file.Name, searchTerms))
									{
										if (!isKeywordMatch(level2Folder.Name, searchTerms)) { continue; }
									}
									var sub = new TreeNode(source_file.Name);
									sub.ForeColor = Color.Green;
									sub.Tag = "EXAMPLE_SOURCE_" + source_file.FullName;
									sub.ToolTipText = "Click here to view this source without opening a sketch project";
									example.Nodes.Add(sub);
								}
							    if (example.Nodes.Count > 0)
							        level2Node.Nodes.Add(example);
							}
						}

						if (level2Node.Nodes.Count > 0)
						{
							subNode.Nodes.Add(level2Node);
							if (!string.IsNullOrEmpty(searchterm)) subNode.Expand();
						}
					}
					else
					{
						TreeNode example = new TreeNode(subFolder.Name);
						example.Tag = "EXAMPLE_FOLDER_" + subFolder.FullName;
						example.ToolTipText = "Click here to open or create a project using this example" + Constants.vbCrLf + "Alternatively, expand this item for simple source views";
						foreach (var source_file in subFolder.GetFiles())
						{
							if (Array.IndexOf(codeFileExtensions, source_file.Extension.ToLower()) == -1)
							{
								continue;
							}
							if (!string.IsNullOrEmpty(searchterm) && !isKeywordMatch(source_file.Name, searchTerms))
							{
								if (!isKeywordMatch(subFolder.Name, searchTerms)) { continue; }
							}
							var sub = new TreeNode(source_file.Name);
							sub.ForeColor = Color.Green;
							sub.Tag = "EXAMPLE_SOURCE_" + source_file.FullName;
							sub.ToolTipText = "Click here to view this source without opening a sketch project";
							example.Nodes.Add(sub);
						}
						if (example.Nodes.Count > 0)
							subNode.Nodes.Add(example);
					}
				}

				//cull zero-content category nodes
				if (subNode.Nodes.Count == 0)
					subNode.Remove();
				else
				{
					//expand pre-filtered for search results
					if (searchTerms.Length > 0) subNode.Expand();
				}
			}

			//only display non-zero nodes
			if (node.Nodes.Count > 0)
			{
				LibrariesNode.Nodes.Add(node);
				//expand to indicate the selected board path
				if (selectedboardPackageNode == node) node.Expand();
			}
			else
			{
				node.Remove();
			}
			i++;
		}

	LibrariesNode.Expand();

	//--Examples Folder---
	//import all the examples found
	TargetPaths = new List<DirectoryInfo>();

		// The IDE examples root always points at the cache folder that the background refresh
		// fills.
		var arduinoFolder = GetBuiltinExamplesIdePath();
		TargetPaths.Add(new DirectoryInfo(Path.Combine(arduinoFolder, BuiltinExamplesSourceRelativePath)));

	i = 0;
	while (i <= TargetPaths.Count - 1)
	{
		var nodeName = "IDE Examples";

		string FQBPath = TargetPaths[i].FullName;

		// The root is added before the existence check, so an empty "IDE Examples" node shows
		// while the cache has not been downloaded.
		TreeNode node = new TreeNode(nodeName);
		listBoxExamples.Nodes.Add(node);

		DirectoryInfo PackagesRoot = new DirectoryInfo(FQBPath);

		if (!PackagesRoot.Exists)
		{
			i += 1;
			continue;
		} // no dirs

		foreach (DirectoryInfo Category in PackagesRoot.GetDirectories())
		{
			TreeNode categoryNode = new TreeNode(Category.Name);

			foreach (DirectoryInfo Subs in Category.GetDirectories())
			{
				// check if there is an possible sub-category level
				if (Subs.GetFiles().Length == 0)
				{
						//found a 2. level
						var level2Node = new TreeNode(Subs.Name);
						level2Node.ToolTipText = Subs.FullName;

						//look for level 3..
						foreach (DirectoryInfo level2Folder in Subs.GetDirectories())
						{
							// full search filtering - check if the library name itself contains the search terms
							var searchterm2 = SearchTextBox.Text.ToLower();
							if (isKeywordMatch(Category.Name, searchTerms)) searchterm2 = "";
							if (isKeywordMatch(Subs.Name, searchTerms)) searchterm2 = "";
							if (isKeywordMatch(level2Folder.Name, searchTerms)) searchterm2 = "";


							if (level2Folder.GetFiles().Length == 0)
						{
							TreeNode level3Node = new TreeNode(level2Folder.Name);
							level2Node.Nodes.Add(level3Node);

							foreach (DirectoryInfo level3Folder in level2Folder.GetDirectories())
							{
								TreeNode example = new TreeNode(level3Folder.Name);
								example.Tag = "EXAMPLE_FOLDER_" + level3Folder.FullName;
								example.ToolTipText = "Click here to open or create a project using this example" + Constants.vbCrLf + "Alternatively, expand this item for simple source views";

								foreach (var source_file in level3Folder.GetFiles())
								{
									if (Array.IndexOf(codeFileExtensions, source_file.Extension.ToLower()) == -1)
									{
										continue;
									}
									// Without a name hit above, a file passes only if its own
									// name, its sketch folder or its category folder matches.
									if (!string.IsNullOrEmpty(searchterm2) && !isKeywordMatch(source_file.Name, searchTerms))
									{
										if (!isKeywordMatch(level3Folder.Name, searchTerms) && !isKeywordMatch(level2Folder.Name, searchTerms)) { continue; }
									}
									var sub = new TreeNode(source_file.Name);
									sub.ForeColor = Color.Green;
									sub.Tag = "EXAMPLE_SOURCE_" + source_file.FullName;
									sub.ToolTipText = "Click here to view this source without opening a sketch project";
									example.Nodes.Add(sub);
								}

							    if (example.Nodes.Count > 0)
							    {
							        level3Node.Nodes.Add(example);
							        if (!string.IsNullOrEmpty(searchterm2))
							        {
							            level2Node.Expand();
							        }
							    }
							}
						}
						else
						{
							TreeNode example = new TreeNode(level2Folder.Name);
							example.Tag = "EXAMPLE_FOLDER_" + level2Folder.FullName;
							example.ToolTipText = "Click here to open or create a project using this example" + Constants.vbCrLf + "Alternatively, expand this item for simple source views";

							foreach (var source_file in level2Folder.GetFiles())
							{
								if (Array.IndexOf(codeFileExtensions, source_file.Extension.ToLower()) == -1)
								{
									continue;
								}
								// At this level, when no folder name cleared searchterm2 above, a
								// file passes a search only by its own name.
								if (!string.IsNullOrEmpty(searchterm2) && !isKeywordMatch(source_file.Name, searchTerms)) { continue; }

								var sub = new TreeNode(source_file.Name);
								sub.ForeColor = Color.Green;
								sub.Tag = "EXAMPLE_SOURCE_" + source_file.FullName;
								sub.ToolTipText = "Click here to view this source without opening a sketch project";
								example.Nodes.Add(sub);
							}
							    if (example.Nodes.Count > 0)
							    {
							        level2Node.Nodes.Add(example);
							        if (!string.IsNullOrEmpty(searchterm2))
							        {
							            level2Node.Expand();
							        }
							    }

							}
					}
						if (level2Node.Nodes.Count > 0)
						categoryNode.Nodes.Add(level2Node);
				}
				else
				{
					// single level sketch
					var searchterm2 = SearchTextBox.Text.ToLower();
					if (isKeywordMatch(Category.Name, searchTerms)) searchterm2 = "";
					if (isKeywordMatch(Subs.Name, searchTerms)) searchterm2 = "";

					TreeNode example = new TreeNode(Subs.Name);
					example.Tag = "EXAMPLE_FOLDER_" + Subs.FullName;
					example.ToolTipText = "Click here to open or create a project using this example" + Constants.vbCrLf + "Alternatively, expand this item for simple source views";
					foreach (var source_file in Subs.GetFiles())
					{
						if (Array.IndexOf(codeFileExtensions, source_file.Extension.ToLower()) == -1)
						{
							continue;
						}
						if (!string.IsNullOrEmpty(searchterm2) && !isKeywordMatch(source_file.Name, searchTerms)) { continue; }

						var sub = new TreeNode(source_file.Name);
						sub.ForeColor = Color.Green;
						sub.Tag = "EXAMPLE_SOURCE_" + source_file.FullName;
						sub.ToolTipText = "Click here to view this source without opening a sketch project";
						example.Nodes.Add(sub);
					}
						if (example.Nodes.Count > 0)
							categoryNode.Nodes.Add(example);

					}
			}
			// Empty categories are dropped; with search text present, the kept ones are expanded
			// to show hits.
			if (categoryNode.Nodes.Count > 0)
			{
				node.Nodes.Add(categoryNode);
				// full search filtering - check if the library name itself contains the search terms
				var searchterm = SearchTextBox.Text.ToLower();
				if (!string.IsNullOrEmpty(searchterm))
				{
					categoryNode.Expand();
				}
			}
		}

		//always expand the examples
		node.Expand();
		i += 1;
	}

	// set standard flags to make the treeview look clean
	listBoxExamples.BorderStyle = BorderStyle.None;
	listBoxExamples.HotTracking = true;

	// Scrolls back to the top; Nodes[0] is the library root, which is always present.
	listBoxExamples.Nodes[0].EnsureVisible();
	}

	/// <summary>
	/// The order matters: the tree is drawn from what is already on disk first, so the control is
	/// usable at once, and the possibly slow network check runs afterwards on a background task.
	/// </summary>
	public override bool initUI(MCUApplication _mcuapp)
	{
		this.mcuApp = _mcuapp;

		//register the mouse movement event to allow node currency identification
		this.parent_ui = this.Parent;
		listUI.NodeMouseHover += new TreeNodeMouseHoverEventHandler(listUI_NodeHover);

		// allow to refresh and relist examples for the current project/board preferences
		SearchTextButton.Click -= OnExamplesRefreshClicked;
		SearchTextButton.Click -= OnRefreshClicked;
		SearchTextButton.Click += OnExamplesRefreshClicked;

		// list examples from the local IA/IDE examples cache before starting background refresh work.
		drawContribModel();

		//when the examples ui control tree-list is active always display the other info-windows
		setInfoPanelHeight(40);
		//force the content of the info-window calc'data at show-time (useful to make the expand button area
		showContributedInfoDetail(listUI.Nodes[0]);

		// false makes this an automatic refresh, subject to the 30-day check interval.
		BeginBuiltinExamplesRefresh(false);
		return (true);
	}

		/// <summary>
		/// The test and the set happen under one lock, so two callers cannot both start a task. A
		/// call made while a refresh runs is dropped rather than queued, even when forceRefresh is
		/// true. The flag is cleared by the task's finally block.
		/// </summary>
		private void BeginBuiltinExamplesRefresh(bool forceRefresh)
		{
			lock (builtinExamplesRefreshSync)
			{
				if (builtinExamplesRefreshInProgress)
				{
					return;
				}

				builtinExamplesRefreshInProgress = true;
			}

			Task.Run(() => RefreshBuiltinExamplesIfRequired(forceRefresh));
		}

		/// <summary>
		/// Runs on a thread-pool thread. It checks whether a check is due, asks the API for the
		/// latest release, and installs it only when the cache folder is missing or the stored tag
		/// differs. Every exit, including the early returns, passes the finally block that closes
		/// the dialog and clears the in-progress flag; the tree is redrawn only after that, and
		/// only when an install finished.
		/// </summary>
		private void RefreshBuiltinExamplesIfRequired(bool forceRefresh)
		{
			var examplesWereUpdated = false;
			var progressDialogVisible = false;
			var progressDialogDisplayed = false;
			// Captured before any work, so the failure message can say whether the tree will stay
			// empty or keep the older examples.
			var examplesMissingBeforeRefresh = !Directory.Exists(GetBuiltinExamplesFolderPath());
			try
			{
				if (!ShouldCheckForBuiltinExamplesUpdate(forceRefresh))
				{
					return;
				}

				var latestRelease = GetLatestBuiltinExamplesRelease();
				// A response missing the tag or the archive URL ends the refresh quietly without
				// storing a check time, so the next start tries again.
				if (latestRelease == null || string.IsNullOrWhiteSpace(latestRelease.TagName) || string.IsNullOrWhiteSpace(latestRelease.ZipballUrl))
				{
					return;
				}

				var installedReleaseTag = GetStoredBuiltinExamplesValue(BuiltinExamplesReleaseTagKey);
				// For example, an empty stored tag never equals a real release tag, so a cache
				// with no stored tag is replaced.
				if (examplesMissingBeforeRefresh || !string.Equals(installedReleaseTag, latestRelease.TagName, StringComparison.OrdinalIgnoreCase))
				{
					progressDialogDisplayed = true;
					ShowBuiltinExamplesProgressDialog("Downloading Arduino examples " + latestRelease.TagName + "...");
					progressDialogVisible = true;
					InstallBuiltinExamples(latestRelease, UpdateBuiltinExamplesProgressMessage);
					// The tag and update time are stored only after the install returns without
					// throwing, so a failed install keeps the old tag and the next check retries.
					StoreBuiltinExamplesValue(BuiltinExamplesReleaseTagKey, latestRelease.TagName);
					StoreBuiltinExamplesUtcValue(BuiltinExamplesLastUpdatedUtcKey, DateTime.UtcNow);
					examplesWereUpdated = true;
				}

				// Written after an install, or when the tags already agree; failures skip it, so
				// the 30-day wait starts only from a successful check.
				StoreBuiltinExamplesUtcValue(BuiltinExamplesLastCheckedUtcKey, DateTime.UtcNow);
			}
			catch (Exception ex)
			{
				if (progressDialogVisible)
				{
					// The dialog is closed here, and the flag cleared, so the finally block does
					// not close it a second time and the dialog is gone before the warning box
					// appears.
					CloseBuiltinExamplesProgressDialog();
					progressDialogVisible = false;
				}

				// A failed check with an existing cache and no download started stays silent; the
				// user is told only when the examples were missing or a download had begun.
				if ((examplesMissingBeforeRefresh || progressDialogDisplayed))
				{
					ShowBuiltinExamplesFailureMessage(ex, examplesMissingBeforeRefresh);
				}
			}
			finally
			{
				if (progressDialogVisible)
				{
					CloseBuiltinExamplesProgressDialog();
				}

				lock (builtinExamplesRefreshSync)
				{
					builtinExamplesRefreshInProgress = false;
				}
			}

			// Outside the try, so the redraw comes after the in-progress flag is cleared.
			if (examplesWereUpdated)
			{
				RefreshExamplesTreeOnUiThread();
			}
		}

		/// <summary>
		/// Forced refreshes always check. Otherwise a check is due when the cache folder is
		/// missing, no tag is stored, or the last check time is missing or unreadable (MinValue);
		/// failing those, only once 30 days have passed. For example, a last check 29 days ago
		/// gives false, and 30 days or more gives true.
		/// </summary>
		private bool ShouldCheckForBuiltinExamplesUpdate(bool forceRefresh)
		{
			if (forceRefresh)
			{
				return true;
			}

			if (!Directory.Exists(GetBuiltinExamplesFolderPath()))
			{
				return true;
			}

			if (string.IsNullOrWhiteSpace(GetStoredBuiltinExamplesValue(BuiltinExamplesReleaseTagKey)))
			{
				return true;
			}

			var lastCheckedUtc = GetStoredBuiltinExamplesUtcValue(BuiltinExamplesLastCheckedUtcKey);
			if (lastCheckedUtc == DateTime.MinValue)
			{
				return true;
			}

			return DateTime.UtcNow - lastCheckedUtc >= BuiltinExamplesRefreshInterval;
		}

		private void OnExamplesRefreshClicked(object sender, EventArgs e)
		{
			// The base refresh first redraws from disk on the UI thread; the forced download check
			// follows in the background and redraws again only if it installs something.
			OnRefreshClicked(sender, e);
			BeginBuiltinExamplesRefresh(true);
		}

		/// <summary>
		/// A synchronous call made on the background thread. TLS 1.2 is OR-ed into the process-wide
		/// protocol setting, so protocols already enabled stay on. Network, HTTP status and JSON
		/// errors propagate to the caller's catch, and a missing field comes back as null, which
		/// the caller treats as no release.
		/// </summary>
		private GitHubReleaseInfo GetLatestBuiltinExamplesRelease()
		{
			ServicePointManager.SecurityProtocol |= SecurityProtocolType.Tls12;
			using (var client = new WebClient())
			{
                // The GitHub API refuses requests that carry no User-Agent header.
                client.Headers.Add(HttpRequestHeader.UserAgent, "VisualMicro");
				client.Headers[HttpRequestHeader.Accept] = "application/vnd.github+json";
				var json = client.DownloadString(BuiltinExamplesLatestReleaseUrl);
				var release = JObject.Parse(json);
				return new GitHubReleaseInfo()
				{
					TagName = release.Value<string>("tag_name"),
					ZipballUrl = release.Value<string>("zipball_url")
				};
			}
		}

		/// <summary>
		/// Downloads the zipball into a unique temp folder, extracts it, and copies the examples
		/// folder it contains into a staging folder beside the cache. It then swaps: the current
		/// cache is moved to a backup name, the staging folder is moved into place, and the backup
		/// is deleted. GUID suffixes keep concurrent runs or leftovers from colliding.
		/// </summary>
		private void InstallBuiltinExamples(GitHubReleaseInfo release, Action<string> reportProgress)
		{
			var ideFolder = GetBuiltinExamplesIdePath();
			var examplesFolder = GetBuiltinExamplesFolderPath();
			// Staging and backup share the cache's parent, which keeps the final Directory.Move
			// calls on one volume as Directory.Move requires; the temp extract folder may be on
			// another volume, hence the copy.
			var stagingPath = Path.Combine(ideFolder, "examples-staging-" + Guid.NewGuid().ToString("N"));
			var backupPath = Path.Combine(ideFolder, "examples-backup-" + Guid.NewGuid().ToString("N"));
			var tempRootPath = Path.Combine(Path.GetTempPath(), "VisualMicro", "ArduinoBuiltinExamples", Guid.NewGuid().ToString("N"));
			var archivePath = Path.Combine(tempRootPath, "arduino-release.zip");
			var extractPath = Path.Combine(tempRootPath, "extract");

			Directory.CreateDirectory(ideFolder);
			Directory.CreateDirectory(tempRootPath);

			try
			{
				ReportBuiltinExamplesProgress(reportProgress, "Downloading Arduino examples " + release.TagName + "...");
				using (var client = new WebClient())
				{
                    client.Headers.Add(HttpRequestHeader.UserAgent, "VisualMicro");
					client.DownloadFile(release.ZipballUrl, archivePath);
				}

				ReportBuiltinExamplesProgress(reportProgress, "Extracting the downloaded examples package...");
				ZipFile.ExtractToDirectory(archivePath, extractPath);
				var extractedExamplesPath = ResolveBuiltinExamplesSourcePath(extractPath);
				if (string.IsNullOrWhiteSpace(extractedExamplesPath))
				{
					throw new DirectoryNotFoundException("Unable to locate the Arduino built-in examples within the downloaded release archive.");
				}

				ReportBuiltinExamplesProgress(reportProgress, "Preparing the built-in examples for installation...");
				CopyDirectory(extractedExamplesPath, stagingPath);

				ReportBuiltinExamplesProgress(reportProgress, "Updating the local Arduino examples cache...");
				// On a first install there is no cache to back up, and only the staging move runs.
				if (Directory.Exists(examplesFolder))
				{
					Directory.Move(examplesFolder, backupPath);
				}

				Directory.Move(stagingPath, examplesFolder);
				TryDeleteDirectory(backupPath);
			}
			catch
			{
				// If the swap failed after the old cache was moved away, it is moved back so the
				// previous examples survive; the exception is then rethrown for the caller's
				// message.
				if (!Directory.Exists(examplesFolder) && Directory.Exists(backupPath))
				{
					Directory.Move(backupPath, examplesFolder);
				}

				throw;
			}
			finally
			{
				// Also runs after a restore, when the backup path no longer exists and the call
				// returns at once. Every temporary folder is removed whether or not the install
				// succeeded, and delete failures are ignored.
				TryDeleteDirectory(backupPath);
				TryDeleteDirectory(stagingPath);
				TryDeleteDirectory(tempRootPath);
			}
		}

		private static void ReportBuiltinExamplesProgress(Action<string> reportProgress, string message)
		{
			if (reportProgress != null)
			{
				reportProgress(message);
			}
		}

		/// <summary>
		/// Returns the first top-level folder of the extracted archive that contains an examples
		/// subfolder, or null when none does. GitHub zipballs wrap the repository in a single
		/// top-level folder, so the examples sit one level below the extract root.
		/// </summary>
		private static string ResolveBuiltinExamplesSourcePath(string extractRootPath)
		{
			var extractRootInfo = new DirectoryInfo(extractRootPath);
			if (!extractRootInfo.Exists)
			{
				return null;
			}

			foreach (var childFolder in extractRootInfo.GetDirectories())
			{
				var examplesPath = Path.Combine(childFolder.FullName, BuiltinExamplesSourceRelativePath);
				if (Directory.Exists(examplesPath))
				{
					return examplesPath;
				}

				var ideExamplesPath = Path.Combine(childFolder.FullName,  BuiltinExamplesSourceRelativePath);
				if (Directory.Exists(ideExamplesPath))
				{
					return ideExamplesPath;
				}
			}

			return null;
		}

		/// <summary>
		/// A recursive copy: files already in the target are overwritten, and a missing source
		/// throws, so the install aborts before the live cache is touched.
		/// </summary>
		private static void CopyDirectory(string sourcePath, string targetPath)
		{
			var sourceInfo = new DirectoryInfo(sourcePath);
			if (!sourceInfo.Exists)
			{
				throw new DirectoryNotFoundException("Source directory does not exist: " + sourcePath);
			}

			Directory.CreateDirectory(targetPath);
			foreach (var file in sourceInfo.GetFiles())
			{
				var targetFilePath = Path.Combine(targetPath, file.Name);
				file.CopyTo(targetFilePath, overwrite: true);
			}

			foreach (var subDirectory in sourceInfo.GetDirectories())
			{
				CopyDirectory(subDirectory.FullName, Path.Combine(targetPath, subDirectory.Name));
			}
		}

		/// <summary>
		/// Called from the background task. It returns when the control is disposed or has no
		/// handle, since BeginInvoke needs a handle. The queued action checks disposal again,
		/// because the control may be disposed before the action runs.
		/// </summary>
		private void RefreshExamplesTreeOnUiThread()
		{
			if (this.IsDisposed || !this.IsHandleCreated)
			{
				return;
			}

			try
			{
				this.BeginInvoke((MethodInvoker)(() =>
				{
					if (this.IsDisposed)
					{
						return;
					}

					drawContribModel();
					if (listUI.Nodes.Count > 0)
					{
						showContributedInfoDetail(listUI.Nodes[0]);
					}
				}));
			}
			catch
			{
			}
		}

		/// <summary>
		/// Uses Invoke rather than BeginInvoke, so the dialog exists before the install starts
		/// reporting progress. A live dialog is reused, with its colours and position applied
		/// again. When no handle exists nothing is shown, and the later close finds a null field.
		/// </summary>
		private void ShowBuiltinExamplesProgressDialog(string message)
		{
			if (this.IsDisposed || !this.IsHandleCreated)
			{
				return;
			}

			MethodInvoker showAction = () =>
			{
				var createdDialog = false;
				if (builtinExamplesProgressDialog == null || builtinExamplesProgressDialog.IsDisposed)
				{
					builtinExamplesProgressDialog = new BuiltinExamplesProgressDialog(GetBuiltinExamplesDialogBackColor(), GetBuiltinExamplesDialogForeColor());
					createdDialog = true;
				}

				builtinExamplesProgressDialog.ApplyTheme(GetBuiltinExamplesDialogBackColor(), GetBuiltinExamplesDialogForeColor());
				PositionBuiltinExamplesProgressDialog();
				builtinExamplesProgressDialog.SetMessage(message);
				// Shown only when newly created or hidden; when a parent form is found it becomes
				// the owner, so the dialog stays above that window.
				if (createdDialog || !builtinExamplesProgressDialog.Visible)
				{
					var owner = this.FindForm();
					if (owner != null && !owner.IsDisposed)
					{
						builtinExamplesProgressDialog.Show(owner);
					}
					else
					{
						builtinExamplesProgressDialog.Show();
					}
				}

				builtinExamplesProgressDialog.BringToFront();
				builtinExamplesProgressDialog.Activate();
			};

			try
			{
				if (this.InvokeRequired)
				{
					this.Invoke(showAction);
				}
				else
				{
					showAction();
				}
			}
			catch
			{
			}
		}

		/// <summary>
		/// An empty theme colour falls back to the system window colour.
		/// </summary>
		private Color GetBuiltinExamplesDialogBackColor()
		{
			return Color_MenuNodeBack.IsEmpty ? SystemColors.Window : Color_MenuNodeBack;
		}

		private Color GetBuiltinExamplesDialogForeColor()
		{
			return Color_MenuNodeFore.IsEmpty ? SystemColors.WindowText : Color_MenuNodeFore;
		}

		/// <summary>
		/// Centres the dialog over this control's screen rectangle, or over the parent form when
		/// the control has no size, never placing it left of or above that rectangle. For example,
		/// Left 100 and Width 800 with a 422-wide dialog give x = 100 + 378/2 = 289; a Width of 300
		/// gives 100 - 61 = 39, which is clamped to 100.
		/// </summary>
		private void PositionBuiltinExamplesProgressDialog()
		{
			if (builtinExamplesProgressDialog == null || builtinExamplesProgressDialog.IsDisposed)
			{
				return;
			}

			try
			{
				var ownerRect = this.RectangleToScreen(this.ClientRectangle);
				if (ownerRect.Width <= 0 || ownerRect.Height <= 0)
				{
					var owner = this.FindForm();
					if (owner != null && !owner.IsDisposed)
					{
						ownerRect = owner.Bounds;
					}
				}

				if (ownerRect.Width <= 0 || ownerRect.Height <= 0)
				{
					return;
				}

				var x = ownerRect.Left + (ownerRect.Width - builtinExamplesProgressDialog.Width) / 2;
				var y = ownerRect.Top + (ownerRect.Height - builtinExamplesProgressDialog.Height) / 2;
				builtinExamplesProgressDialog.Location = new Point(Math.Max(ownerRect.Left, x), Math.Max(ownerRect.Top, y));
			}
			catch
			{
			}
		}

		/// <summary>
		/// Passed to InstallBuiltinExamples as the progress callback and called from the background
		/// thread, so text updates are posted to the dialog's thread. The field is checked again
		/// inside, because the dialog may close before the post runs.
		/// </summary>
		private void UpdateBuiltinExamplesProgressMessage(string message)
		{
			try
			{
				if (builtinExamplesProgressDialog == null || builtinExamplesProgressDialog.IsDisposed)
				{
					return;
				}

				if (builtinExamplesProgressDialog.InvokeRequired)
				{
					builtinExamplesProgressDialog.BeginInvoke((MethodInvoker)(() =>
					{
						if (builtinExamplesProgressDialog != null && !builtinExamplesProgressDialog.IsDisposed)
						{
							builtinExamplesProgressDialog.SetMessage(message);
						}
					}));
				}
				else
				{
					builtinExamplesProgressDialog.SetMessage(message);
				}
			}
			catch
			{
			}
		}

		/// <summary>
		/// Called from the refresh task; the close is posted when the dialog needs marshalling and
		/// runs directly otherwise.
		/// </summary>
		private void CloseBuiltinExamplesProgressDialog()
		{
			try
			{
				if (builtinExamplesProgressDialog == null || builtinExamplesProgressDialog.IsDisposed)
				{
					return;
				}

				if (builtinExamplesProgressDialog.InvokeRequired)
				{
					builtinExamplesProgressDialog.BeginInvoke((MethodInvoker)(() =>
					{
						CloseBuiltinExamplesProgressDialogCore();
					}));
				}
				else
				{
					CloseBuiltinExamplesProgressDialogCore();
				}
			}
			catch
			{
			}
		}

		/// <summary>
		/// The field is cleared even if Close or Dispose throws, so the next show always builds a
		/// fresh dialog.
		/// </summary>
		private void CloseBuiltinExamplesProgressDialogCore()
		{
			if (builtinExamplesProgressDialog == null)
			{
				return;
			}

			try
			{
				builtinExamplesProgressDialog.Close();
				builtinExamplesProgressDialog.Dispose();
			}
			catch
			{
			}
			finally
			{
				builtinExamplesProgressDialog = null;
			}
		}

		/// <summary>
		/// The first paragraph is always included. The second depends on whether the cache was
		/// missing before the refresh, and the third is a connection hint for a WebException or
		/// otherwise the exception message. The box is posted to the UI thread when called off it;
		/// without a handle it is shown from the calling thread.
		/// </summary>
		private void ShowBuiltinExamplesFailureMessage(Exception ex, bool examplesMissing)
		{
			var message = "Visual Micro couldn't download the built-in Arduino examples.";
			if (examplesMissing)
			{
				message += Constants.vbCrLf + Constants.vbCrLf + "The IDE examples list will remain empty until the download succeeds.";
			}
			else
			{
				message += Constants.vbCrLf + Constants.vbCrLf + "Visual Micro will continue using the previously downloaded examples.";
			}

			if (ex is WebException)
			{
				message += Constants.vbCrLf + Constants.vbCrLf + "Please check your internet connection and try again.";
			}
			else if (ex != null && !string.IsNullOrWhiteSpace(ex.Message))
			{
				message += Constants.vbCrLf + Constants.vbCrLf + ex.Message;
			}

			MethodInvoker showAction = () =>
			{
				var owner = this.FindForm();
				if (owner != null && !owner.IsDisposed)
				{
					MessageBox.Show(owner, message, "Arduino Examples Update Failed", MessageBoxButtons.OK, MessageBoxIcon.Warning);
				}
				else
				{
					MessageBox.Show(message, "Arduino Examples Update Failed", MessageBoxButtons.OK, MessageBoxIcon.Warning);
				}
			};

			try
			{
				if (!this.IsDisposed && this.IsHandleCreated && this.InvokeRequired)
				{
					this.BeginInvoke(showAction);
				}
				else
				{
					showAction();
				}
			}
			catch
			{
			}
		}

		private static string GetBuiltinExamplesIdePath()
		{
			// A fixed, machine-wide location under common application data, shared by all users
			// and instances.
			return Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + "\\torveZa\\ArduinoIDE";
		}

		private static string GetBuiltinExamplesFolderPath()
		{
			return Path.Combine(GetBuiltinExamplesIdePath(), BuiltinExamplesSourceRelativePath);
		}

		/// <summary>
		/// A settings read error gives "", which callers treat as no stored tag or no check time.
		/// </summary>
		private static string GetStoredBuiltinExamplesValue(string key)
		{
			try
			{
				return Visual.Micro.Settings.Abstractions.Settings.Current.GetString(key, "");
			}
			catch
			{
				return "";
			}
		}

		private static void StoreBuiltinExamplesValue(string key, string value)
		{
			try
			{
				Visual.Micro.Settings.Abstractions.Settings.Current.SetString(key, value ?? "");
			}
			catch
			{
			}
		}

		/// <summary>
		/// Parses with the invariant culture and round-trip kind. A value written by
		/// StoreBuiltinExamplesUtcValue ends in Z and comes back as Utc unchanged, other parsed
		/// values are converted to UTC, and an empty or unreadable value gives MinValue.
		/// </summary>
		private static DateTime GetStoredBuiltinExamplesUtcValue(string key)
		{
			var storedValue = GetStoredBuiltinExamplesValue(key);
			DateTime parsedValue;
			if (DateTime.TryParse(storedValue, CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind, out parsedValue))
			{
				if (parsedValue.Kind == DateTimeKind.Utc)
				{
					return parsedValue;
				}

				return parsedValue.ToUniversalTime();
			}

			return DateTime.MinValue;
		}

		private static void StoreBuiltinExamplesUtcValue(string key, DateTime value)
		{
			// The "O" format writes an invariant round-trip string that
			// GetStoredBuiltinExamplesUtcValue reads back with its Kind.
			StoreBuiltinExamplesValue(key, value.ToUniversalTime().ToString("O", CultureInfo.InvariantCulture));
		}

		/// <summary>
		/// A recursive delete in which blank or missing paths and delete failures are ignored, so
		/// cleanup never replaces the exception being rethrown.
		/// </summary>
		private static void TryDeleteDirectory(string path)
		{
			if (string.IsNullOrWhiteSpace(path) || !Directory.Exists(path))
			{
				return;
			}

			try
			{
				Directory.Delete(path, true);
			}
			catch
			{
			}
		}

		/// <summary>
		/// Carries only the two values the refresh needs; either can be null when the JSON lacks
		/// that field.
		/// </summary>
		private sealed class GitHubReleaseInfo
		{
			public string TagName;
			public string ZipballUrl;
		}

		/// <summary>
		/// A borderless, non-topmost dialog with a marquee bar, since the install reports stages
		/// rather than a percentage.
		/// </summary>
		private sealed class BuiltinExamplesProgressDialog : Form
		{
			private readonly Panel contentPanel;
			private readonly Label titleLabel;
			private readonly Label messageLabel;
			private readonly ProgressBar progressBar;

			public BuiltinExamplesProgressDialog(Color backColor, Color foreColor)
			{
				Text = "Updating Arduino Examples";
				FormBorderStyle = FormBorderStyle.None;
				StartPosition = FormStartPosition.Manual;
				ShowInTaskbar = false;
				ControlBox = false;
				MaximizeBox = false;
				MinimizeBox = false;
				TopMost = false;
				ClientSize = new Size(422, 120);
				// The form is painted a darker shade, and the content panel is inset 1 pixel on
				// each side (420x118 inside a 422x120 client), leaving a 1-pixel dark frame around
				// the borderless window.
				BackColor = ControlPaint.Dark(backColor);
				ForeColor = foreColor;

				contentPanel = new Panel();
				contentPanel.Left = 1;
				contentPanel.Top = 1;
				contentPanel.Width = ClientSize.Width - 2;
				contentPanel.Height = ClientSize.Height - 2;
				contentPanel.Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;
				contentPanel.BackColor = backColor;

				titleLabel = new Label();
				titleLabel.AutoSize = false;
				titleLabel.Text = "Downloading the latest Arduino built-in examples";
				titleLabel.Left = 12;
				titleLabel.Top = 12;
				titleLabel.Width = 396;
				titleLabel.Height = 20;
				titleLabel.BackColor = backColor;
				titleLabel.ForeColor = foreColor;

				messageLabel = new Label();
				messageLabel.AutoSize = false;
				messageLabel.Left = 12;
				messageLabel.Top = 40;
				messageLabel.Width = 396;
				messageLabel.Height = 34;
				messageLabel.BackColor = backColor;
				messageLabel.ForeColor = foreColor;

				progressBar = new ProgressBar();
				progressBar.Left = 12;
				progressBar.Top = 84;
				progressBar.Width = 396;
				progressBar.Height = 18;
				progressBar.Style = ProgressBarStyle.Marquee;
				progressBar.MarqueeAnimationSpeed = 25;
				progressBar.BackColor = ControlPaint.Dark(backColor);
				progressBar.ForeColor = foreColor;

				contentPanel.Controls.Add(titleLabel);
				contentPanel.Controls.Add(messageLabel);
				contentPanel.Controls.Add(progressBar);
				Controls.Add(contentPanel);
			}

			public void SetMessage(string message)
			{
				messageLabel.Text = message ?? "";
			}

			public void ApplyTheme(Color backColor, Color foreColor)
			{
				// Repeats the constructor's colour scheme, so a reused dialog follows theme
				// changes.
				BackColor = ControlPaint.Dark(backColor);
				ForeColor = foreColor;
				contentPanel.BackColor = backColor;
				titleLabel.BackColor = backColor;
				titleLabel.ForeColor = foreColor;
				messageLabel.BackColor = backColor;
				messageLabel.ForeColor = foreColor;
				progressBar.BackColor = ControlPaint.Dark(backColor);
				progressBar.ForeColor = foreColor;
			}
		}

		private void listUI_NodeHover(object sender, TreeNodeMouseHoverEventArgs e)
		{
			// Hovering any node refreshes the info panel, whose content does not depend on the
			// node.
			showContributedInfoDetail(e.Node);
		}

		public void showContributedInfoDetail(TreeNode Node)
		{
			// no dependency on a node itself, this will always show the same static infos

			string _infoAsHtml = infoAsHtml();
			// call the parent method
			showContributedInfoDetail(_infoAsHtml);
		}

		/// <summary>
		/// Builds the HTML for the info panel: a summary of package and board counts, shown in red
		/// with setup advice when no packages are found, then a list of links. The install-from-zip
		/// command links appear only when packages exist; the folder links always do. Errors are
		/// swallowed at both levels, so partial HTML or "" can come back.
		/// </summary>
		public string infoAsHtml()
		{
			// info content for the context info node at the lower content side of the window
			var Detail = "";

			try
			{
				var textColour = "#000000";
				try
				{
					if (mcuApp.Packages.Count == 0)
					{
						textColour = "red";
						Detail += string.Format("<font color=\"{0}\">", textColour);
						// Only argument {1}, the board count, appears in this text.
						Detail = Detail + string.Format("<b>{1}</b> boards found. Please complete the setup and ensure you have specified a valid IDE location. If you have specified an optional sketchbook folder make sure it exists. Check you have configured the IDE location against the correct type of Ide (such as:- Arduino 1.6, Arduino 1.0.x etc.)", mcuApplication.Packages.Count, mcuApplication.runtimeBoardsList.BoardsList.Count) + Constants.vbCrLf;
						Detail += "</font>";
					}
					else
					{
						Detail = Detail + string.Format("<b>{0}</b> installed packages containing <b>{1}</b> boards and associated libraries", mcuApplication.Packages.Count, (mcuApplication.runtimeBoardsList.BoardsList.Count)) + Constants.vbCrLf;
						Detail += string.Format("<font color=\"{0}\">", textColour);
						Detail += string.Format(" for IDE Version <b>{0}</b>", mcuApp.getIdeVersionName());
						Detail += "</font>";
					}
				}
				catch
				{
				}
				Detail += "<ul style='margin-top: 3px;list-style-type: none;padding-left:10px;'>";
				if (mcuApp.Packages.Count > 0)
				{
					Detail += string.Format("<li><a title='Manually install a sketch library that is contained in a zip file. Click the rescan button after installing libraries to refresh this list and make them ready for code development use.' href=\"http://vm.cmd?c={0}\">Install a library from a zip</a></li>", "install-lib-from-zip");
					Detail += string.Format("<li><a title='Manually install new hardware that is contained in a zip file. The new hardware will appear in this list and on various menus after clicking rescan or restarting the IDE.' href=\"http://vm.cmd?c={0}\">Install new hardware from zip</a></li>", "install-hardware-from-zip");
				}
				Detail += string.Format("<li><a title='{0}' href=\"http://vm_run_url.cmd?c={0}\">View the sketchbook folder</a></li>",
					mcuApp.getSketchbookFolder().FullName);
				Detail += string.Format("<li><a title='{0}' href=\"http://vm_run_url.cmd?c={0}\">View the user libraries folder</a></li>",
					mcuApp.getSketchbookLibrariesFolder().FullName);
				Detail += string.Format("<li><a title='This folder will only exist if you have custom or downloaded hardware installed\r\n{0}' href=\"http://vm_run_url.cmd?c={0}\">View user hardware folder</a></li>",
					mcuApp.getSketchbookHardwarePath);
				Detail += string.Format("<li><a title='{0}' href=\"http://vm_run_url.cmd?c={0}\">View the current IDE folder</a></li>",
					mcuApp.IdePath);
				Detail += "</ul>";
			}
			catch
			{
			}
			return Detail;
		}
	}
}
