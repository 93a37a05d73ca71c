/*
 * Represents one source file of a program. Construction records the file and settings, sets the
 * pretty name to the file name, and reads the whole text into program. When settings are given and
 * the IncludeDebug compile property is "1", the text of each file that is not a .h or .hh header
 * is passed by reference to DebugWriter, which may rewrite it. The breakpoints and a flag saying
 * whether the file is the root go along with it. The preprocessing offset is a plain counter that
 * callers set or add to.
 */
using System;
using System.IO;
using System.Xml;
using Visual.Micro.ProgramConfiguration;

namespace processing.app
{
    public class SketchCode
    {
        XmlNodeList _BreakPoints;
        public XmlNodeList BreakPoints
        {
            get { return _BreakPoints; }
            set { _BreakPoints = value; }
        }

        ProgramSettings _ProgramSettings;
        string prettyName;
        FileInfo file;
        string extension;
        string program;
        int preprocOffset;

        #region Objects

        /// <summary>
        /// pretty name (the file name including its extension)
        /// </summary>
        public string PrettyName
        {
            get { return prettyName; }
            set { prettyName = value; }
        }

        public string FileName
        {
            get { return file.Name; }
        }

        public int PreprocOffset
        {
            get { return preprocOffset; }
            set { preprocOffset = value; }
        }

        #endregion

        #region Constructors (2)

        public SketchCode(FileInfo lfile, ProgramSettings ps)
        {
            file = lfile;
            _ProgramSettings = ps;
            // This constructor leaves BreakPoints null.
            InitSketchCode();
        }

        public SketchCode(FileInfo lfile, ProgramSettings ps, XmlNodeList breakpoints)
        {
            file = lfile;
            _ProgramSettings = ps;
            // BreakPoints must be assigned before InitSketchCode, because load passes them to the
            // debug writer.
            BreakPoints = breakpoints;
            InitSketchCode();
        }
        #endregion

        #region Methods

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

        protected void makePrettyName()
        {
            prettyName = file.Name;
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
             return  file.IsReadOnly;
        }

        public string FileNameWithoutExtension
        {
            get
            {
               // Cuts at the last dot, so "a.b.ino" gives "a.b". A name with no dot makes
               // Substring throw.
               return  file.Name.Substring(0, file.Name.LastIndexOf("."));
            }
        }

        public string getFileName()
        {
            return file.Name;
        }

        /// <summary>
         /// Get the name of this code, including its extension. 
         /// </summary>
        public string getPrettyName()
        {
            return prettyName;
        }

        public string getExtension()
        {
            return extension;
        }

        public bool isExtension(String what)
        {
            // The comparison ignores case and extension keeps its leading dot, so callers pass
            // values such as ".cpp".
            return extension.ToLower() == what.ToLower();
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
            // Throws if program is null, which it stays when the first load fails.
            return countLines(program);
        }

        public static int countLines(String what)
        {
            // Counts the pieces between '\n' characters. "a\nb\n" gives 3 and an empty string
            // gives 1.
            string[] lineBreaks = what.Split('\n');
            return lineBreaks.Length;
        }

        public void setPreprocOffset(int preprocOffset)
        {
            this.preprocOffset = preprocOffset;
        }

        public int getPreprocOffset()
        {
            return preprocOffset;
        }

        /// <summary>
        /// Adds to the current offset; negative values reduce it.
        /// </summary>
        public void addPreprocOffset(int extra)
        {
            preprocOffset += extra;
        }

        public  void load()
        {
            // Starts as null so the catch block can tell whether a reader was opened.
            StreamReader reader = null;
            try
            {
                reader = file.OpenText();
                program = reader.ReadToEnd();
                // The reader is closed before the debug processing, so the file is released even
                // if that step fails.
                reader.Close();

                if (_ProgramSettings != null)
                {
                    bool includeDebug = false;
                    if (_ProgramSettings.GetCompileProperty("IncludeDebug") == "1")
                        includeDebug = true;

                    if (includeDebug)
                    {
                        bool isRoot = false;
                        // The file is the root when its name without extension equals the
                        // program's Name property, ignoring case. For example, "Blink.ino" matches
                        // the Name "blink".
                        if (Path.GetFileNameWithoutExtension(file.Name).ToLower() == _ProgramSettings.GetProgramProperty("Name").ToLower())
                        {
                            isRoot = true;
                        }

                        if (file.Extension.ToLower() != ".h" && file.Extension.ToLower() != ".hh")
                        {
                            Visual.Micro.DebugWriter w = new Visual.Micro.DebugWriter();
                            // The text is passed by reference, so the instrumented source replaces
                            // program.
                            w.AddDebugCommandsToSource(_ProgramSettings, ref program, file.Name, BreakPoints, isRoot);
                        }
                    }
                }

                // U+FFFD is the replacement character that decoding puts in for invalid bytes. The
                // text is kept and only a warning is printed.
                if (program.IndexOf('\uFFFD') != -1)
                {
                    Console.WriteLine(file.Name + " contains unrecognized characters.");
                    Console.WriteLine("If this code was created with an older version of Processing,");
                    Console.WriteLine("you may need to use File -> Save As (without encoding) in the Visual Studio IDE");
                    Console.WriteLine("You may need to delete the bad characters to get rid of this warning.");
                    Console.WriteLine();
                }
            }
            catch (Exception ex)
            {
                // Errors are logged and not rethrown. program keeps its previous value, which is
                // null if this is the first load.
                Console.WriteLine("Error while loading code " + file.Name + ": " + ex.Message);
                try
                {
                    if (reader != null)
                        reader.Close();
                }
                catch (Exception) { }
            }
        }
        #endregion
    }
}
