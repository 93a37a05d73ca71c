' Connects sketch projects in the Visual Studio automation model to board, port, programmer and
' build settings, and supplies the output panes and add-in lookup used around them. Board,
' platform and port values are written to the project either per build configuration or as
' persisted project properties, depending on AppSettings.ToolsSaveBoardPortPerConfig. The readers
' look in the same place, so the same setting must be in effect for both reads and writes.
' SelectedBoard reads the stored names back, switches the current target platform through
' setCurrentTargetPlatform, and resolves a Board through the shared SketchEditor. Include paths
' computed by a SketchBuilder are copied into the compiler tool settings on a background task.
#Region "Imports"

Imports EnvDTE
Imports EnvDTE80

Imports System.Reflection
Imports System.IO

Imports Microsoft.VisualStudio.Shell

Imports Visual.Micro.TorneZaAPI
Imports Visual.Micro.Utils

#End Region ' Imports

Partial Public Class AddInApp
    Inherits SketchAddInAppBase


#Region "Fields"

    ''' <summary>
    ''' Automation root behind the App property and used for the version check in ProjectFileExt.
    ''' </summary>
    Private _applicationObject As DTE2

    ''' <summary>
    ''' Install folder that _VSAddInConfigPath strips a trailing bin folder from.
    ''' </summary>
    Friend instAppPath As String
    ''' <summary>
    ''' Lazily created caches for the two output panes. They are filled on first use by the matching
    ''' properties and reused after that.
    ''' </summary>
    Private _CompilerOutputWindowPane As OutputWindowPane
    Private _DisassemblyOutputWindowPane As OutputWindowPane

    ''' <summary>
    ''' Set by setCurrentTargetPlatform when the application part of the target key changes.
    ''' SelectedPlatformChangedOnly is set instead when only the package or platform changes under
    ''' the same application. Neither flag is cleared in this class.
    ''' </summary>
    Friend SelectedPlatformChanged As Boolean
    Private SelectedPlatformChangedOnly As Boolean


#End Region ' Fields

    ''' <summary>
    ''' Shared across instances. EnsureSketchFilesInProject raises it while files are added so that
    ''' IntelliSense refresh handlers can ignore the resulting events.
    ''' </summary>
    Public Shared SkipIntellisenseRefreshEvents As Boolean


#Region "Contructors and Initializers"

#End Region 'Contructors and Initializers

#Region "Target Platform"

#End Region 'Target Platform

    ''' <summary>
    ''' Finds the "Micro Disassembly" pane in the output window's pane collection, creating it if
    ''' the lookup fails. The Item lookup throws when the name is missing, so the empty Catch turns
    ''' that into Nothing and lets the Add branch run.
    ''' </summary>
    Private ReadOnly Property DisassemblyOutputWindowPane As OutputWindowPane
        Get
            If _DisassemblyOutputWindowPane Is Nothing Then
                Dim outWin As OutputWindow = CType(App.Windows.Item("{34E76E81-EE4A-11D0-AE2E-00A0C90FFFC3}"), Window2).Object
                Try
                    _DisassemblyOutputWindowPane = outWin.OutputWindowPanes.Item("Micro Disassembly")
                Catch ex As Exception
                End Try
                If _DisassemblyOutputWindowPane Is Nothing Then
                    _DisassemblyOutputWindowPane = outWin.OutputWindowPanes.Add("Micro Disassembly")
                End If
            End If
            Return _DisassemblyOutputWindowPane
        End Get
    End Property

    ''' <summary>
    ''' Same lookup-or-create pattern as the disassembly pane, except that the window is made
    ''' visible first and UIYield runs after a new pane is added.
    ''' </summary>
    Private ReadOnly Property CompilerOutputWindowPane As OutputWindowPane
        Get
            If _CompilerOutputWindowPane Is Nothing Then
                Dim win As Window2 = App.Windows.Item("{34E76E81-EE4A-11D0-AE2E-00A0C90FFFC3}")
                win.Visible = True
                Dim outWin As OutputWindow = win.Object
                Try
                    _CompilerOutputWindowPane = outWin.OutputWindowPanes.Item("Micro Build")
                Catch ex As Exception
                End Try
                If _CompilerOutputWindowPane Is Nothing Then
                    _CompilerOutputWindowPane = outWin.OutputWindowPanes.Add("Micro Build")
                    UIYield()
                End If
            End If
            Return _CompilerOutputWindowPane
        End Get
    End Property

    ''' <summary>
    ''' Default property that ignores its argument and always returns the single shared
    ''' SketchEditor, whatever project is passed.
    ''' </summary>
    Private Default ReadOnly Property ProjectEditor(ByVal oProject As Object) As SketchEditor
        Get
            Return SketchEditor
        End Get
    End Property

#Region "Board management"

    ''' <summary>
    ''' Builds a key such as "A|P|X" from the three names and only acts when it differs from
    ''' SelectedAppPlatformKey. Example: the stored key is "A|P|X" and SelectedAppKey is "A". A call
    ''' with ("A","P","Y") sets SelectedPlatformChangedOnly, while a call with ("B","P","X") sets
    ''' SelectedPlatformChanged. Returns True only when the platform was switched.
    ''' </summary>
    Private Function setCurrentTargetPlatform(ByVal appName As String, ByVal packageName As String, ByVal platformName As String) As Boolean
        Dim key As String = appName & "|" & packageName & "|" & platformName
        If (Me.SelectedAppPlatformKey <> key) Then
            If (Me.SelectedAppKey = appName) Then
                Me.SelectedPlatformChangedOnly = True
            Else
                Me.SelectedPlatformChanged = True
            End If
            Me.SelectedAppPlatformKey = key
            Me.SelectedAppKey = appName
            Call SketchBase.setCurrentTargetPlatform(appName, packageName, platformName)
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Resolves the board for a project from its stored name, and falls back to DefaultBoard when
    ''' no name is stored or the name is not found. Every failure is swallowed, so the caller may
    ''' get Nothing or DefaultBoard rather than an exception. The UI change notifications fire on
    ''' each successful pass, even when the board is unchanged.
    ''' </summary>
    Private Function SelectedBoard(ByVal oProject As Object) As Board
        If Not SketchBase.HasBoards Then Return Nothing

        Dim result As Board = Nothing
        Try
            Dim editor As SketchEditor = ProjectEditor(oProject)
            If oProject Is Nothing Then Return Nothing

            Dim boardName As String = ""
            Dim appName As String = ""
            Dim packageName As String = ""
            Dim platformName As String = ""
            ' These keys match the ones written by SetProjectBoardProperties, so both methods must
            ' read and write the same store.
            If AppSettings.ToolsSaveBoardPortPerConfig Then
                boardName = GetProjectConfigurationStringProperty("arduino.board.name", oProject)
                appName = GetProjectConfigurationStringProperty("visualmicro.application.name", oProject)
                packageName = GetProjectConfigurationStringProperty("visualmicro.package.name", oProject)
                platformName = GetProjectConfigurationStringProperty("visualmicro.platform.name", oProject)
            Else
                boardName = GetProjectStringProperty("arduino.board.name", oProject)
                appName = GetProjectStringProperty("visualmicro.application.name", oProject)
                packageName = GetProjectStringProperty("visualmicro.package.name", oProject)
                platformName = GetProjectStringProperty("visualmicro.platform.name", oProject)
            End If

            ' A platform switch invalidates the editor's board index, so it is reset to force the
            ' name lookup below.
            If appName <> "" AndAlso setCurrentTargetPlatform(appName, packageName, platformName) Then
                SketchEditor.SelectedBoardIndex = -1
            End If

            If boardName <> "" Then
                ' Short-cut that returns the already selected board when the names match, skipping
                ' re-selection and the UI notifications.
                If SketchEditor.SelectedBoardIndex > -1 AndAlso editor.SelectedBoard IsNot Nothing AndAlso editor.SelectedBoard.BoardName = boardName Then
                    Return editor.SelectedBoard
                End If
                editor.SelectBoardByName(boardName)
                result = editor.SelectedBoard
            End If

            If result Is Nothing Then
                result = DefaultBoard
            End If

            Try
                OnQueryUICurrentBoardChanged(result)
                OnQueryUICurrentBoardDebugOptionsChanged(result)
            Catch ex As Exception
            End Try
        Catch ex As Exception
        End Try
        Return result
    End Function
#End Region 'Board management

#Region "IDE Properties"

    ''' <summary>
    ''' Reads the programmer name as a board option of the active or startup sketch project. It
    ''' returns an empty string when there is no such project or the lookup throws.
    ''' </summary>
    Friend Property SelectedProgrammerName As String
        Get
            Dim res As String = ""
            Dim hostProject As Object = Me.ActiveOrStartUpProject
            If (hostProject IsNot Nothing AndAlso IsSketchProject(hostProject)) Then
                Try
                    Dim ide As Object = SketchEditor.getBoardPreferences()

                    res = GetProjectBoardOptionProperty("vm.programmer_name", hostProject, ide)
                Catch ex As Exception

                End Try
            End If

            Return res
        End Get
        Set(ByVal value As String)

            ' A Nothing value is normalised to "" so that the stored setting and the
            ' use-programmer flag stay consistent.
            If String.IsNullOrEmpty(value) Then
                value = ""
            End If

            ' The global last-programmer setting is updated even when no sketch project is open.
            Me.AppSettings.ProgrammerLastProgrammer = value
            Dim hostProject As Object = Me.ActiveOrStartUpProject
            If (hostProject IsNot Nothing AndAlso IsSketchProject(hostProject)) Then
                Try

                    Dim ide As Object = SketchEditor.getBoardPreferences()

                    SetProjectBoardOptionProperty("vm.programmer_name", hostProject, ide, value)
                    ' An empty name turns the programmer upload off ("0"), and any other name
                    ' turns it on ("1").
                    Dim useProgrammerValue = ""
                    If value = "" Then
                        useProgrammerValue = "0"
                    Else
                        useProgrammerValue = "1"
                    End If

                    SetProjectBoardOptionProperty("vm.upload.useprogrammer", hostProject, ide, useProgrammerValue)
                Catch ex As Exception

                End Try

            End If
        End Set
    End Property
#End Region 'IDE Properties

#Region "DTE Properties"

    Private ReadOnly Property App As DTE
        <System.Diagnostics.DebuggerStepThrough()>
        Get
            Return _applicationObject
        End Get
    End Property


#End Region 'DTE Properties


    ''' <summary>
    ''' Identifies this add-in among the loaded add-ins by comparing each SatelliteDllPath with the
    ''' running assembly's location. Returns Nothing when none matches.
    ''' </summary>
    Private Function findAddIn() As Helper
        For Each addIn As EnvDTE.AddIn In AppObject.AddIns
            If addIn.SatelliteDllPath = Assembly.GetExecutingAssembly.Location Then
                Return addIn.Object
            End If
        Next

        Return Nothing
    End Function

#Region "Sketch Events"

    ''' <summary>
    ''' Stops the UI timer first so that no tick runs against bars or services being torn down.
    ''' Errors during shutdown are ignored.
    ''' </summary>
    Public Sub OnBeginShutdown()

        If Not _UITimer Is Nothing Then
            Me._UITimer.Enabled = False
            Me._UITimer.Stop()
        End If

        Try
            AutoHideBars()

            If SketchBase.discoveryManagerAvailable Then
                SketchBase.discoveryManager.onShutdown()
            End If
        Catch
        End Try
    End Sub

#End Region 'Sketch Events


    Public ReadOnly Property ProjectFileExt() As String
        Get
            Dim res As String = ".vcproj"
            Try
                If Convert.ToInt16(_applicationObject.Version.Substring(0, 2)) > 9 Then
                    res = ".vcxproj"
                ElseIf Convert.ToInt16(_applicationObject.Version.Substring(0, 2)) > 9 Then
                    res = ".vcxproj"
                End If

            Catch ex As Exception
            End Try
            Return res
        End Get
    End Property

    Public Shared ReadOnly Property SolutionFileExt As String
        Get
            Dim res As String = ".vcproj"
            Try
                res = ".sln"

            Catch ex As Exception
            End Try
            Return res
        End Get
    End Property

    ''' <summary>
    ''' Lower-cases instAppPath and removes a final "\bin" segment. The lookahead keeps any trailing
    ''' backslash, so "C:\X\Bin\" becomes "c:\x\".
    ''' </summary>
    Private ReadOnly Property _VSAddInConfigPath() As String
        Get
            Return System.Text.RegularExpressions.Regex.Replace(instAppPath.ToLower, "\\bin(?=\\?$)", "")
        End Get
    End Property

#Region "Property Access"

#End Region ' Property Access

    ''' <summary>
    ''' Writes the board's identity, key build and upload values, and its application, package and
    ''' platform names to the project. oBoard must not be Nothing because its members are read
    ''' without a check. A sketch project then gets its IntelliSense refreshed so the new board's
    ''' settings apply.
    ''' </summary>
    Public Sub SetProjectBoardProperties(ByVal oProject As Object, ByVal oBoard As Board)
        If oProject Is Nothing Then Exit Sub

        If AppSettings.ToolsSaveBoardPortPerConfig Then

            SetProjectConfigurationStringProperty("arduino.board.name", oProject, oBoard.BoardName)
            SetProjectConfigurationStringProperty("arduino.board.desc", oProject, oBoard.BoardDesc)

            SetProjectConfigurationStringProperty("arduino.board.property_bag", oProject, CType(oBoard, MCUPreferencesMap).ToString)

            SetProjectConfigurationStringProperty("arduino.build.mcu", oProject, oBoard.PropertyValue("build.mcu"))
            SetProjectConfigurationStringProperty("arduino.build.f_cpu", oProject, oBoard.PropertyValue("build.f_cpu"))
            SetProjectConfigurationStringProperty("arduino.build.core", oProject, oBoard.PropertyValue("build.core"))

            SetProjectConfigurationStringProperty("arduino.upload.protocol", oProject, oBoard.PropertyValue("upload.protocol"))
            SetProjectConfigurationStringProperty("arduino.upload.speed", oProject, oBoard.PropertyValue("upload.speed"))
            SetProjectConfigurationStringProperty("arduino.upload.maximum_size", oProject, oBoard.PropertyValue("upload.maximum_size"))

            SetProjectConfigurationStringProperty("visualmicro.application.name", oProject, oBoard.Mcuapp.getName)
            SetProjectConfigurationStringProperty("visualmicro.package.name", oProject, oBoard.TargetPackage.getName)
            SetProjectConfigurationStringProperty("visualmicro.platform.name", oProject, oBoard.TargetPlatform.getName)
        Else

            AddPersistedProjectProperty("arduino.board.name", oBoard.BoardName, oProject)
            AddPersistedProjectProperty("arduino.board.desc", oBoard.BoardDesc, oProject)

            AddPersistedProjectProperty("arduino.board.property_bag", CType(oBoard, MCUPreferencesMap).ToString, oProject) 'can it ever change for a board??

            AddPersistedProjectProperty("arduino.build.mcu", oBoard.PropertyValue("build.mcu"), oProject)
            AddPersistedProjectProperty("arduino.build.f_cpu", oBoard.PropertyValue("build.f_cpu"), oProject)
            AddPersistedProjectProperty("arduino.build.core", oBoard.PropertyValue("build.core"), oProject)

            AddPersistedProjectProperty("arduino.upload.protocol", oBoard.PropertyValue("upload.protocol"), oProject)
            AddPersistedProjectProperty("arduino.upload.speed", oBoard.PropertyValue("upload.speed"), oProject)
            AddPersistedProjectProperty("arduino.upload.maximum_size", oBoard.PropertyValue("upload.maximum_size"), oProject)


            AddPersistedProjectProperty("visualmicro.application.name", oBoard.Mcuapp.getName, oProject)
            AddPersistedProjectProperty("visualmicro.package.name", oBoard.TargetPackage.getName, oProject)
            AddPersistedProjectProperty("visualmicro.platform.name", oBoard.TargetPlatform.getName, oProject)
        End If

        If IsSketchProject(oProject) Then
            RefreshIntellisenseOfSketch(oProject, Nothing)
        End If
    End Sub
    'each project should act as if it is completely independent
    'setting the port will, therefore:
    '   - set the association of the project to the port
    '   - set the global default port to the same port. Only used for new projects.

    Public Sub SetProjectPort(ByVal sPort As String, Optional ByVal oProject As Object = Nothing)

        If oProject Is Nothing Then
            If IsSketchProject(ActiveProject) Then
                oProject = ActiveProject
            ElseIf IsSketchProject(StartupOrActiveProject) Then
                oProject = StartupOrActiveProject
            End If
        End If
        If oProject Is Nothing Then Exit Sub
        If SelectedPort <> sPort Then 'weve set the default port to the same port
            ' The global port also becomes the default for projects that have no port of their
            ' own, as GetProjectPort shows.
            SelectedPort = sPort
        End If
        If AppSettings.ToolsSaveBoardPortPerConfig Then
            SetProjectConfigurationStringProperty("arduino.upload.port", oProject, sPort)
        Else
            AddPersistedProjectProperty("arduino.upload.port", sPort, oProject)
        End If
    End Sub
    ''' <summary>
    ''' Returns the port stored for the project, or the global SelectedPort when the project is
    ''' Nothing or has no port stored.
    ''' </summary>
    Public Function GetProjectPort(ByVal oProject As Object) As String

        If oProject Is Nothing Then Return SelectedPort
        Dim sPort As String

        If AppSettings.ToolsSaveBoardPortPerConfig Then
            sPort = GetProjectConfigurationStringProperty("arduino.upload.port", oProject)
        Else
            sPort = PersistedProjectProperty(oProject, "arduino.upload.port")
        End If
        If sPort = "" Then
            sPort = SelectedPort 'default to the global current serial port
        End If

        Return sPort
    End Function

    ''' <summary>
    ''' Ignores the project and returns the single global setting.
    ''' </summary>
    Public Function GetProjectAutoDiscoverIncludesCache(ByVal oProject As EnvDTE.Project) As Boolean
        Return AppSettings.CompilerCacheDeepSearchResults
    End Function
    Public Sub SetProjectAutoDiscoverIncludesCache(ByVal AutoDisc As Boolean, Optional ByVal oProject As EnvDTE.Project = Nothing)
        AppSettings.CompilerCacheDeepSearchResults = AutoDisc
    End Sub
    ''' <summary>
    ''' A Nothing project returns Nothing, which becomes False for a Boolean result. An unset
    ''' project value falls back to the global default. Any stored value other than "0" counts as
    ''' True.
    ''' </summary>
    Public Function GetSketchAllowLibrarySourceOverride(ByVal oProject As EnvDTE.Project) As Boolean
        If oProject Is Nothing Then Return Nothing

        'we dont need to worry about vb/folder only in projectproperties
        Dim s As String = PersistedProjectProperty(oProject, "arduino.build.skip_library_file_if_exists_in_project")
        If String.IsNullOrEmpty(s) Then
            If AppSettings.AllowLibrarySourceOverride = False Then
                s = "0"
            Else
                s = "1"
            End If
        End If
        If s <> "0" Then Return True Else Return False
    End Function
    ''' <summary>
    ''' Updates the global default first, then stores "1" or "0" on the resolved sketch project, if
    ''' there is one.
    ''' </summary>
    Public Sub SetSketchAllowLibrarySourceOverride(ByVal AutoDisc As Boolean, Optional ByVal oProject As EnvDTE.Project = Nothing)
        AppSettings.AllowLibrarySourceOverride = AutoDisc
        If oProject Is Nothing Then
            If IsSketchProject(ActiveProject) Then
                oProject = ActiveProject
            ElseIf IsSketchProject(StartupOrActiveProject) Then
                oProject = StartupOrActiveProject
            End If
        End If
        If Not oProject Is Nothing Then
            AddPersistedProjectProperty("arduino.build.skip_library_file_if_exists_in_project", If(AutoDisc = True, "1", "0"), oProject)
        End If
    End Sub
    ''' <summary>
    ''' Same resolution as GetSketchAllowLibrarySourceOverride: a stored "0" is False, any other
    ''' stored value is True, and an empty value defers to the global default.
    ''' </summary>
    Public Function GetProjectAutoDiscoverIncludes(ByVal oProject As Object) As Boolean
        If oProject Is Nothing Then Return Nothing

        'we dont need to worry about vb/folder only in projectproperties
        Dim s As String = PersistedProjectProperty(oProject, "arduino.build.auto_discover_includes")
        If String.IsNullOrEmpty(s) Then
            If AppSettings.CompilerDeepSearchIncludesGlobalDefault = False Then
                s = "0"
            Else
                s = "1"
            End If
        End If
        If s <> "0" Then Return True Else Return False
    End Function
    Public Sub SetProjectAutoDiscoverIncludes(ByVal AutoDisc As Boolean, Optional ByVal oProject As EnvDTE.Project = Nothing)
        AppSettings.CompilerDeepSearchIncludesGlobalDefault = AutoDisc
        If oProject Is Nothing Then
            If IsSketchProject(ActiveProject) Then
                oProject = ActiveProject
            ElseIf IsSketchProject(StartupOrActiveProject) Then
                oProject = StartupOrActiveProject
            End If
        End If
        If Not oProject Is Nothing Then
            AddPersistedProjectProperty("arduino.build.auto_discover_includes", If(AutoDisc = True, "1", "0"), oProject)
        End If
    End Sub

    ''' <summary>
    ''' Blocks the caller until the include-path update has finished on a thread-pool task. Errors
    ''' inside that task are swallowed, so this call does not report failure.
    ''' </summary>
    Private Sub SKB_SetProjectIncludePaths(ByVal oProject As Object, ByVal sk As SketchBuilder)
        ThreadHelper.JoinableTaskFactory.Run(Async Function()
                                                 Await System.Threading.Tasks.Task.Run(Sub() Call _SKB_SetProjectIncludePaths(oProject, sk))
                                             End Function)
    End Sub

    ''' <summary>
    ''' Replaces the project's additional include directories with the builder's list, but only when
    ''' the two lists differ once both are made relative to the project folder. This avoids
    ''' rewriting an unchanged setting.
    ''' </summary>
    Private Sub _SKB_SetProjectIncludePaths(ByVal oProject As Object, ByVal sk As SketchBuilder)
        Try
            Dim project As TorveZaProject = TorveZaProject.VMProject(oProject)
            Dim incs As String = sk.AllIncludedPathsString
            Dim currentPath As String = ""

            Dim platform As String = GetProjectPlatform(project)
            Dim libs As Object = Nothing
            ' Project-based sketches use the compiler tool of the configuration returned by
            ' GetProjectPlatform. Folder-only sketches use VSCodeHelper, which is expected to
            ' expose the same AdditionalIncludeDirectories member through late binding.
            If project.IsFolderOnly = False Then
                libs = project.VSProject.Object.Configurations().Item(platform).Tools.Item("VCCLCompilerTool")
            Else
                libs = project.VSCodeHelper
            End If
            If Not libs Is Nothing Then
                Try
                    ' Collapses doubled separators and trims the ends, so "a;;b;" becomes "a;b". A
                    ' missing or unreadable setting is treated as empty.
                    currentPath = libs.AdditionalIncludeDirectories.ToString.Replace(";;", ";").Trim(";"c)
                Catch ex As Exception
                    currentPath = ""
                End Try

                Dim currentDirs As New List(Of String)
                Dim currentDirString As String = currentPath.Trim(";"c).Replace(";;", ";")
                If Not String.IsNullOrEmpty(currentDirString) Then currentDirs.AddRange(currentDirString.Split(New Char() {";"c}))

                Dim newDirs As New List(Of String)
                Dim newDirString As String = incs.Trim(";"c).Replace(";;", ";")
                If Not String.IsNullOrEmpty(newDirString) Then newDirs.AddRange(newDirString.Split(New Char() {";"c}))

                Dim replPrefix As String
                ' Folder-only projects and project-based ones use different macros for the project
                ' root, so relative paths are written with the prefix each host expects.
                If project.IsFolderOnly Then
                    replPrefix = "${projectRoot}"
                Else
                    replPrefix = "$(ProjectDir)"
                End If

                currentDirs = VmPathHelper.MakeRelativePath(Path.GetDirectoryName(oProject.FullName), currentDirs, replPrefix)
                newDirs = VmPathHelper.MakeRelativePath(Path.GetDirectoryName(oProject.FullName), newDirs, replPrefix)

                If Not VmPathHelper.ArePathListsTheSame(currentDirs, newDirs) Then
                    libs.AdditionalIncludeDirectories = String.Join(";", newDirs).Trim(";"c)
                End If
            End If

        Catch ex2 As Exception

        End Try
    End Sub

#Region "UI control Properties"

#End Region 'UI control Properties

#Region "Project Events"


    ''' <summary>
    ''' Keeps the shared skip flag raised while sketch files are added. The flag is cleared after
    ''' the Try block, so it is reset even when _EnsureSketchFilesInProject throws.
    ''' </summary>
    Public Sub EnsureSketchFilesInProject(ByVal oProject As Project)
        Try
            SkipIntellisenseRefreshEvents = True
            _EnsureSketchFilesInProject(oProject)
        Catch ex As Exception


        End Try
        SkipIntellisenseRefreshEvents = False

    End Sub
#End Region 'Project Events
End Class
