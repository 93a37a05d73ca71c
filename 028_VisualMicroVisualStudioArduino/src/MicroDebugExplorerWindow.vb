''' <summary>
''' Builds its designer-defined controls in the constructor and adds no behaviour of its own.
''' </summary>
Public Class MicroDebugExplorerWindow

    Sub New()
        InitializeComponent()
    End Sub

End Class
