<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DeviceSearch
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
        Dim resources As New ComponentModel.ComponentResourceManager(GetType(DeviceSearch))
        Me.lblTitle = New System.Windows.Forms.Label()
        Me.lblStatusMessage = New System.Windows.Forms.Label()
        Me.btnRegist = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.gridDevice = New BTComRelayApp.PDataGrid()
        Me.ProgressBar = New System.Windows.Forms.ProgressBar()
        Me.PrgIndicator = New ProgressControls.ProgressIndicator()
        Me.btnRetry = New System.Windows.Forms.Button()
        Me.TextBox1 = New System.Windows.Forms.TextBox()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.gridDevice.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblTitle
        '
        Me.lblTitle.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblTitle.BackColor = System.Drawing.Color.DeepSkyBlue
        Me.lblTitle.Font = New System.Drawing.Font("メイリオ", 16.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.lblTitle.Location = New System.Drawing.Point(0, 0)
        Me.lblTitle.Margin = New System.Windows.Forms.Padding(0)
        Me.lblTitle.Name = "lblTitle"
        Me.lblTitle.Size = New System.Drawing.Size(673, 42)
        Me.lblTitle.TabIndex = 3
        Me.lblTitle.Text = "デバイスの検索"
        '
        'lblStatusMessage
        '
        Me.lblStatusMessage.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblStatusMessage.Font = New System.Drawing.Font("メイリオ", 16.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.lblStatusMessage.Location = New System.Drawing.Point(8, 46)
        Me.lblStatusMessage.Name = "lblStatusMessage"
        Me.lblStatusMessage.Size = New System.Drawing.Size(575, 40)
        Me.lblStatusMessage.TabIndex = 4
        Me.lblStatusMessage.Text = "未登録のデバイスを検索しています・・・"
        '
        'btnRegist
        '
        Me.btnRegist.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnRegist.Font = New System.Drawing.Font("メイリオ", 16.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.btnRegist.Image = CType(resources.GetObject("btnRegist.Image"), System.Drawing.Image)
        Me.btnRegist.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.btnRegist.Location = New System.Drawing.Point(40, 550)
        Me.btnRegist.Margin = New System.Windows.Forms.Padding(4)
        Me.btnRegist.Name = "btnRegist"
        Me.btnRegist.Size = New System.Drawing.Size(219, 80)
        Me.btnRegist.TabIndex = 9
        Me.btnRegist.Text = "登　録"
        Me.btnRegist.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.btnRegist.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Font = New System.Drawing.Font("メイリオ", 16.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnCancel.Image = CType(resources.GetObject("btnCancel.Image"), System.Drawing.Image)
        Me.btnCancel.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.btnCancel.Location = New System.Drawing.Point(407, 550)
        Me.btnCancel.Margin = New System.Windows.Forms.Padding(4)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(219, 80)
        Me.btnCancel.TabIndex = 10
        Me.btnCancel.Text = "戻　る"
        Me.btnCancel.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'gridDevice
        '
        Me.gridDevice.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.gridDevice.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.gridDevice.Controls.Add(Me.ProgressBar)
        Me.gridDevice.Controls.Add(Me.PrgIndicator)
        Me.gridDevice.DeleteQuestionMessage = "Are you sure to delete all the selected rows?"
        Me.gridDevice.EnableSort = False
        Me.gridDevice.FixedRows = 1
        Me.gridDevice.Font = New System.Drawing.Font("メイリオ", 16.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.gridDevice.Location = New System.Drawing.Point(9, 176)
        Me.gridDevice.Margin = New System.Windows.Forms.Padding(4)
        Me.gridDevice.Name = "gridDevice"
        Me.gridDevice.SelectionMode = SourceGrid.GridSelectionMode.Row
        Me.gridDevice.Size = New System.Drawing.Size(651, 368)
        Me.gridDevice.TabIndex = 2
        Me.gridDevice.TabStop = True
        Me.gridDevice.ToolTipText = ""
        '
        'ProgressBar
        '
        Me.ProgressBar.ForeColor = System.Drawing.Color.Lime
        Me.ProgressBar.Location = New System.Drawing.Point(272, 230)
        Me.ProgressBar.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.ProgressBar.Name = "ProgressBar"
        Me.ProgressBar.Size = New System.Drawing.Size(101, 20)
        Me.ProgressBar.Style = System.Windows.Forms.ProgressBarStyle.Continuous
        Me.ProgressBar.TabIndex = 13
        Me.ProgressBar.Visible = False
        '
        'PrgIndicator
        '
        Me.PrgIndicator.BackColor = System.Drawing.Color.Transparent
        Me.PrgIndicator.CircleColor = System.Drawing.Color.PaleTurquoise
        Me.PrgIndicator.ForeColor = System.Drawing.Color.PaleTurquoise
        Me.PrgIndicator.Location = New System.Drawing.Point(273, 135)
        Me.PrgIndicator.Margin = New System.Windows.Forms.Padding(4)
        Me.PrgIndicator.Name = "PrgIndicator"
        Me.PrgIndicator.Percentage = 0!
        Me.PrgIndicator.Size = New System.Drawing.Size(99, 99)
        Me.PrgIndicator.TabIndex = 12
        Me.PrgIndicator.Visible = False
        '
        'btnRetry
        '
        Me.btnRetry.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnRetry.Font = New System.Drawing.Font("メイリオ", 16.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.btnRetry.Image = CType(resources.GetObject("btnRetry.Image"), System.Drawing.Image)
        Me.btnRetry.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.btnRetry.Location = New System.Drawing.Point(451, 90)
        Me.btnRetry.Margin = New System.Windows.Forms.Padding(4)
        Me.btnRetry.Name = "btnRetry"
        Me.btnRetry.Size = New System.Drawing.Size(205, 80)
        Me.btnRetry.TabIndex = 12
        Me.btnRetry.Text = "再検索"
        Me.btnRetry.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.btnRetry.UseVisualStyleBackColor = True
        '
        'TextBox1
        '
        Me.TextBox1.Font = New System.Drawing.Font("MS UI Gothic", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.TextBox1.Location = New System.Drawing.Point(36, 100)
        Me.TextBox1.Name = "TextBox1"
        Me.TextBox1.Size = New System.Drawing.Size(220, 28)
        Me.TextBox1.TabIndex = 13
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(280, 100)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(68, 28)
        Me.Button1.TabIndex = 14
        Me.Button1.Text = "Button1"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'DeviceSearch
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(673, 649)
        Me.ControlBox = False
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.TextBox1)
        Me.Controls.Add(Me.btnRetry)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnRegist)
        Me.Controls.Add(Me.lblStatusMessage)
        Me.Controls.Add(Me.lblTitle)
        Me.Controls.Add(Me.gridDevice)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D
        Me.KeyPreview = True
        Me.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.Name = "DeviceSearch"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "DeviceSearch"
        Me.gridDevice.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents gridDevice As PDataGrid
    Friend WithEvents lblTitle As System.Windows.Forms.Label
    Friend WithEvents lblStatusMessage As System.Windows.Forms.Label
    Friend WithEvents btnRegist As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents btnRetry As System.Windows.Forms.Button
    Friend WithEvents ProgressBar As System.Windows.Forms.ProgressBar
    Friend WithEvents PrgIndicator As ProgressControls.ProgressIndicator
    Friend WithEvents TextBox1 As System.Windows.Forms.TextBox
    Friend WithEvents Button1 As System.Windows.Forms.Button
End Class
