' A Windows Forms user control that owns its designer-created components and tears them down in
' Dispose, then hands off to the base control's own cleanup. It declares the tool strip combo
' boxes, buttons, drop-downs and separators as WithEvents fields, so event handlers can bind to
' them through Handles clauses. Alongside these it keeps state for a serial console: the port
' object, callback delegates, text buffers, colors, timing values, data-logger buffers and several
' flags. The constructor only runs InitializeComponent, so every control field stays Nothing until
' that call returns.
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class SerialViewer
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally block makes the base Dispose run even if disposing the components container
        ' throws.
        Try
            ' The container is released only on an explicit Dispose, where disposing is True, and
            ' only if it was ever assigned.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' These tool strip items are WithEvents, so any method with a matching Handles clause is
    ''' attached when the field is assigned and detached when it is replaced.
    ''' </summary>
    Friend WithEvents txtScreenBuffer As System.Windows.Forms.ToolStripComboBox
    Friend WithEvents LineEndings As System.Windows.Forms.ToolStripComboBox
    Friend WithEvents listPassthrough As System.Windows.Forms.ToolStripComboBox
    Friend WithEvents ToolStripSeparator9 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripSeparator10 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripSeparator11 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripSeparator12 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripSeparator13 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripSeparator14 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents BtnDebug As System.Windows.Forms.ToolStripDropDownButton
    Friend WithEvents ToolStripSeparator15 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents SerialReConnect As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator19 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripMenuItem3 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuLogOptions As System.Windows.Forms.ToolStripDropDownButton
    Friend WithEvents ToolStripSeparator17 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripSeparator16 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents cbWrapText As System.Windows.Forms.ToolStripButton
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents cbClearOnSend As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator18 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripSeparator20 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripSeparator21 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents cbResolveExceptions As System.Windows.Forms.ToolStripButton
    Friend WithEvents SerialDataSetFont As System.Windows.Forms.ToolStripButton
    Friend WithEvents BtnTimestamp As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator22 As System.Windows.Forms.ToolStripSeparator

    ''' <summary>
    ''' These two colors have no default assigned, so they hold Color.Empty until code stores a pair
    ''' in them.
    ''' </summary>
    Dim saveCStrBackCol As System.Drawing.Color
    Dim saveCStrForeCol As System.Drawing.Color

    Friend JustUploaded As Boolean = False
    Friend UserPromptedMissedBreakPoint As Integer = 0
    Private SerialDataFormat As SerialDataFormats = SerialDataFormats.Text
    Public VMWindowId As String

    ''' <summary>
    ''' The port starts out marked closed, while saving the port speed starts out allowed.
    ''' </summary>
    Friend IsOpen As Boolean = False
    Friend CanSavePortSpeed As Boolean = True
    Dim ManualReceive As Boolean = True
    Public DebugState As DebugStates
    Dim SerDataTextBoxSuspendAutoScroll As Boolean
    Public UploaderObject As Object = Nothing
    ''' <summary>
    ''' The port object starts as Nothing, so nothing can be read from or written to it until one is
    ''' assigned.
    ''' </summary>
    Public SerialPort As ConsolePortUtils.ConsolePortBase = Nothing
    Private _portName As String = ""
    Private settingsComShowTimestamp As Boolean
    Private settingsComScreenBufferSize As Integer
    Private _parentWindow As Object
    ''' <summary>
    ''' All five callback delegates start as Nothing and stay that way until other code assigns
    ''' them.
    ''' </summary>
    Public SerialMsgReceivedDelegate As SerialMsgReceived = Nothing
    Public SerialMsgResetDelegate As SerialMsgReset = Nothing
    Public SerialMsgEchoRequestWriteDelegate As SerialMsgRequestWrite = Nothing
    Public SerialMsgBytesReceivedDelegate As SerialMsgBytesReceived = Nothing
    Public SerialMsgBytesRequestWriteDelegate As SerialMsgBytesRequestWrite = Nothing
    Public IsCloseing As Boolean = False
    Private _AppObject As AddInApp

    ''' <summary>
    ''' The text buffer is declared but not created here, so it stays Nothing until code constructs
    ''' it.
    ''' </summary>
    Private _SerTextBuffer As IO.StringWriter
    Private _SerPassThruViewer As Object
    ''' <summary>
    ''' The packet counter is unsigned 64-bit and starts at zero, so it cannot go negative.
    ''' </summary>
    Private _SerPacketCounter As UInt64
    Friend _SerTextHasNewTextInBuffer As Boolean
    Private _SerPortOpenedAtTime As DateTime
    Dim textCol As Drawing.Color
    Dim backCol As Drawing.Color
    Dim buttonHighlight As Drawing.Color
    Dim borderColor As Drawing.Color
    Dim tutorialMsgDone As Boolean = False
    Dim TipReconnectGiven As Boolean = False
    Dim pauseSerialTimers As Boolean
    ''' <summary>
    ''' This array has no declared size and remains Nothing until code allocates it.
    ''' </summary>
    Dim SerialTextReaderCarryOverChars As IO.StringWriter()
    Dim newDataIsAvailable As Boolean
    Dim lastBufReadTime As DateTime
    Dim Pending_outStrWriter As IO.StringWriter
    Dim DoAutoOpenSerial As Boolean = False

    Dim IsBusyStopNormalEvents As Boolean = False
    Dim _defaultWindowName As String = "Unknown"
    ''' <summary>
    ''' The pass-through port name list starts as Nothing rather than as an empty list.
    ''' </summary>
    Dim _AvailablePassThoughPortNamesList As List(Of String) = Nothing
    Public OpenPortNamesList As List(Of String)
    ''' <summary>
    ''' Logger text is kept per string key, each key mapping to one StringBuilder.
    ''' </summary>
    Private DataLoggers As Dictionary(Of String, System.Text.StringBuilder)

    Private _DataLoggerFileName As String
    Dim _DataLogStartTime As DateTime
    Dim _DataLogStarted As Boolean
    Private portInError As Boolean = False
    Private lastAutoOpenAttempt As DateTime

    Dim DebugListener As DebugListener
    Friend UploadedProgramSettings As ProgramConfiguration.ProgramSettings
    Dim SerialShutDownRequested As Boolean

    ''' <summary>
    ''' InitializeComponent must run before any control field is touched, because each WithEvents
    ''' field is Nothing until it is assigned there.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub
End Class
