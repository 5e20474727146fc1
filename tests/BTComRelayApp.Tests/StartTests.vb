Imports System.IO
Imports System.Reflection
Imports BTComRelayApp

''' <summary>
''' AutoExec.Main: the window an option starts, and the update mode.
''' </summary>
Public Class StartTests
    Public Sub New()
        TestHost.Reset()
        WriteData("ctrl.txt", "Log=0")
    End Sub

    Private Shared Function Main(ParamArray args() As String) As Integer
        Return GetType(MainWin).Assembly.EntryPoint.Invoke(Nothing, {args})
    End Function

    <Fact>
    Public Sub AnUnknownOptionShowsItsMessageAndExitsWithOne()
        Dim message As Text.StringBuilder = AnswerMsgBox(DialogResult.OK)
        Assert.Equal(1, Main("-x"))
        Assert.Equal("不明なオプションが指定されました", message.ToString())
    End Sub

    <Fact>
    Public Sub V1InAnyCaseOpensTheRelayWindowWhoseQuitButtonEndsTheProgram()
        Dim opened As Boolean = False
        OnWindow(Of MainWin)(Function(f)
                                 opened = True
                                 Click(f, "btnQuit")
                                 Return True
                             End Function)
        Assert.Equal(0, Main("-V1"))
        Assert.True(opened)
    End Sub
End Class
