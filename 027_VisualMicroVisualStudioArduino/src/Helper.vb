' Connects the Arduino sketch tooling to the Visual Studio automation model. OnConnection creates
' the shared AddInApp once and registers it, OnStartupComplete runs the kick-off again, and
' OnBeginShutdown marks shutdown so later callbacks stop early. The host's command callbacks
' arrive in QueryStatus, which decides whether each item is hidden, greyed, enabled or checked,
' and in Exec. Exec serves the dynamic combos through one pattern: a name with _1 asks for the
' list, a non-null varIn is a selection, and both arguments Nothing asks for the current text.
' Shared name caches and the last library picked carry state between calls.
Imports EnvDTE
Imports EnvDTE80
Imports LibShared
Imports System.IO
Imports Visual.Micro.TorneZaAPI
Imports Visual.Micro.Utils

Partial Public Class Helper

    ''' <summary>
    ''' Sentinel caption added as the last entry of the application combo list. Exec compares a
    ''' selected caption against it to open the configuration dialog instead of switching
    ''' application. While the configuration is not valid, it is also returned as the only list
    ''' item.
    ''' </summary>
    Private Const CONFIG_MANAGER_LIST_TEXT As String = "<Configure IDE Locations>"

    ''' <summary>
    ''' the parent visual studio package
    ''' </summary>
    Public Shared VSPackage As Object

    ''' <summary>
    ''' The addin parent
    ''' </summary>
    Private _applicationObject As DTE2
    ''' <summary>
    ''' the fake vs addin
    ''' </summary>
    Private _addInInstance As DTEAddinFake

    ''' <summary>
    ''' A VS event handler to monitor events
    ''' </summary>
    Private commandEvents As EnvDTE.CommandEvents

    ''' <summary>
    ''' The entry point to all frames and panes needed for the IDE
    ''' </summary>
    Public Shared AddInApp As AddInApp

    ''' <summary>
    ''' Connection modes accepted by OnConnection. Only ext_cm_AfterStartup changes behaviour there:
    ''' it runs the kick-off and clears the current sketch cache. Any other value only creates and
    ''' initialises the shared AddInApp when it is missing.
    ''' </summary>
    Public Enum ext_ConnectMode
        ext_cm_UISetup = 0
        ext_cm_AfterStartup = 1
    End Enum


    ''' <summary>
    ''' Instance flag read by QueryStatus. While it is False, every status query treats the boards
    ''' as not valid, which keeps the no-boards configuration command visible and forces the
    ''' platform explorer enabled.
    ''' </summary>
    Private IsSetup As Boolean = False

    Private lastSelectedLib As SketchLibrary
    ''' <summary>
    ''' Library last chosen in the user library combo. Exec reports its caption when the combo asks
    ''' for its current text, and shows a prompt while it is Nothing.
    ''' </summary>
    Private lastSelectedUserLib As SketchLibrary
    ''' <summary>
    ''' Library last chosen in the core library combo. The all-libraries combo writes and reads this
    ''' same field, so a choice in either combo becomes the current text of both.
    ''' </summary>
    Private lastSelectedCoreLib As SketchLibrary
    ''' <summary>
    ''' Library last chosen in the hardware library combo, used only to give that combo its current
    ''' caption.
    ''' </summary>
    Private lastSelectedHardwareLib As SketchLibrary

    ''' <summary>
    ''' Cached board names, built from SketchBase.BoardNames the first time the boards combo is
    ''' served and reused afterwards. The index of a name in this array is used directly as an index
    ''' into SketchBase.Boards.BoardsList. It must therefore be set back to Nothing whenever the
    ''' board set changes, as the application switch in Exec does.
    ''' </summary>
    Friend Shared BoardNamesComboListData As String() = Nothing
    ''' <summary>
    ''' Cached captions for the application combo: every installed application followed by the
    ''' configuration sentinel. Exec rebuilds it only when it is Nothing.
    ''' </summary>
    Friend Shared AppNamesComboListData As List(Of String) = Nothing

    ''' <summary>
    ''' Executed when the addin is deselected in the addin manager
    ''' </summary>
    ''' <param name="custom"></param>
    ''' <remarks></remarks>
    Public Sub OnAddInsUpdate(ByRef custom As System.Array)

    End Sub

    ''' <summary>
    ''' Shared across instances. The first OnConnection that finds it empty fills it, first from the
    ''' directory of the host executable, then from the process's current directory.
    ''' </summary>
    Public Shared VSStartUpPath As String = ""

    ''' <summary>
    ''' Runs when the host loads the add-in, and the order of steps matters. The DTE reference is
    ''' stored before anything reads it, and AddInApp exists before it is registered as dialog
    ''' parent and initialised. The after-startup kick-off runs last, so it sees an initialised
    ''' AddInApp. A failure to construct AddInApp shows a message box and ends the call; later
    ''' errors are traced or shown, never rethrown to the host.
    ''' </summary>
    Public Sub OnConnection(ByVal __applicationObject As DTE2, ByVal connectMode As ext_ConnectMode, ByVal addInInst As Object, ByRef custom As System.Array)
        _applicationObject = __applicationObject

        ' Sets the variable for the whole process, so every tool process the add-in launches
        ' afterwards inherits this CYGWIN setting.
        System.Environment.SetEnvironmentVariable("CYGWIN", "nodosfilewarning")

        ' Fills the path only when it is empty, so a value set by an earlier connection is kept.
        If VSStartUpPath = "" Then
            VSStartUpPath = Path.GetDirectoryName(_applicationObject.Application.FileName)
        End If

        ' In VB a Nothing string compares equal to "", so this also covers GetDirectoryName
        ' returning Nothing for a root path. The process's current directory is then the fallback.
        If VSStartUpPath = "" Then
            VSStartUpPath = System.IO.Directory.GetCurrentDirectory()
        End If

        Try

            ' AddInApp is shared, so it is created only on the first connection. Later
            ' connections, one per loaded solution per the comment below, reuse the existing
            ' instance.
            If AddInApp Is Nothing Then

                Try
                    AddInApp = New AddInApp(_applicationObject, _addInInstance)

                Catch ex As Exception
                    ' Construction failure ends this call before any registration or kick-off.
                    ' AddInApp is never assigned in that case and stays Nothing, so the next
                    ' connection tries to create it again.
                    MsgBox("There was an error creating an instance of the Arduino Extension. Please report this to https://www.vendor.example" & vbCrLf & ex.ToString)
                    Exit Sub
                End Try

                If Not (AddInApp Is Nothing) Then

                    ' tell libshared that the sketcheditor class may call this object for window parent
                    ' for dialogs initialisations
                    SketchBase.ParentWin32window = AddInApp

                    ' These trace lines bracket InitVS in the trace log, so a failure inside it
                    ' shows up between the two markers.
                    AddInApp.TraceWrite("Application", "Begin", False)
                    AddInApp.InitVS()
                    AddInApp.TraceWrite("Status", "Application - Extenders Created", False)

                    Try
                        ' add standard visual studio handlers for file types (ino,pde) so visual studio can jump
                        ' into an edit window if required. Some people are experiencing this not working due to
                        ' triple running of visual studio from shortcut, bat file then as admin. So just reassert here
                        LibShared.LazyInstaller.AddDefaultEditorsVS(_applicationObject.Version, "ino")
                        LibShared.LazyInstaller.AddDefaultEditorsVS(_applicationObject.Version, "pde")
                    Catch ex As Exception
                        AddInApp.TraceWrite("Status", "Application - VS Config Helpers Complete", False)
                    End Try

                End If

            End If

            ' this event occurs whenever a .sln file is loaded, which is
            ' more than just once when visual studio starts, as it will
            ' maybe be called each time a solution has changed.
            If connectMode = ext_ConnectMode.ext_cm_AfterStartup Then 'this is when visual studio has just been run, prior to opening new solution

                ' Tracing has its own guard, so a trace failure cannot skip the kick-off below.
                Try
                    AddInApp.TraceWrite("Mode", "AfterStartup", False)
                Catch
                End Try

                Try

                    ' The kick-off runs before the sketch cache is cleared. If AddinKickOff
                    ' throws, the cache clear is skipped and only the error is traced.
                    AddinKickOff()
                    AddInApp.CurrentSketchCacheClear()
                Catch ex As Exception
                    AddInApp.TraceWrite("Error", "KickOff - Failed " & ex.ToString, False)

                End Try

            End If

        Catch ex As Exception
            ' Outer guard: anything unexpected in the connection sequence becomes a message box
            ' instead of propagating into the host.
            MsgBox("There was an error loading the Arduino addin. Please report this to https://www.vendor.example" & vbCrLf & ex.ToString)
        End Try

    End Sub


    ''' <summary>
    ''' Runs AddinKickOff again once the host reports startup complete. Per the comment, this covers
    ''' a connection that happened before the user session was ready. Any exception is swallowed so
    ''' the host's startup carries on.
    ''' </summary>
    Public Sub OnStartupComplete(ByRef custom As System.Array)

        ' this might be before the user is logged in, so ensure ide setup is done here
        Try

            AddinKickOff()

        Catch
            Return
        End Try

    End Sub


    ''' <summary>
    ''' Sets IsShuttingDown first, so any QueryStatus call during shutdown returns at once and
    ''' leaves status untouched. Then AddInApp shuts down, pending UI work gets a yield, and this
    ''' thread blocks for 500 ms. Any failure, including AddInApp being Nothing, is ignored.
    ''' </summary>
    Public Sub OnBeginShutdown(ByRef custom As System.Array)
        Try
            AddInApp.IsShuttingDown = True

            AddInApp.OnBeginShutdown()
            AddInApp.UIYield()
            Threading.Thread.Sleep(500)
        Catch
        End Try

    End Sub

    ''' <summary>
    ''' Define the UI status on the visual studio menu bar
    ''' </summary>
    ''' <param name="commandName"></param>
    ''' <param name="neededText"></param>
    ''' <param name="status"></param>
    ''' <param name="commandText"></param>
    ''' <remarks></remarks>
    Public Sub QueryStatus(ByVal commandName As String, ByVal neededText As vsCommandStatusTextWanted, ByRef status As vsCommandStatus, ByRef commandText As Object)
        ' Status comes from an ordered series of rules, each of which may set status and leave;
        ' the first rule that matches wins, so moving a block changes results. Global gates run
        ' first, then the UI-ready gate, then the project-independent whitelist, then rules that
        ' depend on the selected sketch project. Flags combine as EnvDTE bit values: Supported Or
        ' Enabled is 3, and adding Latched (4) gives 7, a checked item. An exception leaves status
        ' as last assigned.
        Try
            Dim selectedProject As EnvDTE.Project = Nothing

            ' p is the command name with the shared prefix ending in "Helper." removed, for
            ' example "ToolsUploadVerify". List lookups use p, while a few checks below still
            ' compare the full commandName.
            Dim p = commandName.Replace("Visual.Micro.Visual.Studio.Arduino.Helper.", "")

            ' With no AddInApp, status stays exactly as the caller passed it.
            If AddInApp Is Nothing Then
                Return
            End If

            If AddInApp.IsShuttingDown Then
                Return
            End If

            ' The upgrade command is decided before any board or support checks. It is visible and
            ' enabled while AddInApp.DebugToolEnabled is False, and invisible once that is True.
            If commandName = "Visual.Micro.Visual.Studio.Arduino.Helper.ToolsBUYUpgrade" Then

                If Not AddInApp.DebugToolEnabled Then
                    status = vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusEnabled
                Else
                    status = vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusInvisible
                End If

                Exit Sub
            End If

            ' boardsNotValid becomes True if any of four conditions holds: no current application
            ' or one without boards, IsSetup still False, an invalid configuration, or
            ' SketchBase.SupportBronze being False. It drives only the two commands that follow.
            Dim boardsNotValid As Boolean = False

            If SketchBase.CurrentMCUApplication Is Nothing OrElse SketchBase.CurrentMCUApplication.HasBoards = False Then
                ' we have not found a platform as yet
                boardsNotValid = True
            End If

            If IsSetup = False Then
                ' we have not found a platform as yet
                boardsNotValid = True
            End If

            If AddInApp.VMConfigIsNotValid Then
                boardsNotValid = True
            End If

            If Not SketchBase.SupportBronze Then
                ' if we have not added the required custom projects as yet 
                boardsNotValid = True
            End If

            ' The no-boards configuration command is the mirror image of normal menus: enabled
            ' while boards are not valid, hidden once they are.
            If p = "ToolsConfigurationManagerIfNoBoards" Then
                If boardsNotValid Then
                    status = vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusEnabled
                Else
                    status = vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusInvisible
                End If
                Exit Sub
            End If
            ' The platform explorer is forced enabled while boards are not valid. Otherwise it
            ' falls through and is decided by the role list below, which also contains it.
            If p = "ToolsPlatformExplorer" Then
                If boardsNotValid Then
                    status = vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusEnabled
                    Exit Sub
                End If
            End If

            ' Without SketchBase.SupportBronze, every remaining command is hidden here. Everything
            ' after this point runs only when that flag read True at this check.
            If Not SketchBase.SupportBronze Then
                ' if we have not added the required custom projects as yet 
                status = vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusInvisible
                Exit Sub
            End If

            ' Commands that need a selected sketch project. They are tested only after the project
            ' has been resolved, further down.
            Dim specialMenusHidden As Object = New List(Of String)(New String() _
                                      {
                                          "ArduinoBoardDebugOptionCombo",
                                          "PublishLibraryToSketchBook",
                                          "ToolsDebugVisualDigitalPins",
                                          "ToolsDebugVisualAnalogPins",
                                          "ToolsDebugVisualFreeMemory",
                                          "ToolsAlwaysUseVisualStudioDebugger",
                                          "HelpAddItemImportLocalSources",
                                          "SketchUploadWwwFiles",
                                          "ToolsDebugProjectReset",
                                          "ToolsSetUploadUsingProgrammer",
                                          "DebuggerLocalSerialMonitor",
                                          "StandardDebugSettingsMenu",
                                          "ArduinoDebugLocalSpeedComboBox",
                                          "ArduinoDebugRemoteSpeedComboBox",
                                          "ArduinoDebugLocalPortsComboBox",
                                          "ArduinoDebugRemotePortsComboBox",
                                          "ToolsCreateCustomMIDebuggerJson",
                                          "StandardAddItemArduinoBoardTXT",
                                          "SketchAutoDiscoverIncludesGlobalDefault",
                                          "SketchAutoDiscoverIncludesCache",
                                          "SketchAllowLibrarySourceOverride",
                                          "SketchAutoDiscoverIncludes",
                                          "ViewVMProjectProperties",
                                          "SketchRebuild",
                                          "SketchCompileUpload",
                                          "SketchCompile",
                                          "StandardAddItemArduinoCode",
                                          "StandardAddItemImportAllLibFiles",
                                          "StandardAddItemArduinoLibrary",
                                          "StandardAddItemArduinoLibrary",
                                          "StandardAddItemArduinoCppCode",
                                          "StandardAddItemArduinoCppClass",
                                          "StandardAddItemArduinoSCode",
                                          "StandardAddItemArduinoCCode",
                                          "ProjectMenuAddItemArduinoCode",
                                          "ProjectMenuAddItemArduinoCCode",
                                          "ProjectMenuAddItemArduinoCppCode",
                                          "ProjectAddItemArduinoCppClass",
                                          "StandardAddItemLibsMenuArduino",
                                          "StandardAddItemArduino",
                                          "StandardAddItemLibsMenuUser", "LibsMenuRefresh", "ToolsInstalllLibraryFromLibManager", "ToolsInstallLibraryFromZip", "", "ArduinoCoreLibraryListComboBox", "ArduinoUserLibraryListComboBox"})

            ' menu items that should be bypassed unless user is upgraded
            Dim roleBasedHidden = New List(Of String)({"ToolsInstallVisualMicroGDBDebugger", "ToolsConfigurationManager", "PlatformExplorer", "ToolsPlatformExplorer", "ToolsResetUI",
             "ToolsVisualMicroHome", "ToolsVisualMicroHelp", "VisualMicroHome", "VisualMicroHelp", "VisualMicroHelpDebugWalkthrough", "VisualMicroHelpForum", "VisualMicroHelpAutoUpdate", "VisualMicroReleaseNotes"})

            ' things we will disable if we are using 'simplified mode' a mode they can set in options dialogue
            Dim debugSimpleMenusHidden = New List(Of String)(New String() _
                        {
                        "ToolsDebugVisualDigitalPins",
                            "ToolsDebugVisualAnalogPins",
                            "ToolsDebugVisualFreeMemory",
                            "ToolsDebugProjectReset",
                                          "DebuggerLocalSerialMonitor",
                                          "StandardDebugSettingsMenu",
                                          "ArduinoDebugLocalSpeedComboBox",
                                          "ArduinoDebugRemoteSpeedComboBox",
                                          "ArduinoDebugLocalPortsComboBox",
                                          "ArduinoDebugRemotePortsComboBox"})

            ' things we will disable if not on hacker/trial/paid account
            Dim canRemoveHidden = New List(Of String)({"ToolsIDEFastStart", "StandardAddExistingCore", "StandardAddItemImportAllLibFiles", "StandardAddItemImportAllFiles",
            "StandardAddItemImportAllFiles"})

            ' When simple debug mode is off, the debug-only commands join canRemoveHidden. Those
            ' commands then also fall under the greyed-out rule just below for users without paid
            ' menus.
            If Not AddInApp.DebugSimpleModeEnabled Then
                canRemoveHidden.AddRange(debugSimpleMenusHidden)
            End If

            ' These two import commands are hidden before any other rule runs. The method returns
            ' with only Supported and Invisible set.
            If p = "StandardAddItemImportAllFiles" Or p = "StandardAddItemImportAllLibFiles" Then
                status = vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusInvisible
                Return
            End If

            ' Listed commands stay visible but greyed, Supported without Enabled, while
            ' SketchBase.SupportPaidMenus is False.
            If canRemoveHidden.IndexOf(p) > -1 And Not SketchBase.SupportPaidMenus Then
                status = vsCommandStatus.vsCommandStatusSupported
                Exit Sub
            End If

            ' ToolsResetUI is hidden on host version 14.0 and above. This check runs before the
            ' role list below, which would otherwise enable it.
            If p = "ToolsResetUI" Then
                If _applicationObject.Version >= 14.0 Then
                    ' we cannot make BS panes for VS2015 so menu is suppressed.
                    status = vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusInvisible
                    Exit Sub
                End If
            End If


            ' Role-listed commands are settled here, ahead of the UIIsSet gate, so they get a
            ' status even before the UI is ready. They are enabled with SupportBronze and hidden
            ' without it.
            If roleBasedHidden.IndexOf(p) > -1 Then
                '' if user only has bronze, they can see this, otherwise force upgrade
                If (SketchBase.SupportBronze) Then
                    status = vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusEnabled
                Else
                    status = vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusInvisible
                End If
                Exit Sub
            End If

            ' Until AddInApp.UIIsSet is True, every remaining command keeps the status that was
            ' passed in.
            If Not AddInApp.UIIsSet Then
                Return
            End If

            ' Only plain status requests are answered here. A request that also wants name or
            ' status text falls to the Else branch at the end and gets Unsupported.
            If neededText = vsCommandStatusTextWanted.vsCommandStatusTextWantedNone Then
                ' Commands from other add-ins or the host itself skip this block and leave status
                ' untouched.
                If commandName.IndexOf("Visual.Micro.Visual.Studio.Arduino.Helper.") = 0 Then

                    ' With an invalid configuration, only the application combo survives. Every
                    ' other command gets just the Invisible flag, without Supported.
                    If commandName.IndexOf("MicroAppsComboBox") = -1 AndAlso AddInApp.VMConfigIsNotValid Then
                        status = vsCommandStatus.vsCommandStatusInvisible
                        Exit Sub
                    End If

                    ' p1 is p cut at its first underscore, so per-item commands match their family
                    ' in the whitelist. "SerialPort_COM3" becomes "SerialPort", and
                    ' "ToolsProgrammer_x" becomes "ToolsProgrammer".
                    Dim p1 = p
                    If p1.IndexOf("_") > -1 Then p1 = p1.Substring(0, p1.IndexOf("_"))

                    ' Whitelisted commands do not depend on the selected project. They start as
                    ' Supported Or Enabled, and the checks below only hide them or add Latched.
                    ' Board option combos join by prefix, ignoring case. Every path through this
                    ' block ends in Exit Sub, so none reaches the project-dependent rules.
                    If Array.IndexOf(New String(){"ToolsIDEFastStart",
                                     "ToolsInstallVisualMicroGDBDebugger",
                                     "SketchParallelBuild",
                                    "ToolsDefaultDebugDelayOrDTR",
                                     "ToolsDefaultDebugPerfStats",
                                     "ToolsDefaultDebugInBreakLiveView",
                                     "ToolsUploadAutoOpenSerialMonitor",
                                     "ToolsUploadVerify",
                                     "CompilerExportBinary",
                                     "CompilerIncludeLibraryLocations",
                                     "CompilerIncludeSharedProjectFolders",
                                    "CompilerIncludeProjectFolder",
                                     "CompilerExportWebDebugger",
                                     "CompilerSharedCoresCache",
                                     "CompilerBuildInProjectIntermediate",
                                     "CompilerExportCombinedProjectSourcesAsZipAuto",
                                     "CompilerCopyOutputToProject",
                                     "CompilerExportBinaryAuto",
                                     "CompilerStopOnError",
                                     "CompilerShowBuildProperties",
                                     "CompilerShowBuildFolder",
                                     "BoardOption",
                                     "ToolsUploadVerbose",
                                     "ToolsVerboseMessages",
                                     "ToolsCompilerWarnings",
                                     "ToolsCompilerWarningsLibrary",
                                     "ToolsCompilerWarningsCore",
                                     "ToolsToolsOptions",
                                     "ToolsTutorialMode",
                                     "ToolsDefaultDebugFullSpeedNoThrottle",
                                     "ToolsAllowLibraryDebugging",
                                     "ToolsDefaultDebugBreakPause",
                                     "RecentArduinoProjectsMRU",
                                     "ArduinoOtherSerialPortsComboBox",
                                     "ArduinoSerialPortsComboBox",
                                     "ArduinoBoardsComboBox",
                                     "ArduinoProgrammersListComboBox",
                                     "SerialPort",
                                     "LibFolder",
                                     "LibFolderUser",
                                     "OtherSerialPort",
                                     "Board",
                                     "ToolsProgrammer",
                                     "ToolsSerialMonitor",
                                     "ToolsSerialMonitor2",
                                     "ToolsBurnBootloader",
                                     "ToolsPlatformExplorer",
                                     "SerialMonitor",
                                     "PlatformExplorer",
                                     "ToolsResetUI",
                                     "ToolsSelectedGetCATID",
                                     "ToolsReloadCurrentCore",
                                     "SolutionNewArduinoSketch2",
                                     "SolutionOpenArduinoSketch8bit",
                                     "SolutionOpenArduinoSketch2",
                                     "SolutionNewArduinoSketch",
                                     "SolutionOpenArduinoSketch",
                                     "SolutionAddExistingArduinoSketch",
                                     "FileAddNewArduinoSketch",
                                     "FileAddExistingArduinoSketch",
                                     "StandardNewArduinoSketch",
                                     "MicroAppsComboBox",
                                     "ToolsBUYUpgrade", "ToolsConfigurationManager", "ToolsAtmelStudioProjectDeviceSelection", "ToolsAlwaysUseAtmelStudioDebugger",
                                     "ToolsAlwaysUseDebugger", "ToolsActiveDebugState", "ToolsActiveDebugContinue", "ToolsActiveCodeTakesPriority",
                                     "ToolsSaveBoardPortPerConfig",
                                     "ToolsAutoSwitchBoardPort", "ToolsAutoHideBoardsBarUI", "ToolsManualVsibilityAllBars", "ToolsAutoHideAllBars",
                                     "ToolsAutoHideBoardOptionsBarUI", "ToolsAutoHideProgrammersBarUI", "ToolsAutoHideBoardDebugOptionsBarUI",
                                     "ToolsAutoHidevMicroBarUI", "ToolsAutoHideSerialBarUI", "ToolsAllowVersionLibraryClone", "ToolsAllowProjectLibraryClone",
                                     "ToolsAllowSolutionLibraryClone", "ToolsAllowLibraryEditAndDebug"}, p1) >= 0 _
                        Or p.IndexOf("ArduinoBoardOptionCombo", StringComparison.InvariantCultureIgnoreCase) = 0 Then

                        status = vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusEnabled

                        ' This open command is hidden outright; Invisible is assigned without
                        ' Supported.
                        If p = "SolutionOpenArduinoSketch8bit" Then
                            status = vsCommandStatus.vsCommandStatusInvisible
                            Exit Sub
                        End If

                        ' The programmer combo is hidden only when the board preferences list a
                        ' programmers collection that is empty. A Nothing editor, preferences or
                        ' collection leaves it enabled, and exceptions are ignored.
                        If p = "ArduinoProgrammersListComboBox" Then
                            '' disable the UI if no sofware programmers for a board
                            Try


                                If AddInApp.SketchEditor IsNot Nothing Then
                                    Dim boardPrefs = AddInApp.SketchEditor.getBoardPreferences
                                    If boardPrefs IsNot Nothing Then
                                        If boardPrefs.TargetPlatform.Programmers IsNot Nothing Then
                                            If boardPrefs.TargetPlatform.Programmers.Count = 0 Then
                                                status = vsCommandStatus.vsCommandStatusInvisible
                                                Exit Sub
                                            End If
                                        End If
                                    End If

                                End If

                            Catch ex As Exception

                            End Try

                        End If

                        ' The four clone options share one pattern. Latched mirrors the stored
                        ' setting. Then a host whose version number is below 14 replaces the whole
                        ' status with Invisible, which drops Latched too. Each exits at once,
                        ' skipping the generic latch checks further down.
                        If p = "ToolsAllowSolutionLibraryClone" Then
                            If AddInApp.AppSettings.CloneSolutionLibrarySharedProjectWhenSelected Then status = status + vsCommandStatus.vsCommandStatusLatched
                            Try
                                If SketchBase.VSVersionAsInt(_applicationObject.Version) < 14 Then
                                    status = vsCommandStatus.vsCommandStatusInvisible
                                End If
                            Catch ex As Exception

                            End Try
                            Exit Sub
                        End If

                        If p = "ToolsAllowVersionLibraryClone" Then

                            ' The version clone option becomes Invisible when both solution and
                            ' project library cloning are off.
                            If Not AddInApp.AppSettings.CloneSolutionLibrarySharedProjectWhenSelected And Not AddInApp.AppSettings.CloneProjectLibrarySharedProjectWhenSelected Then
                                status = vsCommandStatus.vsCommandStatusInvisible
                            End If

                            If AddInApp.AppSettings.CloneVersionNumberWithLibraries Then status = status + vsCommandStatus.vsCommandStatusLatched
                            Try
                                If SketchBase.VSVersionAsInt(_applicationObject.Version) < 14 Then
                                    status = vsCommandStatus.vsCommandStatusInvisible
                                End If
                            Catch ex As Exception

                            End Try
                            Exit Sub
                        End If

                        If p = "ToolsAllowProjectLibraryClone" Then
                            If AddInApp.AppSettings.CloneProjectLibrarySharedProjectWhenSelected Then status = status + vsCommandStatus.vsCommandStatusLatched
                            Try
                                If SketchBase.VSVersionAsInt(_applicationObject.Version) < 14 Then
                                    status = vsCommandStatus.vsCommandStatusInvisible
                                End If
                            Catch ex As Exception

                            End Try
                            Exit Sub
                        End If

                        If p = "ToolsAllowLibraryEditAndDebug" Then
                            If AddInApp.AppSettings.CreateLibrarySharedProjectWhenSelected Then status = status + vsCommandStatus.vsCommandStatusLatched
                            Try
                                If SketchBase.VSVersionAsInt(_applicationObject.Version) < 14 Then
                                    status = vsCommandStatus.vsCommandStatusInvisible
                                End If
                            Catch ex As Exception

                            End Try
                            Exit Sub
                        End If

                        ' The serial monitor commands are greyed, Supported only, while no port is
                        ' selected. With a port they keep Supported Or Enabled.
                        If p = "ToolsSerialMonitor" Or p = "ToolsSerialMonitor2" Then
                            If AddInApp.SelectedPort = "" Then
                                status = vsCommandStatus.vsCommandStatusSupported
                            End If
                        End If

                        ' Each toggle in this run adds Latched when its setting is on. Only the
                        ' item whose p matches can change, and adding the flag to the starting
                        ' value 3 gives 7, a checked item.
                        If p = "ToolsAutoHideBoardsBarUI" AndAlso AddInApp.AppSettings.AutoHideBoardsBar Then status = status + vsCommandStatus.vsCommandStatusLatched
                        If p = "ToolsAutoHideBoardOptionsBarUI" AndAlso AddInApp.AppSettings.AutoHideBoardOptionsBar Then status = status + vsCommandStatus.vsCommandStatusLatched
                        If p = "ToolsAutoHideBoardDebugOptionsBarUI" AndAlso AddInApp.AppSettings.AutoHideBoardDebugOptionsBar Then status = status + vsCommandStatus.vsCommandStatusLatched
                        If p = "ToolsAutoHideProgrammersBarUI" AndAlso AddInApp.AppSettings.AutoHideProgrammersBar Then status = status + vsCommandStatus.vsCommandStatusLatched

                        If p = "ToolsActiveCodeTakesPriority" AndAlso AddInApp.AppSettings.AlwaysBuildCodeEditorProject Then status = status + vsCommandStatus.vsCommandStatusLatched

                        If p = "ToolsIDEFastStart" AndAlso AddInApp.AppSettings.IDEFastStart Then status = status + vsCommandStatus.vsCommandStatusLatched

                        If p = "ToolsAutoSwitchBoardPort" AndAlso AddInApp.AppSettings.AutoSwitchBoardPort Then status = status + vsCommandStatus.vsCommandStatusLatched
                        If p = "ToolsSaveBoardPortPerConfig" AndAlso AddInApp.AppSettings.ToolsSaveBoardPortPerConfig Then status = status + vsCommandStatus.vsCommandStatusLatched

                        If p = "ToolsAutoHideSerialBarUI" AndAlso AddInApp.AppSettings.AutoHideSerialBar Then status = status + vsCommandStatus.vsCommandStatusLatched
                        If p = "ToolsAutoHidevMicroBarUI" AndAlso AddInApp.AppSettings.AutoHidevMicroBar Then status = status + vsCommandStatus.vsCommandStatusLatched

                        ' Among programmer items, only the one whose suffix equals the selected
                        ' programmer name latches. For example, "ToolsProgrammer_x" latches when
                        ' SelectedProgrammerName is "x".
                        If p.IndexOf("ToolsProgrammer_") = 0 AndAlso p = "ToolsProgrammer_" & AddInApp.SelectedProgrammerName Then status = status + vsCommandStatus.vsCommandStatusLatched


                        ' Both of these commands are always hidden, while still reported as
                        ' supported.
                        If p = "ToolsAtmelStudioProjectDeviceSelection" Then
                            status = vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusInvisible
                        End If
                        If p = "ToolsAlwaysUseAtmelStudioDebugger" Then
                            status = vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusInvisible
                        End If

                        ' The debug default toggles from here share one rule: in simple debug mode
                        ' they latch from their setting, otherwise they are greyed, Supported
                        ' only. ToolsDefaultDebugBreakPause inverts its setting and latches when
                        ' MicroDebugDefaultBreakPause is False.
                        If p = "ToolsAlwaysUseDebugger" Then
                            If AddInApp.DebugSimpleModeEnabled Then
                                If AddInApp.AppSettings.DebuggerAutoEnable Then status = status + vsCommandStatus.vsCommandStatusLatched
                            Else
                                status = vsCommandStatus.vsCommandStatusSupported
                            End If
                        End If

                        If p = "ToolsDefaultDebugInBreakLiveView" Then
                            If AddInApp.DebugSimpleModeEnabled Then
                                If AddInApp.AppSettings.MicroDebugDefaultInBreakLiveView Then status = status + vsCommandStatus.vsCommandStatusLatched
                            Else
                                status = vsCommandStatus.vsCommandStatusSupported
                            End If
                        End If

                        If p = "ToolsDefaultDebugPerfStats" Then
                            If AddInApp.DebugSimpleModeEnabled Then
                                If AddInApp.AppSettings.MicroDebugDefaultPerfStats Then status = status + vsCommandStatus.vsCommandStatusLatched
                            Else
                                status = vsCommandStatus.vsCommandStatusSupported
                            End If
                        End If

                        If p = "ToolsDefaultDebugDelayOrDTR" Then
                            If AddInApp.DebugSimpleModeEnabled Then
                                If AddInApp.AppSettings.MicroDebugDefaultDebugDelayOrDTR Then status = status + vsCommandStatus.vsCommandStatusLatched
                            Else
                                status = vsCommandStatus.vsCommandStatusSupported
                            End If
                        End If

                        If p = "ToolsDefaultDebugFullSpeedNoThrottle" Then
                            If AddInApp.DebugSimpleModeEnabled Then
                                If AddInApp.AppSettings.MicroDebugDefaultFullSpeedNoThrottle Then status = status + vsCommandStatus.vsCommandStatusLatched
                            Else
                                status = vsCommandStatus.vsCommandStatusSupported
                            End If
                        End If

                        If p = "ToolsAllowLibraryDebugging" Then
                            If AddInApp.DebugSimpleModeEnabled Then
                                If AddInApp.AppSettings.MicroDebugDefaultAllowLibraryDebugging Then status = status + vsCommandStatus.vsCommandStatusLatched
                            Else
                                status = vsCommandStatus.vsCommandStatusSupported
                            End If
                        End If


                        If p = "ToolsDefaultDebugBreakPause" Then
                            If AddInApp.DebugSimpleModeEnabled Then
                                If Not AddInApp.AppSettings.MicroDebugDefaultBreakPause Then status = status + vsCommandStatus.vsCommandStatusLatched
                            Else
                                status = vsCommandStatus.vsCommandStatusSupported
                            End If
                        End If

                        ' The upload and compiler toggles that follow latch straight from their
                        ' AppSettings values, with no mode condition.
                        If p = "ToolsUploadAutoOpenSerialMonitor" Then
                            If AddInApp.AppSettings.UploadAutoOpenSerialMonitor Then status = status + vsCommandStatus.vsCommandStatusLatched
                        End If
                        If p = "ToolsUploadVerify" Then
                            If AddInApp.AppSettings.UploadVerify Then status = status + vsCommandStatus.vsCommandStatusLatched
                        End If

                        If p = "SketchParallelBuild" Then
                            If AddInApp.AppSettings.CompilerParallelBuild Then status = status + vsCommandStatus.vsCommandStatusLatched
                        End If

                        If p = "ToolsUploadVerbose" Then
                            If AddInApp.AppSettings.UploadVerbose Then status = status + vsCommandStatus.vsCommandStatusLatched
                        End If


                        If p = "ToolsVerboseMessages" Then
                            If AddInApp.AppSettings.CompilerVerbose Then status = status + vsCommandStatus.vsCommandStatusLatched
                        End If


                        If p = "ToolsCompilerWarnings" Then
                            If AddInApp.AppSettings.CompilerVerboseWarnings Then status = status + vsCommandStatus.vsCommandStatusLatched
                        End If

                        If p = "ToolsCompilerWarningsLibrary" Then
                            If AddInApp.AppSettings.CompilerVerboseWarningsLibrary Then status = status + vsCommandStatus.vsCommandStatusLatched
                        End If
                        If p = "ToolsCompilerWarningsCore" Then
                            If AddInApp.AppSettings.CompilerVerboseWarningsCore Then status = status + vsCommandStatus.vsCommandStatusLatched
                        End If


                        If p = "CompilerStopOnError" Then
                            If AddInApp.AppSettings.CompilerStopOnError Then status = status + vsCommandStatus.vsCommandStatusLatched
                        End If
                        If p = "CompilerShowBuildProperties" Then
                            If AddInApp.AppSettings.CompilerShowBuildProperties Then status = status + vsCommandStatus.vsCommandStatusLatched
                        End If
                        If p = "CompilerShowBuildFolder" Then
                            If AddInApp.AppSettings.CompilerShowBuildFolder Then status = status + vsCommandStatus.vsCommandStatusLatched
                        End If
                        If p = "CompilerIncludeProjectFolder" Then
                            If AddInApp.AppSettings.CompilerIncludeProjectFolder Then status = status + vsCommandStatus.vsCommandStatusLatched
                        End If
                        If p = "CompilerIncludeSharedProjectFolders" Then
                            If AddInApp.AppSettings.CompilerIncludeSharedProjectFolders Then status = status + vsCommandStatus.vsCommandStatusLatched
                        End If

                        If p = "CompilerIncludeLibraryLocations" Then
                            If AddInApp.AppSettings.CompilerIncludeLibraryLocations Then status = status + vsCommandStatus.vsCommandStatusLatched
                        End If

                        If p = "CompilerSharedCoresCache" Then
                            If AddInApp.AppSettings.CompilerSharedCoresCache Then status = status + vsCommandStatus.vsCommandStatusLatched
                        End If

                        If p = "CompilerCopyOutputToProject" Then
                            If AddInApp.AppSettings.CompilerCopyOutputToProject Then status = status + vsCommandStatus.vsCommandStatusLatched
                        End If
                        If p = "CompilerExportCombinedProjectSourcesAsZipAuto" Then
                            If AddInApp.AppSettings.CompilerExportCombinedProjectZipAuto Then status = status + vsCommandStatus.vsCommandStatusLatched
                        End If

                        ' The web debugger export follows the debug-mode rule, not the plain
                        ' compiler rule, so it is greyed outside simple debug mode.
                        If p = "CompilerExportWebDebugger" Then
                            If AddInApp.DebugSimpleModeEnabled Then
                                If AddInApp.AppSettings.CompilerExportWebDebugger Then status = status + vsCommandStatus.vsCommandStatusLatched
                            Else
                                status = vsCommandStatus.vsCommandStatusSupported
                            End If
                        End If

                        If p = "CompilerExportBinaryAuto" Then
                            If AddInApp.AppSettings.CompilerExportBinaryAuto Then status = status + vsCommandStatus.vsCommandStatusLatched
                        End If

                        ' Continue is enabled only when three things hold: a debug listener
                        ' exists, debugging is active, and the listener is in a break state.
                        ' Debugging counts as active when the listener is in debug mode or the
                        ' host debugger has left design mode. Other cases, and errors reading the
                        ' listener, grey it. With no listener it is hidden.
                        If p = "ToolsActiveDebugContinue" Then
                            If AddInApp.ActiveDebugListener IsNot Nothing Then
                                Try
                                    If AddInApp.ActiveDebugListener.InDebugMode = True Or _applicationObject.Debugger.CurrentMode <> EnvDTE.dbgDebugMode.dbgDesignMode Then
                                        If AddInApp.ActiveDebugListener.InBreakState Then
                                            status = vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusEnabled
                                        Else
                                            status = vsCommandStatus.vsCommandStatusSupported
                                        End If
                                    Else
                                        status = vsCommandStatus.vsCommandStatusSupported
                                    End If
                                Catch ex As Exception
                                    status = vsCommandStatus.vsCommandStatusSupported
                                End Try
                            Else
                                If _applicationObject.Debugger.CurrentMode <> EnvDTE.dbgDebugMode.dbgDesignMode Then
                                    status = vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusInvisible
                                Else
                                    status = vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusInvisible
                                End If
                            End If

                            Exit Sub
                        End If

                        ' The active debug state item is enabled whenever debugging is active,
                        ' through the listener or, without one, through the host debugger leaving
                        ' design mode. In that case the status query also enables
                        ' AddInApp.BtnDebugActiveState as a side effect. Otherwise, or on an
                        ' error, the item is hidden.
                        If p = "ToolsActiveDebugState" Then

                            If AddInApp.ActiveDebugListener IsNot Nothing Then
                                Try
                                    If AddInApp.ActiveDebugListener.InDebugMode = True Or _applicationObject.Debugger.CurrentMode <> EnvDTE.dbgDebugMode.dbgDesignMode Then
                                        status = vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusEnabled
                                        If AddInApp.BtnDebugActiveState IsNot Nothing Then
                                            Try
                                                AddInApp.BtnDebugActiveState.Enabled = True
                                            Catch ex As Exception

                                            End Try
                                        End If

                                    Else
                                        status = vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusInvisible
                                    End If
                                Catch ex As Exception
                                    status = vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusInvisible
                                End Try
                            Else
                                If _applicationObject.Debugger.CurrentMode <> EnvDTE.dbgDebugMode.dbgDesignMode Then
                                    status = vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusEnabled

                                    If AddInApp.BtnDebugActiveState IsNot Nothing Then
                                        Try
                                            AddInApp.BtnDebugActiveState.Enabled = True
                                        Catch ex As Exception

                                        End Try
                                    End If

                                Else
                                    status = vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusInvisible
                                End If
                            End If

                            Exit Sub
                        End If

                        If p = "ToolsTutorialMode" AndAlso AddInApp.AppSettings.MicroTutorialMode Then status = status + vsCommandStatus.vsCommandStatusLatched

                        ' A port item latches when its suffix equals the selected port with dots
                        ' turned into underscores. This is the same form Exec builds when
                        ' selecting a port, so a selected "a.b" matches "SerialPort_a_b".
                        If p.IndexOf("SerialPort_") = 0 AndAlso p = "SerialPort_" & AddInApp.SelectedPort.Replace(".", "_") Then status = status + vsCommandStatus.vsCommandStatusLatched

                        ' A board item latches when its suffix is the macro-friendly form of the
                        ' default board's name.
                        If p.IndexOf("VMBoard__") = 0 AndAlso p = "VMBoard__" & AddInApp.MakeMacroFriendlyBoardName(AddInApp.DefaultBoard.BoardName) Then status = status + vsCommandStatus.vsCommandStatusLatched

                        ' Board option combos are numbered from 1. The number is taken after the
                        ' prefix and cut at the first underscore: "ArduinoBoardOptionCombo3_1"
                        ' gives "3_1", then "3", which selects ElementAt(2). A missing or
                        ' unparsable number leaves 0 and hides the item.
                        If p.IndexOf("ArduinoBoardOptionCombo") = 0 Then
                            Dim boardMenuIndex As String = p.Replace("ArduinoBoardOptionCombo", "")
                            Dim intuBoardMenuIndex As Integer = 0
                            ' support extensions over 1
                            If boardMenuIndex.IndexOf("_") > -1 Then boardMenuIndex = boardMenuIndex.Substring(0, boardMenuIndex.IndexOf("_"))
                            Integer.TryParse(boardMenuIndex, intuBoardMenuIndex)
                            ' board index should never be null.
                            If intuBoardMenuIndex = 0 Then
                                status = vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusInvisible
                                Exit Sub
                            End If

                            ' The combo is hidden when the default board is missing, when its
                            ' platform's custom menus are missing, when there is no current menu
                            ' set, or when the index runs past the menu count. For example, with 2
                            ' menus, combo 3 is hidden.
                            Dim deffoBoard As Board
                            deffoBoard = AddInApp.DefaultBoard

                            If deffoBoard Is Nothing Then
                                status = vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusInvisible
                                Exit Sub
                            End If

                            If deffoBoard.TargetPlatform Is Nothing OrElse deffoBoard.TargetPlatform.CustomMenus Is Nothing Then
                                status = vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusInvisible
                                Exit Sub
                            End If

                            If AddInApp.VMBoardOptionsCurrentMenuItems Is Nothing Then
                                status = vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusInvisible
                                Exit Sub
                            End If

                            If intuBoardMenuIndex > AddInApp.VMBoardOptionsCurrentMenuItems.Count Then
                                status = vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusInvisible
                                Exit Sub
                            End If
                            Dim menu = AddInApp.VMBoardOptionsCurrentMenuItems.ElementAt(intuBoardMenuIndex - 1)

                            ' The cpu menu never gets a combo. Neither does the menu whose key
                            ' equals the board's vm.board_menu_variation value.
                            If menu.Key = "cpu" Then
                                status = vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusInvisible
                                Exit Sub
                            End If

                            menu = AddInApp.VMBoardOptionsCurrentMenuItems.ElementAt(intuBoardMenuIndex - 1)

                            If menu.Key = deffoBoard.get("vm.board_menu_variation") Then
                                status = vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusInvisible
                                Exit Sub
                            End If
                            ' The list-provider command, ending in _1, keeps its default text. The
                            ' main combo receives the menu key as its command text.
                            If Not (p.EndsWith("_1")) Then
                                commandText = AddInApp.VMBoardOptionsCurrentMenuItems.ElementAt(intuBoardMenuIndex - 1).Key
                            End If

                            Exit Sub

                        End If

                        ' A board option item is hidden when its decoded name is not among the
                        ' custom menu values of the selected board's platform. When the platform
                        ' or its menus are missing, the item stays enabled.
                        If p.IndexOf("BoardOption_") = 0 Then
                            Dim boardopt = p.Replace("BoardOption_", "")
                            Dim currentBoard = AddInApp.SketchEditor.SelectedBoard
                            If currentBoard.TargetPlatform IsNot Nothing AndAlso currentBoard.TargetPlatform.CustomMenus IsNot Nothing Then
                                Dim menueachs = currentBoard.TargetPlatform.CustomMenus.getValues
                                Dim boardoption = AddInApp.RevertMacroFriendlyBoardName(boardopt)
                                If Not menueachs.ContainsKey(boardoption) Then
                                    status = vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusInvisible
                                End If
                            End If
                            Exit Sub
                        End If

                        ' Library folder items are hidden when no solution project is active.
                        ' Names containing _VMP_ are tied to a platform: they are hidden unless
                        ' the lowercased command name ends with the current platform name, read
                        ' from the editor's board or else the default board. An empty platform
                        ' name leaves them visible.
                        If p.IndexOf("LibFolder_") = 0 Or p.IndexOf("LibFolderUser_") = 0 Then
                            Try
                                If _applicationObject.ActiveSolutionProjects.Length = 0 Then status = status + vsCommandStatus.vsCommandStatusInvisible

                                If p.IndexOf("_VMP_") > 0 Then
                                    ' this is a platform specific library, see if it can be banished
                                    Dim sCurrentPlatform As String = ""
                                    If AddInApp.SketchEditor IsNot Nothing Then
                                        sCurrentPlatform = AddInApp.SketchEditor.SelectedBoard.get("vm.platformname.name")
                                    Else
                                        sCurrentPlatform = AddInApp.DefaultBoard.get("vm.platformname.name")
                                    End If
                                    If sCurrentPlatform <> "" Then
                                        If Not (p.ToLower.EndsWith(sCurrentPlatform)) Then
                                            status = status Or vsCommandStatus.vsCommandStatusInvisible
                                        End If
                                    End If

                                End If

                            Catch ex As Exception

                            End Try

                        End If

                        Exit Sub
                    End If

                    ' From here on, status depends on the active or startup project. Resolving it
                    ' also calls SwitchBoardIfRequired for sketch projects, so a status query can
                    ' change the selected board. Any failure leaves the sketch flag False.
                    Dim selectedProjectIsSketch As Boolean = False

                    Try

                        selectedProject = AddInApp.ActiveOrStartUpProject

                        selectedProjectIsSketch = AddInApp.IsSketchProject(selectedProject)

                        If selectedProjectIsSketch Then
                            AddInApp.SwitchBoardIfRequired(True, selectedProject)
                        End If

                    Catch ex As Exception


                    End Try

                    ' debugSimpleMenuBypassForSketch starts as "the project is a sketch". It is
                    ' cleared for the debug-only commands when simple debug mode is off, so those
                    ' count as not applicable even inside a sketch.
                    Dim debugSimpleMenuBypassForSketch As Boolean = selectedProjectIsSketch

                    If Not AddInApp.DebugSimpleModeEnabled And debugSimpleMenusHidden.Contains(p) Then
                        debugSimpleMenuBypassForSketch = False
                        '' else if user wants to force debug menus visible, cascade down below:
                    End If

                    ' Inside a sketch project the command starts as enabled, and the debug option
                    ' combos then narrow it. Any exception in this block hides the item.
                    If debugSimpleMenuBypassForSketch Then
                        status = vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusEnabled
                        Try
                            ' Debug option combos parse their index like the board option combos:
                            ' "ArduinoBoardDebugOptionCombo2_1" yields 2 and reads ElementAt(1).
                            ' The item is hidden for index 0, missing board preferences, missing
                            ' debug menus, or an index past the menu count.
                            If p.IndexOf("ArduinoBoardDebugOptionCombo") = 0 Then

                                Dim boardMenuIndex As String = p.Replace("ArduinoBoardDebugOptionCombo", "")
                                Dim intuBoardMenuIndex As Integer = 0

                                If boardMenuIndex.IndexOf("_") > -1 Then boardMenuIndex = boardMenuIndex.Substring(0, boardMenuIndex.IndexOf("_"))
                                Integer.TryParse(boardMenuIndex, intuBoardMenuIndex)

                                ' board index should never be null.
                                If intuBoardMenuIndex = 0 Then
                                    status = vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusInvisible
                                    Exit Sub
                                End If
                                Dim board = AddInApp.BuilderWrapperCreate(selectedProject).boardPreferences

                                If board Is Nothing Then
                                    status = vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusInvisible
                                    Exit Sub
                                End If

                                If board.CustomDebugMenus Is Nothing Then
                                    status = vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusInvisible
                                    Exit Sub
                                End If

                                If AddInApp.VMBoardDebugOptionsCurrentMenuItems Is Nothing Then
                                    status = vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusInvisible
                                    Exit Sub
                                End If

                                If intuBoardMenuIndex > AddInApp.VMBoardDebugOptionsCurrentMenuItems.Count Then
                                    status = vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusInvisible
                                    Exit Sub
                                End If

                                ' if its the first arudino debug menu, dont disable it even if it only ever has just one value
                                ' only disable for cascading items > 1
                                If intuBoardMenuIndex > 1 Then

                                    ' Combos after the first are cascading menus tied to the
                                    ' chosen debugger type. propKey is the project's
                                    ' debugger_type. If it is empty and auto-enable is on, it
                                    ' becomes "universal" when the solution platform name contains
                                    ' "debug", otherwise "none". A combo stays only if its menu
                                    ' key contains propKey or vm_disable_optimization: with
                                    ' "universal", key "universal_speed" stays and "serial_speed"
                                    ' hides. An empty propKey matches every key, because
                                    ' IndexOf("") is 0.
                                    Dim propKey = AddInApp.GetProjectBoardDebugOptionProperty("debugger_type", selectedProject, board)
                                    If propKey = "" AndAlso AddInApp.AppSettings.DebuggerAutoEnable Then
                                        ' if the user said or we decided 'iChooseGdb' then auto enable debug activities
                                        Try


                                            If AddInApp.GetSolutionPlatform.ToLower.Contains("debug") Then
                                                propKey = "universal"
                                            Else
                                                propKey = "none"
                                            End If

                                        Catch ex As Exception
                                        End Try

                                    End If

                                    Dim testKey = board.CustomDebugMenus.getKeys(intuBoardMenuIndex - 1)
                                    If testKey.IndexOf(propKey) = -1 And Not testKey.Contains("vm_disable_optimization") Then
                                        ' this is not the cascading menu we are looking for
                                        status = vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusInvisible
                                        Exit Sub
                                    End If

                                End If
                                Try

                                    ' A menu with no values is hidden. A failure while reading it
                                    ' is ignored and the item keeps its status.
                                    Dim menu = AddInApp.VMBoardDebugOptionsCurrentMenuItems.ElementAt(intuBoardMenuIndex - 1)
                                    ' bugfix to remove top level debugger menus when no debuggers with smart menu manager

                                    If menu.Value.Count = 0 Then
                                        status = vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusInvisible
                                        Exit Sub
                                    End If
                                Catch ex As Exception

                                End Try

                                ' As with the board option combos, only the main combo, not the _1
                                ' list provider, receives the menu key as its text.
                                If Not (p.EndsWith("_1")) Then
                                    commandText = AddInApp.VMBoardDebugOptionsCurrentMenuItems.ElementAt(intuBoardMenuIndex - 1).Key
                                End If

                                Exit Sub

                            End If

                            ' Debug option items need a selected project. They are hidden when
                            ' their decoded name is not a key of the board's debug menu values,
                            ' and stay enabled when the board has no debug menus.
                            If p.IndexOf("BoardDebugOption_") = 0 Then

                                If selectedProject Is Nothing Then
                                    status = vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusInvisible
                                    Exit Sub
                                End If

                                Dim boardopt = p.Replace("BoardDebugOption_", "")
                                Dim board = AddInApp.BuilderWrapperCreate(selectedProject).boardPreferences


                                If board.CustomDebugMenus IsNot Nothing Then
                                    Dim menueachs = board.CustomDebugMenus.getValues
                                    Dim boardoption = AddInApp.RevertMacroFriendlyBoardName(boardopt)
                                    If Not menueachs.ContainsKey(boardoption) Then
                                        status = vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusInvisible
                                    End If
                                End If
                                Exit Sub
                            End If

                        Catch ex As Exception
                            status = vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusInvisible
                            Exit Sub
                        End Try

                    End If

                    ' These commands need a sketch project and are hidden without one, or without
                    ' SupportBronze. With one they start enabled and the checks below refine a
                    ' few. The rest fall through to the command-name rules that follow the block.
                    If specialMenusHidden.Contains(p) Then

                        If Not SketchBase.SupportBronze Then
                            ' if we have not added the required custom projects as yet 
                            debugSimpleMenuBypassForSketch = False
                        End If

                        If debugSimpleMenuBypassForSketch Then
                            status = vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusEnabled

                            ' Publishing requires the selected Solution Explorer item to be a
                            ' library. For an item with children, its library.properties child
                            ' gives the folder. For a leaf, the file's folder is used, stepping up
                            ' one level from a folder named src, and that folder must contain
                            ' library.properties. An empty result or any exception hides the item.
                            If p = "PublishLibraryToSketchBook" Then
                                Try
                                    Dim libraryFolder As String = ""
                                    Dim selectedItem As Object = AddInApp.GetSelectedSolutionExplorerItem()
                                    Dim childItems As EnvDTE.UIHierarchyItems = selectedItem.UIHierarchyItems
                                    If childItems.Count > 0 Then
                                        If childItems.Item("library.properties") IsNot Nothing Then
                                            libraryFolder = Path.GetDirectoryName(CType(childItems.Item("library.properties").Object, EnvDTE.ProjectItem).FileNames(0))
                                        End If
                                    Else
                                        libraryFolder = Path.GetDirectoryName(CType(selectedItem.Object, EnvDTE.ProjectItem).FileNames(0))
                                        If Path.GetFileNameWithoutExtension(libraryFolder) = "src" Then
                                            libraryFolder = New DirectoryInfo(libraryFolder).Parent.FullName
                                        End If
                                        Dim libraryDir As New DirectoryInfo(libraryFolder)
                                        If libraryDir.GetFiles("library.properties").Count() = 0 Then
                                            libraryFolder = ""
                                        End If
                                    End If
                                    If libraryFolder <> "" Then
                                        status = vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusEnabled
                                    Else
                                        status = vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusInvisible
                                    End If
                                Catch ex As Exception
                                    status = vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusInvisible
                                End Try
                                Exit Sub
                            End If

                            ' The three debug view items latch when the project's matching
                            ' debug.view property is the string "1". Outside simple debug mode
                            ' they are greyed.
                            If p = "ToolsDebugVisualDigitalPins" Then
                                If AddInApp.DebugSimpleModeEnabled Then
                                    If AddInApp.GetProjectStringProperty("debug.view.DigitalPins", selectedProject) = "1" Then status = status + vsCommandStatus.vsCommandStatusLatched
                                Else
                                    status = vsCommandStatus.vsCommandStatusSupported
                                End If
                                Exit Sub
                            End If

                            If p = "ToolsDebugVisualAnalogPins" Then
                                If AddInApp.DebugSimpleModeEnabled Then
                                    If AddInApp.GetProjectStringProperty("debug.view.AnalogPins", selectedProject) = "1" Then status = status + vsCommandStatus.vsCommandStatusLatched
                                Else
                                    status = vsCommandStatus.vsCommandStatusSupported
                                End If
                                Exit Sub
                            End If

                            If p = "ToolsDebugVisualFreeMemory" Then
                                If AddInApp.DebugSimpleModeEnabled Then
                                    If AddInApp.GetProjectStringProperty("debug.view.FreeMemory", selectedProject) = "1" Then status = status + vsCommandStatus.vsCommandStatusLatched
                                Else
                                    status = vsCommandStatus.vsCommandStatusSupported
                                End If
                                Exit Sub
                            End If

                            ' Latches from AppSettings.DebuggerGdbEnabled whatever the debug mode.
                            If p = "ToolsAlwaysUseVisualStudioDebugger" Then
                                If AddInApp.AppSettings.DebuggerGdbEnabled Then status = status + vsCommandStatus.vsCommandStatusLatched
                                Exit Sub
                            End If

                            ' The next three project toggles latch from per-project getters on
                            ' AddInApp, each called for the selected project.
                            If p = "SketchAutoDiscoverIncludes" Then
                                If AddInApp.GetProjectAutoDiscoverIncludes(selectedProject) Then status = status + vsCommandStatus.vsCommandStatusLatched
                                Exit Sub
                            End If

                            If p = "SketchAllowLibrarySourceOverride" Then
                                If AddInApp.GetSketchAllowLibrarySourceOverride(selectedProject) Then status = status + vsCommandStatus.vsCommandStatusLatched
                                Exit Sub
                            End If

                            If p = "SketchAutoDiscoverIncludesCache" Then
                                If AddInApp.GetProjectAutoDiscoverIncludesCache(selectedProject) Then status = status + vsCommandStatus.vsCommandStatusLatched
                                Exit Sub
                            End If

                            ' Upload via programmer latches when the board option
                            ' vm.upload.useprogrammer reads "1" for the project. A failure while
                            ' reading it leaves an empty string, so the item does not latch.
                            If p = "ToolsSetUploadUsingProgrammer" Then
                                Dim useProgrammer As String = ""
                                Try
                                    useProgrammer = AddInApp.GetProjectBoardOptionProperty("vm.upload.useprogrammer", selectedProject, AddInApp.SketchEditor.getBoardPreferences())
                                Catch ex As Exception
                                End Try
                                If useProgrammer = "1" Then status = status + vsCommandStatus.vsCommandStatusLatched
                                Exit Sub
                            End If
                        Else
                            ''disable menu items like retun false here
                            status = vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusInvisible
                            Exit Sub
                        End If
                    End If

                    ' The debug tool launcher needs three things, or it is hidden: a sketch
                    ' project allowed by the debug rule, a non-empty debug.tool on the editor's
                    ' selected board, and SupportPaidMenus.
                    If commandName = "Visual.Micro.Visual.Studio.Arduino.Helper.SketchLaunchDebugTool" Then
                        Dim debugtoolExists As Boolean = False

                        If debugSimpleMenuBypassForSketch AndAlso Not String.IsNullOrEmpty(AddInApp.SketchEditor.SelectedBoard.get("debug.tool")) Then
                            debugtoolExists = True
                        End If
                        If debugtoolExists And SketchBase.SupportPaidMenus Then
                            status = vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusEnabled
                        Else
                            status = vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusInvisible
                        End If
                        Exit Sub
                    End If

                    ' The www upload is enabled when the default board sets upload.via_ssh to
                    ' "true" or defines a tools.wwwfiles.cmd pattern. With neither, outside a
                    ' sketch, or on any error, it is hidden.
                    If commandName = "Visual.Micro.Visual.Studio.Arduino.Helper.SketchUploadWwwFiles" Then

                        If debugSimpleMenuBypassForSketch Then
                            Try
                                Dim usingSsh As Boolean
                                ' if this command will upload to persistent memeory
                                If AddInApp.DefaultBoard.get("upload.via_ssh").Equals("true") Then usingSsh = True

                                Dim toolaction As String = "wwwfiles"
                                Dim toolactiondot As String = "tools." & toolaction

                                If AddInApp.DefaultBoard.[get](toolactiondot & ".cmd") <> "" Then
                                    usingSsh = True
                                End If

                                If usingSsh Then
                                    status = vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusEnabled
                                Else
                                    status = vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusInvisible
                                End If
                            Catch ex As Exception
                                status = vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusInvisible
                            End Try
                        Else
                            status = vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusInvisible
                        End If
                        Exit Sub
                    End If

                    ' these menus should only be available in very specific instances
                    If commandName = "Visual.Micro.Visual.Studio.Arduino.Helper.SketchUploadLastBuild" Then

                        ' Uploading the last build is offered only for sketch projects that pass
                        ' the debug rule.
                        If debugSimpleMenuBypassForSketch Then
                            status = vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusEnabled
                        Else
                            status = vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusInvisible
                        End If
                        Exit Sub
                    End If

                    ' Adding an existing core does not depend on the project: it is enabled with
                    ' SupportBronze and greyed without it.
                    If commandName = "Visual.Micro.Visual.Studio.Arduino.Helper.StandardAddExistingCore" Then
                        If SketchBase.SupportBronze Then
                            status = vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusEnabled
                        Else
                            status = vsCommandStatus.vsCommandStatusSupported
                        End If
                        Exit Sub
                    End If


                    Try
                        ' Inside a sketch, import-all is enabled with paid menus and greyed
                        ' without them. Outside a sketch it is hidden.
                        If commandName = "Visual.Micro.Visual.Studio.Arduino.Helper.StandardAddItemImportAllFiles" Then
                            If debugSimpleMenuBypassForSketch Then
                                If Not SketchBase.SupportPaidMenus Then
                                    status = vsCommandStatus.vsCommandStatusSupported
                                Else
                                    status = vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusEnabled
                                End If
                            Else
                                status = vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusInvisible
                            End If
                            Exit Sub
                        End If

                    Catch ex As Exception
                    End Try

                    Try
                        ' Show-all follows the plain sketch rule: enabled in a sketch, hidden
                        ' elsewhere.
                        If commandName = "Visual.Micro.Visual.Studio.Arduino.Helper.StandardAddItemShowAllFiles" Then
                            If debugSimpleMenuBypassForSketch Then
                                status = vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusEnabled
                            Else
                                status = vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusInvisible
                            End If
                            Exit Sub
                        End If

                    Catch ex As Exception
                    End Try


                    ' Every other StandardAddItem command is caught here by prefix. The specific
                    ' StandardAddItem checks above must stay before this line, or this rule would
                    ' decide them first.
                    If commandName.IndexOf("Visual.Micro.Visual.Studio.Arduino.Helper.StandardAddItem") = 0 Then
                        If debugSimpleMenuBypassForSketch Then
                            status = vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusEnabled
                        Else
                            status = vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusInvisible
                        End If
                        Exit Sub
                    End If

                    ' The remaining prefixed commands are enabled in a sketch project with
                    ' SupportBronze and reported Unsupported without it. Outside a sketch, status
                    ' keeps whatever value was passed in.
                    If selectedProjectIsSketch Then
                        If SketchBase.SupportBronze Then
                            status = vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusEnabled
                        Else
                            status = vsCommandStatus.vsCommandStatusUnsupported
                        End If
                    End If

                End If

            Else
                ' Requests that ask for command text are declined with Unsupported.
                status = vsCommandStatus.vsCommandStatusUnsupported
            End If
        Catch ex As Exception

        End Try
    End Sub

    Public Shared McuApiLoaded As Boolean = False


    ''' <summary>
    ''' Shared generator for RandomCanDo, created once per process.
    ''' </summary>
    Private Shared rNag As New Random()
    Private Shared rNagged As Boolean = False

    ''' <summary>
    ''' Returns True on a random subset of calls, but never twice in a row. After a True, the next
    ''' call resets the flag and returns False without drawing. Otherwise a draw below 0.35 sets the
    ''' flag, so about 35 of every 100 eligible calls return True. Example: draw 0.2 gives True; the
    ''' next call gives False with no draw; draw 0.9 then gives False.
    ''' </summary>
    Public Shared Function RandomCanDo() As Boolean
        If rNagged Then
            rNagged = False
            Return rNagged
        End If

        If rNag.NextDouble < 0.35F Then rNagged = True

        Return rNagged

    End Function


    Public Sub Exec(ByVal commandName As String, ByVal executeOption As vsCommandExecOption, ByRef varIn As Object, ByRef varOut As Object, ByRef handled As Boolean)
        ' Serves one command run or one combo data request. Only the default execute option is
        ' processed. handled is then set True before the early returns, so those returns still
        ' tell the host the command was consumed. Commands not matched below reach
        ' AddInApp.ExecCmd, and a result of -1 from it hands the command back to the host.
        handled = False

        Try
            If executeOption = vsCommandExecOption.vsCommandExecOptionDoDefault Then

                handled = True

                ' With no AddInApp, or before the UI is set, the command is consumed without any
                ' action.
                If AddInApp Is Nothing Then Return
                If AddInApp.UIIsSet = False Then Return

                If commandName.IndexOf("Visual.Micro.Visual.Studio.Arduino.Helper.") = 0 Then

                    Dim p = commandName.Replace("Visual.Micro.Visual.Studio.Arduino.Helper.", "")

                    ' The recent projects list returns a fixed three-entry array on the list
                    ' request. A selection shows the selected text in a message box.
                    If commandName.IndexOf("RecentArduinoProjectsMRU") > -1 Then

                        Dim c = {"c:\file1.txt", "c:\file2.txt", "c:\file3.txt"}

                        If commandName.IndexOf("_1") > -1 Then
                            varOut = c
                            ' sadly the IDE does not care, nor respond to me setting commandText
                        ElseIf varIn IsNot Nothing Then
                            MsgBox(CStr(varIn))
                        End If

                        Exit Sub
                    End If

                    ' The application combo is served only when SketchBase.HasMcuApps is True;
                    ' otherwise the command is consumed with no output.
                    If commandName.IndexOf("MicroAppsComboBox") > -1 Then

                        If SketchBase.HasMcuApps Then

                            If commandName.IndexOf("_1") > -1 Then ' this gets the apps combolist

                                ' With an invalid configuration, the list holds only the
                                ' configuration sentinel, so opening the dialog is the only
                                ' choice.
                                If AddInApp.VMConfigIsNotValid Then
                                    Dim n2 As New List(Of String)
                                    n2.Add(CONFIG_MANAGER_LIST_TEXT)
                                    varOut = n2.ToArray()
                                Else


                                    ' Captions come from every installed application, in the order
                                    ' the collection yields them, followed by the sentinel. The
                                    ' list is cached in the shared AppNamesComboListData until
                                    ' something sets it back to Nothing.
                                    If AppNamesComboListData Is Nothing Then
                                        AppNamesComboListData = New List(Of String)
                                        For Each app As MCUApplication In SketchBase.mcuApplications.InstalledApps.Values
                                            AppNamesComboListData.Add(app.getCaption)
                                        Next
                                        ' offer the user the option to 'Configure IDE/Application Locations' as a list item
                                        ' This way they can upgrade before adding themselves if they want.
                                        AppNamesComboListData.Add(CONFIG_MANAGER_LIST_TEXT)
                                    End If

                                    varOut = AppNamesComboListData.ToArray()
                                End If

                            Else

                                ' so the user has selected an app from the combolist or called this function from code or macro, so we can set it to anything we want .. as long as we return an array on the UI call above.
                                If varIn IsNot Nothing Then

                                    Try

                                        ' Selecting the sentinel opens the configuration dialog
                                        ' with the current caption preselected. If the dialog
                                        ' reports a change, AddInApp is told through
                                        ' McuAppConfigChanged and OnAddInPropertiesChanged.
                                        If varIn = CONFIG_MANAGER_LIST_TEXT Then

                                            Dim AppCaption As String = ""
                                            If SketchBase.CurrentMCUApplication IsNot Nothing Then AppCaption = SketchBase.CurrentMCUApplication.getCaption

                                            Dim temp = New AddinDialogs
                                            temp.DefaultMcuAppKey = AppCaption
                                            temp.ConfigurePluginDialog()
                                            If temp.AppConfigHasChanged Then
                                                AddInApp.McuAppConfigChanged = True
                                                AddInApp.OnAddInPropertiesChanged(New AddInToolsOptions)
                                            End If

                                            ' After the dialog closes, the combo shows the current
                                            ' application's caption, or "Loading..." while no
                                            ' application is current.
                                            If SketchBase.CurrentMCUApplication Is Nothing Then
                                                varOut = "Loading..."
                                            Else
                                                varOut = SketchBase.CurrentMCUApplication.getCaption


                                            End If
                                        Else
                                            ' first save the current config before we stomp on it.

                                            Dim BoardName As String = ""
                                            ' The board is read before the switch so that a board
                                            ' of the same name can be selected in the new
                                            ' application. A failure here leaves both strings
                                            ' empty.
                                            Dim BoardDesc As String = ""
                                            Try
                                                BoardName = AddInApp.SketchEditor.SelectedBoard.BoardName
                                                BoardDesc = AddInApp.SketchEditor.SelectedBoard.BoardDesc
                                            Catch ex As Exception
                                                ' probably board not in list.
                                            End Try

                                            ' varin is the caption not the app name
                                            SketchBase.setCurrentMcuApp(SketchBase.getAppNameFromCaption(CStr(varIn)))

                                            ' Status messages gathered by the applications
                                            ' collection during the switch are traced as one
                                            ' block.
                                            Try
                                                If SketchBase.mcuApplications.StatusMessages.Count > 0 Then AddInApp.TraceWrite("Status", String.Join(Environment.NewLine, SketchBase.mcuApplications.StatusMessages.ToArray), True)
                                            Catch ex As Exception

                                            End Try

                                            ' The new application name is saved as the last used
                                            ' one. The board name cache is then cleared, so the
                                            ' boards combo rebuilds it from the new application's
                                            ' boards.
                                            AddInApp.AppSettings.LastApplicationName = SketchBase.CurrentMCUApplication.getName
                                            varOut = SketchBase.CurrentMCUApplication.getCaption


                                            BoardNamesComboListData = Nothing

                                            ' Reselects the previous board by name; an empty name
                                            ' skips this step. If the selection throws, the first
                                            ' board in the new list is selected instead.
                                            Try
                                                If Not String.IsNullOrEmpty(BoardName) Then
                                                    AddInApp.ExecCmdBoardSelected("VMBoard__" & BoardName, False, BoardDesc)

                                                End If
                                            Catch ex As Exception
                                                AddInApp.ExecCmdBoardSelected("VMBoard__" & SketchBase.Boards.BoardsList(0).BoardName, False, "")
                                            End Try


                                            ' Marks the platform as changed for AddInApp after the
                                            ' board has been settled.
                                            AddInApp.SelectedPlatformChanged = True
                                        End If

                                    Catch
                                    End Try

                                End If

                                ' Text request: the current caption, or a prompt whose wording
                                ' depends on whether the configuration is valid.
                                If varIn Is Nothing And varOut Is Nothing Then
                                    If SketchBase.CurrentMCUApplication IsNot Nothing Then
                                        varOut = SketchBase.CurrentMCUApplication.getCaption
                                    Else
                                        If AddInApp.VMConfigIsNotValid Then
                                            varOut = "IDE Setup Required"
                                        Else
                                            varOut = "IDE Selection Required."
                                        End If
                                    End If
                                End If
                            End If
                        End If
                        Exit Sub
                    End If

                    ' Debug option handling shares one guard: any exception ends Exec with handled
                    ' still True.
                    Try

                        ' this will set and save alternate debug options for this sketch, like verbose etc.
                        ' common examples, verbose messages, web debugging on etc.
                        If p.IndexOf("ArduinoBoardDebugOptionCombo") = 0 Then

                            ' Same index rule as QueryStatus: "...Combo2_1" selects menu 2, which
                            ' is ElementAt(1). A result of 0 means no usable number, and the call
                            ' returns.
                            Dim boardMenuIndex As String = p.Replace("ArduinoBoardDebugOptionCombo", "")
                            Dim intuBoardMenuIndex As Integer = 0

                            If boardMenuIndex.IndexOf("_") > -1 Then boardMenuIndex = boardMenuIndex.Substring(0, boardMenuIndex.IndexOf("_"))
                            Integer.TryParse(boardMenuIndex, intuBoardMenuIndex)
                            If intuBoardMenuIndex = 0 Then
                                Exit Sub
                            End If

                            ' The project is the last known sketch, not the current selection.
                            ' Board preferences are rebuilt for it; without a project or
                            ' preferences, the call returns with no output.
                            Dim selProject As EnvDTE.Project = AddInApp.GetLastSketchProjectIfKnown()

                            If selProject Is Nothing Then
                                Exit Sub
                            End If

                            ' the VS option may have been restored after an IDE restart,
                            ' so we recreate a BP selection ui if we need to.
                            Dim z = AddInApp.BuilderWrapperCreate(selProject)
                            If z Is Nothing Then Exit Sub

                            If z.boardPreferences Is Nothing Then Exit Sub

                            Dim currentBoard = z.boardPreferences

                            ' vmKey is the menu's key. It indexes the current menu items, the
                            ' caption-to-key map and the project property below.
                            Dim s = AddInApp.VMBoardDebugOptionsCurrentMenuItems.ElementAt(intuBoardMenuIndex - 1)
                            Dim vmKey = s.Key

                            ' only if the options have been built
                            If p.EndsWith("_1") Then

                                ' List request: the option captions of this menu, in menu order.
                                varOut = AddInApp.VMBoardDebugOptionsCurrentMenuItems(vmKey).Values.ToArray
                            Else


                                ' Text request. The project's stored option is used first. If it
                                ' is empty, the key is debugger_type, auto-enable is on and the
                                ' solution platform name contains "debug", it becomes "universal".
                                ' If it is still empty, the menu's first caption is used;
                                ' otherwise the key is translated to its caption through get.
                                If varIn Is Nothing And varOut Is Nothing Then
                                    ' The UI wants to get the name of the current option for this menu.

                                    Dim menuCaption As String = currentBoard.CustomDebugMenus.getValueOf(vmKey)

                                    ' A menu with no values returns here, before First would throw
                                    ' on an empty collection.
                                    If AddInApp.VMBoardDebugOptionsCurrentMenuItems(vmKey).Values.Count = 0 Then
                                        Exit Sub
                                    End If

                                    Dim ss As String = AddInApp.VMBoardDebugOptionsCurrentMenuItems(vmKey).Values.First

                                    If currentBoard IsNot Nothing Then
                                        Dim projectSpecificOption As String = ""
                                        projectSpecificOption = AddInApp.GetProjectBoardDebugOptionProperty(vmKey, selProject, currentBoard)

                                        ' give us one last chance. If the user has not picked a debugtype
                                        ' and we have configured auto enable, and vs seems to be debug mode then 
                                        ' we should pick something.
                                        If String.IsNullOrEmpty(projectSpecificOption) AndAlso vmKey = "debugger_type" AndAlso AddInApp.AppSettings.DebuggerAutoEnable Then
                                            ' if the user said or we decided 'iChooseGdb' then auto enable debug activities
                                            Try
                                                If AddInApp.GetSolutionPlatform.ToLower.Contains("debug") Then
                                                    projectSpecificOption = "universal"
                                                End If

                                            Catch ex As Exception
                                            End Try

                                        End If

                                        If projectSpecificOption = "" Then
                                            projectSpecificOption = AddInApp.VMBoardDebugOptionsCurrentMenuItems(vmKey).Values.First
                                        Else
                                            projectSpecificOption = AddInApp.VMBoardDebugOptionsCurrentMenuItems(vmKey).get(projectSpecificOption) ' will return value of projectSpecificOption if null, because value is stored in AllOptions , not CurrentOptions
                                        End If

                                        ' These two keys show the option alone. Others show
                                        ' "caption: option": a menu captioned "Type" with option
                                        ' "Off" shows "Type: Off".
                                        If vmKey = "hwdebugger" Or vmKey = "vm_disable_optimization" Then
                                            varOut = projectSpecificOption
                                        Else
                                            varOut = menuCaption & ": " & projectSpecificOption
                                        End If
                                    Else
                                        varOut = menuCaption
                                    End If

                                ElseIf varIn IsNot Nothing Then

                                    ' Selection: the displayed caption in varIn is mapped back to
                                    ' its option key. The key is stored on the project, remembered
                                    ' in AppSettings for this board and, in tutorial mode,
                                    ' explained in the build output.
                                    Dim selectedoption As String = AddInApp.VMBoardDebugOptionsCurrentMenuItemsKeyValueMap(vmKey).get(CStr(varIn))

                                    ' setup and save the irequired properties.
                                    AddInApp.SetProjectBoardDebugOptionProperty(vmKey, selProject, currentBoard, selectedoption)

                                    AddInApp.AppSettings.BoardCustomDebugMenuOptionSaveValue(currentBoard, vmKey, selectedoption)

                                    ShowPropertyMetaDatamessages(varIn, currentBoard, selectedoption)

                                    ' if these key are chabged then need to recopy base debugging files
                                    ' do this with caution .. only for the selected board ...
                                    Try
                                        ' A change to the debugger type or the optimisation switch
                                        ' invalidates earlier build output. Debug options are
                                        ' copied into the board preferences when GDB is enabled,
                                        ' the last build's temporary files are cleaned, and the
                                        ' refresh and UI invalidation flags are raised. Errors
                                        ' here are ignored, so the saved selection stands.
                                        If vmKey = "debugger_type" Or vmKey = "vm_disable_optimization" Then
                                            If AddInApp.AppSettings.DebuggerGdbEnabled Then AddInApp.CopyUserSelectedDebugOptionsToBoardPrefs(currentBoard, selProject)
                                            AddInApp.ProjectCleanLastBuildTemp(selProject, True)
                                            AddInApp.ProjectIntelliRefreshRequired = True
                                            AddInApp.RequireInvalidateUI = True
                                        End If

                                    Catch ex As Exception

                                    End Try

                                    ' Every key except vm_disable_optimization also sets
                                    ' ProjectIntelliRefreshRequired here; that key relies on the
                                    ' flags raised just above.
                                    If vmKey <> "vm_disable_optimization" Then
                                        AddInApp.ProjectIntelliRefreshRequired = True
                                    End If
                                End If
                            End If

                            Exit Sub
                        End If

                        ' Per-option debug commands take the menu key from the text after
                        ' "BoardDebugOption_". For a list request, the trailing "_1" is removed
                        ' first and the menu's captions are returned.
                        If p.IndexOf("BoardDebugOption_") = 0 Then
                            Dim boardopt = p.Replace("BoardDebugOption_", "")

                            Dim selectedProject As EnvDTE.Project = AddInApp.GetLastSketchProjectIfKnown()

                            If selectedProject Is Nothing Then
                                Exit Sub
                            End If

                            Dim z = AddInApp.BuilderWrapperCreate(selectedProject)
                            If z Is Nothing Then Exit Sub

                            If z.boardPreferences Is Nothing Then Exit Sub
                            Dim currentBoard As Board = z.boardPreferences

                            If boardopt.EndsWith("_1") Then
                                boardopt = boardopt.Substring(0, boardopt.LastIndexOf("_1"))
                                varOut = AddInApp.VMBoardDebugOptionsCurrentMenuItems(boardopt).Values.ToArray

                            Else


                                If varIn Is Nothing And varOut Is Nothing Then

                                    Dim initVal As String = AddInApp.VMBoardDebugOptionsCurrentMenuItems(boardopt).Values.First
                                    If currentBoard IsNot Nothing Then


                                        Dim platformSpecificValue As String = ""
                                        If selectedProject IsNot Nothing Then
                                            platformSpecificValue = AddInApp.GetProjectBoardDebugOptionProperty(boardopt, selectedProject, currentBoard)
                                        End If

                                        ' With no stored value, and a board that is not the
                                        ' default board instance (a reference comparison), the
                                        ' menu's first key is used. The key is then translated to
                                        ' its caption through get.
                                        If String.IsNullOrEmpty(platformSpecificValue) And currentBoard IsNot AddInApp.DefaultBoard Then

                                            If platformSpecificValue = "" Then
                                                platformSpecificValue = AddInApp.VMBoardDebugOptionsCurrentMenuItems(boardopt).Keys.First
                                            Else
                                                platformSpecificValue = AddInApp.VMBoardDebugOptionsCurrentMenuItems(boardopt).get(platformSpecificValue)
                                            End If

                                        End If

                                        platformSpecificValue = AddInApp.VMBoardDebugOptionsCurrentMenuItems(boardopt).get(platformSpecificValue)

                                        varOut = platformSpecificValue


                                    Else
                                        varOut = initVal

                                    End If


                                ElseIf varIn IsNot Nothing Then

                                    ' Selection: the caption is mapped back to its key, stored for
                                    ' the project and in AppSettings, and
                                    ' ProjectIntelliRefreshRequired is set.
                                    Dim selectedoption As String = AddInApp.VMBoardDebugOptionsCurrentMenuItemsKeyValueMap(boardopt).get(CStr(varIn))

                                    ' setup and save the irequired properties.
                                    AddInApp.SetProjectBoardDebugOptionProperty(boardopt, selectedProject, currentBoard, selectedoption)
                                    AddInApp.AppSettings.BoardCustomDebugMenuOptionSaveValue(currentBoard, boardopt, selectedoption)
                                    AddInApp.ProjectIntelliRefreshRequired = True

                                End If

                            End If

                            Exit Sub
                        End If

                    Catch ex As Exception
                        Exit Sub
                    End Try

                    ' Board option combos resolve their menu by index in the same way, but always
                    ' against AddInApp.DefaultBoard and VMBoardOptionsCurrentMenuItems, with the
                    ' last known sketch as the project.
                    If p.IndexOf("ArduinoBoardOptionCombo") = 0 Then
                        Dim boardMenuIndex As String = p.Replace("ArduinoBoardOptionCombo", "")
                        Dim intuBoardMenuIndex As Integer = 0

                        If boardMenuIndex.IndexOf("_") > -1 Then boardMenuIndex = boardMenuIndex.Substring(0, boardMenuIndex.IndexOf("_"))
                        Integer.TryParse(boardMenuIndex, intuBoardMenuIndex)
                        If intuBoardMenuIndex = 0 Then
                            Exit Sub
                        End If


                        Dim s = AddInApp.VMBoardOptionsCurrentMenuItems.ElementAt(intuBoardMenuIndex - 1)
                        Dim vmKey As String = s.Key
                        If p.EndsWith("_1") Then
                            varOut = AddInApp.VMBoardOptionsCurrentMenuItems(vmKey).Values.ToArray ' else user selecting option
                        Else
                            ' if this is a board option call back as the user is using our string output 'calculated' variable in a menu item text


                            Dim currentMiniBoard As Board = Nothing

                            currentMiniBoard = AddInApp.DefaultBoard
                            Dim selProject As EnvDTE.Project = AddInApp.GetLastSketchProjectIfKnown()


                            ' Text request: "caption: value". The value comes from the project's
                            ' option property, or else from the value saved in AppSettings for the
                            ' default board, which itself defaults to the menu's first key. It is
                            ' then translated to its caption through get.
                            If varIn Is Nothing And varOut Is Nothing Then

                                ' The UI wants to get the name of the current option for this menu.
                                Dim menuCaption As String = AddInApp.DefaultBoard.TargetPlatform.CustomMenus.getValueOf(vmKey)


                                Dim ss As String = AddInApp.VMBoardOptionsCurrentMenuItems(vmKey).Values.First 'allows text to change based on user selection.

                                If currentMiniBoard IsNot Nothing Then


                                    Dim platformSpecificValue As String = ""
                                    platformSpecificValue = AddInApp.GetProjectBoardOptionProperty(vmKey, selProject, currentMiniBoard)
                                    If String.IsNullOrEmpty(platformSpecificValue) Then
                                        platformSpecificValue = AddInApp.AppSettings.BoardCustomMenuOptionGetValue(AddInApp.DefaultBoard, vmKey, AddInApp.VMBoardOptionsCurrentMenuItems(vmKey).Keys.First)
                                    End If

                                    platformSpecificValue = AddInApp.VMBoardOptionsCurrentMenuItems(vmKey).get(platformSpecificValue) ' will return value of projectSpecificOption if null, because value is stored in AllOptions , not CurrentOptions

                                    varOut = menuCaption & ": " & platformSpecificValue
                                Else
                                    varOut = menuCaption

                                End If

                                ' do not coerce the user selected value into the combo , and let the user switch back and forth 

                            ElseIf varIn IsNot Nothing Then
                                ' if this is a board option or debug option selction

                                Dim selectedoption As String = AddInApp.VMBoardOptionsCurrentMenuItemsKeyValueMap(vmKey).get(CStr(varIn))

                                ' setup and save the irequired properties.
                                AddInApp.SetProjectBoardOptionProperty(vmKey, selProject, currentMiniBoard, selectedoption)
                                ' The selection is written to the project and remembered in
                                ' AppSettings under the default board. A later text request for a
                                ' project without its own value therefore shows this choice.
                                AddInApp.AppSettings.BoardCustomMenuOptionSaveValue(AddInApp.DefaultBoard, vmKey, selectedoption)
                                AddInApp.ProjectIntelliRefreshRequired = True

                            End If
                        End If

                        Exit Sub
                    End If

                    ' Per-option board commands follow the same rules. The menu key is the text
                    ' after "BoardOption_", with "_1" removed for list requests, and the text
                    ' request returns the value caption alone. A failed project lookup leaves
                    ' selProject Nothing, and the project property read is then skipped.
                    If p.IndexOf("BoardOption_") = 0 Then
                        Dim boardopt = p.Replace("BoardOption_", "")

                        Dim currentMiniBoard As Board = Nothing
                        Dim selProject As EnvDTE.Project = Nothing

                        Try
                            selProject = AddInApp.GetLastSketchProjectIfKnown()
                        Catch ex As Exception

                        End Try


                        currentMiniBoard = AddInApp.DefaultBoard

                        If boardopt.EndsWith("_1") Then
                            boardopt = boardopt.Substring(0, boardopt.LastIndexOf("_1"))
                            varOut = AddInApp.VMBoardOptionsCurrentMenuItems(boardopt).Values.ToArray
                        Else


                            If varIn Is Nothing And varOut Is Nothing Then

                                Dim initVal As String = AddInApp.VMBoardOptionsCurrentMenuItems(boardopt).Values.First 'allows text to change based on user selection.

                                If currentMiniBoard IsNot Nothing Then


                                    Dim platformSpecificValue As String = ""
                                    If selProject IsNot Nothing Then
                                        platformSpecificValue = AddInApp.GetProjectBoardOptionProperty(boardopt, selProject, currentMiniBoard)
                                    End If
                                    If String.IsNullOrEmpty(platformSpecificValue) Then
                                        platformSpecificValue = AddInApp.AppSettings.BoardCustomMenuOptionGetValue(AddInApp.DefaultBoard, boardopt, AddInApp.VMBoardOptionsCurrentMenuItems(boardopt).Keys.First)

                                    End If

                                    platformSpecificValue = AddInApp.VMBoardOptionsCurrentMenuItems(boardopt).get(platformSpecificValue) ' will return value of projectSpecificOption if null, because value is stored in AllOptions , not CurrentOptions

                                    varOut = platformSpecificValue


                                Else
                                    varOut = initVal

                                End If

                                ' do not coerce the user selected value into the combo , and let the user switch back and forth 

                            ElseIf varIn IsNot Nothing Then
                                ' if this is a board option or debug option selction

                                Dim selectedoption As String = AddInApp.VMBoardOptionsCurrentMenuItemsKeyValueMap(boardopt).get(CStr(varIn))

                                ' setup and save the irequired properties.
                                AddInApp.SetProjectBoardOptionProperty(boardopt, selProject, currentMiniBoard, selectedoption)
                                AddInApp.AppSettings.BoardCustomMenuOptionSaveValue(currentMiniBoard, boardopt, selectedoption)
                                AddInApp.ProjectIntelliRefreshRequired = True

                            End If
                        End If

                        Exit Sub

                    End If

                    ' The four library combos share one flow. Take the editor's selected board, or
                    ' else the default board, and collect the platform libraries with at least one
                    ' header, keyed by caption; with none, return with no output. A list request
                    ' returns captions, a selection remembers the library and adds its folder, and
                    ' a text request shows the remembered caption or a prompt. An exception in the
                    ' outer Try is swallowed, and execution continues to the checks below.
                    If commandName.IndexOf("ArduinoHardwareLibraryListComboBox") > -1 Then
                        ' a replacement for LibFolder_ items, which appear in the vs 'make menu'

                        Try

                            Dim SelBoard As Board = Nothing
                            Try
                                If SelBoard Is Nothing Then

                                    If Not AddInApp.SketchEditor Is Nothing Then SelBoard = AddInApp.SketchEditor.SelectedBoard
                                    If SelBoard Is Nothing Then SelBoard = AddInApp.DefaultBoard

                                    If SelBoard Is Nothing Then
                                        Exit Sub
                                    End If
                                End If
                            Catch ex As Exception
                                Exit Sub

                            End Try

                            If SelBoard Is Nothing Then
                                Exit Sub
                            End If

                            ' get this from the active board
                            Dim LibList As New SketchLibraryList
                            Try
                                Dim TargetPlatform As MCUTargetPlatform = Nothing
                                TargetPlatform = SelBoard.TargetPlatform
                                If TargetPlatform IsNot Nothing Then
                                    ' Hardware libraries come from getHardwareLibs. A library that
                                    ' throws while being inspected or added is skipped, and the
                                    ' rest of the list is still built.
                                    For Each kvp As KeyValuePair(Of String, SketchLibrary) In TargetPlatform.getHardwareLibs()
                                        Dim [lib] As SketchLibrary = kvp.Value
                                        Try
                                            If [lib].HeaderCount = 0 Then Continue For

                                            LibList.Add([lib].getCaption, [lib])

                                        Catch ex As Exception
                                        End Try
                                    Next
                                End If
                            Catch ex As Exception

                            End Try

                            If LibList.Count = 0 Then Exit Sub

                            If commandName.IndexOf("_1") > -1 Then
                                varOut = LibList.Keys.ToArray
                            Else

                                If varIn IsNot Nothing Then
                                    ' called this function from a macro so we can set it to anything we want .. as long as we return an array on the UI call above.

                                    Dim SelectCopy As String = CStr(varIn)


                                    Dim SelFolderCopy As String = ""
                                    ' A selected caption that is not in the freshly built list
                                    ' leaves the folder empty, so nothing is added.
                                    If LibList.ContainsKey(SelectCopy) Then
                                        lastSelectedHardwareLib = LibList.Item(SelectCopy)
                                        SelFolderCopy = lastSelectedHardwareLib.getFolder.FullName
                                    End If

                                    If SelFolderCopy <> "" Then
                                        ' Hardware and user libraries are added through
                                        ' ExecCmdAddCustomLibUser; the core and all-libraries
                                        ' combos use ExecCmdAddCustomLib.
                                        AddInApp.ExecCmdAddCustomLibUser((SelFolderCopy), True)
                                    End If


                                End If

                                If varIn Is Nothing And varOut Is Nothing Then

                                    If lastSelectedHardwareLib IsNot Nothing Then
                                        Try
                                            varOut = lastSelectedHardwareLib.getCaption
                                        Catch ex As Exception
                                        End Try
                                    Else
                                        varOut = "select a platform specific library"
                                    End If
                                End If


                            End If

                            Exit Sub
                        Catch ex As Exception
                        End Try

                    End If

                    If commandName.IndexOf("ArduinoUserLibraryListComboBox") > -1 Then
                        ' a replacement for LibFolder_ items, which appear in the vs 'make menu'

                        Try

                            Dim SelBoard As Board = Nothing
                            Try
                                If SelBoard Is Nothing Then

                                    If Not AddInApp.SketchEditor Is Nothing Then SelBoard = AddInApp.SketchEditor.SelectedBoard
                                    If SelBoard Is Nothing Then SelBoard = AddInApp.DefaultBoard

                                    If SelBoard Is Nothing Then
                                        Exit Sub
                                    End If
                                End If
                            Catch ex As Exception
                                Exit Sub

                            End Try


                            If SelBoard Is Nothing Then
                                Exit Sub
                            End If

                            ' Every call to this combo writes a trace line, including list and
                            ' text requests.
                            AddInApp.TraceWrite("Exec", "Refresh user libs", False)

                            ' get this from the active board
                            Dim LibList As New SketchLibraryList
                            Try
                                Dim TargetPlatform As MCUTargetPlatform = Nothing
                                TargetPlatform = SelBoard.TargetPlatform
                                If TargetPlatform IsNot Nothing Then
                                    ' User libraries come from getUserLibs, and the library named
                                    ' VM_DBG is never listed.
                                    For Each kvp As KeyValuePair(Of String, SketchLibrary) In TargetPlatform.getUserLibs()
                                        Dim [lib] As SketchLibrary = kvp.Value
                                        Try
                                            If [lib].HeaderCount = 0 Then Continue For
                                            If [lib].getName <> "VM_DBG" Then _
                                            LibList.Add([lib].getCaption, [lib])

                                        Catch ex As Exception
                                        End Try
                                    Next
                                End If

                            Catch ex As Exception

                            End Try

                            If LibList.Count = 0 Then Exit Sub

                            If commandName.IndexOf("_1") > -1 Then
                                varOut = LibList.Keys.ToArray
                            Else

                                If varIn IsNot Nothing Then
                                    ' called this function from a macro so we can set it to anything we want .. as long as we return an array on the UI call above.

                                    Dim SelectCopy As String = CStr(varIn)


                                    Dim SelFolderCopy As String = ""
                                    If LibList.ContainsKey(SelectCopy) Then
                                        lastSelectedUserLib = LibList.Item(SelectCopy)
                                        SelFolderCopy = lastSelectedUserLib.getFolder.FullName
                                    End If

                                    If SelFolderCopy <> "" Then
                                        AddInApp.ExecCmdAddCustomLibUser((SelFolderCopy), True)
                                    End If

                                End If

                                If varIn Is Nothing And varOut Is Nothing Then

                                    If lastSelectedUserLib IsNot Nothing Then
                                        Try
                                            varOut = lastSelectedUserLib.getCaption
                                        Catch ex As Exception
                                        End Try
                                    Else
                                        varOut = "select a user installed library"

                                    End If

                                End If

                            End If

                            Exit Sub
                        Catch ex As Exception
                        End Try

                    End If


                    If commandName.IndexOf("ArduinoCoreLibraryListComboBox") > -1 Then
                        ' a replacement for LibFolder_ items, which appear in the vs 'make menu'

                        Try

                            Dim SelBoard As Board = Nothing
                            Try
                                If SelBoard Is Nothing Then

                                    If Not AddInApp.SketchEditor Is Nothing Then SelBoard = AddInApp.SketchEditor.SelectedBoard
                                    If SelBoard Is Nothing Then SelBoard = AddInApp.DefaultBoard

                                    If SelBoard Is Nothing Then
                                        Exit Sub
                                    End If
                                End If
                            Catch ex As Exception
                                Exit Sub

                            End Try
                            If SelBoard Is Nothing Then
                                Exit Sub
                            End If

                            ' get this from the active board
                            Dim LibList As New SketchLibraryList
                            Try
                                Dim TargetPlatform As MCUTargetPlatform = Nothing
                                TargetPlatform = SelBoard.TargetPlatform
                                If TargetPlatform IsNot Nothing Then
                                    ' The core combo lists getIDELibs, skipping VM_DBG, and
                                    ' remembers its choice in lastSelectedCoreLib.
                                    For Each kvp As KeyValuePair(Of String, SketchLibrary) In TargetPlatform.getIDELibs()
                                        Dim [lib] As SketchLibrary = kvp.Value
                                        Try
                                            If [lib].HeaderCount = 0 Then Continue For

                                            If [lib].getName <> "VM_DBG" Then _
                                            LibList.Add([lib].getCaption, [lib])

                                        Catch ex As Exception
                                        End Try
                                    Next
                                End If
                            Catch ex As Exception

                            End Try


                            If LibList.Count = 0 Then Exit Sub


                            If commandName.IndexOf("_1") > -1 Then
                                varOut = LibList.Keys.ToArray
                            Else

                                If varIn IsNot Nothing Then
                                    ' called this function from a macro so we can set it to anything we want .. as long as we return an array on the UI call above.

                                    Dim SelectCopy As String = CStr(varIn)


                                    Dim SelFolderCopy As String = ""
                                    If LibList.ContainsKey(SelectCopy) Then
                                        lastSelectedCoreLib = LibList.Item(SelectCopy)
                                        SelFolderCopy = lastSelectedCoreLib.getFolder.FullName
                                    End If

                                    If SelFolderCopy <> "" Then
                                        AddInApp.ExecCmdAddCustomLib((SelFolderCopy), True)
                                    End If
                                End If

                                If varIn Is Nothing And varOut Is Nothing Then

                                    If lastSelectedCoreLib IsNot Nothing Then
                                        Try
                                            varOut = lastSelectedCoreLib.getCaption
                                        Catch ex As Exception
                                        End Try
                                    Else
                                        varOut = "select a built-in ide or platform library"
                                    End If

                                End If
                            End If

                            Exit Sub
                        Catch ex As Exception
                        End Try

                    End If

                    ' The all-libraries combo builds the same list from getIDELibs as the core
                    ' combo and shares lastSelectedCoreLib with it; only its prompt text differs.
                    If commandName.IndexOf("ArduinoAllLibraryListComboBox") > -1 Then
                        ' a replacement for LibFolder_ items, which appear in the vs 'make menu'

                        Try

                            Dim SelBoard As Board = Nothing
                            Try
                                If SelBoard Is Nothing Then

                                    If Not AddInApp.SketchEditor Is Nothing Then SelBoard = AddInApp.SketchEditor.SelectedBoard
                                    If SelBoard Is Nothing Then SelBoard = AddInApp.DefaultBoard

                                    If SelBoard Is Nothing Then
                                        Exit Sub
                                    End If
                                End If
                            Catch ex As Exception
                                Exit Sub

                            End Try


                            If SelBoard Is Nothing Then
                                Exit Sub
                            End If

                            ' get this from the active board
                            Dim LibList As New SketchLibraryList
                            Try
                                Dim TargetPlatform As MCUTargetPlatform = Nothing
                                TargetPlatform = SelBoard.TargetPlatform
                                If TargetPlatform IsNot Nothing Then
                                    For Each kvp As KeyValuePair(Of String, SketchLibrary) In TargetPlatform.getIDELibs()
                                        Dim [lib] As SketchLibrary = kvp.Value
                                        Try
                                            If [lib].HeaderCount = 0 Then Continue For

                                            If [lib].getName <> "VM_DBG" Then _
                                            LibList.Add([lib].getCaption, [lib])

                                        Catch ex As Exception
                                        End Try
                                    Next
                                End If
                            Catch ex As Exception

                            End Try

                            If LibList.Count = 0 Then Exit Sub

                            If commandName.IndexOf("_1") > -1 Then
                                varOut = LibList.Keys.ToArray
                            Else

                                If varIn IsNot Nothing Then
                                    ' called this function from a macro so we can set it to anything we want .. as long as we return an array on the UI call above.

                                    Dim SelectCopy As String = CStr(varIn)


                                    Dim SelFolderCopy As String = ""
                                    If LibList.ContainsKey(SelectCopy) Then
                                        lastSelectedCoreLib = LibList.Item(SelectCopy)
                                        SelFolderCopy = lastSelectedCoreLib.getFolder.FullName
                                    End If

                                    If SelFolderCopy <> "" Then
                                        AddInApp.ExecCmdAddCustomLib((SelFolderCopy), True)
                                    End If
                                End If

                                If varIn Is Nothing And varOut Is Nothing Then

                                    If lastSelectedCoreLib IsNot Nothing Then
                                        Try
                                            varOut = lastSelectedCoreLib.getCaption
                                        Catch ex As Exception
                                        End Try
                                    Else
                                        varOut = "select a library"
                                    End If

                                End If
                            End If

                            Exit Sub
                        Catch ex As Exception
                        End Try

                    End If


                    If commandName.IndexOf("ArduinoProgrammersListComboBox") > -1 Then

                        Try

                            Dim SelBoard As Board = Nothing
                            Try
                                If SelBoard Is Nothing Then

                                    If Not AddInApp.SketchEditor Is Nothing Then SelBoard = AddInApp.SketchEditor.SelectedBoard
                                    If SelBoard Is Nothing Then SelBoard = AddInApp.DefaultBoard

                                    If SelBoard Is Nothing Then
                                        Exit Sub
                                    End If
                                End If
                            Catch ex As Exception
                                Exit Sub

                            End Try


                            If SelBoard Is Nothing Then
                                Exit Sub
                            End If

                            ' pList holds the programmers' display names in the order of
                            ' Programmers.Values. A selection is later mapped back to the key at
                            ' the same position in Programmers.Keys, which relies on both
                            ' enumerating in the same order. An empty programmer set returns with
                            ' no output.
                            Dim Programmers = SelBoard.TargetPlatform.getAllKnownProgrammersOfPlatformName
                            If Programmers.Keys.Count = 0 Then
                                Exit Sub
                            End If

                            Dim pList As New List(Of String)
                            For Each prog As MCUPreferencesMap In Programmers.Values
                                pList.Add(prog.get("name"))
                            Next


                            If commandName.IndexOf("_1") > -1 Then


                                ' insert a default option
                                pList.Insert(0, "No Programmer (Default)")

                                ' The default entry is inserted at position 0, only in the list
                                ' sent to the combo.
                                varOut = pList.ToArray

                            Else

                                If varIn IsNot Nothing Then
                                    ' called this function from a macro so we can set it to anything we want .. as long as we return an array on the UI call above.

                                    Dim SelectCopy As String = CStr(varIn)


                                    Dim SelPrg As String = ""
                                    ' Positions are looked up in pList, which lacks the default
                                    ' entry. Choosing "No Programmer (Default)" therefore finds
                                    ' nothing, SelPrg stays empty and "ToolsProgrammer_" is sent.
                                    ' Choosing the programmer at pList index 1 sends the second
                                    ' key.
                                    If pList.IndexOf(SelectCopy) > -1 Then
                                        SelPrg = Programmers.Keys.ElementAtOrDefault(pList.IndexOf(SelectCopy))
                                    End If

                                    AddInApp.ExecCmdProgrammerSelected("ToolsProgrammer_" & SelPrg)

                                End If

                                If varIn Is Nothing And varOut Is Nothing Then

                                    ' Text request: the display name of the selected programmer
                                    ' key. An empty selection, or a key not in the map, shows the
                                    ' default entry.
                                    If Not AddInApp.SelectedProgrammerName = "" Then
                                        Try
                                            Dim ms As MCUPreferencesMap = Programmers.Item(AddInApp.SelectedProgrammerName)
                                            varOut = ms.get("name")


                                        Catch ex As Exception
                                            varOut = "No Programmer (Default)"
                                        End Try
                                    Else
                                        varOut = "No Programmer (Default)"
                                    End If

                                End If
                            End If

                            Exit Sub
                        Catch ex As Exception
                        End Try

                    End If


                    ' solution folder && std boards
                    If commandName.IndexOf("ArduinoBoardsComboBox") > -1 Then

                        ' With no boards installed, the list has one entry: Split on vbCr of a
                        ' string without a carriage return yields one element. The text request
                        ' shows the same entry, and any selection opens the platform explorer. In
                        ' tutorial mode, the list request also writes guidance to the build
                        ' output.
                        If SketchBase.Boards.BoardsList.Count = 0 Then
                            If varIn Is Nothing And varOut Is Nothing Then

                                If commandName.IndexOf("_1") > -1 Then

                                    varOut = "Find or install a board ...".Split(vbCr)
                                    Try
                                        If AddInApp.AppSettings.MicroTutorialMode Then
                                            AddInApp.builderMessage("Please install board packages by adding custom hardware, using Board Manager or configuring an IDE location.")
                                            AddInApp.builderMessage("   Documentation: https://www.vendor.example/page/User-Guide.aspx")
                                        End If
                                        If Not AddInApp.DebugToolEnabled Then AddInApp.builderMessage("Please activate Visual Micro or start a trial. Click 'Extensions>torveZa>Try, Buy, Activate' for more information.")

                                    Catch ex As Exception
                                    End Try
                                Else
                                    varOut = "Find or install a board ..."
                                End If
                            End If
                            If varIn IsNot Nothing Then
                                AddInApp.ShowPlatformExplorerWindow()
                            End If
                            Exit Sub
                        End If

                        ' The name array is cached. Its order must match
                        ' SketchBase.Boards.BoardsList, because the index of a selected name is
                        ' used to pick the board.
                        If BoardNamesComboListData Is Nothing Then BoardNamesComboListData = SketchBase.BoardNames.ToArray

                        Dim BoardListWithRecentlyUsed As New List(Of String)

                        ' Support adding recent boards to the top of the board list,
                        If AddInApp.AppSettings.RecentBoardNamesShowMax > 0 Then

                            Dim recentlyUsedBoards As New List(Of String)
                            ' Recent board names arrive prefixed with a tab and are sorted. Only
                            ' names whose trimmed form is an installed board are kept, up to
                            ' RecentBoardNamesShowMax. Example: max 2 and recents A, B, C all
                            ' installed give the header, A, B, then the reset entry.
                            recentlyUsedBoards = AddInApp.AppSettings.GetRecentlyUsedBoardNamesAsListWithPrefix(vbTab)

                            If recentlyUsedBoards.Count > 0 Then

                                ' if were using the recently used list, then sort it so they are assured to be at the top
                                recentlyUsedBoards.Sort()


                                '' add recent only if it is in the installed boards array
                                For Each boardn In recentlyUsedBoards
                                    If Array.IndexOf(BoardNamesComboListData, boardn.Trim) > -1 Then
                                        BoardListWithRecentlyUsed.Add(boardn)
                                        If BoardListWithRecentlyUsed.Count >= AddInApp.AppSettings.RecentBoardNamesShowMax Then Exit For
                                    End If
                                Next

                                ' add a recent reset option
                                BoardListWithRecentlyUsed.Add(vbTab & "Reset this list ...")


                                ' The reset entry was just added, so the count is at least 1 and
                                ' the "Recent Boards" header is inserted whenever any recent names
                                ' came back.
                                If BoardListWithRecentlyUsed.Count > 0 Then
                                    ' there were enteries to be added, so prepend a folder to the start
                                    ' if using grouped listing.
                                    BoardListWithRecentlyUsed.Insert(0, "Recent Boards")
                                End If
                            End If
                        End If

                        ' now add all the boards disovered in the platform up to now
                        Try
                            ' Grouped board names and the explorer entry are appended. A failure
                            ' here leaves only the recent section in the list.
                            BoardListWithRecentlyUsed.AddRange(SketchBase.BoardNamesWithPlatformGroups.ToArray)
                            ' add the option to add a new board type
                            BoardListWithRecentlyUsed.Add("Find or install a board ...")
                        Catch ex As Exception

                        End Try


                        If commandName.IndexOf("_1") > -1 Then
                            varOut = BoardListWithRecentlyUsed.ToArray
                        Else


                            ' Selections are trimmed and lowercased, then compared with the
                            ' special entries. The purchase entry starts an external page through
                            ' Process.Start, the reset entries clear RecentBoardNamesString, and
                            ' the explorer entries open the platform explorer. Each returns before
                            ' the board lookup.
                            If varIn IsNot Nothing Then
                                ' user clicked 'buy to see this list' item in the combo
                                If CStr(varIn).Trim().ToLower.Trim = "buy visual micro to see this list ..." Then
                                    Diagnostics.Process.Start("https://www.vendor.example/page/shop.aspx")
                                    Exit Sub
                                End If

                                ' user clicked a 'reset this ellipsis' to rest the list
                                If CStr(varIn).Trim().ToLower.Trim = "<reset this list>" OrElse CStr(varIn).Trim().ToLower.Trim = "reset this list" OrElse CStr(varIn).Trim().ToLower.Trim = "reset this list ..." Then
                                    ' reset list
                                    AddInApp.AppSettings.RecentBoardNamesString = ""
                                    Exit Sub
                                End If
                                ' if the user has selected an option to 'find new boards', then show the board explorer
                                If CStr(varIn).Trim.ToLower.Trim = "<search for a board in the explorer>" OrElse CStr(varIn).Trim.ToLower.Trim = "search for a board in the micro explorer ..." OrElse CStr(varIn).Trim.ToLower.Trim = "Find a board using the micro explorer ...".ToLower OrElse CStr(varIn).Trim.ToLower.Trim = "Find or install a board ...".ToLower Then
                                    AddInApp.ShowPlatformExplorerWindow()
                                    Exit Sub
                                End If

                                ' Any other text is looked up by its trimmed name, which also
                                ' strips the tab from a recent entry. For example, "\tUno" trims
                                ' to "Uno"; if that is index 4, BoardsList(4) is recorded as
                                ' recent and selected. Headers and unknown text find no index and
                                ' do nothing.
                                Dim lang = Array.IndexOf(BoardNamesComboListData, CStr(varIn).Trim)

                                If lang > -1 Then


                                    Dim selboard = SketchBase.Boards.BoardsList(lang)
                                    If Not (selboard Is Nothing) Then
                                        AddInApp.AppSettings.AddRecentlyUsedBoard(selboard)
                                        AddInApp.ExecCmdBoardSelected("VMBoard__" & selboard.BoardName, False, "")
                                    End If


                                End If

                            End If

                            ' Text request: the description of AddInApp.DefaultBoard, or of
                            ' SketchBase.DefaultBoard when there is none.
                            If varIn Is Nothing And varOut Is Nothing Then


                                If AddInApp.DefaultBoard IsNot Nothing Then
                                    varOut = AddInApp.DefaultBoard.BoardDesc
                                Else
                                    varOut = SketchBase.DefaultBoard.BoardDesc
                                End If
                            End If

                        End If
                        Exit Sub
                    End If

                    If commandName.IndexOf("ArduinoOtherSerialPortsComboBox") > -1 Then

                        If commandName.IndexOf("_1") > -1 Then
                            Try
                                ' The port list comes from discovered port labels when discovery
                                ' is available and allowed; otherwise it holds friendly or raw
                                ' serial port names.
                                If SketchBase.discoveryManagerAvailable And AddInApp.AppSettings.AllowNetworkDiscovery Then
                                    varOut = AddInApp.lastBoardPortLabels.ToArray()
                                Else


                                    If AddInApp.AppSettings.ComFriendlyPortNames = True Then
                                        varOut = AddInSerial.PortListFriendlyNames.ToArray()
                                    Else
                                        varOut = AddInSerial.SerialPorts
                                    End If
                                End If
                            Catch ex As Exception
                            End Try

                        Else


                            ' user has selected a com port , configure visual studio ready for an upload
                            If varIn IsNot Nothing Then

                                Dim SelectedName As String = CStr(varIn)

                                If SketchBase.discoveryManagerAvailable And AddInApp.AppSettings.AllowNetworkDiscovery Then
                                    ' A selected label is mapped back, by its position, to the
                                    ' real port name. A label that is not found ends the call.
                                    Dim pos = AddInApp.lastBoardPortLabels.IndexOf(SelectedName)
                                    If pos > -1 Then
                                        SelectedName = AddInApp.lastBoardPortNames.Item(pos)
                                    Else
                                        'setup failed
                                        handled = True
                                        Exit Sub
                                    End If
                                Else
                                    If AddInApp.AppSettings.ComFriendlyPortNames = True Then
                                        ' convert my friendly port name, back to a normal com name for what follows.
                                        Dim portPos As Integer = AddInSerial.PortListFriendlyNames.IndexOf(SelectedName)
                                        If portPos > -1 Then
                                            SelectedName = AddInSerial.SerialPorts(portPos)
                                        Else
                                            handled = True
                                            Exit Sub
                                        End If

                                    End If
                                End If

                                ' The resolved port opens the serial tool window; the upload port
                                ' is left unchanged.
                                AddInApp.ShowSerialToolWindow(SelectedName, "")

                            End If

                            If varIn Is Nothing And varOut Is Nothing Then

                                ' Text request: always this prompt, because this combo does not
                                ' track a selection.
                                varOut = "Select a port or secure ip"
                            End If

                        End If

                        ' stops bad lib items sneaking in 
                        handled = True
                        Exit Sub
                    End If

                    If (commandName.IndexOf("ArduinoSerialPortsComboBox") > -1) Then


                        If commandName.IndexOf("_1") > -1 Then
                            Try
                                If SketchBase.discoveryManagerAvailable And AddInApp.AppSettings.AllowNetworkDiscovery Then
                                    varOut = AddInApp.lastBoardPortLabels.ToArray()
                                Else


                                    If AddInApp.AppSettings.ComFriendlyPortNames = True Then
                                        varOut = AddInSerial.PortListFriendlyNames.ToArray()
                                    Else
                                        varOut = AddInSerial.SerialPorts
                                    End If
                                End If
                            Catch ex As Exception

                            End Try

                            ' add any manual ips
                            Try
                                ' Manually known addresses are appended to the port list built
                                ' above, skipping any already present. The original order is kept.
                                If SketchBase.KnownIpAddresses.Count > 0 Then
                                    Dim list As New List(Of String)
                                    list.AddRange(varOut)
                                    For Each thing In SketchBase.KnownIpAddresses
                                        If Not list.Contains(thing) Then list.Add(thing)
                                    Next
                                    varOut = list.ToArray
                                End If
                            Catch
                            End Try


                        Else


                            ' user has selected a com port , configure visual studio ready for an upload
                            If varIn IsNot Nothing Then

                                Dim SelectedName As String = CStr(varIn)

                                If SketchBase.discoveryManagerAvailable And AddInApp.AppSettings.AllowNetworkDiscovery Then
                                    Dim pos = AddInApp.lastBoardPortLabels.IndexOf(SelectedName)
                                    If pos > -1 Then
                                        SelectedName = AddInApp.lastBoardPortNames.Item(pos)
                                    Else
                                        ' Unlike the other-ports combo, text that matches no label
                                        ' is used as typed, so a manually entered address is
                                        ' accepted. Only an empty string ends the call.
                                        If String.IsNullOrEmpty(SelectedName) Then
                                            'setup failed
                                            handled = True
                                            Exit Sub
                                        Else
                                            ' we need to add the ip to the low level port list ?
                                            SelectedName = CStr(varIn)
                                        End If
                                    End If
                                Else
                                    If AddInApp.AppSettings.ComFriendlyPortNames = True Then
                                        ' convert my friendly port name, back to a normal com name for what follows.
                                        Dim portPos As Integer = AddInSerial.PortListFriendlyNames.IndexOf(SelectedName)
                                        If portPos > -1 Then
                                            SelectedName = AddInSerial.SerialPorts(portPos)
                                        Else
                                            If String.IsNullOrEmpty(SelectedName) Then
                                                handled = True
                                                Exit Sub
                                            Else
                                                SelectedName = CStr(varIn)
                                            End If
                                        End If

                                    End If
                                End If

                                ' The port is selected through the same command form a menu click
                                ' uses, with dots turned into underscores to fit a command name.
                                AddInApp.ExecCmdSerialPortSelected("SerialPort_" & SelectedName.Replace(".", "_"))

                                ' auto change board, if user has switched to the wrong com port number accidently.
                                If SketchBase.mcuApplications.BootloaderPortExists(SelectedName) = False AndAlso AddInApp.AppSettings.AutoSwitchBoardPort Then
                                    ' Auto-switch applies when the chosen port is not a bootloader
                                    ' port and auto-switching is on. The port's vid_pid decides
                                    ' the board: the current board is kept if it accepts that
                                    ' vid_pid. Otherwise the board resolved by the current
                                    ' application is selected, switching application first when
                                    ' that board belongs to another one. Any failure leaves the
                                    ' port selected and the board unchanged.
                                    Try
                                        Dim bport As BoardPort = SketchBase.discoveredPorts.Item(SelectedName)
                                        If bport IsNot Nothing Then
                                            Dim vid_pid As String = bport.getPrefs("vid_pid")
                                            If Not String.IsNullOrEmpty(vid_pid) Then
                                                Dim curBoard As Board = Nothing
                                                Dim newBoard As Board = Nothing
                                                ' if user has selected an invalid vid/pid then allow them to use this port type by switching to the last configured board
                                                If AddInApp.SketchEditor IsNot Nothing Then
                                                    curBoard = AddInApp.SketchEditor.SelectedBoard
                                                End If


                                                Dim RunAutoSwitch As Boolean = True

                                                If curBoard IsNot Nothing Then
                                                    If curBoard.Is_VID_PID_Valid(vid_pid) Then
                                                        RunAutoSwitch = False
                                                    End If
                                                End If

                                                If RunAutoSwitch Then
                                                    newBoard = SketchBase.CurrentMCUApplication.resolveBoardByDeviceyVendorIdProductId(vid_pid)
                                                    'resolved board will ignore bootlader etc.
                                                    If newBoard IsNot Nothing AndAlso newBoard IsNot curBoard Then
                                                        If newBoard.Mcuapp IsNot SketchBase.CurrentMCUApplication Then SketchBase.setCurrentMcuApp(newBoard.Mcuapp.Name)
                                                        AddInApp.ExecCmdBoardSelected("VMBoard__" & newBoard.BoardName, False, "")
                                                    End If
                                                End If
                                            End If
                                        End If
                                    Catch
                                    End Try

                                End If


                            End If
                            If varIn Is Nothing And varOut Is Nothing Then
                                ' Text request: the selected port as stored, so the combo shows
                                ' the raw port name even when the list shows labels.
                                If AddInApp.SelectedPort IsNot Nothing Then
                                    varOut = AddInApp.SelectedPort
                                End If
                            End If

                        End If

                        ' stops bad lib items sneaking in 
                        handled = True

                        Exit Sub
                    End If


                    If commandName.IndexOf("ArduinoDebugRemotePortsComboBox") > -1 Then
                        ' Works on the last known sketch project: without one, the command is
                        ' consumed with no output.
                        Dim dasProject As EnvDTE.Project = AddInApp.GetLastSketchProjectIfKnown()

                        If dasProject Is Nothing Then
                            handled = True
                            Exit Sub
                        End If


                        If commandName.IndexOf("_1") > -1 Then
                            ' Fixed list of serial object names. A selection is stored verbatim in
                            ' debug.remote.portname, and the text request reads it back.
                            varOut = {"Serial", "Serial1", "Serial2", "Serial3", "Serial4", "Serial5", "SerialUSB"}
                        Else
                            If varIn IsNot Nothing Then
                                Dim sName As String = CStr(varIn)
                                AddInApp.SetProjectStringProperty("debug.remote.portname", dasProject, sName)
                            End If
                            If varIn Is Nothing And varOut Is Nothing Then
                                varOut = AddInApp.GetProjectStringProperty("debug.remote.portname", dasProject)
                            End If
                        End If

                        handled = True
                        Exit Sub
                    End If

                    If commandName.IndexOf("ArduinoDebugLocalSpeedComboBox") > -1 Or commandName.IndexOf("ArduinoDebugRemoteSpeedComboBox") > -1 Then

                        Dim propName As String = ""
                        ' One handler serves both speed combos and picks the project property
                        ' according to which name matched.
                        If commandName.IndexOf("ArduinoDebugLocalSpeedComboBox") > -1 Then
                            propName = "debug.local.portspeed"
                        Else
                            propName = "debug.remote.portspeed"
                        End If

                        Dim dasProject As EnvDTE.Project = AddInApp.GetLastSketchProjectIfKnown()

                        If dasProject Is Nothing Then
                            handled = True
                            Exit Sub
                        End If

                        If commandName.IndexOf("_1") > -1 Then
                            Try
                                ' The speed list is fixed, and the selected text is stored as a
                                ' string; picking "115200" stores "115200".
                                Dim speeds = New String(){"1200", "2400", "9600", "19200", "28800", "38400", "57600", "74880", "115200", "230400", "250000", "500000", "1000000", "2000000"}
                                varOut = speeds
                            Catch
                            End Try
                        Else
                            If varIn IsNot Nothing Then
                                Dim sName As String = CStr(varIn)
                                AddInApp.SetProjectStringProperty(propName, dasProject, sName)
                            End If
                            If varIn Is Nothing And varOut Is Nothing Then
                                varOut = AddInApp.GetProjectStringProperty(propName, dasProject)
                            End If
                        End If

                        handled = True
                        Exit Sub
                    End If

                    If commandName.IndexOf("ArduinoDebugLocalPortsComboBox") > -1 Then
                        Dim dasProject As EnvDTE.Project = AddInApp.GetLastSketchProjectIfKnown()

                        If dasProject Is Nothing Then
                            handled = True

                            Exit Sub
                        End If

                        If commandName.IndexOf("_1") > -1 Then
                            Try
                                If SketchBase.discoveryManagerAvailable And AddInApp.AppSettings.AllowNetworkDiscovery Then
                                    varOut = AddInApp.lastBoardPortLabels.ToArray()
                                Else


                                    If AddInApp.AppSettings.ComFriendlyPortNames = True Then
                                        varOut = AddInSerial.PortListFriendlyNames.ToArray()
                                    Else
                                        varOut = AddInSerial.SerialPorts
                                    End If
                                End If

                            Catch
                            End Try
                        Else
                            If varIn IsNot Nothing Then
                                Dim sName As String = CStr(varIn)

                                ' The local debug port list matches the upload combo's, without
                                ' manual addresses. A selection is mapped to the real port name
                                ' when possible, otherwise kept as typed, and stored in
                                ' debug.local.portname.
                                If SketchBase.discoveryManagerAvailable And AddInApp.AppSettings.AllowNetworkDiscovery Then
                                    Dim pos = AddInApp.lastBoardPortLabels.IndexOf(sName)
                                    If pos > -1 Then
                                        sName = AddInApp.lastBoardPortNames.Item(pos)
                                    Else
                                        ' no longer can validate, set what the project has
                                        sName = CStr(varIn)
                                    End If
                                Else
                                    If AddInApp.AppSettings.ComFriendlyPortNames = True Then
                                        ' convert my friendly port name, back to a normal com name for what follows.
                                        Dim portPos As Integer = AddInSerial.PortListFriendlyNames.IndexOf(sName)
                                        If portPos > -1 Then
                                            sName = AddInSerial.SerialPorts(portPos)
                                        Else
                                            ' no longer can validate, set what the project has
                                            sName = CStr(varIn)
                                        End If

                                    End If
                                End If

                                AddInApp.SetProjectStringProperty("debug.local.portname", dasProject, sName)
                            End If

                            If varIn Is Nothing And varOut Is Nothing Then
                                varOut = AddInApp.GetProjectStringProperty("debug.local.portname", dasProject)
                            End If

                        End If

                        handled = True
                        Exit Sub
                    End If

                    ' Everything not handled above is traced and passed to AddInApp.ExecCmd. A
                    ' result of -1 clears handled, so the host treats the command as not handled
                    ' by the add-in.
                    AddInApp.traceMessage("Helper.ExecCommand: " & commandName)

                    If AddInApp.ExecCmd(commandName) = -1 Then
                        handled = False
                    Else
                        handled = True
                    End If

                End If
            End If
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' ShowPropertyMetaDatamessages compares each new option value with this one and prints nothing
    ''' when they are equal.
    ''' </summary>
    Private Shared ShowPropertyMetaDatamessagesLastValue As String = ""

    ''' <summary>
    ''' Writes tutorial notes for a chosen debug option to the build output, only while
    ''' MicroDebugTutorialMode is on. Text comes from board or IDE properties named after the option
    ''' key; key "k" reads "meta_k.sentence", "meta_k.paragraph", "meta_k.comment" and the image and
    ''' reference entries. Any error is ignored.
    ''' </summary>
    Friend Shared Sub ShowPropertyMetaDatamessages(ByVal varIn As Object, ByVal oBoard As Board, ByVal sRealValue As String)

        Try

            If Not AddInApp.AppSettings.MicroDebugTutorialMode Then Exit Sub ' feature disabled

            If ShowPropertyMetaDatamessagesLastValue = sRealValue Then Exit Sub


            Dim HasParagraph As Boolean = False
            ' The header and separator lines appear only when a sentence or paragraph exists. The
            ' comment, image and reference lines print on their own whenever present.
            If oBoard.getOrIDE("meta_" & sRealValue & ".sentence") <> "" Or oBoard.getOrIDE("meta_" & sRealValue & ".paragraph") <> "" Then
                HasParagraph = True
            End If

            If HasParagraph Then
                AddInApp.builderMessage("")
                ' varIn is the caption the user picked, so the header names the option as it
                ' appeared in the combo.
                AddInApp.builderMessage("Tutorial Mode: Debugger '" + varIn + "'    tip: ctrl+click links")
            End If

            If oBoard.getOrIDE("meta_" & sRealValue & ".sentence") <> "" Then AddInApp.builderMessage("  " & oBoard.getOrIDE("meta_" & sRealValue & ".sentence"))
            If oBoard.getOrIDE("meta_" & sRealValue & ".paragraph") <> "" Then AddInApp.builderMessage("  " & oBoard.getOrIDE("meta_" & sRealValue & ".paragraph"))

            If HasParagraph Then
                AddInApp.builderMessage("  ------------------------------------")

            End If

            If oBoard.getOrIDE("meta_" & sRealValue & ".comment") <> "" Then AddInApp.builderMessage("  " & oBoard.getOrIDE("meta_" & sRealValue & ".comment"))


            If oBoard.getOrIDE("meta_" & sRealValue & ".image.connect") <> "" Then AddInApp.builderMessage("  Connection: " & oBoard.getOrIDE("meta_" & sRealValue & ".image.connect"))
            If oBoard.getOrIDE("meta_" & sRealValue & ".image.operation") <> "" Then AddInApp.builderMessage("  Operation: " & oBoard.getOrIDE("meta_" & sRealValue & ".image.operation"))
            If oBoard.getOrIDE("meta_" & sRealValue & ".image.demo") <> "" Then AddInApp.builderMessage("  Demo: " & oBoard.getOrIDE("meta_" & sRealValue & ".image.demo"))
            If oBoard.getOrIDE("meta_" & sRealValue & ".reference.usage.url") <> "" Then AddInApp.builderMessage("  Usage Reference: " & oBoard.getOrIDE("meta_" & sRealValue & ".reference.usage.url"))
            If oBoard.getOrIDE("meta_" & sRealValue & ".reference.setup.url") <> "" Then AddInApp.builderMessage("  Setup Reference: " & oBoard.getOrIDE("meta_" & sRealValue & ".reference.setup.url"))

            If HasParagraph Then
                AddInApp.builderMessage("  -----------------------------------")
                AddInApp.builderMessage("")
            End If

        Catch ex As Exception

        End Try


    End Sub

End Class
