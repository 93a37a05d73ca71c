/*
 * Turns board recipe patterns into compiler command lines, runs them, and keeps a disk cache of
 * the preprocessor-style output keyed by an MD5 hash. CompileRecipeCaptureError works out where a
 * source's object file belongs and stores "object_file" and "source_file" in the board preferences
 * before building the command. It then normalises -D quoting and hashes the command together with
 * the file's includes and defines; it either returns the cached text or runs the tool and saves
 * what it printed. compileFiles walks assembler, C and C++ sources in that order, skips objects
 * judged up to date, and runs each compile inline or as a task. Every file overwrites the same
 * preference keys and process environment variables, and the loops share FileRealCompileCount,
 * hasCompileError and SketchBase.IsBuilding.
 */
using System;
using System.Collections.Concurrent;
using System.Diagnostics;
using System.Windows.Forms;
using System.IO;
using System.Threading.Tasks;
using Visual.Micro.TorneZaAPI;
using System.Collections.Generic;
using System.Management;
using Process = System.Diagnostics.Process;
using Newtonsoft.Json.Linq;
using Visual.Micro.TorneZaAPI.debug;
using Visual.Micro.Utils;
using Visual.Micro.McuUtils;
using System.Threading;
using System.Security.Cryptography;
using System.Text;
using System.Text.RegularExpressions;
using System.Linq;


namespace Visual.Micro.TorneZaAPI
{
	public partial class SketchCompilerArduino : SketchCompiler, MessageConsumer
	{

		/// <summary>
		/// Compiles the file.
		/// </summary>
		internal string CompileRecipeCaptureOutput(string sRecipe, FileInfo srcFile, MCUPreferencesMap brdPrefs, List<string> includePaths)
		{
			string tempPath = Path.Combine(buildPath, ".vmpreproc");
			if(!Directory.Exists(tempPath)) Directory.CreateDirectory(tempPath);

			// The .vmpreproc folder under buildPath is created first, then the recipe is expanded
			// with avrBasePath, the include paths and the source's full name, and the command's
			// captured output is returned as is.
			return execAsynchronouslyCaptureOutput(getCommandFromRecipe(sRecipe, avrBasePath, includePaths, srcFile.FullName, brdPrefs));
		}

		/// <summary>
		/// Returns the lowercase hex MD5 of source. The hash is computed twice and compared, but
		/// both branches are empty, so the returned value does not depend on the comparison.
		/// </summary>
		internal static string GetHash(string source, SketchEditor editor, bool verbose = false)
		{
			using (MD5 md5Hash = MD5.Create())
			{
				string hash = GetMd5Hash(md5Hash, source, editor, verbose);
				if (VerifyMd5Hash(md5Hash, source, hash, editor, verbose))
				{
				}
				else
				{
				}
				return hash;
			}
		}

		private static string GetMd5Hash(MD5 md5Hash, string input, SketchEditor editor, bool verbose = false)
		{
			try
			{

				// Input is hashed as UTF-8. Each of the 16 digest bytes becomes two lowercase hex
				// digits via "x2" (byte 10 gives "0a"), so the result is always 32 characters.
				byte[] data = md5Hash.ComputeHash(Encoding.UTF8.GetBytes(input));
				StringBuilder sBuilder = new StringBuilder();
				for (int i = 0; i < data.Length; i++)
				{
					sBuilder.Append(data[i].ToString("x2"));
				}
				return sBuilder.ToString();
			}
			catch (Exception ex)
			{
				// Hashing failures caused by the Windows FIPS algorithm policy get a dedicated
				// message with registry guidance; any other failure posts a generic error plus
				// either the full exception (verbose) or just its message.
				if (ex.Message.Contains("FIPS"))
				{

					editor.PostCompilerMessage("Error: This version of windows is in FIPS mode and is preventing the MD5 hashing of cache keys. To resolve tbis issue please change the following registry key\r\n[HKEY_LOCAL_MACHINE\\SYSTEM\\CurrentControlSet\\Control\\Lsa\\FipsAlgorithmPolicy]\"Enabled\"=dword:00000000");
					editor.PostCompilerMessage(" more information: https://support.microsoft.com/en-in/help/811833/system-cryptography-use-fips-compliant-algorithms-for-encryption-hashi");

				}
				else
				{
					editor.PostCompilerMessage("Error: MD5 hashing failed");

					if (verbose == true)
					{
						editor.PostCompilerMessage(ex.ToString());
					}
					else
					{
						editor.PostCompilerMessage(ex.Message);
					}
				}

				// The exception is rethrown after reporting, so no hash is returned; the caller at
				// CompileRecipeCaptureError does not catch it, so a hashing failure aborts that
				// call.
				throw ex;
			}

		}

		private static bool VerifyMd5Hash(MD5 md5Hash, string input, string hash, SketchEditor editor, bool verbose = false)
		{
			string hashOfInput = GetMd5Hash(md5Hash, input, editor, verbose);

			StringComparer comparer = StringComparer.OrdinalIgnoreCase;

			// Ordinal, case-insensitive comparison, so "AB12" and "ab12" count as equal.
			if (0 == comparer.Compare(hashOfInput, hash))
			{
				return true;
			}
			else
			{
				return false;
			}
		}

		/// <summary>
		/// Compiles the file.
		/// </summary>
		private string CompileRecipeCaptureError(string sRecipe, FileInfo codeFile
			, MCUPreferencesMap brdPrefs
			, List<string> includePaths
			, List<string> extraCmdParams)
		{

			string tempPath = buildPath + "\\.vmpreproc";
			if (!Directory.Exists(tempPath)) Directory.CreateDirectory(tempPath);

			string f;
			string object_file;
			string object_file_if_lib;
			string object_file_build_folder = buildPath;

			string object_file_folder;

			// A source already inside buildPath, such as generated sketch code, gets its object
			// file in its own folder.
			if (codeFile.DirectoryName.IndexOf(buildPath) > -1)
				object_file_build_folder = codeFile.DirectoryName;
			else
			{
				if (codeFile.DirectoryName.IndexOf("\\libraries\\") > -1)
				{
					// Library sources are mapped into buildPath by the path from "\libraries\"
					// onward, lowercased. Example: "C:\x\libraries\Servo\src\avr" gives
					// "\libraries\servo\src\avr"; splitting on '\' yields "", "libraries",
					// "servo", ... so the library name is "servo".
					string newObjectFolder = codeFile.DirectoryName.Substring(codeFile.DirectoryName.IndexOf("\\libraries\\")).ToLower();

					var newObjectFolderParts = newObjectFolder.Split(new[] { '\\' });



					// Index 2 always exists because the substring starts with "\libraries\", which
					// alone splits into three parts (the third may be empty).
					var libNameCandidate = newObjectFolderParts[2];
					var oldFolderPrefix1 = string.Format("\\libraries\\{0}\\src", libNameCandidate);
					var oldFolderPrefix2 = string.Format("\\libraries\\{0}", libNameCandidate);
					var newFolderPrefix = string.Format("\\{0}", libNameCandidate);

					// The "\libraries\name\src" form is tried before the shorter prefix so that
					// "src" is also dropped. In the Servo example the folder becomes "\servo\avr",
					// and the object folder becomes buildPath + "\servo\avr".
					if (newObjectFolder.StartsWith(oldFolderPrefix1))
					{
						newObjectFolder = newObjectFolder.Replace(oldFolderPrefix1, newFolderPrefix);
					}
					else if (newObjectFolder.StartsWith(oldFolderPrefix2))
					{
						newObjectFolder = newObjectFolder.Replace(oldFolderPrefix2, newFolderPrefix);
					}

					object_file_build_folder = buildPath + newObjectFolder;
				}
				else
				{
					try
					{
						// Other files use the folder of the matching sketch code entry's
						// BuildFullName. If none matches or the lookup throws, buildPath is kept.
						foreach (var cf in sketch.CodeList.Values)
						{
							if (cf.FileFullName == codeFile.FullName)
							{
								if (!string.IsNullOrEmpty(cf.BuildFullName))
								{
									object_file_build_folder = Path.GetDirectoryName(cf.BuildFullName);
									break;
								}
							}
						}
					}
					catch { };
				}
			}

			object_file_folder = object_file_build_folder;
			f = codeFile.Name;



			// The interim preprocessed sketch file "name.cpp.interim" is given the object name
			// "name.cpp.o", the same name the regular sketch .cpp would produce.
			if (sketch.getName() + ".cpp.interim" == codeFile.Name)
				f = sketch.getName() + ".cpp";
			object_file = object_file_folder + Path.DirectorySeparatorChar + f + ".o";

			object_file_if_lib = object_file_folder + Path.DirectorySeparatorChar + "Libraries" + Path.DirectorySeparatorChar + codeFile.Name + ".o";


			// These keys go into brdPrefs before the command is built from the recipe, since
			// brdPrefs is what getCommandFromRecipe receives.
			brdPrefs.put("object_file", object_file);
			brdPrefs.put("object_file_if_lib", object_file_if_lib);
			brdPrefs.put("source_file", codeFile.FullName);

			StringBuilder concat_tmp = new StringBuilder();

			bool existsInCache = false;

			try
			{
				// The dependency check only runs when deep-search caching is allowed and the IDE
				// version is at least 150. If the expected object is missing, an object with the
				// same file name found by the deep search is checked instead.
				if (allowDeepSearchCache && !(editor.boardPreferences.Mcuapp.getIdeVersion() < 150))
				{

					if (!File.Exists(brdPrefs.get("object_file")))
					{
						string existingObjectFile = deepSearchInfo_GetObjectFileFullNameIfExsts(codeFile.Name + ".o");
						if (!string.IsNullOrEmpty(existingObjectFile))
							brdPrefs.put("object_file", existingObjectFile);
					}

					// For the sketch .cpp, when the .ino code matches the last build and the
					// datetime cache setting is on, the last preprocessed sketch file is checked
					// in place of the current one.
					string searchFullNameCandidate = brdPrefs.get("source_file");
					if (boardPreferences.get("vm.build.sketch.cpp-file") == searchFullNameCandidate)
					{
						if (InoCodeIsSameAsLastBuild == true)
						{
							if (boardPreferences.getBool("vm.preproc.sketch.cpp-datetime-use-cache") == true)
							{
								searchFullNameCandidate = boardPreferences.get("vm.preproc.sketch.cpp-file.last");
							}
						}
					}

					// When none of the related .d dependency data has changed, the object counts
					// as current (existsInCache). Any exception in this block leaves existsInCache
					// false.
					if (false == deepSearchRegExOfAllRelatedDotDFilesHasChanged(searchFullNameCandidate, brdPrefs.get("object_file"), brdPrefs.get("object_file").Replace(".o", ".d")))
					{
						existsInCache = true;
					}
				}
			}
			catch
			{

			}

			// localUseCache starts from allowDeepSearchCache and is cleared when existsInCache is
			// true (including when build analysis forces it). The saved output below is therefore
			// read only when the object was not found current and build analysis is off.
			bool localUseCache = allowDeepSearchCache;
			if (boardPreferences.getBoolean("vm.runtime.compiler.build_analysis") == true)
			{
				existsInCache = true;
			}

			if (existsInCache == true)
				localUseCache = false;
			string source_file_fullname = codeFile.FullName;



			List<string> actualCommand;
			// For the ZW_CM4F architecture's macros recipe, the source is first copied to
			// build.path\sketch under vm.sketch_ino_cpp_name and the command runs on that copy.
			// Copy errors are ignored, and the command still names the copy.
			if (brdPrefs.get("build.arch") == "ZW_CM4F" && sRecipe == "recipe.preproc.macros")
			{
				string sketch_folder = Path.Combine(brdPrefs.get("build.path"), "sketch");
				string sketch_file = Path.Combine(sketch_folder, brdPrefs.get("vm.sketch_ino_cpp_name"));
				try
				{
					Directory.CreateDirectory(sketch_folder);
					File.Copy(source_file_fullname, sketch_file, true);
				}
				catch {}

				actualCommand = getCommandFromRecipe(sRecipe, avrBasePath, includePaths, sketch_file, brdPrefs);
			}
			else
			{
				actualCommand = getCommandFromRecipe(sRecipe, avrBasePath, includePaths, codeFile.FullName, brdPrefs);
			}

			if (extraCmdParams != null)
			{
				// Extra parameters are inserted before the first -D, -I or "-I argument. If there
				// is none, paramStartPos ends equal to Count and InsertRange appends them.
				// Example: ["gcc","-c","-DX","-Ifoo"] with ["-E"] inserts at position 2.
				int paramStartPos = 0;
				foreach (var cmd in actualCommand)
				{
					if (cmd.StartsWith("-D") == true
						|| cmd.StartsWith("-I") == true
						|| cmd.StartsWith("\"-I") == true)
					{
						break;
					}
					else
						paramStartPos++;
				}

				actualCommand.InsertRange(paramStartPos,extraCmdParams);
			}


			for (int paramPos = 0; paramPos < actualCommand.Count; paramPos++)
			{
				string cmd = actualCommand[paramPos];
				// Plain -DNAME="v" with no escaped quotes has its quotes escaped and is wrapped
				// whole, giving "-DNAME=\"v\"".
				if (cmd.IndexOf("-D") == 0 && cmd.IndexOf("=\"") > -1 && cmd.EndsWith("\"") && (!cmd.Contains("\\\"")))
				{
					cmd = cmd.Replace("\"", "\\\"");
					cmd = "\"" + cmd + "\"";
					actualCommand[paramPos] = cmd;
				}
				else if (cmd.IndexOf("-D") == 0 && cmd.IndexOf("=\"") > -1 && cmd.EndsWith("\""))
				{
					// A -D value that already contains \" loses the quote after '=' and gains a
					// leading quote: -DA="b\"c" becomes "-DA=b\"c".
					cmd = cmd.Replace("=\"", "=");
					cmd = "\"" + cmd;
					actualCommand[paramPos] = cmd;
				}
				else if (cmd.IndexOf("\"-D") == 0 && cmd.IndexOf("=\"") > -1 && cmd.EndsWith("\"\""))
				{
					// An argument already wrapped as "-DA="b"" has its first and last characters
					// removed, leaving -DA="b".
					cmd = cmd.Substring(1, cmd.Length - 2);
					actualCommand[paramPos] = cmd;
				}
			}


			// The source's last write time is the default extra key input. The later blocks may
			// replace it.
			string fileDateTime = File.GetLastWriteTimeUtc(codeFile.FullName).ToString();

			var cmdString = string.Join(" ", actualCommand);

			//DATE_TIME in sketch signifies that is not ok to cache the result since the date in the code changes every compile.
			cmdString = dummyCompilerMakeCachableTest(cmdString);

			// Only the cache key string is altered here; actualCommand, which is what runs, keeps
			// its unnormalised form.
			cmdString = NormalizeGccDiscoveryCacheKeyInput(cmdString);



			if (boardPreferences.getBool("vm.preproc.lib-search.ino-cache") == true)
			{
				try
				{
					// With the ino-cache setting on, the sketch .cpp is keyed by the last write
					// time of the last preprocessed sketch file instead of its own.
					if (string.Compare(codeFile.FullName, boardPreferences.get("vm.build.sketch.cpp-file"), true) == 0)
					{
						string cmdParamHashKey = boardPreferences.get("vm.preproc.sketch.cpp-file.last");
						fileDateTime = File.GetLastWriteTimeUtc(cmdParamHashKey).ToString();
					}
				}
				catch
				{
				}
			}

			try
			{
				// When the file can be read, the key input becomes only the #include targets
				// followed by the #define pairs. "#include <Servo.h>" and "#define LED 13" give
				// "Servo.hLED = 13". Edits that leave includes and defines unchanged keep the same
				// key, and the timestamps above only matter if reading fails.
				string inoString = File.ReadAllText(codeFile.FullName);

				string includePattern = @"^\s*#include\s+[""<](.*?)["">]";
				string definePattern = @"^\s*#define\s+(\S+)\s+(.*)";

				foreach (Match match in Regex.Matches(inoString, includePattern, RegexOptions.Multiline))
				{
					concat_tmp.Append(match.Groups[1].Value);
				}

				// for purposes of creating cache key, converting code to mimic what macro declarations from cli would look like
				string defineHash = string.Join(", ", Regex.Matches(inoString, definePattern, RegexOptions.Multiline)
					 .Cast<Match>()
					 .Select(m => m.Groups[1].Value + " = " + m.Groups[2].Value));
				concat_tmp.Append(defineHash);
				fileDateTime = concat_tmp.ToString();
			}
			catch
			{

			}

			// The cache key is the MD5 of the normalised command followed by that key input.
			string cmdParamHash = GetHash(cmdString + fileDateTime, editor, verbose);
			// Saved output lives under gcc-e\1. With cache-per-app-load it lives under a folder
			// named from the app's load time, so each application session starts with its own
			// cache.
			string build_mode_id = "1";

			if (boardPreferences.get("vm.settings.gcc-e.cache-per-app-load") == "true")
				build_mode_id = boardPreferences.Mcuapp.LoadedTimeStamp.ToOADate().ToString();


			string boardbuildspecifichash_folder = tempPath + Path.DirectorySeparatorChar + "gcc-e" + Path.DirectorySeparatorChar + build_mode_id;

			// When the folder for the current mode id is absent, the whole gcc-e folder is deleted
			// first. This drops entries saved under other mode ids. Deletion errors are ignored.
			if (!Directory.Exists(boardbuildspecifichash_folder))
			{
				try
				{
					Directory.Delete(tempPath + Path.DirectorySeparatorChar + "gcc-e", true);
				}
				catch
				{ }
			}
			string preProcessOutputCachePathAndFileName_1 = boardbuildspecifichash_folder + Path.DirectorySeparatorChar + "Source_" + cmdParamHash + ".txt";

			string StdOutAndStdError;
			string stdErrOnly;//compiler sends output that is expected to be error handled as stdout

			if (localUseCache == true)
			{
				try
				{
					// A cache hit returns the saved text without running the tool and sets
					// GCC_E_Cache_Was_Used. If reading fails, the code falls through to a real
					// run.
					if (File.Exists(preProcessOutputCachePathAndFileName_1))
					{
						if (verbose)
						{
							editor.PostStatusNotificationMessage("   Using previous search results: " + codeFile.FullName);
						}
						GCC_E_Cache_Was_Used = true;
						stdErrOnly = File.ReadAllText(preProcessOutputCachePathAndFileName_1);


						return stdErrOnly;
					}
				}
				catch 
				{

				}
			}

			// A real run for the sketch .cpp marks vm.ctags.cache.gcc-e as false.
			if (string.Compare(codeFile.FullName, boardPreferences.get("vm.build.sketch.cpp-file"), true) == 0)
			{
				boardPreferences.put("vm.ctags.cache.gcc-e", "false");
			}


			// The tool runs with the source's folder as working directory, and its error stream is
			// captured.
			stdErrOnly = execAsynchronouslyCaptureError(actualCommand, Path.GetDirectoryName(codeFile.FullName));

			StdOutAndStdError = stdErrOnly;

			try
			{
				// The output is saved under the hashed name for later calls. A failed write is
				// only reported; the captured output is still returned.
				var validObjectFile = Path.GetDirectoryName(preProcessOutputCachePathAndFileName_1);
				if (!Directory.Exists(validObjectFile)) Directory.CreateDirectory(validObjectFile);
				Visual.Micro.McuUtils.MicroIO.FileHelper.WriteAllText(preProcessOutputCachePathAndFileName_1, stdErrOnly);
			}
			catch (Exception ex)
			{
				editor.PostCompilerMessage("Unable to write search cache: " + ex.Message + " : " + preProcessOutputCachePathAndFileName_1);
			}

			return StdOutAndStdError;
		}

		private List<FileInfo> compileFiles(string avrBasePath, string buildPath
				, List<string> includePaths
				, FileInfo[] sSources
				, FileInfo[] cSources
				, FileInfo[] cppSources
				, Board boardPreferences)
		{

			// Shortest overload: runs the compiles (pNoExec false) with every optional behaviour
			// off.
			return compileFiles(avrBasePath, buildPath
				, includePaths
				, sSources
				, cSources
				, cppSources
				, boardPreferences
				, false);
		}

		private List<FileInfo> compileFiles(string avrBasePath, string buildPath
				, List<string> includePaths
				, FileInfo[] sSources
				, FileInfo[] cSources
				, FileInfo[] cppSources
				, Board boardPreferences
				, bool pNoExec)
		{
			// Forwards with skipping, in-source object output and parallel building all disabled.
			return compileFiles(avrBasePath, buildPath
					, includePaths
					, sSources
					, cSources
					, cppSources
					, boardPreferences
					, pNoExec
					, false
					, false
					, false);
		}

		private List<FileInfo> compileFiles(string avrBasePath, string buildPath
				, List<string> includePaths
				, FileInfo[] sSources
				, FileInfo[] cSources
				, FileInfo[] cppSources
				, Board boardPreferences
				, bool pNoExec
				, bool skipIfExistsInProject = false
				, bool outputObjectFilesInSourceFolder = false
				, bool parallelBuild = false)
		{
			var useParallelBuild = parallelBuild;
			var asyncTasks = new List<Task>();

			bool useObjectFolderPathAndOnlyObjectName = false;
			List<FileInfo> compiledObjectFiles = new List<FileInfo>();


			try
			{
				// The working directory is resolved from the merged build.working_directory
				// setting; failures leave the previous value.
				boardPreferences.buildWorkingDir = boardPreferences.getMergeAndToString("build.working_directory");
			}
			catch{};


			// Assembler sources are skipped when recipe.s.o.pattern is present but empty. A
			// missing key still compiles them.
			if (boardPreferences.ContainsKey("recipe.s.o.pattern") && string.IsNullOrEmpty(boardPreferences.get("recipe.s.o.pattern")))
			{
			}
			else
				foreach (FileInfo sSource in sSources)
				{
					// A cancelled build stops the loop and returns the objects listed so far.
					if (!SketchBase.IsBuilding)
						return compiledObjectFiles;

					if (sSource.Name.StartsWith("."))
						continue;

					if (skipIfExistsInProject)
						if (sketch.IsFileNameInCurrentProject(sSource.Name))
							continue;

					// These process-wide variables describe the current file and are overwritten
					// for each source.
					Environment.SetEnvironmentVariable("SOURCE_FILE", Path.GetFileNameWithoutExtension(sSource.Name), EnvironmentVariableTarget.Process);
					Environment.SetEnvironmentVariable("SOURCE_FILE_W_EXT", sSource.Name, EnvironmentVariableTarget.Process);
					Environment.SetEnvironmentVariable("SOURCE_BUILD_PATH", buildPath, EnvironmentVariableTarget.Process);


					string object_file;
					var q = outputObjectFilesInSourceFolder;
					if (q == true)
					{
						// Objects go next to the source when requested, otherwise into buildPath
						// named after the full file name, so main.S gives buildPath\main.S.o.
						// useObjectFolderPathAndOnlyObjectName is set false above, so the
						// extension-dropping form is not taken.
						object_file = sSource.FullName + ".o";
					}
					else
					if (useObjectFolderPathAndOnlyObjectName)
						object_file = buildPath + Path.DirectorySeparatorChar + Path.GetFileNameWithoutExtension(sSource.Name) + ".o";
					else
						object_file = buildPath + Path.DirectorySeparatorChar + sSource.Name + ".o";

					//ASM
					boardPreferences.put("object_file", object_file);
					boardPreferences.put("source_file", sSource.FullName);


					// The object is listed before any compile and also when pNoExec is set, so the
					// result names every expected object even when nothing runs.
					compiledObjectFiles.Add(new FileInfo(object_file));
					if (!pNoExec)
					{
						FileRealCompileCount++;


						var cmd = new List<string>();
						//run recipe.S.o.pattern
						cmd = getCommandCompilerS(avrBasePath, includePaths, sSource.FullName, object_file, boardPreferences);
						if (useParallelBuild)
						{
							// You kind of have to do this to be prevent the value in the Action from getting changed by another iteration
							var asyncWorkDir = Path.GetDirectoryName(sSource.FullName);
							var asyncSourceFile = sSource.FullName;
							var asyncObjectFile = object_file;
							// In parallel mode the task gets this iteration's command list and
							// paths; the shared preference keys are not read inside the task.
							var task = Task.Factory.StartNew(() => execAsynchronously(cmd, asyncWorkDir, asyncSourceFile, asyncObjectFile, false));
							asyncTasks.Add(task);
						}
						else
						{
							execAsynchronously(cmd, Path.GetDirectoryName(sSource.FullName), sSource.FullName, boardPreferences.get("object_file"), false);
						}
					}    

					// Checked after each file, so a sequential build stops at the first failing
					// source.
					if (hasCompileError)
						return compiledObjectFiles;

					// Lets the window process messages between files during a long build.
					UIYield();
				}

			foreach (FileInfo cSource in cSources)
            {
				if (!SketchBase.IsBuilding)
					return compiledObjectFiles;

				if (cSource.Name.StartsWith("."))
					continue;


				if (skipIfExistsInProject)
					if (sketch.IsFileNameInCurrentProject(cSource.Name))
						continue;

				Environment.SetEnvironmentVariable("SOURCE_FILE", Path.GetFileNameWithoutExtension(cSource.Name), EnvironmentVariableTarget.Process);
				Environment.SetEnvironmentVariable("SOURCE_FILE_W_EXT", cSource.Name, EnvironmentVariableTarget.Process);
				Environment.SetEnvironmentVariable("SOURCE_BUILD_PATH", buildPath, EnvironmentVariableTarget.Process);

				string object_file;
				if (useObjectFolderPathAndOnlyObjectName)
					object_file = buildPath + Path.DirectorySeparatorChar + Path.GetFileNameWithoutExtension(cSource.Name) + ".o";
				else
					object_file = buildPath + Path.DirectorySeparatorChar + cSource.Name + ".o";

				var w = outputObjectFilesInSourceFolder;
				if (w == true)
				{
					// In-source output overrides the buildPath name chosen just above.
					object_file = cSource.FullName + ".o";
				}


				compiledObjectFiles.Add(new FileInfo(object_file));
				boardPreferences.put("object_file", object_file);
				boardPreferences.put("source_file", cSource.FullName);


				// Up-to-date objects are skipped only when all three skip flags and
				// CompileIfSourceIsNewerThanObjectFile are set, and only when commands are
				// actually executed.
				if (SkipExistingCore && SkipExistingLibraries && skipExistingCompiledProjectSources)
				{
					if (CompileIfSourceIsNewerThanObjectFile && !pNoExec)
					{
						string searchFullNameCandidate = boardPreferences.get("source_file");
						if (boardPreferences.get("vm.build.sketch.cpp-file") == searchFullNameCandidate)
						{
							if (InoCodeIsSameAsLastBuild == true)
							{
								// Same substitution as in CompileRecipeCaptureError, but
								// controlled by the build-cache setting rather than the
								// preprocessor one.
								if (boardPreferences.getBool("vm.build.sketch.cpp-use-build-cache") == true)
								{
									searchFullNameCandidate = boardPreferences.get("vm.preproc.sketch.cpp-file.last");
								}
							}

						}

						if (isAlreadyCompiled(searchFullNameCandidate, boardPreferences.get("object_file"), boardPreferences.get("object_file").TrimEnd(new[] { '.', 'o' }) + ".d"))
						{
							// A skipped object still gets its dependency data recorded and stays
							// in the returned list.
							deepSearchRegExOfAllRelatedDotDFilesCreate(cSource.FullName, boardPreferences.get("object_file"));
							continue;
						}
					}
				}

				if (!pNoExec)
				{
					FileRealCompileCount++;
					var cmd = new List<string>();

					//run recipe.c.o.pattern
					cmd = getCommandCompilerC(avrBasePath, includePaths, cSource.FullName, object_file, boardPreferences);


					// With no C command from the recipe, nothing runs for this file, but its
					// object remains listed.
					if (cmd == null)
					{
						continue;
					}

					if (useParallelBuild)
					{
						var asyncWorkDir = Path.GetDirectoryName(cSource.FullName);
						var asyncSourceFile = cSource.FullName;
						var asyncObjectFile = object_file;
						var task = Task.Factory.StartNew(() => execAsynchronously(cmd, asyncWorkDir, asyncSourceFile, asyncObjectFile, false));
						asyncTasks.Add(task);
					}
					else
					{
						execAsynchronously(cmd, Path.GetDirectoryName(cSource.FullName), cSource.FullName, boardPreferences.get("object_file"));
					}			
				}

				if (hasCompileError)
					return compiledObjectFiles;

				UIYield();
			}

            foreach (FileInfo cppSource in cppSources)
            {
				if (!SketchBase.IsBuilding)
					return compiledObjectFiles;

				if (cppSource.Name.StartsWith("."))
					continue;

				if (skipIfExistsInProject)
					if (sketch.IsFileNameInCurrentProject(cppSource.Name))
						continue;

				Environment.SetEnvironmentVariable("SOURCE_FILE", Path.GetFileNameWithoutExtension(cppSource.Name), EnvironmentVariableTarget.Process);
				Environment.SetEnvironmentVariable("SOURCE_FILE_W_EXT", cppSource.Name, EnvironmentVariableTarget.Process);
				Environment.SetEnvironmentVariable("SOURCE_BUILD_PATH", buildPath, EnvironmentVariableTarget.Process);


				string object_file;
				string rootFolder;
				string relative;

				// FoundFileWithRoot maps a source to the root folder it was found under, so its
				// subfolders are kept in buildPath. Example: root C:\lib\Foo and source
				// C:\lib\Foo\src\a.cpp give "src\a.cpp", the folder buildPath\src and the object
				// buildPath\src\a.cpp.o. A source with no root uses just its file name.
				FoundFileWithRoot.TryGetValue(cppSource.FullName, out rootFolder);

				if (rootFolder == null)
				{
					relative = cppSource.Name;
				}
				else
				{
					relative = cppSource.FullName.Replace(rootFolder, "").TrimStart('\\', '/');
				}

				// Removing the file name from the relative path leaves its subfolder. That folder
				// is created so the compiler can write the object there.
				var objFolder = Path.Combine(buildPath, relative.Replace(cppSource.Name, ""));
				if (!Directory.Exists(objFolder))
				{
					Directory.CreateDirectory(objFolder);
				}
				

				if (useObjectFolderPathAndOnlyObjectName)
					object_file = Path.Combine(buildPath, Path.GetFileNameWithoutExtension(relative)) + ".o";
				else
					object_file = Path.Combine(buildPath, relative) + ".o";


				var x = outputObjectFilesInSourceFolder;
				if (x == true)
				{
					object_file = cppSource.FullName + ".o";
				}

				compiledObjectFiles.Add(new FileInfo(object_file));



				boardPreferences.put("object_file", object_file);
				boardPreferences.put("source_file", cppSource.FullName);


				if (SkipExistingCore && SkipExistingLibraries && skipExistingCompiledProjectSources)
				{
					if (CompileIfSourceIsNewerThanObjectFile && !pNoExec)
					{
						string searchFullNameCandidate = boardPreferences.get("source_file");
						if (boardPreferences.get("vm.build.sketch.cpp-file") == searchFullNameCandidate)
						{
							if (InoCodeIsSameAsLastBuild == true)
							{
								if (boardPreferences.getBool("vm.build.sketch.cpp-use-build-cache") == true)
								{
									searchFullNameCandidate = boardPreferences.get("vm.preproc.sketch.cpp-file.last");
								}
							}
						}
						if (isAlreadyCompiled(searchFullNameCandidate, boardPreferences.get("object_file"), boardPreferences.get("object_file").TrimEnd(new[] { '.', 'o' }) + ".d"))
						{
							deepSearchRegExOfAllRelatedDotDFilesCreate(cppSource.FullName, boardPreferences.get("object_file"));
							continue;
						}
					}
				}
				if (!pNoExec)
				{
					FileRealCompileCount++;
					var cmd = new List<string>();
					//run recipe.cpp.o.pattern
					cmd = getCommandCompilerCPP(avrBasePath, includePaths, cppSource.FullName, object_file, boardPreferences);

					if (useParallelBuild)
					{
						var asyncWorkDir = Path.GetDirectoryName(cppSource.FullName);
						var asyncSourceFile = cppSource.FullName;
						var asyncObjectFile = object_file;
						var task = Task.Factory.StartNew(() => execAsynchronously(cmd, asyncWorkDir, asyncSourceFile, asyncObjectFile, false));
						asyncTasks.Add(task);
					}
					else
					{
						execAsynchronously(cmd, Path.GetDirectoryName(cppSource.FullName), cppSource.FullName, boardPreferences.get("object_file"));
					}
				}
				if (hasCompileError)
					return compiledObjectFiles;

				UIYield();
            }

			// Parallel builds wait at most 600000 ms (ten minutes) for all tasks. The method
			// returns after that even if some are still running.
			if (useParallelBuild && asyncTasks.Count > 0)
			{
				Task.WaitAll(asyncTasks.ToArray(), 600000);
			}

			return compiledObjectFiles;
		}

		private void execAsynchronously(List<string> commandList)
		{
			// Runs the command with no working directory.
			execAsynchronously(commandList, null);
		}

		private void execAsynchronously(List<string> commandList, string workDir, string src, string obj, bool skipDeepSearchRegEx = false)
		{
			// After the run, dependency data for src/obj is recorded unless skipDeepSearchRegEx is
			// true. The compile loops pass false, so every compile records it.
			execAsynchronously(commandList, workDir, false);
			if (skipDeepSearchRegEx == false)
			{
				deepSearchRegExOfAllRelatedDotDFilesCreate(src, obj);
			}
		}

		private void execAsynchronously(List<string> commandList, string workDir)
		{
			execAsynchronously(commandList, workDir, false);
		}

		private void execAsynchronously(List<string> commandList, string workDir, bool useShellExecute)
		{
			// Defaults to creating no window.
			execAsynchronously(commandList, workDir, useShellExecute, true);
		}

		private void execAsynchronously(List<string> commandList, string workDir, bool useShellExecute, bool createNoWindow)
		{
			// Forwards to the five-argument overload with its last flag false.
			execAsynchronously(commandList, workDir, useShellExecute, createNoWindow, false);	
		}
		private void UIYield()
		{
			// DoEvents processes pending window messages, and Thread.Yield offers the processor to
			// other ready threads.
			System.Windows.Forms.Application.DoEvents();
			System.Threading.Thread.Yield();
		}
	}
}
