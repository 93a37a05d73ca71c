/*
 * Tests the sketch settings file that ProgramSettingsReader reads and writes, and the breakpoint
 * list BreakPointManager keeps inside it. Also tests the debugger extensions
 * MicroDebugDataExtensionsFinder loads from folders of MicroExtension.xml files. Every test works
 * in its own temporary folder, made in the constructor and removed in Dispose. The finder keeps
 * its extensions in static state, so it is cleared before and after each test; otherwise
 * extensions loaded by one test would show up in another test's counts. Helper methods write a
 * two-function sketch and an extension descriptor whose root attributes and watch expression each
 * test chooses.
 */
using System;
using System.IO;
using System.Linq;
using Visual.Micro.BreakPointManager;
using Visual.Micro.Debugger.Extensions;
using Visual.Micro.ProgramConfiguration;
using Xunit;

namespace VisualMicro.Tests
{
    public class VisualMicroTests : IDisposable
    {
        /// <summary>
        /// xUnit makes a new instance for each test, so each test gets a fresh folder name and
        /// tests never share files.
        /// </summary>
        private readonly string root = Path.Combine(Path.GetTempPath(), "vm019-" + Guid.NewGuid().ToString("N"));

        public VisualMicroTests()
        {
            Directory.CreateDirectory(root);
            // Clearing here as well as in Dispose guards against extensions left behind by any
            // earlier test in the same process.
            MicroDebugDataExtensionsFinder.ClearAll();
        }

        public void Dispose()
        {
            MicroDebugDataExtensionsFinder.ClearAll();
            Directory.Delete(root, true);
        }

        /// <summary>
        /// Writes a minimal sketch at a path under root, creating its folders first, and returns
        /// the full file path.
        /// </summary>
        private string Sketch(string relative)
        {
            string file = Path.Combine(root, relative);
            Directory.CreateDirectory(Path.GetDirectoryName(file));
            File.WriteAllText(file, "void setup(){}\nvoid loop(){}\n");
            return file;
        }

        /// <summary>
        /// Writes ext/&lt;folder&gt;/MicroExtension.xml with one Visualization that starts when
        /// debugging starts and watches a single expression. rootAttributes is placed on the
        /// MicroExtension element exactly as given, so each test sets Enabled, Name and similar
        /// attributes itself.
        /// </summary>
        private void Extension(string folder, string rootAttributes, string expression)
        {
            Directory.CreateDirectory(Path.Combine(root, "ext", folder));
            File.WriteAllText(Path.Combine(root, "ext", folder, "MicroExtension.xml"),
                "<MicroExtension " + rootAttributes + "><Visualization AssemblyName=\"X.dll\" FullTypeName=\"X.Y\" Startup=\"WhenDebugStarts\">" +
                "<Watch><Expressions><Expression>" + expression + "</Expression></Expressions></Watch></Visualization></MicroExtension>");
        }

        [Fact]
        public void ProjectSettingsFileIsWrittenAndReadBack()
        {
            string ino = Sketch("Blink/Blink.ino");
            var ps = new ProgramSettingsReader(ino, "Debug");
            // No settings file exists yet for this sketch and configuration.
            Assert.True(ps.SettingsIsNew);
            ps.SetBoardProperty("name", "uno");
            ps.SetDebuggerExtensionPropertyValue("MultiPlot", "Visible", "1");
            ps.Save();

            // The file goes into a __vm folder beside the sketch and is named after the
            // configuration, here Debug.vmps.xml.
            Assert.True(File.Exists(Path.Combine(root, "Blink", "__vm", "Debug.vmps.xml")));
            var again = new ProgramSettingsReader(ino, "Debug");
            Assert.False(again.SettingsIsNew);
            Assert.Equal("uno", again.GetBoardProperty("name"));
            Assert.Equal("1", again.GetDebuggerExtensionPropertyValue("MultiPlot", "Visible"));
            // An extension that was never set reads as empty text, not null.
            Assert.Equal("", again.GetDebuggerExtensionPropertyValue("Other", "Visible"));
            // The program name comes from the sketch, Blink, without being set.
            Assert.Equal("Blink", again.GetProgramProperty("Name"));
        }

        [Fact]
        public void UnreadableSettingsFileIsNotReplaced()
        {
            string ino = Sketch("M/M.ino");
            string file = Path.Combine(root, "M", "__vm", "Debug.vmps.xml");
            Directory.CreateDirectory(Path.GetDirectoryName(file));
            // a hand edit left the Board element unclosed
            const string stored = "<VisualMicro><Program><Platform><Board name=\"uno\"></Platform></Program></VisualMicro>";
            File.WriteAllText(file, stored);

            // The broken file cannot be parsed, so the first change throws even with AutoSave on.
            Assert.Throws<Exception>(() => new ProgramSettingsReader(ino, "Debug") { AutoSave = true }.SetBoardProperty("name", "mega"));
            // The file must be unchanged afterwards; a failed read must not be followed by a fresh
            // file written over the user's text.
            Assert.Equal(stored, File.ReadAllText(file));
        }

        [Fact]
        public void SettingsFolderFollowsTheSketchLayout()
        {
            // For A/src/A.ino the expected folder is A/__vm, one level above src.
            // Replace('\\','/') keeps the comparison valid where the path uses backslashes.
            var inSrc = new ProgramSettingsReader(Sketch("A/src/A.ino"), "Debug");
            Assert.Equal(Path.Combine(root, "A", "__vm"), inSrc.SettingsDirectoryFullName.Replace('\\', '/'));

            // A CppProperties.json beside the sketch moves the settings folder under .vs.
            Sketch("B/B.ino");
            File.WriteAllText(Path.Combine(root, "B", "CppProperties.json"), "{}");
            var cpp = new ProgramSettingsReader(Path.Combine(root, "B", "B.ino"), "Debug");
            Assert.Equal(Path.Combine(root, "B", ".vs", "__vm"), cpp.SettingsDirectoryFullName.Replace('\\', '/'));

            // A sketch file that does not exist is refused when the reader is constructed.
            Assert.Throws<Exception>(() => new ProgramSettingsReader(Path.Combine(root, "C", "C.ino"), "Debug"));
        }

        [Fact]
        public void AutoSaveWritesOnlyChangedValuesAndReportsFollowEitherSetting()
        {
            string ino = Sketch("S/S.ino");
            // With AutoSave on, each Set call writes the file, as the fresh reader on the next
            // line shows without any Save call.
            var ps = new ProgramSettingsReader(ino, "Release") { AutoSave = true };
            ps.SetDebugProperty("AutoReportAnalogPins", "1");
            Assert.Equal("1", new ProgramSettingsReader(ino, "Release").GetDebugProperty("AutoReportAnalogPins"));
            // Analog reports are switched on here through a debug property and digital ones
            // through a compile property; both are then reported as included.
            Assert.True(ps.IncludesAnalogPinReports());
            Assert.False(ps.IncludesDigitalPinReports());
            ps.SetCompileProperty("ReportDigitalPins", "1");
            Assert.True(ps.IncludesDigitalPinReports());
            Assert.False(ps.IncludeDebug);
            // Setting IncludeDebug to 2 leaves IncludeDebug false and turns IncludeSoftDebug on.
            ps.SetCompileProperty("IncludeDebug", "2");
            Assert.False(ps.IncludeDebug);
            Assert.True(ps.IncludeSoftDebug);
        }

        [Fact]
        public void BreakPointStoreLoadsFormatsAndGeneratesCode()
        {
            var ps = new ProgramSettingsReader(Sketch("P/P.ino"), "Debug");
            var bpm = new BreakPointManager(ps);
            // AddBreakPoint returns the breakpoint's XML node; the attributes and MessageVariables
            // set on it below are what the loaded breakpoint is built from.
            var node = bpm.AddBreakPoint("P.ino:12", "id1");
            Visual.Micro.Xml.XmlHelper.SetAttribute(node, "PreProcessedMessage", "x is {0}");
            Visual.Micro.Xml.XmlHelper.SetAttribute(node, "Message", "x is {x}");
            Visual.Micro.Xml.XmlHelper.SetAttribute(node, "MessageTextType", "1");
            Visual.Micro.Xml.XmlHelper.SetAttribute(node, "File", "p.ino");
            Visual.Micro.Xml.XmlHelper.SetAttribute(node, "FunctionName", "loop");
            var vars = Visual.Micro.Xml.XmlHelper.CreateElement(node, "MessageVariables");
            Visual.Micro.Xml.XmlHelper.SetAttribute(Visual.Micro.Xml.XmlHelper.CreateElement(vars, "MessageVariable"), "Name", "x");
            // A name starting with @ is not printed as a value; in the generated code it becomes
            // MicroDebug.printPinsAnalog().
            Visual.Micro.Xml.XmlHelper.SetAttribute(Visual.Micro.Xml.XmlHelper.CreateElement(vars, "MessageVariable"), "Name", "@ReportAnalog");
            ps.Save();

            // A new reader and a new manager load the breakpoints from the saved file, which shows
            // they were stored there.
            var loaded = new BreakPointManager(new ProgramSettingsReader(Path.Combine(root, "P", "P.ino"), "Debug"));
            BreakPoint bp = loaded.RuntimeBreakPoint(0);
            Assert.True(loaded.HasTextMessages);
            Assert.Equal(new[] { "x", "@ReportAnalog" }, bp.VariableNames);
            // The lookup by file name ignores case: the node says p.ino and the lookup uses P.INO.
            Assert.Equal(1, loaded.BreakPointsOfFile("P.INO").Count);
            // One value per variable, in order: 5 for x and 1:2 for @ReportAnalog.
            bp.LastHitVariableArgs = new[] { "5", "1:2" };
            // {0} in the preprocessed message is filled with the first value, giving "x is 5".
            Assert.Equal("x is 5", bp.PreProcessedTextMsgFinal);
            // The trace line is the breakpoint name, the function and x=5, separated by tabs; the
            // @ variable is left out.
            Assert.Equal("P.ino:12\tloop\tx=5", bp.PreProcessedTraceMsgFinal);
            // "Serial." is the prefix put before each print call. The expected code begins with
            // OnBreakPointPrintBegin(1) and prints a | before each value.
            string code = bp.GetBreakWhenHitPrintVariablesFromRemote("Serial.", "0", "");
            Assert.Contains("MicroDebug.OnBreakPointPrintBegin(1);Serial.print(\"|\");Serial.print(x);Serial.print(\"|\");MicroDebug.printPinsAnalog();", code);
        }

        [Fact]
        public void BreakPointIndexStaysUniqueAfterADelete()
        {
            var bpm = new BreakPointManager(new ProgramSettingsReader(Sketch("D/D.ino"), "Debug"));
            var first = bpm.AddBreakPoint("a", "1");
            bpm.AddBreakPoint("b", "2");
            // The node is removed directly from the XML, not through the manager.
            bpm.BreakPoints.RemoveChild(first);
            var third = bpm.AddBreakPoint("c", "3");
            // Two breakpoints were added, so the next index is 3 even though only one remains.
            // Numbering by count would give 2, which the second breakpoint already holds.
            Assert.Equal("3", third.Attributes["Index"].Value);
            bpm.ClearAllBreakPoints();
            // After everything is cleared, numbering starts again at 1.
            Assert.Equal("1", bpm.AddBreakPoint("d", "4").Attributes["Index"].Value);
        }

        [Fact]
        public void FinderLoadsEnabledExtensionsAndMatchesBreakpointVariables()
        {
            // There are four descriptors: one enabled with a watch expression, one disabled, one
            // that is not well-formed XML and one without a Watch. Only the first is expected to
            // load.
            Extension("Analog", "Enabled=\"1\" Name=\"Analog\"", "@ReportAnalog");
            Extension("Off", "Enabled=\"0\" Name=\"Off\"", "@ReportAnalog");
            Directory.CreateDirectory(Path.Combine(root, "ext", "Broken"));
            File.WriteAllText(Path.Combine(root, "ext", "Broken", "MicroExtension.xml"), "<MicroExtension Enabled=\"1\" Name=\"Broken\">");
            Directory.CreateDirectory(Path.Combine(root, "ext", "NoWatch"));
            File.WriteAllText(Path.Combine(root, "ext", "NoWatch", "MicroExtension.xml"), "<MicroExtension Enabled=\"1\"><Visualization AssemblyName=\"X.dll\" /></MicroExtension>");
            Assert.True(MicroDebugDataExtensionsFinder.AddFromPath(Path.Combine(root, "ext")));
            // A folder that does not exist gives false rather than an error.
            Assert.False(MicroDebugDataExtensionsFinder.AddFromPath(Path.Combine(root, "missing")));

            Assert.Equal(new[] { "Analog" }, MicroDebugDataExtensionsFinder.DataExtensions.Select(d => d.Name));
            var analog = MicroDebugDataExtensionsFinder.DataExtensions[0];
            // The assembly path is built from the extension's own folder and its AssemblyName.
            Assert.Equal(Path.Combine(root, "ext", "Analog", "X.dll"), analog.FullAssemblyName.Replace('\\', '/'));
            Assert.Equal(MicroDebugDataExtensionAssemblyInfo.StartupType.WhenDebugStarts, analog.VisualizationStartupType);
            Assert.Same(analog, MicroDebugDataExtensionsFinder.GetWhenDebugStartsExtensionList.Single());
            // Matching a breakpoint variable ignores case.
            Assert.Same(analog, MicroDebugDataExtensionsFinder.GetExtensionsOfBreakpointVar("@reportANALOG").Single());
            Assert.Empty(MicroDebugDataExtensionsFinder.GetExtensionsOfBreakpointVar("@ReportDigital"));
        }

        [Fact]
        public void MultiInstanceExtensionGetsOneInstancePerClass()
        {
            // MultiInstance is set with the expression "@Leds.", so any variable beginning with
            // @Leds. matches.
            Extension("Leds", "Enabled=\"1\" Name=\"Leds\" Caption=\"Leds\" MultiInstance=\"true\"", "@Leds.");
            MicroDebugDataExtensionsFinder.AddFromPath(Path.Combine(root, "ext"));

            // The instance part is taken from the variable up to the space: "@Leds.Red x" gives
            // @Leds.Red, which becomes both the Name suffix and the Caption.
            var red = MicroDebugDataExtensionsFinder.GetExtensionsOfBreakpointVar("@Leds.Red x").Single();
            Assert.Equal("Leds:@Leds.Red", red.Name);
            Assert.Equal("@Leds.Red", red.Caption);
            var green = MicroDebugDataExtensionsFinder.GetExtensionsOfBreakpointVar("@Leds.Green y").Single();
            Assert.NotSame(red, green);
            Assert.Equal("Leds:@Leds.Green", green.Name);
            Assert.Same(red, MicroDebugDataExtensionsFinder.GetExtensionsOfBreakpointVar("@Leds.Red z").Single());
            // There are three extensions: the loaded one plus one instance each for Red and Green,
            // because the second Red lookup reuses its existing instance.
            Assert.Equal(3, MicroDebugDataExtensionsFinder.DataExtensions.Count);
        }
    }
}
