<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MicroDebugExplorerWindow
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
        Dim TreeNode1 As System.Windows.Forms.TreeNode = New System.Windows.Forms.TreeNode("myGlobalVar1")
        Dim TreeNode2 As System.Windows.Forms.TreeNode = New System.Windows.Forms.TreeNode("Globals", New System.Windows.Forms.TreeNode() {TreeNode1})
        Dim TreeNode3 As System.Windows.Forms.TreeNode = New System.Windows.Forms.TreeNode("myVar1")
        Dim TreeNode4 As System.Windows.Forms.TreeNode = New System.Windows.Forms.TreeNode("loop()", New System.Windows.Forms.TreeNode() {TreeNode3})
        Me.DebugVars = New System.Windows.Forms.TreeView()
        Me.ContextMenuStrip2 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.PauseToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ContextMenuStrip2.SuspendLayout()
        Me.SuspendLayout()
        '
        'DebugVars
        '
        Me.DebugVars.ContextMenuStrip = Me.ContextMenuStrip2
        Me.DebugVars.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DebugVars.Location = New System.Drawing.Point(0, 0)
        Me.DebugVars.Name = "DebugVars"
        TreeNode1.Name = "g_1"
        TreeNode1.Text = "myGlobalVar1"
        TreeNode2.Name = "Node0"
        TreeNode2.Text = "Globals"
        TreeNode3.Name = "f_1_var_1"
        TreeNode3.Text = "myVar1"
        TreeNode3.ToolTipText = "Hit 5, Min 10, Max 1000"
        TreeNode4.Name = "Node2"
        TreeNode4.Text = "loop()"
        Me.DebugVars.Nodes.AddRange(New System.Windows.Forms.TreeNode() {TreeNode2, TreeNode4})
        Me.DebugVars.Size = New System.Drawing.Size(350, 150)
        Me.DebugVars.TabIndex = 0
        '
        'ContextMenuStrip2
        '
        Me.ContextMenuStrip2.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.PauseToolStripMenuItem})
        Me.ContextMenuStrip2.Name = "ContextMenuStrip2"
        Me.ContextMenuStrip2.Size = New System.Drawing.Size(104, 26)
        '
        'PauseToolStripMenuItem
        '
        Me.PauseToolStripMenuItem.Name = "PauseToolStripMenuItem"
        Me.PauseToolStripMenuItem.Size = New System.Drawing.Size(103, 22)
        Me.PauseToolStripMenuItem.Text = "Pause"
        '
        'DebugVariablesWindow
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.DebugVars)
        Me.Name = "DebugVariablesWindow"
        Me.Size = New System.Drawing.Size(350, 150)
        Me.ContextMenuStrip2.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents DebugVars As System.Windows.Forms.TreeView
    Friend WithEvents ContextMenuStrip2 As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents PauseToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
End Class
