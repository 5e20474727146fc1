' Reads and writes a two-line context file through BaseContext. The first line holds either a
' ConnectEnd or a DisconnectEnd value, and the second holds the error information encoded by the
' base class. Only one of the two end values is kept at a time, which decides the line that
' SetContext writes.
Option Strict On
Option Explicit On

Imports System.Reflection
Imports System.Text

Public Class ConnectContext
    Inherits BaseContext

    Private logger As log4net.ILog = log4net.LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType)
    Private _ConnectEnd As String
    Private _DisconnectEnd As String

#Region "コンストラクタ"
    Public Sub New()

    End Sub

#End Region

#Region "プロパティ"
    Public Property ConnectEnd As String
        Get
            Return _ConnectEnd
        End Get
        Set(value As String)
            ' Setting either end value clears the other, so the two stay mutually exclusive.
            _ConnectEnd = value
            _DisconnectEnd = String.Empty
        End Set
    End Property

    Public Property DisconnectEnd As String
        Get
            Return _DisconnectEnd
        End Get
        Set(value As String)
            _DisconnectEnd = value
            _ConnectEnd = String.Empty
        End Set
    End Property
#End Region

#Region "ContextIOメソッド"

    ''' <summary>
    ''' Returns False if the read throws or either expected line is missing, but it still parses
    ''' whichever lines are present.
    ''' </summary>
    Public Overrides Function GetContext() As Boolean
        Dim bError As Boolean = False
        Dim ary As String() = Nothing

        'ファイル内容を行ごとに読み込む
        Try
            ary = ShareRead()
        Catch ex As Exception
            bError = True
        End Try
        ' A failed or null read is treated as an empty file, so the checks below report missing
        ' entries instead of throwing.
        If ary Is Nothing Then
            ary = New String() {}
        End If

        '+--------------------------+
        '| ConnectContextデータ成形 |
        '+--------------------------+
        '1行目 動作デバイス
        If ary.Length > 0 AndAlso ary(0).StartsWith("ConnectEnd") Then
            ConnectEnd = CommonUtility.GetValue(ary(0))
        ElseIf ary.Length > 0 AndAlso ary(0).StartsWith("DisconnectEnd") Then
            DisconnectEnd = CommonUtility.GetValue(ary(0))
        Else
            bError = True
            logger.ErrorFormat("Entry ConnectEnd/DisconnectEnd doesn't exist in file[{0}].", ContextFilename)
        End If

        '2行目 エラー情報
        If ary.Length > 1 AndAlso ary(1).StartsWith("Error") Then
            DecodeErrorLine(ary(1))
        Else
            bError = True
            logger.ErrorFormat("Entry Error doesn't exist in file[{0}].", ContextFilename)
        End If

        Return Not bError
    End Function

    Public Overrides Function SetContext() As Boolean
        Dim sb As New StringBuilder

        '1行目 動作デバイス名
        If String.IsNullOrEmpty(DisconnectEnd) Then
            sb.AppendFormatLine("ConnectEnd={0}", ConnectEnd)
        Else
            sb.AppendFormatLine("DisconnectEnd={0}", DisconnectEnd)
        End If

        '2行目 エラー情報
        sb.AppendLine(EncodeErrorLine())

        logger.DebugFormat("----- {0}.txt -----", ClassNamePrefix)
        logger.Debug(sb.ToString)
        logger.Debug("-----")

        Return ShareWrite(sb.ToString(), False)
    End Function
#End Region

End Class
