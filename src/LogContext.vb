''' <summary>
''' This context has no fields, so both overrides just return True. AppendContext adds a newline and
''' calls ShareWrite with True.
''' </summary>
Public Class LogContext
    Inherits BaseContext

    Public Sub New()
    End Sub
    Public Overrides Function GetContext() As Boolean
        Return True
    End Function

    Public Overrides Function SetContext() As Boolean
        Return True
    End Function

    Public Sub AppendContext(ByVal logdata As String)
        Me.ShareWrite(logdata + Environment.NewLine, True)
    End Sub

End Class
