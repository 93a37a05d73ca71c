' Shows live variable values reported by the running board's debugger as a grid, one header row
' per breakpoint and one row per watched variable. OnDebugStart resets the lookup tables and the
' grid, then applies column visibility from project properties. OnDebugVariableMsgReceived then
' adds or updates rows for each hit, styles the changed cells and keeps running min/max, hex and
' binary forms. Edits to writable value cells are sent back over the debugger's serial port by
' CellEndEdit. Every grid method runs on the UI thread because callers from other threads are
' re-invoked through the alert panel.
Imports Visual.Micro.BreakPointManager
Imports Microsoft.VisualStudio.PlatformUI
Imports Visual.Micro.ProgramConfiguration
Imports Visual.Micro.Xml
Imports System.Windows.Forms
Partial Public Class MicroDebugVariablesWindow
    Inherits UserControl

    ''' <summary>
    ''' Maps a row key to its BreakPoint: a header row uses bp.Name, and a variable row uses bp.Name
    ''' &amp; "_" &amp; the variable name. Both kinds of row resolve to the same BreakPoint for
    ''' JumpToSource and CellEndEdit.
    ''' </summary>
    Private varKeyList As Hashtable
    ''' <summary>
    ''' Holds only the variable row keys that were created while their breakpoint allowed writing.
    ''' CellEndEdit sends an edit only when the row's key is in this table.
    ''' </summary>
    Private varKeyListCanWriteVars As Hashtable
    ''' <summary>
    ''' Keys in grid row order, so position N here is grid row N. This holds because rows are only
    ''' appended, and the rows and this list are cleared together in OnDebugStart.
    ''' </summary>
    Private varKeyListIndex As List(Of String)
    Private _dgView As DataGridView
    ''' <summary>
    ''' Cells that got the highlight styles during the current message. ResetRecentCellStyles
    ''' returns them to normal styles at the start of the next message.
    ''' </summary>
    Private recentStyledCells As List(Of DataGridViewCell)
    Private _breakpoints As System.Xml.XmlNode

    Private _dbg As DebugListener
    Private NewDataArrived As Boolean = False
    ''' <summary>
    ''' The name cell of the header row for the most recent hit. It stays highlighted until the next
    ''' reset, and OnDebugContinued dims its text.
    ''' </summary>
    Private LastBpHeaderCell As DataGridViewCell


    Private _programSettings As ProgramSettings
    Private Window_ForeCol As Color
    Private Window_BackCol As Color
    Private Toolbar_ForeCol As Color
    Private Toolbar_BackCol As Color
    Private Grid_ForeCol As Color
    Private Grid_BackCol As Color
    Private ColHeader_ForeCol As Color
    Private ColHeader_BackCol As Color
    Private ColEditableValue_BackCol As Color
    Private ColEditableValue_ForeCol As Color
    Private Col_BackCol As Color
    Private Col_ForeCol As Color
    Private ColCaption_BackCol As Color
    Private ColCaption_ForeCol As Color
    Private ColChanged_ForeCol As Color
    Private ColChanged_BackCol As Color
    Private Col_Font_Normal As Font
    Private Col_Font_LastHit As Font
    Private ColHeaderLastHit_ForeCol As Color
    Private ColHeaderLastHit_BackCol As Color
    Private Col_BoldFont As Font
    ''' <summary>
    ''' Fills the colour fields from the current IDE theme and applies the base ones to the control
    ''' and grid. The normal and last-hit fonts are both the grid font in bold, and they are set
    ''' even when no package is loaded. Without a package, the colour fields keep their default
    ''' values.
    ''' </summary>
    Public Sub initTheme()
        Col_Font_Normal = New Font(VariablesList.Font, FontStyle.Bold)
        Col_Font_LastHit = Col_Font_Normal
        If Helper.VSPackage IsNot Nothing Then
            Window_BackCol = VSColorTheme.GetThemedColor(EnvironmentColors.ToolWindowBackgroundColorKey)
            Window_ForeCol = VSColorTheme.GetThemedColor(EnvironmentColors.ToolWindowTextColorKey)
            Grid_BackCol = VSColorTheme.GetThemedColor(EnvironmentColors.ToolWindowBackgroundColorKey)
            Grid_ForeCol = VSColorTheme.GetThemedColor(EnvironmentColors.ToolWindowTextColorKey)
            Toolbar_BackCol = VSColorTheme.GetThemedColor(EnvironmentColors.CommandBarGradientMiddleColorKey)
            Toolbar_ForeCol = VSColorTheme.GetThemedColor(EnvironmentColors.ToolWindowTextColorKey)
            ColHeader_BackCol = VSColorTheme.GetThemedColor(EnvironmentColors.CommandBarGradientEndColorKey)
            ColHeader_ForeCol = VSColorTheme.GetThemedColor(EnvironmentColors.ToolWindowTextColorKey)
            ColEditableValue_BackCol = VSColorTheme.GetThemedColor(EnvironmentColors.ComboBoxMouseOverBackgroundMiddle1ColorKey)
            ColEditableValue_ForeCol = VSColorTheme.GetThemedColor(EnvironmentColors.ComboBoxMouseOverTextColorKey)
            ColCaption_BackCol = VSColorTheme.GetThemedColor(EnvironmentColors.ComboBoxMouseOverBackgroundMiddle1ColorKey)
            ColCaption_ForeCol = VSColorTheme.GetThemedColor(EnvironmentColors.ComboBoxMouseOverTextColorKey)
            ColHeaderLastHit_BackCol = VSColorTheme.GetThemedColor(EnvironmentColors.ComboBoxMouseOverBackgroundMiddle1ColorKey)
            ColHeaderLastHit_ForeCol = VSColorTheme.GetThemedColor(EnvironmentColors.ComboBoxMouseOverTextColorKey)
            Col_BackCol = VSColorTheme.GetThemedColor(EnvironmentColors.CommandBarGradientBeginColorKey)
            Col_ForeCol = VSColorTheme.GetThemedColor(EnvironmentColors.ToolWindowTextColorKey)
            ColChanged_BackCol = VSColorTheme.GetThemedColor(EnvironmentColors.CommandBarGradientEndColorKey)
            ColChanged_ForeCol = VSColorTheme.GetThemedColor(EnvironmentColors.ControlLinkTextColorKey)

            Me.BackColor = Window_BackCol
            Me.ForeColor = Window_ForeCol
            VariablesList.BackgroundColor = Window_BackCol
            VariablesList.DefaultCellStyle.BackColor = Col_BackCol
            VariablesList.DefaultCellStyle.ForeColor = Col_ForeCol
            VariablesList.RowHeadersDefaultCellStyle.BackColor = ColHeader_BackCol
            VariablesList.RowHeadersDefaultCellStyle.ForeColor = ColHeader_ForeCol
            VariablesList.EnableHeadersVisualStyles = False
        End If
    End Sub
    ''' <summary>
    ''' Gives every cell collected so far in this message the changed colours and font, not only the
    ''' cells of the row that changed. A cell whose back colour marks it as editable keeps that back
    ''' colour.
    ''' </summary>
    Private Sub SetRecentCellStyles()
        If (Not recentStyledCells Is Nothing) Then
            For Each cell As DataGridViewCell In recentStyledCells
                cell.Style.ForeColor = ColChanged_ForeCol
                cell.Style.Font = Col_Font_LastHit
                If cell.Style.BackColor <> ColEditableValue_BackCol Then
                    cell.Style.BackColor = ColChanged_BackCol
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Undoes the highlight on the previous header cell and on the collected cells, then starts an
    ''' empty list. Editable value cells keep their editable back colour here too.
    ''' </summary>
    Private Sub ResetRecentCellStyles()
        If Not LastBpHeaderCell Is Nothing Then
            LastBpHeaderCell.Style.ForeColor = ColHeader_ForeCol
            LastBpHeaderCell.Style.BackColor = ColHeader_BackCol
            LastBpHeaderCell.Style.Font = Col_Font_Normal
        End If
        If Not recentStyledCells Is Nothing Then
            For Each cell As DataGridViewCell In recentStyledCells
                cell.Style.ForeColor = Col_ForeCol
                If cell.Style.BackColor <> ColEditableValue_BackCol Then
                    cell.Style.BackColor = Col_BackCol
                End If
                cell.Style.Font = Col_Font_Normal
            Next
        End If
        recentStyledCells = New List(Of DataGridViewCell)
    End Sub

    Delegate Sub OnDebugStartConsumer(dbgl As DebugListener)
    ''' <summary>
    ''' Called when a debug session starts; must run before any variable message arrives, because it
    ''' creates the tables those handlers use. A call from another thread is marshalled to the UI
    ''' thread through the alert panel and returns at once.
    ''' </summary>
    Friend Sub OnDebugStart(dbgl As DebugListener)
        If DebugInfoAlertPanel.InvokeRequired Then
            DebugInfoAlertPanel.Invoke(New OnDebugStartConsumer(AddressOf OnDebugStart), dbgl)
            Return
        End If
        DebugInfoAlertPanel.Visible = True
        ' Dropping all keys together with the grid rows keeps the row-index-to-key mapping of
        ' varKeyListIndex valid.
        varKeyList = New Hashtable()
        varKeyListCanWriteVars = New Hashtable()
        varKeyListIndex = New List(Of String)()
        VariablesList.Rows.Clear()
        ResetRecentCellStyles()
        _dbg = dbgl
        _programSettings = _dbg._ProgramSettings
        _breakpoints = CType(_dbg._ProgramSettings, ProgramSettingsReader).BreakPoints
        'init Grid
        For Each col As DataGridViewColumn In VariablesList.Columns
            col.HeaderCell.Style.ForeColor = ColHeader_ForeCol
            col.HeaderCell.Style.BackColor = ColHeader_BackCol
            Dim iVis As Boolean = False
            ' Finds the visibility menu item that the constructor created for this column, by the
            ' name "<column>_ContextMenuVisibility".
            Dim i As ToolStripMenuItem = ContextMenuVariableGridHeader.Items(col.Name & "_ContextMenuVisibility")

            ' The four core columns are shown unless the project property is exactly "0", so a
            ' missing or empty value shows them. Every other column is shown only when the
            ' property is "1". The menu check mark is synced to the same result.
            Select Case col.Name
                Case "VariableName", "VariableValue", "VariableValueMin", "VariableValueMax"
                    iVis = IIf( _
                            _dbg.AppObject.GetProjectStringProperty("VM.DebugVariablesWindow.ColumnVisible" & col.Name, _dbg.Project) <> "0", _
                            True, False)
                Case Else
                    iVis = IIf( _
                            _dbg.AppObject.GetProjectStringProperty("VM.DebugVariablesWindow.ColumnVisible" & col.Name, _dbg.Project) = "1", _
                            True, False)
            End Select
            col.Visible = iVis
            i.Checked = iVis
        Next col
    End Sub


    ''' <summary>
    ''' On continue, only the text colour of the last header cell goes back to normal. Its back
    ''' colour and font stay highlighted until the next message resets them.
    ''' </summary>
    Friend Sub OnDebugContinued()
            If Not LastBpHeaderCell Is Nothing Then
                LastBpHeaderCell.Style.ForeColor = Col_ForeCol
            End If
    End Sub
    Friend Sub OnDebugPaused()
    End Sub


    Private Sub GridDataRefresh()
    End Sub
    ''' <summary>
    ''' Turns the eight bytes of the Double into two lowercase hex digits each, in BitConverter's
    ''' byte order, giving 16 characters. For example, 1.0 gives "000000000000f03f" on a
    ''' little-endian machine.
    ''' </summary>
    Private Function PainInDoubleArseToStringBits(dv As Double) As String
        Dim bits As Byte() = BitConverter.GetBytes(dv)
        Dim sb As New Text.StringBuilder(bits.Length * 2)
        For Each b In bits
            sb.Append(b.ToString("x2"))
        Next
        Return sb.ToString()
    End Function
    ''' <summary>
    ''' Text of a breakpoint's header row, as name and function separated by ", ".
    ''' </summary>
    Private Function GetBPGroupTitleText(bp As BreakPoint) As String
        Return bp.Name & ", " & bp.FunctionName
    End Function


    Delegate Sub OnDebugVariableMsgReceivedConsumer(bp As BreakPoint)

    ''' <summary>
    ''' Entry point for each breakpoint hit. Off the UI thread, the inner method invokes this same
    ''' method on the UI thread and returns, so selection is cleared only in the UI-thread pass.
    ''' </summary>
    Friend Sub OnDebugVariableMsgReceived(ByVal bp As BreakPoint)
        _OnDebugVariableMsgReceived(bp)
        If Not VariablesList.InvokeRequired Then VariablesList.ClearSelection()
    End Sub
    ''' <summary>
    ''' Adds or updates the header row and the variable rows for one hit. A row keeps its grid index
    ''' for the whole session, and rows appear in the order their keys are first seen.
    ''' </summary>
    Friend Sub _OnDebugVariableMsgReceived(ByVal bp As BreakPoint)
        If DebugInfoAlertPanel.InvokeRequired Then
            DebugInfoAlertPanel.Invoke(New OnDebugVariableMsgReceivedConsumer(AddressOf OnDebugVariableMsgReceived), bp)
            Return
        End If
        ' Layout is suspended while many cells change, and ResumeLayout in the Finally block runs
        ' even when the loop throws.
        Me.SuspendLayout()
        NewDataArrived = True
        ResetRecentCellStyles()
        DebugInfoAlertPanel.Visible = False
        Dim newRow As DataGridViewRow
        Dim lvRowIdx As Integer
        ' The first hit of a breakpoint appends its header row, with a wrapped small italic title
        ' in header colours.
        If Not (varKeyList.ContainsKey(bp.Name)) Then
            varKeyList.Add(bp.Name, bp)
            varKeyListIndex.Add(bp.Name)
            lvRowIdx = VariablesList.Rows.Add()
            newRow = VariablesList.Rows(lvRowIdx)

            newRow.DefaultCellStyle.BackColor = Col_BackCol
            newRow.DefaultCellStyle.ForeColor = Col_ForeCol
            newRow.Cells("VariableName").Style.Font = New Font("Microsoft Sans Serif", 7, FontStyle.Italic)
            newRow.Cells("VariableName").Style.BackColor = ColHeader_BackCol
            newRow.Cells("VariableName").Style.ForeColor = ColHeader_ForeCol
            newRow.Cells("VariableName").Value = GetBPGroupTitleText(bp)
            newRow.Cells("VariableName").Style.WrapMode = DataGridViewTriState.[True]
        End If
        ' The row index comes from the key list, not from the add above, so one lookup serves both
        ' new and existing header rows.
        lvRowIdx = varKeyListIndex.IndexOf(bp.Name)

        newRow = VariablesList.Rows(lvRowIdx)
        ' Because the title wraps, the row height is recomputed from its content on every hit.
        newRow.Height = newRow.GetPreferredHeight(lvRowIdx, DataGridViewAutoSizeRowMode.AllCellsExceptHeader, False)
        Dim srcBack As String = bp.OriginalSource
        Dim srcLines As String() = bp.OriginalSource.Split(CChar(vbLf))
        If srcLines.Length > 30 Then
            srcBack = String.Join(vbCrLf, srcLines, 0, 30) & "..."
        End If
        Dim tooltip As String = ""
        tooltip = "Tip: Double click to jump to source code" & Environment.NewLine & _
                    "Name: " & bp.Name & Environment.NewLine & _
                    "Last Hit=" & bp.LastHitTime & Environment.NewLine & _
                    "Mcu Previous Ms=" & bp.McuBreakPrevMillis.ToString & Environment.NewLine & _
                    "Mcu Break Ms=" & bp.McuBreakStartedMillis.ToString & Environment.NewLine & _
                    "Mcu Time Between Ms=" & (bp.McuBreakStartedMillis - bp.McuBreakPrevMillis).ToString & Environment.NewLine & _
                    "Mcu Ms=" & bp.McuMillis.ToString & Environment.NewLine & _
                    "Break=" & IIf(bp.BreakWhenHit, "Break When Hit", "Continue Execution") & Environment.NewLine & _
                    "Data=" & bp.Message & Environment.NewLine

        If bp.CanWriteVars Then
            tooltip &= "CanWrite=" & String.Join(";", bp.CanWriteVariableNames.ToArray) & Environment.NewLine
        End If

        tooltip &= Environment.NewLine & Environment.NewLine & "Original Source" & Environment.NewLine & srcBack

        newRow.Cells(0).ToolTipText = tooltip

        ' The header row's name cell is highlighted as the last hit, and ResetRecentCellStyles
        ' clears it on the next message.
        LastBpHeaderCell = newRow.Cells(0)
        LastBpHeaderCell.Style.ForeColor = ColChanged_ForeCol
        LastBpHeaderCell.Style.BackColor = ColChanged_BackCol
        LastBpHeaderCell.Style.Font = Col_Font_LastHit
        ' The UI and formatting cultures are switched to en-us for the loop and restored in Finally. If en-us
        ' cannot be loaded, oldCi is cleared so Finally leaves the cultures untouched.
        Dim oldCi As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentUICulture
        Dim oldFormatCi As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Try
            Dim newCI As Globalization.CultureInfo = Nothing
            Try
                newCI = Globalization.CultureInfo.GetCultureInfo("en-us")
                If newCI.EnglishName.ToLower.Contains("unknown culture") Then
                    newCI = Nothing
                    oldCi = Nothing
                End If
            Catch ex As Exception
                newCI = Nothing
                oldCi = Nothing
            End Try
            If newCI IsNot Nothing Then
                Threading.Thread.CurrentThread.CurrentUICulture = newCI
                Threading.Thread.CurrentThread.CurrentCulture = newCI
            End If
            ' idx indexes bp.LastHitVariableArgs in step with bp.Variables. It is advanced for
            ' every variable, report types included, so both sequences stay aligned. If the args
            ' run out, the exception ends the loop in the outer Catch.
            Dim idx As Integer = 0
            For Each vard As System.Xml.XmlNode In bp.Variables
                Dim vart As String = bp.LastHitVariableArgs(idx).ToString
                Dim defiName As String = XmlHelper.GetAttribute(vard, "Name")
                Dim vdn As String = defiName
                Dim iReportType As Boolean = False
                If defiName.ToLower = "@reportfreememory" Then
                    vdn = "Free Memory"
                End If
                ' These four special names are counted but get no grid row.
                If defiName.ToLower = "@reportdigital" Or _
                    defiName.ToLower = "@reportanalog" Or _
                    defiName.ToLower = "@reportfreememory" Or _
                    defiName.ToLower = "@reporti2c" _
                Then
                    iReportType = True
                End If
                If iReportType Then
                    idx = idx + 1
                Else
                ' A variable row key is the breakpoint name, "_" and the variable's Name
                ' attribute. The same variable name under another breakpoint therefore gets its
                ' own row.
                Dim lvCellKey As String = bp.Name & "_" & defiName
                Dim lvRowIndex As Integer = -1
                Dim newItemInGrid As Boolean = False
                If Not varKeyList.ContainsKey(lvCellKey) Then
                    varKeyList.Add(lvCellKey, bp)
                    varKeyListIndex.Add(lvCellKey)
                    lvRowIndex = VariablesList.Rows.Add()
                        ' Writability is recorded only when the row is created, so a later change
                        ' to bp.CanWriteVars does not affect an existing row.
                        If bp.CanWriteVars Then
                            ' force only once
                            varKeyListCanWriteVars.Add(lvCellKey, bp)
                        End If
                    newItemInGrid = True
                Else
                    lvRowIndex = varKeyListIndex.IndexOf(lvCellKey)
                End If
                newRow = VariablesList.Rows(lvRowIndex)
                ' The row Tag gets the raw value even when refresh is turned off for the row.
                newRow.Tag = vart
                    ' A new row starts with refresh on; when the user unchecks it, every cell
                    ' below, hit count included, stops updating.
                    If newItemInGrid Then
                    newRow.Cells("VariableRefreshOn").Value = True
                    End If
                    Dim oldValue As String = newRow.Cells("VariableValue").Value
                    If oldValue Is Nothing Then : oldValue = "" : End If
                    If newRow.Cells("VariableRefreshOn").Value = True Then
                        newRow.Cells("FunctionName").Value = bp.FunctionName
                    newRow.Cells("FunctionName").Tag = bp
                    newRow.Cells("BreakPointName").Value = bp.Name
                        newRow.Cells("VariableName").Value = vdn
                        ' Only names listed in bp.CanWriteVariableNames get the editable colours.
                        ' SetRecentCellStyles and ResetRecentCellStyles leave that back colour in
                        ' place.
                        If bp.CanWriteVariableNames.IndexOf(vdn) > -1 Then
                            newRow.Cells("VariableName").ToolTipText = "You can edit this value" & Environment.NewLine & bp.Name
                            newRow.Cells("VariableValue").Style.BackColor = ColEditableValue_BackCol
                            newRow.Cells("VariableValue").Style.ForeColor = ColEditableValue_ForeCol

                        End If
                        ' The value cell's Tag holds the last value received or sent. CellEndEdit
                        ' compares an edited value against it to decide whether to send.
                        newRow.Cells("VariableValue").Tag = vart
                    newRow.Cells("VariableValue").Value = vart

                    recentStyledCells.Add(newRow.Cells("VariableValue"))
                    Dim intVal As Integer = 0
                    Dim fltVal As Decimal = 0
                    Integer.TryParse(vart, intVal)
                    Try
                        Decimal.TryParse(vart, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, fltVal)
                        ' Hex and binary columns are filled only when the text round-trips through
                        ' Integer unchanged. For example, "10" gives "1010" and "a", and "-5"
                        ' gives the 32-bit two's complement forms. "007" or "3.5" leave both
                        ' columns as they were.
                        If (intVal.ToString() = vart.ToString()) Then
                            Try
                                newRow.Cells("VariableValueBinary").Value = Convert.ToString(intVal, 2)
                                recentStyledCells.Add(newRow.Cells("VariableValueBinary"))
                            Catch exbb As Exception

                            End Try
                            Try
                                newRow.Cells("VariableValueHex").Value = Convert.ToString(intVal, 16)
                                recentStyledCells.Add(newRow.Cells("VariableValueHex"))
                            Catch exbb As Exception

                            End Try
                        End If
                        ' The first value seeds both min and max, because the empty cells are
                        ' replaced by vart. A "." or "," in any of the three texts switches the
                        ' comparison from Int32 to Decimal.
                        Try
                            If vart <> "" Then
                                Dim minVal As String = newRow.Cells("VariableValueMin").Value
                                Dim maxVal As String = newRow.Cells("VariableValueMax").Value
                                If minVal = "" Then minVal = vart
                                If maxVal = "" Then maxVal = vart
                                ' Worked case on the Int32 path: with min "5", max "9" and value
                                ' "3", min becomes "3" and max stays "9". Text that fails to
                                ' convert throws into the Catch below, so min and max are left
                                ' unchanged.
                                If (minVal.IndexOf(".") > -1 Or vart.IndexOf(".") > -1 Or maxVal.IndexOf(".") > -1) Or (minVal.IndexOf(",") > -1 Or vart.IndexOf(",") > -1 Or maxVal.IndexOf(",") > -1) Then
                                    Dim dv = Convert.ToDecimal(vart)
                                    Dim dm = Convert.ToDecimal(minVal)
                                    If dv < dm Then
                                        minVal = dv
                                    End If
                                Else
                                    Dim iv = Convert.ToInt32(vart)
                                    Dim im = Convert.ToInt32(minVal)
                                    If iv < im Then
                                        minVal = iv
                                    End If
                                End If
                                ' Only a min or max cell that actually changed joins the
                                ' highlighted cells.
                                If newRow.Cells("VariableValueMin").Value <> minVal.ToString Then
                                    newRow.Cells("VariableValueMin").Value = minVal.ToString
                                    recentStyledCells.Add(newRow.Cells("VariableValueMin"))
                                End If
                                If (minVal.IndexOf(".") > -1 Or vart.IndexOf(".") > -1 Or maxVal.IndexOf(".") > -1) Or (minVal.IndexOf(",") > -1 Or vart.IndexOf(",") > -1 Or maxVal.IndexOf(",") > -1) Then
                                    Dim dv = Convert.ToDecimal(vart)
                                    Dim dm = Convert.ToDecimal(maxVal)
                                    If dv > dm Then
                                        maxVal = dv
                                    End If
                                Else
                                    Dim iv = Convert.ToInt32(vart)
                                    Dim im = Convert.ToInt32(maxVal)
                                    If iv > im Then
                                        maxVal = iv
                                    End If
                                End If
                                If newRow.Cells("VariableValueMax").Value <> maxVal.ToString Then
                                    newRow.Cells("VariableValueMax").Value = maxVal.ToString
                                    recentStyledCells.Add(newRow.Cells("VariableValueMax"))
                                End If
                            End If
                        Catch exBIG As Exception
                        End Try
                    Catch ex As Exception

                    End Try
                    Dim newValue As String = newRow.Cells("VariableValue").Value
                        If newValue Is Nothing Then : newValue = "" : End If
                    ' The timestamp and the change highlight are applied only when the displayed
                    ' value text differs from the one before this hit.
                    If oldValue <> newValue Then
                        newRow.Cells("VariableTimeStamp").Value = DateTime.Now.ToString
                        SetRecentCellStyles()
                    End If
                    Dim hitCount As Integer = 0
                        ' Empty or non-numeric hit-count text parses as 0, so the first hit shows
                        ' "1".
                        Integer.TryParse(newRow.Cells("VariableHitCount").Value, hitCount)
                    hitCount += 1
                    newRow.Cells("VariableHitCount").Value = hitCount.ToString
                        newRow.Cells("VariableName").ToolTipText = bp.Name & Environment.NewLine & "Function: " & bp.FunctionName & Environment.NewLine & "Hits: " & newRow.Cells("VariableHitCount").Value & Environment.NewLine & "Time: " & bp.LastHitTime.ToString()
                End If
                    idx = idx + 1
                End If
            Next
        Catch ex As Exception

        Finally
            ' oldCi is Nothing only when en-us could not be loaded. In that case the cultures were
            ' never switched and are left alone.
            If oldCi IsNot Nothing Then
                Threading.Thread.CurrentThread.CurrentUICulture = oldCi
                Threading.Thread.CurrentThread.CurrentCulture = oldFormatCi
            End If
            Me.ResumeLayout()
        End Try

    End Sub


    Private Sub GroupedToolStripMenuItem_Click(sender As Object, e As EventArgs)

    End Sub

    Private Sub ToolStripContainer1_TopToolStripPanel_Click(sender As Object, e As EventArgs) Handles ToolStripContainer1.TopToolStripPanel.Click
    End Sub

    Private Sub TimerUIUpdate_Tick(sender As Object, e As EventArgs) Handles TimerUIUpdate.Tick
    End Sub

    Private Sub VariablesList_KeyUp(sender As Object, e As KeyEventArgs) Handles VariablesList.KeyUp
        Try
            ' Shift+F5 with neither Alt nor Ctrl runs the add-in's debug-state command, but only
            ' while the active listener is in debug mode. The key is then marked handled and Enter
            ' handling is skipped.
            If e.KeyCode = Keys.F5 And e.Shift And Not e.Alt And Not e.Control AndAlso Helper.AddInApp.ActiveDebugListener IsNot Nothing AndAlso Helper.AddInApp.ActiveDebugListener.InDebugMode Then
                Helper.AddInApp.AppObject.DTE.ExecuteCommand("Visual.Micro.Visual.Studio.Arduino.Helper.ToolsActiveDebugState", "")
                e.Handled = True
                Return
            End If
        Catch ex As Exception
        End Try
        ' Enter jumps to the source of the first selected row, but not while a cell is being
        ' edited.
        If Not InCellEdit Then
            Try
                If e.KeyCode = Keys.Enter Then
                    JumpToSource(VariablesList.SelectedRows(0).Index)
                    e.Handled = True
                End If
            Catch ex As Exception
            End Try
        End If
    End Sub

    Private Sub VariablesList_CellContentDoubleClick(sender As Object, e As DataGridViewCellEventArgs) Handles VariablesList.CellContentDoubleClick
        Try
            JumpToSource(e.RowIndex)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Header rows and variable rows both resolve to their breakpoint through the two lookup
    ''' tables. A bad index, such as -1 from a header double click, is swallowed by the Catch.
    ''' </summary>
    Private Sub JumpToSource(rowIndex As Integer)
        If varKeyList.Count <> 0 Then
            Try
                Dim bp As BreakPoint = varKeyList(varKeyListIndex(rowIndex))
                If bp IsNot Nothing Then
                    _dbg.JumpToSource(bp)
                End If
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Builds one check item per grid column in the header context menu. Each item is named so
    ''' OnDebugStart can find it and tagged with the column name that ItemClicked uses. Theme
    ''' changes re-run RefreshColors.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        AddHandler VSColorTheme.ThemeChanged, AddressOf VSColorTheme_ThemeChanged
        RefreshColors()
        Try
            For Each col As DataGridViewColumn In VariablesList.Columns
                Dim ctx As ToolStripMenuItem = ContextMenuVariableGridHeader.Items.Add(col.HeaderText)
                ctx.Name = col.Name + "_ContextMenuVisibility"
                ctx.Tag = col.Name
                ctx.CheckOnClick = True
                ctx.Checked = col.Visible
            Next
        Catch ex As Exception

        End Try
    End Sub

    Private Sub ContextMenuVariableGridHeader_Click(sender As Object, e As EventArgs) Handles ContextMenuVariableGridHeader.Click
    End Sub

    Private Sub ContextMenuVariableGridHeader_ItemClicked(sender As Object, e As ToolStripItemClickedEventArgs) Handles ContextMenuVariableGridHeader.ItemClicked
        Try
            ' The column's visibility becomes the opposite of the item's Checked value as read
            ' here. The result is stored as "1" or "0" in the same project property that
            ' OnDebugStart reads.
            VariablesList.Columns.Item(e.ClickedItem.Tag).Visible = IIf(CType(e.ClickedItem, ToolStripMenuItem).Checked, False, True)
            Dim propertyValue As String = IIf(VariablesList.Columns.Item(e.ClickedItem.Tag).Visible, "1", "0")
            _dbg.AppObject.SetProjectStringProperty("VM.DebugVariablesWindow.ColumnVisible" + e.ClickedItem.Tag, _dbg.Project, propertyValue)

        Catch exPROP As Exception
            MsgBox("Error setting variables window column visiblity" & Environment.NewLine & exPROP.ToString)
        End Try


    End Sub
    ''' <summary>
    ''' Clicks on the refresh checkbox cells toggle the value directly. The column header row (index
    ''' -1) is ignored.
    ''' </summary>
    Private Sub VariablesList_CellContentClick(sender As Object, e As DataGridViewCellEventArgs) Handles VariablesList.CellContentClick
        Dim grid As DataGridView = sender
        If e.RowIndex <> -1 Then
            Dim cell = grid.Rows(e.RowIndex).Cells(e.ColumnIndex)
            If cell.OwningColumn.Name = "VariableRefreshOn" Then
                cell.Value = IIf(cell.Value = True, False, True)
            End If
        End If
    End Sub

    Private Sub VariablesList_DataError(sender As Object, e As DataGridViewDataErrorEventArgs) Handles VariablesList.DataError
    End Sub

    Private Sub VariablesList_Click(sender As Object, e As EventArgs) Handles VariablesList.Click
    End Sub

    ''' <summary>
    ''' True between CellBeginEdit and CellEndEdit or CancelRowEdit; KeyUp checks it to keep Enter
    ''' from jumping to source.
    ''' </summary>
    Private InCellEdit As Boolean = False


    Private Sub VariablesList_CellBeginEdit(sender As Object, e As DataGridViewCellCancelEventArgs) Handles VariablesList.CellBeginEdit
        InCellEdit = True
    End Sub

    Private Sub VariablesList_CancelRowEdit(sender As Object, e As QuestionEventArgs) Handles VariablesList.CancelRowEdit
        InCellEdit = False
    End Sub
    ''' <summary>
    ''' Classifies edited text into the type code sent with a write. Text with "." or "," that
    ''' parses as an invariant Decimal gives 4. Integers give 1 when -127..255, 2 when -32767..65535
    ''' and 3 otherwise. Anything else gives 5. For example, "3.5" gives 4, "200" gives 1, "-200"
    ''' gives 2 and "70000" gives 3.
    ''' </summary>
    Private Function getPossibleDataTypeOfText(sText As String) As Integer
        Dim oldCi As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentUICulture
        Try
            Dim newCI As Globalization.CultureInfo = Nothing
            Try
                newCI = Globalization.CultureInfo.GetCultureInfo("en-us")
                If newCI.EnglishName.ToLower.Contains("unknown culture") Then
                    newCI = Nothing
                    oldCi = Nothing
                End If
            Catch ex As Exception
                newCI = Nothing
                oldCi = Nothing
            End Try
            ' When en-us cannot be loaded, the text is not parsed at all and the code is 5.
            If newCI Is Nothing Then Return 5
            If newCI IsNot Nothing Then
                Threading.Thread.CurrentThread.CurrentUICulture = newCI
            End If
            Dim dv As Decimal = 0
            Dim iv As Integer = 0
            If Decimal.TryParse(sText, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, dv) And (sText.IndexOf(",") > -1 Or sText.IndexOf(".") > -1) Then
                Return 4
            End If
            ' This parse uses the thread's formatting culture, which this method does not switch,
            ' unlike the UI culture.
            If Integer.TryParse(sText, iv) Then
                If (iv <= 255 And iv > -128) Then
                    Return 1
                ElseIf iv <= 65535 And iv > -32768 Then
                    Return 2
                Else
                    Return 3
                End If
            End If
        Catch ex As Exception
            Return 5
        Finally
            If oldCi IsNot Nothing Then
                Threading.Thread.CurrentThread.CurrentUICulture = oldCi
            End If
        End Try
        Return 5
    End Function
    ''' <summary>
    ''' Sends an edited value to the board. The row must belong to a breakpoint, its key must be in
    ''' varKeyListCanWriteVars, and its name must be in bp.CanWriteVariableNames. It reads _dbg, so
    ''' OnDebugStart must have run first.
    ''' </summary>
    Private Sub VariablesList_CellEndEdit(sender As Object, e As DataGridViewCellEventArgs) Handles VariablesList.CellEndEdit
        InCellEdit = False
        ' trigger variable change

        Dim bIsBreaked As Boolean = _dbg.InBreakState
        Dim bp As BreakPoint = varKeyList(varKeyListIndex(e.RowIndex))
        If bp IsNot Nothing Then
            Dim vName As Object = VariablesList.Rows(e.RowIndex).Cells("VariableName").Value
            If varKeyListCanWriteVars.ContainsKey(varKeyListIndex(e.RowIndex)) Then
                Dim oldPriority As System.Threading.ThreadPriority = System.Threading.Thread.CurrentThread.Priority
                ' While the target is not in a break state, the UI thread's priority is raised to
                ' Highest for the send. It is restored after the edit is processed.
                If Not bIsBreaked Then
                    System.Threading.Thread.CurrentThread.Priority = System.Threading.ThreadPriority.Highest
                End If
                Dim newValue As String = ""
                Dim cell = VariablesList.Rows(e.RowIndex).Cells(e.ColumnIndex)
                newValue = cell.Value
                ' Unchanged text, matching the last received or sent value in the Tag, sends
                ' nothing.
                If newValue <> cell.Tag Then
                    Dim varIdx As Integer = bp.CanWriteVariableNames.IndexOf(vName)
                    If varIdx > -1 Then
                        Dim vvp As Byte() = New Byte(4) {}

                        ' The frame is "v", then four bytes, then the text: breakpoint index,
                        ' variable index, type code, text length. Each byte value must be 0 to
                        ' 255; otherwise the Byte conversion throws OverflowException and nothing is sent.
                        Try
                        vvp(0) = bp.Index
                        vvp(1) = varIdx

                        ' Worked frame: breakpoint index 2, variable index 1 and text "3.5" give
                        ' the bytes 2, 1, 4, 3. A value of 256 or more in any of the four fields
                        ' throws before anything is written.
                        vvp(2) = getPossibleDataTypeOfText(newValue)
                        vvp(3) = newValue.Length

                        ' send var name to debugger
                        _dbg.ParentSerialViewer.SerialPort.Write("v")
                        ' Only the first four elements of vvp are written, and the text follows as
                        ' characters.
                        _dbg.ParentSerialViewer.SerialPort.Write(vvp, 0, 4)
                        _dbg.ParentSerialViewer.SerialPort.Write(newValue)
                        ' Updating the Tag only after a successful write makes an unchanged
                        ' re-edit after a send a no-op.
                        cell.Tag = newValue
                        Catch exOv As OverflowException
                        End Try
                    End If
                End If
                System.Threading.Thread.CurrentThread.Priority = oldPriority
            End If
        End If
    End Sub

    ''' <summary>
    ''' Copies the value of the first selected cell; failures, such as an empty selection, are
    ''' swallowed.
    ''' </summary>
    Private Sub ContextMenuValueCellsCopy_Click(sender As Object, e As EventArgs) Handles ContextMenuValueCellsCopy.Click
        Try
            Clipboard.SetText(VariablesList.SelectedCells.Item(0).Value)
        Catch ex As Exception
        End Try

    End Sub


    ''' <summary>
    ''' A right click first selects the clicked cell, so the copy menu acts on it. Header clicks
    ''' with index -1 are swallowed.
    ''' </summary>
    Private Sub VariablesList_CellMouseDown(sender As Object, e As DataGridViewCellMouseEventArgs) Handles VariablesList.CellMouseDown
        If e.Button = MouseButtons.Right Then
            Try
                CType(sender, DataGridView).Rows(e.RowIndex).Cells(e.ColumnIndex).Selected = True
            Catch ex As Exception
            End Try
        End If
    End Sub

    Private Sub VSColorTheme_ThemeChanged(e As ThemeChangedEventArgs)
        RefreshColors()
    End Sub

    ''' <summary>
    ''' Reloads the theme colours, then resets the last-hit cells so they repaint with the new
    ''' normal colours. The waiting-for-data panel and its text box take the toolbar colours.
    ''' </summary>
    Private Sub RefreshColors()
        initTheme()
        ResetRecentCellStyles()
        DebugInfoAlertPanel.BackColor = Toolbar_BackCol
        DebugInfoAlertPanel.ForeColor = Toolbar_ForeCol
        TextBox_WaitingForData.BackColor = Toolbar_BackCol
        TextBox_WaitingForData.ForeColor = Toolbar_ForeCol

    End Sub
End Class
