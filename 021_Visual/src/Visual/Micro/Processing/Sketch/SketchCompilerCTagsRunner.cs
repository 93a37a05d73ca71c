/*
 * Builds a list of function tags from a preprocessed sketch so that prototypes can be produced for
 * functions in its .ino files. Run records the sketch's .ino file names and keeps only the source
 * lines that preprocessor line markers assign to those files. It writes that text to a
 * .filtered.cpp file and runs the board's configured ctags command on it. Each row of the ctags
 * output held in tagsStr is parsed into a CTag, and several passes over the shared tags list then
 * set SkipMe on unwanted entries before addPrototypes finishes the prototype text of the rest. The
 * passes rely on InoFileNames and Source, which Run sets, and an instance keeps adding to its
 * lists on later Run calls.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using Visual.Micro.TorneZaAPI;
using Visual.Micro.Utils;
using Visual.Micro.McuUtils.MicroIO;

namespace Visual.Micro.Processing.Sketch
{
    public class SketchCompilerCTagsRunner
    {
        const string KIND_PROTOTYPE = "prototype";
        const string KIND_FUNCTION = "function";
        const string TEMPLATE = "template";
        const string STATIC = "static";
        const string EXTERN = "extern \"C\"";

        SketchBuilder sketch = null;

        internal string Source;

        internal FileInfo MainFile;

        /// <summary>
        /// Exposes the same list that parsing fills, so callers see the SkipMe flags and adjusted
        /// prototypes; entries are only appended, never cleared.
        /// </summary>
        public List<CTag> Tags => tags;

        private List<CTag> tags = new List<CTag>();
        private string mainFile = @"C:\Users\sampleuser\Documents\Arduino\Test1\Test1.ino";
        /// <summary>
        /// The constructor adds only "function", so the unknown-kind pass skips every other kind,
        /// "prototype" included.
        /// </summary>
        private Dictionary<string, bool> KNOWN_TAG_KINDS = new Dictionary<string, bool>();
        private string tagsStr = "";

        /// <summary>
        /// Full names of the sketch's .ino files; they decide which preprocessed lines are kept and
        /// are used to normalise tag file names.
        /// </summary>
        private List<string> InoFileNames = new List<string>();

        /// <summary>
        /// Shared by removeDefinedProtypes and skipDuplicates, so a prototype recorded by one
        /// counts as already defined for the other.
        /// </summary>
        private Dictionary<string, bool> definedPrototypes = new Dictionary<string, bool>();

        internal SketchCompilerCTagsRunner()
        {
            KNOWN_TAG_KINDS.Add(KIND_FUNCTION, true);
        }

        /// <summary>
        /// The first .ino file in CodeList order becomes MainFile. The name list is filled before
        /// sourceFilePath is checked, so it grows even when the method returns early.
        /// </summary>
        internal void Run(SketchCompilerArduino ctx, String sourceFilePath, Board brd, List<String> includePaths, SketchLibraryListUnSorted knownLibs)
        {
            sketch = ctx.sketch;

            int fileCounter = 0;
            List<FileInfo> files = new List<FileInfo>();
            foreach (KeyValuePair<string, SketchCode> item in sketch.CodeList)
            {
                SketchCode code = item.Value;
                if (!code.FileName.ToLower().EndsWith(".ino"))
                {
                    continue;
                }
                InoFileNames.Add(code.FileFullName);

               if (fileCounter == 0)
               {
                    MainFile = code.getFile();
                    mainFile = code.FileName;
               }
               else
               {
                   files.Add(code.getFile());
               }
               ++fileCounter;
            }
            // When the preprocessed file is absent, no tags are produced and Source keeps its
            // previous value.
            if (!File.Exists(sourceFilePath)) return;
            var fileTextWithEncoding = FileHelper.ReadAllTextWithEncoding(sourceFilePath, System.Text.Encoding.Default, false);
            Source = fileTextWithEncoding.Text;

            string sourceFilteredFileName = sourceFilePath + ".filtered.cpp";
            // Filtering needs the complete InoFileNames list because it keeps only the lines
            // assigned to those names. The filtered text also stays in Source for parseTag's
            // template search.
            Source = FilterSketchSourceRun(Source);
            FileHelper.WriteAllText(sourceFilteredFileName, Source, System.Text.Encoding.Default);
   
            // ctags reads the filtered copy on disk rather than the in-memory text, which is why
            // that copy is written first.
            TagsFromGccESource(ctx, sourceFilteredFileName, brd);

            TagsParse(mainFile);
        }


        /// <summary>
        /// The board preferences are copied and overlaid with the tools.ctags subtree. source_file
        /// and the ctags path are then set before getMergeAndEmpty turns the "pattern" preference
        /// into the command list.
        /// </summary>
        private void TagsFromGccESource(SketchCompilerArduino ctx, String sourceFilePath, Board brd)
        {
            Board ctxBoardPrefs = ctx.boardPreferences;

            var preferences =
                new MCUPreferencesMap(
                    ctxBoardPrefs);

            preferences.putAll(ctxBoardPrefs.createSubTree("tools.ctags"));

            preferences.put("source_file", sourceFilePath);

            preferences.put("runtime.tools.ctags.path", brd.Mcuapp.CTagsExePath);

            try
            {

                string patternString = preferences.get("pattern");
                // The missing-pattern exception is swallowed by the catch below, as is any other
                // failure here. tagsStr then keeps its previous value, which is empty on first
                // use, so TagsParse finds no rows.
                if (string.IsNullOrEmpty(patternString))
                {
                    throw new Exception("Missing CTAGS pattern");
                }


                List<String> cmdArray = new List<string>(preferences.getMergeAndEmpty("pattern"));

                string output = ctx.execAsynchronouslyCaptureOutput(cmdArray);

                string ctagFilenameString = sourceFilePath + ".ctags.txt";

                tagsStr = output;
                // The raw ctags output is also saved next to the source with a .ctags.txt suffix.
                FileHelper.WriteAllText(ctagFilenameString, output);
            }
            catch (Exception e)
            {
            }

        }

        /// <summary>
        /// Trims each row and drops blank ones, so the trailing "\r" of CRLF output and the empty
        /// piece after the last newline never reach parseTag.
        /// </summary>
        private String[] removeEmptyRows(String[] rows)
        {
            List<String> tmpList = new List<string>();
            for (int i = 0; i < rows.Length; i++)
            {
                var str = rows[i].Trim();
                if (!String.IsNullOrEmpty(str))
                {
                    tmpList.Add(str);
                }
            }
            return tmpList.ToArray();
        }

        /// <summary>
        /// The first two tab-separated columns give the name and file, and later columns shaped
        /// key:value fill the tag. The /^...$/ search pattern is read separately below. A row with
        /// fewer than two columns throws at columns[1].
        /// </summary>
        private CTag parseTag(String row)
        {
            CTag tag = new CTag();
            List<String> columns = new List<String>(row.Split('\t'));
            tag.FunctionName = columns[0];

            // Doubled backslashes are collapsed. If the path then contains a known .ino full name,
            // it is replaced by that name, and the last match in the list wins.
            tag.Filename = columns[1].Replace("\\\\", "\\");

            foreach (var fileName in InoFileNames)
            {
                if (tag.Filename.Contains(fileName)) tag.Filename = fileName;
            }

            columns.RemoveAt(0);
            columns.RemoveAt(0);

            string returntype = "";
            foreach (String str in columns)
            {
                if (str.Contains(":"))
                {
                    // Splits at the first colon only, so "signature:(int a, char *b)" keeps
                    // everything after the colon; a column without a colon is ignored.
                    int i = str.IndexOf(":");
                    String key = str.Substring(0, i);
                    String value = str.Substring(i + 1).Trim();

                    switch (key)
                    {
                        case "kind":
                            tag.Kind = value;
                            break;

                        case "line":
                            int l = 0;
                            // A value that does not parse leaves Line at 0.
                            Int32.TryParse(value, out l);
                            tag.Line = l;
                            break;

                        case "typeref":
                            tag.Typeref = value;
                            break;

                        case "signature":
                            tag.Signature = value;
                            break;

                        case "returntype":
                            returntype = value;

                            // Strips up to ten leading "using " prefixes; for example "using using
                            // int" becomes "int".
                            for (int j = 0; j < 10; j++)
                            {
                                if (returntype.StartsWith("using "))
                                {
                                    returntype = returntype.Substring(6);
                                    continue;
                                }
                                break;
                            }
                            break;
                        case "class":
                            tag.Class = value;
                            break;

                        case "struct":
                            tag.Struct = value;
                            break;

                        case "namespace":
                            tag.Namespace = value;
                            break;
                    }
                }
            }

            // For a return type such as "template T", Source is searched for the first row
            // beginning "T name(sig)".
            if (returntype.StartsWith(TEMPLATE))
            {
                string returntypeWithoutTemplate = returntype.Replace("template ", "");

                var srcRows = Source.Split('\n');

                int rowOfProtoToAdjust = 0;

              for (int srcIdx = 0; srcIdx < srcRows.Length; srcIdx++)
              {
                    if (srcRows[srcIdx].Trim().StartsWith(returntypeWithoutTemplate + " " + tag.FunctionName + tag.Signature))
                    {
                        rowOfProtoToAdjust = srcIdx;
                        break;
                    }
                }

                // A match at row 0 goes to the else branch. Otherwise rows are scanned upward from
                // the match to row 1 for a template line. With "template<typename T>" above "T
                // max(T a, T b)", the prototype becomes "template<typename T>T max(T a, T b);",
                // joined with no space. If no template line is found, Prototype stays null.
                if (rowOfProtoToAdjust > 0)
                {
                    for (int protoIdx = rowOfProtoToAdjust;protoIdx > 0;protoIdx--)
                    {
                        var sourceRow = srcRows[protoIdx].Trim();
                        if (sourceRow.Length > 0 && (sourceRow.StartsWith("template ") || sourceRow.StartsWith("template<")))
                        {
                            tag.Prototype = sourceRow + returntypeWithoutTemplate + " " + tag.FunctionName + tag.Signature + ";";
                            tag.Code = sourceRow + " ";
                            tag.OrigCode = srcRows[protoIdx] + "\n";
                            break;
                        }
                    }
                }
                else
                {
                    tag.Prototype = returntype + " " + tag.FunctionName + tag.Signature + ";";
                }
            }
            else
            {
                tag.Prototype = returntype + " " + tag.FunctionName + tag.Signature + ";";
            }

            // The text between "/^" and the first "$/;" is appended to OrigCode and to Code. For a
            // template found above, both therefore hold the template line followed by this pattern
            // text.
            if (row.Contains("/^") && row.Contains("$/;"))
            {
                int begin = row.IndexOf("/^");
                int stop = row.IndexOf("$/;");
                int length = stop - begin - 2;
                if (tag.OrigCode == null)
                {
                    tag.OrigCode = row.Substring(begin + 2, length);
                }
                else
                {
                    tag.OrigCode += row.Substring(begin + 2, length);
                }
                // When the text contains both "MicroDebug." and "{", OrigCode is cut just after
                // the first brace; for example "void f() { MicroDebug.x(); }" becomes "void f()
                // {".
                if (tag.OrigCode.IndexOf("MicroDebug.") > -1 && tag.OrigCode.IndexOf('{') > -1)
                {
                    tag.OrigCode = tag.OrigCode.Substring(0, tag.OrigCode.IndexOf('{') + 1);
                }

                if (tag.Code != null)
                {
                    tag.Code += row.Substring(begin + 2, length);
                }
                else
                {
                    tag.Code = row.Substring(begin + 2, length);
                }
            }

            // Drops the first space-separated word, so "__attribute__((weak)) void f()" becomes
            // "void f()"; an attribute that contains spaces loses only its first piece.
            if (tag.Code.StartsWith("__attribute__(") && !tag.Prototype.StartsWith("__attribute__("))
            {
                List<string> triple = tag.Code.Split(' ').ToList();
                triple.RemoveAt(0);

                tag.Code = string.Join(" ", triple);
            }

            // A tag is skipped when its code starts with a word ending in ">", such as
            // "std::vector<int>", and the prototype does not start with the same word. Code
            // starting with "template" is exempt.
            if (tag.Code.Contains(' ') && tag.Prototype.Contains(' '))
            {
                string tagCodeFirstSplit = tag.Code.Split(' ')[0];
                string tagProtoypeFirstSplit = tag.Prototype.Split(' ')[0];
                if (tagCodeFirstSplit.StartsWith(TEMPLATE) == false)
                {
                    if (tagCodeFirstSplit.EndsWith(">"))
                    {
                        if (tagCodeFirstSplit != tagProtoypeFirstSplit)
                        {
                            tag.SkipMe = true;
                        }
                    }
                }

            }

            // The argument list taken from the last "(" before the body's "{" must equal the
            // ctags signature exactly. For example, "(int a)" against "(int  a)" skips the tag.
            if (tag.OrigCode.Contains("(") && tag.OrigCode.Contains(")"))
            {
                // If "{" comes after the first "(", the head is cut at the brace; otherwise the
                // whole text is used. For "void f(void (*cb)(int)) {", the last "(" gives "(int)",
                // which differs from the signature, so the tag is skipped.
                int headEnd = tag.OrigCode.IndexOf('{');
                string origHead = headEnd > tag.OrigCode.IndexOf("(") ? tag.OrigCode.Substring(0, headEnd) : tag.OrigCode;
                string origArgs = origHead.Substring(origHead.LastIndexOf("("));
                int idx = origArgs.IndexOf(")") + 1;
                origArgs = origArgs.Remove(idx, origArgs.Length - idx);

                if (origArgs != tag.Signature)
                {
                    tag.SkipMe = true;
                }
            }

            return tag;
        }

        /// <summary>
        /// Pass order matters. The first two passes look only at tags not yet skipped. The
        /// already-defined pass collects prototype-kind tags even though the unknown-kind pass has
        /// skipped them, so they can still suppress matching function tags.
        /// </summary>
        private List<CTag> TagsParse(String mainFile)
        {
            String[] rows = tagsStr.Split('\n');
            rows = removeEmptyRows(rows);

            this.mainFile = mainFile;

            foreach (String row in rows)
            {
                tags.Add(parseTag(row));
            }

            skipTagsWhereTagIsUnknown();
            skipTagsWhereTagIsUnhandled();
            skipTagsWherePrototypeIsAlreadyDefined();
            addPrototypes();

            return tags;
        }

        /// <summary>
        /// Runs after every skip pass, so only the surviving tags have their prototype text
        /// rewritten.
        /// </summary>
        private void addPrototypes()
        {
            foreach (CTag tag in tags)
            {
                if (tag.SkipMe) continue;
                addPrototype(tag);
            }
        }

        /// <summary>
        /// When Code starts with "template", the prototype is rebuilt from it: "template&lt;class
        /// T&gt; T id(T v) {" gives "template&lt;class T&gt; T id(T v) ;", and without a brace the
        /// text is cut after the last ")". Non-template tags keep their prototype, and
        /// PrototypeModifiers becomes "static" only when Code contains "static ", otherwise an
        /// empty string.
        /// </summary>
        private void addPrototype(CTag tag)
        {
            if (tag.Prototype.IndexOf(TEMPLATE) == 0)
            {
                if (tag.Code.IndexOf(TEMPLATE) == 0)
                {
                    string preCode = tag.Code;
                    if (preCode.Contains("{"))
                    {
                        preCode = preCode.Substring(0, preCode.IndexOf("{"));
                        tag.Prototype = preCode + ";";
                    }
                    else if (preCode.Contains(")"))
                    {
                        preCode = preCode.Substring(0, preCode.LastIndexOf(")") + 1);
                        tag.Prototype = preCode + ";";
                    }
                }
                else
                {
                    // Reached when the prototype carries ctags' "template" return type but Code
                    // holds only the pattern line, so the template text is looked up in the tag's
                    // file.
                    String code = findTemplateMultiline(tag);
                    tag.Prototype = code + ";";
                }
            }
            else
            {
                tag.PrototypeModifiers = "";
                if (tag.Code.IndexOf(STATIC + " ") != -1)
                {
                    tag.PrototypeModifiers += " " + STATIC;
                }
                tag.PrototypeModifiers = tag.PrototypeModifiers.Trim();
            }
        }

        private string findTemplateMultiline(CTag tag)
        {
            string preCode = getFunctionProtoUntilTemplateToken(tag, tag.Code).code;
            
            return removeEverythingAfterClosingRoundBracket(preCode);
        }

        /// <summary>
        /// Cuts after the first ")"; when there is none, IndexOf gives -1 and the result is an
        /// empty string.
        /// </summary>
        private string removeEverythingAfterClosingRoundBracket(string s)
        {
            int indexOfClosingRoundBracket = s.IndexOf(")");
            return s.Substring(0, indexOfClosingRoundBracket+1);

        }

        private struct protoUntilTemplate
        {
            internal string code;
            internal int line;
        }

        /// <summary>
        /// Reads the tag's file up to the tag line and prepends earlier lines until the code
        /// contains "template". Returns line -1 and the code unchanged if the file is missing.
        /// </summary>
        private protoUntilTemplate getFunctionProtoUntilTemplateToken(CTag tag, string code)
        {
            protoUntilTemplate retVal;
            retVal.line = -1;
            retVal.code = code;
            int currentRow = 0;
            if (File.Exists(tag.Filename))
            {
                var funcFileRows = File.ReadAllLines(tag.Filename);

                List<string> functionFileRows01 = new List<string>();
                List<string> functionFileRows02 = new List<string>();

                // Copies file rows 1 to Line-1 (0-based) into the list, so list index k holds file
                // row k+1 and currentRow ends at Line-1. A Line past the end of the file throws
                // here.
                currentRow = 0;
                while (currentRow < tag.Line - 1)
                {
                    ++currentRow;
                    var row = funcFileRows[currentRow];
                    functionFileRows01.Add(row);
                }

                // find the beginning of the template declaration
                while (currentRow > 0 && !code.Contains(TEMPLATE))
                {
                    --currentRow;
                    var row = functionFileRows01[currentRow];
                    code = row + code;
                }

                retVal.line = currentRow;
                retVal.code = code;

                return retVal;
            }
            return retVal;
        }

        /// <summary>
        /// Records the prototype text of every prototype-kind tag, then skips every tag whose
        /// prototype equals one of them, the prototype-kind tags included.
        /// </summary>
        private void removeDefinedProtypes()
        {
            foreach (CTag tag in tags)
            {
                if (tag.Kind == KIND_PROTOTYPE)
                {
                    if (!definedPrototypes.ContainsKey(tag.Prototype)) definedPrototypes.Add(tag.Prototype, true);
                }
            }

            foreach (CTag tag in tags)
            {
                if (definedPrototypes.ContainsKey(tag.Prototype))
                {
                    tag.SkipMe = true;
                }
            }
        }

        /// <summary>
        /// Keeps the first non-skipped tag for each prototype text and skips later repeats. Tags
        /// that are already skipped stay skipped and do not claim their text. Text already in
        /// definedPrototypes also counts as taken.
        /// </summary>
        private void skipDuplicates()
        {
            foreach (CTag item in tags)
            {
                if (!definedPrototypes.ContainsKey(item.Prototype) && !item.SkipMe)
                {
                    definedPrototypes.Add(item.Prototype, true);
                }
                else item.SkipMe = true;
            }
        }

        /// <summary>
        /// The regex matches code that begins with optional word characters, then extern "C" and
        /// whitespace, as in extern "C" void f(). The regex runs even after the kind check has set
        /// SkipMe.
        /// </summary>
        private void skipTagsWhereTagIsUnknown()
        {
            foreach (CTag tag in tags)
            {
                if (tag.SkipMe) continue;
                if (!KNOWN_TAG_KINDS.ContainsKey(tag.Kind)) tag.SkipMe = true;
                bool hasExternC = Regex.IsMatch(tag.Code, @"^\w*(\s*extern \""C\""\s)+");
                if (hasExternC) tag.SkipMe = true;
            }
        }

        private void skipTagsWhereTagIsUnhandled()
        {
            foreach (CTag tag in tags)
            {
                if (tag.SkipMe) continue;
                if (tagIsUnhandled(tag)) tag.SkipMe = true;
            }
        }

        /// <summary>
        /// Compares the prototype, with trailing semicolons removed, against OrigCode up to its
        /// first ")", both stripped of spaces and tabs. "void f(int a);" and "void  f( int a ) {"
        /// both become "voidf(inta)", so the tag is kept.
        /// </summary>
        private void skipTagsWherePrototypeAndCodeDontMatch()
        {
            foreach (CTag tag in tags)
            {
                if (tag.SkipMe) continue;
                string tagProto = removeTralingSemicolon(tag.Prototype);
                string origCode = tag.OrigCode.Substring(0, tag.OrigCode.IndexOf(")") + 1);
                tagProto = removeSpacesAndTabs(tagProto);
                origCode = removeSpacesAndTabs(origCode);
                if (tagProto != origCode)
                {
                    tag.SkipMe = true;
                }
            }
        }

        /// <summary>
        /// A function tag is skipped when a prototype-kind tag has the same file, prototype text,
        /// name and signature. The comparison is exact, so a difference in spacing keeps the
        /// function.
        /// </summary>
        private void skipTagsWherePrototypeIsAlreadyDefined()
        {
            List<CTag> tagsMatchWithType01 = new List<CTag>();

            foreach (CTag tag in tags)
            {
                if (tag.Kind == KIND_PROTOTYPE)
                {
                    tagsMatchWithType01.Add(tag);
                }
            }

            foreach (CTag tag01 in tags)
            {
                if (tag01.SkipMe) continue;
                if (tag01.Kind == KIND_FUNCTION)
                {
                    foreach (CTag tag02 in tagsMatchWithType01)
                    {
                        if ((tag02.Filename == tag01.Filename) &&
                            (tag02.Prototype == tag01.Prototype) &&
                                (tag02.FunctionName == tag01.FunctionName) &&
                                (tag02.Signature == tag01.Signature))
                        {
                            tag01.SkipMe = true;
                        }
                    }
                }
            }
        }

        private string removeTralingSemicolon(string s)
        {
            return s.TrimEnd(';');
        }

        private string removeSpacesAndTabs(string s)
        {
            s = s.Replace(" ", "");
            s = s.Replace("\t", "");
            return s;
        }

        private bool tagIsUnhandled(CTag tag)
        {
            return !isHandled(tag);
        }

        /**
         * Determines whether we know how to handle this tag. Although we should in
         * fact be able to handle all tags, declarations in namespaces and classes
         * currently need to be fixed by hand
         */
        private bool isHandled(CTag tag)
        {
            if (string.IsNullOrEmpty(tag.Class)) {}
            else
            {
                return false;
            }
            if (string.IsNullOrEmpty(tag.Struct)) {}
            else
            {
                return false;
            }
            if (string.IsNullOrEmpty(tag.Namespace)) {}
            else
            {
                return false;
            }
            return true;
        }

        /**
         * Determines whether we know this kind of tag
         */
        private bool tagIsUnknown(CTag tag)
        {
            return !KNOWN_TAG_KINDS.ContainsKey(tag.Kind);
        }

        private struct FilterSketchSource
        {
            string Source;
            bool RemoveLineMarkers;

        }

        /// <summary>
        /// If the first case-insensitive ".ino" (or, failing that, ".pde") lies more than 1024
        /// characters in, everything before the point 1024 characters ahead of it is dropped. For
        /// example, a first mention at offset 5000 makes the text start at 3976.
        /// </summary>
        string FilterSketchSourceRun(string source)
        {
            string retSource = source;

            int sketchFileIndex = retSource.ToLower().IndexOf(".ino");
            if (sketchFileIndex == -1) sketchFileIndex = retSource.ToLower().IndexOf(".pde");
            if (sketchFileIndex > 1024) retSource = source.Substring(sketchFileIndex - 1024);




            string source2 = retSource;

            bool insideSketchFile = false;
            string outputSource = "";
            var rows = source2.Split('\n');
            string line = "";
            // insideSketchFile changes only on lines that parseLineMarker accepts, and it changes
            // before the line is appended. So the marker entering a sketch file is kept and the
            // one leaving it is dropped. File names are matched by an exact, case-sensitive list
            // lookup.
            foreach (var row in rows)
            {
                line = row;
                // parse line marker
                String file = null;
                try
                {
                    file = parseLineMarker(row);
                }
                catch (Exception e) { }

                if (!String.IsNullOrEmpty(file))
                {
                    insideSketchFile = (InoFileNames.Contains(file));
                }

                // A "#" line with two or more quotes is cut after its last quote, so # 1
                // "C:\\s\\a.ino" 2 becomes # 1 "C:\\s\\a.ino". If the row ends with "\r", the text
                // from its first "\r" is added back.
                if (row.IndexOf("\"") != row.LastIndexOf("\"") && row.StartsWith("#"))
                {
                    line = row.Substring(0, row.LastIndexOf("\"") + 1);
                    if (row.EndsWith("\r"))
                    {
                        line += row.Substring(row.IndexOf("\r"));
                    }
                }

                if (insideSketchFile)
                    outputSource += line + "\n";
            }

            return outputSource;
        }

        string parseLineMarker(String line)
        {
            String[] items = line.Split(' ');
            // not long enough for a line marker
            if (items.Length < 3 || items[0].Length == 0 || items[0].StartsWith("#") == false)
                return null;

            int lineNmbr = -1;
            if (Int32.TryParse(items[1], out lineNmbr) == false)
                return null;

            string path = string.Join(" ", items, 2, items.Length - 2).Trim();

            path = path.Trim('"');

            if (path.IndexOf("\"") > -1)
            {
                path = path.Substring(0, path.IndexOf("\""));
            }

            if (!string.IsNullOrEmpty(path))
            {
                path = path.Replace("\\\\", "\\").Trim('"');

                try
                {
                    // A path containing "\.vmpreproc" returns a fixed non-empty path instead. That
                    // ends insideSketchFile unless the same path is in InoFileNames.
                    if (path.IndexOf("\\.vmpreproc") >= 0)
                    {
                        return @"c:\invalid_dummay_path\invalid";
                    }

                    if (File.Exists(path)) return path;
                    if (Directory.Exists(path)) return path;
                }
                catch { }
            }

            return null;
        }


        internal struct ParsedCppString
        {
            internal string str;
            internal string rest;
            internal bool ok;
        }



        /// <summary>
        /// Holds one parsed ctags row and the text derived from it: Code and OrigCode carry source
        /// text used for comparisons, Prototype the declaration to emit, and SkipMe marks tags a
        /// pass has rejected.
        /// </summary>
        public class CTag
        {
            public string FunctionName;

            public string Kind;

            public int Line;

            public string Code;

            public string OrigCode;

            public string ModifiedCode = "";

            public string Class;

            public string Struct;

            public string Namespace;

            public string Filename;

            public string Typeref;

            public bool SkipMe = false;

            public string Signature;

            public string Prototype;

            /// <summary>
            /// addPrototype sets this only for non-template prototypes, to "static" or to an empty
            /// string.
            /// </summary>
            public string PrototypeModifiers;

            public int RealLineNum = 0;

            public override string ToString()
            {
                string retVal = string.Format(
                    "skip={0}, function={1}, kind={2}, prototype={3}, signature={4},fileName={5}",
                    SkipMe,
                    FunctionName,
                    Kind,
                    Prototype,
                    Signature,
                    Filename
                );
                return retVal;
            }
        }
    }
}
