/*
 * Turns sketch source into a C++ file for a board build. It collects #include names, generates
 * forward declarations for function definitions, and writes the program with a core header and
 * those declarations inserted after the leading comments and directives. writePrefix must run
 * before write: writePrefix fills prototypes and programImports, stores the program, build path
 * and sketch name, and opens the output stream, which write then fills, ends with an optional
 * footer and closes. The program, build path and sketch name are static, so every instance shares
 * them.
 */
namespace processing.app {
    using System;
    using System.Collections.Generic;
    using System.Text;
    using System.IO;
    using System.Text.RegularExpressions;

    public class PdePreprocessor {
        /// <summary>
        /// After writePrefix, holds the number of entries in prototypes, counting both the
        /// generated declarations and the inserted morePrefix lines.
        /// </summary>
        public int prototypeCount = 0;
        public int headerCount = 1;
        /// <summary>
        /// Set by writeProgram to the number of newline-separated pieces in the declaration block,
        /// which is one more than the entry count because each entry ends with a newline.
        /// </summary>
        public int nPrototypeLines = 0;


        public List<string> prototypes;
        public List<string> programImports;
        public List<string> codeFolderImports;

        private String indent;

        private FileStream stream = null;
        /// <summary>
        /// Static, like buildPath and sketchName, so a later writePrefix on any instance replaces
        /// what an earlier instance's write would emit.
        /// </summary>
        static private string theProgram;
        private SketchEditor _editor;
        static private string buildPath;
        static private string sketchName;

        public PdePreprocessor(SketchEditor editor) {
            _editor = editor;
        }

        public string stripOrinalArduinoCodeForReference(string sIn)
        {
            String s = "('.')";
            s += "|(\"(?:[^\"\\\\]|\\\\.)*\")";
            s += "|(//.*?$)|(/\\*[^*]*(?:\\*(?!/)[^*]*)*\\*/)";
            s += "|(^\\s*#.*?$)";   // don't remove the import statements
            return "";
        }

        /// <summary>
        /// Multiline lets $ end a // comment at its own line, since . never crosses a newline. The
        /// block pattern allows stars inside the comment without ending early.
        /// </summary>
        static public String stripComments(String sIn) {
            String s = "";
            // Each // or /* */ comment is replaced by a single space.
            s += "(//.*?$)|(/\\*[^*]*(?:\\*(?!/)[^*]*)*\\*/)";
            RegexOptions options = RegexOptions.Multiline;
            Regex re = new Regex(s, options);
            return re.Replace(sIn, " ");
        }

        /// <summary>
        /// Replaces char literals, string literals (escaped quotes included), comments and whole
        /// lines whose first non-blank character is # with one space each. Literals are matched in
        /// the same pass, so a // or brace inside a string is consumed with the string.
        /// </summary>
        public String strip(String sIn) {
            String s = "('.')";
            s += "|(\"(?:[^\"\\\\]|\\\\.)*\")";
            s += "|(//.*?$)|(/\\*[^*]*(?:\\*(?!/)[^*]*)*\\*/)";
            s += "|(^\\s*#.*?$)";   // don't remove the import statements
            RegexOptions options = RegexOptions.Multiline;
            Regex re = new Regex(s, options);
            return re.Replace(sIn, " ");
        }

        /// <summary>
        /// Empties every top-level brace body while keeping the braces. For example, "void
        /// f(){a{b}}int x;" becomes "void f(){}int x;", because text is written only at depth 0.
        /// </summary>
        private String collapseBraces(String sIn) {
            StringWriter writer = new StringWriter();
            int depth = 0;
            int start = 0;
            for (int i = 0; i < sIn.Length; i++) {
                if (sIn[i] == '{') {
                    if (depth == 0) {
                        try {
                            writer.Write(sIn.Substring(start, i - start + 1));
                        }
                        catch (Exception e) {
                            throw new Exception("Error collapsing braces for arduino prototypes", e);
                        }
                    }
                    depth++;
                }
                if (sIn[i] == '}') {
                    depth--;
                    if (depth == 0) {
                        // Starting the next segment at the closing brace keeps that brace in the
                        // output.
                        start = i;
                    }
                }
            }
            // Writes the text after the last top-level block; with no braces at all, this is the
            // whole input.
            writer.Write(sIn.Substring(start));
            return writer.ToString();
        }

        public List<string> getPrototypes(String sIn) {
            // collapse member function bodies
            sIn = collapseBraces(strip(sIn));
            // The strip before collapsing stops braces inside strings, chars and comments from
            // changing the depth count.
            sIn = strip(sIn);
            // Matches a type word, a name with any modifiers, and a parenthesized parameter list,
            // but only when an opening brace follows, so declarations ending in ; are not taken.
            // For "int add(int a, int b) {" the match is "int add(int a, int b)".
            Regex re = new Regex("[\\w\\[\\]\\*]+\\s+[&\\[\\]\\*\\w\\s]+\\([&,\\[\\]\\*\\w\\s]*\\)(?=\\s*\\{)", RegexOptions.Singleline);
            List<string> prototypes = new List<string>();
            // Removing \r lets CRLF text match the same way as LF text.
            MatchCollection matches = re.Matches(sIn.Replace("\r", ""));
            for (int i = 0; i < matches.Count; i++) {
                string prototype = matches[i].Value.Replace("\n", " ").Replace("{", " ");
                // setup and loop get a bare // line instead of a declaration. All spaces and tabs
                // are removed before comparing, so "void  setup ( )" also counts.
                if (prototype.Trim().Replace(" ", "").Replace("\t", "") == "voidsetup()" ||
                    prototype.Trim().Replace(" ", "").Replace("\t", "") == "voidloop()")
                    prototypes.Add("//");
                else
                    prototypes.Add(prototype + ";");
            }
            return prototypes;
        }

        /// <summary>
        /// nPrototypeLines changes only in writeProgram, so on a new instance this returns 1.
        /// FileMode.Create overwrites an existing &lt;sketchName&gt;.cpp in the build path.
        /// </summary>
        public int writePrefix(String program, String BuildPath, String SketchName, string[] codeFolderPackages, String morePrefix,bool autoGenPrototypes)
        {
            buildPath = BuildPath;
            sketchName = SketchName;
            program += "\n";
            if (_editor.SubstitueUnicode)
                program = substituteUnicode(program);
            // Captures the name between <> or quotes in each #include at line start; for example,
            // "#include <Wire.h>" adds "Wire.h". morePrefix is searched first, so its includes
            // come first.
            String s = @"^\s*#include\s+[<""](\S+)["">]";
            programImports = new List<String>();
            Regex r = new Regex(s, RegexOptions.Multiline);
            MatchCollection matches = r.Matches(morePrefix + "\n" + program);
            if (matches != null)
                for (int i = 0; i < matches.Count; i++)
                    programImports.Add(matches[i].Groups[1].Value);

            codeFolderImports = new List<String>();
            theProgram = program;
            if (autoGenPrototypes)
            {
                prototypes = getPrototypes(program);
            }
            else
            {
                prototypes = new List<string>();
            }
            this.prototypeCount = prototypes.Count;
            string[] lines = morePrefix.Split('\n');
            // Inserting at index 0 while walking backwards keeps morePrefix lines in their
            // original order ahead of the generated declarations, so "a\nb" gives [a, b, ...].
            // Splitting on \n means an empty morePrefix still adds one empty line.
            for (int i = lines.Length - 1; i >= 0; i--)
            {
                string line = lines[i];
                this.prototypes.Insert(0, line);
                this.prototypeCount++;
            }
            this.stream = new FileStream(buildPath + System.IO.Path.DirectorySeparatorChar + sketchName + ".cpp", FileMode.Create);
            return headerCount + nPrototypeLines;
        }

        private static String substituteUnicode(String program)
        {
            // check for non-ascii chars (these will be/should be in unicode format)
            int unicodeCount = 0;
            for (int i = 0; i < program.Length; i++)
                if (program[i] > '\u007F') unicodeCount++;

            // if non-ascii chars are in there, convert to unicode escapes
            if (unicodeCount != 0)
            {
                // add unicode for chars that need it
                int index = 0;
                // Each escape is six chars replacing one, so five extra per counted char always
                // fits. A no-break space uses less, and the unused tail is dropped by new
                // String(c, 0, index).
                char[] c = new char[program.Length + unicodeCount * 5]; // 6 chars for escape +5 for \ u nnnn (ok since using backspace)
                for (int i = 0; i < program.Length; i++)
                {
                    if (program[i] < '\u0080')
                    {
                        c[index++] = program[i];
                    }
                    else if (program[i] == '\u00A0')
                    {  // check for non-breakable space (Alt-Space in Mac OS X)
                        c[index++] = ' '; //replace it with standard space (otherwise Arduino gcc will fail with non-ascii character
                    }
                    else
                    {
                        int ch = program[i];
                        c[index++] = '\\';
                        c[index++] = 'u';
                        char[] charHex = ch.ToString("X").ToCharArray();
                        for (int h = 0; h < 4 - charHex.Length; h++)
                            c[index++] = '0';
                        Array.Copy(charHex, 0, c, index, charHex.Length);
                        index += charHex.Length;
                    }
                }
                program = new String(c, 0, index);
            }
            return program;
        }

        /// <summary>
        /// Needs stream, theProgram and prototypes from writePrefix. Because the stream is closed
        /// here, each writePrefix supports one write.
        /// </summary>
        public String write() {
            this.writeProgram(stream, theProgram, prototypes);
            this.writeFooter(stream);
            stream.Close();
            return sketchName;
        }

        private static void AddText(FileStream fs, String value) {
            Encoding utf;
            byte[] info;
            // The true flag only affects GetPreamble; GetBytes adds no byte-order mark, so none is
            // written.
            utf = new UTF8Encoding(true);
            info = utf.GetBytes(value);
            fs.Write(info, 0, info.Length);
        }

        protected void writeProgram(FileStream streamOut, String program, List<String> prototypes) {
            Board board = _editor.getBoardPreferences();
            // p is the offset where the core include and declarations go; everything before it is
            // copied unchanged.
            int p = firstStatement(program);
            String before = program.Substring(0, p);
            AddText(streamOut, before);
            String sCommmentOut = "";
            // When build.nocore is "true", the core include line is still written, but prefixed
            // with //.
            if (board.get("build.nocore") == "true")
                sCommmentOut = "//";
            AddText(streamOut, sCommmentOut + "#include \"" + board.includeCoreHeaderName + "\"" + Environment.NewLine);
            String prototypesStr = "";
            for (int i = 0; i < prototypes.Count; i++) {
                prototypesStr += prototypes[i] + Environment.NewLine;
            }
            nPrototypeLines = prototypesStr.Split('\n').Length;
            AddText(streamOut, prototypesStr);
            AddText(streamOut, program.Substring(p));
        }

        public String getPrototypesAsSource()
        {
            // Builds the same block that writeProgram puts into the file, with one entry per line.
            String sPrototypesStr = "";
            for (int i = 0; i < prototypes.Count; i++)
            {
                sPrototypesStr += prototypes[i] + Environment.NewLine;
            }
            return sPrototypesStr;
        }
        protected void writeFooter(FileStream streamOut)
        {
            Board board = _editor.getBoardPreferences();
            // A non-empty vm.combine.suffix.resolved value is read as a file path, and that file's
            // text is appended after a CRLF.
            if (board.get("vm.combine.suffix.resolved") != "")
            {
                string footerText = File.ReadAllText(board.get("vm.combine.suffix.resolved"));
                AddText(stream, "\r\n" + footerText);
            }
        }

        /// <summary>
        /// Null until writePrefix has run.
        /// </summary>
        public List<string> getExtraImports() {
            return programImports;
        }

        public int firstStatement(String sIn)
        {
            string headersend = "/*[VM_DEBUG_HEADERS_END]*/"; // do not alter this!!!
            int headersendPos = sIn.IndexOf(headersend);
            // A marker at index 0 or a missing marker leaves the scan on the whole text. Otherwise
            // the scan starts one character before the marker, and headersendPos is added back at
            // the end.
            if (headersendPos > 0)
            {
                sIn = sIn.Substring(headersendPos - 1);//-1 means we insert the alternate headers before the debug headers
                headersendPos--;
            }

            String s = @"\s+";
            s += @"|(/\*[^*]*(?:\*(?!/)[^*]*)*\*/)|(//.*?$)";
            // The # alternative follows backslash-newline continuations, so a multi-line #define
            // is skipped as one directive.
            s += @"|(#(?:\\\r?\n|.)*)";
            RegexOptions options = RegexOptions.Multiline;
            Regex re = new Regex(s, options);
            MatchCollection mc = re.Matches(sIn);
            int p = 0;
            for (int i = 0; i < mc.Count; i++) {
                // Stops at the first gap between matches, which is the first character that is not
                // whitespace, comment or directive.
                if (mc[i].Index != p) break;
                p = mc[i].Index + mc[i].Length;
            }
            if (headersendPos < 0)
                headersendPos = 0;
            return p + headersendPos;
        }
    }
}
