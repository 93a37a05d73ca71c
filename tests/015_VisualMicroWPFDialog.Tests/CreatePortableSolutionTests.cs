using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading.Tasks;
using Microsoft.Win32;
using Visual.Micro.Studio;
using Visual.Micro.Visual.Studio.Arduino;
using VisualStudio.StandIn;
using Xunit;

namespace Visual.Micro.WPFDialog.Tests
{
    /// <summary>
    /// Create as the dialog's OkButton_Click does it, in a started host: the entries of the view model
    /// and the check boxes go by reflection, as nine arguments, into CreatePortableSolution of the
    /// add-in the package made, which lays the portable solution out on disk and has the IDE add the
    /// sketch project and save the solution.
    /// </summary>
    public class CreatePortableSolutionTests
    {
        // Mono's registry writes a changed key out 3 s later, on a timer; timers still pending when the
        // test domain unloads can hang the unload, so it waits for them.
        static CreatePortableSolutionTests() => AppDomain.CurrentDomain.DomainUnload += (s, e) => System.Threading.Thread.Sleep(3500);

        [Fact]
        public void Create_Lays_Out_The_Portable_Solution_With_Its_First_Sketch()
        {
            // The options once the user has set the IDE folder (Debian's arduino) at the first start.
            using (var key = Registry.CurrentUser.CreateSubKey(@"Software\Visual Micro\Options\Locations"))
                key.SetValue("Arduino Application", "/usr/share/arduino");
            using (var key = Registry.CurrentUser.CreateSubKey(@"Software\Visual Micro\Options\User Interface"))
                key.SetValue("Has Run Once 3", "True");
            var host = new Host(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "VisualMicroStudio.vsct"));
            host.Load(typeof(Visual_Micro_StudioPackage));
            host.Idle(); // the shell's status queries while idle start the engine
            object addInApp = Helper.AddInApp;

            var parent = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "t015_" + Guid.NewGuid().ToString("N"))).FullName;
            var vm = new MainViewModel { SolutionName = "Rover", SolutionFolder = parent, SketchName = "Drive" };
            var progress = new List<string>();

            MethodInfo create = addInApp.GetType().GetMethod("CreatePortableSolution");
            // On a worker thread, as the dialog runs it; an error would stop it at a message box.
            var call = Task.Run(() => create.Invoke(addInApp, new object[] { vm.SolutionName, vm.SolutionFolder, vm.SketchName, true, true, true, vm.SelectedPlatform.GetValueOrDefault().Value, (Action<string>)progress.Add, null }));
            Assert.True(call.Wait(TimeSpan.FromSeconds(60)), "no result; last step: " + progress.LastOrDefault());

            Assert.Equal(true, call.Result);
            Assert.Equal("Completed!", progress.Last());
            string portable = Path.Combine(parent, "Rover", "arduino-portable");
            Assert.StartsWith("void setup()", File.ReadAllText(Path.Combine(portable, "sketchbook", "Drive", "Drive", "Drive.ino"))); // the WPFTemplates sketch shipped with the dialog
            Assert.True(Directory.Exists(Path.Combine(portable, "sketchbook", "libraries")));
            Assert.Contains(@"""arduino-portable\sketchbook\Drive\Drive\Drive.vcxproj""", File.ReadAllText(Path.Combine(parent, "Rover", "Rover.sln")));
            Assert.False(File.Exists(Path.Combine(portable, "sketchbook", "Drive", "Drive.sln")));
            host.Close();
        }
    }
}
