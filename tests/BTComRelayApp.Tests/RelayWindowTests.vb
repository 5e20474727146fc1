Imports BTComRelayApp

''' <summary>
''' The relay window (MainWin, -v1): commands raised in ctrl.txt and the files they write.
''' </summary>
Public Class RelayWindowTests
    Implements IDisposable

    Private ReadOnly Window As MainWin

    Public Sub New()
        TestHost.Reset()
        ' Two devices in range: ABC12345 paired at COM3 and ABC12346 unpaired. As the RadioState
        ' checks below read them, the fields are address, name, PIN, a 0/1 paired flag and port.
        Radio("001122334455,ABC12345,1234,1,COM3", "001122334466,ABC12346,1234,0,")
        WriteData("device.txt", "PairingEnd=", "Error=0,", "", "1,COM3,ABC12345,001122334455")
        ' ctrl.txt exists before the window opens, so its content is the baseline that later
        ' writes are compared with.
        WriteData("ctrl.txt", "Log=0")
        Window = New MainWin()
        Window.Show()
        ' Monitoring starts with the window, so no test writes ctrl.txt before the tray status
        ' says it is running.
        Pump(Function() Monitoring)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Menu("itmStop").PerformClick()
        Window.Dispose()
    End Sub

    Private Function Menu(name As String) As ToolStripMenuItem
        Return Member(Window, name)
    End Function

    Private ReadOnly Property Monitoring As Boolean
        Get
            ' The tray menu's status text is the only running flag the tests read: "監視中" while
            ' monitoring, "停止中" when stopped.
            Return Menu("itmStatus").Text = "監視中"
        End Get
    End Property

    ''' <summary>
    ''' Writes ctrl.txt and waits until the command's result file holds the line.
    ''' </summary>
    Private Function Raise(resultFile As String, expected As String, ParamArray ctrl() As String) As String
        WriteData("ctrl.txt", ctrl)
        ' Returning the whole file lets callers assert on other lines of the same write, not only
        ' the awaited one.
        Pump(Function() ReadData(resultFile).Contains(expected))
        Return ReadData(resultFile)
    End Function

    <Fact>
    Public Sub MonitoringStartsWithTheWindowAndStopsAndStartsFromTheTrayMenu()
        Menu("itmStop").PerformClick()
        Assert.Equal("停止中", Menu("itmStatus").Text)
        WriteData("ctrl.txt", "SearchStart=1")
        Pump(1000)
        ' While stopped, a changed ctrl.txt runs nothing, and search.txt is still empty a second
        ' later.
        Assert.Equal("", ReadData("search.txt"))

        ' The file as it is at the start is the baseline, so only a later change runs a command.
        Menu("itmStart").PerformClick()
        Assert.True(Monitoring)
        ' SearchEnd echoes the SearchStart value, 2 here.
        Raise("search.txt", "SearchEnd=2", "SearchStart=2")
    End Sub

    <Fact>
    Public Sub ADuplicateEntryTwoChangedCommandsOrACommandThatFailsStopMonitoring()
        ' Two lines for one key are a duplicate entry. system.txt gets Error=1 with that message,
        ' and monitoring stops.
        Assert.Contains("Error=1,", Raise("system.txt", "（未定義の項目）", "SearchStart=1", "SearchStart=2"))
        Pump(Function() Not Monitoring)

        ' Log=0 before the restart gives a fresh baseline, so the next write changes two command
        ' entries at once.
        WriteData("ctrl.txt", "Log=0")
        Menu("itmStart").PerformClick()
        Assert.True(Monitoring)
        Assert.Contains("Error=1,", Raise("system.txt", "（変化項目の重複）", "SearchStart=1", "DeleteStart=1"))
        Pump(Function() Not Monitoring)
        ' Two commands changed in one write are refused together: monitoring stops and search.txt
        ' stays empty, so neither ran.
        Assert.Equal("", ReadData("search.txt"))

        ' The relay has no handler for a download command; the commands after it still run.
        Menu("itmStart").PerformClick()
        ' Against the baseline SearchStart=1, DeleteStart=1 left by the last write, only
        ' HRCommStart changes. It ends in the general system error and stops monitoring.
        Raise("system.txt", "Error=1,システムエラーが発生しました", "SearchStart=1", "DeleteStart=1", "HRCommStart=1")
        Pump(Function() Not Monitoring)
        Menu("itmStart").PerformClick()
        ' The restart takes HRCommStart=1 into the baseline, so only SearchStart changes and the
        ' search runs.
        Raise("search.txt", "SearchEnd=2", "SearchStart=2", "DeleteStart=1", "HRCommStart=1")
    End Sub

    <Fact>
    Public Sub SearchStartWritesEveryDeviceInRangeToSearchTxt()
        ' search.txt lists every device in range, paired or not, as number, name and address after
        ' the header and blank line.
        Dim search As String = Raise("search.txt", "SearchEnd=1", "SearchStart=1")
        Assert.StartsWith("SearchEnd=1" & vbCrLf & "Error=0," & vbCrLf & vbCrLf, search)
        Assert.Contains("1,ABC12345,001122334455" & vbCrLf, search)
        Assert.Contains("2,ABC12346,001122334466" & vbCrLf, search)
        ' The history box shows the request in FormatRequest's form, command 1 with counter 1.
        Pump(Function() Find(Of TextBox)(Window, "txtHistory").Text.Contains("(1)SearchStart{1}"))
        Assert.StartsWith("Command=1" & vbCrLf & "Error=0,", ReadData("system.txt"))
    End Sub

    <Fact>
    Public Sub PairingStartPairsTheSearchedDeviceAndAWrongPinLeavesItsError()
        WriteData("search.txt", "SearchEnd=1", "Error=0,", "", "1,ABC12346,001122334466")
        ' The prepared search.txt supplies device 1 for PairingDevice=1. PIN 9999 does not match
        ' the device's 1234, so device.txt carries Error=107 and the flag stays 0.
        Assert.Contains("Error=107,", Raise("device.txt", "PairingEnd=1", "PairingDevice=1", "PairingPIN=9999", "PairingStart=1"))
        Assert.Contains("001122334466,ABC12346,1234,0,", RadioState())

        ' With the right PIN the device is paired and takes the next number, 2, and the next port,
        ' COM4.
        Dim devices As String = Raise("device.txt", "PairingEnd=2", "PairingDevice=1", "PairingPIN=1234", "PairingStart=2")
        Assert.Contains("Error=0," & vbCrLf, devices)
        Assert.Contains("1,COM3,ABC12345,001122334455" & vbCrLf & "2,COM4,ABC12346,001122334466" & vbCrLf, devices)
        Assert.Contains("001122334466,ABC12346,1234,1,COM4", RadioState())
    End Sub

    <Fact>
    Public Sub DeleteStartUnpairsTheDeviceAndDropsItFromDeviceTxt()
        Dim devices As String = Raise("device.txt", "DeleteEnd=1", "DeleteDevice=1", "DeleteStart=1")
        ' Deleting the only device leaves device.txt as its header alone and sets the radio's
        ' paired flag to 0.
        Assert.Equal("DeleteEnd=1" & vbCrLf & "Error=0," & vbCrLf & vbCrLf, devices)
        Assert.Contains("001122334455,ABC12345,1234,0,", RadioState())
    End Sub

    <Fact>
    Public Sub ConnectStartRunsUpToOpeningThePortAndDisconnectWithoutALinkDoesNothing()
        ' The connect runs up to opening the port and ends with Error=203 in connect.txt.
        Assert.Contains("Error=203,", Raise("connect.txt", "ConnectEnd=1", "ConnectDevice=1", "ConnectStart=1"))
        ' Against the baseline ConnectDevice=1, ConnectStart=1, only DisconnectStart changes. With
        ' no link it completes as command 5 without error and writes no DisconnectEnd.
        Assert.StartsWith("Command=5" & vbCrLf & "Error=0,", Raise("system.txt", "Command=5", "ConnectDevice=1", "ConnectStart=1", "DisconnectStart=1"))
        Assert.DoesNotContain("DisconnectEnd", ReadData("connect.txt"))
    End Sub

    <Fact>
    Public Sub SendStartWithoutAConnectionIsASequenceError()
        WriteData("send.txt", "HR0")
        ' RecvType and Log are parameters, so SendStart is the one changed command. system.txt
        ' first records command 6, and then Error=2 names the command and the Idle state.
        Dim system As String = Raise("system.txt", "Command=6", "SendStart=1", "RecvType=1", "Log=1")
        Pump(Function() ReadData("system.txt").Contains("Error=2,"))
        Assert.Contains("Error=2,システムシーケンスエラーが発生しました(SendStart)(Idle)", ReadData("system.txt"))
        Assert.Equal("", ReadData("recv.txt"))
    End Sub

    <Fact>
    Public Sub ClosingHidesToTheTrayProgramQuitAsksFirstAndTheButtonsStartTheirPrograms()
        Window.Close()
        ' Closing only hides the window to the tray, with a balloon telling how to quit.
        Assert.False(Window.IsDisposed)
        Assert.StartsWith("終了する場合は", CType(Member(Window, "NotifyIcon1"), NotifyIcon).BalloonTipText)

        Dim asked As Text.StringBuilder = AnswerMsgBox(DialogResult.Cancel)
        Menu("itmQuit").PerformClick()
        Assert.Equal("プログラムを終了してよろしいですか？", asked.ToString())
        ' Cancel on the quit question keeps the window alive.
        Assert.False(Window.IsDisposed)

        ' The log button opens log.txt of the data folder in notepad, and the folder button opens
        ' the data folder in explorer.
        Assert.Equal({"notepad.exe " & IO.Path.Combine(DataPath, "log.txt")}, Started("notepad.exe", Sub() Click(Window, "btnShowLog")))
        Assert.Equal({"explorer.exe " & DataPath}, Started("explorer.exe", Sub() Click(Window, "btnShowFolder")))
        ' Mono runs the test program from the data folder, its working folder, so its stand-in goes there.
        IO.File.Copy(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "BTComRelayAppTest.exe"), IO.Path.Combine(DataPath, "BTComRelayAppTest.exe"))
        ' Two clicks yield one start: the second click does not launch a second copy.
        Assert.Equal({"BTComRelayAppTest.exe"}, Started("BTComRelayAppTest.exe", Sub()
                                                                                     Click(Window, "btnTestWin")
                                                                                     Click(Window, "btnTestWin")
                                                                                 End Sub))
    End Sub
End Class
