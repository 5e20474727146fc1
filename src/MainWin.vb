' Runs a tray-resident Windows Forms relay that watches a control file and turns each change of
' exactly one command entry into a Bluetooth or serial-port action. The file-watcher callback
' compares the freshly read control file against a saved baseline, clones the control and system
' contexts, and queues them. A background loop started at load dequeues one item at a time and
' dispatches it through a two-dimensional delegate table indexed by the changed command and the
' current Status. The handlers do discovery, pairing, device removal, connect, disconnect and
' transmit through the shared Communication object and write their outcome back through the
' context objects. Status is read and written by the UI side, the watcher callback and the worker
' loop; stopping the watcher clears the queue and closes the port.
Imports System.IO
Imports System.Reflection
Imports InTheHand.Net
Imports InTheHand.Net.Bluetooth
Imports InTheHand.Net.Sockets
Imports log4net
Imports System.Management
Imports System.Threading

Public Class MainWin

    Private logger As ILog = LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)

    ''' <summary>
    ''' A snapshot of the control and system contexts, taken when one command change is detected and
    ''' queued for the worker loop.
    ''' </summary>
    Class FunctionEventArg
        Property CtrlCtx() As CtrlContext
        Property SystemCtx() As SystemContext

        Public Sub New(cc As CtrlContext, sc As SystemContext)
            Me.CtrlCtx = cc
            Me.SystemCtx = sc
        End Sub
    End Class

    ''' <summary>
    ''' Signature shared by every table entry; a handler records its outcome in the passed contexts,
    ''' and a False return makes EventProcessor report the error and stop watching.
    ''' </summary>
    Private Delegate Function ControlFunctionDelegate(ByRef cc As CtrlContext, ByRef SystemCtx As SystemContext) As Boolean
    Private Delegate Sub AddHistoryTextDelegate(timestr As String, msg As String)
    Private Delegate Sub RefreshFormDelegate(sc As SystemContext)

    Private SyncLockObject As New Object

    ''' <summary>
    ''' Current communication phase, set by the handlers and by Start/StopFsWatcher. It also picks
    ''' the column of FunctionMatrix, so it decides which handler a command reaches.
    ''' </summary>
    Private Status As CommunicationStatus = CommunicationStatus.Stopped
    ''' <summary>
    ''' Live control-file state whose saved baseline is what ControlCommandChangedCount compares
    ''' each new read against.
    ''' </summary>
    Private CtrlCtx As New CtrlContext
    Private SystemCtx As New SystemContext
    ''' <summary>
    ''' Set only by the tray Quit item; while False, a user close of the window just minimizes it.
    ''' </summary>
    Private NotifyQuitUserRequest As Boolean = False

    ''' <summary>
    ''' Short aliases so the rows of FunctionMatrix line up; ERR rejects a command in the current
    ''' Status and NOP accepts it and does nothing.
    ''' </summary>
    Private ERR As ControlFunctionDelegate = AddressOf EFunc_ERR
    Private NOP As ControlFunctionDelegate = AddressOf EFunc_NOP
    Private A00 As ControlFunctionDelegate = AddressOf EFunc_SearchDevice
    Private B00 As ControlFunctionDelegate = AddressOf EFunc_PairingDevice
    Private C00 As ControlFunctionDelegate = AddressOf EFunc_Connect
    Private D00 As ControlFunctionDelegate = AddressOf EFunc_Disconnect
    Private E00 As ControlFunctionDelegate = AddressOf EFunc_Transmit
    Private F00 As ControlFunctionDelegate = AddressOf EFunc_DeleteDevice

    ''' <summary>
    ''' Row is the ControlCommand value and column the CommunicationStatus value. Rows 1 to 4 run
    ''' only in column 1; row 5 runs Disconnect in columns 4, 5 and 7 and does nothing in columns 1
    ''' and 6; row 6 runs Transmit only in column 5. Row 0 is ERR in every column. For example,
    ''' command 5 with Status 5 gives D00, while command 6 with Status 1 gives ERR.
    ''' </summary>
    Private FunctionMatrix As ControlFunctionDelegate(,) =
    {
        {ERR, ERR, ERR, ERR, ERR, ERR, ERR, ERR},
        {ERR, A00, ERR, ERR, ERR, ERR, ERR, ERR},
        {ERR, B00, ERR, ERR, ERR, ERR, ERR, ERR},
        {ERR, F00, ERR, ERR, ERR, ERR, ERR, ERR},
        {ERR, C00, ERR, ERR, ERR, ERR, ERR, ERR},
        {ERR, NOP, ERR, ERR, D00, D00, NOP, D00},
        {ERR, ERR, ERR, ERR, ERR, E00, ERR, ERR}
    }

    ''' <summary>
    ''' Work items from the watcher callback, read by TaskInvoker; enqueue, dequeue and clear all
    ''' lock the queue itself.
    ''' </summary>
    Private TaskQueue As New Queue(Of FunctionEventArg)

    ''' <summary>
    ''' Handle of the test program started from btnTestWin; it is closed or killed when this form
    ''' closes.
    ''' </summary>
    Private TestWin As Process = Nothing

    Public Sub New()
        MyBase.New()

        ' この呼び出しは、続けて Windows フォーム デザイナで必要です。
        InitializeComponent()

    End Sub

#Region " ComPort Relay Function "

    ''' <summary>
    ''' Shows the version in the title and starts the worker loop before the watcher, so a change
    ''' detected right away has a consumer.
    ''' </summary>
    Private Sub MainWin_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim version As String = System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString
        logger.InfoFormat("Program Start[{0}] Version {1} ", System.Reflection.Assembly.GetExecutingAssembly.Location, version)
        Me.Text = ApplicationTitle & " [" & version & "]"
        Me.NotifyIcon1.Text = ApplicationTitle
        Me.ContextMenuStrip1.Text = ApplicationTitle

        ' The task runs TaskInvoker's endless loop for the life of the process.
        Dim Tr As New Task(AddressOf Me.TaskInvoker)
        Tr.Start()

        RefreshForm(SystemCtx)
        RefreshNofityMenu()
        StartFsWatcher()
    End Sub

    Private Sub NotifyIcon1_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles NotifyIcon1.MouseDoubleClick
        Me.WindowState = FormWindowState.Normal
    End Sub

    Private Sub MainWin_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        StopFsWatcher()

        If SyncLockObject IsNot Nothing Then
            SyncLockObject = Nothing
        End If

        ' Asks the test program to close, waits up to 5000 ms, and kills it only if it is still
        ' running after that.
        If TestWin IsNot Nothing Then
            If TestWin.HasExited = False Then
                TestWin.CloseMainWindow()
                TestWin.WaitForExit(5000)
                If TestWin.HasExited = False Then
                    TestWin.Kill()
                End If
            End If
            TestWin = Nothing
        End If

        logger.InfoFormat("Program End({0})", e.CloseReason)
    End Sub

    ''' <summary>
    ''' Only a close from the window's own close button is turned into a minimize to the tray. Other
    ''' reasons, such as Application.Exit or Windows shutdown, let the form close.
    ''' </summary>
    Private Sub MainWin_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        If e.CloseReason = CloseReason.UserClosing AndAlso NotifyQuitUserRequest = False Then
            Me.WindowState = FormWindowState.Minimized
            ' The balloon tells the user to choose program exit from the right-click menu.
            ShowNotifyMessage("終了する場合は右クリックメニューからプログラム終了を選択してください")
            e.Cancel = True
        End If
    End Sub

    Private Sub itmQuit_Click(sender As Object, e As EventArgs) Handles itmQuit.Click

        ' Asks for confirmation before exiting; Cancel leaves the program running.
        If MsgBox("プログラムを終了してよろしいですか？", MsgBoxStyle.OkCancel, ApplicationTitle) = MsgBoxResult.Ok Then
            NotifyQuitUserRequest = True
            Application.Exit()
        End If

    End Sub

    Private Sub itmStart_Click(sender As Object, e As EventArgs) Handles itmStart.Click
        StartFsWatcher()
    End Sub
    Private Sub itmStop_Click(sender As Object, e As EventArgs) Handles itmStop.Click
        StopFsWatcher()
    End Sub

    ''' <summary>
    ''' Starts a new test process only when none exists or the previous one has exited; an exited
    ''' one is closed first so its handle is released.
    ''' </summary>
    Private Sub btnTestWin_Click(sender As Object, e As EventArgs) Handles btnTestWin.Click
        If (TestWin Is Nothing) OrElse (TestWin.HasExited) Then
            If TestWin IsNot Nothing Then
                TestWin.Close()
                TestWin = Nothing
            End If

            Dim psi As New ProcessStartInfo
            psi.FileName = "BTComRelayAppTest.exe"
            psi.WorkingDirectory = ApplicationDataPath
            psi.CreateNoWindow = True
            psi.WindowStyle = ProcessWindowStyle.Normal
            TestWin = Process.Start(psi)
        End If
    End Sub
#End Region

#Region " File System Watcher "
    ''' <summary>
    ''' Order matters: the watcher is set up, the file is read and the baseline saved before Status
    ''' goes to Idle. Raising events is enabled last, so no change event can arrive before a
    ''' baseline exists.
    ''' </summary>
    Private Sub StartFsWatcher()

        logger.Info("Control file Watcher Start")

        '
        ' Control File System watcher register
        '
        If CtrlCtx.InitFileWatcher(Me, AddressOf CtrlFileOnChangedP) = False Then
            ShowNotifyMessage("制御ファイルの監視でエラーが発生しました", ToolTipIcon.Error)
            StopFsWatcher()
            Exit Sub
        End If

        If CtrlCtx.GetContext = False Then
            ShowNotifyMessage("制御ファイルの読込みでエラーが発生しました", ToolTipIcon.Error)
            StopFsWatcher()
            Exit Sub
        End If

        ' Saves the file as just loaded as the baseline, so the first change event counts only
        ' entries edited after this point.
        CtrlCtx.BackupPropatyList()

        Interlocked.Exchange(Me.Status, CommunicationStatus.Idle)

        ShowNotifyMessage("制御ファイルの監視を開始しました", ToolTipIcon.None)

        ' May be reached from the worker thread, so the form update is marshaled to the UI thread
        ' when needed.
        If Me.InvokeRequired = True Then
            Me.Invoke(New RefreshFormDelegate(AddressOf RefreshForm), SystemCtx)
        Else
            RefreshForm(SystemCtx)
        End If
        RefreshNofityMenu()

        CtrlCtx.FSWatcher.EnableRaisingEvents = True

    End Sub
    ''' <summary>
    ''' Also called from EventProcessor on the worker thread when a handler fails. It closes an open
    ''' port and empties the queue, so items already queued are dropped rather than run against a
    ''' stopped watcher.
    ''' </summary>
    Private Sub StopFsWatcher()
        Interlocked.Exchange(Me.Status, CommunicationStatus.Stopped)

        If CtrlCtx IsNot Nothing Then
            If CtrlCtx.FSWatcher IsNot Nothing Then
                CtrlCtx.FSWatcher.EnableRaisingEvents = False
            End If
            CtrlCtx.ClearFileWatcher()
        End If

        Dim Communication As Communication = Communication.GetInstance()
        If Communication.IsOpen = True Then
            Communication.SerialPortClose()
        End If

        If Me.InvokeRequired = True Then
            Me.Invoke(New RefreshFormDelegate(AddressOf RefreshForm), SystemCtx)
        Else
            RefreshForm(SystemCtx)
        End If

        SyncLock TaskQueue
            TaskQueue.Clear()
        End SyncLock

        RefreshNofityMenu()

    End Sub

    ''' <summary>
    ''' Raised for each change of the control file. It classifies the new read by how many command
    ''' entries differ from the baseline: zero only refreshes the baseline, one is queued, and more
    ''' than one is a fatal error that stops watching.
    ''' </summary>
    Private Sub CtrlFileOnChangedP(source As Object, e As FileSystemEventArgs)

        logger.Debug("CtrlFileOnChanged Event Start")

        ' The live system context is reset for each change, so an error written below carries no
        ' result from an earlier command.
        SystemCtx.Clear()

        If CtrlCtx.GetContext() = False Then
            ' Reached when the file no longer parses into the known entries; the error is written
            ' out through SetContext before watching stops.
            SystemCtx.SetError(BTComRelayAppError.FatalError, "制御ファイルの読込みで整合性エラー（未定義の項目）が発生しました")
            SystemCtx.SetContext()
            ShowNotifyMessage(SystemCtx.ErrorText, ToolTipIcon.Error)
            StopFsWatcher()
            Exit Sub
        End If

        Dim cnt As Integer = CtrlCtx.ControlCommandChangedCount

        If cnt = 0 Then
            '
            ' no change propaty ( or initial status )
            '
            CtrlCtx.BackupPropatyList()
        Else
            ' Two commands changed in one write cannot be ordered, so the whole file is rejected.
            If cnt > 1 Then
                SystemCtx.SetError(BTComRelayAppError.FatalError, "制御ファイルの読込みで整合性エラー（変化項目の重複）が発生しました")
                SystemCtx.SetContext()
                ShowNotifyMessage(SystemCtx.ErrorText, ToolTipIcon.Error)
                StopFsWatcher()
                Exit Sub
            End If

            ' The clone is made before BackupPropatyList moves the baseline, so the queued
            ' snapshot is taken while the changed entry still differs from it.
            Dim fea As New FunctionEventArg(CtrlCtx.Clone, SystemCtx.Clone)
            CtrlCtx.BackupPropatyList()

            SyncLock TaskQueue
                TaskQueue.Enqueue(fea)
            End SyncLock

        End If

        logger.Debug("CtrlFileOnChanged Event end")

    End Sub

    ''' <summary>
    ''' Endless polling loop on the task started in Load. It takes one item at a time under the
    ''' queue lock and runs it outside the lock, so items run one after another in the order queued.
    ''' It sleeps WaitTimeTaskQueueLoop only when the queue is empty.
    ''' </summary>
    Private Sub TaskInvoker()
        Dim fea As FunctionEventArg
        While (True)
            fea = Nothing
            SyncLock TaskQueue
                If TaskQueue.Count > 0 Then
                    fea = TaskQueue.Dequeue
                End If
            End SyncLock

            If fea IsNot Nothing Then
                EventProcessor(fea)
            Else
                Thread.Sleep(WaitTimeTaskQueueLoop)
            End If
        End While
    End Sub

    ''' <summary>
    ''' Runs one queued change: picks the handler from FunctionMatrix, shows the request on the
    ''' form, runs the handler, and always writes the final system context and two history lines. A
    ''' False return or an exception is reported in a balloon and stops watching.
    ''' </summary>
    Public Sub EventProcessor(state As FunctionEventArg)

        logger.Debug("EventProcessor start")

        ' These locals hide the fields of the same names, so the handler works on the queued
        ' snapshot and not on contexts the watcher may already have changed.
        Dim CtrlCtx As CtrlContext = state.CtrlCtx
        Dim SystemCtx As SystemContext = state.SystemCtx
        ' Marks the start of execution; GetExecLap in Finally measures from here, while GetLap is
        ' a separate measure.
        SystemCtx.SetExecTime()

        Try
            logger.Info("CtrlFileOnChanged [File Modified Detected]")
            logger.Debug("----- ctrl.txt(CtrlFileOnChanged() Start) -----")
            logger.Debug(CtrlCtx.LastLoadPlainText)
            logger.Debug("-----")

            Dim CurrentCommand As ControlCommand = CtrlCtx.GetChangedCommand
            ' Uses the Status at the moment of dispatch; a handler that changes Status affects
            ' only later items.
            Dim df As ControlFunctionDelegate = FunctionMatrix(CurrentCommand, Status)

            SystemCtx.Command = CurrentCommand
            ' The value of the changed entry is kept as the request counter shown on the form and
            ' in history.
            SystemCtx.Counter = CtrlCtx.GetProperty(CurrentCommand, Nothing)
            SystemCtx.QueueCount = TaskQueue.Count

            ' The request is written out before the handler runs; Finally writes it again with
            ' SetContext once the handler has filled in the result.
            SystemCtx.SetContextRaw(False)

            If Me.InvokeRequired = True Then
                Me.Invoke(New RefreshFormDelegate(AddressOf RefreshForm), SystemCtx)
            Else
                RefreshForm(SystemCtx)
            End If

            logger.DebugFormat("Exec C:{0} S:{1} ==> {2}", CurrentCommand, Status, df.Method.Name)

            ' Handlers return True even for expected failures such as a missing device, having
            ' recorded the error in their own context. Only False ends watching here.
            If df.Invoke(CtrlCtx, SystemCtx) = False Then
                ShowNotifyMessage(SystemCtx.ErrorText, ToolTipIcon.Error)
                StopFsWatcher()
                logger.ErrorFormat(SystemCtx.ErrorText & " C:{0} S:{1}", CurrentCommand, Status)
            End If

        Catch ex As Exception
            ' A command that throws, such as one with no row in FunctionMatrix, ends as a False
            ' return does, and TaskInvoker goes on with the next one.
            logger.Error(ex)
            SystemCtx.SetError(BTComRelayAppError.FatalError, String.Format("システムエラーが発生しました({0})", ex.Message))
            ShowNotifyMessage(SystemCtx.ErrorText, ToolTipIcon.Error)
            StopFsWatcher()
        Finally
            ' The queue length is read again after the handler, so the saved context shows how
            ' many items are still waiting.
            SystemCtx.QueueCount = TaskQueue.Count
            SystemCtx.SetContext()
            logger.DebugFormat("Process Time {0}:{1}.{2,000}  Exec Time {3}:{4}.{5,000}",
                SystemCtx.GetLap.Minutes, SystemCtx.GetLap.Seconds, SystemCtx.GetLap.Milliseconds,
                SystemCtx.GetExecLap.Minutes, SystemCtx.GetExecLap.Seconds, SystemCtx.GetExecLap.Milliseconds)
            If Me.InvokeRequired = True Then
                Me.Invoke(New RefreshFormDelegate(AddressOf RefreshForm), SystemCtx)
                ' Two history lines per command: the request stamped with the start time, then the
                ' result stamped with the end time.
                Me.Invoke(New AddHistoryTextDelegate(AddressOf AddHistoryText), SystemCtx.FormatStartTime, SystemCtx.FormatRequest(True))
                Me.Invoke(New AddHistoryTextDelegate(AddressOf AddHistoryText), SystemCtx.FormatEndTime, SystemCtx.FormatResult(True))
            Else
                RefreshForm(SystemCtx)
                AddHistoryText(SystemCtx.FormatStartTime, SystemCtx.FormatRequest(True))
                AddHistoryText(SystemCtx.FormatEndTime, SystemCtx.FormatResult(True))
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Records a sequence error naming the command and Status in the system context. It returns
    ''' True, so watching goes on and the error reaches the user only through the saved context and
    ''' the history.
    ''' </summary>
    Private Function EFunc_ERR(ByRef cc As CtrlContext, ByRef sc As SystemContext) As Boolean
        sc.ErrorCode = BTComRelayAppError.SystemSequenceError
        sc.ErrorText = String.Format("システムシーケンスエラーが発生しました({0})({1})", sc.Command, Status)
        Return True
    End Function

    Private Function EFunc_NOP(ByRef cc As CtrlContext, ByRef sc As SystemContext) As Boolean
        logger.Debug("NOP")
        Return True
    End Function

    ''' <summary>
    ''' Discovers nearby devices and writes them to the search context numbered from 1. Those
    ''' numbers are the device numbers EFunc_PairingDevice later looks up. Status is SearchDevice
    ''' while it runs and Idle on every return that records a result.
    ''' </summary>
    Private Function EFunc_SearchDevice(ByRef cc As CtrlContext, ByRef sc As SystemContext) As Boolean

        Dim RetVal As Boolean = False

        logger.Debug("EFunc_SearchDevice() Start")

        Try

            Interlocked.Exchange(Me.Status, CommunicationStatus.SearchDevice)

            Dim SearchCtx As New SearchContext

            ' The end marker takes the value of the start entry that triggered the search, so a
            ' reader of the result can match it to its request.
            SearchCtx.SearchEnd = cc.GetProperty(ControlEntry.SearchStart, Nothing)

            Dim bdi() As BluetoothDeviceInfo = Nothing

            Try
                Using BC As New InTheHand.Net.Sockets.BluetoothClient

                    ' Up to 255 devices, with the authenticated, remembered and unknown flags of
                    ' the 32feet call all set to True.
                    bdi = BC.DiscoverDevices(255, True, True, True)
                End Using

                ' check : remembered device exist
                Dim ExistFlag As Boolean = False
                For Each dev As BluetoothDeviceInfo In bdi
                    ' A device whose name is still just its address has no resolved name yet. For
                    ' example, the name "00:11:22:33:44:55" loses its colons and equals the
                    ' address text "001122334455".
                    Dim CheckName = Replace(dev.DeviceName, ":", "")
                    logger.DebugFormat("DeviceName[{0}] CheckName[{1}] DeviceAddress[{2}] Eval[{3}]", dev.DeviceName, CheckName, dev.DeviceAddress, CheckName.Equals(dev.DeviceAddress.ToString))
                    If CheckName.Equals(dev.DeviceAddress.ToString) = True Then
                        ExistFlag = True
                        Exit For
                    End If
                Next

                If ExistFlag = True Then

                    ' Waits once before refreshing, and only when at least one unresolved name was
                    ' found, so a search with all names known costs no extra delay.
                    Thread.Sleep(WaitTimeWhenBDIRefresh)

                    For Each dev As BluetoothDeviceInfo In bdi
                        If Replace(dev.DeviceName, ":", "").Equals(dev.DeviceAddress.ToString) Then
                            logger.DebugFormat("{0} ===> Refresh", dev.DeviceName)
                            dev.Refresh()
                            logger.DebugFormat("===> {0}", dev.DeviceName)
                        End If
                    Next
                End If

            Catch ex As Exception
                ' Discovery failure is recorded as fatal in the search context, but the method
                ' returns True so watching continues and Status goes back to Idle.
                SearchCtx.SetError(BTComRelayAppError.FatalError, "Bluetoothデバイス検索中にエラーが発生しました", sc)
                SearchCtx.SetContext()
                logger.Error(ex)
                Interlocked.Exchange(Me.Status, CommunicationStatus.Idle)
                Return True
            End Try

            Dim ResultMemoStr As String = String.Empty
            If bdi IsNot Nothing Then
                ' Entries are 1-based. With two devices found, the memo gets the lines
                ' "1,name,address" and "2,name,address". With none found it stays empty and no
                ' entries are set.
                For cnt = 0 To bdi.Length - 1
                    SearchCtx.DeviceName(cnt + 1) = bdi(cnt).DeviceName
                    SearchCtx.DeviceAddress(cnt + 1) = bdi(cnt).DeviceAddress.ToString
                    ResultMemoStr &= String.Format("{0},{1},{2}{3}", cnt + 1, bdi(cnt).DeviceName, bdi(cnt).DeviceAddress, Environment.NewLine)
                Next
            End If
            sc.ResultMemo = ResultMemoStr

            SearchCtx.SetNoError(sc)
            SearchCtx.SetContext()
            Interlocked.Exchange(Me.Status, CommunicationStatus.Idle)
            RetVal = True
        Finally
            logger.DebugFormat("EFunc_SearchDevice() End({0})", RetVal)
        End Try

        Return RetVal
    End Function

    ''' <summary>
    ''' Looks up the device number from the control file in the device file and opens the serial
    ''' port bound to it. On success Status becomes InConnection, which is the column where
    ''' FunctionMatrix routes Transmit and Disconnect.
    ''' </summary>
    Private Function EFunc_Connect(ByRef cc As CtrlContext, ByRef sc As SystemContext) As Boolean

        Dim RetVal As Boolean = False

        logger.Debug("EFunc_Connect() Start")

        Try

            Interlocked.Exchange(Me.Status, CommunicationStatus.Connect)

            logger.Debug("----- ctrl.txt(EFunc_Connect() Start) -----")
            logger.Debug(cc.LastLoadPlainText)
            logger.Debug("-----")

            Dim CtlCtx As New ConnectContext
            CtlCtx.ConnectEnd = cc.GetProperty(ControlEntry.ConnectStart, Nothing)

            Dim DeviceNo As String = cc.GetProperty(ControlEntry.ConnectDevice, Nothing)

            Dim DevCtx As New DeviceContext
            DevCtx.GetContext()
            logger.Debug("----- device.txt(DeviceCtx.GetContext() Complete) -----")
            logger.Debug(DevCtx.LastLoadPlainText)
            logger.Debug("-----")
            ' Logged at Fatal level, so the requested number is written even when the log
            ' threshold drops Debug and Info output.
            logger.FatalFormat("DeviceNo(ctrl.txt/ConnectDevice)={0}", DeviceNo)

            For Each dn In DevCtx.DeviceName.Keys
                logger.DebugFormat("DeviceName[{0}:{1}]", dn, DevCtx.DeviceName(dn))
            Next

            For Each dn In DevCtx.AsignedPort.Keys
                logger.DebugFormat("AsignedPort[{0}:{1}]", dn, DevCtx.AsignedPort(dn))
            Next

            For Each dn In DevCtx.DeviceAddress.Keys
                logger.DebugFormat("DeviceAddress[{0}:{1}]", dn, DevCtx.DeviceAddress(dn))
            Next

            ' The port, name and address are all taken by the same device number, and come from
            ' the entries EFunc_PairingDevice appended.
            Dim PortName = DevCtx.AsignedPort(DeviceNo)
            Dim c As Communication = Communication.GetInstance
            c.PortName = PortName
            c.DeviceName = DevCtx.DeviceName(DeviceNo)
            c.DeviceAddress = DevCtx.DeviceAddress(DeviceNo)

            ' An open failure is passed on with the Communication object's own code and message;
            ' Status goes back to Idle and the method still returns True.
            If c.SerialPortOpen() = False Then
                CtlCtx.SetError(c.ErrorCode, c.ErrorMessage, sc)
                CtlCtx.SetContext()
                Interlocked.Exchange(Me.Status, CommunicationStatus.Idle)
                Return True
            End If

            sc.ResultMemo = String.Format("{0},{1},{2}", c.PortName, c.DeviceName, c.DeviceAddress)

            CtlCtx.SetNoError(sc)
            CtlCtx.SetContext()
            Interlocked.Exchange(Me.Status, CommunicationStatus.InConnection)
            RetVal = True
        Finally
            logger.DebugFormat("EFunc_Connect() End({0})", RetVal)
        End Try

        Return RetVal

    End Function

    ''' <summary>
    ''' Closes the port without checking whether it is open and always records success. Status ends
    ''' Idle.
    ''' </summary>
    Private Function EFunc_Disconnect(ByRef cc As CtrlContext, ByRef sc As SystemContext) As Boolean
        logger.Debug("EFunc_Disconnect() Start")
        Try
            Interlocked.Exchange(Me.Status, CommunicationStatus.Disconnect)

            Dim CtlCtx As New ConnectContext
            CtlCtx.DisconnectEnd = cc.GetProperty(ControlEntry.DisconnectStart, Nothing)

            Dim c As Communication = Communication.GetInstance
            c.SerialPortClose()
            CtlCtx.SetNoError(sc)
            CtlCtx.SetContext()
            Interlocked.Exchange(Me.Status, CommunicationStatus.Idle)
            Return True
        Finally
            logger.DebugFormat("EFunc_Disconnect() End({0})", EFunc_Disconnect)
        End Try
    End Function

    ''' <summary>
    ''' Sends the raw contents of the send file over the open port and stores the formatted request
    ''' and response. Every failure after the port check sets Status back to InConnection, so a
    ''' failed send leaves the connection usable for the next command.
    ''' </summary>
    Private Function EFunc_Transmit(ByRef cc As CtrlContext, ByRef sc As SystemContext) As Boolean

        Dim RetVal As Boolean = False

        logger.Debug("EFunc_Transmit() Start")

        Try

            Interlocked.Exchange(Me.Status, CommunicationStatus.DataTransmit)


            Dim RcvCtx As New RecvContext
            ' The receive result's end marker takes the value of the SendStart entry that
            ' triggered this send.
            RcvCtx.RecvEnd = cc.GetProperty(ControlEntry.SendStart, Nothing)

            Dim RecvType As String = cc.GetProperty(ControlEntry.RecvType, Nothing)

            Dim RequestDataString = String.Empty
            Dim ResponseDataString = String.Empty

            Dim c As Communication = Communication.GetInstance
            If c.IsOpen = True Then
                Dim sd As New SendContext
                Dim RawData As String = String.Empty
                Try
                    ' A read failure of the send file is recorded as CannotOpenSendText; the
                    ' exception is not passed on.
                    RawData = sd.ShareReadRaw
                Catch ex As Exception
                    RcvCtx.SetError(BTComRelayAppError.CannotOpenSendText, "send.txtがオープンできません", sc)
                    RcvCtx.SetContext()
                    Interlocked.Exchange(Me.Status, CommunicationStatus.InConnection)
                    Return True
                End Try


                ' RecvType from the control file is passed through to DoSequence with the raw
                ' text.
                If c.DoSequence(RawData, RecvType) = False Then
                    RcvCtx.SetError(c.ErrorCode, c.ErrorMessage, sc)
                    RcvCtx.SetContext()
                    Interlocked.Exchange(Me.Status, CommunicationStatus.InConnection)
                    Return True
                End If

                RequestDataString = CreateDataText(c.RequestData)
                ResponseDataString = CreateDataText(c.ResponseData)

                RcvCtx.ReceiveMessage = ResponseDataString

                sc.RequestMemo = RequestDataString
                sc.ResultMemo = ResponseDataString

                ' Request and response are appended to the log file only when the Log entry equals
                ' LogModeOn.
                If cc.GetProperty(ControlEntry.Log, Nothing).Equals(LogModeOn) Then
                    Dim lc As New LogContext
                    lc.AppendContext(RequestDataString)
                    lc.AppendContext(ResponseDataString)
                End If

            Else
                ' If the port was closed under an InConnection Status, Status is reset to Idle so
                ' only commands valid when idle are accepted.
                RcvCtx.SetError(BTComRelayAppError.ComPortNotOpened, "シリアルポートがオープンしていません", sc)
                RcvCtx.SetContext()
                Interlocked.Exchange(Me.Status, CommunicationStatus.Idle)
                Return True
            End If

            RcvCtx.SetNoError(sc)
            RcvCtx.SetContext()
            Interlocked.Exchange(Me.Status, CommunicationStatus.InConnection)
            RetVal = True
        Finally
            logger.DebugFormat("EFunc_Transmit() End({0})", RetVal)
        End Try

        Return RetVal

    End Function

    ''' <summary>
    ''' Unpairs a device listed in the device file and removes its entry. Unlike the other handlers
    ''' it never changes Status.
    ''' </summary>
    Private Function EFunc_DeleteDevice(ByRef cc As CtrlContext, ByRef SystemCtx As SystemContext) As Boolean

        Dim RetVal As Boolean = False

        logger.Debug("EFunc_DeleteDevice() Start")

        Try

            logger.Debug("----- ctrl.txt(EFunc_DeleteDevice() Start) -----")
            logger.Debug(cc.LastLoadPlainText)
            logger.Debug("-----")

            Dim DeviceNo As String = cc.GetProperty(ControlEntry.DeleteDevice, Nothing)

            Dim DevCtx As New DeviceContext
            DevCtx.GetContext()
            logger.Debug("----- device.txt(DeviceCtx.GetContext() Complete) -----")
            logger.Debug(DevCtx.LastLoadPlainText)
            logger.Debug("-----")
            logger.FatalFormat("DeviceNo(ctrl.txt/DeleteDevice)={0}", DeviceNo)

            For Each dn In DevCtx.DeviceName.Keys
                logger.DebugFormat("DeviceName[{0}:{1}]", dn, DevCtx.DeviceName(dn))
            Next

            For Each dn In DevCtx.AsignedPort.Keys
                logger.DebugFormat("AsignedPort[{0}:{1}]", dn, DevCtx.AsignedPort(dn))
            Next

            For Each dn In DevCtx.DeviceAddress.Keys
                logger.DebugFormat("DeviceAddress[{0}:{1}]", dn, DevCtx.DeviceAddress(dn))
            Next

            DevCtx.DeleteEnd = cc.GetProperty(ControlEntry.DeleteStart, Nothing)

            ' The device number must have an assigned port in the device file; otherwise nothing
            ' is unpaired.
            If DevCtx.AsignedPort.ContainsKey(DeviceNo) = False Then
                DevCtx.SetError(BTComRelayAppError.DeviceNoNotInDeviceFile, "削除するデバイスをdevice.txtから取得できませんでした", SystemCtx)
                DevCtx.SetContext()
                Return True
            End If

            ' Unpairing is done before the entry is removed, so a failed unpair leaves the device
            ' file entry in place.
            If BluetoothSecurity.RemoveDevice(BluetoothAddress.Parse(DevCtx.DeviceAddress(DeviceNo))) = False Then
                DevCtx.SetError(BTComRelayAppError.CannotRemoveBluetoothDevice, "Bluetoothデバイスを削除できませんでした", SystemCtx)
                DevCtx.SetContext()
                Return True
            End If

            DevCtx.RemoveDevice(DeviceNo)

            DevCtx.SetNoError(SystemCtx)
            DevCtx.SetContext()
            RetVal = True
        Finally
            logger.DebugFormat("EFunc_DeleteDevice() End({0})", RetVal)
        End Try

        Return RetVal
    End Function

    ''' <summary>
    ''' Pairs the device chosen by its number in the last search result, enables its serial service,
    ''' and waits for Windows to create a COM port for it. The device, address and port are then
    ''' appended to the device file for EFunc_Connect. Status is Pairing while it runs and Idle on
    ''' every recorded outcome.
    ''' </summary>
    Private Function EFunc_PairingDevice(ByRef cc As CtrlContext, ByRef sc As SystemContext) As Boolean

        Dim RetVal As Boolean = False

        logger.Debug("EFunc_PairingDevice() Start")

        Try
            Interlocked.Exchange(Me.Status, CommunicationStatus.Pairing)

            Dim PairingPIN As String = cc.GetProperty(ControlEntry.PairingPIN, Nothing)
            Dim DeviceNo As String = cc.GetProperty(ControlEntry.PairingDevice, Nothing)

            ' The request memo records the device number and PIN as "DeviceNo,PIN".
            sc.RequestMemo = String.Format("{0},{1}", DeviceNo, PairingPIN)

            Dim DevCtx As New DeviceContext()
            DevCtx.GetContext()
            DevCtx.PairingEnd = cc.GetProperty(ControlEntry.PairingStart, Nothing)

            Dim DeviceName As String = String.Empty
            Dim DeviceAddress As BluetoothAddress = Nothing
            Dim sctx As New SearchContext

            ' The number must exist in the search file, which EFunc_SearchDevice writes with
            ' 1-based numbers.
            If sctx.GetContext() AndAlso sctx.DeviceName.ContainsKey(DeviceNo) Then
                DeviceName = sctx.DeviceName(DeviceNo)
                DeviceAddress = BluetoothAddress.Parse(sctx.DeviceAddress(DeviceNo))
            Else
                DevCtx.SetError(BTComRelayAppError.PairingNoNotInSearchFile, "ペアリングするデバイスをsearch.txtから取得できませんでした", sc)
                DevCtx.SetContext()
                Interlocked.Exchange(Me.Status, CommunicationStatus.Idle)
                Return True
            End If

            Dim setReturnValue As Boolean = False
            Try
                ' An exception from SetPin is only logged and treated as a False result.
                setReturnValue = InTheHand.Net.Bluetooth.BluetoothSecurity.SetPin(DeviceAddress, PairingPIN)
            Catch ex As Exception
                logger.Debug(ex)
            End Try
            If setReturnValue = False Then
                DevCtx.SetError(BTComRelayAppError.CannotPairingBluetoothDeviceSetPIN, "ペアリング時にエラーが発生しました", sc)
                DevCtx.SetContext()

                Interlocked.Exchange(Me.Status, CommunicationStatus.Idle)
                Return True
            End If

            Dim PortName As String = String.Empty
            Dim WaitCount As Integer = 0

            ' ペアリング処理開始
            While True
                Dim bdi As BluetoothDeviceInfo = New BluetoothDeviceInfo(DeviceAddress)
                logger.DebugFormat("ペアリング処理ループ 開始 Authenticated={0}", bdi.Authenticated)

                ' Pairing is requested only when the device is not yet authenticated, so the retry
                ' pass skips straight to enabling the service.
                If bdi.Authenticated = False Then
                    logger.Debug("BDI.Authenticated = False Begin PairRequest()")
                    Dim PairRetval As Boolean = False
                    Try
                        PairRetval = InTheHand.Net.Bluetooth.BluetoothSecurity.PairRequest(DeviceAddress, PairingPIN)
                    Catch ex As Exception
                        logger.Debug(ex)
                    End Try
                    If PairRetval = False Then
                        DevCtx.SetError(BTComRelayAppError.CannotPairingBluetoothDevice, "ペアリング時にエラーが発生しました", sc)
                        DevCtx.SetContext()

                        Interlocked.Exchange(Me.Status, CommunicationStatus.Idle)
                        Return True
                    End If
                End If

                logger.Debug("SetServiceState() start")
                ' Waits before enabling the SerialPort service, which is what makes a COM port
                ' appear for the device.
                Thread.Sleep(WaitTimeBeforeServiceStateRequest)
                bdi.SetServiceState(BluetoothService.SerialPort, True)
                logger.Debug("SetServiceState() end")


                PortName = String.Empty
                ' Polls up to WaitCountWhenCOMPortSearchLoop times, sleeping
                ' WaitTimeWhenCOMPortSearchLoop between tries, and stops at the first non-empty
                ' port name.
                For i = 0 To WaitCountWhenCOMPortSearchLoop - 1
                    PortName = FindComPort(DeviceAddress.ToString)
                    If String.IsNullOrEmpty(PortName) = False Then
                        Exit For
                    End If
                    Thread.Sleep(WaitTimeWhenCOMPortSearchLoop)
                Next

                If String.IsNullOrEmpty(PortName) = True Then
                    logger.DebugFormat("COMポート未検出 {0}回目", WaitCount + 1)
                    If WaitCount < 1 Then
                        logger.Debug("ペアリング処理再実行")

                        WaitCount += 1
                        Continue While
                    Else
                        DevCtx.SetError(BTComRelayAppError.CannotFindComPort, "COMポートが検出できませんでした", sc)
                        DevCtx.SetContext()

                        Interlocked.Exchange(Me.Status, CommunicationStatus.Idle)
                        Return True
                    End If
                Else
                    logger.Debug("ペアリング処理ループ 終了")
                    Exit While
                End If

            End While

            ' The result memo is "name address port", separated by spaces.
            sc.ResultMemo = String.Format("{0} {1} {2}", DeviceName, DeviceAddress.ToString, PortName)

            DevCtx.AppendDevice(DeviceName, DeviceAddress.ToString, PortName)

            DevCtx.SetNoError(sc)
            DevCtx.SetContext()
            Interlocked.Exchange(Me.Status, CommunicationStatus.Idle)
            RetVal = True
        Finally
            logger.DebugFormat("EFunc_PairingDevice() End({0})", RetVal)
        End Try

        Return RetVal
    End Function

#End Region

#Region " Common Function "
    ''' <summary>
    ''' Shows a tray balloon titled with the application name; the icon defaults to none.
    ''' </summary>
    Public Sub ShowNotifyMessage(message As String, Optional bticon As ToolTipIcon = ToolTipIcon.None)
        Me.NotifyIcon1.BalloonTipIcon = bticon
        Me.NotifyIcon1.BalloonTipTitle = ApplicationTitle
        Me.NotifyIcon1.BalloonTipText = message
        Me.NotifyIcon1.ShowBalloonTip(5)
    End Sub

    ''' <summary>
    ''' Finds the COM port name of the Plug and Play serial port whose device ID ends in a segment
    ''' starting with the given Bluetooth address. It returns an empty string when nothing matches
    ''' or the query throws, and callers treat empty as not found.
    ''' </summary>
    Public Function FindComPort(DeviceAddress As String) As String

        Dim retval As String = String.Empty

        Try
            Using searcher = New ManagementObjectSearcher("SELECT * FROM Win32_PNPEntity WHERE ClassGuid='{4D36E978-E325-11CE-BFC1-08002BE10318}' AND Name LIKE '%(COM%)'"), results = searcher.Get
                For Each m As ManagementObject In results
                    logger.DebugFormat("DeviceID:{0} {1}", m.GetPropertyValue("DeviceID"), m.GetPropertyValue("PNPDeviceID"))
                    ' Only the last "&" part of PNPDeviceID is compared, and it must begin with
                    ' the address text.
                    Dim SplitArray() As String = Split(m.GetPropertyValue("PNPDeviceID"), "&")
                    logger.DebugFormat("array count:{0} [{1}]", IIf(Not IsNothing(SplitArray), SplitArray.Length, 0), IIf(Not IsNothing(SplitArray), SplitArray.Last, String.Empty))
                    If Not IsNothing(SplitArray) AndAlso SplitArray.Length > 0 AndAlso SplitArray.Last.StartsWith(DeviceAddress.ToString) Then
                        Dim portName As String = m.GetPropertyValue("Name")
                        logger.DebugFormat("Sampling PortName[{0}]", portName)
                        ' The port name is taken from the last "(" part of Name. For example,
                        ' "Some Port (COM5)" gives "COM5)", and removing ")" leaves "COM5".
                        Dim PortArray() As String = Split(portName, "(")
                        If PortArray.Last.StartsWith("COM") Then
                            retval = Replace(PortArray.Last, ")", "")
                            Exit For
                        End If
                    End If
                Next
            End Using
        Catch ex As Exception
            logger.Debug(ex)
        End Try
        Return retval
    End Function

    ''' <summary>
    ''' Touches controls directly, so callers on other threads marshal it through Invoke. Port,
    ''' device name and address show only while the port is open. Status shows as its number and
    ''' name, such as "(1)Idle".
    ''' </summary>
    Protected Sub RefreshForm(sc As SystemContext)

        Me.lblStatus.Text = String.Format("({0}){1}", CInt(Status), Status)
        Dim Communication As Communication = Communication.GetInstance
        Me.lblPortNo.Text = If(Communication.IsOpen, Communication.PortName, "")
        Me.lblDeviceName.Text = If(Communication.IsOpen, Communication.DeviceName, "")
        Me.lblDeviceAddress.Text = If(Communication.IsOpen, Communication.DeviceAddress, "")
        Me.lblLastRequestTime.Text = sc.FormatStartTime
        Me.lblLastRequest.Text = sc.FormatRequest(False)
        Me.lblLastResultTime.Text = sc.FormatEndTime
        Me.lblLastResult.Text = sc.FormatResult(False)
        Me.lblRequestMemo.Text = sc.RequestMemo
        Me.lblResultMemo.Text = sc.ResultMemo

    End Sub

    Protected Sub AddHistoryText(timestr As String, msg As String)
        Me.txtHistory.AppendText(timestr & " " & msg & Environment.NewLine)
    End Sub

    ''' <summary>
    ''' Start and Stop menu items are always opposite: only Stop is enabled while watching, and only
    ''' Start while Stopped.
    ''' </summary>
    Protected Sub RefreshNofityMenu()

        If Status = CommunicationStatus.Stopped Then
            itmStatus.ForeColor = Color.Red
            itmStatus.Text = "停止中"
            itmStart.Enabled = True
            itmStop.Enabled = False
        Else
            itmStatus.ForeColor = Color.Blue
            itmStatus.Text = "監視中"
            itmStart.Enabled = False
            itmStop.Enabled = True
        End If

    End Sub

#End Region

    Private Sub btnShowFolder_Click(sender As Object, e As EventArgs) Handles btnShowFolder.Click
        Dim psi As New ProcessStartInfo
        psi.FileName = "explorer.exe"
        psi.Arguments = ApplicationDataPath
        psi.CreateNoWindow = True
        psi.WindowStyle = ProcessWindowStyle.Normal
        Process.Start(psi)
    End Sub

    ''' <summary>
    ''' Opens the file named by LogContext, the same file EFunc_Transmit appends to, in Notepad.
    ''' </summary>
    Private Sub btnShowLog_Click(sender As Object, e As EventArgs) Handles btnShowLog.Click
        Dim psi As New ProcessStartInfo
        psi.FileName = "notepad.exe"
        psi.Arguments = New LogContext().ContextFilename
        psi.CreateNoWindow = True
        psi.WindowStyle = ProcessWindowStyle.Normal
        Process.Start(psi)
    End Sub

    ''' <summary>
    ''' Application.Exit closes the form with a reason other than UserClosing, so FormClosing does
    ''' not turn it into a minimize.
    ''' </summary>
    Private Sub btnQuit_Click(sender As Object, e As EventArgs) Handles btnQuit.Click
        Application.Exit()
    End Sub
End Class
