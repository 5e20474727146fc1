<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class MainWinEU
    Inherits BTComRelayApp.PForm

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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MainWinEU))
        Me.panelBase = New System.Windows.Forms.TableLayoutPanel()
        Me.panelData = New System.Windows.Forms.Panel()
        Me.lblTargetBiko = New System.Windows.Forms.Label()
        Me.lblTargetTekiyo = New System.Windows.Forms.Label()
        Me.btnQuit = New System.Windows.Forms.Button()
        Me.btnClearData = New System.Windows.Forms.Button()
        Me.btnCsvExport = New System.Windows.Forms.Button()
        Me.gridData = New BTComRelayApp.PDataGrid()
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar()
        Me.PrgIndicator = New ProgressControls.ProgressIndicator()
        Me.lblTargetDevice = New System.Windows.Forms.Label()
        Me.lblTitleData = New System.Windows.Forms.Label()
        Me.panelDevice = New System.Windows.Forms.Panel()
        Me.btnDownload2 = New System.Windows.Forms.Button()
        Me.lblFormHeight = New System.Windows.Forms.Label()
        Me.lblFormWidth = New System.Windows.Forms.Label()
        Me.btnDownload = New System.Windows.Forms.Button()
        Me.btnRemoveDevice = New System.Windows.Forms.Button()
        Me.btnEditDevice = New System.Windows.Forms.Button()
        Me.btnAddDevice = New System.Windows.Forms.Button()
        Me.gridDevice = New BTComRelayApp.PDataGrid()
        Me.pictureMaskDeviceGrid = New System.Windows.Forms.PictureBox()
        Me.lblTitleDevice = New System.Windows.Forms.Label()
        Me.ttMain = New System.Windows.Forms.ToolTip(Me.components)
        Me.HelpProvider1 = New System.Windows.Forms.HelpProvider()
        Me.panelBase.SuspendLayout()
        Me.panelData.SuspendLayout()
        Me.gridData.SuspendLayout()
        Me.panelDevice.SuspendLayout()
        Me.gridDevice.SuspendLayout()
        CType(Me.pictureMaskDeviceGrid, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'panelBase
        '
        Me.panelBase.ColumnCount = 1
        Me.panelBase.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.panelBase.Controls.Add(Me.panelData, 0, 1)
        Me.panelBase.Controls.Add(Me.panelDevice, 0, 0)
        Me.panelBase.Dock = System.Windows.Forms.DockStyle.Fill
        Me.panelBase.Location = New System.Drawing.Point(0, 0)
        Me.panelBase.Margin = New System.Windows.Forms.Padding(0)
        Me.panelBase.Name = "panelBase"
        Me.panelBase.RowCount = 2
        Me.panelBase.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 55.0!))
        Me.panelBase.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 45.0!))
        Me.panelBase.Size = New System.Drawing.Size(888, 714)
        Me.panelBase.TabIndex = 0
        '
        'panelData
        '
        Me.panelData.Controls.Add(Me.lblTargetBiko)
        Me.panelData.Controls.Add(Me.lblTargetTekiyo)
        Me.panelData.Controls.Add(Me.btnQuit)
        Me.panelData.Controls.Add(Me.btnClearData)
        Me.panelData.Controls.Add(Me.btnCsvExport)
        Me.panelData.Controls.Add(Me.gridData)
        Me.panelData.Controls.Add(Me.lblTargetDevice)
        Me.panelData.Controls.Add(Me.lblTitleData)
        Me.panelData.Dock = System.Windows.Forms.DockStyle.Fill
        Me.panelData.Location = New System.Drawing.Point(0, 392)
        Me.panelData.Margin = New System.Windows.Forms.Padding(0)
        Me.panelData.Name = "panelData"
        Me.panelData.Size = New System.Drawing.Size(888, 322)
        Me.panelData.TabIndex = 0
        '
        'lblTargetBiko
        '
        Me.lblTargetBiko.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblTargetBiko.BackColor = System.Drawing.Color.SpringGreen
        Me.lblTargetBiko.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblTargetBiko.Font = New System.Drawing.Font("メイリオ", 16.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.lblTargetBiko.Location = New System.Drawing.Point(526, 5)
        Me.lblTargetBiko.Name = "lblTargetBiko"
        Me.lblTargetBiko.Size = New System.Drawing.Size(354, 32)
        Me.lblTargetBiko.TabIndex = 8
        Me.lblTargetBiko.TextAlign = System.Drawing.ContentAlignment.BottomLeft
        '
        'lblTargetTekiyo
        '
        Me.lblTargetTekiyo.BackColor = System.Drawing.Color.SpringGreen
        Me.lblTargetTekiyo.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblTargetTekiyo.Font = New System.Drawing.Font("メイリオ", 16.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.lblTargetTekiyo.Location = New System.Drawing.Point(360, 5)
        Me.lblTargetTekiyo.Name = "lblTargetTekiyo"
        Me.lblTargetTekiyo.Size = New System.Drawing.Size(149, 32)
        Me.lblTargetTekiyo.TabIndex = 7
        Me.lblTargetTekiyo.TextAlign = System.Drawing.ContentAlignment.BottomLeft
        '
        'btnQuit
        '
        Me.btnQuit.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnQuit.Font = New System.Drawing.Font("メイリオ", 16.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnQuit.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.btnQuit.Location = New System.Drawing.Point(622, 247)
        Me.btnQuit.Name = "btnQuit"
        Me.btnQuit.Size = New System.Drawing.Size(259, 64)
        Me.btnQuit.TabIndex = 6
        Me.btnQuit.Text = "終　了"
        Me.btnQuit.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.btnQuit.UseVisualStyleBackColor = True
        '
        'btnClearData
        '
        Me.btnClearData.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnClearData.Font = New System.Drawing.Font("メイリオ", 16.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnClearData.Image = CType(resources.GetObject("btnClearData.Image"), System.Drawing.Image)
        Me.btnClearData.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.btnClearData.Location = New System.Drawing.Point(622, 115)
        Me.btnClearData.Name = "btnClearData"
        Me.btnClearData.Size = New System.Drawing.Size(258, 64)
        Me.btnClearData.TabIndex = 5
        Me.btnClearData.Text = "  　消　去　　　"
        Me.btnClearData.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.btnClearData.UseVisualStyleBackColor = True
        '
        'btnCsvExport
        '
        Me.btnCsvExport.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCsvExport.Font = New System.Drawing.Font("メイリオ", 16.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnCsvExport.Image = CType(resources.GetObject("btnCsvExport.Image"), System.Drawing.Image)
        Me.btnCsvExport.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.btnCsvExport.Location = New System.Drawing.Point(622, 40)
        Me.btnCsvExport.Name = "btnCsvExport"
        Me.btnCsvExport.Size = New System.Drawing.Size(258, 64)
        Me.btnCsvExport.TabIndex = 4
        Me.btnCsvExport.Text = "　　保　存　　　"
        Me.btnCsvExport.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.btnCsvExport.UseVisualStyleBackColor = True
        '
        'gridData
        '
        Me.gridData.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.gridData.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.gridData.Controls.Add(Me.ProgressBar1)
        Me.gridData.Controls.Add(Me.PrgIndicator)
        Me.gridData.DeleteQuestionMessage = "Are you sure to delete all the selected rows?"
        Me.gridData.EnableSort = False
        Me.gridData.FixedRows = 1
        Me.gridData.Font = New System.Drawing.Font("メイリオ", 16.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.gridData.Location = New System.Drawing.Point(10, 40)
        Me.gridData.Name = "gridData"
        Me.gridData.SelectionMode = SourceGrid.GridSelectionMode.Row
        Me.gridData.Size = New System.Drawing.Size(593, 278)
        Me.gridData.TabIndex = 3
        Me.gridData.TabStop = True
        Me.gridData.ToolTipText = ""
        '
        'ProgressBar1
        '
        Me.ProgressBar1.ForeColor = System.Drawing.Color.Lime
        Me.ProgressBar1.Location = New System.Drawing.Point(244, 188)
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.ProgressBar1.Size = New System.Drawing.Size(76, 12)
        Me.ProgressBar1.Style = System.Windows.Forms.ProgressBarStyle.Continuous
        Me.ProgressBar1.TabIndex = 12
        Me.ProgressBar1.Value = 50
        Me.ProgressBar1.Visible = False
        '
        'PrgIndicator
        '
        Me.PrgIndicator.BackColor = System.Drawing.Color.Transparent
        Me.PrgIndicator.CircleColor = System.Drawing.Color.PaleTurquoise
        Me.PrgIndicator.ForeColor = System.Drawing.Color.PaleTurquoise
        Me.PrgIndicator.Location = New System.Drawing.Point(246, 111)
        Me.PrgIndicator.Name = "PrgIndicator"
        Me.PrgIndicator.Percentage = 0!
        Me.PrgIndicator.Size = New System.Drawing.Size(79, 79)
        Me.PrgIndicator.TabIndex = 11
        Me.PrgIndicator.Visible = False
        '
        'lblTargetDevice
        '
        Me.lblTargetDevice.BackColor = System.Drawing.Color.SpringGreen
        Me.lblTargetDevice.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblTargetDevice.Font = New System.Drawing.Font("メイリオ", 16.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.lblTargetDevice.Location = New System.Drawing.Point(104, 5)
        Me.lblTargetDevice.Name = "lblTargetDevice"
        Me.lblTargetDevice.Size = New System.Drawing.Size(238, 32)
        Me.lblTargetDevice.TabIndex = 2
        Me.lblTargetDevice.TextAlign = System.Drawing.ContentAlignment.BottomLeft
        '
        'lblTitleData
        '
        Me.lblTitleData.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblTitleData.BackColor = System.Drawing.Color.SpringGreen
        Me.lblTitleData.Font = New System.Drawing.Font("メイリオ", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.lblTitleData.Location = New System.Drawing.Point(2, 5)
        Me.lblTitleData.Name = "lblTitleData"
        Me.lblTitleData.Size = New System.Drawing.Size(887, 31)
        Me.lblTitleData.TabIndex = 1
        Me.lblTitleData.Text = "データ"
        '
        'panelDevice
        '
        Me.panelDevice.Controls.Add(Me.btnDownload2)
        Me.panelDevice.Controls.Add(Me.lblFormHeight)
        Me.panelDevice.Controls.Add(Me.lblFormWidth)
        Me.panelDevice.Controls.Add(Me.btnDownload)
        Me.panelDevice.Controls.Add(Me.btnRemoveDevice)
        Me.panelDevice.Controls.Add(Me.btnEditDevice)
        Me.panelDevice.Controls.Add(Me.btnAddDevice)
        Me.panelDevice.Controls.Add(Me.gridDevice)
        Me.panelDevice.Controls.Add(Me.lblTitleDevice)
        Me.panelDevice.Dock = System.Windows.Forms.DockStyle.Fill
        Me.panelDevice.Location = New System.Drawing.Point(0, 0)
        Me.panelDevice.Margin = New System.Windows.Forms.Padding(0)
        Me.panelDevice.Name = "panelDevice"
        Me.panelDevice.Size = New System.Drawing.Size(888, 392)
        Me.panelDevice.TabIndex = 1
        '
        'btnDownload2
        '
        Me.btnDownload2.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnDownload2.Font = New System.Drawing.Font("メイリオ", 16.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.btnDownload2.Image = CType(resources.GetObject("btnDownload2.Image"), System.Drawing.Image)
        Me.btnDownload2.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.btnDownload2.Location = New System.Drawing.Point(622, 321)
        Me.btnDownload2.Name = "btnDownload2"
        Me.btnDownload2.Size = New System.Drawing.Size(259, 64)
        Me.btnDownload2.TabIndex = 6
        Me.btnDownload2.Text = "通　信 (残尿測定)"
        Me.btnDownload2.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.btnDownload2.UseVisualStyleBackColor = True
        '
        'lblFormHeight
        '
        Me.lblFormHeight.AutoSize = True
        Me.lblFormHeight.Location = New System.Drawing.Point(675, 3)
        Me.lblFormHeight.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblFormHeight.Name = "lblFormHeight"
        Me.lblFormHeight.Size = New System.Drawing.Size(70, 12)
        Me.lblFormHeight.TabIndex = 1
        Me.lblFormHeight.Text = "debug height"
        '
        'lblFormWidth
        '
        Me.lblFormWidth.AutoSize = True
        Me.lblFormWidth.Location = New System.Drawing.Point(675, 19)
        Me.lblFormWidth.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblFormWidth.Name = "lblFormWidth"
        Me.lblFormWidth.Size = New System.Drawing.Size(66, 12)
        Me.lblFormWidth.TabIndex = 2
        Me.lblFormWidth.Text = "debug width"
        '
        'btnDownload
        '
        Me.btnDownload.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnDownload.Font = New System.Drawing.Font("メイリオ", 16.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.btnDownload.Image = CType(resources.GetObject("btnDownload.Image"), System.Drawing.Image)
        Me.btnDownload.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.btnDownload.Location = New System.Drawing.Point(622, 250)
        Me.btnDownload.Name = "btnDownload"
        Me.btnDownload.Size = New System.Drawing.Size(259, 64)
        Me.btnDownload.TabIndex = 5
        Me.btnDownload.Text = "通　信 (定時測定)"
        Me.btnDownload.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.btnDownload.UseVisualStyleBackColor = True
        '
        'btnRemoveDevice
        '
        Me.btnRemoveDevice.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnRemoveDevice.Font = New System.Drawing.Font("メイリオ", 16.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.btnRemoveDevice.Image = CType(resources.GetObject("btnRemoveDevice.Image"), System.Drawing.Image)
        Me.btnRemoveDevice.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.btnRemoveDevice.Location = New System.Drawing.Point(622, 179)
        Me.btnRemoveDevice.Name = "btnRemoveDevice"
        Me.btnRemoveDevice.Size = New System.Drawing.Size(259, 64)
        Me.btnRemoveDevice.TabIndex = 4
        Me.btnRemoveDevice.Text = "　　削　除　　　"
        Me.btnRemoveDevice.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.btnRemoveDevice.UseVisualStyleBackColor = True
        '
        'btnEditDevice
        '
        Me.btnEditDevice.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnEditDevice.Font = New System.Drawing.Font("メイリオ", 16.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.btnEditDevice.Image = CType(resources.GetObject("btnEditDevice.Image"), System.Drawing.Image)
        Me.btnEditDevice.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.btnEditDevice.Location = New System.Drawing.Point(622, 108)
        Me.btnEditDevice.Name = "btnEditDevice"
        Me.btnEditDevice.Size = New System.Drawing.Size(259, 64)
        Me.btnEditDevice.TabIndex = 3
        Me.btnEditDevice.Text = "　　編　集　　　"
        Me.btnEditDevice.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.btnEditDevice.UseVisualStyleBackColor = True
        '
        'btnAddDevice
        '
        Me.btnAddDevice.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnAddDevice.Font = New System.Drawing.Font("メイリオ", 16.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.HelpProvider1.SetHelpKeyword(Me.btnAddDevice, "10008")
        Me.btnAddDevice.Image = CType(resources.GetObject("btnAddDevice.Image"), System.Drawing.Image)
        Me.btnAddDevice.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.btnAddDevice.Location = New System.Drawing.Point(622, 37)
        Me.btnAddDevice.Name = "btnAddDevice"
        Me.HelpProvider1.SetShowHelp(Me.btnAddDevice, True)
        Me.btnAddDevice.Size = New System.Drawing.Size(259, 64)
        Me.btnAddDevice.TabIndex = 2
        Me.btnAddDevice.Text = "　　追　加　　　"
        Me.btnAddDevice.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.btnAddDevice.UseVisualStyleBackColor = True
        '
        'gridDevice
        '
        Me.gridDevice.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.gridDevice.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.gridDevice.Controls.Add(Me.pictureMaskDeviceGrid)
        Me.gridDevice.DeleteQuestionMessage = "Are you sure to delete all the selected rows?"
        Me.gridDevice.EnableSort = False
        Me.gridDevice.FixedRows = 1
        Me.gridDevice.Font = New System.Drawing.Font("メイリオ", 16.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.gridDevice.Location = New System.Drawing.Point(7, 37)
        Me.gridDevice.Name = "gridDevice"
        Me.gridDevice.SelectionMode = SourceGrid.GridSelectionMode.Row
        Me.gridDevice.Size = New System.Drawing.Size(596, 352)
        Me.gridDevice.TabIndex = 1
        Me.gridDevice.TabStop = True
        Me.gridDevice.ToolTipText = ""
        '
        'pictureMaskDeviceGrid
        '
        Me.pictureMaskDeviceGrid.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.pictureMaskDeviceGrid.BackColor = System.Drawing.Color.Transparent
        Me.pictureMaskDeviceGrid.Location = New System.Drawing.Point(0, 0)
        Me.pictureMaskDeviceGrid.Margin = New System.Windows.Forms.Padding(2)
        Me.pictureMaskDeviceGrid.Name = "pictureMaskDeviceGrid"
        Me.pictureMaskDeviceGrid.Size = New System.Drawing.Size(594, 348)
        Me.pictureMaskDeviceGrid.TabIndex = 6
        Me.pictureMaskDeviceGrid.TabStop = False
        Me.pictureMaskDeviceGrid.Visible = False
        '
        'lblTitleDevice
        '
        Me.lblTitleDevice.BackColor = System.Drawing.Color.Aqua
        Me.lblTitleDevice.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblTitleDevice.Font = New System.Drawing.Font("メイリオ", 16.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.lblTitleDevice.Location = New System.Drawing.Point(0, 0)
        Me.lblTitleDevice.Margin = New System.Windows.Forms.Padding(0)
        Me.lblTitleDevice.Name = "lblTitleDevice"
        Me.lblTitleDevice.Size = New System.Drawing.Size(888, 34)
        Me.lblTitleDevice.TabIndex = 0
        Me.lblTitleDevice.Text = "デバイス"
        '
        'ttMain
        '
        Me.ttMain.IsBalloon = True
        Me.ttMain.ToolTipIcon = System.Windows.Forms.ToolTipIcon.Info
        '
        'HelpProvider1
        '
        Me.HelpProvider1.HelpNamespace = System.IO.Path.Combine(Application.StartupPath, "BTComRelayApp.chm")
        '
        'MainWinEU
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(888, 714)
        Me.Controls.Add(Me.panelBase)
        Me.HelpButton = True
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MinimumSize = New System.Drawing.Size(904, 752)
        Me.Name = "MainWinEU"
        Me.HelpProvider1.SetShowHelp(Me, True)
        Me.Text = "測定データ読み込みアプリ"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.panelBase.ResumeLayout(False)
        Me.panelData.ResumeLayout(False)
        Me.gridData.ResumeLayout(False)
        Me.panelDevice.ResumeLayout(False)
        Me.panelDevice.PerformLayout()
        Me.gridDevice.ResumeLayout(False)
        CType(Me.pictureMaskDeviceGrid, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents panelBase As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents panelData As System.Windows.Forms.Panel
    Friend WithEvents panelDevice As System.Windows.Forms.Panel
    Friend WithEvents lblTitleData As System.Windows.Forms.Label
    Friend WithEvents lblTitleDevice As System.Windows.Forms.Label
    Friend WithEvents btnClearData As System.Windows.Forms.Button
    Friend WithEvents btnCsvExport As System.Windows.Forms.Button
    Friend WithEvents gridData As PDataGrid
    Friend WithEvents lblTargetDevice As System.Windows.Forms.Label
    Friend WithEvents btnDownload As System.Windows.Forms.Button
    Friend WithEvents btnRemoveDevice As System.Windows.Forms.Button
    Friend WithEvents btnEditDevice As System.Windows.Forms.Button
    Friend WithEvents btnAddDevice As System.Windows.Forms.Button
    Friend WithEvents gridDevice As PDataGrid
    Friend WithEvents btnQuit As System.Windows.Forms.Button
    Friend WithEvents pictureMaskDeviceGrid As PictureBox
    Friend WithEvents lblTargetTekiyo As Label
    Friend WithEvents lblTargetBiko As Label
    Friend WithEvents ttMain As ToolTip
    Friend WithEvents PrgIndicator As ProgressControls.ProgressIndicator
    Friend WithEvents ProgressBar1 As ProgressBar
    Friend WithEvents lblFormHeight As Label
    Friend WithEvents lblFormWidth As Label
    Friend WithEvents HelpProvider1 As HelpProvider
    Friend WithEvents btnDownload2 As Button
End Class
