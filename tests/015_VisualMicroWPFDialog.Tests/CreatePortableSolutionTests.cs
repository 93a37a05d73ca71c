using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading.Tasks;
using EnvDTE;
using EnvDTE80;
using Visual.Micro.ContentAPI.contributions.packages;
using Visual.Micro.Studio;
using Visual.Micro.TorneZaAPI;
using Visual.Micro.Visual.Studio.Arduino;
using VisualStudio.StandIn;
using Xunit;

namespace Visual.Micro.WPFDialog.Tests
{
    /// <summary>
    /// Create as the dialog's OkButton_Click does it: the entries of the view model and the check
    /// boxes go by reflection, as nine arguments, into the add-in's CreatePortableSolution, which
    /// lays the portable solution out on disk and asks Visual Studio (here a recording stand-in of
    /// the solution) to add the sketch project and save the solution.
    /// </summary>
    public class CreatePortableSolutionTests
    {
        /// <summary>The solution as the add-in drives it through the DTE; Visual Studio's own writing of the .sln is only recorded.</summary>
        sealed class SolutionModel
        {
            public List<string> Calls { get; } = new List<string>();
            public List<string> ProjectFiles { get; } = new List<string>();
            public List<string> Items { get; } = new List<string>();
            public string FullName { get; set; } = "";
            public bool IsOpen => FullName != "" || ProjectFiles.Count > 0;
            public void SaveAs(string file) { Calls.Add("SaveAs " + file); FullName = file; }
            public void Create(string dir, string name) { Calls.Add("Create " + Path.Combine(dir, name)); FullName = Path.Combine(dir, name); ProjectFiles.Clear(); }
            public void Close(bool save) { Calls.Add("Close"); FullName = ""; ProjectFiles.Clear(); }
            public Projects Projects => Proxy.Of<Projects>(new ListModel<Project>(ProjectFiles.Select(f => Proxy.Of<Project>(new ProjectModel(this, f))).ToList()));
            public Project AddFromTemplate(string template, string dest, string name, bool exclusive)
            {
                ProjectFiles.Add(Path.Combine(dest, name + ".vcxproj"));
                return null;
            }
        }

        sealed class ListModel<T>
        {
            readonly List<T> items;
            public ListModel(List<T> items) { this.items = items; }
            public int Count => items.Count;
            public T Item(object index) => items[(int)index - 1];
        }

        sealed class ProjectModel
        {
            readonly SolutionModel solution;
            public ProjectModel(SolutionModel solution, string file) { this.solution = solution; FullName = file; }
            public string FullName { get; }
            public string Name => Path.GetFileNameWithoutExtension(FullName);
            public ProjectItems ProjectItems => Proxy.Of<ProjectItems>(this);
            public ProjectItem AddFromFile(string file) { solution.Items.Add(file); return Proxy.Of<ProjectItem>(new ItemModel()); }
            public void Save(string file) { }
        }

        sealed class ItemModel
        {
            public bool get_IsOpen(string view) => true;
            public Document Document => Proxy.Of<Document>(this);
            public void Activate() { }
        }

        sealed class DteModel
        {
            readonly SolutionModel solution;
            public DteModel(SolutionModel solution) { this.solution = solution; }
            public string Version => "17.0";
            public Events Events => Proxy.Of<Events2>(null);
            public Solution Solution => Proxy.Of<Solution>(solution);
        }

        [Fact]
        public void Create_Lays_Out_The_Portable_Solution_With_Its_First_Sketch()
        {
            Shell.Start();
            var solution = new SolutionModel();
            var dte = Proxy.Of<DTE2>(new DteModel(solution), typeof(DTE));
            Helper.VSPackage = new Visual_Micro_StudioPackage();
            object addInApp = new AddInApp((DTE)dte, null);

            new PApplet(null);
            SketchBase.BuilderIdeLocation = "/usr/share/arduino"; // the IDE of this machine (Debian arduino)
            SketchBase.ReInitMCUPlatform();
            Assert.NotNull(SketchBase.CurrentMCUApplication);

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
            string ino = Path.Combine(portable, "sketchbook", "Drive", "Drive", "Drive.ino");
            Assert.StartsWith("void setup()", File.ReadAllText(ino)); // the WPFTemplates sketch shipped with the dialog
            Assert.True(Directory.Exists(Path.Combine(portable, "sketchbook", "libraries")));
            Assert.Contains(ino, solution.Items);
            Assert.Contains("SaveAs " + Path.Combine(parent, "Rover", "Rover.sln"), solution.Calls);
            Assert.False(File.Exists(Path.Combine(portable, "sketchbook", "Drive", "Drive.sln")));
        }
    }
}
