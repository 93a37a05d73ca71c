/*
 * Holds one source file of a sketch: its text, its name without the extension, its extension and
 * an integer offset that callers add to. Both constructors store the file and the settings, and
 * the second also stores breakpoints, before calling InitSketchCode. InitSketchCode derives the
 * short name and then loads the text. When the settings ask for debug output, load passes the text
 * to DebugWriter to be rewritten in place. Read errors reaching InitSketchCode are printed rather
 * than thrown.
 */
using System;
using System.IO;
using System.Xml;
using Visual.Micro;
using Visual.Micro.ProgramConfiguration;
namespace processing.app
{
	public class SketchCode
	{
		/// <summary>
		/// Handed to DebugWriter during load, so it must be set before InitSketchCode runs.
		/// </summary>
		private XmlNodeList _BreakPoints;
		public XmlNodeList BreakPoints
		{
			get
			{
				return _BreakPoints;
			}
			set
			{
				_BreakPoints = value;
			}
		}
		
		private ProgramSettings _ProgramSettings;
		private string prettyName;
		private FileInfo file;
		private string extension;
		private string program;
		/// <summary>
		/// Starts at 0 and grows only through the setters and addPreprocOffset.
		/// </summary>
		private int preprocOffset;

		public string PrettyName { get { return prettyName; } set { prettyName = value; } }
		public string FileName { get { return file.Name; } }
		public int PreprocOffset { get { return preprocOffset; } set { preprocOffset = value; } }

		public SketchCode(FileInfo lfile, ProgramSettings ps)
		{
			this.file = lfile;
			this._ProgramSettings = ps;
			InitSketchCode();
		}

		public SketchCode(FileInfo lfile, ProgramSettings ps, XmlNodeList breakpoints)
		{
			this.file = lfile;
			this._ProgramSettings = ps;
			// Assigned before InitSketchCode because load reads BreakPoints when it adds debug
			// commands.
			this.BreakPoints = breakpoints;
			InitSketchCode();
		}

		public void InitSketchCode()
		{
			extension = file.Extension;
			makePrettyName();
			try
			{
				load();
			}
			catch (IOException)
			{
				Console.WriteLine("Error while loading code " + file.Name);
			}
		}

		/// <summary>
		/// Cuts at the first dot, so "Blink.test.ino" gives "Blink". A name with no dot makes
		/// IndexOf return -1, and Substring(0, -1) throws.
		/// </summary>
		protected void makePrettyName()
		{
			prettyName = file.Name;
			int dot = prettyName.IndexOf('.');
			prettyName = prettyName.Substring(0, dot);
		}
		
		public FileInfo getFile()
		{
			return file;
		}
		
		protected bool fileExists()
		{
			return file.Exists;
		}
		
		protected bool fileReadOnly()
		{
			return file.IsReadOnly;
		}

		public string FileNameWithoutExtension
		{
			// Cuts at the last dot, unlike makePrettyName, so "Blink.test.ino" gives "Blink.test".
			get { return file.Name.Substring(0, file.Name.LastIndexOf(".")); }
		}
		
		public string getFileName()
		{
			return file.Name;
		}
		
		public string getPrettyName()
		{
			return prettyName;
		}
		
		public string getExtension()
		{
			return extension;
		}
		
		public bool isExtension(string what)
		{
			return extension == what;
		}
		
		public string getProgram()
		{
			return program;
		}
		
		public void setProgram(string replacement)
		{
			program = replacement;
		}
		
		public int getLineCount()
		{
			return countLines(program);
		}
		
		/// <summary>
		/// Counts the pieces after splitting on '\n': "a\nb" gives 2, "a\n" gives 2 and "" gives 1.
		/// A null argument throws.
		/// </summary>
		public static int countLines(string what)
		{
			string[] pieces = what.Split(new char[]{'\n'});
			return pieces.Length;
		}
		
		public void setPreprocOffset(int preprocOffset)
		{
			this.preprocOffset = preprocOffset;
		}

		public int getPreprocOffset()
		{
			return preprocOffset;
		}
		
		public void addPreprocOffset(int extra)
		{
			preprocOffset += extra;
		}
		
		public void load()
		{
			StreamReader reader = null;
			try
			{
				reader = file.OpenText();
				program = reader.ReadToEnd();
				reader.Close();

				if (_ProgramSettings != null)
				{
					bool inhibit = false;

					// Debug commands are added only when the compile property IncludeDebug is
					// exactly "1".
					if (_ProgramSettings.GetCompileProperty("IncludeDebug") == "1") inhibit = true;
					if (inhibit)
					{
						bool main = false;

						// Marks the main file when its base name matches the program Name
						// property, ignoring case.
						if (System.IO.Path.GetFileNameWithoutExtension(file.Name).ToLower() == _ProgramSettings.GetProgramProperty( "Name").ToLower())
						{
							main = true;
						}
						// Header files (".h", in any case) are never rewritten.
						if (file.Extension.ToLower() != ".h")
						{
							DebugWriter debugWriter = new DebugWriter();
							debugWriter.AddDebugCommandsToSource(_ProgramSettings, ref program, file.Name,this.BreakPoints,main);
						}
					}

				}

				// A warning only. The text holding U+FFFD, the Unicode replacement character,
				// stays loaded.
				if (program.IndexOf((char) 65533) != (-1))
				{
					Console.WriteLine(file.Name + " contains unrecognized characters.");
					Console.WriteLine("If this code was created with an older version of Processing,");
					Console.WriteLine("you may need to use File -> Save As (without encoding) in the Visual Studio IDE");
					Console.WriteLine("You may need to delete the bad characters to get rid of this warning.");
					Console.WriteLine();
				}
			}
			catch (Exception)
			{
				try
				{
					// Failures while closing are ignored, so the original error still decides what
					// happens next.
					if (reader != null) reader.Close();
				}
				catch (Exception)
				{
				}
				// Only a failed read is passed on; the text read so far is kept otherwise.
				if (program == null) throw;
			}
		}
	}
}
