' Keeps the paired-device list: an end marker (PairingEnd or DeleteEnd), an error line, a blank
' line, then one "key,port,name,address" row per device. GetContext fills three dictionaries keyed
' by the same device key from those rows, and SetContext writes them back sorted by numeric key.
' AppendDevice places a device by COM port, reusing the key already holding that port or adding a
' new one, and RemoveDevice drops a key from all three. The three dictionaries must keep identical
' key sets, because writing looks up every key in each.
Imports System.IO
Imports System.Text

Public Class DeviceContext
    Inherits BaseContext

    Private logger As log4net.ILog = log4net.LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)

    ''' <summary>
    ''' Setting this clears DeleteEnd, and setting DeleteEnd clears this, so at most one end marker
    ''' is non-empty; SetContext writes DeleteEnd when it has text and PairingEnd otherwise.
    ''' </summary>
    Property PairingEnd As String
        Set(value As String)
            _PairingEnd = value
            _DeleteEnd = String.Empty
        End Set
        Get
            Return _PairingEnd
        End Get
    End Property
    Dim _PairingEnd As String

    Property DeleteEnd As String
        Set(value As String)
            _DeleteEnd = value
            _PairingEnd = String.Empty
        End Set
        Get
            Return _DeleteEnd
        End Get
    End Property
    Dim _DeleteEnd As String

    Property AsignedPort As New System.Collections.Specialized.StringDictionary
    Property DeviceName As New System.Collections.Specialized.StringDictionary
    Property DeviceAddress As New System.Collections.Specialized.StringDictionary
    Property Tekiyo As New System.Collections.Specialized.StringDictionary
    Property Biko As New System.Collections.Specialized.StringDictionary

    ''' <summary>
    ''' Only the port, name and address lists are cleared here; Tekiyo and Biko keep their contents
    ''' across loads.
    ''' </summary>
    Public Overrides Function GetContext() As Boolean
        Dim hasError As Boolean = False
        AsignedPort.Clear()
        DeviceName.Clear()
        DeviceAddress.Clear()

        Dim lines() As String = Nothing
        Try
            lines = Me.ShareRead

            ' The first line must start with either marker, and the second with "Error"; a missing
            ' marker is logged and flagged but reading continues.
            If lines.Length > 0 AndAlso lines(0).StartsWith("PairingEnd") Then
                PairingEnd = CommonUtility.GetValue(lines(0))
            ElseIf lines.Length > 0 AndAlso lines(0).StartsWith("DeleteEnd") Then
                DeleteEnd = CommonUtility.GetValue(lines(0))
            Else
                hasError = True
                logger.ErrorFormat("Entry PairingEnd/DeleteEnd doesn't exist in file[{0}].", ContextFilename)
            End If

            If lines.Length > 1 AndAlso lines(1).StartsWith("Error") Then
                DecodeErrorLine(lines(1))
            Else
                hasError = True
                logger.ErrorFormat("Entry Error doesn't exist in file[{0}].", ContextFilename)
            End If

            ' Starts at index 3 because index 2 is the blank line SetContext writes after the
            ' error line.
            For i As Integer = 3 To lines.Length - 1
                Dim line As String = lines(i)
                Dim frds() As String = Split(line, ",")
                ' Rows with four or more fields are stored and extra fields ignored; shorter rows
                ' are logged and make the result False while the other rows still load.
                If frds.Length >= 4 Then
                    logger.DebugFormat("device.txt [{0}] Port[{1}] Name[{2}]", frds(0), frds(1), frds(2), frds(3))
                    AsignedPort(frds(0)) = frds(1)
                    DeviceName(frds(0)) = frds(2)
                    DeviceAddress(frds(0)) = frds(3)
                Else
                    hasError = True
                    logger.ErrorFormat("Device List doesn't have 4 fields.[{0}]", line)
                End If
            Next

        Catch ex As FileNotFoundException
            logger.Debug("DeviceCtx.GetContext FileNotFoundException (PASS)")
            'PASS
        Catch ex As Exception
            ErrorCode = BTComRelayAppError.FatalError
            ErrorText = "device.txtの読込みに失敗しました"
            Return False
        End Try

        Return Not hasError
    End Function

    Public Overrides Function SetContext() As Boolean
        Dim sb As New StringBuilder
        If String.IsNullOrEmpty(DeleteEnd) Then
            sb.AppendFormatLine("PairingEnd={0}", PairingEnd)
        Else
            sb.AppendFormatLine("DeleteEnd={0}", DeleteEnd)
        End If
        sb.AppendLine(EncodeErrorLine)
        sb.AppendLine()

        If Me.AsignedPort.Keys.Count > 0 Then
            ' Keys are copied into an array so they can be sorted by NoComparer, giving "9" before
            ' "10" where plain string order would not.
            Dim sortkey(AsignedPort.Keys.Count - 1) As String
            AsignedPort.Keys.CopyTo(sortkey, 0)
            Array.Sort(sortkey, AddressOf NoComparer)

            For Each k As String In sortkey
                ' A key missing from the name or address list writes an empty field, since the
                ' dictionary returns Nothing for it.
                sb.AppendFormatLine("{0},{1},{2},{3}", k, AsignedPort(k), DeviceName(k), DeviceAddress(k))
            Next

            If Not Me.ShareWrite(sb.ToString, False) Then
                logger.ErrorFormat("{0}, {1}", ErrorCode, ErrorText)
                Return False
            End If
        End If

        logger.DebugFormat("----- {0}.txt -----", Me.ClassNamePrefix)
        logger.Debug(sb.ToString)
        logger.Debug("-----")

        Return Me.ShareWrite(sb.ToString, False)
    End Function

    Public Sub AppendDevice(ByVal sDeviceName As String, ByVal sDeviceAddress As String, ByVal sComPort As String)
        Try
            Dim Key As String
            ' Devices are matched by COM port: the same port and address only renames, while the
            ' same port with a new address replaces the address and name under the existing key.
            If Me.AsignedPort.ContainsValue(sComPort) Then
                'COM存在
                Key = AsignedPort.FindFirstKeyByValue(sComPort)
                If Me.DeviceAddress(Key).Equals(sDeviceAddress) Then
                    'UUID一致
                    DeviceName(Key) = sDeviceName
                    Exit Sub
                Else
                    'UUID不一致
                    AsignedPort(Key) = sComPort
                    DeviceAddress(Key) = sDeviceAddress
                    DeviceName(Key) = sDeviceName
                End If
            Else
                'COM存在しない
                Key = AsignedPort.MaxKeyNo
                AsignedPort.Add(Key, sComPort)
                DeviceAddress.Add(Key, sDeviceAddress)
                DeviceName.Add(Key, sDeviceName)
            End If

            logger.Debug("----- debug info -----(S)")
            For Each k In Me.AsignedPort.Keys
                logger.DebugFormat("AsignedPort[{0}]=[{1}]", k, AsignedPort(k))
            Next
            For Each k In Me.DeviceName.Keys
                logger.DebugFormat("DeviceName[{0}]=[{1}]", k, DeviceName(k))
            Next
            For Each k In Me.DeviceAddress.Keys
                logger.DebugFormat("DeviceAddress[{0}]=[{1}]", k, DeviceAddress(k))
            Next
            logger.Debug("----- debug info -----(E)")

        Catch ex As Exception
            logger.Debug(ex.StackTrace)
        End Try
    End Sub

    Public Function GetAsignedPortByMacAddress(ByVal MacAddress As String) As String
        ' Reverse lookup by address; an unknown address, or a key with no assigned port, returns
        ' an empty string.
        Dim Key As String = DeviceAddress.FindFirstKeyByValue(MacAddress)
        If Not String.IsNullOrEmpty(Key) Then
            If AsignedPort.ContainsKey(Key) Then
                Return AsignedPort(Key)
            End If
        End If
        Return String.Empty
    End Function

    Public Sub RemoveDevice(ByVal key As String)
        ' Removing from all three lists keeps their key sets aligned for SetContext.
        AsignedPort.Remove(key)
        DeviceName.Remove(key)
        DeviceAddress.Remove(key)
    End Sub

    ''' <summary>
    ''' Orders Nothing first and non-numeric keys before numeric ones; two non-numeric keys compare
    ''' equal, so their relative order after sorting is not fixed.
    ''' </summary>
    Private Shared Function NoComparer(ByVal x As Object, ByVal y As Object) As Integer
        If x Is Nothing AndAlso y Is Nothing Then
            Return 0
        End If
        If x Is Nothing Then
            Return -1
        End If
        If y Is Nothing Then
            Return 1
        End If

        Dim xIsNumeric As Boolean = IsNumeric(x)
        Dim yIsNumeric As Boolean = IsNumeric(y)
        If Not xIsNumeric AndAlso Not yIsNumeric Then
            Return 0
        End If
        If Not xIsNumeric Then
            Return -1
        End If
        If Not yIsNumeric Then
            Return 1
        End If

        Dim xint As Integer = CType(x, Integer)
        Dim yint As Integer = CType(y, Integer)
        ' Compares numeric keys as integers: "10" against "9" compares 10 with 9 and returns a
        ' positive value.
        Return xint.CompareTo(yint)
    End Function

End Class
