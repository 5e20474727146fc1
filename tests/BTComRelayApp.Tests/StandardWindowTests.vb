Imports BTComRelayApp

''' <summary>
''' The standard window (MainWinEU): its jobs as a user runs them.
''' </summary>
Public Class StandardWindowTests
    Implements IDisposable

    Private ReadOnly Window As MainWinEU

    Public Sub New()
        TestHost.Reset()
        ' Three devices in range: ABC12345 paired at COM3, ABC12346 unpaired with PIN 0042, and
        ' Phone, unpaired, whose name is unlike a measuring device.
        Radio("001122334455,ABC12345,1234,1,COM3", "001122334466,ABC12346,0042,0,", "001122334477,Phone,1234,0,")
        WriteData("device.txt", "PairingEnd=", "Error=0,", "", "1,COM3,ABC12345,001122334455")
        ' The window is built but not shown, so a test can prepare files and dialog answers before
        ' Start.
        Window = New MainWinEU()
    End Sub

    Private Sub Start()
        Window.Show()
        ' Start waits until the window is visible and device.txt has filled the device grid.
        Pump(Function() Window.Visible AndAlso Cells(DeviceGrid).RowCount > 0)
    End Sub

    Private ReadOnly Property DeviceGrid As PDataGrid
        Get
            Return Find(Of PDataGrid)(Window, "gridDevice")
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        Window.Dispose()
    End Sub

    <Fact>
    Public Sub StartListsDevicesWithNotesAndLastSaveDate()
        ' The device's row in deviceinfo.xml supplies the notes (tekiyo, biko) and the last save
        ' date shown in columns 1 to 3.
        IO.File.WriteAllText(IO.Path.Combine(DataPath, "deviceinfo.xml"), "<DocumentElement><devices><name>ABC12345</name><tekiyo>病棟A</tekiyo>" &
                             "<exec_date>2026/12/01 10:00:00</exec_date><biko>3階</biko><macaddress>001122334455</macaddress></devices></DocumentElement>")
        Start()
        ' RowCount counts data rows only. CellText's row 0 is the header, so data begins at
        ' CellText row 1.
        Assert.Equal(1, Cells(DeviceGrid).RowCount)
        Assert.Equal({"ABC12345", "病棟A", "2026/12/01 10:00:00", "3階"}, Enumerable.Range(0, 4).Select(Function(c) CellText(DeviceGrid, 1, c)))
        Assert.Equal("名前", CellText(DeviceGrid, 0, 0))
        ' No device is selected when the window starts.
        Assert.Empty(DeviceGrid.SelectedDataRows)
    End Sub

    ''' <summary>
    ''' Picks the named device in the search window once the search has listed the devices in range.
    ''' </summary>
    Private Sub RegisterFromSearch(name As String, listed As List(Of String))
        OnWindow(Of DeviceSearch)(Function(f)
                                      Dim grid As PDataGrid = Find(Of PDataGrid)(f, "gridDevice")
                                      ' Returning False while btnRegist is still disabled waits
                                      ' for the search to finish listing.
                                      If Not Find(Of Button)(f, "btnRegist").Enabled Then Return False
                                      ' CellText rows start at 1 after the header, while Rows is
                                      ' zero-based, so an index in listed is already the Rows
                                      ' index. The name must be listed, or Rows(-1) throws.
                                      listed.AddRange(Enumerable.Range(1, Cells(grid).RowCount).Select(Function(r) CellText(grid, r, 0)))
                                      Cells(grid).Rows(listed.IndexOf(name)).Selected = True
                                      Click(f, "btnRegist")
                                      Return True
                                  End Function)
    End Sub

    Private Sub EnterNotes(tekiyo As String, biko As String, Optional seen As List(Of String) = Nothing)
        OnWindow(Of DeviceEntry)(Function(f)
                                     ' seen records the name and notes the dialog opened with,
                                     ' before they are overwritten.
                                     seen?.AddRange({Find(Of TextBox)(f, "txtName").Text, Find(Of TextBox)(f, "txtTekiyo").Text})
                                     Find(Of TextBox)(f, "txtTekiyo").Text = tekiyo
                                     Find(Of TextBox)(f, "txtBiko").Text = biko
                                     Click(f, "btnRegist")
                                     Return True
                                 End Function)
    End Sub

    Private Sub WaitIdle()
        ' btnAddDevice is enabled again only once a background device job has finished.
        Pump(Function() Find(Of Button)(Window, "btnAddDevice").Enabled)
    End Sub

    Private Function DeviceInfoXml() As String
        Return IO.File.ReadAllText(IO.Path.Combine(DataPath, "deviceinfo.xml"))
    End Function

    <Fact>
    Public Sub AddDevicePairsItGivesItAPortAndKeepsItsNotes()
        ' The device's PIN is the setting DevicePairingPin of the tests' App.config, with its leading zero.
        Start()
        Dim listed As New List(Of String)
        ' The search lists only unregistered devices in range, ABC12346 and Phone, not the paired
        ' ABC12345.
        RegisterFromSearch("ABC12346", listed)
        EnterNotes("病棟B", "4階")
        Click(Window, "btnAddDevice")
        Pump(Function() Cells(DeviceGrid).RowCount = 2)
        WaitIdle()

        Assert.Equal({"ABC12346", "Phone"}, listed.OrderBy(Function(n) n))
        ' The new device takes number 2 and the next port, COM4, and is paired with its PIN 0042.
        Assert.Contains("2,COM4,ABC12346,001122334466", ReadData("device.txt"))
        Assert.Contains("001122334466,ABC12346,0042,1,COM4", RadioState())
        ' The grid order is not fixed, so the new row may be CellText row 1 or 2.
        Dim added As Integer = If(CellText(DeviceGrid, 1, 0) = "ABC12346", 1, 2)
        ' The date column stays empty until a download is saved for the device.
        Assert.Equal({"ABC12346", "病棟B", "", "4階"}, Enumerable.Range(0, 4).Select(Function(c) CellText(DeviceGrid, added, c)))
        Assert.Contains("<biko>4階</biko>", DeviceInfoXml())
    End Sub

    <Fact>
    Public Sub ANameUnlikeAMeasuringDeviceAsksFirstAndCancelRegistersNothing()
        Start()
        RegisterFromSearch("Phone", New List(Of String))
        ' Declining the warning about the name leaves the search dialog open, so it is cancelled
        ' once the question has been asked.
        Dim asked As Text.StringBuilder = Answer(proceed:=False)
        OnWindow(Of DeviceSearch)(Function(f)
                                      If asked.Length = 0 Then Return False
                                      Click(f, "btnCancel")
                                      Return True
                                  End Function)
        Click(Window, "btnAddDevice")
        ' After a short wait no row has been added, and Phone remains unpaired.
        Pump(300)

        Assert.StartsWith("このデバイスは計測機器ではないかもしれません。", asked.ToString())
        Assert.Equal(1, Cells(DeviceGrid).RowCount)
        Assert.Contains("001122334477,Phone,1234,0,", RadioState())
    End Sub

    <Fact>
    Public Sub EditNotesByButtonOrDoubleClickSavesThem()
        Start()
        Cells(DeviceGrid).Rows(0).Selected = True
        EnterNotes("病棟C", "2階")
        Click(Window, "btnEditDevice")
        ' Notes are written to deviceinfo.xml as soon as the dialog is confirmed.
        Assert.Contains("<tekiyo>病棟C</tekiyo>", DeviceInfoXml())

        ' A double-click on a data row opens the same dialog with that device.
        Dim seen As New List(Of String)
        EnterNotes("病棟D", "1階", seen)
        ' OnCellDoubleClick is protected, so it is invoked by reflection on column 0, row 0. The
        ' dialog opens with the notes saved just above.
        GetType(DataGridView).GetMethod("OnCellDoubleClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).
            Invoke(Cells(DeviceGrid), {New DataGridViewCellEventArgs(0, 0)})
        Assert.Equal({"ABC12345", "病棟C"}, seen)
        ' CellText row 1 is grid row 0, the device just edited.
        Assert.Equal("病棟D", CellText(DeviceGrid, 1, 1))
        Assert.Contains("<biko>1階</biko>", DeviceInfoXml())
    End Sub

    ''' <summary>
    ''' Selects the named device alone and confirms its removal.
    ''' </summary>
    Private Sub Remove(name As String)
        Cells(DeviceGrid).ClearSelection()
        ' First finds the CellText row by name, and subtracting 1 gives the zero-based Rows index.
        ' First throws if the name is absent.
        Cells(DeviceGrid).Rows(Enumerable.Range(1, Cells(DeviceGrid).RowCount).First(Function(r) CellText(DeviceGrid, r, 0) = name) - 1).Selected = True
        OnWindow(Of DeviceEntry)(Function(f)
                                     Click(f, "btnRegist")
                                     Return True
                                 End Function)
        Click(Window, "btnRemoveDevice")
    End Sub

    <Fact>
    Public Sub RemoveDeviceUnpairsItAndDropsItFromTheList()
        WriteData("device.txt", "PairingEnd=", "Error=0,", "", "1,COM3,ABC12345,001122334455", "2,COM5,Broken,0011")
        Start()
        ' A device whose address cannot be read fails to be removed, and the next removal still runs.
        Dim message As Text.StringBuilder = Answer()
        Remove("Broken")
        Pump(Function() message.Length > 0)
        ' The failed removal reports this message. Broken stays in the list, which is why one row
        ' remains after the next removal.
        Assert.Equal("デバイス削除中にエラーが発生しました。", message.ToString())
        WaitIdle()
        Remove("ABC12345")
        Pump(Function() Cells(DeviceGrid).RowCount = 1)
        WaitIdle()

        Assert.DoesNotContain("ABC12345", ReadData("device.txt"))
        ' DeleteEnd is 2 after two removals, the failed one included.
        Assert.StartsWith("DeleteEnd=2" & vbCrLf & "Error=0,", ReadData("device.txt"))
        Assert.Contains("001122334455,ABC12345,1234,0,", RadioState())
    End Sub

    <Fact>
    Public Sub WithNoRowSelectedEditRemoveAndDownloadAskForADevice()
        Start()
        For Each button In {"btnEditDevice", "btnRemoveDevice", "btnDownload", "btnDownload2"}
            ' The message collector is armed again for each click. Every button gives the same
            ' prompt and starts nothing.
            Dim message As Text.StringBuilder = Answer()
            Click(Window, button)
            Assert.Equal("デバイスを選択してください。", message.ToString())
        Next
    End Sub

    Private ReadOnly Property DataGrid As PDataGrid
        Get
            Return Find(Of PDataGrid)(Window, "gridData")
        End Get
    End Property

    Private Function GridRows(grid As PDataGrid) As String()
        ' Each data row becomes its cells joined by commas, skipping the header at CellText row 0.
        Return Enumerable.Range(1, Cells(grid).RowCount).Select(Function(r) String.Join(",", Enumerable.Range(0, Cells(grid).ColumnCount).Select(Function(c) CellText(grid, r, c)))).ToArray()
    End Function

    Private Function Download(button As String) As String
        Start()
        Cells(DeviceGrid).Rows(0).Selected = True
        Dim message As Text.StringBuilder = Answer()
        Click(Window, button)
        ' The download is finished once its message box has appeared and the window is idle again.
        Pump(Function() message.Length > 0)
        WaitIdle()
        Return message.ToString()
    End Function

    <Fact>
    Public Sub ScheduledDownloadRunsUpToTheSerialPortAndReportsTheDeviceError()
        ' The exchange fails at the serial port with the communication error, and no data rows are
        ' shown.
        Assert.StartsWith("デバイス通信中にエラーが発生しました。", Download("btnDownload"))
        Assert.Equal(0, Cells(DataGrid).RowCount)
    End Sub

    <Fact>
    Public Sub ResidualUrineDownloadRunsUpToTheSerialPortAndReportsTheDeviceError()
        Assert.StartsWith("デバイス通信中にエラーが発生しました。", Download("btnDownload2"))
    End Sub

    ''' <summary>
    ''' What the scheduled download hands the window after the serial exchange: the HR0 answer, then
    ''' each HR1 block of a 3-digit count at 10 and 21-character records from 13.
    ''' </summary>
    Private Sub ShowScheduledData()
        Start()
        Cells(DeviceGrid).Rows(0).Selected = True
        ' The answers go straight into the private controller's HRResult, and the completion
        ' handler is called by name, so no serial exchange takes place.
        Dim controller As TaskController = Member(Window, "TaskCtrl")
        ' Each 21-character record is a 12-digit time, a 3-digit value (045 shows as 45), then two
        ' digits for the last two columns, where 0 shows as empty. The first record gives "1," and
        ' the second ",2".
        controller.HRResult.AddRange({"[ACK] HR0002", "HR1000xxxx002" & "261201080000045100000" & "261201080300120020000"})
        CallMember(Window, "HRCommDevice_Completed", Nothing, Nothing)
    End Sub

    <Fact>
    Public Sub SaveWritesTheShownDataAsCsvWithEmptyMinutesAndStampsTheDevice()
        ShowScheduledData()
        Assert.Equal({"26/12/01 08:00:00,45,1,", "26/12/01 08:03:00,120,,2"}, GridRows(DataGrid))
        Dim csv As String = IO.Path.Combine(WorkPath, "hr.csv")
        SaveAs(csv)
        Dim message As Text.StringBuilder = Answer()
        Click(Window, "btnCsvExport")

        Assert.Equal("ファイルへの保存が完了しました。", message.ToString())
        ' The Shift_JIS CSV adds a time-only line for each missing minute between records: 08:00
        ' and 08:03 gain 08:01 and 08:02.
        Assert.Equal({"時刻,測定値,排尿,尿意", "26/12/01 08:00:00,45,1,", "26/12/01 08:01:00", "26/12/01 08:02:00", "26/12/01 08:03:00,120,,2"},
                     IO.File.ReadAllLines(csv, Text.Encoding.GetEncoding("shift_jis")))
        Assert.NotEqual("", CellText(DeviceGrid, 1, 2))
        Assert.Contains("<exec_date>", DeviceInfoXml())
        ' Saving stamps the device's date in the grid and in deviceinfo.xml, and then empties the
        ' data grid.
        Assert.Equal(0, Cells(DataGrid).RowCount)
    End Sub

    <Fact>
    Public Sub ResidualUrineDataShowsItsIdAndSavesInItsOwnLayout()
        Start()
        Cells(DeviceGrid).Rows(0).Selected = True
        Dim controller As TaskController = Member(Window, "TaskCtrl")
        ' A 3-digit count at 8 and 19-character records from 11: time, 4-digit ID, value.
        controller.RRResult.AddRange({"[ACK] RR0002", "RR100xxx002" & "2612010800000012045" & "2612010900000013120"})
        CallMember(Window, "RRCommDevice_Completed", Nothing, Nothing)
        ' Each 19-character record is a 12-digit time, a 4-digit ID and a 3-digit value. The ID
        ' keeps its leading zeros while the value drops them.
        Assert.Equal({"26/12/01 08:00:00,45,0012", "26/12/01 09:00:00,120,0013"}, GridRows(DataGrid))
        Assert.Equal("ID", CellText(DataGrid, 0, 2))

        Dim csv As String = IO.Path.Combine(WorkPath, "rr.csv")
        SaveAs(csv)
        Answer()
        Click(Window, "btnCsvExport")
        ' This layout adds no minute lines: 08:00 and 09:00 are written with nothing between them.
        Assert.Equal({"時刻,測定値,ID", "26/12/01 08:00:00,45,0012", "26/12/01 09:00:00,120,0013"}, IO.File.ReadAllLines(csv, Text.Encoding.GetEncoding("shift_jis")))
    End Sub

    <Fact>
    Public Sub ClearEmptiesTheDataAndFreesTheDeviceList()
        ShowScheduledData()
        ' While data is shown, adding a device is disabled. Clearing re-enables it and disables
        ' export, since nothing is left to save.
        Assert.False(Find(Of Button)(Window, "btnAddDevice").Enabled)
        Click(Window, "btnClearData")
        Assert.Equal(0, Cells(DataGrid).RowCount)
        Assert.True(Find(Of Button)(Window, "btnAddDevice").Enabled)
        Assert.False(Find(Of Button)(Window, "btnCsvExport").Enabled)
    End Sub

    <Fact>
    Public Sub QuitAsksFirstOnlyWhileTheWindowIsBusy()
        Start()
        ' The property setter is called by name to put the window in its downloading state without
        ' a real download.
        CallMember(Window, "set_ScreenStatus", MainWinEUScreenStatus.DeviceDownloading)
        Dim asked As Text.StringBuilder = Answer(proceed:=False)
        Click(Window, "btnQuit")
        Assert.StartsWith("デバイス処理中です。", asked.ToString())
        ' While busy, Quit asks first, and declining keeps the window open.
        Assert.True(Window.Visible)

        CallMember(Window, "set_ScreenStatus", MainWinEUScreenStatus.DeviceSelect)
        ' In the device-select state Quit closes without asking.
        Click(Window, "btnQuit")
        Assert.True(Window.IsDisposed OrElse Not Window.Visible)
    End Sub

    <Fact>
    Public Sub ANewerVersionOnTheUpdateServerOpensTheUpdateDialogAfterStartWithOrWithoutAChangeLog()
        ' Each pass builds and disposes its own window, once with a change log in the update file
        ' and once without.
        For Each changelog In {True, False}
            SetSetting("_UpdateCheckFileUrl", UpdateXml("9.9.9.9", changelog))
            Using updating As New MainWinEU()
                Dim shown As Boolean = False
                OnWindow(Of UpdateCheck)(Function(f)
                                             shown = True
                                             Click(f, "btnCancel")
                                             Return True
                                         End Function)
                updating.Show()
                Pump(Function() shown)
                ' The pass waits for the update dialog to close before its window is disposed.
                Pump(Function() Not Application.OpenForms.OfType(Of UpdateCheck)().Any())
            End Using
        Next
    End Sub

    <Fact>
    Public Sub AClickOnTheDeviceTitleOpensThePrinters()
        Start()
        ' The label's protected OnClick is called by name and starts CONTROL.EXE with "printers".
        Assert.Equal({"CONTROL.EXE printers"}, Started("CONTROL.EXE", Sub() CallMember(Find(Of Label)(Window, "lblTitleDevice"), "OnClick", EventArgs.Empty)))
    End Sub

    <Fact>
    Public Sub APairingThatFailsReportsTheRegistrationError()
        ' ABC12346's PIN is now 0000, which differs from the configured 0042. The pairing
        ' therefore fails with Error=107 in device.txt, and no row is added.
        Radio("001122334455,ABC12345,1234,1,COM3", "001122334466,ABC12346,0000,0,")
        Start()
        RegisterFromSearch("ABC12346", New List(Of String))
        EnterNotes("", "")
        Dim message As Text.StringBuilder = Answer()
        Click(Window, "btnAddDevice")
        Pump(Function() message.Length > 0)
        WaitIdle()

        Assert.Equal("デバイス登録中にエラーが発生しました。", message.ToString())
        Assert.Contains("Error=107,", ReadData("device.txt"))
        Assert.Equal(1, Cells(DeviceGrid).RowCount)
    End Sub
End Class
