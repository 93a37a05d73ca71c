/*
 * Turns the lines of a compiler dependency file into the header files it lists, plus the distinct
 * folders holding them. Each line is trimmed, a trailing continuation backslash is dropped and
 * escaped spaces are restored. Lines whose extension starts with ".h", ignoring case, are resolved
 * to full paths. Lines that FileInfo rejects are skipped silently.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace Visual.Micro.TorneZaAPI {
	public class SketchCompilerDepFileSplitter {
		protected static string unescapeDepFile(string line)
		{
			// Escaped spaces such as "my\ dir" become plain spaces, so paths containing spaces
			// stay whole.
			line = line.Replace("\\ ", " ");
			
			return line.Trim();
		}

		public static CompilerFilePathList GetPreRequisiteFilePathList(string[] readerLines)
		{
			CompilerFilePathList LineList = new CompilerFilePathList();

			foreach (string line in readerLines)
			{
				string dynamicLine = line.Trim();   // get trimmed line

				if (String.IsNullOrEmpty(dynamicLine))      // if empty
				{
					continue;                       // next
				}

				if (dynamicLine.EndsWith("\\"))       // sometimes depends end with "\"
				{
					dynamicLine = dynamicLine.Substring(0, dynamicLine.Length - 1);   // remove last char
				}

				dynamicLine = dynamicLine.Trim();

				dynamicLine = unescapeDepFile(dynamicLine);				

				// collect files
				if (dynamicLine.Length == 0)
					continue;

				if ( String.IsNullOrEmpty(dynamicLine.Trim()) )
					continue;

				try
				{
					// Relative paths resolve against the current directory; invalid paths throw
					// and land in the empty catch.
					FileInfo fileInfo = new FileInfo(dynamicLine);

					// The prefix test also accepts extensions such as ".hpp" or ".hh".
					if (fileInfo.Extension.ToLower().StartsWith(".h"))
					{
						LineList.FileNames.Add(fileInfo.FullName);

						string currentPath = fileInfo.DirectoryName;

						// The linear Contains check keeps folders in first-seen order without
						// duplicates.
						if (LineList.UniquePathList.Contains(currentPath) == false)
							LineList.UniquePathList.Add(currentPath);
					}
					else
					{
						continue;
					}
				}
				catch
				{
					// ignored
				}
			}
			
			return LineList;			
		}

		public class CompilerFilePathList
		{
			public List<string> FileNames;			// contains list all h files that compiler gathered
			public List<string> UniquePathList;		// contains the distinct folders of the h files

			public string GCCE_Defines = "";

			public CompilerFilePathList()
			{
				this.FileNames = new List<string>();
				this.UniquePathList = new List<string>();
			}
		};
	}
}
