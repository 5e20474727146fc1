''' <summary>
''' Main window for managing paired devices and downloading the measurements stored on them. It is
''' driven by a screen-status state machine. Each button handler writes a request into TaskCtrl's
''' control context, appends a task with completed, started, abended and optional progress
''' callbacks, and moves ScreenStatus to a busy state. The callbacks hide the progress indicator,
''' rebuild the device or measurement table and move the status on again. Every assignment to
''' ScreenStatus raises ScreenStatusChanged, whose handler enables or disables the controls for that
''' state. The device list comes from DeviceContext merged with notes kept in an XML file, and
''' measurements are saved as CSV in one of two layouts chosen by the HR flag.
''' </summary>
Public Class MainWinEU
    Inherits BTComRelayApp.PForm

    ''' <summary>
    ''' Time-driven progress state for the bar. MaxMilliseconds is the expected total,
    ''' SpanMilliseconds the tick interval, and CurrentMilliseconds the time so far.
    ''' </summary>
    Private Class ProgressTimerState
        Public Property MaxMilliseconds As Integer = 5000 '*V103 * 無通信の場合予定表示時間
        Public Property SpanMilliseconds As Integer = 500 '*V103 * プログレスバー更新間隔(ms)
        Public Property CurrentMilliseconds As Integer = 0
        ''' <summary>
        ''' The parameterless form keeps the defaults: 5000 ms expected in total, ticking every 500
        ''' ms.
        ''' </summary>
        Public Sub New()

        End Sub

        ''' <summary>
        ''' Only the expected total is replaced. The tick interval stays at 500 ms, so a 30000 ms
        ''' total takes 60 ticks to reach 100%.
        ''' </summary>
        Public Sub New(ByVal MaxMsec As Integer)
            MaxMilliseconds = MaxMsec
        End Sub

    End Class

    ''' <summary>
    ''' The logger is obtained for the declaring type, so log entries from this window are grouped
    ''' under MainWinEU.
    ''' </summary>
    Private logger As log4net.ILog = log4net.LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)

    ''' <summary>
    ''' Event data for ScreenStatusChanged. The handler in this class reads the ScreenStatus
    ''' property rather than these two values.
    ''' </summary>
    Private Class ScreenStatusChangedEventArgs
        Inherits EventArgs

        Public Property PrevScreenStatus As MainWinEUScreenStatus
        Public Property CurrentScreenStatus As MainWinEUScreenStatus
        Public Sub New(ByVal PrevStatus As MainWinEUScreenStatus, ByVal CurrentStatus As MainWinEUScreenStatus)
            PrevScreenStatus = PrevStatus
            CurrentScreenStatus = CurrentStatus
        End Sub

    End Class

    ''' <summary>
    ''' Starts as DeviceSelect, but the Load handler assigns DeviceSelect again so that the handler
    ''' applies the initial button layout.
    ''' </summary>
    Private _ScreenStatus As MainWinEUScreenStatus = MainWinEUScreenStatus.DeviceSelect '--- 画面状態
    Private Event ScreenStatusChanged(ByVal sender As Object, ByVal e As ScreenStatusChangedEventArgs)
    ''' <summary>
    ''' The setter raises ScreenStatusChanged on every assignment, even when the value does not
    ''' change. That is what lets re-assigning DeviceSelect reapply the idle layout and clear the
    ''' measurement table.
    ''' </summary>
    Private Property ScreenStatus As MainWinEUScreenStatus
        Get
            Return _ScreenStatus
        End Get
        Set(value As MainWinEUScreenStatus)
            '*V101
            Dim ce As New ScreenStatusChangedEventArgs(value, _ScreenStatus)
            _ScreenStatus = value
            RaiseEvent ScreenStatusChanged(Me, ce)
        End Set
    End Property
    ''' <summary>
    ''' Created with the update-check URL at field initialisation. It is kept for the life of the
    ''' form, so UpdateCheckTaskComplete can read its result and show it as a dialog.
    ''' </summary>
    Private UpdateCheckForm As New UpdateCheck(CommonDefine.UpdateCheckFileUrl)
    ''' <summary>
    ''' A single controller serves every device operation. Its TaskInvoker loop is started once in
    ''' the Load handler, and each button queues work on it with AppendTask.
    ''' </summary>
    Private TaskCtrl As New TaskController
    ''' <summary>
    ''' Holds the entry dialog from an add-device request until AddDevice_Completed copies the typed
    ''' notes onto the new device row. Both the completed and abended paths reset it to Nothing.
    ''' </summary>
    Private DeviceEntryForm As DeviceEntry
    Private _Devices As DataTable
    Private _MeasuredValues As DataTable
    Private Property Devices As DataTable
        Get
            Return _Devices
        End Get
        Set(value As DataTable)
            _Devices = value
        End Set
    End Property
    Private Property MeasuredValues As DataTable
        Get
            Return _MeasuredValues
        End Get
        Set(value As DataTable)
            _MeasuredValues = value
        End Set
    End Property
    ''' <summary>
    ''' Exists only while a time-based progress indicator is active. SetProgressIndicator(False)
    ''' disposes it and sets it back to Nothing.
    ''' </summary>
    Private ProgressIndicatorTimer As System.Threading.Timer
    ''' <summary>
    ''' True selects the four-column layout (time, value, two flags) for the data grid and for CSV
    ''' export. False selects the three-column time/value/ID layout. HRCommDevice_Completed and
    ''' RRCommDevice_Completed flip it.
    ''' </summary>
    Private HR As Boolean = True

    Private Sub MainWin_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        logger.Info("MainWin_Load() start")
        '---ラベルを非表示に
        lblFormHeight.Visible = False
        lblFormWidth.Visible = False

        '* 最新チェック開始
        SetProgressIndicator(True, 10000)

        ' The update check runs on a pool task. The continuation also runs off the UI thread,
        ' which is why UpdateCheckTaskComplete marshals its work through Invoke.
        Task.Factory.StartNew(AddressOf UpdateCheckForm.CheckUpdate).ContinueWith(AddressOf UpdateCheckTaskComplete)

        '---起動時完了まちイベント定義
        InitDataset()
        InitGrid()

        '*V103 開発時は無効にする必要あり
        CopyDeviceInfo()

        LoadDeviceInfo()
        gridDevice.SetDataSource(Devices)
        gridDevice.AutofitColumnWidth(True)

        gridData.SetDataSource(MeasuredValues)
        gridData.AutofitColumnWidth(True)

        '--- Default ScreenStatus
        ScreenStatus = MainWinEUScreenStatus.DeviceSelect

        '--- タスクコントローラー初期化
        TaskCtrl.InitTaskController()

        '--- Begin TaskInvokation
        Dim t As New Task(AddressOf TaskCtrl.TaskInvoker)
        t.Start()


        logger.Info("MainWin_Load() end")
    End Sub

    Private Sub btnAddDevice_Click(sender As Object, e As EventArgs) Handles btnAddDevice.Click
        logger.Info("btnAddDevice_Click() start")
        ' The search dialog shares TaskCtrl. The device id it returns, not the MAC address, is
        ' what the pairing request uses.
        Dim DeviceFrm As New DeviceSearch(TaskCtrl)
        DeviceFrm.ShowDialog()

        If DeviceFrm.DialogUserResponse = DialogUserResponse.Proceed Then

            '分岐:デバイスを追加
            DeviceEntryForm = New DeviceEntry
            DeviceEntryForm.DeviceEntryMode = DeviceEntryFormMode.Insert
            DeviceEntryForm.DeviceName = DeviceFrm.DeviceName
            DeviceEntryForm.MacAddress = DeviceFrm.DeviceAddress
            DeviceEntryForm.ShowDialog()

            If DeviceEntryForm.DialogUserResponse = DialogUserResponse.Proceed Then

                '--- ペアリング開始
                logger.InfoFormat("register device (DeviceName=[{0}] DeviceAddress=[{1}])", DeviceEntryForm.DeviceName, DeviceEntryForm.MacAddress)
                ScreenStatus = MainWinEUScreenStatus.DeviceAdding
                ' Pairing gets a 30000 ms time-based bar. At the default 500 ms tick it reaches
                ' its 95% cap after 57 ticks.
                SetProgressIndicator(True, 30000)

                'キューを設定する
                TaskCtrl.ControlCtx.SetProperty(ControlEntry.PairingDevice, DeviceFrm.DeviceId, Nothing)
                TaskCtrl.ControlCtx.SetProperty(ControlEntry.PairingPIN, CommonDefine.DevicePairingPin, Nothing)
                TaskCtrl.ControlCtx.Increment(ControlEntry.PairingStart)
                TaskCtrl.AppendTask(Me, New TaskCompletedEventDelegate(AddressOf AddDevice_Completed), New TaskStartedEventDelegate(AddressOf AddDevice_Started), New TaskAbendedEventDelegate(AddressOf AddDevice_Abended), Nothing)

            End If
        End If
        logger.Info("btnAddDevice_Click() end")
    End Sub

    Private Sub btnEditDevice_Click(sender As Object, e As EventArgs) Handles btnEditDevice.Click
        logger.Info("btnEditDevice_Click() start")
        '分岐:デバイスを変更
        Dim SelectedRows() As Object = gridDevice.SelectedDataRows
        If SelectedRows.Length > 0 Then
            Dim dr As DataRowView = SelectedRows(0)
            Dim DeviceFrm As New DeviceEntry
            DeviceFrm.DeviceEntryMode = DeviceEntryFormMode.Modify
            DeviceFrm.DeviceName = dr.Item("name")
            DeviceFrm.Tekiyo = Nz(dr.Item("tekiyo"), String.Empty)
            DeviceFrm.Biko = Nz(dr.Item("biko"), String.Empty)
            DeviceFrm.MacAddress = dr.Item("macaddress")
            DeviceFrm.ShowDialog()
            If DeviceFrm.DialogUserResponse = DialogUserResponse.Proceed Then
                ' Edits change only the stored notes in the Devices table, and the whole table is
                ' then written back to the XML file. Pairing data is not touched.
                dr.Row.Item("tekiyo") = Nz(DeviceFrm.Tekiyo, String.Empty)
                dr.Row.Item("biko") = Nz(DeviceFrm.Biko, String.Empty)
                SaveDeviceXml()

                gridDevice.AutofitColumnWidth(True)
            End If
        Else
            Dim MessageForm As New MessageForm(MessageFormType.ErrorMessage, "デバイスを選択してください。")
            MessageForm.ShowDialog()
        End If
        logger.Info("btnEditDevice_Click() end")
    End Sub

    Private Sub btnRemoveDevice_Click(sender As Object, e As EventArgs) Handles btnRemoveDevice.Click
        logger.Info("btnRemoveDevice_Click() start")
        '分岐:デバイスを削除
        Dim SelectedRows() As Object = gridDevice.SelectedDataRows
        If SelectedRows.Length > 0 Then
            Dim dr As DataRowView = SelectedRows(0)
            ' Delete mode shows the device's current name and notes for confirmation. The removal
            ' itself happens only if the user proceeds.
            Dim DeviceFrm As New DeviceEntry With {
                .DeviceEntryMode = DeviceEntryFormMode.Delete,
                .DeviceName = dr.Item("name"),
                .Tekiyo = Nz(dr.Item("tekiyo"), String.Empty),
                .Biko = Nz(dr.Item("biko"), String.Empty)
                }
            DeviceFrm.ShowDialog()
            If DeviceFrm.DialogUserResponse = DialogUserResponse.Proceed Then
                ' No time limit is given, so no progress timer is created. Only the indicator
                ' animation runs until a delete callback hides it.
                SetProgressIndicator(True)
                ScreenStatus = MainWinEUScreenStatus.DeviceDeleting

                '--- デバイス削除開始
                TaskCtrl.ControlCtx.SetProperty(ControlEntry.DeleteDevice, dr.Item("id"), Nothing)
                TaskCtrl.ControlCtx.Increment(ControlEntry.DeleteStart)
                TaskCtrl.AppendTask(Me, New TaskCompletedEventDelegate(AddressOf DeleteDevice_Completed), New TaskStartedEventDelegate(AddressOf DeleteDevice_Started), New TaskAbendedEventDelegate(AddressOf DeleteDevice_Abended), Nothing)
            End If
        Else
            Dim MessageForm As New MessageForm(MessageFormType.ErrorMessage, "デバイスを選択してください。")
            MessageForm.ShowDialog()
        End If
        logger.Info("btnRemoveDevice_Click() end")
    End Sub

    Private Sub btnDownload_Click(sender As Object, e As EventArgs) Handles btnDownload.Click
        logger.Info("btnDownload_Click() start")
        '分岐:デバイスからデータをダウンロード
        Dim SelectedRows() As Object = gridDevice.SelectedDataRows
        If SelectedRows.Length > 0 Then
            Dim dr As DataRowView = SelectedRows(0)
            ' The chosen device's name and notes are copied into the header labels. They stay
            ' there while the measurements are shown and are cleared when the status returns to
            ' DeviceSelect.
            lblTargetDevice.Text = dr.Item("name")
            lblTargetTekiyo.Text = Nz(dr.Item("tekiyo"), String.Empty)
            lblTargetBiko.Text = Nz(dr.Item("biko"), String.Empty)
            '*V102
            ttMain.ToolTipTitle = dr.Item("name") & "の備考"
            ttMain.SetToolTip(lblTargetBiko, Nz(dr.Item("biko"), String.Empty))
            ' No time limit is passed, so the bar is moved only by HRCommDevice_Progress, which
            ' also sets its Maximum.
            SetProgressIndicator(True)
            ScreenStatus = MainWinEUScreenStatus.DeviceDownloading

            '--- HRCommモードに設定
            TaskCtrl.ControlCtx.SetProperty(ControlEntry.ConnectDevice, dr.Item("id"), Nothing)
            TaskCtrl.ControlCtx.Increment(ControlEntry.HRCommStart)

            '--- デバイス通信開始
            TaskCtrl.AppendTask(Me,
                                New TaskCompletedEventDelegate(AddressOf HRCommDevice_Completed),
                                New TaskStartedEventDelegate(AddressOf HRCommDevice_Started),
                                New TaskAbendedEventDelegate(AddressOf HRCommDevice_Abended),
                                New TaskProgressEventDelegate(AddressOf HRCommDevice_Progress))

        Else
            Dim MessageForm As New MessageForm(MessageFormType.ErrorMessage, "デバイスを選択してください。")
            MessageForm.ShowDialog()
        End If
        logger.Info("btnDownload_Click() end")
    End Sub

    Private Sub btnCsvExport_Click(sender As Object, e As EventArgs) Handles btnCsvExport.Click
        logger.Info("btnCsvExport_Click() start")
        ' FilterIndex 0 is treated by the dialog like 1, so CSV is the initial filter.
        Dim sfd As New SaveFileDialog()
        sfd.DefaultExt = "csv"
        sfd.Title = "保存先ファイル名を入力してください"
        sfd.Filter = "CSVファイル(*.csv)|*.csv|すべてのファイル(*.*)|*.*"
        sfd.FilterIndex = 0
        sfd.RestoreDirectory = True

        If sfd.ShowDialog() = DialogResult.OK Then
            Dim csvname = sfd.FileName

            'ファイルに書き込み
            '*V111 βへの出力用にファイル追加
            Dim devname As String = CombinePath(System.IO.Path.GetDirectoryName(csvname), IO.Path.GetFileNameWithoutExtension(csvname) & ".txt") '* V110

            '*V110 出力csv内容変更対応
            Dim bRc As Boolean = False
            ' The CSV layout follows whichever download last completed: HR for the four-column
            ' format, RR for the three-column one.
            If HR Then
                bRc = WriteCsv(csvname, devname)
            Else
                bRc = WriteCsv2(csvname, devname)
            End If

            If bRc Then
                ' The device grid is disabled while measurements are shown, so the selection is
                ' still the row chosen for the download. That row gets the save time as its
                ' last-saved date.
                Dim SelectedRows() As Object = gridDevice.SelectedDataRows
                If SelectedRows.Length > 0 Then
                    Dim dr As DataRowView = SelectedRows(0)
                    dr.Row.Item("exec_date") = Now
                    SaveDeviceXml()
                    gridDevice.AutofitColumnWidth(True)
                End If

                Dim MessageForm As New MessageForm(MessageFormType.ErrorMessage, "ファイルへの保存が完了しました。")
                MessageForm.ShowDialog()
                ' A successful save returns to DeviceSelect, which clears the measurements. After
                ' a failure the data stays on screen so the user can retry.
                ScreenStatus = MainWinEUScreenStatus.DeviceSelect
            Else
                Dim MessageForm As New MessageForm(MessageFormType.ErrorMessage, "通信データの保存時にエラーが発生しました。")
                MessageForm.ShowDialog()
            End If
        End If
        logger.Info("btnCsvExport_Click() end")
    End Sub

    Private Sub btnClearData_Click(sender As Object, e As EventArgs) Handles btnClearData.Click
        logger.Info("btnClearData_Click() start")
        ' Leaving MeasuredValuesShown for DeviceSelect makes the status handler clear
        ' MeasuredValues. That is the whole clear operation.
        ScreenStatus = MainWinEUScreenStatus.DeviceSelect
        logger.Info("btnClearData_Click() end")
    End Sub

    Private Sub btnQuit_Click(sender As Object, e As EventArgs) Handles btnQuit.Click
        logger.Info("btnQuit_Click() start")

        '* アクセス中は確認が必要
        If ScreenStatus = MainWinEUScreenStatus.DeviceAdding OrElse
            ScreenStatus = MainWinEUScreenStatus.DeviceDeleting OrElse
            ScreenStatus = MainWinEUScreenStatus.DeviceDownloading Then

            Dim MessageForm As New MessageForm(MessageFormType.ConfirmMessage, "デバイス処理中です。" & vbCrLf & "問題が発生している時以外はデバイス処理中に終了させないでください。" & vbCrLf & "アプリを終了しますか？")
            MessageForm.ShowDialog()
            '---OKならば終了
            If MessageForm.DialogUserResponse <> DialogUserResponse.Proceed Then
                Exit Sub
            End If

        End If

        Me.Close()
        logger.Info("btnQuit_Click() end")
    End Sub

    Private Sub gridDevice_RowDoubleClick(sender As Object, e As EventArgs) Handles gridDevice.RowDoubleClick
        logger.Info("gridDevice_RowDoubleClick() start")
        '分岐:デバイスを変更
        btnEditDevice_Click(sender, e)
        logger.Info("gridDevice_RowDoubleClick() end")
    End Sub

    Private Sub MainWinEU_ScreenStatusChanged(sender As Object, e As MainWinEU.ScreenStatusChangedEventArgs) Handles Me.ScreenStatusChanged
        ' The new layout is chosen from the current property value, which the setter has already
        ' updated before raising the event.
        Select Case ScreenStatus
            Case MainWinEUScreenStatus.DeviceSelect
                gridDevice.Enabled = True
                pictureMaskDeviceGrid.Visible = False
                ' Returning to device selection discards any downloaded measurements, so every
                ' path back to DeviceSelect also empties the data grid.
                MeasuredValues.Clear()
                btnAddDevice.Enabled = True
                btnEditDevice.Enabled = True
                btnRemoveDevice.Enabled = True
                btnDownload.Enabled = True
                btnDownload2.Enabled = True       '*V174
                lblTargetDevice.Text = String.Empty
                lblTargetTekiyo.Text = String.Empty
                lblTargetBiko.Text = String.Empty
                '*V102
                ttMain.SetToolTip(lblTargetBiko, String.Empty)
                btnClearData.Enabled = False
                btnCsvExport.Enabled = False
                btnQuit.Enabled = True
            Case MainWinEUScreenStatus.MeasuredValuesShown
                gridDevice.Enabled = False
                pictureMaskDeviceGrid.Visible = True
                ' An alpha of 50 gives a translucent gray mask over the disabled device grid.
                pictureMaskDeviceGrid.BackColor = Color.FromArgb(50, Color.Gray)

                btnAddDevice.Enabled = False
                btnEditDevice.Enabled = False
                btnRemoveDevice.Enabled = False
                btnDownload.Enabled = False
                btnDownload2.Enabled = False      '*V174
                btnClearData.Enabled = True
                btnCsvExport.Enabled = True
                btnQuit.Enabled = True
            ' While a device operation runs, every action button except Quit is disabled. Quit
            ' keeps its previous state so btnQuit_Click can still ask for confirmation.
            Case MainWinEUScreenStatus.DeviceDownloading, MainWinEUScreenStatus.DeviceAdding, MainWinEUScreenStatus.DeviceDeleting
                gridDevice.Enabled = False
                pictureMaskDeviceGrid.Visible = False

                btnAddDevice.Enabled = False
                btnEditDevice.Enabled = False
                btnRemoveDevice.Enabled = False
                btnDownload.Enabled = False
                btnDownload2.Enabled = False      '*V174
                btnClearData.Enabled = False
                btnCsvExport.Enabled = False
            Case Else
        End Select
    End Sub

    '---ユーザーコントロール群
    Private Sub MainWinEU_SizeChanged(sender As Object, e As EventArgs) Handles MyBase.SizeChanged
        ' Column widths and the indicator position depend on the grid sizes, so all three are
        ' recalculated on every resize.
        gridDevice.AutofitColumnWidth(True)
        gridData.AutofitColumnWidth(True)
        SetPrgIndicatorPos()
    End Sub

    '---データセットの初期化
    Private Sub InitDataset()
        ' On first use the tables are built. On later calls only their rows are cleared, so the
        ' columns and the grid bindings remain valid.
        If Devices Is Nothing Then
            Devices = New DataTable
            Devices.TableName = "devices"
            Devices.Columns.Add("name", GetType(String))
            Devices.Columns.Add("tekiyo", GetType(String))
            Devices.Columns.Add("exec_date", GetType(String))
            Devices.Columns.Add("biko", GetType(String))
            Devices.Columns.Add("macaddress", GetType(String))
            Devices.Columns.Add("assignedport", GetType(String))
            Devices.Columns.Add("id", GetType(String))
            ' Columns(4) is macaddress, so two device rows with the same MAC address cannot
            ' coexist in the table.
            Devices.PrimaryKey = New DataColumn() {Devices.Columns(4)}
        Else
            Devices.Clear()
        End If

        ' All columns are strings. The raw_* columns keep the undecoded fields for export, while
        ' display_* and reference_date hold what the grid shows.
        If MeasuredValues Is Nothing Then

            MeasuredValues = New DataTable()
            MeasuredValues.TableName = "measuredvalues"
            MeasuredValues.Columns.Add("reference_date", GetType(String))
            MeasuredValues.Columns.Add("display_value1", GetType(String))
            MeasuredValues.Columns.Add("display_value2", GetType(String))
            MeasuredValues.Columns.Add("display_value3", GetType(String))
            MeasuredValues.Columns.Add("raw_valued", GetType(String))
            MeasuredValues.Columns.Add("raw_value1", GetType(String))
            MeasuredValues.Columns.Add("raw_value2", GetType(String))
            MeasuredValues.Columns.Add("raw_value3", GetType(String))
            MeasuredValues.Columns.Add("raw_value4", GetType(String))
        Else
            MeasuredValues.Clear()
        End If

    End Sub

    '---グリッドの初期化
    Private Sub InitGrid()
        With gridDevice
            ' The balloon tooltip waits 3000 ms before appearing and stays 1000 ms. CustomTooltip
            ' supplies its text.
            .ToolTip.IsBalloon = True
            .ToolTip.InitialDelay = 3000
            .ToolTip.ReshowDelay = 5000
            .ToolTip.AutoPopDelay = 1000
            .ToolTip.ToolTipTitle = "備考の詳細"
            .ToolTip.ToolTipIcon = ToolTipIcon.Info
            ' Only name, date and note columns are shown. The macaddress, assignedport and id
            ' columns stay in the table for internal use.
            .AddColumn("name", "名前", CellAlignment.Center, 0, 0)
            .AddColumn("tekiyo", "適用", CellAlignment.Center, 0, 0)
            .AddColumn("exec_date", "最終保存日付", CellAlignment.Center, 0, 0)
            .AddColumn("biko", "備考", CellAlignment.Left, 0, 0)

            Dim ct As New CustomTooltip()
            ' Column 3 is the note column. The controller shows the full note, titled with the
            ' row's name, on mouse enter.
            .Columns(3).DataCell.AddController(ct)

            .InitStyle()
        End With

        With gridData
            ' This layout matches HR data. HRCommDevice_Completed rebuilds the same columns if an
            ' RR download replaced them.
            .AddColumn("reference_date", "時刻", CellAlignment.Center, 230, 0)
            .AddColumn("display_value1", "測定値", CellAlignment.Right, 150, 150)
            .AddColumn("display_value2", "排尿", CellAlignment.Right, 120, 120)
            .AddColumn("display_value3", "尿意", CellAlignment.Right, 120, 120)
            .InitStyle()
        End With
    End Sub

    ''' <summary>
    ''' A positive IndicatorMaxMilliseconds adds a timer that fills the bar over that time. With 0
    ''' only the animated indicator and an empty bar are shown, and progress callbacks are left to
    ''' move the bar. Passing False hides everything and disposes the timer.
    ''' </summary>
    Private Sub SetProgressIndicator(ByVal enabled As Boolean, Optional ByVal IndicatorMaxMilliseconds As Integer = 0)
        If enabled Then
            SetPrgIndicatorPos()
            PrgIndicator.Visible = True

            ' The bar is reset to a 0–100 scale on every start, because the progress callbacks may
            ' have left a different Maximum.
            ProgressBar1.Maximum = 100
            ProgressBar1.Value = 0
            ProgressBar1.Visible = True

            '*V103 * プログレスバー更新タイマー
            If (IndicatorMaxMilliseconds > 0) Then
                Dim tstate = New ProgressTimerState(IndicatorMaxMilliseconds)
                ' Due time 0 and period SpanMilliseconds: the first tick is immediate, then one every
                ' 500 ms by default.
                ProgressIndicatorTimer = New Threading.Timer(New Threading.TimerCallback(AddressOf ProgressIndicatorTimer_Tick), tstate, 0, tstate.SpanMilliseconds)
            End If

            PrgIndicator.Start()
        Else
            If ProgressIndicatorTimer IsNot Nothing Then
                ProgressIndicatorTimer.Dispose()
            End If
            ProgressIndicatorTimer = Nothing
            PrgIndicator.Stop()
            PrgIndicator.Visible = False
            ProgressBar1.Visible = False
        End If

    End Sub

    Private Sub SetPrgIndicatorPos()
        ' Centres the indicator over the data grid and places the bar just below it. For example,
        ' a grid 600 wide and an indicator 100 wide give Left = 300 - 50 = 250.
        Dim basew As Integer = gridData.Width
        Dim baseh As Integer = gridData.Height
        Dim prgw As Integer = PrgIndicator.Width
        Dim prgh As Integer = PrgIndicator.Height

        PrgIndicator.Left = 0 + basew / 2 - prgw / 2
        PrgIndicator.Top = 0 + baseh / 2 - prgh / 2

        ProgressBar1.Left = PrgIndicator.Left
        ProgressBar1.Top = PrgIndicator.Top + PrgIndicator.Height

    End Sub

    Private Sub LoadDeviceInfo()
        ' The device list comes from DeviceContext. The XML file only supplies the stored notes
        ' and last-saved date, matched by MAC address.
        Dim DeviceInfo As DataTable = Nothing
        Dim xmlReader As System.IO.StreamReader = Nothing

        Try
            ' A missing XML file is ignored here, so the device list is still built from
            ' DeviceContext with empty notes.
            Try
                xmlReader = New System.IO.StreamReader(New IO.FileStream(
                                                                       CombinePath(CommonDefine.ApplicationDataPath, CommonDefine.DeviceInfoXmlFilename),
                                                                       IO.FileMode.Open,
                                                                       IO.FileAccess.Read,
                                                                       IO.FileShare.ReadWrite))

                Dim dsxml As New DataSet
                dsxml.ReadXml(xmlReader)

                If dsxml.Tables("devices") IsNot Nothing Then
                    ' The table is copied so it no longer depends on the temporary DataSet. A file
                    ' without a devices table leaves DeviceInfo as Nothing.
                    DeviceInfo = dsxml.Tables("devices").Copy()
                End If
                dsxml = Nothing
            Catch ex As System.IO.FileNotFoundException
            End Try

            Devices.Rows.Clear()

            Dim DevCtx As New DeviceContext
            DevCtx.GetContext()
            ' Each DeviceContext entry is keyed by device id. The name, address and port come from
            ' three parallel tables under the same key.
            For Each device As DictionaryEntry In DevCtx.DeviceAddress
                logger.DebugFormat("Device [{0}:{1}]", device.Key, device.Value)
                Dim dr As DataRow = Devices.NewRow()

                dr.Item("name") = DevCtx.DeviceName.Item(device.Key)
                dr.Item("macaddress") = DevCtx.DeviceAddress.Item(device.Key)
                dr.Item("assignedport") = DevCtx.AsignedPort.Item(device.Key)
                dr.Item("id") = device.Key

                If Not IsNothing(DeviceInfo) Then
                    Dim rows() As DataRow = DeviceInfo.Select("macaddress='" & DevCtx.DeviceAddress.Item(device.Key) & "'")
                    ' If the XML exists but has no row for this MAC address, the notes and date
                    ' stay DBNull. The edit and download handlers map that to an empty string with
                    ' Nz.
                    If rows.Length > 0 Then
                        dr.Item("tekiyo") = rows(0).Item("tekiyo")
                        dr.Item("biko") = rows(0).Item("biko")
                        dr.Item("exec_date") = rows(0).Item("exec_date")
                    End If
                Else
                    dr.Item("tekiyo") = String.Empty
                    dr.Item("biko") = String.Empty
                End If
                ' Because of the primary key, a second device with the same MAC address makes Add
                ' throw. The general catch below only logs it, so later devices are not added.
                Devices.Rows.Add(dr)
            Next

        Catch ex As System.IO.FileNotFoundException
            Return
        Catch ex As Exception
            logger.Debug(ex)
            '---ロードエラー
        Finally

            If xmlReader IsNot Nothing Then
                xmlReader.Close()
            End If
            xmlReader = Nothing

        End Try


    End Sub

    Private Sub SaveDeviceXml()
        Dim xmlWriter As System.IO.StreamWriter = Nothing

        Try
            ' FileMode.Create truncates any existing file, so the table written here fully
            ' replaces the earlier contents.
            xmlWriter = New System.IO.StreamWriter(New IO.FileStream(
                                                                CombinePath(CommonDefine.ApplicationDataPath, CommonDefine.DeviceInfoXmlFilename),
                                                                IO.FileMode.Create,
                                                                IO.FileAccess.ReadWrite,
                                                                IO.FileShare.Read), CommonUtility.XmlEncoding)
            ' The schema is written with the data, so ReadXml in LoadDeviceInfo restores the
            ' devices table under the same name.
            Devices.WriteXml(xmlWriter, System.Data.XmlWriteMode.WriteSchema)
        Catch ex As Exception
            logger.Error(ex)
            '---セーブエラー()
        Finally
            If xmlWriter IsNot Nothing Then
                xmlWriter.Close()
            End If

        End Try

    End Sub


    Private Sub CopyDeviceInfo()
        Try


            'Vista以降
            Dim ApplicationCommonDataPath As String = System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
            ' The older data folder sits under a fixed company folder. The current one sits under
            ' Application.CompanyName. Both use the product name.
            Dim AppCommonPathBeta As String = CombinePath(CombinePath(ApplicationCommonDataPath, "トーマ株式会社"), Application.ProductName)
            Dim betaxml As String = CombinePath(AppCommonPathBeta, "device.txt")

            '* 確定版のデータフォルダパスを作成
            Dim ApplicationCommonPath As String = CombinePath(CombinePath(ApplicationCommonDataPath, Application.CompanyName), Application.ProductName)
            Dim xmlData As String = CombinePath(ApplicationCommonPath, "device.txt")

            ' Migration runs only when the older device.txt exists and the current one does not.
            ' On later starts the copied file blocks a second run, so local changes are never
            ' overwritten.
            If System.IO.File.Exists(betaxml) And Not System.IO.File.Exists(xmlData) Then
                System.IO.File.Copy(betaxml, xmlData)

                'V121 Xmlデータをコピー         
                betaxml = CombinePath(AppCommonPathBeta, CommonDefine.DeviceInfoXmlFilename)
                xmlData = CombinePath(ApplicationCommonPath, CommonDefine.DeviceInfoXmlFilename)

                '* v122
                If System.IO.File.Exists(xmlData) Then
                    System.IO.File.Delete(xmlData)
                End If

                If System.IO.File.Exists(betaxml) Then
                    System.IO.File.Copy(betaxml, xmlData)
                End If

            End If
        Catch ex As Exception
            logger.Debug(ex)
        End Try

    End Sub

    Private Function WriteCsv(ByVal csvname As String, ByVal devname As String) As Boolean
        Try
            ' The old file is deleted first, so the writer opened in append mode below starts from
            ' an empty file. If the delete fails, nothing is written and False is returned.
            If System.IO.File.Exists(csvname) Then
                System.IO.File.Delete(csvname)
            End If
        Catch ex As Exception
            logger.Debug(ex)
            Return False
        End Try

        Dim sb As New Text.StringBuilder()

        'タイトル行        
        sb.AppendLine("時刻,測定値,排尿,尿意")

        ' Starts at the default Date, so `ldt > Nothing` is false for the first row and no gap
        ' lines come before it.
        Dim ldt As Date
        For i = 0 To MeasuredValues.Rows.Count - 1
            Dim dr As DataRow = MeasuredValues.Rows(i)
            Dim tdt As Date = CommonUtility.ParseDateTime(dr.Item("raw_valued"))
            ' Timestamps are truncated to the minute for gap detection. The row itself is still
            ' written with its seconds.
            Dim tdt2 = New Date(tdt.Year, tdt.Month, tdt.Day, tdt.Hour, tdt.Minute, 0, 0)
            ' Missing minutes between rows get a time-only line. For example, previous 10:00 and
            ' current 10:03 give diff 3, and l runs 0 to 1, so lines for 10:01 and 10:02 are
            ' written before the 10:03 row.
            Dim diffminute As Integer = DateDiff(DateInterval.Minute, ldt, tdt2)
            If ldt > Nothing AndAlso diffminute > 1 Then
                For l As Integer = 0 To diffminute - 2
                    sb.AppendLine(DateAdd(DateInterval.Minute, l + 1, ldt).ToString("yy/MM/dd HH:mm:00"))
                Next
            End If
            sb.AppendFormatLine("{0},{1},{2},{3}", tdt.ToString("yy/MM/dd HH:mm:ss"), dr.Item("display_value1"), dr.Item("display_value2"), dr.Item("display_value3"))
            ldt = tdt2
        Next

        '書き込むファイルが既に存在している場合は、上書きする
        Dim sw As System.IO.StreamWriter = Nothing
        Try
            ' The second argument True means append, which is harmless here because the file was
            ' deleted above. A failure during the write returns False.
            sw = New System.IO.StreamWriter(csvname, True, CommonUtility.CsvEncoding)
            sw.Write(sb.ToString())
            'ファイルを閉じる
            sw.Close()
        Catch ex As Exception
            logger.Debug(ex)
            Return False
        Finally
            If sw IsNot Nothing Then
                sw.Close()
                sw = Nothing
            End If
        End Try
        Return True
    End Function

    '*V110
    '*   日付項目なし
    Private Function WriteCsv2(ByVal csvname As String, ByVal devname As String) As Boolean
        Try
            If System.IO.File.Exists(csvname) Then
                System.IO.File.Delete(csvname)
            End If
        Catch ex As Exception
            logger.Debug(ex)
            Return False
        End Try

        Dim sb As New Text.StringBuilder()

        'タイトル行        
        sb.AppendLine("時刻,測定値,ID")

        ' The RR layout writes one line per row with no gap filling. The second and third columns
        ' are the RR value and ID, as RRCommDevice_Completed stored them.
        For i = 0 To MeasuredValues.Rows.Count - 1
            Dim dr As DataRow = MeasuredValues.Rows(i)
            Dim tdt As Date = CommonUtility.ParseDateTime(dr.Item("raw_valued"))
            sb.AppendFormatLine("{0},{1},{2}", tdt.ToString("yy/MM/dd HH:mm:ss"), dr.Item("display_value1"), dr.Item("display_value2"))
        Next

        '書き込むファイルが既に存在している場合は、上書きする
        Dim sw As System.IO.StreamWriter = Nothing
        Try
            sw = New System.IO.StreamWriter(csvname, True, CommonUtility.CsvEncoding)
            sw.Write(sb.ToString())
            'ファイルを閉じる
            sw.Close()
        Catch ex As Exception
            logger.Debug(ex)
            Return False
        Finally
            If sw IsNot Nothing Then
                sw.Close()
                sw = Nothing
            End If
        End Try
        Return True
    End Function

    '---Completed/Started/Abendedコールバック
    Private Sub UpdateCheckTaskComplete()
        '*V101 * InvokeReruerd追加
        Me.Invoke(Sub()
                      ' The update check's indicator is hidden first. A positive result opens the
                      ' update dialog, and if the user proceeds the application restarts.
                      SetProgressIndicator(False)
                      If UpdateCheckForm IsNot Nothing AndAlso UpdateCheckForm.UpdateCheckResult Then
                          UpdateCheckForm.ShowDialog()

                          If UpdateCheckForm.DialogUserResponse = DialogUserResponse.Proceed Then
                              System.Windows.Forms.Application.Restart()
                          End If
                      End If
                  End Sub)
    End Sub

    Private Sub AddDevice_Completed(ByRef sender As Object, ByRef e As TaskEventArgs)
        logger.Debug("AddDevice_Completed() start")
        '------------------------------------
        '---- タスク終了(ペアリング成功)--- 
        '------------------------------------
        SetProgressIndicator(False)
        ' The device list is rebuilt from DeviceContext, which now contains the paired device. The
        ' notes typed at registration are then written onto the row with the same MAC address and
        ' saved.
        If DeviceEntryForm IsNot Nothing Then
            LoadDeviceInfo()
            '*V103 なぜかDeviceEntryFormのFormClosedが間に合わない場合があるもよう
            '*V103 なぜか更新できない場合があるので二重に処理。
            Dim targetdr() As DataRow = Devices.Select("macaddress='" & DeviceEntryForm.MacAddress & "'")
            If targetdr.Length > 0 Then
                targetdr(0).Item("tekiyo") = DeviceEntryForm.Tekiyo
                targetdr(0).Item("biko") = DeviceEntryForm.Biko
                SaveDeviceXml()
            End If
            '*V103
            gridDevice.AutofitColumnWidth(True)
        Else
            ' Reached only if DeviceEntryForm was cleared before pairing completed. The exception
            ' prevents the status reset below.
            Throw New System.NotImplementedException("デバイス登録時にフォームオブジェクトが取得できませんでした")
        End If
        ScreenStatus = MainWinEUScreenStatus.DeviceSelect
        '---解放
        DeviceEntryForm = Nothing
    End Sub

    Private Sub AddDevice_Started(ByRef sender As Object, ByRef e As TaskEventArgs)
        logger.Debug("AddDevice_Started() start")
        '------------------------------------
        '---- タスク開始(ペアリング開始) ---
        '------------------------------------
    End Sub

    Private Sub AddDevice_Abended(ByRef sender As Object, ByRef e As TaskEventArgs)
        logger.Debug("AddDevice_Abended() start")
        '------------------------------------
        '---- タスク終了(ペアリング異常終了) ---
        '------------------------------------
        SetProgressIndicator(False)
        ' On failure the entered notes are discarded with the form and nothing is saved.
        Dim MessageForm As New MessageForm(MessageFormType.ErrorMessage, "デバイス登録中にエラーが発生しました。")
        MessageForm.ShowDialog()
        ScreenStatus = MainWinEUScreenStatus.DeviceSelect
        '---解放
        DeviceEntryForm = Nothing
    End Sub

    Private Sub DeleteDevice_Completed(ByRef sender As Object, ByRef e As TaskEventArgs)
        logger.Debug("DeleteDevice_Completed() start")
        '------------------------------------
        '---- タスク終了(ペアリング成功)--- 
        '------------------------------------
        SetProgressIndicator(False)
        ' Reloading rebuilds the list without the removed device, and saving rewrites the XML so
        ' its stored notes are dropped as well.
        LoadDeviceInfo()
        SaveDeviceXml()
        gridDevice.AutofitColumnWidth(True)
        ScreenStatus = MainWinEUScreenStatus.DeviceSelect
    End Sub

    Private Sub DeleteDevice_Started(ByRef sender As Object, ByRef e As TaskEventArgs)
        logger.Debug("DeleteDevice_Started() start")
        '------------------------------------
        '---- タスク開始(ペアリング開始) ---
        '------------------------------------
    End Sub

    Private Sub DeleteDevice_Abended(ByRef sender As Object, ByRef e As TaskEventArgs)
        logger.Debug("DeleteDevice_Abended() start")
        '------------------------------------
        '---- タスク終了(ペアリング異常終了) ---
        '------------------------------------
        SetProgressIndicator(False)
        Dim MessageForm As New MessageForm(MessageFormType.ErrorMessage, "デバイス削除中にエラーが発生しました。")
        MessageForm.ShowDialog()
        ScreenStatus = MainWinEUScreenStatus.DeviceSelect
    End Sub

    '*V103 * プログレスバー更新
    Private Sub ProgressIndicatorTimer_Tick(ByVal state As Object)
        ' The timer callback runs on a thread-pool thread. The state object is the
        ' ProgressTimerState created for this timer, so each new timer starts counting from zero.
        Dim ProgressState As ProgressTimerState = DirectCast(state, ProgressTimerState)

        ProgressState.CurrentMilliseconds += ProgressState.SpanMilliseconds

        logger.DebugFormat("Progress {0}/{1}", ProgressState.CurrentMilliseconds, ProgressState.MaxMilliseconds)
        ' For example, with MaxMilliseconds 10000 and SpanMilliseconds 500, the
        ' fourth tick gives CurrentMilliseconds 2000 and 20%. From the 20th tick on, the value would
        ' pass 95 and is held at 95, so the bar never looks finished before the task actually
        ' ends.
        Dim PercentComplete As Integer = CInt(ProgressState.CurrentMilliseconds / ProgressState.MaxMilliseconds * 100)
        ' ProgressBar1 belongs to the UI thread, so the value is marshalled through Invoke when
        ' called from the timer thread.
        If Me.InvokeRequired Then
            Me.Invoke(Sub()
                          ProgressBar1.Value = If(PercentComplete > 95, 95, PercentComplete)
                      End Sub)
        Else
            ProgressBar1.Value = If(PercentComplete > 95, 95, PercentComplete)
        End If

    End Sub

    Private Sub HRCommDevice_Completed(ByRef sender As Object, ByRef e As TaskEventArgs)
        logger.Debug("HRCommDevice_Completed() start")

        '------------------------------------
        '---- タスク終了(通信成功)--- 
        '------------------------------------
        SetProgressIndicator(False)

        '---データグリッド初期化
        '---データセット化・データグリッドに設定'*V110
        If HR = False Then
            HR = True
            With gridData
                .ClearColumns()
                .AddColumn("reference_date", "時刻", CellAlignment.Center, 230, 0)
                .AddColumn("display_value1", "測定値", CellAlignment.Right, 150, 150)
                .AddColumn("display_value2", "排尿", CellAlignment.Right, 120, 120)
                .AddColumn("display_value3", "尿意", CellAlignment.Right, 120, 120)
            End With
        End If

        Dim HRTable As List(Of String) = TaskCtrl.HRResult
        If HRTable IsNot Nothing Then
            '先頭が答え
            For i = 1 To HRTable.Count - 1
                Dim zipRow As String = HRTable(i) 'Zip形式
                Dim zipRowCnt As String = zipRow.Substring(0 + 10, 3)
                If IsNumeric(zipRowCnt) = False Then zipRowCnt = 0
                Dim zipValuesStr As String = zipRow.Substring(13)
                For j = 0 To CInt(zipRowCnt) - 1
                    Dim zipValue As String = zipValuesStr.Substring(j * 21, 21)

                    ' A record is a 12-character timestamp, a 3-character value, two 1-character
                    ' flags and a 4-character field.
                    Dim zRawDate As String = zipValue.Substring(0, 12)
                    Dim zRawValue1 As String = zipValue.Substring(12, 3)
                    Dim zRawValue2 As String = zipValue.Substring(15, 1)
                    Dim zRawValue3 As String = zipValue.Substring(16, 1)
                    Dim zRawValue4 As String = zipValue.Substring(17, 4)

                    Dim zDate As Date = CommonUtility.ParseDateTime(zRawDate) '* V130

                    'データセット・データグリッド表示値の設定
                    Dim dr As DataRow = MeasuredValues.NewRow()

                    ' A flag of "0" becomes empty, so it is neither stored nor shown. IsNumeric
                    ' fails on the empty string, so display_value2 and display_value3 stay blank.
                    If zRawValue2 = "0" Then zRawValue2 = ""
                    If zRawValue3 = "0" Then zRawValue3 = ""
                    dr.Item("raw_valued") = zRawDate '''*V102
                    dr.Item("raw_value1") = zRawValue1
                    dr.Item("raw_value2") = zRawValue2
                    dr.Item("raw_value3") = zRawValue3
                    dr.Item("raw_value4") = zRawValue4
                    ' A timestamp that parses to the default Date shows an empty time. WriteCsv
                    ' still re-parses raw_valued for the exported time.
                    dr.Item("reference_date") = If(zDate > Nothing, zDate.ToString("yy/MM/dd HH:mm:ss"), String.Empty)
                    ' CInt removes leading zeros, so "045" displays as 45. A non-numeric field
                    ' displays as empty.
                    dr.Item("display_value1") = If(IsNumeric(zRawValue1), CInt(zRawValue1), String.Empty)
                    dr.Item("display_value2") = If(IsNumeric(zRawValue2), CInt(zRawValue2), String.Empty)
                    dr.Item("display_value3") = If(IsNumeric(zRawValue3), CInt(zRawValue3), String.Empty)

                    '---データセットに設定
                    MeasuredValues.Rows.Add(dr)

                Next
            Next

        End If
        '---データグリッドに設定	
        gridData.AutofitColumnWidth(True)
        '---ボタン等を設定

        ScreenStatus = MainWinEUScreenStatus.MeasuredValuesShown
        '---ダイアログ表示 	
    End Sub

    Private Sub HRCommDevice_Started(ByRef sender As Object, ByRef e As TaskEventArgs)
        logger.Debug("HRCommDevice_Started() start")
        '------------------------------------
        '---- タスク開始(通信開始) ---
        '------------------------------------
    End Sub

    Private Sub HRCommDevice_Abended(ByRef sender As Object, ByRef e As TaskEventArgs)
        logger.Debug("HRCommDevice_Abended() start")
        '------------------------------------
        '---- タスク終了(通信異常終了) ---
        '------------------------------------
        SetProgressIndicator(False)
        ' HR_NoData chooses between a "no data stored on the device" message and a general
        ' communication error that asks the user to check device power.
        Dim MessageForm As New MessageForm(MessageFormType.ErrorMessage,
                                           If(TaskCtrl.HR_NoData,
                                           "デバイスにデータが保存されていません。",
                                           "デバイス通信中にエラーが発生しました。" & vbCrLf & "デバイスの電源が入っているか確認してください。"))
        MessageForm.ShowDialog()
        ScreenStatus = MainWinEUScreenStatus.DeviceSelect
    End Sub

    Private Sub HRCommDevice_Progress(ByRef sender As Object, ByRef e As TaskEventArgs)
        logger.DebugFormat("HRCommDevice_Progress() start {0}/{1}", e.CurrentProgress, e.MaxProgress)
        '---プログレスバー表示
        ProgressBar1.Maximum = e.MaxProgress
        ProgressBar1.Value = e.CurrentProgress

    End Sub

    Private Sub RRCommDevice_Completed(ByRef sender As Object, ByRef e As TaskEventArgs)
        logger.Debug("RRCommDevice_Completed() start")

        '------------------------------------
        '---- タスク終了(通信成功)--- 
        '------------------------------------
        SetProgressIndicator(False)

        '---データグリッド初期化、構成はグループ×行
        '*V110
        If HR Then
            HR = False
            With gridData
                .ClearColumns()
                .AddColumn("reference_date", "時刻", CellAlignment.Center, 230, 0)
                .AddColumn("display_value1", "測定値", CellAlignment.Right, 150, 150)
                .AddColumn("display_value2", "ID", CellAlignment.Right, 150, 150)
            End With
        End If

        Dim RRTable As List(Of String) = TaskCtrl.RRResult
        If RRTable IsNot Nothing Then

            For i = 1 To RRTable.Count - 1
                Dim zipRow As String = RRTable(i)
                ' Each RR line holds a three-digit record count at offset 8, and 19-character
                ' records from offset 11. Each record is a 12-character timestamp, a 4-character
                ' ID and a 3-character value.
                Dim zipRowCnt As String = zipRow.Substring(0 + 8, 3)
                If IsNumeric(zipRowCnt) = False Then zipRowCnt = 0
                Dim zipValuesStr As String = zipRow.Substring(11)
                For j = 0 To CInt(zipRowCnt) - 1
                    Dim zipValue As String = zipValuesStr.Substring(j * 19, 19)
                    Dim zRawDate As String = zipValue.Substring(0, 12)
                    Dim zRawValue1 As String = zipValue.Substring(12, 4)
                    Dim zRawValue2 As String = zipValue.Substring(16, 3)
                    Dim zRawValue3 As String = ""

                    Dim zRawValue4 As String = ""
                    Dim zDate As Date = CommonUtility.ParseDateTime(zRawDate)

                    'データセット・データグリッド表示値の設定
                    Dim dr As DataRow = MeasuredValues.NewRow()

                    dr.Item("raw_valued") = zRawDate '''*V102
                    ' The fields are crossed on purpose: the 3-character value goes to raw_value1
                    ' and display_value1, and the 4-character ID goes to raw_value2 and
                    ' display_value2. WriteCsv2 then writes value before ID.
                    dr.Item("raw_value1") = zRawValue2
                    dr.Item("raw_value2") = zRawValue1 '''*V102
                    dr.Item("raw_value3") = zRawValue3
                    dr.Item("raw_value4") = zRawValue4
                    dr.Item("reference_date") = If(zDate > Nothing, zDate.ToString("yy/MM/dd HH:mm:ss"), String.Empty)
                    dr.Item("display_value1") = If(IsNumeric(zRawValue2), CInt(zRawValue2), String.Empty)       '*V130
                    ' The ID is kept as text without CInt, so leading zeros such as "0012" survive
                    ' into the grid and the CSV.
                    dr.Item("display_value2") = If(IsNumeric(zRawValue1), zRawValue1, String.Empty)
                    dr.Item("display_value3") = If(IsNumeric(zRawValue3), CInt(zRawValue3), String.Empty)    '*V130

                    '---データセットに設定	
                    MeasuredValues.Rows.Add(dr)

                Next
            Next
        End If
        '---データグリッドに設定	
        gridData.AutofitColumnWidth(True)
        '---ボタン等を設定
        ScreenStatus = MainWinEUScreenStatus.MeasuredValuesShown
        '---ダイアログ表示 	
    End Sub

    Private Sub RRCommDevice_Started(ByRef sender As Object, ByRef e As TaskEventArgs)
        logger.Debug("RRCommDevice_Started() start")
        '------------------------------------
        '---- タスク開始(通信開始) ---
        '------------------------------------
    End Sub

    Private Sub RRCommDevice_Abended(ByRef sender As Object, ByRef e As TaskEventArgs)
        logger.Debug("RRCommDevice_Abended() start")
        '------------------------------------
        '---- タスク終了(通信異常終了) ---
        '------------------------------------
        SetProgressIndicator(False)
        ' RR_NoData chooses the "no data" message over the general communication error.
        Dim MessageForm As New MessageForm(MessageFormType.ErrorMessage, If(TaskCtrl.RR_NoData, "デバイスにデータが保存されていません。", "デバイス通信中にエラーが発生しました。" & vbCrLf & "デバイスの電源が入っているか確認してください。"))
        MessageForm.ShowDialog()
        ScreenStatus = MainWinEUScreenStatus.DeviceSelect
    End Sub

    Private Sub RRCommDevice_Progress(ByRef sender As Object, ByRef e As TaskEventArgs)
        logger.DebugFormat("RRCommDevice_Progress() start {0}/{1}", e.CurrentProgress, e.MaxProgress)
        '---プログレスバー表示
        ProgressBar1.Maximum = e.MaxProgress
        ProgressBar1.Value = e.CurrentProgress

    End Sub

    Private Sub lblTitleDevice_Click(sender As Object, e As EventArgs) Handles lblTitleDevice.Click
        ' Opens the Windows printers folder from the Control Panel when the device-list title is
        ' clicked.
        Shell("CONTROL.EXE printers", AppWinStyle.NormalFocus)
    End Sub

    '*V174
    Private Sub btnDownload2_Click(sender As Object, e As EventArgs) Handles btnDownload2.Click
        logger.Info("btnDownload2_Click() start")
        Dim SelectedRows() As Object = gridDevice.SelectedDataRows
        If SelectedRows.Length > 0 Then
            Dim dr As DataRowView = SelectedRows(0)
            lblTargetDevice.Text = dr.Item("name")
            lblTargetTekiyo.Text = Nz(dr.Item("tekiyo"), String.Empty)
            lblTargetBiko.Text = Nz(dr.Item("biko"), String.Empty)
            '*V102
            ttMain.ToolTipTitle = dr.Item("name") & "の備考"
            ttMain.SetToolTip(lblTargetBiko, Nz(dr.Item("biko"), String.Empty))
            SetProgressIndicator(True)
            ScreenStatus = MainWinEUScreenStatus.DeviceDownloading

            '--- RRCommモードに設定
            TaskCtrl.ControlCtx.SetProperty(ControlEntry.ConnectDevice, dr.Item("id"), Nothing)
            ' Same flow as btnDownload_Click, but it increments the RR start entry and registers
            ' the RR callbacks, which parse the RR layout and set HR to False.
            TaskCtrl.ControlCtx.Increment(ControlEntry.RRCommStart)

            '--- デバイス通信開始
            TaskCtrl.AppendTask(Me,
                                New TaskCompletedEventDelegate(AddressOf RRCommDevice_Completed),
                                New TaskStartedEventDelegate(AddressOf RRCommDevice_Started),
                                New TaskAbendedEventDelegate(AddressOf RRCommDevice_Abended),
                                New TaskProgressEventDelegate(AddressOf RRCommDevice_Progress))

        Else
            Dim MessageForm As New MessageForm(MessageFormType.ErrorMessage, "デバイスを選択してください。")
            MessageForm.ShowDialog()
        End If
        logger.Info("btnDownload2_Click() end")
    End Sub

    Private Class CustomTooltip
        Inherits SourceGrid.Cells.Controllers.ToolTipText
        Public Sub New()
            MyBase.New()
        End Sub


        Public Overrides Sub OnMouseEnter(ByVal sender As SourceGrid.CellContext, ByVal e As EventArgs)
            MyBase.OnMouseEnter(sender, e)
            ' The name is read from column 0 of the hovered row so it can serve as the tooltip
            ' title.
            Dim name As Object = New SourceGrid.CellContext(DirectCast(sender.Grid, SourceGrid.DataGrid), New SourceGrid.Position(sender.Position.Row, 0)).Value

            ' An empty note is replaced by a single space, so the tooltip text is never empty.
            sender.Grid.ToolTipText = If(String.IsNullOrEmpty(sender.DisplayText), " ", sender.DisplayText)
            sender.Grid.ToolTip.ToolTipTitle = name & "の備考"
        End Sub
    End Class

End Class
