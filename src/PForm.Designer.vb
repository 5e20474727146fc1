Partial Class PForm
    Inherits System.Windows.Forms.Form

    Private Sub InitializeComponent()
        Me.SuspendLayout()
        '
        'PForm
        '
        Me.ClientSize = New System.Drawing.Size(284, 262)
        Me.Name = "PForm"
        Me.ResumeLayout(False)

    End Sub
End Class
