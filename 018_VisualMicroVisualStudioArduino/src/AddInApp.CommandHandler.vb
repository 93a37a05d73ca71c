' Handles the add-in's menu and toolbar commands by mapping each command name to a tag and
' switching on it. Fixed tags open help pages, create or open sketches and code files, flip
' settings in AppSettings, burn bootloaders, compile, upload or start debug tools. Tags with a
' known prefix such as Board_ or SerialPort_ go to selection handlers that get the whole tag.
' Outside the open-sketch check, AppSettings, the SketchEditor, the selected programmer and port,
' and the two toolbar fields are the state the cases share. Any exception from a case is caught
' once at the end and written to the builder output.
#Region "Imports"

Imports System.Diagnostics
Imports System.IO
Imports System.Collections.Generic
Imports System.Windows.Forms.Application
Imports System.Runtime.InteropServices.Marshal

Imports System.Windows.Forms
Imports System.Xml.Serialization
Imports Atmel.Studio.Services
Imports Atmel.Studio.Toolchains.AvrGcc
Imports Atmel.Studio.Toolchains.Shared
Imports Atmel.Studio.Services.Interfaces
Imports Atmel.Studio.Toolchain.Interfaces
Imports Visual.Micro.RSAKey.Helper

Imports Visual.Micro.Frameworks.ArduinoProcessing.ArduinoProcessing
Imports Visual.Micro.Visual.Studio.Vsix.Core.VsixVsExtension
Imports Visual.Micro.TorneZaAPI
Imports Visual.Micro.TorneZaAPI.SketchUtils
Imports Visual.Micro.TorneZaAPI.SketchBase
Imports Visual.Micro.vTaskDialog.Forms
Imports System.CodeDom.Compiler

Imports Microsoft.VisualStudio
Imports Microsoft.VisualStudio.Shell.Interop

Imports EnvDTE
Imports EnvDTE80
Imports Microsoft.VisualStudio.CommandBars
Imports stdole
Imports Microsoft.VisualStudio.Shell
Imports System.ComponentModel.Design
Imports Microsoft.VisualStudio.TextManager.Interop
Imports Atmel.Studio.Toolchains.AvrGcc.ElfUtility
Imports Visual.Micro.TorneZaAPI.debug
Imports Visual.Micro.ProgramConfiguration
Imports System.Collections
Imports Visual.Micro.AS6
Imports System.CodeDom


#End Region


Partial Public Class AddInApp : Inherits IdeMessageConsumer : Implements System.Windows.Forms.IWin32Window

#Region "Vars"


    ''' <summary>
    ''' Used as the caption of the VDialog boxes shown by the commands below.
    ''' </summary>
    Friend Const TORVEZA_AppShortTitle As String = "Visual Micro"

#End Region


#Region "picker"


#End Region

#Region "toolbars"

    ''' <summary>
    ''' Shown or hidden by the auto-hide serial bar toggle in ExecCmd.
    ''' </summary>
    Friend TorveZaToolBarPorts As Microsoft.VisualStudio.CommandBars.CommandBar
    ''' <summary>
    ''' Shown or hidden by the auto-hide boards bar toggle in ExecCmd.
    ''' </summary>
    Friend TorveZaToolBarBoards As Microsoft.VisualStudio.CommandBars.CommandBar

#End Region

#Region "Needs Rebuild"


#End Region



#Region "Command Handler"

    ''' <summary>
    ''' Runs one command by name. The Select works on the tag from AddInShared.TagOfCmdName, not on
    ''' the raw name, so several menu entries that share a tag run the same code. Cases end early
    ''' with Exit Select when input is cancelled or a precondition fails.
    ''' </summary>
    Public Function ExecCmd(ByVal commandName As String) As Integer

        Dim Handled As Integer
        Dim tag As String = ""
        tag = AddInShared.TagOfCmdName(commandName)

        ' This outer Try stops any case from throwing back to the caller. Errors are reported in
        ' the Catch at the end of the method.
        Try
            Select Case tag
                Case "ToolsVisualMicroHelp", "ToolsVisualMicroHome", "VisualMicroHelp", "VisualMicroHome" 'Help/InternetHelp/Contents
                    Dim address As String = "http://www.visualmicro.com/"
                    ' Only the help tags end with this suffix, so they add the user-guide path and
                    ' ide query. The home tags open the bare base address.
                    If tag.EndsWith("VisualMicroHelp") Then
                        address = address & "page/User-Guide.aspx?doc=index"
                        address = address & "&ide=vs"
                    End If

                    Dim Proc As New System.Diagnostics.Process()

                    ' With shell execute the address goes to the system's default handler for it,
                    ' not to a program path.
                    Proc.StartInfo.UseShellExecute = True
                    Proc.StartInfo.FileName = address
                    Proc.Start()

                Case "SolutionOpenArduinoSketch", "FileAddExistingArduinoSketch"
                    Try
                        ' Without an application the dialog warns and the command ends, as the
                        ' picker needs one. Any exception from the check is ignored.
                        If SketchBase.CurrentMCUApplication Is Nothing Then
                            VDialog.Show("This feature requires an ide application to be selected", TORVEZA_AppShortTitle)
                            Exit Select
                        End If
                    Catch ex As Exception
                    End Try
                    Dim fiSketch As FileInfo = SketchUtils.OpenSketchFilePicker(SketchBase.CurrentMCUApplication)

                    ' The picker returns Nothing when the user cancels, and the command then does
                    ' nothing.
                    If fiSketch Is Nothing Then Exit Select

                    OpenOrCreateSketch(fiSketch.FullName)

                ' This tag is matched so that it does not reach the prefix checks in Case Else,
                ' but it performs no action.
                Case "SolutionAddExistingArduinoSketch"

                Case "StandardNewArduinoSketch", "SolutionNewArduinoSketch", "FileAddNewArduinoSketch"

                    ' New sketches always go under the sketchbook folder, so an empty sketchbook
                    ' path stops the command before any prompt.
                    If SketchBase.CurrentMCUApplication.getSketchbookPath = "" Then
                        VDialog.Show("Please configure the location of arduino your sketchbook folder by running the arduino.exe once", TORVEZA_AppShortTitle)
                        Exit Select
                    End If

                    Dim sketchname As String = InputBox("Enter a name for the new Arduino project", "Create a new arduino sketch project?")

                    ' InputBox returns an empty string on cancel, so cancelling and entering
                    ' nothing both end the command.
                    If sketchname Is Nothing Or sketchname = "" Then Exit Select

                    Me.UIYield()

                    If Not SketchBase.IsValidSketchFilename(sketchname) Then
                        VDialog.Show("The sketch name must be less than 64 characters, must not start with a number and must not contain any spaces", TORVEZA_AppShortTitle)
                        Exit Select
                    End If

                    ' The sketch folder has the same name as the sketch. For example, name "Blink"
                    ' gives "<sketchbook>\Blink".
                    Dim diSketch As DirectoryInfo = New DirectoryInfo(SketchBase.CurrentMCUApplication.getSketchbookPath & "\" & sketchname)

                    ' An existing folder is never overwritten. With OK, the sketch is looked up as
                    ' Blink\Blink.pde and then Blink\Blink.ino, and it is opened only if one of
                    ' them exists. Either way the command then ends.
                    If diSketch.Exists Then
                        If MsgBox("A folder with this name already exists. Would you like to open the sketch if it exists?", MsgBoxStyle.OkCancel) = MsgBoxResult.Ok Then
                            Dim fiSketch As FileInfo = New FileInfo(diSketch.FullName & "\" & diSketch.Name & ".pde")
                            If Not fiSketch.Exists Then
                                fiSketch = New FileInfo(diSketch.FullName & "\" & diSketch.Name & ".ino")
                            End If
                            If fiSketch.Exists Then
                                OpenOrCreateSketch(fiSketch.FullName)
                            End If
                        End If
                        Exit Select
                    End If

                    Try
                        diSketch.Create()
                        ' The code file uses the default sketch extension. A .pde file of the same
                        ' name takes its place if that one is missing and the .pde exists.
                        Dim fiSketch As FileInfo = New FileInfo(diSketch.FullName & "\" & sketchname & SketchBase.DefaultSketchCodeExtension)

                        If Not fiSketch.Exists Then
                            Dim fiSketchPde As FileInfo = New FileInfo(diSketch.FullName & "\" & sketchname & ".pde")
                            If (fiSketchPde.Exists) Then fiSketch = fiSketchPde
                        End If

                        ' The two-function template is written only when no code file exists. The
                        ' project is also created only in that branch, right after the file has
                        ' been flushed and closed.
                        If Not fiSketch.Exists Then
                            Dim sw As System.IO.StreamWriter = New System.IO.StreamWriter(fiSketch.FullName)

                            sw.WriteLine("void setup()")
                            sw.WriteLine("{")
                            sw.WriteLine("")
                            sw.WriteLine("  /* add setup code here */")
                            sw.WriteLine("")
                            sw.WriteLine("}")
                            sw.WriteLine("")
                            sw.WriteLine("void loop()")
                            sw.WriteLine("{")
                            sw.WriteLine("")
                            sw.WriteLine("  /* add main program code here */")
                            sw.WriteLine("")
                            sw.WriteLine("}")

                            sw.Flush()
                            sw.Close()

                            ' A False result ends the command. No further steps would run here in
                            ' any case.
                            If Not CreateNewSketchProject(sketchname, fiSketch) Then
                                Exit Select
                            End If
                        End If
                    Catch ex As Exception
                        VDialog.Show("Unable to create new sketch" & vbCrLf & vbCrLf & ex.Message)
                    End Try


                Case "ProjectNewPDE", "StandardAddItemArduinoCode", "ProjectMenuAddItemArduinoCode"

                    Dim codefilename As String = InputBox("Enter a name for the new Arduino .ino file", "Create a new Arduino .ino file")

                    If codefilename = "" Then Exit Select

                    ' Everything from the first dot on is cut off before the default extension is
                    ' added. For example, "Motor.ino" becomes "Motor", and "a.b.c" becomes "a".
                    If codefilename.IndexOf(".") > -1 Then codefilename = codefilename.Substring(0, codefilename.IndexOf("."))

                    Me.UIYield()

                    CreateNewProjectCodeFiles(codefilename, SketchBase.DefaultSketchCodeExtension, False)

                Case "ProjectNewCppandH", "StandardAddItemArduinoCppCode", "ProjectMenuAddItemArduinoCppCode", "StandardAddItemArduinoCppClass", "ProjectAddItemArduinoCppClass"

                    ' Unlike the .ino case, any extension the user types is kept, and the
                    ' ".cpp;.h" list asks for a source file and a header with that name.
                    Dim codefilename As String = InputBox("Enter a name for the new Arduino .cpp file", "Create new Arduino .cpp file and header")

                    If codefilename = "" Then Exit Select

                    Me.UIYield()

                    Dim isclass As Boolean = False

                    ' Only the two class tags set isclass. The other tags in this case create
                    ' plain .cpp/.h files.
                    If tag = "StandardAddItemArduinoCppClass" Or tag = "ProjectAddItemArduinoCppClass" Then isclass = True


                    ' The extensions are passed as one string split by a semicolon.
                    CreateNewProjectCodeFiles(codefilename, ".cpp;.h", isclass)


                Case "ProjectNewCandH", "StandardAddItemArduinoCCode", "ProjectMenuAddItemArduinoCCode"

                    Dim codefilename As String = InputBox("Enter a name for the new .c file", "Create new Arduino .c file and header")

                    If codefilename = "" Then Exit Select

                    Me.UIYield()

                    ' Same as the .cpp case but with a .c source file, and never as a class.
                    CreateNewProjectCodeFiles(codefilename, ".c;.h", False)

                Case "ToolsDefaultDebugBreakPause" 'AlwaysPauseOnBreakpoint

                    ' Each toggle below flips one AppSettings flag and writes the new state to the
                    ' builder output. Here a False value means trace-only mode, so the message
                    ' wording is inverted against the flag.
                    If Me.AppSettings.MicroDebugDefaultBreakPause Then
                        Me.AppSettings.MicroDebugDefaultBreakPause = False
                        builderMessage("Trace only mode is On. The debugger will never break, regardless of breakpoint settings. This setting will take effect after the next debug compile and upload")
                    Else
                        Me.AppSettings.MicroDebugDefaultBreakPause = True
                        builderMessage("Trace only mode is Off. The debugger will break if required by a breakpoint(s). This setting will take effect after the next debug compile and upload")
                    End If


                Case "ToolsCompilerWarnings" 'ShowAllCompilerWarnings
                    If Me.AppSettings.CompilerVerboseWarnings Then
                        Me.AppSettings.CompilerVerboseWarnings = False
                        builderMessage("Compiler warnings are Off")
                    Else
                        Me.AppSettings.CompilerVerboseWarnings = True
                        builderMessage("Verbose warnings are On")
                    End If

                Case "ToolsVerboseMessages" 'VerboseOutput
                    If Me.AppSettings.CompilerVerbose Then
                        Me.AppSettings.CompilerVerbose = False
                        builderMessage("Verbose messages are Off")
                    Else
                        Me.AppSettings.CompilerVerbose = True
                        builderMessage("Verbose message are On")
                    End If


                Case "ToolsTutorialMode"
                    If Me.AppSettings.MicroTutorialMode Then
                        Me.AppSettings.MicroTutorialMode = False
                        builderMessage("Tutorial mode is Off.")
                    Else
                        Me.AppSettings.MicroTutorialMode = True
                        builderMessage("Tutorial mode is On. An example debugger breakpoint will be created if breakpoints do not exist. More help messages and options for learners will be available.")
                    End If


                Case "ToolsAlwaysUseDebugger" 'AlwaysUseDebugger
                    If Me.AppSettings.DebuggerAutoEnable Then
                        Me.AppSettings.DebuggerAutoEnable = False
                        builderMessage("The usb debugger must be manually enabled per configuration. Set (Micro Debug)=Full in the project properties. See http://www.visualmicro.com/page/User-Guide.aspx?doc=Project-Properties-Reference.html)")
                    Else
                        Me.AppSettings.DebuggerAutoEnable = True
                        builderMessage("The usb debugger will automatically be enabled when you click 'Debug>Start Debugging' or 'F5'")
                    End If


                Case "ToolsReloadCurrentCore"
                    Me.ReloadMcuApiCore()

                Case "ToolsConfigurationManager"
                    ' The config flag and the properties event are set only when the dialog
                    ' reports a change. Closing it with no change does nothing.
                    Dim addinDialogs As AddinDialogs = New AddinDialogs
                    addinDialogs.ConfigurePluginDialog()

                    If addinDialogs.AppConfigHasChanged Then
                        McuAppConfigChanged = True
                        OnAddInPropertiesChanged(New AddInToolsOptions)
                    Else
                        Exit Select
                    End If

                Case "ToolsAutHideBoardsBarUI"
                    ' Turning auto-hide off always shows the bar. Turning it on shows the bar only
                    ' while the active project is a sketch project.
                    If Me.AppSettings.AutoHideBoardsBar Then
                        Me.AppSettings.AutoHideBoardsBar = False
                        TorveZaToolBarBoards.Visible = True
                    Else
                        Me.AppSettings.AutoHideBoardsBar = True
                        TorveZaToolBarBoards.Visible = IsSketchProject(ActiveProject)
                    End If

                Case "ToolsAutHideSerialBarUI"
                    If Me.AppSettings.AutoHideSerialBar Then
                        Me.AppSettings.AutoHideSerialBar = False
                        TorveZaToolBarPorts.Visible = True
                    Else
                        Me.AppSettings.AutoHideSerialBar = True
                        TorveZaToolBarPorts.Visible = IsSketchProject(ActiveProject)
                    End If

                Case "ToolsResetUI"

                    ' Yes goes on to the reset. No ends the command, and so does an empty ide
                    ' start path.
                    Dim userReply As DialogResult = VDialog.Show(SketchBase.ParentWin32window, "Update or repair Visual Micro menu and tool bar commands." & vbCrLf & vbCrLf & "All unsaved changes will be saved then the ide will re-start." & vbCrLf & vbCrLf & "Continue?" & vbCrLf & vbCrLf & vbCrLf & vbCrLf & "Advanced user note" & vbCrLf & vbCrLf & "If you have customized the ide with your own bespoke commands based on " & vbCrLf & "Visual Micro commands then please save your settings in 'Tools>Options'" & vbCrLf & "before running this tool.", "Repair/Reset the Visual Micro User Interface?", MessageBoxButtons.YesNo)

                    If userReply = System.Windows.Forms.DialogResult.No Then Exit Select
                    If Helper.VSStartUpPath = "" Then Exit Select

                    Dim atmelstudio As String = "atmelstudio.exe"

                    ' The manager executable is expected in the same folder as the assembly at
                    ' AppSettings.AssemblyLocation.
                    Dim AppConfigFI As New FileInfo(Me.AppSettings.AssemblyLocation)

                    Dim managerPath As String = AppConfigFI.DirectoryName & "\MicroManager.exe"

                    Dim p As New System.Diagnostics.Process()
                    ' Start path, version, name and full name are each passed in double quotes, so
                    ' values with spaces stay single arguments.
                    p.StartInfo.Arguments = "/ide_startpath """ & Helper.VSStartUpPath & """ /ide_ver """ & AppObject.Version & """ /ide_name """ & AppObject.Name & """ /ide_fullname """ & AppObject.FullName & """"
                    p.StartInfo.UseShellExecute = True
                    p.StartInfo.FileName = managerPath
                    p.Start()

                    ' The manager is started first, and then all files are saved and the ide
                    ' quits, so the manager can restart it.
                    App.ExecuteCommand("File.SaveAll", "")
                    AppObject.Quit()

                Case "ToolsBUYUpgrade"

                    AddinDialogs.UnlicensedDebuggerDialog(False)

                Case "PlatformExplorer", "ToolsPlatformExplorer"

                    ShowPlatformExplorerWindow()


                Case "ToolsActiveDebugState"

                    Try
                        ' In design mode the debug state is toggled, but only when a debug
                        ' listener exists. During a debug session this command resets the debugger
                        ' instead. All errors in this case are ignored.
                        If AppObject.Debugger.CurrentMode = dbgDebugMode.dbgDesignMode Then
                            Try
                                If Me.ActiveDebugListener IsNot Nothing Then Me.DoChangeDebugState()
                            Catch ex As Exception
                            End Try
                        Else
                            AppObject.ExecuteCommand("Debug.Reset", "")
                        End If
                    Catch ex As Exception
                    End Try

                Case "SerialMonitor", "ToolsSerialMonitor", "ToolsSerialMonitor2"
                    Me.ShowSerialToolWindow("", "")

                Case "ToolsBurnBootloader"
                    ' A burn needs a chosen programmer, so an empty name stops the command before
                    ' the output pane is cleared.
                    If Me.SelectedProgrammerName = "" Then
                        VDialog.Show("Please select a hardware programmer from the programmers list and then try again.", "Hardware programmer required")
                        Exit Select
                    End If

                    Me.CompilerWindowPaneReset()

                    ' The selected port is copied to the editor before the burn so the burn uses
                    ' the current choice.
                    Me.SketchEditor.SerialUploadPortName = Me.SelectedPort
                    ' The current ProgrammerUploadUsing value is saved here and forced to True
                    ' for the burn. It is set back to False only if it was False before, also
                    ' when BurnBootLoader throws.
                    Dim tempProgramOverride As Boolean = AppSettings.ProgrammerUploadUsing

                    If Not tempProgramOverride Then
                        AppSettings.ProgrammerUploadUsing = True ' need this to force the menu text
                    End If

                    Try
                        Me.SketchEditor.BurnBootLoader(Me.SelectedProgrammerName, AppSettings.CompilerVerbose)
                    Finally
                        If Not tempProgramOverride Then AppSettings.ProgrammerUploadUsing = False ' reset to orignal value
                    End Try

                Case "SketchCompileUpload", "SelectedProjectUpload"

                    ' Both build commands act on the startup project, or the active project when
                    ' there is no startup project.
                    CompileAndUpload(StartupOrActiveProject, False, False)

                Case "SketchCompile"

                    Compile(StartupOrActiveProject, False)

                Case "SketchOpenProject"

                Case "ToolsInstallFromZip", "ToolsInstallLibraryFromZip"
                    ' The license is checked again after the dialog, so the command goes on only
                    ' if the dialog left the tool enabled.
                    If Not Me.DebugToolEnabled Then
                        AddinDialogs.UnlicensedDebuggerDialog(False)
                        If Not Me.DebugToolEnabled Then Exit Select
                    End If

                    If SketchBase.CurrentMCUApplication Is Nothing Then Exit Select

                    SketchBase.CurrentMCUApplication.ExtractLibraryFromZip()

                Case "LibsMenuRefresh"

                    ' Gives the same reload as the ToolsReloadCurrentCore command.
                    ReloadMcuApiCore()

                Case "SketchLaunchDebugTool"

                    Try
                        If Not Me.DebugToolEnabled Then
                            AddinDialogs.UnlicensedDebuggerDialog(False)
                            If Not Me.DebugToolEnabled Then Exit Select
                        End If

                        Dim sketchProject As EnvDTE.Project = StartupOrActiveProject

                        ' Only sketch projects can use the debug tool. Other projects end the
                        ' command without a message.
                        If Not IsSketchProject(StartupOrActiveProject) Then
                            Exit Select
                        End If

                        ' If the editor has no sketch loaded, the project's sketch is loaded
                        ' first, with the project's board set on the editor beforehand. An empty
                        ' sketch name ends the command.
                        If SketchEditor.SketchFullName = "" Then
                            Dim fullName As String = GetSketchFullName(sketchProject)
                            If fullName = "" Then
                                Exit Select
                            End If
                            SketchEditor.SelectedBoard = Me.SelectedBoard(sketchProject)
                            Dim builder As Global.Visual.Micro.TorneZaAPI.SketchBuilder = Me.SketchEditor.LoadSketch(fullName)
                        End If

                        Dim settings As ProgramSettings = Nothing

                        Try
                            ' The settings are read from the sketch's "Upload" data. A missing
                            ' debug.tool board property only gives a warning, and the launch still
                            ' runs.
                            settings = New ProgramSettings(Me.SketchEditor.SketchFullName, "Upload")

                            If settings.GetBoardProperty("debug.tool") = "" Then
                                VDialog.Show("A debug tool has not been assigned to this board or platform. You could try switching on the usb debugger if the current platform is supported.", TORVEZA_AppShortTitle)
                            End If

                        Catch ex As Exception

                            ' If the upload data can't be read, Yes goes on with settings still
                            ' Nothing. That Nothing is what LaunchDebuggerForLastBuild then gets.
                            If MsgBox("Unable to find information about the last upload. Would you like to attempt to upload the last build instead?", MsgBoxStyle.YesNo) = MsgBoxResult.No Then Exit Select

                        End Try

                        Me.LaunchDebuggerForLastBuild(settings)

                    Catch ex As Exception
                        builderMessage("Error starting hardware debug tool " & ex.Message)
                    End Try

                Case "SketchUploadLastBuild"

                    Me.UploadLastBuild()

                Case "SketchUploadWwwFiles"
                    ' The nag dialog is always shown before the upload of the www files.
                    ShowTryBuyNag()
                    UploadWwwFiles()

                Case "ExecCmdShowAllToggle", "StandardAddItemShowAllFiles"

                    ExecCmdShowAllToggle()

                Case "StandardAddItemImportAllFiles"
                    ExecCmdImportAllToggle()

                Case "ToolsSetUploadUsingProgrammer"
                    ResetLastStatusBarMessage()
                    ' Turning the override off needs nothing. Turning it on needs a selected
                    ' programmer, and it also highlights a status bar hint on how to go back to
                    ' normal upload.
                    If Me.AppSettings.ProgrammerUploadUsing Then
                        Me.AppSettings.ProgrammerUploadUsing = False
                    Else
                        If Me.SelectedProgrammerName = "" Then
                            VDialog.Show("You need to select a hardware programmer before you can override Arduino uploads using a programmer." & vbCrLf & vbCrLf & "Tip: Standard Arduino upload uses a Usb cable or Network. This does not involve the use of a programmer.", "This option requires a hardware programmer")
                        Else
                            App.StatusBar.Text = "Untick this menu item for normal usb upload."
                            App.StatusBar.Highlight(True)
                            Me.AppSettings.ProgrammerUploadUsing = True
                        End If
                    End If

                ' Tags that carry a selection start with a fixed prefix and are passed on whole,
                ' prefix included. A prefix counts only at position 0, and no prefix here is the
                ' start of another, so the order of checks does not change which handler runs.
                ' Tags with no known prefix do nothing.
                Case Else

                    ' dynamic command names

                    If tag.IndexOf("LibFolder_") = 0 Then

                        Me.ExecCmdAddCustomLib(tag, True)

                    ElseIf tag.IndexOf("LibFolderUser_") = 0 Then

                        Me.ExecCmdAddCustomLibUser(tag, True)

                    ElseIf tag.IndexOf("LibFolderParent_") = 0 Then

                        Me.ExecCmdAddCustomLibParent(tag, True)

                    ElseIf tag.IndexOf("Board_") = 0 Then
                        Me.ResetLastStatusBarMessage()
                        ' Board selection resets the last status bar message first, as do the
                        ' serial port and programmer cases. The other-serial-port case does not.
                        Me.ExecCmdBoardSelected(tag, False, "")


                    ElseIf tag.IndexOf("SerialPort_") = 0 Then
                        Me.ResetLastStatusBarMessage()
                        Me.ExecCmdSerialPortSelected(tag)

                    ElseIf tag.IndexOf("OtherSerialPort_") = 0 Then
                        Me.ExecCmdOtherSerialPortSelected(tag)


                    ElseIf tag.IndexOf("ToolsProgrammer_") = 0 Then

                        Me.ResetLastStatusBarMessage()
                        Me.ExecCmdProgrammerSelected(tag)

                    End If

            End Select

        Catch ex As Exception
            ' The short message and the full exception text, with its stack trace, both go to the
            ' builder output. Any failure while reporting is ignored so nothing escapes ExecCmd.
            Try
                Me.builderMessage("Error during processing of the command. Please review or post the stack trace in the www.visualmicro.com forum" & ex.Message & " (" & commandName & ")")
                Me.builderMessage(ex.ToString)
            Catch
            End Try
        End Try

        Return Handled

    End Function

    ''' <summary>
    ''' Writes each property of a late-bound object to the trace output. There are three tries per
    ''' property: the value, the value of its Object, and the type of its Object. Each has its own
    ''' Try, so a failure in one doesn't skip the others or later properties.
    ''' </summary>
    Private Sub TraceProperties(ByVal o As Object)
        For Each prop As EnvDTE.Property In o.Properties
            Try
                Me.traceMessage("Property: " & prop.Name & " = " & prop.Value.ToString)
            Catch ex As Exception

            End Try
            Try
                Me.traceMessage("Property: " & prop.Name & " = " & prop.Object.Value.ToString)
            Catch ex As Exception

            End Try
            Try
                Me.traceMessage("Property: " & prop.Name & " = " & prop.Object.GetType.ToString)
            Catch ex As Exception

            End Try
        Next
    End Sub

#End Region

End Class
