' Chooses and remembers the target board, upload port and programmer for a sketch project, and
' exposes the Visual Studio toolbars and Output window panes that the rest of the class writes to.
' Board, application, package, platform and port values are stored as project properties. They are
' kept either per build configuration or once per project, depending on
' AppSettings.ToolsSaveBoardPortPerConfig, and every reader and writer here checks that flag the
' same way so values are read back from where they were written. When a project names no board,
' the cached DefaultBoard is used. It is restored from AppSettings, the editor selection or the
' library default. Output panes are created on first use and cached in fields, and shutdown turns
' off the UI timer before the other cleanup steps.
Option Explicit On
Imports System.Runtime.InteropServices

Partial Public Class AddInApp
    Inherits TorneZaAPI.SketchAddInAppBase
    Implements TorneZaAPI.debug.IdeMessageConsumer
    Implements System.Windows.Forms.IWin32Window


#Region " VSPackage and Toolbars "

    Public Sub DebugerStarterHandler()
        Try
            ' Passes the upload result held in PSUploaded to the debugger start for the startup or
            ' active project.
            OpenOrReStartDebuggerAfterUploadThreadSafe(StartupOrActiveProject, PSUploaded)
        Catch ex As Exception
            MsgBox("Error in main thread debug start handler" & vbCrLf & ex.Message)
        Finally
            ' Clearing PSUploaded in Finally means a later call never reuses this upload result,
            ' even when starting the debugger threw.
            PSUploaded = Nothing
        End Try
    End Sub

    Friend Overloads Sub ResetLastStatusBarMessage()
        Helper.VSPackage.ResetLastStatusBarMessage()
    End Sub

    ''' <summary>
    ''' True only when the library reports zero installed mcu applications; any positive count
    ''' counts as a valid configuration.
    ''' </summary>
    Public ReadOnly Property VMConfigIsNotValid As Boolean
        Get
            If TorneZaAPI.SketchBase.mcuApplications.InstalledApps.Count = 0 Then
                Return True
            End If
            Return False
        End Get
    End Property

    Friend Overloads Property DefaultBoard As TorneZaAPI.Board
        Get
            ' The board is resolved once and cached in _defaultBoard. LastBoardName is filled only
            ' while it is empty, first from the editor's current board and then from the library
            ' default. For example, an empty setting with the editor on "boardA" stores "boardA",
            ' which is then selected by name.
            If _defaultBoard Is Nothing Then
                If AppSettings.LastBoardName = "" AndAlso SketchEditor IsNot Nothing AndAlso SketchEditor.SelectedBoard IsNot Nothing Then
                    AppSettings.LastBoardName = SketchEditor.SelectedBoard.BoardName
                End If

                If AppSettings.LastBoardName = "" AndAlso TorneZaAPI.SketchBase.DefaultBoard IsNot Nothing Then
                    AppSettings.LastBoardName = TorneZaAPI.SketchBase.DefaultBoard.BoardName
                End If
                If AppSettings.LastBoardName <> "" Then
                    ' Any failure while restoring is swallowed, which leaves _defaultBoard as
                    ' Nothing so the next read tries again.
                    Try
                        Dim defAppPkgPlatform As String = AppSettings.LastApplicationName
                        ' The stored application is made current before the board lookup, so the
                        ' name is searched after the application has been switched.
                        If AppSettings.LastApplicationName <> "" Then
                            TorneZaAPI.SketchBase.setCurrentMcuApp(defAppPkgPlatform)
                        End If
                        SketchEditor.SelectBoardByName(AppSettings.LastBoardName)
                        _defaultBoard = SketchEditor.SelectedBoard
                        ' The UI board and debug-option views are refreshed only when a board was
                        ' restored, not on cached reads.
                        OnQueryUICurrentBoardChanged(_defaultBoard)
                        OnQueryUICurrentBoardDebugOptionsChanged(_defaultBoard)
                    Catch ex As Exception

                    End Try

                End If

            End If
            Return _defaultBoard
        End Get
        Set(value As TorneZaAPI.Board)
            ' A value equal to the cached board changes nothing. Setting Nothing clears the cache
            ' but keeps LastBoardName, so the next read restores that board again.
            If _defaultBoard Is Nothing OrElse Not _defaultBoard.Equals(value) Then
                _defaultBoard = value
                If value IsNot Nothing Then
                    AppSettings.LastBoardName = value.BoardName
                End If
            End If

        End Set
    End Property

    Friend Property SelectedPort As String
        Get
            ' The in-memory port takes priority. When it is empty, ComLastPort from settings is
            ' returned, so a port chosen in an earlier session is still offered.
            If _SelectedPort <> "" Then Return _SelectedPort
            Return defaultPort
        End Get

        Set(value As String)
            ' Empty values are ignored. Otherwise the port is kept both in memory and, through
            ' defaultPort, in AppSettings.ComLastPort.
            If value <> "" And value IsNot Nothing Then
                _SelectedPort = value
                defaultPort = value
            End If

        End Set
    End Property
    Private Property defaultPort As String
        Get
            Return AppSettings.ComLastPort
        End Get

        Set(value As String)
            If value <> "" And value IsNot Nothing Then AppSettings.ComLastPort = value
        End Set
    End Property

    ''' <summary>
    ''' These toolbar properties pass straight through to Helper.VSPackage, which owns the command
    ''' bars.
    ''' </summary>
    Friend ReadOnly Property VMicroToolBarvMicro As Microsoft.VisualStudio.CommandBars.CommandBar
        Get
            Return Helper.VSPackage.VMicroToolBarvMicro
        End Get
    End Property

    Friend ReadOnly Property VMicroToolBarPorts As Microsoft.VisualStudio.CommandBars.CommandBar
        Get
            Return Helper.VSPackage.VMicroToolBarPorts
        End Get
    End Property

    Friend ReadOnly Property VMicroToolBarBoards As Microsoft.VisualStudio.CommandBars.CommandBar
        Get
            Return Helper.VSPackage.VMicroToolBarBoards
        End Get
    End Property

    Friend ReadOnly Property VMicroToolBarBoardOptions As Microsoft.VisualStudio.CommandBars.CommandBar
        Get
            Return Helper.VSPackage.VMicroToolBarBoardOptions
        End Get
    End Property

    Friend ReadOnly Property VMicroToolBarBoardDebugOptions As Microsoft.VisualStudio.CommandBars.CommandBar
        Get
            Return Helper.VSPackage.VMicroToolBarBoardDebugOptions
        End Get
    End Property

    Friend ReadOnly Property VMicroToolBarProgrammers As Microsoft.VisualStudio.CommandBars.CommandBar
        Get
            Return Helper.VSPackage.VMicroToolBarProgrammers
        End Get
    End Property

    Friend ReadOnly Property VMicroToolBarProject As Microsoft.VisualStudio.CommandBars.CommandBar
        Get
            Return Helper.VSPackage.VMicroToolBarProject
        End Get
    End Property


#Region "Board Port Menus"

    ''' <summary>
    ''' Exposes the ProjectIntelliRefreshRequired field as a public read/write property.
    ''' </summary>
    Public Property ProjectIntelliRefreshRequiredInstance As Boolean
        Get
            Return ProjectIntelliRefreshRequired
        End Get
        Set(value As Boolean)
            ProjectIntelliRefreshRequired = value
        End Set
    End Property

    Private ReadOnly Property TraceOutputWindowPane As EnvDTE.OutputWindowPane
        Get
            ' OutputWindowPanes.Item throws when no pane has that name. The Catch swallows that,
            ' and the following line adds the pane, so the first read creates it and later reads
            ' use the cached field.
            If _TraceOutputWindowPane Is Nothing Then
                Dim ow As EnvDTE.OutputWindow = App.Windows.Item(EnvDTE.Constants.vsWindowKindOutput).Object
                Try
                    _TraceOutputWindowPane = ow.OutputWindowPanes.Item("Micro System Trace")
                Catch ex As Exception

                End Try

                If _TraceOutputWindowPane Is Nothing Then _TraceOutputWindowPane = ow.OutputWindowPanes.Add("Micro System Trace")
            End If
            Return _TraceOutputWindowPane
        End Get
    End Property

    Private ReadOnly Property DebugTextMsgOutputWindowPane As EnvDTE.OutputWindowPane
        Get
            If _DebugTextMsgWindowPane Is Nothing Then
                ' Unlike the trace pane, the debug panes make the Output window visible. This
                ' happens only on the first read, because it sits inside the Is Nothing check.
                Dim owd As EnvDTE80.Window2 = App.Windows.Item(EnvDTE.Constants.vsWindowKindOutput)
                owd.Visible = True
                Dim ow As EnvDTE.OutputWindow = owd.Object
                Try
                    _DebugTextMsgWindowPane = ow.OutputWindowPanes.Item("Micro Debug Message")
                Catch ex As Exception

                End Try

                If _DebugTextMsgWindowPane Is Nothing Then _DebugTextMsgWindowPane = ow.OutputWindowPanes.Add("Micro Debug Message")
            End If
            Return _DebugTextMsgWindowPane
        End Get
    End Property
#End Region

    Private ReadOnly Property DebugTraceOutputWindowPane As EnvDTE.OutputWindowPane
        Get
            If _DebugTraceOutputWindowPane Is Nothing Then
                Dim owd As EnvDTE80.Window2 = App.Windows.Item(EnvDTE.Constants.vsWindowKindOutput)
                owd.Visible = True
                Dim ow As EnvDTE.OutputWindow = owd.Object
                Try
                    _DebugTraceOutputWindowPane = ow.OutputWindowPanes.Item("Micro Debug Trace")
                Catch ex As Exception

                End Try

                If _DebugTraceOutputWindowPane Is Nothing Then _DebugTraceOutputWindowPane = ow.OutputWindowPanes.Add("Micro Debug Trace")
            End If
            Return _DebugTraceOutputWindowPane
        End Get
    End Property


    Private ReadOnly Property DisassemblyOutputWindowPane As EnvDTE.OutputWindowPane
        Get
            If _DisassemblyOutputWindowPane Is Nothing Then
                ' The disassembly pane is found or created like the others but does not show the
                ' Output window.
                Dim ow As EnvDTE.OutputWindow = DirectCast(App.Windows.Item(EnvDTE.Constants.vsWindowKindOutput), EnvDTE80.Window2).Object
                Try
                    _DisassemblyOutputWindowPane = ow.OutputWindowPanes.Item("Micro Disassembly")
                Catch ex As Exception

                End Try

                If _DisassemblyOutputWindowPane Is Nothing Then _DisassemblyOutputWindowPane = ow.OutputWindowPanes.Add("Micro Disassembly")
            End If
            Return _DisassemblyOutputWindowPane
        End Get
    End Property

    Private ReadOnly Property ProjectEditor As TorneZaAPI.SketchEditor
        Get
            Return SketchEditor
        End Get
    End Property
    ''' <summary>
    ''' The key joins the three names with "|", for example "appA|pkgB|platC". The flags and the
    ''' library are updated only when the key differs. Returns True on a change so the caller can
    ''' drop a board selected under the old platform.
    ''' </summary>
    Private Function setCurrentTargetPlatform(ByVal appName As String, packageName As String, platformName As String) As Boolean
        Dim key As String = appName & "|" & packageName & "|" & platformName
        If SelectedAppPlatformKey <> key Then
            ' If the application is the same and only the package or platform differs,
            ' SelectedPlatformChangedOnly is set; otherwise SelectedPlatformChanged is set. Both
            ' flags are only ever set to True here.
            If SelectedAppKey = appName Then
                SelectedPlatformChangedOnly = True
            Else
                SelectedPlatformChanged = True
            End If
            SelectedAppPlatformKey = key
            SelectedAppKey = appName
            TorneZaAPI.SketchBase.setCurrentTargetPlatform(appName, packageName, platformName)
            Return True
        End If
        Return False
    End Function

    Private Function SelectedBoard(ByVal oProject As Object) As TorneZaAPI.Board

        ' The missing-board description is cleared first, so it describes only this call.
        LastSelectedMissingBoardName = ""
        ' With no boards loaded, or no project, Nothing is returned without touching the selection
        ' or the UI.
        If Not TorneZaAPI.SketchBase.HasBoards Then Return Nothing
        Dim oBoard As TorneZaAPI.Board = Nothing
        Try
            Dim ep As TorneZaAPI.SketchEditor = ProjectEditor
            If oProject Is Nothing Then Return Nothing
            Dim boardname As String = ""
            Dim appname As String = ""
            Dim packagename As String = ""
            Dim platformname As String = ""
            ' The four names are read from the same configuration-level or project-level store
            ' that SetProjectBoardProperties writes to.
            If AppSettings.ToolsSaveBoardPortPerConfig Then
                boardname = GetProjectConfigurationStringProperty("arduino.board.name", oProject)
                appname = GetProjectConfigurationStringProperty("visualmicro.application.name", oProject)
                packagename = GetProjectConfigurationStringProperty("visualmicro.package.name", oProject)
                platformname = GetProjectConfigurationStringProperty("visualmicro.platform.name", oProject)
            Else
                boardname = GetProjectStringProperty("arduino.board.name", oProject)
                appname = GetProjectStringProperty("visualmicro.application.name", oProject)
                packagename = GetProjectStringProperty("visualmicro.package.name", oProject)
                platformname = GetProjectStringProperty("visualmicro.platform.name", oProject)
            End If
            If appname <> "" Then
                ' A changed platform sets SelectedBoardIndex to -1, so the shortcut below cannot
                ' return a board from the previous platform.
                If setCurrentTargetPlatform(appname, packagename, platformname) Then SketchEditor.SelectedBoardIndex = -1
            End If

            If boardname <> "" Then
                ' If the editor already holds this board, it is returned at once and the UI
                ' refresh below is skipped.
                If SketchEditor.SelectedBoardIndex > -1 AndAlso ep.SelectedBoard IsNot Nothing AndAlso ep.SelectedBoard.BoardName = boardname Then Return ep.SelectedBoard

                ep.SelectBoardByName(boardname)
                Try
                    oBoard = ep.SelectedBoard
                Catch ex As Exception
                    ' When reading the selection throws, a description of the board, package and
                    ' platform is kept for messages and Nothing is returned. DefaultBoard is not
                    ' used as a fallback in this case.
                    LastSelectedMissingBoardName = String.Format("Board: {0}, Pkg: {1}, Platform {2}", boardname, packagename, platformname)
                    Return Nothing
                End Try

            End If

            ' Projects with no stored board name, or whose name selected nothing, fall back to
            ' DefaultBoard.
            If oBoard Is Nothing Then
                oBoard = DefaultBoard
            End If

            ' Errors during the UI refresh are ignored so the board found is still returned. Any
            ' other failure falls to the outer Catch and returns whatever oBoard held.
            Try
                OnQueryUICurrentBoardChanged(oBoard)
                OnQueryUICurrentBoardDebugOptionsChanged(oBoard)
            Catch ex As Exception

            End Try
        Catch ex As Exception

        End Try
        Return oBoard

    End Function

    Friend Property SelectedProgrammerName As String

        Get
            ' A value is read only when the active or startup project has the same name as
            ' _lastSketchProject; otherwise, or on any error, "" is returned.
            Dim ss As String = ""
            Dim ap As Object = ActiveOrStartUpProject
            If ap IsNot Nothing AndAlso _lastSketchProject IsNot Nothing Then
                If _lastSketchProject.Name = ap.Name Then
                    Try

                        Dim bp As TorneZaAPI.Board = SketchEditor.getBoardPreferences()
                        ss = GetProjectBoardOptionProperty("vm.programmer_name", ap, bp)

                    Catch ex As Exception

                    End Try

                End If
            End If

            Return ss
        End Get
        Set(value As String)
            ' Nothing becomes "" so that settings and project properties never hold a null
            ' programmer.
            If String.IsNullOrEmpty(value) Then value = ""
            Me.AppSettings.ProgrammerLastProgrammer = value
            Dim ap As Object = ActiveOrStartUpProject
            If ap IsNot Nothing AndAlso IsSketchProject(ap) Then
                Try

                    Dim bp As TorneZaAPI.Board = SketchEditor.getBoardPreferences()
                    SetProjectBoardOptionProperty("vm.programmer_name", ap, bp, value)
                    ' An empty name writes "0" and any other name writes "1" to
                    ' vm.upload.useprogrammer, so the flag always follows the name.
                    Dim isProgrammer As String = If(value = "", "0", "1")
                    SetProjectBoardOptionProperty("vm.upload.useprogrammer", ap, bp, isProgrammer)

                Catch ex As Exception

                End Try

            End If

        End Set
    End Property

#End Region

    Private ReadOnly Property App As EnvDTE.DTE
        <DebuggerStepThrough>
        Get
            Return _applicationObject
        End Get
    End Property


    Public Sub OnBeginShutdown()
        ' IsShuttingDown is set before anything else. Each later step has its own Try, so a
        ' failure in one does not skip the steps after it.
        TorneZaAPI.SketchBase.IsShuttingDown = True
        If _UITimer IsNot Nothing Then
            _UITimer.Enabled = False
            _UITimer.Stop()
        End If
        Try
            Me.AutoHideBars()
        Catch
        End Try
        Try
            If TorneZaAPI.SketchBase.discoveryManagerAvailable Then TorneZaAPI.SketchBase.discoveryManager.onShutdown()
        Catch ex As Exception
        End Try
        If bufferedLogger IsNot Nothing Then bufferedLogger.Dispose()

    End Sub
    Public ReadOnly Property ProjectFileExt As String
        Get
            Dim output As String = ".vcproj"
            Try
                ' The first two characters of the DTE version are parsed. "15.0" gives 15, which
                ' is above 9, so ".vcxproj" is returned. "9.0" gives "9.", which fails to parse,
                ' so the ".vcproj" default is kept.
                If Convert.ToInt16(_applicationObject.Version.Substring(0, 2)) > 9 Then
                    Return ".vcxproj"
                End If
            Catch ex As Exception

            End Try

            Return output
        End Get
    End Property

    Public Shared ReadOnly Property SolutionFileExt As String
        Get
            ' Returns ".sln" on every call.
            Dim output As String
            Try
                output = ".sln"
            Catch ex As Exception

            End Try

            Return output
        End Get
    End Property

    Private ReadOnly Property _VSAddInConfigPath As String
        Get
            ' The whole path is lowercased and a trailing "\bin" is removed, so "C:\Tools\Bin" becomes
            ' "c:\tools".
            Return System.Text.RegularExpressions.Regex.Replace(instAppPath.ToLower(), "\\bin(?=\\?$)", "")
        End Get
    End Property

    Public Sub SetProjectBoardProperties(oProject As Object, oBoard As TorneZaAPI.Board)
        ' oBoard is used without a null check, so callers must pass a board. The application,
        ' package and platform names written here are the keys SelectedBoard reads back.
        If oProject Is Nothing Then Return
        If AppSettings.ToolsSaveBoardPortPerConfig Then

            SetProjectConfigurationStringProperty("arduino.board.name", oProject, oBoard.BoardName)
            SetProjectConfigurationStringProperty("arduino.board.desc", oProject, oBoard.BoardDesc)
            ' The whole board property map is kept as a single string, next to a few individual
            ' build and upload values.
            SetProjectConfigurationStringProperty("arduino.board.property_bag", oProject, DirectCast(oBoard, Utils.MCUPreferencesMap).ToString)
            SetProjectConfigurationStringProperty("arduino.build.mcu", oProject, oBoard.PropertyValue("build.mcu"))
            SetProjectConfigurationStringProperty("arduino.build.f_cpu", oProject, oBoard.PropertyValue("build.f_cpu"))
            SetProjectConfigurationStringProperty("arduino.build.core", oProject, oBoard.PropertyValue("build.core"))
            SetProjectConfigurationStringProperty("arduino.upload.protocol", oProject, oBoard.PropertyValue("upload.protocol"))
            SetProjectConfigurationStringProperty("arduino.upload.speed", oProject, oBoard.PropertyValue("upload.speed"))
            SetProjectConfigurationStringProperty("arduino.upload.maximum_size", oProject, oBoard.PropertyValue("upload.maximum_size"))


            SetProjectConfigurationStringProperty("visualmicro.application.name", oProject, oBoard.Mcuapp.getName())
            SetProjectConfigurationStringProperty("visualmicro.package.name", oProject, oBoard.TargetPackage.getName())
            SetProjectConfigurationStringProperty("visualmicro.platform.name", oProject, oBoard.TargetPlatform.getName())
        Else

            AddPersistedProjectProperty("arduino.board.name", oBoard.BoardName, oProject)
            AddPersistedProjectProperty("arduino.board.desc", oBoard.BoardDesc, oProject)
            AddPersistedProjectProperty("arduino.board.property_bag", DirectCast(oBoard, Utils.MCUPreferencesMap).ToString, oProject)
            AddPersistedProjectProperty("arduino.build.mcu", oBoard.PropertyValue("build.mcu"), oProject)
            AddPersistedProjectProperty("arduino.build.f_cpu", oBoard.PropertyValue("build.f_cpu"), oProject)
            AddPersistedProjectProperty("arduino.build.core", oBoard.PropertyValue("build.core"), oProject)
            AddPersistedProjectProperty("arduino.upload.protocol", oBoard.PropertyValue("upload.protocol"), oProject)
            AddPersistedProjectProperty("arduino.upload.speed", oBoard.PropertyValue("upload.speed"), oProject)
            AddPersistedProjectProperty("arduino.upload.maximum_size", oBoard.PropertyValue("upload.maximum_size"), oProject)


            AddPersistedProjectProperty("visualmicro.application.name", oBoard.Mcuapp.getName(), oProject)
            AddPersistedProjectProperty("visualmicro.package.name", oBoard.TargetPackage.getName(), oProject)
            AddPersistedProjectProperty("visualmicro.platform.name", oBoard.TargetPlatform.getName(), oProject)
        End If
        ' Only sketch projects get an IntelliSense refresh after their board properties change.
        If IsSketchProject(oProject) Then
            RefreshIntellisenseOfSketch(oProject, Nothing)

        End If


    End Sub

    Public Sub SetProjectPort(sPort As String, Optional oProject As Object = Nothing)
        ' With no project given, the active project is tried first and then the startup-or-active
        ' project, and only a sketch project is accepted.
        If oProject Is Nothing Then
            If IsSketchProject(ActiveProject) Then
                oProject = ActiveProject
            ElseIf IsSketchProject(StartupOrActiveProject) Then
                oProject = StartupOrActiveProject
            End If
        End If
        ' If no sketch project is found, the method returns without updating SelectedPort either.
        If oProject Is Nothing Then Return

        If SelectedPort <> sPort Then
            SelectedPort = sPort
        End If
        If AppSettings.ToolsSaveBoardPortPerConfig Then
            SetProjectConfigurationStringProperty("arduino.upload.port", oProject, sPort)

        Else
            AddPersistedProjectProperty("arduino.upload.port", sPort, oProject)
        End If
    End Sub


    Public Function GetProjectPort(oProject As Object) As String
        Dim s As String
        ' With no project, or with an empty project value, the port falls back to SelectedPort,
        ' which in turn can fall back to the saved ComLastPort.
        If oProject Is Nothing Then
            s = SelectedPort
        Else
            If AppSettings.ToolsSaveBoardPortPerConfig Then
                s = GetProjectConfigurationStringProperty("arduino.upload.port", oProject)
            Else
                s = Me.GetProjectStringProperty("arduino.upload.port", oProject)
            End If
            If s = "" Then s = SelectedPort
        End If
        Return s

    End Function

    ''' <summary>
    ''' This is a global setting; the project argument does not affect the result.
    ''' </summary>
    Public Function GetProjectAutoDiscoverIncludesCache(oProject As Object) As Boolean
        Return AppSettings.CompilerCacheDeepSearchResults
    End Function

    Public Sub SetProjectAutoDiscoverIncludesCache(AutoDisc As Boolean, Optional oProject As EnvDTE.Project = Nothing)
        AppSettings.CompilerCacheDeepSearchResults = AutoDisc
    End Sub


    Public Function GetSketchAllowLibrarySourceOverride(oProject As Object) As Boolean
        If oProject Is Nothing Then Return False
        ' "0" means off and any other non-empty value means on. An empty value takes the global
        ' default: with AllowLibrarySourceOverride False it becomes "0" and the result is False,
        ' and with it True the result is True.
        Dim disc As String = Me.GetProjectStringProperty("arduino.build.skip_library_file_if_exists_in_project", oProject)
        If String.IsNullOrEmpty(disc) AndAlso Not AppSettings.AllowLibrarySourceOverride Then disc = "0"
        Return disc <> "0"
    End Function

    Public Sub SetSketchAllowLibrarySourceOverride(AutoDisc As Boolean, Optional oProject As EnvDTE.Project = Nothing)
        ' The global default is updated even when no sketch project is found to write to.
        AppSettings.AllowLibrarySourceOverride = AutoDisc
        If oProject Is Nothing Then
            If IsSketchProject(ActiveProject) Then
                oProject = ActiveProject
            ElseIf IsSketchProject(StartupOrActiveProject) Then
                oProject = StartupOrActiveProject
            End If
        End If

        If oProject IsNot Nothing Then

            Dim SeachVal As String = If(AutoDisc, "1", "0")
            ' This is always stored as a project-wide property, whatever
            ' ToolsSaveBoardPortPerConfig says.
            Me.AddPersistedProjectProperty("arduino.build.skip_library_file_if_exists_in_project", SeachVal, oProject)
        End If
    End Sub

    Public Function GetProjectAutoDiscoverIncludes(oProject As Object) As Boolean
        If oProject Is Nothing Then Return False
        ' Same pattern as above: an empty property uses CompilerDeepSearchIncludesGlobalDefault,
        ' and any value other than "0" is True.
        Dim disc As String = Me.GetProjectStringProperty("arduino.build.auto_discover_includes", oProject)
        If String.IsNullOrEmpty(disc) AndAlso Not AppSettings.CompilerDeepSearchIncludesGlobalDefault Then disc = "0"
        Return disc <> "0"
    End Function

    ''' <summary>
    ''' Returns False whether or not a project is given.
    ''' </summary>
    Public Function GetProjectAutoDiscoverIncludesScons(oProject As Object) As Boolean
        If oProject Is Nothing Then Return False
        Return False
    End Function

    Public Function GetProjectDeepSearchLibsInLibs(oProject As Object) As String
        ' A missing project or an empty property gives "all"; otherwise the stored text is
        ' returned unchanged.
        If oProject Is Nothing Then Return "all"
        Dim disc As String = Me.GetProjectStringProperty("vm.preproc.lib-search.lib-in-lib", oProject)
        If String.IsNullOrEmpty(disc) Then
            Return "all"
        End If

        Return disc
    End Function

    Public Function GetProjectDeepSearchLibsInSketch(oProject As Object) As String
        ' Same defaulting as the lib-in-lib setting, but for the lib-in-sketch search property.
        If oProject Is Nothing Then Return "all"
        Dim disc As String = Me.GetProjectStringProperty("vm.preproc.lib-search.lib-in-sketch", oProject)
        If String.IsNullOrEmpty(disc) Then Return "all"


        Return disc
    End Function

End Class
