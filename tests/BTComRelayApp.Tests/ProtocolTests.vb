Imports BTComRelayApp

''' <summary>
''' The frames, checksum, data text and times of the serial exchange with a device.
''' </summary>
Public Class ProtocolTests
    <Fact>
    Public Sub AFrameIsTheBodyWithItsChecksumBetweenStxAndEtx()
        ' Traced: 0x48+0x52+0x30 = 0xCA, so the checksum text is "CA" (bytes 43 41). The frame is
        ' STX 02, the body, the checksum, ETX 03. DropCtrlCode gives back the text between STX and
        ' ETX.
        Dim frame() As Byte = CommonUtility.CreateRawData("HR0" & CommonUtility.CreateCheckSum("HR0"))
        Assert.Equal(New Byte() {2, &H48, &H52, &H30, &H43, &H41, 3}, frame)
        Assert.Equal("HR0CA", CommonUtility.DropCtrlCode(frame))
        Assert.True(CommonUtility.HasEtx(frame))
        Assert.False(CommonUtility.HasEtx(New Byte() {6}))
        ' IsAck and IsNak look at the first byte, 6 or 0x15. An empty array is not an ACK, and it
        ' raises no index error.
        Assert.True(CommonUtility.IsAck(New Byte() {6, &H48}))
        Assert.True(CommonUtility.IsNak(New Byte() {&H15}))
        Assert.False(CommonUtility.IsAck(New Byte() {}))
    End Sub

    <Fact>
    Public Sub TheChecksumIsTheByteSumModulo256InHex()
        ' Traced: 0x41+0x42+0xC3 = 326, which wraps to 70 = 0x46 after modulo 256. The result is
        ' always two upper-case hex digits, and an empty body gives "00".
        Assert.Equal("46", CommonUtility.CreateCheckSum(New Byte() {&H41, &H42, &HC3}))
        Assert.Equal("00", CommonUtility.CreateCheckSum(""))
    End Sub

    <Fact>
    Public Sub DataTextShowsControlCodesAndOtherBytesInBrackets()
        Assert.Equal("[ACK] HR0 [ETX]", CommonUtility.CreateDataText(Chr(6) & "HR0" & Chr(3)))
        ' "あ" is the two Shift_JIS bytes 82 A0, and each is shown as its own bracketed hex token.
        ' The tokens are separated by single spaces.
        Assert.Equal("[STX] A [82] [A0] [NAK]", CommonUtility.CreateDataText(Chr(2) & "Aあ" & Chr(&H15)))
        Assert.Equal("", CommonUtility.CreateDataText(""))
    End Sub

    <Fact>
    Public Sub DeviceTimesAreTwelveDigitsOfYyMMddHHmmss()
        ' The two-digit year is read as 20yy. A string shorter than twelve digits, or a month of
        ' 13, gives Date.MinValue rather than an exception.
        Assert.Equal(New Date(2026, 12, 1, 8, 30, 5), CommonUtility.ParseDateTime("261201083005"))
        Assert.Equal(Date.MinValue, CommonUtility.ParseDateTime("2612010830"))
        Assert.Equal(Date.MinValue, CommonUtility.ParseDateTime("261301083005"))
    End Sub
End Class
