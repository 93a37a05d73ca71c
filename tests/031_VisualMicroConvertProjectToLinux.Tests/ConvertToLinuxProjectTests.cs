/*
 * Drives ConvertToLinuxProject.Convert against a throwaway solution built in a per-test temp
 * folder, then checks the files it leaves behind. MakeSolution writes a one-project .sln and a
 * .vcxproj with a Debug|Win32 configuration and a Blink.ino item, with or without the sketch file
 * itself. Each test converts that solution and reads the solution text and the project XML back.
 * The assertions cover the ARM configuration lines added to the solution, the Linux properties and
 * items in the project, the backups, and the cases that convert nothing.
 */
using System;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using Visual.Micro.ConvertProjectToLinux;
using Xunit;

public class ConvertToLinuxProjectTests : IDisposable
{
    /// <summary>
    /// The same GUID is the project's ProjectGuid in the .vcxproj and the key of the solution's
    /// configuration lines, so the assertions can build the exact lines expected for this project.
    /// </summary>
    const string Id = "{5E1F7A2B-0C3D-4E5F-8A9B-0C1D2E3F4A5B}";
    /// <summary>
    /// A fresh name per test-class instance; xUnit makes a new instance for each test, so every
    /// test writes into its own folder, which Dispose deletes with all it contains.
    /// </summary>
    readonly string dir = Path.Combine(Path.GetTempPath(), "ConvertToLinux-" + Guid.NewGuid().ToString("N"));

    public void Dispose() { Directory.Delete(dir, true); }

    // A solution as Visual Studio writes it, with one sketch project Blink\Blink.vcxproj.
    string MakeSolution(string vsVersion, bool withSketch = true)
    {
        // The project goes into a Blink subfolder because the solution refers to it as
        // Blink\Blink.vcxproj, relative to the .sln.
        Directory.CreateDirectory(Path.Combine(dir, "Blink"));
        string sln = Path.Combine(dir, "Blink.sln");
        // Lines are joined with CRLF and end with an empty entry, so the file ends in a line
        // break; the assertions later match on the \r after a value.
        File.WriteAllText(sln, string.Join("\r\n",
            "Microsoft Visual Studio Solution File, Format Version 12.00",
            "# Visual Studio Version " + vsVersion,
            "Project(\"{8BC9CEB8-8B4A-11D0-8D11-00A0C91BC942}\") = \"Blink\", \"Blink\\Blink.vcxproj\", \"" + Id + "\"",
            "EndProject",
            "Global",
            "\tGlobalSection(SolutionConfigurationPlatforms) = preSolution",
            "\t\tDebug|x86 = Debug|x86",
            "\tEndGlobalSection",
            "\tGlobalSection(ProjectConfigurationPlatforms) = postSolution",
            "\t\t" + Id + ".Debug|x86.ActiveCfg = Debug|Win32",
            "\tEndGlobalSection",
            "EndGlobal", ""));
        XNamespace ns = "http://schemas.microsoft.com/developer/msbuild/2003";
        // One condition string ties the configuration property group, the property sheets and the
        // item definitions to the single Debug|Win32 configuration.
        string cond = "'$(Configuration)|$(Platform)'=='Debug|Win32'";
        new XDocument(new XElement(ns + "Project", new XAttribute("ToolsVersion", "15.0"),
            new XElement(ns + "ItemGroup", new XAttribute("Label", "ProjectConfigurations"),
                new XElement(ns + "ProjectConfiguration", new XAttribute("Include", "Debug|Win32"),
                    new XElement(ns + "Configuration", "Debug"), new XElement(ns + "Platform", "Win32"))),
            new XElement(ns + "PropertyGroup", new XAttribute("Label", "Globals"),
                new XElement(ns + "ProjectGuid", Id), new XElement(ns + "Keyword", "Win32Proj")),
            new XElement(ns + "PropertyGroup", new XAttribute("Condition", cond), new XAttribute("Label", "Configuration"),
                new XElement(ns + "ConfigurationType", "Application"), new XElement(ns + "CharacterSet", "MultiByte")),
            new XElement(ns + "ImportGroup", new XAttribute("Label", "Shared")),
            new XElement(ns + "ImportGroup", new XAttribute("Label", "PropertySheets"), new XAttribute("Condition", cond),
                new XElement(ns + "Import", new XAttribute("Project", "$(UserRootDir)\\Microsoft.Cpp.$(Platform).user.props"))),
            new XElement(ns + "PropertyGroup", new XAttribute("Label", "UserMacros")),
            new XElement(ns + "ItemDefinitionGroup", new XAttribute("Condition", cond),
                new XElement(ns + "ClCompile", new XElement(ns + "WarningLevel", "Level3"),
                    new XElement(ns + "AdditionalIncludeDirectories", "C:\\arduino\\cores")),
                new XElement(ns + "Link", new XElement(ns + "GenerateDebugInformation", "true"))),
            new XElement(ns + "ItemGroup",
                new XElement(ns + "None", new XAttribute("Include", "Blink.ino"), new XElement(ns + "FileType", "CppCode")))))
            .Save(Path.Combine(dir, "Blink", "Blink.vcxproj"));
        // Without the sketch the project still lists Blink.ino; the last test relies on this to
        // show that a project whose sketch file is absent is left alone.
        if (withSketch) File.WriteAllText(Path.Combine(dir, "Blink", "Blink.ino"), "void setup() {}\nvoid loop() {}\n");
        return sln;
    }

    [Fact]
    public void ConvertsSketchSolutionToLinux()
    {
        string sln = MakeSolution("16");
        VMConverterReturnInfo info = new ConvertToLinuxProject().Convert(sln);

        // The verbose messages become the failure text, so a failed conversion says why.
        Assert.True(info.Success, string.Join("\n", info.VerboseOutputMessages));
        string text = File.ReadAllText(sln);
        // The trailing \r makes the match end at the line break, so a line that merely starts with
        // Debug|ARM and goes on does not pass.
        Assert.Contains("\t\tDebug|ARM = Debug|ARM\r", text);
        Assert.Contains("\t\t" + Id + ".Debug|ARM.ActiveCfg = Debug|ARM\r", text);
        Assert.Contains("\t\t" + Id + ".Debug|ARM.Build.0 = Debug|ARM", text);
        Assert.Contains("\t\t" + Id + ".Debug|ARM.Deploy.0 = Debug|ARM", text);

        XDocument project = XDocument.Load(Path.Combine(dir, "Blink", "Blink.vcxproj"));
        // Matches by local name, ignoring the MSBuild namespace, and takes the first hit; First
        // throws when no element has that name, which fails the test.
        string Value(string name) => project.Descendants().First(e => e.Name.LocalName == name).Value;
        // The input was written with ToolsVersion 15.0 and a version 16 solution keeps it; the
        // version 17 test below expects Current instead.
        Assert.Equal("15.0", project.Root.Attribute("ToolsVersion").Value);
        Assert.Equal("{D51BCBC9-82E9-4017-911E-C93873C4EA2B}", Value("LinuxProjectType"));
        Assert.Equal("Linux", Value("ApplicationType"));
        Assert.Equal("true", Value("UseDebugLibraries"));
        Assert.Equal("gnu++11", Value("CppLanguageStandard"));
        // The include directory from the Win32 item definitions survives conversion, while Link
        // and WarningLevel are gone, as the next assertion checks.
        Assert.Equal("C:\\arduino\\cores", Value("AdditionalIncludeDirectories"));
        Assert.DoesNotContain(project.Descendants(), e => e.Name.LocalName == "Link" || e.Name.LocalName == "WarningLevel");
        // The sketch, listed as a None item before conversion, must now appear as a ClCompile
        // item.
        Assert.Contains(project.Descendants(), e => e.Name.LocalName == "ClCompile" && (string)e.Attribute("Include") == "Blink.ino");

        // The originals are kept beside the solution.
        string[] backups = Directory.GetFiles(Path.Combine(dir, ".vs", "VMLinuxConvertBackup"), "*.vmconvert", SearchOption.AllDirectories);
        // GetFiles searches every subfolder and returns files in no set order, so only the file
        // names are compared, after sorting.
        Assert.Equal(new[] { "Blink.sln.vmconvert", "Blink.vcxproj.vmconvert" }, backups.Select(Path.GetFileName).OrderBy(n => n));

        // A converted project is not converted again.
        VMConverterReturnInfo again = new ConvertToLinuxProject().Convert(sln);
        // After the first conversion nothing is left to convert, so the second call reports
        // failure with the NULL message instead of converting twice.
        Assert.False(again.Success);
        Assert.Contains("NULL: No Projects Require Conversion", again.StdOutputMessages);
    }

    [Fact]
    public void Vs2022SolutionGetsCurrentToolsVersion()
    {
        string sln = MakeSolution("17");
        Assert.True(new ConvertToLinuxProject().Convert(sln).Success);
        Assert.Equal("Current", XDocument.Load(Path.Combine(dir, "Blink", "Blink.vcxproj")).Root.Attribute("ToolsVersion").Value);
    }

    [Fact]
    public void OnlySketchProjectsOfAnExistingSolutionAreConverted()
    {
        // MakeSolution has not run yet, so this path names a file that does not exist; the result
        // must carry exactly one message, beginning with ERROR:.
        VMConverterReturnInfo missing = new ConvertToLinuxProject().Convert(Path.Combine(dir, "none.sln"));
        Assert.False(missing.Success);
        Assert.StartsWith("ERROR:", missing.StdOutputMessages.Single());

        string sln = MakeSolution("16", withSketch: false);
        string before = File.ReadAllText(sln);
        VMConverterReturnInfo noSketch = new ConvertToLinuxProject().Convert(sln);
        Assert.False(noSketch.Success);
        Assert.Contains("NULL: No Projects Require Conversion", noSketch.StdOutputMessages);
        // Comparing the whole text shows that a refused conversion does not rewrite the solution.
        Assert.Equal(before, File.ReadAllText(sln));
    }
}
