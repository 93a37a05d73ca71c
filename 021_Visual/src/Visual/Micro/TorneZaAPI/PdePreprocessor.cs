/*
 * Builds the single C++ source compiled for a sketch. writePrefix stores the build path and sketch
 * name, may escape non-ASCII characters, collects #include names and builds the prototype list. It
 * builds that list either from a regex scan of function definitions or from GccE_Prototypes when
 * that ctags list was set first. write, called afterwards, emits the core header include, the
 * program up to its first statement or first prototyped function, the prototypes it lacks, a #line
 * directive, the rest of the program and an optional suffix file. Instance fields carry the
 * prototypes and the insertion signature between the two calls, and static fields cache the last
 * comment-stripped program.
 */
using Microsoft.Win32;
using System;
using System.CodeDom.Compiler;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Text.RegularExpressions;
using System.Windows.Forms;
using Debugger = System.Diagnostics.Debugger;
using System.Linq;
using Visual.Micro.Processing.Sketch;
using Visual.Micro.Utils;

namespace Visual.Micro.TorneZaAPI
{
    public class PdePreprocessor
    {
        /// <summary>
        /// Value returned by writePrefix: headerCount plus nPrototypeLines. nPrototypeLines is only
        /// set by writeProgram, so it reflects the most recent write on this instance.
        /// </summary>
        public int totalExtraLineCount = 0;

        /// <summary>
        /// Number of lines in the prototype block last emitted by writeProgram, counted as the
        /// pieces of a split on '\n'. It is left unchanged when that block is blank.
        /// </summary>
        public int nPrototypeLines;
        /// <summary>
        /// Set by writePrefix: any morePrefix lines first, then the discovered prototypes. write
        /// reads this list, so writePrefix must run before it.
        /// </summary>
        public List<string> prototypes;
        public List<string> programImports = new List<string>();
        public List<string> codeFolderImports = new List<string>();

        private string buildPath;
        private string sketchName;
        private SketchEditor _editor;
        /// <summary>
        /// The first non-empty value ever assigned is also kept in _theProgramOriginal, and later
        /// assignments change only _theProgram.
        /// </summary>
        private string theProgram { get {return _theProgram;} set {_theProgram = value; if (_theProgramOriginal=="") _theProgramOriginal= value;} }
        private string theProgramOriginal { get {return _theProgramOriginal;} }
        public PdePreprocessor(SketchEditor editor)
        {
            _editor = editor;
        }

        /// <summary>
        /// Set by writePrefix to the discovered prototypes plus one for each morePrefix line, blank
        /// lines included.
        /// </summary>
        public int prototypeCount = 0;
        /// <summary>
        /// Subtracted in writeProgram when computing the #line number, and added into
        /// totalExtraLineCount.
        /// </summary>
        public int headerCount = 1;
        private string _theProgramOriginal = "";
        private string _theProgram = "";
        public String strip(String sIn)
        {
            String s = "('.')"; // single quote char
            s += "|(\"(?:[^\"\\\\]|\\\\.)*\")"; // quoted strings
            s += "|(//.*?$)|(/\\*[^*]*(?:\\*(?!/)[^*]*)*\\*/)"; // comments
            s += "|(^\\s*#.*?$)"; // macros
            Regex re = new Regex(s, RegexOptions.Multiline);

            return re.Replace(sIn, " ");
        }
        String firstPrototypeLineSignature="";


        /// <summary>
        /// Drops everything inside each top-level brace block but keeps the braces, so the later
        /// regex sees only top-level definitions. depth counts open braces. On a top-level '{' the
        /// text from last through that brace is written, and when depth falls back to zero, last
        /// moves to the closing '}'. Example: void f(){ if(a){b;} } int x; becomes void f(){} int
        /// x;.
        /// </summary>
        private String collapseBraces(String sIn)
        {
            StringWriter streamOut = new StringWriter();

            int depth = 0;
            int last = 0;
            for (int i = 0; i < sIn.Length; i++)
            {
                if (sIn[i] == '{')
                {
                    if (depth == 0)
                    {
                        try
                        {
                            streamOut.Write(sIn.Substring(last, i - last + 1));
                        }
                        catch (Exception e)
                        {
                            throw new Exception("Error collapsing braces for arduino prototypes", e);
                        }
                    }
                    depth++;
                }
                if (sIn[i] == '}')
                {
                    depth--;
                    if (depth == 0)
                    {
                        last = i;
                    }
                }
            }
            // Writes the text after the last top-level block, starting with its closing brace.
            streamOut.Write(sIn.Substring(last));
            return streamOut.ToString();
        }

        private Visual.Micro.Processing.Sketch.SketchCompilerCTagsRunner.CTag firstPrototypeCTag = null;
        /// <summary>
        /// Returns ';'-terminated prototypes for functions defined without a matching declaration.
        /// Strings, comments and macros are blanked, block bodies collapsed, then the regex finds a
        /// return type, a name and a parameter list followed by '{'. Example: int add(int a, int b)
        /// { yields int add(int a, int b); unless intadd(inta,intb); already occurs in the source
        /// with spaces and tabs removed.
        /// </summary>
        public List<string> getPrototypes(String sIn)
        {
            firstPrototypeLineSignature = "";
            string sIn_with_comments = sIn;
            sIn = collapseBraces(strip(sIn));
            sIn = strip(sIn);
            // The lookahead (?=\s*\{) requires the parameter list to be followed by an opening
            // brace, so declarations ending in ';' do not match.
            Regex regex = new Regex("[\\w\\[\\]\\*]+\\s+[&\\[\\]\\*\\w\\s]+\\([&:,\\[\\]\\*\\w\\s]*[\\.{3}]*\\)(?=\\s*\\{)", RegexOptions.Singleline);
            // Spaces and tabs are removed but line breaks are kept. Used to look for an existing
            // declaration of each matched signature.
            string sIn_trimmed = sIn.Trim().Replace(" ", "").Replace("\t", "");
            List<String> matched1 = new List<string>();
            List<String> matched2 = new List<string>();
            // Carriage returns are removed so the matched text contains only \n line breaks.
            MatchCollection matches = regex.Matches(sIn.Replace("\r", ""));
            for (int i = 0; i < matches.Count; i++)
            {
                String signature = matches[i].Value.Replace("\n", " ").Replace("{", " ");
                string signature_compressed = signature.Trim().Replace(" ", "").Replace("\t", "");
                // Matches that are only whitespace, and else if blocks (which fit the pattern with
                // else as the return type), produce a // placeholder instead of a prototype.
                if (string.IsNullOrEmpty(signature_compressed))
                {
                    matched1.Add("//");
                    matched2.Add(matches[i].Value);
                }
                else if (signature.Contains("else if"))
                {
                    matched1.Add("//");
                    matched2.Add(matches[i].Value);
                }
                else if (signature_compressed.Contains("elseif("))
                {
                    matched1.Add("//");
                    matched2.Add(matches[i].Value);
                }
                else
                {
                    // Added only when the whitespace-free signature plus ';' is not already in the
                    // source. The first such match's text is kept in firstPrototypeLineSignature
                    // so writeProgram can insert prototypes just before that definition.
                    if ( sIn_trimmed.IndexOf(signature_compressed + ";")==-1)
                    {
                        if (String.IsNullOrEmpty(firstPrototypeLineSignature)) firstPrototypeLineSignature = matches[i].Value; // store the first automatic prototype declared, as we gonna reference it later for statement position
                        matched1.Add(signature + ";");
                        matched2.Add(matches[i].Value);
                    }
                }

            }

            // When a ctags list has been supplied, the regex results are discarded. The prototypes
            // come from its entries not marked SkipMe, in list order, and the first of them
            // supplies firstPrototypeCTag and the position signature.
            if (GccE_Prototypes != null)
            {
                firstPrototypeLineSignature = "";
                int g = 0;
                List<string> ctag_prototypes = new List<string>();
                foreach (Visual.Micro.Processing.Sketch.SketchCompilerCTagsRunner.CTag ct in GccE_Prototypes)
                {
                    if (!ct.SkipMe)
                    {
                        if (String.IsNullOrEmpty(firstPrototypeLineSignature))
                        {
                            firstPrototypeCTag = ct;
                            firstPrototypeLineSignature = ct.OrigCode; // store the first automatic prototype declared, as we gonna reference it later for statement position
                        }
                        bool m = false;
                        string codeShorn = "";
                        bool ctag_code_is_static = false;
                        bool ctag_prototype_is_static = false;
                        Match regex_ctag_prototype_is_static = null;
                        try
                        {
                            // m is true when the prototype has '=' followed by whitespace or '*'
                            // and more text, as with a default argument such as int x = 5; such
                            // prototypes are left out. Regex failures are swallowed and leave
                            // these flags at their defaults.
                            m = Regex.IsMatch(ct.Prototype, "\\s*=[\\s*][^\\,\\)$]+");
                            codeShorn = Regex.Replace(ct.Code, "\\s*=[\\s*][^\\,\\)$]+", "");
                            ctag_code_is_static = Regex.IsMatch(ct.Code, "(\\s*static\\s)+");
                            ctag_prototype_is_static = Regex.IsMatch(ct.Prototype, "(\\s*static\\s)+");
                            // Captures any leading word plus the static keywords at the start of
                            // the definition, such as static from static void f(), so they can
                            // prefix a prototype that lacks them.
                            regex_ctag_prototype_is_static = Regex.Match(ct.Code, "^\\w*(\\s*static\\s)+");
                        }
                        catch (Exception ex)
                        {
                        }
                        if (ctag_code_is_static && !ctag_prototype_is_static)
                        {
                            // Example: code static int f() with prototype int f() becomes "static
                            // int f()", the captured trailing space plus the format's separator.
                            ct.Prototype = string.Format("{0} {1}", regex_ctag_prototype_is_static.Value, ct.Prototype);
                        }
                        if (!m)
                        {
                            ctag_prototypes.Add(ct.Prototype);
                        }
                    }
                }
                matched1 = ctag_prototypes;
            }
            return matched1;
        }
        /// <summary>
        /// Prepares all state that write needs and returns totalExtraLineCount. When
        /// autoGenPrototypes is false, only the morePrefix lines end up in prototypes.
        /// </summary>
        public int writePrefix(String program, String BuildPath, String SketchName, string[] codeFolderPackages, String morePrefix, bool autoGenPrototypes, bool alwaysUseRegExToFindIncludes)
        {
            buildPath = BuildPath;
            sketchName = SketchName;

            program += "\n" ; // to give minimal room for #include statements
            if (_editor.SubstitueUnicode)
            {
                program = substituteUnicode(program);
            }

            string comment_free = program;
            // The stripped text is cached in static fields shared by every instance, so an
            // identical program reuses it instead of being stripped again. If stripping throws,
            // the cache is not updated and comment_free is used as it stands.
            if (program == CachedProgramCode)
            {
                comment_free = CachedProgramCodeWithoutComment;
            }
            else
            {
                try
                {
                    Visual.Micro.Utils.CodeTextManipluation.stripComments(ref comment_free);
                    CachedProgramCodeWithoutComment = comment_free;
                    CachedProgramCode = program;
                }
                catch
                {
                }
            }
            programImports = new List<string>();
            // Captures the name between <> or "" of an #include at the start of a line, such as
            // Servo.h from #include <Servo.h>. morePrefix is searched together with the stripped
            // program.
            String regexp = "^\\s*#include\\s+[<\"](\\S+)[\">]";
            Regex re = new Regex(regexp, RegexOptions.Multiline);

            MatchCollection mc = re.Matches(morePrefix+"\n" +comment_free);
            if (mc != null)
            {
                for (int i = 0; i < mc.Count; i++)
                {
                    String file_included = mc[i].Groups[1].Value;

                    // A plain include name is left to the compiler when the board enables include
                    // auto-discovery, has a non-empty macros recipe and the caller did not force
                    // regex discovery. In every other case, including any name with a path
                    // separator, the name is added once unless a file of that name exists in the
                    // sketch folder.
                    if (_editor.boardPreferences.get("vm.runtime.compiler.auto_discover_includes") == "true" && 
                        _editor.boardPreferences.get("recipe.preproc.macros") != "" && !alwaysUseRegExToFindIncludes &&
                        !file_included.Contains("\\") && !file_included.Contains("/") )
                    {
                        // we trust compiler
                    }
                    else
                    {
                        if (!File.Exists(this._editor.SketchPath + System.IO.Path.DirectorySeparatorChar + file_included))
                            if (programImports.IndexOf(file_included) == -1) programImports.Add(file_included);
                    }
                }
            }

            codeFolderImports = new List<string>();
            // The stored program keeps its comments; writeProgram strips them itself.
            theProgram = program;
            if (autoGenPrototypes)
            {
                try
                {
                    // With the ctags parser enabled but no ctags list yet, no prototypes are made.
                    // If the check or getPrototypes throws, getPrototypes runs again outside the
                    // try, so a second failure reaches the caller.
                    if (GccE_Prototypes != null || !_editor.Sketch.UseGccCtagsPrototypesDiscoveryParser())
                        prototypes = getPrototypes(program);
                    else
                        prototypes = new List<string>();
                }
                catch
                {
                    prototypes = getPrototypes(program);
                }
            }
            else
            {
                prototypes = new List<string>();
            }
            prototypeCount = prototypes.Count;
            // Inserting from the last line backwards at index 0 keeps the morePrefix order: a\nb
            // gives [a, b, ...prototypes]. A blank morePrefix still adds one empty entry, which
            // writeProgram skips.
            String[] morePrefixPrototypes = morePrefix.Split('\n');
            for (int i = morePrefixPrototypes.Length - 1; i >= 0; i--)
            {
                prototypes.Insert(0, morePrefixPrototypes[i]);
                prototypeCount++;
            }

            totalExtraLineCount = headerCount + nPrototypeLines;
            return totalExtraLineCount;
        }

        /// <summary>
        /// Shared by every instance: the last program text passed through stripComments, and its
        /// stripped result.
        /// </summary>
        private static string CachedProgramCodeWithoutComment = "";
        private static string CachedProgramCode = "";
        public int GccE_PrototypeInsertionPoint = -1;
        /// <summary>
        /// When this is non-null before writePrefix, getPrototypes builds prototypes from these
        /// ctags entries instead of the regex scan.
        /// </summary>
        public List<Visual.Micro.Processing.Sketch.SketchCompilerCTagsRunner.CTag> GccE_Prototypes = null;

        private static String substituteUnicode(String program)
        {
            // check for non-ascii chars (above 128)
            int nonAscii = 0;
            for (int i = 0; i < program.Length; i++)
            {
                if (program[i] > 127) nonAscii++;
            }
            if (nonAscii != 0)
            {
                int p = 0;
                char[] c2 = new char[program.Length + nonAscii * 5];  // up to 6 chars per
                for (int i = 0; i < program.Length; i++)
                {
                    if (program[i] < 128)
                    {
                        c2[p++] = program[i];
                    }
                    else if (program[i] == 160)
                    { // unicode for non-breaking space
                        c2[p++] = ' ';
                    }
                    else
                    {
                        int c = (int)program[i];
                        c2[p++] = '\\';
                        c2[p++] = 'u';
                        char[] hex = c.ToString("X").ToCharArray();
                        // Pads the hex with zeros to four digits; a char never exceeds FFFF, so
                        // four always suffice.
                        for (int j = 0; j < 4 - hex.Length; j++) c2[p++] = '0';
                        Array.Copy(hex, 0, c2, p, hex.Length);
                        p += hex.Length;
                    }
                }
                program = new String(c2, 0, p);
            }
            return program;
        }
        private String combined_sketch_code_to_write = "";
        /// <summary>
        /// Unless PreProcessOnly is set, assembles the full source in memory and writes it to the
        /// build-folder file named by vm.sketch_ino_cpp_name. Returns the sketch name either way.
        /// </summary>
        public String write(bool PreProcessOnly)
        {
            if (!PreProcessOnly)
            {
                string sketchFile = Path.Combine(buildPath, _editor.boardPreferences.get("vm.sketch_ino_cpp_name"));
                sketchFile = Path.Combine(buildPath, _editor.boardPreferences.get("vm.sketch_ino_cpp_name"));

                StringWriter fs = new StringWriter();
                writeProgram(fs, theProgram, prototypes);
                writeFooter(fs);
                combined_sketch_code_to_write = fs.ToString();
                bool shouldWrite = true;
                try
                {
                    // The file is rewritten only when its current text, read with the sketch's
                    // encoding, differs from the new text, or when reading throws.
                    if (Visual.Micro.McuUtils.MicroIO.FileHelper.ReadAllText(sketchFile, _editor.Sketch.InoFileEncoding) == fs.ToString())
                        shouldWrite = false;
                }
                catch
                {
                }
                if (shouldWrite)
                    Visual.Micro.McuUtils.MicroIO.FileHelper.WriteAllText(sketchFile, fs.ToString(), _editor.Sketch.InoFileEncoding);
            }
            return sketchName;
        }
        private static void AddText(StringWriter fs, string value)
        {
            fs.Write(value);
        }
        /// <summary>
        /// Works on the comment-stripped program throughout, so the offsets from firstStatement and
        /// from the signature search refer to the same text.
        /// </summary>
        protected void writeProgram(StringWriter streamOut, String program, List<String> prototypes)
        {
            String tmp_program = program;
            Visual.Micro.Utils.CodeTextManipluation.stripComments(ref tmp_program);
            program = tmp_program;
            Board boardPreferences = _editor.getBoardPreferences();
            // no core hack
            String n = "";
            // When build.nocore is true, n is //, so the core header include is written commented
            // out.
            if (boardPreferences.get(@"build.nocore") == "true")
            {
                n = "//"; // Core include was commented out, so comment this out too
            }
            // The core and debug includes go either at the very top or, when
            // add_header_before_first_statement is true, after the leading part of the program.
            if (boardPreferences.get(@"add_header_before_first_statement") != "true")
            {
                AddText(streamOut, n + "#include <" + boardPreferences.includeCoreHeaderName + ">" + Environment.NewLine);

                if (_editor.ProgramSettings != null)
                {
                    if (_editor.ProgramSettings.IncludeSoftDebug)
                    {
                        AddText(streamOut, "#include <" + _editor.ProgramSettings.RemoteDebugLibHName + ">\n");
                    }

                    if (_editor.ProgramSettings.IncludeSoftDebug)
                    {
                        if (_editor.ProgramSettings.IncludesFreeMemoryReports())
                        {
                            AddText(streamOut, " #include <VM_mem_check.h>\n");
                        }
                    }
                }
            }
            // Default insertion point: the offset just after leading whitespace, comments and
            // preprocessor lines.
            int firstPrototypeLine = firstStatement(program);

            if (boardPreferences.get("add_prototypes_before_first_method") != "false")
            {
                // special hack for very first prototype inserted
                if (prototypes.Count > 0 && !string.IsNullOrEmpty(firstPrototypeLineSignature))
                {
                    // The regex signature had \r removed, so if it is not found as is, the \r\n
                    // form is tried. When found, prototypes are placed just before the first
                    // function that needed one.
                    int idx = tmp_program.IndexOf(firstPrototypeLineSignature);
                    if (idx == -1)
                    {
                        idx = tmp_program.IndexOf(firstPrototypeLineSignature.Replace("\n", "\r\n"));
                    }
                    if (idx > -1)
                    {
                        firstPrototypeLine = idx;
                    }
                }
            }

            // line counts the pieces of the header split on '\n' and feeds the #line number below.
            String header = program.Substring(0, firstPrototypeLine);
            int line = header.Split('\n').Length;
            AddText(streamOut, header);

            if (boardPreferences.get(@"add_header_before_first_statement") == "true")
            {
                AddText(streamOut, n + "#include <" + boardPreferences.includeCoreHeaderName + ">" + Environment.NewLine);

                if (_editor.ProgramSettings != null)
                {
                    if (_editor.ProgramSettings.IncludeSoftDebug)
                    {
                        AddText(streamOut, "#include <" + _editor.ProgramSettings.RemoteDebugLibHName + ">\n");
                    }

                    if (_editor.ProgramSettings.IncludeSoftDebug)
                    {
                        if (_editor.ProgramSettings.IncludesFreeMemoryReports())
                        {
                            AddText(streamOut, " #include <VM_mem_check.h>\n");
                        }
                    }
                }
            }
            if (prototypes.Count > 0)
            {
                String s = "";
                // add prototypes
                for (int i = 0; i < prototypes.Count; i++)
                {
                    String prototype = prototypes[i];
                    if (prototype.Trim() == "")
                    {
                        continue;
                    }
                    else
                    {
                        // Compared with case, whitespace and ';' removed. setup and loop are never
                        // declared; a line of two spaces takes their place.
                        string prototype_compressed = prototype.Trim().Replace("\r", "").Replace("\n", "").Replace(" ", "").Replace("\t", "").Replace(";", "").ToLower();
                        if (prototype_compressed == "voidloop()" || prototype_compressed == "voidsetup()" ||
                            prototype_compressed == "voidloop(void)" || prototype_compressed == "voidsetup(void)")
                        {
                            // do not declare setup and loop methods
                            s += "  " + Environment.NewLine;
                        }
                        else if (!tmp_program.Trim().Replace("\r", "").Replace("\n", "").Replace(" ", "").Replace("\t", "").Contains(prototype.Trim().Replace("\r", "").Replace("\n", "").Replace(" ", "").Replace("\t", "")))
                        {
                            s += prototypes[i] + Environment.NewLine;
                        }

                    }
                }
                if (s.Trim() != "")
                {
                    nPrototypeLines = s.Split('\n').Length;
                    AddText(streamOut, s);
                }
            }
            // Maps the following code back to the sketch for compiler messages. Without a ctags
            // tag the number is line - headerCount - 1; for example, a header holding two newlines
            // gives 3 - 1 - 1 = 1. With a tag, its line and filename are used. Backslashes are
            // doubled because the path is a C string literal.
            if (firstPrototypeCTag == null)
                AddText(streamOut, string.Format("\r\n#line {0} \"{1}\"\r\n", line - headerCount - 1, this._editor.SketchFullName.Replace("\\", "\\\\")));
            else //  original code
                AddText(streamOut, string.Format("\r\n#line {0} \"{1}\"\r\n", firstPrototypeCTag.Line, firstPrototypeCTag.Filename.Replace("\\", "\\\\")));
            // The rest of the program follows, starting at the insertion point.
            AddText(streamOut, program.Substring(firstPrototypeLine));
        }
        /// <summary>
        /// Joins the non-empty prototypes with line breaks, leaving out any entry whose text
        /// contains VM_DBG.H in any letter case.
        /// </summary>
        public string getPrototypesAsSource()
        {
            string s = "";
            // add prototypes
            for (int i = 0; i < prototypes.Count; i++)
            {
                String prototype = prototypes[i];
                if (String.IsNullOrEmpty(prototype))
                    continue;
                if (prototype.Trim().ToUpper().IndexOf("VM_DBG.H") > -1)
                {
                    continue; // do not include prototypes found here, soft debug does not want them.
                }
                s += prototype + Environment.NewLine;
            }
            return s;
        }


        /// <summary>
        /// When vm.combine.suffix.resolved is non-empty, appends the contents of the file it names
        /// after a CRLF; a read failure propagates.
        /// </summary>
        protected void writeFooter(StringWriter streamOut)
        {
            Board boardPreferences = _editor.getBoardPreferences();
            if (boardPreferences.get(@"vm.combine.suffix.resolved") != "")
            {
                string fs_s = System.IO.File.ReadAllText(boardPreferences.get(@"vm.combine.suffix.resolved"));
                AddText(streamOut, "\r\n" + fs_s);
            }
        }

        /// <summary>
        /// Returns the list object built by the last writePrefix call, not a copy.
        /// </summary>
        public List<String> getExtraImports()
        {
            return programImports;
        }

        /// <summary>
        /// Returns 1 for every input; the marker search does not change the result.
        /// </summary>
        public int firstMethod(String sIn, List<String> prototypes)
        {

            int vm_break_point = sIn.IndexOf("/*[VM_DEBUG_HEADERS_END]*/");
            if (vm_break_point > 0)
            {
                sIn = sIn.Substring(vm_break_point - 1);
                vm_break_point = vm_break_point - 1;
            }

            return 1;
        }

        public int firstStatement(String sIn)
        {
            int vm_break_point = sIn.IndexOf("/*[VM_DEBUG_HEADERS_END]*/");
            if (vm_break_point > 0)
            {
                sIn = sIn.Substring(vm_break_point - 1);
                vm_break_point = vm_break_point - 1;
            }

            // Matches whitespace runs, block comments, line comments and preprocessor lines,
            // including lines continued with a trailing backslash.
            String s = "\\s+";
            s += "|(/\\*[^*]*(?:\\*(?!/)[^*]*)*\\*/)|(//.*?$)";
            s += "|(#(?:\\\\\\r?\\n|.)*)"; // better preprocs
            Regex re = new Regex(s, RegexOptions.Multiline);

            MatchCollection mc = re.Matches(sIn);
            int start = 0;
            // Consumes matches as long as each begins where the previous one ended; the first gap
            // marks the first statement. Example: "#include <a.h>\n\nint x;" returns 16, the
            // offset of int.
            for (int i = 0; i < mc.Count; i++)
            {
                if (mc[i].Index != start)
                {
                    break;
                }
                start = mc[i].Index + mc[i].Length;
            }

            // ignore #ifdef... #endif in the first part of the code
            try
            {
                // If an #endif appears before any #if in the remaining text, the statement lies
                // inside a conditional opened in the skipped prefix. start then moves back to that
                // last #if, which also matches #ifdef and #ifndef, so the block stays together.
                int end = sIn.Substring(start).IndexOf("#endif");
                int mid = sIn.Substring(start).IndexOf("#if");
                if (end != -1 && (mid == -1 || mid > end))
                {
                    int last_start = sIn.Substring(0, start).LastIndexOf("#if");
                    if (last_start >= 0)
                        start = last_start;
                }
            }
            catch
            { }
            // A missing marker (-1) or one at offset 0 adds nothing.
            if (vm_break_point < 0) vm_break_point = 0;
            return start + vm_break_point;
        }
    }
}
