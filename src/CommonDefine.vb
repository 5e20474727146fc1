' Provides a file-backed context base class and shared helpers for a serial relay that frames text
' messages between STX and ETX control bytes. Each BaseContext subclass maps to one text file
' under CommonDefine.ApplicationDataPath, named from its type name; ShareWrite writes it with CRLF
' line ends and ShareRead splits it back into lines. Error state travels as an "Error=code,text"
' line, built by EncodeErrorLine and parsed by DecodeErrorLine through CommonUtility.GetValue. A
' FileSystemWatcher can report when the file is created or changed. CommonUtility holds the
' Shift_JIS encoding used for files and wire bytes, and also handles framing, checksums, readable
' dumps, COM port lookup through WMI, and date parsing.
Imports System.IO
Imports System.Threading
Imports log4net
Imports log4net.Config
''' <summary>
''' Base for contexts that keep their state in a shared text file; subclasses implement GetContext
''' and SetContext on top of ShareRead and ShareWrite.
''' </summary>
Public MustInherit Class BaseContext
    Private logger As ILog = LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)

    Public Property ErrorCode As BTComRelayAppError
    Public Property ErrorText As String
    Public ReadOnly Property ContextFilename As String
    Public ReadOnly Property ClassNamePrefix As String
    ''' <summary>
    ''' Holds the full text of the last successful ShareReadRaw, before any line splitting.
    ''' </summary>
    Protected _LastLoadPlainText As String
    Public ReadOnly Property LastLoadPlainText As String
        Get
            Return _LastLoadPlainText
        End Get
    End Property
    Public ReadOnly Property FSWatcher As FileSystemWatcher

    Public Sub New()
        SetContextFilename()
    End Sub
    ''' <summary>
    ''' The name comes from the runtime type, so for a subclass named "SerialContext" the prefix is
    ''' "Serial" and the file is "serial.txt" under the application data path; every "Context" in
    ''' the name is removed.
    ''' </summary>
    Protected Sub SetContextFilename()
        _ClassNamePrefix = Replace(Me.GetType().Name, "Context", "")
        _ContextFilename = Path.Combine(CommonDefine.ApplicationDataPath, LCase(ClassNamePrefix) & ".txt")
        logger.DebugFormat("SetContextFilename [{0}]", _ContextFilename)
    End Sub
    ''' <summary>
    ''' For code 3 and text "busy" this gives "Error=3,busy", which DecodeErrorLine parses back.
    ''' </summary>
    Public Function EncodeErrorLine() As String
        Return String.Format("Error={0},{1}", CInt(ErrorCode), ErrorText)
    End Function
    ''' <summary>
    ''' Copies the same code and text to every extra context passed, so related contexts report one
    ''' error together.
    ''' </summary>
    Public Sub SetError(ErrCode As BTComRelayAppError, ErrText As String, ParamArray otherContexts() As BaseContext)
        ErrorCode = ErrCode
        ErrorText = ErrText
        For Each other In otherContexts
            other.ErrorCode = ErrCode
            other.ErrorText = ErrText
        Next
    End Sub
    Public Sub SetNoError(ParamArray otherContexts() As BaseContext)
        SetError(BTComRelayAppError.NoError, String.Empty, otherContexts)
    End Sub
    ''' <summary>
    ''' Resets to NoError first, so a line that is not an error line clears any earlier error.
    ''' "Error=3,Port busy" gives code 3 and text "Port busy". With no comma, both stay reset. A
    ''' non-numeric code sets the text but leaves NoError.
    ''' </summary>
    Public Sub DecodeErrorLine(line As String)
        Me.ErrorCode = BTComRelayAppError.NoError
        Me.ErrorText = String.Empty

        '********* Error Line ***********
        ' Error={Error Code},[Error Text]
        '********************************

        If Not String.IsNullOrEmpty(line) AndAlso line.StartsWith("Error=") Then
            ' GetValue trims the value, so leading and trailing spaces of the error text are lost.
            Dim token As String = CommonUtility.GetValue(line)
            Dim idx = token.IndexOf(",")
            If idx >= 0 Then
                Dim strErrCode = token.Substring(0, idx)
                If IsNumeric(strErrCode) Then Me.ErrorCode = CInt(strErrCode)
                Me.ErrorText = token.Substring(idx + 1)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Exceptions from opening or reading, such as a missing file, are not caught and reach the
    ''' caller. FileShare.ReadWrite lets the read go ahead while ShareWrite holds the file open for
    ''' writing.
    ''' </summary>
    Public Function ShareReadRaw() As String
        Dim fs As FileStream = Nothing
        Dim sr As StreamReader = Nothing
        Dim line As String = String.Empty
        Try
            fs = New FileStream(_ContextFilename, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            sr = New StreamReader(fs, CommonUtility.SysEncoding)
            line = sr.ReadToEnd()
            _LastLoadPlainText = line
        Finally
            If sr IsNot Nothing Then sr.Close()
            If fs IsNot Nothing Then fs.Close()
        End Try
        Return line
    End Function
    Protected Function ShareRead() As String()
        Dim line = ShareReadRaw()
        ' Only one trailing CRLF is removed, so Split gives no empty last element: "a" CRLF "b"
        ' CRLF becomes {"a","b"}. Blank lines inside the text stay as empty elements.
        If line.Length >= 2 AndAlso line.LastIndexOf(vbCrLf) = line.Length - 2 Then
            line = line.Substring(0, line.Length - 2)
        End If
        Return Split(line, vbCrLf)
    End Function
    ''' <summary>
    ''' The lock belongs to this instance, so it only orders writes made through the same context
    ''' object.
    ''' </summary>
    Dim rwLock As New ReaderWriterLock()
    Public Function ShareWrite(content As String, Optional AppendMode As Boolean = False) As Boolean
        Dim fs As FileStream = Nothing
        Dim sw As StreamWriter = Nothing
        Try
            ' Waits up to 5000 ms. On timeout the exception goes to the Catch, nothing is
            ' written and False is returned.
            rwLock.AcquireWriterLock(5000)
            If AppendMode Then
                fs = New FileStream(_ContextFilename, FileMode.Append, FileAccess.Write, FileShare.Read)
            Else
                ' FileMode.Create truncates an existing file, so the content replaces everything.
                ' FileShare.Read still lets other readers open the file during the write.
                fs = New FileStream(_ContextFilename, FileMode.Create, FileAccess.ReadWrite, FileShare.Read)
            End If
            sw = New StreamWriter(fs, CommonUtility.SysEncoding)
            ' The files are CRLF, as ShareRead splits them, whatever Environment.NewLine is.
            sw.Write(Replace(Replace(content, vbCrLf, vbLf), vbLf, vbCrLf))
        Catch ex As Exception
            logger.Error(ex)
            Return False
        Finally
            ' The lock is released before the writer is closed, so it no longer covers the final
            ' flush of buffered text to the file.
            If rwLock.IsWriterLockHeld Then rwLock.ReleaseWriterLock()
            If sw IsNot Nothing Then
                sw.Close()
                sw = Nothing
            End If
            If fs IsNot Nothing Then
                fs.Close()
                fs = Nothing
            End If
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Subclasses that override this should call the base to reset the error state as well.
    ''' </summary>
    Public Overridable Sub Clear()
        Me.ErrorCode = BTComRelayAppError.NoError
        Me.ErrorText = String.Empty

    End Sub
    ''' <summary>
    ''' Kept so ClearFileWatcher can detach the same delegate that InitFileWatcher attached.
    ''' </summary>
    Dim _FSWatcherHookEventHandler As System.IO.FileSystemEventHandler
    ''' <summary>
    ''' Replaces any earlier watcher and watches only this context's file for write-time and
    ''' creation-time changes. Events are marshalled through the parent's synchronizing object.
    ''' EnableRaisingEvents is left at its default of False, so nothing is raised until a caller
    ''' turns it on. Any failure is logged and returns False.
    ''' </summary>
    Public Function InitFileWatcher(parent As Object, hookDelegate As FileSystemEventHandler) As Boolean
        Try
            ClearFileWatcher()
            _FSWatcher = New System.IO.FileSystemWatcher()
            _FSWatcher.Path = System.IO.Path.GetDirectoryName(_ContextFilename)
            _FSWatcher.Filter = System.IO.Path.GetFileName(_ContextFilename)
            _FSWatcher.NotifyFilter = IO.NotifyFilters.LastWrite Or IO.NotifyFilters.CreationTime
            _FSWatcher.SynchronizingObject = parent
            AddHandler _FSWatcher.Created, hookDelegate
            AddHandler _FSWatcher.Changed, hookDelegate
            _FSWatcherHookEventHandler = hookDelegate
        Catch ex As Exception
            logger.Error(ex)
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Turns events off before detaching handlers and disposing, so no further callback reaches the
    ''' old handler.
    ''' </summary>
    Public Sub ClearFileWatcher()
        If _FSWatcher IsNot Nothing Then
            _FSWatcher.EnableRaisingEvents = False
            If _FSWatcherHookEventHandler IsNot Nothing Then
                RemoveHandler _FSWatcher.Created, _FSWatcherHookEventHandler
                RemoveHandler _FSWatcher.Changed, _FSWatcherHookEventHandler
                _FSWatcherHookEventHandler = Nothing
            End If
            _FSWatcher.Dispose()
            _FSWatcher = Nothing
        End If
    End Sub
    Public MustOverride Function GetContext() As Boolean
    Public MustOverride Function SetContext() As Boolean

End Class

Public NotInheritable Class CommonUtility
    Private Shared logger As ILog = LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)

    Public Shared AppVersion As System.Version = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Shift_JIS is the encoding for context files, framed wire data, checksums and dumps, so byte
    ''' counts depend on it.
    ''' </summary>
    Public Shared SysEncoding As System.Text.Encoding = System.Text.Encoding.GetEncoding("shift_jis")
    Public Shared XmlEncoding As System.Text.Encoding = System.Text.Encoding.GetEncoding("utf-8")
    Public Shared CsvEncoding As System.Text.Encoding = System.Text.Encoding.GetEncoding("shift_jis")

    Public Shared Function GetEntryName(line As String) As String
        Return GetElement(line, True)
    End Function
    Public Shared Function GetValue(line As String) As String
        Return GetElement(line, False)
    End Function
    ''' <summary>
    ''' The split is at the first "=". A line starting with "=" or with no "=" gives an empty
    ''' string. The name side is upper-cased and both sides are trimmed, so "error = 3,x" gives name
    ''' "ERROR" and value "3,x".
    ''' </summary>
    Private Shared Function GetElement(line As String, EntryNameSide As Boolean) As String
        Dim entry As String = String.Empty
        If Not String.IsNullOrEmpty(line) Then
            Dim idx = line.IndexOf("=")
            If idx > 0 Then
                If EntryNameSide Then
                    entry = Trim(UCase(line.Substring(0, idx)))
                Else
                    entry = Trim(line.Substring(idx + 1))
                End If
            End If
        End If
        Return entry
    End Function

    Public Shared Function CombinePath(path1 As String, path2 As String) As String
        Return Path.Combine(path1, path2)
    End Function
    ''' <summary>
    ''' Returns the fallback when the value is Nothing or DBNull, as read from a database field.
    ''' </summary>
    Public Shared Function Nz(ByRef valueForEval As Object, ByRef valueWhenNull As Object) As Object
        If IsNothing(valueForEval) Then
            Return valueWhenNull
        End If
        If IsDBNull(valueForEval) Then
            Return valueWhenNull
        End If
        Return valueForEval
    End Function
    ''' <summary>
    ''' Adds the bytes modulo 256 and formats the sum as two hex digits. For example, 0x80 + 0x90 =
    ''' 0x110, which is masked to 0x10 and gives "10". Empty data gives "00".
    ''' </summary>
    Public Shared Function CreateCheckSum(data As Byte()) As String
        Dim x As UInt32 = 0
        For i = 0 To data.Length - 1
            x += data(i)
            x = x And 255
        Next
        Return String.Format("{0:X2}", x)
    End Function
    Public Shared Function CreateCheckSum(sdata As String) As String
        Return CreateCheckSum(CommonUtility.SysEncoding.GetBytes(sdata))
    End Function
    ''' <summary>
    ''' Only the first byte is checked, so an ACK followed by other bytes still counts. Null or
    ''' empty data gives False.
    ''' </summary>
    Public Shared Function IsAck(data As Byte()) As Boolean
        If data Is Nothing OrElse data.Length <= 0 Then Return False
        Return data(0) = CommonDefine.ACK
    End Function
    Public Shared Function IsNak(data As Byte()) As Boolean
        If data Is Nothing OrElse data.Length <= 0 Then Return False
        Return data(0) = CommonDefine.NAK
    End Function
    Public Shared Function HasEtx(data As Byte()) As Boolean
        If data Is Nothing OrElse data.Length <= 0 Then Return False
        ' Checks only the last byte, to tell whether a received frame is complete.
        Return data.Last() = CommonDefine.ETX
    End Function
    <Obsolete>
    Public Shared Function IsData(data As Byte()) As Boolean
        If data Is Nothing OrElse data.Length < 2 Then Return False
        Return data(0) = CommonDefine.STX AndAlso data.Last = CommonDefine.ETX
    End Function
    ''' <summary>
    ''' Removes the first and last byte without checking what they are, and decodes the rest as
    ''' Shift_JIS. It expects at least two bytes.
    ''' </summary>
    Public Shared Function DropCtrlCode(data As Byte()) As String
        Return CommonUtility.SysEncoding.GetString(data, 1, data.Length - 2)
    End Function
    ''' <summary>
    ''' The buffer is the body's byte length plus two. For example, "AB" gives STX, 0x41, 0x42, ETX.
    ''' The length is counted in Shift_JIS bytes, not characters.
    ''' </summary>
    Public Shared Function CreateRawData(body As String) As Byte()
        Dim bodyLen As Integer = CommonUtility.SysEncoding.GetByteCount(body)
        Dim bodyBuff As Byte() = CommonUtility.SysEncoding.GetBytes(body)
        Dim buff As Byte() = New Byte(0 To 1 + bodyLen + 1 - 1) {}
        buff(0) = CommonDefine.STX
        For i = 0 To bodyLen - 1
            buff(i + 1) = bodyBuff(i)
        Next
        buff(bodyLen + 1) = CommonDefine.ETX
        Return buff
    End Function

    ''' <summary>
    ''' Builds a readable dump. Printable ASCII is shown as is, the four framing codes by name, and
    ''' any other byte as two hex digits in brackets. A space is added wherever the current or
    ''' previous token is a code, so "A", STX, "B" becomes "A [STX] B" while "AB" stays "AB".
    ''' Multi-byte Shift_JIS characters show as hex per byte.
    ''' </summary>
    Public Shared Function CreateDataText(data As String) As String
        If String.IsNullOrEmpty(data) Then Return String.Empty
        Dim dataText As String = String.Empty

        Dim buff = CommonUtility.SysEncoding.GetBytes(data)
        Dim buffLen = buff.Length
        Dim showText As String = String.Empty
        Dim showAsCode As Boolean = False
        Dim lastShowAsCode As Boolean = False
        Dim firstByte As Boolean = True
        For i = 0 To buffLen - 1
            Dim b As Byte = buff(i)
            If b = CommonDefine.ACK Then
                showText = "[ACK]"
                showAsCode = True
            ElseIf b = CommonDefine.NAK Then
                showText = "[NAK]"
                showAsCode = True
            ElseIf b = CommonDefine.STX Then
                showText = "[STX]"
                showAsCode = True
            ElseIf b = CommonDefine.ETX Then
                showText = "[ETX]"
                showAsCode = True
            ElseIf b < &H20 OrElse b > &H7E Then
                showText = String.Format("[{0:X2}]", buff(i))
                showAsCode = True
            Else
                showText = Chr(buff(i))
                showAsCode = False
            End If

            dataText &= IIf(firstByte = False And (showAsCode Or lastShowAsCode), " ", "") & showText

            lastShowAsCode = showAsCode
            firstByte = False
        Next

        Return dataText
    End Function

    ''' <summary>
    ''' Looks for the first port whose PNPDeviceID, split on "&amp;", has a last segment starting
    ''' with DeviceAddress. It then takes the text after the last "(" in the port's Name, so "...
    ''' (COM5)" gives "COM5". Returns an empty string if no port matches or if WMI fails; failures
    ''' are only logged at debug level.
    ''' </summary>
    Public Shared Function FindComPort(DeviceAddress As String) As String
        Dim resultComPort As String = String.Empty
        Try
            '接続されているポートのDeviceIDとポート名を得るためにWMIを使う
            Dim query As String = "SELECT * FROM Win32_PNPEntity WHERE " & _
                "ClassGuid='{4D36E978-E325-11CE-BFC1-08002BE10318}' " & _
                "AND Name LIKE '%(COM%)'"
            Using searcher As New System.Management.ManagementObjectSearcher(query), items = searcher.Get()
                For Each item As System.Management.ManagementObject In items
                    logger.DebugFormat("DeviceID:{0} {1}", item.GetPropertyValue("DeviceID"), item.GetPropertyValue("PNPDeviceID"))

                    Dim value = Split(item.GetPropertyValue("PNPDeviceID"), "&")
                    logger.DebugFormat("array count:{0} [{1}]", IIf(IsNothing(value) = False, value.Length, 0), IIf(IsNothing(value) = False, value.Last(), String.Empty))
                    If IsNothing(value) = False AndAlso value.Length > 0 Then
                        If value.Last().StartsWith(DeviceAddress.ToString()) Then
                            Dim PortName As String = CStr(item.GetPropertyValue("Name"))
                            logger.DebugFormat("Sampling PortName[{0}]", PortName)
                            Dim items2 = Split(PortName, "(")
                            If items2.Last().StartsWith("COM") Then
                                resultComPort = Replace(items2.Last(), ")", "")
                                Exit For
                            End If
                        End If
                    End If
                Next
            End Using
        Catch ex As Exception
            logger.Debug(ex)
        End Try
        Return resultComPort
    End Function
    ''' <summary>
    ''' Needs exactly 12 characters in the form yyMMddHHmmss, so "240131235959" parses. Anything
    ''' else returns Nothing, which for DateTime is its default value, not a null.
    ''' </summary>
    Public Shared Function ParseDateTime(datestring As String) As DateTime
        If String.IsNullOrEmpty(datestring) OrElse datestring.Length <> 12 Then Return Nothing
        Dim wDate As DateTime
        If DateTime.TryParseExact(datestring, "yyMMddHHmmss", Nothing, System.Globalization.DateTimeStyles.None, wDate) Then
            Return wDate
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Checks the current Windows token for the built-in Administrators role. Under UAC without
    ''' elevation, this usually gives False even for an administrator account.
    ''' </summary>
    Public Shared Function IsAdmin() As Boolean
        Dim identity As System.Security.Principal.WindowsIdentity = System.Security.Principal.WindowsIdentity.GetCurrent
        Dim principal As System.Security.Principal.WindowsPrincipal = New System.Security.Principal.WindowsPrincipal(identity)
        Return principal.IsInRole(System.Security.Principal.WindowsBuiltInRole.Administrator)
    End Function

End Class
