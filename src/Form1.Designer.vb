<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class シンクロ君サーバ
    Inherits System.Windows.Forms.Form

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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(シンクロ君サーバ))
        Me.dgv投票所 = New System.Windows.Forms.DataGridView()
        Me.lbl共通投票所1 = New System.Windows.Forms.Label()
        Me.lbl共通投票所2 = New System.Windows.Forms.Label()
        Me.btn更新 = New System.Windows.Forms.Button()
        Me.btn終了 = New System.Windows.Forms.Button()
        Me.btn設定 = New System.Windows.Forms.Button()
        Me.tmr受信監視 = New System.Windows.Forms.Timer(Me.components)
        Me.btnDB更新 = New System.Windows.Forms.Button()
        Me.btnDB読み出し = New System.Windows.Forms.Button()
        Me.btnGetKakutei = New System.Windows.Forms.Button()
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
        Me.StsLabel = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ToolStripStatusLabel = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ToolStripStatusLabel1 = New System.Windows.Forms.ToolStripStatusLabel()
        CType(Me.dgv投票所, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.StatusStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'dgv投票所
        '
        Me.dgv投票所.AllowUserToAddRows = False
        Me.dgv投票所.AllowUserToDeleteRows = False
        Me.dgv投票所.AllowUserToResizeColumns = False
        Me.dgv投票所.AllowUserToResizeRows = False
        Me.dgv投票所.ClipboardCopyMode = System.Windows.Forms.DataGridViewClipboardCopyMode.Disable
        Me.dgv投票所.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgv投票所.ColumnHeadersVisible = False
        Me.dgv投票所.Cursor = System.Windows.Forms.Cursors.No
        DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle1.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle1.Font = New System.Drawing.Font("MS UI Gothic", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        DataGridViewCellStyle1.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle1.SelectionForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.dgv投票所.DefaultCellStyle = DataGridViewCellStyle1
        Me.dgv投票所.EditMode = System.Windows.Forms.DataGridViewEditMode.EditProgrammatically
        Me.dgv投票所.Enabled = False
        Me.dgv投票所.Location = New System.Drawing.Point(88, 120)
        Me.dgv投票所.MultiSelect = False
        Me.dgv投票所.Name = "dgv投票所"
        Me.dgv投票所.ReadOnly = True
        Me.dgv投票所.RowHeadersVisible = False
        Me.dgv投票所.RowTemplate.Height = 21
        Me.dgv投票所.ScrollBars = System.Windows.Forms.ScrollBars.None
        Me.dgv投票所.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgv投票所.ShowCellToolTips = False
        Me.dgv投票所.Size = New System.Drawing.Size(240, 150)
        Me.dgv投票所.TabIndex = 0
        Me.dgv投票所.TabStop = False
        '
        'lbl共通投票所1
        '
        Me.lbl共通投票所1.BackColor = System.Drawing.Color.White
        Me.lbl共通投票所1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lbl共通投票所1.Location = New System.Drawing.Point(64, 336)
        Me.lbl共通投票所1.Name = "lbl共通投票所1"
        Me.lbl共通投票所1.Size = New System.Drawing.Size(100, 30)
        Me.lbl共通投票所1.TabIndex = 1
        Me.lbl共通投票所1.Text = "共通投票所1"
        Me.lbl共通投票所1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lbl共通投票所2
        '
        Me.lbl共通投票所2.BackColor = System.Drawing.Color.White
        Me.lbl共通投票所2.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lbl共通投票所2.Location = New System.Drawing.Point(280, 336)
        Me.lbl共通投票所2.Name = "lbl共通投票所2"
        Me.lbl共通投票所2.Size = New System.Drawing.Size(100, 30)
        Me.lbl共通投票所2.TabIndex = 2
        Me.lbl共通投票所2.Text = "共通投票所2"
        Me.lbl共通投票所2.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'btn更新
        '
        Me.btn更新.BackColor = System.Drawing.Color.PaleGreen
        Me.btn更新.Font = New System.Drawing.Font("MS UI Gothic", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.btn更新.Location = New System.Drawing.Point(32, 432)
        Me.btn更新.Name = "btn更新"
        Me.btn更新.Size = New System.Drawing.Size(80, 30)
        Me.btn更新.TabIndex = 3
        Me.btn更新.Text = "画面更新"
        Me.btn更新.UseVisualStyleBackColor = False
        '
        'btn終了
        '
        Me.btn終了.BackColor = System.Drawing.Color.PaleGreen
        Me.btn終了.Font = New System.Drawing.Font("MS UI Gothic", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.btn終了.Location = New System.Drawing.Point(320, 432)
        Me.btn終了.Name = "btn終了"
        Me.btn終了.Size = New System.Drawing.Size(80, 30)
        Me.btn終了.TabIndex = 4
        Me.btn終了.Text = "閉じる"
        Me.btn終了.UseVisualStyleBackColor = False
        '
        'btn設定
        '
        Me.btn設定.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.btn設定.Location = New System.Drawing.Point(208, 432)
        Me.btn設定.Name = "btn設定"
        Me.btn設定.Size = New System.Drawing.Size(80, 40)
        Me.btn設定.TabIndex = 5
        Me.btn設定.UseVisualStyleBackColor = True
        '
        'tmr受信監視
        '
        '
        'btnDB更新
        '
        Me.btnDB更新.Enabled = False
        Me.btnDB更新.Location = New System.Drawing.Point(32, 384)
        Me.btnDB更新.Name = "btnDB更新"
        Me.btnDB更新.Size = New System.Drawing.Size(128, 30)
        Me.btnDB更新.TabIndex = 6
        Me.btnDB更新.Text = "デバッグDB更新"
        Me.btnDB更新.UseVisualStyleBackColor = True
        Me.btnDB更新.Visible = False
        '
        'btnDB読み出し
        '
        Me.btnDB読み出し.Enabled = False
        Me.btnDB読み出し.Location = New System.Drawing.Point(192, 384)
        Me.btnDB読み出し.Name = "btnDB読み出し"
        Me.btnDB読み出し.Size = New System.Drawing.Size(112, 31)
        Me.btnDB読み出し.TabIndex = 7
        Me.btnDB読み出し.Text = "受信スレッド"
        Me.btnDB読み出し.UseVisualStyleBackColor = True
        Me.btnDB読み出し.Visible = False
        '
        'btnGetKakutei
        '
        Me.btnGetKakutei.Enabled = False
        Me.btnGetKakutei.Location = New System.Drawing.Point(328, 384)
        Me.btnGetKakutei.Name = "btnGetKakutei"
        Me.btnGetKakutei.Size = New System.Drawing.Size(120, 31)
        Me.btnGetKakutei.TabIndex = 8
        Me.btnGetKakutei.Text = "確定塗潰し"
        Me.btnGetKakutei.UseVisualStyleBackColor = True
        Me.btnGetKakutei.Visible = False
        '
        'StatusStrip1
        '
        Me.StatusStrip1.BackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.StatusStrip1.Font = New System.Drawing.Font("メイリオ", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.StsLabel, Me.ToolStripStatusLabel, Me.ToolStripStatusLabel1})
        Me.StatusStrip1.Location = New System.Drawing.Point(0, 463)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.Size = New System.Drawing.Size(483, 22)
        Me.StatusStrip1.SizingGrip = False
        Me.StatusStrip1.TabIndex = 9
        '
        'StsLabel
        '
        Me.StsLabel.Name = "StsLabel"
        Me.StsLabel.Size = New System.Drawing.Size(0, 17)
        '
        'ToolStripStatusLabel
        '
        Me.ToolStripStatusLabel.Font = New System.Drawing.Font("メイリオ", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.ToolStripStatusLabel.Name = "ToolStripStatusLabel"
        Me.ToolStripStatusLabel.Size = New System.Drawing.Size(0, 17)
        '
        'ToolStripStatusLabel1
        '
        Me.ToolStripStatusLabel1.Name = "ToolStripStatusLabel1"
        Me.ToolStripStatusLabel1.Size = New System.Drawing.Size(0, 17)
        '
        'シンクロ君サーバ
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.WhiteSmoke
        Me.ClientSize = New System.Drawing.Size(483, 485)
        Me.ControlBox = False
        Me.Controls.Add(Me.StatusStrip1)
        Me.Controls.Add(Me.btnGetKakutei)
        Me.Controls.Add(Me.btnDB読み出し)
        Me.Controls.Add(Me.btnDB更新)
        Me.Controls.Add(Me.btn設定)
        Me.Controls.Add(Me.btn終了)
        Me.Controls.Add(Me.btn更新)
        Me.Controls.Add(Me.lbl共通投票所2)
        Me.Controls.Add(Me.lbl共通投票所1)
        Me.Controls.Add(Me.dgv投票所)
        Me.Font = New System.Drawing.Font("MS UI Gothic", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.Name = "シンクロ君サーバ"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "シンクロ君サーバー"
        CType(Me.dgv投票所, System.ComponentModel.ISupportInitialize).EndInit()
        Me.StatusStrip1.ResumeLayout(False)
        Me.StatusStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents dgv投票所 As System.Windows.Forms.DataGridView
    Friend WithEvents lbl共通投票所1 As System.Windows.Forms.Label
    Friend WithEvents lbl共通投票所2 As System.Windows.Forms.Label
    Friend WithEvents btn更新 As System.Windows.Forms.Button
    Friend WithEvents btn終了 As System.Windows.Forms.Button
    Friend WithEvents btn設定 As System.Windows.Forms.Button
    Friend WithEvents tmr受信監視 As System.Windows.Forms.Timer
    Friend WithEvents btnDB更新 As System.Windows.Forms.Button
    Friend WithEvents btnDB読み出し As System.Windows.Forms.Button
    Friend WithEvents btnGetKakutei As System.Windows.Forms.Button
    Friend WithEvents StatusStrip1 As System.Windows.Forms.StatusStrip
    Friend WithEvents StsLabel As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents ToolStripStatusLabel As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents ToolStripStatusLabel1 As System.Windows.Forms.ToolStripStatusLabel
End Class
