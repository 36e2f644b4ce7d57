<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DlgSet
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
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.btn登録 = New System.Windows.Forms.Button()
        Me.btnDB = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.txtTXFolder = New System.Windows.Forms.TextBox()
        Me.txtWatchInterval = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.txtWatchFolder = New System.Windows.Forms.TextBox()
        Me.btnFileDialog1 = New System.Windows.Forms.Button()
        Me.btnFileDialog2 = New System.Windows.Forms.Button()
        Me.btn確定削除 = New System.Windows.Forms.Button()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.txtErrJdgNum = New System.Windows.Forms.TextBox()
        Me.SuspendLayout()
        '
        'btn登録
        '
        Me.btn登録.BackColor = System.Drawing.Color.PaleGreen
        Me.btn登録.Font = New System.Drawing.Font("MS UI Gothic", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.btn登録.Location = New System.Drawing.Point(400, 208)
        Me.btn登録.Margin = New System.Windows.Forms.Padding(4)
        Me.btn登録.Name = "btn登録"
        Me.btn登録.Size = New System.Drawing.Size(80, 30)
        Me.btn登録.TabIndex = 4
        Me.btn登録.Text = "登　録"
        Me.btn登録.UseVisualStyleBackColor = False
        '
        'btnDB
        '
        Me.btnDB.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.btnDB.Font = New System.Drawing.Font("MS UI Gothic", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.btnDB.Location = New System.Drawing.Point(20, 210)
        Me.btnDB.Name = "btnDB"
        Me.btnDB.Size = New System.Drawing.Size(80, 30)
        Me.btnDB.TabIndex = 5
        Me.btnDB.Text = "DB設定"
        Me.btnDB.UseVisualStyleBackColor = False
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("MS UI Gothic", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Label1.Location = New System.Drawing.Point(28, 38)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(86, 15)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "監視フォルダ"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("MS UI Gothic", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Label2.Location = New System.Drawing.Point(28, 98)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(86, 15)
        Me.Label2.TabIndex = 3
        Me.Label2.Text = "送信フォルダ"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("MS UI Gothic", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Label3.Location = New System.Drawing.Point(28, 158)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(71, 15)
        Me.Label3.TabIndex = 4
        Me.Label3.Text = "更新間隔"
        '
        'txtTXFolder
        '
        Me.txtTXFolder.Location = New System.Drawing.Point(120, 96)
        Me.txtTXFolder.Name = "txtTXFolder"
        Me.txtTXFolder.Size = New System.Drawing.Size(310, 22)
        Me.txtTXFolder.TabIndex = 1
        Me.txtTXFolder.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'txtWatchInterval
        '
        Me.txtWatchInterval.Location = New System.Drawing.Point(120, 156)
        Me.txtWatchInterval.Name = "txtWatchInterval"
        Me.txtWatchInterval.Size = New System.Drawing.Size(70, 22)
        Me.txtWatchInterval.TabIndex = 2
        Me.txtWatchInterval.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Font = New System.Drawing.Font("MS UI Gothic", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Label4.Location = New System.Drawing.Point(200, 158)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(35, 15)
        Me.Label4.TabIndex = 8
        Me.Label4.Text = "(分)"
        '
        'txtWatchFolder
        '
        Me.txtWatchFolder.Location = New System.Drawing.Point(120, 36)
        Me.txtWatchFolder.Name = "txtWatchFolder"
        Me.txtWatchFolder.Size = New System.Drawing.Size(310, 22)
        Me.txtWatchFolder.TabIndex = 0
        Me.txtWatchFolder.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'btnFileDialog1
        '
        Me.btnFileDialog1.BackColor = System.Drawing.Color.LightGray
        Me.btnFileDialog1.Font = New System.Drawing.Font("MS UI Gothic", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.btnFileDialog1.Location = New System.Drawing.Point(430, 36)
        Me.btnFileDialog1.Name = "btnFileDialog1"
        Me.btnFileDialog1.Size = New System.Drawing.Size(30, 24)
        Me.btnFileDialog1.TabIndex = 9
        Me.btnFileDialog1.Text = "..."
        Me.btnFileDialog1.UseVisualStyleBackColor = False
        '
        'btnFileDialog2
        '
        Me.btnFileDialog2.BackColor = System.Drawing.Color.LightGray
        Me.btnFileDialog2.Font = New System.Drawing.Font("MS UI Gothic", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.btnFileDialog2.Location = New System.Drawing.Point(430, 94)
        Me.btnFileDialog2.Name = "btnFileDialog2"
        Me.btnFileDialog2.Size = New System.Drawing.Size(30, 24)
        Me.btnFileDialog2.TabIndex = 10
        Me.btnFileDialog2.Text = "..."
        Me.btnFileDialog2.UseVisualStyleBackColor = False
        '
        'btn確定削除
        '
        Me.btn確定削除.BackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.btn確定削除.Font = New System.Drawing.Font("MS UI Gothic", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.btn確定削除.Location = New System.Drawing.Point(180, 210)
        Me.btn確定削除.Name = "btn確定削除"
        Me.btn確定削除.Size = New System.Drawing.Size(120, 30)
        Me.btn確定削除.TabIndex = 6
        Me.btn確定削除.Text = "確定送信削除"
        Me.btn確定削除.UseVisualStyleBackColor = False
        '
        'Label5
        '
        Me.Label5.Font = New System.Drawing.Font("MS UI Gothic", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Label5.Location = New System.Drawing.Point(280, 158)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(112, 16)
        Me.Label5.TabIndex = 12
        Me.Label5.Text = "エラー判定回数"
        '
        'txtErrJdgNum
        '
        Me.txtErrJdgNum.Location = New System.Drawing.Point(400, 156)
        Me.txtErrJdgNum.Name = "txtErrJdgNum"
        Me.txtErrJdgNum.Size = New System.Drawing.Size(50, 22)
        Me.txtErrJdgNum.TabIndex = 3
        Me.txtErrJdgNum.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'DlgSet
        '
        Me.AcceptButton = Me.btn登録
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.WhiteSmoke
        Me.ClientSize = New System.Drawing.Size(504, 262)
        Me.ControlBox = False
        Me.Controls.Add(Me.txtErrJdgNum)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.btn確定削除)
        Me.Controls.Add(Me.btnFileDialog2)
        Me.Controls.Add(Me.btnFileDialog1)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.txtWatchInterval)
        Me.Controls.Add(Me.txtTXFolder)
        Me.Controls.Add(Me.txtWatchFolder)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.btn登録)
        Me.Controls.Add(Me.btnDB)
        Me.Font = New System.Drawing.Font("MS UI Gothic", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "DlgSet"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "動作設定"
        Me.TopMost = True
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents btn登録 As System.Windows.Forms.Button
    Friend WithEvents btnDB As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents txtTXFolder As System.Windows.Forms.TextBox
    Friend WithEvents txtWatchInterval As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents txtWatchFolder As System.Windows.Forms.TextBox
    Friend WithEvents btnFileDialog1 As System.Windows.Forms.Button
    Friend WithEvents btnFileDialog2 As System.Windows.Forms.Button
    Friend WithEvents btn確定削除 As System.Windows.Forms.Button
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents txtErrJdgNum As System.Windows.Forms.TextBox

End Class
