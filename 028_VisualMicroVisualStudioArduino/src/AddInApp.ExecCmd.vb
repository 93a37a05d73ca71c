' Runs one add-in command: the command name becomes a tag through AddInShared.TagOfCmdName, and
' one large Select Case dispatches on that tag. Most branches flip a Boolean in AppSettings, or a
' "1"/"" project string property, and report the new state through builderMessage. Other branches
' prompt for names and create project files, open web pages through the shell, copy a library
' folder into the sketchbook, start builds or uploads, or pass prefixed tags for boards, ports,
' programmers and library folders to their own handlers. The branches share
' SketchBase.CurrentMCUApplication, SketchEditor, AppSettings and the build flags IsBusyBuilding
' and CancelBuildQueue. An outer Try turns any exception thrown by a branch into builder output.
#Region "Imports"

Imports Newtonsoft.Json
Imports System
Imports System.CodeDom.Compiler
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Drawing
Imports System.Dynamic
Imports System.IO
Imports System.Linq
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Threading
Imports System.Threading.Tasks
Imports System.Windows.Forms
Imports Microsoft.VisualBasic.ApplicationServices
Imports Microsoft.VisualBasic.CompilerServices
Imports Microsoft.VisualStudio
Imports Microsoft.VisualStudio.Shell
Imports Microsoft.VisualStudio.Shell.Interop
Imports Visual.Micro
Imports Visual.Micro.vTaskDialog.Forms
Imports Visual.Micro.TorneZaAPI
Imports Visual.Micro.debug
Imports Visual.Micro.Utils
#End Region

Partial Public Class AddInApp
	Inherits SketchAddInAppBase

	''' <summary>
	''' Every path ends with 0: the explicit Return 0 statements, and Exit Function, which leaves
	''' the Integer result at its default of 0. Callers therefore learn nothing about success from
	''' the return value, and all feedback goes through dialogs or builderMessage. Exit Select also
	''' falls through to the final Return 0. A tag that matches no Case and no prefix in Case Else
	''' is ignored without any message.
	''' </summary>
	Public Function ExecCmd(commandName As String) As Integer
		Dim tag As String = ""
		' The Select below matches the converted tag, not the raw command name. Several tags in
		' one Case line are aliases for the same action, such as menu, toolbar and
		' solution-explorer variants.
		tag = AddInShared.TagOfCmdName(commandName)
		Try

			Select Case tag

				' Help and web links all start from the same base address. Each tag then gets at
				' most one page suffix from the EndsWith tests below. The home tags match none of
				' the suffixes, so they open the bare base address.
				Case "VisualMicroHelpMicrochipStudio", "VisualMicroHelpDebugWalkthrough", "ToolsVisualMicroHelp", "ToolsVisualMicroHome", "VisualMicroHelp", "VisualMicroHelpForum", "VisualMicroHome", "VisualMicroBuyRenewOrDonate", "VisualMicroHelpAutoUpdate", "VisualMicroReleaseNotes", "HelpAddItemImportLocalSources", "HelpPortableProjectGuide"
					Dim url As String = "https://www.vendor-site.example/"
					' EndsWith is used rather than equality, so "ToolsVisualMicroHelp" and
					' "VisualMicroHelp" both reach the user guide. "VisualMicroHelpForum" does
					' not, because it ends in "Forum". No listed tag ends with two of the tested
					' suffixes, so no URL gets two page paths appended.
					If tag.EndsWith("VisualMicroHelp") Then
						url &= "page/User-Guide.aspx?doc=index"
						url &= "&ide=vs"
					End If

					If tag.EndsWith("BuyRenewOrDonate") Then
						url &= "page/shop.aspx?sr=ide"
					End If

					If tag.EndsWith("ReleaseNotes") Then
						url &= "page/Product-Version-History-Fixes-And-Additions.aspx"
					End If
					If tag.EndsWith("HelpForum") Then
						url &= "forums/"
					End If
					If tag.EndsWith("AutoUpdate") Then
						url &= "page/How-To-Configure-Auto-Update.aspx"
					End If

					If tag.EndsWith("HelpDebugWalkthrough") Then
						url &= "page/User-Guide.aspx?doc=Debugging-Walkthrough-Start.html"
					End If

					If tag.EndsWith("HelpAddItemImportLocalSources") Then
						url &= "page/Local-Project-Arduino-API-Source.aspx"
					End If
					If tag.EndsWith("VisualMicroHelpMicrochipStudio") Then
						url &= "page/Arduino-for-Atmel-Studio-7.aspx"
					End If
					If tag.EndsWith("HelpPortableProjectGuide") Then
						url &= "page/Special-Folders-and-Portability.aspx"
					End If

					' UseShellExecute = True makes the operating system open the URL with its
					' registered handler, normally the default browser. Without it, Process.Start
					' would treat the URL as an executable file name and throw, and the outer
					' Catch would report that.
					Dim p As New Process
					p.StartInfo.UseShellExecute = True
					p.StartInfo.FileName = url
					p.Start()

				Case "SolutionOpenArduinoSketch", "SolutionOpenArduinoSketch8bit", "FileAddExistingArduinoSketch", "SolutionOpenArduinoSketch2"
					Try
						' After the message the command ends, as the file picker needs an
						' application. Any error inside the check is swallowed.
						If DebugToolEnabled And SketchBase.CurrentMCUApplication Is Nothing Then
							vTaskDialog.Forms.VDialog.Show("This feature requires an ide application to be selected", VMICRO_AppShortTitle)
							Return 0
						End If
					Catch ex As Exception
					End Try
					' The picker receives the current application and the package. A Nothing
					' result means no file was chosen, and the command ends without opening
					' anything.
					Dim fi = SketchUtils.OpenSketchFilePicker(SketchBase.CurrentMCUApplication, Helper.VSPackage)
					If fi Is Nothing Then Return 0
					OpenOrCreateSketch(fi.FullName)

				Case "SolutionAddExistingArduinoSketch"

				Case "StandardNewArduinoSketch", "SolutionNewArduinoSketch", "SolutionNewArduinoSketch2", "FileAddNewArduinoSketch"

					' Creating a sketch needs a current application, because the sketchbook path
					' comes from it. The message shown depends on DebugToolEnabled, and only the
					' enabled case also opens the platform explorer window.
					If SketchBase.CurrentMCUApplication Is Nothing Then
						If DebugToolEnabled Then
							vTaskDialog.Forms.VDialog.Show("Please install Arduino compatible board packages (or an Arduino IDE location) using the Micro Explorer", VMICRO_AppShortTitle)
							ShowPlatformExplorerWindow()
						Else
							vTaskDialog.Forms.VDialog.Show("Please activate Tinkerbench using the Extensions>vMicro menu.", VMICRO_AppShortTitle)
						End If
						Exit Function
					End If

					' An empty sketchbook path would make the folder below resolve relative to
					' "\", so the command stops here instead.
					If SketchBase.CurrentMCUApplication.getSketchbookPath = "" Then
						vTaskDialog.Forms.VDialog.Show("Please configure the location of the Arduino sketchbook folder by running the arduino.exe once", VMICRO_AppShortTitle)
						Exit Function
					End If

					' InputBox returns "" when cancelled, so cancel and an empty name both end the
					' command. CleanNameForFileName runs before that test, so a name that cleans
					' down to "" also ends it.
					Dim SketchName = CleanNameForFileName(InputBox("Enter a name for the new Arduino project", "Create a new arduino sketch project?"))
					If SketchName Is Nothing Or SketchName = "" Then Exit Function

					UIYield()

					' For example, a sketchbook of C:\Sketches and a name of Blink give the folder
					' C:\Sketches\Blink.
					Dim di As New DirectoryInfo(SketchBase.CurrentMCUApplication.getSketchbookPath & "\" & SketchName)

					' An existing folder is never overwritten. With OK the code looks for
					' Blink\Blink.pde first and then Blink\Blink.ino, so .pde wins when both
					' exist. If neither file exists, nothing opens and no message is shown.
					If di.Exists Then
						If MsgBox("A folder with this name already exists. Would you like to open the sketch if it exists?", MsgBoxStyle.OkCancel) = MsgBoxResult.Ok Then
							Dim sketchFilename = New FileInfo(di.FullName & "\" & di.Name & ".pde")
							If Not sketchFilename.Exists Then
								sketchFilename = New FileInfo(di.FullName & "\" & di.Name & ".ino")
							End If
							If sketchFilename.Exists Then
								OpenOrCreateSketch(sketchFilename.FullName)
							End If
						End If
					Else
						' No folder or file is created in this branch. The command only records
						' the full target path in _SketchToAutoCreate.
						_SketchToAutoCreate = di.FullName
					End If

				Case "NewArduinoPortableSolutionCreate"

				' The same two guards as for a new sketch apply: a current application must exist
				' and its sketchbook path must be set.
				Case "SolutionNewPortableSolution"
					If SketchBase.CurrentMCUApplication Is Nothing Then
						If DebugToolEnabled Then
							vTaskDialog.Forms.VDialog.Show("Please install Arduino compatible board packages (or set an Arduino IDE location) using the Micro Explorer", VMICRO_AppShortTitle)
							ShowPlatformExplorerWindow()
						Else
							vTaskDialog.Forms.VDialog.Show("Please activate Tinkerbench using the Extensions>vMicro menu.", VMICRO_AppShortTitle)
						End If
						Exit Function
					End If

					If SketchBase.CurrentMCUApplication.getSketchbookPath = "" Then
						vTaskDialog.Forms.VDialog.Show("Please configure the location of the Arduino sketchbook folder by running the arduino.exe once", VMICRO_AppShortTitle)
						Exit Function
					End If

					UIYield()
					' ThrowIfNotOnUIThread throws if execution is not on the Visual Studio UI
					' thread after UIYield. That exception would reach the outer Catch before the
					' tool window is touched.
					ThreadHelper.ThrowIfNotOnUIThread()
					Helper.VSPackage.ShowMyToolWindowAsync()
					' The window control receives this AddInApp instance so it can call back into
					' it. This runs directly after ShowMyToolWindowAsync is started, because that
					' task is not awaited.
					Helper.VSPackage.ArduinoWindowControl.InjectAddInApp(Me)

				Case "ProjectNewPDE", "StandardAddItemArduinoCode", "ProjectMenuAddItemArduinoCode"
					Dim className = InputBox("Enter a name for the new Arduino .ino file", "Create a new Arduino .ino file")
					If className = "" Then Exit Function
					' Anything from the first dot onward is dropped, so "Motor.ino" becomes
					' "Motor" and "a.b.c" becomes "a". The extension always comes from
					' SketchBase.DefaultSketchCodeExtension.
					If className.IndexOf(".") > -1 Then
						className = className.Substring(0, className.IndexOf("."))
					End If
					UIYield()
					CreateNewProjectCodeFiles(className, SketchBase.DefaultSketchCodeExtension, False)

				Case "ToolsCreateCustomMIDebuggerJson"
					' Adds a board.txt whose body is a commented GDB template. Every setting line
					' starts with "#", so the template activates nothing until the user removes
					' the marks.
					CreateNewProjectBoardTXT("" + vbCrLf + vbCrLf +
						"## GDB:     Example..." + vbCrLf +
						"##          Arduino compatible GDB build variables can be used in conjunction with an optional debugger_launch.json" + vbCrLf +
						"##" + vbTab + vbTab + "    vNicro supports these settings as variables using the same as the microsoft mi json spec. " + vbCrLf +
						"##" + vbTab + vbTab + vbTab + vbTab + "for example:- $(debugServerPath) is the full ocd exe file name and path" + vbCrLf +
						"##" + vbTab + vbTab + vbTab + "Remove the # to activate these settings. This one variation of gdb + opencd as an example" + vbCrLf +
						"##" + vbTab + vbTab + vbTab + "Actual settings might differ for the various hardware." + vbCrLf +
						"##          Use 'vMicro>Compiler>Show Build Properties' to see existing build properties to assist" + vbCrLf +
						"##" + vbCrLf + vbCrLf +
						"#debug.tool=gdb" + vbCrLf +
						"#tools.gdb.pre_init.tool=openocd" + vbCrLf +
						"#tools.gdb.cmd=arm-none-eabi-gdb.exe" + vbCrLf +
						"#tools.gdb.path={runtime.tools.arm-none-eabi-gcc.path}/bin" + vbCrLf +
						"#tools.gdb.pattern=""{path}/{cmd}"" -interpreter=mi -d ""{build.project_path}""" + vbCrLf +
						"#tools.gdb.openocd.cmd=bin-64/openocd.exe" + vbCrLf +
						"#tools.gdb.openocd.path={runtime.vm.ide.tools.openocd.path}" + vbCrLf +
						"#tools.gdb.openocd.params.verbose=-d2" + vbCrLf +
						"#tools.gdb.openocd.args={params.verbose} -s""{path}/scripts/"" -f ""board/your_OCD_BOARD.cfg""")

					'now that we have a default gdb branch defined lets also define vmdebugger too
					CreateLocalCustomMIDebugger()

				Case "StandardAddItemArduinoBoardTXT"
					' Same board.txt creation as the debugger template above, but with an empty
					' body.
					CreateNewProjectBoardTXT("")

				Case "StandardAddItemArduinoLibrary"
					Dim libName = InputBox("Enter a name for the new Arduino library")
					' Unlike the sketch name, the library name is not cleaned; only an empty or
					' cancelled entry stops the command.
					If libName = "" Then Exit Function

					UIYield()
					' The extension list is one semicolon-separated string, so ".cpp;.h" asks for
					' a source and header pair.
					CreateNewProjectLibrary(libName, ".cpp;.h", False)

				Case "ProjectNewCppandH", "StandardAddItemArduinoCppCode", "ProjectMenuAddItemArduinoCppCode", "StandardAddItemArduinoCppClass", "ProjectAddItemArduinoCppClass"
					Dim className = InputBox("Enter a name for the new Arduino .cpp file", "Create new Arduino .cpp file and header")
					If className = "" Then Exit Function
					UIYield()
					Dim addClass As Boolean = False
					' Only the two "Class" tags set addClass. The plain .cpp tags create the same
					' .cpp/.h pair without a class.
					If tag = "StandardAddItemArduinoCppClass" Or tag = "ProjectAddItemArduinoCppClass" Then
						addClass = True
					End If
					CreateNewProjectCodeFiles(className, ".cpp;.h", addClass)

				Case "StandardAddItemArduinoSCode"
					Dim className = InputBox("Enter a name for the new .s file", "Create new Arduino assembler .s file")
					If className = "" Then Exit Function
					UIYield()
					CreateNewProjectCodeFiles(className, ".s", False)

				Case "ProjectNewCandH", "StandardAddItemArduinoCCode", "ProjectMenuAddItemArduinoCCode"
					Dim className = InputBox("Enter a name for the new .c file", "Create new Arduino .c file and header")
					If className = "" Then Exit Function
					UIYield()
					CreateNewProjectCodeFiles(className, ".c;.h", False)

				' The flag is inverted relative to the message. Setting
				' MicroDebugDefaultBreakPause to False turns trace-only mode On, and True turns it
				' Off. The new state only applies to the next debug compile and upload.
				Case "ToolsDefaultDebugBreakPause"
					If AppSettings.MicroDebugDefaultBreakPause Then
						AppSettings.MicroDebugDefaultBreakPause = False
						builderMessage("Trace only mode is On. The debugger will never break, regardless of breakpoint settings. This setting will take effect after the next debug compile and upload")
					Else
						AppSettings.MicroDebugDefaultBreakPause = True
						builderMessage("Trace only mode is Off. The debugger will break if required by a breakpoint(s).This setting will take effect after the Next debug compile And upload")
					End If

				Case "ToolsAllowLibraryDebugging"
					' The blank message separates this output from earlier builder lines.
					builderMessage(" ")
					If AppSettings.MicroDebugDefaultAllowLibraryDebugging Then
						AppSettings.MicroDebugDefaultAllowLibraryDebugging = False
						builderMessage("Library Debugging Off. Library code will be compiled from source.")
					Else
						AppSettings.MicroDebugDefaultAllowLibraryDebugging = True
						builderMessage("Library Debugging On. Library code will be compiled from a copy located in the temp build folder.")
					End If

					' The setting changes where library code is compiled from. For the active
					' sketch project, the last build temp is therefore cleared. Errors from that
					' cleanup are ignored, because the toggle itself has already been saved.
					Dim project As EnvDTE.Project = ActiveProject
					If project Is Nothing Then Exit Function
					Try
						If IsSketchProject(project) Then
							ProjectCleanLastBuildTemp(project, False)
						End If

					Catch ex As Exception
					End Try

				Case "ToolsDebugVisualDigitalPins"

					Dim project As EnvDTE.Project = ActiveProject
					If project Is Nothing Then Exit Function
					' Pin and monitor views are stored per project as strings. "1" means on, and
					' "" means off. Any value other than "1" counts as off and becomes "1" when
					' toggled. The four cases below follow the same pattern with their own
					' property names.
					If GetProjectStringProperty("debug.view.DigitalPins", project) = "1" Then
						SetProjectStringProperty("debug.view.DigitalPins", project, "")
					Else
						SetProjectStringProperty("debug.view.DigitalPins", project, "1")
					End If

				Case "ToolsDebugVisualRunDigitalMonitorOnAllBP"

					Dim project As EnvDTE.Project = ActiveProject
					If project Is Nothing Then Exit Function
					If GetProjectStringProperty("debug.view.RunDigitalMonitorsOnAllBP", project) = "1" Then
						SetProjectStringProperty("debug.view.RunDigitalMonitorsOnAllBP", project, "")
					Else
						SetProjectStringProperty("debug.view.RunDigitalMonitorsOnAllBP", project, "1")

					End If

				Case "ToolsDebugVisualRunAnalogMonitorOnAllBP"

					Dim project As EnvDTE.Project = ActiveProject
					If project Is Nothing Then Exit Function
					If GetProjectStringProperty("debug.view.RunAnalogMonitorsOnAllBP", project) = "1" Then
						SetProjectStringProperty("debug.view.RunAnalogMonitorsOnAllBP", project, "")
					Else
						SetProjectStringProperty("debug.view.RunAnalogMonitorsOnAllBP", project, "1")
					End If


				Case "ToolsDebugVisualAnalogPins"

					Dim project As EnvDTE.Project = ActiveProject
					If project Is Nothing Then Exit Function

					If GetProjectStringProperty("debug.view.AnalogPins", project) = "1" Then
						SetProjectStringProperty("debug.view.AnalogPins", project, "")
					Else
						SetProjectStringProperty("debug.view.AnalogPins", project, "1")
					End If


				Case "ToolsDebugVisualFreeMemory"

					Dim project As EnvDTE.Project = ActiveProject
					If project Is Nothing Then Exit Function

					If GetProjectStringProperty("debug.view.FreeMemory", project) = "1" Then
						SetProjectStringProperty("debug.view.FreeMemory", project, "")
					Else
						SetProjectStringProperty("debug.view.FreeMemory", project, "1")
					End If

				' The next three cases are plain global flips with no message; the new value is
				' only visible through AppSettings.
				Case "ToolsDefaultDebugInBreakLiveView"
					If AppSettings.MicroDebugDefaultInBreakLiveView Then
						AppSettings.MicroDebugDefaultInBreakLiveView = False
					Else
						AppSettings.MicroDebugDefaultInBreakLiveView = True
					End If

				Case "ToolsDefaultDebugPerfStats"
					If AppSettings.MicroDebugDefaultPerfStats Then
						AppSettings.MicroDebugDefaultPerfStats = False
					Else
						AppSettings.MicroDebugDefaultPerfStats = True
					End If

				Case "ToolsDefaultDebugDelayOrDTR"
					If AppSettings.MicroDebugDefaultDebugDelayOrDTR Then
						AppSettings.MicroDebugDefaultDebugDelayOrDTR = False
					Else
						AppSettings.MicroDebugDefaultDebugDelayOrDTR = True
					End If


				Case "ToolsDefaultDebugFullSpeedNoThrottle"
					' Turning full speed off prints two tips. Turning it on first shows a modal
					' message box with the warnings and only then writes the builder message.
					If AppSettings.MicroDebugDefaultFullSpeedNoThrottle = True Then
						AppSettings.MicroDebugDefaultFullSpeedNoThrottle = False
						builderMessage("The debugger will use the advanced message trottling settings Of the active project.")
						builderMessage(" tip: To debug time critical applications this option must be enabled or the project property called 'Throttle Enabled' must be False.")
					Else
						AppSettings.MicroDebugDefaultFullSpeedNoThrottle = True
						MsgBox("High volumes of trace messages (and/or use of visualizations) might cause the debug display to fall behind real-time and pc cpu usage will be impacted." & vbCrLf & vbCrLf &
							"Tips:" & vbCrLf & vbCrLf &
							"Use conditional or timed trace points to limit the rate of debug messages." & vbCrLf & vbCrLf &
							"With some micro-controllers, auto-reset during upload might fail when the Serial port is heavily used (flooded) with messages." & vbCrLf & vbCrLf &
							"Flooding the pc with debug messages can overload the pc (become sluggish). In this case, stop the debugger by ensuring the Serial (terminal) tool window is closed (or disconected). Then change the tacepoint settings and upload again." & vbCrLf & vbCrLf &
							"Full speed debug is required for time critical applications or debug in ISR code." & vbCrLf & vbCrLf &
							"Enabling this property overrides the 'Throttle Enabled' advanced project property.", MsgBoxStyle.OkOnly, "Full speed debugging is now enabled.")
						builderMessage("Full speed debug has been enabled. To prevent the debugger display from falling behind real-time, try to avoid trace messages in fast loops for long periods of time")

					End If

				Case "ToolsCompilerWarnings"
					' The three warning options are independent. General, library and core
					' warnings each have their own AppSettings flag, so turning one on does not
					' change the others.
					If AppSettings.CompilerVerboseWarnings Then
						AppSettings.CompilerVerboseWarnings = False
						builderMessage("Compiler warnings are Off")
					Else
						AppSettings.CompilerVerboseWarnings = True
						builderMessage("Compiler warnings are On")
					End If

				Case "ToolsCompilerWarningsLibrary"
					If AppSettings.CompilerVerboseWarningsLibrary Then
						AppSettings.CompilerVerboseWarningsLibrary = False
						builderMessage("Compiler warnings for library sources are Off")
					Else
						AppSettings.CompilerVerboseWarningsLibrary = True
						builderMessage("Compiler warnings for library sources are On")
					End If

				Case "ToolsCompilerWarningsCore"
					If AppSettings.CompilerVerboseWarningsCore Then
						AppSettings.CompilerVerboseWarningsCore = False
						builderMessage("Compiler warnings for core hardware sources are Off")
					Else
						AppSettings.CompilerVerboseWarningsCore = True
						builderMessage("Compiler warnings for core hardware sources are On")
					End If

				Case "PublishLibraryToSketchBook"  'atmel studio
					Try
						Dim sourceMCU As String = ""
						' The source folder of the library is found from the selected Solution
						' Explorer node. A node with children is treated as the library folder,
						' and a leaf is treated as a file inside it.
						Dim selectedItem = GetSelectedSolutionExplorerItem()
						With selectedItem.UIHierarchyItems
							If .Count > 0 Then
								' For a folder node the source is the directory of its
								' library.properties child. If that lookup yields Nothing,
								' sourceMCU stays "" and the command ends with the
								' unsupported-path message.
								If Not .Item("library.properties") Is Nothing Then
									sourceMCU = Path.GetDirectoryName(CType(.Item("library.properties").Object, EnvDTE.ProjectItem).FileNames(0))
								End If
							Else
								' For a file node, the source is the directory of its first file
								' name. If that directory is named "src", the code goes up one
								' level. For example, MyLib\src\a.cpp gives MyLib\src and then
								' MyLib.
								sourceMCU = Path.GetDirectoryName(CType(selectedItem.Object, EnvDTE.ProjectItem).FileNames(0))
								If Path.GetFileNameWithoutExtension(sourceMCU) = "src" Then
									sourceMCU = New DirectoryInfo(sourceMCU).Parent.FullName
								End If
								Dim di As New DirectoryInfo(sourceMCU)
								' library.properties must sit directly in the resolved folder. The
								' search is not recursive, so the folder is rejected otherwise.
								If di.GetFiles("library.properties").Count() = 0 Then
									builderMessage("This is not an Arduino Library")
									Exit Function
								End If
							End If
						End With


						If sourceMCU <> "" Then
							' GetFileName takes the last folder name as the library name.
							' A dotted folder name is kept whole, so "Lib.v2" stays
							' "Lib.v2".
							Dim libName = Path.GetFileName(sourceMCU)
							' The destination is the sketchbook libraries folder plus the library
							' name. For example, sourceMCU ending in MyLib publishes to
							' <libraries>\MyLib.
							Dim destination = Path.Combine(SketchBase.CurrentMCUApplication.getSketchbookLibrariesFolder.FullName, libName)

							builderMessage("Publish Library: " & libName & " : " & sourceMCU & " to " & destination)
							Dim ld As New DirectoryInfo(destination)
							' An existing destination is copied out before anything is
							' overwritten. The copy goes to
							' <sketchbook>\_lib_bak\<lib>\<filetime>\<lib>.
							' DateTime.Now.ToFileTime() counts 100-nanosecond ticks, so each
							' publish gets its own backup folder.
							If ld.Exists Then
								'backup
								Dim backupFolder = SketchBase.CurrentMCUApplication.getSketchbookPath() & "\_lib_bak\" & libName & "\" & DateTime.Now.ToFileTime().ToString() & "\" & libName
								Dim bdi As New DirectoryInfo(backupFolder)
								For Each filepath As String In Directory.GetFiles(destination, "*.*", SearchOption.AllDirectories)
									' Each file's path is rebuilt under the backup root by
									' swapping the destination path for the backup folder. For
									' example, <dest>\src\x.h becomes <backup>\src\x.h. Missing
									' subfolders are created first, so File.Copy does not fail on
									' a missing directory.
									Dim backupFilePath As String = filepath.Replace(destination, backupFolder)
									Dim backupFileDirectoryPath As String = Path.GetDirectoryName(backupFilePath)
									If Not Directory.Exists(backupFileDirectoryPath) Then Directory.CreateDirectory(backupFileDirectoryPath)
									builderMessage("Backing up " & filepath & " to " & backupFilePath)
									File.Copy(filepath, backupFilePath, True)
								Next
							End If
							builderMessage("")
							Dim di2 As New DirectoryInfo(destination)
							' All files under the source are copied with overwrite. Nothing in the
							' destination is deleted, so files that exist only in the destination
							' stay there alongside the published ones.
							For Each filepath As String In Directory.GetFiles(sourceMCU, "*.*", SearchOption.AllDirectories)
								Dim newFilePath As String = filepath.Replace(sourceMCU, destination)
								Dim newFileDirectoryPath As String = Path.GetDirectoryName(newFilePath)
								If Not Directory.Exists(newFileDirectoryPath) Then Directory.CreateDirectory(newFileDirectoryPath)
								builderMessage("Copying " & filepath & " to " & newFilePath)
								File.Copy(filepath, newFilePath, True)
							Next
							builderMessage("Library " & libName & " has been pulished. Building other Arduino projects will allow the new library code to be detected.")
							Try
								' The API core is reloaded so the new library becomes visible. A
								' failure there is ignored, and the publish still stands as
								' reported above.
								ReloadMcuApiCore()
							Catch
							End Try
						Else
							builderMessage("Unsupported Arduino Library path")
						End If
					Catch ex As Exception
						' Any exception during lookup, backup or copy ends the publish here. Files
						' copied before the failure stay in place.
						builderMessage("Error copying library to destination: " & ex.Message)
					End Try

				Case "ToolsUploadVerbose"
					If AppSettings.UploadVerbose Then
						AppSettings.UploadVerbose = False
					Else
						AppSettings.UploadVerbose = True
					End If

				Case "ToolsUploadVerify"
					If AppSettings.UploadVerify Then
						AppSettings.UploadVerify = False
					Else
						AppSettings.UploadVerify = True
					End If


				Case "ToolsUploadAutoOpenSerialMonitor"
					If AppSettings.UploadAutoOpenSerialMonitor Then
						AppSettings.UploadAutoOpenSerialMonitor = False
					Else
						AppSettings.UploadAutoOpenSerialMonitor = True
					End If

				Case "ToolsVerboseMessages"
					If AppSettings.CompilerVerbose Then
						AppSettings.CompilerVerbose = False
						builderMessage("Verbose messages are Off")
					Else
						AppSettings.CompilerVerbose = True
						builderMessage("Verbose message are On")
					End If

				Case "CompilerStopOnError"
					If AppSettings.CompilerStopOnError Then
						AppSettings.CompilerStopOnError = False
					Else
						AppSettings.CompilerStopOnError = True
					End If

				Case "CompilerShowBuildFolder"
					If AppSettings.CompilerShowBuildFolder Then
						AppSettings.CompilerShowBuildFolder = False
					Else
						AppSettings.CompilerShowBuildFolder = True
					End If

				Case "CompilerShowBuildProperties"
					If AppSettings.CompilerShowBuildProperties Then
						AppSettings.CompilerShowBuildProperties = False
					Else
						AppSettings.CompilerShowBuildProperties = True
					End If

				Case "CompilerExportBinary"

				Case "CompilerIncludeProjectFolder"

					' The flag is saved before the project check. With no active project the
					' toggle still persists, but the board preference and IntelliSense are not
					' updated.
					If AppSettings.CompilerIncludeProjectFolder Then
						AppSettings.CompilerIncludeProjectFolder = False
					Else
						AppSettings.CompilerIncludeProjectFolder = True
					End If

					Try
						Dim sp = ActiveProject
						If sp Is Nothing Then Exit Function
						' IIf gives "true" when the option is on and "" when it is off. That value
						' goes straight into compiler.always_include_sketchfolder for the current
						' board preferences, and IntelliSense of the active sketch is then
						' refreshed to match.
						SketchEditor.boardPreferences.put("compiler.always_include_sketchfolder", IIf(AppSettings.CompilerIncludeProjectFolder, "true", ""))
						RefreshIntellisenseOfSketch(sp, Nothing)
					Catch ex As Exception
					End Try

				Case "CompilerIncludeLibraryLocations"
					If AppSettings.CompilerIncludeLibraryLocations Then
						AppSettings.CompilerIncludeLibraryLocations = False
					Else
						AppSettings.CompilerIncludeLibraryLocations = True
					End If

				Case "CompilerIncludeSharedProjectFolders"
					If AppSettings.CompilerIncludeSharedProjectFolders Then
						AppSettings.CompilerIncludeSharedProjectFolders = False
					Else
						AppSettings.CompilerIncludeSharedProjectFolders = True
					End If

				Case "CompilerSharedCoresCache"
					If AppSettings.CompilerSharedCoresCache Then
						AppSettings.CompilerSharedCoresCache = False
						builderMessage("Information: Each project will use a private cache for cores")
						Try
							If Directory.Exists(SketchBase.SharedCoresCachePathRoot) Then
								Directory.Delete(SketchBase.SharedCoresCachePathRoot, True)
							End If
						Catch ex As Exception
							builderMessage(" Unable to fully clear the cache. The cache folder can be removed manually: file:///" & New Uri(SketchBase.SharedCoresCachePathRoot).AbsolutePath.ToString())
						End Try
					Else
						AppSettings.CompilerSharedCoresCache = True
						builderMessage("Information: Projects of similar architecture and settings will share a core")
						builderMessage(" The shared cache will be maintained in: " & SketchBase.SharedCoresCachePathRoot)
					End If

				Case "CompilerBuildInProjectIntermediate"
					' The tag name differs from the setting it flips:
					' CompilerBuildInProjectBuildFolder. The warning about the intermediate
					' directory is shown only when the option is turned on.
					If AppSettings.CompilerBuildInProjectBuildFolder Then
						AppSettings.CompilerBuildInProjectBuildFolder = False
					Else
						AppSettings.CompilerBuildInProjectBuildFolder = True
						builderMessage("WARNING: In Visual Studio, ensure that the 'Project>Intermediate Directory' is valid and does not point to a location in or below any project.")
					End If

				Case "CompilerCopyOutputToProject"
					If AppSettings.CompilerCopyOutputToProject Then
						AppSettings.CompilerCopyOutputToProject = False
						builderMessage("Information: Build output will not be copied to the 'Project>Intermediate Directory'. ")
						builderMessage("    Tip: Switch on 'vMicro>Compiler>Show Build Folder' to see a builder message with link to the build output temp folder.")
					Else
						AppSettings.CompilerCopyOutputToProject = True
						builderMessage("Information: After each build in Visual Studio the build output will be copied to 'Project>Property Pages>Intermediate Directory'. In Atmel Studio this will be the 'Project Propery Pages>Build Folder'.")
					End If

				Case "CompilerExportCombinedProjectSourcesAsZipAuto"
					If AppSettings.CompilerExportCombinedProjectZipAuto Then
						AppSettings.CompilerExportCombinedProjectZipAuto = False
					Else
						AppSettings.CompilerExportCombinedProjectZipAuto = True
					End If

				Case "CompilerExportWebDebugger"
					If AppSettings.CompilerExportWebDebugger Then
						AppSettings.CompilerExportWebDebugger = False
					Else
						AppSettings.CompilerExportWebDebugger = True
						builderMessage("Information: After each build that includes Serial Debugging,  the files required to run the web debugger externally will be copied to the '__vm\web debugger' folder")
						builderMessage("               The extact location of the web debugger folder will be shown at the end of each output.")
						builderMessage("               tip: CTRL+Click on paths in the output window to view or run them.")
					End If

				Case "CompilerExportBinaryAuto"
					If AppSettings.CompilerExportBinaryAuto Then
						AppSettings.CompilerExportBinaryAuto = False
					Else
						AppSettings.CompilerExportBinaryAuto = True
						builderMessage("Information: After each build the final export will be to the Project>Property Pages>Output Directory")
						builderMessage("               If empty then export will be to the current project folder.")
					End If

				Case "ToolsToolsOptions"
					' Opens the Visual Studio Tools Options dialog through the DTE command, with
					' no arguments.
					_applicationObject.ExecuteCommand("Tools.Options", "")

				Case "ToolsTutorialMode"
					If AppSettings.MicroTutorialMode Then
						AppSettings.MicroTutorialMode = False
						builderMessage("Tutorial mode Is Off.")

					Else
						AppSettings.MicroTutorialMode = True
						builderMessage("Tutorial mode Is On. An example debugger breakpoint will be created if breakpoints do Not exist. More help messages And options for learners will be available.")
					End If

				Case "DeActivateLicense"

					' Deactivation is only offered when DebugToolEnabled is set. Otherwise a
					' single message says there is nothing to deactivate.
					If DebugToolEnabled Then

						builderMessage("Make sure you have a copy of your license key stored safely!")

						If MessageBox.Show("Are you sure you want to remove your license from this machine?", "Remove Tinkerbench License?", MessageBoxButtons.YesNo) = DialogResult.Yes Then

							Try
								Dim key As String = ProductManager.getLicenseKey(PRODUCTID_BASIC_DEBUGGER)

								' The result is a status string. An "OK::" prefix means success.
								' Anything else is shown with any "ERR::" text stripped, and the
								' enabled state is left as it was.
								Dim result As String = ProductManager.DeActivateProductFully(PRODUCTID_BASIC_DEBUGGER, key)
								If result.StartsWith("OK::") Then

									' After success the debugger is marked disabled in memory, and
									' the deactivation time is stored in
									' AppSettings.DeActivatedCheckDateTime.
									DebugToolEnabled = False
									builderMessage(String.Format("Your License has been removed from this machine [{0}]", key))
									builderMessage("If you want to Uninstall the Tinkerbench Extension please see:")
									builderMessage("https://www.vendor-site.example/page/How-to-uninstall-the-arduino-addin-for-visual-studio.aspx")
									AppSettings.DeActivatedCheckDateTime = Now

								Else
									builderMessage(result.Replace("ERR::", ""))
									builderMessage("Your License has not been De-Activated.")
								End If

							Catch exc As Exception
								builderMessage(exc.Message)
								builderMessage("Your License has not been De-Activated.")
								builderMessage("Something went wrong de-activating your license.  Please contact support with this output.")
							End Try
						End If

					Else
						builderMessage("There is no Active License to de-Activate")
					End If

				Case "ToolsAlwaysUseVisualStudioDebugger"
					If AppSettings.DebuggerGdbEnabled Then
						AppSettings.DebuggerGdbEnabled = False
						builderMessage("Tinkerbench will provide a software debugger if the hardware is supported (contact our forum for new hardware requests)")
					Else
						AppSettings.DebuggerGdbEnabled = True
						builderMessage("Visual Studio will provide GDB debugging")
					End If
					' Both directions change which debugger applies, so both set
					' ProjectIntelliRefreshRequired and RequireInvalidateUI after the flip.
					ProjectIntelliRefreshRequired = True
					RequireInvalidateUI = True


				Case "ToolsInstallVisualMicroGDBDebugger"
					' The page address includes AppObject.Version, so the page can match the
					' running Visual Studio version.
					ShowWebPageInNewWindow("https://www.vendor-site.example/page/Install-Arduino-GDB-for-Visual-Studio.aspx?vs_ver=" & AppObject.Version)

				Case "ToolsAlwaysUseDebugger"

					If AppSettings.DebuggerAutoEnable Then
						AppSettings.DebuggerAutoEnable = False
						builderMessage("tip: To use soft debugging, either 'Automatic Debugging' must be enabled and the 'Debug' configuration selected OR select 'vMicro>Debugger>Debug>Serial'. Read more https://www.vendor-site.example/page/User-Guide.aspx?doc=Project-Properties-Reference.html)")
					Else
						AppSettings.DebuggerAutoEnable = True
						builderMessage("tip: The soft/serial debugger will automatically be enabled if the configuration name contains 'Debug'. Altenatively, you can enable 'vMicro>Debugger>Debug>Serial'")
					End If


				Case "ToolsSelectedGetCATID"
					ShowSelectedCATID()

				Case "ToolsReloadCurrentCore"
					Try
						ReloadMcuApiCore()
					Catch
					End Try


				Case "ToolsConfigurationManager", "ToolsConfigurationManagerIfNoBoards"
					Dim mcuDialogs = New AddinDialogs()

					Dim selectedDefaultApp = ""
					' The dialog is preselected with the current application's name when there is
					' one. Otherwise DefaultMcuAppKey stays at whatever AddinDialogs sets by
					' default.
					If SketchBase.CurrentMCUApplication IsNot Nothing Then
						selectedDefaultApp = SketchBase.CurrentMCUApplication.getName()
						mcuDialogs.DefaultMcuAppKey = selectedDefaultApp
					End If

					mcuDialogs.ConfigurePluginDialog()
					' Only a confirmed change marks McuAppConfigChanged and calls
					' OnAddInPropertiesChanged with a fresh AddInToolsOptions. Closing the dialog
					' without changes has no side effects.
					If (mcuDialogs.AppConfigHasChanged) Then
						McuAppConfigChanged = True
						OnAddInPropertiesChanged(New AddInToolsOptions())
					End If

				Case "ToolsAutoHideBoardsBarUI"
					CommandBarToggleAutoHideBoards(False)

				Case "ToolsAutoHideBoardOptionsBarUI"
					CommandBarToggleAutoHideBoardOptions(False)

				Case "ToolsAutoHideBoardDebugOptionsBarUI"
					CommandBarToggleAutoHideBoardDebugOptions(False)

				Case "ToolsAutoHideProgrammersBarUI"
					CommandBarToggleAutoHideProgrammersBar(False)

				Case "ToolsAllowSolutionLibraryClone"
					' Turning solution or project cloning off also clears
					' CloneVersionNumberWithLibraries. Turning it on requires Yes to the
					' shared-library warning; No opens the help and leaves the option off. The
					' next three cases use the same confirmation pattern.
					If AppSettings.CloneSolutionLibrarySharedProjectWhenSelected Then
						AppSettings.CloneSolutionLibrarySharedProjectWhenSelected = False
						AppSettings.CloneVersionNumberWithLibraries = False
					Else
						If MessageBox.Show(MsgAboutSharedLibs, "Warning: Advanced Use", MessageBoxButtons.YesNo) = DialogResult.No Then
							HelpAboutSharedLibs()
						Else
							AppSettings.CloneSolutionLibrarySharedProjectWhenSelected = True
						End If
					End If

				Case "ToolsAllowProjectLibraryClone"
					If AppSettings.CloneProjectLibrarySharedProjectWhenSelected Then
						AppSettings.CloneProjectLibrarySharedProjectWhenSelected = False
						AppSettings.CloneVersionNumberWithLibraries = False
					Else
						If MessageBox.Show(MsgAboutSharedLibs, "Warning: Advanced Use", MessageBoxButtons.YesNo) = DialogResult.No Then
							HelpAboutSharedLibs()
						Else
							AppSettings.CloneProjectLibrarySharedProjectWhenSelected = True
						End If
					End If

				Case "ToolsAllowVersionLibraryClone"

					If AppSettings.CloneVersionNumberWithLibraries Then
						AppSettings.CloneVersionNumberWithLibraries = False
					Else

						If MessageBox.Show(MsgAboutSharedLibs, "Warning: Advanced Use", MessageBoxButtons.YesNo) = DialogResult.No Then
							HelpAboutSharedLibs()
						Else
							AppSettings.CloneVersionNumberWithLibraries = True
						End If
					End If

				Case "ToolsAllowLibraryEditAndDebug"
					If AppSettings.CreateLibrarySharedProjectWhenSelected Then
						AppSettings.CreateLibrarySharedProjectWhenSelected = False
					Else
						If MessageBox.Show(MsgAboutSharedLibs, "Warning: Advanced Use", MessageBoxButtons.YesNo) = DialogResult.No Then
							HelpAboutSharedLibs()
						Else
							AppSettings.CreateLibrarySharedProjectWhenSelected = True
						End If
					End If


				Case "ToolsActiveCodeHasDebugStartPriority"
					If AppSettings.AlwaysDebugStartCodeEditorProject Then
						AppSettings.AlwaysDebugStartCodeEditorProject = False
					Else
						AppSettings.AlwaysDebugStartCodeEditorProject = True
					End If


				Case "ToolsActiveCodeTakesPriority"
					If AppSettings.AlwaysBuildCodeEditorProject Then
						AppSettings.AlwaysBuildCodeEditorProject = False
					Else
						AppSettings.AlwaysBuildCodeEditorProject = True
					End If


				Case "ToolsIDEFastStart"
					If AppSettings.IDEFastStart Then
						AppSettings.IDEFastStart = False
					Else
						AppSettings.IDEFastStart = True
					End If


				Case "ToolsSaveBoardPortPerConfig"
					If AppSettings.ToolsSaveBoardPortPerConfig Then
						AppSettings.ToolsSaveBoardPortPerConfig = False
					Else
						AppSettings.ToolsSaveBoardPortPerConfig = True
					End If


				Case "ToolsAutoSwitchBoardPort"
					If AppSettings.AutoSwitchBoardPort Then
						AppSettings.AutoSwitchBoardPort = False
					Else
						AppSettings.AutoSwitchBoardPort = True
					End If


				' Passing False to the four bar toggles sets manual visibility for the vMicro,
				' serial, boards and board debug options bars. The board options and programmers
				' bars are not touched by this case or the next one.
				Case "ToolsManualVsibilityAllBars"
					CommandBarToggleAutoHidevMicro(False)
					CommandBarToggleAutoHideSerial(False)
					CommandBarToggleAutoHideBoards(False)
					CommandBarToggleAutoHideBoardDebugOptions(False)
					If AppSettings.MicroTutorialMode Then
						builderMessage("Tutorial Mode: Toolbar visibility is now set to manual mode. Use the standard Visual Studio customization commands to show or hide toolbars of your choice.")
						builderMessage("               Tip: Individual toolbar visibility settings are also available below.")
					End If

				Case "ToolsAutoHideAllBars"
					' Passing True gives the same four bars automatic visibility. This mirrors the
					' manual case above.
					CommandBarToggleAutoHidevMicro(True)
					CommandBarToggleAutoHideSerial(True)
					CommandBarToggleAutoHideBoards(True)
					CommandBarToggleAutoHideBoardDebugOptions(True)
					If AppSettings.MicroTutorialMode Then
						builderMessage("Tutorial Mode: Toolbars will have automatic visibility when a Tinkerbench project is open. Alternatively, the visibility of the Tinkerbench toolbars can be set, by you, in the same way as all Visual Studio toolbars. Using auto visibility, for the bars that you want to use, prevents Tinkerbench from always loading when the IDE starts, instead Tinkerbench will load only when required.")
						builderMessage("               Tip: Individual toolbar visibility settings are also available below.")
					End If

				Case "ToolsAutoHidevMicroBarUI"
					CommandBarToggleAutoHidevMicro(False)

				Case "ToolsAutoHideSerialBarUI"
					CommandBarToggleAutoHideSerial(False)

				Case "ToolsBUYUpgrade", "ToolsBUYUpgradeTrialMode", "ToolsBUYUpgradeTrialEnded"
					Call AddinDialogs.UnlicensedDebuggerDialog(False)

				Case "PlatformExplorer", "ToolsPlatformExplorer"
					ShowPlatformExplorerWindow()

				Case "ToolsActiveDebugContinue"
					' Exit Select leaves the Select Case, so the command returns 0 without acting
					' when no debug listener exists.
					If Me.ActiveDebugListener Is Nothing Then Exit Select

					Try
						' Continue is sent only when the listener is in a break state. In
						' addition, the listener must report debug mode or the Visual Studio
						' debugger must be outside design mode. Because of AndAlso, InBreakState
						' is read only when the first test passes. Exceptions at either level are
						' ignored.
						If (Me.ActiveDebugListener.InDebugMode Or _applicationObject.Debugger.CurrentMode <> EnvDTE.dbgDebugMode.dbgDesignMode) AndAlso Me.ActiveDebugListener.InBreakState Then
							Try
								Me.ActiveDebugListener.OnAppStartWithDebugClicked()
							Catch exc As Exception
								'noop
							End Try
						End If
					Catch ex As Exception

					End Try

				Case "ToolsActiveDebugState"
					Try
						' In design mode (not debugging) with a listener, the serial debug state
						' is changed and the serial window is hidden. While Visual Studio is
						' debugging, the command stops the debugger instead.
						If AppObject.Debugger.CurrentMode = EnvDTE.dbgDebugMode.dbgDesignMode Then
							Try
								If Not Me.ActiveDebugListener Is Nothing Then
									Try
										Call DoChangeDebugState()
										ActiveDebugListener.ParentSerialViewer.ParentWindow.ViewHelper.SafeHideToolWindow()
									Catch exc As Exception
										'noop
									End Try
								End If
							Catch ex As Exception

							End Try
						Else
							AppObject.ExecuteCommand("Debug.StopDebugging", "")
						End If
					Catch ex As Exception

					End Try

				Case "DebuggerLocalSerialMonitor"
					Dim project = CType(Me.GetLastSketchProjectIfKnown, EnvDTE.Project)
					If project Is Nothing Then Exit Select
					' The monitor opens on the project's debug.local.portname value. That may be
					' "", which is the same argument the plain serial-monitor case below passes.
					Dim monPort As String = Me.GetProjectStringProperty("debug.local.portname", project)
					Me.ShowSerialToolWindowThreadSafe(monPort, "")

				Case "SerialMonitor", "ToolsSerialMonitor", "ToolsSerialMonitor2"
					ShowSerialToolWindowThreadSafe("", "")

				Case "ToolsBurnBootloader"

					' A bootloader cannot be burned without a selected programmer, so the command
					' stops here with a dialog.
					If SelectedProgrammerName = "" Then

						VDialog.Show("Please select a hardware programmer from the programmers list and then try again.", "Hardware programmer required")

					Else
						CompilerWindowPaneReset()
						SketchEditor.SerialUploadPortName = SelectedPort
						' ProgrammerUploadUsing is forced on for the burn. The Finally block
						' resets it only if it was off before, so an existing True is kept. The
						' value is restored even when BurnBootLoader throws.
						Dim uploadForced As Boolean = AppSettings.ProgrammerUploadUsing
						If Not uploadForced Then
							AppSettings.ProgrammerUploadUsing = True
						End If
						' The selected port is written under both serial.port.file and
						' serial.port, so any board recipe that refers to either key sees it.
						SketchEditor.boardPreferences.put("serial.port.file", SketchEditor.SerialUploadPortName)
						SketchEditor.boardPreferences.put("serial.port", SketchEditor.SerialUploadPortName)
						Try
							SketchEditor.BurnBootLoader(SelectedProgrammerName, AppSettings.CompilerVerbose)
						Finally
							If Not uploadForced Then
								AppSettings.ProgrammerUploadUsing = False
							End If
						End Try
					End If

				Case "ToolsConvertSolutionToLinuxIntellisense"

					CompilerWindowPaneReset()
					CompilerWindowPaneActivate()
					' The four {n} placeholders are all filled with vbCrLf to make paragraph
					' breaks. The same text goes to the output pane and to the Yes/No prompt.
					Dim prompt = String.Format("Convert the current Solution (.sln) and Projects (.vcxproj) to use the latest Microsoft/vMicro intellisense engine.{0}{1}" +
						"The older intellisense format of some projects in this solution are no longer supported." +
						" The conversion only affects Tinkerbench projects and is unrelated to compilation." +
						" A backup of files affected is provided. The new intellisense format relies on the Visual Studio Linux Workload." +
						" The workload should prompt to install automatically when the first new format project is opened. It can also be" +
						" manually installed using 'Tools>Get Tools'. Source codes remain unaffected.{2}{3}" +
						"Save current changes and proceed?",
						vbCrLf, vbCrLf, vbCrLf, vbCrLf)
					builderMessage(prompt)

					If MsgBox(prompt, MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
						CompilerWindowPaneReset()
						' The path is taken before Close(True), which saves changes and closes the
						' solution, so the same solution can be reopened afterwards.
						Dim solutionPath = App.Solution.FullName
						Try
							App.Solution.Close(True)
							Dim result = (New ConvertProjectToLinux.ConvertToLinuxProject()).Convert(solutionPath)
							For Each msg In result.StdOutputMessages
								builderMessage(msg)
							Next
							builderMessage("")
							If (SketchEditor.VerboseMessages) Then
								builderMessage("Verbose")
								For Each msg In result.VerboseOutputMessages
									builderMessage(msg)
								Next
							End If
						Catch ex As Exception
							builderMessage(ex.Message)
						End Try
						' Reopening is in its own Try, so the solution is reloaded even if the
						' conversion threw. A reload failure is reported together with the path.
						Try
							builderMessage(String.Format("Reloading '{0}'", solutionPath))
							App.Solution.Open(solutionPath)
						Catch ex As Exception
							builderMessage(String.Format("{0} '{1}'", ex.Message, solutionPath))
						End Try
					End If

				Case "ViewVMProjectProperties"
					ShowProjectProperties()

				Case "ToolsDebugProjectReset"

					' Clears all nine local, remote and view debug properties of the active or
					' startup project. It then turns automatic debugging back on globally, so
					' configuration-specific settings apply again.
					Dim project As EnvDTE.Project = ActiveOrStartUpProject

					SetProjectStringProperty("debug.local.portname", project, "")
					SetProjectStringProperty("debug.local.portspeed", project, "")
					SetProjectStringProperty("debug.remote.portname", project, "")
					SetProjectStringProperty("debug.remote.portspeed", project, "")
					SetProjectStringProperty("debug.view.FreeMemory", project, "")
					SetProjectStringProperty("debug.view.AnalogPins", project, "")
					SetProjectStringProperty("debug.view.DigitalPins", project, "")
					SetProjectStringProperty("debug.view.RunDigitalMonitorsOnAllBP", project, "")
					SetProjectStringProperty("debug.view.RunAnalogMonitorsOnAllBP", project, "")
					AppSettings.DebuggerAutoEnable = True

					builderMessage("The Global debug settings For this project have been reset To Default.")
					builderMessage("The debugger will use configuration specific settings If specified In the project properties.")
					builderMessage("With Automatic Debug enabled, debug will be of OFF when in 'Release' mode and ON at all other times.")
					builderMessage("If debug is enabled and settings are empty the default is Serial on the upload port at 115200.")

				Case "SketchCompile", "SketchRebuild", "SketchAnalyseCompile"

					' While a build is running, the same command acts as cancel: it clears
					' IsBusyBuilding, sets CancelBuildQueue and returns without starting another
					' build.
					If IsBusyBuilding Then
						IsBusyBuilding = False
						CancelBuildQueue = True
						Exit Function
					End If

					Dim sketchProject As EnvDTE.Project = VMProjectToBuild
					Dim ProjectRebuild = False
					' Only the rebuild tag contains "Rebuild", so SketchCompile and
					' SketchAnalyseCompile build incrementally. ProjectDebugEnabled is always True
					' on this path.
					If tag.IndexOf("Rebuild") > -1 Then ProjectRebuild = True

					Dim ProjectDebugEnabled = True

					' BuilderWrapper is cleared before BuilderWrapperCreate, so a Nothing result
					' from the create call reflects this attempt. On Nothing, the missing board
					' name is reported and no build starts.
					BuilderWrapper = Nothing

					If BuilderWrapperCreate(sketchProject, True) Is Nothing Then
						builderMessage("Unable to load the specified board. Please ensure that the Board Manager package is installed " & LastSelectedMissingBoardName)
						Return 0
					End If

					If tag = "SketchAnalyseCompile" Then
						DoBuildAnalysis = True
					End If

					' Task.Run queues the lambda on the thread pool. Its only statement constructs
					' VM_CompileEvent with the project and the rebuild and debug flags. The task
					' is not awaited, so ExecCmd returns 0 right away.
					Dim x As System.Threading.Tasks.Task = Task.Run(
						Async Function()
							Dim prv = New AddInApp.VM_CompileEvent(sketchProject, ProjectRebuild, ProjectDebugEnabled)
						End Function
					)

				Case "SketchCompileUpload", "SelectedProjectUpload"

					If IsBusyBuilding Then
						IsBusyBuilding = False
						CancelBuildQueue = True
						Exit Function
					End If

					Dim sketchProject As EnvDTE.Project = VMProjectToBuild

					' Upload requires a sketch project, while compile above only requires a
					' builder. A non-sketch project ends the command silently.
					If Not IsSketchProject(sketchProject) Then Exit Function

					' JoinableTaskFactory.RunAsync runs the delegate on the calling thread until
					' its first Await. This lambda has no Await, so VM_CompileUploadEvent is
					' constructed on the caller's thread before the task is returned, unlike the
					' thread-pool start used for compile.
					Dim x As System.Threading.Tasks.Task = ThreadHelper.JoinableTaskFactory.RunAsync(
						Async Function()
							Dim prv = New AddInApp.VM_CompileUploadEvent(sketchProject)
						End Function
					).Task

				Case "SketchParallelBuild"
					If AppSettings.CompilerParallelBuild Then
						AppSettings.CompilerParallelBuild = False
					Else
						AppSettings.CompilerParallelBuild = True
					End If

				Case "SketchAutoDiscoverIncludesCache"

					Dim sketchProject As EnvDTE.Project = ActiveOrStartUpProject
					If sketchProject Is Nothing OrElse Not IsSketchProject(sketchProject) Then Exit Function

					' Auto-discover includes cache, library source override, auto-discover
					' includes and the shallow variant are per-project Booleans flipped through
					' their getter and setter pairs. All but the cache option then clear the
					' project's last build temp, ignoring errors.
					If GetProjectAutoDiscoverIncludesCache(sketchProject) Then
						SetProjectAutoDiscoverIncludesCache(False, sketchProject)
					Else
						SetProjectAutoDiscoverIncludesCache(True, sketchProject)
					End If

				Case "SketchAllowLibrarySourceOverride"

					Dim sketchProject As EnvDTE.Project = ActiveOrStartUpProject
					If sketchProject Is Nothing OrElse Not IsSketchProject(sketchProject) Then Exit Function

					If GetSketchAllowLibrarySourceOverride(sketchProject) Then
						SetSketchAllowLibrarySourceOverride(False, sketchProject)
					Else
						SetSketchAllowLibrarySourceOverride(True, sketchProject)
					End If

					Try
						ProjectCleanLastBuildTemp(sketchProject, False)

					Catch ex As Exception
					End Try


				Case "SketchAutoDiscoverIncludes"
					Dim sketchProject As EnvDTE.Project = ActiveOrStartUpProject
					If sketchProject Is Nothing OrElse Not IsSketchProject(sketchProject) Then Exit Function

					If GetProjectAutoDiscoverIncludes(sketchProject) Then
						SetProjectAutoDiscoverIncludes(False, sketchProject)
					Else
						SetProjectAutoDiscoverIncludes(True, sketchProject)
					End If

					Try
						ProjectCleanLastBuildTemp(sketchProject, False)

					Catch ex As Exception
					End Try

				Case "SketchAutoDiscoverIncludesShallow"
					Dim sketchProject As EnvDTE.Project = ActiveOrStartUpProject
					If sketchProject Is Nothing OrElse Not IsSketchProject(sketchProject) Then Exit Function

					If GetProjectAutoDiscoverIncludesShallow(sketchProject) Then
						SetProjectAutoDiscoverIncludesShallow(False, sketchProject)
					Else
						SetProjectAutoDiscoverIncludesShallow(True, sketchProject)
					End If

					Try
						ProjectCleanLastBuildTemp(sketchProject, False)

					Catch ex As Exception
					End Try

				Case "SketchOpenProject"

				Case "ToolsInstallLibraryFromLibManager"

					' Without a current application the command ends silently. Otherwise library
					' installation is handled through the platform explorer window.
					If SketchBase.CurrentMCUApplication Is Nothing Then Exit Function

					Call ShowPlatformExplorerWindow()

				Case "ToolsInstallFromZip", "ToolsInstallLibraryFromZip"


					If SketchBase.CurrentMCUApplication Is Nothing Then Exit Function

					' After extracting a library from a zip, the API core is reloaded so the
					' library is seen. A reload failure is ignored.
					SketchBase.CurrentMCUApplication.ExtractLibraryFromZip()

					Try
						ReloadMcuApiCore()
					Catch
					End Try


				Case "LibsMenuRefresh"
					' This reload is not wrapped in its own Try, unlike the other reload calls, so
					' its exceptions reach the outer Catch and are reported.
					ReloadMcuApiCore()

				Case "SketchLaunchDebugTool"


					Try


						' The check runs twice because the dialog can change the result. The
						' command goes on only if SupportBronze is true after the dialog closes.
						If Not SketchBase.SupportBronze Then
							AddinDialogs.UnlicensedDebuggerDialog(False)
							If Not SketchBase.SupportBronze Then Exit Function
						End If

						Dim project As EnvDTE.Project = CType(Me.StartupOrActiveProject, EnvDTE.Project)
						If Not IsSketchProject(StartupOrActiveProject) Then Exit Select

						' The editor is only loaded when no sketch is loaded yet. It first gets
						' the build-folder mode, the configuration name, the board and the
						' full-compile settings, in that order, and then LoadSketch.
						If SketchEditor.SketchFullName = "" Then

							Dim sketchFullName As String = GetSketchFullName(project)

							If sketchFullName = "" Then Exit Select
							SketchEditor.BuildFolderBasedOnConfigurationName = AppSettings.BuildFolderBasedOnConfigurationName
							SketchEditor.ConfigurationName = GetSolutionPlatform()

							SketchEditor.SelectedBoard = SelectedBoard(project)
							Try
								SetEditorForFullCompile(project, SketchEditor)
							Catch exz As Exception
								' Only with verbose messages does a failure here end the command.
								' Otherwise it is ignored and LoadSketch still runs.
								If SketchEditor.VerboseMessages Then
									builderMessage("Unable to set full compile. System was probably busy. Please try again." & exz.Message)
									Exit Select
								End If
							End Try
							SketchEditor.LoadSketch(sketchFullName)

						End If

						Dim ps As ProgramConfiguration.ProgramSettings = Nothing

						Try

							' Reads the settings of the last "Upload" for the loaded sketch. A
							' missing debug.tool only shows a warning, and the launch still goes
							' ahead.
							ps = New ProgramConfiguration.ProgramSettings(CStr(SketchEditor.SketchFullName), "Upload")
							If ps.GetBoardProperty("debug.tool") = "" Then
								vTaskDialog.Forms.VDialog.Show("A debug tool has not been assigned to this board or platform. You could try switching on the usb debugger if the current platform is supported.", VMICRO_AppShortTitle)
							End If


						Catch ex As Exception
							' If the settings cannot be read, Yes goes on with ps still Nothing,
							' and No ends the command.
							If MsgBox("Unable to find information about the last upload. Would you like to attempt to upload the last build instead?", MsgBoxStyle.YesNo) = MsgBoxResult.No Then Exit Select
						End Try


						LaunchDebuggerForLastBuild(ps)

					Catch ex As Exception
						builderMessage("Error starting hardware debug tool " & ex.Message)
					End Try

				Case "SketchUploadLastBuild"
					UploadLastBuild(False)

				Case "SketchUploadWwwFiles"
					UploadWwwFiles()

				Case "ExecCmdShowAllToggle", "StandardAddItemShowAllFiles"
					ExecCmdShowAllToggle()

				Case "EnsureAllFilesInProject"
					Dim sp As EnvDTE.Project = StartupOrActiveProject

					If IsSketchProject(StartupOrActiveProject) Then
						Dim showAllProject = AppSettings.AlwaysIncludeProjectFolderSources
						' EnsureSketchFilesInProject is called with True for the startup or active
						' sketch project. A project that is not a sketch is left alone.
						EnsureSketchFilesInProject(sp, True)
					End If

				Case "StandardAddExistingCore", "StandardAddItemImportAllFiles"
					ExecCmdImportAllToggle()

				Case "StandardAddItemImportAllLibFiles"
					ExecCmdImportAllLibsToggle()

				Case "ToolsSetUploadUsingProgrammer"
					ResetLastStatusBarMessage()
					Dim project As EnvDTE.Project = ActiveOrStartUpProject
					If project Is Nothing Then Exit Select

					If IsSketchProject(project) Then
						Dim board = SelectedBoard(project)

						' Upload-by-programmer is stored per board in vm.upload.useprogrammer as
						' "1" or "0", and the global ProgrammerUploadUsing flag is changed
						' together with it. Any value other than "1" counts as off.
						If GetProjectBoardOptionProperty("vm.upload.useprogrammer", project, board) = "1" Then
							Me.AppSettings.ProgrammerUploadUsing = False
							If project Is Nothing Then Exit Select
							SetProjectBoardOptionProperty("vm.upload.useprogrammer", project, board, "0")
						Else
							' Turning the option on needs a selected programmer. When one is set,
							' the status bar shows a hint about how to return to normal upload.
							If SelectedProgrammerName = "" Then
								VDialog.Show("You need to select a hardware programmer before you can override Arduino uploads using a programmer." & vbCrLf & vbCrLf & "Tip: Standard Arduino upload uses a Usb cable or Network. This does not involve the use of a programmer.", "This option requires a hardware programmer")
							Else
								Helper.VSPackage.StatusBarText = "Untick this menu item for normal usb upload."
								App.StatusBar.Highlight(True)
								Me.AppSettings.ProgrammerUploadUsing = True
								SetProjectBoardOptionProperty("vm.upload.useprogrammer", project, board, "1")
							End If
						End If

					Else
						project = Nothing
					End If


				Case Else


					' IndexOf(...) = 0 means "starts with". That matters because
					' "OtherSerialPort_x" contains "SerialPort_" at index 5 and so does not match
					' the serial-port test. "LibFolderUser_" does not start with "LibFolder_", so
					' the order of these tests changes nothing. A tag with none of the six
					' prefixes is ignored.
					If tag.IndexOf("LibFolder_") = 0 Then
						Me.ExecCmdAddCustomLib(tag, True)
					Else

						If tag.IndexOf("LibFolderUser_") = 0 Then
							Me.ExecCmdAddCustomLibUser(tag, True)
						Else

							If tag.IndexOf("VMBoard__") = 0 Then
								' Board, serial-port and programmer selections clear the last
								' status bar message before their handler runs. The library-folder
								' and other-port handlers do not.
								Me.ResetLastStatusBarMessage()
								Me.ExecCmdBoardSelected(tag, False, "")
							Else

								If tag.IndexOf("SerialPort_") = 0 Then
									Me.ResetLastStatusBarMessage()
									Me.ExecCmdSerialPortSelected(tag)
								Else

									If tag.IndexOf("OtherSerialPort_") = 0 Then
										Me.ExecCmdOtherSerialPortSelected(tag)
									Else

										If tag.IndexOf("ToolsProgrammer_") = 0 Then
											Me.ResetLastStatusBarMessage()
											Me.ExecCmdProgrammerSelected(tag)
										End If
									End If
								End If
							End If
						End If
					End If


			End Select
		Catch ex As Exception
			' Reporting is in its own Try, so a failure while writing the message cannot escape
			' ExecCmd. The output includes the exception message, the original command name and
			' then the full stack trace.
			Try
				builderMessage("Error during processing of the command. Please review or post the stack trace in the www.vendor-site.example forum" & ex.Message & " (" & commandName & ")")
				builderMessage(ex.ToString())
			Catch
			End Try
		End Try
		Return 0
	End Function


End Class
