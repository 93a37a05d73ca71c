' Rebuilds the header file that Visual Studio IntelliSense uses to understand an Arduino sketch,
' and keeps it listed in the sketch's project. RefreshIntellisenseOfSketch takes a sketch builder,
' either built here or supplied by the caller. It collects preprocessor defines from the selected
' board, the solution's program configuration and the project's persisted globals. It writes these
' defines, the prototypes and the core, variant and sketch includes into a guarded header under
' the project's "Visual Micro" folder, then adds that header to the project. The remaining members
' find or add project items, read and write persisted project globals, and choose the startup or
' active project. IsShuttingDown is checked after each costly step so that a refresh stops early
' while the add-in closes.
Imports System.ComponentModel.Design
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports EnvDTE
Imports EnvDTE80
Imports Microsoft.VisualStudio.VCCodeModel
Imports Microsoft.VisualStudio.VCProjectEngine
Imports processing.app
Imports Visual.Micro.ProgramConfiguration
Imports Visual.Micro.Utils

''' <summary>
''' This class controls the overall AddIn operation.
''' </summary>
Partial Public Class AddInApp
    Inherits processing.app.debug.IdeMessageConsumer
    Implements IWin32Window

#Region " Private Member Variables "

    ''' <summary>
    ''' Used as the title of the message boxes raised by this class.
    ''' </summary>
    Friend Const VMICRO_AppShortTitle$ = "Visual Micro"

#End Region

#Region " My Stuff "

    ''' <summary>
    ''' When sk is supplied, the caller has already built the sketch. The build, the compiler pane
    ''' reset and the verbose summary are then skipped, and the given builder is used as it stands.
    ''' </summary>
    Private Sub RefreshIntellisenseOfSketch(ByVal oProject As EnvDTE.Project, Optional sk As SketchBuilder = Nothing)
        ' Cleared on entry, so it stays cleared even when the refresh exits early below.
        ProjectIntelliRefreshRequired = False
        Dim onlyInsertInActiveProject As Boolean = False


        If Not sk Is Nothing Then
            onlyInsertInActiveProject = True
        End If

        If IsShuttingDown Then Exit Sub

        If Not onlyInsertInActiveProject Then CompilerWindowPaneReset()

        If IsShuttingDown Then Exit Sub

        Dim includeHeaderName As String
        Dim includeFileName As String
        Dim setSketchAsActiveConfiguration As Boolean, isNewFile As Boolean
        Try
            Dim sketchFullName As String = GetSketchFullName(oProject)

            ' No sketch file was found for the project, so there is nothing to generate.
            If sketchFullName = "" Then
                Exit Sub
            End If

            Dim b As Board = SelectedBoard(oProject)
            If IsShuttingDown Then Exit Sub

            If b Is Nothing Then
                builderMessage("Intellisense was unable to establish any hardware (boards). Please configure the ide locations.")
                Exit Sub
            End If
            If IsShuttingDown Then Exit Sub

            ' build(True) validates the sketch. A False result reports and stops. An exception
            ' only reports, and the refresh carries on with the same builder.
            If sk Is Nothing Then
                sk = getNewSketchBuilder(oProject)

                If IsShuttingDown Then Exit Sub
                Try
                    If Not sk.build(True) Then
                        If IsShuttingDown Then Exit Sub
                        builderMessage("Build validation failed for sketch '" & sk.getName() & "'")
                        Exit Sub
                    End If
                Catch ex As Exception
                    If IsShuttingDown Then Exit Sub
                    builderMessage("Build validation failed for sketch '" & sk.getName() & "': " & ex.Message &
                                   " Ide=" & b.Mcuapp.getCaption)
                End Try
            End If

            ' The builder becomes the editor's active builder before the include paths and board
            ' preferences are read from SketchEditor below.
            SketchEditor.ActiveBuilder = sk


            SKB_SetProjectIncludePaths(oProject, sk)

            If IsShuttingDown Then Exit Sub

            If Not sk.pdePreProcessor Is Nothing AndAlso (AppSettings.CompilerVerbose And Not onlyInsertInActiveProject) Then
                CompilerOutputWindowPane.OutputString("Intellisense | Summary: " &
                                            "Header=" & sk.pdePreProcessor.headerCount.ToString &
                                            " Prototypes=" & sk.pdePreProcessor.prototypeCount.ToString &
                                            " Imports=" & sk.pdePreProcessor.programImports.Count.ToString &
                                            System.Environment.NewLine
                                          )
            End If

            Dim sketchFilename As FileInfo = New FileInfo(sketchFullName)
            Dim projectFilename As FileInfo = New FileInfo(oProject.FullName)
            ' For a sketch in a folder named Blink this gives ".Blink.vsarduino". The header then
            ' becomes "<project folder>\Visual Micro\.Blink.vsarduino.h" at the next step.
            includeHeaderName = "." & sketchFilename.Directory.Name & ".vsarduino"

            Dim srcDI As DirectoryInfo = New DirectoryInfo(projectFilename.Directory.FullName & "\.vmprogram")
            Dim destDI As DirectoryInfo = New DirectoryInfo(projectFilename.Directory.FullName & "\Visual Micro")
            ' The old ".vmprogram" folder is renamed to "Visual Micro" when that folder is
            ' absent. Otherwise its contents are copied in and it is then deleted; a copy error
            ' is ignored and leaves it in place.
            If (srcDI.Exists) Then
                If (Not destDI.Exists) Then
                    FileIO.FileSystem.RenameDirectory(srcDI.FullName, destDI.Name)
                Else
                    Try
                        FileIO.FileSystem.CopyDirectory(srcDI.FullName, destDI.FullName)
                        srcDI.Delete(True)
                    Catch ex As Exception
                    End Try
                End If
            End If
            If IsShuttingDown Then Exit Sub

            Try
                ' Second, non-recursive delete. It succeeds only if the old folder is already
                ' empty, and any failure is ignored.
                srcDI = New DirectoryInfo(projectFilename.Directory.FullName & "\.vmprogram")
                If (srcDI.Exists) Then
                    srcDI.Delete()
                End If
            Catch ex As Exception
            End Try

            If IsShuttingDown Then Exit Sub

            destDI = New DirectoryInfo(projectFilename.Directory.FullName & "\Visual Micro")
            ' The header cannot be written without this folder, so a failure to create it aborts
            ' the refresh.
            If (Not destDI.Exists) Then
                Try
                    destDI.Create()
                Catch ex As Exception
                    MsgBox("Unable to create folder: " & destDI.FullName)
                    Exit Sub
                End Try
            End If

            includeFileName = destDI.FullName & "\" & includeHeaderName & ".h"


            Dim sketchDetailsFile As FileInfo = New FileInfo(includeFileName)

            Try
                ' When the header does not yet exist in the new folder, any header from the older
                ' layout at the project root is deleted from disk and removed from the project.
                ' Errors here are ignored.
                If Not sketchDetailsFile.Exists Then
                    Dim oldSketchDetailsFile = projectFilename.Directory.FullName & "\" & includeHeaderName & ".h"
                    Dim oldfile As FileInfo = New FileInfo(oldSketchDetailsFile)
                    If oldfile.Exists Then
                        oldfile.Delete()
                    End If
                    Dim HfileName As ProjectItem = FindProjectItem(oProject, oldSketchDetailsFile)
                    If Not HfileName Is Nothing Then
                        HfileName.Remove()
                    End If
                    HfileName = Nothing
                End If
            Catch ex As Exception
            End Try

            Dim sWriter As New StringWriter()
            ' Include guard, so that repeated inclusion of the generated header is harmless.
            sWriter.WriteLine("#ifndef _VSARDUINO_H_")
            sWriter.WriteLine("#define _VSARDUINO_H_")
            sWriter.WriteLine("//Board = " & b.BoardDesc)

            Dim defines As New List(Of String)

            ' Runs only when neither build.mcu nor the architecture name contains "-". For mcu
            ' "atmega328p" and architecture "avr", s1 is "ATmega328p", giving
            ' "__AVR_ATmega328p__". The second form uppercases to "ATMEGA328P" and then restores
            ' "mega", giving "__AVR_ATmega328P__". The two differ, so both are added. An mcu
            ' shorter than two characters throws in Substring and is skipped.
            If Not b.PropertyValue("build.mcu").IndexOf("-") <> -1 AndAlso Not b.ArchitectureName.IndexOf("-") <> -1 Then
                Try
                    Dim s1 As String = ""
                    With b
                        s1 = .PropertyValue("build.mcu").Substring(0, 2).ToUpper & .PropertyValue("build.mcu").Substring(2)
                        Dim defa As String = "__" & b.ArchitectureName.ToUpper & "_" & s1 & "__"
                        defines.Add(defa)
                        Dim def As String = "__" & b.ArchitectureName.ToUpper & "_" & .PropertyValue("build.mcu").ToUpper.Replace("MEGA", "mega") & "__"
                        If Not defa = def Then
                            defines.Add(def)
                        End If
                    End With
                Catch ex As Exception
                End Try
            End If


            Dim extra_flags As String = b.get("build.extra_flags")
            If extra_flags <> "" Then
                ' Only tokens that start with "-D" become defines, with every "-D" removed, so
                ' "-DFOO=1" adds "FOO=1". This loop does not check for duplicates.
                For Each s As String In b.getMergeAndEmpty("build.extra_flags")
                    If s <> "" Then
                        If s.IndexOf("-D") = 0 Then defines.Add(s.Replace("-D", ""))
                    End If
                Next
            End If
            ' Entries are separated by ';'. A leading "-D" is stripped only when something follows
            ' it. Empty entries and entries already in the list are skipped.
            For Each s As String In b.getMergeAndToString("intellisense.extra_defines").Split(";"c)
                If s.IndexOf("-D") = 0 And s.Length > 2 Then
                    s = s.Substring(2)
                End If
                If Not defines.IndexOf(s) <> -1 And Not s = "" Then defines.Add(s)
            Next

            Dim fCpu = b.PropertyValue("build.f_cpu")
            Dim additionalPreProcessor = ""
            Dim solutionBuildCharacteristics As ProgramSettings

            If IsShuttingDown Then Exit Sub

            ' Settings are read from the "Configuration.<solution platform>" section for this
            ' sketch. Any failure keeps the defines gathered so far and goes on.
            Try
                Dim platform As String = GetProjectPlatform(oProject)

                solutionBuildCharacteristics = New ProgramSettings(sketchFullName, "Configuration." & GetSolutionPlatform())
                If IsShuttingDown Then Exit Sub

                additionalPreProcessor = solutionBuildCharacteristics.GetCompileProperty("ConfigurationAdditionalPreProcessor")
                Dim debugmsgs As String = solutionBuildCharacteristics.GetCompileProperty("ConfigurationDefineDebugConstant")
                Dim debugmsgsnum As Integer = 0
                ' A non-numeric or zero value leaves debugmsgsnum at 0, so nothing is added. A
                ' value of "2" adds "_DEBUG=2".
                Integer.TryParse(debugmsgs, debugmsgsnum)
                If debugmsgsnum > 0 Then
                    defines.Add("_DEBUG=" & debugmsgsnum.ToString)
                End If

                If solutionBuildCharacteristics.GetDebugProperty("DebugEnabled") = "1" Then
                    defines.Add("_VMDEBUG=1")
                End If

            Catch ex As Exception
            End Try

            defines.Add("ARDUINO=" & Me.SketchEditor.getBoardPreferences().get("runtime.ide.version"))
            defines.Add("ARDUINO_MAIN")
            ' The platform name defaults to "avr". Any other platform has printf defined as
            ' iprintf.
            If SketchEditor.getBoardPreferences().get("vm.platformname.name", "avr") <> "avr" Then
                defines.Add("printf=iprintf")
            End If

            ' Both casings are defined, so "sam" yields "__SAM__" and "__sam__", and the default
            ' yields "__AVR__" and "__avr__".
            defines.Add("__" & SketchEditor.getBoardPreferences().get("vm.platformname.name", "avr").ToUpper & "__")
            defines.Add("__" & SketchEditor.getBoardPreferences().get("vm.platformname.name", "avr") & "__")

            If fCpu <> "" Then
                defines.Add("F_CPU=" & fCpu)
            End If

            ' The project global and the configuration setting are joined with ';' only when both
            ' are non-empty. "A=1" and "B" become "A=1;B", which adds two trimmed defines.
            Dim preproc As String = GetProjectStringProperty("VM_ADDITIONAL_PREPROC", oProject)
            If preproc <> "" And additionalPreProcessor <> "" Then
                preproc = preproc & ";"
            End If
            preproc = preproc & additionalPreProcessor
            If preproc <> "" Then
                For Each s As String In preproc.Split(";"c)
                    If s.Trim() <> "" Then
                        defines.Add(s.Trim())
                    End If
                Next
            End If

            defines.Add("__cplusplus")

            If IsShuttingDown Then Exit Sub

            ' From here on the process environment variable SKETCH holds this sketch's name.
            Environment.SetEnvironmentVariable("SKETCH", sk.getName())

            ' The board appends its own preprocessor symbols to the same list, so they also reach
            ' the header and the project settings.
            b.getPreProcessorsForCodeSense(defines)

            Dim oldKnownDefines As List(Of String) = New List(Of String)()

            ' Except against an empty list returns a copy of defines with duplicates removed. This
            ' copy is what goes to the project compiler settings later.
            oldKnownDefines = defines.Except(oldKnownDefines).ToList()
            For Each Define As String In defines
                If Not Define Is Nothing Then
                    ' Every "=" becomes a space, so "F_CPU=16000000L" is written as "#define F_CPU
                    ' 16000000L". Any "/D" is dropped.
                    sWriter.WriteLine("#define " & Define.Replace("=", " ").Replace("/D", ""))
                End If
            Next

            Try
                ' Platform-specific IntelliSense text is appended after the defines. A failure to
                ' get it is ignored.
                sWriter.WriteLine(SketchEditor.getBoardPreferences.TargetPlatform.IntellisenseCodeTEXT)
            Catch ex As Exception
            End Try

            Dim pdeProcessor As SketchCompilerArduino = New SketchCompilerArduino(sk)

            ' Function prototypes from the sketch preprocessor come before the includes, so uses
            ' that appear earlier than a definition still resolve.
            If Not sk.pdePreProcessor Is Nothing Then sWriter.WriteLine(sk.pdePreProcessor.getPrototypesAsSource())

            If Not SketchEditor.getBoardPreferences() Is Nothing Then
                ' The core header is included unless the board sets build.nocore to "true". When
                ' the board has a variant, every .h file in the variant folder is included after
                ' it.
                If SketchEditor.getBoardPreferences().get("build.nocore") <> "true" Then
                    sWriter.WriteLine("#include """ & sk.corePath & "\" & SketchEditor.getBoardPreferences().includeCoreHeaderName & """")
                End If

                If SketchEditor.getBoardPreferences.HasVariant Then
                    Try
                        Dim fulldi As DirectoryInfo = New DirectoryInfo(SketchEditor.getBoardPreferences.boardVariantFullPath)
                        For Each fl As FileInfo In fulldi.GetFiles("*.h")
                            sWriter.WriteLine("#include """ & fl.FullName & """ ")
                        Next
                    Catch ex As Exception
                        builderMessage("There was an error locating the variants for this board: " & SketchEditor.getBoardPreferences.boardVariantFullPath)
                    End Try
                End If
            End If

            If IsShuttingDown Then Exit Sub

            ' The sketch's own code files are included last, one line per file.
            AppendIntellisenseFileIncludeSource(sWriter, sk)

            If IsShuttingDown Then Exit Sub

            CleanUpOldVersion(oProject)
            sWriter.WriteLine("#endif")

            ' When the existing header matches the new text exactly, the refresh ends here. No
            ' write, status bar update or project change happens in that case.
            If sketchDetailsFile.Exists Then
                Dim f As String = File.ReadAllText(includeFileName)

                ' compare both Prev and Current
                If f = sWriter.ToString() Then Exit Sub
            End If

            Dim str As String
            str = (DateTime.Now.ToShortTimeString() & " Intellisense refresh of sketch '" & oProject.Name & "' for board '" & b.BoardDesc & "'")
            App.StatusBar.Text = str

            Try
                ' The file is written before the compiler defines are set from the de-duplicated
                ' list. A failure in either shows a message and aborts the refresh.
                System.IO.File.WriteAllText(sketchDetailsFile.FullName, sWriter.ToString())
                SetProjectVCCLCompilerPreProcessorDefs(oProject, oldKnownDefines, sketchDetailsFile.FullName)
            Catch ex As Exception
                MsgBox("Unable to write intellisense of sketch" & Environment.NewLine & ex.Message, MsgBoxStyle.OkOnly, VMICRO_AppShortTitle)
                Exit Sub
            End Try

            If IsShuttingDown Then Exit Sub

            setSketchAsActiveConfiguration = False
            isNewFile = True
            If Not setSketchAsActiveConfiguration Then
                Dim fileName As ProjectItem

                fileName = FindProjectItem(oProject, sketchDetailsFile.FullName)
                ' With AlwaysReAddHeader set, an existing project item is removed so that it is
                ' added again from disk below.
                If AppSettings.AlwaysReAddHeader AndAlso Not fileName Is Nothing Then
                    fileName.Remove()
                    fileName = Nothing
                End If

                Try
                    If fileName Is Nothing Then
                        ' AddFileToProject looks the item up first, so the header is never listed
                        ' twice.
                        fileName = AddFileToProject(oProject, sketchDetailsFile.FullName)
                    End If
                Catch ex As Exception
                    MsgBox("Unable to add intellisense of sketch to the current project" & Environment.NewLine & ex.Message, MsgBoxStyle.OkOnly, VMICRO_AppShortTitle)
                    Exit Sub
                End Try

                ' This branch opens the header in an editor, replaces its whole text with the
                ' generated text, then saves and closes it without prompting.
                If Not fileName Is Nothing And Not isNewFile Then
                    If Not fileName.IsOpen(EnvDTE.Constants.vsViewKindAny) Then fileName.Open(EnvDTE.Constants.vsViewKindCode)

                    Dim objSel As TextSelection
                    Dim objDoc As TextDocument = fileName.Document.Object()
                    objSel = objDoc.Selection()
                    objSel.GotoLine(1, True)
                    objSel.SelectAll()

                    Try
                        If Not objSel.IsEmpty Then
                            objSel.Text.Remove(1)
                        End If
                        objSel.Insert(sWriter.ToString(), 1)
                        objSel.GotoLine(1, True)
                    Catch ex As Exception
                        MsgBox("Intellisense is unable to alter the code of item " & fileName.Name)
                        Exit Sub
                    End Try


                    Try
                        fileName.Document.Save()
                        fileName.Document.Close(vsSaveChanges.vsSaveChangesNo)
                    Catch ex As Exception
                    End Try

                End If
            End If

        Catch ex As Exception
            ' Any unexpected error ends the refresh. It is shown in the status only in verbose
            ' mode, but it is always traced.
            If IsShuttingDown Then Exit Sub
            If AppSettings.CompilerVerbose Then
                statusMessage(ex.Message & Environment.NewLine & ex.ToString)
            End If
            TraceWrite("*RefreshIntellisense", ex.ToString)
        End Try


    End Sub
    ''' <summary>
    ''' Writes one include per file in the list. A Nothing list writes nothing.
    ''' </summary>
    Private Sub AppendIntellisenseFileIncludeSource(ByVal sWriter As StringWriter, ByVal fl As List(Of FileInfo))
        If fl Is Nothing Then Exit Sub
        For Each f As FileInfo In fl
            sWriter.WriteLine("#include """ & f.FullName & """")
        Next
    End Sub
    ''' <summary>
    ''' Writes an include for the full path of each code file the builder holds.
    ''' </summary>
    Private Sub AppendIntellisenseFileIncludeSource(ByVal sWriter As StringWriter, ByVal sk As SketchBuilder)
        Dim scode As SketchCode
        For Each scode In sk.getCode.Values
            sWriter.WriteLine("#include """ & scode.getFile().FullName & """")
        Next
    End Sub

    ''' <summary>
    ''' Closes every open editor window of the item without saving, then removes the item from the
    ''' project. EnvDTE's Remove leaves the file on disk.
    ''' </summary>
    Friend Sub ForceCloseAndRemoveFileFromProject(ByVal oProject As EnvDTE.Project, ByVal fn As String)
        Dim fileName As ProjectItem = ProjectContainsItem(oProject, fn)

        If Not fileName Is Nothing Then
            If fileName.IsOpen(EnvDTE.Constants.vsViewKindAny) Then
                For Each w As Window In fileName.Document.Windows
                    w.Close(vsSaveChanges.vsSaveChangesNo)
                Next
            End If
            fileName.Remove()
        End If
    End Sub

    ''' <summary>
    ''' Returns the existing item when the file is already in the project, so repeated calls add it
    ''' only once.
    ''' </summary>
    Friend Function AddFileToProject(ByVal oProject As EnvDTE.Project, ByVal fileName As String) As ProjectItem
        Dim item As ProjectItem = ProjectContainsItem(oProject, fileName)
        If item Is Nothing Then
            item = oProject.ProjectItems.AddFromFile(fileName)
        End If
        Return item
    End Function

    ''' <summary>
    ''' Only an ArgumentException from the lookup is treated as "not found" and gives Nothing. Other
    ''' exceptions reach the caller.
    ''' </summary>
    Public Function ProjectContainsItem(ByVal p As Project, ByVal fileName As String) As ProjectItem

        Try
            ProjectContainsItem = FindProjectItem(p, fileName)
        Catch ex As ArgumentException
            ProjectContainsItem = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Stores a value in the project's Globals and marks it to persist, so it is saved with the
    ''' project. No write happens when the stored value already equals sValue. VB string comparison
    ''' treats Nothing as "", so Nothing also matches an empty stored value. Nothing is stored as
    ''' "", and all errors are ignored.
    ''' </summary>
    Public Sub AddPersistedProjectProperty(ByVal sName$, ByVal sValue$, ByVal oProject As Project)
        Try
            ' handle missing start up project.
            If oProject Is Nothing Then
                Exit Sub
            End If

            If oProject.Globals.VariableExists(sName$) AndAlso oProject.Globals.VariableValue(sName$).ToString() = sValue Then Exit Sub

            If sValue Is Nothing Then sValue = ""

            oProject.Globals.VariableValue(sName) = sValue
            If oProject.Globals.VariableExists(sName) And Not oProject.Globals.VariablePersists(sName) Then
                oProject.Globals.VariablePersists(sName) = True
            End If
        Catch ex As Exception
        End Try

    End Sub
    Public Sub SetProjectStringProperty(ByVal sName As String, ByVal oProject As EnvDTE.Project, ByVal sValue As String)
        AddPersistedProjectProperty(sName, sValue, oProject)
    End Sub
    Public Function GetProjectStringProperty(ByVal sName As String, ByVal oProject As EnvDTE.Project) As String
        Return Me.PersistedProjectProperty(oProject, sName)
    End Function
    ''' <summary>
    ''' Returns "" when there is no project or the variable was never set, so callers can test with
    ''' &lt;&gt; "" instead of checking for Nothing.
    ''' </summary>
    Public ReadOnly Property PersistedProjectProperty(ByVal oProject As Project, ByVal sName$) As String
        Get
            ' handle missing start up project.
            If oProject Is Nothing Then
                Return ""
            End If

            If oProject.Globals.VariableExists(sName) Then
                Return CType(oProject.Globals.VariableValue(sName), String)
            Else
                Return ""
            End If
        End Get
    End Property

#End Region


#Region " Properties / Methods "


    ''' <summary>
    ''' Get a reference to the DTE2 application object.
    ''' </summary>
    Public ReadOnly Property AppObject() As DTE
        Get
            Return _applicationObject
        End Get
    End Property

    ''' <summary>
    ''' Get a reference to the Add-In Instance object.
    ''' </summary>
    Public ReadOnly Property AddInInstance() As AddIn
        Get
            Return _addInInstance
        End Get
    End Property

    ''' <summary>
    ''' Get the application data path for this application instance.
    ''' </summary>
    Public ReadOnly Property AddInConfigPath() As String
        Get
            Return _VSAddInConfigPath
        End Get
    End Property

#End Region

#Region " Member functions "

    ''' <summary>
    ''' Looks up the first startup project by name. Any failure, such as no open solution or no
    ''' startup project, gives Nothing.
    ''' </summary>
    Private ReadOnly Property StartupProject() As Project
        Get
            Try
                Dim s As SolutionBuild = App.Solution.SolutionBuild
                Return App.Solution.Projects.Item(s.StartupProjects(0))
            Catch ex As Exception
            End Try

            Return Nothing
        End Get
    End Property
    ''' <summary>
    ''' Falls back to the active project when no startup project can be found.
    ''' </summary>
    Public ReadOnly Property StartupOrActiveProject() As EnvDTE.Project
        Get
            Dim p = StartupProject
            If p Is Nothing Then Return ActiveProject
            Return p
        End Get
    End Property
    ''' <summary>
    ''' Takes the first project selected in Solution Explorer. If that project is not a sketch and
    ''' the startup project is, the startup project is returned instead; otherwise the selected
    ''' project is returned unchanged. With no selection, or on any error, the result is Nothing.
    ''' </summary>
    Public ReadOnly Property ActiveProject() As EnvDTE.Project
        Get
            Try
                Dim p As Project = Nothing

                If Not AppObject.ActiveSolutionProjects Is Nothing AndAlso AppObject.ActiveSolutionProjects.Length > 0 Then
                    p = AppObject.ActiveSolutionProjects.GetValue(0)

                    If Not Me.IsSketchProject(p) Then
                        ' default to start up project.
                        Try
                            Dim s As SolutionBuild = App.Solution.SolutionBuild
                            If Me.IsSketchProject(App.Solution.Projects.Item(s.StartupProjects(0))) Then
                                p = App.Solution.Projects.Item(s.StartupProjects(0))
                            End If
                        Catch ex As Exception
                        End Try
                    End If

                    Return p
                Else
                    Return Nothing
                End If
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Returns the same object as AppObject.
    ''' </summary>
    Public ReadOnly Property thisApplication() As DTE
        Get
            Return _applicationObject
        End Get
    End Property
    ''' <summary>
    ''' Returns the same object as AddInInstance.
    ''' </summary>
    Public ReadOnly Property thisAddInInstance() As AddIn
        Get
            Return _addInInstance
        End Get
    End Property

    Public ReadOnly Property CommandBars() As Microsoft.VisualStudio.CommandBars.CommandBars
        Get
            Return _CommandBars
        End Get
    End Property

    ''' <summary>
    ''' Pumps the Windows Forms message queue so the UI can process pending messages during long
    ''' work. Any exception from DoEvents is ignored.
    ''' </summary>
    Public Sub UIYield()
        Try
            System.Windows.Forms.Application.DoEvents()
        Catch ex As Exception

        End Try
    End Sub

#End Region
End Class
