/*
 * Drives AddinInstaller through install and uninstall against a throwaway application folder and
 * Mono's per-user registry. The static constructor moves the registry store to a temp folder. Each
 * test constructor then empties HKCU\Software and builds an app folder holding .AddIn files,
 * template zips and two Visual Assist profiles. Ide marks one IDE as installed, and Installer
 * creates an installer pointed at the app folder. One test installs with five IDEs present and
 * uninstalls with the same state Hashtable. The other test checks that, with no IDE present,
 * registry dumps and file listings stay the same across both steps.
 */
using System;
using System.Collections;
using System.Configuration.Install;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Xml.Linq;
using GarroRa;
using Microsoft.Win32;
using Xunit;

// Runs the installer the way installutil does (Context with InstallPath, Install, then Uninstall
// with the saved state) against Mono's registry, with the IDE keys each test creates.
public class AddinInstallerTests : IDisposable
{
    /// <summary>
    /// These are the HKCU key roots the installer looks under for Visual Studio, Atmel Studio and
    /// the Visual Assist profiles.
    /// </summary>
    const string VsRoot = @"Software\Microsoft\VisualStudio\";
    const string AsRoot = @"Software\Atmel\AtmelStudio\";
    const string VaxRoot = @"Software\Atmel\Whole Tomato\Visual Assist X\";
    /// <summary>
    /// The installer is expected to write this editor GUID into the Default Editors and
    /// FileExtensionMapping keys for pde and ino.
    /// </summary>
    const string Editor = "{8B382828-6202-11D1-8870-0000F87579D2}";

    static AddinInstallerTests()
    {
        // Mono keeps HKEY_CURRENT_USER in $HOME/.mono/registry, with HOME read once at start-up;
        // its store folder is pointed at a temp folder of this run's before the first registry call
        // instead (each test empties it first). Without a display the installer's error boxes throw
        // rather than wait for a click.
        Environment.SetEnvironmentVariable("DISPLAY", null);
        // Sets Mono's private static KeyHandler.user_store field by reflection; the GUID suffix
        // keeps separate runs from sharing a store.
        typeof(object).Assembly.GetType("Microsoft.Win32.KeyHandler")
            .GetField("user_store", BindingFlags.Static | BindingFlags.NonPublic)
            .SetValue(null, Path.Combine(Path.GetTempPath(), "garrora-tests-registry-" + Guid.NewGuid().ToString("N")));
        // Mono's registry writes a changed key out 3 s later, on a timer; timers still pending when the
        // test domain unloads can hang the unload, so it waits for them.
        AppDomain.CurrentDomain.DomainUnload += (s, e) => System.Threading.Thread.Sleep(3500);
    }

    /// <summary>
    /// Each test instance has its own root, and app lives under it.
    /// </summary>
    readonly string root = Path.Combine(Path.GetTempPath(), "garrora-" + Guid.NewGuid().ToString("N"));
    readonly string app;

    public AddinInstallerTests()
    {
        // Passing false makes the delete quiet when Software is missing; this gives every test an
        // empty HKCU, because the store is shared by all tests in the run.
        Registry.CurrentUser.DeleteSubKeyTree("Software", false);
        app = Dir("app");
        foreach (var name in new[] { "2010", "2012", "2013", "AS6" })
            AddIn(Path.Combine(app, "Visual.Micro.Visual.Studio.Arduino." + name + ".AddIn"));
        // The AS7 add-in file sits in Addins\AS70, and that folder, not app, is what the install
        // registers for Atmel Studio 7.0.
        AddIn(Path.Combine(Dir(@"app\Addins\AS70"), "Visual.Micro.Visual.Studio.Arduino.AS7.AddIn"));
        Zip(Dir(@"app\Visual Studio\11.0\Project Templates\Arduino"), "visualmicro-sketch.zip");
        Zip(Dir(@"app\Visual Studio\12.0\Project Templates\Arduino"), "visualmicro-sketch.zip");
        var atmel = Dir(@"app\Atmel Studio\Project Templates");
        Zip(atmel, "visualmicro-as.zip");
        // other.zip sits beside visualmicro-as.zip so the test can show that only the add-in's own
        // Atmel templates are copied.
        Zip(atmel, "other.zip");
        Zip(Dir(@"app\Atmel Studio\Project Templates\Visual Micro"), "featured.zip");
        SetValue(VaxRoot + "AtmelStudio62", "ExtSourceAvr", ".c;.cpp;");
        // The upper-case .INO tests duplicate detection: install turns ".c;.INO;" into
        // ".c;.INO;.pde;" and adds no second ino.
        SetValue(VaxRoot + "AtmelStudio7", "ExtSourceAvr", ".c;.INO;");
    }

    public void Dispose() => Directory.Delete(root, true);

    string Dir(string relative)
    {
        // Relative paths are written with backslashes and converted to the platform separator
        // here.
        var path = Path.Combine(root, relative.Replace('\\', Path.DirectorySeparatorChar));
        Directory.CreateDirectory(path);
        return path;
    }

    /// <summary>
    /// Writes an add-in file whose two Assembly elements both name old.dll; install is expected to
    /// rewrite both.
    /// </summary>
    static void AddIn(string path) => File.WriteAllText(path,
        "<?xml version=\"1.0\" encoding=\"utf-8\"?><Extensibility xmlns=\"http://schemas.microsoft.com/AutomationExtensibility\">" +
        "<Addin><Assembly>old.dll</Assembly></Addin><ToolsOptionsPage><Category><SubCategory><Assembly>old.dll</Assembly>" +
        "</SubCategory></Category></ToolsOptionsPage></Extensibility>");

    /// <summary>
    /// LocalName is matched so the Extensibility namespace is ignored.
    /// </summary>
    static string[] Assemblies(string addIn) =>
        XDocument.Load(addIn).Descendants().Where(e => e.Name.LocalName == "Assembly").Select(e => e.Value).ToArray();

    static void Zip(string dir, string name) => File.WriteAllText(Path.Combine(dir, name), "zip");

    static void SetValue(string key, string name, string value)
    {
        using (var k = Registry.CurrentUser.CreateSubKey(key)) k.SetValue(name, value);
    }

    static object GetValue(string key, string name)
    {
        // Returns null when the key does not exist, so callers can assert on absent values.
        using (var k = Registry.CurrentUser.OpenSubKey(key)) return k?.GetValue(name);
    }

    // An IDE counts as installed when its FontAndColors key exists; its user template folder is set.
    string Ide(string key)
    {
        // The IDE counts as installed only through this subkey's presence, so it is created and
        // closed at once.
        Registry.CurrentUser.CreateSubKey(key + @"\FontAndColors").Close();
        // The folder name is taken from the key's last four characters: "10.0" gives "templates
        // 10.0", while AtmelStudio\6.2 gives "\6.2", which becomes a "6.2" subfolder of "templates
        // ".
        var templates = Dir("templates " + key.Substring(key.Length - 4));
        SetValue(key, "UserProjectTemplatesLocation", templates);
        return templates;
    }

    AddinInstaller Installer()
    {
        // installutil runs with a fresh InstallContext, and so does every call here; uninstall
        // uses a new installer but must be given the Hashtable that install filled.
        var installer = new AddinInstaller { Context = new InstallContext() };
        installer.Context.Parameters["InstallPath"] = app;
        return installer;
    }

    /// <summary>
    /// Recursively prints each key's name, its sorted values and its sorted subkeys, so two equal
    /// dumps mean identical trees.
    /// </summary>
    static string Dump(RegistryKey key) =>
        key.Name + "|" + string.Join(",", key.GetValueNames().OrderBy(n => n).Select(n => n + "=" + key.GetValue(n))) + "\n" +
        string.Concat(key.GetSubKeyNames().OrderBy(n => n).Select(n => { using (var sub = key.OpenSubKey(n)) return Dump(sub); }));

    /// <summary>
    /// Lists every file under dir, sorted, with its contents.
    /// </summary>
    static string Files(string dir) => string.Join("\n", Directory.GetFiles(dir, "*", SearchOption.AllDirectories)
        .OrderBy(f => f).Select(f => f + ":" + File.ReadAllText(f)));

    [Fact]
    public void InstallRegistersWithEachIdeFoundAndUninstallRemovesIt()
    {
        string vs2010 = VsRoot + "10.0", vs2012 = VsRoot + "11.0", vs2013 = VsRoot + "12.0", as62 = AsRoot + "6.2", as70 = AsRoot + "7.0";
        Ide(vs2010);
        var vsTemplates = Ide(vs2012);
        Ide(vs2013);
        Ide(as62);
        var asTemplates = Ide(as70);
        // mine.zip stands for a user's own template, which uninstall must leave in place.
        Zip(asTemplates, "mine.zip");
        var state = new Hashtable();

        Installer().Install(state);

        // Uninstall reads the saved InstallPath and the per-IDE Installed flags.
        Assert.Equal(app, state["InstallPath"]);
        foreach (var flag in new[] { "VS2010Installed", "VS2012Installed", "VS2013Installed", "AS62Installed", "AS70Installed" })
            Assert.Equal(true, state[flag]);
        var dll = Path.Combine(app, "Visual.Micro.Visual.Studio.Arduino.12.dll");
        // Both Assembly elements of the 2012 add-in now point to the 12 dll in the app folder.
        Assert.Equal(new[] { dll, dll }, Assemblies(Path.Combine(app, "Visual.Micro.Visual.Studio.Arduino.2012.AddIn")));
        dll = Path.Combine(app, "Visual.Micro.AS7.dll");
        Assert.Equal(new[] { dll, dll }, Assemblies(Path.Combine(app, "Addins", "AS70", "Visual.Micro.Visual.Studio.Arduino.AS7.AddIn")));
        foreach (var ide in new[] { vs2010, vs2012, vs2013 })
            foreach (var ext in new[] { "pde", "ino" })
            {
                Assert.Equal(Editor, GetValue(ide + @"\Default Editors\" + ext, "Custom"));
                Assert.Equal(1, GetValue(ide + @"\Default Editors\" + ext, "Type"));
                Assert.Equal(Editor, GetValue(ide + @"\FileExtensionMapping\" + ext, ""));
            }
        foreach (var ide in new[] { vs2010, vs2012, vs2013, as62 })
            Assert.Equal("", GetValue(ide + @"\AutomationOptions\LookInFolders", app));
        string as7Folder = Path.Combine(app, @"Addins\AS70");
        Assert.Equal("", GetValue(as70 + @"\AutomationOptions\LookInFolders", as7Folder));
        // The Atmel Studio 6.2 and 7 Visual Assist profiles get the sketch extensions once each.
        Assert.Equal(".c;.cpp;.pde;.ino;", GetValue(VaxRoot + "AtmelStudio62", "ExtSourceAvr"));
        // Only .pde is appended here, because .INO already matches ino.
        Assert.Equal(".c;.INO;.pde;", GetValue(VaxRoot + "AtmelStudio7", "ExtSourceAvr"));
        // The installer must not create Visual Assist profiles that did not exist.
        Assert.Null(Registry.CurrentUser.OpenSubKey(VaxRoot + "AtmelStudio61"));
        Assert.True(File.Exists(Path.Combine(vsTemplates, "Arduino", "visualmicro-sketch.zip")));
        Assert.True(File.Exists(Path.Combine(asTemplates, "visualmicro-as.zip")));
        Assert.True(File.Exists(Path.Combine(asTemplates, "Visual Micro", "featured.zip")));
        Assert.False(File.Exists(Path.Combine(asTemplates, "other.zip")));

        Installer().Uninstall(state);

        foreach (var ide in new[] { vs2010, vs2012, vs2013, as62, as70 })
            Assert.Empty(Registry.CurrentUser.OpenSubKey(ide + @"\AutomationOptions\LookInFolders").GetValueNames());
        // The 6.2 profile goes back to exactly its value before install.
        Assert.Equal(".c;.cpp;", GetValue(VaxRoot + "AtmelStudio62", "ExtSourceAvr"));
        Assert.False(File.Exists(Path.Combine(vsTemplates, "Arduino", "visualmicro-sketch.zip")));
        Assert.False(File.Exists(Path.Combine(asTemplates, "visualmicro-as.zip")));
        // The whole Visual Micro template folder is removed, not only featured.zip.
        Assert.False(Directory.Exists(Path.Combine(asTemplates, "Visual Micro")));
        Assert.True(File.Exists(Path.Combine(asTemplates, "mine.zip")));
        // The editor mappings are kept on purpose: the IDE relies on them for other files.
        Assert.Equal(Editor, GetValue(vs2012 + @"\Default Editors\ino", "Custom"));
    }

    [Fact]
    public void RunWithNoIdeInstalledChangesNothing()
    {
        // Taken before the installer runs, for comparison after both steps.
        string registryBefore = Dump(Registry.CurrentUser), filesBefore = Files(root);
        var state = new Hashtable();

        Installer().Install(state);

        Assert.Equal(new[] { false, false, false, false, false },
            new[] { "VS2010Installed", "VS2012Installed", "VS2013Installed", "AS62Installed", "AS70Installed" }.Select(k => (bool)state[k]));
        Assert.Equal(registryBefore, Dump(Registry.CurrentUser));
        Assert.Equal(filesBefore, Files(root));

        Installer().Uninstall(state);

        Assert.Equal(registryBefore, Dump(Registry.CurrentUser));
        Assert.Equal(filesBefore, Files(root));
    }
}
