Imports System.Drawing
Imports EnvDTE
Imports Visual.Micro
Imports Visual.Micro.TorneZaAPI
Imports Visual.Micro.Utils

''' <summary>
''' The entry point the host calls. OnConnection and OnStartupComplete start the extension,
''' QueryStatus decides how each command shows, and Exec runs it. Command names arrive with the
''' prefix "Visual.Micro.Visual.Studio.Arduino.Helper.". AddInApp and the combo caches are
''' Shared, so every instance works on the same state.
''' </summary>
Public Class Helper

    Public Shared VSPackage As Object
    ''' <summary>
    ''' Shown in the app combo and compared by exact text when picked, so both uses must read
    ''' this constant.
    ''' </summary>
    Private Const CONFIG_MANAGER_LIST_TEXT As String = "<Configure IDE Locations>"
    ''' <summary>
    ''' Host automation object, stored here by OnConnection. QueryStatus and Exec read the host
    ''' version, the debugger mode and the active solution projects through it, so OnConnection must
    ''' run before either of them does real work.
    ''' </summary>
    Private _applicationObject As EnvDTE80.DTE2
    ''' <summary>
    ''' Passed to the AddInApp constructor in OnConnection.
    ''' </summary>
    Private _addInInstance As DTEAddinFake
    ''' <summary>
    ''' The host command event source that AddinKickOff attaches the BeforeExecute handler to.
    ''' </summary>
    Private commandEvents As EnvDTE.CommandEvents
    ''' <summary>
    ''' Shared by every Helper and Nothing until OnConnection creates it. QueryStatus, Exec and
    ''' OnBeginShutdown each test it for Nothing before use, and it is created only while it is
    ''' still Nothing, so a later connection reuses the same object.
    ''' </summary>
    Public Shared AddInApp As AddInApp
    Public Shared McuApiLoaded As Boolean = False

    Public Sub OnAddInsUpdate(ByRef custom As System.Array)
    End Sub
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Shared, and replaced only while it still compares equal to an empty string, so the first
    ''' OnConnection in the process decides it and later connections keep that value.
    ''' </summary>
    Public Shared VSStartUpPath As String = ""
    ''' <summary>
    ''' Per instance, unlike the shared AddInApp. AddinKickOff sets it once its one-time steps have
    ''' run. Until then QueryStatus treats this Helper as having no boards, even if another instance
    ''' has finished setup.
    ''' </summary>
    Private IsSetup As Boolean = False
    Private lastSelectedLib As SketchLibrary
    ''' <summary>
    ''' The user library last picked in this instance's user library combo. Its caption becomes the
    ''' combo caption on later caption queries.
    ''' </summary>
    Private lastSelectedUserLib As SketchLibrary
    ''' <summary>
    ''' Written by both the core library combo and the all-library combo, so a pick in either one
    ''' sets the caption of both.
    ''' </summary>
    Private lastSelectedCoreLib As SketchLibrary
    ''' <summary>
    ''' The hardware library last picked in this instance's hardware library combo. It is shown as
    ''' that combo's caption afterwards.
    ''' </summary>
    Private lastSelectedHardwareLib As SketchLibrary
    ''' <summary>
    ''' Position i names board i of SketchBase.Boards.BoardsList. Set it to Nothing to force a
    ''' rebuild.
    ''' </summary>
    Friend Shared BoardNamesComboListData As String() = Nothing
    ''' <summary>
    ''' Built on first request and reused afterwards.
    ''' </summary>
    Friend Shared AppNamesComboListData As List(Of String) = Nothing

    ''' <summary>
    ''' Only the two connect modes this class compares against. OnConnection starts the extension at
    ''' once only for ext_cm_AfterStartup.
    ''' </summary>
    Public Enum ext_ConnectMode As Integer
        ext_cm_UISetup = 0
        ext_cm_AfterStartup = 1
    End Enum

    ''' <summary>
    ''' Appends tabs to the first item until its drawn width in the host font reaches that of
    ''' the widest item. Empty or Nothing lists are left alone.
    ''' </summary>
    Private Shared Sub PadBoardComboSeedText(ByVal items As List(Of String))
        ' A Nothing or empty list has nothing to pad. The fallback's Max call would also throw on
        ' an empty sequence, so both early returns protect it.
        If items Is Nothing Then
            Return
        End If
        If items.Count = 0 Then
            Return
        End If

        ' Earlier trailing tabs are removed first, so repeated calls do not keep growing the
        ' item.
        Dim result As String = If(items(0), String.Empty).TrimEnd(vbTab)
        'Important: '|' should be treated as padding too
        Try
            ' The font family and size come from OnConnection, which keeps Segoe UI at 9 when the
            ' host settings cannot be read. Any failure to create the font or to measure lands in
            ' the Catch and then in the character-count fallback below.
            Using boardFont As New Font(SketchBase.VS_ENV_Font, SketchBase.VS_ENV_FontSize)

                ' A Graphics not tied to any window, used only for measuring.
                Using g As Graphics = Graphics.FromHwndInternal(IntPtr.Zero)

                    ' The widest measured entry. The first entry is measured too, with whatever
                    ' tabs it carried before trimming, so the padded result is never narrower than
                    ' the entry was.
                    Dim maxWidth As Single = 0
                    For Each item As String In items
                        ' "|" ends every measured text, so trailing tabs, which MeasureString
                        ' otherwise leaves out, count toward the width. Every width carries
                        ' the same extra bar.
                        Dim w As Single = g.MeasureString(If(item, String.Empty) & "|", boardFont).Width
                        If w > maxWidth Then
                            maxWidth = w
                        End If
                    Next
                    ' Add tabs until we match or exceed the maximum width
                    Dim padded As String = result
                    ' Adds tabs while one more tab still stays under the maximum.
                    Do While g.MeasureString(padded & vbTab & "|", boardFont).Width < maxWidth
                        padded += vbTab
                    Loop
                    ' Adds one more tab if the item is still short, so the result reaches the
                    ' maximum and overshoots by less than one tab.
                    If g.MeasureString(padded & "|", boardFont).Width < maxWidth Then
                        padded += vbTab
                    End If
                    ' The list is changed in place, so the caller sees the padded first entry in
                    ' the same list object it passed in.
                    items(0) = padded
                    ' Returning here skips the character-count fallback, which runs only when
                    ' something inside the Try has thrown.
                    Return
                End Using
            End Using
        Catch ex As Exception
        End Try
        ' Fallback when measuring fails, counting one tab as 8 characters. Example: longest
        ' item 30 characters, first item 10, gives Ceiling(20 / 8) = 3 tabs. A first item at
        ' least as long as the others gets none.
        Dim ml As Integer = items.Max(Function(item) If(item, String.Empty).Length)
        ' In VB the / operator gives a Double, so Ceiling rounds any partial tab up. Example: 20 /
        ' 8 = 2.5 gives 3, while 16 / 8 = 2 gives exactly 2.
        Dim s As Integer = CInt(Math.Ceiling(Math.Max(0, ml - result.Length) / 8))
        If s > 0 Then
            ' The fallback pads the trimmed text, so tabs from an earlier call are replaced rather
            ' than added to.
            items(0) = result + New String(vbTab, s)
        Else
            items(0) = result
        End If
    End Sub

    ''' <summary>
    ''' Runs on each connection. The shared AddInApp is created only once per process, and an
    ''' AfterStartup connection also starts the one-time setup.
    ''' </summary>
    Public Sub OnConnection(ByVal __applicationObject As EnvDTE80.DTE2, ByVal connectMode As ext_ConnectMode, ByVal addInInst As Object, ByRef custom As System.Array)

        ' Stored first, because the version read, the font read and the AddInApp construction
        ' below all go through it.
        _applicationObject = __applicationObject

        Try
            ' "0.0" keeps later version handling working when the host version cannot be read.
            SketchBase.VS_VER = _applicationObject.Version
        Catch ex As Exception
            SketchBase.VS_VER = "0.0"
        End Try

        ' These defaults stay in effect if the host font settings cannot be read.
        SketchBase.VS_ENV_Font = "Segoe UI"
        SketchBase.VS_ENV_FontSize = 9.0F

        Try

            ' Reads the host's font settings for dialogs and tool windows. PadBoardComboSeedText
            ' later measures the board combo entries in this font, so the tab padding matches what
            ' the host draws.
            Dim props As Properties = _applicationObject.DTE.Properties("FontsAndColors", "Dialogs and Tool Windows")

            ' The result is unused. The call throws when the item does not exist, which skips
            ' the font reads below.
            props.Item("FontsAndColorsItems")

            ' FontFamily is read before FontSize. If only the size conversion below fails, the
            ' family read here stays in place and the size keeps its 9-point default.
            SketchBase.VS_ENV_Font = CType(props.Item("FontFamily").Value, String)
            ' CType must be able to convert the property value to a Double. If it cannot, the
            ' Catch leaves the default size.
            SketchBase.VS_ENV_FontSize = CType(props.Item("FontSize").Value, Double)
        Catch ex As Exception

        End Try


        ' Child processes started later by this process inherit this variable.
        Environment.SetEnvironmentVariable("CYGWIN", "nodosfilewarning")

        ' The host executable's folder is used as the start-up path the first time any Helper
        ' connects in this process.
        If VSStartUpPath = "" Then
            VSStartUpPath = IO.Path.GetDirectoryName(_applicationObject.Application.FileName)
        End If
        ' In VB, Nothing compares equal to an empty string. A Nothing result from
        ' GetDirectoryName, such as for a root path, therefore also falls through to the current
        ' directory.
        If VSStartUpPath = "" Then
            VSStartUpPath = IO.Directory.GetCurrentDirectory()
        End If

        ' Any failure that no inner Try catches ends in the message box at the end of this method,
        ' and the connection continues without the AfterStartup kickoff.
        Try
            ' Created once per process and shared by all Helper instances.
            If AddInApp Is Nothing Then
                Try
                    ' The constructor gets the host object and the add-in instance field. If it
                    ' throws, the assignment never happens and AddInApp stays Nothing for every
                    ' Helper.
                    AddInApp = New AddInApp(_applicationObject, _addInInstance)
                Catch ex As Exception
                    Try
                        ' Any failure while reporting is swallowed. The Return that follows then
                        ' ends the method without reaching the outer message box.
                        AddInApp.statusMessage("There was an error creating an instance of the Arduino Extension. Please report this to https://www.vendor.example" &
                                vbCrLf & ex.ToString())
                    Catch
                    End Try
                    ' When creation fails, nothing else in this method runs, and QueryStatus
                    ' returns early while AddInApp is Nothing.
                    Return
                End Try

                If Not AddInApp Is Nothing Then
                    ' The shared SketchBase receives AddInApp as its ParentWin32window as soon as
                    ' the object exists, before InitVS runs.
                    SketchBase.ParentWin32window = AddInApp

                    ' Only the trace wording depends on this test: when either bar is not
                    ' auto-hidden, the message adds a tip about toolbar visibility. Or evaluates
                    ' both settings.
                    If AddInApp.AppSettings.AutoHideBoardsBar = False Or AddInApp.AppSettings.AutoHideSerialBar = False Then
                        AddInApp.TraceWrite("Application", "Loading on-demand because it was required by a toolbar or project. tip: vMicro > Toolbar Auto Visbility.", False)
                    Else
                        AddInApp.TraceWrite("Application", "Loading on-demand because it was required by a toolbar or project.", False)
                    End If
                    ' InitVS sits inside the block guarded by AddInApp Is Nothing, so it runs once
                    ' per process, right after the shared object is created.
                    AddInApp.InitVS()
                    Try
                        'assure the default editor is configured for .ino and .pde files
                        LibShared.LazyInstaller.AddDefaultEditorsVS(_applicationObject.Version, "ino")
                        ' Both registrations share one Try, so if the ino registration throws,
                        ' this pde registration is skipped and only a trace line records the
                        ' failure.
                        LibShared.LazyInstaller.AddDefaultEditorsVS(_applicationObject.Version, "pde")
                    Catch ex As Exception
                        AddInApp.TraceWrite("Status", "Application - Unable to configure the default c++ editor for .ino files.", False)
                    End Try
                End If
            End If

            ' Only AfterStartup starts the extension here; other modes wait for
            ' OnStartupComplete.
            If connectMode = ext_ConnectMode.ext_cm_AfterStartup Then
                ' AddinKickOff, the cache clear and the tutorial note share this Try. A throw in
                ' the kickoff skips the other two and is traced below.
                Try
                    AddinKickOff()
                    AddInApp.CurrentSketchCacheClear()
                    ' The tutorial note uses the same two-bar test as the trace above and appears
                    ' only when tutorial mode is on.
                    If AddInApp.AppSettings.MicroTutorialMode Then
                        If AddInApp.AppSettings.AutoHideBoardsBar = False Or AddInApp.AppSettings.AutoHideSerialBar = False Then
                            AddInApp.builderMessage("Visual Micro Tutorial Mode: Board packages were loaded on-demand because a toolbar or project required them. Tip: To improve the speed that Visual Studio loads, use Visual Studio's toolbar visibility or vMicro's auto toolbar visibility to control when the board packages are loaded into cache. The small VMicro toolbar can always be visible, it does not cause load until clicked. Other toolbars might cause load. (Tutorial mode can be switched off using the vMicro menu, it is recommended to keep it on initially when using this product)")
                        End If
                    End If
                Catch ex As Exception
                    ' A failure is always traced. In tutorial mode the exception message is also
                    ' written to the build output.
                    AddInApp.TraceWrite("Error", "Failed to load Visual Micro " & ex.Message.ToString, False)
                    If AddInApp.AppSettings.MicroTutorialMode Then
                        AddInApp.builderMessage("Visual Micro Tutorial Mode: Visual Micro failed to load. Please review the IDE locations and Board Manager. " & ex.Message)
                    End If
                End Try

            End If
        Catch ex As Exception
            ' Reached only for failures outside the inner Trys. The user sees the full exception
            ' text in a message box.
            MsgBox("There was an error loading the Arduino addin. Please report this to https://www.vendor.example" &
                    vbCrLf & ex.ToString())
        End Try

    End Sub

    ''' <summary>
    ''' One-time setup guarded by IsSetup, since OnConnection and OnStartupComplete may both
    ''' call it. Each step has its own Try, so one failing step does not stop the others or the
    ''' flag.
    ''' </summary>
    Private Sub AddinKickOff()
        ' The outer Try swallows everything, so this method never throws back to OnConnection or
        ' OnStartupComplete.
        Try
            Dim sPrivateKey As String = AddInApp.AppSettings.HardwareId
            Dim sPublicKey As String = AddInApp.AppSettings.SerialNumber
            ' IsSetup is per instance while AppHasLaunched is shared. A second Helper instance
            ' therefore attaches another BeforeExecute handler and calls SetupUITimer again, but
            ' never repeats AddinLaunched.
            If Not IsSetup Then


                Try
                    ' The CommandEvents object is kept in a field because EnvDTE event sources
                    ' stop raising events once they are garbage collected.
                    commandEvents = _applicationObject.Events.CommandEvents
                    ' From here on, host commands raise BeforeExecute into
                    ' AddInApp.OnBeforeCommandEvent. A failure to attach is only traced, and the
                    ' later steps still run.
                    AddHandler commandEvents.BeforeExecute, AddressOf AddInApp.OnBeforeCommandEvent

                Catch ex As Exception
                    AddInApp.TraceWrite("CommandEvents", "Unable to add handle" & ex.Message, False)
                End Try

                Try
                    ' AppHasLaunched lives on the shared AddInApp, so AddinLaunched runs once
                    ' per process.
                    If Not AddInApp.AppHasLaunched Then
                        ' The flag is set before AddinLaunched runs, so a throw inside it cannot
                        ' let a later call run it a second time.
                        AddInApp.AppHasLaunched = True
                        AddInApp.AddinLaunched()
                        ' After the first launch work, a UI invalidation is requested through the
                        ' shared flag.
                        AddInApp.RequireInvalidateUI = True
                    End If
                Catch ex As Exception
                End Try

                Try
                    ' Runs on the first setup of each Helper instance, after the launch step,
                    ' whether or not that step succeeded.
                    AddInApp.SetupUITimer()
                Catch ex As Exception
                    AddInApp.TraceWrite("LaunchTimedEvents", "Failed" & ex.ToString, False)
                End Try

                ' If AddInApp is Nothing, the earlier setting reads throw, IsSetup stays
                ' False, and the next call tries again.
                IsSetup = True
            End If
        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Calls the same guarded setup as OnConnection. When an AfterStartup connection has already
    ''' run it, IsSetup turns this call into a no-op for the same instance.
    ''' </summary>
    Public Sub OnStartupComplete(ByRef custom As System.Array)
        Try     ' not sure why this is getting called twice in VS2010?
            AddinKickOff()
        Catch ex As Exception

        End Try
    End Sub

    Public Sub OnBeginShutdown(ByRef custom As System.Array)
        ' Set first so QueryStatus and Exec return at once during shutdown.
        If AddInApp Is Nothing Then
            Return
        End If
        AddInApp.IsShuttingDown = True
        Try

            ' The shared object's own shutdown runs first; the UI yield and the pause follow it. A
            ' throw in any of them is swallowed.
            AddInApp.OnBeginShutdown()
            AddInApp.UIYield()
            ' Blocks shutdown for half a second after yielding to the UI.
            System.Threading.Thread.Sleep(500)
        Catch ex As Exception

        End Try
    End Sub

#Region "QueryStatus"

    ''' <summary>
    ''' Sets how each command the host asks about shows. The checks run in a fixed order and the
    ''' first one that returns wins, so moving a block changes which rule applies. Status is a
    ''' sum of flags: Supported alone shows a greyed item, plus Enabled an active one, plus
    ''' Latched a checked one, plus Invisible a hidden one. Each flag must be added at most
    ''' once, or the sum carries into another flag.
    ''' </summary>
    Public Sub QueryStatus(ByVal commandName As String, ByVal neededText As EnvDTE.vsCommandStatusTextWanted, ByRef status As vsCommandStatus, ByRef commandText As Object)

        ' Any exception leaves status at whatever was set before it.
        Try
            ' Filled only further down, after the name-based rules have had their chance to return
            ' early.
            Dim prj As EnvDTE.Project = Nothing

            ' Replace removes the prefix wherever it occurs. A name without the prefix is kept
            ' whole, and the prefix check further down then returns it untouched.
            Dim sCmd As String = commandName.Replace("Visual.Micro.Visual.Studio.Arduino.Helper.", "")

            ' Without the shared object there is nothing to decide, so status keeps the value the
            ' host passed in.
            If AddInApp Is Nothing Then
                Return
            End If
            If AddInApp.IsShuttingDown Then
                Return
            End If

            ' For non-trial keys the item shows only when the debugger is not enabled and the
            ' licence has expired. The check after it overrides that: with no basic debugger
            ' key and the debugger not enabled, the item is enabled.
            If commandName = "Visual.Micro.Visual.Studio.Arduino.Helper.ToolsBUYUpgrade" Then

                ' Trial keys skip this block and get a status only from the basic debugger check
                ' below. For example, a trial key with no basic debugger key and the debugger off
                ' ends enabled; otherwise it keeps the host's status.
                If AddInApp.IsTrialLicenseKey = False Then
                    If AddInApp.DebugToolEnabled = False And AddInApp.IsLicenseExpired Then
                        status = EnvDTE.vsCommandStatus.vsCommandStatusSupported + EnvDTE.vsCommandStatus.vsCommandStatusEnabled
                    Else
                        status = EnvDTE.vsCommandStatus.vsCommandStatusSupported + EnvDTE.vsCommandStatus.vsCommandStatusInvisible
                    End If
                End If

                ' For example, a non-trial key whose licence is still valid is first set to hidden
                ' above, then switched back to enabled here if no basic debugger key is stored and
                ' the debugger is off.
                If String.IsNullOrEmpty(AddInApp.ProductManager.getLicenseKey(AddInApp.PRODUCTID_BASIC_DEBUGGER)) And AddInApp.DebugToolEnabled = False Then
                    status = EnvDTE.vsCommandStatus.vsCommandStatusSupported + EnvDTE.vsCommandStatus.vsCommandStatusEnabled
                End If
                Return
            End If

            ' The two trial commands are exclusive: while a trial runs this one is enabled and
            ' the ended one hidden, and after expiry the reverse. Non-trial keys leave status
            ' as the host passed it.
            If commandName = "Visual.Micro.Visual.Studio.Arduino.Helper.ToolsBUYUpgradeTrialMode" Then
                If AddInApp.IsTrialLicenseKey = True And AddInApp.IsLicenseExpired Then
                    status = EnvDTE.vsCommandStatus.vsCommandStatusSupported + EnvDTE.vsCommandStatus.vsCommandStatusInvisible
                ElseIf AddInApp.IsTrialLicenseKey = True And AddInApp.IsLicenseExpired = False Then
                    status = EnvDTE.vsCommandStatus.vsCommandStatusSupported + EnvDTE.vsCommandStatus.vsCommandStatusEnabled
                End If
                Return
            End If

            If commandName = "Visual.Micro.Visual.Studio.Arduino.Helper.ToolsBUYUpgradeTrialEnded" Then
                ' Mirrors the trial-mode rule with the two outcomes swapped. For non-trial keys,
                ' status keeps the host's value here as well.
                If AddInApp.IsTrialLicenseKey = True And AddInApp.IsLicenseExpired = True Then
                    status = EnvDTE.vsCommandStatus.vsCommandStatusSupported + EnvDTE.vsCommandStatus.vsCommandStatusEnabled
                ElseIf AddInApp.IsTrialLicenseKey = True And AddInApp.IsLicenseExpired = False Then
                    status = EnvDTE.vsCommandStatus.vsCommandStatusSupported + EnvDTE.vsCommandStatus.vsCommandStatusInvisible
                End If
                Return
            End If

            ' Any of these counts as having no boards: no current app, an app without boards,
            ' setup not finished, invalid configuration, or no bronze support.
            Dim HasNoBoards As Boolean = False
            ' Computed for every command that gets past the licence items, before any per-command
            ' rule, so the later rules all see the same answer.
            If SketchBase.CurrentMCUApplication Is Nothing Then
                HasNoBoards = True
            ElseIf SketchBase.CurrentMCUApplication.HasBoards = False Then
                HasNoBoards = True
            End If
            ' IsSetup belongs to this Helper, so a Helper whose AddinKickOff has not finished
            ' reports no boards even while another instance is fully set up.
            If Not IsSetup Then
                HasNoBoards = True
            End If
            If AddInApp.VMConfigIsNotValid Then
                HasNoBoards = True
            End If

            If SketchBase.SupportBronze = False Then
                HasNoBoards = True
            End If


            ' This item is the inverse of the board checks. It shows while any no-boards condition
            ' holds and hides once all of them pass, so it disappears when boards become
            ' available.
            If sCmd = "ToolsConfigurationManagerIfNoBoards" Then
                If HasNoBoards Then
                    status = EnvDTE.vsCommandStatus.vsCommandStatusSupported + EnvDTE.vsCommandStatus.vsCommandStatusEnabled
                Else
                    status = EnvDTE.vsCommandStatus.vsCommandStatusSupported + EnvDTE.vsCommandStatus.vsCommandStatusInvisible
                End If
                Return
            End If

            ' The platform explorer stays usable with no boards. This return comes before the
            ' bronze check, so it also works without a licence.
            If sCmd = "ToolsPlatformExplorer" Then
                ' With boards present this command falls through to PaidOnlyButShowMenu. Bronze
                ' support must already hold there, since its absence counts as having no boards,
                ' so the item also ends enabled.
                If HasNoBoards Then
                    'allow during tutorial mode
                    status = EnvDTE.vsCommandStatus.vsCommandStatusSupported + EnvDTE.vsCommandStatus.vsCommandStatusEnabled
                    Return
                End If
            End If

            ' Every check below this return runs only with SupportBronze set.
            If SketchBase.SupportBronze = False Then
                status = EnvDTE.vsCommandStatus.vsCommandStatusSupported + EnvDTE.vsCommandStatus.vsCommandStatusInvisible
                Return
            End If

            ' Commands listed here need a sketch project; they are decided at the
            ' NotInPaidPublicLists check further down.
            Dim NotInPaidPublicLists As New List(Of String)(New String() {"ArduinoBoardDebugOptionCombo", "PublishLibraryToSketchBook", "ToolsDebugVisualRunDigitalMonitorOnAllBP", "ToolsDebugVisualRunAnalogMonitorOnAllBP", "ToolsDebugVisualDigitalPins", "ToolsDebugVisualAnalogPins", "ToolsDebugVisualFreeMemory", "ToolsAlwaysUseVisualStudioDebugger", "HelpAddItemImportLocalSources", "SketchUploadWwwFiles", "ToolsDebugProjectReset", "ToolsSetUploadUsingProgrammer", "DebuggerLocalSerialMonitor", "StandardDebugSettingsMenu", "ArduinoDebugLocalSpeedComboBox", "ArduinoDebugRemoteSpeedComboBox", "ArduinoDebugLocalPortsComboBox", "ArduinoHwDebugLocalPortsComboBox", "ArduinoDebugRemotePortsComboBox", "ToolsCreateCustomMIDebuggerJson", "StandardAddItemArduinoBoardTXT", "SketchAutoDiscoverIncludesGlobalDefault", "SketchAutoDiscoverIncludesCache", "SketchAllowLibrarySourceOverride", "SketchAutoDiscoverIncludes", "ToolsConvertSolutionToLinuxIntellisense", "ViewVMProjectProperties", "SketchRebuild", "SketchCompileUpload", "SketchCompile", "StandardAddItemArduinoCode", "StandardAddItemImportAllLibFiles", "StandardAddItemArduinoLibrary", "StandardAddItemArduinoLibrary", "StandardAddItemArduinoCppCode", "StandardAddItemArduinoCppClass", "StandardAddItemArduinoSCode", "StandardAddItemArduinoCCode", "ProjectMenuAddItemArduinoCode", "ProjectMenuAddItemArduinoCCode", "ProjectMenuAddItemArduinoCppCode", "ProjectAddItemArduinoCppClass", "StandardAddItemLibsMenuArduino", "StandardAddItemArduino", "StandardAddItemLibsMenuUser", "LibsMenuRefresh", "ToolsInstalllLibraryFromLibManager", "ToolsInstallLibraryFromZip", "", "ArduinoCoreLibraryListComboBox", "ArduinoUserLibraryListComboBox", "DeActivateLicense", "SketchAutoDiscoverIncludesComboBox", "SketchAutoDiscoverIncludesLibInLibComboBox", "SketchAutoDiscoverIncludesLibInSketchComboBox", "EnsureAllFilesInProject", "SketchAnalyseCompile"})

            ' Only membership is tested, so the order and any repeated names in these lists do not
            ' matter. DeActivateLicense also appears in NotInPaidPublicLists and AllwaysOnMenu,
            ' but the check on this list comes first and decides it.
            Dim PaidOnlyButShowMenu As New List(Of String)(New String() {"ToolsInstallVisualMicroGDBDebugger", "ToolsConfigurationManager", "PlatformExplorer", "ToolsPlatformExplorer", "ToolsResetUI", "ToolsVisualMicroHome", "ToolsVisualMicroHelp", "VisualMicroHome", "VisualMicroHelp", "VisualMicroHelpDebugWalkthrough", "VisualMicroHelpForum", "VisualMicroHelpAutoUpdate", "VisualMicroReleaseNotes", "DeActivateLicense"})

            ' Debug tools gated by simple debug mode. When the mode is off they join
            ' PaidDisabledButVisible just below and are also dropped from sketch visibility
            ' further down, so they end greyed without paid menus and hidden with them.
            Dim DebugToolsMenu As New List(Of String)(New String() {"ToolsDebugVisualRunDigitalMonitorOnAllBP", "ToolsDebugVisualRunAnalogMonitorOnAllBP", "ToolsDebugVisualDigitalPins", "ToolsDebugVisualAnalogPins", "ToolsDebugVisualFreeMemory", "ToolsDebugProjectReset", "DebuggerLocalSerialMonitor", "StandardDebugSettingsMenu", "ArduinoDebugLocalSpeedComboBox", "ArduinoDebugRemoteSpeedComboBox", "ArduinoDebugLocalPortsComboBox", "ArduinoDebugRemotePortsComboBox"})

            ' Debug tools join this list when simple debug mode is off, so without paid menus
            ' they show greyed out instead of hidden.
            Dim PaidDisabledButVisible As New List(Of String)(New String() {"ToolsIDEFastStart", "StandardAddExistingCore", "StandardAddItemImportAllLibFiles", "StandardAddItemImportAllFiles", "StandardAddItemImportAllFiles"})
            ' If reading DebugSimpleModeEnabled throws, the debug tools are simply not added, and
            ' the list keeps its fixed entries.
            Try
                If Not AddInApp.DebugSimpleModeEnabled Then
                    PaidDisabledButVisible.AddRange(DebugToolsMenu)
                End If
            Catch
            End Try
            ' The import-all commands are hidden before the paid rule below can show them
            ' greyed out.
            If sCmd = "StandardAddItemImportAllFiles" Or sCmd = "StandardAddItemImportAllLibFiles" Then
                status = EnvDTE.vsCommandStatus.vsCommandStatusSupported + EnvDTE.vsCommandStatus.vsCommandStatusInvisible
                Return
            End If

            ' Greyed out means Supported alone, without Enabled. For example, ToolsIDEFastStart
            ' without paid menus returns here, so the check mark that the Select below would add
            ' for it is never set.
            If PaidDisabledButVisible.IndexOf(sCmd) > -1 And SketchBase.SupportPaidMenus = False Then
                status = EnvDTE.vsCommandStatus.vsCommandStatusSupported
                Return
            End If

            If sCmd = "ToolsResetUI" Then
                ' From host version 14.0 onward the reset command is hidden.
                If CDbl(_applicationObject.Version) >= 14.0 Then
                    status = EnvDTE.vsCommandStatus.vsCommandStatusSupported + EnvDTE.vsCommandStatus.vsCommandStatusInvisible
                    Return
                End If

            End If

            ' SupportBronze has already been required by the return above it, so the commands
            ' listed here come back enabled.
            If PaidOnlyButShowMenu.IndexOf(sCmd) > -1 Then
                If SketchBase.SupportBronze Then
                    status = EnvDTE.vsCommandStatus.vsCommandStatusSupported + EnvDTE.vsCommandStatus.vsCommandStatusEnabled
                Else
                    status = EnvDTE.vsCommandStatus.vsCommandStatusSupported + EnvDTE.vsCommandStatus.vsCommandStatusInvisible
                End If
                Return
            End If

            ' Until the UI is set up, status stays as the host passed it.
            If AddInApp.UIIsSet = False Then
                Return
            End If

            ' Text requests are answered as unsupported; only plain status queries go on.
            If neededText <> EnvDTE.vsCommandStatusTextWanted.vsCommandStatusTextWantedNone Then
                status = EnvDTE.vsCommandStatus.vsCommandStatusUnsupported
                Return
            End If
            ' Names that do not start with this class's prefix keep the host's status untouched.
            If commandName.IndexOf("Visual.Micro.Visual.Studio.Arduino.Helper.") <> 0 Then
                Return
            End If

            ' While configuration is invalid, every command except the app combo is hidden,
            ' which leaves the user a way to fix it. Invisible here is not combined with
            ' Supported.
            If commandName.IndexOf("MicroAppsComboBox") = -1 Then
                If AddInApp.VMConfigIsNotValid Then
                    status = EnvDTE.vsCommandStatus.vsCommandStatusInvisible
                    Return
                End If
            End If

            ' Commands created per item carry a suffix after "_", so "ToolsProgrammer_x" is
            ' matched as "ToolsProgrammer" against AllwaysOnMenu. The Select below still uses
            ' the full name.
            Dim sCommandName As String = sCmd
            If sCommandName.IndexOf("_") > -1 Then
                sCommandName = sCommandName.Substring(0, sCommandName.IndexOf("_"))
            End If

            ' Commands listed here are enabled without needing a sketch project. The Select below
            ' then adds check marks, greys them out or hides them one by one, and every one of
            ' them ends at the Return after End Select.
            Dim AllwaysOnMenu As New List(Of String)(New String() {"ToolsIDEFastStart", "ToolsInstallVisualMicroGDBDebugger", "SketchParallelBuild", "ToolsDefaultDebugDelayOrDTR", "ToolsDefaultDebugPerfStats", "ToolsDefaultDebugInBreakLiveView", "ToolsUploadAutoOpenSerialMonitor", "ToolsUploadVerify", "CompilerExportBinary", "CompilerIncludeLibraryLocations", "CompilerIncludeSharedProjectFolders", "CompilerIncludeProjectFolder", "CompilerExportWebDebugger", "CompilerSharedCoresCache", "CompilerBuildInProjectIntermediate", "CompilerExportCombinedProjectSourcesAsZipAuto", "CompilerCopyOutputToProject", "CompilerExportBinaryAuto", "CompilerStopOnError", "CompilerShowBuildProperties", "CompilerShowBuildFolder", "BoardOption", "ToolsUploadVerbose", "ToolsVerboseMessages", "ToolsCompilerWarnings", "ToolsCompilerWarningsLibrary", "ToolsCompilerWarningsCore", "ToolsToolsOptions", "ToolsTutorialMode", "ToolsDefaultDebugFullSpeedNoThrottle", "ToolsAllowLibraryDebugging", "ToolsDefaultDebugBreakPause", "RecentArduinoProjectsMRU", "ArduinoOtherSerialPortsComboBox", "ArduinoSerialPortsComboBox", "ArduinoBoardsComboBox", "ArduinoProgrammersListComboBox", "SerialPort", "LibFolder", "LibFolderUser", "OtherSerialPort", "Board", "ToolsProgrammer", "ToolsSerialMonitor", "ToolsSerialMonitor2", "ToolsBurnBootloader", "ToolsPlatformExplorer", "SerialMonitor", "PlatformExplorer", "ToolsResetUI", "ToolsSelectedGetCATID", "ToolsReloadCurrentCore", "SolutionNewArduinoSketch2", "SolutionOpenArduinoSketch8bit", "SolutionOpenArduinoSketch2", "SolutionNewArduinoSketch", "SolutionOpenArduinoSketch", "SolutionAddExistingArduinoSketch", "FileAddNewArduinoSketch", "FileAddExistingArduinoSketch", "StandardNewArduinoSketch", "MicroAppsComboBox", "ToolsBUYUpgrade", "ToolsConfigurationManager", "ToolsAtmelStudioProjectDeviceSelection", "ToolsAlwaysUseAtmelStudioDebugger", "ToolsAlwaysUseDebugger", "ToolsActiveDebugState", "ToolsActiveCodeHasDebugStartPriority", "ToolsActiveDebugContinue", "ToolsActiveCodeTakesPriority", "ToolsSaveBoardPortPerConfig", "ToolsAutoSwitchBoardPort", "ToolsAutoHideBoardsBarUI", "ToolsManualVsibilityAllBars", "ToolsAutoHideAllBars", "ToolsAutoHideBoardOptionsBarUI", "ToolsAutoHideProgrammersBarUI", "ToolsAutoHideBoardDebugOptionsBarUI", "ToolsAutoHidevMicroBarUI", "ToolsAutoHideSerialBarUI", "ToolsAllowVersionLibraryClone", "ToolsAllowProjectLibraryClone", "ToolsAllowSolutionLibraryClone", "ToolsAllowLibraryEditAndDebug", "DeActivateLicense"})

            ' Board option combos are matched by prefix, since each carries its own index.
            If AllwaysOnMenu.IndexOf(sCommandName) >= 0 Or sCmd.IndexOf("ArduinoBoardOptionCombo", StringComparison.InvariantCultureIgnoreCase) = 0 Then
                ' Enabled is the base that the cases below either add Latched to or replace
                ' outright.
                status = EnvDTE.vsCommandStatus.vsCommandStatusSupported + EnvDTE.vsCommandStatus.vsCommandStatusEnabled
                ' Cases without their own Return fall through to the Return after End Select,
                ' keeping the status set here.
                Select Case sCmd
                    Case "SolutionOpenArduinoSketch8bit"
                        'NB. old code hides this menu? Probably because this works on oder versions of Studio?
                        status = EnvDTE.vsCommandStatus.vsCommandStatusInvisible
                        Return
                    Case "ArduinoProgrammersListComboBox"
                        Try
                            ' An empty programmer list hides the combo; a Nothing list leaves
                            ' it enabled.
                            If Not AddInApp.SketchEditor Is Nothing Then
                                Dim selBoard As Board = AddInApp.SketchEditor.getBoardPreferences()
                                If Not selBoard Is Nothing Then
                                    If Not selBoard.TargetPlatform.Programmers Is Nothing Then
                                        'not ready to get the list? avoid a croco
                                        If selBoard.TargetPlatform.Programmers.Count = 0 Then
                                            status = EnvDTE.vsCommandStatus.vsCommandStatusInvisible
                                            Return
                                        End If
                                    End If
                                End If
                            End If
                        Catch
                        End Try


                    ' The app combo keeps the enabled status, even while configuration is invalid,
                    ' since the invalid-configuration rule above skips it.
                    Case "MicroAppsComboBox"

                    Case "ToolsAllowSolutionLibraryClone"
                        If AddInApp.AppSettings.CloneSolutionLibrarySharedProjectWhenSelected Then
                            status += EnvDTE.vsCommandStatus.vsCommandStatusLatched
                        End If
                        ' If the version cannot be converted, the Catch keeps the status set
                        ' above, check mark included.
                        Try
                            ' Below host version 14 the clone options are hidden, and the
                            ' check mark is dropped with the rest of the status.
                            If SketchBase.VSVersionAsInt(_applicationObject.Version) < 14 Then
                                status = EnvDTE.vsCommandStatus.vsCommandStatusInvisible
                            End If
                        Catch
                        End Try

                        Return
                    Case "ToolsAllowVersionLibraryClone"

                        ' Cloning with version numbers applies only when solution or project
                        ' cloning is on.
                        If AddInApp.AppSettings.CloneSolutionLibrarySharedProjectWhenSelected = False And AddInApp.AppSettings.CloneProjectLibrarySharedProjectWhenSelected = False Then
                            ' Invisible is set here without Supported. The check mark from the
                            ' next block may still be added on top of it, and since Latched is a
                            ' separate flag the sum stays valid.
                            status = EnvDTE.vsCommandStatus.vsCommandStatusInvisible
                        End If

                        If AddInApp.AppSettings.CloneVersionNumberWithLibraries Then
                            status += EnvDTE.vsCommandStatus.vsCommandStatusLatched
                        End If
                        Try
                            If SketchBase.VSVersionAsInt(_applicationObject.Version) < 14 Then
                                status = EnvDTE.vsCommandStatus.vsCommandStatusInvisible
                            End If
                        Catch
                        End Try
                        Return
                    ' Same shape as the solution clone item: checked from the project clone
                    ' setting and hidden on hosts below version 14.
                    Case "ToolsAllowProjectLibraryClone"
                        If AddInApp.AppSettings.CloneProjectLibrarySharedProjectWhenSelected Then
                            status += EnvDTE.vsCommandStatus.vsCommandStatusLatched
                        End If
                        Try
                            If SketchBase.VSVersionAsInt(_applicationObject.Version) < 14 Then
                                status = EnvDTE.vsCommandStatus.vsCommandStatusInvisible
                            End If
                        Catch
                        End Try
                        Return
                    ' Checked from CreateLibrarySharedProjectWhenSelected, with the same version
                    ' rule as the clone items.
                    Case "ToolsAllowLibraryEditAndDebug"
                        If AddInApp.AppSettings.CreateLibrarySharedProjectWhenSelected Then
                            status += EnvDTE.vsCommandStatus.vsCommandStatusLatched
                        End If
                        Try
                            If SketchBase.VSVersionAsInt(_applicationObject.Version) < 14 Then
                                status = EnvDTE.vsCommandStatus.vsCommandStatusInvisible
                            End If
                        Catch
                        End Try
                        Return
                    Case "ToolsAlwaysUseVisualStudioDebugger"


                    Case "ToolsSerialMonitor", "ToolsSerialMonitor2"
                        ' Without a selected port, the serial monitor shows greyed out.
                        If AddInApp.SelectedPort = "" Then
                            status = EnvDTE.vsCommandStatus.vsCommandStatusSupported
                        End If
                    ' The auto-hide and priority items below are each checked straight from one
                    ' AppSettings flag and end at the Return after End Select.
                    Case "ToolsAutoHideBoardsBarUI"
                        If AddInApp.AppSettings.AutoHideBoardsBar Then
                            status += EnvDTE.vsCommandStatus.vsCommandStatusLatched
                        End If

                    Case "ToolsAutoHideBoardOptionsBarUI"
                        If AddInApp.AppSettings.AutoHideBoardOptionsBar Then
                            status += EnvDTE.vsCommandStatus.vsCommandStatusLatched
                        End If


                    Case "ToolsAutoHideBoardDebugOptionsBarUI"
                        If AddInApp.AppSettings.AutoHideBoardDebugOptionsBar Then
                            status += EnvDTE.vsCommandStatus.vsCommandStatusLatched
                        End If

                    Case "ToolsAutoHideProgrammersBarUI"
                        If AddInApp.AppSettings.AutoHideProgrammersBar Then
                            status += EnvDTE.vsCommandStatus.vsCommandStatusLatched
                        End If


                    ' This command is checked from AlwaysDebugStartCodeEditorProject, a setting
                    ' whose name differs from the command's name.
                    Case "ToolsActiveCodeHasDebugStartPriority"
                        If AddInApp.AppSettings.AlwaysDebugStartCodeEditorProject Then
                            status += EnvDTE.vsCommandStatus.vsCommandStatusLatched
                        End If

                    ' Checked from AlwaysBuildCodeEditorProject, which again differs from the
                    ' command name.
                    Case "ToolsActiveCodeTakesPriority"
                        If AddInApp.AppSettings.AlwaysBuildCodeEditorProject Then
                            status += EnvDTE.vsCommandStatus.vsCommandStatusLatched
                        End If

                    ' Reached only with paid menus, since without them the PaidDisabledButVisible
                    ' rule has already returned it greyed out.
                    Case "ToolsIDEFastStart"
                        If AddInApp.AppSettings.IDEFastStart Then
                            status += EnvDTE.vsCommandStatus.vsCommandStatusLatched
                        End If

                    Case "ToolsAutoSwitchBoardPort"
                        If AddInApp.AppSettings.AutoSwitchBoardPort Then
                            status += EnvDTE.vsCommandStatus.vsCommandStatusLatched
                        End If
                    ' The command and its setting share the name ToolsSaveBoardPortPerConfig.
                    Case "ToolsSaveBoardPortPerConfig"
                        If AddInApp.AppSettings.ToolsSaveBoardPortPerConfig Then
                            status += EnvDTE.vsCommandStatus.vsCommandStatusLatched
                        End If


                    Case "ToolsAutoHideSerialBarUI"
                        If AddInApp.AppSettings.AutoHideSerialBar Then
                            status += EnvDTE.vsCommandStatus.vsCommandStatusLatched
                        End If

                    Case "ToolsAutoHidevMicroBarUI"
                        If AddInApp.AppSettings.AutoHidevMicroBar Then
                            status += EnvDTE.vsCommandStatus.vsCommandStatusLatched
                        End If


                    ' Handles the rest of the AllwaysOnMenu names and the per-item commands
                    ' matched by prefix. Each If tests one exact name or one prefix, so order
                    ' matters only where a block returns early, as the board option blocks do.
                    Case Else
                        ' Only the programmer item whose suffix equals the selected programmer
                        ' is checked.
                        If sCmd.IndexOf("ToolsProgrammer_") = 0 Then
                            ' For example, with SelectedProgrammerName "p1", only
                            ' "ToolsProgrammer_p1" is checked; every other programmer item stays
                            ' enabled without a mark.
                            If sCmd = "ToolsProgrammer_" & AddInApp.SelectedProgrammerName Then
                                status += EnvDTE.vsCommandStatus.vsCommandStatusLatched
                            End If
                        End If
                        ' These two items are always hidden, even though AllwaysOnMenu lists them.
                        If sCmd = "ToolsAtmelStudioProjectDeviceSelection" Then

                            status = EnvDTE.vsCommandStatus.vsCommandStatusSupported + EnvDTE.vsCommandStatus.vsCommandStatusInvisible
                        End If
                        If sCmd = "ToolsAlwaysUseAtmelStudioDebugger" Then
                            status = EnvDTE.vsCommandStatus.vsCommandStatusSupported + EnvDTE.vsCommandStatus.vsCommandStatusInvisible
                        End If

                        If sCmd = "ToolsAlwaysUseDebugger" Then
                            ' When simple debug mode is off, these debug settings show greyed
                            ' out and never checked.
                            If AddInApp.DebugSimpleModeEnabled Then
                                If AddInApp.AppSettings.DebuggerAutoEnable Then
                                    status += EnvDTE.vsCommandStatus.vsCommandStatusLatched
                                End If
                            Else
                                status = EnvDTE.vsCommandStatus.vsCommandStatusSupported
                            End If
                        End If


                        ' Same pattern as ToolsAlwaysUseDebugger, repeated in the blocks down to
                        ' ToolsDefaultDebugBreakPause. With simple debug mode on, each item is
                        ' checked from its own MicroDebugDefault setting; with it off, each is
                        ' greyed out.
                        If sCmd = "ToolsDefaultDebugInBreakLiveView" Then
                            If AddInApp.DebugSimpleModeEnabled Then
                                If AddInApp.AppSettings.MicroDebugDefaultInBreakLiveView Then
                                    status += EnvDTE.vsCommandStatus.vsCommandStatusLatched
                                End If
                            Else
                                status = EnvDTE.vsCommandStatus.vsCommandStatusSupported
                            End If
                        End If

                        If sCmd = "ToolsDefaultDebugPerfStats" Then
                            If AddInApp.DebugSimpleModeEnabled Then
                                If AddInApp.AppSettings.MicroDebugDefaultPerfStats Then
                                    status += EnvDTE.vsCommandStatus.vsCommandStatusLatched
                                End If
                            Else
                                status = EnvDTE.vsCommandStatus.vsCommandStatusSupported
                            End If
                        End If


                        If sCmd = "ToolsDefaultDebugDelayOrDTR" Then
                            If AddInApp.DebugSimpleModeEnabled Then
                                If AddInApp.AppSettings.MicroDebugDefaultDebugDelayOrDTR Then
                                    status += EnvDTE.vsCommandStatus.vsCommandStatusLatched
                                End If
                            Else
                                status = EnvDTE.vsCommandStatus.vsCommandStatusSupported
                            End If
                        End If

                        If sCmd = "ToolsDefaultDebugFullSpeedNoThrottle" Then
                            If AddInApp.DebugSimpleModeEnabled Then
                                If AddInApp.AppSettings.MicroDebugDefaultFullSpeedNoThrottle Then
                                    status += EnvDTE.vsCommandStatus.vsCommandStatusLatched
                                End If
                            Else
                                status = EnvDTE.vsCommandStatus.vsCommandStatusSupported
                            End If
                        End If

                        If sCmd = "ToolsAllowLibraryDebugging" Then
                            If AddInApp.DebugSimpleModeEnabled Then
                                If AddInApp.AppSettings.MicroDebugDefaultAllowLibraryDebugging Then
                                    status += EnvDTE.vsCommandStatus.vsCommandStatusLatched
                                End If
                            Else
                                status = EnvDTE.vsCommandStatus.vsCommandStatusSupported
                            End If
                        End If

                        If sCmd = "ToolsDefaultDebugBreakPause" Then
                            If AddInApp.DebugSimpleModeEnabled Then
                                ' Inverted: the item is checked when
                                ' MicroDebugDefaultBreakPause is False.
                                If AddInApp.AppSettings.MicroDebugDefaultBreakPause = False Then
                                    status += EnvDTE.vsCommandStatus.vsCommandStatusLatched
                                End If
                            Else
                                status = EnvDTE.vsCommandStatus.vsCommandStatusSupported
                            End If
                        End If

                        ' From here to the web debugger item, the upload and compiler items are
                        ' checked straight from AppSettings, whatever the debug mode.
                        If sCmd = "ToolsUploadAutoOpenSerialMonitor" Then
                            If AddInApp.AppSettings.UploadAutoOpenSerialMonitor Then
                                status += EnvDTE.vsCommandStatus.vsCommandStatusLatched
                            End If
                        End If

                        If sCmd = "ToolsUploadVerify" Then
                            If AddInApp.AppSettings.UploadVerify Then
                                status += EnvDTE.vsCommandStatus.vsCommandStatusLatched
                            End If
                        End If

                        If sCmd = "SketchParallelBuild" Then
                            If AddInApp.AppSettings.CompilerParallelBuild Then
                                status += EnvDTE.vsCommandStatus.vsCommandStatusLatched
                            End If
                        End If


                        If sCmd = "ToolsUploadVerbose" Then
                            If AddInApp.AppSettings.UploadVerbose Then
                                status += EnvDTE.vsCommandStatus.vsCommandStatusLatched
                            End If
                        End If

                        If sCmd = "ToolsVerboseMessages" Then
                            If AddInApp.AppSettings.CompilerVerbose Then
                                status += EnvDTE.vsCommandStatus.vsCommandStatusLatched
                            End If
                        End If


                        ' The three warning items map to CompilerVerboseWarnings,
                        ' CompilerVerboseWarningsLibrary and CompilerVerboseWarningsCore in turn.
                        If sCmd = "ToolsCompilerWarnings" Then
                            If AddInApp.AppSettings.CompilerVerboseWarnings Then
                                status += EnvDTE.vsCommandStatus.vsCommandStatusLatched
                            End If
                        End If

                        If sCmd = "ToolsCompilerWarningsLibrary" Then
                            If AddInApp.AppSettings.CompilerVerboseWarningsLibrary Then
                                status += EnvDTE.vsCommandStatus.vsCommandStatusLatched
                            End If
                        End If

                        If sCmd = "ToolsCompilerWarningsCore" Then
                            If AddInApp.AppSettings.CompilerVerboseWarningsCore Then
                                status += EnvDTE.vsCommandStatus.vsCommandStatusLatched
                            End If
                        End If

                        If sCmd = "CompilerStopOnError" Then
                            If AddInApp.AppSettings.CompilerStopOnError Then
                                status += EnvDTE.vsCommandStatus.vsCommandStatusLatched
                            End If
                        End If


                        If sCmd = "CompilerShowBuildProperties" Then
                            If AddInApp.AppSettings.CompilerShowBuildProperties Then
                                status += EnvDTE.vsCommandStatus.vsCommandStatusLatched
                            End If
                        End If

                        If sCmd = "CompilerShowBuildFolder" Then
                            If AddInApp.AppSettings.CompilerShowBuildFolder Then
                                status += EnvDTE.vsCommandStatus.vsCommandStatusLatched
                            End If
                        End If

                        If sCmd = "CompilerIncludeProjectFolder" Then
                            If AddInApp.AppSettings.CompilerIncludeProjectFolder Then
                                status += EnvDTE.vsCommandStatus.vsCommandStatusLatched
                            End If
                        End If

                        If sCmd = "CompilerIncludeSharedProjectFolders" Then
                            If AddInApp.AppSettings.CompilerIncludeSharedProjectFolders Then
                                status += EnvDTE.vsCommandStatus.vsCommandStatusLatched
                            End If

                        End If

                        If sCmd = "CompilerIncludeLibraryLocations" Then
                            If AddInApp.AppSettings.CompilerIncludeLibraryLocations Then
                                status += EnvDTE.vsCommandStatus.vsCommandStatusLatched
                            End If
                        End If


                        If sCmd = "CompilerSharedCoresCache" Then
                            If AddInApp.AppSettings.CompilerSharedCoresCache Then
                                status += EnvDTE.vsCommandStatus.vsCommandStatusLatched
                            End If
                        End If


                        If sCmd = "CompilerCopyOutputToProject" Then
                            If AddInApp.AppSettings.CompilerCopyOutputToProject Then
                                status += EnvDTE.vsCommandStatus.vsCommandStatusLatched
                            End If

                        End If

                        ' Checked from CompilerExportCombinedProjectZipAuto; the setting name
                        ' drops the word Sources that the command name carries.
                        If sCmd = "CompilerExportCombinedProjectSourcesAsZipAuto" Then
                            If AddInApp.AppSettings.CompilerExportCombinedProjectZipAuto Then
                                status += EnvDTE.vsCommandStatus.vsCommandStatusLatched
                            End If

                        End If

                        ' Export for the web debugger follows the debug-mode pattern and is greyed
                        ' out when simple debug mode is off.
                        If sCmd = "CompilerExportWebDebugger" Then
                            If AddInApp.DebugSimpleModeEnabled Then
                                If AddInApp.AppSettings.CompilerExportWebDebugger Then
                                    status += EnvDTE.vsCommandStatus.vsCommandStatusLatched
                                End If
                            Else
                                status = EnvDTE.vsCommandStatus.vsCommandStatusSupported

                            End If
                        End If

                        If sCmd = "CompilerExportBinaryAuto" Then
                            If AddInApp.AppSettings.CompilerExportBinaryAuto Then
                                status += EnvDTE.vsCommandStatus.vsCommandStatusLatched
                            End If
                        End If

                        ' Enabled only while debugging and stopped at a break; hidden when
                        ' there is no debug listener.
                        If sCmd = "ToolsActiveDebugContinue" Then


                            If Not AddInApp.ActiveDebugListener Is Nothing Then
                                Try
                                    ' Or evaluates both sides, so the host debugger mode is read
                                    ' even when the listener already reports debug mode. A throw
                                    ' from either side lands in the Catch and greys the item.
                                    If AddInApp.ActiveDebugListener.InDebugMode Or _applicationObject.Debugger.CurrentMode <> EnvDTE.dbgDebugMode.dbgDesignMode Then
                                        If AddInApp.ActiveDebugListener.InBreakState Then
                                            status = EnvDTE.vsCommandStatus.vsCommandStatusSupported + EnvDTE.vsCommandStatus.vsCommandStatusEnabled
                                        Else
                                            status = EnvDTE.vsCommandStatus.vsCommandStatusSupported
                                        End If
                                    Else
                                        status = EnvDTE.vsCommandStatus.vsCommandStatusSupported
                                    End If
                                Catch ex As Exception
                                    status = EnvDTE.vsCommandStatus.vsCommandStatusSupported
                                End Try
                            Else

                                ' Without a listener, both branches give the same hidden status,
                                ' so the host debugger mode does not change the result.
                                If _applicationObject.Debugger.CurrentMode <> EnvDTE.dbgDebugMode.dbgDesignMode Then
                                    status = EnvDTE.vsCommandStatus.vsCommandStatusSupported + EnvDTE.vsCommandStatus.vsCommandStatusInvisible
                                Else

                                    status = EnvDTE.vsCommandStatus.vsCommandStatusSupported + EnvDTE.vsCommandStatus.vsCommandStatusInvisible
                                    'HM. Hide Intermately, which causes problems. Get removed anyway ...
                                End If
                            End If

                        End If

                        ' Visible and enabled while a debug session runs, through the listener
                        ' or the host debugger; hidden otherwise or when the check throws.
                        If sCmd = "ToolsActiveDebugState" Then
                            If Not AddInApp.ActiveDebugListener Is Nothing Then
                                Try
                                    If AddInApp.ActiveDebugListener.InDebugMode Or _applicationObject.Debugger.CurrentMode <> EnvDTE.dbgDebugMode.dbgDesignMode Then
                                        status = EnvDTE.vsCommandStatus.vsCommandStatusSupported + EnvDTE.vsCommandStatus.vsCommandStatusEnabled
                                        ' Besides setting the command status, this also enables
                                        ' the toolbar button object directly. A failure there is
                                        ' ignored.
                                        If Not AddInApp.BtnDebugActiveState Is Nothing Then
                                            Try
                                                AddInApp.BtnDebugActiveState.Enabled = True
                                            Catch ex As Exception

                                            End Try
                                        End If
                                    Else
                                        status = EnvDTE.vsCommandStatus.vsCommandStatusSupported + EnvDTE.vsCommandStatus.vsCommandStatusInvisible
                                    End If
                                Catch ex As Exception
                                    status = EnvDTE.vsCommandStatus.vsCommandStatusSupported + EnvDTE.vsCommandStatus.vsCommandStatusInvisible
                                End Try
                            Else

                                If _applicationObject.Debugger.CurrentMode <> EnvDTE.dbgDebugMode.dbgDesignMode Then
                                    status = EnvDTE.vsCommandStatus.vsCommandStatusSupported + EnvDTE.vsCommandStatus.vsCommandStatusEnabled
                                    If Not AddInApp.BtnDebugActiveState Is Nothing Then
                                        Try
                                            AddInApp.BtnDebugActiveState.Enabled = True
                                        Catch ex As Exception

                                        End Try
                                    End If
                                Else
                                    status = EnvDTE.vsCommandStatus.vsCommandStatusSupported + EnvDTE.vsCommandStatus.vsCommandStatusInvisible
                                    'HM. Hide Intermately, which causes problems. Get removed anyway ...
                                End If
                            End If

                        End If

                        If sCmd = "ToolsTutorialMode" Then
                            If AddInApp.AppSettings.MicroTutorialMode Then
                                status += EnvDTE.vsCommandStatus.vsCommandStatusLatched
                            End If
                        End If
                        ' Uses the same dot-to-"__" encoding as Exec's port selection, so the item
                        ' for the selected port is checked. AndAlso skips the Replace for names
                        ' without the prefix.
                        If sCmd.IndexOf("SerialPort_") = 0 AndAlso sCmd = "SerialPort_" & AddInApp.SelectedPort.Replace(".", "__") Then
                            status += EnvDTE.vsCommandStatus.vsCommandStatusLatched
                        End If

                        If Not Helper.AddInApp Is Nothing Then
                            ' A board item is checked when its name matches the default board
                            ' after MakeMacroFriendlyBoardName. A Nothing default board throws
                            ' into the outer Catch, leaving the status set above.
                            If sCmd.IndexOf("VMBoard__") = 0 AndAlso sCmd = "VMBoard__" & AddInApp.MakeMacroFriendlyBoardName(AddInApp.DefaultBoard.BoardName) Then
                                status += EnvDTE.vsCommandStatus.vsCommandStatusLatched
                            End If
                        End If

                        ' The number after the prefix is a 1-based index into
                        ' VMBoardOptionsCurrentMenuItems. A missing or non-numeric number
                        ' leaves 0 and hides the item.
                        If sCmd.IndexOf("ArduinoBoardOptionCombo") = 0 Then
                            ' For example, "ArduinoBoardOptionCombo3_1" leaves "3_1" after the
                            ' Replace, which is cut at the underscore to "3" and gives index 3.
                            Dim sOption As String = sCmd.Replace("ArduinoBoardOptionCombo", "")
                            Dim iOptionIndex As Integer = 0
                            If sOption.IndexOf("_") > -1 Then
                                sOption = sOption.Substring(0, sOption.IndexOf("_"))
                            End If

                            Integer.TryParse(sOption, iOptionIndex)
                            If iOptionIndex = 0 Then
                                status = EnvDTE.vsCommandStatus.vsCommandStatusSupported + EnvDTE.vsCommandStatus.vsCommandStatusInvisible
                                Return
                            End If
                            ' Board options are checked against DefaultBoard, the same board Exec
                            ' reads them from, so visibility and content refer to one board.
                            Dim oBoard As Board = AddInApp.DefaultBoard
                            If oBoard Is Nothing Then
                                status = EnvDTE.vsCommandStatus.vsCommandStatusSupported + EnvDTE.vsCommandStatus.vsCommandStatusInvisible
                                Return
                            End If
                            ' OrElse keeps CustomMenus from being read when the platform is
                            ' Nothing.
                            If oBoard.TargetPlatform Is Nothing OrElse oBoard.TargetPlatform.CustomMenus Is Nothing Then
                                status = EnvDTE.vsCommandStatus.vsCommandStatusSupported + EnvDTE.vsCommandStatus.vsCommandStatusInvisible
                                Return
                            End If
                            If AddInApp.VMBoardOptionsCurrentMenuItems Is Nothing Then
                                status = EnvDTE.vsCommandStatus.vsCommandStatusSupported + EnvDTE.vsCommandStatus.vsCommandStatusInvisible
                                Return
                            End If
                            ' This bound keeps ElementAt(iOptionIndex - 1) in range below.
                            If iOptionIndex > AddInApp.VMBoardOptionsCurrentMenuItems.Count Then
                                status = EnvDTE.vsCommandStatus.vsCommandStatusSupported + EnvDTE.vsCommandStatus.vsCommandStatusInvisible
                                Return
                            End If
                            ' The cpu menu and the menu named by vm.board_menu_variation are
                            ' never offered as option combos.
                            If AddInApp.VMBoardOptionsCurrentMenuItems.ElementAt(iOptionIndex - 1).Key = "cpu" Then
                                status = EnvDTE.vsCommandStatus.vsCommandStatusSupported + EnvDTE.vsCommandStatus.vsCommandStatusInvisible
                                Return
                            End If
                            If AddInApp.VMBoardOptionsCurrentMenuItems.ElementAt(iOptionIndex - 1).Key = oBoard.Get("vm.board_menu_variation") Then
                                status = EnvDTE.vsCommandStatus.vsCommandStatusSupported + EnvDTE.vsCommandStatus.vsCommandStatusInvisible
                                Return
                            End If

                            ' Only the caption query sets commandText; the "_1" list query
                            ' leaves it as the host passed it.
                            If sCmd.EndsWith("_1") = False Then
                                ' ElementAt walks the menu collection in its enumeration order.
                                ' Index i must therefore name the same menu here and in Exec's
                                ' board option handling.
                                commandText = AddInApp.VMBoardOptionsCurrentMenuItems.ElementAt(iOptionIndex - 1).Key
                            End If

                            Return
                        End If

                        ' Per-value items carry the macro-friendly form of a menu value after
                        ' "BoardOption_".
                        If sCmd.IndexOf("BoardOption_") = 0 Then

                            Dim sOption As String = sCmd.Replace("BoardOption_", "")
                            ' The current sketch editor and its selected board must exist here.
                            ' Otherwise the outer Catch ends the query with the enabled status set
                            ' above.
                            Dim oBoard As Board = AddInApp.SketchEditor.SelectedBoard
                            If Not oBoard.TargetPlatform Is Nothing AndAlso Not oBoard.TargetPlatform.CustomMenus Is Nothing Then
                                Dim mnus As Dictionary(Of String, String) = oBoard.TargetPlatform.CustomMenus.getValues()
                                ' The command suffix is turned back into the menu value by
                                ' RevertMacroFriendlyBoardName. Items whose value the board's
                                ' custom menus lack are hidden.
                                Dim sRealValue As String = Global.Visual.Micro.Visual.Studio.Arduino.AddInApp.RevertMacroFriendlyBoardName(sOption)
                                If mnus.ContainsKey(sRealValue) = False Then
                                    status = EnvDTE.vsCommandStatus.vsCommandStatusSupported + EnvDTE.vsCommandStatus.vsCommandStatusInvisible
                                End If
                            End If

                            Return
                        End If

                        ' Library folder items are hidden when no project is active. "_VMP_"
                        ' items show only when the lowercased command name ends with the
                        ' current platform name.
                        If sCmd.IndexOf("LibFolder_") = 0 Or sCmd.IndexOf("LibFolderUser_") = 0 Then

                            Try
                                ' When no project is active, Invisible is added on top of the
                                ' enabled status, giving Supported, Enabled and Invisible
                                ' together.
                                If _applicationObject.ActiveSolutionProjects.Length = 0 Then
                                    status += EnvDTE.vsCommandStatus.vsCommandStatusInvisible
                                End If
                                ' Testing for a position above 0 requires "_VMP_" to follow other
                                ' text, which holds for these prefixed names.
                                If sCmd.IndexOf("_VMP_") > 0 Then
                                    Dim sPlatform As String = ""
                                    If AddInApp.SketchEditor IsNot Nothing Then
                                        sPlatform = AddInApp.SketchEditor.SelectedBoard.Get("vm.platformname.name")
                                    Else
                                        sPlatform = AddInApp.DefaultBoard.Get("vm.platformname.name")
                                    End If
                                    If sPlatform <> "" Then
                                        If sCmd.ToLower.EndsWith(sPlatform) = False Then
                                            ' Or is used here instead of +, so a name that already
                                            ' got Invisible above does not have the flag added
                                            ' twice.
                                            status = status Or EnvDTE.vsCommandStatus.vsCommandStatusInvisible
                                        End If
                                    End If
                                End If

                            Catch ex As Exception
                            End Try
                            Return
                        End If

                End Select

                ' Every AllwaysOnMenu command and every option combo ends here. None of them
                ' reaches the project-based rules below.
                Return
            End If

            'these commands are for the active project!! move elsewhere?
            Dim isSketch As Boolean = False
            ' Runs on every status query that gets this far, including the board switch check
            ' for sketch projects.
            Try
                ' The project comes back as a plain object and is cast to a host Project. A failed
                ' lookup or cast leaves prj Nothing and isSketch False, and the rules below then
                ' treat the command as outside a sketch.
                prj = CType(AddInApp.ActiveOrStartUpProject, EnvDTE.Project)
                isSketch = AddInApp.IsSketchProject(prj)
                If isSketch Then AddInApp.SwitchBoardIfRequired(True, prj)
            Catch ex As Exception
            End Try

            ' From here on, visibility starts from whether the active or startup project is a
            ' sketch.
            Dim isVisible As Boolean = isSketch


            ' Shown only for hardware debugging whose tool sets showLocalSerialPort to "true".
            ' The tool name is read from "debug_menu.hwdebugger.<programmer>.debug.tool". A
            ' redraw is requested either way.
            If sCmd.IndexOf("ArduinoHwDebugLocalPortsComboBox") = 0 Then

                If isVisible Then

                    ' The debugger type is read from the project for the editor's selected board.
                    ' Only "hwdebugger" goes on to the tool lookup.
                    Dim sDebugType As String = AddInApp.GetProjectBoardDebugOptionProperty("debugger_type", prj, AddInApp.SketchEditor.SelectedBoard)
                    If sDebugType = "hwdebugger" Then

                        'get the hardware prog
                        Dim sProg As String = AddInApp.GetProjectBoardDebugOptionProperty("hwdebugger", prj, AddInApp.SketchEditor.SelectedBoard)
                        sProg = AddInApp.SketchEditor.SelectedBoard.Get(String.Format("debug_menu.{0}.{1}.debug.tool", sDebugType, sProg))
                        If Not String.IsNullOrEmpty(sProg) Then
                            ' For example, with tool name "t", the board must hold
                            ' tools.t.showLocalSerialPort set to exactly "true" for the combo to
                            ' show.
                            If AddInApp.SketchEditor.SelectedBoard.Get("tools." & sProg & ".showLocalSerialPort") = "true" Then
                                status = EnvDTE.vsCommandStatus.vsCommandStatusSupported + EnvDTE.vsCommandStatus.vsCommandStatusEnabled
                                AddInApp.RequireInvalidateUI = True
                                Return
                            End If
                        End If
                    End If
                End If
                ' Reached when the project is not a sketch, the debugger is not a hardware one, no
                ' tool is named, or the flag is not "true". A throw goes to the outer Catch
                ' instead.
                status = EnvDTE.vsCommandStatus.vsCommandStatusSupported + EnvDTE.vsCommandStatus.vsCommandStatusInvisible
                AddInApp.RequireInvalidateUI = True
                Return
            End If

            ' With simple debug mode off, the debug tools count as outside a sketch and reach the
            ' hidden branch of NotInPaidPublicLists. Without paid menus they have already returned
            ' greyed at the PaidDisabledButVisible check.
            If (AddInApp.DebugSimpleModeEnabled = False) Then
                If DebugToolsMenu.Contains(sCmd) Then
                    isVisible = False
                End If
            End If
            If isVisible = True Then
                ' Enabled is the default here. The option combo checks below may replace it with
                ' hidden.
                status = EnvDTE.vsCommandStatus.vsCommandStatusSupported + EnvDTE.vsCommandStatus.vsCommandStatusEnabled

                Try
                    If sCmd.IndexOf("ArduinoBoardDebugOptionCombo") = 0 Then

                        Dim sOption As String = sCmd.Replace("ArduinoBoardDebugOptionCombo", "")
                        Dim iOptionIndex As Integer = 0
                        If sOption.IndexOf("_") > -1 Then
                            sOption = sOption.Substring(0, sOption.IndexOf("_"))
                        End If
                        Integer.TryParse(sOption, iOptionIndex)
                        If iOptionIndex = 0 Then
                            status = EnvDTE.vsCommandStatus.vsCommandStatusSupported + EnvDTE.vsCommandStatus.vsCommandStatusInvisible
                            Return
                        End If
                        Dim oBoard As Board
                        ' Debug options are read from the board preferences of the project's
                        ' builder wrapper, unlike board options, which come from DefaultBoard.
                        Dim editor As TorneZaAPI.SketchEditor = AddInApp.BuilderWrapperCreate(prj, False)
                        If editor Is Nothing Then
                            status = EnvDTE.vsCommandStatus.vsCommandStatusSupported + EnvDTE.vsCommandStatus.vsCommandStatusInvisible
                            Return
                        End If
                        ' A throw while reading boardPreferences is treated like a Nothing board
                        ' and hides the combo.
                        Try
                            oBoard = editor.boardPreferences
                        Catch ex As Exception
                            oBoard = Nothing
                        End Try
                        If oBoard Is Nothing Then
                            status = EnvDTE.vsCommandStatus.vsCommandStatusSupported + EnvDTE.vsCommandStatus.vsCommandStatusInvisible
                            Return
                        End If
                        If oBoard.CustomDebugMenus Is Nothing Then
                            status = EnvDTE.vsCommandStatus.vsCommandStatusSupported + EnvDTE.vsCommandStatus.vsCommandStatusInvisible
                            Return
                        End If
                        If AddInApp.VMBoardDebugOptionsCurrentMenuItems Is Nothing Then
                            status = EnvDTE.vsCommandStatus.vsCommandStatusSupported + EnvDTE.vsCommandStatus.vsCommandStatusInvisible
                            Return
                        End If
                        If iOptionIndex > AddInApp.VMBoardDebugOptionsCurrentMenuItems.Count Then
                            status = EnvDTE.vsCommandStatus.vsCommandStatusSupported + EnvDTE.vsCommandStatus.vsCommandStatusInvisible
                            Return
                        End If

                        ' Option 1 is always shown. Options 2 and above show only when their
                        ' key in CustomDebugMenus contains the active debugger type or names
                        ' vm_disable_optimization. With no stored type and automatic debugging
                        ' on, a solution configuration whose name contains "debug" gives
                        ' "universal", and any other gives "none". If the configuration lookup
                        ' throws, sSetting stays empty, IndexOf("") is 0, and the option is
                        ' shown.
                        If iOptionIndex > 1 Then
                            Dim sSetting As String = AddInApp.GetProjectBoardDebugOptionProperty("debugger_type", prj, oBoard)
                            If sSetting = "" Then
                                If AddInApp.AppSettings.DebuggerAutoEnable Then
                                    Try
                                        If AddInApp.GetSolutionPlatform().ToLower.Contains("debug") Then
                                            sSetting = "universal"
                                        Else
                                            sSetting = "none"
                                        End If
                                    Catch ex As Exception
                                    End Try
                                Else
                                    sSetting = "none"
                                End If
                            End If
                            ' Keys of CustomDebugMenus and entries of
                            ' VMBoardDebugOptionsCurrentMenuItems are read by the same 1-based
                            ' index, so both must hold the menus in the same order.
                            Dim sOptionValue As String = oBoard.CustomDebugMenus.getKeys()(iOptionIndex - 1)
                            ' For example, with sSetting "universal", a key containing "universal"
                            ' stays shown, as does any key containing vm_disable_optimization,
                            ' while a key "hwdebugger" is hidden. With "none", only keys
                            ' containing "none" or the optimization name survive.
                            If sOptionValue.IndexOf(sSetting) = -1 And sOptionValue.Contains("vm_disable_optimization") = False Then
                                status = EnvDTE.vsCommandStatus.vsCommandStatusSupported + EnvDTE.vsCommandStatus.vsCommandStatusInvisible
                                Return
                            End If
                        End If

                        ' A throw while reading the values is ignored and the option stays shown.
                        Try
                            ' An option menu with no values is hidden.
                            If AddInApp.VMBoardDebugOptionsCurrentMenuItems.ElementAt(iOptionIndex - 1).Value.Count = 0 Then
                                status = EnvDTE.vsCommandStatus.vsCommandStatusSupported + EnvDTE.vsCommandStatus.vsCommandStatusInvisible
                                Return
                            End If
                        Catch ex As Exception
                        End Try

                        If sCmd.EndsWith("_1") = False Then
                            commandText = AddInApp.VMBoardDebugOptionsCurrentMenuItems.ElementAt(iOptionIndex - 1).Key
                        End If
                        Return
                    End If

                    If sCmd.IndexOf("BoardDebugOption_") = 0 Then
                        ' Per-value debug items need a project, because their board comes from
                        ' that project's builder wrapper.
                        If prj Is Nothing Then
                            status = EnvDTE.vsCommandStatus.vsCommandStatusSupported + EnvDTE.vsCommandStatus.vsCommandStatusInvisible
                            Return
                        End If

                        Dim sOption As String = sCmd.Replace("BoardDebugOption_", "")
                        ' Any failure here lands in the Catch below, which hides the item.
                        Dim oBoard As Board = AddInApp.BuilderWrapperCreate(prj, False).boardPreferences
                        If Not oBoard.CustomDebugMenus Is Nothing Then

                            Dim mnus As Dictionary(Of String, String) = oBoard.CustomDebugMenus.getValues()
                            ' Same value check as the BoardOption_ items, but made against
                            ' CustomDebugMenus of the project's board.
                            Dim sRealValue As String = Global.Visual.Micro.Visual.Studio.Arduino.AddInApp.RevertMacroFriendlyBoardName(sOption)
                            If mnus.ContainsKey(sRealValue) = False Then
                                status = EnvDTE.vsCommandStatus.vsCommandStatusSupported + EnvDTE.vsCommandStatus.vsCommandStatusInvisible
                            End If

                        End If

                        Return
                    End If
                Catch ex As Exception
                    status = EnvDTE.vsCommandStatus.vsCommandStatusSupported + EnvDTE.vsCommandStatus.vsCommandStatusInvisible
                    Return
                End Try

            End If

            ' These commands need both a sketch project and bronze support.
            If NotInPaidPublicLists.Contains(sCmd) Then

                If SketchBase.SupportBronze = False Then
                    isVisible = False
                End If
                If isVisible Then
                    status = EnvDTE.vsCommandStatus.vsCommandStatusSupported + EnvDTE.vsCommandStatus.vsCommandStatusEnabled

                    ' Shown only for projects that are not yet Linux projects. A project whose
                    ' capabilities hold both words ends hidden, and any other returns enabled.
                    ' A failed read marks the board preferences "unknown" and hides the item.
                    If sCmd = "ToolsConvertSolutionToLinuxIntellisense" Then
                        Try
                            ' Capabilities is read from the project's automation object by late
                            ' binding, and its text is searched for both words.
                            Dim sCaps As String = prj.Object.Capabilities.ToString
                            If sCaps.Contains("VisualMicro") And sCaps.Contains("Linux") Then
                                AddInApp.SketchEditor.IsLinuxProject = True
                            Else
                                AddInApp.SketchEditor.IsLinuxProject = False
                                Return
                            End If
                        Catch ex As Exception
                            AddInApp.SketchEditor.boardPreferences.Add("vm.settings.isLinuxProject", "unknown")
                        End Try
                        status = EnvDTE.vsCommandStatus.vsCommandStatusInvisible
                        Return
                    End If
                    ' Enabled only when the selected Solution Explorer item is a library. That
                    ' means a node with a library.properties child, or a file whose folder, or
                    ' the parent of its "src" folder, holds library.properties.
                    If sCmd = "PublishLibraryToSketchBook" Then
                        Try
                            Dim libPath As String = ""
                            ' The selected item is used by late binding. A node with children is
                            ' searched for a library.properties child; a node without children is
                            ' treated as a file, and its folder is checked on disk.
                            Dim oitem As Object = AddInApp.GetSelectedSolutionExplorerItem()
                            Dim uiitems As UIHierarchyItems = oitem.UIHierarchyItems()
                            If uiitems.Count > 0 Then
                                If uiitems.Item("library.properties") IsNot Nothing Then
                                    libPath = IO.Path.GetDirectoryName(DirectCast(uiitems.Item("library.properties").Object, ProjectItem).FileNames(0))
                                End If
                            Else
                                libPath = IO.Path.GetDirectoryName(CType(oitem.Object, ProjectItem).FileNames(0))
                                ' GetFileNameWithoutExtension on a folder path gives its last
                                ' name, so ".../lib/src" steps up to ".../lib".
                                If IO.Path.GetFileNameWithoutExtension(libPath) = "src" Then
                                    libPath = New IO.DirectoryInfo(libPath).Parent.FullName
                                End If
                                Dim d As New IO.DirectoryInfo(libPath)
                                ' GetFiles with a plain file name looks only in that folder, not
                                ' in its subfolders.
                                If d.GetFiles("library.properties").Count = 0 Then
                                    libPath = ""
                                End If
                            End If
                            If libPath <> "" Then
                                status = EnvDTE.vsCommandStatus.vsCommandStatusSupported + EnvDTE.vsCommandStatus.vsCommandStatusEnabled
                            Else
                                status = EnvDTE.vsCommandStatus.vsCommandStatusSupported + EnvDTE.vsCommandStatus.vsCommandStatusInvisible
                            End If
                        Catch ex As Exception
                            status = EnvDTE.vsCommandStatus.vsCommandStatusSupported + EnvDTE.vsCommandStatus.vsCommandStatusInvisible
                        End Try
                        Return
                    End If

                    ' Check marks here are project-scoped and read from the sketch project's own
                    ' properties, not from AppSettings.
                    Select Case sCmd
                        Case "ToolsDebugVisualDigitalPins"
                            If AddInApp.DebugSimpleModeEnabled Then
                                ' Project properties store "1" for on.
                                If AddInApp.GetProjectStringProperty("debug.view.DigitalPins", prj) = "1" Then
                                    status += EnvDTE.vsCommandStatus.vsCommandStatusLatched
                                End If
                            Else
                                status = EnvDTE.vsCommandStatus.vsCommandStatusSupported
                            End If
                            Return
                        ' The stored property names use "Monitors" while the command names use
                        ' "Monitor"; both must be kept exactly as written.
                        Case "ToolsDebugVisualRunDigitalMonitorOnAllBP"
                            If AddInApp.DebugSimpleModeEnabled Then
                                If AddInApp.GetProjectStringProperty("debug.view.RunDigitalMonitorsOnAllBP", prj) = "1" Then
                                    status += EnvDTE.vsCommandStatus.vsCommandStatusLatched
                                End If
                            Else
                                status = EnvDTE.vsCommandStatus.vsCommandStatusSupported
                            End If
                            Return
                        Case "ToolsDebugVisualRunAnalogMonitorOnAllBP"
                            If AddInApp.DebugSimpleModeEnabled Then
                                If AddInApp.GetProjectStringProperty("debug.view.RunAnalogMonitorsOnAllBP", prj) = "1" Then
                                    status += EnvDTE.vsCommandStatus.vsCommandStatusLatched
                                End If
                            Else
                                status = EnvDTE.vsCommandStatus.vsCommandStatusSupported
                            End If
                            Return
                        Case "ToolsDebugVisualAnalogPins"
                            If AddInApp.DebugSimpleModeEnabled Then
                                If AddInApp.GetProjectStringProperty("debug.view.AnalogPins", prj) = "1" Then
                                    status += EnvDTE.vsCommandStatus.vsCommandStatusLatched
                                End If
                            Else
                                status = EnvDTE.vsCommandStatus.vsCommandStatusSupported
                            End If
                            Return
                        Case "ToolsDebugVisualFreeMemory"
                            If AddInApp.DebugSimpleModeEnabled Then
                                If AddInApp.GetProjectStringProperty("debug.view.FreeMemory", prj) = "1" Then
                                    status += EnvDTE.vsCommandStatus.vsCommandStatusLatched
                                End If
                            Else
                                status = EnvDTE.vsCommandStatus.vsCommandStatusSupported
                            End If
                            Return
                        ' Checked from the global DebuggerGdbEnabled setting rather than a project
                        ' property.
                        Case "ToolsAlwaysUseVisualStudioDebugger"
                            If AddInApp.AppSettings.DebuggerGdbEnabled Then
                                status += EnvDTE.vsCommandStatus.vsCommandStatusLatched
                            End If
                            Return
                        Case "SketchAutoDiscoverIncludes"
                            If AddInApp.GetProjectAutoDiscoverIncludes(prj) Then
                                status += EnvDTE.vsCommandStatus.vsCommandStatusLatched
                            End If
                            Return

                        Case "SketchAutoDiscoverIncludesShallow"
                            If AddInApp.GetProjectAutoDiscoverIncludesShallow(prj) Then
                                status += EnvDTE.vsCommandStatus.vsCommandStatusLatched
                            End If
                            Return

                        Case "SketchAllowLibrarySourceOverride"
                            If AddInApp.GetSketchAllowLibrarySourceOverride(prj) Then
                                status += EnvDTE.vsCommandStatus.vsCommandStatusLatched
                            End If
                            Return

                        Case "SketchAutoDiscoverIncludesCache"
                            If AddInApp.GetProjectAutoDiscoverIncludesCache(prj) Then
                                status += EnvDTE.vsCommandStatus.vsCommandStatusLatched
                            End If
                            Return

                        Case "SketchAutoDiscoverIncludesLibInLibComboBox"
                            If AddInApp.GetProjectAutoDiscoverIncludes(prj) Then
                            Else
                                status = EnvDTE.vsCommandStatus.vsCommandStatusSupported + EnvDTE.vsCommandStatus.vsCommandStatusEnabled
                            End If
                            Return

                        Case "SketchAutoDiscoverIncludesLibInSketchComboBox"
                            If AddInApp.GetProjectAutoDiscoverIncludes(prj) Then
                            Else
                                status = EnvDTE.vsCommandStatus.vsCommandStatusSupported + EnvDTE.vsCommandStatus.vsCommandStatusEnabled
                            End If
                            Return

                        Case "SketchAnalyseCompile"
                            If AddInApp.GetProjectAutoDiscoverIncludes(prj) Then
                            Else
                                status = EnvDTE.vsCommandStatus.vsCommandStatusSupported + EnvDTE.vsCommandStatus.vsCommandStatusEnabled
                            End If
                            Return

                        Case "ToolsSetUploadUsingProgrammer"
                            Dim sResponse As String = ""
                            Try

                                ' Reads the project's upload-by-programmer option against the
                                ' current editor's board. A throw leaves the response empty, so no
                                ' check mark is added.
                                sResponse = AddInApp.GetProjectBoardOptionProperty("vm.upload.useprogrammer", prj, AddInApp.SketchEditor.getBoardPreferences())
                            Catch
                            End Try

                            If sResponse = "1" Then
                                status += EnvDTE.vsCommandStatus.vsCommandStatusLatched
                            End If
                            Return
                    End Select

                Else
                    ' Sketch-only commands are hidden outside a sketch project or without bronze
                    ' support.
                    status = EnvDTE.vsCommandStatus.vsCommandStatusSupported + EnvDTE.vsCommandStatus.vsCommandStatusInvisible
                    Return
                End If

            End If

            ' Needs a sketch, a debug.tool on the selected board, and paid menus.
            If commandName = "Visual.Micro.Visual.Studio.Arduino.Helper.SketchLaunchDebugTool" Then

                Dim enabled As Boolean = False
                If isVisible Then
                    If Not String.IsNullOrEmpty(Helper.AddInApp.SketchEditor.SelectedBoard.Get("debug.tool")) Then

                        enabled = True

                    End If
                End If

                ' For example, a sketch whose board sets debug.tool but has no paid menus is
                ' hidden, not greyed.
                If enabled And SketchBase.SupportPaidMenus = True Then
                    status = EnvDTE.vsCommandStatus.vsCommandStatusSupported + EnvDTE.vsCommandStatus.vsCommandStatusEnabled
                Else
                    status = EnvDTE.vsCommandStatus.vsCommandStatusSupported + EnvDTE.vsCommandStatus.vsCommandStatusInvisible
                End If
                Return
            End If

            If commandName = "Visual.Micro.Visual.Studio.Arduino.Helper.SketchUploadWwwFiles" Then
                If isVisible Then
                    Try
                        Dim enabled As Boolean = False
                        ' Enabled for boards that upload over SSH or define
                        ' tools.wwwfiles.cmd. If reading upload.via_ssh throws, the item is
                        ' hidden.
                        If AddInApp.DefaultBoard.Get("upload.via_ssh").Equals("true") Then
                            enabled = True
                        End If

                        Dim sTool As String = "wwwfiles"
                        Dim sCommand As String = "tools." & sTool

                        ' The board property looked up is tools.wwwfiles.cmd; any non-empty value
                        ' enables the item.
                        If Not AddInApp.DefaultBoard.Get(sCommand & ".cmd") = "" Then
                            enabled = True
                        End If

                        If enabled Then
                            status = EnvDTE.vsCommandStatus.vsCommandStatusSupported + EnvDTE.vsCommandStatus.vsCommandStatusEnabled
                        Else
                            status = EnvDTE.vsCommandStatus.vsCommandStatusSupported + EnvDTE.vsCommandStatus.vsCommandStatusInvisible
                        End If
                    Catch ex As Exception
                        status = EnvDTE.vsCommandStatus.vsCommandStatusSupported + EnvDTE.vsCommandStatus.vsCommandStatusInvisible

                    End Try
                Else
                    status = EnvDTE.vsCommandStatus.vsCommandStatusSupported + EnvDTE.vsCommandStatus.vsCommandStatusInvisible
                End If
                Return
            End If

            ' The upload-last-build item follows sketch visibility alone.
            If commandName = "Visual.Micro.Visual.Studio.Arduino.Helper.SketchUploadLastBuild" Then
                If isVisible Then
                    status = EnvDTE.vsCommandStatus.vsCommandStatusSupported + EnvDTE.vsCommandStatus.vsCommandStatusEnabled
                Else
                    status = EnvDTE.vsCommandStatus.vsCommandStatusSupported + EnvDTE.vsCommandStatus.vsCommandStatusInvisible
                End If
                Return
            End If

            ' Unlike the items around it, this ignores isVisible, so with bronze support already
            ' required it is enabled even outside a sketch project.
            If commandName = "Visual.Micro.Visual.Studio.Arduino.Helper.StandardAddExistingCore" Then
                'added support for older versions of vs

                If SketchBase.SupportBronze Then
                    status = EnvDTE.vsCommandStatus.vsCommandStatusSupported + EnvDTE.vsCommandStatus.vsCommandStatusEnabled
                Else
                    status = EnvDTE.vsCommandStatus.vsCommandStatusSupported
                End If
                Return
            End If


            Try
                If commandName = "Visual.Micro.Visual.Studio.Arduino.Helper.StandardAddItemImportAllFiles" Then
                    If isVisible Then
                        If SketchBase.SupportPaidMenus = False Then
                            status = EnvDTE.vsCommandStatus.vsCommandStatusSupported
                        Else
                            status = EnvDTE.vsCommandStatus.vsCommandStatusSupported + EnvDTE.vsCommandStatus.vsCommandStatusEnabled
                        End If
                    Else
                        status = EnvDTE.vsCommandStatus.vsCommandStatusSupported + EnvDTE.vsCommandStatus.vsCommandStatusInvisible
                    End If
                    Return
                End If
            Catch
            End Try

            Try
                ' Tested by its full name before the general add-item rule below, with the same
                ' result: sketch visibility decides.
                If commandName = "Visual.Micro.Visual.Studio.Arduino.Helper.StandardAddItemShowAllFiles" Then
                    If isVisible Then
                        status = EnvDTE.vsCommandStatus.vsCommandStatusSupported + EnvDTE.vsCommandStatus.vsCommandStatusEnabled
                    Else
                        status = EnvDTE.vsCommandStatus.vsCommandStatusSupported + EnvDTE.vsCommandStatus.vsCommandStatusInvisible
                    End If
                    Return
                End If

            Catch
            End Try

            ' The remaining add-item commands follow sketch visibility alone.
            If commandName.IndexOf("Visual.Micro.Visual.Studio.Arduino.Helper.StandardAddItem") = 0 Then

                If isVisible Then
                    status = EnvDTE.vsCommandStatus.vsCommandStatusSupported + EnvDTE.vsCommandStatus.vsCommandStatusEnabled
                Else
                    status = EnvDTE.vsCommandStatus.vsCommandStatusSupported + EnvDTE.vsCommandStatus.vsCommandStatusInvisible
                End If
                Return
            End If

            ' Any other command is enabled for sketches; for other projects, status is left as
            ' the host passed it.
            If isSketch Then
                If SketchBase.SupportBronze Then
                    status = EnvDTE.vsCommandStatus.vsCommandStatusSupported + EnvDTE.vsCommandStatus.vsCommandStatusEnabled
                Else
                    status = EnvDTE.vsCommandStatus.vsCommandStatusUnsupported
                End If
            End If

        Catch
        End Try

    End Sub


    ''' <summary>
    ''' Shared random source for RandomCanDo, created once per process with the default seed.
    ''' </summary>
    Private Shared rNag As Random = New Random()
    ''' <summary>
    ''' True right after RandomCanDo has returned True, which forces the next call to return False.
    ''' </summary>
    Private Shared rNagged As Boolean = False
    ''' <summary>
    ''' Never returns True twice in a row. After a True, the next call clears the flag and
    ''' returns False; otherwise True comes with chance 0.35. Over many calls about 0.35 / 1.35,
    ''' roughly 26 percent, of results are True.
    ''' </summary>
    Public Shared Function RandomCanDo() As Boolean

        If rNagged Then
            rNagged = False
            Return rNagged
        End If
        ' NextDouble gives a value in [0, 1). 0.35F is a Single widened to Double for the
        ' comparison, so the threshold is the Single nearest to 0.35.
        If rNag.NextDouble() < 0.35F Then
            rNagged = True
        End If
        Return rNagged
    End Function


#End Region

#Region "Exec"


    ''' <summary>
    ''' Runs a command or answers a combo query. handled tells the host whether this class took the
    ''' command; for ordinary commands the final fallback sets it from the result of
    ''' AddInApp.ExecCmd.
    ''' </summary>
    Public Sub Exec(ByVal commandName As String, ByVal executeOption As EnvDTE.vsCommandExecOption, ByRef varIn As Object, ByRef varOut As Object, ByRef handled As Boolean)
        ' During shutdown handled keeps whatever the host passed in, because the reset below is
        ' skipped.
        If AddInApp IsNot Nothing AndAlso AddInApp.IsShuttingDown Then
            Return
        End If


        handled = False
        Try

            ' Only default execution is handled; other options leave handled False.
            If (executeOption = EnvDTE.vsCommandExecOption.vsCommandExecOptionDoDefault) Then
                ' handled is True from here on, including the early returns taken while AddInApp
                ' is missing or the UI is not set.
                handled = True
                If AddInApp Is Nothing Then
                    Return
                End If

                If AddInApp.UIIsSet = False Then
                    Return
                End If


                ' Only this add-in's commands are dispatched. Other names leave the If and end
                ' with handled still True.
                If commandName.IndexOf("Visual.Micro.Visual.Studio.Arduino.Helper.") = 0 Then

                    ' Combo commands arrive in pairs. The name ending in "_1" asks for the
                    ' dropdown items, returned in varOut as a string array. The plain name
                    ' with varIn and varOut both Nothing asks for the caption. With varIn set,
                    ' it reports the item the user picked as its display text.
                    Dim sCmd As String = commandName.Replace("Visual.Micro.Visual.Studio.Arduino.Helper.", "")

                    'Added to provide the list of values and string for the combo box
                    'This is called twice!
                    'Use the exec here to provide the caption value for the option in Intellisense_List
                    If commandName.IndexOf("RecentArduinoProjectsMRU") > -1 Then


                        ' The list query returns these three entries, and a pick shows the picked
                        ' text in a message box.
                        Dim MRUStrings As String() = New String() {"c:\file1.txt", "c:\file2.txt", "c:\file3.txt"}

                        If commandName.IndexOf("_1") > -1 Then
                            varOut = MRUStrings
                        Else
                            If Not varIn Is Nothing Then
                                MsgBox(CStr(varIn))
                            End If
                        End If
                        Return

                    End If

                    ' The app list is built once and this method never rebuilds it. The
                    ' configuration entry is always its last item.
                    If commandName.IndexOf("MicroAppsComboBox") > -1 Then

                        ' Without any installed MCU apps, the combo gets neither a list nor a
                        ' caption.
                        If SketchBase.HasMcuApps Then
                            If commandName.IndexOf("_1") > -1 Then
                                ' While configuration is invalid, the list holds only the
                                ' configuration entry, so the user can still reach the dialog.
                                If AddInApp.VMConfigIsNotValid Then
                                    'add a fixed entry that you can select 
                                    Dim cmds As New List(Of String)
                                    cmds.Add(CONFIG_MANAGER_LIST_TEXT)
                                    varOut = cmds.ToArray()
                                Else
                                    If AppNamesComboListData Is Nothing Then
                                        AppNamesComboListData = New List(Of String)
                                        ' Captions follow the enumeration order of
                                        ' InstalledApps.Values. A pick is mapped back through
                                        ' getAppNameFromCaption, so the position in the list is
                                        ' never used.
                                        For Each App As MCUApplication In SketchBase.mcuApplications.InstalledApps.Values
                                            AppNamesComboListData.Add(App.getCaption)
                                        Next
                                        AppNamesComboListData.Add(CONFIG_MANAGER_LIST_TEXT)
                                    End If
                                    varOut = AppNamesComboListData.ToArray
                                End If
                            Else
                                If Not varIn Is Nothing Then

                                    Try
                                        ' The configuration entry opens the dialog instead of
                                        ' switching apps. The caption then shows the current
                                        ' app, or "Loading..." when there is none.
                                        If varIn = CONFIG_MANAGER_LIST_TEXT Then

                                            Dim oldAppName As String = ""
                                            If SketchBase.CurrentMCUApplication IsNot Nothing Then
                                                oldAppName = SketchBase.CurrentMCUApplication.getCaption()
                                            End If
                                            ' The dialog opens with the current app's caption as
                                            ' its default key, or an empty string when there is no
                                            ' current app.
                                            Dim d As New AddinDialogs

                                            d.DefaultMcuAppKey = oldAppName

                                            d.ConfigurePluginDialog()
                                            ' AppConfigHasChanged is read after the dialog closes.
                                            ' Only then are the change flag and the
                                            ' properties-changed call made.
                                            If d.AppConfigHasChanged Then
                                                AddInApp.McuAppConfigChanged = True
                                                AddInApp.OnAddInPropertiesChanged(New AddInToolsOptions) 'not required as initial config, but vs.extension requires it to synchronize settings (maybe!)
                                            End If

                                            If SketchBase.CurrentMCUApplication IsNot Nothing Then
                                                varOut = SketchBase.CurrentMCUApplication.getCaption()
                                            Else
                                                varOut = "Loading..."
                                            End If
                                        Else
                                            'Change the MicroApp
                                            Dim lastboadname As String = ""
                                            Dim lastboadDesc As String = ""

                                            Try
                                                ' The board name and description are captured before
                                                ' the switch so the same board can be selected again
                                                ' in the new app. A missing editor leaves both empty
                                                ' and skips that step.
                                                lastboadname = AddInApp.SketchEditor.SelectedBoard.BoardName
                                                lastboadDesc = AddInApp.SketchEditor.SelectedBoard.BoardDesc
                                            Catch ex As Exception

                                            End Try

                                            ' varIn holds the picked caption, and
                                            ' getAppNameFromCaption turns it back into the app
                                            ' name that setCurrentMcuApp expects.
                                            SketchBase.setCurrentMcuApp(SketchBase.getAppNameFromCaption(CType(varIn, String)))

                                            Try

                                                ' Status messages collected while switching are
                                                ' written to the trace as one block, one message per
                                                ' line.
                                                If SketchBase.mcuApplications.StatusMessages.Count > 0 Then
                                                    AddInApp.TraceWrite("Status", String.Join(Environment.NewLine, SketchBase.mcuApplications.StatusMessages.ToArray), True)
                                                End If
                                            Catch ex As Exception

                                            End Try

                                            ' This throws if setCurrentMcuApp left no current
                                            ' app, and the Catch below then skips the board
                                            ' restore.
                                            AddInApp.AppSettings.LastApplicationName = SketchBase.CurrentMCUApplication.getName
                                            varOut = SketchBase.CurrentMCUApplication.getCaption

                                            ' Clears the board list cache so the boards combo
                                            ' rebuilds from the new app's boards.
                                            BoardNamesComboListData = Nothing ' force update ??

                                            'Switch to the previous board
                                            Try
                                                ' The previous board is reselected by name with its
                                                ' description. If that throws, the first board of
                                                ' the new app's list is selected instead.
                                                If lastboadname IsNot Nothing AndAlso lastboadname <> "" Then
                                                    AddInApp.ExecCmdBoardSelected("VMBoard__" & lastboadname, False, lastboadDesc)
                                                End If
                                            Catch ex As Exception
                                                ' On an empty board list, Item(0) throws from inside
                                                ' this Catch. The throw reaches the Catch around the
                                                ' whole switch, and SelectedPlatformChanged is then
                                                ' not set.
                                                AddInApp.ExecCmdBoardSelected("VMBoard__" & SketchBase.Boards.BoardsList.Item(0).BoardName, False, "")
                                            End Try
                                            AddInApp.SelectedPlatformChanged = True
                                        End If

                                    Catch
                                    End Try
                                End If

                                ' Caption query: varIn and varOut both Nothing. After a pick
                                ' varOut is already set, so this block is skipped and the caption
                                ' comes from the pick branch.
                                If varIn Is Nothing And varOut Is Nothing Then
                                    If SketchBase.CurrentMCUApplication IsNot Nothing Then
                                        varOut = SketchBase.CurrentMCUApplication.getCaption()
                                    Else
                                        If AddInApp.VMConfigIsNotValid Then
                                            ' The two fallback captions separate an invalid
                                            ' configuration from a valid one where no app has been
                                            ' chosen yet.
                                            varOut = "IDE Setup Required"
                                        Else
                                            varOut = "IDE Selection Required."
                                        End If

                                    End If
                                End If
                            End If
                        End If
                        Return
                    End If

                    Try
                        ' Debug option combos carry a 1-based menu index after the prefix. The
                        ' "_1" form asks for that menu's values, and the plain form asks for a
                        ' caption or reports a pick.
                        If sCmd.IndexOf("ArduinoBoardDebugOptionCombo") = 0 Then

                            Dim sOption As String = sCmd.Replace("ArduinoBoardDebugOptionCombo", "")
                            Dim iOptionIndex As Integer = 0
                            If sOption.IndexOf("_") > -1 Then
                                ' For example, "ArduinoBoardDebugOptionCombo2_1" becomes "2",
                                ' the second menu.
                                sOption = sOption.Substring(0, sOption.IndexOf("_"))
                            End If
                            'stops intellisense box being over written
                            Integer.TryParse(sOption, iOptionIndex)
                            If iOptionIndex = 0 Then
                                Return
                            End If

                            ' Debug options are tied to the last known sketch project; without
                            ' one, the combo gets nothing.
                            Dim prj As Project = CType(Helper.AddInApp.GetLastSketchProjectIfKnown, Project)
                            If prj Is Nothing Then
                                Return
                            End If
                            Dim editor As TorneZaAPI.SketchEditor = AddInApp.BuilderWrapperCreate(prj, False)
                            If editor Is Nothing Then
                                Return
                            End If
                            If editor.boardPreferences Is Nothing Then
                                Return
                            End If

                            Dim oBoard As Board = editor.boardPreferences

                            ' There is no bound check here. An index past the list throws, and
                            ' the Catch below returns with varOut untouched.
                            Dim sOptionMenuKey As String = AddInApp.VMBoardDebugOptionsCurrentMenuItems.ElementAt(iOptionIndex - 1).Key

                            ' The list query returns this menu's display values; the key found by
                            ' position only names the menu.
                            If sCmd.EndsWith("_1") Then
                                varOut = AddInApp.VMBoardDebugOptionsCurrentMenuItems(sOptionMenuKey).Values.ToArray()
                            Else
                                If varIn Is Nothing And varOut Is Nothing Then
                                    '' do can cause performance problems as it gets called an *awfull* lot
                                    Dim sMenuName As String = oBoard.CustomDebugMenus.getValueOf(sOptionMenuKey)

                                    ' A menu without values gets no caption, so varOut stays
                                    ' Nothing.
                                    If AddInApp.VMBoardDebugOptionsCurrentMenuItems(sOptionMenuKey).Values.Count = 0 Then
                                        Return
                                    End If

                                    Dim sOptionDefaultValue As String = AddInApp.VMBoardDebugOptionsCurrentMenuItems(sOptionMenuKey).Values.First


                                    If Not oBoard Is Nothing Then
                                        Dim sSelectedOption As String = ""
                                        ' The stored project value is a menu key, and it may be
                                        ' empty or "none".
                                        sSelectedOption = AddInApp.GetProjectBoardDebugOptionProperty(sOptionMenuKey, prj, oBoard)
                                        ' An unset or "none" debugger type shows as
                                        ' "universal" when automatic debugging is on and the
                                        ' solution configuration name contains "debug". This
                                        ' matches the visibility rule in QueryStatus. The
                                        ' tutorial note prints once per Helper instance.
                                        If (String.IsNullOrEmpty(sSelectedOption) Or sSelectedOption = "none") AndAlso sOptionMenuKey = "debugger_type" Then
                                            If AddInApp.AppSettings.DebuggerAutoEnable Then
                                                Try
                                                    If AddInApp.GetSolutionPlatform().ToLower.Contains("debug") Then
                                                        sSelectedOption = "universal"
                                                        If AddInApp.AppSettings.MicroTutorialMode Then
                                                            If Not hasWarnedUserAboutAutomaticDebugging Then
                                                                AddInApp.statusMessage("Tutorial mode is On ...")
                                                                AddInApp.statusMessage(String.Format(" The serial/wifi debugger is enabled for the '{0}' configuration because 'vMicro>Debugger>Automatic Debugging' is enabled.", AddInApp.GetSolutionPlatform()))
                                                                AddInApp.statusMessage(" To upload without debugging switch to a 'Release' configuration or switch automatic debugging Off.")
                                                                hasWarnedUserAboutAutomaticDebugging = True
                                                            End If
                                                        End If
                                                    End If
                                                Catch ex As Exception
                                                End Try
                                            End If
                                        End If
                                        ' Stored values are menu keys; Get turns the key into
                                        ' the display text used in the caption.
                                        If sSelectedOption = "" Then
                                            ' With nothing stored, the caption shows the menu's
                                            ' first value.
                                            sSelectedOption = AddInApp.VMBoardDebugOptionsCurrentMenuItems(sOptionMenuKey).Values.First
                                        Else
                                            sSelectedOption = AddInApp.VMBoardDebugOptionsCurrentMenuItems(sOptionMenuKey).Get(sSelectedOption)
                                        End If
                                        ' These two menus show the value alone; all others
                                        ' show "menu name: value".
                                        If sOptionMenuKey = "hwdebugger" Or sOptionMenuKey = "vm_disable_optimization" Then
                                            varOut = sSelectedOption
                                        Else
                                            ' For example, menu name "Debugger" with a stored key
                                            ' whose text is "T" gives the caption "Debugger: T".
                                            varOut = sMenuName & ": " & sSelectedOption
                                        End If
                                    Else
                                        varOut = sMenuName
                                    End If

                                Else

                                    If Not varIn Is Nothing Then
                                        ' The KeyValueMap turns the picked display text back
                                        ' into the key that is stored.
                                        Dim sOptionValue As String = AddInApp.VMBoardDebugOptionsCurrentMenuItemsKeyValueMap(sOptionMenuKey).Get(CType(varIn, String))

                                        ' The picked key is stored twice: on the project, and in
                                        ' AppSettings against this board.
                                        AddInApp.SetProjectBoardDebugOptionProperty(sOptionMenuKey, prj, oBoard, sOptionValue)
                                        AddInApp.AppSettings.BoardCustomDebugMenuOptionSaveValue(oBoard, sOptionMenuKey, sOptionValue)
                                        ' Tutorial metadata is looked up with the stored key, not
                                        ' the display text, while the display text appears in its
                                        ' heading.
                                        ShowDebugPropertyMetaDatamessages(varIn, oBoard, sOptionValue)
                                        Try
                                            ' A change of debugger type or optimization
                                            ' invalidates the last build, so its temp output is
                                            ' cleaned and an IntelliSense refresh and a UI
                                            ' redraw are requested. Board preferences take the
                                            ' options only when GDB debugging is on.
                                            If sOptionMenuKey = "debugger_type" Or sOptionMenuKey = "vm_disable_optimization" Then
                                                If AddInApp.AppSettings.DebuggerGdbEnabled Then
                                                    AddInApp.CopyUserSelectedDebugOptionsToBoardPrefs(oBoard, prj)
                                                End If
                                                AddInApp.ProjectCleanLastBuildTemp(prj, True)
                                                'call vsdp to redefine all symbols
                                                Global.Visual.Micro.Visual.Studio.Arduino.AddInApp.ProjectIntelliRefreshRequired = True
                                                AddInApp.RequireInvalidateUI = True

                                            End If
                                        Catch
                                        End Try


                                        ' Every option except vm_disable_optimization requests
                                        ' an IntelliSense refresh.
                                        If sOptionMenuKey <> "vm_disable_optimization" Then
                                            Global.Visual.Micro.Visual.Studio.Arduino.AddInApp.ProjectIntelliRefreshRequired = True
                                        End If

                                    End If

                                End If

                            End If
                            Return
                        End If

                        ' Per-value debug items, "BoardDebugOption_<menu>", answer like the
                        ' combos, but with the menu key in the name instead of an index.
                        If sCmd.IndexOf("BoardDebugOption_") = 0 Then

                            Dim sOption As String = sCmd.Replace("BoardDebugOption_", "")

                            Dim prj As Project = CType(Helper.AddInApp.GetLastSketchProjectIfKnown, Project)
                            If prj Is Nothing Then
                                Return
                            End If

                            Dim editor As TorneZaAPI.SketchEditor = AddInApp.BuilderWrapperCreate(prj, False)
                            If editor Is Nothing Then
                                Return
                            End If
                            If editor.boardPreferences Is Nothing Then
                                Return
                            End If
                            Dim oBoard As Board = editor.boardPreferences

                            ' The list query arrives as "<menu>_1". Cutting at the last "_1"
                            ' gives the menu key, so "x_1" becomes "x".
                            If sOption.EndsWith("_1") Then
                                sOption = sOption.Substring(0, sOption.LastIndexOf("_1"))
                                varOut = AddInApp.VMBoardDebugOptionsCurrentMenuItems(sOption).Values.ToArray()
                            Else
                                If varIn Is Nothing And varOut Is Nothing Then

                                    Dim sSelectedOption As String = AddInApp.VMBoardDebugOptionsCurrentMenuItems(sOption).Values.First
                                    If Not oBoard Is Nothing Then
                                        Dim selectedOptionValue As String = ""
                                        If Not prj Is Nothing Then
                                            ' The stored value is a key; the Get below turns it
                                            ' into display text.
                                            selectedOptionValue = AddInApp.GetProjectBoardDebugOptionProperty(sOption, prj, oBoard)
                                        End If

                                        ' Only for a board other than DefaultBoard does an empty
                                        ' stored value fall back to the menu's first key before
                                        ' that key is turned into text.
                                        If String.IsNullOrEmpty(selectedOptionValue) And Not oBoard Is AddInApp.DefaultBoard Then
                                            If selectedOptionValue = "" Then
                                                selectedOptionValue = AddInApp.VMBoardDebugOptionsCurrentMenuItems(sOption).Keys.First
                                            Else
                                                selectedOptionValue = AddInApp.VMBoardDebugOptionsCurrentMenuItems(sOption).Get(selectedOptionValue)
                                            End If
                                        End If
                                        ' Get turns the key into the display text returned as the
                                        ' caption.
                                        selectedOptionValue = AddInApp.VMBoardDebugOptionsCurrentMenuItems(sOption).Get(selectedOptionValue)
                                        varOut = selectedOptionValue
                                    Else
                                        varOut = AddInApp.VMBoardDebugOptionsCurrentMenuItems(sOption).Values.First
                                    End If
                                Else

                                    If Not varIn Is Nothing Then
                                        Dim sOptionValue As String = AddInApp.VMBoardDebugOptionsCurrentMenuItemsKeyValueMap(sOption).Get(CType(varIn, String))

                                        AddInApp.SetProjectBoardDebugOptionProperty(sOption, prj, oBoard, sOptionValue)
                                        ' Unlike the debug combo, this path prints no metadata and
                                        ' does not clean the last build.
                                        AddInApp.AppSettings.BoardCustomDebugMenuOptionSaveValue(oBoard, sOption, sOptionValue)
                                        Global.Visual.Micro.Visual.Studio.Arduino.AddInApp.ProjectIntelliRefreshRequired = True

                                    End If
                                End If

                            End If
                            Return
                        End If
                    Catch ex As Exception

                        ' Any failure in the debug option handling ends the call with varOut as it
                        ' stood and handled True.
                        Return
                    End Try
                    ' Board option combos index into VMBoardOptionsCurrentMenuItems by position,
                    ' the same way QueryStatus does, and read from DefaultBoard.
                    If sCmd.IndexOf("ArduinoBoardOptionCombo") = 0 Then

                        Dim sOption As String = sCmd.Replace("ArduinoBoardOptionCombo", "")
                        Dim iOptionIndex As Integer = 0
                        If sOption.IndexOf("_") > -1 Then
                            sOption = sOption.Substring(0, sOption.IndexOf("_"))
                        End If
                        'stops intellisense box being over written
                        Integer.TryParse(sOption, iOptionIndex)
                        If iOptionIndex = 0 Then
                            Return
                        End If
                        Dim sOptionMenuKey As String = AddInApp.VMBoardOptionsCurrentMenuItems.ElementAt(iOptionIndex - 1).Key

                        If sCmd.EndsWith("_1") Then
                            varOut = AddInApp.VMBoardOptionsCurrentMenuItems(sOptionMenuKey).Values.ToArray()
                            Return
                        End If

                        ' Returns the default value whether combo is valid or not
                        Dim oBoard As Board = Nothing
                        ' Board options always come from DefaultBoard, not the project's
                        ' editor; the project only supplies its stored choice.
                        oBoard = AddInApp.DefaultBoard

                        Dim prj As EnvDTE.Project = CType(Helper.AddInApp.GetLastSketchProjectIfKnown, Project)

                        If varIn Is Nothing And varOut Is Nothing Then
                            ' The menu name comes from the default board's custom menus, and the
                            ' caption takes the form "name: value".
                            Dim sMenuName As String = AddInApp.DefaultBoard.TargetPlatform.CustomMenus.getValueOf(sOptionMenuKey)

                            Dim sOptionDefaultValue As String = AddInApp.VMBoardOptionsCurrentMenuItems(sOptionMenuKey).Values.First

                            If Not oBoard Is Nothing Then
                                Dim sSelectedOption As String = ""
                                ' Lookup order: the project property, then the value saved for
                                ' the board, then the first key of the menu.
                                sSelectedOption = AddInApp.GetProjectBoardOptionProperty(sOptionMenuKey, prj, oBoard)
                                If String.IsNullOrEmpty(sSelectedOption) Then
                                    ' The menu's first key is passed as the fallback for a board
                                    ' with no saved value, so the caption always has a key to turn
                                    ' into text.
                                    sSelectedOption = AddInApp.AppSettings.BoardCustomMenuOptionGetValue(AddInApp.DefaultBoard, sOptionMenuKey, AddInApp.VMBoardOptionsCurrentMenuItems(sOptionMenuKey).Keys.First)
                                End If
                                sSelectedOption = AddInApp.VMBoardOptionsCurrentMenuItems(sOptionMenuKey).Get(sSelectedOption)
                                varOut = sMenuName & ": " & sSelectedOption
                            Else
                                varOut = sMenuName
                            End If
                        Else

                            If Not varIn Is Nothing Then
                                Dim sOptionValue As String = AddInApp.VMBoardOptionsCurrentMenuItemsKeyValueMap(sOptionMenuKey).Get(CType(varIn, String))

                                'Saves the project option
                                AddInApp.SetProjectBoardOptionProperty(sOptionMenuKey, prj, oBoard, sOptionValue)
                                'Saves the board option
                                AddInApp.AppSettings.BoardCustomMenuOptionSaveValue(AddInApp.DefaultBoard, sOptionMenuKey, sOptionValue)
                                ' Only an IntelliSense refresh is requested; board option changes
                                ' do not clean the last build.
                                Global.Visual.Micro.Visual.Studio.Arduino.AddInApp.ProjectIntelliRefreshRequired = True


                            End If

                            ' Selecting an item on the list raises an exec event with varIn = selected and requires varOut = command text
                        End If

                        Return

                    End If

                    ' Per-value board option items. They work like the debug version, but use
                    ' DefaultBoard as the board and the value saved for the board as a second
                    ' fallback.
                    If sCmd.IndexOf("BoardOption_") = 0 Then

                        Dim sOption As String = sCmd.Replace("BoardOption_", "")

                        Dim oBoard As Board = Nothing


                        Dim prj As EnvDTE.Project = Nothing
                        Try
                            ' A failed project lookup leaves prj Nothing, and the stored project
                            ' value is then skipped.
                            prj = CType(Helper.AddInApp.GetLastSketchProjectIfKnown, Project)
                        Catch
                        End Try

                        'varOut – Out parameter. On output, if a value was returned to the out parameter in Exec, this value in QueryStatus becomes the value of the commandText parameter.

                        ' Returns the default value whether combo is valid or not
                        oBoard = AddInApp.DefaultBoard

                        If sOption.EndsWith("_1") Then
                            ' LastIndexOf cuts at the final "_1", so a menu key that itself
                            ' contains "_1" is kept whole: "a_1b_1" becomes "a_1b".
                            sOption = sOption.Substring(0, sOption.LastIndexOf("_1"))
                            varOut = AddInApp.VMBoardOptionsCurrentMenuItems(sOption).Values.ToArray()
                        Else
                            If varIn Is Nothing And varOut Is Nothing Then
                                Dim sSelectedOption As String = AddInApp.VMBoardOptionsCurrentMenuItems(sOption).Values.First
                                If Not oBoard Is Nothing Then
                                    Dim selectedOptionValue As String = ""
                                    If Not prj Is Nothing Then
                                        selectedOptionValue = AddInApp.GetProjectBoardOptionProperty(sOption, prj, oBoard)

                                    End If
                                    If String.IsNullOrEmpty(selectedOptionValue) Then
                                        selectedOptionValue = AddInApp.AppSettings.BoardCustomMenuOptionGetValue(AddInApp.DefaultBoard, sOption, AddInApp.VMBoardOptionsCurrentMenuItems(sOption).Keys.First)
                                    End If
                                    selectedOptionValue = AddInApp.VMBoardOptionsCurrentMenuItems(sOption).Get(selectedOptionValue)
                                    varOut = selectedOptionValue
                                Else
                                    varOut = AddInApp.VMBoardOptionsCurrentMenuItems(sOption).Values.First
                                End If
                            Else

                                If Not varIn Is Nothing Then
                                    Dim sOptionValue As String = AddInApp.VMBoardOptionsCurrentMenuItemsKeyValueMap(sOption).Get(CType(varIn, String))
                                    'Saves the project option
                                    AddInApp.SetProjectBoardOptionProperty(sOption, prj, oBoard, sOptionValue)
                                    'Saves the board option
                                    AddInApp.AppSettings.BoardCustomMenuOptionSaveValue(oBoard, sOption, sOptionValue)
                                    Global.Visual.Micro.Visual.Studio.Arduino.AddInApp.ProjectIntelliRefreshRequired = True
                                    Return
                                End If

                            End If


                        End If

                        Return

                    End If

                    ' Library combos use the editor's selected board, fall back to
                    ' DefaultBoard, and return nothing when neither exists.
                    If commandName.IndexOf("ArduinoHardwareLibraryListComboBox") > -1 Then
                        Try
                            ' prj holds the board whose platform supplies the libraries. The
                            ' current editor's board is tried first, then DefaultBoard.
                            Dim prj As Board = Nothing
                            Dim libList As SketchLibraryList
                            Try
                                If prj Is Nothing Then
                                    If Not AddInApp.SketchEditor Is Nothing Then
                                        prj = AddInApp.SketchEditor.SelectedBoard
                                    End If
                                    If prj Is Nothing Then
                                        prj = AddInApp.DefaultBoard
                                    End If
                                    If prj Is Nothing Then
                                        Return
                                    End If
                                End If

                            Catch ex As Exception
                                Return
                            End Try

                            If prj Is Nothing Then
                                Return
                            End If

                            ' Built fresh on every call and keyed by library caption. The caption
                            ' is also the text a pick returns in varIn.
                            libList = New SketchLibraryList

                            Try
                                Dim platform As MCUTargetPlatform = Nothing
                                platform = prj.TargetPlatform
                                If Not platform Is Nothing Then

                                    Dim libs As SketchLibraryList

                                    ' This combo lists getHardwareLibs; the user, core and
                                    ' all-library combos use getUserLibs and getIDELibs.
                                    libs = platform.getHardwareLibs
                                    For Each [lib] As KeyValuePair(Of String, SketchLibrary) In libs
                                        Dim l As SketchLibrary = [lib].Value
                                        Try
                                            ' Libraries without headers are left out of the
                                            ' list.
                                            If l.HeaderCount = 0 Then
                                                Continue For
                                            End If
                                            libList.Add(l.getCaption, l)
                                        Catch ex As Exception
                                        End Try
                                    Next
                                End If


                            Catch ex As Exception
                            End Try

                            ' With an empty list no varOut is set, so the host keeps the combo
                            ' as it was.
                            If libList.Count = 0 Then
                                Return
                            End If

                            If commandName.IndexOf("_1") > -1 Then
                                ' Keys are captions, so a picked text is found directly with
                                ' ContainsKey.
                                varOut = libList.Keys.ToArray
                            Else

                                If Not varIn Is Nothing Then
                                    Dim key As String = CType(varIn, String)
                                    Dim path As String = ""

                                    If libList.ContainsKey(key) Then
                                        ' The picked library is remembered per Helper instance
                                        ' and shown as the caption afterwards.
                                        lastSelectedHardwareLib = libList.Item(key)
                                        path = lastSelectedHardwareLib.getFolder.FullName
                                    End If

                                    If path <> "" Then
                                        ' Hardware and user library picks go through
                                        ' ExecCmdAddCustomLibUser, while core and all-library
                                        ' picks use ExecCmdAddCustomLib.
                                        AddInApp.ExecCmdAddCustomLibUser(path, True)
                                    End If
                                End If

                                If varIn Is Nothing And varOut Is Nothing Then
                                    If Not lastSelectedHardwareLib Is Nothing Then
                                        Try
                                            varOut = lastSelectedHardwareLib.getCaption
                                        Catch
                                        End Try
                                    Else
                                        varOut = "select a platform specific library"
                                    End If
                                End If

                            End If
                            Return
                        Catch
                        End Try

                    End If


                    ' Same flow as the hardware library combo, with user libraries as the source
                    ' and VM_DBG left out.
                    If commandName.IndexOf("ArduinoUserLibraryListComboBox") > -1 Then
                        Try
                            Dim prj As Board = Nothing
                            Dim libList As SketchLibraryList
                            Try
                                If prj Is Nothing Then
                                    If Not AddInApp.SketchEditor Is Nothing Then
                                        prj = AddInApp.SketchEditor.SelectedBoard
                                    End If
                                    If prj Is Nothing Then
                                        prj = AddInApp.DefaultBoard
                                    End If
                                    If prj Is Nothing Then
                                        Return
                                    End If
                                End If

                            Catch ex As Exception
                                Return
                            End Try

                            If prj Is Nothing Then
                                Return
                            End If

                            libList = New SketchLibraryList

                            Try
                                Dim platform As MCUTargetPlatform = Nothing
                                platform = prj.TargetPlatform
                                If Not platform Is Nothing Then

                                    Dim libs As SketchLibraryList

                                    libs = platform.getUserLibs
                                    For Each [lib] As KeyValuePair(Of String, SketchLibrary) In libs
                                        Dim l As SketchLibrary = [lib].Value
                                        Try
                                            If l.HeaderCount = 0 Then Continue For
                                            ' VM_DBG is left out of the user and core lists.
                                            If l.getName = "VM_DBG" Then Continue For
                                            libList.Add(l.getCaption, l)
                                        Catch ex As Exception
                                        End Try
                                    Next
                                End If
                            Catch ex As Exception
                            End Try

                            If libList.Count = 0 Then
                                Return
                            End If

                            If commandName.IndexOf("_1") > -1 Then
                                varOut = libList.Keys.ToArray
                            Else

                                If Not varIn Is Nothing Then
                                    Dim key As String = CType(varIn, String)
                                    Dim path As String = ""
                                    If libList.ContainsKey(key) Then
                                        ' Kept separately from the other combos' choices, so only
                                        ' this combo's caption changes.
                                        lastSelectedUserLib = libList.Item(key)
                                        path = lastSelectedUserLib.getFolder.FullName
                                    End If
                                    If path <> "" Then
                                        AddInApp.ExecCmdAddCustomLibUser(path, True)
                                    End If
                                End If

                                If varIn Is Nothing And varOut Is Nothing Then
                                    If Not lastSelectedUserLib Is Nothing Then
                                        Try
                                            varOut = lastSelectedUserLib.getCaption
                                        Catch
                                        End Try
                                    Else
                                        varOut = "select a user installed library"
                                    End If
                                End If

                            End If
                            Return
                        Catch
                        End Try
                    End If

                    ' Core libraries come from getIDELibs, with VM_DBG left out.
                    If commandName.IndexOf("ArduinoCoreLibraryListComboBox") > -1 Then
                        Try
                            Dim prj As Board = Nothing
                            Dim libList As SketchLibraryList
                            Try
                                If prj Is Nothing Then
                                    If Not AddInApp.SketchEditor Is Nothing Then

                                        prj = AddInApp.SketchEditor.SelectedBoard
                                    End If
                                    If prj Is Nothing Then
                                        prj = AddInApp.DefaultBoard
                                    End If

                                    If prj Is Nothing Then
                                        Return
                                    End If
                                End If

                            Catch ex As Exception
                                Return
                            End Try

                            If prj Is Nothing Then
                                Return
                            End If

                            libList = New SketchLibraryList

                            Try
                                Dim platform As MCUTargetPlatform = Nothing
                                platform = prj.TargetPlatform
                                If Not platform Is Nothing Then

                                    Dim libs As SketchLibraryList

                                    libs = platform.getIDELibs
                                    For Each [lib] As KeyValuePair(Of String, SketchLibrary) In libs
                                        Dim l As SketchLibrary = [lib].Value
                                        Try
                                            If l.HeaderCount = 0 Then Continue For
                                            If l.getName = "VM_DBG" Then Continue For
                                            libList.Add(l.getCaption, l)
                                        Catch ex As Exception
                                        End Try
                                    Next
                                End If


                            Catch ex As Exception
                            End Try

                            If libList.Count = 0 Then
                                Return
                            End If

                            If commandName.IndexOf("_1") > -1 Then
                                varOut = libList.Keys.ToArray
                            Else

                                If Not varIn Is Nothing Then
                                    Dim key As String = CType(varIn, String)
                                    Dim path As String = ""

                                    If libList.ContainsKey(key) Then
                                        lastSelectedCoreLib = libList.Item(key)
                                        path = lastSelectedCoreLib.getFolder.FullName
                                    End If

                                    If path <> "" Then
                                        AddInApp.ExecCmdAddCustomLib(path, True)
                                    End If
                                End If

                                If varIn Is Nothing And varOut Is Nothing Then
                                    If Not lastSelectedCoreLib Is Nothing Then
                                        Try
                                            varOut = lastSelectedCoreLib.getCaption
                                        Catch
                                        End Try
                                    Else
                                        varOut = "select a built-in ide or platform library"
                                    End If
                                End If

                            End If
                            Return
                        Catch
                        End Try


                    End If


                    ' Shares lastSelectedCoreLib with the core library combo, so a pick in
                    ' either changes the caption of both.
                    If commandName.IndexOf("ArduinoAllLibraryListComboBox") > -1 Then
                        Try
                            Dim prj As Board = Nothing
                            Dim libList As SketchLibraryList
                            Try
                                If prj Is Nothing Then
                                    If Not AddInApp.SketchEditor Is Nothing Then

                                        prj = AddInApp.SketchEditor.SelectedBoard
                                    End If
                                    If prj Is Nothing Then
                                        prj = AddInApp.DefaultBoard
                                    End If

                                    If prj Is Nothing Then
                                        Return
                                    End If
                                End If

                            Catch ex As Exception
                                Return
                            End Try

                            If prj Is Nothing Then
                                Return
                            End If

                            libList = New SketchLibraryList

                            Try
                                Dim platform As MCUTargetPlatform = Nothing
                                platform = prj.TargetPlatform
                                If Not platform Is Nothing Then

                                    Dim libs As SketchLibraryList

                                    ' Uses getIDELibs, the same source as the core combo, so both
                                    ' list the same libraries; only the prompt text differs.
                                    libs = platform.getIDELibs
                                    For Each [lib] As KeyValuePair(Of String, SketchLibrary) In libs
                                        Dim l As SketchLibrary = [lib].Value
                                        Try
                                            If l.HeaderCount = 0 Then Continue For
                                            If l.getName = "VM_DBG" Then Continue For
                                            libList.Add(l.getCaption, l)
                                        Catch ex As Exception
                                        End Try
                                    Next
                                End If


                            Catch ex As Exception
                            End Try

                            If libList.Count = 0 Then
                                Return
                            End If

                            If commandName.IndexOf("_1") > -1 Then
                                varOut = libList.Keys.ToArray
                            Else

                                If Not varIn Is Nothing Then
                                    Dim key As String = CType(varIn, String)
                                    Dim path As String = ""

                                    If libList.ContainsKey(key) Then
                                        lastSelectedCoreLib = libList.Item(key)
                                        path = lastSelectedCoreLib.getFolder.FullName
                                    End If

                                    If path <> "" Then
                                        AddInApp.ExecCmdAddCustomLib(path, True)
                                    End If
                                End If

                                If varIn Is Nothing And varOut Is Nothing Then
                                    If Not lastSelectedCoreLib Is Nothing Then
                                        Try
                                            varOut = lastSelectedCoreLib.getCaption
                                        Catch
                                        End Try
                                    Else
                                        varOut = "select a library"
                                    End If
                                End If

                            End If
                            Return
                        Catch
                        End Try


                    End If


                    If commandName.IndexOf("ArduinoProgrammersListComboBox") > -1 Then

                        Try
                            Dim prj As Board = Nothing
                            Try
                                If prj Is Nothing Then
                                    If Not AddInApp.SketchEditor Is Nothing Then
                                        prj = AddInApp.SketchEditor.SelectedBoard
                                    End If
                                    If prj Is Nothing Then
                                        prj = AddInApp.DefaultBoard
                                    End If
                                    If prj Is Nothing Then

                                        Return
                                    End If

                                End If

                            Catch ex As Exception
                                Return
                            End Try

                            If prj Is Nothing Then

                                Return
                            End If

                            Dim programmers As Dictionary(Of String, MCUPreferencesMap)
                            ' Programmers are keyed by id, each with a preferences map whose
                            ' "name" entry gives the display text.
                            programmers = prj.TargetPlatform.getAllKnownProgrammersOfPlatformName()
                            ' With no programmers, the combo gets neither a list nor a caption.
                            If programmers.Keys.Count = 0 Then

                                Return
                            End If

                            ' Names are listed in programmers.Values order. A Dictionary
                            ' enumerates Keys and Values in the same order, so position i of
                            ' this list belongs to key i.
                            Dim ProgDesc As New List(Of String)
                            For Each mu As MCUPreferencesMap In programmers.Values

                                ProgDesc.Add(mu.Get("name"))
                            Next
                            If commandName.IndexOf("_1") > -1 Then
                                ' The default entry goes only into the list returned for
                                ' display.
                                ProgDesc.Insert(0, "No Programmer (Default)")
                                varOut = ProgDesc.ToArray()
                            Else
                                If Not varIn Is Nothing Then
                                    Dim key As String = CType(varIn, String)
                                    Dim programmer As String = ""
                                    ' On a pick the list is rebuilt without the default entry.
                                    ' "No Programmer (Default)" therefore gives -1 and sends
                                    ' "ToolsProgrammer_" with no name, and two programmers
                                    ' sharing a name resolve to the first.
                                    If ProgDesc.IndexOf(key) > -1 Then
                                        programmer = programmers.Keys.ElementAtOrDefault(ProgDesc.IndexOf(key))
                                    End If
                                    AddInApp.ExecCmdProgrammerSelected("ToolsProgrammer_" & programmer)
                                End If

                                If varIn Is Nothing And varOut Is Nothing Then
                                    If Not AddInApp.SelectedProgrammerName = "" Then
                                        Try
                                            ' The selected programmer is looked up by key. If it
                                            ' is not a programmer of this platform, Item throws
                                            ' and the caption shows the default entry.
                                            Dim Value As MCUPreferencesMap = programmers.Item(AddInApp.SelectedProgrammerName)
                                            varOut = Value.Get("name")
                                        Catch
                                            varOut = "No Programmer (Default)"
                                        End Try
                                    Else
                                        varOut = "No Programmer (Default)"
                                    End If

                                End If
                            End If

                            Return
                        Catch
                        End Try

                    End If

                    ' With no boards the combo offers one fixed entry. Splitting on a
                    ' character the text does not contain yields a one-element array.
                    If commandName.IndexOf("ArduinoBoardsComboBox") > -1 Then
                        Try
                            'added due to constant crash
                            If SketchBase.Boards.BoardsList.Count = 0 Then

                                ' With no boards, both the list and the caption show the one fixed
                                ' entry.
                                If varIn Is Nothing And varOut Is Nothing Then

                                    If commandName.IndexOf("_1") > -1 Then
                                        varOut = "Find or install a board ...".Split(New [Char]() {ControlChars.Cr})
                                        Try
                                            ' These hints are written on every list query while no
                                            ' boards exist.
                                            If AddInApp.AppSettings.MicroTutorialMode Then
                                                AddInApp.builderMessage("Please install board packages by adding custom hardware, using Board Manager or configuring an IDE location.")
                                                AddInApp.builderMessage("   Documentation: https://www.vendor.example/page/User-Guide.aspx")
                                            End If
                                            If Not AddInApp.DebugToolEnabled Then
                                                AddInApp.builderMessage("Please activate Visual Micro or start a trial. Click 'Extensions>vMicro>Buy or Activate' for more information.")
                                            End If
                                        Catch ex As Exception

                                        End Try

                                    Else

                                        varOut = "Find or install a board ..."
                                    End If

                                End If

                                ' Any pick while there are no boards opens the platform
                                ' explorer.
                                If Not varIn Is Nothing Then
                                    AddInApp.ShowPlatformExplorerWindow()
                                End If

                                Return
                            End If


                            ' Built once and reused until cleared on an app switch. The
                            ' position of a name in this array is the position of that board
                            ' in SketchBase.Boards.BoardsList, and the selection branch below
                            ' relies on it.
                            If BoardNamesComboListData Is Nothing Then

                                'to overcome croco with some servers
                                BoardNamesComboListData = SketchBase.BoardNames.ToArray() 'the drop down short

                            End If

                            ' The final list holds the optional recent section first, then the
                            ' grouped board names, then the find entry.
                            Dim recentboardlist As New List(Of String)
                            ' A maximum of 0 or less turns the recent section off.
                            If AddInApp.AppSettings.RecentBoardNamesShowMax > 0 Then
                                Dim rawrecentboardlist As New List(Of String)
                                ' Recent names come back with a tab prefix, which is trimmed
                                ' before comparing with the board list.
                                rawrecentboardlist = AddInApp.AppSettings.GetRecentlyUsedBoardNamesAsListWithPrefix(vbTab)
                                If rawrecentboardlist.Count > 0 Then
                                    ' Sorting comes before the cap, so the cap keeps the
                                    ' alphabetically first names, not the most recently used.
                                    rawrecentboardlist.Sort()
                                    'check the names is on the board list and has group sub items, otherwise you might result in croco

                                    For Each bname As String In rawrecentboardlist
                                        If Array.IndexOf(BoardNamesComboListData, bname.Trim) > -1 Then
                                            recentboardlist.Add(bname)

                                            ' The loop stops once the cap is reached; names that
                                            ' are not current boards do not count toward it.
                                            If recentboardlist.Count >= AddInApp.AppSettings.RecentBoardNamesShowMax Then
                                                Exit For
                                            End If
                                        End If
                                    Next

                                    ' The reset entry is added before the count check, so the
                                    ' "Recent Boards" header appears whenever the raw recent
                                    ' list was non-empty, even if none of its names are
                                    ' current boards. For example, a maximum of 3 with 5
                                    ' matching names gives 3 boards, the reset entry and the
                                    ' header: 5 entries.
                                    recentboardlist.Add(vbTab & "Reset this list ...")
                                    If recentboardlist.Count > 0 Then

                                        recentboardlist.Insert(0, "Recent Boards")

                                    End If

                                End If

                            End If

                            Try
                                ' A throw here leaves only the recent section, without the board
                                ' names or the find entry.
                                recentboardlist.AddRange(SketchBase.BoardNamesWithPlatformGroups.ToArray)
                                recentboardlist.Add("Find or install a board ...")
                            Catch ex As Exception

                            End Try
                            Try
                                ' Pads the first entry with tabs to the width of the widest
                                ' entry. A failure leaves the list as it was.
                                PadBoardComboSeedText(recentboardlist)
                            Catch ex As Exception

                            End Try

                            If commandName.IndexOf("_1") > -1 Then

                                varOut = recentboardlist.ToArray()
                            Else

                                If Not varIn Is Nothing Then

                                    Dim sValue As String = CType(varIn, String)

                                    ' Trimming and lowercasing let the fixed entries match
                                    ' whatever tab padding they carry.
                                    Dim sStripValue As String = sValue.Trim().ToLower().Trim()

                                    ' The compare text is lowercased, so these literals must be
                                    ' lowercase, or be lowercased with ToLower as the later ones
                                    ' are.
                                    If sStripValue = "buy visual micro to see this list ..." Then
                                        System.Diagnostics.Process.Start("https://www.vendor.example/page/shop.aspx")

                                        Return
                                    Else

                                        ' Three spellings of the reset entry are accepted. The
                                        ' list offers a tab plus "Reset this list ...", which
                                        ' trims and lowercases to the third.
                                        If sStripValue = "<reset this list>" Or sStripValue = "reset this list" Or sStripValue = "reset this list ..." Then
                                            AddInApp.AppSettings.RecentBoardNamesString = ""

                                            Return
                                        ElseIf sStripValue = "<search for a board in the explorer>" Or sStripValue = "search for a board in the micro explorer ..." Or sStripValue = "Find a board using the micro explorer ...".ToLower() Or sStripValue = "Find or install a board ...".ToLower() Then
                                            AddInApp.ShowPlatformExplorerWindow()
                                            Return
                                        Else

                                            '' standard selection
                                            Dim index As Integer = Array.IndexOf(BoardNamesComboListData, sValue.Trim())
                                            If index > -1 Then
                                                Dim bd As Board = SketchBase.Boards.BoardsList.Item(index)
                                                If Not bd Is Nothing Then
                                                    ' The board is recorded as recently used before it
                                                    ' is selected.
                                                    AddInApp.AppSettings.AddRecentlyUsedBoard(bd)
                                                    AddInApp.ExecCmdBoardSelected("VMBoard__" & bd.BoardName, False, "")
                                                End If
                                            End If

                                        End If

                                    End If

                                End If
                                If varIn Is Nothing And varOut Is Nothing Then
                                    If Not AddInApp.DefaultBoard Is Nothing Then
                                        ' The caption is the default board's description, taken
                                        ' from AddInApp, or from SketchBase when AddInApp has
                                        ' none.
                                        varOut = AddInApp.DefaultBoard.BoardDesc
                                    Else
                                        varOut = SketchBase.DefaultBoard.BoardDesc

                                    End If
                                End If
                            End If
                            Return
                        Catch ex As Exception
                            Return
                        End Try
                    End If

                    ' Picking a port here opens a serial monitor on it and leaves the selected
                    ' upload port unchanged.
                    If commandName.IndexOf("ArduinoOtherSerialPortsComboBox") > -1 Then

                        Dim sSPSelectPrompt As String = ("Select a port or secure ip")

                        If commandName.IndexOf("_1") > -1 Then
                            Try
                                ' And evaluates both settings. Discovery labels are used only when
                                ' the discovery manager exists and network discovery is allowed.
                                If SketchBase.discoveryManagerAvailable And AddInApp.AppSettings.AllowNetworkDiscovery Then
                                    varOut = Helper.AddInApp.lastBoardPortLabels.ToArray
                                Else

                                    If AddInApp.AppSettings.ComFriendlyPortNames Then
                                        ' Either friendly names or raw port names are listed; a
                                        ' pick maps friendly names back to raw names by index.
                                        varOut = AddInSerial.PortListFriendlyNames.ToArray
                                    Else
                                        varOut = AddInSerial.SerialPorts
                                    End If


                                End If
                            Catch ex As Exception

                            End Try

                        Else
                            ' Picking the prompt itself becomes an empty string, which passes
                            ' the Nothing check but opens no window.
                            If varIn = sSPSelectPrompt Then
                                varIn = ""
                            End If
                            If Not varIn Is Nothing Then
                                Dim sPortLabel As String = CType(varIn, String)
                                Dim alreadyDiscovered As Boolean = False
                                If SketchBase.discoveryManagerAvailable Then
                                    ' lastBoardPortLabels and lastBoardPortNames are parallel
                                    ' lists; a label's index gives its port name.
                                    Dim index As Integer = Helper.AddInApp.lastBoardPortLabels.IndexOf(sPortLabel)
                                    If index > -1 Then
                                        sPortLabel = Helper.AddInApp.lastBoardPortNames.Item(index)
                                        alreadyDiscovered = True
                                    End If
                                End If
                                If AddInApp.AppSettings.ComFriendlyPortNames And alreadyDiscovered = False Then
                                    Dim index As Integer = 0
                                    ' PortListFriendlyNames and SerialPorts are parallel too,
                                    ' so the friendly name maps to the raw port by index. This
                                    ' lookup runs only when discovery did not already resolve
                                    ' the label.
                                    index = AddInSerial.PortListFriendlyNames.IndexOf(sPortLabel)
                                    If index > -1 Then
                                        sPortLabel = AddInSerial.SerialPorts(index)
                                    End If

                                End If
                                If Not (String.IsNullOrEmpty(sPortLabel)) Then
                                    AddInApp.ShowSerialToolWindowThreadSafe(sPortLabel, "")
                                End If
                            End If

                            ' The caption is always the prompt; picks here never change it.
                            If (varIn Is Nothing And varOut Is Nothing) Then
                                varOut = sSPSelectPrompt
                            End If

                        End If

                        handled = True
                        Return
                    End If

                    ' Upload port combo. A pick selects the port and may switch the board to match
                    ' the device found on that port.
                    If commandName.IndexOf("ArduinoSerialPortsComboBox") > -1 Then

                        If commandName.IndexOf("_1") > -1 Then
                            Try
                                If SketchBase.discoveryManagerAvailable And AddInApp.AppSettings.AllowNetworkDiscovery Then
                                    varOut = Helper.AddInApp.lastBoardPortLabels.ToArray
                                Else

                                    If AddInApp.AppSettings.ComFriendlyPortNames Then
                                        varOut = AddInSerial.PortListFriendlyNames.ToArray
                                    Else
                                        varOut = AddInSerial.SerialPorts
                                    End If

                                End If
                            Catch ex As Exception

                            End Try
                            Try

                                ' Known network addresses are appended after the listed ports,
                                ' skipping any that are already present.
                                If SketchBase.KnownIpAddresses.Count > 0 Then
                                    Dim portList As New List(Of String)
                                    ' If building the port list above failed, varOut is
                                    ' Nothing, AddRange throws, and the known addresses are
                                    ' not added.
                                    portList.AddRange(CType(varOut, IEnumerable(Of String)))

                                    For Each k As String In SketchBase.KnownIpAddresses
                                        If portList.Contains(k) = False Then
                                            portList.Add(k)
                                        End If
                                    Next
                                    varOut = portList.ToArray
                                End If

                            Catch ex As Exception


                            End Try

                        Else

                            If Not varIn Is Nothing Then
                                Dim sPortLable As String = CType(varIn, String)

                                Dim alreadyDiscovered As Boolean = False

                                ' With discovery available, an unknown empty label ends here
                                ' without selecting any port.
                                If SketchBase.discoveryManagerAvailable Then
                                    Dim index As Integer = Helper.AddInApp.lastBoardPortLabels.IndexOf(sPortLable)
                                    If index > -1 Then
                                        sPortLable = Helper.AddInApp.lastBoardPortNames.Item(index)
                                        alreadyDiscovered = True
                                    Else
                                        If String.IsNullOrEmpty(sPortLable) Then
                                            handled = True
                                            Return
                                        End If
                                        ' A label that discovery does not know is kept as it was
                                        ' picked.
                                        sPortLable = CType(varIn, String)
                                    End If
                                End If

                                If AddInApp.AppSettings.ComFriendlyPortNames And alreadyDiscovered = False Then
                                    Dim index As Integer = 0
                                    index = AddInSerial.PortListFriendlyNames.IndexOf(sPortLable)
                                    If index > -1 Then
                                        sPortLable = AddInSerial.SerialPorts(index)
                                    Else
                                        If String.IsNullOrEmpty(sPortLable) Then
                                            handled = True
                                            Return
                                        End If
                                        ' A friendly name not found in the list is kept as it was
                                        ' picked.
                                        sPortLable = CType(varIn, String)
                                    End If
                                End If

                                ' Dots become "__" in command names, the same encoding
                                ' QueryStatus uses to check the port item; "a.b" becomes
                                ' "SerialPort_a__b".
                                AddInApp.ExecCmdSerialPortSelected("SerialPort_" + sPortLable.Replace(".", "__"))

                                ' Board auto-switch is skipped for bootloader ports and when
                                ' the selected board already accepts the port's VID/PID. It
                                ' may switch the current MCU app to the identified board's app
                                ' before selecting the board.
                                If Not (SketchBase.mcuApplications.BootloaderPortExists(sPortLable)) Then
                                    If AddInApp.AppSettings.AutoSwitchBoardPort Then
                                        Try
                                            Dim selectedBoardPort As BoardPort
                                            ' Auto-switch works only for ports found by discovery
                                            ' whose preferences carry a vid_pid.
                                            selectedBoardPort = SketchBase.discoveredPorts.Item(sPortLable)

                                            If Not selectedBoardPort Is Nothing Then
                                                Dim vidpid As String = selectedBoardPort.getPrefs.Item("vid_pid")
                                                If Not String.IsNullOrEmpty(vidpid) Then
                                                    Dim selectedBoard As Board = Nothing
                                                    Dim identifiedBoard As Board = Nothing

                                                    If Not AddInApp.SketchEditor Is Nothing Then
                                                        selectedBoard = AddInApp.SketchEditor.SelectedBoard
                                                    End If

                                                    Dim ChangeBoard As Boolean = True
                                                    If Not selectedBoard Is Nothing Then
                                                        If selectedBoard.Is_VID_PID_Valid(vidpid) = True Then
                                                            ChangeBoard = False

                                                        End If
                                                    End If

                                                    If ChangeBoard Then
                                                        identifiedBoard = SketchBase.CurrentMCUApplication.resolveBoardByDeviceyVendorIdProductId(vidpid)

                                                        If Not identifiedBoard Is Nothing AndAlso Not identifiedBoard Is selectedBoard Then
                                                            If Not identifiedBoard.Mcuapp Is SketchBase.CurrentMCUApplication Then
                                                                SketchBase.setCurrentMcuApp(identifiedBoard.Mcuapp.getName())
                                                            End If
                                                            AddInApp.ExecCmdBoardSelected("VMBoard__" & identifiedBoard.BoardName, False, "")
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        Catch ex As Exception
                                        End Try
                                    End If
                                End If
                            End If

                            If (varIn Is Nothing And varOut Is Nothing) Then

                                If Not AddInApp.SelectedPort Is Nothing Then
                                    ' The caption is AddInApp.SelectedPort as stored; with no port
                                    ' selected, varOut stays Nothing.
                                    varOut = AddInApp.SelectedPort
                                End If
                            End If
                        End If

                        handled = True
                        Return

                    End If


                    ' The remote debug port combo lists fixed serial object names and stores the
                    ' pick as a project property.
                    If commandName.IndexOf("ArduinoDebugRemotePortsComboBox") > -1 Then

                        Dim prj As EnvDTE.Project = CType(Helper.AddInApp.GetLastSketchProjectIfKnown, Project)
                        If prj Is Nothing Then
                            handled = True
                            Return
                        End If

                        If commandName.IndexOf("_1") > -1 Then
                            varOut = {"Serial", "Serial1", "Serial2", "Serial3", "Serial4", "Serial5", "SerialUSB"}

                        Else
                            If Not varIn Is Nothing Then
                                Dim key As String = CType(varIn, String)
                                AddInApp.SetProjectStringProperty("debug.remote.portname", prj, key)
                            End If

                            If varIn Is Nothing And varOut Is Nothing Then
                                varOut = AddInApp.GetProjectStringProperty("debug.remote.portname", prj)
                            End If
                        End If

                        handled = True
                        Return

                    End If

                    ' The local and remote speed combos share this code and differ only in the
                    ' project property they store.
                    If commandName.IndexOf("ArduinoDebugLocalSpeedComboBox") > -1 Or commandName.IndexOf("ArduinoDebugRemoteSpeedComboBox") > -1 Then

                        Dim sOption As String = ""
                        If commandName.IndexOf("ArduinoDebugLocalSpeedComboBox") > -1 Then
                            sOption = "debug.local.portspeed"
                        Else
                            sOption = "debug.remote.portspeed"

                        End If

                        Dim prj As EnvDTE.Project = CType(Helper.AddInApp.GetLastSketchProjectIfKnown, Project)
                        If prj Is Nothing Then
                            handled = True
                            Return
                        End If

                        If commandName.IndexOf("_1") > -1 Then

                            Try
                                ' A fixed list of speeds. The stored value is the picked text, and
                                ' the caption shows whatever is stored.
                                Dim speeds As String() = {"1200", "2400", "9600", "19200", "28800", "38400", "57600", "74880", "115200", "230400", "250000", "500000", "1000000", "2000000"}
                                varOut = speeds
                            Catch
                            End Try
                        Else
                            If Not varIn Is Nothing Then
                                Dim key As String = CType(varIn, String)
                                AddInApp.SetProjectStringProperty(sOption, prj, key)
                            End If

                            If varIn Is Nothing And varOut Is Nothing Then
                                varOut = AddInApp.GetProjectStringProperty(sOption, prj)
                            End If
                        End If

                        handled = True
                        Return
                    End If


                    If commandName.IndexOf("ArduinoDebugLocalPortsComboBox") > -1 Or commandName.IndexOf("ArduinoHwDebugLocalPortsComboBox") > -1 Then

                        ' The hardware debugger combo is renamed so it shares this handling
                        ' and stores the same "debug.local.portname" property.
                        commandName = commandName.Replace("ArduinoHwDebugLocalPortsComboBox", "ArduinoDebugLocalPortsComboBox")

                        Dim prj As EnvDTE.Project = CType(Helper.AddInApp.GetLastSketchProjectIfKnown, Project)
                        If prj Is Nothing Then
                            handled = True
                            Return
                        End If

                        If commandName.IndexOf("_1") > -1 Then
                            Try
                                If SketchBase.discoveryManagerAvailable And AddInApp.AppSettings.AllowNetworkDiscovery Then
                                    varOut = Helper.AddInApp.lastBoardPortLabels.ToArray
                                Else

                                    If AddInApp.AppSettings.ComFriendlyPortNames Then
                                        varOut = AddInSerial.PortListFriendlyNames.ToArray
                                    Else
                                        varOut = AddInSerial.SerialPorts
                                    End If


                                End If
                            Catch ex As Exception

                            End Try


                        Else

                            If Not varIn Is Nothing Then

                                Dim key As String = CType(varIn, String)

                                Dim alreadyDiscovered As Boolean = False

                                ' The label-to-name mapping matches the other port combos, but the
                                ' result is stored in the project instead of being selected.
                                If SketchBase.discoveryManagerAvailable Then
                                    Dim index As Integer = Helper.AddInApp.lastBoardPortLabels.IndexOf(key)
                                    If index > -1 Then
                                        key = Helper.AddInApp.lastBoardPortNames.Item(index)
                                        alreadyDiscovered = True
                                    Else
                                        key = CType(varIn, String)
                                    End If
                                End If

                                If AddInApp.AppSettings.ComFriendlyPortNames And alreadyDiscovered = False Then
                                    Dim index As Integer = 0
                                    index = AddInSerial.PortListFriendlyNames.IndexOf(key)
                                    If index > -1 Then
                                        key = AddInSerial.SerialPorts(index)
                                    Else
                                        key = CType(varIn, String)
                                    End If
                                End If

                                ' Stored as a raw port name when it could be resolved, otherwise
                                ' as the picked text.
                                AddInApp.SetProjectStringProperty("debug.local.portname", prj, key)

                            End If

                            If varIn Is Nothing And varOut Is Nothing Then
                                varOut = AddInApp.GetProjectStringProperty("debug.local.portname", prj)

                            End If
                        End If
                        handled = True
                        Return
                    End If

                    ' A three-way choice stored as two project flags: Gcc-E sets the include flag
                    ' and clears SCons, SCons sets the SCons flag, and Off clears both.
                    If commandName.IndexOf("SketchAutoDiscoverIncludesComboBox") > -1 Then
                        Dim prj As EnvDTE.Project = CType(Helper.AddInApp.GetLastSketchProjectIfKnown, Project)
                        If prj Is Nothing Then
                            handled = True
                            Return
                        End If
                        ' With varIn Nothing this is a list or caption query; a pick arrives with
                        ' varIn set and varOut Nothing.
                        If varIn Is Nothing Then
                            If commandName.IndexOf("_1") > -1 Then
                                varOut = {"Libraries + Accurate Prototype Insertion (Gcc-E)", "[Experimental] Libraries + Accurate Prototype Insertion (SCons)", "Off"}
                            Else
                                ' SCons is tested first, so it wins the caption even when the
                                ' Gcc-E flag is also on.
                                If AddInApp.GetProjectAutoDiscoverIncludesScons(prj) Then
                                    varOut = "[Experimental] Libraries + Accurate Prototype Insertion (SCons)"
                                ElseIf AddInApp.GetProjectAutoDiscoverIncludes(prj) Then
                                    varOut = "Libraries + Accurate Prototype Insertion (Gcc-E)"
                                Else
                                    varOut = "Off"
                                End If
                            End If
                        End If
                        If Not varIn Is Nothing And varOut Is Nothing Then 'Selected an item
                            ' Picks are recognised by their suffix, so the displayed texts must
                            ' keep ending in "(Gcc-E)" or "(SCons)".
                            If varIn.ToString.EndsWith("(Gcc-E)") Then
                                AddInApp.SetProjectAutoDiscoverIncludes(True, prj)
                                AddInApp.SetProjectAutoDiscoverIncludesScons(False, prj)
                            ElseIf varIn.ToString.EndsWith("(SCons)") Then
                                ' Picking SCons leaves the Gcc-E flag as it was; only Gcc-E
                                ' and Off clear the SCons flag.
                                AddInApp.SetProjectAutoDiscoverIncludesScons(True, prj)
                            ElseIf varIn.ToString = "Off" Then
                                AddInApp.SetProjectAutoDiscoverIncludes(False, prj)
                                AddInApp.SetProjectAutoDiscoverIncludesScons(False, prj)
                            End If
                            Try
                                ' Any change of include discovery cleans the project's last
                                ' build temp output.
                                AddInApp.ProjectCleanLastBuildTemp(prj, False)
                            Catch
                            End Try
                        End If
                        handled = True
                        Return
                    End If
                    ' Library-in-library search depth, stored as a lowercase key under
                    ' vm.preproc.lib-search.lib-in-lib.
                    If commandName.IndexOf("SketchAutoDiscoverIncludesLibInLibComboBox") > -1 Then
                        Dim prj As EnvDTE.Project = CType(Helper.AddInApp.GetLastSketchProjectIfKnown, Project)
                        If prj Is Nothing Then
                            handled = True
                            Return
                        End If
                        Dim editor As TorneZaAPI.SketchEditor = AddInApp.BuilderWrapperCreate(prj, False)
                        If editor Is Nothing Then
                            Return
                        End If
                        If editor.boardPreferences Is Nothing Then
                            Return
                        End If

                        Dim oBoard As Board = editor.boardPreferences
                        If varIn Is Nothing Then
                            If commandName.IndexOf("_1") > -1 Then 'Asked for the list
                                varOut = {"All", "Top Level", "None"}
                            Else
                                ' Stored values are lowercase keys and captions are display
                                ' text; an empty or unknown stored value shows as "All".
                                Dim sSetting As String = AddInApp.GetProjectStringProperty("vm.preproc.lib-search.lib-in-lib", prj)
                                If String.IsNullOrEmpty(sSetting) Then
                                    varOut = "All"
                                Else
                                    Select Case sSetting
                                        Case "all" : varOut = "All"
                                        Case "top-level" : varOut = "Top Level"
                                        Case "none" : varOut = "None"
                                        Case Else : varOut = "All"
                                    End Select
                                End If
                            End If
                        End If
                        If Not varIn Is Nothing And varOut Is Nothing Then 'Selected an item
                            ' Each caption maps back to its key here; a caption not in this list
                            ' stores nothing.
                            If varIn = "All" Then
                                AddInApp.SetProjectStringProperty("vm.preproc.lib-search.lib-in-lib", prj, "all")
                                ' The meta key is the stored value followed by the property
                                ' name, for example
                                ' "top-level.vm.preproc.lib-search.lib-in-lib".
                                ShowDeepSearchPropertyMetaDatamessages(varIn, oBoard, "all.vm.preproc.lib-search.lib-in-lib")
                            ElseIf varIn = "Top Level" Then
                                AddInApp.SetProjectStringProperty("vm.preproc.lib-search.lib-in-lib", prj, "top-level")
                                ShowDeepSearchPropertyMetaDatamessages(varIn, oBoard, "top-level.vm.preproc.lib-search.lib-in-lib")
                            ElseIf varIn = "None" Then
                                AddInApp.SetProjectStringProperty("vm.preproc.lib-search.lib-in-lib", prj, "none")
                                ShowDeepSearchPropertyMetaDatamessages(varIn, oBoard, "none.vm.preproc.lib-search.lib-in-lib")
                            End If
                        End If
                        handled = True
                        Return
                    End If
                    ' Library search within the sketch follows the same pattern as lib-in-lib,
                    ' with four choices.
                    If commandName.IndexOf("SketchAutoDiscoverIncludesLibInSketchComboBox") > -1 Then
                        'root, root-and-src, ino-code-only
                        Dim prj As EnvDTE.Project = CType(Helper.AddInApp.GetLastSketchProjectIfKnown, Project)
                        If prj Is Nothing Then
                            handled = True
                            Return
                        End If
                        Dim editor As TorneZaAPI.SketchEditor = AddInApp.BuilderWrapperCreate(prj, False)
                        If editor Is Nothing Then
                            Return
                        End If
                        If editor.boardPreferences Is Nothing Then
                            Return
                        End If

                        Dim oBoard As Board = editor.boardPreferences
                        If varIn Is Nothing Then
                            If commandName.IndexOf("_1") > -1 Then 'Asked for the list
                                varOut = {"All", "Root + Src", "Root", "INO Code Only"}
                            Else
                                Dim sSetting As String = AddInApp.GetProjectStringProperty("vm.preproc.lib-search.lib-in-sketch", prj)
                                If String.IsNullOrEmpty(sSetting) Then
                                    varOut = "All"
                                Else
                                    Select Case sSetting
                                        Case "all" : varOut = "All"
                                        Case "root" : varOut = "Root"
                                        Case "root-and-src" : varOut = "Root + Src"
                                        Case "ino-code-only" : varOut = "INO Code Only"
                                        Case Else : varOut = "All"
                                    End Select
                                End If
                            End If
                        End If

                        If Not varIn Is Nothing And varOut Is Nothing Then 'Selected an item
                            If varIn = "All" Then
                                AddInApp.SetProjectStringProperty("vm.preproc.lib-search.lib-in-sketch", prj, "all")
                                ShowDeepSearchPropertyMetaDatamessages(varIn, oBoard, "all.vm.preproc.lib-search.lib-in-sketch")
                            ElseIf varIn = "Root" Then
                                AddInApp.SetProjectStringProperty("vm.preproc.lib-search.lib-in-sketch", prj, "root")
                                ShowDeepSearchPropertyMetaDatamessages(varIn, oBoard, "root.vm.preproc.lib-search.lib-in-sketch")
                            ElseIf varIn = "Root + Src" Then
                                AddInApp.SetProjectStringProperty("vm.preproc.lib-search.lib-in-sketch", prj, "root-and-src")
                                ShowDeepSearchPropertyMetaDatamessages(varIn, oBoard, "root-and-src.vm.preproc.lib-search.lib-in-sketch")
                            ElseIf varIn = "INO Code Only" Then
                                AddInApp.SetProjectStringProperty("vm.preproc.lib-search.lib-in-sketch", prj, "ino-code-only")
                                ShowDeepSearchPropertyMetaDatamessages(varIn, oBoard, "ino-code-only.vm.preproc.lib-search.lib-in-sketch")
                            End If
                        End If
                        handled = True
                        Return

                    End If
                    'Any other commands, just do it !!!!

                    AddInApp.traceMessage("Helper.ExecCommand: " & commandName)

                    ' A result of -1 sets handled back to False, so the host treats the command as
                    ' not taken.
                    If AddInApp.ExecCmd(commandName) = -1 Then
                        handled = False
                    Else
                        handled = True
                    End If
                    Return
                End If
            End If


        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Per instance, so the automatic debugging note prints once per Helper.
    ''' </summary>
    Private hasWarnedUserAboutAutomaticDebugging As Boolean

    ''' <summary>
    ''' Both wrappers only choose the heading word shown in the tutorial output.
    ''' </summary>
    Friend Shared Sub ShowDeepSearchPropertyMetaDatamessages(ByVal varIn As Object, ByVal oBoard As TorneZaAPI.Board, ByVal sRealValue As String)
        ShowPropertyMetaDatamessagesBase(varIn, oBoard, sRealValue, "Deep Search")
    End Sub

    Friend Shared Sub ShowDebugPropertyMetaDatamessages(ByVal varIn As Object, ByVal oBoard As TorneZaAPI.Board, ByVal sRealValue As String)
        ShowPropertyMetaDatamessagesBase(varIn, oBoard, sRealValue, "Debugger")
    End Sub

    ''' <summary>
    ''' A value equal to this one prints nothing.
    ''' </summary>
    Private Shared ShowPropertyMetaDatamessagesLastValue As String = ""
    ''' <summary>
    ''' Prints board metadata stored under "meta_&lt;value&gt;.*" to the build output, only in
    ''' debug tutorial mode.
    ''' </summary>
    Friend Shared Sub ShowPropertyMetaDatamessagesBase(ByVal varIn As Object, ByVal oBoard As TorneZaAPI.Board, ByVal sRealValue As String, ByVal MetaMessageType As String)

        Try

            ' Nothing prints unless debug tutorial mode is on. A Nothing AddInApp throws into the
            ' Catch, and nothing prints then either.
            If Not AddInApp.AppSettings.MicroDebugTutorialMode Then
                Return
            End If

            If ShowPropertyMetaDatamessagesLastValue = sRealValue Then
                Return
            End If

            Dim hasdata As Boolean = False
            ' The heading and separators appear only when a sentence or paragraph exists; the
            ' other lines print even without them.
            If Not String.IsNullOrEmpty(oBoard.GetOrIde("meta_" & sRealValue & ".sentence")) Or Not String.IsNullOrEmpty(oBoard.GetOrIde("meta_" & sRealValue & ".paragraph")) Then
                hasdata = True
            End If


            If hasdata Then
                AddInApp.builderMessage("")
                AddInApp.builderMessage("Tutorial Mode: " + MetaMessageType + " '" + varIn + "'    tip: ctrl+click links")
            End If

            ' Keys take the form "meta_<value>.<suffix>". For value
            ' "all.vm.preproc.lib-search.lib-in-lib", the sentence key is
            ' "meta_all.vm.preproc.lib-search.lib-in-lib.sentence".
            If Not String.IsNullOrEmpty(oBoard.GetOrIde("meta_" & sRealValue & ".sentence")) Then

                ' A literal "\n" in these values becomes a line break followed by a two-space
                ' indent.
                AddInApp.builderMessage("  " & oBoard.GetOrIde("meta_" & sRealValue & ".sentence").Replace("\n", vbCrLf + "  "))
            End If
            If Not String.IsNullOrEmpty(oBoard.GetOrIde("meta_" & sRealValue & ".paragraph")) Then

                AddInApp.builderMessage("  " & oBoard.GetOrIde("meta_" & sRealValue & ".paragraph").Replace("\n", vbCrLf + "  "))
            End If

            If hasdata Then
                AddInApp.builderMessage("  ------------------------------------")
            End If

            If Not String.IsNullOrEmpty(oBoard.GetOrIde("meta_" & sRealValue & ".comment")) Then
                AddInApp.builderMessage("  " & oBoard.GetOrIde("meta_" & sRealValue & ".comment").Replace("\n", vbCrLf + "  "))
            End If
            If Not String.IsNullOrEmpty(oBoard.GetOrIde("meta_" & sRealValue & ".image.connect")) Then

                Dim sval As String = oBoard.GetOrIde("meta_" & sRealValue & ".image.connect")
                ' The "{build.mcu}" placeholder is replaced with the board's build.mcu in
                ' upper case.
                If sval.Contains("{build.mcu}") Then
                    sval = sval.Replace("{build.mcu}", oBoard.GetMergeAndToString("build.mcu").ToUpper)
                End If


                AddInApp.builderMessage("  " & "Connection: " & sval)

            End If
            If Not String.IsNullOrEmpty(oBoard.GetOrIde("meta_" & sRealValue & ".image.operation")) Then
                AddInApp.builderMessage("  " & "Operation: " & oBoard.GetOrIde("meta_" & sRealValue & ".image.operation"))
            End If
            If Not String.IsNullOrEmpty(oBoard.GetOrIde("meta_" & sRealValue & ".image.demo")) Then

                AddInApp.builderMessage("  " & "Demo: " & oBoard.GetOrIde("meta_" & sRealValue & ".image.demo"))
            End If

            ' Reference URLs are printed as read, and the heading's tip refers to opening them.
            If Not String.IsNullOrEmpty(oBoard.GetOrIde("meta_" & sRealValue & ".reference.usage.url")) Then

                AddInApp.builderMessage("  " & "Usage Reference: " & (oBoard.GetOrIde("meta_" & sRealValue & ".reference.usage.url")))
            End If
            If Not String.IsNullOrEmpty(oBoard.GetOrIde("meta_" & sRealValue & ".reference.setup.url")) Then

                AddInApp.builderMessage("  " & "Setup Reference: " & (oBoard.GetOrIde("meta_" & sRealValue & ".reference.setup.url")))
            End If

            If hasdata Then
                AddInApp.builderMessage("  -----------------------------------")
                AddInApp.builderMessage("")
            End If

        Catch ex As Exception
        End Try

    End Sub


#End Region
End Class
