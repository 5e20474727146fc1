<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DeviceEntry
    Inherits PForm

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Windows フォーム デザイナーで必要です。
    Private components As System.ComponentModel.IContainer

    'メモ: 以下のプロシージャは Windows フォーム デザイナーで必要です。
    'Windows フォーム デザイナーを使用して変更できます。  
    'コード エディターを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(DeviceEntry))
        Me.lblTitle = New System.Windows.Forms.Label()
        Me.txtName = New System.Windows.Forms.TextBox()
        Me.lblName = New System.Windows.Forms.Label()
        Me.lblTekiyo = New System.Windows.Forms.Label()
        Me.txtTekiyo = New System.Windows.Forms.TextBox()
        Me.lblBiko = New System.Windows.Forms.Label()
        Me.txtBiko = New System.Windows.Forms.TextBox()
        Me.btnRegist = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'lblTitle
        '
        Me.lblTitle.BackColor = System.Drawing.Color.DeepSkyBlue
        Me.lblTitle.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblTitle.Font = New System.Drawing.Font("メイリオ", 16.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.lblTitle.Location = New System.Drawing.Point(0, 0)
        Me.lblTitle.Margin = New System.Windows.Forms.Padding(0)
        Me.lblTitle.Name = "lblTitle"
        Me.lblTitle.Size = New System.Drawing.Size(781, 42)
        Me.lblTitle.TabIndex = 1
        Me.lblTitle.Text = "デバイスの登録"
        '
        'txtName
        '
        Me.txtName.BackColor = System.Drawing.Color.Honeydew
        Me.txtName.Font = New System.Drawing.Font("メイリオ", 20.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.txtName.Location = New System.Drawing.Point(9, 90)
        Me.txtName.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.txtName.Name = "txtName"
        Me.txtName.ReadOnly = True
        Me.txtName.Size = New System.Drawing.Size(765, 47)
        Me.txtName.TabIndex = 2
        Me.txtName.TabStop = False
        '
        'lblName
        '
        Me.lblName.AutoSize = True
        Me.lblName.Font = New System.Drawing.Font("メイリオ", 16.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.lblName.Location = New System.Drawing.Point(13, 46)
        Me.lblName.Name = "lblName"
        Me.lblName.Size = New System.Drawing.Size(323, 33)
        Me.lblName.TabIndex = 3
        Me.lblName.Text = "デバイス名（編集できません）"
        '
        'lblTekiyo
        '
        Me.lblTekiyo.AutoSize = True
        Me.lblTekiyo.Font = New System.Drawing.Font("メイリオ", 16.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.lblTekiyo.Location = New System.Drawing.Point(11, 150)
        Me.lblTekiyo.Name = "lblTekiyo"
        Me.lblTekiyo.Size = New System.Drawing.Size(59, 33)
        Me.lblTekiyo.TabIndex = 5
        Me.lblTekiyo.Text = "適用"
        '
        'txtTekiyo
        '
        Me.txtTekiyo.Font = New System.Drawing.Font("メイリオ", 20.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.txtTekiyo.ImeMode = System.Windows.Forms.ImeMode.Hiragana
        Me.txtTekiyo.Location = New System.Drawing.Point(9, 194)
        Me.txtTekiyo.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.txtTekiyo.Name = "txtTekiyo"
        Me.txtTekiyo.Size = New System.Drawing.Size(765, 47)
        Me.txtTekiyo.TabIndex = 0
        '
        'lblBiko
        '
        Me.lblBiko.AutoSize = True
        Me.lblBiko.Font = New System.Drawing.Font("メイリオ", 16.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.lblBiko.Location = New System.Drawing.Point(13, 254)
        Me.lblBiko.Name = "lblBiko"
        Me.lblBiko.Size = New System.Drawing.Size(59, 33)
        Me.lblBiko.TabIndex = 6
        Me.lblBiko.Text = "備考"
        '
        'txtBiko
        '
        Me.txtBiko.Font = New System.Drawing.Font("メイリオ", 20.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.txtBiko.ImeMode = System.Windows.Forms.ImeMode.Hiragana
        Me.txtBiko.Location = New System.Drawing.Point(9, 296)
        Me.txtBiko.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.txtBiko.Multiline = True
        Me.txtBiko.Name = "txtBiko"
        Me.txtBiko.Size = New System.Drawing.Size(765, 138)
        Me.txtBiko.TabIndex = 1
        '
        'btnRegist
        '
        Me.btnRegist.Font = New System.Drawing.Font("メイリオ", 16.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.btnRegist.Image = CType(resources.GetObject("btnRegist.Image"), System.Drawing.Image)
        Me.btnRegist.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.btnRegist.Location = New System.Drawing.Point(125, 454)
        Me.btnRegist.Margin = New System.Windows.Forms.Padding(4)
        Me.btnRegist.Name = "btnRegist"
        Me.btnRegist.Size = New System.Drawing.Size(219, 80)
        Me.btnRegist.TabIndex = 2
        Me.btnRegist.Text = "登　録"
        Me.btnRegist.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.btnRegist.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Font = New System.Drawing.Font("メイリオ", 16.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnCancel.Image = CType(resources.GetObject("btnCancel.Image"), System.Drawing.Image)
        Me.btnCancel.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.btnCancel.Location = New System.Drawing.Point(439, 454)
        Me.btnCancel.Margin = New System.Windows.Forms.Padding(4)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(219, 80)
        Me.btnCancel.TabIndex = 3
        Me.btnCancel.Text = "戻　る"
        Me.btnCancel.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'DeviceEntry
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(781, 554)
        Me.ControlBox = False
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnRegist)
        Me.Controls.Add(Me.txtBiko)
        Me.Controls.Add(Me.lblBiko)
        Me.Controls.Add(Me.lblTekiyo)
        Me.Controls.Add(Me.txtTekiyo)
        Me.Controls.Add(Me.lblName)
        Me.Controls.Add(Me.txtName)
        Me.Controls.Add(Me.lblTitle)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D
        Me.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.Name = "DeviceEntry"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "測定データ読み取りアプリ"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblTitle As System.Windows.Forms.Label
    Friend WithEvents txtName As System.Windows.Forms.TextBox
    Friend WithEvents lblName As System.Windows.Forms.Label
    Friend WithEvents lblTekiyo As System.Windows.Forms.Label
    Friend WithEvents txtTekiyo As System.Windows.Forms.TextBox
    Friend WithEvents lblBiko As System.Windows.Forms.Label
    Friend WithEvents txtBiko As System.Windows.Forms.TextBox
    Friend WithEvents btnRegist As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
End Class
