' Stand-in for 32feet's InTheHand.Net (not served by any package registry here): the Bluetooth radio and
' the devices in its range. The devices are kept in a text file, the path in the environment variable
' BLUETOOTH_STANDIN, else bluetooth.txt beside the program, one line a device:
'     address,name,pin,paired,comport
' (address 12 hex digits, paired 0 or 1, comport empty until the serial service gives the device one).
' Pairing, the serial service and removal write their changes back to the file.
Imports System.IO
Imports System.Runtime.CompilerServices
Imports InTheHand.Net.Sockets

<Assembly: InternalsVisibleTo("System.Management")>

Namespace InTheHand.Net
    Public NotInheritable Class BluetoothAddress
        Private ReadOnly Value As Long

        Private Sub New(value As Long)
            Me.Value = value
        End Sub

        ''' <summary>
        ''' Takes 12 hex digits, with or without colons between the bytes.
        ''' </summary>
        Public Shared Function Parse(address As String) As BluetoothAddress
            Dim digits As String = address.Replace(":", "")
            If digits.Length <> 12 Then Throw New FormatException("Not a Bluetooth address: " & address)
            Return New BluetoothAddress(Convert.ToInt64(digits, 16))
        End Function

        Public Overrides Function ToString() As String
            Return Value.ToString("X12")
        End Function
    End Class

    ''' <summary>
    ''' The state file of the devices in range.
    ''' </summary>
    Friend NotInheritable Class RadioState
        Friend Class Device
            Public Address As String
            Public Name As String
            Public Pin As String
            Public Paired As Boolean
            Public ComPort As String
        End Class

        Private Shared ReadOnly FileLock As New Object

        Private Sub New()
        End Sub

        Private Shared ReadOnly Property FilePath As String
            Get
                Dim configured As String = Environment.GetEnvironmentVariable("BLUETOOTH_STANDIN")
                Return If(String.IsNullOrEmpty(configured), Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "bluetooth.txt"), configured)
            End Get
        End Property

        Friend Shared Function Load() As List(Of Device)
            Dim devices As New List(Of Device)
            SyncLock FileLock
                If Not File.Exists(FilePath) Then Return devices
                For Each line As String In File.ReadAllLines(FilePath)
                    Dim fields() As String = line.Split(","c)
                    If fields.Length < 5 Then Continue For
                    devices.Add(New Device With {.Address = BluetoothAddress.Parse(fields(0)).ToString(), .Name = fields(1), .Pin = fields(2),
                                                 .Paired = fields(3) = "1", .ComPort = fields(4)})
                Next
            End SyncLock
            Return devices
        End Function

        Friend Shared Function Find(address As BluetoothAddress) As Device
            Return Load().Find(Function(d) d.Address = address.ToString())
        End Function

        ''' <summary>
        ''' Applies a change to the device of that address and writes the file back. False, and nothing
        ''' written, when the device is not in range or the change refuses.
        ''' </summary>
        Friend Shared Function Change(address As BluetoothAddress, apply As Func(Of Device, List(Of Device), Boolean)) As Boolean
            SyncLock FileLock
                Dim devices As List(Of Device) = Load()
                Dim device As Device = devices.Find(Function(d) d.Address = address.ToString())
                If device Is Nothing OrElse Not apply(device, devices) Then Return False
                File.WriteAllLines(FilePath, devices.Select(Function(d) String.Join(",", d.Address, d.Name, d.Pin, If(d.Paired, "1", "0"), d.ComPort)))
                Return True
            End SyncLock
        End Function
    End Class
End Namespace

Namespace InTheHand.Net.Sockets
    ''' <summary>
    ''' The stand-in holds no socket, so Dispose has nothing to release.
    ''' </summary>
    Public Class BluetoothClient
        Implements IDisposable

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

        Public Function DiscoverDevices(maxDevices As Integer, authenticated As Boolean, remembered As Boolean, unknown As Boolean) As BluetoothDeviceInfo()
            Return DiscoverDevices(maxDevices, authenticated, remembered, unknown, False)
        End Function

        ''' <summary>
        ''' Paired devices come with authenticated or remembered, the others with unknown. Every device in
        ''' range is discoverable, so discoverableOnly changes nothing.
        ''' </summary>
        Public Function DiscoverDevices(maxDevices As Integer, authenticated As Boolean, remembered As Boolean, unknown As Boolean, discoverableOnly As Boolean) As BluetoothDeviceInfo()
            Return RadioState.Load().Where(Function(d) If(d.Paired, authenticated OrElse remembered, unknown)).Take(maxDevices).
                Select(Function(d) New BluetoothDeviceInfo(BluetoothAddress.Parse(d.Address))).ToArray()
        End Function
    End Class

    Public Class BluetoothDeviceInfo
        Private State As RadioState.Device

        Public ReadOnly Property DeviceAddress As BluetoothAddress

        Public Sub New(address As BluetoothAddress)
            DeviceAddress = address
            Refresh()
        End Sub

        ''' <summary>
        ''' A device out of range, or one whose name is not known, goes by its address.
        ''' </summary>
        Public ReadOnly Property DeviceName As String
            Get
                Return If(State Is Nothing OrElse State.Name = "", DeviceAddress.ToString(), State.Name)
            End Get
        End Property

        Public ReadOnly Property Authenticated As Boolean
            Get
                Return State IsNot Nothing AndAlso State.Paired
            End Get
        End Property

        ''' <summary>
        ''' The stand-in holds no links open.
        ''' </summary>
        Public ReadOnly Property Connected As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' No signal strength is measured: Integer.MinValue, as for an unknown one.
        ''' </summary>
        Public ReadOnly Property Rssi As Integer
            Get
                Return Integer.MinValue
            End Get
        End Property

        Public Sub Refresh()
            State = RadioState.Find(DeviceAddress)
        End Sub

        ''' <summary>
        ''' Switching the serial service on for a paired device gives it the lowest free port from COM3;
        ''' switching it off frees the port.
        ''' </summary>
        Public Sub SetServiceState(service As Guid, state As Boolean)
            If service <> Bluetooth.BluetoothService.SerialPort Then Return
            RadioState.Change(DeviceAddress, Function(device, devices)
                                                 If Not device.Paired Then Return False
                                                 If Not state Then
                                                     device.ComPort = ""
                                                 ElseIf device.ComPort = "" Then
                                                     Dim number As Integer = 3
                                                     While devices.Exists(Function(d) d.ComPort = "COM" & number)
                                                         number += 1
                                                     End While
                                                     device.ComPort = "COM" & number
                                                 End If
                                                 Return True
                                             End Function)
            Refresh()
        End Sub
    End Class
End Namespace

Namespace InTheHand.Net.Bluetooth
    Public NotInheritable Class BluetoothService
        Private Sub New()
        End Sub

        Public Shared ReadOnly SerialPort As New Guid("00001101-0000-1000-8000-00805F9B34FB")
    End Class

    Public NotInheritable Class BluetoothSecurity
        Private Sub New()
        End Sub

        ''' <summary>
        ''' True when the device is in range.
        ''' </summary>
        Public Shared Function SetPin(device As BluetoothAddress, pin As String) As Boolean
            Return RadioState.Find(device) IsNot Nothing
        End Function

        ''' <summary>
        ''' Pairs only with the device's own pin.
        ''' </summary>
        Public Shared Function PairRequest(device As BluetoothAddress, pin As String) As Boolean
            Return RadioState.Change(device, Function(d, all)
                                                 If d.Pin <> pin Then Return False
                                                 d.Paired = True
                                                 Return True
                                             End Function)
        End Function

        ''' <summary>
        ''' Unpairs a paired device and frees its port.
        ''' </summary>
        Public Shared Function RemoveDevice(device As BluetoothAddress) As Boolean
            Return RadioState.Change(device, Function(d, all)
                                                 If Not d.Paired Then Return False
                                                 d.Paired = False
                                                 d.ComPort = ""
                                                 Return True
                                             End Function)
        End Function
    End Class
End Namespace
