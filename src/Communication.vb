' Runs request/response exchanges with a device over one serial port that is shared process-wide
' through a singleton. SerialPortOpen must succeed before DoSequence is called. DoSequence clears
' the previous state, chooses a sequence type from the command header or from an explicit "0"/"1",
' appends a checksum, writes the frame and then blocks on a shared ManualResetEvent. The
' DataReceived handler builds up ResponseData and ResponseStatus according to that type, and it
' signals the event once the reply is complete or invalid; the error and pin-change events also
' signal it. Close shuts the port and disposes the shared event.
Option Explicit On

Imports System.Text
Imports System.Reflection
Imports System.IO.Ports


Public Class Communication
    ''' <summary>
    ''' Each instance gets a logger named after the declaring type.
    ''' </summary>
    Private logger As log4net.ILog = log4net.LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType)

#Region "States"
    '初期化済みをあらわすためにオブジェクトをひとつ生成し、その参照を返す
    Private Shared _Singleton As Communication
    ''' <summary>
    ''' SerialPortClose sets this to Nothing after disposing it, and the next SerialPortOpen then
    ''' creates a fresh SerialPort.
    ''' </summary>
    Private SerialPort As New SerialPort
    ''' <summary>
    ''' In the shown code this lock guards only the discard, close and dispose block in
    ''' SerialPortClose.
    ''' </summary>
    Private SyncLockObject As New Object
    ''' <summary>
    ''' Cleared at the start of DoSequence and set only by the receive handler when a reply counts
    ''' as complete; DoSequence combines it with ErrorCode to decide the outcome.
    ''' </summary>
    Private ReceiveSequenceCompleteFlag As Boolean = False

    Private _ErrorCode As BTComRelayAppError
    Private _ErrorMessage As String
    Private _RequestData As String
    Private _ResponseStatus As Byte
    Private _ResponseData As String
    Private _PortName As String
    Private _DeviceName As String
    Private _DeviceAddress As String

    '外部アクセスパラメータ
    Public Property ErrorCode As BTComRelayAppError
        Get
            Return _ErrorCode
        End Get
        Set(value As BTComRelayAppError)
            ' Written both by the thread calling DoSequence and by the DataReceived handler
            ' thread.
            Threading.Interlocked.Exchange(_ErrorCode, value)
        End Set
    End Property

    Public Property ErrorMessage As String
        Get
            Return _ErrorMessage
        End Get
        Set(value As String)
            Threading.Interlocked.Exchange(Of String)(_ErrorMessage, value)
        End Set
    End Property

    Public Property RequestData As String
        Get
            Return _RequestData
        End Get
        Set(value As String)
            Threading.Interlocked.Exchange(Of String)(_RequestData, value)
        End Set
    End Property

    'ACK/NAK判定
    Public Property ResponseStatus As Byte
        Get
            Return _ResponseStatus
        End Get
        Set(value As Byte)
            ' Stays 0 until the handler recognises an ACK or NAK, and then holds CommonDefine.ACK
            ' or CommonDefine.NAK.
            Threading.Interlocked.Exchange(_ResponseStatus, value)
        End Set
    End Property

    Public Property ResponseData As String
        Get
            Return _ResponseData
        End Get
        Set(value As String)
            ' The receive handler appends to this with &=, so a reply that arrives in several
            ' chunks is joined here.
            Threading.Interlocked.Exchange(Of String)(_ResponseData, value)
        End Set
    End Property

    Public Property PortName As String
        Get
            Return _PortName
        End Get
        Set(value As String)
            ' Must be set before SerialPortOpen, which rejects a null or empty value with
            ' ComPortEmpty.
            Threading.Interlocked.Exchange(Of String)(_PortName, value)
        End Set
    End Property

    Public Property DeviceName As String
        Get
            Return _DeviceName
        End Get
        Set(value As String)
            _DeviceName = value
        End Set
    End Property

    Public Property DeviceAddress As String
        Get
            Return _DeviceAddress
        End Get
        Set(value As String)
            _DeviceAddress = value
        End Set
    End Property

    '外部アクセスパラメータ
    Public ReadOnly Property IsOpen As Boolean
        Get
            ' Returns False after SerialPortClose, because the port reference is then Nothing.
            Return (Not SerialPort Is Nothing AndAlso SerialPort.IsOpen)
        End Get
    End Property
#End Region

#Region "Singleton コード"

    'コンストラクタは絶対にPrivateにする
    Private Sub New()

    End Sub

    'Singletonのパターン
    'インスタンスを返す
    Public Shared Function GetInstance() As Communication
        ' CompareExchange stores a new instance only if the field is still Nothing, so two racing
        ' callers both get the same stored instance and the extra one is dropped.
        If _Singleton Is Nothing Then
            '排他処理を行う
            Threading.Interlocked.CompareExchange(Of Communication)(_Singleton, New Communication, Nothing)
        End If
        ' Recreates the event after Close has disposed it, so GetInstance must be called again
        ' after Close and before the next DoSequence.
        If ReceiveTimerEvent Is Nothing Then
            Threading.Interlocked.CompareExchange(Of Threading.ManualResetEvent)(ReceiveTimerEvent, New Threading.ManualResetEvent(False), Nothing)
        End If
        Return _Singleton
    End Function

    ''' <summary>
    ''' Closes the port first and then disposes and clears the shared wait event.
    ''' </summary>
    Public Sub Close()
        SerialPortClose()
        If Not ReceiveTimerEvent Is Nothing Then
            ReceiveTimerEvent.Close()
            ReceiveTimerEvent = Nothing
        End If
    End Sub
#End Region

#Region "通信シーケンス"
    ''' <summary>
    ''' Manual-reset event shared by all callers. DoSequence resets it before each write and waits
    ''' on it, and all three port handlers set it.
    ''' </summary>
    Private Shared ReceiveTimerEvent As New Threading.ManualResetEvent(False)
    ''' <summary>
    ''' Remains None until the first DoSequence chooses a type, so any data that arrives before a
    ''' request falls into the handler's error branch.
    ''' </summary>
    Private Shared ComSequenceType As CommunicationSequenceType = CommunicationSequenceType.None
    '-------------------------------------------------------------
    '機能：シリアルポートを開く
    '戻値：True  :成功
    '   :False :失敗
    '備考：
    '-------------------------------------------------------------
    Public Function SerialPortOpen() As Boolean
        ' Replaces a port that an earlier SerialPortClose disposed and set to Nothing.
        If SerialPort Is Nothing Then
            Threading.Interlocked.Exchange(Of SerialPort)(SerialPort, New SerialPort())
        End If
        ' A second open is refused with ComPortAlreadyOpened rather than reopening the port.
        If SerialPort.IsOpen Then
            logger.ErrorFormat("SerialPort is already opened.[{0}] Request[{1}]", SerialPort.PortName, PortName)
            ErrorCode = BTComRelayAppError.ComPortAlreadyOpened
            ErrorMessage = "シリアルポートは既にオープン中です"
            Return False
        End If

        If String.IsNullOrEmpty(PortName) Then
            logger.ErrorFormat("SerialPort Name Empty[{0}]", PortName)
            ErrorCode = BTComRelayAppError.ComPortEmpty
            ErrorMessage = "シリアルポートが決定できません"
            Return False
        End If

        'シリアルポート設定
        SerialPort.PortName = PortName

        'Switch Mgr Setting
        SerialPort.BaudRate = 9600
        ' Fixed 9600 baud 8N1 framing with no handshaking; with ASCII encoding, bytes above 0x7F
        ' come back from ReadExisting as '?'.
        SerialPort.DataBits = 8
        SerialPort.StopBits = StopBits.One
        SerialPort.Parity = Parity.None
        SerialPort.Handshake = Handshake.None
        SerialPort.Encoding = Encoding.ASCII

        'シリアルポートを開く
        Try
            ' Open throws if the port is missing or already in use; any exception becomes
            ' ComPortOpenError and no handlers are attached.
            SerialPort.Open()
        Catch ex As Exception
            logger.Error(ex)
            ErrorCode = BTComRelayAppError.ComPortOpenError
            ErrorMessage = "シリアルポートがオープンできません"
            Return False
        End Try

        'シリアル受信イベント設定
        AddHandler Me.SerialPort.DataReceived, AddressOf SerialPort_ReceiveData
        ' The handlers are attached only after a successful Open, and SerialPortClose detaches all
        ' three.
        AddHandler Me.SerialPort.ErrorReceived, AddressOf SerialPort_ErrorReceived
        AddHandler Me.SerialPort.PinChanged, AddressOf SerialPort_PinChanged

        Return True
    End Function

    '-------------------------------------------------------------
    '機能：シリアルポートを閉じる
    '戻値：True  :成功
    '備考：
    '-------------------------------------------------------------
    Public Function SerialPortClose() As Boolean
        ' Detaches the handlers even when the port is already closed. The method returns True in
        ' every case, including when there is no port.
        If Not SerialPort Is Nothing Then
            logger.DebugFormat("SerialPortClose() IsOpen:{0}", SerialPort.IsOpen)

            'シリアル受信イベント解除
            RemoveHandler Me.SerialPort.DataReceived, AddressOf SerialPort_ReceiveData
            RemoveHandler Me.SerialPort.ErrorReceived, AddressOf SerialPort_ErrorReceived
            RemoveHandler Me.SerialPort.PinChanged, AddressOf SerialPort_PinChanged

            If SerialPort.IsOpen Then
                SyncLock (SyncLockObject)
                    SerialPort.DiscardOutBuffer()
                    SerialPort.DiscardInBuffer()
                    SerialPort.Close()
                    SerialPort.Dispose()
                    ' Clearing the reference makes IsOpen False and forces SerialPortOpen to build
                    ' a new port.
                    SerialPort = Nothing
                End SyncLock
            End If
        End If
        Return True
    End Function

    '-------------------------------------------------------------
    '機能：通信シーケンスを実行する
    '引数：body 送信データ本体
    '戻値：True  :成功
    '   :False :失敗
    '-------------------------------------------------------------
    Public Function DoSequence(ByVal body As String, Optional ByVal RequestCommunicationSequenceType As String = "") As Boolean
        '各種フラグ初期化
        SerialPort.DiscardInBuffer()
        ' Flushes both buffers and resets all result state so nothing left from an earlier
        ' exchange is mixed into this reply; the port object must exist, so SerialPortOpen must
        ' have run.
        SerialPort.DiscardOutBuffer()
        ResponseStatus = 0
        ResponseData = String.Empty
        ErrorCode = BTComRelayAppError.NoError
        ErrorMessage = ""
        Threading.Interlocked.Exchange(ReceiveSequenceCompleteFlag, False)

        ' The checksum is computed over the body alone and then appended after it.
        Dim sCs As String = CommonUtility.CreateCheckSum(body)


        ' With no explicit type, the first three characters decide. "P1R…" selects Type1, where an
        ' ACK is followed by data up to ETX, and "P1W…" selects Type0, a single ACK/NAK reply. A
        ' body shorter than three characters gives an empty header and fails with
        ' UndefinedCommand.
        If String.IsNullOrEmpty(RequestCommunicationSequenceType) Then
            'シーケンスタイプを調べる
            Dim CmdHeaderStr As String = String.Empty
            If Not String.IsNullOrEmpty(body) AndAlso body.Length >= 3 Then
                CmdHeaderStr = body.Substring(0, 3)
            End If
            Select Case CmdHeaderStr
                Case "HR0", "HR1", "P1R", "P2R", "P3R", "P4R", "P5R", "EC0", "EC1", "RR0", "RR1"
                    ComSequenceType = CommunicationSequenceType.Type1
                Case "P1W", "P2W", "P3W", "P4W", "P5W", "EC2"
                    ComSequenceType = CommunicationSequenceType.Type0
                Case Else
                    ErrorCode = BTComRelayAppError.UndefinedCommand
                    ErrorMessage = "要求コマンドのシーケンスタイプが決定できません。(" & CmdHeaderStr & ")"
                    Return False
            End Select
        Else
            ' An explicit "0" or "1" overrides the header lookup; any other value fails before
            ' anything is sent.
            Select Case RequestCommunicationSequenceType
                Case "0"
                    ComSequenceType = CommunicationSequenceType.Type0
                Case "1"
                    ComSequenceType = CommunicationSequenceType.Type1
                Case Else
                    ErrorCode = BTComRelayAppError.UndefinedCommand
                    ErrorMessage = "要求コマンドのシーケンスタイプが決定できません。(" & RequestCommunicationSequenceType & ")"
                    Return False
            End Select
        End If

        '定型応答データの設定
        Dim sBin As Byte() = CommonUtility.CreateRawData(body & sCs)
        ' The exact bytes sent are kept as text in RequestData for logging and for callers.
        RequestData = CommonUtility.SysEncoding.GetString(sBin)
        logger.DebugFormat("Send Start[{0}]", RequestData)

        'シーケンス切り分け
        Try
            logger.DebugFormat("CDH:{0} CTS:{1} DSR:{2}", Me.SerialPort.CDHolding, Me.SerialPort.CtsHolding, Me.SerialPort.DsrHolding)
            ' If DSR is not held, the port is closed and reopened; the same SerialPort object is
            ' reused, so its handlers stay attached.
            If Not Me.SerialPort.DsrHolding Then
                logger.Debug("SerialPort Close()")
                Me.SerialPort.Close()
                Me.SerialPort.Open()
                logger.Debug("SerialPort Open()")
            End If
            ' A write that exceeds this timeout throws and is reported as ComPortSendError.
            Me.SerialPort.WriteTimeout = CommonDefine.SerialPortWriteTimeout
            ' Reset before the request is written, so a reply that comes at once is not lost.
            ReceiveTimerEvent.Reset()
            Me.SerialPort.Write(sBin, 0, sBin.Length)
        Catch ex As Exception
            ErrorCode = BTComRelayAppError.ComPortSendError
            ErrorMessage = "要求コマンド送信中にエラーが発生しました。"
            Return False
        End Try

        '送信完了ログ
        logger.Debug("Send Complete")

        'データ要求の応答待ち
        ' Waits at most the read timeout. The result comes from the completion flag and ErrorCode,
        ' not from whether the wait timed out.
        ReceiveTimerEvent.WaitOne(CommonDefine.SerialPortReadTimeout)

        'データ受信後処理
        Me.SerialPort.ReadExisting()

        'ログ出力
        logger.DebugFormat("Serial Received ({0})[{1}]", ResponseStatus, ResponseData)

        ' A reply that did not complete and set no error becomes FatalError. For example, after a
        ' timeout with no data the flag is False and ErrorCode is NoError, so the result is
        ' FatalError. A Type1 NAK sets the flag without an error, so the method returns True and
        ' callers must check ResponseStatus.
        If Not ReceiveSequenceCompleteFlag AndAlso ErrorCode = BTComRelayAppError.NoError Then
            'エラーコードを設定していない原因で通信が正常に完了していない場合
            ErrorCode = BTComRelayAppError.FatalError
            ErrorMessage = "シリアル通信中にエラーが発生しました"
        End If
        '正常終了
        Return (ErrorCode = BTComRelayAppError.NoError)
    End Function

    '-------------------------------------------------------------
    '機能：シリアルデータ受信イベント ReceiveData
    '引数：sender 引数
    '   ：e イベント引数
    '戻値：
    '備考：イベントハンドラ
    '-------------------------------------------------------------
    Private Sub SerialPort_ReceiveData(ByVal sender As Object, ByVal e As SerialDataReceivedEventArgs)
        ' Runs on a thread-pool thread, and each call reads only what has arrived so far, so one
        ' reply can span several calls.
        logger.Debug("ReceiveData")

        Dim sValue As String = Me.SerialPort.ReadExisting
        ' Converts the text back to bytes for the ACK, NAK and ETX tests.
        Dim bValue As Byte() = CommonUtility.SysEncoding.GetBytes(sValue)

        'データのスキャニング
        If ComSequenceType = CommunicationSequenceType.Type0 Then
            'ACK/NAK受信
            If (CommonUtility.IsAck(bValue)) Then
                ' In Type0 the first chunk completes the exchange whatever it holds; if it is
                ' neither ACK nor NAK, ResponseStatus stays 0.
                ResponseStatus = CommonDefine.ACK
            ElseIf (CommonUtility.IsNak(bValue)) Then
                ResponseStatus = CommonDefine.NAK
            End If

            '受信したデータ本体を保存
            ResponseData &= sValue

            '受信完了フラグ
            Threading.Interlocked.Exchange(ReceiveSequenceCompleteFlag, True)
            ReceiveTimerEvent.Set()
        ElseIf ComSequenceType = CommunicationSequenceType.Type1 Then
            'ACK/NAK受信
            '-ACK-
            '正常受信か判断
            If (CommonUtility.IsAck(bValue)) Then
                ' In Type1 an ACK chunk starts the body; if the same chunk also holds ETX, the
                ' check below completes the exchange at once.
                ResponseStatus = CommonDefine.ACK
                '受信したデータ本体を保存
                ResponseData &= sValue
            Else
                '-NAK-
                If (CommonUtility.IsNak(bValue)) Then
                    ' A NAK ends a Type1 exchange at once, without waiting for ETX.
                    ResponseStatus = CommonDefine.NAK
                    '受信したデータ本体を保存
                    ResponseData &= sValue
                    '受信完了フラグ
                    Threading.Interlocked.Exchange(ReceiveSequenceCompleteFlag, True)
                    ReceiveTimerEvent.Set()
                    Return
                Else
                    ' Later chunks are accepted only after an ACK has been seen; data that arrives
                    ' first is kept but marked SerialSequenceError.
                    If ResponseStatus = CommonDefine.ACK Then
                        '本体受信
                        ResponseData &= sValue
                    Else
                        ResponseData &= sValue
                        '-その他-
                        logger.ErrorFormat("Receiving illegal data[{0}]", sValue)
                        ErrorCode = BTComRelayAppError.SerialSequenceError
                        ErrorMessage = "通信シーケンス異常データ発生(ACK前データ受信)"
                        ReceiveTimerEvent.Set()
                        Return
                    End If
                End If
            End If

            'ETX受信完了
            If CommonUtility.HasEtx(bValue) Then
                '受信完了フラグ
                Threading.Interlocked.Exchange(ReceiveSequenceCompleteFlag, True)
                ' ETX in any chunk accepted after the ACK completes the reply. Without ETX the
                ' wait runs until the timeout, and DoSequence then reports FatalError.
                ReceiveTimerEvent.Set()
                Return
            End If
        Else
            ' Reached while ComSequenceType is still None, meaning data arrived before any request
            ' was sent.
            ErrorCode = BTComRelayAppError.SerialSequenceError
            ErrorMessage = "通信シーケンス異常(要求前に応答を受信)"
            ReceiveTimerEvent.Set()
        End If
    End Sub

    ''' <summary>
    ''' Ends the wait early without setting an error or the completion flag, so DoSequence reports
    ''' FatalError unless the reply had already completed.
    ''' </summary>
    Private Sub SerialPort_ErrorReceived(ByVal sender As Object, ByVal e As System.IO.Ports.SerialErrorReceivedEventArgs)
        logger.Debug("SerialPort ErrorReceived()")
        ReceiveTimerEvent.Set()
    End Sub

    ''' <summary>
    ''' Also ends the wait early, so a DSR or CTS change during an exchange cuts it short with the
    ''' same outcome as ErrorReceived.
    ''' </summary>
    Private Sub SerialPort_PinChanged(ByVal sender As Object, ByVal e As System.IO.Ports.SerialPinChangedEventArgs)
        logger.DebugFormat("SerialPort PinChanged {0} CD:{1} CTS:{2} DSR:{3}", e.EventType, Me.SerialPort.CDHolding, Me.SerialPort.CtsHolding, Me.SerialPort.DsrHolding)
        ReceiveTimerEvent.Set()
    End Sub
#End Region

End Class
