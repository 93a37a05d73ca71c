using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using System.Windows.Forms;
using Xunit;

namespace ESP8266FSUpload.Tests
{
    // Runs the program on a project folder and a board platform folder whose image and flash tools
    // are the stand-ins of stubs/EspTools; the platform's own interpreter is tools/python3/python.exe.
    public class UploadTests : IDisposable
    {
        readonly string root = Path.Combine(Path.GetTempPath(), "esp8266fs-" + Guid.NewGuid().ToString("N"));
        string Build => Path.Combine(root, "build");
        string Data => Path.Combine(root, "demo", "data");

        public UploadTests()
        {
            string tools = Path.Combine(root, "platform", "tools");
            Directory.CreateDirectory(Path.Combine(tools, "python3"));
            Directory.CreateDirectory(Data);
            Directory.CreateDirectory(Build);
            // Climbs five levels from the test output folder to the repository's stubs/EspTools,
            // so it depends on how deep the build output sits.
            string stubs = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../../stubs/EspTools"));
            File.Copy(Path.Combine(stubs, "mkspiffs.py"), Path.Combine(tools, "mkspiffs.exe"));
            File.Copy(Path.Combine(stubs, "esptool.py"), Path.Combine(tools, "upload.py"));
            File.Copy(Path.Combine(stubs, "espota.py"), Path.Combine(tools, "espota.py"));
            // The copied script needs the execute bit to be started under its .exe name.
            Run("chmod", "+x " + Path.Combine(tools, "mkspiffs.exe"));
            Run("ln", "-s /usr/bin/python3 " + Path.Combine(tools, "python3", "python.exe"));
            // The range spans 0x302000 - 0x300000 = 0x2000 = 8192 bytes, the image size both the
            // serial and the network test expect; 115200 is the speed the serial test expects.
            File.WriteAllText(Path.Combine(Build, "board.buildinfo"),
                "build.spiffs_start=0x300000\nbuild.spiffs_end=0x302000\nupload.speed=115200\ntools.esptool.cmd=esptool.exe\n");
        }

        public void Dispose() => Directory.Delete(root, true);

        static string Run(string file, string args)
        {
            var p = Process.Start(new ProcessStartInfo(file, args) { UseShellExecute = false, RedirectStandardOutput = true, RedirectStandardError = true });
            string output = p.StandardOutput.ReadToEnd() + p.StandardError.ReadToEnd();
            p.WaitForExit();
            return output;
        }

        /// <summary>
        /// upload.speed is passed as its literal placeholder, so the value must come from
        /// board.buildinfo; extra arguments go after the fixed ones.
        /// </summary>
        string[] Args(string port, params string[] more) => new[] {
            "-build.path=" + Build, "-project.path=" + Path.Combine(root, "demo"), "-project.name=demo",
            "-platform.path=" + Path.Combine(root, "platform"), "-serial.port=" + port, "-upload.speed={upload.speed}" }.Concat(more).ToArray();

        // The image lands in build.path/<md5 of "demo.spiffs">/demo.spiffs.bin.
        string Image => Path.Combine(Build, "8bb0156ba93e0fe50059857d120bdfc5", "demo.spiffs.bin");

        [Fact]
        public void PacksTheDataFolderAndFlashesItOverSerial()
        {
            File.WriteAllText(Path.Combine(Data, "index.html"), "hello");
            string exe = typeof(ESP8266FS).Assembly.Location;
            string output = Run("mono", "\"" + exe + "\" " + string.Join(" ", Args("/dev/ttyUSB0").Select(a => "\"" + a + "\"")));

            byte[] image = File.ReadAllBytes(Image);
            Assert.Equal(0x2000, image.Length);
            // Code page 28591 (ISO-8859-1) maps each byte to one char, so the string compares the
            // bytes: the file name, a NUL, the length 5 as four little-endian bytes, the content,
            // then 0xFF filler.
            Assert.StartsWith("/index.html\0\u0005\0\0\0hello\u00ff", Encoding.GetEncoding(28591).GetString(image));
            // upload.speed still held its placeholder, so board.buildinfo filled it.
            Assert.Contains("Wrote 8192 bytes", output);
            Assert.Contains("at 0x300000 to /dev/ttyUSB0 at 115200 baud", output);
            Assert.Contains("SPIFFS Image Uploaded", output);
        }

        [Fact]
        public void AnIpAddressAsPortSendsTheImageOverTheNetworkAndHidesThePassword()
        {
            File.WriteAllText(Path.Combine(Data, "index.html"), "hello");
            // Port 0 lets the system pick a free loopback port, handed to the program as
            // -network.port; the thread takes one datagram as the invitation and answers OK.
            using (var device = new UdpClient(new IPEndPoint(IPAddress.Loopback, 0)))
            {
                int port = ((IPEndPoint)device.Client.LocalEndPoint).Port;
                string invitation = null;
                var answer = new Thread(() =>
                {
                    var from = new IPEndPoint(IPAddress.Any, 0);
                    invitation = Encoding.ASCII.GetString(device.Receive(ref from));
                    device.Send(Encoding.ASCII.GetBytes("OK"), 2, from);
                });
                answer.Start();
                string output = RunInProcess(Args("127.0.0.1", "-network.port=" + port, "-network.password=secret", "-upload.verbose=true"));
                // The 5 second limit keeps a missing invitation from hanging the test; invitation
                // then stays null and the asserts fail.
                answer.Join(5000);

                Assert.StartsWith("100 ", invitation);
                Assert.Contains(" 8192 ", invitation);
                Assert.Contains("SPIFFS Image Uploaded", output);
                // Verbose output shows the password argument masked, and the password itself
                // nowhere.
                Assert.Contains("-a ********", output);
                Assert.DoesNotContain("secret", output);
            }
        }

        [Fact]
        public void AnEmptyDataFolderAsksFirstAndBuildsNothingWhenTheUserSaysNo()
        {
            string asked = null;
            // Polls every 50 ms, at most 300 times (about 15 s), for an open form; it records the
            // title and sets DialogResult to No on the form's own thread, which closes a modal
            // dialog.
            var user = new Thread(() =>
            {
                for (int i = 0; i < 300 && asked == null; i++)
                {
                    Thread.Sleep(50);
                    foreach (Form f in Application.OpenForms.Cast<Form>().ToList())
                    {
                        asked = f.Text;
                        f.BeginInvoke(new Action(() => f.DialogResult = DialogResult.No));
                    }
                }
            });
            user.Start();
            // The data folder was created empty and nothing is written to it, which is what brings
            // up the question.
            string output = RunInProcess(Args("/dev/ttyUSB0"));
            user.Join();

            Assert.Equal("SPIFFS Create", asked);
            Assert.Contains("SPIFFS Warning: mkspiffs cancelled!", output);
            Assert.False(File.Exists(Image));
        }

        // Main as the program starts it, with its console output caught.
        static string RunInProcess(string[] args)
        {
            // One StringWriter catches both streams; the finally restores them even when Main
            // throws, which through reflection arrives as a TargetInvocationException.
            TextWriter stdout = Console.Out, stderr = Console.Error;
            var caught = new StringWriter();
            Console.SetOut(caught);
            Console.SetError(caught);
            try { typeof(ESP8266FS).Assembly.EntryPoint.Invoke(null, new object[] { args }); }
            finally { Console.SetOut(stdout); Console.SetError(stderr); }
            return caught.ToString();
        }
    }
}
