' Stand-in for WMI's device list (System.Management), which Mono does not implement; the project uses it
' only where the build is not on Windows. The searcher yields one Win32_PNPEntity-like object for each
' device of the Bluetooth stand-in's state file (see InTheHand.Net) that has a serial port.
Imports InTheHand.Net

Namespace System.Management
    Public Class ManagementObjectSearcher
        Inherits ComponentModel.Component

        Public Sub New(queryString As String)
        End Sub

        Public Function [Get]() As ManagementObjectCollection
            Return New ManagementObjectCollection(RadioState.Load().Where(Function(d) d.ComPort <> "").Select(Function(d) New ManagementObject(d.Address, d.ComPort)).ToList())
        End Function
    End Class

    ''' <summary>
    ''' The objects that a search found; the stand-in holds nothing to release.
    ''' </summary>
    Public Class ManagementObjectCollection
        Inherits Collections.ObjectModel.ReadOnlyCollection(Of ManagementObject)
        Implements IDisposable

        Friend Sub New(found As IList(Of ManagementObject))
            MyBase.New(found)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class ManagementObject
        Private ReadOnly Address As String
        Private ReadOnly ComPort As String

        Friend Sub New(address As String, comPort As String)
            Me.Address = address
            Me.ComPort = comPort
        End Sub

        ''' <summary>
        ''' DeviceID and PNPDeviceID name the serial port of the device by its address; Name ends with the port.
        ''' </summary>
        Public Function GetPropertyValue(propertyName As String) As Object
            Select Case propertyName
                Case "DeviceID", "PNPDeviceID"
                    Return "BTHENUM\{00001101-0000-1000-8000-00805F9B34FB}_LOCALMFG&0000\8&0&" & Address & "_C00000000"
                Case "Name"
                    Return "Serial over Bluetooth link (" & ComPort & ")"
            End Select
            Return Nothing
        End Function
    End Class
End Namespace
