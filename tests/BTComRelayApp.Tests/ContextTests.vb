Imports BTComRelayApp

''' <summary>
''' The text files of the data folder as the contexts read and write them.
''' </summary>
Public Class ContextTests
    Public Sub New()
        TestHost.Reset()
    End Sub

    <Fact>
    Public Sub CtrlTxtTakesKnownEntriesInAnyCaseAndRejectsADuplicateOrAMissingFile()
        Dim ctrl As New CtrlContext()
        ' No ctrl.txt is present here, so GetContext returns False and leaves CtrlFileNotFound in
        ' ErrorCode rather than throwing.
        Assert.False(ctrl.GetContext())
        Assert.Equal(BTComRelayAppError.CtrlFileNotFound, ctrl.ErrorCode)

        ' Keys and values are trimmed and keys match in any case, so " searchstart = 3" sets
        ' SearchStart to "3". An unknown key and a line with nothing before '=' are skipped
        ' without failing the decode. Only the first '=' splits a line, so "SendStart=a=b" keeps
        ' "a=b".
        Assert.True(ctrl.DecodeString(" searchstart = 3" & vbCrLf & "Unknown=1" & vbCrLf & "=5" & vbCrLf & "SendStart=a=b"))
        Assert.Equal("3", ctrl.GetProperty(ControlEntry.SearchStart))
        Assert.Equal("a=b", ctrl.GetProperty(ControlEntry.SendStart))
        ' An entry the text never named reads back as the empty string.
        Assert.Equal("", ctrl.GetProperty(ControlEntry.DeleteStart))
        ' An unknown key is dropped, not stored under an upper-cased name.
        Assert.False(ctrl.PropertyList.ContainsKey("UNKNOWN"))

        ' Log and LOG differ only in case, so they are the same entry twice, and the whole decode
        ' fails with CtrlFileDupicateEntry.
        Assert.False(ctrl.DecodeString("Log=1" & vbCrLf & "LOG=0"))
        Assert.Equal(BTComRelayAppError.CtrlFileDupicateEntry, ctrl.ErrorCode)
    End Sub

    <Fact>
    Public Sub OnlyCommandEntriesCountAsChangesAndIncrementNumbersThem()
        Dim ctrl As New CtrlContext()
        ctrl.Clear()
        ' Clear and then BackupPropatyList fix the baseline that ControlCommandChangedCount and
        ' GetChangedCommand compare the current entries against.
        ctrl.BackupPropatyList()
        ' PairingDevice is a parameter, not a command, so changing it leaves the count at 0. With
        ' no changed command, GetChangedCommand throws ConstraintException.
        ctrl.SetProperty(ControlEntry.PairingDevice, "2")
        Assert.Equal(0, ctrl.ControlCommandChangedCount())
        Assert.Throws(Of ConstraintException)(Function() ctrl.GetChangedCommand())

        ' Incrementing an empty entry gives "1". The Clone still reports DeleteStart as changed,
        ' so the copy keeps the baseline as well as the values.
        ctrl.Increment(ControlEntry.DeleteStart)
        Assert.Equal("1", ctrl.GetProperty(ControlEntry.DeleteStart))
        Assert.Equal(ControlCommand.DeleteStart, ctrl.Clone().GetChangedCommand())

        ctrl.SetProperty(ControlEntry.SearchStart, "7")
        ' Worked example: "7" increments to "8". With DeleteStart already changed, two command
        ' entries now differ from the baseline.
        ctrl.Increment(ControlEntry.SearchStart)
        Assert.Equal("8", ctrl.GetProperty(ControlEntry.SearchStart))
        Assert.Equal(2, ctrl.ControlCommandChangedCount())
        ctrl.SetProperty(ControlEntry.SearchStart, "x")
        ' A value that is not a number restarts at "1" instead of failing.
        ctrl.Increment(ControlEntry.SearchStart)
        Assert.Equal("1", ctrl.GetProperty(ControlEntry.SearchStart))
    End Sub

    <Fact>
    Public Sub DeviceTxtIsWrittenInNumericKeyOrderAndAShortRowFailsTheRead()
        Dim devices As New DeviceContext()
        ' Unlike ctrl.txt, a missing device.txt reads as success with no assigned ports.
        Assert.True(devices.GetContext())
        Assert.Equal(0, devices.AsignedPort.Count)

        ' Layout: a command-end line, an Error line of code and text, a blank line, then rows of
        ' number, port, name and address. The rows are given out of order on purpose.
        WriteData("device.txt", "PairingEnd=4", "Error=0,", "", "10,COM12,B,0000000000B0", "2,COM4,A,0000000000A0")
        Assert.True(devices.GetContext())
        ' Rows are written back sorted by their number as a number, so 2 comes before 10 where
        ' text order would put "10" first.
        devices.SetContext()
        Assert.Equal("PairingEnd=4" & vbCrLf & "Error=0," & vbCrLf & vbCrLf & "2,COM4,A,0000000000A0" & vbCrLf & "10,COM12,B,0000000000B0" & vbCrLf, ReadData("device.txt"))

        WriteData("device.txt", "DeleteEnd=1", "Error=105,x,y", "", "1,COM3", "2,COM4,A,0000000000A0")
        ' The row "1,COM3" lacks the name and address, so the read returns False. The Error line
        ' still splits at its first comma only: 105 becomes CannotRemoveBluetoothDevice and the
        ' text is "x,y". Only the complete row 2 is kept.
        Assert.False(devices.GetContext())
        Assert.Equal({"1", BTComRelayAppError.CannotRemoveBluetoothDevice.ToString(), "x,y"}, {devices.DeleteEnd, devices.ErrorCode.ToString(), devices.ErrorText})
        Assert.Equal({"2"}, devices.AsignedPort.Keys.Cast(Of String)())
    End Sub

    <Fact>
    Public Sub AppendDeviceMatchesByPortThenByAddressAndNumbersNewOnesAfterTheHighest()
        Dim devices As New DeviceContext()
        devices.AppendDevice("A", "0000000000A0", "COM3")
        devices.AppendDevice("B", "0000000000B0", "COM4")
        ' A2 has the same port as row 1, so it renames that row instead of adding one. C then
        ' takes COM4 from B the same way. That is why B's address no longer finds a port and gives
        ' "".
        devices.AppendDevice("A2", "0000000000A0", "COM3")
        devices.AppendDevice("C", "0000000000C0", "COM4")
        Assert.Equal({"A2", "C"}, {devices.DeviceName("1"), devices.DeviceName("2")})
        Assert.Equal("COM4", devices.GetAsignedPortByMacAddress("0000000000C0"))
        Assert.Equal("", devices.GetAsignedPortByMacAddress("0000000000B0"))

        devices.RemoveDevice("1")
        ' Row 2 is left and key 1 is free, yet D gets 3, one past the highest key.
        devices.AppendDevice("D", "0000000000D0", "COM5")
        Assert.Equal("COM5", devices.AsignedPort("3"))
        Assert.Equal(2, devices.AsignedPort.Count)

        ' A key that is not a number counts as the greatest, so a new device is numbered 1.
        WriteData("device.txt", "PairingEnd=", "Error=0,", "", "3,COM3,A,0000000000A0", "x,COM4,B,0000000000B0")
        ' GetContext replaces the devices added above with the two rows of the file.
        devices.GetContext()
        devices.AppendDevice("C", "0000000000C0", "COM5")
        Assert.Equal("C", devices.DeviceName("1"))
    End Sub

    <Fact>
    Public Sub SearchConnectAndRecvTxtReadBackWhatTheirContextsWrite()
        ' The error text "a,b" survives the round trip because the Error line keeps everything
        ' after its first comma.
        Dim search As New SearchContext With {.SearchEnd = "5"}
        search.DeviceName("1") = "ABC12345"
        search.DeviceAddress("1") = "001122334455"
        search.SetError(BTComRelayAppError.FatalError, "a,b")
        search.SetContext()
        Dim searched As New SearchContext()
        Assert.True(searched.GetContext())
        Assert.Equal({"5", "FatalError", "a,b", "ABC12345", "001122334455"},
                     {searched.SearchEnd, searched.ErrorCode.ToString(), searched.ErrorText, searched.DeviceName("1"), searched.DeviceAddress("1")})

        Dim connect As New ConnectContext With {.ConnectEnd = "3"}
        ' A write that fails says so, and the next one, from another thread, is not kept waiting.
        IO.Directory.CreateDirectory(IO.Path.Combine(DataPath, "connect.txt"))
        ' With a folder named connect.txt the write cannot happen, and SetContext returns False
        ' instead of throwing.
        Assert.False(connect.SetContext())
        IO.Directory.Delete(IO.Path.Combine(DataPath, "connect.txt"))
        connect.DisconnectEnd = "4"
        Assert.True(Task.Run(Function() connect.SetContext()).Result)
        ' ConnectEnd was set to "3", yet only the DisconnectEnd line set last is written. Reading
        ' the file back therefore gives ConnectEnd as "".
        Assert.Equal("DisconnectEnd=4" & vbCrLf & "Error=0," & vbCrLf, ReadData("connect.txt"))
        Dim connected As New ConnectContext()
        Assert.True(connected.GetContext())
        Assert.Equal({"4", ""}, {connected.DisconnectEnd, connected.ConnectEnd})

        Dim recv As New RecvContext With {.RecvEnd = "2", .ReceiveMessage = "[ACK] RR0 [ETX]"}
        recv.SetContext()
        Dim received As New RecvContext()
        Assert.True(received.GetContext())
        Assert.Equal({"2", "[ACK] RR0 [ETX]"}, {received.RecvEnd, received.ReceiveMessage})
        WriteData("recv.txt", "Error=0,")
        ' A recv.txt holding only the Error line is refused by GetContext.
        Assert.False(received.GetContext())
    End Sub

    <Fact>
    Public Sub SystemTxtNumbersTheCommandAndStampsTheEndOnlyWhenFinished()
        Dim system As New SystemContext With {.Command = ControlCommand.DeleteStart, .Counter = "12", .QueueCount = 2}
        system.SetError(BTComRelayAppError.DeviceNoNotInDeviceFile, "x")
        ' SetContextRaw(False) writes Command as its number (DeleteStart is 3) and the error as
        ' code 104 with its text. Exec and End are left empty; the fourth line is not checked.
        system.SetContextRaw(False)
        Dim lines() As String = ReadData("system.txt").Split({vbCrLf}, StringSplitOptions.None)
        Assert.Equal({"Command=3", "Error=104,x", "Counter=12"}, lines.Take(3))
        Assert.Equal({"Exec=", "End=", "QueueCount=2"}, lines.Skip(4).Take(3))
        ' SetContext, unlike the raw write above, stamps the End line.
        system.SetContext()
        Assert.NotEqual("End=", ReadData("system.txt").Split({vbCrLf}, StringSplitOptions.None)(5))
        ' FormatRequest is "(number)name{counter}" and FormatResult is "(code:name)text", built
        ' from the same fields.
        Assert.Equal("(3)DeleteStart{12}", system.FormatRequest())
        Assert.Equal("(104:DeviceNoNotInDeviceFile)x", system.FormatResult())
    End Sub
End Class
