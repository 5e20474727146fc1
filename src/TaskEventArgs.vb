''' <summary>
''' Carries control and system context plus a current and maximum progress count with task events.
''' </summary>
Public Class TaskEventArgs
    Inherits EventArgs

    Property CtrlCtx As CtrlContext
    Property SystemCtx As SystemContext
    Property CurrentProgress As Integer
    Property MaxProgress As Integer
End Class
