''' <summary>
''' Dialog form that shows one device's name and two free-text fields, and sets which fields can be
''' edited, the title and the action button from DeviceEntryMode. The caller sets the properties
''' before showing the form, and Load copies them into the text boxes. The action button writes the
''' edited Tekiyo and Biko back and sets DialogUserResponse to Proceed; Cancel sets it to Cancel.
''' MacAddress is never read or written by this form's code.
''' </summary>
Public Class DeviceEntry
    Inherits PForm

    ''' <summary>
    ''' 画面処理モード
    ''' </summary>
    Public Property DeviceEntryMode As DeviceEntryFormMode = DeviceEntryFormMode.Insert

    ''' <summary>
    ''' デバイス名
    ''' </summary>
    Public Property DeviceName As String = String.Empty

    ''' <summary>
    ''' 適用
    ''' </summary>
    Public Property Tekiyo As String = String.Empty

    ''' <summary>
    ''' 備考
    ''' </summary>
    Public Property Biko As String = String.Empty

    ''' <summary>
    ''' MACアドレス
    ''' </summary>
    Public Property MacAddress As String = String.Empty

    ''' <summary>
    ''' フォームロード処理
    ''' </summary>
    Private Sub DeviceEntry_Load(sender As Object, e As EventArgs) Handles Me.Load

        ' Values are copied into the controls only here, so the properties must be set before the
        ' form loads; later changes to them never reach the text boxes.
        Me.txtName.Text = Me.DeviceName
        Me.txtTekiyo.Text = Me.Tekiyo
        Me.txtBiko.Text = Me.Biko

        Select Case Me.DeviceEntryMode

            Case DeviceEntryFormMode.Insert

                ' The name is read-only in every mode, so btnRegist_Click never reads it back and
                ' DeviceName keeps the caller's value.
                Me.txtName.ReadOnly = True
                Me.txtTekiyo.ReadOnly = False
                Me.txtBiko.ReadOnly = False

                Me.lblTitle.Text = "デバイスの登録"
                Me.lblTitle.BackColor = Color.DeepSkyBlue
                Me.btnRegist.Text = "登　録"

                ' Focus starts on the first editable field.
                Me.txtTekiyo.Select()

            Case DeviceEntryFormMode.Modify

                Me.txtName.ReadOnly = True
                Me.txtTekiyo.ReadOnly = False
                Me.txtBiko.ReadOnly = False

                Me.lblTitle.Text = "デバイスの編集"
                Me.lblTitle.BackColor = Color.DarkKhaki
                Me.btnRegist.Text = "登　録"

                Me.txtTekiyo.Select()

            ' Every field is read-only here, and focus goes to Cancel rather than to the delete
            ' button.
            Case DeviceEntryFormMode.Delete

                Me.txtName.ReadOnly = True
                Me.txtTekiyo.ReadOnly = True
                Me.txtBiko.ReadOnly = True

                Me.lblTitle.Text = "以下のデバイスを削除します"
                Me.lblTitle.BackColor = Color.MediumVioletRed
                Me.btnRegist.Text = "削　除"

                Me.btnCancel.Select()

            Case Else
                ' An unlisted mode fails at load instead of showing a form whose title and button
                ' were never set.
                Throw New NotSupportedException("Unknown FormMode has set")

        End Select

    End Sub

    ''' <summary>
    ''' 登録ボタン押下時の処理
    ''' </summary>
    Private Sub btnRegist_Click(sender As Object, e As EventArgs) Handles btnRegist.Click

        ' One handler confirms insert, modify and delete, so after the form closes the caller
        ' tells them apart by DeviceEntryMode together with DialogUserResponse.
        Me.DialogUserResponse = DialogUserResponse.Proceed

        ' In delete mode the boxes are read-only, so these lines write back the loaded values
        ' unchanged.
        Me.Tekiyo = Me.txtTekiyo.Text
        Me.Biko = Me.txtBiko.Text

        Me.Close()

    End Sub


    ''' <summary>
    ''' キャンセルボタン押下時の処理
    ''' </summary>
    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click

        ' Tekiyo and Biko keep the values the caller passed in.
        Me.DialogUserResponse = DialogUserResponse.Cancel
        Me.Close()

    End Sub

End Class
