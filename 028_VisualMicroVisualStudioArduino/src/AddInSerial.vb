' Keeps the machine's serial port names sorted by COM number, plus a friendly-name list in the
' same order that is built only when asked for. Reading SerialPorts refreshes this shared state,
' and PortListFriendlyNames builds its list from the sorted array, so SerialPorts must be read
' first. Whenever the raw port list changes, the friendly names are cleared so they are rebuilt on
' the next read.
Imports System.IO.Ports
Imports System.Runtime.InteropServices
Imports Microsoft.VisualStudio.Threading
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports Visual.Micro.RSAKey.Helper
Imports Visual.Micro.Utils

Public Class AddInSerial

    Private Shared lastPortsListRaw As String
    Private Shared lastPortsListSorted As String()
    Private Shared lastPortFriendlyNamesList As New List(Of String)

    Public Shared ReadOnly Property PortListFriendlyNames As List(Of String)
        Get
            ' Until SerialPorts has stored a sorted array, the shared list is returned as it
            ' stands, without being filled.
            If lastPortsListSorted Is Nothing Then Return AddInSerial.lastPortFriendlyNamesList
            If AddInSerial.lastPortFriendlyNamesList.Count = 0 Then
                For Each port As String In AddInSerial.lastPortsListSorted
                    ''this operation may be costly - pairing ports with nice names
                    AddInSerial.lastPortFriendlyNamesList.Add(SerialPortHelper.GetNiceName(port))
                Next
            End If

            Return AddInSerial.lastPortFriendlyNamesList
        End Get
    End Property

    Public Shared ReadOnly Property SerialPorts As String()
        Get
            ''this operation is costly - pairing numbers with ports for easy sorting
            Dim ports As String() = SerialPort.GetPortNames
            If ports.Length = 0 Then
                AddInSerial.lastPortsListRaw = ""
                AddInSerial.lastPortsListSorted = Nothing
                AddInSerial.lastPortFriendlyNamesList.Clear()
                Return Nothing
            End If

            ' The joined names act as the cache key, so an unchanged port set returns the earlier
            ' sorted array without sorting again.
            Dim raw As String = Join(ports, "|")
            If raw = AddInSerial.lastPortsListRaw Then
                Return AddInSerial.lastPortsListSorted
            End If

            AddInSerial.lastPortFriendlyNamesList.Clear()
            AddInSerial.lastPortsListRaw = raw
            Dim allPortNumbers As New List(Of Integer)()
            Dim index As Integer = 0
            For Each port As String In ports
                Dim portNumber As Integer
                ' The Replace is case-sensitive, and a name that does not parse sorts by its
                ' position instead. For example, COM10, COM3 and COM4 give keys 10, 3 and 4, which
                ' sort to COM3, COM4, COM10.
                If Not Integer.TryParse(port.Replace("COM", ""), portNumber) Then portNumber = index
                allPortNumbers.Add(portNumber)
                index += 1
            Next

            ' The ports array is sorted in place by the parallel keys, and that same array is then
            ' cached and returned.
            Array.Sort(Of Integer, String)(allPortNumbers.ToArray, ports)

            AddInSerial.lastPortsListSorted = ports

            Return ports
        End Get
    End Property

End Class
