/*
 * Checks that the reset tool starts the IDE with /resetaddin and the add-in name in two ways: from
 * the /ide_* arguments the add-in passes, and from the window's VS2010 button, which finds the IDE
 * through %VS100COMNTOOLS%. Each test gets its own temp folder holding the log that the IDE
 * command writes, and Recorded polls for that log before reading it.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Threading;
using System.Windows.Forms;
using WindowsFormsApplication1;
using Xunit;

// The IDE is the stand-in command stubs/IdeCommand/ide-command, which records its working folder
// and arguments in $IDE_COMMAND_LOG.
public class ResetToolTests : IDisposable
{
    /// <summary>
    /// The GUID suffix keeps the folder and log apart for each test, since xUnit creates a new
    /// instance per test; Dispose removes the folder recursively.
    /// </summary>
    readonly string dir = Path.Combine(Path.GetTempPath(), "ResetToolTests-" + Guid.NewGuid().ToString("N"));
    string Log => Path.Combine(dir, "ide-command.log");

    public ResetToolTests() { Directory.CreateDirectory(dir); }

    public void Dispose() { Directory.Delete(dir, true); }

    static string IdeCommand()
    {
        var d = new DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory);
        while (!Directory.Exists(Path.Combine(d.FullName, "stubs"))) d = d.Parent;
        return Path.Combine(d.FullName, "stubs", "IdeCommand", "ide-command");
    }

    string[] Recorded()
    {
        // Waits up to 100 × 100 ms = 10 s for the log to appear, then another 200 ms so the writer
        // can finish its lines.
        for (int i = 0; i < 100 && !File.Exists(Log); i++) Thread.Sleep(100);
        Thread.Sleep(200);
        return File.ReadAllLines(Log);
    }

    [Fact]
    public void IdeArgumentsResetTheAddInOfThatIde()
    {
        // The space in the folder name checks that the tool quotes the start path.
        string startPath = Path.Combine(dir, "ide start");
        Directory.CreateDirectory(startPath);
        // As the add-in starts it: MicroManager.exe /ide_startpath .. /ide_ver .. /ide_name .. /ide_fullname ..
        var start = new ProcessStartInfo("mono", "\"" + Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "MicroManager.exe") +
            "\" /ide_startpath \"" + startPath + "\" /ide_ver \"16.0\" /ide_name \"Visual Studio\" /ide_fullname \"" + IdeCommand() + "\"");
        start.UseShellExecute = false;
        // MONO_IOMAP=all lets Mono accept backslash separators and case differences in paths.
        start.EnvironmentVariables["MONO_IOMAP"] = "all";
        start.EnvironmentVariables["IDE_COMMAND_LOG"] = Log;
        using (var p = Process.Start(start))
        {
            Assert.True(p.WaitForExit(30000), "the tool did not close after starting the IDE");
        }
        // The first log line is the working folder, followed by one line for each argument.
        Assert.Equal(new[] { startPath, "/resetaddin", "Visual.Micro.Visual.Studio.Arduino.Helper" }, Recorded());
    }

    [Fact]
    public void WindowResetsTheIdeFoundByItsToolsVariable()
    {
        // %VS100COMNTOOLS% is <vs>\Common7\Tools\; the IDE is <vs>\Common7\IDE\devenv.exe.
        string ide = Path.Combine(dir, "Common7", "IDE");
        Directory.CreateDirectory(Path.Combine(dir, "Common7", "Tools"));
        Directory.CreateDirectory(ide);
        // The command is copied as devenv.exe into <vs>/Common7/IDE so the path the window derives
        // leads to it.
        File.Copy(IdeCommand(), Path.Combine(ide, "devenv.exe"));
        Environment.SetEnvironmentVariable("VS100COMNTOOLS", Path.Combine(dir, "Common7", "Tools") + "/");
        // Both variables are set on this process because the window starts the IDE from here, and
        // the IDE inherits them.
        Environment.SetEnvironmentVariable("IDE_COMMAND_LOG", Log);

        using (var window = new Configurator())
        {
            window.Show();
            Application.DoEvents();
            // Started without /ide_* arguments: the general resets are offered.
            Assert.True(window.Controls.Find("PanelGeneralResets", true)[0].Visible);
            Assert.False(window.Controls.Find("currentIdePanel", true)[0].Visible);

            ((Button)window.Controls.Find("ResetVS2010", true)[0]).PerformClick();
        }
        // The working folder is expected to be the IDE folder found from the tools variable.
        Assert.Equal(new[] { ide, "/resetaddin", "Visual.Micro.Visual.Studio.Arduino.Helper" }, Recorded());
    }
}
