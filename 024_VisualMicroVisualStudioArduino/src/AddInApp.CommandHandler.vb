' Handles the add-in's IDE commands and receives debug and trace text as part of the AddInApp
' class. ExecCmd turns a command name into a tag through AddInShared.TagOfCmdName and dispatches
' on it: opening or creating sketches, adding code files, building, uploading, launching the debug
' tool, showing tool windows, and handling menu selections whose tags carry a prefix.
' CreateNewProjectCodeFiles writes template source files beside the sketch, adds them to the
' active project, opens them, and inserts a header's include into the sketch file. The message
' consumer members write text to two output panes, moving single-argument calls onto the thread of
' ctlInvokable first.
imports System.Threading
imports EnvDTE
imports processing.app
Imports processing.app.debug
imports System.Windows.Forms
imports System.Diagnostics
imports System
imports System.Diagnostics.CodeAnalysis
imports System.IO
imports VB = Microsoft.VisualBasic
imports VisualBasic=Microsoft.VisualBasic
Imports System.Runtime.InteropServices

Partial Public Class AddInApp
	Implements processing.app.debug.IdeMessageConsumer, System.Windows.Forms.IWin32Window

	'########################################################################################################
	' public methods

	Private Function CreateNewProjectCodeFiles(ByVal sName As String, ByVal sExtensions As String) As Boolean
		' Creates one file per ";"-separated extension, named sName plus that extension, then adds
		' each to the project and opens it. A file that already exists is skipped entirely: it is
		' not rewritten and not added. The result is False on every path, including success.
		Dim sProjectFileName As String
		Dim aExts() As String
		Dim sDefineBeginName As String

		Dim AddAgainAnswer As Boolean

		Dim doc As Document
		doc = AppObject.ActiveDocument

		Dim projDir As IO.DirectoryInfo
		Dim StringWriter As IO.StringWriter
		Dim prj As Project = Nothing
		prj = ActiveProject
		If prj Is Nothing Then
			Return False
		End If
		' An empty name is accepted only for a project with no items. The name then becomes the
		' project name followed by the default sketch code extension.
		If sName = "" Then
			If prj.ProjectItems.Count > 0 Then
				MsgBox("Create sketch file: A name is required")
				Return False
			Else
				sName = prj.Name & processing.app.SketchBase.DefaultSketchCodeExtension
			End If
		End If

		' A project with no items is accepted whatever IsSketchProject returns. Any other project
		' must be a sketch project.
		If Not IsSketchProject(prj) And prj.ProjectItems.Count > 0 Then
			MsgBox("This 'add new file' function can only be used with an arduino sketch project")
			Return False
		End If

		Dim SketchFullName As String = ""
		' Once the project has items, its sketch file must be found, because the new files go in
		' that file's folder.
		If prj.ProjectItems.Count > 0 Then
			SketchFullName = GetSketchFullName(prj)
			If SketchFullName = "" And prj.ProjectItems.Count > 0 Then
				MsgBox("Sketch not found for 'add new file'. The first file added to a sketch project must have the same name as the project")
				Return False
			End If
		End If

		If SketchFullName <> "" Then
			Dim SketchFileInfo As New IO.FileInfo(SketchFullName)
			' When there is no sketch yet, the files go in the folder holding the project file.
			projDir = SketchFileInfo.Directory
		Else
			Dim ProjectFileInfo As New IO.FileInfo(prj.FullName)
			projDir = ProjectFileInfo.Directory
		End If

		AddAgainAnswer = False
		aExts = sExtensions.Split(";".ToCharArray)
		StringWriter = New IO.StringWriter
		' The instance name is the upper-cased name, unless the name ends in "class" in any case;
		' then it is the text before the last "class", in its original case. For example,
		' "MotorClass" gives class MotorClass with instance Motor, "motor" gives class motor with
		' instance MOTOR, and "my motor" gives my_motor and MY_MOTOR.
		sDefineBeginName = sName.ToUpper
		If sName.ToLower.EndsWith("class") Then
			sDefineBeginName = sName.Substring(0, sName.ToLower.LastIndexOf("class"))
		End If
		Dim sClassName As String = sName.Replace(" ", "_")
		sDefineBeginName = sDefineBeginName.Replace(" ", "_")

		' The StringWriter is shared by all passes of this call. With ".cpp;.h", the .cpp pass
		' fills it with the class declaration, and the later .h pass writes that declaration into
		' the header.
		For Each sExtension In aExts
			Dim projFileInfo As IO.FileInfo
			projFileInfo = New IO.FileInfo(projDir.FullName & "\" & sName & sExtension)
			If Not projFileInfo.Exists Then
				Dim projTextWriter As IO.StreamWriter
				projTextWriter = New IO.StreamWriter(projFileInfo.FullName)
				' ".c" also matches ".cpp", so both C and C++ sources get the placeholder lines
				' and an include of sName.h. That include keeps any spaces, unlike the class name.
				' An extension containing neither ".c" nor ".h" gets only the trailing blank line.
				If sExtension.ToLower.IndexOf(".c") > -1 Then
					projTextWriter.WriteLine("// ")
					projTextWriter.WriteLine("// ")
					projTextWriter.WriteLine("// ")
					projTextWriter.WriteLine("")
					projTextWriter.WriteLine("#include """ & sName & ".h""")
					projTextWriter.WriteLine("")
					' The .cpp gets the init definition and the global instance. The header text
					' gets the class with an extern declaration of that same instance.
					If sExtension.ToLower.IndexOf("cpp") > -1 Then
						StringWriter.WriteLine("class " & sClassName)
						StringWriter.WriteLine("{")
						StringWriter.WriteLine(" private:")
						StringWriter.WriteLine("")
						StringWriter.WriteLine("")
						StringWriter.WriteLine(" public:")
						StringWriter.WriteLine(vbTab & "void init();")
						StringWriter.WriteLine("};")
						StringWriter.WriteLine("")
						StringWriter.WriteLine("extern " & sClassName & " " & sDefineBeginName & ";")
						projTextWriter.WriteLine("void " & sClassName & "::init()")
						projTextWriter.WriteLine("{")
						projTextWriter.WriteLine("")
						projTextWriter.WriteLine("")
						projTextWriter.WriteLine("}")
						projTextWriter.WriteLine("")
						projTextWriter.WriteLine("")
						projTextWriter.WriteLine(sClassName & " " & sDefineBeginName & ";")
					End If
				End If
				' The include guard uses the upper-cased name with spaces as "_". For example,
				' "motor" gives "_MOTOR_h". The class declaration is present only if a .cpp pass
				' ran earlier in this call.
				If sExtension.ToLower.IndexOf(".h") > -1 Then
					projTextWriter.WriteLine("// " & sName & ".h")
					projTextWriter.WriteLine("")
					projTextWriter.WriteLine("#ifndef _" & sClassName.ToUpper & "_h")
					projTextWriter.WriteLine("#define _" & sClassName.ToUpper & "_h")
					projTextWriter.WriteLine("")
					projTextWriter.WriteLine("#if defined(ARDUINO) && ARDUINO >= 100")
					projTextWriter.WriteLine(vbTab & "#include ""Arduino.h""")
					projTextWriter.WriteLine("#else")
					projTextWriter.WriteLine(vbTab & "#include ""WProgram.h""")
					projTextWriter.WriteLine("#endif")
					projTextWriter.WriteLine("")
					' With ".c;.h" the writer is still empty here, so the header holds only the
					' guard and the Arduino include block.
					projTextWriter.Write(StringWriter.ToString)
					projTextWriter.WriteLine("")
					projTextWriter.WriteLine("#endif")
				End If
				projTextWriter.WriteLine()
				' Closing the writer flushes the template to disk before the file is added to the
				' project.
				projTextWriter.Close()

				Dim projItem As ProjectItem = Nothing
				Dim window As Window = Nothing

				' A failure while adding or opening the item is reported. The file written
				' above stays on disk.
				Try
					projItem = prj.ProjectItems.AddFromFile(projFileInfo.FullName)
					Try
						Dim codemodel As FileCodeModel = projItem.FileCodeModel
						' A failure to open the new file is reported, but the code still goes on
						' to the include and the final open below.
						window = projItem.Open(EnvDTE.Constants.vsViewKindCode)
						window.Activate()
					Catch ex As Exception
						MsgBox("Visual Micro: Unable to open new document" & projFileInfo.FullName)
					End Try
					If Not projItem Is Nothing Then
						' A new sketch code file only sets ProjectIntelliRefreshRequired. A header
						' also gets an include line in the sketch file.
						If sExtension.ToLower = ".pde" Or sExtension.ToLower = ".ino" Then
							ProjectIntelliRefreshRequired = True
						Else
							If sExtension.ToLower.IndexOf(".h") <> -1 Then
								Dim fileItem As ProjectItem = Nothing
								Try
									' Any failure of this lookup leaves fileItem Nothing, and then
									' no include is inserted.
									fileItem = prj.ProjectItems.Item(SketchFullName)
								Catch
								End Try
								If Not fileItem Is Nothing Then
									' The sketch file is opened when it is not already open,
									' before its code model is edited.
									If Not fileItem.IsOpen(EnvDTE.Constants.vsViewKindAny) Then
										Dim codemodel As FileCodeModel = fileItem.FileCodeModel
										window = fileItem.Open(EnvDTE.Constants.vsViewKindCode)
										window.Activate()
									End If
									Try
										' add header to arduino file
										Dim header = """" & projFileInfo.Name & """"
										With fileItem
											' The include goes before the first code element of
											' the sketch; for example, adding motor.h inserts
											' #include "motor.h". Exit Try stops after this single
											' insert. A sketch with no code elements gets no
											' include, and errors go only to the status bar.
											If .FileCodeModel.CodeElements.Count > 0 Then
												Dim element As CodeElement = .FileCodeModel.CodeElements.Item(1)
												Dim point As TextPoint = element.StartPointOf(vsCMPart.vsCMPartWhole, 0)
												point.CreateEditPoint.Insert("#include " & header & vbCrLf)
												Exit Try
											End If
										End With
									Catch ex As Exception
										AppObject.StatusBar.Text = ex.Message
									End Try
								End If
							End If
						End If

						' The new file is opened and activated last, so it ends as the active
						' window even if the sketch file was opened above.
						window = projItem.Open(EnvDTE.Constants.vsViewKindCode)
						window.Activate()
					End If
				Catch ex As Exception
					MsgBox(String.Concat("Unable to add new document ", projFileInfo.FullName, ": ", ex.Message))
				End Try

			End If

		Next
		Return AddAgainAnswer
	End Function

	''' <summary>
	''' Shows the unlicensed-debugger dialog only when DebugToolEnabled is False and
	''' Helper.RandomCanDo returns True.
	''' </summary>
	Public Sub ShowTryBuyNag()
		If Not DebugToolEnabled Then
			If Helper.RandomCanDo() Then
				AddinDialogs.UnlicensedDebuggerDialog()
			End If

		End If
	End Sub

	''' <summary>
	''' Several tags share each case, covering the standard, solution, file and project menu
	''' variants of one action. A tag with no case and no known prefix does nothing.
	''' </summary>
	Public Function ExecCmd(ByVal commandName As String) As Integer
		Dim tag As String = ""

		tag = AddInShared.TagOfCmdName(commandName)
		Select Case tag
			Case "SolutionOpenArduinoSketch", "FileAddExistingArduinoSketch"
				Dim SketchFileInfo As System.IO.FileInfo = processing.app.SketchUtils.OpenSketchFilePicker()

				' When the picker yields Nothing, nothing is opened.
				If Not SketchFileInfo Is Nothing Then
					OpenOrCreateSketch(SketchFileInfo.FullName)
				End If

			' This tag and "SketchOpenProject" are matched here so they don't reach Case Else, and
			' they take no action.
			Case "SolutionAddExistingArduinoSketch"
			Case "StandardNewArduinoSketch", "SolutionNewArduinoSketch", "FileAddNewArduinoSketch"

				Dim NewSketchFileInfo As System.IO.DirectoryInfo
				' A new sketch lives in a folder named after it under the sketchbook path, so that
				' path must be set first.
				If Processing.app.SketchBase.Preferences.getSketchbookPath = "" Then
					MsgBox("Please configure the location of arduino your sketch folders by running the arduino.exe once")
					Exit Function
				End If
				Dim sName As String
				sName = InputBox("Enter a name for the new sketch", "Create a new arduino sketch project?", , , )
				If sName Is Nothing Or sName = "" Then
					Exit Function
				End If
				UIYield()
				If Not processing.app.SketchBase.IsValidSketchFilename(sName) Then
					MsgBox("The sketch name must be less than 64 characters, must not start with a number and must not contain any spaces")
					Exit Function
				End If

				NewSketchFileInfo = New IO.DirectoryInfo(Processing.app.SketchBase.Preferences.getSketchbookPath & "\" & sName)
				' An existing folder is never written into. With OK, the code looks inside for
				' name.pde and then name.ino, and opens the first one found. Either way the
				' command ends.
				If NewSketchFileInfo.Exists Then
					Dim result As MsgBoxResult = MsgBox("A folder with this name already exists. Would you like to open the sketch if it exists?", MsgBoxStyle.OkCancel)
					If result = MsgBoxResult.Ok Then
						Dim DirInfo As IO.DirectoryInfo = NewSketchFileInfo
						Dim pdeFileInfo As New IO.FileInfo(NewSketchFileInfo.FullName & "\" & DirInfo.Name & ".pde")
						If Not pdeFileInfo.Exists Then
							pdeFileInfo = New IO.FileInfo(NewSketchFileInfo.FullName & "\" & DirInfo.Name & ".ino")
						End If
						If pdeFileInfo.Exists Then
							OpenOrCreateSketch(pdeFileInfo.FullName)
						End If
					End If
					Exit Function
				End If

				Try

					NewSketchFileInfo.Create()
					' The sketch file uses the default sketch code extension, but an existing
					' name.pde in the folder takes its place.
					Dim pdeFileInfo As New IO.FileInfo(NewSketchFileInfo.FullName & "\" & sName & Processing.app.SketchBase.DefaultSketchCodeExtension)
					If Not pdeFileInfo.Exists Then
						Dim sPd0FileInfo As New FileInfo(NewSketchFileInfo.FullName & "\" & sName & ".pde")
						If sPd0FileInfo.Exists Then
							pdeFileInfo = sPd0FileInfo
						End If
					End If
					' The setup/loop template and the project are created only when the sketch
					' file did not already exist. Any exception from the folder, file or project
					' steps is shown in one message.
					If Not pdeFileInfo.Exists Then
						Dim projTextWriter As IO.StreamWriter
						projTextWriter = New IO.StreamWriter(pdeFileInfo.FullName)
						projTextWriter.WriteLine("void setup()")
						projTextWriter.WriteLine("{")
						projTextWriter.WriteLine("")
						projTextWriter.WriteLine("  /* add setup code here */")
						projTextWriter.WriteLine("")
						projTextWriter.WriteLine("}")
						projTextWriter.WriteLine("")
						projTextWriter.WriteLine("void loop()")
						projTextWriter.WriteLine("{")
						projTextWriter.WriteLine("")
						projTextWriter.WriteLine("  /* add main program code here */")
						projTextWriter.WriteLine("")
						projTextWriter.WriteLine("}")
						projTextWriter.Flush()
						projTextWriter.Close()
						If Not CreateNewSketchProject(sName, pdeFileInfo) Then
							Exit Function
						End If
					End If
				Catch ex As Exception
					MsgBox("Unable to create new sketch" & vbCrLf & vbCrLf & ex.Message)
				End Try


			Case "ProjectNewPDE", "StandardAddItemArduinoCode", "ProjectMenuAddItemArduinoCode"
				Dim sExtension As String
				' The input is used as the file name; the only extension is the default sketch
				' code extension.
				sExtension = InputBox("Enter a name for the new arduino code file", "Visual Micro - Request name for new files")
				If sExtension = "" Then
					Exit Function
				End If
				UIYield()
				CreateNewProjectCodeFiles(sExtension, processing.app.SketchBase.DefaultSketchCodeExtension)
			Case "ProjectNewCppandH", "StandardAddItemArduinoCppCode", "ProjectMenuAddItemArduinoCppCode"
				Dim sName As String
				sName = InputBox("Enter a name for the new files", "Visual Micro - Request name for new files")
				If sName = "" Then
					Exit Function
				End If
				UIYield()
				' ".cpp" comes before ".h" so the class declaration built in the .cpp pass reaches
				' the header.
				CreateNewProjectCodeFiles(sName, ".cpp;.h")
			Case "ProjectNewCandH", "StandardAddItemArduinoCCode", "ProjectMenuAddItemArduinoCCode"
				Dim sName As String
				sName = InputBox("Enter a name for the new files", "Visual Micro - Request name for new files")
				If sName = "" Then
					Exit Function
				End If
				UIYield()
				CreateNewProjectCodeFiles(sName, ".c;.h")
			Case "ToolsReloadCurrentCore"
				ReloadMcuApiCore()
			Case "ToolsResetUI"
				' Any answer other than No continues.
				If vTaskDialog.Forms.VDialog.Show("Update or repair Visual Micro menu and tool bar commands." & vbCrLf &
										vbCrLf & "All unsaved changes will be saved then the ide will re-start." & vbCrLf & vbCrLf & "Continue?" _
										 & vbCrLf & vbCrLf & vbCrLf & vbCrLf & "Advanced user note" & vbCrLf & vbCrLf & "If you have customized the ide with your own bespoke commands based on " &
										vbCrLf & "Visual Micro commands then please save your settings in 'Tools>Options'" & vbCrLf & "before running this tool.",
										"Repair/Reset the Visual Micro User Interface?",
										MessageBoxButtons.YesNo) <> DialogResult.No Then
					' Runs only when Helper.VSStartUpPath is known. MicroManager.exe, from the
					' add-in assembly's folder, is started with the IDE start path, version, name
					' and full name, each quoted. Only then are all files saved and the IDE
					' closed.
					If Helper.VSStartUpPath <> "" Then
						Dim sAppName As String = "devenv.exe"

						Dim FileInfo As New IO.FileInfo(AppSettings.AssemblyLocation)

						Dim sdemoAppPath As String = FileInfo.DirectoryName & "\MicroManager.exe"
						Dim newProcess As New Process()
						newProcess.StartInfo.Arguments = "/ide_startpath """ & Helper.VSStartUpPath & """ /ide_ver """ & AppObject.Version & """ /ide_name """ & AppObject.Name & """ /ide_fullname """ & AppObject.FullName & """"
						newProcess.StartInfo.UseShellExecute = True
						newProcess.StartInfo.FileName = sdemoAppPath
						newProcess.Start()
						App.ExecuteCommand("File.SaveAll", "")
						AppObject.Quit()
					End If
				End If
			Case "ToolsBUYUpgrade"
				AddinDialogs.UnlicensedDebuggerDialog()

			Case "PlatformExplorer", "ToolsPlatformExplorer"
				ShowPlatformExplorerWindow()

			Case "SerialMonitor", "ToolsSerialMonitor", "ToolsSerialMonitor2"
				ShowSerialToolWindow("", "")
			Case "ToolsBurnBootloader"
				' A programmer must be selected. The compiler pane is cleared before burning, and
				' verbosity comes from the settings.
				If SelectedProgrammerName = "" Then
					MsgBox("Please select a programmer")
				Else
					CompilerWindowPaneReset()
					SketchEditor.BurnBootLoader(SelectedProgrammerName, AppSettings.CompilerVerbose)
				End If
			Case "SketchCompileUpload", "SelectedProjectUpload"
				CompileAndUpload(StartupOrActiveProject, False, False)
			Case "SketchCompile"
				Compile(StartupOrActiveProject, False)
			Case "SketchOpenProject"
			Case "LibsMenuRefresh"
				ReloadMcuApiCore()

			Case "SketchLaunchDebugTool"
				Try
					' The debug tool is gated on the license before any project check.
					If Not DebugToolEnabled Then
						AddinDialogs.UnlicensedDebuggerDialog()
						Exit Function
					End If

					Dim selectedProject As Project = StartupOrActiveProject
					If Not IsSketchProject(StartupOrActiveProject) Then Exit Function
					' The sketch is loaded into SketchEditor only when the editor has none, and
					' the board is taken from the project before loading.
					If SketchEditor.SketchFullName = "" Then
						Dim SketchFullName As String = GetSketchFullName(selectedProject)
						If SketchFullName = "" Then Exit Function
						SketchEditor.SelectedBoard = SelectedBoard(selectedProject)

						Dim sketchBuilder As SketchBuilder = SketchEditor.LoadSketch(SketchFullName)
					End If

					Dim oProgramSettings As ProgramConfiguration.ProgramSettings = Nothing
					Try
						oProgramSettings = New ProgramConfiguration.ProgramSettings(SketchEditor.SketchFullName, "Upload")
						' A missing debug.tool property only informs the user; the launch still
						' goes ahead.
						If oProgramSettings.GetBoardProperty("debug.tool") = "" Then
							MsgBox("A debug tool has not been assigned to this board or platform. You could try switching on the usb debugger if the current platform is supported.", vbInformation, TORVEZA_AppShortTitle)
						End If

					Catch ex As Exception
						' If the upload settings cannot be built, answering Yes passes Nothing to
						' LaunchDebuggerForLastBuild.
						If MsgBox("Unable to find information about the last upload. Would you like to attempt to upload the last build instead?", MsgBoxStyle.YesNo) = MsgBoxResult.No Then
							Exit Function
						End If
					End Try
					LaunchDebuggerForLastBuild(oProgramSettings)
				Catch ex As Exception
					' Any failure here goes to builderMessage rather than to a dialog.
					builderMessage("Error starting hardware debug tool " & ex.Message)
				End Try
			Case "SketchUploadLastBuild"
				UploadLastBuild()
			Case "SketchUploadWwwFiles"
				UploadWwwFiles()
			Case "ExecCmdShowAllToggle", "StandardAddItemShowAllFiles"
				ExecCmdShowAllToggle()
			Case "ToolsSetUploadUsingProgrammer"
				ResetLastStatusBarMessage()
				' Toggles the setting. Turning it on also highlights a hint in the status bar and
				' then blocks the calling thread for 2000 ms.
				If AppSettings.ProgrammerUploadUsing Then
					AppSettings.ProgrammerUploadUsing = False
				Else
					AppSettings.ProgrammerUploadUsing = True
					App.StatusBar.Text = "Untick this menu item for normal usb upload. Press F5 to upload."
					App.StatusBar.Highlight(True)
					Thread.Sleep(2000)
				End If
			Case Else
				' IndexOf(...) = 0 means the tag starts with the prefix. No prefix starts with
				' another (for example, "LibFolderUser_x" does not start with "LibFolder_"), so
				' the order does not decide the match. Only the board, serial port and programmer
				' selections reset the last status bar message first.
				If tag.IndexOf("LibFolder_") = 0 Then
					ExecCmdAddCustomLib(tag, True)
				ElseIf tag.IndexOf("LibFolderUser_") = 0 Then
					ExecCmdAddCustomLibUser(tag, True)
				ElseIf tag.IndexOf("LibFolderParent_") = 0 Then
					ExecCmdAddCustomLibParent(tag, True)
				ElseIf tag.IndexOf("Board_") = 0 Then
					ResetLastStatusBarMessage()
					ExecCmdBoardSelected(tag, False)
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

	End Function

	''' <summary>
	''' Each of the three forms is in its own Try, so one failing read, such as ToString on a
	''' Nothing value, does not skip the others. A property can therefore produce up to three trace
	''' lines.
	''' </summary>
	Private Sub TraceProperties(o As Object)
		For Each aProperty As [Property] In o.Properties
			Try
				traceMessage("Property: " & aProperty.Name & " = " & aProperty.Value.ToString())
			Catch ex As Exception
			End Try
			Try
				traceMessage("Property: " & aProperty.Name & " = " & aProperty.Object.Value.ToString())
			Catch ex As Exception
			End Try
			Try
				traceMessage("Property: " & aProperty.Name & " = " & aProperty.Object.GetType.ToString())
			Catch ex As Exception
			End Try
		Next
	End Sub
#Region "Message Consumer"

	''' <summary>
	''' Whitespace-only text is dropped. A call made off the control's thread re-enters this method
	''' on that thread through Invoke, which waits for it to finish. Text is trimmed before output,
	''' and pane errors are swallowed.
	''' </summary>
	Public Sub debugTextMsgMessage(ByVal s As String) Implements processing.app.debug.IdeMessageConsumer.debugTextMsgMessage
		If s.Trim = "" Then Exit Sub

		If ctlInvokable.InvokeRequired Then
			ctlInvokable.Invoke(New outputMessageConsumer(AddressOf debugTextMsgMessage), New Object() {s})
			Exit Sub
		End If
		Try
			DebugTextMsgOutputWindowPane.OutputString(s.Trim + System.Environment.NewLine)
		Catch ex As System.Exception
		End Try
	End Sub

	''' <summary>
	''' Adds a task-list item carrying the file and line. The description is the untrimmed text, and
	''' colindex is not used. Unlike the single-argument overload, this one does not move to the
	''' control's thread.
	''' </summary>
	Public Sub debugTextMsgMessage(ByVal s As String, fileName As String, linenum As Integer, colindex As Integer) Implements processing.app.debug.IdeMessageConsumer.debugTextMsgMessage
		If s.Trim = "" Then Exit Sub
		Try
			DebugTextMsgOutputWindowPane.OutputTaskItemString(s.Trim + System.Environment.NewLine, vsTaskPriority.vsTaskPriorityMedium, "Misc", vsTaskIcon.vsTaskIconNone, fileName, linenum, s, False)

		Catch ex As System.Exception
		End Try
	End Sub

	''' <summary>
	''' Same as the text-message overload, but it targets the trace pane.
	''' </summary>
	Public Sub debugTraceMessage(ByVal s As String, fileName As String, linenum As Integer, colindex As Integer) Implements processing.app.debug.IdeMessageConsumer.debugTraceMessage
		If s.Trim = "" Then Exit Sub
		Try
			DebugTraceOutputWindowPane.OutputTaskItemString(s.Trim + System.Environment.NewLine, vsTaskPriority.vsTaskPriorityMedium, "Misc", vsTaskIcon.vsTaskIconNone, fileName, linenum, s, False)
		Catch ex As System.Exception
		End Try
	End Sub

	''' <summary>
	''' Mirrors the single-argument text overload for the trace pane, including the move to the
	''' control's thread.
	''' </summary>
	Public Sub debugTraceMessage(ByVal s As String) Implements processing.app.debug.IdeMessageConsumer.debugTraceMessage
		If s.Trim = "" Then Exit Sub
		If ctlInvokable.InvokeRequired Then
			ctlInvokable.Invoke(New outputMessageConsumer(AddressOf debugTraceMessage), New Object() {s})
			Exit Sub
		End If
		Try
			DebugTraceOutputWindowPane.OutputString(s.Trim + System.Environment.NewLine)
		Catch ex As System.Exception
		End Try
	End Sub
#End Region
End Class
