''' <summary>
''' After the designer setup, the constructor adds a multiline text box, held in listDevices, that
''' is docked to fill the whole control. No other member of this class reads or writes that text
''' box.
''' </summary>
Public Class MicroDebugI2CDevices
    Dim listDevices As System.Windows.Forms.TextBox

    Sub New()
        InitializeComponent()
        listDevices = New System.Windows.Forms.TextBox
        listDevices.Multiline = True
        listDevices.Dock = DockStyle.Fill
        Me.Controls.Add(listDevices)
    End Sub

    Private Sub MicroDebugI2CDevices_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub

    Public Sub SetI2CDeviceList(ByVal sList As String)

    End Sub

End Class
