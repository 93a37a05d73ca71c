' Lists the machine's serial ports sorted by the number after "COM" and caches the result, with
' friendly names, in shared fields. SerialPorts rebuilds the cache only when the raw port list
' changes. PortListFriendlyNames fills its names lazily from the sorted cache, so it returns an
' empty list until SerialPorts has found at least one port.
Imports System.Windows.Forms
Imports System.IO.Ports
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports VisualBasic = Microsoft.VisualBasic
Imports Microsoft.VisualStudio.CommandBars
Imports EnvDTE80

Public Class AddInSerial

    Private Shared lastPortsListRaw As String
    Private Shared lastPortsListSorted() As String
    Private Shared lastPortFriendlyNamesList As New List(Of String)

    Public Shared ReadOnly Property PortListFriendlyNames() As List(Of String)
        Get
            If AddInSerial.lastPortsListSorted Is Nothing Then
                Return lastPortFriendlyNamesList
            End If
            ' Names are built once per port list; SerialPorts clears this list whenever the raw
            ' list changes, which forces a rebuild here.
            If lastPortFriendlyNamesList.Count = 0 Then
                For Each s As String In AddInSerial.lastPortsListSorted
                    lastPortFriendlyNamesList.Add(Utils.SerialPortHelper.GetNiceName(s))
                Next
            End If
            Return lastPortFriendlyNamesList
        End Get
    End Property

    Public Shared ReadOnly Property SerialPorts() As String()
        Get
            Dim portNames() As String = SerialPort.GetPortNames
            If portNames.Length = 0 Then
                AddInSerial.lastPortsListRaw = ""
                AddInSerial.lastPortsListSorted = Nothing
                lastPortFriendlyNamesList.Clear()
                ' Returns Nothing rather than an empty array, so callers must check for it.
                Return Nothing
            End If

            Dim portsFlat As String = Join(portNames, "|")
            ' The cache key is the unsorted list joined with "|", for example "COM3|COM1", so a
            ' change in the order the ports are reported also counts as a change.
            If portsFlat = AddInSerial.lastPortsListRaw Then
                Return AddInSerial.lastPortsListSorted
            End If
            lastPortFriendlyNamesList.Clear()
            AddInSerial.lastPortsListRaw = portsFlat

            Dim portNums As New List(Of Integer)
            Dim la As Integer = 0
            For Each s As String In portNames
                Dim portNum As Integer
                ' A name with no number after "COM" removed is keyed by its position instead. For
                ' example, "COM10", "COM3", "USB" give keys 10, 3, 2 and sort to "USB", "COM3",
                ' "COM10".
                If Not Integer.TryParse(s.Replace("COM", ""), portNum) Then
                    portNum = la
                End If
                portNums.Add(portNum)
                la += 1
            Next

            ' Sorts portNames in place using the keys; the cached array and the returned array are
            ' the same object.
            Array.Sort(Of Integer, String)(portNums.ToArray(), portNames)
            AddInSerial.lastPortsListSorted = portNames
            Return portNames
        End Get
    End Property

End Class
