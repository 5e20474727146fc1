' Stand-in for the Windows programs that the project's buttons start, which this machine does not have.
' The build copies it under each of their names, and it acts by the name it was started under:
'     notepad.exe FILE          a window showing the text of FILE (Shift_JIS; empty when FILE does not exist)
'     explorer.exe FOLDER       a window listing the files of FOLDER
'     CONTROL.EXE printers      a window listing the installed printers
'     BTComRelayAppTest.exe     the maker's test screen, not rebuilt: an empty window with that title
Imports System.Drawing.Printing
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Windows.Forms

Public Module WindowsPrograms
    Public Sub Main(args As String())
        Dim name As String = Path.GetFileNameWithoutExtension(Assembly.GetEntryAssembly().Location)
        Dim argument As String = String.Join(" ", args)
        Dim window As New Form With {.Text = (name & " " & argument).Trim(), .Size = New Drawing.Size(640, 480)}
        Select Case name.ToLowerInvariant()
            Case "notepad"
                Dim text As String = If(File.Exists(argument), File.ReadAllText(argument, Encoding.GetEncoding("shift_jis")), "")
                window.Controls.Add(New TextBox With {.Dock = DockStyle.Fill, .Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Both, .Text = text})
            Case "explorer"
                window.Controls.Add(List(Directory.GetFileSystemEntries(argument).Select(Function(f) Path.GetFileName(f))))
            Case "control"
                window.Controls.Add(List(PrinterSettings.InstalledPrinters.Cast(Of String)()))
        End Select
        Application.Run(window)
    End Sub

    Private Function List(items As IEnumerable(Of String)) As ListBox
        Dim box As New ListBox With {.Dock = DockStyle.Fill}
        box.Items.AddRange(items.OrderBy(Function(i) i).ToArray())
        Return box
    End Function
End Module
