<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SerialViewer
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(SerialViewer))
        Me.cbAutoScroll = New System.Windows.Forms.CheckBox()
        Me.splitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.splitterSerialHeaderControlsInner = New System.Windows.Forms.SplitContainer()
        Me.txtSendData = New System.Windows.Forms.ComboBox()
        Me.BtnDebug = New System.Windows.Forms.Button()
        Me.BtnSend = New System.Windows.Forms.Button()
        Me.splitContainer2 = New System.Windows.Forms.SplitContainer()
        Me.txtSerialData = New System.Windows.Forms.TextBox()
        Me.SerialReConnect = New System.Windows.Forms.CheckBox()
        Me.cbAutoClear = New System.Windows.Forms.CheckBox()
        Me.chk_dtr = New System.Windows.Forms.CheckBox()
        Me.BtnConnectDisconnect = New System.Windows.Forms.CheckBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.listPassthrough = New System.Windows.Forms.ComboBox()
        Me.LineEndings = New System.Windows.Forms.ComboBox()
        Me.txtPortSpeed = New System.Windows.Forms.ComboBox()
        Me.ContextMenuStrip1 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.StartToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.PauseToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.StopToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.SettingsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.DTRToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.FormatToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.TextToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.BinaryToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.DiscardInboundWhenSendingToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator3 = New System.Windows.Forms.ToolStripSeparator()
        Me.ToolStripMenuItem2 = New System.Windows.Forms.ToolStripMenuItem()
        Me.JumpToSourceToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripJumpToTracePoints = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.AutoContinueToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator4 = New System.Windows.Forms.ToolStripSeparator()
        Me.DisableAllBreakpointsToolsStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.OtherWindowsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItemShowVariables = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator5 = New System.Windows.Forms.ToolStripSeparator()
        Me.ToolStripMenuItem9 = New System.Windows.Forms.ToolStripMenuItem()
        Me.SerialTextAreaToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.MessageOutputWindowToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.TraceOutputWindowToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator6 = New System.Windows.Forms.ToolStripSeparator()
        Me.VisualizationsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.UITimer = New System.Windows.Forms.Timer(Me.components)
        CType(Me.splitContainer1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.splitContainer1.Panel1.SuspendLayout()
        Me.splitContainer1.Panel2.SuspendLayout()
        Me.splitContainer1.SuspendLayout()
        CType(Me.splitterSerialHeaderControlsInner, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.splitterSerialHeaderControlsInner.Panel1.SuspendLayout()
        Me.splitterSerialHeaderControlsInner.Panel2.SuspendLayout()
        Me.splitterSerialHeaderControlsInner.SuspendLayout()
        CType(Me.splitContainer2, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.splitContainer2.Panel1.SuspendLayout()
        Me.splitContainer2.Panel2.SuspendLayout()
        Me.splitContainer2.SuspendLayout()
        Me.ContextMenuStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'cbAutoScroll
        '
        Me.cbAutoScroll.AutoSize = True
        Me.cbAutoScroll.Dock = System.Windows.Forms.DockStyle.Left
        Me.cbAutoScroll.Location = New System.Drawing.Point(112, 0)
        Me.cbAutoScroll.Name = "cbAutoScroll"
        Me.cbAutoScroll.Padding = New System.Windows.Forms.Padding(3, 0, 0, 0)
        Me.cbAutoScroll.Size = New System.Drawing.Size(55, 25)
        Me.cbAutoScroll.TabIndex = 0
        Me.cbAutoScroll.Text = "Scroll"
        Me.cbAutoScroll.UseVisualStyleBackColor = True
        Me.cbAutoScroll.Visible = False
        '
        'splitContainer1
        '
        Me.splitContainer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.splitContainer1.FixedPanel = System.Windows.Forms.FixedPanel.Panel1
        Me.splitContainer1.Location = New System.Drawing.Point(0, 0)
        Me.splitContainer1.Margin = New System.Windows.Forms.Padding(0)
        Me.splitContainer1.Name = "splitContainer1"
        Me.splitContainer1.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'splitContainer1.Panel1
        '
        Me.splitContainer1.Panel1.Controls.Add(Me.splitterSerialHeaderControlsInner)
        '
        'splitContainer1.Panel2
        '
        Me.splitContainer1.Panel2.Controls.Add(Me.splitContainer2)
        Me.splitContainer1.Size = New System.Drawing.Size(466, 87)
        Me.splitContainer1.SplitterDistance = 25
        Me.splitContainer1.SplitterWidth = 1
        Me.splitContainer1.TabIndex = 6
        '
        'splitterSerialHeaderControlsInner
        '
        Me.splitterSerialHeaderControlsInner.Dock = System.Windows.Forms.DockStyle.Top
        Me.splitterSerialHeaderControlsInner.FixedPanel = System.Windows.Forms.FixedPanel.Panel2
        Me.splitterSerialHeaderControlsInner.Location = New System.Drawing.Point(0, 0)
        Me.splitterSerialHeaderControlsInner.Margin = New System.Windows.Forms.Padding(3, 3, 0, 3)
        Me.splitterSerialHeaderControlsInner.Name = "splitterSerialHeaderControlsInner"
        '
        'splitterSerialHeaderControlsInner.Panel1
        '
        Me.splitterSerialHeaderControlsInner.Panel1.Controls.Add(Me.txtSendData)
        '
        'splitterSerialHeaderControlsInner.Panel2
        '
        Me.splitterSerialHeaderControlsInner.Panel2.Controls.Add(Me.BtnDebug)
        Me.splitterSerialHeaderControlsInner.Panel2.Controls.Add(Me.BtnSend)
        Me.splitterSerialHeaderControlsInner.Panel2.Padding = New System.Windows.Forms.Padding(2, 2, 0, 0)
        Me.splitterSerialHeaderControlsInner.Panel2MinSize = 38
        Me.splitterSerialHeaderControlsInner.Size = New System.Drawing.Size(466, 24)
        Me.splitterSerialHeaderControlsInner.SplitterDistance = 409
        Me.splitterSerialHeaderControlsInner.TabIndex = 0
        '
        'txtSendData
        '
        Me.txtSendData.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.ListItems
        Me.txtSendData.Dock = System.Windows.Forms.DockStyle.Top
        Me.txtSendData.ItemHeight = 13
        Me.txtSendData.Location = New System.Drawing.Point(0, 0)
        Me.txtSendData.Name = "txtSendData"
        Me.txtSendData.Size = New System.Drawing.Size(409, 21)
        Me.txtSendData.TabIndex = 0
        '
        'BtnDebug
        '
        Me.BtnDebug.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.BtnDebug.Enabled = False
        Me.BtnDebug.Image = CType(resources.GetObject("BtnDebug.Image"), System.Drawing.Image)
        Me.BtnDebug.Location = New System.Drawing.Point(25, 4)
        Me.BtnDebug.Name = "BtnDebug"
        Me.BtnDebug.Size = New System.Drawing.Size(25, 19)
        Me.BtnDebug.TabIndex = 1
        Me.BtnDebug.UseVisualStyleBackColor = True
        '
        'BtnSend
        '
        Me.BtnSend.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.BtnSend.Image = CType(resources.GetObject("BtnSend.Image"), System.Drawing.Image)
        Me.BtnSend.Location = New System.Drawing.Point(-2, 4)
        Me.BtnSend.Name = "BtnSend"
        Me.BtnSend.Size = New System.Drawing.Size(25, 19)
        Me.BtnSend.TabIndex = 0
        Me.BtnSend.UseVisualStyleBackColor = True
        '
        'splitContainer2
        '
        Me.splitContainer2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.splitContainer2.FixedPanel = System.Windows.Forms.FixedPanel.Panel2
        Me.splitContainer2.Location = New System.Drawing.Point(0, 0)
        Me.splitContainer2.Margin = New System.Windows.Forms.Padding(0)
        Me.splitContainer2.Name = "splitContainer2"
        Me.splitContainer2.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'splitContainer2.Panel1
        '
        Me.splitContainer2.Panel1.Controls.Add(Me.txtSerialData)
        '
        'splitContainer2.Panel2
        '
        Me.splitContainer2.Panel2.Controls.Add(Me.SerialReConnect)
        Me.splitContainer2.Panel2.Controls.Add(Me.cbAutoClear)
        Me.splitContainer2.Panel2.Controls.Add(Me.cbAutoScroll)
        Me.splitContainer2.Panel2.Controls.Add(Me.chk_dtr)
        Me.splitContainer2.Panel2.Controls.Add(Me.BtnConnectDisconnect)
        Me.splitContainer2.Panel2.Controls.Add(Me.Label1)
        Me.splitContainer2.Panel2.Controls.Add(Me.listPassthrough)
        Me.splitContainer2.Panel2.Controls.Add(Me.LineEndings)
        Me.splitContainer2.Panel2.Controls.Add(Me.txtPortSpeed)
        Me.splitContainer2.Size = New System.Drawing.Size(466, 61)
        Me.splitContainer2.SplitterDistance = 32
        Me.splitContainer2.TabIndex = 0
        '
        'txtSerialData
        '
        Me.txtSerialData.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtSerialData.Font = New System.Drawing.Font("Courier New", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtSerialData.Location = New System.Drawing.Point(0, 0)
        Me.txtSerialData.Multiline = True
        Me.txtSerialData.Name = "txtSerialData"
        Me.txtSerialData.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtSerialData.Size = New System.Drawing.Size(466, 32)
        Me.txtSerialData.TabIndex = 2
        '
        'SerialReConnect
        '
        Me.SerialReConnect.AutoSize = True
        Me.SerialReConnect.Dock = System.Windows.Forms.DockStyle.Left
        Me.SerialReConnect.Location = New System.Drawing.Point(220, 0)
        Me.SerialReConnect.Name = "SerialReConnect"
        Me.SerialReConnect.Padding = New System.Windows.Forms.Padding(3, 0, 0, 0)
        Me.SerialReConnect.Size = New System.Drawing.Size(82, 25)
        Me.SerialReConnect.TabIndex = 8
        Me.SerialReConnect.Text = "Reconnect"
        Me.SerialReConnect.UseVisualStyleBackColor = True
        '
        'cbAutoClear
        '
        Me.cbAutoClear.AutoSize = True
        Me.cbAutoClear.Dock = System.Windows.Forms.DockStyle.Left
        Me.cbAutoClear.Location = New System.Drawing.Point(167, 0)
        Me.cbAutoClear.Name = "cbAutoClear"
        Me.cbAutoClear.Padding = New System.Windows.Forms.Padding(3, 0, 0, 0)
        Me.cbAutoClear.Size = New System.Drawing.Size(53, 25)
        Me.cbAutoClear.TabIndex = 7
        Me.cbAutoClear.Text = "Clear"
        Me.cbAutoClear.UseVisualStyleBackColor = True
        '
        'chk_dtr
        '
        Me.chk_dtr.AutoSize = True
        Me.chk_dtr.Dock = System.Windows.Forms.DockStyle.Left
        Me.chk_dtr.Location = New System.Drawing.Point(69, 0)
        Me.chk_dtr.Name = "chk_dtr"
        Me.chk_dtr.Padding = New System.Windows.Forms.Padding(3, 0, 0, 0)
        Me.chk_dtr.Size = New System.Drawing.Size(43, 25)
        Me.chk_dtr.TabIndex = 2
        Me.chk_dtr.Text = "Dtr"
        Me.chk_dtr.UseVisualStyleBackColor = True
        '
        'BtnConnectDisconnect
        '
        Me.BtnConnectDisconnect.AutoSize = True
        Me.BtnConnectDisconnect.Dock = System.Windows.Forms.DockStyle.Left
        Me.BtnConnectDisconnect.Location = New System.Drawing.Point(0, 0)
        Me.BtnConnectDisconnect.Name = "BtnConnectDisconnect"
        Me.BtnConnectDisconnect.Padding = New System.Windows.Forms.Padding(3, 0, 0, 0)
        Me.BtnConnectDisconnect.Size = New System.Drawing.Size(69, 25)
        Me.BtnConnectDisconnect.TabIndex = 1
        Me.BtnConnectDisconnect.Text = "Connect"
        Me.BtnConnectDisconnect.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AccessibleRole = System.Windows.Forms.AccessibleRole.None
        Me.Label1.Dock = System.Windows.Forms.DockStyle.Right
        Me.Label1.Location = New System.Drawing.Point(222, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(39, 25)
        Me.Label1.TabIndex = 6
        Me.Label1.Text = "Echo:"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'listPassthrough
        '
        Me.listPassthrough.Dock = System.Windows.Forms.DockStyle.Right
        Me.listPassthrough.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.listPassthrough.FormattingEnabled = True
        Me.listPassthrough.ItemHeight = 13
        Me.listPassthrough.Items.AddRange(New Object() {"None"})
        Me.listPassthrough.Location = New System.Drawing.Point(261, 0)
        Me.listPassthrough.Name = "listPassthrough"
        Me.listPassthrough.Size = New System.Drawing.Size(61, 21)
        Me.listPassthrough.TabIndex = 2
        '
        'LineEndings
        '
        Me.LineEndings.Dock = System.Windows.Forms.DockStyle.Right
        Me.LineEndings.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.LineEndings.FormattingEnabled = True
        Me.LineEndings.Items.AddRange(New Object() {"No line endings", "Newline", "Carriage return", "Both NL & CR"})
        Me.LineEndings.Location = New System.Drawing.Point(322, 0)
        Me.LineEndings.Name = "LineEndings"
        Me.LineEndings.Size = New System.Drawing.Size(83, 21)
        Me.LineEndings.TabIndex = 3
        '
        'txtPortSpeed
        '
        Me.txtPortSpeed.Dock = System.Windows.Forms.DockStyle.Right
        Me.txtPortSpeed.FormattingEnabled = True
        Me.txtPortSpeed.Location = New System.Drawing.Point(405, 0)
        Me.txtPortSpeed.Name = "txtPortSpeed"
        Me.txtPortSpeed.Size = New System.Drawing.Size(61, 21)
        Me.txtPortSpeed.TabIndex = 4
        '
        'ContextMenuStrip1
        '
        Me.ContextMenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.StartToolStripMenuItem, Me.PauseToolStripMenuItem, Me.StopToolStripMenuItem, Me.ToolStripSeparator2, Me.SettingsToolStripMenuItem, Me.ToolStripSeparator3, Me.ToolStripMenuItem2, Me.OtherWindowsToolStripMenuItem, Me.ToolStripMenuItem9, Me.ToolStripSeparator6, Me.VisualizationsToolStripMenuItem})
        Me.ContextMenuStrip1.Name = "ContextMenuStrip1"
        Me.ContextMenuStrip1.Size = New System.Drawing.Size(194, 198)
        '
        'StartToolStripMenuItem
        '
        Me.StartToolStripMenuItem.Name = "StartToolStripMenuItem"
        Me.StartToolStripMenuItem.Size = New System.Drawing.Size(193, 22)
        Me.StartToolStripMenuItem.Text = "Start"
        '
        'PauseToolStripMenuItem
        '
        Me.PauseToolStripMenuItem.Enabled = False
        Me.PauseToolStripMenuItem.Name = "PauseToolStripMenuItem"
        Me.PauseToolStripMenuItem.Size = New System.Drawing.Size(193, 22)
        Me.PauseToolStripMenuItem.Text = "Pause"
        '
        'StopToolStripMenuItem
        '
        Me.StopToolStripMenuItem.Enabled = False
        Me.StopToolStripMenuItem.Name = "StopToolStripMenuItem"
        Me.StopToolStripMenuItem.Size = New System.Drawing.Size(193, 22)
        Me.StopToolStripMenuItem.Text = "Stop"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(190, 6)
        '
        'SettingsToolStripMenuItem
        '
        Me.SettingsToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.DTRToolStripMenuItem, Me.FormatToolStripMenuItem, Me.DiscardInboundWhenSendingToolStripMenuItem})
        Me.SettingsToolStripMenuItem.Name = "SettingsToolStripMenuItem"
        Me.SettingsToolStripMenuItem.Size = New System.Drawing.Size(193, 22)
        Me.SettingsToolStripMenuItem.Text = "Settings"
        '
        'DTRToolStripMenuItem
        '
        Me.DTRToolStripMenuItem.Name = "DTRToolStripMenuItem"
        Me.DTRToolStripMenuItem.Size = New System.Drawing.Size(238, 22)
        Me.DTRToolStripMenuItem.Text = "DTR"
        Me.DTRToolStripMenuItem.Visible = False
        '
        'FormatToolStripMenuItem
        '
        Me.FormatToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.TextToolStripMenuItem, Me.BinaryToolStripMenuItem})
        Me.FormatToolStripMenuItem.Name = "FormatToolStripMenuItem"
        Me.FormatToolStripMenuItem.Size = New System.Drawing.Size(238, 22)
        Me.FormatToolStripMenuItem.Text = "Format"
        Me.FormatToolStripMenuItem.Visible = False
        '
        'TextToolStripMenuItem
        '
        Me.TextToolStripMenuItem.Checked = True
        Me.TextToolStripMenuItem.CheckState = System.Windows.Forms.CheckState.Checked
        Me.TextToolStripMenuItem.Name = "TextToolStripMenuItem"
        Me.TextToolStripMenuItem.Size = New System.Drawing.Size(107, 22)
        Me.TextToolStripMenuItem.Text = "Text"
        '
        'BinaryToolStripMenuItem
        '
        Me.BinaryToolStripMenuItem.CheckOnClick = True
        Me.BinaryToolStripMenuItem.Enabled = False
        Me.BinaryToolStripMenuItem.Name = "BinaryToolStripMenuItem"
        Me.BinaryToolStripMenuItem.Size = New System.Drawing.Size(107, 22)
        Me.BinaryToolStripMenuItem.Text = "Binary"
        '
        'DiscardInboundWhenSendingToolStripMenuItem
        '
        Me.DiscardInboundWhenSendingToolStripMenuItem.CheckOnClick = True
        Me.DiscardInboundWhenSendingToolStripMenuItem.Name = "DiscardInboundWhenSendingToolStripMenuItem"
        Me.DiscardInboundWhenSendingToolStripMenuItem.Size = New System.Drawing.Size(238, 22)
        Me.DiscardInboundWhenSendingToolStripMenuItem.Text = "Discard inbound when sending"
        Me.DiscardInboundWhenSendingToolStripMenuItem.ToolTipText = resources.GetString("DiscardInboundWhenSendingToolStripMenuItem.ToolTipText")
        '
        'ToolStripSeparator3
        '
        Me.ToolStripSeparator3.Name = "ToolStripSeparator3"
        Me.ToolStripSeparator3.Size = New System.Drawing.Size(190, 6)
        '
        'ToolStripMenuItem2
        '
        Me.ToolStripMenuItem2.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.JumpToSourceToolStripMenuItem, Me.ToolStripJumpToTracePoints, Me.ToolStripSeparator1, Me.AutoContinueToolStripMenuItem, Me.ToolStripSeparator4, Me.DisableAllBreakpointsToolsStripMenuItem})
        Me.ToolStripMenuItem2.Name = "ToolStripMenuItem2"
        Me.ToolStripMenuItem2.Size = New System.Drawing.Size(193, 22)
        Me.ToolStripMenuItem2.Text = "Breakpoint Manager"
        '
        'JumpToSourceToolStripMenuItem
        '
        Me.JumpToSourceToolStripMenuItem.Checked = True
        Me.JumpToSourceToolStripMenuItem.CheckOnClick = True
        Me.JumpToSourceToolStripMenuItem.CheckState = System.Windows.Forms.CheckState.Checked
        Me.JumpToSourceToolStripMenuItem.Name = "JumpToSourceToolStripMenuItem"
        Me.JumpToSourceToolStripMenuItem.Size = New System.Drawing.Size(194, 22)
        Me.JumpToSourceToolStripMenuItem.Text = "Jump To Breakpoints"
        '
        'ToolStripJumpToTracePoints
        '
        Me.ToolStripJumpToTracePoints.CheckOnClick = True
        Me.ToolStripJumpToTracePoints.Name = "ToolStripJumpToTracePoints"
        Me.ToolStripJumpToTracePoints.Size = New System.Drawing.Size(194, 22)
        Me.ToolStripJumpToTracePoints.Text = "Jump To Tracepoints"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(191, 6)
        '
        'AutoContinueToolStripMenuItem
        '
        Me.AutoContinueToolStripMenuItem.CheckOnClick = True
        Me.AutoContinueToolStripMenuItem.Name = "AutoContinueToolStripMenuItem"
        Me.AutoContinueToolStripMenuItem.Size = New System.Drawing.Size(194, 22)
        Me.AutoContinueToolStripMenuItem.Text = "Auto Continue"
        '
        'ToolStripSeparator4
        '
        Me.ToolStripSeparator4.Name = "ToolStripSeparator4"
        Me.ToolStripSeparator4.Size = New System.Drawing.Size(191, 6)
        '
        'DisableAllBreakpointsToolsStripMenuItem
        '
        Me.DisableAllBreakpointsToolsStripMenuItem.CheckOnClick = True
        Me.DisableAllBreakpointsToolsStripMenuItem.Name = "DisableAllBreakpointsToolsStripMenuItem"
        Me.DisableAllBreakpointsToolsStripMenuItem.Size = New System.Drawing.Size(194, 22)
        Me.DisableAllBreakpointsToolsStripMenuItem.Text = "Disable All Breakpoints"
        '
        'OtherWindowsToolStripMenuItem
        '
        Me.OtherWindowsToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripMenuItemShowVariables, Me.ToolStripSeparator5})
        Me.OtherWindowsToolStripMenuItem.Name = "OtherWindowsToolStripMenuItem"
        Me.OtherWindowsToolStripMenuItem.Size = New System.Drawing.Size(193, 22)
        Me.OtherWindowsToolStripMenuItem.Text = "Other Windows"
        Me.OtherWindowsToolStripMenuItem.ToolTipText = "These windows can be opened when and if required and are not linked to specific b" & _
    "reakpoint expressions."
        '
        'ToolStripMenuItemShowVariables
        '
        Me.ToolStripMenuItemShowVariables.Name = "ToolStripMenuItemShowVariables"
        Me.ToolStripMenuItemShowVariables.Size = New System.Drawing.Size(171, 22)
        Me.ToolStripMenuItemShowVariables.Text = "Watch Expressions"
        '
        'ToolStripSeparator5
        '
        Me.ToolStripSeparator5.Name = "ToolStripSeparator5"
        Me.ToolStripSeparator5.Size = New System.Drawing.Size(168, 6)
        '
        'ToolStripMenuItem9
        '
        Me.ToolStripMenuItem9.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.SerialTextAreaToolStripMenuItem, Me.MessageOutputWindowToolStripMenuItem, Me.TraceOutputWindowToolStripMenuItem})
        Me.ToolStripMenuItem9.Name = "ToolStripMenuItem9"
        Me.ToolStripMenuItem9.Size = New System.Drawing.Size(193, 22)
        Me.ToolStripMenuItem9.Text = "Message Windows"
        '
        'SerialTextAreaToolStripMenuItem
        '
        Me.SerialTextAreaToolStripMenuItem.CheckOnClick = True
        Me.SerialTextAreaToolStripMenuItem.Name = "SerialTextAreaToolStripMenuItem"
        Me.SerialTextAreaToolStripMenuItem.Size = New System.Drawing.Size(120, 22)
        Me.SerialTextAreaToolStripMenuItem.Text = "Serial"
        '
        'MessageOutputWindowToolStripMenuItem
        '
        Me.MessageOutputWindowToolStripMenuItem.Checked = True
        Me.MessageOutputWindowToolStripMenuItem.CheckOnClick = True
        Me.MessageOutputWindowToolStripMenuItem.CheckState = System.Windows.Forms.CheckState.Checked
        Me.MessageOutputWindowToolStripMenuItem.Name = "MessageOutputWindowToolStripMenuItem"
        Me.MessageOutputWindowToolStripMenuItem.Size = New System.Drawing.Size(120, 22)
        Me.MessageOutputWindowToolStripMenuItem.Text = "Message"
        '
        'TraceOutputWindowToolStripMenuItem
        '
        Me.TraceOutputWindowToolStripMenuItem.Checked = True
        Me.TraceOutputWindowToolStripMenuItem.CheckOnClick = True
        Me.TraceOutputWindowToolStripMenuItem.CheckState = System.Windows.Forms.CheckState.Checked
        Me.TraceOutputWindowToolStripMenuItem.Name = "TraceOutputWindowToolStripMenuItem"
        Me.TraceOutputWindowToolStripMenuItem.Size = New System.Drawing.Size(120, 22)
        Me.TraceOutputWindowToolStripMenuItem.Text = "Trace"
        '
        'ToolStripSeparator6
        '
        Me.ToolStripSeparator6.Name = "ToolStripSeparator6"
        Me.ToolStripSeparator6.Size = New System.Drawing.Size(190, 6)
        '
        'VisualizationsToolStripMenuItem
        '
        Me.VisualizationsToolStripMenuItem.Name = "VisualizationsToolStripMenuItem"
        Me.VisualizationsToolStripMenuItem.Size = New System.Drawing.Size(193, 22)
        Me.VisualizationsToolStripMenuItem.Text = "Running Visualizations"
        Me.VisualizationsToolStripMenuItem.ToolTipText = "This list allows you to unhide running visualizations"
        '
        'UITimer
        '
        Me.UITimer.Enabled = True
        '
        'SerialViewer
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.splitContainer1)
        Me.Name = "SerialViewer"
        Me.Size = New System.Drawing.Size(466, 87)
        Me.splitContainer1.Panel1.ResumeLayout(False)
        Me.splitContainer1.Panel2.ResumeLayout(False)
        CType(Me.splitContainer1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.splitContainer1.ResumeLayout(False)
        Me.splitterSerialHeaderControlsInner.Panel1.ResumeLayout(False)
        Me.splitterSerialHeaderControlsInner.Panel2.ResumeLayout(False)
        CType(Me.splitterSerialHeaderControlsInner, System.ComponentModel.ISupportInitialize).EndInit()
        Me.splitterSerialHeaderControlsInner.ResumeLayout(False)
        Me.splitContainer2.Panel1.ResumeLayout(False)
        Me.splitContainer2.Panel1.PerformLayout()
        Me.splitContainer2.Panel2.ResumeLayout(False)
        Me.splitContainer2.Panel2.PerformLayout()
        CType(Me.splitContainer2, System.ComponentModel.ISupportInitialize).EndInit()
        Me.splitContainer2.ResumeLayout(False)
        Me.ContextMenuStrip1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents cbAutoScroll As System.Windows.Forms.CheckBox
    Friend WithEvents BtnSend As System.Windows.Forms.Button
    Friend WithEvents splitterSerialHeaderControlsInner As System.Windows.Forms.SplitContainer
    Friend WithEvents splitContainer1 As System.Windows.Forms.SplitContainer
    Friend WithEvents splitContainer3 As System.Windows.Forms.SplitContainer
    Friend WithEvents splitContainer2 As System.Windows.Forms.SplitContainer
    Friend WithEvents txtSerialData As System.Windows.Forms.TextBox
    Friend WithEvents BtnConnectDisconnect As System.Windows.Forms.CheckBox
    Friend WithEvents LineEndings As System.Windows.Forms.ComboBox
    Friend WithEvents txtPortSpeed As System.Windows.Forms.ComboBox
    Friend WithEvents chk_dtr As System.Windows.Forms.CheckBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents listPassthrough As System.Windows.Forms.ComboBox
    Friend WithEvents UITimer As System.Windows.Forms.Timer
    Friend WithEvents cbAutoClear As System.Windows.Forms.CheckBox
    Friend WithEvents ContextMenuStrip1 As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents SettingsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents DTRToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents FormatToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TextToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents BinaryToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripSeparator3 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents StartToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents PauseToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents StopToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem2 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents JumpToSourceToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents AutoContinueToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents DisableAllBreakpointsToolsStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents OtherWindowsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItemShowVariables As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem9 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SerialTextAreaToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MessageOutputWindowToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TraceOutputWindowToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripJumpToTracePoints As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripSeparator4 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents DiscardInboundWhenSendingToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents BtnDebug As System.Windows.Forms.Button
    Friend WithEvents ToolStripSeparator6 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents VisualizationsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator5 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents SerialReConnect As System.Windows.Forms.CheckBox
    Friend WithEvents txtSendData As System.Windows.Forms.ComboBox
End Class
