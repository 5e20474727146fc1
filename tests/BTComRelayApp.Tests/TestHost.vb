Imports System.IO
Imports System.Reflection
Imports System.Text

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Points the program's settings at this machine for the tests (data folder, waits, update URL, the
''' Bluetooth stand-in's state file) and drives its windows as a user would.
''' </summary>
Public Module TestHost
    Public ReadOnly DataPath As String = Path.Combine(Path.GetTempPath(), "btcomrelay-tests", "data")
    Public ReadOnly WorkPath As String = Path.Combine(Path.GetTempPath(), "btcomrelay-tests", "work")
    Public ReadOnly RadioFile As String = Path.Combine(WorkPath, "bluetooth.txt")
    Private ReadOnly SysEncoding As Encoding = Encoding.GetEncoding("shift_jis")
    Private ReadOnly Timers As New List(Of Timer)

    ''' <summary>
    ''' Empties the data and work folders and sets the program's settings; a test calls it first.
    ''' </summary>
    Public Sub Reset(Optional updateUrl As String = Nothing)
        Timers.ForEach(Sub(t) t.Dispose())
        Timers.Clear()
        For Each folder In {DataPath, WorkPath}
            If Directory.Exists(folder) Then Directory.Delete(folder, True)
            Directory.CreateDirectory(folder)
        Next
        Environment.SetEnvironmentVariable("BLUETOOTH_STANDIN", RadioFile)
        Threading.ThreadPool.SetMinThreads(32, 32)
        SetSetting("_ApplicationDataPath", DataPath)
        SetSetting("_UpdateCheckFileUrl", If(updateUrl, New Uri(Path.Combine(WorkPath, "none.xml")).AbsoluteUri))
        For Each wait In {"_WaitTimeWhenBDIRefresh", "_WaitTimeWhenCOMPortSearchLoop", "_WaitTimeTaskQueueLoop", "_WaitTimeBeforeServiceStateRequest"}
            SetSetting(wait, 10)
        Next
        SetSetting("_WaitCountWhenCOMPortSearchLoop", 3)
    End Sub

    Public Sub SetSetting(field As String, value As Object)
        GetType(BTComRelayApp.CommonDefine).GetField(field, BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, value)
    End Sub

    ''' <summary>
    ''' Devices in range of the Bluetooth stand-in: address,name,pin,paired,comport.
    ''' </summary>
    Public Sub Radio(ParamArray devices() As String)
        File.WriteAllLines(RadioFile, devices)
    End Sub

    Public Function RadioState() As String
        Return File.ReadAllText(RadioFile)
    End Function

    ''' <summary>
    ''' Writes the update information of that version, its change log the file itself unless there is none,
    ''' and returns its URL.
    ''' </summary>
    Public Function UpdateXml(version As String, Optional changelog As Boolean = True) As String
        Dim xml As String = Path.Combine(WorkPath, "update.xml")
        File.WriteAllText(xml, "<item><version>" & version & "</version><url>http://127.0.0.1:1/BTComRelayApp.exe.config</url>" &
                          If(changelog, "<changelog>" & New Uri(xml).AbsoluteUri & "</changelog>", "") & "</item>")
        Return New Uri(xml).AbsoluteUri
    End Function

    Public Sub WriteData(name As String, ParamArray lines() As String)
        File.WriteAllText(Path.Combine(DataPath, name), String.Join(vbCrLf, lines) & vbCrLf, SysEncoding)
    End Sub

    ''' <summary>
    ''' Reads sharing read and write, as the program's own reads do: a poll that holds the file shared
    ''' for reading only makes the program's write of it fail far more often under Mono.
    ''' </summary>
    Public Function ReadData(name As String) As String
        Dim file As String = Path.Combine(DataPath, name)
        If Not IO.File.Exists(file) Then Return ""
        Using reader As New StreamReader(New FileStream(file, FileMode.Open, FileAccess.Read, FileShare.ReadWrite), SysEncoding)
            Return reader.ReadToEnd()
        End Using
    End Function

    ''' <summary>
    ''' Processes this thread's window messages until done holds.
    ''' </summary>
    Public Sub Pump(done As Func(Of Boolean), Optional seconds As Integer = 30)
        Dim limit As Date = Now.AddSeconds(seconds)
        ' A message the test did not expect would hold the window in its own loop: close it in time.
        Dim watchdog As New Timer With {.Interval = seconds * 1000}
        AddHandler watchdog.Tick, Sub() Application.OpenForms.OfType(Of BTComRelayApp.MessageForm)().ToList().ForEach(Sub(f) f.Close())
        watchdog.Start()
        Do Until done()
            If Now > limit Then Throw New TimeoutException("The window did not get there in time.")
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop
        watchdog.Dispose()
    End Sub

    Public Sub Pump(milliseconds As Integer)
        Dim limit As Date = Now.AddMilliseconds(milliseconds)
        Pump(Function() Now > limit)
    End Sub

    ''' <summary>
    ''' Hands each visible window of type T of this thread to act until act returns True. A timer of this
    ''' thread does it, so it also reaches a window that the program shows as a modal dialog; a window
    ''' gets to act from the tick after the one that first saw it, when its Load has run.
    ''' </summary>
    Public Sub OnWindow(Of T As Form)(act As Func(Of T, Boolean))
        Dim timer As New Timer With {.Interval = 50}
        Dim seen As New HashSet(Of T)
        Timers.Add(timer)
        AddHandler timer.Tick, Sub()
                                   timer.Stop()
                                   Dim windows As List(Of T) = Application.OpenForms.OfType(Of T)().Where(Function(f) f.Visible AndAlso Not f.InvokeRequired).ToList()
                                   If windows.Where(Function(f) Not seen.Add(f)).Any(Function(f) act(f)) Then timer.Dispose() Else timer.Start()
                               End Sub
        timer.Start()
    End Sub

    Public Function Find(Of T As Control)(parent As Control, name As String) As T
        Return CType(parent.Controls.Find(name, True)(0), T)
    End Function

    Public Sub Click(parent As Control, name As String)
        Find(Of Button)(parent, name).PerformClick()
    End Sub

    ''' <summary>
    ''' Answers the next message window with OK (or Cancel) and keeps its text.
    ''' </summary>
    Public Function Answer(Optional proceed As Boolean = True) As StringBuilder
        Dim message As New StringBuilder
        OnWindow(Of BTComRelayApp.MessageForm)(Function(f)
                                                   message.Append(Find(Of Label)(f, "lblMessage").Text)
                                                   Click(f, If(Not proceed, "btnCancel", If(f.MessageType = BTComRelayApp.MessageFormType.ConfirmMessage, "btnOk", "btnConfirm")))
                                                   Return True
                                               End Function)
        Return message
    End Function

    ''' <summary>
    ''' Answers the next file dialog with this file name, as typed and confirmed with Save.
    ''' </summary>
    Public Sub SaveAs(file As String)
        OnWindow(Of Form)(Function(f)
                              If f.GetType().Name <> "DialogForm" Then Return False
                              Dim dialog As Object = Member(f, "owner")
                              Dim fields As Type = GetType(FileDialog)
                              CType(fields.GetField("fileNameComboBox", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(dialog), ComboBox).Text = file
                              CType(fields.GetField("openSaveButton", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(dialog), Button).PerformClick()
                              Return True
                          End Function)
    End Sub

    ''' <summary>
    ''' Answers the next MsgBox with the button of that result and keeps its text.
    ''' </summary>
    Public Function AnswerMsgBox(result As DialogResult) As StringBuilder
        Dim message As New StringBuilder
        OnWindow(Of Form)(Function(f)
                              If f.GetType().Name <> "MessageBoxForm" Then Return False
                              message.Append(Member(f, "msgbox_text"))
                              CType(Member(f, "buttons"), Button()).First(Function(b) b IsNot Nothing AndAlso b.Text = result.ToString()).PerformClick()
                              Return True
                          End Function)
        Return message
    End Function

    Public Function Cells(grid As SourceGrid.DataGrid) As DataGridView
        Return grid.Controls.OfType(Of DataGridView)().First()
    End Function

    ''' <summary>
    ''' The text of a cell, row 1 the first data row, as the grid shows it.
    ''' </summary>
    Public Function CellText(grid As SourceGrid.DataGrid, row As Integer, column As Integer) As String
        Return New SourceGrid.CellContext(grid, New SourceGrid.Position(row, column)).DisplayText
    End Function

    ''' <summary>
    ''' Runs act and returns the command lines, from the program's name on, of the processes of that program
    ''' that still run a second after the first is seen, and ends them. Mono runs a stand-in of
    ''' stubs/WindowsPrograms as `mono NAME ARGUMENTS`, and one it cannot open ends within that second.
    ''' </summary>
    Public Function Started(program As String, act As Action) As List(Of String)
        act()
        Pump(Function() Running(program).Any(), 10)
        Pump(1000)
        Dim found As Dictionary(Of Integer, String) = Running(program)
        For Each id In found.Keys
            Process.GetProcessById(id).Kill()
        Next
        Return found.Values.ToList()
    End Function

    Private Function Running(program As String) As Dictionary(Of Integer, String)
        Dim found As New Dictionary(Of Integer, String)
        For Each folder In Directory.GetDirectories("/proc")
            Dim id As Integer
            Dim words As String()
            Try
                If Not Integer.TryParse(Path.GetFileName(folder), id) Then Continue For
                words = File.ReadAllText(Path.Combine(folder, "cmdline")).Split({vbNullChar}, StringSplitOptions.RemoveEmptyEntries)
            Catch ex As IOException
                Continue For
            End Try
            Dim at As Integer = Array.FindIndex(words, Function(w) Path.GetFileName(w) = program)
            If at >= 0 Then found(id) = String.Join(" ", words.Skip(at))
        Next
        Return found
    End Function

    Public Function Member(target As Object, name As String) As Object
        Dim flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance
        Dim field As FieldInfo = target.GetType().GetField(name, flags)
        Return If(field IsNot Nothing, field.GetValue(target), target.GetType().GetProperty(name, flags).GetValue(target))
    End Function

    Public Sub CallMember(target As Object, name As String, ParamArray args() As Object)
        target.GetType().GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance).Invoke(target, args)
    End Sub
End Module
