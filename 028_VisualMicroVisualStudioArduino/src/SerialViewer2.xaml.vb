Imports System.Windows.Threading
Imports System.IO.Ports
''' <summary>
''' Interaction logic for SerialViewer2.xaml
''' </summary>
Public Class SerialViewer2

End Class
