' Runs queued control commands one at a time on a worker loop, sending each to a handler chosen by
' the changed command and the current communication status. AppendTask snapshots the control and
' system contexts into a TaskArgument and queues it. TaskInvoker drains the queue and hands each
' item to EventProcessor, which looks up a delegate in FunctionMatrix, runs it and reports
' started, completed or abended events through the caller's form. Most handlers move the shared
' Status field through its stages with Interlocked.Exchange, so each command's lookup depends on
' where the previous one left it. InitTaskController moves Status from the Stopped value set at
' construction to Idle.
Imports System.Threading
Imports log4net


Public Class TaskController
    ''' <summary>
    ''' A single log4net logger keyed by the declaring type; every trace, error and timing line in
    ''' this class goes through it.
    ''' </summary>
    Private logger As ILog = LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)

    Public Property ControlCtx As CtrlContext
    Private Property SystemCtx As SystemContext
    ''' <summary>
    ''' EFunc_SearchDevice writes the numbered search results here. Pairing does not read this
    ''' instance; it loads a fresh SearchContext with GetContext.
    ''' </summary>
    Public Property SearchCtx As SearchContext
    ''' <summary>
    ''' EFunc_HRComm fills this list. The first entry is the formatted HR0 response and each later
    ''' entry is a trimmed HR1 response. It is cleared at the start of every HR run, so it holds
    ''' only the latest run.
    ''' </summary>
    Public Property HRResult As List(Of String)
    ''' <summary>
    ''' Set True only when the HR0 reply carries a numeric record count of zero. That run still
    ''' returns False, so the abended event fires, and a handler can read this flag to tell an empty
    ''' device from a failure.
    ''' </summary>
    Public HR_NoData As Boolean
    ''' <summary>
    ''' Filled by EFunc_RRComm the same way HRResult is filled by the HR run: the formatted RR0
    ''' reply first, then the trimmed RR1 records, cleared at the start of each RR run.
    ''' </summary>
    Public Property RRResult As List(Of String)
    ''' <summary>
    ''' Set True only when the RR0 reply holds a numeric count of zero; that run also returns False.
    ''' </summary>
    Public RR_NoData As Boolean
    ''' <summary>
    ''' AppendTask (producer) and TaskInvoker (consumer) share this queue. Both Enqueue and Dequeue
    ''' happen under SyncLock on the queue itself; EventProcessor reads Count only for reporting.
    ''' </summary>
    Private TaskQueue As Queue(Of TaskArgument)

    ''' <summary>
    ''' Common shape of every command handler. True means the command was handled, even when an
    ''' error was recorded in a context. False makes EventProcessor raise the abended event instead
    ''' of the completed one.
    ''' </summary>
    Private Delegate Function ControlFunctionDelegate(ByRef cc As CtrlContext, ByRef SystemCtx As SystemContext, ByRef state As TaskArgument) As Boolean
    Private ERR As ControlFunctionDelegate
    Private NOP As ControlFunctionDelegate
    Private A00 As ControlFunctionDelegate
    Private B00 As ControlFunctionDelegate
    Private C00 As ControlFunctionDelegate
    Private D00 As ControlFunctionDelegate
    Private E00 As ControlFunctionDelegate
    Private F00 As ControlFunctionDelegate
    Private G00 As ControlFunctionDelegate
    Private H00 As ControlFunctionDelegate
    ''' <summary>
    ''' Dispatch table indexed as (command, status). The row is the numeric value of the
    ''' ControlCommand returned by GetChangedCommand, and the column is the numeric value of Status.
    ''' </summary>
    Private FunctionMatrix As ControlFunctionDelegate(,)

    ''' <summary>
    ''' Current stage of the Bluetooth and serial session. Handlers update it with
    ''' Interlocked.Exchange and EventProcessor reads it for dispatch and logging, so the next
    ''' command sees the state the last handler left.
    ''' </summary>
    Private Status As CommunicationStatus

    Public Sub New()
        ControlCtx = New CtrlContext()
        SystemCtx = New SystemContext()
        SearchCtx = New SearchContext()
        HRResult = New List(Of String)
        RRResult = New List(Of String)
        TaskQueue = New Queue(Of TaskArgument)

        ERR = AddressOf EFunc_ERR
        NOP = AddressOf EFunc_NOP
        A00 = AddressOf EFunc_SearchDevice
        B00 = AddressOf EFunc_PairingDevice
        C00 = AddressOf EFunc_Connect
        D00 = AddressOf EFunc_Disconnect
        E00 = AddressOf EFunc_Transmit
        F00 = AddressOf EFunc_DeleteDevice
        G00 = AddressOf EFunc_HRComm
        H00 = AddressOf EFunc_RRComm

        ' Nine rows by eight columns. Row 0 is all ERR. Rows 1 to 4 and rows 7 and 8 act only in
        ' column 1. Row 5 runs NOP in columns 1 and 6 and EFunc_Disconnect in columns 4, 5 and 7.
        ' Rows 6 to 8 run EFunc_Transmit in column 5. For example, command 4 with status 1 runs
        ' EFunc_Connect, while command 4 with status 5 runs EFunc_ERR. A new command or status
        ' value needs its own row or column here, or the lookup throws.
        FunctionMatrix = New ControlFunctionDelegate(,) {
            {ERR, ERR, ERR, ERR, ERR, ERR, ERR, ERR}, _
            {ERR, A00, ERR, ERR, ERR, ERR, ERR, ERR}, _
            {ERR, B00, ERR, ERR, ERR, ERR, ERR, ERR}, _
            {ERR, F00, ERR, ERR, ERR, ERR, ERR, ERR}, _
            {ERR, C00, ERR, ERR, ERR, ERR, ERR, ERR}, _
            {ERR, NOP, ERR, ERR, D00, D00, NOP, D00}, _
            {ERR, ERR, ERR, ERR, ERR, E00, ERR, ERR}, _
            {ERR, G00, ERR, ERR, ERR, E00, ERR, ERR}, _
            {ERR, H00, ERR, ERR, ERR, E00, ERR, ERR}
            }

        ' Initial state. Lookups use the Stopped column until InitTaskController switches Status
        ' to Idle.
        Status = CommunicationStatus.Stopped

    End Sub

    ''' <summary>
    ''' Resets the control context and records its property list, then opens the state machine by
    ''' setting Status to Idle.
    ''' </summary>
    Public Sub InitTaskController()
        ControlCtx.Clear()
        ControlCtx.BackupPropatyList()
        Interlocked.Exchange(Status, CommunicationStatus.Idle)
    End Sub

    ''' <summary>
    ''' Producer side, which queues one command together with the form and its event handlers.
    ''' ProgressEvent is optional because only the HR and RR handlers report progress.
    ''' </summary>
    Public Sub AppendTask(ByVal TargetForm As PForm, ByVal CompleteEvent As TaskCompletedEventDelegate, ByVal StartEvent As TaskStartedEventDelegate, ByVal AbendEvent As TaskAbendedEventDelegate, Optional ByVal ProgressEvent As TaskProgressEventDelegate = Nothing)
        logger.Debug("AppendTask() start")
        ' The task carries Clone() results of both contexts taken at this moment, so
        ' EventProcessor works on that snapshot and not on ControlCtx as it may look later.
        Dim e As New TaskArgument(ControlCtx.Clone(), SystemCtx.Clone())
        e.TargetForm = TargetForm
        e.TaskCompletedEventHandler = CompleteEvent
        e.TaskStartedEventHandler = StartEvent
        e.TaskAbendedEventHandler = AbendEvent
        e.TaskProgressEventHandler = ProgressEvent

        ' The lock is held only for the Enqueue, so a long-running task in TaskInvoker never
        ' blocks callers here.
        SyncLock TaskQueue
            TaskQueue.Enqueue(e)
        End SyncLock
        ' Runs after the task is queued, so the snapshot above is taken before this backup. The
        ' next AppendTask starts from the list recorded here.
        ControlCtx.BackupPropatyList()
    End Sub

    ''' <summary>
    ''' Consumer loop with no exit condition. It blocks its caller forever and is meant to run on
    ''' its own thread. Tasks run strictly one after another in queue order, and the lock covers
    ''' only the Dequeue, not the running task.
    ''' </summary>
    Public Sub TaskInvoker()
        logger.Debug("TaskInvoker() start")
        Do
            Dim state As TaskArgument = Nothing
            SyncLock TaskQueue
                If TaskQueue.Count > 0 Then
                    state = TaskQueue.Dequeue()
                End If
            End SyncLock

            If state IsNot Nothing Then
                EventProcessor(state)
                ' Drops every reference the finished task holds, including the form and the
                ' handler delegates, so the loop does not keep them alive while it waits for the
                ' next task.
                state.SystemCtx = Nothing
                state.CtrlCtx = Nothing
                state.TargetForm = Nothing
                state.TaskStartedEventHandler = Nothing
                state.TaskCompletedEventHandler = Nothing
                state.TaskAbendedEventHandler = Nothing
                state.TaskProgressEventHandler = Nothing
                state = Nothing
            Else
                ' When the queue is empty, the loop polls again after the configured pause instead
                ' of spinning.
                Threading.Thread.Sleep(CommonDefine.WaitTimeTaskQueueLoop)
            End If

        Loop
    End Sub

    ''' <summary>
    ''' Runs one queued task. It picks the handler from FunctionMatrix using the task's changed
    ''' command and the live Status, fills the system context, raises the started event, runs the
    ''' handler, then raises the abended or completed event. The handler and the events get the
    ''' task's own CtrlCtx and SystemCtx, not the controller's properties.
    ''' </summary>
    Private Sub EventProcessor(ByVal state As TaskArgument)
        logger.Debug("EventProcessor start")
        Dim CtrlCtx = state.CtrlCtx
        Dim SystemCtx = state.SystemCtx

        ' Marks the start time that GetExecLap measures from in the timing line of the Finally
        ' block.
        SystemCtx.SetExecTime()
        Try
            logger.Info("CtrlFileOnChanged [File Modified Detected]")
            logger.Debug("----- ctrl.txt(CtrlFileOnChanged() Start) -----")
            logger.Debug(CtrlCtx.LastLoadPlainText)
            logger.Debug("-----")

            Dim commandNo As ControlCommand = CtrlCtx.GetChangedCommand
            ' Both enum values serve as array indexes. A value outside the 9 by 8 table throws
            ' before any event is raised and leaves through the Finally below.
            Dim func As ControlFunctionDelegate = FunctionMatrix(commandNo, Status)

            SystemCtx.Command = commandNo
            ' The command value doubles as the key of the control property whose value is recorded
            ' as the counter.
            SystemCtx.Counter = CtrlCtx.GetProperty(commandNo)
            SystemCtx.QueueCount = TaskQueue.Count
            ' Writes the system context before the handler runs, with False as the argument. The
            ' Finally writes it again with SetContext once the outcome and error fields are set.
            SystemCtx.SetContextRaw(False)

            logger.DebugFormat("Exec C:{0} S:{1} ==> {2}", commandNo, Status, func.Method.Name)

            'call Task Started Event
            If state.TaskStartedEventHandler IsNot Nothing Then
                Dim param As New TaskEventArgs
                param.CtrlCtx = CtrlCtx
                param.SystemCtx = SystemCtx
                ' Handlers receive the controller itself as sender and a TaskEventArgs holding the
                ' task's two contexts, passed through TargetForm.Invoke.
                state.TargetForm.Invoke(state.TaskStartedEventHandler, Me, param)
            End If

            ' A False return raises only the abended event. Exit Sub still runs the Finally,
            ' so the system context is written on both paths. A handler that throws counts as
            ' a False return, so TaskInvoker goes on with the next task.
            Dim processed As Boolean = False
            Try
                processed = func(CtrlCtx, SystemCtx, state)
            Catch ex As Exception
                logger.Error(ex)
                SystemCtx.SetError(BTComRelayAppError.FatalError, String.Format("システムエラーが発生しました({0})", ex.Message))
            End Try
            If Not processed Then
                logger.ErrorFormat(SystemCtx.ErrorText & " C:{0} S:{1}", commandNo, Status)

                'call Task Abended Event
                If state.TaskAbendedEventHandler IsNot Nothing Then
                    Dim param As New TaskEventArgs
                    param.CtrlCtx = CtrlCtx
                    param.SystemCtx = SystemCtx
                    state.TargetForm.Invoke(state.TaskAbendedEventHandler, Me, param)
                End If
                Exit Sub
            End If

            'call Task Completed Event
            If state.TaskCompletedEventHandler IsNot Nothing Then
                Dim param As New TaskEventArgs
                param.CtrlCtx = CtrlCtx
                param.SystemCtx = SystemCtx
                state.TargetForm.Invoke(state.TaskCompletedEventHandler, Me, param)
            End If

        Finally
            ' Runs on success, failure and exception alike. An exception thrown by one of the
            ' form's event handlers passes on to TaskInvoker after this block.
            SystemCtx.QueueCount = TaskQueue.Count
            ' Final write of the system context, carrying the error or result fields the handler
            ' set.
            SystemCtx.SetContext()
            logger.DebugFormat("Process Time {0}:{1}.{2,000}  Exec Time {3}:{4}.{5,000}", SystemCtx.GetLap.Minutes, SystemCtx.GetLap.Seconds, SystemCtx.GetLap.Milliseconds, SystemCtx.GetExecLap.Minutes, SystemCtx.GetExecLap.Seconds, SystemCtx.GetExecLap.Milliseconds)
        End Try
    End Sub

    ''' <summary>
    ''' Only writes the time text and message to the debug log. The time text is printed as given
    ''' and not parsed.
    ''' </summary>
    Protected Sub AddHistoryText(ByVal timestr As String, ByVal msg As String)
        logger.DebugFormat("{0} {1}", timestr, msg)
    End Sub

    ''' <summary>
    ''' Handler for every command and status pair with no valid action. It records
    ''' SystemSequenceError, with the command and status in the text, but returns True.
    ''' EventProcessor therefore raises the completed event, and the caller sees the error only
    ''' through the system context's error fields.
    ''' </summary>
    Private Function EFunc_ERR(ByRef cc As CtrlContext, ByRef sc As SystemContext, ByRef state As TaskArgument) As Boolean
        sc.ErrorCode = BTComRelayAppError.SystemSequenceError
        sc.ErrorText = String.Format("システムシーケンスエラーが発生しました({0})({1})", sc.Command, Status)
        Return True
    End Function
    ''' <summary>
    ''' Accepts the command without doing anything and leaves Status unchanged.
    ''' </summary>
    Private Function EFunc_NOP(ByRef cc As CtrlContext, ByRef sc As SystemContext, ByRef state As TaskArgument) As Boolean
        logger.Debug("NOP")
        Return True
    End Function

    ''' <summary>
    ''' Discovers nearby Bluetooth devices and writes the ones not yet in the device file into
    ''' SearchCtx, numbered from 1. It also puts a text summary in the system context's ResultMemo.
    ''' Status is SearchDevice while it runs and returns to Idle on both the success and
    ''' discovery-error paths. A discovery error is stored in SearchCtx but still returns True.
    ''' </summary>
    Private Function EFunc_SearchDevice(ByRef cc As CtrlContext, ByRef sc As SystemContext, ByRef state As TaskArgument) As Boolean
        logger.Debug("EFunc_SearchDevice() Start")
        Dim processed As Boolean = False
        Try
            Interlocked.Exchange(Status, CommunicationStatus.SearchDevice)

            Dim devCtx As New DeviceContext()
            ' Loads the registered devices so their addresses can be left out of the results
            ' below.
            devCtx.GetContext()

            ' Echoes the SearchStart value from the control context into SearchEnd, which
            ' SetContext then writes out with the results.
            SearchCtx.SearchEnd = cc.GetProperty(ControlEntry.SearchStart)

            'Bluetoothデバイスのディスカバリ
            Dim devices() As InTheHand.Net.Sockets.BluetoothDeviceInfo = Nothing
            Try
                Using BTC As New InTheHand.Net.Sockets.BluetoothClient
                    ' The first argument caps the result at 255 devices. The client is disposed as
                    ' soon as discovery returns.
                    devices = BTC.DiscoverDevices(255, False, False, True, False)
                End Using

                '検出されたDeviceNameがすべてCoDとDevAdの組み合わせになっているか？
                Dim NotRefresh As Boolean = False
                ' A device whose name, with colons removed, equals its address text has no
                ' resolved name yet. One such device is enough to trigger the refresh pass below,
                ' so the loop stops at the first match.
                For Each bdi As InTheHand.Net.Sockets.BluetoothDeviceInfo In devices
                    Dim CheckName = Replace(bdi.DeviceName, ":", "")
                    logger.DebugFormat("DeviceName[{0}] CheckName[{1}] DeviceAddress[{2}] Eval[{3}]", bdi.DeviceName, CheckName, bdi.DeviceAddress, CheckName.Equals(bdi.DeviceAddress.ToString))
                    If CheckName.Equals(bdi.DeviceAddress.ToString) Then
                        NotRefresh = True
                        Exit For
                    End If
                Next
                ' After one shared pause, Refresh is called only on the entries that still show
                ' their address as their name, so the later loop reads updated DeviceName values.
                If NotRefresh = True Then
                    'CoDとDevAdの組み合わせになっているデバイスが検出された場合
                    '検出完了後に待機
                    System.Threading.Thread.Sleep(CommonDefine.WaitTimeWhenBDIRefresh)
                    For Each bdi As InTheHand.Net.Sockets.BluetoothDeviceInfo In devices
                        Dim CheckName = Replace(bdi.DeviceName, ":", "")
                        If CheckName.Equals(bdi.DeviceAddress.ToString) Then
                            logger.DebugFormat("{0} ===> Refresh", bdi.DeviceName)
                            bdi.Refresh()
                            logger.DebugFormat("===> {0}", bdi.DeviceName)
                        End If
                    Next
                End If

            Catch ex As Exception
                ' Any failure in discovery or refresh ends here. The error goes to SearchCtx
                ' together with the system context, Status returns to Idle and True is returned,
                ' so the completed event fires and the error travels in the contexts.
                SearchCtx.SetError(BTComRelayAppError.FatalError, "Bluetoothデバイス検索中にエラーが発生しました", New BaseContext() {sc})
                SearchCtx.SetContext()
                logger.Error(ex)

                Interlocked.Exchange(Status, CommunicationStatus.Idle)
                Return True
            End Try

            ' Previous search results are discarded only after discovery has succeeded, so a
            ' failed search leaves the old lists in place.
            SearchCtx.DeviceAddress.Clear()
            SearchCtx.DeviceName.Clear()

            Dim msg As String = String.Empty
            If devices IsNot Nothing Then
                ' Numbers go only to kept devices. For example, discovering A (already in the
                ' device file), B, B again and C gives B number 1 and C number 2.
                Dim searchCounter As Integer = 1
                For idx As Integer = 0 To devices.Length - 1
                    ' Devices already registered in the device file are never offered again.
                    If devCtx.DeviceAddress.ContainsValue(devices(idx).DeviceAddress.ToString) Then
                        logger.Debug("skip already registered entry")
                        Continue For
                    End If
                    '既に結果テーブルに存在するデバイスアドレスは登録しない
                    If SearchCtx.DeviceAddress.ContainsValue(devices(idx).DeviceAddress.ToString) Then
                        logger.Debug("skip duplicate entry")
                        Continue For
                    End If

                    logger.DebugFormat("set SearchCtx ac=[{0}] DeviceName=[{1}] DeviceAddress[{2}]", searchCounter, devices(idx).DeviceName, devices(idx).DeviceAddress.ToString)
                    SearchCtx.DeviceName(searchCounter) = devices(idx).DeviceName
                    SearchCtx.DeviceAddress(searchCounter) = devices(idx).DeviceAddress.ToString
                    ' ResultMemo collects one line per kept device in the form
                    ' number,name,address, each ending with a newline. A discovery that keeps
                    ' nothing leaves it empty.
                    msg += String.Format("{0},{1},{2}{3}", searchCounter, devices(idx).DeviceName, devices(idx).DeviceAddress, Environment.NewLine)
                    searchCounter += 1
                Next
            End If
            sc.ResultMemo = msg

            ' Success is stored in SearchCtx along with the system context, then written out.
            SearchCtx.SetNoError(New BaseContext() {sc})
            SearchCtx.SetContext()

            Interlocked.Exchange(Status, CommunicationStatus.Idle)

            processed = True

        Finally
            logger.DebugFormat("EFunc_SearchDevice() End({0})", processed)
        End Try

        Return processed

    End Function

    ''' <summary>
    ''' Opens the serial port mapped to the device number named in the control context. On success,
    ''' the port, name and address go into ResultMemo and Status moves to InConnection. A failed
    ''' open records the Communication error in a ConnectContext, returns Status to Idle and still
    ''' returns True. An exception leaves processed False and reaches the Catch in EventProcessor.
    ''' </summary>
    Private Function EFunc_Connect(ByRef cc As CtrlContext, ByRef sc As SystemContext, ByRef state As TaskArgument) As Boolean
        logger.Debug("EFunc_Connect() Start")

        Dim processed As Boolean = False
        Try
            Interlocked.Exchange(Status, CommunicationStatus.Connect)

            logger.Debug("----- ctrl.txt(EFunc_Connect() Start) -----")
            logger.Debug(cc.LastLoadPlainText)
            logger.Debug("-----")

            Dim conCtx As New ConnectContext()
            ' ConnectEnd echoes the ConnectStart value and is written by SetContext on either
            ' outcome.
            conCtx.ConnectEnd = cc.GetProperty(ControlEntry.ConnectStart)
            Dim deviceNo As String = cc.GetProperty(ControlEntry.ConnectDevice)

            Dim devCtx As New DeviceContext()
            devCtx.GetContext()
            logger.Debug("----- device.txt(DeviceCtx.GetContext() Complete) -----")
            logger.Debug(devCtx.LastLoadPlainText)
            logger.Debug("-----")

            logger.FatalFormat("DeviceNo(ctrl.txt/ConnectDevice)={0}", deviceNo)

            '全てのデータを出力(隠蔽)
            For Each key In devCtx.DeviceName.Keys
                logger.DebugFormat("DeviceName[{0}:{1}]", key, devCtx.DeviceName(key))
            Next
            For Each key In devCtx.AsignedPort.Keys
                logger.DebugFormat("AsignedPort[{0}:{1}]", key, devCtx.AsignedPort(key))
            Next
            For Each key In devCtx.DeviceAddress.Keys
                logger.DebugFormat("DeviceAddress[{0}:{1}]", key, devCtx.DeviceAddress(key))
            Next

            'Connectする
            '接続中ConnectStartになり、ControlEntry.ConnectDevice値が更新されるはず（まずはcom.DeviceNameだけを見る）
            Dim PortName As String = devCtx.AsignedPort(deviceNo)
            ' Communication is reached through GetInstance, and Disconnect, Transmit and the HR
            ' and RR handlers use the same instance. Its port, name and address are set before
            ' SerialPortOpen runs.
            Dim com As Communication = Communication.GetInstance
            com.PortName = PortName
            com.DeviceName = devCtx.DeviceName(deviceNo)
            com.DeviceAddress = devCtx.DeviceAddress(deviceNo)
            If com.SerialPortOpen Then
                'センテンスできたら次のステータスに遷移させる
                sc.ResultMemo = String.Format("{0},{1},{2}", com.PortName, com.DeviceName, com.DeviceAddress)
                conCtx.SetNoError(New BaseContext() {sc})
                conCtx.SetContext()

                Interlocked.Exchange(Status, CommunicationStatus.InConnection)

                processed = True
            Else
                ' The open failure is reported through the connect context, not through the return
                ' value, so the completed event fires.
                conCtx.SetError(com.ErrorCode, com.ErrorMessage, New BaseContext() {sc})
                conCtx.SetContext()

                Interlocked.Exchange(Status, CommunicationStatus.Idle)
                Return True
            End If
        Finally
            logger.DebugFormat("EFunc_Connect() End({0})", processed)
        End Try

        Return processed

    End Function

    ''' <summary>
    ''' Closes the shared serial port and records success in a ConnectContext whose DisconnectEnd
    ''' echoes DisconnectStart, then returns Status to Idle. There is no failure branch: an
    ''' exception leaves processed False and passes up to EventProcessor, which records a
    ''' FatalError.
    ''' </summary>
    Private Function EFunc_Disconnect(ByRef cc As CtrlContext, ByRef sc As SystemContext, ByRef state As TaskArgument) As Boolean
        logger.Debug("EFunc_Disconnect() Start")

        Dim processed As Boolean
        Try
            Interlocked.Exchange(Status, CommunicationStatus.Disconnect)

            Dim conCtx As New ConnectContext()
            conCtx.DisconnectEnd = cc.GetProperty(ControlEntry.DisconnectStart)

            Dim com As Communication = Communication.GetInstance
            com.SerialPortClose()

            conCtx.SetNoError(New BaseContext() {sc})
            conCtx.SetContext()

            Interlocked.Exchange(Status, CommunicationStatus.Idle)

            processed = True

        Finally
            logger.DebugFormat("EFunc_Disconnect() End({0})", processed)
        End Try
        Return processed
    End Function

    ''' <summary>
    ''' Sends the contents of the send file over the open serial port and stores the reply. Status
    ''' is DataTransmit during the exchange. It goes back to InConnection after success, a send-file
    ''' read error or a failed sequence, and to Idle only when the port is not open. Errors on those
    ''' paths are stored in a RecvContext and True is returned; an unexpected exception is logged
    ''' here and returns False.
    ''' </summary>
    Private Function EFunc_Transmit(ByRef cc As CtrlContext, ByRef sc As SystemContext, ByRef state As TaskArgument) As Boolean
        logger.Debug("EFunc_Transmit() Start")
        Dim processed As Boolean
        Try
            Interlocked.Exchange(Status, CommunicationStatus.DataTransmit)

            Dim recvCtx As New RecvContext()
            ' RecvEnd echoes SendStart from the control context, and the RecvType value is passed
            ' to DoSequence along with the send text.
            recvCtx.RecvEnd = cc.GetProperty(ControlEntry.SendStart)
            Dim sendType As String = cc.GetProperty(ControlEntry.RecvType)

            'send.txtを読む
            Dim requestData As String = String.Empty
            Dim responseData As String = String.Empty

            Dim com As Communication = Communication.GetInstance
            ' A closed port means there is no connection, so Status drops to Idle rather than
            ' InConnection.
            If com.IsOpen Then
                Dim sendCtx As New SendContext()
                Dim rawText As String = String.Empty
                ' A read error on the send file keeps the connection (Status InConnection) and
                ' reports CannotOpenSendText.
                Try
                    rawText = sendCtx.ShareReadRaw()
                Catch ex As Exception
                    recvCtx.SetError(BTComRelayAppError.CannotOpenSendText, "send.txtがオープンできません", New BaseContext() {sc})
                    recvCtx.SetContext()
                    Interlocked.Exchange(Status, CommunicationStatus.InConnection)
                    Return True
                End Try


                'Phase.1 Send:Address Request / Recv:Address Registration [Chg:Digit]
                'Phase.2 Send:Command Request / Recv:Command Acknowledged [Chg:Phase]
                If com.DoSequence(rawText, sendType) Then
                    'OK
                Else
                    'シーケンス失敗
                    recvCtx.SetError(com.ErrorCode, com.ErrorMessage, New BaseContext() {sc})
                    recvCtx.SetContext()

                    Interlocked.Exchange(Status, CommunicationStatus.InConnection)
                    Return True
                End If

                ' CreateDataText formats the raw request and response. The formatted response is
                ' stored both as the receive message and as the system context's ResultMemo.
                requestData = CommonUtility.CreateDataText(com.RequestData)
                responseData = CommonUtility.CreateDataText(com.ResponseData)
                recvCtx.ReceiveMessage = responseData
                sc.RequestMemo = requestData
                sc.ResultMemo = responseData

                ' The exchange is appended to the log context only when the control property Log
                ' equals LogModeOn, request first, then response.
                If cc.GetProperty(ControlEntry.Log).Equals(CommonDefine.LogModeOn) Then
                    Dim logCtx As New LogContext()
                    logCtx.AppendContext(requestData)
                    logCtx.AppendContext(responseData)
                End If
            Else
                recvCtx.SetError(BTComRelayAppError.ComPortNotOpened, "シリアルポートがオープンしていません", New BaseContext() {sc})
                recvCtx.SetContext()

                Interlocked.Exchange(Status, CommunicationStatus.Idle)
                Return True
            End If
            recvCtx.SetNoError(New BaseContext() {sc})
            recvCtx.SetContext()

            Interlocked.Exchange(Status, CommunicationStatus.InConnection)
            processed = True

        Catch ex As Exception
            ' Caught here rather than in EventProcessor, so no FatalError is recorded. processed
            ' is still False, so the abended event fires.
            logger.Debug(ex)
            logger.Debug(ex.StackTrace)
        Finally
            logger.DebugFormat("EFunc_Transmit() End({0})", processed)
        End Try

        Return processed

    End Function

    ''' <summary>
    ''' Removes one registered device, first through BluetoothSecurity.RemoveDevice and then from
    ''' the device file. The number must exist in AsignedPort; if it does not,
    ''' DeviceNoNotInDeviceFile is recorded and True is returned. A failed stack removal is only
    ''' logged. This handler never changes Status.
    ''' </summary>
    Private Function EFunc_DeleteDevice(ByRef cc As CtrlContext, ByRef SystemCtx As SystemContext, ByRef state As TaskArgument) As Boolean
        logger.Debug("EFunc_DeleteDevice() Start")

        Dim processed As Boolean
        Try
            logger.Debug("----- ctrl.txt(EFunc_DeleteDevice() Start) -----")
            logger.Debug(cc.LastLoadPlainText)
            logger.Debug("-----")
            Dim targetDevice As String = cc.GetProperty(ControlEntry.DeleteDevice)

            Dim Device As New DeviceContext()
            Device.GetContext()
            logger.Debug("----- device.txt(DeviceCtx.GetContext() Complete) -----")
            logger.Debug(Device.LastLoadPlainText)
            logger.Debug("-----")

            logger.FatalFormat("DeviceNo(ctrl.txt/DeleteDevice)={0}", targetDevice)

            '全てのデータを出力(隠蔽)
            For Each key In Device.DeviceName.Keys
                logger.DebugFormat("DeviceName[{0}:{1}]", key, Device.DeviceName(key))
            Next
            For Each key In Device.AsignedPort.Keys
                logger.DebugFormat("AsignedPort[{0}:{1}]", key, Device.AsignedPort(key))
            Next
            For Each key In Device.DeviceAddress.Keys
                logger.DebugFormat("DeviceAddress[{0}:{1}]", key, Device.DeviceAddress(key))
            Next

            ' DeleteEnd echoes DeleteStart from the control context.
            Device.DeleteEnd = cc.GetProperty(ControlEntry.DeleteStart)

            '念のため指定されたTargetDeviceがDEVICEテーブルに存在するかチェックする
            If Device.AsignedPort.ContainsKey(targetDevice) Then

            Else
                ' A device number missing from the table is reported through the device context
                ' while the call still counts as handled.
                Device.SetError(BTComRelayAppError.DeviceNoNotInDeviceFile, "削除するデバイスをdevice.txtから取得できませんでした", New BaseContext() {SystemCtx})
                Device.SetContext()
                Return True
            End If

            ' The stored address text must parse as a BluetoothAddress. A parse failure throws and
            ' reaches EventProcessor's Catch.
            Dim bRemove As Boolean = InTheHand.Net.Bluetooth.BluetoothSecurity.RemoveDevice(InTheHand.Net.BluetoothAddress.Parse(Device.DeviceAddress(targetDevice)))
            If bRemove = False Then
                logger.Debug("Bluetooth Device Delete failure, continue process")
            End If

            ' Runs whether or not the stack removal above returned True.
            Device.RemoveDevice(targetDevice)

            Device.SetNoError(New BaseContext() {SystemCtx})
            Device.SetContext()
            processed = True
        Finally
            logger.DebugFormat("EFunc_DeleteDevice() End({0})", processed)
        End Try

        Return processed

    End Function

    ''' <summary>
    ''' Pairs with a device picked from the saved search results, waits for its serial port to
    ''' appear, then registers it in the device file. Unlike the other handlers, each failure here
    ''' returns False after setting Status to Idle, so the abended event fires. The error is stored
    ''' in the DeviceContext except when an exception is caught at the end.
    ''' </summary>
    Private Function EFunc_PairingDevice(ByRef cc As CtrlContext, ByRef sc As SystemContext, ByRef state As TaskArgument) As Boolean
        logger.Debug("EFunc_PairingDevice() Start")

        Dim processed As Boolean = False
        Try
            Interlocked.Exchange(Status, CommunicationStatus.Pairing)

            'デバイス一覧テーブルよりペアリング対象デバイス情報を取得
            Dim targetPin As String = cc.GetProperty(ControlEntry.PairingPIN)
            Dim targetDevice As String = cc.GetProperty(ControlEntry.PairingDevice)
            ' RequestMemo records the device number and PIN joined by a comma before any check
            ' runs.
            sc.RequestMemo = String.Format("{0},{1}", targetDevice, targetPin)
            logger.DebugFormat("pairing (DeviceNo=[{0}] PIN=[{1}]])", targetDevice, "****")

            Dim Device As New DeviceContext()
            Device.GetContext()
            Device.PairingEnd = cc.GetProperty(ControlEntry.PairingStart)

            'ペアリング処理実行
            Dim DeviceName As String = String.Empty
            Dim DeviceAddress As InTheHand.Net.BluetoothAddress = Nothing
            Dim pairSearchCtx As New SearchContext
            ' The device number is looked up in a SearchContext freshly loaded with GetContext,
            ' not in the SearchCtx property, and must be present there. The stored address text is
            ' then parsed into a BluetoothAddress.
            If pairSearchCtx.GetContext AndAlso pairSearchCtx.DeviceName.ContainsKey(targetDevice) Then
                DeviceName = pairSearchCtx.DeviceName(targetDevice)
                DeviceAddress = InTheHand.Net.BluetoothAddress.Parse(pairSearchCtx.DeviceAddress(targetDevice))
                logger.DebugFormat("pairing (DeviceNo=[{0}] DeviceName=[{1}] DeviceAddress=[{2}] PIN=[{3}])", targetDevice, DeviceName, DeviceAddress, "****")
            Else
                logger.ErrorFormat("ペアリングするデバイス(DeviceNo=[{0}])をsearch.txtから取得できませんでした", targetDevice)
                Device.SetError(BTComRelayAppError.PairingNoNotInSearchFile, "ペアリングするデバイスをsearch.txtから取得できませんでした", New BaseContext() {sc})
                Device.SetContext()
                Interlocked.Exchange(Status, CommunicationStatus.Idle)
                Return False
            End If

            'Pin設定
            Dim pinResult As Boolean = False
            Try
                ' An exception from SetPin is logged and treated the same as a False result.
                pinResult = InTheHand.Net.Bluetooth.BluetoothSecurity.SetPin(DeviceAddress, targetPin)
            Catch ex As Exception
                logger.Debug(ex)
            End Try
            If pinResult = False Then
                logger.Error("Bluetooth機器にPINを設定できませんでした")
                Device.SetError(BTComRelayAppError.CannotPairingBluetoothDeviceSetPIN, "ペアリング時にエラーが発生しました", New BaseContext() {sc})
                Device.SetContext()
                Interlocked.Exchange(Status, CommunicationStatus.Idle)
                Return False
            End If

            'ペアリング開始
            Dim sComPort As String = String.Empty

            Dim nRetryCount As Integer = 0
            Dim nRetryCount2 As Integer = 0

            ' Outer loop: pair if needed, enable the serial port service, then poll for the COM
            ' port. nRetryCount counts failed port searches, up to 5 retries (6 rounds).
            ' nRetryCount2 counts failed pair requests, up to 5 retries (6 requests), and is reset
            ' once pairing succeeds.
            Do
                logger.DebugFormat("ペアリング処理実行 (RetryCount=[{0}] RetryCount2=[{1}])", nRetryCount, nRetryCount2)
                Dim bdi As New InTheHand.Net.Sockets.BluetoothDeviceInfo(DeviceAddress)
                logger.DebugFormat("ペアリング処理ループ 開始 Authenticated={0}", bdi.Authenticated)

                ' A new BluetoothDeviceInfo is built on each pass, so Authenticated shows the
                ' current pairing state. A device that is already paired skips PairRequest.
                If bdi.Authenticated = False Then
                    logger.Debug("BDI.Authenticated = False : Begin PairRequest()")

                    Dim PairResult As Boolean = False
                    Try
                        PairResult = InTheHand.Net.Bluetooth.BluetoothSecurity.PairRequest(DeviceAddress, targetPin)
                    Catch ex As Exception
                        logger.Debug(ex)
                    End Try

                    If PairResult = False Then
                        logger.DebugFormat("Bluetooth機器とペアリングできませんでした (RetryCount=[{0}] RetryCount2=[{1}])", nRetryCount, nRetryCount2)
                        ' For example, five failed requests raise nRetryCount2 to 5, and the sixth
                        ' failure takes the else branch and ends with
                        ' CannotPairingBluetoothDevice.
                        If nRetryCount2 < 5 Then
                            logger.Debug("ペアリング再要求")
                            nRetryCount2 += 1
                            Continue Do
                        Else
                            logger.ErrorFormat("Bluetooth機器とペアリングできませんでした (リトライオーバー RetryCount=[{0}] RetryCount2=[{1}])", nRetryCount, nRetryCount2)
                            Device.SetError(BTComRelayAppError.CannotPairingBluetoothDevice, "ペアリング時にエラーが発生しました", New BaseContext() {sc})
                            Device.SetContext()
                            Interlocked.Exchange(Status, CommunicationStatus.Idle)
                            Return False
                        End If
                    End If
                Else
                    'True = すでにPairing完了
                    logger.Debug("BDI.Authenticated = True : Already Paired")
                End If

                '以下処理（Paring完了＋1回目の時発生)
                nRetryCount2 = 0

                logger.DebugFormat("ペアリング状態 (RetryCount=[{0}] DeviceAddress=[{1}] Authenticated=[{2}] Connected=[{3}] Rssi=[{4}] DeviceName=[{5}])", nRetryCount, bdi.DeviceAddress, bdi.Authenticated, bdi.Connected, bdi.Rssi, bdi.DeviceName)

                ' A configured wait comes before SetServiceState, and the serial port service is
                ' enabled again on every round, including rounds where pairing was already in
                ' place.
                logger.Debug("SetServiceState() start")
                '▼ 追加 2013/12/04
                System.Threading.Thread.Sleep(CommonDefine.WaitTimeBeforeServiceStateRequest)
                '▲ 追加 2013/12/04
                bdi.SetServiceState(InTheHand.Net.Bluetooth.BluetoothService.SerialPort, True)
                logger.Debug("SetServiceState() end")

                sComPort = String.Empty
                ' Each round polls FindComPort with the address up to
                ' WaitCountWhenCOMPortSearchLoop times, pausing between misses, and stops at the
                ' first non-empty port name.
                For nCountCP = 0 To CommonDefine.WaitCountWhenCOMPortSearchLoop - 1
                    sComPort = CommonUtility.FindComPort(DeviceAddress.ToString)
                    If Not String.IsNullOrEmpty(sComPort) Then
                        logger.DebugFormat("ComPort検出 (DeviceAddress=[{0}] ComPort=[{1}])", DeviceAddress.ToString, sComPort)
                        Exit For
                    Else
                        logger.DebugFormat("ComPort未検出 Sleep... (DeviceAddress=[{0}])", DeviceAddress.ToString)
                        System.Threading.Thread.Sleep(CommonDefine.WaitTimeWhenCOMPortSearchLoop)
                    End If
                Next

                logger.DebugFormat("ComPort監視完了 (DeviceAddress=[{0}])", DeviceAddress.ToString)

                If Not String.IsNullOrEmpty(sComPort) Then
                    '成功
                    logger.DebugFormat("ComPort取得成功 (RetryCount=[{0}] DeviceAddress=[{1}] ComPort=[{2}])", nRetryCount, DeviceAddress.ToString, sComPort)
                    logger.Debug("ペアリング処理ループ 終了")
                    Exit Do
                Else
                    logger.ErrorFormat("ComPort取得失敗 (DeviceAddress=[{0}])", DeviceAddress.ToString)
                    '失敗
                    logger.DebugFormat("COMポート未検出 {0}回目", nRetryCount)
                    ' A missed port restarts the whole round, including the pairing check and the
                    ' service request.
                    If nRetryCount < 5 Then
                        logger.Debug("ペアリング処理再実行")
                        nRetryCount += 1
                        Continue Do
                    Else
                        logger.ErrorFormat("ComPort取得リトライオーバー (RetryCount=[{0}] DeviceAddress=[{1}])", nRetryCount, DeviceAddress.ToString)
                        Device.SetError(BTComRelayAppError.CannotFindComPort, "COMポートが検出できませんでした", New BaseContext() {sc})
                        Device.SetContext()
                        Interlocked.Exchange(Status, CommunicationStatus.Idle)
                        Return False
                    End If
                End If
            Loop

            '成功時の処理
            sc.ResultMemo = String.Format("{0} {1} {2}", DeviceName, DeviceAddress.ToString, sComPort)

            '追加処理
            Device.AppendDevice(DeviceName, DeviceAddress.ToString, sComPort)

            ' On success, the new device has already been appended with its name, address and
            ' found port, and ResultMemo holds those three values separated by spaces. Status then
            ' returns to Idle.
            Device.SetNoError(New BaseContext() {sc})
            Device.SetContext()

            Interlocked.Exchange(Status, CommunicationStatus.Idle)
            processed = True

        Catch ex As Exception
            ' Any other exception, such as a failed service request, ends here with Status Idle
            ' and False. No error is stored in the DeviceContext on this path.
            logger.ErrorFormat("Occur exception...")
            logger.Debug(ex)
            Interlocked.Exchange(Status, CommunicationStatus.Idle)
            Return False
        Finally
            logger.DebugFormat("EFunc_PairingDevice() End({0})", processed)
        End Try

        Return processed

    End Function

    ''' <summary>
    ''' Reads HR records over a freshly opened serial port. One HR0 request returns a record count,
    ''' then one HR1 request follows per record. Responses go into HRResult, and progress is
    ''' reported after connect, after HR0, after each record and at the end. Every failure returns
    ''' False with Status Idle, and the Finally closes the port on all paths.
    ''' </summary>
    Private Function EFunc_HRComm(ByRef cc As CtrlContext, ByRef sc As SystemContext, ByRef state As TaskArgument) As Boolean
        logger.Debug("EFunc_HRComm() Start")

        Dim processed As Boolean = False

        Dim com As Communication = Communication.GetInstance
        Me.HRResult.Clear()
        Me.HR_NoData = False

        ' 1002 is the maximum used until the record count is known. The first two progress reports
        ' send 0 and 1 against it.
        Dim MaxProgress As Integer = 1002
        Dim CurrentProgress As Integer = 0
        If state.TaskProgressEventHandler IsNot Nothing Then
            Dim param As New TaskEventArgs
            param.CtrlCtx = cc
            param.SystemCtx = sc
            param.CurrentProgress = CurrentProgress
            param.MaxProgress = MaxProgress
            state.TargetForm.Invoke(state.TaskProgressEventHandler, Me, param)
        End If


        Try
            Interlocked.Exchange(Status, CommunicationStatus.Connect)

            'デバイス一覧テーブルより接続対象デバイス情報を取得
            Dim targetDevice As String = cc.GetProperty(ControlEntry.ConnectDevice)

            Dim Device As New DeviceContext()
            Device.GetContext()

            'デバイス規定外状態チェックのため下に写経(20120710)
            Dim BDA As InTheHand.Net.BluetoothAddress = InTheHand.Net.BluetoothAddress.Parse(Device.DeviceAddress(targetDevice))

            ' Built only to log the device's pairing and connection state before the port is
            ' opened.
            Dim BDI = New InTheHand.Net.Sockets.BluetoothDeviceInfo(BDA)
            logger.DebugFormat("BT Status Auth:{0} Connected:{1}", BDI.Authenticated, BDI.Connected)

            Dim PortName As String = Device.AsignedPort(targetDevice)

            logger.DebugFormat("シリアルポートのオープン開始")
            com.PortName = PortName
            com.DeviceName = Device.DeviceName(targetDevice)
            com.DeviceAddress = Device.DeviceAddress(targetDevice)

            ' A port left open is closed first, so the open below always starts from a closed
            ' port.
            If com.IsOpen Then
                logger.DebugFormat("シリアルポートはオープン済み")
                com.SerialPortClose()
            End If
            ' Allows up to six open attempts (the first plus five retries) with no pause between
            ' them. The last failure returns False without storing an error in any context.
            Dim OpenRetryCount As Integer = 0
            Do

                If com.SerialPortOpen Then
                    Exit Do
                Else
                    logger.ErrorFormat("シリアルポートのオープンに失敗 (PortName=[{0}] DeviceName=[{1}] DeviceAddress=[{2}])", com.PortName, com.DeviceName, com.DeviceAddress)
                    logger.DebugFormat("シリアルポートのオープン失敗 {0}回目", OpenRetryCount)
                    If OpenRetryCount < 5 Then
                        logger.Debug("シリアルポートのオープン再実行")
                        OpenRetryCount += 1
                        Continue Do
                    Else
                        logger.ErrorFormat("シリアルポートのオープン リトライオーバー (PortName=[{0}] DeviceName=[{1}] DeviceAddress=[{2}])", com.PortName, com.DeviceName, com.DeviceAddress)
                        Interlocked.Exchange(Status, CommunicationStatus.Idle)
                        Return False
                    End If
                End If
            Loop

            logger.DebugFormat("シリアルポートのオープン完了")

            '接続完了(MaxProgrssの5%)
            CurrentProgress = 1
            If state.TaskProgressEventHandler IsNot Nothing Then
                Dim param As New TaskEventArgs
                param.CtrlCtx = cc
                param.SystemCtx = sc
                param.CurrentProgress = CurrentProgress
                param.MaxProgress = MaxProgress
                state.TargetForm.Invoke(state.TaskProgressEventHandler, Me, param)
            End If

            Interlocked.Exchange(Status, CommunicationStatus.DataTransmit)

            Dim requestData As String = String.Empty
            Dim responseData As String = String.Empty

            ' The fixed HR0 request is sent with an empty type argument; a failed sequence returns
            ' False.
            logger.DebugFormat("シリアル通信(HR0要求)")
            If com.DoSequence("HR000000000000000000000", "") Then
                'OK
            Else
                'シーケンス失敗
                logger.ErrorFormat("シリアル通信(HR0要求) 失敗")
                Interlocked.Exchange(Status, CommunicationStatus.Idle)
                Return False
            End If

            requestData = CommonUtility.CreateDataText(com.RequestData)
            responseData = CommonUtility.CreateDataText(com.ResponseData)
            ' The first HRResult entry is the HR0 reply formatted by CreateDataText. The
            ' per-record entries below are raw and trimmed instead.
            Me.HRResult.Add(responseData)

            If cc.GetProperty(ControlEntry.Log).Equals(CommonDefine.LogModeOn) Then
                Dim logCtx As New LogContext()
                logCtx.AppendContext(requestData)
                logCtx.AppendContext(responseData)
            End If

            'HR0要求完了(MaxProgrssの10%)
            CurrentProgress = 2
            If state.TaskProgressEventHandler IsNot Nothing Then
                Dim param As New TaskEventArgs
                param.CtrlCtx = cc
                param.SystemCtx = sc
                param.CurrentProgress = CurrentProgress
                param.MaxProgress = MaxProgress
                state.TargetForm.Invoke(state.TaskProgressEventHandler, Me, param)
            End If

            ' A reply status other than ACK returns False.
            If com.ResponseStatus = CommonDefine.ACK Then
                logger.DebugFormat("シリアル通信(HR0応答：ACK)")
                ' Three characters from index 5 of the raw response carry the record count. A
                ' response shorter than 8 characters throws and reaches the Catch below.
                Dim HRCount As String = com.ResponseData.Substring(5, 3)
                If IsNumeric(HRCount) AndAlso CInt(HRCount) > 0 Then
                    ' Records are requested with a three-digit index from 0 to count minus 1. For
                    ' example, count 004 sends HR1000 through HR1003.
                    Dim lastHR1No As Integer = CInt(HRCount)
                    For indexHR1No As Integer = 0 To lastHR1No - 1
                        logger.DebugFormat("シリアル通信(HR1要求)")
                        If com.DoSequence(String.Format("HR1{0:000}", indexHR1No), "") Then
                            'OK
                        Else
                            logger.Error("シリアル通信(HR1要求) 失敗")
                            Interlocked.Exchange(Status, CommunicationStatus.Idle)
                            Return False
                        End If

                        requestData = CommonUtility.CreateDataText(com.RequestData)
                        responseData = CommonUtility.CreateDataText(com.ResponseData)
                        ' Stored without its first character and last three characters. For
                        ' example, a 10-character response keeps the characters at indexes 1 to 6.
                        Me.HRResult.Add(com.ResponseData.Substring(1, com.ResponseData.Length - 4))

                        'HR0要求完了(MaxProgrssの最後まで)
                        MaxProgress = lastHR1No + 3
                        ' Once the count is known, the bar is rescaled: MaxProgress becomes count
                        ' + 3 and record i reports 3 + i. With count 4, the reports run 3, 4, 5, 6
                        ' of 7, and the final report below sends 7 of 7.
                        CurrentProgress = 2 + indexHR1No + 1
                        If state.TaskProgressEventHandler IsNot Nothing Then
                            Dim param As New TaskEventArgs
                            param.CtrlCtx = cc
                            param.SystemCtx = sc
                            param.CurrentProgress = CurrentProgress
                            param.MaxProgress = MaxProgress
                            state.TargetForm.Invoke(state.TaskProgressEventHandler, Me, param)
                        End If

                    Next
                Else
                    ' A count of zero sets HR_NoData before returning False. A non-numeric count
                    ' also returns False but leaves the flag False.
                    If IsNumeric(HRCount) AndAlso CInt(HRCount) = 0 Then
                        'Activityなし
                        Me.HR_NoData = True
                    End If
                    Interlocked.Exchange(Status, CommunicationStatus.Idle)

                    Return False
                End If
            Else '失敗時にNAKが返ってきた場合
                logger.DebugFormat("シリアル通信(HR0応答：NAK)")
                Interlocked.Exchange(Status, CommunicationStatus.Idle)
                Return False
            End If

            ' Disconnect here only sets Status for the final report; the port itself is closed in
            ' the Finally.
            Interlocked.Exchange(Status, CommunicationStatus.Disconnect)

            '切断処理

            '切断完了(MaxProgrssの100%)
            CurrentProgress = MaxProgress
            If state.TaskProgressEventHandler IsNot Nothing Then
                Dim param As New TaskEventArgs
                param.CtrlCtx = cc
                param.SystemCtx = sc
                param.CurrentProgress = CurrentProgress
                param.MaxProgress = MaxProgress
                state.TargetForm.Invoke(state.TaskProgressEventHandler, Me, param)
            End If

            Interlocked.Exchange(Status, CommunicationStatus.Idle)
            processed = True

        Catch ex As Exception
            logger.Debug(ex)
            Interlocked.Exchange(Status, CommunicationStatus.Idle)
            Return False
        Finally
            logger.DebugFormat("シリアルポートのクローズ開始")
            ' Runs on every exit, including the early Return False paths, so each HR run ends with
            ' Close called on the shared instance.
            com.Close()
            logger.DebugFormat("シリアルポートのクローズ完了")
            logger.DebugFormat("EFunc_HRComm() End({0})", processed)

        End Try

        Return processed

    End Function

    ''' <summary>
    ''' Follows the same flow as EFunc_HRComm but with RR requests. RR0 returns a count, RR1
    ''' requests fetch the records into RRResult, RR_NoData marks a zero count, and the Finally
    ''' closes the port.
    ''' </summary>
    Private Function EFunc_RRComm(ByRef cc As CtrlContext, ByRef sc As SystemContext, ByRef state As TaskArgument) As Boolean
        logger.Debug("EFunc_RRComm() Start")

        Dim processed As Boolean = False

        Dim com As Communication = Communication.GetInstance
        ' RR results and the flag are reset before anything is sent, so a failed run leaves
        ' RRResult empty or partial.
        Me.RRResult.Clear()
        Me.RR_NoData = False

        Dim MaxProgress As Integer = 1002
        Dim CurrentProgress As Integer = 0
        'Progress開始
        If state.TaskProgressEventHandler IsNot Nothing Then
            Dim param As New TaskEventArgs
            param.CtrlCtx = cc
            param.SystemCtx = sc
            param.CurrentProgress = CurrentProgress
            param.MaxProgress = MaxProgress
            state.TargetForm.Invoke(state.TaskProgressEventHandler, Me, param)
        End If

        Try
            Interlocked.Exchange(Status, CommunicationStatus.Connect)

            'デバイス一覧テーブルより接続対象デバイス情報を取得
            Dim targetDevice As String = cc.GetProperty(ControlEntry.ConnectDevice)
            Dim Device As New DeviceContext()
            Device.GetContext()

            'デバイス規定外状態チェックのため下に写経(20120710)
            Dim BDA As InTheHand.Net.BluetoothAddress = InTheHand.Net.BluetoothAddress.Parse(Device.DeviceAddress(targetDevice))

            Dim BDI = New InTheHand.Net.Sockets.BluetoothDeviceInfo(BDA)
            logger.DebugFormat("BT Status Auth:{0} Connected:{1}", BDI.Authenticated, BDI.Connected)

            Dim PortName As String = Device.AsignedPort(targetDevice)

            logger.DebugFormat("シリアルポートのオープン開始")
            com.PortName = PortName
            com.DeviceName = Device.DeviceName(targetDevice)
            com.DeviceAddress = Device.DeviceAddress(targetDevice)

            If com.IsOpen Then
                logger.DebugFormat("シリアルポートはオープン済み")
                com.SerialPortClose()
            End If
            Dim OpenRetryCount As Integer = 0
            Do

                If com.SerialPortOpen Then
                    Exit Do
                Else
                    logger.ErrorFormat("シリアルポートのオープンに失敗 (PortName=[{0}] DeviceName=[{1}] DeviceAddress=[{2}])", com.PortName, com.DeviceName, com.DeviceAddress)
                    logger.DebugFormat("シリアルポートのオープン失敗 {0}回目", OpenRetryCount)
                    If OpenRetryCount < 5 Then
                        logger.Debug("シリアルポートのオープン再実行")
                        OpenRetryCount += 1
                        Continue Do
                    Else
                        logger.ErrorFormat("シリアルポートのオープン リトライオーバー (PortName=[{0}] DeviceName=[{1}] DeviceAddress=[{2}])", com.PortName, com.DeviceName, com.DeviceAddress)
                        Interlocked.Exchange(Status, CommunicationStatus.Idle)
                        Return False
                    End If
                End If
            Loop

            logger.DebugFormat("シリアルポートのオープン完了")

            '接続完了(MaxProgrssの5%)
            CurrentProgress = 1
            If state.TaskProgressEventHandler IsNot Nothing Then
                Dim param As New TaskEventArgs
                param.CtrlCtx = cc
                param.SystemCtx = sc
                param.CurrentProgress = CurrentProgress
                param.MaxProgress = MaxProgress
                state.TargetForm.Invoke(state.TaskProgressEventHandler, Me, param)
            End If

            Interlocked.Exchange(Status, CommunicationStatus.DataTransmit)

            Dim requestData As String = String.Empty
            Dim responseData As String = String.Empty

            logger.DebugFormat("シリアル通信(RR0要求)")
            If com.DoSequence("RR0", "") Then
                'OK
            Else
                'シーケンス失敗
                logger.ErrorFormat("シリアル通信(RR0要求) 失敗")
                Interlocked.Exchange(Status, CommunicationStatus.Idle)
                Return False
            End If

            requestData = CommonUtility.CreateDataText(com.RequestData)
            responseData = CommonUtility.CreateDataText(com.ResponseData)
            Me.RRResult.Add(responseData)

            If cc.GetProperty(ControlEntry.Log).Equals(CommonDefine.LogModeOn) Then
                Dim logCtx As New LogContext()
                logCtx.AppendContext(requestData)
                logCtx.AppendContext(responseData)
            End If

            'RR0要求完了(MaxProgrssの10%)
            CurrentProgress = 2
            If state.TaskProgressEventHandler IsNot Nothing Then
                Dim param As New TaskEventArgs
                param.CtrlCtx = cc
                param.SystemCtx = sc
                param.CurrentProgress = CurrentProgress
                param.MaxProgress = MaxProgress
                state.TargetForm.Invoke(state.TaskProgressEventHandler, Me, param)
            End If

            If com.ResponseStatus = CommonDefine.ACK Then
                logger.DebugFormat("シリアル通信(RR0応答：ACK)")
                Dim RRCount As String = com.ResponseData.Substring(5, 3)
                If IsNumeric(RRCount) AndAlso CInt(RRCount) > 0 Then
                    ' Unlike HR, one more record than the count is fetched: indexes 0 through
                    ' count inclusive. For example, count 003 sends RR100, RR101, RR102 and RR103.
                    Dim lastRR1No As Integer = CInt(RRCount) + 1
                    For indexRR1No As Integer = 0 To lastRR1No - 1
                        logger.DebugFormat("シリアル通信(RR1要求)")
                        ' The index is formatted with two digits, so the request text is RR1
                        ' followed by 00, 01 and so on.
                        If com.DoSequence(String.Format("RR1{0:00}", indexRR1No), "") Then
                            'OK
                        Else
                            logger.Error("シリアル通信(RR1要求) 失敗")
                            Interlocked.Exchange(Status, CommunicationStatus.Idle)
                            Return False
                        End If

                        requestData = CommonUtility.CreateDataText(com.RequestData)
                        responseData = CommonUtility.CreateDataText(com.ResponseData)
                        ' Trimmed like the HR records: the first character and the last three are
                        ' removed.
                        Me.RRResult.Add(com.ResponseData.Substring(1, com.ResponseData.Length - 4))

                        'RR0要求完了(MaxProgrssの最後まで)
                        MaxProgress = lastRR1No + 3
                        ' With count 3, the record total is 4, so MaxProgress becomes 7 and the
                        ' four records report 3, 4, 5 and 6 before the final 7 of 7.
                        CurrentProgress = 2 + indexRR1No + 1
                        If state.TaskProgressEventHandler IsNot Nothing Then
                            Dim param As New TaskEventArgs
                            param.CtrlCtx = cc
                            param.SystemCtx = sc
                            param.CurrentProgress = CurrentProgress
                            param.MaxProgress = MaxProgress
                            state.TargetForm.Invoke(state.TaskProgressEventHandler, Me, param)
                        End If

                    Next
                Else
                    ' A count of zero sets RR_NoData before returning False. A non-numeric count
                    ' also returns False but leaves the flag False.
                    If IsNumeric(RRCount) AndAlso CInt(RRCount) = 0 Then
                        'Activityなし
                        Me.RR_NoData = True
                    End If
                    Interlocked.Exchange(Status, CommunicationStatus.Idle)

                    Return False
                End If
            Else '失敗時にNAKが返ってきた場合
                logger.DebugFormat("シリアル通信(RR0応答：NAK)")
                Interlocked.Exchange(Status, CommunicationStatus.Idle)
                Return False
            End If

            Interlocked.Exchange(Status, CommunicationStatus.Disconnect)

            '切断処理

            '切断完了(MaxProgrssの100%)
            CurrentProgress = MaxProgress
            If state.TaskProgressEventHandler IsNot Nothing Then
                Dim param As New TaskEventArgs
                param.CtrlCtx = cc
                param.SystemCtx = sc
                param.CurrentProgress = CurrentProgress
                param.MaxProgress = MaxProgress
                state.TargetForm.Invoke(state.TaskProgressEventHandler, Me, param)
            End If

            Interlocked.Exchange(Status, CommunicationStatus.Idle)
            processed = True

        Catch ex As Exception
            logger.Debug(ex)
            Interlocked.Exchange(Status, CommunicationStatus.Idle)
            Return False
        Finally
            logger.DebugFormat("シリアルポートのクローズ開始")
            ' Runs on every exit path of the RR run, including the early returns, closing the
            ' shared Communication instance.
            com.Close()
            logger.DebugFormat("シリアルポートのクローズ完了")
            logger.DebugFormat("EFunc_RRComm() End({0})", processed)

        End Try

        Return processed

    End Function

End Class
