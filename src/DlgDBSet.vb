''' <summary>
''' A dialog for editing the database connection settings, which live in shared variables such as
''' ServerName, PortNo, DBName, UserID, Password, UsePortNo and LoginMethod, and in the config
''' object. On load, and after any revert, ControlDisp copies those shared values into the controls.
''' Register validates the fields and writes them back to the shared variables. It then stores them
''' in AppSettings, together with a connection string built from them under the "ConnectSql" entry,
''' and saves the configuration. Cancel, and declining to save after a failed ＤＢ情報取得 check, both
''' reload the shared values through ConfigRead and redisplay them, so the on-screen edits are
''' dropped.
''' </summary>
Public Class DlgDBSet

    Private Sub DlgDBSet_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ControlDisp()

    End Sub

    ''' <summary>
    ''' Only the value 1 means "use port" or "SQL Server login". Any other value, for example 0,
    ''' unchecks the port box or selects Windows login and disables the related text boxes.
    ''' </summary>
    Private Sub ControlDisp()
        txtServer.Text = ServerName
        txtPortNo.Text = PortNo
        If UsePortNo = 1 Then
            chkBoxPort.Checked = True
            txtPortNo.Enabled = True
        Else
            chkBoxPort.Checked = False
            txtPortNo.Enabled = False
        End If
        txtDataBase.Text = DBName
        txtUserID.Text = UserID
        txtPassword.Text = Password

        If LoginMethod = 1 Then
            radioSqlServer.Checked = True
            radioWindows.Checked = False
            txtUserID.Enabled = True
            txtPassword.Enabled = True
        Else
            radioWindows.Checked = True
            radioSqlServer.Checked = False
            txtUserID.Enabled = False
            txtPassword.Enabled = False
        End If

    End Sub

    ''' <summary>
    ''' The port text is kept while it is disabled, so checking the box again brings back the
    ''' earlier number.
    ''' </summary>
    Private Sub chkBoxPort_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkBoxPort.CheckedChanged
        If chkBoxPort.Checked Then
            txtPortNo.Enabled = True
        Else
            txtPortNo.Enabled = False
        End If

    End Sub

    ''' <summary>
    ''' The two radio buttons clear each other explicitly. Choosing Windows login disables the
    ''' credential boxes but leaves their text in place.
    ''' </summary>
    Private Sub radioWindows_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles radioWindows.CheckedChanged
        If radioWindows.Checked Then
            radioSqlServer.Checked = False
            txtUserID.Enabled = False
            txtPassword.Enabled = False
        End If

    End Sub

    Private Sub radioSqlServer_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles radioSqlServer.CheckedChanged
        If radioSqlServer.Checked Then
            radioWindows.Checked = False
            txtUserID.Enabled = True
            txtPassword.Enabled = True

        End If

    End Sub

    ''' <summary>
    ''' The checks run in order: server, port (only when the box is checked), database, then user ID
    ''' and password (only for SQL Server login). Each shared value is assigned as soon as its check
    ''' passes. For example, if the server is set but the database is empty, the method exits with
    ''' ServerName already updated.
    ''' </summary>
    Private Sub btn登録_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn登録.Click
        Dim ConnectString As String = String.Empty
        If txtServer.Text = String.Empty Then
            MessageBox.Show(Me, "データベースサーバー名が未設定です", "エラー", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
            txtServer.Focus()
            Exit Sub
        End If
        ServerName = txtServer.Text
        If chkBoxPort.Checked Then
            If txtPortNo.Text = String.Empty Then
                MessageBox.Show(Me, "ポート番号が未設定です", "エラー", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
                txtPortNo.Focus()
                Exit Sub
            End If
            UsePortNo = 1
            PortNo = txtPortNo.Text
        Else
            ' PortNo keeps its previous value here and is still written to AppSettings below.
            UsePortNo = 0
        End If
        If txtDataBase.Text = String.Empty Then
            MessageBox.Show(Me, "データベース名が未設定です", "エラー", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
            txtDataBase.Focus()
            Exit Sub
        End If
        DBName = txtDataBase.Text
        If radioSqlServer.Checked Then
            If txtUserID.Text = String.Empty Then
                MessageBox.Show(Me, "ユーザーＩＤが未設定です", "エラー", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
                txtUserID.Focus()
                Exit Sub
            End If
            If txtPassword.Text = String.Empty Then
                MessageBox.Show(Me, "パスワードが未設定です", "エラー", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
                txtPassword.Focus()
                Exit Sub
            End If
            LoginMethod = 1
            UserID = txtUserID.Text
            Password = txtPassword.Text
        Else
            ' In Windows mode, UserID and Password keep their previous values and are still saved.
            LoginMethod = 0
        End If
        If UsePortNo = 0 Then
            ConnectString = "Data Source = " & ServerName
        Else
            ConnectString = "Data Source = " & ServerName & "," & PortNo
        End If

        ConnectString = ConnectString & ";Initial Catalog = " & DBName & ";User ID = " & UserID & ";Password = " & Password

        ' If ＤＢ情報取得 returns False, the user chooses between saving the settings anyway (Yes) and
        ' reverting the form (No).
        If Not ModuleMain.ＤＢ情報取得() Then
            If DialogResult.Yes = MessageBox.Show(Me, "「データベース」へのアクセスが出来ませんでした。" & vbCrLf & "設定を保存しますか？", "ＤＢ接続設定", System.Windows.Forms.MessageBoxButtons.YesNo, System.Windows.Forms.MessageBoxIcon.Question) Then
                bSystemEndFlg = True
                ' Each Settings("key") lookup returns Nothing when the key is absent, so every one
                ' of these keys must already exist in the file.
                config.AppSettings.Settings("ServerName").Value = ServerName
                config.AppSettings.Settings("UsePortNo").Value = UsePortNo.ToString
                config.AppSettings.Settings("PortNo").Value = PortNo
                config.AppSettings.Settings("DBName").Value = DBName
                config.AppSettings.Settings("UserID").Value = UserID
                config.AppSettings.Settings("Password").Value = Password
                config.AppSettings.Settings("LogIn").Value = LoginMethod.ToString

                If UsePortNo = 0 Then
                    ConnectString = "Data Source = " & ServerName
                Else
                    ConnectString = "Data Source = " & ServerName & "," & PortNo
                End If

                ' Worked example: ServerName "srv", UsePortNo 1, PortNo "1433", DBName "db" and
                ' LoginMethod 0 give "Data Source = srv,1433;Initial Catalog = db;Integrated
                ' Security = True". With LoginMethod 1, the string ends in the User ID and
                ' Password parts instead.
                ConnectString = ConnectString & ";Initial Catalog = " & DBName & If(LoginMethod = 0, ";Integrated Security = True", ";User ID = " & UserID & ";Password = " & Password)

                config.ConnectionStrings.ConnectionStrings("ConnectSql").ConnectionString = ConnectString
                config.Save()
            Else
                ' No DialogResult is set on this path, so the dialog stays open and shows the
                ' stored values again.
                ConfigRead()
                ControlDisp()
                txtServer.Focus()
                Exit Sub
            End If
        Else
            ' On this path ＤＢ情報取得 returned True, and the settings are saved the same way as after
            ' a Yes answer, except that bSystemEndFlg is left unchanged.
            config.AppSettings.Settings("ServerName").Value = ServerName
            config.AppSettings.Settings("UsePortNo").Value = UsePortNo.ToString
            config.AppSettings.Settings("PortNo").Value = PortNo
            config.AppSettings.Settings("DBName").Value = DBName
            config.AppSettings.Settings("UserID").Value = UserID
            config.AppSettings.Settings("Password").Value = Password
            config.AppSettings.Settings("LogIn").Value = LoginMethod.ToString

            If UsePortNo = 0 Then
                ConnectString = "Data Source = " & ServerName
            Else
                ConnectString = "Data Source = " & ServerName & "," & PortNo
            End If

            ConnectString = ConnectString & ";Initial Catalog = " & DBName & If(LoginMethod = 0, ";Integrated Security = True", ";User ID = " & UserID & ";Password = " & Password)

            config.ConnectionStrings.ConnectionStrings("ConnectSql").ConnectionString = ConnectString
            config.Save()
        End If
        ' Under Mono a saved Configuration drops on its next Save the sections not changed since, so the
        ' connection string would be lost by 動作設定's next save; a fresh one keeps it.
        config = Configuration.ConfigurationManager.OpenMappedExeConfiguration(exeFileMap, Configuration.ConfigurationUserLevel.None)
        ' Setting DialogResult closes a modal dialog and returns OK to whoever showed it.
        Me.DialogResult = DialogResult.OK

    End Sub

    ''' <summary>
    ''' A field counts as unset only when both its text box and its shared value are empty. The port
    ''' is tested even when the port box is unchecked. The warning is informational only: execution
    ''' continues to the revert below either way.
    ''' </summary>
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        If radioWindows.Checked Then
            If (txtServer.Text.Length = 0 And ServerName.Length = 0) Or _
                (txtDataBase.Text.Length = 0 And DBName.Length = 0) Or _
                (txtPortNo.Text.Length = 0 And PortNo.Length = 0) Then
                MessageBox.Show(Me, "未設定項目があります。" & vbCrLf & "システムを終了します。", "ＤＢ接続設定", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
            End If
        Else
            If (txtServer.Text.Length = 0 And ServerName.Length = 0) Or _
                (txtDataBase.Text.Length = 0 And DBName.Length = 0) Or _
                (txtPortNo.Text.Length = 0 And PortNo.Length = 0) Or _
                (txtUserID.Text.Length = 0 And UserID.Length = 0) Or _
                (txtPassword.Text.Length = 0 And Password.Length = 0) Then
                MessageBox.Show(Me, "未設定項目があります。" & vbCrLf & "システムを終了します。", "ＤＢ接続設定", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
            End If

        End If
        ' Cancel always discards edits by reloading from the configuration, even though the shared
        ' values were partly overwritten by an earlier failed Register.
        ConfigRead()
        ControlDisp()
        Me.DialogResult = DialogResult.Cancel
    End Sub

    ''' <summary>
    ''' Empty values fall back to defaults: UsePortNo becomes 0, PortNo becomes "1433", the standard
    ''' SQL Server port, and LoginMethod becomes 1 (SQL Server login). CShort throws on text that is
    ''' not numeric. A missing key makes the .Value access fail with a NullReferenceException.
    ''' </summary>
    Private Sub ConfigRead()

        ServerName = config.AppSettings.Settings("ServerName").Value
        If config.AppSettings.Settings("UsePortNo").Value.Length = 0 Then
            UsePortNo = 0
        Else
            UsePortNo = CShort(config.AppSettings.Settings("UsePortNo").Value)
        End If
        If config.AppSettings.Settings("PortNo").Value.Length = 0 Then
            PortNo = "1433"
        Else
            PortNo = config.AppSettings.Settings("PortNo").Value
        End If
        DBName = config.AppSettings.Settings("DBName").Value
        If config.AppSettings.Settings("LogIn").Value.Length = 0 Then
            LoginMethod = 1
        Else
            LoginMethod = CShort(config.AppSettings.Settings("LogIn").Value)
        End If
        UserID = config.AppSettings.Settings("UserID").Value
        Password = config.AppSettings.Settings("Password").Value

    End Sub


End Class
