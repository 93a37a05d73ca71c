' Handles menu commands and IDE events for the add-in class. It writes a starter sketch file and
' hands it to project creation, flips the auto-hide setting of each toolbar, prints upgrade
' reminders after builds, and routes trace and debug text into output panes, the task list and the
' status bar. The four debug writers share the DoneOneBpTutorialMessage flag, so the long tutorial
' block they recognise appears in full only the first time any of them sees it. The builtin-tools
' helpers must run on the UI thread and share BuiltinToolsPromptActive, so no second install
' prompt starts while an install is running.
Imports System.Text

Imports System.Timers

Imports System.Windows.Forms
Imports Microsoft.Win32

Imports EnvDTE
Imports EnvDTE100
Imports Microsoft.VisualStudio.CommandBars
Imports openFileDialog = System.Windows.Forms.OpenFileDialog
Imports streamWriter = System.IO.StreamWriter
Imports stringBuilder = System.Text.StringBuilder

Imports Visual.Micro.Runner
Imports Microsoft.VisualStudio


Imports Microsoft.VisualStudio.Shell
Imports Task = System.Threading.Tasks.Task
Imports System.Runtime.InteropServices
Imports System.Threading.Tasks
Imports Microsoft.VisualStudio.Shell.Interop


Partial Public Class AddInApp
    Inherits TorneZaAPI.SketchAddInAppBase
    Implements TorneZaAPI.debug.IdeMessageConsumer
    Implements IWin32Window

    ''' <summary>
    ''' Caption for each message box raised by the builtin-tools prompt in this file.
    ''' </summary>
    Friend Const TORVEZA_AppShortTitle As String = "Sketch Builder"

#Region "State Events"

#End Region

#Region "Debug Timers for internal Debug"

#End Region

#Region "Menu Events"


    ''' <summary>
    ''' Creates the folder for a new sketch named after the last segment of pn. If no sketch source
    ''' file is there yet, it writes a starter file and passes it to CreateNewSketchProject. For a
    ''' pn ending in Blink, the sketch is Blink, and with CreateProjectAndSolutionInSameFolder off
    ''' the source goes into Blink\Blink. When a matching source file already exists, nothing is
    ''' written and no project is created. Any failure is shown in a dialog instead of being thrown.
    ''' </summary>
    Private Sub OnCreateArduinoProjectDo(pn As String)
        Try

            Dim di As New System.IO.DirectoryInfo(pn)
            ' Taken from the outer folder; the nested folder created below has the same name, so
            ' the file name is the same either way.
            Dim SketchName As String = di.Name
            ' DirectoryInfo.Create does nothing when the folder already exists, so pointing at an
            ' existing sketch folder is not an error.
            di.Create()
            ' With the setting off, the solution sits in the outer folder and the sketch in a
            ' same-named subfolder, so that subfolder is created too.
            If Not AppSettings.CreateProjectAndSolutionInSameFolder Then
                di = New System.IO.DirectoryInfo(System.IO.Path.Combine(di.FullName, di.Name))
                di.Create()
            End If


            ' Looks for the default sketch extension first and then falls back to a .pde file of
            ' the same name, so an older sketch already in the folder is picked up rather than
            ' replaced by the template.
            Dim pnIno As System.IO.FileInfo = New System.IO.FileInfo(di.FullName + "\" + SketchName & TorneZaAPI.SketchBase.DefaultSketchCodeExtension)
            If Not pnIno.Exists Then
                Dim pnalt As New System.IO.FileInfo(di.FullName + "\" + SketchName & ".pde")
                If pnalt.Exists Then
                    pnIno = pnalt
                End If
            End If

            ' Only a missing file is written and turned into a project; the template is never
            ' written over an existing sketch.
            If Not pnIno.Exists Then
                ' UTF8Encoding(False) writes no byte order mark, and append False starts a fresh
                ' file.
                Using pino As New streamWriter(pnIno.FullName, False, New UTF8Encoding(False))
                If AppSettings.MicroTutorialMode Then
                    pino.Write("// Sketch Builder is in torveZa>General>Tutorial Mode" & vbCrLf)
                    pino.Write("// " & vbCrLf)
                End If

                ' The header is best effort: if building it throws, for example when the current
                ' Windows identity cannot be read, the file is written without it.
                Try
                    ' The header records the file name, the local creation time in the current
                    ' culture's format, and the Windows account name.
                    pino.Write(String.Format("/*" & vbCrLf & "    Name:       {0}" & vbCrLf & "    Created:" & vbTab & "{1}" & vbCrLf & "    Author:     {2}" & vbCrLf & "*/" & vbCrLf & vbCrLf, pnIno.Name, DateTime.Now.ToString(), System.Security.Principal.WindowsIdentity.GetCurrent().Name))
                Catch ex As Exception

                End Try
                ' Tutorial mode wraps guidance comments around the same empty setup() and loop()
                ' bodies that the plain template writes.
                If AppSettings.MicroTutorialMode Then
                    pino.Write("// Define User Types below here or use a .h file" & vbCrLf)
                    pino.WriteLine("//")
                    pino.Write(vbCrLf)
                    pino.Write("" & vbCrLf)
                    pino.Write("// Define Function Prototypes that use User Types below here or use a .h file" & vbCrLf)
                    pino.WriteLine("//")
                    pino.Write(vbCrLf)
                    pino.Write("" & vbCrLf)
                    pino.Write("// Define Functions below here or use other .ino or cpp files" & vbCrLf)
                    pino.WriteLine("//")
                    pino.Write(vbCrLf)
                    pino.Write("// The setup() function runs once each time the micro-controller starts" & vbCrLf)
                    pino.Write("void setup()" & vbCrLf)
                    pino.Write("{" & vbCrLf)
                    pino.Write("" & vbCrLf)
                    pino.Write("" & vbCrLf)
                    pino.Write("}" & vbCrLf)
                    pino.Write("" & vbCrLf)
                    pino.Write("// Add the main program code into the continuous loop() function" & vbCrLf)
                    pino.Write("void loop()" & vbCrLf)
                    pino.Write("{" & vbCrLf)
                    pino.Write("" & vbCrLf)
                    pino.Write("" & vbCrLf)
                    pino.Write("}" & vbCrLf)
                Else
                    pino.Write(vbCrLf)
                    pino.Write("void setup()" & vbCrLf)
                    pino.Write("{" & vbCrLf)
                    pino.Write("" & vbCrLf)
                    pino.Write("" & vbCrLf)
                    pino.Write("}" & vbCrLf)
                    pino.Write("" & vbCrLf)
                    pino.Write("void loop()" & vbCrLf)
                    pino.Write("{" & vbCrLf)
                    pino.Write("" & vbCrLf)
                    pino.Write("" & vbCrLf)
                    pino.Write("}" & vbCrLf)
                End If
                pino.Flush()
                pino.Close()
                End Using

                ' Runs only after the Using block has closed the writer, so the whole file is on
                ' disk when project creation uses it.
                CreateNewSketchProject(SketchName, pnIno)

            End If

        Catch ex As Exception
            ' Only the exception message is shown; the method then returns normally.
            vTaskDialog.Forms.VDialog.Show("Unable to create new sketch" & vbCrLf & vbCrLf & ex.Message)
        End Try

    End Sub


    ''' <summary>
    ''' With no argument, this toggles the auto-hide setting of the programmers bar; with True, it
    ''' forces auto-hide on and reapplies it. Trace: if the setting is True and no argument is
    ''' given, v is True, so auto-hide is turned off and the bar shown. If the setting is False, v
    ''' is False, so auto-hide is turned on and the bar is shown only while the active project is a
    ''' sketch project.
    ''' </summary>
    Private Sub CommandBarToggleAutoHideProgrammersBar(Optional v As Boolean = False)

        ' A True argument becomes False, so the branch that turns auto-hide on runs whatever the
        ' current setting is.
        If v Then
            v = False
        Else
            v = AppSettings.AutoHideProgrammersBar
        End If

        If v Then
            AppSettings.AutoHideProgrammersBar = False
            VMicroToolBarProgrammers.Visible = True

        Else
            ' With auto-hide on, visibility follows whether ActiveProject is a sketch project.
            AppSettings.AutoHideProgrammersBar = True
            If IsSketchProject(ActiveProject) Then
                VMicroToolBarProgrammers.Visible = True
            Else
                VMicroToolBarProgrammers.Visible = False
            End If

        End If

    End Sub


    ''' <summary>
    ''' The same toggle as for the programmers bar, applied to the board debug options bar and its
    ''' own setting.
    ''' </summary>
    Private Sub CommandBarToggleAutoHideBoardDebugOptions(Optional v As Boolean = False)

        If v Then
            v = False
        Else
            v = AppSettings.AutoHideBoardDebugOptionsBar
        End If

        If v Then
            AppSettings.AutoHideBoardDebugOptionsBar = False
            VMicroToolBarBoardDebugOptions.Visible = True

        Else
            AppSettings.AutoHideBoardDebugOptionsBar = True
            If IsSketchProject(ActiveProject) Then
                VMicroToolBarBoardDebugOptions.Visible = True
            Else
                VMicroToolBarBoardDebugOptions.Visible = False
            End If

        End If

    End Sub


    ''' <summary>
    ''' The same toggle, applied to the board options bar and AutoHideBoardOptionsBar.
    ''' </summary>
    Private Sub CommandBarToggleAutoHideBoardOptions(Optional v As Boolean = False)

        If v Then
            v = False
        Else
            v = AppSettings.AutoHideBoardOptionsBar
        End If

        If v Then
            AppSettings.AutoHideBoardOptionsBar = False
            VMicroToolBarBoardOptions.Visible = True

        Else
            AppSettings.AutoHideBoardOptionsBar = True
            If IsSketchProject(ActiveProject) Then
                VMicroToolBarBoardOptions.Visible = True
            Else
                VMicroToolBarBoardOptions.Visible = False
            End If

        End If

    End Sub


    ''' <summary>
    ''' The same toggle, but the boards bar and the project bar share the boards setting and are
    ''' always shown or hidden together.
    ''' </summary>
    Private Sub CommandBarToggleAutoHideBoards(Optional v As Boolean = False)

        If v Then
            v = False
        Else
            v = AppSettings.AutoHideBoardsBar
        End If

        If v Then
            AppSettings.AutoHideBoardsBar = False
            VMicroToolBarBoards.Visible = True
            VMicroToolBarProject.Visible = True

        Else
            AppSettings.AutoHideBoardsBar = True
            If IsSketchProject(ActiveProject) Then
                VMicroToolBarBoards.Visible = True
                VMicroToolBarProject.Visible = True
            Else
                VMicroToolBarBoards.Visible = False
                VMicroToolBarProject.Visible = False
            End If

        End If

    End Sub


    ''' <summary>
    ''' The same toggle for the serial ports bar, done through Helper.VSPackage.CommandBarHide. Its
    ''' second argument is True in exactly the cases where the other toggles set Visible to True.
    ''' </summary>
    Private Sub CommandBarToggleAutoHideSerial(Optional v As Boolean = False)

        If v Then
            v = False
        Else
            v = AppSettings.AutoHideSerialBar
        End If

        If v Then
            AppSettings.AutoHideSerialBar = False
            Helper.VSPackage.CommandBarHide(VMicroToolBarPorts, True)

        Else
            AppSettings.AutoHideSerialBar = True
            If IsSketchProject(ActiveProject) Then
                Helper.VSPackage.CommandBarHide(VMicroToolBarPorts, True)
            Else
                Helper.VSPackage.CommandBarHide(VMicroToolBarPorts, False)
            End If

        End If

    End Sub


    ''' <summary>
    ''' The same toggle and the same CommandBarHide call pattern, for the bar held in
    ''' VMicroToolBarvMicro and its own setting.
    ''' </summary>
    Private Sub CommandBarToggleAutoHidevMicro(Optional v As Boolean = False)

        If v Then
            v = False
        Else
            v = AppSettings.AutoHidevMicroBar
        End If

        If v Then
            AppSettings.AutoHidevMicroBar = False
            Helper.VSPackage.CommandBarHide(VMicroToolBarvMicro, True)

        Else
            AppSettings.AutoHidevMicroBar = True
            If IsSketchProject(ActiveProject) Then
                Helper.VSPackage.CommandBarHide(VMicroToolBarvMicro, True)
            Else
                Helper.VSPackage.CommandBarHide(VMicroToolBarvMicro, False)
            End If

        End If

    End Sub

#End Region

#Region "Completion Messages"


    ''' <summary>
    ''' Prints an upgrade reminder after a build or upload. It runs only when SupportPaidMenus is
    ''' off and today is later than 14 days before MustUpgradeBy. Fourteen days before the deadline
    ''' prints nothing. Thirteen days before prints the reminder plus the expiry line. On or after
    ''' the deadline, only the reminder is printed.
    ''' </summary>
    Private Sub BuildOrUploadCompleted()

        ' Date.Compare gives a positive result only when today is strictly after the date shifted
        ' back by 14 days.
        If Not TorneZaAPI.SketchBase.SupportPaidMenus And Date.Compare(Date.Today, TorneZaAPI.SketchBase.MustUpgradeBy.AddDays(-14)) > 0 Then
            If Date.Compare(Date.Today, TorneZaAPI.SketchBase.MustUpgradeBy) >= 0 Then
                builderMessage("Please upgrade to the latest release of Sketch Builder by clicking ""Tools>Extensions and Updates"" or by visting https://www.sketchbuilder.example/")
            Else
                Dim da = CInt((TorneZaAPI.SketchBase.MustUpgradeBy - Date.Today).TotalDays)
                builderMessage("Please upgrade to the latest release of Sketch Builder by clicking ""Tools>Extensions And Updates"" or by visting https://www.sketchbuilder.example/")
                ' The expiry date is formatted with the default DateTime format of the current
                ' culture.
                builderMessage(String.Format("   Trial capabilities of this software expire {0}.", TorneZaAPI.SketchBase.MustUpgradeBy))
            End If
        End If

    End Sub

#End Region



#Region "AfterDebugWork"


#End Region

#Region "Hardware Utilities"


#End Region


#Region "Browse to Web Pages"


    ''' <summary>
    ''' With UseShellExecute True, the shell opens v with its registered handler, so a web address
    ''' opens in the default browser and a file path opens in its associated program.
    ''' </summary>
    Private Sub ShowWebPageInNewWindow(v As String)
        Dim p As New System.Diagnostics.Process
        p.StartInfo.UseShellExecute = True
        p.StartInfo.FileName = v
        p.Start()
    End Sub

#End Region

#Region "AfterSolutionEventsOnBeforeClose"


    ''' <summary>
    ''' Writes each automation property of o through traceMessage. It tries the property's Value,
    ''' then its Object's Value, then its Object's type. o is late bound, so o.properties is
    ''' resolved at run time. Each attempt has its own Try, so a property whose Value throws still
    ''' gets the later attempts, and one property can produce up to three lines.
    ''' </summary>
    Private Sub TraceProperties(ByVal o As Object)
        For Each p As EnvDTE.Property In o.properties
            Try
                traceMessage("Property: " & p.Name & " = " & p.Value.ToString())
            Catch ex As Exception

            End Try
            Try
                traceMessage("Property: " & p.Name & " = " & p.Object.Value.ToString())
            Catch ex As Exception

            End Try

            Try
                traceMessage("Property: " & p.Name & " = " & p.Object.GetType.ToString())
            Catch ex As Exception

            End Try

        Next
    End Sub


#End Region

#Region "mfi Project, ItemContainer and Item Properties"

#End Region

#Region "Utility: Item Selection message pump fix"


#End Region

#Region "output Writers, verbose or debug only"

    ''' <summary>
    ''' Writes s to the debug text message pane. Blank or whitespace-only text is dropped before any
    ''' thread switch. Off the UI thread, the call is re-run on the thread that owns ctlInvokable
    ''' and this call returns, so in this overload the pane is written only on that thread. Any
    ''' exception while writing is swallowed, so the message is lost silently if the pane is
    ''' unavailable.
    ''' </summary>
    Public Sub debugTextMsgMessage(ByVal s As String)
        If s.Trim() = "" Then
            Return
        End If

        If ctlInvokable.InvokeRequired Then
            ' Control.Invoke blocks until the owning thread has run the call, so messages from one
            ' worker thread keep their order.
            ctlInvokable.Invoke(New outputMessageConsumer(AddressOf debugTextMsgMessage), New Object() {s})
            Return
        End If

        Try
            ' Matches the full tutorial breakpoint block by exact text, including vbCrLf breaks
            ' and leading spaces; text that differs in any character, break or indent passes
            ' through unchanged. The first match is kept and sets DoneOneBpTutorialMessage. Later
            ' matches have the block cut out while the rest of the message is kept.
            If s.Contains("    This tutorial debug trace point prints a message every 250ms" & vbCrLf &
                "    The break point property called 'Continue Execution' controls if code should pause here and wait for you to click 'Continue'." & vbCrLf &
                "    To stop debug, click stop debugging or close/stop the serial monitor." & vbCrLf &
                "    When debug ends, serial debug will continue to break/pause the mcu or transmit trace message, wifi debug will not." & vbCrLf &
                "    This breakpoint exists at the start of the loop() function, where you see a red dot." & vbCrLf &
                "    The red dot is a ‘breakpoint’. Edit the properties of a breakpoint by right clicking it or open the 'Debug>Other Windows>Breakpoint List'" & vbCrLf &
                "    This breakpoint is automatically set by Sketch Builder to demonstrate the Arduino debugger." & vbCrLf &
                "    Add your own breakpoints by placing the cursor on any code line and pressing F9. Press F9 again to delete the breakpoint." & vbCrLf &
                "    Read more about the Sketch Builder debugger at https://www.sketchbuilder.example/page/Debugging-for-Arduino.aspx" & vbCrLf &
                "    Take some time to learn about debugging, it’s worth it!" & vbCrLf &
                "    To switch the demo breakpoint and other tips off, deselect Sketch Builder>General>Tutorial Mode." & vbCrLf &
                "    Switch debugging off by changing from tool bar (Configuratin) from 'Debug' to 'Release'") Then
                ' DoneOneBpTutorialMessage is shared by all four debug writers, so the block is
                ' shown once in total, not once per pane.
                If DoneOneBpTutorialMessage Then
                    s = s.Replace("    This tutorial debug trace point prints a message every 250ms" & vbCrLf &
                        "    The break point property called 'Continue Execution' controls if code should pause here and wait for you to click 'Continue'." & vbCrLf &
                        "    To stop debug, click stop debugging or close/stop the serial monitor." & vbCrLf &
                        "    When debug ends, serial debug will continue to break/pause the mcu or transmit trace message, wifi debug will not." & vbCrLf &
                        "    This breakpoint exists at the start of the loop() function, where you see a red dot." & vbCrLf &
                        "    The red dot is a ‘breakpoint’. Edit the properties of a breakpoint by right clicking it or open the 'Debug>Other Windows>Breakpoint List'" & vbCrLf &
                        "    This breakpoint is automatically set by Sketch Builder to demonstrate the Arduino debugger." & vbCrLf &
                        "    Add your own breakpoints by placing the cursor on any code line and pressing F9. Press F9 again to delete the breakpoint." & vbCrLf &
                        "    Read more about the Sketch Builder debugger at https://www.sketchbuilder.example/page/Debugging-for-Arduino.aspx" & vbCrLf &
                        "    Take some time to learn about debugging, it’s worth it!" & vbCrLf &
                        "    To switch the demo breakpoint and other tips off, deselect Sketch Builder>General>Tutorial Mode." & vbCrLf &
                        "    Switch debugging off by changing from tool bar (Configuratin) from 'Debug' to 'Release'", "")
                Else
                    DoneOneBpTutorialMessage = True
                End If
            End If

            ' Trimming both ends removes leading indentation and any trailing line break before
            ' one Environment.NewLine is added, so each message ends in exactly one newline.
            DebugTextMsgOutputWindowPane.OutputString(s.Trim & Environment.NewLine)
        Catch exc As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Uses the same tutorial handling as the string-only overload, but the text becomes a task
    ''' item linked to fileName and linenum at medium priority. Unlike the string-only overload, it
    ''' writes to the pane on the calling thread.
    ''' </summary>
    Public Sub debugTextMsgMessage(ByVal s As String, ByVal fileName As String, ByVal linenum As Integer, ByVal colindex As Integer)
        If s.Trim() = "" Then
            Return
        End If
        Try
            If s.Contains("    This tutorial debug trace point prints a message every 250ms" & vbCrLf &
                "    The break point property called 'Continue Execution' controls if code should pause here and wait for you to click 'Continue'." & vbCrLf &
                "    To stop debug, click stop debugging or close/stop the serial monitor." & vbCrLf &
                "    When debug ends, serial debug will continue to break/pause the mcu or transmit trace message, wifi debug will not." & vbCrLf &
                "    This breakpoint exists at the start of the loop() function, where you see a red dot." & vbCrLf &
                "    The red dot is a ‘breakpoint’. Edit the properties of a breakpoint by right clicking it or open the 'Debug>Other Windows>Breakpoint List'" & vbCrLf &
                "    This breakpoint is automatically set by Sketch Builder to demonstrate the Arduino debugger." & vbCrLf &
                "    Add your own breakpoints by placing the cursor on any code line and pressing F9. Press F9 again to delete the breakpoint." & vbCrLf &
                "    Read more about the Sketch Builder debugger at https://www.sketchbuilder.example/page/Debugging-for-Arduino.aspx" & vbCrLf &
                "    Take some time to learn about debugging, it’s worth it!" & vbCrLf &
                "    To switch the demo breakpoint and other tips off, deselect Sketch Builder>General>Tutorial Mode." & vbCrLf &
                "    Switch debugging off by changing from tool bar (Configuratin) from 'Debug' to 'Release'") Then
                If DoneOneBpTutorialMessage Then
                    s = s.Replace("    This tutorial debug trace point prints a message every 250ms" & vbCrLf &
                        "    The break point property called 'Continue Execution' controls if code should pause here and wait for you to click 'Continue'." & vbCrLf &
                        "    To stop debug, click stop debugging or close/stop the serial monitor." & vbCrLf &
                        "    When debug ends, serial debug will continue to break/pause the mcu or transmit trace message, wifi debug will not." & vbCrLf &
                        "    This breakpoint exists at the start of the loop() function, where you see a red dot." & vbCrLf &
                        "    The red dot is a ‘breakpoint’. Edit the properties of a breakpoint by right clicking it or open the 'Debug>Other Windows>Breakpoint List'" & vbCrLf &
                        "    This breakpoint is automatically set by Sketch Builder to demonstrate the Arduino debugger." & vbCrLf &
                        "    Add your own breakpoints by placing the cursor on any code line and pressing F9. Press F9 again to delete the breakpoint." & vbCrLf &
                        "    Read more about the Sketch Builder debugger at https://www.sketchbuilder.example/page/Debugging-for-Arduino.aspx" & vbCrLf &
                        "    Take some time to learn about debugging, it’s worth it!" & vbCrLf &
                        "    To switch the demo breakpoint and other tips off, deselect Sketch Builder>General>Tutorial Mode." & vbCrLf &
                        "    Switch debugging off by changing from tool bar (Configuratin) from 'Debug' to 'Release'", "")
                Else
                    DoneOneBpTutorialMessage = True
                End If
            End If

            ' The output line is trimmed, but the task description gets s after tutorial removal
            ' without trimming.
            DebugTextMsgOutputWindowPane.OutputTaskItemString(s.Trim() & Environment.NewLine, EnvDTE.vsTaskPriority.vsTaskPriorityMedium, "Misc", vsTaskIcon.vsTaskIconNone, fileName, linenum, s, False)
        Catch exc As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Writes a trace line as a low-priority task item linked to fileName and linenum. Unless
    ''' StatusBarUpdate is False, it also puts the trimmed text on the status bar. Tutorial
    ''' filtering and the shared flag work as in the other writers.
    ''' </summary>
    Public Sub debugTraceMessage(ByVal s As String, ByVal fileName As String, ByVal linenum As Integer, ByVal colindex As Integer, Optional ByVal StatusBarUpdate As Boolean = True)
        If s.Trim() = "" Then
            Return
        End If

        Try
            If s.Contains("    This tutorial debug trace point prints a message every 250ms" & vbCrLf &
                "    The break point property called 'Continue Execution' controls if code should pause here and wait for you to click 'Continue'." & vbCrLf &
                "    To stop debug, click stop debugging or close/stop the serial monitor." & vbCrLf &
                "    When debug ends, serial debug will continue to break/pause the mcu or transmit trace message, wifi debug will not." & vbCrLf &
                "    This breakpoint exists at the start of the loop() function, where you see a red dot." & vbCrLf &
                "    The red dot is a ‘breakpoint’. Edit the properties of a breakpoint by right clicking it or open the 'Debug>Other Windows>Breakpoint List'" & vbCrLf &
                "    This breakpoint is automatically set by Sketch Builder to demonstrate the Arduino debugger." & vbCrLf &
                "    Add your own breakpoints by placing the cursor on any code line and pressing F9. Press F9 again to delete the breakpoint." & vbCrLf &
                "    Read more about the Sketch Builder debugger at https://www.sketchbuilder.example/page/Debugging-for-Arduino.aspx" & vbCrLf &
                "    Take some time to learn about debugging, it’s worth it!" & vbCrLf &
                "    To switch the demo breakpoint and other tips off, deselect Sketch Builder>General>Tutorial Mode." & vbCrLf &
                "    Switch debugging off by changing from tool bar (Configuratin) from 'Debug' to 'Release'") Then
                If DoneOneBpTutorialMessage Then
                    s = s.Replace("    This tutorial debug trace point prints a message every 250ms" & vbCrLf &
                        "    The break point property called 'Continue Execution' controls if code should pause here and wait for you to click 'Continue'." & vbCrLf &
                        "    To stop debug, click stop debugging or close/stop the serial monitor." & vbCrLf &
                        "    When debug ends, serial debug will continue to break/pause the mcu or transmit trace message, wifi debug will not." & vbCrLf &
                        "    This breakpoint exists at the start of the loop() function, where you see a red dot." & vbCrLf &
                        "    The red dot is a ‘breakpoint’. Edit the properties of a breakpoint by right clicking it or open the 'Debug>Other Windows>Breakpoint List'" & vbCrLf &
                        "    This breakpoint is automatically set by Sketch Builder to demonstrate the Arduino debugger." & vbCrLf &
                        "    Add your own breakpoints by placing the cursor on any code line and pressing F9. Press F9 again to delete the breakpoint." & vbCrLf &
                        "    Read more about the Sketch Builder debugger at https://www.sketchbuilder.example/page/Debugging-for-Arduino.aspx" & vbCrLf &
                        "    Take some time to learn about debugging, it’s worth it!" & vbCrLf &
                        "    To switch the demo breakpoint and other tips off, deselect Sketch Builder>General>Tutorial Mode." & vbCrLf &
                        "    Switch debugging off by changing from tool bar (Configuratin) from 'Debug' to 'Release'", "")
                Else
                    DoneOneBpTutorialMessage = True
                End If
            End If

            ' TrimEnd keeps leading indentation in the pane, unlike the string-only writers, and
            ' vbCrLf ends the line.
            DebugTraceOutputWindowPane.OutputTaskItemString(s.TrimEnd() & vbCrLf, EnvDTE.vsTaskPriority.vsTaskPriorityLow, "Misc", vsTaskIcon.vsTaskIconNone, fileName, linenum, s, False)
            ' The status bar update comes after the pane write and sits inside the same Try, so an
            ' exception from the pane write skips it.
            If StatusBarUpdate Then
                SetStatusbarMessage(s.Trim(), False, False, 0, 0, 0)
            End If
        Catch exc As Exception
        End Try
    End Sub

    ''' <summary>
    ''' String-only trace writer. It has the same shape as the string-only debug text writer,
    ''' including the hop to the thread that owns ctlInvokable, but writes to the trace pane.
    ''' </summary>
    Public Sub debugTraceMessage(ByVal s As String)
        If s.Trim() = "" Then
            Return
        End If
        If ctlInvokable.InvokeRequired Then
            ctlInvokable.Invoke(New outputMessageConsumer(AddressOf debugTraceMessage), New Object() {s})
            Return
        End If

        Try
            If s.Contains("    This tutorial debug trace point prints a message every 250ms" & vbCrLf &
                "    The break point property called 'Continue Execution' controls if code should pause here and wait for you to click 'Continue'." & vbCrLf &
                "    To stop debug, click stop debugging or close/stop the serial monitor." & vbCrLf &
                "    When debug ends, serial debug will continue to break/pause the mcu or transmit trace message, wifi debug will not." & vbCrLf &
                "    This breakpoint exists at the start of the loop() function, where you see a red dot." & vbCrLf &
                "    The red dot is a ‘breakpoint’. Edit the properties of a breakpoint by right clicking it or open the 'Debug>Other Windows>Breakpoint List'" & vbCrLf &
                "    This breakpoint is automatically set by Sketch Builder to demonstrate the Arduino debugger." & vbCrLf &
                "    Add your own breakpoints by placing the cursor on any code line and pressing F9. Press F9 again to delete the breakpoint." & vbCrLf &
                "    Read more about the Sketch Builder debugger at https://www.sketchbuilder.example/page/Debugging-for-Arduino.aspx" & vbCrLf &
                "    Take some time to learn about debugging, it’s worth it!" & vbCrLf &
                "    To switch the demo breakpoint and other tips off, deselect Sketch Builder>General>Tutorial Mode." & vbCrLf &
                "    Switch debugging off by changing from tool bar (Configuratin) from 'Debug' to 'Release'") Then
                If DoneOneBpTutorialMessage Then
                    s = s.Replace("    This tutorial debug trace point prints a message every 250ms" & vbCrLf &
                        "    The break point property called 'Continue Execution' controls if code should pause here and wait for you to click 'Continue'." & vbCrLf &
                        "    To stop debug, click stop debugging or close/stop the serial monitor." & vbCrLf &
                        "    When debug ends, serial debug will continue to break/pause the mcu or transmit trace message, wifi debug will not." & vbCrLf &
                        "    This breakpoint exists at the start of the loop() function, where you see a red dot." & vbCrLf &
                        "    The red dot is a ‘breakpoint’. Edit the properties of a breakpoint by right clicking it or open the 'Debug>Other Windows>Breakpoint List'" & vbCrLf &
                        "    This breakpoint is automatically set by Sketch Builder to demonstrate the Arduino debugger." & vbCrLf &
                        "    Add your own breakpoints by placing the cursor on any code line and pressing F9. Press F9 again to delete the breakpoint." & vbCrLf &
                        "    Read more about the Sketch Builder debugger at https://www.sketchbuilder.example/page/Debugging-for-Arduino.aspx" & vbCrLf &
                        "    Take some time to learn about debugging, it’s worth it!" & vbCrLf &
                        "    To switch the demo breakpoint and other tips off, deselect Sketch Builder>General>Tutorial Mode." & vbCrLf &
                        "    Switch debugging off by changing from tool bar (Configuratin) from 'Debug' to 'Release'", "")
                Else
                    DoneOneBpTutorialMessage = True
                End If
            End If

            ' Output is trimmed at both ends here, so indentation kept by the file-linked trace
            ' overload is lost on this path.
            DebugTraceOutputWindowPane.OutputString(s.Trim & Environment.NewLine)
        Catch exc As Exception
        End Try
    End Sub

#End Region

#Region "Programmer dialogues"

#End Region

#Region "Console"

#End Region

    Public Sub traceMessage(s As String)
    End Sub

    ''' <summary>
    ''' Sends general app messages down the status path with no highlight and no progress
    ''' indication.
    ''' </summary>
    Public Sub appMessage(s As String)
        statusMessage(s)
    End Sub

    ''' <summary>
    ''' The three short statusMessage overloads each forward to a longer one. They fill highlight
    ''' and progressState with False, and the remaining arguments with an empty string and -1, -1.
    ''' </summary>
    Public Sub statusMessage(ByVal s As String) Implements TorneZaAPI.debug.IdeMessageConsumer.statusMessage
        statusMessage(s, False, False)
    End Sub

    Public Sub statusMessage(ByVal s As String, ByVal highlight As Boolean) Implements TorneZaAPI.debug.IdeMessageConsumer.statusMessage
        statusMessage(s, highlight, False, "", -1, -1)
    End Sub

    Public Sub statusMessage(ByVal s As String, ByVal highlight As Boolean, ByVal progressState As Boolean) Implements TorneZaAPI.debug.IdeMessageConsumer.statusMessage
        statusMessage(s, highlight, progressState, "", -1, -1)
    End Sub

    ''' <summary>
    ''' Clears the status bar with an empty message before queueing the startup prompt for builtin
    ''' tools.
    ''' </summary>
    Public Sub StartupMessagesFlush()
        statusMessage("")
        QueueBuiltinToolsStartupPromptOnce()
    End Sub

    ''' <summary>
    ''' Builds an installer over the current application's indexer. It returns Nothing when there is
    ''' no current application, no indexer, or the constructor throws. Both callers treat Nothing as
    ''' nothing to install and let the feature go ahead.
    ''' </summary>
    Private Function CreateBuiltinToolsInstaller() As ContentAPI.contributions.packages.ContributionInstaller
        Try
            If TorneZaAPI.SketchBase.CurrentMCUApplication Is Nothing OrElse TorneZaAPI.SketchBase.CurrentMCUApplication.indexer Is Nothing Then
                Return Nothing
            End If

            Return New ContentAPI.contributions.packages.ContributionInstaller(TorneZaAPI.SketchBase.CurrentMCUApplication.indexer)
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns True when the caller may go on: no installer, nothing missing, or a successful
    ''' install. Returns False when a prompt is already active, the install reports failures, or the
    ''' user declines for a blocking feature. Declining for a non-blocking feature returns True.
    ''' Must run on the UI thread, since ThrowIfNotOnUIThread throws otherwise.
    ''' </summary>
    Private Function PromptInstallMissingBuiltinTools(installer As ContentAPI.contributions.packages.ContributionInstaller, promptText As String, blockingFeature As Boolean) As Boolean
        ' The add-in implements IWin32Window, so it serves as the owner window of each message box
        ' shown here.
        Dim w As IWin32Window = Me
        ThreadHelper.ThrowIfNotOnUIThread(NameOf(PromptInstallMissingBuiltinTools))
        If installer Is Nothing Then
            Return True
        End If

        ' The flag is set only while an install runs, so a nested call during it gets False
        ' instead of a second prompt.
        If BuiltinToolsPromptActive Then
            Return False
        End If

        If Not installer.HasMissingBuiltinTools() Then
            Return True
        End If

        ' Any answer other than Yes, including closing the box, counts as declining.
        If MessageBox.Show(w, promptText, TORVEZA_AppShortTitle, MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> System.Windows.Forms.DialogResult.Yes Then
            Return Not blockingFeature
        End If

        BuiltinToolsPromptActive = True
        Try
            ' InstallMissingBuiltinTools returns failure texts; Nothing or an empty list counts as
            ' success.
            Dim missingBuiltinTools As List(Of String) = installer.InstallMissingBuiltinTools()
            If missingBuiltinTools IsNot Nothing AndAlso missingBuiltinTools.Count > 0 Then
                ' Each failure text gets its own paragraph, with a blank line between them.
                MessageBox.Show(w, "Sketch Builder couldn't complete the Builtin tools installation." & vbCrLf & vbCrLf & String.Join(vbCrLf & vbCrLf, missingBuiltinTools.ToArray()), TORVEZA_AppShortTitle, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return False
            End If

            ' Both flags are raised before ReInitMCUPlatform runs. A failure in that call is
            ' ignored and success is still reported.
            TorneZaAPI.SketchBase.MCUAppsSilentRescanRequired = True
            TorneZaAPI.SketchBase.ToolChainReloadRequired = True
            Try
                TorneZaAPI.SketchBase.ReInitMCUPlatform()
            Catch
            End Try

            MessageBox.Show(w, "The required Builtin tools were installed successfully." & vbCrLf & vbCrLf & "Serial Monitor features are now ready to use.", TORVEZA_AppShortTitle, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return True
        Finally
            ' Runs on every path, including an exception from the installer, which then propagates
            ' to the caller; this keeps the flag from staying stuck.
            BuiltinToolsPromptActive = False
        End Try
    End Function

    ''' <summary>
    ''' Gate for the serial monitor: True lets it proceed. The HasMissingBuiltinTools check here
    ''' returns early without entering the prompt path. The prompt is marked blocking, so declining
    ''' returns False.
    ''' </summary>
    Private Function EnsureBuiltinToolsAvailableForSerialMonitor() As Boolean
        ThreadHelper.ThrowIfNotOnUIThread(NameOf(EnsureBuiltinToolsAvailableForSerialMonitor))
        Dim installer As ContentAPI.contributions.packages.ContributionInstaller = CreateBuiltinToolsInstaller()
        If installer Is Nothing OrElse Not installer.HasMissingBuiltinTools() Then
            Return True
        End If

        Return PromptInstallMissingBuiltinTools(installer, "The Serial Monitor requires missing Builtin tools. Install them now?", True)
    End Function

#Region "Rescan Menu Events"

#End Region

#Region "Sort Library Menus by most recently used, otherwise alphabetical order"

#End Region


End Class
