''' <summary>
''' バックグラウンドスレッドにより非同期処理を行うタスク
''' </summary>
Public Class TaskArgument
    ''' <summary>
    ''' 制御コンテキスト
    ''' </summary>
    Public Property CtrlCtx() As CtrlContext
    ''' <summary>
    ''' システムコンテキスト
    ''' </summary>
    Public Property SystemCtx() As SystemContext
    ''' <summary>
    ''' タスク開始イベント
    ''' </summary>
    Public Property TaskStartedEventHandler() As TaskStartedEventDelegate
    ''' <summary>
    ''' タスク正常終了イベント
    ''' </summary>
    Public Property TaskCompletedEventHandler() As TaskCompletedEventDelegate
    ''' <summary>
    ''' タスク異常終了イベント
    ''' </summary>
    Public Property TaskAbendedEventHandler() As TaskAbendedEventDelegate
    ''' <summary>
    ''' タスク途中経過イベント
    ''' </summary>
    Public Property TaskProgressEventHandler() As TaskProgressEventDelegate
    ''' <summary>
    ''' 対象となるフォーム
    ''' </summary>
    Public Property TargetForm() As PForm
    ''' <summary>
    ''' Only the two contexts are set here. The event handlers and TargetForm stay Nothing until the
    ''' caller assigns them.
    ''' </summary>
    Public Sub New(cc As CtrlContext, sc As SystemContext)
        Me.CtrlCtx = cc
        Me.SystemCtx = sc
    End Sub
End Class
