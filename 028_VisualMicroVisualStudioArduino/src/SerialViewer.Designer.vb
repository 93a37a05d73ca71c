Partial Class SerialViewer
    Inherits System.Windows.Forms.UserControl

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(SerialViewer))
        Me.txtSerialData = New System.Windows.Forms.TextBox()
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
        Me.BtnDebug = New System.Windows.Forms.ToolStripDropDownButton()
        Me.UITimer = New System.Windows.Forms.Timer(Me.components)
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.ToolStripContainer1 = New System.Windows.Forms.ToolStripContainer()
        Me.ToolStrip2 = New System.Windows.Forms.ToolStrip()
        Me.BtnConnectDisconnect = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator9 = New System.Windows.Forms.ToolStripSeparator()
        Me.chk_dtr = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator12 = New System.Windows.Forms.ToolStripSeparator()
        Me.chk_rts = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator10 = New System.Windows.Forms.ToolStripSeparator()
        Me.cbResolveExceptions = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator18 = New System.Windows.Forms.ToolStripSeparator()
        Me.cbAutoScroll = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator8 = New System.Windows.Forms.ToolStripSeparator()
        Me.SerialReConnect = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator11 = New System.Windows.Forms.ToolStripSeparator()
        Me.BtnTimestamp = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator22 = New System.Windows.Forms.ToolStripSeparator()
        Me.LineEndings = New System.Windows.Forms.ToolStripComboBox()
        Me.ToolStripSeparator13 = New System.Windows.Forms.ToolStripSeparator()
        Me.cbAutoClear = New System.Windows.Forms.ToolStripButton()
        Me.cbClearOnSend = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator20 = New System.Windows.Forms.ToolStripSeparator()
        Me.cbWrapText = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator16 = New System.Windows.Forms.ToolStripSeparator()
        Me.listPassthrough = New System.Windows.Forms.ToolStripComboBox()
        Me.ToolStripSeparator21 = New System.Windows.Forms.ToolStripSeparator()
        Me.txtPortSpeed = New System.Windows.Forms.ToolStripComboBox()
        Me.txtPortParity = New System.Windows.Forms.ToolStripComboBox()
        Me.txtPortStopBits = New System.Windows.Forms.ToolStripComboBox()
        Me.txtScreenBuffer = New System.Windows.Forms.ToolStripComboBox()
        Me.SerialDataSetFont = New System.Windows.Forms.ToolStripButton()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.ToolStrip1 = New System.Windows.Forms.ToolStrip()
        Me.ToolStripSeparator7 = New System.Windows.Forms.ToolStripSeparator()
        Me.BtnSendData = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator14 = New System.Windows.Forms.ToolStripSeparator()
        Me.ToolStripSeparator15 = New System.Windows.Forms.ToolStripSeparator()
        Me.lbUseCStrParser = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator17 = New System.Windows.Forms.ToolStripSeparator()
        Me.chkEnableLogging = New System.Windows.Forms.ToolStripButton()
        Me.mnuLogOptions = New System.Windows.Forms.ToolStripDropDownButton()
        Me.ToolStripMenuItem3 = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator19 = New System.Windows.Forms.ToolStripSeparator()
        Me.txtDataLogsLocation2 = New System.Windows.Forms.ToolStripTextBox()
        Me.ContextMenuStrip1.SuspendLayout()
        Me.ToolStripContainer1.BottomToolStripPanel.SuspendLayout()
        Me.ToolStripContainer1.ContentPanel.SuspendLayout()
        Me.ToolStripContainer1.TopToolStripPanel.SuspendLayout()
        Me.ToolStripContainer1.SuspendLayout()
        Me.ToolStrip2.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.ToolStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'txtSerialData
        '
        Me.txtSerialData.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtSerialData.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtSerialData.Font = New System.Drawing.Font("Consolas", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtSerialData.Location = New System.Drawing.Point(0, 0)
        Me.txtSerialData.Margin = New System.Windows.Forms.Padding(4)
        Me.txtSerialData.Multiline = True
        Me.txtSerialData.Name = "txtSerialData"
        Me.txtSerialData.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtSerialData.Size = New System.Drawing.Size(425, 139)
        Me.txtSerialData.TabIndex = 2
        Me.ToolTip1.SetToolTip(Me.txtSerialData, "Data received from the port")
        '
        'ContextMenuStrip1
        '
        Me.ContextMenuStrip1.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.ContextMenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.StartToolStripMenuItem, Me.PauseToolStripMenuItem, Me.StopToolStripMenuItem, Me.ToolStripSeparator2, Me.SettingsToolStripMenuItem, Me.ToolStripSeparator3, Me.ToolStripMenuItem2, Me.OtherWindowsToolStripMenuItem, Me.ToolStripMenuItem9, Me.ToolStripSeparator6, Me.VisualizationsToolStripMenuItem})
        Me.ContextMenuStrip1.Name = "ContextMenuStrip1"
        Me.ContextMenuStrip1.OwnerItem = Me.BtnDebug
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
        Me.OtherWindowsToolStripMenuItem.ToolTipText = "These windows can be opened when and if required and are not linked to specific br" &
    "eakpoint expressions."
        '
        'ToolStripMenuItemShowVariables
        '
        Me.ToolStripMenuItemShowVariables.Name = "ToolStripMenuItemShowVariables"
        Me.ToolStripMenuItemShowVariables.Size = New System.Drawing.Size(172, 22)
        Me.ToolStripMenuItemShowVariables.Text = "Watch Expressions"
        '
        'ToolStripSeparator5
        '
        Me.ToolStripSeparator5.Name = "ToolStripSeparator5"
        Me.ToolStripSeparator5.Size = New System.Drawing.Size(169, 6)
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
        'BtnDebug
        '
        Me.BtnDebug.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.BtnDebug.DropDown = Me.ContextMenuStrip1
        Me.BtnDebug.Image = Global.Visual.Micro.Visual.Studio.Arduino.My.Resources.Resources.debug_preferences
        Me.BtnDebug.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.BtnDebug.Name = "BtnDebug"
        Me.BtnDebug.Size = New System.Drawing.Size(33, 24)
        Me.BtnDebug.Text = "Debug settings"
        Me.BtnDebug.ToolTipText = resources.GetString("BtnDebug.ToolTipText")
        '
        'ToolStripContainer1
        '
        '
        'ToolStripContainer1.BottomToolStripPanel
        '
        Me.ToolStripContainer1.BottomToolStripPanel.Controls.Add(Me.ToolStrip2)
        '
        'ToolStripContainer1.ContentPanel
        '
        Me.ToolStripContainer1.ContentPanel.Controls.Add(Me.Panel1)
        Me.ToolStripContainer1.ContentPanel.Size = New System.Drawing.Size(425, 139)
        Me.ToolStripContainer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ToolStripContainer1.Location = New System.Drawing.Point(0, 0)
        Me.ToolStripContainer1.Name = "ToolStripContainer1"
        Me.ToolStripContainer1.Size = New System.Drawing.Size(425, 193)
        Me.ToolStripContainer1.TabIndex = 9
        Me.ToolStripContainer1.Text = "ToolStripContainer1"
        '
        'ToolStripContainer1.TopToolStripPanel
        '
        Me.ToolStripContainer1.TopToolStripPanel.Controls.Add(Me.ToolStrip1)
        '
        'ToolStrip2
        '
        Me.ToolStrip2.Dock = System.Windows.Forms.DockStyle.None
        Me.ToolStrip2.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.ToolStrip2.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.ToolStrip2.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.BtnConnectDisconnect, Me.ToolStripSeparator9, Me.chk_dtr, Me.ToolStripSeparator12, Me.chk_rts, Me.ToolStripSeparator10, Me.cbResolveExceptions, Me.ToolStripSeparator18, Me.cbAutoScroll, Me.ToolStripSeparator8, Me.SerialReConnect, Me.ToolStripSeparator11, Me.BtnTimestamp, Me.ToolStripSeparator22, Me.LineEndings, Me.ToolStripSeparator13, Me.cbAutoClear, Me.cbClearOnSend, Me.ToolStripSeparator20, Me.cbWrapText, Me.ToolStripSeparator16, Me.listPassthrough, Me.ToolStripSeparator21, Me.txtPortSpeed, Me.SerialDataSetFont, Me.txtScreenBuffer, Me.txtPortParity, Me.txtPortStopBits})
        Me.ToolStrip2.Location = New System.Drawing.Point(3, 0)
        Me.ToolStrip2.Name = "ToolStrip2"
        Me.ToolStrip2.Padding = New System.Windows.Forms.Padding(0)
        Me.ToolStrip2.RenderMode = System.Windows.Forms.ToolStripRenderMode.Professional
        Me.ToolStrip2.Size = New System.Drawing.Size(662, 27)
        Me.ToolStrip2.TabIndex = 0
        '
        'BtnConnectDisconnect
        '
        Me.BtnConnectDisconnect.CheckOnClick = True
        Me.BtnConnectDisconnect.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.BtnConnectDisconnect.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.BtnConnectDisconnect.Name = "BtnConnectDisconnect"
        Me.BtnConnectDisconnect.Overflow = System.Windows.Forms.ToolStripItemOverflow.Never
        Me.BtnConnectDisconnect.Size = New System.Drawing.Size(56, 24)
        Me.BtnConnectDisconnect.Text = "Connect"
        Me.BtnConnectDisconnect.ToolTipText = "Connect/disconnect " & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Also starts a debug session if the h" &
    "ardware is already running in debug mode and the hardware supports auto-reset (d" &
    "tr/rts)"
        '
        'ToolStripSeparator9
        '
        Me.ToolStripSeparator9.Name = "ToolStripSeparator9"
        Me.ToolStripSeparator9.Size = New System.Drawing.Size(6, 27)
        '
        'chk_dtr
        '
        Me.chk_dtr.CheckOnClick = True
        Me.chk_dtr.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.chk_dtr.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.chk_dtr.Name = "chk_dtr"
        Me.chk_dtr.Size = New System.Drawing.Size(27, 24)
        Me.chk_dtr.Text = "Dtr"
        Me.chk_dtr.ToolTipText = resources.GetString("chk_dtr.ToolTipText")
        '
        'ToolStripSeparator12
        '
        Me.ToolStripSeparator12.Name = "ToolStripSeparator12"
        Me.ToolStripSeparator12.Size = New System.Drawing.Size(6, 27)
        '
        'chk_rts
        '
        Me.chk_rts.CheckOnClick = True
        Me.chk_rts.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.chk_rts.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.chk_rts.Name = "chk_rts"
        Me.chk_rts.Size = New System.Drawing.Size(27, 24)
        Me.chk_rts.Text = "Rts"
        Me.chk_rts.ToolTipText = "DTR and RTS are both normally enabled for most boards" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "For ESP and ESP8266 boards" &
    " make sure this setting is OFF" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10)
        '
        'ToolStripSeparator10
        '
        Me.ToolStripSeparator10.Name = "ToolStripSeparator10"
        Me.ToolStripSeparator10.Size = New System.Drawing.Size(6, 27)
        '
        'cbResolveExceptions
        '
        Me.cbResolveExceptions.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.cbResolveExceptions.Image = CType(resources.GetObject("cbResolveExceptions.Image"), System.Drawing.Image)
        Me.cbResolveExceptions.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.cbResolveExceptions.Name = "cbResolveExceptions"
        Me.cbResolveExceptions.Size = New System.Drawing.Size(24, 24)
        Me.cbResolveExceptions.Text = "Exception?"
        Me.cbResolveExceptions.ToolTipText = "Try to resolve hardware exceptions"
        Me.cbResolveExceptions.Visible = False
        '
        'ToolStripSeparator18
        '
        Me.ToolStripSeparator18.Name = "ToolStripSeparator18"
        Me.ToolStripSeparator18.Size = New System.Drawing.Size(6, 27)
        Me.ToolStripSeparator18.Visible = False
        '
        'cbAutoScroll
        '
        Me.cbAutoScroll.Checked = True
        Me.cbAutoScroll.CheckOnClick = True
        Me.cbAutoScroll.CheckState = System.Windows.Forms.CheckState.Checked
        Me.cbAutoScroll.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.cbAutoScroll.Image = CType(resources.GetObject("cbAutoScroll.Image"), System.Drawing.Image)
        Me.cbAutoScroll.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.cbAutoScroll.Name = "cbAutoScroll"
        Me.cbAutoScroll.Size = New System.Drawing.Size(71, 24)
        Me.cbAutoScroll.Text = "Auto-Scroll"
        Me.cbAutoScroll.ToolTipText = "Automatic Scroll" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Automatically scroll to show t" &
    "he data as it arrives. " & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "tip: " & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Click into" &
    " the terminal box to pause the display. " & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Move to the end of the terminal box to restart disp" &
    "lay"
        '
        'ToolStripSeparator8
        '
        Me.ToolStripSeparator8.Name = "ToolStripSeparator8"
        Me.ToolStripSeparator8.Size = New System.Drawing.Size(6, 27)
        '
        'SerialReConnect
        '
        Me.SerialReConnect.CheckOnClick = True
        Me.SerialReConnect.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.SerialReConnect.Image = CType(resources.GetObject("SerialReConnect.Image"), System.Drawing.Image)
        Me.SerialReConnect.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.SerialReConnect.Name = "SerialReConnect"
        Me.SerialReConnect.Size = New System.Drawing.Size(75, 19)
        Me.SerialReConnect.Text = "Auto-Recon"
        Me.SerialReConnect.ToolTipText = resources.GetString("SerialReConnect.ToolTipText")
        '
        'ToolStripSeparator11
        '
        Me.ToolStripSeparator11.Name = "ToolStripSeparator11"
        Me.ToolStripSeparator11.Size = New System.Drawing.Size(6, 27)
        '
        'BtnTimestamp
        '
        Me.BtnTimestamp.CheckOnClick = True
        Me.BtnTimestamp.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.BtnTimestamp.Image = CType(resources.GetObject("BtnTimestamp.Image"), System.Drawing.Image)
        Me.BtnTimestamp.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.BtnTimestamp.Name = "BtnTimestamp"
        Me.BtnTimestamp.Size = New System.Drawing.Size(70, 19)
        Me.BtnTimestamp.Text = "Timestamp"
        Me.BtnTimestamp.ToolTipText = "Show a timestamp before each inbound line of text"
        '
        'ToolStripSeparator22
        '
        Me.ToolStripSeparator22.Name = "ToolStripSeparator22"
        Me.ToolStripSeparator22.Size = New System.Drawing.Size(6, 27)
        '
        'LineEndings
        '
        Me.LineEndings.AutoSize = False
        Me.LineEndings.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.LineEndings.DropDownWidth = 240
        Me.LineEndings.Name = "LineEndings"
        Me.LineEndings.Size = New System.Drawing.Size(130, 23)
        Me.LineEndings.ToolTipText = "Line Endings" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Configure a standard line termina" &
    "tor for outbound data"
        '
        'ToolStripSeparator13
        '
        Me.ToolStripSeparator13.Name = "ToolStripSeparator13"
        Me.ToolStripSeparator13.Size = New System.Drawing.Size(6, 27)
        '
        'cbAutoClear
        '
        Me.cbAutoClear.CheckOnClick = True
        Me.cbAutoClear.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.cbAutoClear.Image = CType(resources.GetObject("cbAutoClear.Image"), System.Drawing.Image)
        Me.cbAutoClear.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.cbAutoClear.Name = "cbAutoClear"
        Me.cbAutoClear.Size = New System.Drawing.Size(89, 19)
        Me.cbAutoClear.Text = "Clear On Open"
        Me.cbAutoClear.ToolTipText = "Clear the terminal window each time the port/connection opens"
        '
        'cbClearOnSend
        '
        Me.cbClearOnSend.CheckOnClick = True
        Me.cbClearOnSend.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.cbClearOnSend.Image = CType(resources.GetObject("cbClearOnSend.Image"), System.Drawing.Image)
        Me.cbClearOnSend.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.cbClearOnSend.Name = "cbClearOnSend"
        Me.cbClearOnSend.Size = New System.Drawing.Size(86, 19)
        Me.cbClearOnSend.Text = "Clear On Send"
        Me.cbClearOnSend.ToolTipText = "Clear the terminal window each time data is sent to the remote"
        '
        'ToolStripSeparator20
        '
        Me.ToolStripSeparator20.Name = "ToolStripSeparator20"
        Me.ToolStripSeparator20.Size = New System.Drawing.Size(6, 27)
        '
        'cbWrapText
        '
        Me.cbWrapText.CheckOnClick = True
        Me.cbWrapText.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.cbWrapText.Image = CType(resources.GetObject("cbWrapText.Image"), System.Drawing.Image)
        Me.cbWrapText.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.cbWrapText.Name = "cbWrapText"
        Me.cbWrapText.Size = New System.Drawing.Size(39, 19)
        Me.cbWrapText.Text = "Wrap"
        Me.cbWrapText.ToolTipText = "Allow the content of the monitor/terminal to wrap"
        '
        'ToolStripSeparator16
        '
        Me.ToolStripSeparator16.Name = "ToolStripSeparator16"
        Me.ToolStripSeparator16.Size = New System.Drawing.Size(6, 27)
        '
        'listPassthrough
        '
        Me.listPassthrough.AutoSize = False
        Me.listPassthrough.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.listPassthrough.DropDownWidth = 180
        Me.listPassthrough.Items.AddRange(New Object() {"Echo Off"})
        Me.listPassthrough.Name = "listPassthrough"
        Me.listPassthrough.Size = New System.Drawing.Size(85, 23)
        Me.listPassthrough.ToolTipText = "Port Echo" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Echo the inbound data to a different COM port"
        '
        'ToolStripSeparator21
        '
        Me.ToolStripSeparator21.Name = "ToolStripSeparator21"
        Me.ToolStripSeparator21.Size = New System.Drawing.Size(6, 27)
        '
        'txtPortSpeed
        '
        Me.txtPortSpeed.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.Suggest
        Me.txtPortSpeed.AutoSize = False
        Me.txtPortSpeed.DropDownWidth = 180
        Me.txtPortSpeed.MaxDropDownItems = 15
        Me.txtPortSpeed.Name = "txtPortSpeed"
        Me.txtPortSpeed.Overflow = System.Windows.Forms.ToolStripItemOverflow.Never
        Me.txtPortSpeed.Size = New System.Drawing.Size(140, 23)
        Me.txtPortSpeed.ToolTipText = "Communications Speed" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Manually enter communications data" &
    " speed/rate " & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "or " & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Pick a standard value from the list"
        '
        'txtPortParity
        '
        Me.txtPortParity.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.None
        Me.txtPortParity.AutoSize = False
        Me.txtPortParity.DropDownWidth = 100
        Me.txtPortParity.MaxDropDownItems = 5
        Me.txtPortParity.Name = "txtPortParity"
        Me.txtPortParity.Overflow = System.Windows.Forms.ToolStripItemOverflow.AsNeeded
        Me.txtPortParity.Size = New System.Drawing.Size(80, 23)
        Me.txtPortParity.ToolTipText = "Communications Parity" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Pick a standard value from the list"
        '
        'txtPortStopBits
        '
        Me.txtPortStopBits.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.None
        Me.txtPortStopBits.AutoSize = False
        Me.txtPortStopBits.DropDownWidth = 180
        Me.txtPortStopBits.MaxDropDownItems = 3
        Me.txtPortStopBits.Name = "txtPortStopBits"
        Me.txtPortStopBits.Overflow = System.Windows.Forms.ToolStripItemOverflow.AsNeeded
        Me.txtPortStopBits.Size = New System.Drawing.Size(140, 23)
        Me.txtPortStopBits.ToolTipText = "Communications Stop Bits" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Pick a standard value from the list"
        '
        'txtScreenBuffer
        '
        Me.txtScreenBuffer.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.Suggest
        Me.txtScreenBuffer.AutoSize = False
        Me.txtScreenBuffer.DropDownWidth = 140
        Me.txtScreenBuffer.MaxDropDownItems = 15
        Me.txtScreenBuffer.Name = "txtScreenBuffer"
        Me.txtScreenBuffer.Overflow = System.Windows.Forms.ToolStripItemOverflow.AsNeeded
        Me.txtScreenBuffer.Size = New System.Drawing.Size(110, 23)
        Me.txtScreenBuffer.ToolTipText = "Screen Buffer Size" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Manually enter window buffer size " & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "or " & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Pick " &
    "a standard value from the list (Max: 250000)"
        '
        'SerialDataSetFont
        '
        Me.SerialDataSetFont.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.SerialDataSetFont.Image = CType(resources.GetObject("SerialDataSetFont.Image"), System.Drawing.Image)
        Me.SerialDataSetFont.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.SerialDataSetFont.Name = "SerialDataSetFont"
        Me.SerialDataSetFont.Size = New System.Drawing.Size(83, 19)
        Me.SerialDataSetFont.Text = "Terminal Font"
        Me.SerialDataSetFont.ToolTipText = "Set Font of the serial text"
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.Color.Silver
        Me.Panel1.Controls.Add(Me.txtSerialData)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel1.Location = New System.Drawing.Point(0, 0)
        Me.Panel1.Margin = New System.Windows.Forms.Padding(0)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(425, 139)
        Me.Panel1.TabIndex = 3
        '
        'ToolStrip1
        '
        Me.ToolStrip1.Dock = System.Windows.Forms.DockStyle.None
        Me.ToolStrip1.GripMargin = New System.Windows.Forms.Padding(0)
        Me.ToolStrip1.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.ToolStrip1.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.ToolStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripSeparator7, Me.BtnSendData, Me.ToolStripSeparator14, Me.BtnDebug, Me.ToolStripSeparator15, Me.lbUseCStrParser, Me.ToolStripSeparator17, Me.chkEnableLogging, Me.mnuLogOptions})
        Me.ToolStrip1.Location = New System.Drawing.Point(0, 0)
        Me.ToolStrip1.Name = "ToolStrip1"
        Me.ToolStrip1.Padding = New System.Windows.Forms.Padding(0)
        Me.ToolStrip1.RenderMode = System.Windows.Forms.ToolStripRenderMode.System
        Me.ToolStrip1.Size = New System.Drawing.Size(425, 27)
        Me.ToolStrip1.Stretch = True
        Me.ToolStrip1.TabIndex = 0
        '
        'ToolStripSeparator7
        '
        Me.ToolStripSeparator7.Name = "ToolStripSeparator7"
        Me.ToolStripSeparator7.Size = New System.Drawing.Size(6, 27)
        '
        'BtnSendData
        '
        Me.BtnSendData.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.BtnSendData.Image = Global.Visual.Micro.Visual.Studio.Arduino.My.Resources.Resources.email_go
        Me.BtnSendData.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.BtnSendData.Name = "BtnSendData"
        Me.BtnSendData.Size = New System.Drawing.Size(24, 24)
        Me.BtnSendData.Text = "Send"
        Me.BtnSendData.ToolTipText = "Send data to the connected device. (Pressing ENTER after typing into the send box" &
    " also sends)"
        '
        'ToolStripSeparator14
        '
        Me.ToolStripSeparator14.Name = "ToolStripSeparator14"
        Me.ToolStripSeparator14.Size = New System.Drawing.Size(6, 27)
        '
        'ToolStripSeparator15
        '
        Me.ToolStripSeparator15.Name = "ToolStripSeparator15"
        Me.ToolStripSeparator15.Size = New System.Drawing.Size(6, 27)
        '
        'lbUseCStrParser
        '
        Me.lbUseCStrParser.CheckOnClick = True
        Me.lbUseCStrParser.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.lbUseCStrParser.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.lbUseCStrParser.Name = "lbUseCStrParser"
        Me.lbUseCStrParser.Size = New System.Drawing.Size(33, 24)
        Me.lbUseCStrParser.Text = "CStr"
        Me.lbUseCStrParser.ToolTipText = "Switch support for CSharp style escape characters in outbound data On/Off. " & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "(Requires Pro)" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Examples: " &
    "\r \n \x0000 \u0000 \U00000000 \t \a \f \' \"""
        '
        'ToolStripSeparator17
        '
        Me.ToolStripSeparator17.Name = "ToolStripSeparator17"
        Me.ToolStripSeparator17.Size = New System.Drawing.Size(6, 27)
        '
        'chkEnableLogging
        '
        Me.chkEnableLogging.CheckOnClick = True
        Me.chkEnableLogging.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.chkEnableLogging.Image = CType(resources.GetObject("chkEnableLogging.Image"), System.Drawing.Image)
        Me.chkEnableLogging.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.chkEnableLogging.Name = "chkEnableLogging"
        Me.chkEnableLogging.Size = New System.Drawing.Size(31, 24)
        Me.chkEnableLogging.Text = "Log"
        Me.chkEnableLogging.ToolTipText = resources.GetString("chkEnableLogging.ToolTipText")
        '
        'mnuLogOptions
        '
        Me.mnuLogOptions.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.mnuLogOptions.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripMenuItem3, Me.ToolStripSeparator19, Me.txtDataLogsLocation2})
        Me.mnuLogOptions.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.mnuLogOptions.Name = "mnuLogOptions"
        Me.mnuLogOptions.Size = New System.Drawing.Size(13, 24)
        Me.mnuLogOptions.Text = "View the Communications Log settings"
        '
        'ToolStripMenuItem3
        '
        Me.ToolStripMenuItem3.Name = "ToolStripMenuItem3"
        Me.ToolStripMenuItem3.Size = New System.Drawing.Size(310, 22)
        Me.ToolStripMenuItem3.Text = "Browse Communications Logs"
        Me.ToolStripMenuItem3.ToolTipText = "Open the Communications Logs folder in Windows Explorer"
        '
        'ToolStripSeparator19
        '
        Me.ToolStripSeparator19.Name = "ToolStripSeparator19"
        Me.ToolStripSeparator19.Size = New System.Drawing.Size(307, 6)
        '
        'txtDataLogsLocation2
        '
        Me.txtDataLogsLocation2.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.Suggest
        Me.txtDataLogsLocation2.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.FileSystemDirectories
        Me.txtDataLogsLocation2.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.txtDataLogsLocation2.Name = "txtDataLogsLocation2"
        Me.txtDataLogsLocation2.Size = New System.Drawing.Size(250, 23)
        Me.txtDataLogsLocation2.ToolTipText = "Enter the location where communications logs will be saved. " & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Leave this field empty to use " &
    "the default Documents\Northwind Labs\ location"
        '
        'SerialViewer
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.Controls.Add(Me.ToolStripContainer1)
        Me.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Name = "SerialViewer"
        Me.Size = New System.Drawing.Size(425, 193)
        Me.ContextMenuStrip1.ResumeLayout(False)
        Me.ToolStripContainer1.BottomToolStripPanel.ResumeLayout(False)
        Me.ToolStripContainer1.BottomToolStripPanel.PerformLayout()
        Me.ToolStripContainer1.ContentPanel.ResumeLayout(False)
        Me.ToolStripContainer1.TopToolStripPanel.ResumeLayout(False)
        Me.ToolStripContainer1.TopToolStripPanel.PerformLayout()
        Me.ToolStripContainer1.ResumeLayout(False)
        Me.ToolStripContainer1.PerformLayout()
        Me.ToolStrip2.ResumeLayout(False)
        Me.ToolStrip2.PerformLayout()
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.ToolStrip1.ResumeLayout(False)
        Me.ToolStrip1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

End Class
