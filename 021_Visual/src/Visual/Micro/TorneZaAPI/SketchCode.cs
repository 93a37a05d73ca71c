using System;
using System.Linq;
using System.Text;
using System.IO;
using System.Xml;
using Visual.Micro.ProgramConfiguration;
using Visual.Micro.McuUtils.MicroIO;

namespace Visual.Micro.TorneZaAPI
{
    public class SketchCode
    {
        ProgramSettings _ProgramSettings;
        XmlNodeList _BreakPoints;
        internal string BuildFullName;
        public System.Text.Encoding Encoding { get; set; }
        public XmlNodeList BreakPoints
        {
            get { return _BreakPoints; }
            set { _BreakPoints = value; }
        }

        /**
        * Name the tab should have in an IDE.
        */
        protected string prettyName;
        /**
        * Full name of the file on disk.
        */
        protected FileInfo file;
        /**
        * Extension for this file.
        */
        protected string extension;

        /**
        * Text of the file loaded from disk.
        */
        protected string program;

        /**
        * Offset used while preprocessing. 
        * (added to the current line on compiler errors)
        */
        protected int preprocOffset;

        public String PrettyName
        {
            get { return prettyName; }
            set { prettyName = value; }
        }

        public String FileName
        {
            get
            {
                return file.Name;
            }
        }

        public String FileFullName
        {
            get
            {
                return file.FullName;
            }
        }

        public int PreprocOffset
        {
            get
            {
                return preprocOffset;
            }
            set
            {
                preprocOffset = value;
            }
        }



        public int dbg_preprog_line_count = 0;


        SketchBuilder sketchBuilder = null;


        public SketchCode(FileInfo lfile, SketchBuilder sb, ProgramSettings ps)
        {
            sketchBuilder = sb;
            file = lfile;
            _ProgramSettings = ps;
            InitSketchCode();
        }
        /// <summary>
        /// Breakpoints must be set before InitSketchCode, because load passes them to the debug
        /// writers.
        /// </summary>
        public SketchCode(FileInfo lfile, SketchBuilder sb, ProgramSettings ps, XmlNodeList breakpoints)
        {
            sketchBuilder = sb;
            file = lfile;
            _ProgramSettings = ps;
            BreakPoints = breakpoints;
            InitSketchCode();
        }
        
        public void InitSketchCode()
        {
            extension = file.Extension;
            makePrettyName();

            // Only IOException is caught here, yet load already swallows every exception, so a
            // failed read leaves program null and getProgram returns "".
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
            return file.IsReadOnly;
        }


        //UI customers
        public string FileNameWithoutExtension
        {
            get
            {
                // Throws if the name has no dot, because LastIndexOf returns -1. "a.b.ino" gives
                // "a.b".
                return file.Name.Substring(0, file.Name.LastIndexOf("."));
            }
        }
        public string LibraryPath { get; internal set; }
        public bool IsLibrary { get; internal set; }


        /**
        * Returns the name of the file (without path)
        */
        public String getFileName() {
            return file.Name;
        }

        /**
        * Returns the name that should be displayed on the tab.
        */
        public String getPrettyName() {
            return prettyName;
        }

        /**
        * Return just the extension for this file. Not lowercased.
        */
        public String getExtension() {
            return extension;
        }


        public bool isExtension(String what)
        {
            // Comparison is case-insensitive, so ".INO" matches ".ino"; extension keeps its
            // original case.
            return extension.ToLower() == what.ToLower();
        }


        /**
        * Get the contents of this piece of code.
        */
        public String getProgram()
        {
            // Null is mapped to "" so callers never see null after a failed load.
            return (String.IsNullOrEmpty(program)) ? "" : program;
        }

        /**
        * Replace the text of this piece of code.
        */
        public void setProgram(String replacement) {
            program = replacement;
        }


        /**
        * Get the number of lines of code in this file.
        * This just counts the number of \n characters found in the program.
        * The last line of text doesn't care if it has a newline or not.
        */
        public int getLineCount() {
            // countLines calls Split on its argument, so this throws when program is still null;
            // getProgram avoids that case.
            return countLines(program);
        }

        public static int countLines(String what)
        {
            // The count is the number of pieces, so text with no newline counts 1, "a\nb\n" counts
            // 3, and an empty string counts 1.
            String[] lines = what.Split('\n');

            return lines.Length;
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
            // Offsets accumulate; setPreprocOffset replaces the value while this adds to it.
            preprocOffset += extra;
        }

        /**
        * Load this piece of code from disk.
        */
        public void load()
        {
            String loadedText = null;
            try
            {

                // Reads the file with its detected encoding; the board preference
                // "vm.compiler.use_file_own_encoding" is passed through to decide whether the
                // file's own encoding is honoured.
                Visual.Micro.McuUtils.MicroIO.FileHelper.FileTextWithEncoding fte = Visual.Micro.McuUtils.MicroIO.FileHelper.ReadAllTextWithEncoding(file.FullName, null, sketchBuilder.boardPreferences.getBool("vm.compiler.use_file_own_encoding"));
                Encoding = fte.Encoding;
                program = fte.Text;
                loadedText = program;

                // The first file loaded fixes the builder's InoFileEncoding; later files never
                // overwrite it, so load order decides which encoding the builder keeps.
                if (sketchBuilder.InoFileEncoding == null)
                    sketchBuilder.InoFileEncoding = Encoding;

                if (_ProgramSettings != null)
                {
                    // Two exclusive debug paths: DebugEnabled "2" together with IsGdb "1" takes
                    // the Analytica writer, every other combination falls to the IncludeDebug
                    // checks below.
                    if (_ProgramSettings.GetDebugProperty("DebugEnabled") == "2" && 
                        _ProgramSettings.GetDebugProperty("IsGdb") == "1")
                    {
                        bool ok = false;
                        // Only the file whose name without extension matches the program name,
                        // compared case-insensitively, is instrumented on this path; all other
                        // files are left untouched.
                        if (Path.GetFileNameWithoutExtension(file.Name).ToLower() ==
                            _ProgramSettings.GetProgramProperty("Name").ToLower())//ok for pure embedded
                        {
                            ok = true;
                        }
                        if (ok)
                        {
                            //.S(c,cpp) .h .ipp

                            if (file.Extension.ToLower() != ".c" && 
                                file.Extension.ToLower() != ".h" && 
                                file.Extension.ToLower() != ".hh" && 
                                file.Extension.ToLower() != ".hpp" && 
                                file.Extension.ToLower() != ".ipp" && 
                                file.Extension.ToLower() != ".s" && 
                                file.Extension.ToLower() != ".inc")
                            {
                                //ALL ok (but c-lib files, so we avoid special characters (like catch(...))
                                DebugWriter dw = new DebugWriter();
                                // Reset before each rewrite so the count reflects only the lines
                                // this pass inserts, not lines from an earlier load of the same
                                // object.
                                dbg_preprog_line_count = 0;
                                dw.AddDebugAnalyticaCommandsToSource(_ProgramSettings, ref program, file.Name, BreakPoints, ok, ref dbg_preprog_line_count);
                            }
                        }
                    }
                    else
                    {
                        bool ok = false;

                        // IncludeDebug "request" counts only when IsGdb is "1", and IncludeDebug
                        // "1" only when IsGdb is not "1"; any other pairing leaves ok false and
                        // the text unchanged.
                        if ((_ProgramSettings.GetCompileProperty("IncludeDebug") == "request") && (
                            _ProgramSettings.GetDebugProperty("IsGdb") == "1"))
                        {//ok for pure embedded     
                            ok = true;
                        }

                        if ((_ProgramSettings.GetCompileProperty("IncludeDebug") == "1") &&
                            (_ProgramSettings.GetDebugProperty("IsGdb") != "1"))
                        {//ok for standard (not pure gdb) embedded        
                            ok = true;
                        }

                        if (ok)
                        {

                            // Tells the writer whether this is the main file named after the
                            // program; unlike the Analytica path, other files are still
                            // instrumented here.
                            bool first_file = false;
                            if (Path.GetFileNameWithoutExtension(file.Name).ToLower() ==
                                _ProgramSettings.GetProgramProperty("Name").ToLower())//ok for pure embedded
                            {//main ino file
                                first_file = true;
                            }

                            // As on the Analytica path, ".h" is excluded here too, so headers are
                            // never rewritten on this path.
                            if (file.Extension.ToLower() != ".c" &&
                                file.Extension.ToLower() != ".h" &&
                                file.Extension.ToLower() != ".hh" &&
                                file.Extension.ToLower() != ".hpp" &&
                                file.Extension.ToLower() != ".ipp" &&
                                file.Extension.ToLower() != ".s" &&
                                file.Extension.ToLower() != ".inc")
                            {

                                DebugWriter dw = new DebugWriter();
                                dbg_preprog_line_count = 0;

                                // Both flags are cleared to "0" before the writer runs, so any
                                // value left afterwards comes from this file's pass.
                                _ProgramSettings.SetDebugProperty("RuntimeWriterMissingSetup", "0");
                                _ProgramSettings.SetDebugProperty("RuntimeWriterMissingLoop", "0");
                                // program is rewritten in place; getLineCount afterwards counts
                                // the instrumented text, and dbg_preprog_line_count holds what the
                                // writer reports through its ref argument.
                                dw.AddDebugCommandsToSource(_ProgramSettings, ref program, file.Name, BreakPoints, first_file, ref dbg_preprog_line_count);
                            }
                        }
                    }
                }

			} catch (Exception ex)
			{
				Console.WriteLine("Error while loading code " + file.Name + ": " + ex.Message);
				program = loadedText;
			}
        }



    }
}
