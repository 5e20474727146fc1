Imports System.Text
Imports log4net

Public Class RecvContext
    Inherits BaseContext

    Private logger As ILog = LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)

    ''' <summary>
    ''' 読込み終了フラグ
    ''' </summary>
    Public Property RecvEnd As String

    ''' <summary>
    ''' 受信文字列
    ''' </summary>
    Public Property ReceiveMessage As String

    Public Overrides Function GetContext() As Boolean
        Dim hasError As Boolean = False
        Dim buff() As String = ShareRead()

        ' A missing first line marks failure, but parsing goes on, so the error line and the
        ' message are still read.
        If 0 < buff.Length AndAlso buff(0).StartsWith("RecvEnd") Then
            RecvEnd = CommonUtility.GetValue(buff(0))
        Else
            hasError = True
            logger.ErrorFormat("Entry RecvEnd doesn't exist in file[{0}].", ContextFilename)
        End If

        If 1 < buff.Length AndAlso buff(1).StartsWith("Error") Then
            DecodeErrorLine(buff(1))
        Else
            hasError = True
            logger.ErrorFormat("Entry Error doesn't exist in file[{0}].", ContextFilename)
        End If

        If 3 < buff.Length Then
            ReceiveMessage = buff(3)
        End If
        Return Not hasError
    End Function

    Public Overrides Function SetContext() As Boolean
        Dim value As New StringBuilder

        value.AppendFormatLine("RecvEnd={0}", RecvEnd)
        value.AppendLine(EncodeErrorLine())
        value.AppendLine()

        ' An empty message writes no fourth line, so a later GetContext leaves ReceiveMessage as
        ' it was.
        If Not String.IsNullOrEmpty(ReceiveMessage) Then
            value.AppendLine(ReceiveMessage)
        End If

        logger.DebugFormat("----- {0}.txt -----", ClassNamePrefix)
        logger.Debug(value.ToString())
        logger.Debug("-----")

        Return ShareWrite(value.ToString, False)
    End Function
End Class
