#region Using

using System;
using System.IO;
using System.Text;
using System.Text.RegularExpressions;

using System.Collections.Generic;
using Visual.Micro.Utils;

#endregion Using

namespace processing.app
{
	/// <summary>
	/// Turns sketch text into a C++ file: writePrefix prepares includes and prototypes and opens
	/// the output, then write emits program, header, prototypes and board suffix and closes it.
	/// </summary>
	public class PdePreprocessor
	{
		/// <summary>
		/// Static cache keyed on the whole program text, so a repeated build of unchanged code
		/// skips comment stripping; it is shared by every instance.
		/// </summary>
		private static string CachedProgramCode = "";
		private static string CachedProgramCodeWithoutComment = "";

		private SketchEditor _editor;
		public int prototypeCount = 0;
		public int headerCount = 1;
		public int nPrototypeLines;

		public List<string> prototypes;

		public List<string> programImports;
		public List<string> codeFolderImports;

		private string indent;

		private FileStream stream;

		private static string theProgram;
		private static string buildPath;
		private static string sketchName;

		public PdePreprocessor(SketchEditor editor)
		{
			_editor = editor;
		}

		// Old code from Arduino IDE below 
		public string stripOrinalArduinoCodeForReference(string sIn)
		{
			string patarn = "('.')";
			patarn += "|(\"(?:[^\"\\\\]|\\\\.)*\")";
			patarn += "|(//.*?$)|(/\\*[^*]*(?:\\*(?!/)[^*]*)*\\*/)";
			// also match preprocessor commands
			patarn += "|(^\\s*#.*?$)";

			return "";
		}

		/// <summary>
		/// Replaces each line or block comment with a single space.
		/// </summary>
		public static string stripComments(string sIn)
		{
			string pattern = "";
			pattern += "(//.*?$)|(/\\*[^*]*(?:\\*(?!/)[^*]*)*\\*/)";

			Regex rex = new Regex(pattern, RegexOptions.Multiline);
			return rex.Replace(sIn, " ");
		}

		/// <summary>
		/// Blanks character literals, string literals, comments and preprocessor lines with a
		/// single space, so braces or parentheses inside them cannot be mistaken for code.
		/// </summary>
		public string strip(string sIn)
		{
			string pattern = "('.')";
			pattern += "|(\"(?:[^\"\\\\]|\\\\.)*\")";
			pattern += "|(//.*?$)|(/\\*[^*]*(?:\\*(?!/)[^*]*)*\\*/)";
			// also match preprocessor commands
			pattern += "|(^\\s*#.*?$)";

			Regex rex = new Regex(pattern, RegexOptions.Multiline);
			return rex.Replace(sIn, " ");
		}

		/// <summary>
		/// Keeps text up to and including each top-level '{' and drops everything up to its
		/// matching '}', leaving only signatures. For "int f(){a{b}}int g(){}" the output is "int
		/// f(){}int g(){}".
		/// </summary>
		private string collapseBraces(string sIn)
		{
			StringWriter output = new StringWriter();
			int braceStart = 0;
			int depth = 0;
			for (int index = 0; index < sIn.Length; index++)
			{
				if (sIn[index] == '{')
				{
					if (depth == 0)
					{
						// ok we found a { now find a } and replace
						try
						{
							output.Write(sIn.Substring(braceStart, index - braceStart + 1));

						}
						catch (Exception ee)
						{
							throw new Exception("Error collapsing braces for arduino prototypes", ee);
						}

					}
					depth++;
				}
				if (sIn[index] == '}')
				{
					depth--;
					if (depth == 0)
					{
						// The next kept chunk starts at this '}', so each collapsed body reads as
						// "{}".
						braceStart = index;
					}
				}
			}

			// With unbalanced braces the depth never returns to zero and the rest of the text
			// after the last kept '{' is dropped.
			output.Write(sIn.Substring(braceStart));
			return output.ToString();
		}

		public List<string> getPrototypes(string sIn)
		{
			// now remvoe comments and preprocessing directives
			sIn = collapseBraces(strip(sIn));
			// Strips again after collapsing, since collapsing can bring together text that now
			// forms a comment or literal.
			sIn = strip(sIn);
			// we wont add any prototypes that exist already
			Regex regex = new Regex("[\\w\\[\\]\\*]+\\s+[&\\[\\]\\*\\w\\s]+\\([&,\\[\\]\\*\\w\\s]*\\)(?=\\s*\\{)", RegexOptions.Singleline);

			List<string> modifiedPrototypes = new List<string>();
			MatchCollection matches = regex.Matches(sIn.Replace("\r", ""));
			for (int i = 0; i < matches.Count; i++)
			{
				string sMatch = matches[i].Value.Replace("\n", " ").Replace("{", " ");
				// setup and loop get a "//" placeholder rather than a prototype, so each match
				// still adds one line to the list.
				if (sMatch.Trim().Replace(" ", "").Replace("\t", "") == "voidsetup()" ||
					sMatch.Trim().Replace(" ", "").Replace("\t", "") == "voidloop()")
				{
					modifiedPrototypes.Add("//");
				}
				else
				{
					string prot = sMatch.Trim().Replace(" ", "").Replace("\t", "");
					string prog = sIn.Trim().Replace(" ", "").Replace("\t", "");
					// Whitespace-insensitive search for an existing declaration ending in ';', so
					// hand-written prototypes are not repeated.
					if (prog.IndexOf(prot + ";") == -1) modifiedPrototypes.Add(sMatch + ";");
				}
			}
			return modifiedPrototypes;
		}


		/**
		* preprocess the sketch for inclusion in CPP
		* @param program original sketch code
		* @param buildPath temp directory to work in
		* @param sketchName name of sketch
		* @return result, size of header chunk of the file that was written
		*/
		public int writePrefix(string program, string BuildPath, string SketchName, string[] codeFolderPackages, string morePrefix, bool autoGenPrototypes)
		{
			// Stored in static fields, so two preprocessors used at once overwrite each other's
			// output path and name.
			buildPath = BuildPath;
			sketchName = SketchName;

			// A trailing newline lets a last-line "//" comment or directive end at a line
			// boundary.
			program += "\n";
			//unicode charcter substitution - same on as MS code pages eg Unicode 160 = 32
			//http://en.wikipedia.org/wiki/Unicode_control_characters
			if (_editor.SubstitueUnicode) program = substituteUnicode(program);



			string sProgram = program;
			if (program == CachedProgramCode)
			{
				sProgram = CachedProgramCodeWithoutComment;
			}
			else
			{
				try
				{
					// If stripping throws, sProgram keeps its comments and the cache is left
					// unchanged.
					CodeTextManipluation.stripComments(ref sProgram);
					CachedProgramCodeWithoutComment = sProgram;
					CachedProgramCode = program;
				}
				// ReSharper disable EmptyGeneralCatchClause
				catch
				// ReSharper restore EmptyGeneralCatchClause
				{ }
			}


			//Grab the standard includes
			string patarn = "^\\s*#include\\s+[<\"](\\S+)[\">]";
			programImports = new List<string>();
			Regex regex = new Regex(patarn, RegexOptions.Multiline);
			// morePrefix is searched too, so includes it adds are collected with the sketch's own.
			MatchCollection matches = regex.Matches(morePrefix + "\n" + sProgram);
			if (matches != null)
			{
				for (int i = 0; i < matches.Count; i++)
				{
					string imp = matches[i].Groups[1].Value;
					//ignore non local files
					if (!File.Exists(_editor.SketchPath + Path.DirectorySeparatorChar + imp))
						if (programImports.IndexOf(imp) == -1)
							programImports.Add(imp);
				}
			}

			codeFolderImports = new List<string>();


			theProgram = program;

			if (autoGenPrototypes)
			{
				// Prototypes come from the unstripped program; getPrototypes does its own
				// stripping.
				prototypes = getPrototypes(program);
			}
			else
			{
				prototypes = new List<string>();
			}
			prototypeCount = prototypes.Count;


			// Add in the more prefix

			string[] morePrefixLines = morePrefix.Split('\n');
			// Inserted back to front at index 0, so the morePrefix lines end up ahead of the
			// prototypes in their original order.
			for (int i = morePrefixLines.Length - 1; i >= 0; i--)
			{
				string s = morePrefixLines[i];
				prototypes.Insert(0, s);
				prototypeCount++;
			}

			// Opened here but written and closed only in write(), so write must follow writePrefix
			// on the same instance; FileMode.Create truncates any earlier file.
			stream = new FileStream(BuildPath + Path.DirectorySeparatorChar + SketchName + ".cpp", FileMode.Create);

			// nPrototypeLines is set only by writeProgram, so this returns the count from the
			// previous write, or 0 before any.
			return headerCount + nPrototypeLines; // note the number of extra lines we put in 
		}

		private static string substituteUnicode(string program)
		{
			// check for non-ascii chars (these will be out of range)
			int mutatedCharacters = 0;
			for (int i = 0; i < program.Length; i++)
			{
				if (program[i] > 127) mutatedCharacters++;
			}

			if (mutatedCharacters != 0)
			{
				int index = 0;
				char[] c = new char[program.Length + mutatedCharacters * (5)];
				for (int i = 0; i < program.Length; i++)
				{
					if (program[i] < 128)
					{
						c[index++] = program[i];
					}
					else if (program[i] == 160)
					{ // unicode for non-breaking space
						c[index++] = ' ';
					}
					else
					{
						int unic = program[i];
						c[index++] = '\\';
						c[index++] = 'u';
						char[] id = (unic.ToString("X")).ToCharArray();
						for (int j = 0; j < 4 - id.Length; j++) c[index++] = '0';

						Array.Copy(id, 0, c, index, id.Length);
						index += id.Length;
					}
				}
				program = new string(c, 0, index);
			}
			return program;
		}

		public string write()
		{
			writeProgram(stream, theProgram, prototypes);
			writeFooter(stream);

			stream.Close();

			return sketchName;
		}

		private static void AddText(FileStream fs, string value)
		{
			byte[] info = new UTF8Encoding(true).GetBytes(value);
			fs.Write(info, 0, info.Length);
		}

		protected void writeProgram(FileStream streamOut, string program, List<string> prototypes)
		{
			Board theBoard = _editor.getBoardPreferences();

			int firstStatement = this.firstStatement(program);
			string portionA = program.Substring(0, firstStatement);
			AddText(streamOut, portionA);
			string noCoreString = "";

			if (theBoard.get("build.nocore") == "true")
			{
				noCoreString = "//";
			}
			// Boards with build.nocore set to "true" get the core include commented out, keeping
			// the line count unchanged.
			AddText(streamOut, noCoreString + "#include \"" + theBoard.includeCoreHeaderName + "\"" + Environment.NewLine);

			string prototypesString = "";
			for (int i = 0; i < prototypes.Count; i++)
			{
				prototypesString += prototypes[i] + Environment.NewLine;
			}
			// Because every prototype ends in a newline, this is one more than the number of
			// prototypes.
			nPrototypeLines = prototypesString.Split('\n').Length;

			AddText(streamOut, prototypesString);

			string portionB = program.Substring(firstStatement);
			AddText(streamOut, portionB);
		}

		public string getPrototypesAsSource()
		{
			string prototypesString = "";
			for (int i = 0; i < prototypes.Count; i++)
			{
				prototypesString += prototypes[i] + Environment.NewLine;
			}
			return prototypesString;
		}

		protected void writeFooter(FileStream streamOut)
		{
			Board theBoard = _editor.getBoardPreferences();

			// The suffix file's content is appended after a CRLF; an empty resolved path skips it.
			if (theBoard.get("vm.combine.suffix.resolved") != "")
			{
				var source = File.ReadAllText(theBoard.get("vm.combine.suffix.resolved"));
				AddText(stream, "\r\n" + source);
			}
		}

		public List<string> getExtraImports()
		{
			return programImports;
		}


		/// <summary>
		/// Returns the offset of the first real code after leading whitespace, comments and
		/// directives; the core include and prototypes go there.
		/// </summary>
		public int firstStatement(string sIn)
		{
			// sketch marker where we stop adding refernces to our prelude 
			// this allows an include of the original file at a certain point
			int breakerPoint = sIn.IndexOf("/*[VM_DEBUG_HEADERS_END]*/");
			// The marker counts only past offset 0; the scan then starts one char before it and
			// the result is shifted back by the same amount.
			if (breakerPoint > 0)
			{
				sIn = sIn.Substring(breakerPoint - 1);
				breakerPoint -= 1;
			}

			// This pattern matches:
			//
			// whitespace
			// or a multiline comment (slash star foo star slash)
			// or a single-line comment (// foo)
			// or a preprocessor directive (#foo)
			//
			// It's meant to match anything that the preprocessor would
			// copy into output unchanged.
			string pattern = "\\s+";
			pattern += "|(/\\*[^*]*(?:\\*(?!/)[^*]*)*\\*/)|(//.*?$)";
			// A directive runs on across backslash-newline continuations.
			pattern += "|(#(?:\\\\\\n|.)*)";
			Regex rex = new Regex(pattern, RegexOptions.Multiline);
			MatchCollection matcher = rex.Matches(sIn);
			int lastMatchEnd = 0;
			for (int i = 0; i < matcher.Count; i++)
			{
				// Matches must be contiguous from the start; the first gap is code, so the scan
				// ends at the previous match's end.
				if (matcher[i].Index != lastMatchEnd) break; // Found non-whitespace text!  Bail.
				lastMatchEnd = matcher[i].Index + matcher[i].Length; // for next time around
			}
			if (breakerPoint < 0) breakerPoint = 0;
			return lastMatchEnd + breakerPoint;
		}
	}
}
