' Paints custom DataGridView rows: a digital row that draws each byte value in its Tag as coloured
' squares, an analog row that prints its Tag as text, and a cell that paints as its base does.
' Each row lets the base paint first, then covers itself with white, so only the Tag's content
' shows. Paint errors are caught and never leave Paint.
Imports System.Drawing.Text

''' <summary>
''' Managed View for Digital Pins
''' </summary>
''' <remarks></remarks>
Public Class MicroDebugVariablesDigitalPinsRow
    Inherits DataGridViewRow
    Sub New()
    End Sub

    Protected Overrides Sub Paint(ByVal graphics As System.Drawing.Graphics, ByVal clipBounds As System.Drawing.Rectangle, ByVal rowBounds As System.Drawing.Rectangle, ByVal rowIndex As Integer, ByVal rowState As System.Windows.Forms.DataGridViewElementStates, ByVal isFirstDisplayedRow As Boolean, ByVal isLastVisibleRow As Boolean)
        MyBase.Paint(graphics, clipBounds, rowBounds, rowIndex, rowState, isFirstDisplayedRow, isLastVisibleRow)
        Try
            graphics.FillRectangle(Brushes.White, rowBounds)
            ' The Tag holds colon-separated decimal byte values. A Nothing Tag, or a value outside
            ' 0 to 255, throws and falls through to the error text.
            Dim styles() As String = Me.Tag.ToString.Split(":")
            Dim pinBounds As Rectangle
            ' Squares are 5 by 5 pixels, and the first one is inset 2 pixels from the row corner.
            pinBounds = New Rectangle(rowBounds.X + 2, rowBounds.Y + 2, 5, 5)
            Dim checkedBrush As Brush = Brushes.Green
            Dim uncheckedBrush As Brush = Brushes.Red
            Dim x As Integer = 0
            For I As Integer = 0 To styles.Length - 1
                Using labelFont As New Font("Small Fonts", 6)
                    ' Each segment's index label is drawn 5 pixels up and left of the current
                    ' square position, before the 20-pixel gap is added.
                    graphics.DrawString(I.ToString, labelFont, Brushes.BlueViolet, New PointF(pinBounds.X - 5, pinBounds.Y - 5))
                End Using
                pinBounds.X += 20
                Dim style As String = styles(I)
                ' An empty segment, such as the one after a trailing colon, still gets its label
                ' and gap but draws no squares.
                If style = "" Then Continue For
                ' The value is widened to a Short, so the BitArray holds 16 bits, but only the low
                ' 8 are drawn, least significant first. For example, "5" gives green, red, green,
                ' then five red squares.
                Dim bd As New BitArray(BitConverter.GetBytes(CShort(Convert.ToByte(style))))
                For b2 As Integer = 0 To 7
                    Dim CurBrush As Brush = IIf(bd.Get(b2), checkedBrush, uncheckedBrush)
                    graphics.FillRectangle(CurBrush, pinBounds)
                    pinBounds.X += 6
                    x += 1
                    ' x counts every square across all segments, so the wrap happens only once,
                    ' after the 28th square. It moves to an absolute X of 2, one 12-pixel line
                    ' lower.
                    If x = 28 Then
                        pinBounds.X = 2
                        pinBounds.Y = pinBounds.Y + 12
                    End If

                Next
            Next

        Catch ex As Exception

            ' The nested Try swallows failures while drawing the error text itself, so nothing
            ' escapes Paint.
            Try
                Using errorFont As New Font("Arial", 10)
                    graphics.DrawString("Digital Pins Error", errorFont, Brushes.BlueViolet, New PointF(rowBounds.X + 10, rowBounds.Y + 3))
                End Using
            Catch ex2 As Exception
            End Try

        End Try
    End Sub

End Class

Public Class MicroDebugVariablesAnalogPinsRow
    Inherits DataGridViewRow
    Sub New()
    End Sub
    Protected Overrides Sub Paint(ByVal graphics As System.Drawing.Graphics, ByVal clipBounds As System.Drawing.Rectangle, ByVal rowBounds As System.Drawing.Rectangle, ByVal rowIndex As Integer, ByVal rowState As System.Windows.Forms.DataGridViewElementStates, ByVal isFirstDisplayedRow As Boolean, ByVal isLastVisibleRow As Boolean)
        MyBase.Paint(graphics, clipBounds, rowBounds, rowIndex, rowState, isFirstDisplayedRow, isLastVisibleRow)
        Try
            graphics.FillRectangle(Brushes.White, rowBounds)
            Using textFont As New Font("Arial", 10)
                ' The Tag is drawn as plain text 10 pixels in and 3 pixels down. Any exception is
                ' swallowed, leaving just the white fill.
                graphics.DrawString(Me.Tag, textFont, Brushes.DarkSeaGreen, New PointF(rowBounds.X + 10, rowBounds.Y + 3))
            End Using

        Catch ex As Exception
        End Try
    End Sub

End Class

''' <summary>
''' Adds nothing to DataGridViewCell painting: its Paint override only forwards every argument to
''' the base.
''' </summary>
Public Class MicroDebugVariablesBlankCell
    Inherits DataGridViewCell
    Sub New()
    End Sub

    Protected Overrides Sub Paint(ByVal graphics As System.Drawing.Graphics, ByVal clipBounds As System.Drawing.Rectangle, ByVal cellBounds As System.Drawing.Rectangle, ByVal rowIndex As Integer, ByVal cellState As System.Windows.Forms.DataGridViewElementStates, ByVal value As Object, ByVal formattedValue As Object, ByVal errorText As String, ByVal cellStyle As System.Windows.Forms.DataGridViewCellStyle, ByVal advancedBorderStyle As System.Windows.Forms.DataGridViewAdvancedBorderStyle, ByVal paintParts As System.Windows.Forms.DataGridViewPaintParts)
        MyBase.Paint(graphics, clipBounds, cellBounds, rowIndex, cellState, value, formattedValue, errorText, cellStyle, advancedBorderStyle, paintParts)
    End Sub
End Class
