/*
 * Checks how the dialog's view model reports an error for the board package and which change
 * events it raises. Also covers the name and folder checks in ValidationHelpers that the dialog's
 * bindings use. Each test builds its own view model, so no state is shared between them.
 */
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using Visual.Micro.ContentAPI.contributions.packages;
using Visual.Micro.WPFDialog;
using Xunit;

namespace Visual.Micro.WPFDialog.Tests
{
    /// <summary>
    /// The dialog's view model and the name/folder rules its bindings run (the WPF rule classes
    /// themselves cannot load under Mono; they return what ValidationHelpers returns).
    /// </summary>
    public class MainViewModelTests
    {
        [Fact]
        public void A_Missing_Board_Package_Is_An_Error_Until_One_Is_Chosen()
        {
            var vm = new MainViewModel();
            var changed = new List<string>();
            // Records every property whose errors change, so the test can show that choosing a
            // board raises ErrorsChanged exactly once, for SelectedPlatform only.
            vm.ErrorsChanged += (s, e) => changed.Add(e.PropertyName);

            // A new view model has no board package, so it starts out with an error.
            Assert.True(vm.HasErrors);
            Assert.Equal("Board Package is required.", vm.GetErrors("SelectedPlatform").Cast<string>().Single());

            var avr = new ContributedPlatform(null) { Name = "AVR Boards", version = "1.8.6" };
            // The key is the text shown in the list; the value is the platform object itself.
            vm.SelectedPlatform = new KeyValuePair<string, ContributedPlatform>("AVR Boards v(1.8.6) from [arduino]", avr);

            Assert.Equal(new[] { "SelectedPlatform" }, changed);
            Assert.False(vm.HasErrors);
            Assert.Empty(vm.GetErrors("SelectedPlatform"));
            // The choice is passed on, as the very same object, to the ArduinoPortableSolution the
            // view model holds.
            Assert.Same(avr, vm.ArduinoPortableSolution.SelectedPlatform.Value.Value);
        }

        [Fact]
        public void Names_Entered_In_The_View_Model_Are_Checked_By_The_Sketch_Name_Rules()
        {
            var vm = new MainViewModel();
            var raised = new List<string>();
            vm.PropertyChanged += (s, e) => raised.Add(e.PropertyName);

            vm.SolutionName = "Rover_2";
            Assert.Equal(new[] { "SolutionName" }, raised);
            // Null means the name passes; any failure returns a message instead.
            Assert.Null(ValidationHelpers.ValidateArduinoFileName(vm.SolutionName));

            vm.SolutionName = null;
            Assert.Equal("name is required.", ValidationHelpers.ValidateArduinoFileName(vm.SolutionName));
            Assert.Equal("name must not contain spaces.", ValidationHelpers.ValidateArduinoFileName("my rover"));
            Assert.Equal("name must not start with a number.", ValidationHelpers.ValidateArduinoFileName("2rover"));
            // 65 characters is one over the 64-character limit.
            Assert.Equal("name must not be longer than 64 characters.", ValidationHelpers.ValidateArduinoFileName(new string('a', 65)));
            Assert.Equal("name contains characters that are not allowed in a file name.", ValidationHelpers.ValidateArduinoFileName("a/b"));
        }

        [Fact]
        public void A_Folder_Location_Must_Exist_Or_Be_Left_Empty()
        {
            // An empty folder counts as valid, because the field may be left blank.
            Assert.Null(ValidationHelpers.ValidateFolderPath(""));
            Assert.Null(ValidationHelpers.ValidateFolderPath(System.IO.Path.GetTempPath()));
            Assert.StartsWith("This is not a valid location.", ValidationHelpers.ValidateFolderPath("/no/such/folder/here"));
        }
    }
}
