Imports System.Text
Imports log4net

Public Class SearchContext
    Inherits BaseContext

    Private logger As ILog = LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)

    Public Property SearchEnd As String

    ''' <summary>
    ''' 発見したデバイス一覧
    ''' </summary>
    Public Property DeviceName As Specialized.StringDictionary

    ''' <summary>
    ''' 発見したデバイスの物理アドレス一覧
    ''' </summary>
    Public Property DeviceAddress As Specialized.StringDictionary

    ''' <summary>
    ''' コンストラクタ
    ''' </summary>
    Public Sub New()
        ' Creating both here means Clear and the key enumeration never meet Nothing.
        Me.DeviceName = New Specialized.StringDictionary()
        Me.DeviceAddress = New Specialized.StringDictionary()
    End Sub

    Public Overrides Function GetContext() As Boolean
        Dim hasError As Boolean = False

        Dim value As String
        Dim buff() As String

        Me.DeviceName.Clear()
        Me.DeviceAddress.Clear()

        ' テキストをすべて配列に積む
        Try
            buff = ShareRead()

            ' A missing header line sets hasError, but parsing continues so the device lines still
            ' load.
            If 0 < buff.Length AndAlso buff(0).StartsWith("SearchEnd") Then
                Me.SearchEnd = CommonUtility.GetValue(buff(0))
            Else
                hasError = True
                logger.ErrorFormat("Entry SearchEnd doesn't exist in file[{0}].", ContextFilename)
            End If

            If 1 < buff.Length AndAlso buff(1).StartsWith("Error") Then
                DecodeErrorLine(buff(1))
            Else
                hasError = True
                logger.ErrorFormat("Entry Error doesn't exist in file[{0}].", ContextFilename)
            End If

            For index As Integer = 3 To (buff.Length - 1) ' 先頭三行は読み飛ばし
                value = buff(index)
                ' Fields after the third are ignored. A line with fewer than three fields is
                ' logged and counts as failure, yet the lines after it are still read.
                Dim device() As String = Split(value, ",")
                If 2 < device.Length Then
                    logger.DebugFormat("Search.txt [{0}] Name[{1}] Address[{2}]", device(0), device(1), device(2))
                    ' StringDictionary keys are case-insensitive and stored in lowercase, so a
                    ' repeated key in any case keeps the last line's name and address.
                    Me.DeviceName(device(0)) = device(1)
                    Me.DeviceAddress(device(0)) = device(2)
                Else
                    hasError = True
                    logger.ErrorFormat("Device List doesn't have 3 fields.[{0}]", value)
                End If
            Next
        Catch ex As Exception
            ' Any exception returns False at once with FatalError set, and whatever hasError had
            ' gathered is not used.
            Me.ErrorCode = BTComRelayAppError.FatalError
            Me.ErrorText = "search.txtの読込みに失敗しました"
            Return False
        End Try

        Return Not hasError
    End Function

    Public Overrides Function SetContext() As Boolean
        Dim key As String
        Dim valueFile As New StringBuilder
        Dim valueCheck As New StringBuilder

        valueFile.AppendFormatLine("SearchEnd={0}", Me.SearchEnd)
        valueFile.AppendLine(EncodeErrorLine())
        valueFile.AppendLine()

        valueCheck.AppendLine()

        ' Output order follows the dictionary's enumeration, not file order. A key missing from
        ' DeviceAddress gets Nothing, which writes an empty third field.
        For i As Integer = 0 To Me.DeviceName.Keys.Count - 1
            key = Me.DeviceName.Keys.Cast(Of Object)()(i)

            valueFile.AppendFormatLine("{0},{1},{2}", key, Me.DeviceName.Item(key), Me.DeviceAddress.Item(key))
            ' The log numbers entries from 1, so three devices appear as i=1, 2 and 3.
            valueCheck.AppendFormatLine("i=[{0}] key=[{1}] DeviceName=[{2}] DeviceAddress=[{3}]", i + 1, key, Me.DeviceName.Item(key), Me.DeviceAddress.Item(key))
        Next

        logger.DebugFormat("----- {0}Context -----", ClassNamePrefix)
        logger.Debug(valueCheck.ToString())
        logger.DebugFormat("----- {0}.txt -----", ClassNamePrefix)
        logger.Debug(valueFile.ToString())
        logger.Debug("--------------------")

        Return ShareWrite(valueFile.ToString, False)
    End Function

End Class
