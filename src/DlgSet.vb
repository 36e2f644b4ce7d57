' Edits the watch folder, send folder, check interval in minutes and error-judgement count, which
' are kept in shared variables and in config's AppSettings, and can delete a row from a SQL Server
' table. Load copies the shared values into the text boxes, and the two browse buttons only fill
' those boxes. btn登録 checks each box in turn, copies each value into its variable and setting as
' it passes, tests folder access through シンクロ君サーバ, then saves and closes. The delete button opens
' its own connection from the shared server settings and reports the outcome through DialogResult.
Imports System.Data.SqlClient

Public Class DlgSet
    ''' <summary>
    ''' The boxes only display the current values; settings change only when btn登録 or the delete
    ''' button is used.
    ''' </summary>
    Private Sub DlgSet_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        txtWatchFolder.Text = strWatchFolder
        txtTXFolder.Text = strTXFolder
        txtWatchInterval.Text = strWatchInterval
        txtErrJdgNum.Text = strErrJdgNum
        txtWatchFolder.Focus()

    End Sub

    Private Sub btnFileDialog1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnFileDialog1.Click
        Dim FBD1 As System.Windows.Forms.FolderBrowserDialog
        FBD1 = New System.Windows.Forms.FolderBrowserDialog

        With FBD1
            .Description = "フォルダを指定してください。"
            .RootFolder = System.Environment.SpecialFolder.Desktop

            ' An empty box starts the browser at C:\, otherwise at the folder already typed, so
            ' the user carries on from the current choice.
            If txtWatchFolder.Text = String.Empty Then
                .SelectedPath = "C:\"
            Else
                .SelectedPath = txtWatchFolder.Text
            End If

            .ShowNewFolderButton = False

            ' Cancelling leaves the text box unchanged.
            If .ShowDialog(Me) = Windows.Forms.DialogResult.OK Then

                Me.txtWatchFolder.Text = .SelectedPath

            End If
        End With

    End Sub

    ''' <summary>
    ''' Same flow as btnFileDialog1_Click, but for the send folder box.
    ''' </summary>
    Private Sub btnFileDialog2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnFileDialog2.Click
        Dim FBD1 As System.Windows.Forms.FolderBrowserDialog
        FBD1 = New System.Windows.Forms.FolderBrowserDialog

        With FBD1
            .Description = "フォルダを指定してください。"
            .RootFolder = System.Environment.SpecialFolder.Desktop
            '↓「C:\」が初期状態で表示されるようにする
            If Me.txtTXFolder.Text = String.Empty Then
                .SelectedPath = "C:\"
            Else
                .SelectedPath = txtTXFolder.Text
            End If
            '↑「C:\」が初期状態で表示されるようにする
            .ShowNewFolderButton = False

            If .ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
                Me.txtTXFolder.Text = .SelectedPath
            End If
        End With

    End Sub

    ''' <summary>
    ''' Opens DlgDBSet modally, and its result is not used here.
    ''' </summary>
    Private Sub btnDB_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDB.Click
        DlgDBSet.ShowDialog()
    End Sub

    ''' <summary>
    ''' Each failed check focuses the offending box and returns, but values from boxes checked
    ''' earlier have already been copied into the shared variables and config, so those earlier
    ''' changes stay in memory unsaved.
    ''' </summary>
    Private Sub btn登録_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn登録.Click
        Dim sCheckStr As String = String.Empty
        Dim iCheckInt As Integer

        '監視フォルダ確認
        If txtWatchFolder.Text = String.Empty Then
            MessageBox.Show(Me, "監視フォルダが未設定です", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
            txtWatchFolder.Focus()
            Return
        End If

        '監視フォルダと送信フォルダが同一かチェックする。
        If txtWatchFolder.Text = txtTXFolder.Text Then
            MessageBox.Show(Me, "監視フォルダと送信フォルダが同一です。", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
            txtWatchFolder.Focus()
            Return
        End If

        strWatchFolder = txtWatchFolder.Text
        ' This changes the configuration in memory; it is saved on the Yes branches below or when the
        ' dialog closes with OK.
        config.AppSettings.Settings("WatchFolder").Value = strWatchFolder

        '送信フォルダ確認
        If txtTXFolder.Text = String.Empty Then
            MessageBox.Show(Me, "送信フォルダが未設定です", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
            txtTXFolder.Focus()
            Return
        End If

        strTXFolder = txtTXFolder.Text
        config.AppSettings.Settings("TXFolder").Value = strTXFolder

        '更新間隔
        If txtWatchInterval.Text = String.Empty Then
            MessageBox.Show(Me, "更新間隔が未設定です", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
            txtWatchInterval.Focus()
            Return
        End If

        sCheckStr = txtWatchInterval.Text
        If Not Integer.TryParse(sCheckStr, iCheckInt) Then 'TryParse()は数値変換ができたら真、できなかったら偽を返す。
            txtWatchInterval.Focus()
            MessageBox.Show(Me, "更新間隔が数字ではありません", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        Else
            ' Zero and negative values are rejected, and so are intervals whose milliseconds do not fit
            ' an Integer; only whole numbers from 1 to 35791 get through.
            If iCheckInt <= 0 OrElse iCheckInt > Integer.MaxValue \ 60000 Then '数字として妥当かをチェック
                txtWatchInterval.Focus()
                MessageBox.Show(Me, "更新間隔が不正です", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            End If
        End If

        strWatchInterval = txtWatchInterval.Text
        ' For example, "5" gives 5 * 60 * 1000 = 300000 milliseconds, and the range check above
        ' keeps this product inside Integer.
        intWatchInterval = CInt(strWatchInterval) * 60 * 1000
        config.AppSettings.Settings("WatchIntervalVal").Value = strWatchInterval

        'エラー判定回数
        sCheckStr = txtErrJdgNum.Text
        ' There is no separate empty check here, so an empty box fails TryParse and gets the
        ' not-a-number message. Any positive value is accepted, with no upper bound.
        If Not Integer.TryParse(sCheckStr, iCheckInt) Then 'TryParse()は数値変換ができたら真、できなかったら偽を返す。
            txtErrJdgNum.Focus()
            MessageBox.Show(Me, "エラー判定回数が数字ではありません", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        Else
            If iCheckInt <= 0 Then '数字として妥当かをチェック
                txtErrJdgNum.Focus()
                MessageBox.Show(Me, "エラー判定回数が不正です", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            End If
        End If
        strErrJdgNum = txtErrJdgNum.Text
        intErrJdgNum = CInt(strErrJdgNum)
        config.AppSettings.Settings("ErrJdgNum").Value = strErrJdgNum

        ' This runs only after every box has passed validation and been copied into the shared
        ' variables.
        If Not シンクロ君サーバ.checkRcvFolder Then
            ' Answering Yes saves and sets bSystemEndFlg but does not return, so control goes on
            ' to the send-folder check and then to the final save and OK close. Answering No
            ' returns to the dialog with the settings changed only in memory.
            If Windows.Forms.DialogResult.Yes = MessageBox.Show(Me, "「監視フォルダ」へのアクセスが出来ませんでした。" & vbNewLine & "設定を保存して終了しますか？", "動作設定", MessageBoxButtons.YesNo, MessageBoxIcon.Question) Then
                bSystemEndFlg = True '監視フォルダが不正なので終了させる。
                config.AppSettings.Settings("WatchFolder").Value = strWatchFolder
                config.Save()
            Else
                txtWatchFolder.Focus()
                Return
            End If
        End If

        If Not シンクロ君サーバ.checkTxFolder Then
            If Windows.Forms.DialogResult.Yes = MessageBox.Show(Me, "「送信フォルダ」へのアクセスが出来ませんでした。" & vbNewLine & "設定を保存して終了しますか？", "動作設定", MessageBoxButtons.YesNo, MessageBoxIcon.Question) Then
                bSystemEndFlg = True '送信フォルダが不正なので終了させる。
                config.AppSettings.Settings("TXFolder").Value = strTXFolder
                config.Save()
            Else
                txtTXFolder.Focus()
                Return
            End If
        End If

        ' Reached when both folders are accessible or each access failure was answered Yes.
        config.Save()
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub btn確定削除_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn確定削除.Click
        Cursor.Current = Cursors.WaitCursor

        Dim Cn As SqlClient.SqlConnection = Nothing
        Dim Cmd As SqlCommand
        Dim i As Integer

        Try ' 接続

            Cn = New SqlConnection
            ' When UsePortNo is 0 the port is left out; otherwise it is appended after a comma, so
            ' ServerName "srv" and PortNo "1433" give "Data Source = srv,1433".
            If UsePortNo = 0 Then
                Cn.ConnectionString = "Data Source = " + ServerName
            Else
                Cn.ConnectionString = "Data Source = " + ServerName + "," + PortNo
            End If
            Cn.ConnectionString = Cn.ConnectionString + ";Initial Catalog = " + DBName + ";User ID = " + UserID + ";Password = " + Password
            ' Open is inside the Try, so any failure to open the connection ends in Abort before
            ' any delete is attempted.
            Cn.Open()

        Catch ex As Exception '失敗
            logput("確定送信削除：接続に失敗しました。" & ex.Message)
            ' A failed connection closes the dialog with Abort, so the caller can tell it from a
            ' successful delete, which closes it with Ignore.
            DialogResult = DialogResult.Abort
            Cursor.Current = Cursors.Default
            Me.Close()
            Exit Sub
        End Try

        Try ' 送信確定有り無しテーブルレコードの削除

            Cmd = Cn.CreateCommand
            ' Removes every row of [汎用マスタ] whose ID is SHR00. If zero rows are deleted, the code
            ' still takes the success path.
            MySql = "DELETE FROM [汎用マスタ] WHERE ID = 'SHR00';"
            Cmd.CommandText = MySql
            i = Cmd.ExecuteNonQuery()

            ' The connection and command are released before paint確定解除 runs and before the dialog
            ' closes.
            If Cn.State <> ConnectionState.Closed Then
                Cn.Close()
            End If
            Cn.Dispose()
            Cmd.Dispose()
            Call シンクロ君サーバ.paint確定解除()
            DialogResult = DialogResult.Ignore
            logput("確定送信削除に成功しました。")
            Me.Close()

        Catch exp As Exception
            ' Cn is never Nothing here, because this Try is reached only after Open succeeded.
            If Cn.State <> ConnectionState.Closed Then
                Cn.Close()
            End If
            Cn.Dispose()
            If Cmd IsNot Nothing Then
                Cmd.Dispose()
            End If
            logput("確定送信削除に失敗しました。" & exp.Message)

            DialogResult = DialogResult.Abort
            Me.Close()
        End Try
    End Sub
End Class
