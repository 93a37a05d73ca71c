/*
 * Compiles each imported library of a sketch into object files or archives and adds them to the
 * shared objectFiles list used at link time. compileLibraries walks every library source folder
 * and picks the folder to build from. Older-layout libraries go through compileLibrary. Others go
 * through recursiveCompileLibrary, which calls compileLibFilesInFolder and then
 * compileLibraryFiles15; along the way this handles precompiled .a/.so archives, ldflags and
 * auto-precompile. compileLibraryFiles15 builds .S, then .c, then .cpp files, writing object_file
 * and source_file into boardPreferences before each command, so those keys and the process
 * environment variables are shared per-file state. ArchiveCompiledFiles and the path helpers
 * support this flow.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using Visual.Micro.Utils;
using IOPath = System.IO.Path;
using Renci.SshNet;
using System.Diagnostics.PerformanceData;

namespace Visual.Micro.TorneZaAPI
{
	public partial class SketchCompilerArduino : SketchCompiler, debug.MessageConsumer
	{

		/// <summary>
		/// Runs once per build over sketch.getImportedLibraries(). It stops early on an invalid
		/// build path, a missing library folder, an archive failure, or when StopOnError is set and
		/// an error was recorded. includePaths is passed through to the compile methods, and
		/// compileLibrary may extend it for a while.
		/// </summary>
		private void compileLibraries(List<string> includePaths)
		{
			DirectoryInfo buildPathFolder;

			var buildpath = sketch.boardPreferences.get("build.path");

			try
			{
				// The DirectoryInfo constructor throws for a null, empty or malformed path, and
				// the catch turns that into a compile error before any library is touched.
				buildPathFolder = new DirectoryInfo(buildpath);
			}
			catch
			{
				editor.PostCompilerMessage(("The library build path is no longer valid: " + buildpath));
				hasCompileError = true;
				return;
			}

			var libs = sketch.getImportedLibraries();
			if (verbose && libs.Count > 0)
				PostProgressStageMessage(("Building libraries ..."));

			showIDEBuildProgress("Compiling libraries", new object[] { primaryClassName });

			List<String> shared_libraries = null;
			if (this.boardPreferences.get("vm.runtime.compiler.shared_library_paths") != "")
			{
				shared_libraries = boardPreferences.get("vm.runtime.compiler.shared_library_paths").Split(';').ToList();
			}
			foreach (KeyValuePair<string, SketchLibrary> libPair in sketch.getImportedLibraries())
			{
				SketchLibrary library = libPair.Value;

				// Builds the "Using library" line, which is skipped for VM_DBG. The empty catch
				// keeps a library with odd metadata from stopping the build over a message.
				if (verbose)
				{
					try
					{
						if (library.getName() != "VM_DBG")
						{
							// An empty version prints as "0". maintainer wins over
							// AuthorForUISmall, and " by " is added only when one of them is set.
							// For example, with no maintainer and AuthorForUISmall "Ann", the line
							// ends "version 0 by Ann".
							var version = string.IsNullOrEmpty(library.version) ? "0" : library.version;
							var Path = (new Uri(library.folder.FullName)).AbsoluteUri.ToString();
							var author = "";
							if (!string.IsNullOrEmpty(library.maintainer))
							{
								author = library.maintainer;
							}
							else
							{
								author = library.AuthorForUISmall;
							}

							if (!string.IsNullOrEmpty(author))
							{
								author = " by " + author;
							}
							editor.PostCompilerMessage(string.Format("\r\nUsing library {0} version {1}{2} in folder \"{3}\"", library.getName(), version, author, library.getInstalledFolder() ?? library.folder));
						}
					}
					catch { }
				}

				// A null result means no folder matched the target architectures, so the lookup is
				// retried with a one-element "*" array to accept any architecture.
				List<DirectoryInfo> srcFolders = library.getSrcFolders(sketch.boardPreferences.TargetPlatform.architectures);

				if (srcFolders == null) //libraries that "" to all arch by default.
					srcFolders = library.getSrcFolders("*".Split(';'));

				foreach (DirectoryInfo libraryFolder in srcFolders)
				{
					// The folder actually compiled can differ from the library source folder. If
					// it is missing, the whole library pass is abandoned, not just this library.
					DirectoryInfo debuggerFolder = GetDebuggerFolderForLibrary(library, libraryFolder);
					if (!System.IO.Directory.Exists(debuggerFolder.FullName))
					{
						editor.PostCompilerMessage(("Invalid library path: " + debuggerFolder.FullName));
						SetHasCompileError();
						return;
					}

					// With temp builds on, folders under \_micro-api\libraries\ are compiled from
					// their copy inside the build folder: the sketch path prefix is swapped for
					// the build path. The match is case-insensitive through ToLower.
					if (boardPreferences.get("vm.build_use_temp") == "1")
					{
						if (debuggerFolder.FullName.ToLower().IndexOf(@"\_micro-api\libraries\") > -1)
						{
							string debuggerFolderFullName2 = debuggerFolder.FullName.Replace((editor.SketchPath), (buildPathFolder.FullName));
							debuggerFolder = new DirectoryInfo(debuggerFolderFullName2);
						}

						// For libraries listed in shared_library_paths (a case-insensitive
						// substring match), the root is cut back past a parent named "libraries".
						// Example: C:\A\libraries\Foo has parent C:\A\libraries, so libfolder is
						// C:\A and the folder compiled becomes <build>\libraries\Foo.
						if (AllowLibraryDebugging && !library.folder.FullName.Contains("VM_DBG"))
						{
							string lastBitOfPath = boardPreferences.get("vm.runtime.compiler.shared_library_paths").ToLower();
							if (lastBitOfPath.Contains(library.folder.FullName.ToLower()))
							{
								string libfolder = library.folder.Parent.FullName;
								if (library.folder.Parent.Name.ToLower() == "libraries")
								{
									libfolder = libfolder.Substring(0, libfolder.ToLower().LastIndexOf(@"\libraries"));
								}
								string buildPathLibFolder = library.folder.FullName.Replace(libfolder, buildPath);
								debuggerFolder = new DirectoryInfo(library.folder.FullName.Replace(libfolder, buildPathFolder.FullName));
							}

						}
					}

					if (library.isPre15Lib())
					{
						compileLibrary(buildPathFolder, debuggerFolder, includePaths, library);
					}
					else
					{
						// objectFiles is swapped for an empty list so that only this library's
						// objects collect in it. The previous list is put back at the end of this
						// branch, either with the archive alone or with all of these objects
						// appended.
						bool skipExistingLibraries = false;
						var objectFilesBeforeFind = objectFiles;
						objectFiles = new List<FileInfo>();
						var precompiledPath = "";
						var dotALib = "";
						var plat = boardPreferences.get("build.mcu");
						var path = "";
						var subFloatAbi = "";

						// Float flags choose a precompiled subfolder. "-mfloat-abi=hard
						// -mfpu=fpv4-sp-d16" gives subFloatAbi "hard" and path "fpv4-sp-d16", so
						// archives are looked for in <src>\<mcu>\fpv4-sp-d16-hard as well as
						// <src>\<mcu>.
						var floatFlags = boardPreferences.get("build.float_flags");
						//-mfloat-abi=<softfp|hard>
						if (floatFlags != "")
						{
							var FlagsArray = floatFlags.Split(' ');
							foreach (var item in FlagsArray)
							{
								if (item.StartsWith("-mfloat-abi="))
								{
									subFloatAbi = item.Replace("-mfloat-abi=", "");
								}
								if (item.StartsWith("-mfpu="))
								{
									path = item.Replace("-mfpu=", "");
								}
							}
						}

						// Only files named lib*.a or lib*.so that sit directly in one of the two
						// folders are taken. Each match joins objectFiles, and dotALib keeps the
						// last one. When a match is in the fpu subfolder, precompiledPath moves
						// there so the -L flag below points at it. Errors here are swallowed.
						if (library.precompiled)
						{
							try
							{
								precompiledPath = Path.Combine(library.srcFolder.FullName, plat);
								if (Directory.Exists(precompiledPath))
								{
									DirectoryInfo d = new DirectoryInfo(precompiledPath);

									FileInfo[] Files = d.GetFiles("*", SearchOption.AllDirectories); //"*.*" Get all files
									foreach (FileInfo file in Files)
									{
										if ((file.Extension.ToLower() == ".a" || file.Extension.ToLower() == ".so") && (file.DirectoryName == Path.Combine(precompiledPath) || file.DirectoryName == Path.Combine(precompiledPath, path + "-" + subFloatAbi)) && file.Name.ToLower().StartsWith("lib"))
										{
											objectFiles.Add(file);
											dotALib = file.FullName;
											if (file.DirectoryName != precompiledPath)
											{
												precompiledPath = file.DirectoryName;
											}
											if (verbose)
												editor.PostBuilderMessage($"  Using pre-compiled library archive: {dotALib}");
										}
									}
								}
							}
							catch { }
						}

						// Flags add up across libraries in compiler.libraries.ldflags. Example:
						// precompiledPath C:\L\src\cortex-m4 and ldflags "-lfoo" append `
						// -L"C:\L\src\cortex-m4" -lfoo `.
						if (!string.IsNullOrEmpty(library.ldflags))
						{
							string ldflags = boardPreferences.get("compiler.libraries.ldflags");
							if (library.precompiled && !string.IsNullOrEmpty(precompiledPath))
							{
								ldflags += " -L\"" + precompiledPath + "\" " + library.ldflags + " ";
							}
							else
							{
								ldflags += " " + library.ldflags + " ";
							}
							if (verbose)
								editor.PostBuilderMessage("\tLibrary " + library.name + ": ldflags=" + library.ldflags);
							boardPreferences.put("compiler.libraries.ldflags", ldflags);
						}

						// Unless the library is fully precompiled, its sources are compiled.
						// isRoot is true so that a root "src" folder maps to the library's name,
						// and NoExec is false so commands really run.
						if (!library.precompiled_full)
						{
							recursiveCompileLibrary(buildPathFolder, debuggerFolder, includePaths, skipExistingLibraries, true, library);

							//auto precompile
							if (library.autoprecompile)
							{
								// The archive is built from this library's objects now, so the
								// lookup below finds this build's archive.
								var autoArchiveFolder = Path.Combine(buildPathFolder.FullName, library.name);
								// The archive is built only when no error is pending, an ar recipe
								// exists, and the library's output folder <build>\<name> was
								// created by the compile above.
								if (!hasCompileError && boardPreferences.get("recipe.ar.pattern") != "" && Directory.Exists(autoArchiveFolder))
								{
									ArchiveCompiledFiles(autoArchiveFolder, library.name + ".a", objectFiles, boardPreferences, verbose);
									if (hasCompileError) return; //ArchiveCompiledFiles generates console errors.
								}
								var archivePath = string.Empty;
								// If both files exist, the .so check runs second and so takes
								// precedence.
								if (File.Exists(Path.Combine(buildPathFolder.FullName, library.name, library.name + ".a"))) archivePath = Path.Combine(buildPathFolder.FullName, library.name, library.name + ".a");
								if (File.Exists(Path.Combine(buildPathFolder.FullName, library.name, library.name + ".so"))) archivePath = Path.Combine(buildPathFolder.FullName, library.name, library.name + ".so");

								if (archivePath != "")
								{
									string FolderPath;
									// The destination mirrors the lookup layout used for
									// precompiled archives, and the copied name gets a "lib"
									// prefix so that lookup's lib* filter matches it on a later
									// build. File.Copy does not overwrite, so an existing archive
									// ends up in the error message branch.
									if (path != "" && subFloatAbi != "")
									{
										FolderPath = Path.Combine(library.srcFolder.FullName, plat, path + "-" + subFloatAbi);
									}
									else
									{
										FolderPath = Path.Combine(library.srcFolder.FullName, plat);
									}
									if (!Directory.Exists(FolderPath))
									{
										Directory.CreateDirectory(FolderPath);
									}

									bool archiveCopied = false;
									try
									{
										FileInfo archiveFile = new FileInfo(archivePath);
										File.Copy(archivePath, Path.Combine(FolderPath, "lib" + archiveFile.Name));
										archiveCopied = true;

										editor.PostBuilderMessage("\tAuto-Precompile " + library.name + ": Copying Archive to  " + Path.Combine(FolderPath, "lib" + library.name + ".a"));
									}
									catch (Exception e)
									{
										editor.PostBuilderMessage("\tAuto-Precompile " + library.name + ": Error Copying Archive to  " + Path.Combine(FolderPath, "lib" + library.name + ".a"));
									}

									// After the archive is copied, the library is marked fully
									// precompiled and linked with -l<name>, and library.properties
									// is rewritten. Later builds then take the archive path and
									// skip compiling.
									if (archiveCopied)
									{
										library.dot_a_linkage = "";
										library.precompiled = true;
										library.precompiled_full = true;
										// Both branches set ldflags to "-l<name>", for example
										// "-lFoo" for a library named Foo.
										if (library.ldflags == "" && library.ldflags != "-l" + library.name) library.ldflags = "-l" + library.name; else library.ldflags = "-l" + library.name;

										try
										{
											// The updated flags are saved into library.properties
											// so they persist beyond this build; a write failure
											// is only reported.
											File.WriteAllText(Path.Combine(library.folder.FullName, "library.properties"), library.getLibraryPropertiesAsFileContent());

											editor.PostBuilderMessage("\tAuto-Precompile " + library.name + ": Updated " + Path.Combine(library.folder.FullName, "library.properties"));
										}
										catch (Exception e)
										{
											editor.PostBuilderMessage("\tAuto-Precompile " + library.name + ": Error Updating " + Path.Combine(library.folder.FullName, "library.properties"));
										}
									}
								}
							}
						}
						else
						{
							// Fully precompiled: nothing is compiled, and objectFiles holds only
							// the archives found by the lookup above.
							if (verbose)
								PostProgressStageMessage(string.Format("  Using Pre-compiled library archive: {0}", dotALib));
						}


						// With .a linkage, this library's objects are replaced by one archive at
						// <build>\<parent of compiled folder>\<name>.a. It is deleted and rebuilt
						// if any object is newer than it, and otherwise reused.
						if (library.DotALinkage && boardPreferences.get("recipe.ar.pattern") != "")
						{
							var dot_a = Path.Combine(buildPathFolder.FullName + "\\" + debuggerFolder.Parent.Name, library.getName() + ".a");
							if (File.Exists(dot_a))
							{
								var dotAFileInfo = new FileInfo(dot_a);
								foreach (var objectFileInfo in objectFiles)
								{
									if (objectFileInfo.LastWriteTime > dotAFileInfo.LastWriteTime)
									{
										File.Delete(dotAFileInfo.FullName);
										dotAFileInfo = null;
										break;
									}
								}
							}
							if (!File.Exists(dot_a))
							{
								dot_a = ArchiveCompiledFiles(buildPathFolder.FullName + "\\" + debuggerFolder.Parent.Name, library.getName() + ".a", objectFiles, boardPreferences, verbose);
								if (hasCompileError) return; //ArchiveCompiledFiles generates console errors.
							}
							else
							{
								if (verbose)
									PostProgressStageMessage(string.Format("  Using previously compiled library archive: {0}", dot_a));
							}
							objectFiles = objectFilesBeforeFind;
							objectFiles.Add(new FileInfo(dot_a));
						}
						else
						{
							// Without an archive, the individual objects are appended to the list
							// saved earlier, and that list becomes objectFiles again.
							objectFilesBeforeFind.AddRange(objectFiles);
							objectFiles = objectFilesBeforeFind;
						}
					}


					if (StopOnError && hasCompileError)
						return;
				}
			}

			// Extra .a files in the sketch's "libs" folder are appended for linking. Files whose
			// names start with "." are skipped, and any error here is ignored.
			try
			{
				var path = Path.Combine(sketch.primaryFile.DirectoryName, "libs");
				if (Directory.Exists(path))
				{
					var files = Directory.GetFiles(path, "*.a");
					if (verbose)
					{
						editor.PostBuilderMessage(string.Format("\r\nUsing {0} libs (.a) from {1}", files.Length, path));
					}

					foreach (var file in files)
					{
						var finf = new FileInfo(file);

						if (finf.Name.StartsWith(".")) //mac stray files
							continue;

						objectFiles.Add(finf);
						if (verbose)
						{
							editor.PostBuilderMessage(string.Format("\tUsing {0}", (finf.Name)));
						}
					}
				}
			}
			catch { }
		}




		/// <summary>
		/// Deletes any old archive and then runs recipe.ar.pattern once per object, setting
		/// archive_file, archive_file_path and object_file on the passed map each time. Any
		/// captured output counts as failure and stops the loop. It returns the path even on
		/// failure, so callers check hasCompileError right after.
		/// </summary>
		private String ArchiveCompiledFiles(string buildPath, string archiveFile, List<FileInfo> objectFiles, MCUPreferencesMap properties, bool verbose)
		{
			String archiveFilePath = IOPath.Combine(buildPath, archiveFile);

			/* Delete the archive file if it already exists, otherwise the new object files will be appended to it */
			if (File.Exists(archiveFilePath))
				File.Delete(archiveFilePath);

			try
			{
				foreach (FileInfo objectFileInfo in objectFiles)
				{
					properties["archive_file"] = archiveFilePath;
					properties["archive_file_path"] = archiveFilePath;
					properties["object_file"] = objectFileInfo.FullName;
					string errors = this.CompileRecipeCaptureOutput("recipe.ar.pattern", objectFileInfo, properties, new List<String>());
					if (!string.IsNullOrEmpty(errors))
						throw new Exception("Unable to archive compiled files \r\n" + errors);
				} // for each file
			} // try
			catch (Exception exception)
			{
				hasCompileError = true;
				editor.PostCompilerMessage(("Unable to archive compiled files \r\n" + exception.Message));
			} // catch
			return archiveFilePath;
		} // archiveCompiledFiles



		/// <summary>
		/// Overload for non-root folders; it forwards isRoot as false.
		/// </summary>
		private void recursiveCompileLibrary(DirectoryInfo outputPath, DirectoryInfo libraryFolder, List<string> includePaths, bool NoExec, SketchLibrary library)
		{
			recursiveCompileLibrary(outputPath, libraryFolder, includePaths, NoExec, false, library);
		}


		/// <summary>
		/// Compiles a folder depth-first: first its own files, then each subfolder, whose output
		/// sits under this folder's output path. It returns as soon as SketchBase.IsBuilding turns
		/// false.
		/// </summary>
		private void recursiveCompileLibrary(DirectoryInfo outputPath, DirectoryInfo libraryFolder, List<string> includePaths, bool NoExec, bool isRoot, SketchLibrary library)
		{
			editor.RefreshDisplay();

			DirectoryInfo libOutputPath = compileLibFilesInFolder(outputPath, libraryFolder, includePaths, NoExec, isRoot, library);

			if (!SketchBase.IsBuilding)
				return;

			foreach (DirectoryInfo subFolder in libraryFolder.GetDirectories())
			{
				recursiveCompileLibrary(libOutputPath, subFolder, includePaths, NoExec, false, library);
				if (!SketchBase.IsBuilding)
					return;
			}
		}


		/// <summary>
		/// The output folder is outputPath\&lt;folder name&gt;, except at the library root, where a
		/// folder named "src" takes its parent's name. For example, Foo\src compiles into
		/// &lt;out&gt;\Foo. recurse is false here because the caller handles subfolders.
		/// </summary>
		private DirectoryInfo compileLibFilesInFolder(DirectoryInfo outputPath, DirectoryInfo libraryFolder, List<string> includePaths, bool NoExec, bool isLibRoot, SketchLibrary library)
		{
			if (!Directory.Exists(libraryFolder.FullName))
			{
				editor.PostStatusNotificationMessage(("Library folder does not exist: " + libraryFolder.FullName));
				SetHasCompileError();
				return null;
			}

			// creates appropriate output folder
			DirectoryInfo libOutputPath = new DirectoryInfo(outputPath.FullName + @"\" + libraryFolder.Name);
			if (isLibRoot)
				if (libOutputPath.Name.ToLower() == "src")
					libOutputPath = new DirectoryInfo(outputPath.FullName + @"\" + libraryFolder.Parent.Name);

			createFolder(libOutputPath);

			objectFiles.AddRange(compileLibraryFiles15(libOutputPath.FullName, libraryFolder, false, includePaths, NoExec, skipIfLibraryFileExistsInProj, library));

			return libOutputPath;
		}


		/// <summary>
		/// Older layout: the library root plus an optional "utility" subfolder, which is added to
		/// includePaths and the "includes" flag only while its files compile. Both are restored
		/// afterwards by dropping the last include path, which is the one added here.
		/// </summary>
		void compileLibrary(DirectoryInfo outputPath, DirectoryInfo libraryFolder, List<string> includePaths, SketchLibrary library)
		{
			DirectoryInfo libOutputPath = new DirectoryInfo(outputPath + @"\" + libraryFolder.Name);
			if (!libOutputPath.Exists)
				createFolder(libOutputPath);

			DirectoryInfo utilityFolder = new DirectoryInfo(libraryFolder.FullName + @"\utility");

			string sketchIncludePaths = System.Environment.GetEnvironmentVariable("SKETCH_INCLUDE_PATHS");
			string includes = boardPreferences.get("includes");

			if (utilityFolder.Exists)
			{
				includePaths.Add(utilityFolder.FullName);
				boardPreferences.put("includes", includes + " -I\"" + utilityFolder.FullName + "\"");
			}

			bool skipExistingLibraries = false;
			// When timestamps are not compared per file, a library whose file-time list is
			// unchanged is compiled with NoExec, so its objects are still listed but not rebuilt.
			// VM_DBG folders are always rebuilt.
			if (!CompileIfSourceIsNewerThanObjectFile)
			{
				bool libraryChanged = false;
				libraryChanged = CreateFileTimeListXml("Lib", libraryFolder, libOutputPath.FullName);
				if (!libraryChanged)
				{
					if (SkipExistingLibraries && libraryFolder.Name.IndexOf("VM_DBG") == -1)
					{
						skipExistingLibraries = true;
					}
				}
			}

			if (!System.IO.Directory.Exists(libraryFolder.FullName))
			{
				editor.PostStatusNotificationMessage(("Library path not found: " + libraryFolder.FullName));
				SetHasCompileError();
				return;
			}

			objectFiles.AddRange(compileLibraryFiles15(libOutputPath.FullName, libraryFolder, false, includePaths, skipExistingLibraries, skipIfLibraryFileExistsInProj, library));
			if (!SketchBase.IsBuilding)
				return;

			if (utilityFolder.Exists)
			{
				libOutputPath = new DirectoryInfo(libOutputPath.FullName + @"\utility");
				if (!libOutputPath.Exists)
					createFolder(libOutputPath);

				objectFiles.AddRange(compileLibraryFiles15(libOutputPath.FullName, utilityFolder, false, includePaths, skipExistingLibraries, skipIfLibraryFileExistsInProj, library));
				if (!SketchBase.IsBuilding)
					return;

				includePaths.RemoveAt(includePaths.Count - 1);
				boardPreferences.put("includes", includes);
			}
		}

		/// <summary>
		/// Returns the object path expected for every source it accepts, including skipped and
		/// NoExec files, so archiving and linking see all of them. Files starting with "." and, if
		/// asked, names already in the project are left out. Assembly files are skipped when
		/// recipe.s.o.pattern exists but is empty. In parallel mode, each compile runs as a task,
		/// and all tasks are awaited before returning.
		/// </summary>
		List<FileInfo> compileLibraryFiles15(string outputPath, DirectoryInfo sourcePath, bool recurse, List<string> includePaths, bool NoExec, bool skipIfEXistsInProj, SketchLibrary library, bool parallelBuild = false)
		{
			if (!System.IO.Directory.Exists(sourcePath.FullName))
			{
				editor.PostStatusNotificationMessage(("Compiler files in folder: Path does not exist: " + sourcePath.FullName));
				SetHasCompileError();
				return null;
			}

			bool parallelCompile = editor.ParallelBuild;

			List<Task> taskList = new List<Task>();

			FileInfo[] sFileInfos = findFilesInFolder(sourcePath, "S", recurse);
			FileInfo[] cFileInfos = findFilesInFolder(sourcePath, "c", recurse);
			FileInfo[] cppFileInfos = findFilesInFolder(sourcePath, "cpp", recurse);

			List<FileInfo> result = new List<FileInfo>();

			string objectFile;
			bool OSisLinux = false;
			char cr;

			if (!boardPreferences.ContainsKey("recipe.s.o.pattern") || !string.IsNullOrEmpty(boardPreferences.get("recipe.s.o.pattern")))
			{
				foreach (FileInfo sFileInfo in sFileInfos)
				{
					if (parallelCompile)
						editor.RefreshDisplay();

					if (!SketchBase.IsBuilding)
						return result;

					if (sFileInfo.Name.StartsWith(".")) //mac stray files
						continue;

					if (skipIfEXistsInProj)
					{
						if (sketch.IsFileNameInCurrentProject(sFileInfo.Name))
							continue;
					}

					// These process-wide variables are available to recipe commands and hold the
					// values of the most recent file.
					System.Environment.SetEnvironmentVariable("SOURCE_FILE", Path.GetFileNameWithoutExtension(sFileInfo.Name), EnvironmentVariableTarget.Process);
					System.Environment.SetEnvironmentVariable("SOURCE_FILE_W_EXT", sFileInfo.Name, EnvironmentVariableTarget.Process);
					System.Environment.SetEnvironmentVariable("SOURCE_BUILD_PATH", buildPath, EnvironmentVariableTarget.Process);

					cr = IOPath.DirectorySeparatorChar;
					// The object name keeps the source extension: foo.S becomes
					// <outputPath>\foo.S.o.
					objectFile = outputPath + cr + sFileInfo.Name + ".o";

					if (OSisLinux)
					{
						objectFile = sFileInfo.FullName + ".o";
					}
					// The command builder reads object_file and source_file from boardPreferences,
					// so they must be set before getCommandCompilerS. The serial call also reads
					// object_file back.
					boardPreferences.put("object_file", objectFile);
					boardPreferences.put("source_file", sFileInfo.FullName);

					result.Add(new FileInfo(objectFile));

					if (!NoExec)
					{
						FileRealCompileCount++;

						{
							List<string> cmd = getCommandCompilerS(avrBasePath, includePaths, sFileInfo.FullName, objectFile, sketch.boardPreferences);

							// The values are copied into per-iteration locals because objectFile
							// is declared outside the loop, and a lambda capturing it would see a
							// later file's path.
							if (parallelCompile)
							{
								string asyncWorkDir = Path.GetDirectoryName(sFileInfo.FullName);
								string asyncSourceFile = sFileInfo.FullName;
								string asyncObjectFile = objectFile;
								var t = Task.Factory.StartNew(() => execAsynchronously(cmd, asyncWorkDir, asyncSourceFile, asyncObjectFile, true));
								taskList.Add(t);
							}
							else
							{
								execAsynchronously(cmd, Path.GetDirectoryName(sFileInfo.FullName), sFileInfo.FullName, boardPreferences.get("object_file"), true);
							}
						}
					}
				}
			}

			foreach (FileInfo cFileInfo in cFileInfos)
			{
				if (!SketchBase.IsBuilding)
					return result;

				if (cFileInfo.Name.StartsWith(".")) //mac stray files
					continue;

				if (skipIfEXistsInProj)
				{
					if (sketch.IsFileNameInCurrentProject(cFileInfo.Name))
						continue;
				}

				// vm_mem_check.c in a vm_dbg folder is compiled only when free-memory reporting is
				// included.
				if (cFileInfo.Directory.Name.ToLower() == "vm_dbg")
					if (cFileInfo.Name.ToLower() == "vm_mem_check.c")
						if (!this.ps.IncludesFreeMemoryReports())
							continue;

				System.Environment.SetEnvironmentVariable("SOURCE_FILE", Path.GetFileNameWithoutExtension(cFileInfo.Name), EnvironmentVariableTarget.Process);
				System.Environment.SetEnvironmentVariable("SOURCE_FILE_W_EXT", cFileInfo.Name, EnvironmentVariableTarget.Process);
				System.Environment.SetEnvironmentVariable("SOURCE_BUILD_PATH", buildPath, EnvironmentVariableTarget.Process);

				cr = IOPath.DirectorySeparatorChar;

				string cObjectFile = outputPath + cr + cFileInfo.Name + ".o";
				string cDependFile = outputPath + cr + cFileInfo.Name + ".d";

				if (OSisLinux)
				{
					cObjectFile = cFileInfo.FullName + ".o";
					cDependFile = cFileInfo.FullName + ".d";
				}

				FileInfo cObjectFileInfo = new FileInfo(cObjectFile);
				FileInfo cDependFileInfo = new FileInfo(cDependFile);

				boardPreferences.put("object_file", cObjectFile);
				boardPreferences.put("source_file", cFileInfo.FullName);

				result.Add(new FileInfo(cObjectFile));

				// Up-to-date objects are skipped only when SkipExistingCore, SkipExistingLibraries
				// and CompileIfSourceIsNewerThanObjectFile are all on and NoExec is off.
				if (SkipExistingCore && SkipExistingLibraries)
				{
					if (CompileIfSourceIsNewerThanObjectFile)
					{
						if (!NoExec)
						{
							string srcFilePath = boardPreferences.get("source_file");
							// For the generated sketch .cpp, when the .ino is unchanged and the
							// build cache is used, the check compares against the last
							// preprocessed file instead.
							if (InoCodeIsSameAsLastBuild)
							{
								if (boardPreferences.get("vm.build.sketch.cpp-file") == srcFilePath)
									if (boardPreferences.getBool("vm.build.sketch.cpp-use-build-cache"))
										//avoid the issue of the disk file being fixed partway through the previous build, when .ino says use the cache.
										srcFilePath = boardPreferences.get("vm.preproc.sketch.cpp-file.last");
							}

							// The .d path comes from trimming trailing '.' and 'o' characters:
							// "x\foo.c.o" becomes "x\foo.c" and then "x\foo.c.d".
							if (isAlreadyCompiled(srcFilePath, boardPreferences.get("object_file"), boardPreferences.get("object_file").TrimEnd(new char[] { '.', 'o' }) + ".d"))
							{
								bool searchLibFiles = true;
								// lib-in-lib "none" turns off the deep search. "top-level" keeps
								// it only for files directly in a newer-layout library's src
								// folder, and any other value keeps it. Then continue skips the
								// compile.
								switch (boardPreferences.get("vm.preproc.lib-search.lib-in-lib"))
								{
									case "none":
										searchLibFiles = false;
										break;
									case "top-level":
										if (!library.isPre15Lib())
										{
											DirectoryInfo srcFolder = library.getSrcFolder();
											string path = Path.GetDirectoryName(srcFilePath);
											if (path != srcFolder.FullName)
												searchLibFiles = false;
										}
										break;
								}
								if (searchLibFiles)
								{
									deepSearchRegExOfAllRelatedDotDFilesCreate(cFileInfo.FullName, boardPreferences.get("object_file"));
								}
								continue;
							}
						}
					}
				}

				if (!NoExec)
				{
					FileRealCompileCount++;
					List<string> cmd = getCommandCompilerC(avrBasePath, includePaths, cFileInfo.FullName, cObjectFile, sketch.boardPreferences);

					// The same lib-in-lib rule decides whether execAsynchronously skips creating
					// the deep-search data after compiling.
					bool skipDeepSearchPreProcCreation = false;
					switch (boardPreferences.get("vm.preproc.lib-search.lib-in-lib"))
					{
						case "none":
							skipDeepSearchPreProcCreation = true;
							break;
						case "top-level":
							if (!library.isPre15Lib())
							{
								DirectoryInfo srcFolder = library.getSrcFolder();
								string path = Path.GetDirectoryName(cFileInfo.FullName);
								if (path != srcFolder.FullName)
									skipDeepSearchPreProcCreation = true;
							}
							break;
					}
					if (parallelCompile)
					{
						string asyncWorkDir = Path.GetDirectoryName(cFileInfo.FullName);
						string asyncSourceFile = cFileInfo.FullName;
						string asyncObjectFile = cObjectFile;
						var t = Task.Factory.StartNew(() => execAsynchronously(cmd, asyncWorkDir, asyncSourceFile, asyncObjectFile, skipDeepSearchPreProcCreation));
						taskList.Add(t);
					}
					else
					{
						execAsynchronously(cmd, Path.GetDirectoryName(cFileInfo.FullName), cFileInfo.FullName, boardPreferences.get("object_file"), skipDeepSearchPreProcCreation);
					}
				}
			}

			// Same flow as the .c loop, without the vm_mem_check.c filter.
			foreach (FileInfo cppFileInfo in cppFileInfos)
			{
				if (!SketchBase.IsBuilding)
					return result;

				if (cppFileInfo.Name.StartsWith(".")) //mac stray files
					continue;

				if (skipIfEXistsInProj)
				{
					if (sketch.IsFileNameInCurrentProject(cppFileInfo.Name))
						continue;
				}

				System.Environment.SetEnvironmentVariable("SOURCE_FILE", Path.GetFileNameWithoutExtension(cppFileInfo.Name), EnvironmentVariableTarget.Process);
				System.Environment.SetEnvironmentVariable("SOURCE_FILE_W_EXT", cppFileInfo.Name, EnvironmentVariableTarget.Process);
				System.Environment.SetEnvironmentVariable("SOURCE_BUILD_PATH", buildPath, EnvironmentVariableTarget.Process);

				cr = IOPath.DirectorySeparatorChar;

				string cppObjectFile = outputPath + cr + cppFileInfo.Name + ".o";
				string cppDependFile = outputPath + cr + cppFileInfo.Name + ".d";

				if (OSisLinux)
				{
					cppObjectFile = cppFileInfo.FullName + ".o";
					cppDependFile = cppFileInfo.FullName + ".d";
				}

				FileInfo cppObjectFileInfo = new FileInfo(cppObjectFile);
				FileInfo cppDependFileInfo = new FileInfo(cppDependFile);

				boardPreferences.put("object_file", cppObjectFile);
				boardPreferences.put("source_file", cppFileInfo.FullName);

				result.Add(new FileInfo(cppObjectFile));

				if (SkipExistingCore && SkipExistingLibraries)
				{
					if (CompileIfSourceIsNewerThanObjectFile)
					{
						if (!NoExec)
						{
							string srcFilePath = boardPreferences.get("source_file");
							if (InoCodeIsSameAsLastBuild)
							{
								if (boardPreferences.get("vm.build.sketch.cpp-file") == srcFilePath)
									if (boardPreferences.getBool("vm.build.sketch.cpp-use-build-cache"))
										//avoid the issue of the disk file being fixed partway through the previous build, when .ino says use the cache.
										srcFilePath = boardPreferences.get("vm.preproc.sketch.cpp-file.last");
							}

							if (isAlreadyCompiled(srcFilePath, boardPreferences.get("object_file"), boardPreferences.get("object_file").TrimEnd(new char[] { '.', 'o' }) + ".d"))
							{
								bool searchLibFiles = true;
								switch (boardPreferences.get("vm.preproc.lib-search.lib-in-lib"))
								{
									case "none":
										searchLibFiles = false;
										break;
									case "top-level":
										if (!library.isPre15Lib())
										{
											DirectoryInfo srcFolder = library.getSrcFolder();
											string path = Path.GetDirectoryName(srcFilePath);
											if (path != srcFolder.FullName)
												searchLibFiles = false;
										}
										break;
								}
								if (searchLibFiles)
								{
									deepSearchRegExOfAllRelatedDotDFilesCreate(cppFileInfo.FullName, boardPreferences.get("object_file"));
								}
								continue;
							}
						}
					}
				}

				if (!NoExec)
				{
					FileRealCompileCount++;

					List<string> cmd = getCommandCompilerCPP(avrBasePath, includePaths, cppFileInfo.FullName, cppObjectFile, sketch.boardPreferences);

					bool skipDeepSearchPreProcCreation = false;
					switch (boardPreferences.get("vm.preproc.lib-search.lib-in-lib"))
					{
						case "none":
							skipDeepSearchPreProcCreation = true;
							break;
						case "top-level":
							if (!library.isPre15Lib())
							{
								DirectoryInfo srcFolder = library.getSrcFolder();
								string path = Path.GetDirectoryName(cppFileInfo.FullName);
								if (path != srcFolder.FullName)
									skipDeepSearchPreProcCreation = true;
							}
							break;
					}
					if (parallelCompile)
					{
						string asyncWorkDir = Path.GetDirectoryName(cppFileInfo.FullName);
						string asyncSourceFile = cppFileInfo.FullName;
						string asyncObjectFile = cppObjectFile;
						var t = Task.Factory.StartNew(() => execAsynchronously(cmd, asyncWorkDir, asyncSourceFile, asyncObjectFile, skipDeepSearchPreProcCreation));
						taskList.Add(t);
					}
					else
					{
						execAsynchronously(cmd, Path.GetDirectoryName(cppFileInfo.FullName), cppFileInfo.FullName, boardPreferences.get("object_file"), skipDeepSearchPreProcCreation);
					}
				}
			}

			// All tasks must finish before returning, so every listed object exists before
			// archiving or linking.
			if (parallelCompile && taskList.Count > 0)
			{
				Task.WaitAll(taskList.ToArray());
				editor.RefreshDisplay();
			}

			// the list needed when creating an archive
			return result;
		}


		/// <summary>
		/// Edits cmd in place and returns it. Nothing changes if workDir is empty or the joined
		/// command is shorter than vm.build.compile-relative-paths-at-max-chars, where 0 means
		/// 32000.
		/// </summary>
		public List<string> ShortenIncludePathsToRelative(List<string> cmd, string workDir)
		{

			if (String.IsNullOrEmpty(workDir))
				return cmd;

			// Arguments hold doubled backslashes by default, so replacements use "\\\\". The
			// single-backslash setting collapses every argument first and then matches with single
			// backslashes.
			string slashreplace = "\\\\";
			int cmdlength = boardPreferences.getInt("vm.build.compile-relative-paths-at-max-chars");
			if (cmdlength == 0)
				cmdlength = 32000;
			string cmdline = string.Join(" ", cmd.ToArray());
			if (cmdline.Length < cmdlength)
			{
				return cmd;
			}

			if (boardPreferences.get("vm.settings.use-single-backslashes") == "true")
			{
				slashreplace = "\\";
				for (int x = 0; x < cmd.Count; x++)
				{
					cmd[x] = cmd[x].Replace("\\\\", "\\");
				}
			}

			if (String.IsNullOrEmpty(workDir))
				return cmd;

			if (boardPreferences.get("vm.settings.shorten-include-paths") == "false")
				return cmd;

			// Starts at 1 so the compiler path in cmd[0] is never rewritten.
			int i = 1;
			while (i < cmd.Count)
			{
				try
				{
					if (cmd[i].StartsWith("-I") || cmd[i].StartsWith("\"-I"))
					{
						// The include path is normalized: "-I" removed, quotes trimmed, doubled
						// backslashes collapsed.
						string includePath = cmd[i].Replace("-I", "").Trim(new char[] { '\"' }).Replace("\\\\", "\\");
						FileInfo compilerFile = new FileInfo(cmd[0].Trim(new char[] { '\"' }));
						string relative = VmPathHelper.MakeRelativePath(workDir + "\\", includePath);
						// The path is replaced only when the relative form is shorter. For
						// example, a relative result "lib\inc" becomes ".\lib\inc". A failure on
						// one argument leaves it unchanged.
						if (relative.Length < includePath.Length && !string.IsNullOrEmpty(relative))
						{
							relative = ".\\" + relative;
							cmd[i] = cmd[i].Replace(includePath.Replace("\\", slashreplace), relative.Replace("\\", slashreplace));
						}
					}
				}
				catch (Exception) { }
				i++;
			}
			return cmd;
		}


		/// <summary>
		/// Probes support by writing a file under a 240-character folder in the temp directory. It
		/// returns 1 if the write and delete succeed and 0 on any exception.
		/// </summary>
		public int LongPathsEnabledNoRegistry()
        {
			// Create a folder path that's 240 characters long
			string basePath = Path.Combine(Path.GetTempPath(), "LongPathTest");
			string longFolderName = new string('A', 240);
			string fullPath = Path.Combine(basePath, longFolderName, "test.txt");

			try
			{
				Directory.CreateDirectory(Path.GetDirectoryName(fullPath));
				File.WriteAllText(fullPath, "Long path test");
				File.Delete(fullPath); // Cleanup after test
				return 1;
			}
			catch (PathTooLongException)
			{
				return 0;
			}
			catch (Exception)
			{
				return 0;
			}
		}




	}
}
