/*
 * Runs the DeployMicroWebserver.exe found beside the test assembly under Mono against a fresh
 * temporary sketch folder, then checks its console output and what lands in __vm/vmWebDebugger.
 * The three cases are a full deployment once Upload.vmps.xml exists, nothing at all before it, and
 * only the help text when DisableUpdates.txt is already there.
 */
using System;
using System.Diagnostics;
using System.IO;
using Xunit;

// Runs the deployer as the upload hook does: mono DeployMicroWebserver.exe <sketch> [port] [teensy tools].
public class DeployTests : IDisposable
{
    /// <summary>
    /// A unique temporary parent keeps runs apart from each other; the sketch itself is the Blink
    /// folder inside it.
    /// </summary>
    readonly string sketch = Path.Combine(Path.GetTempPath(), "DeployTests-" + Guid.NewGuid().ToString("N"), "Blink");
    string Deployed => Path.Combine(sketch, "__vm", "vmWebDebugger");

    public DeployTests() { Directory.CreateDirectory(Path.Combine(sketch, "__vm")); }

    /// <summary>
    /// Deletes the unique parent, not just the sketch, so nothing is left in the temp folder.
    /// </summary>
    public void Dispose() { Directory.Delete(Path.GetDirectoryName(sketch), true); }

    static string Deploy(params string[] args)
    {
        var start = new ProcessStartInfo("mono") { UseShellExecute = false, RedirectStandardOutput = true };
        start.Arguments = "\"" + Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DeployMicroWebserver.exe") + "\"";
        foreach (string a in args) start.Arguments += " \"" + a + "\"";
        // MONO_IOMAP=all lets Mono ignore case and backslash differences in the paths the deployer
        // builds.
        start.EnvironmentVariables["MONO_IOMAP"] = "all";
        using (var p = Process.Start(start))
        {
            // Output is read to the end before WaitForExit so a full pipe cannot stall the child;
            // every run, the ones that report missing input included, must exit with 0.
            string output = p.StandardOutput.ReadToEnd();
            p.WaitForExit();
            Assert.Equal(0, p.ExitCode);
            return output;
        }
    }

    [Fact]
    public void DeploysWebDebuggerIntoUploadedSketch()
    {
        File.WriteAllText(Path.Combine(sketch, "__vm", "Upload.vmps.xml"), "<ProgramSettings />");

        string output = Deploy(sketch, "/dev/ttyACM0", "/opt/teensy/tools");

        Assert.Contains("MicroWebserver.exe /dev/ttyACM0 115200 127.0.0.1 8212 8213", output);
        Assert.Equal("<ProgramSettings />", File.ReadAllText(Path.Combine(Deployed, "__vm", "Upload.vmps.xml")));
        foreach (string file in new[] { "WebDebuggerTemplate.html", "MicroWebServer.exe", "js/debugger.js", "css/debugger.css", "images/debugger.svg" })
            Assert.True(File.Exists(Path.Combine(Deployed, file)), file);
        string script = File.ReadAllText(Path.Combine(Deployed, "Start-WebServer.bat"));
        Assert.Contains("SET SERIALPORT=/dev/ttyACM0", script);
        Assert.Contains("SET TEENSYTOOLSFOLDER=/opt/teensy/tools", script);
        Assert.Equal(2, File.ReadAllLines(Path.Combine(Deployed, "HowToDisableUpdates.txt")).Length);
    }

    [Fact]
    public void DeploysNothingBeforeTheFirstUpload()
    {
        Assert.Contains("Please Ensure all Parameters", Deploy());
        // A port but no Upload.vmps.xml counts as not uploaded yet.
        Assert.Contains("has not been uploaded yet", Deploy(sketch, "COM5"));
        Assert.False(Directory.Exists(Deployed));
    }

    [Fact]
    public void DisableUpdatesKeepsTheUsersFiles()
    {
        File.WriteAllText(Path.Combine(sketch, "__vm", "Upload.vmps.xml"), "<ProgramSettings />");
        Directory.CreateDirectory(Deployed);
        // An existing DisableUpdates.txt should leave only HowToDisableUpdates.txt written: no
        // script and no js folder.
        File.WriteAllText(Path.Combine(Deployed, "DisableUpdates.txt"), "");

        // Without a port the run goes on, telling the user so.
        Assert.Contains("Port or usb device has not been specified", Deploy(sketch));

        Assert.True(File.Exists(Path.Combine(Deployed, "HowToDisableUpdates.txt")));
        Assert.False(File.Exists(Path.Combine(Deployed, "Start-WebServer.bat")));
        Assert.False(Directory.Exists(Path.Combine(Deployed, "js")));
    }
}
