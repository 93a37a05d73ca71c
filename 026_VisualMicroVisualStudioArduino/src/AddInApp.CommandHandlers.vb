' Routes the add-in's toolbar and menu commands to sketch, project, build, upload, debugger and
' settings actions, choosing each by a tag derived from the command name. Many branches only flip
' a boolean in AppSettings and report the new state through builderMessage. Others prompt for
' input, create files, start processes or call helpers elsewhere in the partial class. Tags with
' no fixed case are matched by prefix for generated library, board, serial port and programmer
' commands, and every exception is written to the build output instead of reaching the IDE. A
' second routine relays debugger text to an output pane on the UI thread and suppresses repeats of
' the tutorial breakpoint text.
Imports Visual.Micro.Visual.Studio.Arduino.Shared
Imports EnvDTE
Imports EnvDTE80
Imports processing.app
Imports System.IO
Imports Microsoft.VisualStudio.CommandBars
Imports Microsoft.VisualStudio.VCProjectEngine
Imports System.Windows.Forms

Imports processing.app.debug
Imports processing.app.forms
Imports Visual.Micro.ProgramConfiguration

Partial Public Class AddInApp
    Inherits IdeMessageConsumer
    Implements IWin32Window

    ''' <summary>
    ''' Used as the caption of the add-in's message boxes, so prompts from different handlers share
    ''' one title.
    ''' </summary>
    Friend Const TORVEZA_AppShortTitle As String = "Visual Micro"

#Region "Command Handlers"

    ' Gets called when a menu item or toolstrip item is pressed in the Visual Micro toolbar
    Public Function ExecCmd(ByVal commandName As String) As Integer

        ' Every path returns 0, whether through Return 0, Exit Function or falling out of the
        ' Select, because the Integer result is never set to anything else.
        Dim tag = ""
        ' All Case labels compare against this tag and not against the raw command name, so a new
        ' command must be matched by the tag that TagOfCmdName gives for it.
        tag = AddInShared.TagOfCmdName(commandName)

        Try
            Select Case tag
                Case "ToolsVisualMicroHelp", "ToolsVisualMicroHome", "VisualMicroHelp", "VisualMicroHome"
                    Dim path = "http://www.visualmicro.com/"
                    ' EndsWith matches both the Tools-prefixed and the plain help tag, so both
                    ' help commands get the user-guide page, while both home commands keep the
                    ' base address.
                    If tag.EndsWith("VisualMicroHelp") Then
                        path = path & "page/User-Guide.aspx?doc=index"
                        path += "&ide=vs"
                    End If
                    Dim proc As New System.Diagnostics.Process
                    ' UseShellExecute makes the shell open the address in the default browser
                    ' instead of trying to run it as an executable.
                    proc.StartInfo.UseShellExecute = True
                    proc.StartInfo.FileName = path
                    proc.Start()

                Case "SolutionOpenArduinoSketch", "FileAddExistingArduinoSketch"
                    Try
                        ' The Try swallows any exception raised while reading
                        ' CurrentMCUApplication, and execution then goes on to the file picker
                        ' below.
                        If SketchBase.CurrentMCUApplication Is Nothing Then
                            MsgBox("This feature requires an ide application to be selected", MsgBoxStyle.OkOnly, TORVEZA_AppShortTitle)
                            Exit Function
                        End If
                    Catch ex As Exception
                    End Try
                    ' The picker gives Nothing when the user cancels, so only a chosen file
                    ' reaches OpenOrCreateSketch.
                    Dim f = SketchUtils.OpenSketchFilePicker(SketchBase.CurrentMCUApplication)
                    If f IsNot Nothing Then
                        OpenOrCreateSketch(f.FullName)
                    End If

                Case "SolutionAddExistingArduinoSketch"
                    ' This tag is recognised but does nothing, which keeps it out of the prefix
                    ' matching in Case Else.
                    Return 0

                Case "StandardNewArduinoSketch", "SolutionNewArduinoSketch", "FileAddNewArduinoSketch"
                    ' A new sketch is created inside the sketchbook folder, so an empty sketchbook
                    ' path leaves nowhere to put it.
                    If SketchBase.CurrentMCUApplication.getSketchbookPath = "" Then
                        MsgBox("Please configure the location of arduino your sketch folders by running the arduino.exe once")
                        Exit Function
                    End If
                    Dim f = InputBox("Enter a name for the new sketch", "Create a new arduino sketch project?")
                    ' InputBox returns an empty string on Cancel, so both a cancel and a blank
                    ' entry end the command here.
                    If f Is Nothing Or f = "" Then
                        Return 0
                    End If
                    UIYield()
                    'perhaps folder is needed to create new item type project
                    If Not SketchBase.IsValidSketchFilename(f) Then
                        MsgBox("The sketch name must be less than 64 characters, must not start with a number and must not contain any spaces")
                        Return 0
                    End If

                    ' The sketch folder is the sketchbook path plus the sketch name, for example
                    ' sketchbook C:\Sketches and name Blink give C:\Sketches\Blink, and the main
                    ' file inside it is expected to carry the same name.
                    Dim folder As New IO.DirectoryInfo(SketchBase.CurrentMCUApplication.getSketchbookPath + "\" + f)
                    If folder.Exists Then
                        If (MsgBox("A folder with this name already exists. Would you like to open the sketch if it exists?", MsgBoxStyle.OkCancel) = MsgBoxResult.Ok) Then
                            ' The .pde file is tried before the .ino file: for folder Blink that
                            ' is Blink\Blink.pde, then Blink\Blink.ino. If neither exists, nothing
                            ' is opened.
                            Dim sketchFile = New FileInfo(folder.FullName + "\" + folder.Name + ".pde")
                            If Not sketchFile.Exists Then
                                sketchFile = New FileInfo(folder.FullName + "\" + folder.Name + ".ino")
                            End If
                            If sketchFile.Exists Then
                                OpenOrCreateSketch(sketchFile.FullName)
                            End If
                        End If
                        ' An existing folder is never written into, whatever the user answers, so
                        ' this branch cannot overwrite another sketch.
                        Return 0
                    End If
                    Try
                        ' The folder was just checked as missing, so Create makes it new before
                        ' any file is written into it.
                        folder.Create()
                        'see if we already created a normal sketch so we can use that
                        Dim sketch = New FileInfo(folder.FullName + "\" + f + SketchBase.DefaultSketchCodeExtension)
                        ' If no file with the default extension is present, a same-named .pde file
                        ' is used instead, so an existing sketch file is reused and not replaced
                        ' by the template.
                        If Not sketch.Exists Then
                            Dim sketchOld = New FileInfo(folder.FullName + "\" + f + ".pde")
                            If sketchOld.Exists Then
                                sketch = sketchOld
                            End If
                        End If
                        ' The template and the new project are made only when no sketch file
                        ' exists, so a reused file gets no call to CreateNewSketchProject.
                        If Not sketch.Exists Then
                            'write a short sketch to the file
                            Dim sw = New StreamWriter(sketch.FullName)
                            ' Writes the smallest sketch the Arduino build expects, an empty
                            ' setup() and an empty loop(), each holding a placeholder comment.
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
                            'create new project
                            If Not CreateNewSketchProject(f, sketch) Then
                                ' A False from CreateNewSketchProject ends the command here, and
                                ' the folder and template file stay on disk.
                                Return 0
                            End If
                        End If
                    Catch ex As Exception
                        ' Errors from creating the folder, writing the file or creating the
                        ' project are shown and swallowed here, so the outer handler never sees
                        ' them.
                        MsgBox("Unable to create new sketch" & vbCrLf & vbCrLf & ex.Message)
                    End Try


                Case "ProjectNewPDE", "StandardAddItemArduinoCode", "ProjectMenuAddItemArduinoCode"
                    ' The default text is empty, so leaving the prompt untouched counts the same
                    ' as cancelling.
                    Dim fileName = InputBox("Enter a name for the new arduino code file", "Visual Micro - Request name for new files", "")
                    If fileName = "" Then
                        Return 0
                    End If
                    UIYield()
                    ' The extension argument is a semicolon-separated list. Here it holds one
                    ' entry, while the C and C++ cases below pass a source extension paired with
                    ' .h.
                    CreateNewProjectCodeFiles(fileName, SketchBase.DefaultSketchCodeExtension)

                Case "ProjectNewCppandH", "StandardAddItemArduinoCppCode", "ProjectMenuAddItemArduinoCppCode"
                    Dim name = InputBox("Enter a name for the new files", "Visual Micro - Request name for new files", "")
                    If name = "" Then
                        Return 0
                    End If
                    UIYield()
                    CreateNewProjectCodeFiles(name, ".cpp;.h")

                Case "ProjectNewCandH", "StandardAddItemArduinoCCode", "ProjectMenuAddItemArduinoCCode"
                    Dim name = InputBox("Enter a name for the new files", "Visual Micro - Request name for new files", "")
                    If name = "" Then
                        Return 0
                    End If
                    UIYield()
                    CreateNewProjectCodeFiles(name, ".c;.h")
                    'http://msdn.microsoft.com/en-us/library/aa832601(v=VS.80).aspx

                Case "ToolsDefaultDebugBreakPause"
                    ' The setting holds "break on breakpoints", so clearing it turns trace-only
                    ' mode on. Either change takes effect only after the next debug compile and
                    ' upload.
                    If (AppSettings.MicroDebugDefaultBreakPause) Then
                        AppSettings.MicroDebugDefaultBreakPause = False
                        builderMessage("Trace only mode is On. The debugger will never break, regardless of breakpoint settings. This setting will take effect after the next debug compile and upload")
                    Else
                        AppSettings.MicroDebugDefaultBreakPause = True
                        builderMessage("Trace only mode is Off. The debugger will break if required by a breakpoint(s). This setting will take effect after the next debug compile and upload")
                    End If

                Case "ToolsCompilerWarnings"
                    ' Same toggle pattern as the other settings: read the flag, store its
                    ' opposite, then report the state just set.
                    If (AppSettings.CompilerVerboseWarnings) Then
                        AppSettings.CompilerVerboseWarnings = False
                        builderMessage("Compiler warnings are Off")
                    Else
                        AppSettings.CompilerVerboseWarnings = True
                        builderMessage("Verbose warnings are On")
                    End If

                Case "ToolsVerboseMessages"
                    If (AppSettings.CompilerVerbose) Then
                        AppSettings.CompilerVerbose = False
                        builderMessage("Verbose messages are Off")
                    Else
                        AppSettings.CompilerVerbose = True
                        builderMessage("Verbose message are On")
                    End If

                Case "ToolsTutorialMode"
                    ' Tutorial mode is a plain flag here, and its effect on breakpoints and help
                    ' messages depends on code that reads AppSettings.MicroTutorialMode.
                    If (AppSettings.MicroTutorialMode) Then
                        AppSettings.MicroTutorialMode = False
                        builderMessage("Tutorial mode is Off.")
                    Else
                        AppSettings.MicroTutorialMode = True
                        builderMessage("Tutorial mode is On. An example debugger breakpoint will be created if breakpoints do not exist. More help messages and options for learners will be available.")
                    End If

                Case "ToolsAlwaysUseDebugger"
                    ' When the flag is cleared, the debugger has to be enabled in each
                    ' configuration's project properties, as the message tells the user.
                    If (AppSettings.DebuggerAutoEnable) Then
                        AppSettings.DebuggerAutoEnable = False
                        builderMessage("The usb debugger must be manually enabled per configuration. Set (Micro Debug)=Full in the project properties. See http://www.visualmicro.com/page/User-Guide.aspx?doc=Project-Properties-Reference.html)")
                    Else
                        AppSettings.DebuggerAutoEnable = True
                        builderMessage("The usb debugger will automatically be enabled when you click 'Debug>Start Debugging' or 'F5'")
                    End If

                Case "ToolsReloadCurrentCore"
                    ' Also reached through LibsMenuRefresh, so both commands reload the same core
                    ' data.
                    ReloadMcuApiCore()

                Case "ToolsConfigurationManager"
                    ' Only a changed configuration sets McuAppConfigChanged and triggers
                    ' OnAddInPropertiesChanged with a fresh AddInToolsOptions. Closing the dialog
                    ' without changes does nothing further.
                    Dim dialogs = New AddinDialogs
                    dialogs.ConfigurePluginDialog()
                    If dialogs.AppConfigHasChanged Then
                        McuAppConfigChanged = True
                        OnAddInPropertiesChanged(New AddInToolsOptions)
                    Else
                        Return 0
                    End If

                Case "ToolsAutHideBoardsBarUI"
                    ' Turning auto-hide off always shows the boards bar. Turning it on shows the
                    ' bar only while the active project is a sketch project.
                    If (AppSettings.AutoHideBoardsBar) Then
                        AppSettings.AutoHideBoardsBar = False
                        TorveZaToolBarBoards.Visible = True
                    Else
                        AppSettings.AutoHideBoardsBar = True
                        If IsSketchProject(ActiveProject) Then
                            TorveZaToolBarBoards.Visible = True
                        Else
                            TorveZaToolBarBoards.Visible = False
                        End If
                    End If

                Case "ToolsAutHideSerialBarUI"
                    ' Mirrors the boards bar logic for the serial port bar, using the same
                    ' sketch-project test on ActiveProject.
                    If (AppSettings.AutoHideSerialBar) Then
                        AppSettings.AutoHideSerialBar = False
                        TorveZaToolBarPorts.Visible = True
                    Else
                        AppSettings.AutoHideSerialBar = True
                        If IsSketchProject(ActiveProject) Then
                            TorveZaToolBarPorts.Visible = True
                        Else
                            TorveZaToolBarPorts.Visible = False
                        End If
                    End If

                Case "ToolsResetUI"
                    ' Answering No abandons the reset before anything is saved or closed.
                    If vTaskDialog.Forms.VDialog.Show(SketchBase.ParentWin32window, "Update or repair Visual Micro menu and tool bar commands." & vbCrLf & vbCrLf & _
                                                   "All unsaved changes will be saved then the ide will re-start." & vbCrLf & vbCrLf & _
                                                   "Continue?" & vbCrLf & vbCrLf & vbCrLf & vbCrLf & _
                                                   "Advanced user note" & vbCrLf & vbCrLf & _
                                                   "If you have customized the ide with your own bespoke commands based on " & vbCrLf & _
                                                   "Visual Micro commands then please save your settings in 'Tools>Options'" & vbCrLf & _
                                                   "before running this tool.", _
                                                   "Repair/Reset the Visual Micro User Interface?", MessageBoxButtons.YesNo) = DialogResult.No Then
                        Exit Function
                    End If
                    'With vs 2010, after deleting torveza commands it seems to be necessary to restart vs, otherwise we can get stuck in an infinite loop when trying to activate a 'SelectDropDownPort'
                    If (Helper.VSStartUpPath = "") Then
                        ' here vs was opened with a page, or just running on its own, we cant quit then restart, so do nothing..
                        Return 0
                    End If

                    Dim vsexe = "devenv.exe"
                    ' The helper executable is looked for in the directory of the add-in assembly,
                    ' not in the IDE's folder.
                    Dim addinFile = New FileInfo(AppSettings.AssemblyLocation)
                    Dim microexe = addinFile.DirectoryName & "\MicroManager.exe"

                    Dim prx = New System.Diagnostics.Process
                    ' Each value is wrapped in double quotes so that paths and names with spaces
                    ' stay one argument: the IDE start path, version, name and full name, each
                    ' after its own switch.
                    prx.StartInfo.Arguments = "/ide_startpath """ & Helper.VSStartUpPath & """ /ide_ver """ & AppObject.Version & """ /ide_name """ & AppObject.Name & """ /ide_fullname """ & AppObject.FullName & """"

                    prx.StartInfo.UseShellExecute = True
                    prx.StartInfo.FileName = microexe
                    ' The helper is started first, then every document is saved, then the IDE
                    ' quits. Saving before Quit keeps the unsaved changes the dialog promised to
                    ' save.
                    prx.Start()
                    App.ExecuteCommand("File.SaveAll", "")
                    AppObject.Quit()

                Case "ToolsBUYUpgrade"
                    AddinDialogs.UnlicensedDebuggerDialog(False)

                Case "PlatformExplorer", "ToolsPlatformExplorer"
                    ShowPlatformExplorerWindow()

                Case "ToolsActiveDebugState"
                    Try
                        ' Acts as a toggle. In design mode, where no debug session is running, the
                        ' state changes only if a debug listener exists. In any other mode the
                        ' running session is stopped. Errors in either branch are ignored.
                        If (AppObject.Debugger.CurrentMode = dbgDebugMode.dbgDesignMode) Then
                            Try
                                If Not ActiveDebugListener Is Nothing Then
                                    DoChangeDebugState()
                                End If
                            Catch ex As Exception
                            End Try
                        Else
                            AppObject.ExecuteCommand("Debug.StopDebugging", "") 'ctrl + shift + f5
                        End If
                    Catch ex As Exception
                    End Try

                Case "SerialMonitor", "ToolsSerialMonitor", "ToolsSerialMonitor2"
                    ' Empty arguments open the serial monitor without naming a particular port.
                    ShowSerialToolWindow("", "")

                Case "ToolsBurnBootloader"
                    ' Burning a bootloader needs a hardware programmer, so without one nothing
                    ' else runs.
                    If SelectedProgrammerName = "" Then
                        MsgBox("Please select a programmer from the 'tools>visual micro' menu")
                        Exit Function
                    End If
                    ' The compiler pane is cleared and the selected port is copied to the sketch
                    ' editor before the burn, so output and port match the current selection.
                    CompilerWindowPaneReset()
                    SketchEditor.SerialUploadPortName = SelectedPort
                    ' Programmer upload is forced on for the burn only if it was off. The Finally
                    ' turns it back off even when BurnBootLoader throws, and a setting that was
                    ' already on is left as it is.
                    Dim defaultProgrammerUpload = AppSettings.ProgrammerUploadUsing
                    If Not defaultProgrammerUpload Then AppSettings.ProgrammerUploadUsing = True
                    Try
                        SketchEditor.BurnBootLoader(SelectedProgrammerName, AppSettings.CompilerVerbose)
                    Finally
                        If Not defaultProgrammerUpload Then AppSettings.ProgrammerUploadUsing = False
                    End Try

                Case "SketchCompileUpload", "SelectedProjectUpload"
                    Dim currentProj As EnvDTE.Project = StartupOrActiveProject
                    ' Uses the startup project if there is one, otherwise the active one, the same
                    ' choice as plain Compile below.
                    CompileAndUpload(currentProj, False, False)

                Case "SketchCompile"
                    Compile(StartupOrActiveProject, False)

                Case "SketchOpenProject"
                    ' Recognised but deliberately does nothing, so it never falls into prefix
                    ' matching.
                    Exit Function

                Case "ToolsInstallFromZip"
                    ' When the tool is not enabled, the licence dialog is shown and the state
                    ' checked again, so enabling it in the dialog lets the command carry on at
                    ' once.
                    If Not DebugToolEnabled Then
                        AddinDialogs.UnlicensedDebuggerDialog(False)
                        If Not DebugToolEnabled Then
                            Exit Function
                        End If
                    End If
                    ' Library extraction belongs to the current IDE application, so with none
                    ' selected the command stops quietly.
                    If SketchBase.CurrentMCUApplication Is Nothing Then
                        Exit Function
                    End If
                    SketchBase.CurrentMCUApplication.ExtractLibraryFromZip()

                Case "LibsMenuRefresh"
                    ReloadMcuApiCore()

                Case "SketchLaunchDebugTool"
                    Try
                        If Not DebugToolEnabled Then
                            AddinDialogs.UnlicensedDebuggerDialog(False)
                            If Not DebugToolEnabled Then
                                Exit Function
                            End If
                        End If
                        Dim sketchProj = StartupOrActiveProject
                        If Not IsSketchProject(StartupOrActiveProject) Then
                            Exit Function
                        End If
                        ' When no sketch is loaded, the project's sketch is loaded with its board
                        ' set first. ProgramSettings below is built from SketchFullName and needs
                        ' that name.
                        If SketchEditor.SketchFullName = "" Then
                            Dim s = GetSketchFullName(sketchProj)
                            If s = "" Then Exit Function
                            SketchEditor.SelectedBoard = SelectedBoard(sketchProj)
                            Dim b = SketchEditor.LoadSketch(s)
                        End If

                        Dim programSettings As ProgramSettings = Nothing
                        Try
                            ' Reads the settings of the last upload. A board with no debug.tool
                            ' property only triggers a warning, and the launch still goes ahead.
                            programSettings = New ProgramSettings(SketchEditor.SketchFullName, "Upload")
                            If programSettings.GetBoardProperty("debug.tool") = "" Then
                                MsgBox("A debug tool has not been assigned to this board or platform. You could try switching on the usb debugger if the current platform is supported.", MsgBoxStyle.OkOnly, TORVEZA_AppShortTitle)
                            End If
                        Catch ex1 As Exception
                            ' When reading the settings failed, a Yes answer continues with
                            ' programSettings still Nothing, and LaunchDebuggerForLastBuild
                            ' receives it that way.
                            If MsgBox("Unable to find information about the last upload. Would you like to attempt to upload the last build instead?", MsgBoxStyle.YesNo) = MsgBoxResult.No Then
                                Exit Function
                            End If
                        End Try
                        LaunchDebuggerForLastBuild(programSettings)

                    Catch ex As Exception
                        ' Errors raised by the debug tool path are reported here with the prefix
                        ' "Error starting hardware debug tool", not through the generic handler at
                        ' the end.
                        builderMessage("Error starting hardware debug tool " & ex.Message)
                    End Try

                Case "SketchUploadLastBuild"
                    UploadLastBuild()

                Case "SketchUploadWwwFiles"
                    ' The nag is shown before the upload starts, and the upload runs whatever the
                    ' user does in it.
                    ShowTryBuyNag()
                    UploadWwwFiles()

                Case "ExecCmdShowAllToggle", "StandardAddItemShowAllFiles"
                    ExecCmdShowAllToggle()

                Case "ToolsSetUploadUsingProgrammer"
                    'reste status bar to last message
                    ResetLastStatusBarMessage()
                    If (AppSettings.ProgrammerUploadUsing) Then
                        AppSettings.ProgrammerUploadUsing = False
                    Else
                        ' Switching to programmer upload needs a selected programmer. Without one
                        ' only a tip is shown and the flag stays off.
                        If SelectedProgrammerName = "" Then
                            MsgBox("Tip: Normal upload uses Usb or Wifi. To use this option you must select a 'programming tool' from the 'tools>visual micro>programmers' menu", MsgBoxStyle.OkOnly, "Use a hardware programmer?")
                        Else
                            ' The highlighted status text reminds the user how to return to normal
                            ' upload while this mode is on.
                            App.StatusBar.Text = "Untick this menu item for normal usb upload."
                            App.StatusBar.Highlight(True)
                            AppSettings.ProgrammerUploadUsing = True
                        End If
                    End If

                    'http://msdn.microsoft.com/en-us/library/vstudio/ms228332(v=vs.100).aspx

                Case Else
                    'something else not recognised in the name space (we hope..)
                    If tag.IndexOf("LibFolder_") = 0 Then
                        ' IndexOf equal to 0 is a starts-with test. None of these prefixes begins
                        ' with another, so the order of the branches does not change which handler
                        ' runs. A tag matching none of them is ignored.
                        ExecCmdAddCustomLib(tag, True)

                    ElseIf tag.IndexOf("LibFolderUser_") = 0 Then
                        ExecCmdAddCustomLibUser(tag, True)

                    ElseIf tag.IndexOf("LibFolderParent_") = 0 Then
                        ExecCmdAddCustomLibParent(tag, True)

                    ElseIf tag.IndexOf("Board_") = 0 Then
                        ' Board, serial port and programmer selections clear the last status
                        ' message first. Library and other-serial-port selections do not.
                        ResetLastStatusBarMessage()
                        ExecCmdBoardSelected(tag, False, "")

                    ElseIf tag.IndexOf("SerialPort_") = 0 Then
                        ResetLastStatusBarMessage()
                        ExecCmdSerialPortSelected(tag)

                    ElseIf tag.IndexOf("OtherSerialPort_") = 0 Then
                        ExecCmdOtherSerialPortSelected(tag)

                    ElseIf tag.IndexOf("ToolsProgrammer_") = 0 Then
                        ResetLastStatusBarMessage()
                        ExecCmdProgrammerSelected(tag)

                    End If
            End Select
        Catch ex As Exception
            Try
                ' Both writes sit in their own Try, so a failure while reporting cannot escape to
                ' the IDE. The first message names the command and the second gives the full stack
                ' trace.
                builderMessage("Error during processing of the command. Please review or post the stack trace in the www.visualmicro.com forum" & ex.Message & " (" & commandName & ")")
                builderMessage(ex.ToString)
            Catch ex1 As Exception
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Dumps each property of an automation object through late binding. Every read has its own
    ''' Try, so a property whose value or object throws, for example on ToString of Nothing, does
    ''' not stop the remaining reads.
    ''' </summary>
    Private Sub TraceProperties(ByVal o As Object)
        For Each p As [Property] In o.Properties
            Try
                traceMessage("Property: " & p.Name & " = " & p.Value.ToString)
            Catch ex As Exception
            End Try
            Try
                traceMessage("Property: " & p.Name & " = " & p.Object.Value.ToString)
            Catch ex As Exception
            End Try
            Try
                traceMessage("Property: " & p.Name & " = " & p.Object.GetType.ToString)
            Catch ex As Exception
            End Try
        Next

    End Sub

#End Region

    ''' <summary>
    ''' Its signature matches debugTextMsgMessage, so the method can be passed to Control.Invoke and
    ''' run again on the UI thread.
    ''' </summary>
    Delegate Sub outputMessageConsumer(ByVal s As String)

    Public Sub debugTextMsgMessage(ByVal s As String)
        ' Messages that are empty or only whitespace are dropped before any thread switch.
        If s.Trim() = "" Then Exit Sub
        If ctlInvokable.InvokeRequired Then
            ' Invoke blocks until the same method has run on the thread of ctlInvokable. That
            ' second call takes the Else branch and does the actual writing.
            ctlInvokable.Invoke(New outputMessageConsumer(AddressOf debugTextMsgMessage), New Object() {s})
        Else
            Try
                ' The first message holding the tutorial breakpoint block is written in full and
                ' sets the flag. Later ones have the block removed. The flag is never reset here,
                ' so the full text appears once for as long as it stays set.
                If s.Contains("  Press F5 to continue." & vbCrLf & "  Press Shift+F5 to stop debugging" & Char.ConvertFromUtf32(13) & Char.ConvertFromUtf32(10) & "" & Char.ConvertFromUtf32(13) & Char.ConvertFromUtf32(10) & "Your code is stopped at the start of the loop() function, where you see a red dot." & Char.ConvertFromUtf32(13) & Char.ConvertFromUtf32(10) & "The red dot is a ‘breakpoint’." & Char.ConvertFromUtf32(13) & Char.ConvertFromUtf32(10) & "This breakpoint is automatically set by Visual Micro to demonstrate the Arduino debugger." & Char.ConvertFromUtf32(13) & Char.ConvertFromUtf32(10) & "Add your own breakpoints by placing the cursor on any code line and pressing F9. Press F9 again to delete the breakpoint." & Char.ConvertFromUtf32(13) & Char.ConvertFromUtf32(10) & "Read more about the Visual Micro debugger at http://www.visualmicro.com/page/Debugging-for-Arduino.aspx" & Char.ConvertFromUtf32(13) & Char.ConvertFromUtf32(10) & "Take some time to learn about debugging, it’s worth it!" & Char.ConvertFromUtf32(13) & Char.ConvertFromUtf32(10) & "To switch the demo breakpoint and other tips off, deselect Tools>Visual Micro>Tutorial Mode." & Char.ConvertFromUtf32(13) & Char.ConvertFromUtf32(10)) Then
                    'remove duplicate messages for tidiness in debug console
                    If DoneOneBpTutorialMessage Then
                        s = s.Replace("  Press F5 to continue." & vbCrLf & "  Press Shift+F5 to stop debugging" & Char.ConvertFromUtf32(13) & Char.ConvertFromUtf32(10) & "" & Char.ConvertFromUtf32(13) & Char.ConvertFromUtf32(10) & "Your code is stopped at the start of the loop() function, where you see a red dot." & Char.ConvertFromUtf32(13) & Char.ConvertFromUtf32(10) & "The red dot is a ‘breakpoint’." & Char.ConvertFromUtf32(13) & Char.ConvertFromUtf32(10) & "This breakpoint is automatically set by Visual Micro to demonstrate the Arduino debugger." & Char.ConvertFromUtf32(13) & Char.ConvertFromUtf32(10) & "Add your own breakpoints by placing the cursor on any code line and pressing F9. Press F9 again to delete the breakpoint." & Char.ConvertFromUtf32(13) & Char.ConvertFromUtf32(10) & "Read more about the Visual Micro debugger at http://www.visualmicro.com/page/Debugging-for-Arduino.aspx" & Char.ConvertFromUtf32(13) & Char.ConvertFromUtf32(10) & "Take some time to learn about debugging, it’s worth it!" & Char.ConvertFromUtf32(13) & Char.ConvertFromUtf32(10) & "To switch the demo breakpoint and other tips off, deselect Tools>Visual Micro>Tutorial Mode." & Char.ConvertFromUtf32(13) & Char.ConvertFromUtf32(10), "")
                    Else
                        DoneOneBpTutorialMessage = True
                    End If
                End If

                ' The message is trimmed and one newline is added. A message reduced to whitespace
                ' by the removal still writes an empty line, and any error from the pane is
                ' ignored.
                DebugTextMsgOutputWindowPane.OutputString(s.Trim() & System.Environment.NewLine)
            Catch ex As Exception

            End Try
        End If
    End Sub

End Class
