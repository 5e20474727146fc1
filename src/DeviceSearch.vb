' A dialog that searches for unregistered devices through a TaskController, shows progress while
' the search runs, then lists the found devices in a grid so the user can pick one. On load, the
' form builds the Devices DataTable and the grid columns, binds them and calls Search. Search
' disables the buttons and queues a task, passing TaskCompletedEvent, TaskStartedEvent and
' TaskAbendedEvent as its callbacks. On completion, TaskCompletedEvent copies the
' TaskCtrl.SearchCtx dictionaries into rows. Register copies the chosen row's name, id and MAC
' address into the public properties, sets DialogUserResponse to Proceed and closes the form, so
' the caller reads the properties after the dialog closes.
Option Strict Off
Option Explicit On

Imports log4net
Imports System.Reflection
Imports System.Text.RegularExpressions

Public Class DeviceSearch
    Inherits PForm

    '-------------------------------------------------------------------------------
    '   定数定義
    '-------------------------------------------------------------------------------
    Private Enum ScreenMode
        ''' <summary>
        ''' ChangeScreenMode maps the modes to buttons: Searching disables all three, Selecting
        ''' enables all three, and Abended leaves only Retry and Cancel enabled.
        ''' </summary>
        Searching = 0
        Selecting = 1
        Abended = 2
    End Enum
    '-------------------------------------------------------------------------------
    '   メンバ変数定義
    '-------------------------------------------------------------------------------
    Private logger As ILog = LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)

    ''' <summary>
    ''' Search uses this for ControlCtx and AppendTask, and TaskCompletedEvent reads the search
    ''' results from its SearchCtx.
    ''' </summary>
    Private Property TaskCtrl As TaskController
    '-------------------------------------------------------------------------------
    '   プロパティ定義
    '-------------------------------------------------------------------------------
    ''' <summary>
    ''' 選択したデバイス名
    ''' </summary>
    Public Property DeviceName As String

    ''' <summary>
    ''' 選択したデバイスID
    ''' </summary>
    Public Property DeviceId As String

    ''' <summary>
    ''' 選択したデバイスのMACアドレス
    ''' </summary>
    Public Property DeviceAddress As String

    ''' <summary>
    ''' 画面動作モード
    ''' </summary>
    Private Property Mode As ScreenMode = ScreenMode.Abended

    ''' <summary>
    ''' グリッドのデバイス一覧を保持するデータテーブル
    ''' </summary>
    Private Property Devices As DataTable
    '-------------------------------------------------------------------------------
    'デバイス登録画面のコンストラクタ
    '-------------------------------------------------------------------------------
    Public Sub New(ByRef TaskController As TaskController)
        InitializeComponent()

        Me.TaskCtrl = TaskController

    End Sub
    Private Sub DeviceSearch_KeyUp(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        ' Cancel is disabled while Searching, so Escape does nothing until the search completes or
        ' fails.
        If e.KeyCode = Keys.Escape And btnCancel.Enabled = True Then
            logger.Debug("DeviceSearch_KeyUp")
            '閉じるボタンのクリック処理を呼び出す
            btnCancel_Click(sender, New System.EventArgs)
        End If
    End Sub
    ''' <summary>
    ''' InitDataset must come first, because Devices is Nothing until then and both SetDataSource
    ''' and Search's Devices.Clear depend on it.
    ''' </summary>
    Private Sub DeviceSearch_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        'データセットの初期化
        InitDataset()

        'グリッドの初期化
        InitGrid()

        'グリッドへデータセットをリンク
        gridDevice.SetDataSource(Devices)

        '列幅を最適化
        gridDevice.AutofitColumnWidth(True)

        ' These two controls only serve Button1_Click's pattern test and are hidden on every load.
        TextBox1.Visible = False
        Button1.Visible = False

        Search()
    End Sub

    Private Sub btnRegist_Click(sender As Object, e As EventArgs) Handles btnRegist.Click
        ' Only the first selected row is used, even if several are selected.
        Dim rows() = gridDevice.SelectedDataRows
        If rows.Length > 0 Then
            Dim drv As System.Data.DataRowView = rows(0)

            'デバイス名をチェック
            Dim sDeviceName As String = drv.Row("name")
            If Not DeviceNameCheck(sDeviceName) Then
                ' Key previewing is off while the confirmation is open and is restored once it
                ' returns, so this form's KeyUp handling is suspended during that dialog.
                Me.KeyPreview = False
                Using dlg As New MessageForm(MessageFormType.ConfirmMessage, "このデバイスは計測機器ではないかもしれません。" & vbCrLf & "登録を続けますか？")
                    dlg.ShowDialog()
                    Me.KeyPreview = True
                    If dlg.DialogUserResponse = DialogUserResponse.Cancel Then
                        ' Returning here leaves DialogUserResponse and the device properties
                        ' untouched, and the form stays open.
                        Return
                    End If
                End Using
            End If

            Me.DialogUserResponse = DialogUserResponse.Proceed

            ' These are set before Close so the caller can read them once the dialog closes.
            Me.DeviceName = drv.Row("name")
            Me.DeviceId = drv.Row("id")
            Me.DeviceAddress = drv.Row("macaddress")
            logger.InfoFormat("request regist device (DeviceId=[{0}] DeviceName=[{1}] DeviceAddress=[{2}])", Me.DeviceId, Me.DeviceName, Me.DeviceAddress)

            Me.Close()
        Else
            Using dlg As New MessageForm(MessageFormType.ErrorMessage, "デバイスを選択してください。")
                dlg.ShowDialog()
            End Using
        End If
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        ' The device properties are not touched, so they keep whatever values they already had.
        Me.DialogUserResponse = DialogUserResponse.Cancel
        Me.Close()
    End Sub

    Private Sub btnRetry_Click(sender As Object, e As EventArgs) Handles btnRetry.Click
        '再度検索処理を実行
        Search()
    End Sub

#Region "Private Methods"
    ''' <summary>
    ''' The first call creates six string columns; later calls only clear rows, so the columns are
    ''' added once. Only name, macaddress and id are filled by TaskCompletedEvent.
    ''' </summary>
    Private Sub InitDataset()
        If Not Devices Is Nothing Then
            Debug.WriteLine("DEVICE.Clear")
            Devices.Clear()
        Else
            Debug.WriteLine("DEVICE.New")
            Devices = New DataTable
            Devices.Columns.Add("name", GetType(System.String))
            Devices.Columns.Add("tekiyo", GetType(System.String))
            Devices.Columns.Add("exec_date", GetType(System.String))
            Devices.Columns.Add("biko", GetType(System.String))
            Devices.Columns.Add("macaddress", GetType(System.String))
            Devices.Columns.Add("id", GetType(System.String))

        End If
    End Sub

    ''' <summary>
    ''' Grid columns bind by field name to Devices; id is not displayed but stays in the row for
    ''' btnRegist_Click.
    ''' </summary>
    Private Sub InitGrid()
        With gridDevice
            .AddColumn("name", "名前", CellAlignment.Center, 0, 0)
            .AddColumn("macaddress", "アドレス", CellAlignment.Center, 0, 0)

            .InitStyle()
        End With
    End Sub

    Private Sub ChangeScreenMode(newMode As ScreenMode)

        Select Case newMode
            Case ScreenMode.Searching
                btnRegist.Enabled = False
                btnRetry.Enabled = False
                btnCancel.Enabled = False

            Case ScreenMode.Selecting
                btnRegist.Enabled = True
                btnRetry.Enabled = True
                btnCancel.Enabled = True

            Case ScreenMode.Abended
                btnRegist.Enabled = False
                btnRetry.Enabled = True
                btnCancel.Enabled = True
        End Select

        Me.Mode = newMode

    End Sub

    ''' <summary>
    ''' 未登録のデバイスの検索を開始する
    ''' </summary>
    Private Sub Search()
        ' The indicator is centred on the grid. For example, a 400x300 grid and a 64x64 indicator
        ' give Left = 200 - 32 = 168 and Top = 150 - 32 = 118. The Double result is rounded on
        ' assignment to Integer.
        ProgressBar.Value = 0
        Devices.Clear()

        Dim grid_width As Integer = gridDevice.Width
        Dim grid_height As Integer = gridDevice.Height

        Dim prg_width As Integer = PrgIndicator.Width
        Dim prg_height As Integer = PrgIndicator.Height

        PrgIndicator.Left = 0 + grid_width / 2 - prg_width / 2
        PrgIndicator.Top = 0 + grid_height / 2 - prg_height / 2

        ProgressBar.Left = PrgIndicator.Left
        ' The bar sits directly under the indicator.
        ProgressBar.Top = PrgIndicator.Top + PrgIndicator.Height

        ProgressBar.Value = 0
        ProgressBar.Visible = True

        ' Buttons are disabled before the task is queued, so Retry or Register cannot be pressed
        ' mid-search.
        ChangeScreenMode(ScreenMode.Searching)
        '検索中フラグをON
        TaskCtrl.ControlCtx.Increment(ControlEntry.SearchStart)
        ' The callbacks are passed in the order completed, started, abended.
        Me.TaskCtrl.AppendTask(Me, AddressOf TaskCompletedEvent, AddressOf TaskStartedEvent, AddressOf TaskAbendedEvent, Nothing)

    End Sub
    Private Function DeviceNameCheck(targetName As String) As Boolean
        Dim myReg As New Regex(CommonDefine.DeviceNameCheckPattern)
        ' IsMatch returns True if the pattern matches anywhere in the name, unless the pattern
        ' itself is anchored; a Nothing name makes Regex throw ArgumentNullException.
        Return myReg.IsMatch(targetName)
    End Function

#End Region '/Private Methods

#Region "Task events"
    Private Sub TaskStartedEvent()
        logger.Debug("TaskStartedEvent() start")
        lblStatusMessage.Text = "未登録のデバイスを検索しています・・・"
        Dim progressTimer As Timer = New Timer
        ' Every 500 ms the bar gains 4 while it is below 95: 0, 4, …, 92, 96. At 96 the timer
        ' disables itself, after 24 ticks (about 12 s).
        progressTimer.Interval = 500
        AddHandler progressTimer.Tick, Sub()
                                           ProgressBar.Value = If(ProgressBar.Value < 95, ProgressBar.Value + 4, ProgressBar.Value)
                                           ' If TaskCompletedEvent has already set 100, the next
                                           ' tick leaves the value alone and stops the timer.
                                           If ProgressBar.Value >= 95 Then progressTimer.Enabled = False

                                       End Sub
        progressTimer.Enabled = True
        PrgIndicator.Visible = True
        PrgIndicator.Start()
    End Sub

    Private Sub TaskCompletedEvent()

        logger.Debug("TaskCompletedEvent() start")
        ProgressBar.Value = 100
        Dim ctx As SearchContext = TaskCtrl.SearchCtx

        PrgIndicator.Stop()

        PrgIndicator.Visible = False
        ProgressBar.Visible = False
        ' The count comes from DeviceAddress, and DeviceName is indexed with the same keys, so
        ' each address key must also exist in DeviceName.
        lblStatusMessage.Text = String.Format("{0}個のデバイスを検出しました。", ctx.DeviceAddress.Keys.Count)

        For Each key As Object In ctx.DeviceAddress.Keys
            Dim newrow = Me.Devices.NewRow
            newrow("macaddress") = ctx.DeviceAddress(key)
            newrow("name") = ctx.DeviceName(key)
            ' The dictionary key becomes the device id that btnRegist_Click returns in DeviceId.
            newrow("id") = key
            logger.InfoFormat("found device (DeviceId=[{0}] DeviceName=[{1}] DeviceAddress=[{2}])", newrow("id"), newrow("name"), newrow("macaddress"))
            Me.Devices.Rows.Add(newrow)
        Next

        ' Widths are refitted now that rows exist; the refit at load only saw an empty table.
        gridDevice.AutofitColumnWidth(True)

        ChangeScreenMode(ScreenMode.Selecting)

        Me.CancelButton = Nothing
        Me.CancelButton = btnCancel

    End Sub

    Private Sub TaskAbendedEvent()
        logger.Debug("TaskAbendedEvent() start")
        ' Search has already cleared Devices, so the grid stays empty and Register remains
        ' disabled; Retry starts a new search.
        lblStatusMessage.Text = "デバイス検索中にエラーが発生しました。"
        PrgIndicator.Stop()
        PrgIndicator.Visible = False
        ProgressBar.Visible = False
        ChangeScreenMode(ScreenMode.Abended)
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        ' This checks TextBox1's text against the same pattern used by btnRegist_Click and shows
        ' the pattern and the result.
        Dim result As Boolean = DeviceNameCheck(TextBox1.Text)
        MsgBox("テキストの内容は定義パターン[" & CommonDefine.DeviceNameCheckPattern & "]にチェックした結果[" & result & "]となります")
    End Sub

#End Region '/Task events


End Class
