' Centralizes constants and configurable settings shared across the program. CommonDefine holds
' protocol bytes, table names, a WMI query and settings whose built-in defaults sit in private
' shared fields. Its shared constructor replaces a default only when the matching appSettings key
' is present and usable. DevicesField and MeasuredValuesField list the column names of the two
' tables that CommonDefine names. None of the three classes can be instantiated, so everything is
' reached through shared or constant members.
Imports System.IO.Ports
Imports System.Text
Imports System.Runtime.InteropServices
Imports InTheHand.Net
Imports InTheHand.Net.Sockets
Imports InTheHand.Net.Bluetooth
Imports log4net

''' <summary>
''' 定数関係
''' </summary>
Public NotInheritable Class CommonDefine
    ''' <summary>
    ''' The private constructor keeps callers from creating instances, so everything is read through
    ''' the class name.
    ''' </summary>
    Private Sub New()
    End Sub
    ''' <summary>
    ''' Runs once, before the first use of any shared member. The shared field initializers run
    ''' ahead of this body, so each setting already holds its default and is overwritten only when
    ''' its key yields a value. An absent key leaves the default untouched.
    ''' </summary>
    Shared Sub New()

        Dim WaitTimeWhenBDIRefresh As String = System.Configuration.ConfigurationManager.AppSettings("WaitTimeWhenBDIRefresh")
        ' Integer settings require non-empty numeric text. For example, "12000" replaces the 10000
        ' default, while "abc" is ignored and the default stays. CInt rounds fractional text such
        ' as "2.5" to 2.
        If Not String.IsNullOrEmpty(WaitTimeWhenBDIRefresh) AndAlso IsNumeric(WaitTimeWhenBDIRefresh) Then
            _WaitTimeWhenBDIRefresh = CInt(WaitTimeWhenBDIRefresh)
        End If
        Dim WaitTimeWhenCOMPortSearchLoop As String = System.Configuration.ConfigurationManager.AppSettings("WaitTimeWhenCOMPortSearchLoop")
        If Not String.IsNullOrEmpty(WaitTimeWhenCOMPortSearchLoop) AndAlso IsNumeric(WaitTimeWhenCOMPortSearchLoop) Then
            _WaitTimeWhenCOMPortSearchLoop = CInt(WaitTimeWhenCOMPortSearchLoop)
        End If
        ' This key is a count rather than a wait time, but it follows the same numeric check and
        ' default fallback.
        Dim WaitCountWhenCOMPortSearchLoop As String = System.Configuration.ConfigurationManager.AppSettings("WaitCountWhenCOMPortSearchLoop")
        If Not String.IsNullOrEmpty(WaitCountWhenCOMPortSearchLoop) AndAlso IsNumeric(WaitCountWhenCOMPortSearchLoop) Then
            _WaitCountWhenCOMPortSearchLoop = CInt(WaitCountWhenCOMPortSearchLoop)
        End If
        Dim WaitTimeTaskQueueLoop As String = System.Configuration.ConfigurationManager.AppSettings("WaitTimeTaskQueueLoop")
        If Not String.IsNullOrEmpty(WaitTimeTaskQueueLoop) AndAlso IsNumeric(WaitTimeTaskQueueLoop) Then
            _WaitTimeTaskQueueLoop = CInt(WaitTimeTaskQueueLoop)
        End If
        Dim WaitTimeBeforeServiceStateRequest As String = System.Configuration.ConfigurationManager.AppSettings("WaitTimeBeforeServiceStateRequest")
        If Not String.IsNullOrEmpty(WaitTimeBeforeServiceStateRequest) AndAlso IsNumeric(WaitTimeBeforeServiceStateRequest) Then
            _WaitTimeBeforeServiceStateRequest = CInt(WaitTimeBeforeServiceStateRequest)
        End If
        ' Text settings only need to be non-empty, and the value is taken as written without any
        ' format check.
        Dim DeviceInfoXmlFilename As String = System.Configuration.ConfigurationManager.AppSettings("DeviceInfoXmlFilename")
        If Not String.IsNullOrEmpty(DeviceInfoXmlFilename) Then
            _DeviceInfoXmlFilename = DeviceInfoXmlFilename
        End If
        Dim DevicePairingPin As String = System.Configuration.ConfigurationManager.AppSettings("DevicePairingPin")
        If Not String.IsNullOrEmpty(DevicePairingPin) Then
            _DevicePairingPin = DevicePairingPin
        End If
        Dim UpdateCheckFileUrl As String = System.Configuration.ConfigurationManager.AppSettings("UpdateCheckFileUrl")
        If Not String.IsNullOrEmpty(UpdateCheckFileUrl) Then
            _UpdateCheckFileUrl = UpdateCheckFileUrl
        End If
        Dim ApplicationDataPath As String = System.Configuration.ConfigurationManager.AppSettings("ApplicationDataPath")
        If Not String.IsNullOrEmpty(ApplicationDataPath) Then
            _ApplicationDataPath = ApplicationDataPath
        End If
        Dim SerialPortWriteTimeout As String = System.Configuration.ConfigurationManager.AppSettings("SerialPortWriteTimeout")
        ' The two serial-port timeouts are overridden whenever their keys are non-empty,
        ' converting the text with CInt.
        If Not String.IsNullOrEmpty(SerialPortWriteTimeout) Then
            _SerialPortWriteTimeout = CInt(SerialPortWriteTimeout)
        End If
        Dim SerialPortReadTimeout As String = System.Configuration.ConfigurationManager.AppSettings("SerialPortReadTimeout")
        If Not String.IsNullOrEmpty(SerialPortReadTimeout) Then
            _SerialPortReadTimeout = CInt(SerialPortReadTimeout)
        End If
    End Sub

    ''' <summary>
    ''' プロトコル制御キャラクタ
    ''' </summary>
    Public Const STX As Byte = &H2
    ''' <summary>
    ''' ASCII control codes for the protocol: STX and ETX mark the start and end of a frame, and ACK
    ''' and NAK are the positive and negative replies.
    ''' </summary>
    Public Const ETX As Byte = &H3
    Public Const ACK As Byte = &H6
    Public Const NAK As Byte = &H15

    ''' <summary>
    ''' Log mode flags are compared as the strings "1" and "0", not as numbers.
    ''' </summary>
    Public Const LogModeOn As String = "1"
    Public Const LogModeOff As String = "0"
    ''' <summary>
    ''' Table names for the devices and measured-values data, whose columns are listed in
    ''' DevicesField and MeasuredValuesField.
    ''' </summary>
    Public Const DevicesTable As String = "devices"
    Public Const MeasuredValuesTable As String = "measuredvalues"
    ''' <summary>
    ''' Read once from the assembly's title attribute when the class is initialized.
    ''' </summary>
    Public Shared ReadOnly ApplicationTitle As String = My.Application.Info.Title
    ''' <summary>
    ''' "SELECT * FROM Win32_PNPEntity WHERE ClassGuid='{4D36E978-E325-11CE-BFC1-08002BE10318}' AND Name LIKE '%(COM%)'"
    ''' </summary>
    Public Const WmiComPortSearchQuery As String = "SELECT * FROM Win32_PNPEntity WHERE ClassGuid='{4D36E978-E325-11CE-BFC1-08002BE10318}' AND Name LIKE '%(COM%)'"

    Private Shared _WaitTimeWhenBDIRefresh As Integer = 10000
    Public Shared ReadOnly Property WaitTimeWhenBDIRefresh() As Integer
        Get
            Return _WaitTimeWhenBDIRefresh
        End Get
    End Property
    Private Shared _WaitTimeWhenCOMPortSearchLoop As Integer = 5000
    Public Shared ReadOnly Property WaitTimeWhenCOMPortSearchLoop() As Integer
        Get
            Return _WaitTimeWhenCOMPortSearchLoop
        End Get
    End Property
    Private Shared _WaitCountWhenCOMPortSearchLoop As Integer = 36
    Public Shared ReadOnly Property WaitCountWhenCOMPortSearchLoop() As Integer
        Get
            Return _WaitCountWhenCOMPortSearchLoop
        End Get
    End Property
    Private Shared _WaitTimeTaskQueueLoop As Integer = 500
    Public Shared ReadOnly Property WaitTimeTaskQueueLoop() As Integer
        Get
            Return _WaitTimeTaskQueueLoop
        End Get
    End Property
    Private Shared _WaitTimeBeforeServiceStateRequest As Integer = 10000
    Public Shared ReadOnly Property WaitTimeBeforeServiceStateRequest() As Integer
        Get
            Return _WaitTimeBeforeServiceStateRequest
        End Get
    End Property
    Private Shared _DeviceInfoXmlFilename As String = "deviceinfo.xml"
    Public Shared ReadOnly Property DeviceInfoXmlFilename() As String
        Get
            Return _DeviceInfoXmlFilename
        End Get
    End Property
    Private Shared _DevicePairingPin As String = "1234"
    Public Shared ReadOnly Property DevicePairingPin() As String
        Get
            Return _DevicePairingPin
        End Get
    End Property
    Private Shared _UpdateCheckFileUrl As String = "http://support.example/download/app/japanese/BTComRelayApp.xml"
    Public Shared ReadOnly Property UpdateCheckFileUrl() As String
        Get
            Return _UpdateCheckFileUrl
        End Get
    End Property
    ''' <summary>
    ''' Not read from configuration. The pattern is anchored only at the end, so "XABC12345" matches
    ''' through its last eight characters, while "ABC1234" fails because it has only four digits.
    ''' </summary>
    Private Shared _DeviceNameCheckPattern As String = "[A-Z]{3}[0-9]{5}$"
    Public Shared ReadOnly Property DeviceNameCheckPattern As String
        Get
            Return _DeviceNameCheckPattern
        End Get
    End Property
    ''' <summary>
    ''' CommonAppDataPath ends with a product-version folder, so its parent stays the same across
    ''' versions. Reading CommonAppDataPath creates that folder if it is missing, even when the
    ''' ApplicationDataPath key later overrides this value.
    ''' </summary>
    Private Shared _ApplicationDataPath As String = System.IO.Directory.GetParent(System.Windows.Forms.Application.CommonAppDataPath).FullName
    Public Shared ReadOnly Property ApplicationDataPath As String
        Get
            Return _ApplicationDataPath
        End Get
    End Property
    ''' <summary>
    ''' Serial timeouts default to 5000 and 25000, so reads wait five times longer than writes
    ''' unless configuration changes either value.
    ''' </summary>
    Private Shared _SerialPortWriteTimeout As Integer = 5000
    Public Shared ReadOnly Property SerialPortWriteTimeout As Integer
        Get
            Return _SerialPortWriteTimeout
        End Get
    End Property
    Private Shared _SerialPortReadTimeout As Integer = 25000
    Public Shared ReadOnly Property SerialPortReadTimeout As Integer
        Get
            Return _SerialPortReadTimeout
        End Get
    End Property

    ' ShortPath取得用DLL
	Public Declare Function GetShortPathName Lib "kernel32" _
		Alias "GetShortPathNameA" _
		(ByVal lpszLongPath As String, _
		ByVal lpszShortPath As System.Text.StringBuilder, _
		ByVal cchBuffer As Integer) As Integer

    ''' <summary>
    ''' The signature matches FileSystemWatcher change events, so a handler for those events can
    ''' also be passed as this delegate type.
    ''' </summary>
    Public Delegate Sub FileOnChangedDelegate(source As Object, e As System.IO.FileSystemEventArgs)

End Class

''' <summary>
''' デバイス テーブル
''' </summary>
Public NotInheritable Class DevicesField
    Private Sub New()
    End Sub
    ''' <summary>
    ''' Column names of the devices table, used as DevicesField.Name and so on instead of literal
    ''' strings.
    ''' </summary>
    Public Const Name As String = "name"
    Public Const Tekiyo As String = "tekiyo"
    Public Const ExecDate As String = "exec_date"
    Public Const Biko As String = "biko"
    Public Const MacAddress As String = "macaddress"
    Public Const AssignedPort As String = "assignedport"
    Public Const Id As String = "id"
End Class

''' <summary>
''' 計測データテーブル
''' </summary>
Public NotInheritable Class MeasuredValuesField
    Private Sub New()
    End Sub
    ''' <summary>
    ''' Column names of the measured-values table: a reference date, three display values and five
    ''' raw values, with raw_valued listed beside raw_value1 to raw_value4.
    ''' </summary>
    Public Const ReferenceDate As String = "reference_date"
    Public Const DisplayValue1 As String = "display_value1"
    Public Const DisplayValue2 As String = "display_value2"
    Public Const DisplayValue3 As String = "display_value3"
    Public Const RawValueD As String = "raw_valued"
    Public Const RawValue1 As String = "raw_value1"
    Public Const RawValue2 As String = "raw_value2"
    Public Const RawValue3 As String = "raw_value3"
    Public Const RawValue4 As String = "raw_value4"
End Class
