/*
 * Drives a Visual Studio tool-window form that collects a solution name, parent folder, optional
 * first sketch and board platform, then creates a portable Arduino solution. The constructor makes
 * sure the MCU platform and its contributions index are loaded and fills the board combo box from
 * every package's platforms. On Loaded, the form is reset and validation is rerun. Checkbox
 * handlers show or hide the fields they govern and recompute whether OK may be shown. OK calls a
 * CreatePortableSolution method found by reflection on the injected add-in object, on a worker
 * thread, with a progress callback. On success it closes the hosting frame.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Runtime.Remoting.Messaging;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Data;
using System.Windows.Interop;
using System.Windows.Media;
using System.Windows.Threading;
using Visual.Micro.ContentAPI.contributions.packages;
using Visual.Micro.TorneZaAPI;
using Microsoft.VisualStudio.Shell.Interop;
using Microsoft.WindowsAPICodePack.Dialogs;
using Application = System.Windows.Application;
namespace Visual.Micro.WPFDialog
{
    /// <summary>
    /// Interaction logic for NewArduinoSolution.xaml
    /// </summary>
    public partial class NewArduinoSolution : System.Windows.Controls.UserControl
    {
        /// <summary>
        /// Keyed by a display string built in the constructor and bound as the combo box
        /// ItemsSource, so each item is a key/platform pair.
        /// </summary>
        private Dictionary<string, Visual.Micro.ContentAPI.contributions.packages.ContributedPlatform> boardPlatforms;
        private List<Visual.Micro.ContentAPI.contributions.packages.ContributedPackage> boardPackages;
        /// <summary>
        /// True while a creation request runs; ValidateAllErrors checks it to keep OK hidden even
        /// when the form is valid.
        /// </summary>
        private bool Processing;
        public object Helper_VSPackage { get; set; }
        public object AppDTE { get; set; }
        public object addInApp { get; set; }

        // The Window Frame is used to close the Tool Window.
        public IVsWindowFrame _frame { get; set; }
        public NewArduinoSolution(MainViewModel viewModel)
        {
            // Turns WPF data-binding trace output up to full verbosity for the whole process, not
            // only for this control.
            PresentationTraceSources.DataBindingSource.Switch.Level = SourceLevels.All;

            
            this.DataContext = viewModel;
            VsThemeHelper.ApplyThemeResources(this, true);
            InitializeComponent();
            this.Loaded += OnWindowLoaded;
            this.IsVisibleChanged += NewArduinoSolution_IsVisibleChanged;

            // When no MCU application is current, the platform is reinitialised once and read
            // again; any failure is rethrown with the inner exception's text, so the tool window
            // cannot be built without it.
            MCUApplication MCUApp = SketchBase.CurrentMCUApplication;
            ContributionsIndexer MCUAppindexer;
            if (MCUApp == null)
            {
                try
                {
                    SketchBase.ReInitMCUPlatform();
                }
                catch (Exception ex)
                {
                    Exception realException = ex.InnerException ?? ex;
                    throw new Exception(String.Format("Could not ReInit MCU Platform:{0}", realException));
                }
                MCUApp = SketchBase.CurrentMCUApplication;
            }
            MCUAppindexer = MCUApp.indexer;
            
            // The indexer is loaded lazily by LoadAppIfNotLoaded; the code after this block
            // depends on it being set.
            if (MCUAppindexer == null)
            {
                try
                {
                    MCUApp.LoadAppIfNotLoaded();
                }
                catch (Exception ex)
                {
                    Exception realException = ex.InnerException ?? ex;
                    throw new Exception(String.Format("Could not Load MCUApp Indexer: {0}", realException));
                }
                MCUAppindexer = MCUApp.indexer;
            }

            List<string> problems = new List<string>();

            // The index is parsed before getIndex is read, so the packages listed below reflect
            // this parse.
            MCUAppindexer.parseIndex(problems);
            boardPackages =  MCUAppindexer.getIndex().packages;

            boardPlatforms = new Dictionary<string, ContributedPlatform>();

            foreach (ContributedPackage package in MCUAppindexer.getIndex().packages)
            {
                string key;
                foreach (ContributedPlatform platform in package.Platforms)
                {
                    // For example, platform "AVR Boards" version 1.8.6 in package "arduino" gives
                    // "AVR Boards v(1.8.6) from [arduino]". When two platforms produce the same
                    // key, the first one met is kept and later ones are skipped.
                    key = platform.Name + " v(" + platform.version + ") from [" + package.Name + "]";
                    if(!boardPlatforms.ContainsKey(key))
                    {
                        boardPlatforms.Add(key, platform);
                    }
                }
            }
            LoadBoardPackages(boardPlatforms);

        }

        private void OnWindowLoaded(object sender, RoutedEventArgs e)
        {
            // Each load swaps in a fresh MainViewModel, so the view model given to the constructor
            // serves only until the control is first loaded; OkButton_Click reads the values from
            // this new one.
            this.DataContext = new MainViewModel();

            SolutionNameTextBox.Text = "";
            SolutionFolderTextBox.Text = "";
            SketchNameTextBox.Text = "";
            BoardPackageComboBox.SelectedValue = null;

            // Restores the default checkbox states; calling the click handlers with these boxes as
            // senders afterwards makes the dependent fields' visibility match them.
            AddSketchProject.IsChecked = true;
            AddSketchProjectToSolution.IsChecked = true;
            IncludeCurrentCore.IsChecked = false;

            BoardPackageInstallOwnCore.Visibility = Visibility.Collapsed;

            CancelButton.Visibility = Visibility.Visible;

            HideProgress();

            Core_CheckBox_Click(IncludeCurrentCore, null);
            AddSketch_Checkbox_Click(AddSketchProject, null);

            // Deferred to Loaded priority so that the bindings are re-established against the new
            // DataContext before they are revalidated. For each field, ClearInvalid drops stale
            // errors and UpdateSource pushes the current text, which runs the binding's validation
            // rules again.
            Dispatcher.BeginInvoke(
            DispatcherPriority.Loaded,
            new Action(() =>
            {
                BindingExpression expression = SolutionNameTextBox.GetBindingExpression(TextBox.TextProperty);
                Validation.ClearInvalid(expression);
                if (expression != null)
                {
                    expression.UpdateSource();
                }

                BindingExpression expression1 = SolutionFolderTextBox.GetBindingExpression(TextBox.TextProperty);
                Validation.ClearInvalid(expression1);
                if (expression1 != null)
                {
                    expression1.UpdateSource();
                }

                BindingExpression expression2 = SketchNameTextBox.GetBindingExpression(TextBox.TextProperty);
                Validation.ClearInvalid(expression2);
                if (expression2 != null)
                {
                    expression2.UpdateSource();
                }

                BindingExpression expression3 = BoardPackageComboBox.GetBindingExpression(Selector.SelectedItemProperty);
                Validation.ClearInvalid(expression3);
                if (expression3 != null)
                {
                    expression3.UpdateSource();
                }

                // Hidden rather than Collapsed, so the button keeps its place in the layout while
                // the form has errors.
                OKButton.Visibility = HasValidationErrors(RootPanel) ? Visibility.Hidden : Visibility.Visible;

                // Resets the busy flag in case the control is loaded again after an earlier run.
                Processing = false;
            }));
        }
        public void SetWindowFrame(IVsWindowFrame frame)
        {
            _frame = frame;
        }

        private void ShowProgress(string message)
        {
            // Invoke marshals onto the UI thread, which lets the worker thread in OkButton_Click
            // report progress through UpdateProgress.
            this.Dispatcher.Invoke(() =>
            {
                StatusMessage.Text = message;
                StatusProgress.Visibility = Visibility.Visible;
                StatusMessage.Visibility = Visibility.Visible;
            });
        }

        /// <summary>
        /// Unlike ShowProgress, this touches the controls directly and therefore must run on the UI
        /// thread.
        /// </summary>
        private void HideProgress()
        {
            StatusMessage.Text = "";
            StatusProgress.Visibility = Visibility.Hidden;
            StatusMessage.Visibility = Visibility.Hidden;
        }
        private async void OkButton_Click(object sender, RoutedEventArgs e)
        {
            // Both buttons go away first and Processing blocks ValidateAllErrors from bringing OK
            // back, so the request cannot be sent twice while it runs.
            Processing = true;

            this.OKButton.Visibility = Visibility.Collapsed;
            this.CancelButton.Visibility = Visibility.Collapsed;
            ShowProgress("Evaluating...");
            MainViewModel viewModel = (MainViewModel)this.DataContext;

            // Collect the entries needed to create the solution and project
            string EnteredSolutionName = viewModel.SolutionName;
            string EnteredSolutionFolder = viewModel.SolutionFolder;
            string EnteredSketchName = viewModel.SketchName;
            // All inputs are copied to locals on the UI thread, because the worker lambda below
            // must not read controls or the view model itself.
            bool IncludeSketchInSolution = AddSketchProjectToSolution.IsChecked.GetValueOrDefault();
            bool CreateFirstSketchProject = AddSketchProject.IsChecked.GetValueOrDefault();
            bool InstallCoreLater = IncludeCurrentCore.IsChecked.GetValueOrDefault();
            ContributedPlatform SelectedPlatform = viewModel.SelectedPlatform.GetValueOrDefault().Value;
            // Looked up by name on whatever object InjectAddInApp supplied. If no app was injected
            // or it has no such method, this is null and the call below is skipped, which leaves
            // wasSuccessful false.
            MethodInfo method_CreatePortableSln = addInApp?.GetType().GetMethod("CreatePortableSolution");

            bool wasSuccessful = false;
            bool failed = false;
            // The host window's handle is wrapped and passed along so that messages raised during
            // creation can be owned by it; without a parent window, null is passed and the user is
            // warned.
            var parentWindow = Window.GetWindow(this);
            Win32WindowWrapper wrapper = null;
            if (parentWindow != null)
            {
                var hwndSource = new WindowInteropHelper(parentWindow).Handle;
                wrapper = new Win32WindowWrapper(hwndSource);
            }
            else
            {
                ShowProgress("Cannot Find Parent Window so Messages may appear in the background");
            }

            // The creation call runs on a thread-pool thread so the UI stays responsive; the
            // locals wasSuccessful and failed are set there and read only after the await resumes
            // on the UI thread.
            await Task.Run(() =>
            {
                try
                {                     
                     // Arguments are passed by position: solution name, folder, sketch name, the
                     // three checkbox flags, the chosen platform, the progress callback and the
                     // owner window wrapper, so their order must match the callee's parameter
                     // list.
                     object result = method_CreatePortableSln?.Invoke(addInApp, new object[] {  EnteredSolutionName,   EnteredSolutionFolder, EnteredSketchName, IncludeSketchInSolution, CreateFirstSketchProject, InstallCoreLater, SelectedPlatform , (Action<string>)UpdateProgress   , wrapper });
                     // Success is recognised only when the callee returns a boxed true; any other
                     // return value, including null, leaves the form open.
                     if (result is bool && (bool)result)
                    {
                        wasSuccessful = true;
                    }
                }
                catch (Exception ex)
                {
                    failed = true;
                    // Reflection wraps the callee's exception; its own message is shown.
                    ShowProgress("Error: " + (ex.InnerException ?? ex).Message);
                }
            });
            Processing = false;

            // An error message stays in view when the buttons come back; only the progress bar goes.
            if (failed)
            {
                StatusProgress.Visibility = Visibility.Hidden;
            }
            else
            {
                HideProgress();
            }
            // Only a successful creation closes the tool window; otherwise both buttons return so
            // the user can correct the input and try again.
            if (wasSuccessful)
            {
                CloseWindow();
            }
            else
            {
                this.OKButton.Visibility = Visibility.Visible;
                this.CancelButton.Visibility = Visibility.Visible;
            }

        }
        private void CancelButton_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // Any exception while closing is swallowed, so Cancel never faults the dialog.
                CloseWindow();
            }
            catch { }
        }
        public void LoadBoardPackages(Dictionary<string, Visual.Micro.ContentAPI.contributions.packages.ContributedPlatform> platforms)
        {
            BoardPackageComboBox.ItemsSource = platforms;
        }
        public void OnToolWindowClosing()
        {
            CloseWindow();
        }
        /// <summary>
        ///   Closes the Window frame that hosts this component.
        /// </summary>
        private void CloseWindow()
        {
            // Run blocks the caller until the async body finishes, and the switch to the main
            // thread is needed because CloseFrame is a shell call. When no frame has been set,
            // nothing happens.
            Microsoft.VisualStudio.Shell.ThreadHelper.JoinableTaskFactory.Run(async () =>
            {
                await Microsoft.VisualStudio.Shell.ThreadHelper.JoinableTaskFactory.SwitchToMainThreadAsync();

                _frame?.CloseFrame((uint)__FRAMECLOSE.FRAMECLOSE_NoSave);
            });
        }
        public void InjectAddInApp(object app)
        {
            addInApp = app;
        }

        private void BrowseSolutionDialog(object sender, RoutedEventArgs e)
        {
            SolutionFolderTextBox.Focus();
            SolutionFolderTextBox.Text = Button_ShowFolderDialog(sender, e);
        }
        private void BrowseSketchDialog(object sender, RoutedEventArgs e)
        {
            SketchNameTextBox.Focus();
            SketchNameTextBox.Text = Button_ShowFolderDialog(sender, e);
        }
        /// <summary>
        /// Returns the chosen folder, or an empty string on cancel, so cancelling a browse clears
        /// the target text box.
        /// </summary>
        private string Button_ShowFolderDialog(object sender, RoutedEventArgs e)
        {

            CommonOpenFileDialog dialog = new CommonOpenFileDialog();
            dialog.IsFolderPicker = true;
            dialog.Title = "Select a folder";
            dialog.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.Personal);
            if (dialog.ShowDialog() == CommonFileDialogResult.Ok)
            {
                return dialog.FileName;
            }
            return "";
        }
        /// <summary>
        /// Processes all pending dispatcher operations down to background priority.
        /// </summary>
        public static void DoEvents()
        {
            // Pushes a nested message loop that ends when a Background-priority operation runs, so
            // every queued operation of higher priority is processed first.
            DispatcherFrame df = new DispatcherFrame();
            Dispatcher.CurrentDispatcher.BeginInvoke(DispatcherPriority.Background,
                new DispatcherOperationCallback(delegate (object parameter)
                {
                    df.Continue = false;
                    return null;
                }), null);
            Dispatcher.PushFrame(df);
        }
        /// <summary>
        /// A checked box means the core is installed later, so the board list, its label and its
        /// errors are hidden. Unchecking shows them again and revalidates the current selection,
        /// since an empty selection may have been hidden while invalid.
        /// </summary>
        private void Core_CheckBox_Click(object sender, RoutedEventArgs e)
        {
            if (sender is CheckBox checkBox)
            {
                if (checkBox.IsChecked.GetValueOrDefault())
                {
                    BoardPackageComboBox.IsEnabled = false;
                    BoardPackageComboBox.Visibility = Visibility.Collapsed;
                    BoardComboBoxLabel.Visibility = Visibility.Hidden;
                    BoardPackageComboBoxErrors.Visibility = Visibility.Collapsed;
                    BoardPackageInstallOwnCore.Visibility = Visibility.Visible;
                }
                else
                {
                    BoardPackageComboBox.IsEnabled = true;
                    BoardPackageComboBox.Visibility = Visibility.Visible;
                    BoardComboBoxLabel.Visibility = Visibility.Visible;
                    BoardPackageComboBoxErrors.Visibility = Visibility.Visible;
                    BoardPackageInstallOwnCore.Visibility = Visibility.Collapsed;

                    BindingExpression expression3 = BoardPackageComboBox.GetBindingExpression(Selector.SelectedItemProperty);
                    Validation.ClearInvalid(expression3);
                    if (expression3 != null)
                    {
                        expression3.UpdateSource();
                    }

                }
                // Recomputes OK visibility only when the sender is a CheckBox; the sketch handler
                // below does so for any sender.
                ValidateAllErrors(sender, e);
            }
        }
        /// <summary>
        /// Shows the sketch name field and the add-to-solution option only when a first sketch
        /// project is wanted, revalidating the name whenever it becomes visible.
        /// </summary>
        private void AddSketch_Checkbox_Click(object sender, RoutedEventArgs e)
        {
            if (sender is CheckBox checkBox)
            {
                if (checkBox.IsChecked.GetValueOrDefault())
                {
                    SketchNameTextBox.IsEnabled = true;
                    SketchNameTextBox.Visibility = Visibility.Visible;
                    AddSketchProjectToSolution.IsEnabled = true;
                    AddSketchProjectToSolution.Visibility = Visibility.Visible;
                    SketchNameLabel.Visibility = Visibility.Visible;
                    SketchNameTextBoxErrors.Visibility = Visibility.Visible;

                    BindingExpression expression2 = SketchNameTextBox.GetBindingExpression(TextBox.TextProperty);
                    Validation.ClearInvalid(expression2);
                    if (expression2 != null)
                    {
                        expression2.UpdateSource();
                    }
                }
                else
                {
                    SketchNameTextBox.IsEnabled = false;
                    SketchNameTextBox.Visibility = Visibility.Collapsed;
                    AddSketchProjectToSolution.IsEnabled = false;
                    AddSketchProjectToSolution.Visibility = Visibility.Collapsed;
                    SketchNameLabel.Visibility = Visibility.Hidden;
                    SketchNameTextBoxErrors.Visibility = Visibility.Collapsed;

                }
            }
            ValidateAllErrors(sender, e);
        }
        /// <summary>
        /// Walks the visual tree depth first and stops at the first element whose
        /// Validation.HasError is set. As a side effect, it clears errors on fields the current
        /// checkbox states make irrelevant before descending into them, so a hidden sketch name or
        /// board selection cannot keep OK hidden.
        /// </summary>
        private bool HasValidationErrors(DependencyObject parent)
        {
            if (Validation.GetHasError(parent))
            {
                return true;
            }

            for (int i = 0; i < VisualTreeHelper.GetChildrenCount(parent); i++)
            {
                DependencyObject child = VisualTreeHelper.GetChild(parent, i);

                // Exclude SketchNameTextBox from validation if CreateFirstSketchProject is false
                if (child is FrameworkElement element)
                {
                    if (element.Name == "SketchNameTextBox" && AddSketchProject.IsChecked == false)
                    {
                        var binding = SketchNameTextBox.GetBindingExpression(TextBox.TextProperty);
                        if (binding != null)
                        {
                            Validation.ClearInvalid(binding);
                        }
                    }

                    if (element.Name == "BoardPackageComboBox" && IncludeCurrentCore.IsChecked == true)
                    {
                        var binding = BoardPackageComboBox.GetBindingExpression(Selector.SelectedItemProperty);
                        if (binding != null)
                        {
                            Validation.ClearInvalid(binding);
                        }
                    }
                }
                if (HasValidationErrors(child))
                {
                    return true;
                }
            }
            return false;
        }
        private void ValidateAllErrors(object sender, RoutedEventArgs evt)
        {
            // While a creation request runs, OK stays hidden whatever the validation state.
            if (Processing)
            {
                OKButton.Visibility = Visibility.Hidden;
                return;
            }
            OKButton.Visibility = HasValidationErrors(RootPanel) ? Visibility.Hidden : Visibility.Visible;
        }
        /// <summary>
        /// Returns a message explaining why the entered name cannot be used, or null when no
        /// conflicting solution is found. It reads the view model, not the text boxes.
        /// </summary>
        public string DoesProjectAlreadyExist()
        {
            MainViewModel viewModel = (MainViewModel)this.DataContext;
            string EnteredSolutionName = viewModel.SolutionName;
            string EnteredSolutionFolder = viewModel.SolutionFolder;
            string EnteredSketchName = viewModel.SketchName;
            // For folder C:\Work and name Blink, this checks C:\Work\Blink,
            // C:\Work\Blink\arduino-portable and C:\Work\Blink\Blink.sln; all three must exist for
            // the first message.
            DirectoryInfo SolutionDir = new DirectoryInfo(EnteredSolutionFolder + "\\" + EnteredSolutionName);
            DirectoryInfo SolutionArduinoDir = new DirectoryInfo(SolutionDir + "\\arduino-portable");
            FileInfo SolutionSoln = new FileInfo(String.Format("{0}\\{1}.sln", SolutionDir, EnteredSolutionName));
            if ((SolutionDir.Exists) && (SolutionArduinoDir.Exists) && (SolutionSoln.Exists))
            {
                return "Please specify a different name or parent folder." + Environment.NewLine + "A Portable Solution with this name already exists." + Environment.NewLine + "Use File > Open Solution to open the existing project.";
            }
            // A folder without arduino-portable is treated as a non-portable project when it holds
            // a matching .pde (or, failing that, .ino) sketch, a .vcxproj and the .sln together.
            if (SolutionDir.Exists && !SolutionArduinoDir.Exists)
            {
                FileInfo PDE = new FileInfo(SolutionDir.FullName + "\\" + SolutionDir.Name + ".pde");
                if (!PDE.Exists)
                {
                    PDE = new FileInfo(SolutionDir.FullName + "\\" + SolutionDir.Name + ".ino");
                }
                FileInfo VCXProj = new FileInfo(SolutionDir.FullName + "\\" + SolutionDir.Name + ((".vcxproj")));
                if (PDE.Exists && VCXProj.Exists && SolutionSoln.Exists)
                {
                    return "Please try again with a different name, as the Solution already exists in the same folder as the project, which Is incompatible with Portable Projects.";
                }
            }
            return null;
        }
        /// <summary>
        /// Both handlers update both bindings, so the solution name and folder are always validated
        /// together whichever one changed.
        /// </summary>
        private void SolutionFolderTextBox_TextChanged(object sender, TextChangedEventArgs e)
        {
            SolutionFolderTextBox.GetBindingExpression(TextBox.TextProperty)?.UpdateSource();
            SolutionNameTextBox.GetBindingExpression(TextBox.TextProperty)?.UpdateSource();
        }
        private void SolutionNameTextBox_TextChanged(object sender, TextChangedEventArgs e)
        {
            SolutionNameTextBox.GetBindingExpression(TextBox.TextProperty)?.UpdateSource();
            SolutionFolderTextBox.GetBindingExpression(TextBox.TextProperty)?.UpdateSource();
        }
        /// <summary>
        /// Passed as the Action&lt;string&gt; progress callback to CreatePortableSolution, which
        /// calls it from the worker thread.
        /// </summary>
        private void UpdateProgress(string message)
        {
            ShowProgress(message);
        }
        private void NewArduinoSolution_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
        }
    }
}
