<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MicroDebugVariablesWindow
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MicroDebugVariablesWindow))
        Me.ToolStripContainer1 = New System.Windows.Forms.ToolStripContainer()
        Me.DebugInfoAlertPanel = New System.Windows.Forms.Panel()
        Me.TextBox_WaitingForData = New System.Windows.Forms.TextBox()
        Me.VariablesList = New System.Windows.Forms.DataGridView()
        Me.VariableName = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.VariableValue = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.VariableValueBinary = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.VariableValueHex = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.VariableValueMin = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.VariableValueMax = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.VariableHitCount = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.VariableTimeStamp = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.VariableRefreshOn = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.FunctionName = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.BreakPointName = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ContextMenuVariableGridHeader = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.TopToolBar = New System.Windows.Forms.ToolStrip()
        Me.TopToolBar_Display_HEX = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripButton1 = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripButton2 = New System.Windows.Forms.ToolStripButton()
        Me.TimerUIUpdate = New System.Windows.Forms.Timer(Me.components)
        Me.ContextMenuValueCells = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.ContextMenuValueCellsCopy = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripContainer1.ContentPanel.SuspendLayout()
        Me.ToolStripContainer1.TopToolStripPanel.SuspendLayout()
        Me.ToolStripContainer1.SuspendLayout()
        Me.DebugInfoAlertPanel.SuspendLayout()
        CType(Me.VariablesList, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TopToolBar.SuspendLayout()
        Me.ContextMenuValueCells.SuspendLayout()
        Me.SuspendLayout()
        '
        'ToolStripContainer1
        '
        Me.ToolStripContainer1.BottomToolStripPanelVisible = False
        '
        'ToolStripContainer1.ContentPanel
        '
        Me.ToolStripContainer1.ContentPanel.Controls.Add(Me.DebugInfoAlertPanel)
        Me.ToolStripContainer1.ContentPanel.Controls.Add(Me.VariablesList)
        Me.ToolStripContainer1.ContentPanel.Size = New System.Drawing.Size(393, 196)
        Me.ToolStripContainer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ToolStripContainer1.LeftToolStripPanelVisible = False
        Me.ToolStripContainer1.Location = New System.Drawing.Point(0, 0)
        Me.ToolStripContainer1.Name = "ToolStripContainer1"
        Me.ToolStripContainer1.RightToolStripPanelVisible = False
        Me.ToolStripContainer1.Size = New System.Drawing.Size(393, 196)
        Me.ToolStripContainer1.TabIndex = 2
        Me.ToolStripContainer1.Text = "ToolStripContainer1"
        '
        'ToolStripContainer1.TopToolStripPanel
        '
        Me.ToolStripContainer1.TopToolStripPanel.Controls.Add(Me.TopToolBar)
        Me.ToolStripContainer1.TopToolStripPanelVisible = False
        '
        'DebugInfoAlertPanel
        '
        Me.DebugInfoAlertPanel.BackColor = System.Drawing.SystemColors.ControlLightLight
        Me.DebugInfoAlertPanel.Controls.Add(Me.TextBox_WaitingForData)
        Me.DebugInfoAlertPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DebugInfoAlertPanel.Location = New System.Drawing.Point(0, 0)
        Me.DebugInfoAlertPanel.Name = "DebugInfoAlertPanel"
        Me.DebugInfoAlertPanel.Padding = New System.Windows.Forms.Padding(5)
        Me.DebugInfoAlertPanel.Size = New System.Drawing.Size(393, 196)
        Me.DebugInfoAlertPanel.TabIndex = 3
        '
        'TextBox_WaitingForData
        '
        Me.TextBox_WaitingForData.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.TextBox_WaitingForData.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TextBox_WaitingForData.Location = New System.Drawing.Point(5, 5)
        Me.TextBox_WaitingForData.Multiline = True
        Me.TextBox_WaitingForData.Name = "TextBox_WaitingForData"
        Me.TextBox_WaitingForData.Size = New System.Drawing.Size(383, 186)
        Me.TextBox_WaitingForData.TabIndex = 0
        Me.TextBox_WaitingForData.Text = resources.GetString("TextBox_WaitingForData.Text")
        '
        'VariablesList
        '
        Me.VariablesList.AllowUserToAddRows = False
        Me.VariablesList.AllowUserToDeleteRows = False
        Me.VariablesList.AllowUserToOrderColumns = True
        Me.VariablesList.AllowUserToResizeRows = False
        Me.VariablesList.BackgroundColor = System.Drawing.SystemColors.ControlLightLight
        Me.VariablesList.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.VariablesList.ClipboardCopyMode = System.Windows.Forms.DataGridViewClipboardCopyMode.EnableWithoutHeaderText
        Me.VariablesList.ColumnHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.[Single]
        Me.VariablesList.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.VariablesList.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.VariableName, Me.VariableValue, Me.VariableValueBinary, Me.VariableValueHex, Me.VariableValueMin, Me.VariableValueMax, Me.VariableHitCount, Me.VariableTimeStamp, Me.VariableRefreshOn, Me.FunctionName, Me.BreakPointName})
        Me.VariablesList.ContextMenuStrip = Me.ContextMenuVariableGridHeader
        Me.VariablesList.Dock = System.Windows.Forms.DockStyle.Fill
        Me.VariablesList.GridColor = System.Drawing.SystemColors.ControlLight
        Me.VariablesList.Location = New System.Drawing.Point(0, 0)
        Me.VariablesList.MultiSelect = False
        Me.VariablesList.Name = "VariablesList"
        Me.VariablesList.RowHeadersVisible = False
        Me.VariablesList.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.CellSelect
        Me.VariablesList.Size = New System.Drawing.Size(393, 196)
        Me.VariablesList.TabIndex = 1
        '
        'VariableName
        '
        Me.VariableName.FillWeight = 200.0!
        Me.VariableName.Frozen = True
        Me.VariableName.HeaderText = "Name"
        Me.VariableName.MinimumWidth = 50
        Me.VariableName.Name = "VariableName"
        Me.VariableName.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.VariableName.Width = 160
        '
        'VariableValue
        '
        Me.VariableValue.FillWeight = 25.0!
        Me.VariableValue.HeaderText = "Data"
        Me.VariableValue.Name = "VariableValue"
        Me.VariableValue.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.VariableValue.Width = 70
        '
        'VariableValueBinary
        '
        Me.VariableValueBinary.FillWeight = 25.0!
        Me.VariableValueBinary.HeaderText = "Bin"
        Me.VariableValueBinary.Name = "VariableValueBinary"
        Me.VariableValueBinary.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.VariableValueBinary.Visible = False
        Me.VariableValueBinary.Width = 80
        '
        'VariableValueHex
        '
        Me.VariableValueHex.FillWeight = 25.0!
        Me.VariableValueHex.HeaderText = "Hex"
        Me.VariableValueHex.Name = "VariableValueHex"
        Me.VariableValueHex.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.VariableValueHex.Visible = False
        Me.VariableValueHex.Width = 80
        '
        'VariableValueMin
        '
        Me.VariableValueMin.HeaderText = "Min"
        Me.VariableValueMin.Name = "VariableValueMin"
        Me.VariableValueMin.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.VariableValueMin.Width = 70
        '
        'VariableValueMax
        '
        Me.VariableValueMax.HeaderText = "Max"
        Me.VariableValueMax.Name = "VariableValueMax"
        Me.VariableValueMax.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.VariableValueMax.Width = 70
        '
        'VariableHitCount
        '
        Me.VariableHitCount.FillWeight = 25.0!
        Me.VariableHitCount.HeaderText = "Hits"
        Me.VariableHitCount.Name = "VariableHitCount"
        Me.VariableHitCount.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.VariableHitCount.Visible = False
        Me.VariableHitCount.Width = 45
        '
        'VariableTimeStamp
        '
        Me.VariableTimeStamp.HeaderText = "Time"
        Me.VariableTimeStamp.Name = "VariableTimeStamp"
        Me.VariableTimeStamp.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.VariableTimeStamp.Visible = False
        Me.VariableTimeStamp.Width = 70
        '
        'VariableRefreshOn
        '
        Me.VariableRefreshOn.HeaderText = "Active"
        Me.VariableRefreshOn.Name = "VariableRefreshOn"
        Me.VariableRefreshOn.Visible = False
        Me.VariableRefreshOn.Width = 41
        '
        'FunctionName
        '
        Me.FunctionName.HeaderText = "Function"
        Me.FunctionName.Name = "FunctionName"
        Me.FunctionName.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.FunctionName.Visible = False
        '
        'BreakPointName
        '
        Me.BreakPointName.HeaderText = "Location"
        Me.BreakPointName.Name = "BreakPointName"
        Me.BreakPointName.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.BreakPointName.Visible = False
        '
        'ContextMenuVariableGridHeader
        '
        Me.ContextMenuVariableGridHeader.Name = "ContextMenuVariableGridHeader"
        Me.ContextMenuVariableGridHeader.Size = New System.Drawing.Size(61, 4)
        '
        'TopToolBar
        '
        Me.TopToolBar.Dock = System.Windows.Forms.DockStyle.None
        Me.TopToolBar.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.TopToolBar_Display_HEX, Me.ToolStripButton1, Me.ToolStripButton2})
        Me.TopToolBar.Location = New System.Drawing.Point(3, 0)
        Me.TopToolBar.Name = "TopToolBar"
        Me.TopToolBar.Size = New System.Drawing.Size(167, 25)
        Me.TopToolBar.TabIndex = 0
        '
        'TopToolBar_Display_HEX
        '
        Me.TopToolBar_Display_HEX.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.TopToolBar_Display_HEX.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.TopToolBar_Display_HEX.Name = "TopToolBar_Display_HEX"
        Me.TopToolBar_Display_HEX.Size = New System.Drawing.Size(30, 22)
        Me.TopToolBar_Display_HEX.Text = "hex"
        '
        'ToolStripButton1
        '
        Me.ToolStripButton1.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.ToolStripButton1.Image = CType(resources.GetObject("ToolStripButton1.Image"), System.Drawing.Image)
        Me.ToolStripButton1.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ToolStripButton1.Name = "ToolStripButton1"
        Me.ToolStripButton1.Size = New System.Drawing.Size(102, 22)
        Me.ToolStripButton1.Text = "Grouping On\Off"
        '
        'ToolStripButton2
        '
        Me.ToolStripButton2.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.ToolStripButton2.Image = CType(resources.GetObject("ToolStripButton2.Image"), System.Drawing.Image)
        Me.ToolStripButton2.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ToolStripButton2.Name = "ToolStripButton2"
        Me.ToolStripButton2.Size = New System.Drawing.Size(23, 22)
        Me.ToolStripButton2.Text = "ToolStripButton2"
        '
        'TimerUIUpdate
        '
        Me.TimerUIUpdate.Interval = 300
        '
        'ContextMenuValueCells
        '
        Me.ContextMenuValueCells.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ContextMenuValueCellsCopy})
        Me.ContextMenuValueCells.Name = "ContextMenuValueCells"
        Me.ContextMenuValueCells.Size = New System.Drawing.Size(103, 26)
        '
        'ContextMenuValueCellsCopy
        '
        Me.ContextMenuValueCellsCopy.Name = "ContextMenuValueCellsCopy"
        Me.ContextMenuValueCellsCopy.Size = New System.Drawing.Size(102, 22)
        Me.ContextMenuValueCellsCopy.Text = "Copy"
        '
        'MicroDebugVariablesWindow
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.Controls.Add(Me.ToolStripContainer1)
        Me.DoubleBuffered = True
        Me.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Name = "MicroDebugVariablesWindow"
        Me.Size = New System.Drawing.Size(393, 196)
        Me.ToolStripContainer1.ContentPanel.ResumeLayout(False)
        Me.ToolStripContainer1.TopToolStripPanel.ResumeLayout(False)
        Me.ToolStripContainer1.TopToolStripPanel.PerformLayout()
        Me.ToolStripContainer1.ResumeLayout(False)
        Me.ToolStripContainer1.PerformLayout()
        Me.DebugInfoAlertPanel.ResumeLayout(False)
        Me.DebugInfoAlertPanel.PerformLayout()
        CType(Me.VariablesList, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TopToolBar.ResumeLayout(False)
        Me.TopToolBar.PerformLayout()
        Me.ContextMenuValueCells.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents ToolStripContainer1 As System.Windows.Forms.ToolStripContainer
    Friend WithEvents TopToolBar As System.Windows.Forms.ToolStrip
    Friend WithEvents TopToolBar_Display_HEX As System.Windows.Forms.ToolStripButton
    Friend WithEvents TimerUIUpdate As System.Windows.Forms.Timer
    Friend WithEvents ContextMenuValueCells As ContextMenuStrip
    Friend WithEvents ContextMenuValueCellsCopy As ToolStripMenuItem
    Friend WithEvents ContextMenuVariableGridHeader As ContextMenuStrip
    Friend WithEvents ToolStripButton1 As ToolStripButton
    Friend WithEvents ToolStripButton2 As ToolStripButton
    Friend WithEvents DebugInfoAlertPanel As Panel
    Friend WithEvents VariableName As DataGridViewTextBoxColumn
    Friend WithEvents VariableValue As DataGridViewTextBoxColumn
    Friend WithEvents VariableValueBinary As DataGridViewTextBoxColumn
    Friend WithEvents VariableValueHex As DataGridViewTextBoxColumn
    Friend WithEvents VariableValueMin As DataGridViewTextBoxColumn
    Friend WithEvents VariableValueMax As DataGridViewTextBoxColumn
    Friend WithEvents VariableHitCount As DataGridViewTextBoxColumn
    Friend WithEvents VariableTimeStamp As DataGridViewTextBoxColumn
    Friend WithEvents VariableRefreshOn As DataGridViewCheckBoxColumn
    Friend WithEvents FunctionName As DataGridViewTextBoxColumn
    Friend WithEvents BreakPointName As DataGridViewTextBoxColumn
    Protected WithEvents VariablesList As DataGridView
    Friend WithEvents TextBox_WaitingForData As TextBox
End Class
