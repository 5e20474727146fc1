' Loads and saves a fixed set of control settings held as KEY=value text, either through the
' shared file read of the base context or from a string. Each ControlEntry member is one key,
' mapped to its upper-cased enum name in a shared table, and PropertyList holds the values under
' those names. BackupPropatyList snapshots the list into PrevPropertyList, and IsChanged,
' ControlCommandChangedCount and GetChangedCommand compare the two to find which command entries
' differ. Call the backup before changing values, or no comparison has a baseline.
Imports System.IO
Imports System.Text

Public Class CtrlContext
    Inherits BaseContext

    ''' <summary>
    ''' Maps each enum value to its upper-cased name; these names are the only keys parsing accepts
    ''' and the keys used in PropertyList.
    ''' </summary>
    Private Shared ControlEntryDic As New Dictionary(Of ControlEntry, String)
    Private Shared ControlCommandDic As New Dictionary(Of ControlCommand, String)

    ''' <summary>
    ''' Runs once per type, so both tables are complete before any instance parses or writes.
    ''' </summary>
    Shared Sub New()
        For Each item In [Enum].GetValues(GetType(ControlEntry))
            ControlEntryDic.Add(item, UCase([Enum].GetName(GetType(ControlEntry), item)))
        Next
        For Each item In [Enum].GetValues(GetType(ControlCommand))
            ControlCommandDic.Add(item, UCase([Enum].GetName(GetType(ControlCommand), item)))
        Next
    End Sub

    Public PropertyList As New System.Collections.Specialized.StringDictionary
    Public PrevPropertyList As System.Collections.Specialized.StringDictionary

    Private logger As log4net.ILog = log4net.LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)

    ''' <summary>
    ''' Only a missing file gets its own error code; any other read failure is reported as fatal,
    ''' and parsing is skipped in both cases.
    ''' </summary>
    Public Overrides Function GetContext() As Boolean
        Dim lines() As String = Nothing
        Try
            lines = Me.ShareRead
        Catch ex As FileNotFoundException
            ErrorCode = BTComRelayAppError.CtrlFileNotFound
            ErrorText = "ctrl.txtが見つかりません"
            Return False
        Catch ex As Exception
            ErrorCode = BTComRelayAppError.FatalError
            ErrorText = "ctrl.txtの読込みに失敗しました"
            Return False
        End Try
        Return GetContextP(lines)
    End Function

    ''' <summary>
    ''' Splits only on the CR LF sequence, so text using bare LF separators arrives as one line and
    ''' yields at most one key.
    ''' </summary>
    Public Function DecodeString(ByVal text As String) As Boolean
        Dim lines() As String = Split(text, vbNewLine)
        Return GetContextP(lines)
    End Function

    ''' <summary>
    ''' PropertyList is cleared before parsing, so on a duplicate-key failure it keeps only the keys
    ''' read before the duplicate, and the padding loop at the end does not run.
    ''' </summary>
    Private Function GetContextP(ByVal lines() As String) As Boolean

        PropertyList.Clear()
        For Each line In lines
            Dim i As Integer = line.IndexOf("=")
            ' A line with no "=" or with "=" as its first character is skipped, and only the first
            ' "=" splits, so "A=b=c" gives value "b=c".
            If (i > 0) Then
                ' Key and value are trimmed, and the key is upper-cased, so " foo = 3 " stores "3"
                ' under "FOO" if a ControlEntry member is named Foo.
                Dim k As String = Trim(UCase(line.Substring(0, i)))
                Dim v As String = Trim(line.Substring(i + 1))
                If ControlEntryDic.ContainsValue(k) Then
                    If PropertyList.ContainsKey(k) Then
                        ErrorCode = BTComRelayAppError.CtrlFileDupicateEntry
                        ErrorText = String.Format("ctrl.txtの設定項目に重複があります({0})", k)
                        Return False
                    Else
                        PropertyList(k) = v
                    End If
                Else
                    'Do Nothing
                End If
            End If
        Next

        ' Pads every entry the text did not mention with an empty string, so after success each
        ' ControlEntry key is present and SetProperty can update it.
        For Each k In ControlEntryDic.Values
            If PropertyList.ContainsKey(k) = False Then
                PropertyList(k) = ""
            Else
                'Do Nothing
            End If
        Next
        Return True
    End Function

    Public Overrides Function SetContext() As Boolean
        Dim sb As New Text.StringBuilder
        ' Writes one line per entry in table order; the enum formats as its declared name, which
        ' the case-insensitive parse reads back as the same key.
        For Each en In ControlEntryDic.Keys
            sb.AppendFormatLine("{0}={1}", en, PropertyList(ControlEntryDic(en)))
        Next
        Return Me.ShareWrite(sb.ToString, False)
    End Function

    Public Overrides Sub Clear()
        MyBase.Clear()
        PropertyList.Clear()
        ' Refills every known key with an empty value so later SetProperty calls find their keys.
        For Each v In ControlEntryDic.Values
            PropertyList.Add(v, "")
        Next
    End Sub

    ''' <summary>
    ''' Copies into a new dictionary, so later edits to PropertyList do not alter the snapshot that
    ''' IsChanged compares against.
    ''' </summary>
    Public Sub BackupPropatyList()
        Dim prop As New Collections.Specialized.StringDictionary
        For Each k As String In PropertyList.Keys
            prop.Add(k, PropertyList(k))
        Next
        PrevPropertyList = prop
    End Sub

    Public Function GetProperty(ByVal entry As ControlEntry, Optional ByVal targetPropertyList As System.Collections.Specialized.StringDictionary = Nothing) As String
        Dim k As String = ControlEntryDic(entry)
        Dim propList As System.Collections.Specialized.StringDictionary = CommonUtility.Nz(targetPropertyList, PropertyList)
        ' A key absent from the chosen list reads as an empty string rather than raising an error.
        If propList.ContainsKey(k) Then
            Return propList(k)
        Else
            Return String.Empty
        End If
    End Function

    Public Sub SetProperty(ByVal entry As ControlEntry, ByVal value As String, Optional ByVal targetPropertyList As System.Collections.Specialized.StringDictionary = Nothing)
        Dim k As String = ControlEntryDic(entry)
        Dim propList As System.Collections.Specialized.StringDictionary = CommonUtility.Nz(targetPropertyList, PropertyList)
        ' Keys not already present are ignored, so this can only update entries, never add them.
        If propList.ContainsKey(k) Then
            propList(k) = value
        Else
            'Do Nothing
        End If
    End Sub

    Public Function IsChanged(ByVal entry As ControlEntry) As Boolean
        Dim current As String = Me.GetProperty(entry)
        Dim prev As String = Me.GetProperty(entry, PrevPropertyList)
        ' Uses an exact, case-sensitive string comparison, so "1" against "01" counts as changed.
        Return Not (current.Equals(prev))
    End Function

    Public Function ControlCommandChangedCount() As Integer
        Dim count As Integer = 0
        For Each com As ControlCommand In [Enum].GetValues(GetType(ControlCommand))
            ' Each command is converted to the ControlEntry with the same underlying number, so
            ' only entries whose values match a command are counted.
            If Me.IsChanged(CType(com, ControlEntry)) Then
                count += 1
            End If
        Next
        Return count
    End Function

    Public Function GetChangedCommand() As ControlCommand
        ' Returns the first changed command in table order; when nothing changed it throws, so
        ' check ControlCommandChangedCount first.
        For Each com In ControlCommandDic.Keys
            If Me.IsChanged(CType(com, ControlEntry)) Then
                Return com
            End If
        Next
        Throw New ConstraintException
    End Function

    Public Function Clone() As CtrlContext
        Dim ctx As New CtrlContext
        ctx.PrevPropertyList = If(PrevPropertyList Is Nothing, Nothing, New System.Collections.Specialized.StringDictionary)

        ' Values are copied one by one into the new instance's own dictionaries, so edits to the
        ' clone do not reach this instance; previous values are copied only for keys present in
        ' the current list.
        For Each obj In PropertyList.Keys
            ctx.PropertyList(obj) = PropertyList(obj)
            If PrevPropertyList IsNot Nothing Then
                ctx.PrevPropertyList(obj) = PrevPropertyList(obj)
            End If
        Next

        ctx._LastLoadPlainText = _LastLoadPlainText
        ctx.ErrorCode = ErrorCode
        ctx.ErrorText = ErrorText

        Return ctx
    End Function

    Public Sub Increment(ByVal entry As ControlEntry)
        Dim current As String = Me.GetProperty(entry)
        Dim newValue As Integer
        ' Empty or non-numeric text restarts the count at 1; "4" becomes "5".
        If IsNumeric(current) Then
            newValue = CType(current, Integer) + 1
        Else
            newValue = 1
        End If

        Me.SetProperty(entry, CStr(newValue))
    End Sub

End Class
