' Shows a message with buttons chosen by MessageFormType. The constructor only stores the type and
' text, and Load applies them: OK and Cancel for ConfirmMessage, or a single confirm button for
' ErrorMessage. Every button, and Escape acting through the matching button, writes the inherited
' DialogUserResponse and closes the form, so callers read that property after the form closes. A
' form closed any other way keeps the Cancel set by PForm's constructor.
Imports log4net

Public Class MessageForm
    Inherits PForm

    Public Const SelectDeviceAlert = "デバイスを選択してください。"
    Public Const CsvFileOutError = "通信データの保存時にエラーが発生しました。"
    Public Const CsvOutComplete = "ファイルへの保存が完了しました。"

    Public Const DeleteDeviceError = "デバイス削除中にエラーが発生しました。"
    Public Const RegistDeviceError = "デバイス登録中にエラーが発生しました。"
    Public Const DownloadError = "デバイス通信中にエラーが発生しました。" & vbCrLf & _
                                 "デバイスの電源が入っているか確認してください。"
    Public Const NoDataError = "デバイスにデータが保存されていません。"
    Public Const DeviceNameWrongAlert = "このデバイスは計測機器ではないかもしれません。" & vbCrLf & "登録を続けますか？"

    Public Const QuitConfirmation = "デバイス処理中です。" & vbCrLf & _
                                    "問題が発生している時以外はデバイス処理中に終了させないでください。" & vbCrLf & _
                                    "アプリを終了しますか？"

    ''' <summary>
    ''' Logger named after MessageForm, taken from the declaring type of the method running the
    ''' field initializer.
    ''' </summary>
    Private logger As ILog = LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod.DeclaringType)

    Private pMessageType As MessageFormType
    Public Property MessageType() As MessageFormType
        Get
            Return pMessageType
        End Get
        Set(ByVal value As MessageFormType)
            pMessageType = value
        End Set
    End Property

    Private pMessage As String
    Public Property Message() As String
        Get
            Return pMessage
        End Get
        Set(ByVal value As String)
            pMessage = value
        End Set
    End Property

    ''' <summary>
    ''' Both values are only stored here, and Load copies them onto the buttons and label, so
    ''' setting them after the form has loaded changes nothing on screen.
    ''' </summary>
    Public Sub New(ByVal MessageType As MessageFormType, _
                   ByVal Message As String)

        Me.InitializeComponent()

        Me.MessageType = MessageType
        Me.Message = Message

    End Sub


    Private Sub MessageForm_KeyUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyUp
        ' Escape acts like the closing button for the message type: confirm (Proceed) on error
        ' messages and Cancel on confirmations, and only while that button is enabled.
        If e.KeyCode = Keys.Escape Then
            logger.Debug("MessageForm_KeyUp")
            Select Case Me.MessageType
                Case MessageFormType.ErrorMessage
                    If Me.btnConfirm.Enabled Then
                        e.Handled = True
                        Call btnConfirm_Click(sender, New System.EventArgs)
                    End If
                Case MessageFormType.ConfirmMessage
                    If Me.btnCancel.Enabled Then
                        e.Handled = True
                        Call btnCancel_Click(sender, New System.EventArgs)
                    End If
            End Select
        End If
    End Sub

    Private Sub MessageForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Select Case Me.MessageType
            Case MessageFormType.ConfirmMessage
                Me.btnOk.Visible = True
                Me.btnCancel.Visible = True
                Me.btnConfirm.Visible = False
            Case MessageFormType.ErrorMessage
                Me.btnOk.Visible = False
                Me.btnCancel.Visible = False
                Me.btnConfirm.Visible = True
            Case Else
                ' Any other MessageFormType value fails here, before the label text is set.
                Throw New NotSupportedException("Unknown message type has set")
        End Select
        Me.lblMessage.Text = Me.Message
    End Sub


    Private Sub btnOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOk.Click
        Me.DialogUserResponse = DialogUserResponse.Proceed
        Me.Close()
    End Sub

    Private Sub btnConfirm_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnConfirm.Click
        ' Same result as OK; only the message type decides which of the two buttons is visible.
        Me.DialogUserResponse = DialogUserResponse.Proceed
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        ' Explicit Cancel, the same value PForm starts with.
        Me.DialogUserResponse = DialogUserResponse.Cancel
        Me.Close()
    End Sub

End Class
