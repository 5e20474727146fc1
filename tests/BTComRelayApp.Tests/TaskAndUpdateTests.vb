Imports System.IO
Imports BTComRelayApp

''' <summary>
''' The standard window's task queue and its update check.
''' </summary>
Public Class TaskAndUpdateTests
    Public Sub New()
        TestHost.Reset()
    End Sub

    <Fact>
    Public Sub ACommandFromAStatusWithoutItsHandlerGivesTheSequenceError()
        ' An empty task is queued after the context is cleared, backed up and incremented at
        ' SearchStart; the expected error names SearchStart and Stopped.
        Dim controller As New TaskController()
        controller.ControlCtx.Clear()
        controller.ControlCtx.BackupPropatyList()
        controller.ControlCtx.Increment(ControlEntry.SearchStart)
        controller.AppendTask(Nothing, Nothing, Nothing, Nothing)
        ' Set as a background thread so that the invoker's loop cannot keep the test process alive
        ' after the test ends.
        Dim worker As New Threading.Thread(AddressOf controller.TaskInvoker) With {.IsBackground = True}
        worker.Start()
        ' Waits until system.txt shows error 2 and no longer holds an End= line with an empty
        ' value.
        Pump(Function() ReadData("system.txt").Contains("Error=2,") AndAlso Not ReadData("system.txt").Contains("End=" & vbCrLf))
        Assert.Contains("Error=2,システムシーケンスエラーが発生しました(SearchStart)(Stopped)", ReadData("system.txt"))
        ' ReadData returns an empty string for a missing file, so search.txt must be absent or
        ' empty.
        Assert.Equal("", ReadData("search.txt"))
    End Sub

    ''' <summary>
    ''' Writes the update information to a file of its own and checks it.
    ''' </summary>
    Private Shared Function Check(item As String) As Boolean
        ' A fresh name per call keeps one case from reading an earlier case's file.
        Dim xml As String = Path.Combine(WorkPath, Guid.NewGuid().ToString() & ".xml")
        File.WriteAllText(xml, "<item>" & item & "</item>")
        Using dialog As New UpdateCheck("")
            Return dialog.CheckUpdate(New Uri(xml).AbsoluteUri)
        End Using
    End Function

    <Fact>
    Public Sub OnlyAVersionNewerThanTheProgramsIsAnUpdate()
        Dim current As Version = CommonUtility.AppVersion
        Dim newer As New Version(current.Major, current.Minor, current.Build, current.Revision + 1)
        Assert.True(Check("<version>" & newer.ToString() & "</version><url>u</url>"))
        ' An equal version, a non-numeric one, a missing version and a missing url all count as no
        ' update.
        Assert.False(Check("<version>" & current.ToString() & "</version><url>u</url>"))
        Assert.False(Check("<version>abc</version><url>u</url>"))
        Assert.False(Check("<url>u</url>"))
        Assert.False(Check("<version>" & newer.ToString() & "</version>"))
        Using dialog As New UpdateCheck("")
            Assert.False(dialog.CheckUpdate(New Uri(Path.Combine(WorkPath, "missing.xml")).AbsoluteUri))
        End Using
    End Sub
End Class
