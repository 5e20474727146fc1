Imports System.IO
Imports System.Reflection
Imports BTComRelayApp

''' <summary>
''' AutoExec.Main: the window an option starts, and the update mode.
''' </summary>
Public Class StartTests
    ''' <summary>
    ''' Each test starts from empty data and work folders, with only a ctrl.txt holding Log=0 in the
    ''' data folder.
    ''' </summary>
    Public Sub New()
        TestHost.Reset()
        WriteData("ctrl.txt", "Log=0")
    End Sub

    ''' <summary>
    ''' Calls the program's entry point on this thread: {args} passes the array as its one
    ''' parameter, and the returned object becomes the exit code.
    ''' </summary>
    Private Shared Function Main(ParamArray args() As String) As Integer
        Return GetType(MainWin).Assembly.EntryPoint.Invoke(Nothing, {args})
    End Function

    <Fact>
    Public Sub AnUnknownOptionShowsItsMessageAndExitsWithOne()
        ' This is set up before Main because Main does not return until the box is closed, and the
        ' timer on this thread answers it from within the box's modal loop.
        Dim message As Text.StringBuilder = AnswerMsgBox(DialogResult.OK)
        Assert.Equal(1, Main("-x"))
        Assert.Equal("不明なオプションが指定されました", message.ToString())
    End Sub

    <Fact>
    Public Sub V1InAnyCaseOpensTheRelayWindowWhoseQuitButtonEndsTheProgram()
        Dim opened As Boolean = False
        ' This is set up before Main, since Main runs the window's message loop on this thread and
        ' only returns once btnQuit ends it.
        OnWindow(Of MainWin)(Function(f)
                                 opened = True
                                 Click(f, "btnQuit")
                                 Return True
                             End Function)
        Assert.Equal(0, Main("-V1"))
        Assert.True(opened)
    End Sub

    ''' <summary>
    ''' Runs a copy of the program with -update in its own process, its settings pointed at this machine,
    ''' until its log shows how far it got; Application.Restart would start this test host again.
    ''' </summary>
    Private Function RunUpdateMode(version As String, until As String) As String
        Dim url As String = UpdateXml(version)
        Dim app As String = Path.Combine(WorkPath, "app")
        Directory.CreateDirectory(app)
        ' Only the libraries and the executable are copied; the config is written below with two
        ' values changed.
        For Each file In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory).Where(Function(f) f.EndsWith(".dll") OrElse f.EndsWith("BTComRelayApp.exe"))
            IO.File.Copy(file, Path.Combine(app, Path.GetFileName(file)))
        Next
        Dim config As New Xml.XmlDocument()
        config.Load(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "BTComRelayApp.exe.config"))
        ' Points the copy at the test data folder and at the update information just written.
        config.SelectSingleNode("//add[@key='ApplicationDataPath']/@value").Value = DataPath
        config.SelectSingleNode("//add[@key='UpdateCheckFileUrl']/@value").Value = url
        config.Save(Path.Combine(app, "BTComRelayApp.exe.config"))

        Dim log As String = Path.Combine(app, "BTComRelayApp.log")
        Using program As Process = Process.Start(New ProcessStartInfo("mono", "BTComRelayApp.exe -update") With {.WorkingDirectory = app, .UseShellExecute = False})
            Try
                ' Waits up to 60 seconds for the marker in the log, then 2 more seconds, and the
                ' program must still be running after that.
                Pump(Function() File.Exists(log) AndAlso ReadShared(log).Contains(until), 60)
                Pump(2000)
                Assert.False(program.HasExited)
            Finally
                program.Kill()
            End Try
        End Using
        Return ReadShared(log)
    End Function

    Private Shared Function ReadShared(file As String) As String
        Using reader As New StreamReader(New FileStream(file, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            Return reader.ReadToEnd()
        End Using
    End Function

    <Fact>
    Public Sub UpdateModeOpensTheUpdateDialogOnANewerVersionAndTheStandardWindowOtherwise()
        Dim newer As String = RunUpdateMode("9.9.9.9", "バージョン比較 XML:9.9.9.9")
        Assert.DoesNotContain("MainWin_Load() start", newer)

        ' File.Copy does not overwrite, so the second run needs the copy folder gone.
        Directory.Delete(Path.Combine(WorkPath, "app"), True)
        ' With the program's own version nothing is newer, so the run goes on to finish loading
        ' the standard window.
        Assert.Contains("MainWin_Load() start", RunUpdateMode(CommonUtility.AppVersion.ToString(), "MainWin_Load() end"))
    End Sub
End Class
