/*
 * Hosts the Arduino add-in inside Visual Studio as an async package. InitializeAsync gathers the
 * shell services, registers the dropdown combo commands and hooks solution and shutdown events.
 * The static Helper engine is not started until an Arduino project (.ino or .pde) is found, or
 * until a command of this package is executed or queried. IOleCommandTarget.Exec and QueryStatus
 * turn each shell command into a Helper method name and pass it to hp. The remaining members give
 * the engine status-bar output, tool-window creation, theme colours, cached toolbar lookups and
 * debugger launch.
 */
namespace Visual.Micro.Studio
{
    using EnvDTE;
    using EnvDTE80;
    using global::Visual.Micro.DebugHelpers;
    using global::Visual.Micro.TorneZaAPI;
    using global::Visual.Micro.Studio.EventListeners;
    using global::Visual.Micro.Studio.ToolWindows;
    using global::Visual.Micro.UIDebug;
    using global::Visual.Micro.Utils;
    using global::Visual.Micro.VSInterfaces;
    using global::Visual.Micro.Visual.Studio.Arduino;
    using global::Visual.Micro.Settings.Abstractions;
    using global::Visual.Micro.Settings.VS;
    using global::Visual.Micro.WPFDialog;
    using Microsoft;
    using Microsoft.VisualStudio;
    using Microsoft.VisualStudio.CommandBars;
    using Microsoft.VisualStudio.OLE.Interop;
    using Microsoft.VisualStudio.PlatformUI;
    using Microsoft.VisualStudio.Shell;
    using Microsoft.VisualStudio.Shell.Interop;
    using Microsoft.VisualStudio.Utilities;
    using Microsoft.Win32;
    using System;
    using System.ComponentModel.Design;
    using System.Diagnostics;
    using System.Drawing;
    using System.IO;
    using System.Runtime.InteropServices;
    using System.Threading;
    using System.Threading.Tasks;
    using System.Windows.Forms;
    using Task = System.Threading.Tasks.Task;

    // The package loads in the background whenever any of the listed UI contexts becomes active.
    // Its guid is the same one used for the per-user "Installed" registry key in InitializeAsync.
    [Guid("c2b94433-1774-4242-8062-987a4484f1ed")]
    [PackageRegistration(UseManagedResourcesOnly = true, AllowsBackgroundLoading = true)]
    [ProvideMenuResource("Menus.ctmenu", 1)] // Loads the vsct that defines commands our add-in currently supports (see .vsct file)
    [ProvideOptionPage(typeof(AddInToolsOptions), "Visual Micro", "General", 0, 0, true)]
    [ProvideToolWindow(typeof(NewArduinoToolWindow))]
    [ProvideAutoLoad("{ADFC4E64-0397-11D1-9F4E-00A0C911004F}", PackageAutoLoadFlags.BackgroundLoad)]
    [ProvideAutoLoad("{93694FA0-0397-11D1-9F4E-00A0C911004F}", PackageAutoLoadFlags.BackgroundLoad)]
    [ProvideAutoLoad("{ADFC4E66-0397-11D1-9F4E-00A0C911004F}", PackageAutoLoadFlags.BackgroundLoad)]
    [ProvideAutoLoad("{ADFC4E60-0397-11D1-9F4E-00A0C911004F}", PackageAutoLoadFlags.BackgroundLoad)]
    [ProvideAutoLoad("{D2567162-F94F-4091-8798-A096E61B8B50}", PackageAutoLoadFlags.BackgroundLoad)]
    [ProvideAutoLoad("{03BDEAC4-7186-458B-A2B0-941605D9917F}", PackageAutoLoadFlags.BackgroundLoad)]
    [ProvideAutoLoad("{4646B819-1AE0-4E79-97F4-8A8176FDD664}", PackageAutoLoadFlags.BackgroundLoad)]
    [ProvideAutoLoad("{6FB82950-B2F8-4F94-9417-506703704DB2}", PackageAutoLoadFlags.BackgroundLoad)]
    [ProvideAutoLoad("{E80EF1CB-6D64-4609-8FAA-FEACFD3BC89F}", PackageAutoLoadFlags.BackgroundLoad)]
    [InstalledProductRegistration("Arduino IDE for Visual Studio by Visual Micro", "Visual Micro is an Arduino Compatible IDE for Visual Studio 2017-2019. For more information and forum please visit www.vendor.example.", "19.0")]
    public sealed class Visual_Micro_StudioPackage : AsyncPackage, IOleCommandTarget, IVMPropertyEvaluationVS
    {
        // Both codes are cast to int because Exec and QueryStatus return them as plain HRESULT
        // ints.
        private const int OLECMDERR_E_NOTSUPPORTED = (int)Microsoft.VisualStudio.OLE.Interop.Constants.OLECMDERR_E_NOTSUPPORTED;
        private const int OLECMDERR_E_UNKNOWNGROUP = (int)Microsoft.VisualStudio.OLE.Interop.Constants.OLECMDERR_E_UNKNOWNGROUP;

        // Kept in a field so the OnBeginShutdown subscription stays attached to the same events
        // object.
        private DTEEvents _EventsObj;
        // Static, so it is shared by every package instance. CreateToolWindow2 uses it as the next
        // tool-window instance id and raises it only after a window is created.
        public static uint CountOfToolWindows = 0;
        private DTE2 _applicationObject;
        private IVsUIShell5 _uiShell;
        private IVsProfferCommands4 _profferCommands;
        // Set by LaunchLocalDebugger from the launcher helper after each launch preparation, so it
        // holds the settings of the most recent launch.
        public static DebugHelpers.MILauncherProperties MILauncherProperties = null;
        public static string MILaunchProps = "";

        // Filled by GetVSWin32Colors at startup and again on every theme change. They stay at
        // default (empty) colours until then, or if the shell interface was not obtained.
        public Color ThemeColorBarBackground,
            ThemeColorText,
            ThemeColorToolWindowForeground,
            ThemeColorToolWindowBackground,
            ThemeColorTabBackground,
            ThemeColorTabForeground,
            ThemeColorTabSelectedBackground,
            ThemeColorTabSelectedForeground,
            ThemeColorCommandBarComboBoxBackground,
            ThemeColorCommandBarComboBoxText,
            ThemeColorTextBackground,
            ThemeColorButtonHighLight,
            ThemeColorWindowBackground,
            ThemeColorBorder,
            ThemeColorDebugChangedText;

        public IVsUIShell5 VSUIShell { get => _uiShell; }

        // Returns the window handle that the shell uses as the owner of dialogs. It returns
        // IntPtr.Zero if _uiShell does not also implement IVsUIShell, or if the call throws.
        public IntPtr GetShellMainWindowHandle()
        {
            IntPtr hwndOwner = IntPtr.Zero;
            ThreadHelper.JoinableTaskFactory.Run(async delegate
            {
                await ThreadHelper.JoinableTaskFactory.SwitchToMainThreadAsync();
                try
                {
                    // _uiShell is held as IVsUIShell5, so the same COM object is tested for
                    // IVsUIShell, which provides GetDialogOwnerHwnd.
                    if (_uiShell is IVsUIShell top)
                    {
                        top?.GetDialogOwnerHwnd(out hwndOwner);
                    }
                }
                catch { }
            });

            return hwndOwner;
        }

        private SolutionEventsListener _listener;
        private OleMenuCommandService mcs;
        private AddInToolsOptions appSettings;
        // Guards OnStartupComplete so that the engine is loaded and the theme handler is attached
        // only once.
        private bool startUpIdDone = false;
        private MicroPlatformExplorer UserControlPlatFormExplorer;
        // Copied into instance fields. The ports and project toolbar getters look up their bars
        // with these values rather than with PkgCmdIDList directly.
        private uint IDM_BAR_SERIAL = PkgCmdIDList.IDM_BAR_SERIAL;
        private uint IDM_BAR_LIBRARY = PkgCmdIDList.IDM_BAR_LIBRARY;
        public static string _lastStatusBarMessage = "";
        private static bool _lastStatusBarHighLight = false;
        // Records Helper.AddInApp.DebugToolEnabled at the moment loadVm connects the engine.
        internal static bool _inv = false;
        // Static engine instance. It is created once by loadVm, and while it is null Exec refuses
        // commands and QueryStatus skips the engine query.
        internal static Helper hp = null;

        public Visual_Micro_StudioPackage()
        {
        }

        // Sets the bar's Visible property to the given value, so passing true shows the bar and
        // false hides it.
        public void CommandBarHide(CommandBar cmdBar, bool visible)
        {
            cmdBar.Visible = visible;
        }

        #region File Details

        // The DTE automation object stored by InitializeAsync. It is null until that method has
        // run.
        public DTE2 dte => _applicationObject;
        public DTE2 dte2 => dte;

        #endregion File Details

        #region custom edits

        // True while a progress bar started by SetStatusInProgress is showing. It lets a later
        // "off" call with no totals be skipped.
        private bool StatusProgressState;

        private CommandBar _VMicroToolBarvMicro;
        private CommandBar _VMicroToolBarBoards;
        private CommandBar _VMicroToolBarBoardOptions;
        private CommandBar _VMicroToolBarProgrammers;
        private CommandBar _VMicroToolBarBoardDebugOptions;
        private CommandBar _VMicroToolBarPorts;
        private CommandBar _VMicroToolBarProject;

        #endregion custom edits

        #region Theme colours

        // Reads the current theme colours on the UI thread. It does nothing until _uiShell is
        // known, which makes it safe to call from the ThemeChanged handler.
        private void GetVSWin32Colors()
        {
            ThreadHelper.JoinableTaskFactory.Run(async delegate
            {
                await ThreadHelper.JoinableTaskFactory.SwitchToMainThreadAsync();
                if (_uiShell != null)
                {
                    ThemeColorToolWindowBackground = VSColorTheme.GetThemedColor(EnvironmentColors.ToolWindowBackgroundColorKey);
                    ThemeColorToolWindowForeground = VSColorTheme.GetThemedColor(EnvironmentColors.ToolWindowTextColorKey);

                    // The text background and text colours use the same keys as the tool-window
                    // background and foreground, so both pairs always match.
                    ThemeColorTextBackground = VSColorTheme.GetThemedColor(EnvironmentColors.ToolWindowBackgroundColorKey);
                    ThemeColorText = VSColorTheme.GetThemedColor(EnvironmentColors.ToolWindowTextColorKey);
                    ThemeColorButtonHighLight = VSColorTheme.GetThemedColor(EnvironmentColors.ToolWindowButtonHoverActiveColorKey);

                    ThemeColorBarBackground = VSColorTheme.GetThemedColor(EnvironmentColors.CommandBarGradientBeginColorKey);
                    ThemeColorDebugChangedText = VSColorTheme.GetThemedColor(EnvironmentColors.DebuggerDataTipActiveTextColorKey);

                    ThemeColorTabBackground = VSColorTheme.GetThemedColor(EnvironmentColors.CommandBarGradientMiddleColorKey);
                    ThemeColorTabForeground = VSColorTheme.GetThemedColor(EnvironmentColors.ToolWindowTabTextColorKey);
                    ThemeColorTabSelectedBackground = VSColorTheme.GetThemedColor(EnvironmentColors.ToolWindowTabSelectedTabColorKey);
                    ThemeColorTabSelectedForeground = VSColorTheme.GetThemedColor(EnvironmentColors.ToolWindowTabSelectedTextColorKey);

                    ThemeColorCommandBarComboBoxBackground = VSColorTheme.GetThemedColor(EnvironmentColors.ComboBoxBackgroundColorKey);
                    ThemeColorCommandBarComboBoxText = VSColorTheme.GetThemedColor(EnvironmentColors.ComboBoxTextColorKey);
                }
            });
        }

        #endregion Theme colours

        /// <summary>
        /// Give the opportunity to Visual Micro to open a new Solution
        /// </summary>
        public object IDEOpenSolutionAndAddToRecentList(string fn)
        {
            // Blocks the caller until the shell has been asked to open fn on the UI thread. The
            // result is always null, whatever the outcome.
            ThreadHelper.JoinableTaskFactory.Run(async delegate
            {
                await ThreadHelper.JoinableTaskFactory.SwitchToMainThreadAsync();

                IVsSolution2 _coreSolution = (IVsSolution2)ServiceProvider.GlobalProvider.GetService(typeof(SVsSolution));

                _coreSolution?.OpenSolutionFile(1, fn);
            });
            return null;
        }

        // Same as the two-argument overload with an empty launch reason.
        public void LaunchLocalDebugger(MCUPreferencesMap lBuildSettings)
        {
            LaunchLocalDebugger(lBuildSettings, "");
        }

        // Stores the launch reason and the debug port in the board settings, prepares the launch
        // through DebugLauncherHelper, rewrites the project's .user file to select the add-in's
        // debugger, and starts the debugger. Any exception ends the attempt silently.
        public void LaunchLocalDebugger(MCUPreferencesMap lBuildSettings, string sCommandName)
        {
            try
            {
                lBuildSettings.put("vm.debug.launch.reason", sCommandName);
                // Takes the project's local debug port when it is set and falls back to the upload
                // port otherwise. For example, an empty debug port and a serial.port of COM3 make
                // serial.debug.port COM3.
                string sPort = lBuildSettings.get("vm.project.debug_local_port");

                if (sPort == "")
                    sPort = lBuildSettings.get("serial.port");

                lBuildSettings.put("serial.debug.port", sPort);
                string sSolutionConfiguration = ThreadHelper.JoinableTaskFactory.Run(async delegate
                {
                    await ThreadHelper.JoinableTaskFactory.SwitchToMainThreadAsync();
                    // The active solution configuration name is read on the UI thread and handed
                    // to the launcher.
                    return dte2.Solution.SolutionBuild.ActiveConfiguration.Name;
                });
                DebugLauncherHelper debug = new DebugLauncherHelper();
                // The launcher reads the sketch and these settings from the engine's builder
                // (lBuildSettings is its board's preferences map).
                debug.LaunchPrepareLocalDebugger(this, Helper.AddInApp.BuilderWrapper, sSolutionConfiguration, Helper.AddInApp, Helper.AddInApp.StartupOrActiveProject);
                // Published statically so that other code can read the launcher settings after the
                // launch.
                Visual_Micro_StudioPackage.MILauncherProperties = debug.MILauncherProperties;
                Visual_Micro_StudioPackage.MILaunchProps = debug.MILaunchProps;

                // ProjectPath comes from the launcher properties just stored, so it reflects this
                // launch.
                var projDir = MILauncherProperties.ProjectPath;

                ThreadHelper.JoinableTaskFactory.Run(async delegate
                {
                    await ThreadHelper.JoinableTaskFactory.SwitchToMainThreadAsync();
                    IVsSolutionBuildManager2 bm = await GetServiceAsync(typeof(SVsSolutionBuildManager)) as IVsSolutionBuildManager2;
                    if (bm != null)
                    {
                        // this patches the .user file to set the correct Visual Micro debugger (or one supplied in the .props files debugger_type setting)
                        try
                        {
                            // The .user file is expected in the project folder and named after
                            // that folder. A folder called Blink gives Blink.vcxproj.user inside
                            // it.
                            var fileName = System.IO.Path.Combine(projDir, new DirectoryInfo(projDir).Name + ".vcxproj.user");
                            var curText = File.ReadAllText(fileName);
                            var user = curText;
                            // Each of the four stock debugger names is replaced with
                            // VisualMicroDebugger. The file is written, and the message shown,
                            // only when at least one replacement changed the text.
                            user = user.Replace("WebBrowserDebugger", "VisualMicroDebugger").Replace("WindowsLocalDebugger", "VisualMicroDebugger").Replace("WindowsRemoteDebugger", "VisualMicroDebugger").Replace("WebServiceDebugger", "VisualMicroDebugger");
                            if (user != curText)
                            {
                                File.WriteAllText(fileName, user);
                                Helper.AddInApp.uploaderMessage("Please re-open this project if the wrong debugger attempts to launch");
                            }
                        }
                        catch
                        {
                        }

                        // This runs even when the .user file could not be read or written, because
                        // that failure is caught above.
                        bm.DebugLaunch(0);
                    }
                });
            }
            catch
            {
            }
        }

        // Runs on the UI thread. When the debug tool is not enabled it first writes licence
        // messages to the builder output, and then it always opens the engine's first-time
        // configuration dialog.
        public void FirstTimeProductConfigDialog()
        {
            ThreadHelper.JoinableTaskFactory.Run(async delegate
            {
                await ThreadHelper.JoinableTaskFactory.SwitchToMainThreadAsync();

                if (Helper.AddInApp.DebugToolEnabled == false)
                {
                    Helper.AddInApp.builderMessage("Please start a trial of Visual Micro or purchase a license. Thank you.");
                    Helper.AddInApp.builderMessage("https://www.vendor.example/page/shop.aspx");
                }
                Helper.AddInApp.FirstTimeProductConfigDialog();
            });
        }

        /// <summary>
        /// Invalidates the UI, referesh the toolbar and dropdowns.
        /// </summary>
        public void UiInvalidate()
        {
            // Asks the shell to refresh command states. That makes it call QueryStatus again,
            // which updates the toolbar and dropdowns.
            ThreadHelper.JoinableTaskFactory.Run(async delegate
            {
                await ThreadHelper.JoinableTaskFactory.SwitchToMainThreadAsync();
                try
                {
                    if (_uiShell is IVsUIShell top)
                        top?.UpdateCommandUI(0);
                }
                catch { }
            });
        }

        #region Package Members

        // The command service is fetched before the switch to the UI thread. Everything after the
        // switch (settings store, listener, DTE, shell and proffer services, events, combo
        // registration, one-time install) runs on the UI thread.
        protected override async Task InitializeAsync(CancellationToken cancellationToken, IProgress<ServiceProgressData> progress)
        {
            object service = await GetServiceAsync(typeof(IMenuCommandService));
            mcs = service as OleMenuCommandService;

            await JoinableTaskFactory.SwitchToMainThreadAsync(cancellationToken);

            // The add-in's settings live in the IDE's settings store from here on.
            Settings.Current = await VsSettingsStore.CreateAsync(cancellationToken);

            _listener = new SolutionEventsListener();
            // Opening a project starts the engine without checks. Opening a solution starts it
            // only if a project folder contains a sketch.
            _listener.OnProjectOpening += OnStartupComplete;
            _listener.OnSolutionOpening += OnStartupCompleteIfSolutionContainsINO;

            service = await GetServiceAsync(typeof(DTE));
            _applicationObject = service as DTE2;
            // Throws if the DTE service is missing. Much of the class dereferences
            // _applicationObject without null checks.
            Assumes.Present(_applicationObject);

            service = await GetServiceAsync(typeof(IVsUIShell));
            // This may end up null if the shell object does not implement IVsUIShell5. The theme
            // and handle helpers check for that.
            _uiShell = service as IVsUIShell5;

            service = await GetServiceAsync(typeof(SVsProfferCommands));
            _profferCommands = service as IVsProfferCommands4;
            Assumes.Present(_profferCommands);

            // Kept in _EventsObj, so the OnBeginShutdown handler can call unloadVm when the IDE
            // closes.
            _EventsObj = dte.Events.DTEEvents;
            _EventsObj.OnBeginShutdown += OnBeginShutdown;

            if (mcs != null)
            {
                // Each call registers a combo command together with its item-list command. The
                // combos are skipped entirely if the command service is unavailable.
                InitComboxCommand(mcs, GuidList.guidVisual_Micro_StudioCmdSet, (int)PkgCmdIDList.cmdidMcuAppsList, (int)PkgCmdIDList.cmdidMcuAppsListItems);
                InitComboxCommand(mcs, GuidList.guidVisual_Micro_StudioCmdSet, (int)PkgCmdIDList.cmdidBoardsList, (int)PkgCmdIDList.cmdidBoardsListItems);
                InitComboxCommand(mcs, GuidList.guidVisual_Micro_StudioCmdSet, (int)PkgCmdIDList.cmdidSerialPortsList, (int)PkgCmdIDList.cmdidSerialPortsListItems);
                InitComboxCommand(mcs, GuidList.guidVisual_Micro_StudioCmdSet, (int)PkgCmdIDList.cmdidOtherSerialPortsList, (int)PkgCmdIDList.cmdidOtherSerialPortsListItems);
                InitComboxCommand(mcs, GuidList.guidVisual_Micro_StudioCmdSet, (int)PkgCmdIDList.cmdidProgrammersList, (int)PkgCmdIDList.cmdidProgrammersListItems);
                InitComboxCommand(mcs, GuidList.guidVisual_Micro_StudioCmdSet, (int)PkgCmdIDList.cmdidCoreLibraryList, (int)PkgCmdIDList.cmdidCoreLibraryListItems);
                InitComboxCommand(mcs, GuidList.guidVisual_Micro_StudioCmdSet, (int)PkgCmdIDList.cmdidUserLibraryList, (int)PkgCmdIDList.cmdidUserLibraryListItems);
                InitComboxCommand(mcs, GuidList.guidVisual_Micro_StudioCmdSet, (int)PkgCmdIDList.cmdidHardwareLibraryList, (int)PkgCmdIDList.cmdidHardwareLibraryListItems);
                InitComboxCommand(mcs, GuidList.guidVisual_Micro_StudioCmdSet, (int)PkgCmdIDList.cmdidDebugLocalPortsList, (int)PkgCmdIDList.cmdidDebugLocalPortsListItems);
                InitComboxCommand(mcs, GuidList.guidVisual_Micro_StudioCmdSet, (int)PkgCmdIDList.cmdidDebugRemotePortsList, (int)PkgCmdIDList.cmdidDebugRemotePortsListItems);
                InitComboxCommand(mcs, GuidList.guidVisual_Micro_StudioCmdSet, (int)PkgCmdIDList.cmdidDebugLocalSpeedList, (int)PkgCmdIDList.cmdidDebugLocalSpeedItems);
                InitComboxCommand(mcs, GuidList.guidVisual_Micro_StudioCmdSet, (int)PkgCmdIDList.cmdidDebugRemoteSpeedList, (int)PkgCmdIDList.cmdidDebugRemoteSpeedItems);
                InitComboxCommand(mcs, GuidList.guidVisual_Micro_StudioCmdSet, (int)PkgCmdIDList.cmdidHwDebugLocalPortsList, (int)PkgCmdIDList.cmdidHwDebugLocalPortsListItems);
                // Registers 22 board-option combo pairs and 10 board-debug-option pairs, each pair
                // on consecutive ids starting at the given first id.
                InitBoardOptionsComboBoxes(mcs, PkgCmdIDList.cmdidBoardOption1, 22u);
                InitBoardOptionsComboBoxes(mcs, PkgCmdIDList.cmdidBoardDebugOption1, 10u);
            }

            try
            {
                // The key is named after the package guid. The one-time DTE installation runs only
                // when its "Installed" value is absent, and the value is then set to 1 so later
                // loads skip it. Registry errors are ignored.
                RegistryKey rk = UserRegistryRoot.CreateSubKey("Packages\\{c2b94433-1774-4242-8062-987a4484f1ed}");
                if (rk.GetValue("Installed") == null)
                {
                    AddInShared.InstallDTE(_applicationObject);
                    rk.SetValue("Installed", 1);
                }
                rk.Close();
            }
            catch { }

            // Covers the case where a solution is already open when the package loads, because no
            // opening event will fire for it.
            OnStartupCompleteIfSolutionContainsINO();
        }

        // Registers nItems consecutive id pairs. Arguments are evaluated left to right, so each
        // call gets (nStart, nStart+1) and nStart moves on by 2. With startId 100 and nItems 22
        // the pairs run from (100,101) to (142,143).
        private void InitBoardOptionsComboBoxes(OleMenuCommandService mcs, uint startId, uint nItems)
        {
            uint nLimit = nItems;
            uint nStart = startId;
            for (uint i = 0; i < nLimit; i++)
                InitComboxCommand(mcs, GuidList.guidVisual_Micro_StudioCmdSet, (int)nStart++, (int)nStart++);
        }

        // Starts the engine if any project folder, or its src subfolder, holds a .ino or .pde
        // file. It returns early if startup already ran or no solution exists.
        private void OnStartupCompleteIfSolutionContainsINO()
        {
            // Fast processing of existing projects on Startup to see if we have any ino files

            if (startUpIdDone) return;
            if (_applicationObject.Solution == null) return;
            ThreadHelper.JoinableTaskFactory.Run(async delegate
            {
                await ThreadHelper.JoinableTaskFactory.SwitchToMainThreadAsync();
                // Stops at the first matching project. A project whose folder cannot be read is
                // skipped, because its exception is swallowed.
                foreach (Project p in _applicationObject.Solution.Projects)
                {
                    try
                    {
                        // Projects without a full path, such as virtual folders, cannot be checked
                        // on disk, so they are passed over.
                        if (string.IsNullOrEmpty(p.FullName)) continue;
                        FileInfo projfi = new FileInfo(p.FullName);
                        var projdi = new DirectoryInfo(projfi.Directory.FullName + "\\src");
                        var isvmproj = false;
                        if (projfi.Directory.GetFiles("*.ino").Length > 0) isvmproj = true;
                        else if (projfi.Directory.GetFiles("*.pde").Length > 0) isvmproj = true;
                        else if ((projdi.Exists) && (projdi.GetFiles("*.ino").Length > 0)) isvmproj = true;
                        else if ((projdi.Exists) && (projdi.GetFiles("*.pde").Length > 0)) isvmproj = true;
                        if (isvmproj) { OnStartupComplete(); break; }
                    }
                    catch { }
                }
            });
        }

        // The flag is set before any work is done, so re-entrant or repeated calls, including
        // those from Exec and QueryStatus, return immediately. This holds even if the loading
        // below fails.
        public void OnStartupComplete()
        {
            if (startUpIdDone) return;
            startUpIdDone = true;

            try
            {
                // Subscribes to theme changes and reads the colours once now. A failure here does
                // not stop the engine from loading.
                VSColorTheme.ThemeChanged += VSColorTheme_ThemeChanged;

                GetVSWin32Colors();
            }
            catch
            {
            }

            try
            {
                // Library settings and include locations are set before loadVm, because the engine
                // reads them while connecting.
                LibShared.LazyInstaller.AppUserRegPath = UserRegistryRoot.Name;
                appSettings = new AddInToolsOptions();
                SketchBase.CompilerIncludeLibraryLocations = appSettings.CompilerIncludeLibraryLocations;
                loadVm();
            }
            catch (Exception ex)
            {
                // A startup failure is only traced, and startUpIdDone stays true, so loading is
                // not retried.
                Trace.WriteLine(ex.ToString());
            }
        }

        private void VSColorTheme_ThemeChanged(ThemeChangedEventArgs e)
        {
            GetVSWin32Colors();
        }

        // Shutdown errors are swallowed so they cannot interrupt the IDE closing.
        public void OnBeginShutdown()
        {
            try
            {
                unloadVm();
            }
            catch
            {
            }
        }

        // Both commands are created without handlers. Exec and QueryStatus handle them through
        // IOleCommandTarget. The owner id stored on the item-list command lets those methods map a
        // list request back to its combo.
        private void InitComboxCommand(OleMenuCommandService mcs, Guid mnuGroupId, int comboxBoxCmdId, int itemsListCmdId)
        {
            CommandID dropDownComboID = new CommandID(mnuGroupId, comboxBoxCmdId);
            CommandID dropDownComboGetListID = new CommandID(mnuGroupId, itemsListCmdId);

            OleMenuCommand comboBoxCommand = new OleMenuCommand(null, dropDownComboID);
            comboBoxCommand.Properties.Add("VM_LIST_ID", dropDownComboID);

            OleMenuCommand comboBoxGetListCommand = new OleMenuCommand(null, dropDownComboGetListID);
            comboBoxGetListCommand.Properties.Add("VM_LIST_OWNER_ID", dropDownComboID);

            mcs.AddCommand(comboBoxCommand);
            mcs.AddCommand(comboBoxGetListCommand);
        }

        // Every tool-window creator enters the system-aware DPI scope before creating the control,
        // so that the WinForms controls size correctly.
        public IVsWindowFrame CreateToolWindowSerialViewer(string caption, string guid, ref SerialViewer userControl)
        {
            using (DpiAwareness.EnterDpiScope(ToolWindowDpiAwareness))
            {
                userControl = new SerialViewer();
                return CreateToolWindow2(caption, guid, userControl);
            }
        }

        /// <summary>
        /// So that they display with the correct size in the 4k screens.
        /// </summary>
        private DpiAwarenessContext ToolWindowDpiAwareness
        {
            get
            {
                return DpiAwarenessContext.SystemAware;
            }
        }

        // Asks an explorer created earlier to refresh on the UI thread, swallowing its errors. It
        // returns true whether or not an explorer exists.
        public bool RefreshMicroPlatformExplorerIfOpen()
        {
            if (UserControlPlatFormExplorer != null)
            {
                ThreadHelper.JoinableTaskFactory.Run(async delegate
                {
                    await ThreadHelper.JoinableTaskFactory.SwitchToMainThreadAsync();
                    using (DpiAwareness.EnterDpiScope(ToolWindowDpiAwareness))
                    {
                        try
                        {
                            UserControlPlatFormExplorer.RequestRefreshPlatform();
                        }
                        catch
                        { }
                    }
                });
            }
            return true;
        }

        // Keeps the new control in UserControlPlatFormExplorer so that later refresh requests can
        // reach it. InitUI and the first refresh run after the frame is created.
        public IVsWindowFrame CreateToolWindowMicroExplorer(string caption, string guid, ref MicroPlatformExplorer userControl)
        {
            using (DpiAwareness.EnterDpiScope(ToolWindowDpiAwareness))
            {
                userControl = new MicroPlatformExplorer();
                UserControlPlatFormExplorer = userControl;
                userControl.AppObject = Helper.AddInApp;
                IVsWindowFrame _retIVsWindowFrame = CreateToolWindow2(caption, guid, userControl);
                userControl.InitUI();
                userControl.RequestRefreshPlatform();
                return _retIVsWindowFrame;
            }
        }

        // The control type is chosen by the caller and created with its parameterless constructor.
        public IVsWindowFrame CreateToolWindowMicroDebugVisualizer(string caption, string guid, ref object userControl, Type t)
        {
            using (DpiAwareness.EnterDpiScope(ToolWindowDpiAwareness))
            {
                userControl = Activator.CreateInstance(t);
                return CreateToolWindow2(caption, guid, userControl);
            }
        }

        public IVsWindowFrame CreateToolWindowMicroDebugWatchExpressions(string caption, string guid, ref MicroDebugVariablesWindow userControl)
        {
            using (DpiAwareness.EnterDpiScope(ToolWindowDpiAwareness))
            {
                userControl = new MicroDebugVariablesWindow();
                return CreateToolWindow2(caption, guid, userControl);
            }
        }

        /// <summary>
        /// Include and create a new Tool window using VS API (less sensible to key bindings and internal keys)
        /// </summary>
        public IVsWindowFrame CreateToolWindow2(string caption, string guid, object userControl)
        {
            // The instance id is read from the shared counter before creation. The counter is
            // raised only after ThrowOnFailure succeeds, so a failed creation does not use up an
            // id.
            System.Guid toolWindowPersistenceGuid;
            var TOOL_WINDOW_INSTANCE_ID = CountOfToolWindows;
            System.Guid guidNull = System.Guid.Empty;
            int[] position = new int[1];
            // Stays -1 if the shell service is unavailable. ThrowOnFailure below then throws
            // instead of returning a null frame.
            int hr = -1;
            IVsWindowFrame windowFrame = null;
            ThreadHelper.JoinableTaskFactory.Run(async delegate
            {
                await ThreadHelper.JoinableTaskFactory.SwitchToMainThreadAsync();
                var serviceshell = await GetServiceAsync(typeof(SVsUIShell)) as IVsUIShell;
                if (serviceshell != null)
                {
                    toolWindowPersistenceGuid = new System.Guid(guid);
                    // The CTW_fInitNew flag and the persistence guid come from the caller; the null guids
                    // leave the command and tool-type guids unset.
                    hr = serviceshell.CreateToolWindow(
                                        (uint)__VSCREATETOOLWIN.CTW_fInitNew,
                                        TOOL_WINDOW_INSTANCE_ID,
                                        userControl,
                                        ref guidNull,
                                        ref toolWindowPersistenceGuid,
                                        ref guidNull,
                                        null,
                                        caption,
                                        position,
                                        out windowFrame);
                    // Pumps pending window messages before the frame is given its
                    // ToolWindowFrameEvents view helper.
                    Application.DoEvents();
                    ToolWindowFrameEvents toolWindowEvents = new ToolWindowFrameEvents(windowFrame, userControl);
                    // Registering the helper as the frame's view helper connects frame events to
                    // the hosted control.
                    ErrorHandler.ThrowOnFailure(windowFrame.SetProperty((int)__VSFPROPID.VSFPROPID_ViewHelper, toolWindowEvents));
                }
            });

            ErrorHandler.ThrowOnFailure(hr);
            CountOfToolWindows++;
            return windowFrame;
        }

        /// <summary>
        /// The control (a NewArduinoSolution) of the new portable solution tool window, once
        /// ShowMyToolWindowAsync has shown it. Held as object, so the package loads where WPF does not.
        /// </summary>
        public object ArduinoWindowControl { get; private set; }

        private ToolWindowPane _arduinoWindow;

        /// <summary>
        /// Shows the new portable solution tool window; the add-in then hands itself to its control.
        /// </summary>
        public async Task ShowMyToolWindowAsync()
        {
            // Tool-window id 0 with create set to true, so the window is created on first call and
            // reused afterwards.
            _arduinoWindow = await ShowToolWindowAsync(typeof(NewArduinoToolWindow), 0, true, DisposalToken);
            // Ends up null if the pane is not a NewArduinoToolWindow.
            ArduinoWindowControl = (_arduinoWindow as NewArduinoToolWindow)?.ThemedWindow;
        }

        /// <summary>
        /// Sets the caption of the new portable solution tool window; callable from any thread.
        /// </summary>
        public void SetViewTitle(string title)
        {
            // Fire-and-forget, so callers on any thread return at once. The title is dropped if
            // the window has not been shown yet.
            JoinableTaskFactory.RunAsync(async delegate
            {
                await JoinableTaskFactory.SwitchToMainThreadAsync();
                if (_arduinoWindow != null)
                    _arduinoWindow.Caption = title;
            }).FileAndForget("vs/VMUIStatus/SetViewTitle");
        }

        #region Background methods

        // Creates and connects the static engine once per process. Helper.VSPackage is set before
        // OnConnection so that the engine can reach this package while it connects. Any failure is
        // swallowed and leaves hp set.
        private void loadVm()
        {
            try
            {
                if (hp == null)
                {
                    hp = new Helper();
                    Helper.VSPackage = this;
                    Array a = null;
                    hp.OnConnection(dte, Helper.ext_ConnectMode.ext_cm_AfterStartup, this, ref a);
                    _inv = Helper.AddInApp.DebugToolEnabled;
                    // Startup is complete: the messages the add-in held back until now go to its
                    // output pane.
                    AddInApp.StartupIsComplete = true;
                    // Flushing comes after StartupIsComplete is set, so messages sent from now on
                    // go straight to the pane. The UI is then refreshed so that the toolbars
                    // reflect the loaded engine.
                    Helper.AddInApp.StartupMessagesFlush();
                    UiInvalidate();
                }
            }
            catch { }
        }

        // Passes IDE shutdown on to the engine if it was loaded. Errors are ignored.
        private void unloadVm()
        {
            if (hp != null)
            {
                try
                {
                    Array a = null;
                    hp.OnBeginShutdown(ref a);
                }
                catch
                { }
            }
        }

        // Forwards only the message to the engine's trace output. It does nothing before AddInApp
        // exists.
        private void traceMessage(string type, string msg)
        {
            if (Helper.AddInApp == null) return;
            Helper.AddInApp.traceMessage(msg);
        }

        #endregion Background methods

        #endregion Package Members

        #region User Defined Methods

        #region IOleCommandTarget Members

        /// <summary>
        /// Functions called by IDE user interface commands like menu clicks - at times firing on UI redraw, after a click the right Partials are called.
        /// </summary>
        int IOleCommandTarget.Exec(ref Guid pguidCmdGroup, uint nCmdID, uint nCmdexecopt, IntPtr pvaIn, IntPtr pvaOut)
        {
            // Ref parameters cannot be captured by a lambda, so the group guid is copied first.
            Guid lpguidCmdGroup = pguidCmdGroup;
            return ThreadHelper.JoinableTaskFactory.Run(async delegate
            {
                await ThreadHelper.JoinableTaskFactory.SwitchToMainThreadAsync();
                // Commands are refused while an automation function is running.
                if (VsShellUtilities.IsInAutomationFunction(new ServiceProvider((Microsoft.VisualStudio.OLE.Interop.IServiceProvider)dte2)))
                {
                    return OLECMDERR_E_NOTSUPPORTED;
                }
                CommandID cmdId = new CommandID(lpguidCmdGroup, (int)nCmdID);
                // Starts equal to cmdId. It is replaced by the combo's id when the command found
                // is an item-list command registered by InitComboxCommand.
                CommandID cmdIdOwner = new CommandID(lpguidCmdGroup, (int)nCmdID);
                var handled = false;
                if (mcs != null)
                {
                    try
                    {
                        // The cast throws for a plain MenuCommand. The catch then repeats the
                        // lookup without the cast.
                        OleMenuCommand ocmd = (OleMenuCommand)mcs.FindCommand(cmdId);
                        if (ocmd != null && ocmd.Properties.Contains("VM_LIST_OWNER_ID"))
                        {
                            cmdIdOwner = (CommandID)ocmd.Properties["VM_LIST_OWNER_ID"];
                        }
                    }
                    catch
                    {
                        try
                        {
                            MenuCommand cmd = mcs.FindCommand(cmdId);
                            if (cmd != null && cmd.Properties.Contains("VM_LIST_OWNER_ID"))
                            {
                                cmdIdOwner = (CommandID)cmd.Properties["VM_LIST_OWNER_ID"];
                            }
                        }
                        catch
                        { }
                    }
                }
                EnvDTE.Command dteCommand = null;
                try
                {
                    // The DTE command is looked up by owner id, so a list request resolves to the
                    // name of its combo command.
                    dteCommand = dte.Commands.Item(cmdIdOwner.Guid, cmdIdOwner.ID);
                }
                catch (Exception)
                {
                    traceMessage("Exec-GetCommand", "Unable to find command Guid=" + lpguidCmdGroup.ToString() + " : " + nCmdID.ToString());
                }

                if (dteCommand == null)
                {
                    return OLECMDERR_E_NOTSUPPORTED;
                }

                // Executing any resolvable command starts the engine if that has not happened yet.
                OnStartupComplete();

                if (hp == null)
                    return OLECMDERR_E_NOTSUPPORTED;
                string command = dteCommand.Name;
                // Keeps only the text after the last dot and prefixes the Helper namespace. A name
                // like "Tools.UploadSketch" becomes
                // "Visual.Micro.Visual.Studio.Arduino.Helper.UploadSketch".
                if (command.Contains("."))
                    command = command.Substring(command.LastIndexOf(".") + 1);

                if (String.IsNullOrEmpty(command))
                {
                    traceMessage("CmdExec", "Command name is empty/unresolved in exec" + nCmdID.ToString());
                    // Returns 0, which is S_OK, so an unresolved name is reported as handled.
                    return 0;
                }
                command = "Visual.Micro.Visual.Studio.Arduino.Helper." + command;

                try
                {
                    // An output variant means the shell wants a value back, such as a combo's
                    // current value or its item list.
                    if (pvaOut != IntPtr.Zero)
                    {
                        object inval = null;
                        if (pvaIn != IntPtr.Zero)
                        {
                            traceMessage("Exec: Inval is not empty", Convert.ToString(Marshal.GetObjectForNativeVariant(pvaIn)));
                        }
                        object cout = null;
                        // When the incoming id differs from the owner id, the request is for the
                        // item list. "_1" then selects the engine's list handler for that combo.
                        if (cmdId.ID != cmdIdOwner.ID)
                        {
                            command += "_1";
                        }
                        hp.Exec(command, (EnvDTE.vsCommandExecOption)nCmdexecopt, ref inval, ref cout, ref handled);

                        // The engine's result is written into the caller's VARIANT. A null result
                        // produces an empty variant.
                        System.Runtime.InteropServices.Marshal.GetNativeVariantForObject(cout, pvaOut); // converts a value to an equivalent VARIANT, which could, of course be DBNull
                    }
                    else
                    {
                        traceMessage("PackageExec", "ExecIn: " + command);
                        object inval = null;
                        if (pvaIn != IntPtr.Zero)
                        {
                            // For plain execution the input variant, such as a chosen combo item,
                            // is unpacked and passed to the engine.
                            inval = Marshal.GetObjectForNativeVariant(pvaIn);
                        }
                        object cout = null;
                        hp.Exec(command, (EnvDTE.vsCommandExecOption)nCmdexecopt, ref inval, ref cout, ref handled);
                    }
                }
                catch (Exception e)
                {
                    // Engine exceptions are swallowed, and S_OK is returned whether or not the
                    // engine handled the command.
                    var t = e.Message;
                }
                return VSConstants.S_OK;
            });
        }

        /// <summary>
        /// Functions called on UI redraw
        /// </summary>
        int IOleCommandTarget.QueryStatus(ref Guid guidCmdGroup, uint cCmds, OLECMD[] prgCmds, IntPtr pCmdText)
        {
            // Copied for the lambda, because ref parameters cannot be captured.
            Guid lGuidCmdGroup = guidCmdGroup;
            return ThreadHelper.JoinableTaskFactory.Run(async delegate
            {
                await ThreadHelper.JoinableTaskFactory.SwitchToMainThreadAsync();
                if (VsShellUtilities.IsInAutomationFunction(new ServiceProvider((Microsoft.VisualStudio.OLE.Interop.IServiceProvider)dte)))
                {
                    return OLECMDERR_E_NOTSUPPORTED;
                }

                // Commands from other groups are reported as unknown so that the shell asks other
                // handlers.
                if (!lGuidCmdGroup.Equals(GuidList.guidVisual_Micro_StudioCmdSet)) { return OLECMDERR_E_UNKNOWNGROUP; }

                OleMenuCommand selectedBarCommander = null;
                MenuCommand selectedMenuCommand = null;
                for (var c = 0; c < cCmds; c++)
                {
                    var prgCmd = prgCmds[c];
                    // Command id 0 takes the else branch and is marked supported and enabled
                    // without consulting the engine.
                    if (prgCmd.cmdID > 0)
                    {
                        var id = 0;
                        id = (int)prgCmd.cmdID;

                        var cmd = "";
                        EnvDTE.Command dteCommand = null;
                        CommandID cmdId = new CommandID(lGuidCmdGroup, id);
                        // Same owner mapping as in Exec, so each item-list command reports its
                        // combo's status.
                        CommandID cmdIdOwner = new CommandID(lGuidCmdGroup, id);
                        if (mcs != null)
                        {
                            try
                            {
                                selectedBarCommander = (OleMenuCommand)mcs.FindCommand(cmdId);
                                if (selectedBarCommander != null && selectedBarCommander.Properties.Contains("VM_LIST_OWNER_ID"))
                                {
                                    cmdIdOwner = (CommandID)selectedBarCommander.Properties["VM_LIST_OWNER_ID"];
                                }
                            }
                            catch
                            {
                                try
                                {
                                    selectedMenuCommand = mcs.FindCommand(cmdId);
                                    if (selectedMenuCommand != null && selectedMenuCommand.Properties.Contains("VM_LIST_OWNER_ID"))
                                    {
                                        cmdIdOwner = (CommandID)selectedMenuCommand.Properties["VM_LIST_OWNER_ID"];
                                    }
                                }
                                catch
                                {
                                }
                            }
                        }

                        try
                        {
                            dteCommand = dte.Commands.Item(cmdIdOwner.Guid, cmdIdOwner.ID);
                        }
                        catch (Exception)
                        {
                            traceMessage("PackageQueryStatus", "GetCommand: Unable to find command Guid=" + lGuidCmdGroup.ToString() + " : " + cmdIdOwner.ID.ToString());
                        }

                        if (dteCommand == null)
                        {
                            // An entry with no matching DTE command makes the whole query return
                            // not supported.
                            return OLECMDERR_E_NOTSUPPORTED;
                        }
                        var customCommand = "";
                        try
                        {
                            cmd = dteCommand.Name;
                            if (cmd.Contains("."))
                                cmd = cmd.Substring(cmd.LastIndexOf(".") + 1);
                            customCommand = cmd;
                            cmd = "Visual.Micro.Visual.Studio.Arduino.Helper." + cmd;
                        }
                        catch
                        { }

                        // Starts from the flags the shell passed in. The engine may change them
                        // through the ref argument.
                        var status = (EnvDTE.vsCommandStatus)prgCmd.cmdf;

                        object cout = null;
                        try
                        {
                            // These sketch creation and opening commands are always enabled and do
                            // not start the engine, so they work before any Arduino project is
                            // open.
                            if (Array.IndexOf(new string[] { "SolutionNewArduinoSketch", "SolutionOpenArduinoSketch", "SolutionAddExistingArduinoSketch", "FileAddNewArduinoSketch", "FileAddExistingArduinoSketch", "StandardNewArduinoSketch" }, customCommand) > -1)
                            {
                                status = EnvDTE.vsCommandStatus.vsCommandStatusSupported | EnvDTE.vsCommandStatus.vsCommandStatusEnabled;
                            }
                            else
                            {
                                // Any other queried command starts the engine. Toolbar redraws can
                                // therefore trigger loading.
                                OnStartupComplete();
                                if (hp != null)
                                    hp.QueryStatus(cmd, EnvDTE.vsCommandStatusTextWanted.vsCommandStatusTextWantedNone, ref status, ref cout);
                            }
                        }
                        catch { }

                        // The status is written to every entry of prgCmds, and S_OK is returned
                        // once the first entry has been handled.
                        for (int i = 0; i < cCmds; i++)
                        {
                            prgCmds[i].cmdf = (uint)status;
                        }
                    }
                    else
                    {
                        var status = OLECMDF.OLECMDF_SUPPORTED | OLECMDF.OLECMDF_ENABLED;
                        for (int i = 0; i < cCmds; i++)
                        {
                            prgCmds[i].cmdf = (uint)status;
                        }
                    }
                    return VSConstants.S_OK;
                }
                return OLECMDERR_E_NOTSUPPORTED;
            });
        }

        #endregion IOleCommandTarget Members

        #region Disposal

        // Detaches the solution event listener before the base package is disposed.
        protected override void Dispose(bool disposing)
        {
            if (_listener != null)
            {
                _listener.Dispose();
            }
            _listener = null;
            base.Dispose(disposing);
        }

        #endregion Disposal

        #region logging area

        //Sets and gets the dte statusbar
        public string StatusBarText
        {
            // The getter blocks until the text is read on the UI thread. The setter queues the
            // change and returns, so a read right after a write may still see the old text.
            get { return ThreadHelper.JoinableTaskFactory.Run(async delegate { await ThreadHelper.JoinableTaskFactory.SwitchToMainThreadAsync(); return dte.StatusBar.Text; }); }
            set { ThreadHelper.JoinableTaskFactory.RunAsync(async delegate { await ThreadHelper.JoinableTaskFactory.SwitchToMainThreadAsync(); dte.StatusBar.Text = value; }).FileAndForget("vs/VMUIStatus/SetStatusBarText"); }
        }

        // Clears only the stored text, so ShowLastStatusbarMessage will show an empty message. The
        // highlight flag is kept.
        public void ResetLastStatusBarMessage()
        {
            _lastStatusBarMessage = "";
        }

        public void ClearStatusbarMessage()
        {
            try
            {
                _lastStatusBarMessage = "";
                _lastStatusBarHighLight = false;
                ShowLastStatusbarMessage();
            }
            catch { }
        }

        // Shows the stored message and highlight again, then turns progress off. The off call is
        // skipped unless a progress bar is showing.
        public void ShowLastStatusbarMessage()
        {
            SetStatusbarMessage(_lastStatusBarMessage, _lastStatusBarHighLight);
            SetStatusInProgress(false);
        }

        // Queued to the UI thread and not awaited, so it returns before the progress state
        // changes.
        public void SetStatusProgress(bool state)
        {
            try
            {
                ThreadHelper.JoinableTaskFactory.RunAsync(async delegate {
                    await ThreadHelper.JoinableTaskFactory.SwitchToMainThreadAsync();
                    _applicationObject.StatusBar.Progress(state);
                });
            }
            catch { }
        }

        // Background thread can't be vacked by dte directly, call it back on main thread.
        public void SetStatusInProgress(bool state, string label = "", int amountComplete = 0, int iTotal = 0)
        {
            try
            {
                // The call is skipped when it asks to turn progress off, none is showing, and no
                // totals were given. The defaults (false, 0, 0) meet all three conditions.
                if (!state && !StatusProgressState && iTotal == amountComplete) return; // we probably turned off a progress bar we didn't turn on or already completed.

                ThreadHelper.JoinableTaskFactory.RunAsync(async delegate
                {
                    await ThreadHelper.JoinableTaskFactory.SwitchToMainThreadAsync();
                    try
                    {
                        // Equal counts mean the work is done. For example, (true, "Build", 10, 10)
                        // clears the bar just as state false does.
                        if (!state || iTotal == amountComplete)
                        {
                            StatusProgressState = false;
                            _applicationObject.StatusBar.Animate(false, vsStatusAnimation.vsStatusAnimationBuild);

                            _applicationObject.StatusBar.Progress(false);
                            _applicationObject.StatusBar.Clear();
                        }
                        else
                        {
                            StatusProgressState = true;
                            try {
                                // The build animation is started only on the first step
                                // (amountComplete 0), not on every update. With (true, "Build", 0,
                                // 10) the animation starts and the bar shows 0 of 10.
                                if (amountComplete == 0)
                                {
                            _applicationObject.StatusBar.Animate(state, vsStatusAnimation.vsStatusAnimationBuild);
                                }
                            } catch { }
                            _applicationObject.StatusBar.Progress(state, label, amountComplete, iTotal);
                        }
                    }
                    catch { }
                }).FileAndForget("vs/VMUIStatus/SetProgress");
            }
            catch { }
        }

        // Stores the message and highlight so that ShowLastStatusbarMessage can restore them,
        // queues the text update on the UI thread, and then passes the progress arguments to
        // SetStatusInProgress.
        public void SetStatusbarMessage(string msg, bool highlight = false, bool progressState = false, int progressAmount = 0, int progressTotal = 0, string progressLabel = "")
        {
            try
            {
                _lastStatusBarMessage = msg;
                _lastStatusBarHighLight = highlight;

                ThreadHelper.JoinableTaskFactory.RunAsync(async delegate
                {
                    await ThreadHelper.JoinableTaskFactory.SwitchToMainThreadAsync();
                    // The text and highlight are set only when the text changes. For the same
                    // text, the highlight is only switched on again, never off.
                    if (_applicationObject.StatusBar.Text != msg)
                    {
                        _applicationObject.StatusBar.Text = msg;
                        _applicationObject.StatusBar.Highlight(highlight);
                    }
                    else if (highlight)
                    {
                        _applicationObject.StatusBar.Highlight(highlight);
                    }
                });
                SetStatusInProgress(progressState, progressLabel, progressAmount, progressTotal);
            }
            catch { }
        }

        #endregion logging area

        #region VMIcro Toolbar References

        // Each toolbar getter looks up its bar on the UI thread through the proffer service on
        // first use and caches it. A failed lookup returns null and is not cached, so the next
        // access tries again.
        public CommandBar VMicroToolBarvMicro
        {
            get
            {
                if (_VMicroToolBarvMicro != null)
                {
                    return _VMicroToolBarvMicro;
                }

                try
                {
                    return ThreadHelper.JoinableTaskFactory.Run(async delegate
                    {
                        await ThreadHelper.JoinableTaskFactory.SwitchToMainThreadAsync();
                        object ppUnk;
                        Guid cmdSet = GuidList.guidVisual_Micro_StudioCmdSet;
                        // The bar is found by the package command set and the toolbar's menu id. A
                        // non-S_OK result or a non-CommandBar object both give null.
                        if (_profferCommands.FindCommandBar(null, ref cmdSet, PkgCmdIDList.IDM_BAR_VM_MINI, out ppUnk) == VSConstants.S_OK)
                        {
                            _VMicroToolBarvMicro = ppUnk as Microsoft.VisualStudio.CommandBars.CommandBar;
                            return _VMicroToolBarvMicro;
                        }
                        return null;
                    });
                }
                catch
                {
                    return null;
                }
            }
        }

        public CommandBar VMicroToolBarBoards
        {
            get
            {
                if (_VMicroToolBarBoards != null)
                {
                    return _VMicroToolBarBoards;
                }

                try
                {
                    return ThreadHelper.JoinableTaskFactory.Run(async delegate
                    {
                        await ThreadHelper.JoinableTaskFactory.SwitchToMainThreadAsync();
                        object ppUnk;
                        Guid cmdSet = GuidList.guidVisual_Micro_StudioCmdSet;
                        if (_profferCommands.FindCommandBar(null, ref cmdSet, PkgCmdIDList.IDM_BAR_BOARDS, out ppUnk) == VSConstants.S_OK)
                        {
                            _VMicroToolBarBoards = ppUnk as Microsoft.VisualStudio.CommandBars.CommandBar;
                            return _VMicroToolBarBoards;
                        }
                        return null;
                    });
                }
                catch
                {
                    return null;
                }
            }
        }

        public CommandBar VMicroToolBarBoardOptions
        {
            get
            {
                if (_VMicroToolBarBoardOptions != null)
                {
                    return _VMicroToolBarBoardOptions;
                }

                try
                {
                    return ThreadHelper.JoinableTaskFactory.Run(async delegate
                    {
                        await ThreadHelper.JoinableTaskFactory.SwitchToMainThreadAsync();
                        object ppUnk;
                        Guid cmdSet = GuidList.guidVisual_Micro_StudioCmdSet;
                        if (_profferCommands.FindCommandBar(null, ref cmdSet, PkgCmdIDList.IDM_BAR_BOARD_OPTIONS, out ppUnk) == VSConstants.S_OK)
                        {
                            _VMicroToolBarBoardOptions = ppUnk as Microsoft.VisualStudio.CommandBars.CommandBar;
                            return _VMicroToolBarBoardOptions;
                        }
                        return null;
                    });
                }
                catch
                {
                    return null;
                }
            }
        }

        public CommandBar VMicroToolBarProgrammers
        {
            get
            {
                if (_VMicroToolBarProgrammers != null)
                {
                    return _VMicroToolBarProgrammers;
                }

                try
                {
                    return ThreadHelper.JoinableTaskFactory.Run(async delegate
                    {
                        await ThreadHelper.JoinableTaskFactory.SwitchToMainThreadAsync();
                        object ppUnk;
                        Guid cmdSet = GuidList.guidVisual_Micro_StudioCmdSet;
                        if (_profferCommands.FindCommandBar(null, ref cmdSet, PkgCmdIDList.IDM_BAR_PROGRAMMER, out ppUnk) == VSConstants.S_OK)
                        {
                            _VMicroToolBarProgrammers = ppUnk as Microsoft.VisualStudio.CommandBars.CommandBar;
                            return _VMicroToolBarProgrammers;
                        }
                        return null;
                    });
                }
                catch
                {
                    return null;
                }
            }
        }

        public CommandBar VMicroToolBarBoardDebugOptions
        {
            get
            {
                if (_VMicroToolBarBoardDebugOptions != null)
                {
                    return _VMicroToolBarBoardDebugOptions;
                }

                try
                {
                    return ThreadHelper.JoinableTaskFactory.Run(async delegate
                    {
                        await ThreadHelper.JoinableTaskFactory.SwitchToMainThreadAsync();
                        object ppUnk;
                        Guid cmdSet = GuidList.guidVisual_Micro_StudioCmdSet;
                        if (_profferCommands.FindCommandBar(null, ref cmdSet, PkgCmdIDList.IDM_BAR_BOARD_DEBUG_OPTIONS, out ppUnk) == VSConstants.S_OK)
                        {
                            _VMicroToolBarBoardDebugOptions = ppUnk as Microsoft.VisualStudio.CommandBars.CommandBar;
                            return _VMicroToolBarBoardDebugOptions;
                        }
                        return null;
                    });
                }
                catch
                {
                    return null;
                }
            }
        }

        public CommandBar VMicroToolBarPorts
        {
            get
            {
                if (_VMicroToolBarPorts != null)
                {
                    return _VMicroToolBarPorts;
                }

                try
                {
                    return ThreadHelper.JoinableTaskFactory.Run(async delegate
                    {
                        await ThreadHelper.JoinableTaskFactory.SwitchToMainThreadAsync();
                        object ppUnk;
                        Guid cmdSet = GuidList.guidVisual_Micro_StudioCmdSet;
                        // The ports bar and the project bar use the ids kept in IDM_BAR_SERIAL and
                        // IDM_BAR_LIBRARY; the other bars use PkgCmdIDList's.
                        if (_profferCommands.FindCommandBar(null, ref cmdSet, IDM_BAR_SERIAL, out ppUnk) == VSConstants.S_OK)
                        {
                            _VMicroToolBarPorts = ppUnk as Microsoft.VisualStudio.CommandBars.CommandBar;
                            return _VMicroToolBarPorts;
                        }
                        return null;
                    });
                }
                catch
                {
                    return null;
                }
            }
        }

        public CommandBar VMicroToolBarProject
        {
            get
            {
                if (_VMicroToolBarProject != null)
                {
                    return _VMicroToolBarProject;
                }

                try
                {
                    return ThreadHelper.JoinableTaskFactory.Run(async delegate
                    {
                        await ThreadHelper.JoinableTaskFactory.SwitchToMainThreadAsync();
                        object ppUnk;
                        Guid cmdSet = GuidList.guidVisual_Micro_StudioCmdSet;
                        if (_profferCommands.FindCommandBar(null, ref cmdSet, IDM_BAR_LIBRARY, out ppUnk) == VSConstants.S_OK)
                        {
                            _VMicroToolBarProject = ppUnk as Microsoft.VisualStudio.CommandBars.CommandBar;
                            return _VMicroToolBarProject;
                        }
                        return null;
                    });
                }
                catch
                {
                    return null;
                }
            }
        }

        private void findKnownCommandBars()
        {
        }

        #endregion VMIcro Toolbar References

        #region vm
        // The project is passed as dynamic, so the engine's overload is chosen at run time from
        // the object's actual type.
        public string VSBuildPropertyEvaluate(object oProjectForEvaluation, string sValue)
        {
            return Helper.AddInApp.GetVSEvaluatedPropertyString((dynamic)oProjectForEvaluation, sValue);
        }
        #endregion

        #endregion User Defined Methods
    }
}
