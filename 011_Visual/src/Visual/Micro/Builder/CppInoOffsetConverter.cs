using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;

namespace Visual.Micro.Builder
{
    /// <summary>
    /// Maps sketch (.ino/.pde) file lines to the lines of the generated sketch .cpp that GDB
    /// debugs, and back. The build publishes where each sketch file sits in that .cpp in
    /// board.buildinfo: vm.last.preproc.file.N.{file,offset,linecount,prefix_lines} and
    /// PreProcessor.PrototypeCount. Sketch line k of file N is .cpp line
    /// k + PrototypeCount + offset + prefix_lines - 1, the rule the builder uses for compiler errors.
    /// The project's builder writes a #line directive before each sketch file in that .cpp: gdb's
    /// line table then is in sketch files and lines already, and nothing is mapped.
    /// </summary>
    class CppInoOffsetConverter
    {
        class SketchFile
        {
            internal string Name;
            internal int Start;
            internal int LineCount;
        }

        readonly List<SketchFile> files = new List<SketchFile>();
        string cppFullName;

        /// <summary>Folder of the sketch sources (build.source.path).</summary>
        public string SketchPath { get; private set; }

        /// <summary>Folder the build wrote the program and the generated .cpp to (build.path).</summary>
        public string BuildPath { get; private set; }

        internal static CppInoOffsetConverter GetConverter(BuildSettings settings)
        {
            var c = new CppInoOffsetConverter();
            c.SketchPath = settings.get("build.source.path");
            c.BuildPath = settings.get("build.path");
            c.cppFullName = settings.get("vm.build.sketch.cpp-file");
            if (c.cppFullName == "" && c.BuildPath != "")
                c.cppFullName = Path.Combine(c.BuildPath, settings.get("vm.sketch_ino_cpp_name"));
            if (File.Exists(c.cppFullName) && File.ReadLines(c.cppFullName).Any(l => l.StartsWith("#line")))
                return c;
            int prototypes = settings.getInt("PreProcessor.PrototypeCount");
            for (int n = 0; settings.ContainsKey("vm.last.preproc.file." + n + ".file"); n++)
            {
                string key = "vm.last.preproc.file." + n + ".";
                string name = settings.get(key + "file");
                string ext = Path.GetExtension(name).ToLower();
                if (ext != ".ino" && ext != ".pde")
                    continue;
                c.files.Add(new SketchFile
                {
                    Name = name,
                    Start = prototypes + settings.getInt(key + "offset") + settings.getInt(key + "prefix_lines"),
                    LineCount = settings.getInt(key + "linecount"),
                });
            }
            return c;
        }

        // A sketch file name, with any folder before it, then an optional ":line".
        static readonly Regex SketchRef = new Regex(@"(?<file>[^\s""']*?(?<name>[^\s""'\\/:]+\.(ino|pde)))(:(?<line>\d+))?(?=[\s""']|$)", RegexOptions.IgnoreCase);
        // A position GDB reports: file="x",fullname="y",line="n".
        static readonly Regex GdbPosition = new Regex(@"file=""(?<file>[^""]*)"",fullname=""(?<full>[^""]*)"",line=""(?<line>\d+)""");
        // A "path:line" reference to a file, e.g. original-location="/b/s.cpp:12".
        static readonly Regex FileLineRef = new Regex(@"(?<file>[^\s""']+):(?<line>\d+)");

        SketchFile Find(string name)
        {
            return files.Find(f => string.Equals(f.Name, name, StringComparison.OrdinalIgnoreCase));
        }

        bool IsCpp(string path)
        {
            return cppFullName != "" && string.Equals(Path.GetFileName(path.Replace(@"\\", @"\").Replace('\\', '/')), Path.GetFileName(cppFullName.Replace('\\', '/')), StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>The sketch file and line of a .cpp line, or null in the generated lines.</summary>
        SketchFile CppLineToIno(int cppLine, out int inoLine)
        {
            inoLine = 0;
            foreach (var f in files)
            {
                if (cppLine >= f.Start && cppLine < f.Start + f.LineCount)
                {
                    inoLine = cppLine - f.Start + 1;
                    return f;
                }
            }
            return null;
        }

        static string MiPath(string path)
        {
            return path.Replace(@"\", @"\\");
        }

        /// <summary>
        /// Rewrites sketch references in a command for GDB: "x.ino:12" becomes "&lt;cpp&gt;:line" and
        /// a bare "x.ino" the .cpp.
        /// </summary>
        public void InoToCpp(ref string command)
        {
            if (cppFullName == "")
                return;
            command = SketchRef.Replace(command, m =>
            {
                var f = Find(m.Groups["name"].Value);
                if (f == null)
                    return m.Value;
                string cpp = MiPath(cppFullName);
                if (!m.Groups["line"].Success)
                    return cpp;
                return cpp + ":" + (int.Parse(m.Groups["line"].Value) + f.Start - 1);
            });
        }

        /// <summary>
        /// Rewrites positions in the generated .cpp that GDB reports to the sketch file and line;
        /// positions in generated lines stay as they are.
        /// </summary>
        public void CppToIno(ref string output)
        {
            if (files.Count == 0 || output.IndexOf(Path.GetFileName(cppFullName), StringComparison.OrdinalIgnoreCase) < 0)
                return;
            output = GdbPosition.Replace(output, m =>
            {
                int inoLine = 0;
                var f = IsCpp(m.Groups["full"].Value) ? CppLineToIno(int.Parse(m.Groups["line"].Value), out inoLine) : null;
                if (f == null)
                    return m.Value;
                return string.Format(@"file=""{0}"",fullname=""{1}"",line=""{2}""", f.Name, MiPath(Path.Combine(SketchPath, f.Name)), inoLine);
            });
            output = FileLineRef.Replace(output, m =>
            {
                int inoLine = 0;
                var f = IsCpp(m.Groups["file"].Value) ? CppLineToIno(int.Parse(m.Groups["line"].Value), out inoLine) : null;
                if (f == null)
                    return m.Value;
                return MiPath(Path.Combine(SketchPath, f.Name)) + ":" + inoLine;
            });
        }

        /// <summary>
        /// Rewrites the line="n" entries of a -symbol-list-lines reply for the .cpp to lines of the
        /// sketch file that was asked for; entries outside that file are dropped.
        /// </summary>
        public void ConvertCppSymbolLineNumbers(ref string output, string fileName)
        {
            var f = Find(Path.GetFileName(fileName.Trim('"').Replace(@"\\", @"\").Replace('\\', '/')));
            if (f == null)
                return;
            output = Regex.Replace(output, @",?\{pc=""[^""]*"",line=""(?<line>\d+)""\}", m =>
            {
                int inoLine = 0;
                if (CppLineToIno(int.Parse(m.Groups["line"].Value), out inoLine) != f)
                    return "";
                return m.Value.Replace(@"line=""" + m.Groups["line"].Value + @"""", @"line=""" + inoLine + @"""");
            }).Replace("lines=[,", "lines=[");
        }
    }
}
