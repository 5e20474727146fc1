Imports BTComRelayApp

''' <summary>
''' The standard window (MainWinEU): its jobs as a user runs them.
''' </summary>
Public Class StandardWindowTests
    Implements IDisposable

    Private ReadOnly Window As MainWinEU

    Public Sub New()
        TestHost.Reset()
        Radio("001122334455,ABC12345,1234,1,COM3", "001122334466,ABC12346,1234,0,", "001122334477,Phone,1234,0,")
        WriteData("device.txt", "PairingEnd=", "Error=0,", "", "1,COM3,ABC12345,001122334455")
        Window = New MainWinEU()
    End Sub

    Private Sub Start()
        Window.Show()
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
    Public Sub J1_StartListsDevicesWithNotesAndLastSaveDate()
        IO.File.WriteAllText(IO.Path.Combine(DataPath, "deviceinfo.xml"), "<DocumentElement><devices><name>ABC12345</name><tekiyo>病棟A</tekiyo>" &
                             "<exec_date>2026/12/01 10:00:00</exec_date><biko>3階</biko><macaddress>001122334455</macaddress></devices></DocumentElement>")
        Start()
        Assert.Equal(1, Cells(DeviceGrid).RowCount)
        Assert.Equal({"ABC12345", "病棟A", "2026/12/01 10:00:00", "3階"}, Enumerable.Range(0, 4).Select(Function(c) CellText(DeviceGrid, 1, c)))
        Assert.Equal("名前", CellText(DeviceGrid, 0, 0))
        Assert.Empty(DeviceGrid.SelectedDataRows)
    End Sub

    ''' <summary>
    ''' Picks the named device in the search window once the search has listed the devices in range.
    ''' </summary>
    Private Sub RegisterFromSearch(name As String, listed As List(Of String))
        OnWindow(Of DeviceSearch)(Function(f)
                                      Dim grid As PDataGrid = Find(Of PDataGrid)(f, "gridDevice")
                                      If Not Find(Of Button)(f, "btnRegist").Enabled Then Return False
                                      listed.AddRange(Enumerable.Range(1, Cells(grid).RowCount).Select(Function(r) CellText(grid, r, 0)))
                                      Cells(grid).Rows(listed.IndexOf(name)).Selected = True
                                      Click(f, "btnRegist")
                                      Return True
                                  End Function)
    End Sub

    Private Sub EnterNotes(tekiyo As String, biko As String, Optional seen As List(Of String) = Nothing)
        OnWindow(Of DeviceEntry)(Function(f)
                                     seen?.AddRange({Find(Of TextBox)(f, "txtName").Text, Find(Of TextBox)(f, "txtTekiyo").Text})
                                     Find(Of TextBox)(f, "txtTekiyo").Text = tekiyo
                                     Find(Of TextBox)(f, "txtBiko").Text = biko
                                     Click(f, "btnRegist")
                                     Return True
                                 End Function)
    End Sub

    Private Sub WaitIdle()
        Pump(Function() Find(Of Button)(Window, "btnAddDevice").Enabled)
    End Sub

    Private Function DeviceInfoXml() As String
        Return IO.File.ReadAllText(IO.Path.Combine(DataPath, "deviceinfo.xml"))
    End Function

    <Fact>
    Public Sub J2_AddDevicePairsItGivesItAPortAndKeepsItsNotes()
        Start()
        Dim listed As New List(Of String)
        RegisterFromSearch("ABC12346", listed)
        EnterNotes("病棟B", "4階")
        Click(Window, "btnAddDevice")
        Pump(Function() Cells(DeviceGrid).RowCount = 2)
        WaitIdle()

        Assert.Equal({"ABC12346", "Phone"}, listed.OrderBy(Function(n) n))
        Assert.Contains("2,COM4,ABC12346,001122334466", ReadData("device.txt"))
        Assert.Contains("001122334466,ABC12346,1234,1,COM4", RadioState())
        Dim added As Integer = If(CellText(DeviceGrid, 1, 0) = "ABC12346", 1, 2)
        Assert.Equal({"ABC12346", "病棟B", "", "4階"}, Enumerable.Range(0, 4).Select(Function(c) CellText(DeviceGrid, added, c)))
        Assert.Contains("<biko>4階</biko>", DeviceInfoXml())
    End Sub

    <Fact>
    Public Sub J2_ANameUnlikeAMeasuringDeviceAsksFirstAndCancelRegistersNothing()
        Start()
        RegisterFromSearch("Phone", New List(Of String))
        Dim asked As Text.StringBuilder = Answer(proceed:=False)
        OnWindow(Of DeviceSearch)(Function(f)
                                      If asked.Length = 0 Then Return False
                                      Click(f, "btnCancel")
                                      Return True
                                  End Function)
        Click(Window, "btnAddDevice")
        Pump(300)

        Assert.StartsWith("このデバイスは計測機器ではないかもしれません。", asked.ToString())
        Assert.Equal(1, Cells(DeviceGrid).RowCount)
        Assert.Contains("001122334477,Phone,1234,0,", RadioState())
    End Sub

    <Fact>
    Public Sub J3_EditNotesByButtonOrDoubleClickSavesThem()
        Start()
        Cells(DeviceGrid).Rows(0).Selected = True
        EnterNotes("病棟C", "2階")
        Click(Window, "btnEditDevice")
        Assert.Contains("<tekiyo>病棟C</tekiyo>", DeviceInfoXml())

        ' A double-click on a data row opens the same dialog with that device.
        Dim seen As New List(Of String)
        EnterNotes("病棟D", "1階", seen)
        GetType(DataGridView).GetMethod("OnCellDoubleClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).
            Invoke(Cells(DeviceGrid), {New DataGridViewCellEventArgs(0, 0)})
        Assert.Equal({"ABC12345", "病棟C"}, seen)
        Assert.Equal("病棟D", CellText(DeviceGrid, 1, 1))
        Assert.Contains("<biko>1階</biko>", DeviceInfoXml())
    End Sub

    <Fact>
    Public Sub J4_RemoveDeviceUnpairsItAndDropsItFromTheList()
        Start()
        Cells(DeviceGrid).Rows(0).Selected = True
        OnWindow(Of DeviceEntry)(Function(f)
                                     Click(f, "btnRegist")
                                     Return True
                                 End Function)
        Click(Window, "btnRemoveDevice")
        Pump(Function() Cells(DeviceGrid).RowCount = 0)
        WaitIdle()

        Assert.DoesNotContain("ABC12345", ReadData("device.txt"))
        Assert.StartsWith("DeleteEnd=1" & vbCrLf & "Error=0,", ReadData("device.txt"))
        Assert.Contains("001122334455,ABC12345,1234,0,", RadioState())
    End Sub

    <Fact>
    Public Sub WithNoRowSelectedEditRemoveAndDownloadAskForADevice()
        Start()
        For Each button In {"btnEditDevice", "btnRemoveDevice", "btnDownload", "btnDownload2"}
            Dim message As Text.StringBuilder = Answer()
            Click(Window, button)
            Assert.Equal("デバイスを選択してください。", message.ToString())
        Next
    End Sub
End Class
