''' <summary>
''' Base form that carries a DialogUserResponse, starting as Cancel so a form closed without an
''' explicit choice reports Cancel. On Load it titles itself with the application title and the
''' assembly version in brackets.
''' </summary>
Public Class PForm

    Private _DialogUserResponse As DialogUserResponse
    Public Property DialogUserResponse() As DialogUserResponse
        Get
            Return Me._DialogUserResponse
        End Get
        Set(ByVal value As DialogUserResponse)
            Me._DialogUserResponse = value
        End Set
    End Property

    Public Sub New()
        Me.DialogUserResponse = DialogUserResponse.Cancel
    End Sub

    Private Sub PForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

        Dim CurrentSerialNo As String = String.Empty

        Dim CurrentVersion As String = System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString

        Me.Text = CommonDefine.ApplicationTitle & _
                  " [" & CurrentVersion & "]" & CurrentSerialNo

    End Sub
End Class
