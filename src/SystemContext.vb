' Records one request's command, counter, queue count and timestamps and writes them as KEY=value
' lines through the base class's shared write. It is output-only: GetContext throws, and
' SetContext writes with the end time filled in automatically. Helper methods format the request
' and result for display and measure elapsed time from the start or execution stamp to the end
' stamp, or to the current time while the request is still running.
Imports System.Text

Public Class SystemContext
    Inherits BaseContext

    Dim logger As log4net.ILog = log4net.LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)

    Property Command As ControlCommand
    Property Counter As String
    Property QueueCount As Integer
    Property StartTime As DateTime
    Property ExecTime As DateTime? = Nothing
    Property EndTime As DateTime? = Nothing
    Property RequestMemo As String
    Property ResultMemo As String

    ''' <summary>
    ''' StartTime is stamped at construction, so a fresh instance is already timing.
    ''' </summary>
    Public Sub New()
        Me.StartTime = Now
    End Sub

    Public Overrides Function GetContext() As Boolean
        Throw New NotSupportedException()
    End Function

    ''' <summary>
    ''' The command is written as its integer value, and when EndTimeAutoSet is True an unset end
    ''' time is stamped before formatting, so the End line is filled; an end time already set is
    ''' kept.
    ''' </summary>
    Public Function SetContextRaw(ByVal EndTimeAutoSet As Boolean) As Boolean
        Dim sb As New Text.StringBuilder
        sb.AppendFormatLine("Command={0}", CType(Me.Command, Integer))
        sb.AppendLine(Me.EncodeErrorLine)

        sb.AppendFormatLine("Counter={0}", Me.Counter)
        sb.AppendFormatLine("Start={0}", Me.FormatStartTime)
        sb.AppendFormatLine("Exec={0}", Me.FormatExecTime)
        If EndTimeAutoSet Then
            If EndTime.HasValue = False Then
                Me.SetEndTime()
            End If
        End If
        sb.AppendFormatLine("End={0}", Me.FormatEndTime)
        sb.AppendFormatLine("QueueCount={0}", Me.QueueCount)

        logger.DebugFormat("----- {0}.txt -----", Me.ClassNamePrefix)
        logger.Debug(sb.ToString)
        logger.Debug("-----")

        Return Me.ShareWrite(sb.ToString, False)
    End Function

    Public Overrides Function SetContext() As Boolean
        Return Me.SetContextRaw(True)
    End Function

    Public Overrides Sub Clear()
        MyBase.Clear()
        ' Clear restamps StartTime with the current time instead of blanking it.
        Me.SetStartTime()
        ExecTime = Nothing
        EndTime = Nothing
        Command = 0
        Counter = String.Empty
        RequestMemo = String.Empty
        ResultMemo = String.Empty
        QueueCount = 0
    End Sub

    Public Sub SetStartTime()
        Me.StartTime = Now
    End Sub

    Public Sub SetExecTime()
        Me.ExecTime = Now
    End Sub

    Public Sub SetEndTime()
        Me.EndTime = Now
    End Sub

    Public Function FormatStartTime() As String
        Return Me.StartTime.ToString("yyyy/MM/dd HH:mm:ss.fff")
    End Function

    Public Function FormatExecTime() As String
        If Not IsNothing(Me.ExecTime) Then
            Return Me.ExecTime.Value.ToString("yyyy/MM/dd HH:mm:ss.fff")
        End If
        Return ""
    End Function

    Public Function FormatEndTime() As String
        If Not IsNothing(Me.EndTime) Then
            Return Me.EndTime.Value.ToString("yyyy/MM/dd HH:mm:ss.fff")
        End If
        Return ""
    End Function

    Public Function FormatRequest(Optional ByVal AppendMemo As Boolean = False) As String
        ' The doubled braces emit literal braces around the counter, so command 3 with counter
        ' "12" becomes "(3)Name{12}", with Name the command's enum name; the memo is appended on a
        ' new line only when AppendMemo is True and the memo is non-empty.
        Return String.Format("({0}){1}{{{2}}}{3}", CType(Me.Command, Integer), Me.Command, Me.Counter,
                             If((String.IsNullOrEmpty(Me.RequestMemo)) Or (Not AppendMemo), String.Empty, Environment.NewLine + Me.RequestMemo))
    End Function

    Public Function FormatResult(Optional ByVal AppendMemo As Boolean = False) As String
        ' Gives "(code:Name)text", with the error code as a number and as its enum name, followed
        ' by the same optional memo rule as FormatRequest.
        Return String.Format("({0}:{1}){2}{3}", CType(Me.ErrorCode, Integer), Me.ErrorCode, Me.ErrorText,
                             If((String.IsNullOrEmpty(Me.ResultMemo)) Or (Not AppendMemo), String.Empty, Environment.NewLine + Me.ResultMemo))
    End Function

    ''' <summary>
    ''' Measures up to EndTime once set, otherwise up to the current time, so the value grows until
    ''' the request ends.
    ''' </summary>
    Public Function GetLap() As TimeSpan
        If Not IsNothing(Me.EndTime) Then
            Return Me.EndTime.Value.Subtract(Me.StartTime)
        End If
        Return Now.Subtract(Me.StartTime)
    End Function

    ''' <summary>
    ''' Returns zero when execution never started, so a request that is still queued reports no
    ''' execution time.
    ''' </summary>
    Public Function GetExecLap() As TimeSpan
        If Me.ExecTime.HasValue = False Then
            Return New TimeSpan
        End If

        If Not IsNothing(Me.EndTime) Then
            Return Me.EndTime.Value.Subtract(Me.ExecTime.Value)
        End If
        Return Now.Subtract(Me.ExecTime.Value)
    End Function

    Public Function Clone() As SystemContext
        ' The object initializer overrides the StartTime stamped by the constructor with this
        ' instance's own value.
        Return New SystemContext With {.ErrorCode = ErrorCode, .ErrorText = ErrorText, .Command = Command,
                                       .Counter = Counter, .StartTime = StartTime, .ExecTime = ExecTime,
                                       .EndTime = EndTime}
    End Function

End Class
