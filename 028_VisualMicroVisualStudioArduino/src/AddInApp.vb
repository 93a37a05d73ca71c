' Holds the state and small helpers of the add-in's main application class: shared flags and
' caches for startup, serial-port lists and timing, DTE event sinks, output panes, menu handles
' and license lookups. The DebugToolEnabled setter copies one flag into every SketchBase feature
' switch and then resets the compiler pane. VMProjectToBuild picks the project to build from the
' settings, then swaps a shared-items (.vcxitems) project for the startup project. The status-bar
' members forward to Helper.VSPackage. Handle exposes the IDE main window, so the class can act as
' the owner of WinForms dialogs.
Imports EnvDTE80
Imports EnvDTE
Imports System.Diagnostics
Imports Visual.Micro.Utils
Imports Visual.Micro.TorneZaAPI
Imports Visual.Micro.TorneZaAPI.debug
Imports Visual.Micro.TorneZaAPI.utility
Imports Visual.Micro.AddInFramework
Imports EnvDTE100
Imports Microsoft.VisualStudio.VCProjectEngine
Imports Microsoft.VisualStudio.CommandBars
Imports System.Threading
Imports System.Threading.Tasks

Partial Public Class AddInApp
    Inherits SketchAddInAppBase
    Implements IdeMessageConsumer, System.Windows.Forms.IWin32Window

    Public Shared StartupIsComplete As Boolean = False
    Private Shared StartupPreMessages As New List(Of String)

    Private Shared VSArrayIndexStart As Short = 0

    Public Shared ProjectIntelliRefreshRequired As Boolean = False
    Private Shared HasDisplayedInvalidBoardWarning As Boolean = False
    ''' <summary>
    ''' SetStatusInProgress assigns Nothing here, which for a DateTime is DateTime.MinValue.
    ''' </summary>
    Private Shared LastUIYieldTime As New DateTime
    Friend Shared lastBoardPortNames As New List(Of String)
    Friend Shared lastBoardPortLabels As New List(Of String)
    Private Shared lastBoardPortCheck As DateTime = DateTime.Now
    Private Shared lastDiscoveredNewBoard As Board = Nothing
    Public Shared AppTimerDelayUntil As DateTime = DateTime.Now
    Private Shared checkForUpdateTime As DateTime = DateTime.Now

    Private events2 As EnvDTE80.Events2

#Region "DTE events"

    ''' <summary>
    ''' Declared WithEvents, so assigning an events object hooks any Handles methods for it, and
    ''' replacing the object unhooks the previous one.
    ''' </summary>
    Private WithEvents _WindowEvents As EnvDTE.WindowEvents
    Private WithEvents _WindowVisibilityEvents As WindowVisibilityEvents
    Private WithEvents _SolutionSelectionEvents As EnvDTE.SelectionEvents
    Private WithEvents _DocEvents As EnvDTE.DocumentEvents
    Private WithEvents _ProjectItemsEvents As EnvDTE.ProjectItemsEvents
    Private WithEvents _AppEvents As EnvDTE.SolutionEvents
    Private WithEvents _ProjectsEvents As EnvDTE.ProjectsEvents
    Private WithEvents _CmdEvents As EnvDTE.CommandEvents
#End Region

    Public DebugerStarterDelegate As DebugerStarter

    ''' <summary>
    ''' Returns False only when GDB debugging is on in the settings and the active or startup
    ''' project is a sketch project that supports GDB. Every other case gives True, and so does any
    ''' exception thrown while checking.
    ''' </summary>
    Friend ReadOnly Property DebugSimpleModeEnabled As Boolean
        Get
            ' ReSharper disable once EmptyGeneralCatchClause
            Try
                If AppSettings.DebuggerGdbEnabled Then
                    Dim vmProj As EnvDTE.Project = ActiveOrStartUpProject
                    If vmProj IsNot Nothing AndAlso IsSketchProject(vmProj) AndAlso IsGdbProjectSupported(vmProj, Nothing) Then
                        Return False
                    End If
                End If
            Catch ex As Exception

            End Try
            Return True
        End Get
    End Property

    ''' <summary>
    ''' This and the next two properties go through ProductManager, which reads
    ''' SketchBase.ProductManager rather than a field of this class.
    ''' </summary>
    Public ReadOnly Property IsTrialLicenseKey As Boolean
        Get
            Return ProductManager.isTrialLicenseKey(PRODUCTID_BASIC_DEBUGGER)
        End Get
    End Property

    Public ReadOnly Property IsLicenseExpired As Boolean
        Get
            Return ProductManager.isLicenseExpired(PRODUCTID_BASIC_DEBUGGER)
        End Get
    End Property

    Public ReadOnly Property LicenseExpirationDateAsString As String
        Get
            Return ProductManager.GetLicenseExpirationDateAsString()
        End Get
    End Property

    ''' <summary>
    ''' The setter copies one value into every SketchBase Support flag. intFeatures is set to 99
    ''' whether the value is True or False.
    ''' </summary>
    Public Property DebugToolEnabled() As Boolean
        Get
            Return _DebugToolEnabled
        End Get
        Set(ByVal value As Boolean)
            _DebugToolEnabled = value
            SketchBase.SupportNoRequiredUpdate = value
            SketchBase.SupportLocalCore = value
            SketchBase.SupportLocalLibraries = value
            SketchBase.SupportDebug = value
            SketchBase.SupportBronze = value
            SketchBase.SupportSilver = value
            SketchBase.SupportGold = value
            SketchBase.SupportSerialReconnect = value
            SketchBase.SupportSerialCStr = value
            SketchBase.SupportSharedLibProjects = value
            SketchBase.SupportGdb = value
            SketchBase.intFeatures = 99
            ' The pane reset is wrapped so that a failure cannot escape the setter after the flags
            ' have already changed.
            Try
                Helper.AddInApp.CompilerWindowPaneReset()
            Catch ex As Exception

            End Try
        End Set
    End Property

    ''' <summary>
    ''' The result is typed Object, so members such as FullName are resolved at run time.
    ''' </summary>
    Public ReadOnly Property VMProjectToBuild As Object
        Get
            Dim vmProj As Object
            ' Example: with AlwaysBuildCodeEditorProject off and a startup project that is not a
            ' sketch, the active project is used instead.
            If Not AppSettings.AlwaysBuildCodeEditorProject Then
                vmProj = StartupOrActiveProject
                If Not IsSketchProject(vmProj) Then
                    vmProj = ActiveProject
                End If
            Else
                'should be active or start up project
                vmProj = ActiveOrStartUpProject
            End If

            ' ReSharper disable once EmptyGeneralCatchClause
            Try
                ' A .vcxitems shared-items project is replaced by the startup project. If FullName
                ' throws, the exception is swallowed and the earlier choice is kept.
                If vmProj IsNot Nothing AndAlso vmProj.FullName.EndsWith(".vcxitems") Then
                    If StartupProject IsNot vmProj Then
                        vmProj = StartupProject
                    End If
                End If
            Catch ex As Exception
            End Try

            Return vmProj
        End Get
    End Property

    ''' <summary>
    ''' Gives "__vm" for a null project or a normal project, and ".vs\__vm" when the cached or newly
    ''' created project is folder-only.
    ''' </summary>
    Friend Function VMICRO_ProjectFolderName(oProject As Object) As String 'vmproj
        Const defaultName As String = "__vm"
        If oProject Is Nothing Then
            Return defaultName
        End If
        Dim vmProject = GetTorveZaProjectFromCacheOrNew(oProject)
        If vmProject.IsFolderOnly Then
            Return ".vs\" & defaultName
        End If
        Return defaultName
    End Function


    Private _lastSolChangedProject As EnvDTE.Project

    Private CONTEXTS_NONE As Object
    Private _PlatformExplorerToolWindow As Object
    Private _PlatformExplorerUserControl As MicroPlatformExplorer
    Private _SerialViewerToolWindow As Object
    Private _SerialViewerToolWindows As List(Of Object)
    Private _SerialViewerUserControl As SerialViewer
    Private _SerialViewerUserControls As List(Of Object)
    Friend SketchApp As PApplet
    Friend Const CmdNamePrefix As String = ""
    Public Const ApplicationRootClass As String = "Visual.Micro.Visual.Studio.Arduino.Helper."
    Friend instPath As String
    Friend instAppPath As String

    Private WithEvents _UITimer As System.Timers.Timer

    Private _SerialPortsList As String
    Private _DocToAutoClose As EnvDTE.Document
    Private _AppSettings As AddInToolsOptions
    Private _lastSketchProject As EnvDTE.Project

    Friend ReadOnly Property UIIsSet() As Boolean
        Get
            Return _UIIsSet
        End Get
    End Property

    Public Property AppSettings() As AddInToolsOptions
        Get
            Return _AppSettings
        End Get
        Set(value As AddInToolsOptions)
            _AppSettings = value
        End Set
    End Property

    Private CPPProjPropertiesExtenderProvider As AddInProjectPropertiesExtenderProvider
    Private CPPProjPropertiesExtenderProviderCookie As Integer
    Private CPPFolderNodePropertiesExtenderProvider As AddInCppFolderNodePropertiesExtenderProvider
    Private CPPFolderNodePropertiesExtenderProviderCookie As Integer
    Private CPPFileNodePropertiesExtenderProvider As AddInCppFileNodePropertiesExtenderProvider
    Private CPPFileNodePropertiesExtenderProviderCookie As Integer

    Private _defaultBoard As Board

    Private SelectedPortButton As CommandBarButton
    Private SelectedBoardButton As CommandBarButton


    Private ArduinoSerialPortMenu As CommandBarPopup, ArduinoOtherSerialPortMenu As CommandBarPopup, ArduinoToolsProgrammersMenu As CommandBarPopup
    Friend Commands As Commands2
    Private _CompilerOutputWindowPane As OutputWindowPane
    Private _DisassemblyOutputWindowPane As OutputWindowPane
    Private _DebugTraceOutputWindowPane As OutputWindowPane
    Private _DebugTextMsgWindowPane As OutputWindowPane

    Private _TraceOutputWindowPane As OutputWindowPane


    Friend SelectedPlatformChanged As Boolean
    Private SelectedPlatformChangedOnly As Boolean


    Private _lastVMicroProject As TorveZaProject

    Private HasPromptedBoardNotSupportedForDebugError As Boolean

    Public BuilderWrapper As SketchEditor

    Private uiTargetPackage As MCUTargetPackage
    Private uiTargetPlatform As MCUTargetPlatform

    Private Shared SketchFileOpenMRUMenu As CommandBarPopup


    ''' <summary>
    ''' One declaration creates both fields, and each one is a Dictionary(Of String,
    ''' MCUPreferencesMap).
    ''' </summary>
    Friend VMBoardOptionsCurrentMenuItems, VMBoardOptionsCurrentMenuItemsKeyValueMap As Dictionary(Of String, MCUPreferencesMap)
    Friend VMBoardDebugOptionsCurrentMenuItems, VMBoardDebugOptionsCurrentMenuItemsKeyValueMap As Dictionary(Of String, MCUPreferencesMap)

    Friend IsTryBuyPromptRequired As Boolean
    Friend IsTryBuyPromptStarted As DateTime

    Private bufferedLogger As BufferedMessageConsumer

    Friend Shared McuAppConfigChanged As Boolean
    Private IsAS7 As Integer
    Private _ProductManager As Utils.LicenseShared.ActivationManager
#Region "debug singleton"
    Private VmProjEventsDisabled As Boolean

    Friend ActiveDebugListener As DebugListener

    Friend ReadOnly Property ProductManager As Utils.LicenseShared.ActivationManager
        Get
            Return SketchBase.ProductManager
        End Get
    End Property


    Private miCmdList As Array

    Private projectToRename As EnvDTE.Project
    Private sketchReNamed As String
    Private sketchOldName As String

    Private RequireToggleShowAll As Boolean

#End Region

    ''' <summary>
    ''' Returns the cached field as it stands, which is Nothing after CurrentSketchCacheClear.
    ''' </summary>
    Friend Function GetLastSketchProjectIfKnown() As Object
        Return _lastSketchProject
    End Function

    ''' <summary>
    ''' Reads the board from SketchEditor and returns Nothing when no editor exists.
    ''' </summary>
    Friend Function GetLastSketchProjectBoardIfKnown() As Board
        If SketchEditor IsNot Nothing Then
            Return SketchEditor.getBoardPreferences()
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Drops the cached sketch project and clears the status bar. A refresh is flagged only when an
    ''' active or startup project exists, so with nothing open the flag keeps its previous value.
    ''' </summary>
    Friend Sub CurrentSketchCacheClear()
        _lastSketchProject = Nothing
        Helper.VSPackage.ClearStatusbarMessage()
        If ActiveOrStartUpProject IsNot Nothing Then
            ProjectIntelliRefreshRequired = True
        End If
    End Sub

    Friend Sub ClearStatusbarMessage()
        Helper.VSPackage.ClearStatusbarMessage()
    End Sub

    Friend Sub ShowLastStatusbarMessage()
        Helper.VSPackage.ShowLastStatusbarMessage()
    End Sub

    ''' <summary>
    ''' Each call forwards the progress state and also resets LastUIYieldTime to DateTime.MinValue.
    ''' </summary>
    Friend Sub SetStatusInProgress(state As Boolean, Optional label As String = "", Optional amountComplete As Integer = 0, Optional iTotal As Integer = 0)
        Helper.VSPackage.SetStatusInProgress(state, label, amountComplete, iTotal)
        LastUIYieldTime = Nothing
    End Sub

    ''' <summary>
    ''' progressLabel is an Integer here and is passed through unchanged.
    ''' </summary>
    Friend Sub SetStatusbarMessage(msg As String, Optional highlight As Boolean = False, Optional progressState As Boolean = False, Optional progressAmount As Integer = 0, Optional progressTotal As Integer = 0, Optional progressLabel As Integer = 0)
        Helper.VSPackage.SetStatusbarMessage(msg, highlight, progressState, progressAmount, progressTotal, progressLabel)
    End Sub

    Public ReadOnly Property Handle As IntPtr Implements System.Windows.Forms.IWin32Window.Handle
        Get
            ' HWnd is converted to an IntPtr and rebuilt through ToInt64, which keeps the same
            ' value as a native-sized handle.
            Return New IntPtr(CType(_applicationObject.MainWindow.HWnd, IntPtr).ToInt64())
        End Get
    End Property

    ''' <summary>
    ''' Returns this instance typed as IWin32Window, so callers can pass it wherever a dialog owner
    ''' is expected.
    ''' </summary>
    Public ReadOnly Property winOwner As System.Windows.Forms.IWin32Window
        Get
            Return Me
        End Get
    End Property


#Region "compiler queue"


#End Region

End Class
