' Context type that derives from BaseContext; both of its context operations throw
' NotImplementedException.
Option Strict On
Option Explicit On

Imports System.Reflection

Public Class SendContext
    Inherits BaseContext

    Private logger As log4net.ILog = log4net.LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType)

#Region "コンストラクタ"
    Public Sub New()

    End Sub

#End Region

#Region "ContextIOメソッド"

    ''' <summary>
    ''' Every call throws, so callers cannot read this context.
    ''' </summary>
    Public Overrides Function GetContext() As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overrides Function SetContext() As Boolean
        Throw New NotImplementedException()
    End Function
#End Region

End Class
