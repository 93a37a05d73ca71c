/*
 * Finds compiler errors that may be caused by Windows path-length limits and posts a tip to the
 * editor. ExtractLongPathErrorLine parses the error text first and stores the source file and
 * missing file in shared fields. CheckLongPathsError uses those fields later, so it relies on that
 * order of calls. Both the registry check and the tip logic swallow exceptions and never stop the
 * build.
 */
using Microsoft.Win32;
using Newtonsoft.Json;
using System;
using System.Diagnostics;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Management;
using Visual.Micro.McuUtils;
using Visual.Micro.Settings;
using Visual.Micro.ContentAPI.contributions;
using Visual.Micro.ContentAPI.contributions.libraries;
using Visual.Micro.ContentAPI.contributions.packages;
using Debug = System.Diagnostics.Debug;

namespace Visual.Micro.TorneZaAPI
{
	public partial class SketchCompilerArduino : SketchCompiler, TorneZaAPI.debug.MessageConsumer
	{
		public int LongPathsEnabled()
		{
			try
			{
				using (var rk = Registry.LocalMachine.OpenSubKey("SYSTEM\\CurrentControlSet\\Control\\FileSystem"))
				{
					if (rk != null)
					{
						var value = rk.GetValue("LongPathsEnabled");
						// This returns the registry value when it is an int. A missing key, a
						// missing value or any other type gives 0.
						if (value != null && value is int)
						{
							return (int)value;
						}
					}
				}
			}
			catch
			{
				// Any registry access failure falls back to the non-registry check instead of
				// being raised.
				return LongPathsEnabledNoRegistry();
			}
			return 0;
		}

		public string ExtractLongPathErrorLine(string FullErrorMessage)
		{
			// Only the first line containing the "No such file or directory" message is used.
			var lines = FullErrorMessage.Split(new[] { Environment.NewLine }, StringSplitOptions.None).ToList();
			string errorLine = lines.Find(x => x.Contains("No such file or directory"));
			if (!string.IsNullOrEmpty(errorLine))
			{
				PossibleLongPathError = true;
				var ParsedErrorLine = errorLine.Split(':');
				// For example, "C:\a\b.c:3:10: fatal error: x.h: No such file or directory" splits
				// on ':' with the first piece as "C". That piece is shorter than 4, so it is
				// rejoined into "C:\a\b.c". FileMissing is then " x.h", the second-to-last piece.
				FileMissingFrom = ParsedErrorLine[0];
				if (FileMissingFrom.Length < 4)
				{
					FileMissingFrom = ParsedErrorLine[0] + ":" + ParsedErrorLine[1];
				}
				FileMissing = ParsedErrorLine[ParsedErrorLine.Length - 2];
				return errorLine.Trim();
			}
			return null;
		}

		public void CheckLongPathsError(Board boardPreferences)
		{
			try
			{
				int LongPathsEnabled = this.LongPathsEnabled();
				// This acts only when long paths are off and a missing-file error was flagged
				// earlier.
				if (LongPathsEnabled == 0 && this.PossibleLongPathError)
				{
					FileMissing = FileMissing.Replace("\\", "/");
					if (FileMissing.Contains("/"))
					{
						FileMissing = FileMissing.Substring(FileMissing.LastIndexOf('/') + 1).Trim();
					}
					string runtime_path = Path.Combine(boardPreferences.getMergeAndToString("runtime.hardware.path"), "..", "..");
					// It searches recursively from two levels above runtime.hardware.path. This
					// can be slow and can throw, and any exception is swallowed below.
					var foundFile = Directory.GetFiles(runtime_path, FileMissing, SearchOption.AllDirectories);
					string reason = "Long Paths are enabled, please report this error to our forum if it keeps recurring: https://www.vendor-site.example/forums";
					if (LongPathsEnabled == 0)
					{
						reason = "Please enable Long Paths as shown here: https://www.vendor-site.example/page/Enabling-Long-Paths.aspx";
					}
					if (LongPathsEnabled == 0)
					{
						if (foundFile.Length > 0)
						{
							// A tip is posted only when the first match has a full path longer
							// than 256 characters.
							if (foundFile[0].Length > 256)
							{
								editor.PostCompilerMessage("\tTip: The file '" + FileMissing + "' exists. " + reason);
							}
						}
						else
						{
							FileInfo fromParsed = new FileInfo(FileMissingFrom);
							// When no file is found, the length is estimated by joining the
							// failing source's directory with the missing name.
							if ((Path.Combine(fromParsed.Directory.FullName, FileMissing)).Length > 256)
							{
								editor.PostCompilerMessage("\tTip: The file '" + FileMissing + " ' likely exists. " + reason);
							}
						}
					}
				}
			}
			catch { }

		}

		private bool CompilingFileGeneratesDependency(string src)
		{
			try
			{
				FileInfo file = new FileInfo(src);
				// The comparison is case-sensitive, so only ".S" gives false, while ".s" and every
				// other extension give true. An invalid path also gives true.
				if (file.Extension == ".S")
				{
					return false;
				}
				return true;
			}
			catch { return true; }

		}
	}
}
