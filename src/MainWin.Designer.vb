<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MainWin
    Inherits System.Windows.Forms.Form

    ' フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing Then
                If Not (components Is Nothing) Then
                    components.Dispose()
                End If
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ' Windows フォーム デザイナで必要です。
    Private components As System.ComponentModel.IContainer

    '--------------------------------------------------------------------------------
    ' メモ: 以下のプロシージャは、 Windows フォーム デザイナで必要です。
    ' Windows フォーム デザイナを使用して変更できます。  
    ' コード エディタは使わないでください。
    '--------------------------------------------------------------------------------
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MainWin))
        Me.NotifyIcon1 = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.ContextMenuStrip1 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.itmStatus = New System.Windows.Forms.ToolStripMenuItem()
        Me.sepBar1 = New System.Windows.Forms.ToolStripSeparator()
        Me.itmStart = New System.Windows.Forms.ToolStripMenuItem()
        Me.itmStop = New System.Windows.Forms.ToolStripMenuItem()
        Me.sepBar2 = New System.Windows.Forms.ToolStripSeparator()
        Me.itmQuit = New System.Windows.Forms.ToolStripMenuItem()
        Me.btnTestWin = New System.Windows.Forms.Button()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.lblPortNo = New System.Windows.Forms.Label()
        Me.lblDeviceName = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.lblDeviceAddress = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.lblLastRequest = New System.Windows.Forms.Label()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.lblLastResult = New System.Windows.Forms.Label()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.lblRequestMemo = New System.Windows.Forms.Label()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.lblResultMemo = New System.Windows.Forms.Label()
        Me.btnShowLog = New System.Windows.Forms.Button()
        Me.lblLastRequestTime = New System.Windows.Forms.Label()
        Me.lblLastResultTime = New System.Windows.Forms.Label()
        Me.txtHistory = New System.Windows.Forms.TextBox()
        Me.btnShowFolder = New System.Windows.Forms.Button()
        Me.btnQuit = New System.Windows.Forms.Button()
        Me.ContextMenuStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'NotifyIcon1
        '
        Me.NotifyIcon1.BalloonTipIcon = System.Windows.Forms.ToolTipIcon.Info
        Me.NotifyIcon1.ContextMenuStrip = Me.ContextMenuStrip1
        Me.NotifyIcon1.Icon = CType(resources.GetObject("NotifyIcon1.Icon"), System.Drawing.Icon)
        Me.NotifyIcon1.Text = "Bluetooth通信中継プログラム"
        Me.NotifyIcon1.Visible = True
        '
        'ContextMenuStrip1
        '
        Me.ContextMenuStrip1.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.ContextMenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.itmStatus, Me.sepBar1, Me.itmStart, Me.itmStop, Me.sepBar2, Me.itmQuit})
        Me.ContextMenuStrip1.Name = "ContextMenuStrip1"
        Me.ContextMenuStrip1.Size = New System.Drawing.Size(161, 104)
        '
        'itmStatus
        '
        Me.itmStatus.ForeColor = System.Drawing.Color.Blue
        Me.itmStatus.Name = "itmStatus"
        Me.itmStatus.Size = New System.Drawing.Size(160, 22)
        Me.itmStatus.Text = "監視中"
        '
        'sepBar1
        '
        Me.sepBar1.Name = "sepBar1"
        Me.sepBar1.Size = New System.Drawing.Size(157, 6)
        '
        'itmStart
        '
        Me.itmStart.Name = "itmStart"
        Me.itmStart.Size = New System.Drawing.Size(160, 22)
        Me.itmStart.Text = "監視開始"
        '
        'itmStop
        '
        Me.itmStop.Name = "itmStop"
        Me.itmStop.Size = New System.Drawing.Size(160, 22)
        Me.itmStop.Text = "監視停止"
        '
        'sepBar2
        '
        Me.sepBar2.Name = "sepBar2"
        Me.sepBar2.Size = New System.Drawing.Size(157, 6)
        '
        'itmQuit
        '
        Me.itmQuit.Name = "itmQuit"
        Me.itmQuit.Size = New System.Drawing.Size(160, 22)
        Me.itmQuit.Text = "プログラム終了"
        '
        'btnTestWin
        '
        Me.btnTestWin.Location = New System.Drawing.Point(10, 566)
        Me.btnTestWin.Margin = New System.Windows.Forms.Padding(2)
        Me.btnTestWin.Name = "btnTestWin"
        Me.btnTestWin.Size = New System.Drawing.Size(97, 41)
        Me.btnTestWin.TabIndex = 1
        Me.btnTestWin.Text = "テスト画面"
        Me.btnTestWin.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("MS UI Gothic", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Label2.Location = New System.Drawing.Point(7, 15)
        Me.Label2.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(68, 16)
        Me.Label2.TabIndex = 3
        Me.Label2.Text = "ステータス"
        '
        'lblStatus
        '
        Me.lblStatus.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblStatus.Font = New System.Drawing.Font("ＭＳ ゴシック", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.lblStatus.Location = New System.Drawing.Point(107, 9)
        Me.lblStatus.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(230, 29)
        Me.lblStatus.TabIndex = 4
        Me.lblStatus.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("MS UI Gothic", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Label1.Location = New System.Drawing.Point(7, 55)
        Me.Label1.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(70, 16)
        Me.Label1.TabIndex = 5
        Me.Label1.Text = "Port番号"
        '
        'lblPortNo
        '
        Me.lblPortNo.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblPortNo.Font = New System.Drawing.Font("ＭＳ ゴシック", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.lblPortNo.Location = New System.Drawing.Point(107, 48)
        Me.lblPortNo.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblPortNo.Name = "lblPortNo"
        Me.lblPortNo.Size = New System.Drawing.Size(230, 29)
        Me.lblPortNo.TabIndex = 6
        Me.lblPortNo.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblDeviceName
        '
        Me.lblDeviceName.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblDeviceName.Font = New System.Drawing.Font("ＭＳ ゴシック", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.lblDeviceName.Location = New System.Drawing.Point(107, 87)
        Me.lblDeviceName.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblDeviceName.Name = "lblDeviceName"
        Me.lblDeviceName.Size = New System.Drawing.Size(230, 29)
        Me.lblDeviceName.TabIndex = 7
        Me.lblDeviceName.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Font = New System.Drawing.Font("MS UI Gothic", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Label5.Location = New System.Drawing.Point(7, 94)
        Me.Label5.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(69, 16)
        Me.Label5.TabIndex = 8
        Me.Label5.Text = "Device名"
        '
        'lblDeviceAddress
        '
        Me.lblDeviceAddress.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblDeviceAddress.Font = New System.Drawing.Font("ＭＳ ゴシック", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.lblDeviceAddress.Location = New System.Drawing.Point(107, 126)
        Me.lblDeviceAddress.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblDeviceAddress.Name = "lblDeviceAddress"
        Me.lblDeviceAddress.Size = New System.Drawing.Size(230, 29)
        Me.lblDeviceAddress.TabIndex = 9
        Me.lblDeviceAddress.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Font = New System.Drawing.Font("MS UI Gothic", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Label7.Location = New System.Drawing.Point(10, 136)
        Me.Label7.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(56, 16)
        Me.Label7.TabIndex = 10
        Me.Label7.Text = "アドレス"
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Font = New System.Drawing.Font("MS UI Gothic", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Label8.Location = New System.Drawing.Point(11, 171)
        Me.Label8.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(72, 16)
        Me.Label8.TabIndex = 12
        Me.Label8.Text = "処理要求"
        '
        'lblLastRequest
        '
        Me.lblLastRequest.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblLastRequest.Font = New System.Drawing.Font("ＭＳ ゴシック", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.lblLastRequest.Location = New System.Drawing.Point(107, 207)
        Me.lblLastRequest.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblLastRequest.Name = "lblLastRequest"
        Me.lblLastRequest.Size = New System.Drawing.Size(230, 29)
        Me.lblLastRequest.TabIndex = 11
        Me.lblLastRequest.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Font = New System.Drawing.Font("MS UI Gothic", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Label10.Location = New System.Drawing.Point(11, 250)
        Me.Label10.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(72, 16)
        Me.Label10.TabIndex = 14
        Me.Label10.Text = "処理結果"
        '
        'lblLastResult
        '
        Me.lblLastResult.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblLastResult.Font = New System.Drawing.Font("ＭＳ ゴシック", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.lblLastResult.Location = New System.Drawing.Point(107, 283)
        Me.lblLastResult.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblLastResult.Name = "lblLastResult"
        Me.lblLastResult.Size = New System.Drawing.Size(230, 104)
        Me.lblLastResult.TabIndex = 13
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Font = New System.Drawing.Font("MS UI Gothic", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Label12.Location = New System.Drawing.Point(8, 406)
        Me.Label12.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(99, 16)
        Me.Label12.TabIndex = 16
        Me.Label12.Text = "要求パラメータ"
        '
        'lblRequestMemo
        '
        Me.lblRequestMemo.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblRequestMemo.Font = New System.Drawing.Font("ＭＳ ゴシック", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.lblRequestMemo.Location = New System.Drawing.Point(107, 400)
        Me.lblRequestMemo.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblRequestMemo.Name = "lblRequestMemo"
        Me.lblRequestMemo.Size = New System.Drawing.Size(230, 29)
        Me.lblRequestMemo.TabIndex = 15
        Me.lblRequestMemo.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label14
        '
        Me.Label14.AutoSize = True
        Me.Label14.Font = New System.Drawing.Font("MS UI Gothic", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Label14.Location = New System.Drawing.Point(10, 452)
        Me.Label14.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(77, 16)
        Me.Label14.TabIndex = 18
        Me.Label14.Text = "結果データ"
        '
        'lblResultMemo
        '
        Me.lblResultMemo.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblResultMemo.Font = New System.Drawing.Font("ＭＳ ゴシック", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.lblResultMemo.Location = New System.Drawing.Point(107, 439)
        Me.lblResultMemo.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblResultMemo.Name = "lblResultMemo"
        Me.lblResultMemo.Size = New System.Drawing.Size(230, 112)
        Me.lblResultMemo.TabIndex = 17
        '
        'btnShowLog
        '
        Me.btnShowLog.Location = New System.Drawing.Point(111, 566)
        Me.btnShowLog.Margin = New System.Windows.Forms.Padding(2)
        Me.btnShowLog.Name = "btnShowLog"
        Me.btnShowLog.Size = New System.Drawing.Size(97, 41)
        Me.btnShowLog.TabIndex = 21
        Me.btnShowLog.Text = "ログ表示"
        Me.btnShowLog.UseVisualStyleBackColor = True
        '
        'lblLastRequestTime
        '
        Me.lblLastRequestTime.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblLastRequestTime.Font = New System.Drawing.Font("ＭＳ ゴシック", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.lblLastRequestTime.Location = New System.Drawing.Point(107, 165)
        Me.lblLastRequestTime.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblLastRequestTime.Name = "lblLastRequestTime"
        Me.lblLastRequestTime.Size = New System.Drawing.Size(230, 29)
        Me.lblLastRequestTime.TabIndex = 22
        Me.lblLastRequestTime.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblLastResultTime
        '
        Me.lblLastResultTime.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblLastResultTime.Font = New System.Drawing.Font("ＭＳ ゴシック", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.lblLastResultTime.Location = New System.Drawing.Point(107, 244)
        Me.lblLastResultTime.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblLastResultTime.Name = "lblLastResultTime"
        Me.lblLastResultTime.Size = New System.Drawing.Size(230, 29)
        Me.lblLastResultTime.TabIndex = 23
        Me.lblLastResultTime.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'txtHistory
        '
        Me.txtHistory.Location = New System.Drawing.Point(354, 9)
        Me.txtHistory.Multiline = True
        Me.txtHistory.Name = "txtHistory"
        Me.txtHistory.ReadOnly = True
        Me.txtHistory.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtHistory.Size = New System.Drawing.Size(385, 542)
        Me.txtHistory.TabIndex = 24
        '
        'btnShowFolder
        '
        Me.btnShowFolder.Location = New System.Drawing.Point(212, 566)
        Me.btnShowFolder.Margin = New System.Windows.Forms.Padding(2)
        Me.btnShowFolder.Name = "btnShowFolder"
        Me.btnShowFolder.Size = New System.Drawing.Size(97, 41)
        Me.btnShowFolder.TabIndex = 25
        Me.btnShowFolder.Text = "フォルダ表示"
        Me.btnShowFolder.UseVisualStyleBackColor = True
        '
        'btnQuit
        '
        Me.btnQuit.Location = New System.Drawing.Point(628, 566)
        Me.btnQuit.Margin = New System.Windows.Forms.Padding(2)
        Me.btnQuit.Name = "btnQuit"
        Me.btnQuit.Size = New System.Drawing.Size(111, 41)
        Me.btnQuit.TabIndex = 26
        Me.btnQuit.Text = "終了（常駐解除）"
        Me.btnQuit.UseVisualStyleBackColor = True
        '
        'MainWin
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(762, 618)
        Me.Controls.Add(Me.btnQuit)
        Me.Controls.Add(Me.btnShowFolder)
        Me.Controls.Add(Me.txtHistory)
        Me.Controls.Add(Me.lblLastResultTime)
        Me.Controls.Add(Me.lblLastRequestTime)
        Me.Controls.Add(Me.btnShowLog)
        Me.Controls.Add(Me.Label14)
        Me.Controls.Add(Me.lblResultMemo)
        Me.Controls.Add(Me.Label12)
        Me.Controls.Add(Me.lblRequestMemo)
        Me.Controls.Add(Me.Label10)
        Me.Controls.Add(Me.lblLastResult)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.lblLastRequest)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.lblDeviceAddress)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.lblDeviceName)
        Me.Controls.Add(Me.lblPortNo)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.lblStatus)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.btnTestWin)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Margin = New System.Windows.Forms.Padding(2)
        Me.Name = "MainWin"
        Me.ShowInTaskbar = False
        Me.Text = "Bluetooth通信中継プログラム"
        Me.WindowState = System.Windows.Forms.FormWindowState.Minimized
        Me.ContextMenuStrip1.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents NotifyIcon1 As NotifyIcon
    Friend WithEvents ContextMenuStrip1 As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents itmQuit As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents sepBar2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents btnTestWin As System.Windows.Forms.Button
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents lblPortNo As System.Windows.Forms.Label
    Friend WithEvents lblDeviceName As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents lblDeviceAddress As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents itmStatus As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents sepBar1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents itmStart As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents itmStop As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents lblLastRequest As System.Windows.Forms.Label
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents lblLastResult As System.Windows.Forms.Label
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents lblRequestMemo As System.Windows.Forms.Label
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents lblResultMemo As System.Windows.Forms.Label
    Friend WithEvents btnShowLog As System.Windows.Forms.Button
    Friend WithEvents lblLastRequestTime As System.Windows.Forms.Label
    Friend WithEvents lblLastResultTime As System.Windows.Forms.Label
    Friend WithEvents txtHistory As TextBox
    Friend WithEvents btnShowFolder As Button
    Friend WithEvents btnQuit As Button
End Class
