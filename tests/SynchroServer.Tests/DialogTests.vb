Imports SynchroServer

<Collection("program")>
Public Class DialogTests

    ''' <summary>
    ''' My.Forms gives the default instance of each form, created again on the next access after
    ''' DropForms sets it to Nothing.
    ''' </summary>
    Private Shared Function Forms() As SynchroServer.My.MyProject.MyForms
        Return SynchroServer.My.MyProject.Forms
    End Function

    ''' <summary>Clicks a dialog's button and returns the text of the message box it shows.</summary>
    Private Shared Function Press(button As Button, Optional result As DialogResult = DialogResult.OK) As String
        ' The click is only started, since the message box it opens is modal and would block a
        ' waiting call; Answer closes the box with the given result, and Finish then waits for the
        ' click handler to return.
        Dim click As IAsyncResult = Begin(Sub() button.PerformClick())
        Dim text As String = Answer(result)
        Finish(click)
        Return text
    End Function

    <Fact>
    Public Sub DbSettings_AtStartWithoutPassword_RegistersAndWritesConfig()
        Seed(5)
        ' An empty password makes the program open DlgDBSet at start; registering a password lets
        ' the start go on.
        WriteConfig("Password=")
        Dim started As IAsyncResult = StartMain()
        Dim dialog As DlgDBSet = OpenForm(Of DlgDBSet)()
        OnUi(Sub()
                 dialog.txtPassword.Text = "standin"
                 dialog.btn登録.PerformClick()
             End Sub)
        Dim main As シンクロ君サーバ = Ready(started)
        ' The five seeded stations fill one grid row.
        Assert.Equal(1, OnUi(Function() main.dgv投票所.RowCount))
        Assert.Equal("standin", ReadConfig("Password"))
        ' 動作設定's 登録 after DB設定's keeps the connection string that DB設定 saved.
        Dim clicked As IAsyncResult = Begin(Sub() main.btn設定.PerformClick())
        Dim settings As DlgSet = OpenForm(Of DlgSet)()
        OnUi(Sub() settings.btn登録.PerformClick())
        Finish(clicked)
        ' The password is saved inside the connection string, so it shows in the file with spaces
        ' around "=".
        Assert.Contains("Password = standin", File.ReadAllText(Path.Combine(Folder, ConfigFile)))
        Assert.Equal("zip-pw", ZipPassword)

        ' Windows authentication saves a connection string with integrated security and no SQL login.
        Dim shown As IAsyncResult = Begin(Function() Forms().DlgDBSet.ShowDialog())
        dialog = OpenForm(Of DlgDBSet)()
        OnUi(Sub()
                 dialog.radioWindows.Checked = True
                 dialog.btn登録.PerformClick()
             End Sub)
        Assert.Equal(DialogResult.OK, Finish(shown))
        ' LogIn "0" goes with the Windows authentication choice.
        Assert.Equal("0", ReadConfig("LogIn"))
        Assert.Contains("Initial Catalog = SynchroServer;Integrated Security = True""", File.ReadAllText(Path.Combine(Folder, ConfigFile)))
    End Sub

    <Fact>
    Public Sub DbSettings_ChecksEachValueAndSavesAFailingOneOnlyAfterYes()
        Seed(5)
        WriteConfig()
        ShowMain()
        Dim shown As IAsyncResult = Begin(Function() Forms().DlgDBSet.ShowDialog())
        Dim dialog As DlgDBSet = OpenForm(Of DlgDBSet)()
        ' The check empties one field, expects the message that pressing 登録 then shows, and puts
        ' the text back so that the next field is checked alone.
        Dim check = Function(field As TextBox, expected As String)
                        Dim kept As String = OnUi(Function() field.Text)
                        OnUi(Sub() field.Text = "")
                        Assert.Equal(expected, Press(dialog.btn登録))
                        OnUi(Sub() field.Text = kept)
                        Return True
                    End Function
        check(dialog.txtServer, "データベースサーバー名が未設定です")
        check(dialog.txtDataBase, "データベース名が未設定です")
        check(dialog.txtUserID, "ユーザーＩＤが未設定です")
        check(dialog.txtPassword, "パスワードが未設定です")
        ' The port field is checked only while the port box is ticked.
        OnUi(Sub() dialog.chkBoxPort.Checked = True)
        check(dialog.txtPortNo, "ポート番号が未設定です")
        OnUi(Sub() dialog.chkBoxPort.Checked = False)

        ' A wrong password fails the connection test, and the dialog asks whether to save anyway;
        ' No keeps the config and puts the saved password back into the field.
        OnUi(Sub() dialog.txtPassword.Text = "wrong")
        Assert.Contains("設定を保存しますか？", Press(dialog.btn登録, DialogResult.No))
        Assert.Equal("standin", ReadConfig("Password"))
        Assert.Equal("standin", OnUi(Function() dialog.txtPassword.Text))

        OnUi(Sub() dialog.txtPassword.Text = "wrong")
        ' Yes saves the failing value, closes the dialog with OK and sets bSystemEndFlg, which is
        ' reset here so that no later test starts with it set.
        Assert.Contains("設定を保存しますか？", Press(dialog.btn登録, DialogResult.Yes))
        Assert.Equal(DialogResult.OK, Finish(shown))
        Assert.Equal("wrong", ReadConfig("Password"))
        Assert.True(bSystemEndFlg)
        bSystemEndFlg = False
    End Sub

    <Fact>
    Public Sub DbSettings_Cancel_RestoresValuesFromConfig()
        Seed(5)
        WriteConfig()
        ShowMain()
        Dim shown As IAsyncResult = Begin(Function() Forms().DlgDBSet.ShowDialog())
        Dim dialog As DlgDBSet = OpenForm(Of DlgDBSet)()
        ' Cancel throws away the edits: the globals and the file hold the config's values again,
        ' and the port number goes back to 0.
        OnUi(Sub()
                 dialog.txtServer.Text = "elsewhere"
                 dialog.chkBoxPort.Checked = True
                 dialog.txtPortNo.Text = "2000"
                 dialog.txtDataBase.Text = "Other"
                 dialog.btnCancel.PerformClick()
             End Sub)
        Assert.Equal(DialogResult.Cancel, Finish(shown))
        Assert.Equal("127.0.0.1", ServerName)
        Assert.Equal(0, UsePortNo)
        Assert.Equal("SynchroServer", DBName)
        Assert.Equal("127.0.0.1", ReadConfig("ServerName"))
    End Sub

    <Fact>
    Public Sub OperationSettings_AtStartWithEqualFolders_TakesNewFoldersAndInterval()
        Seed(5)
        ' A watch folder equal to the send folder makes the program open DlgSet at start, before
        ' the main form is ready.
        WriteConfig("WatchFolder=" & SendFolder)
        Dim started As IAsyncResult = StartMain()
        Dim dialog As DlgSet = OpenForm(Of DlgSet)()
        OnUi(Sub()
                 Assert.Equal(SendFolder, dialog.txtWatchFolder.Text)
                 dialog.txtWatchFolder.Text = WatchFolder
                 dialog.txtWatchInterval.Text = "2"
                 dialog.txtErrJdgNum.Text = "4"
             End Sub)
        Finish(Begin(Sub() dialog.btn登録.PerformClick()))
        Dim main As シンクロ君サーバ = Ready(started)
        Assert.Equal(WatchFolder, strWatchFolder)
        Assert.Equal(4, intErrJdgNum)
        ' The interval is entered in minutes and the timer takes milliseconds: 2 gives 2 × 60 ×
        ' 1000 = 120000.
        Assert.Equal(2 * 60 * 1000, OnUi(Function() main.tmr受信監視.Interval))
        Assert.Equal({WatchFolder, "2", "4"}, {ReadConfig("WatchFolder"), ReadConfig("WatchIntervalVal"), ReadConfig("ErrJdgNum")})
    End Sub

    <Fact>
    Public Sub OperationSettings_FromSettingsButton_TimerTakesNewInterval()
        Seed(5)
        WriteConfig()
        Dim main As シンクロ君サーバ = ShowMain()
        Dim clicked As IAsyncResult = Begin(Sub() main.btn設定.PerformClick())
        Dim dialog As DlgSet = OpenForm(Of DlgSet)()
        OnUi(Sub()
                 dialog.txtWatchInterval.Text = "7"
                 dialog.btn登録.PerformClick()
             End Sub)
        Finish(clicked)
        ' 7 minutes give 420000 ms, and the timer runs again after the dialog closes.
        Assert.Equal(7 * 60 * 1000, OnUi(Function() main.tmr受信監視.Interval))
        Assert.True(OnUi(Function() main.tmr受信監視.Enabled))
    End Sub

    <Fact>
    Public Sub OperationSettings_ChecksEachValueAndFolderAccess()
        Seed(5)
        WriteConfig()
        Dim main As シンクロ君サーバ = ShowMain()
        Dim clicked As IAsyncResult = Begin(Sub() main.btn設定.PerformClick())
        Dim dialog As DlgSet = OpenForm(Of DlgSet)()
        ' Works like the check above, but puts a given value in the field before pressing 登録.
        Dim check = Function(field As TextBox, value As String, expected As String)
                        Dim kept As String = OnUi(Function() field.Text)
                        OnUi(Sub() field.Text = value)
                        Assert.Equal(expected, Press(dialog.btn登録))
                        OnUi(Sub() field.Text = kept)
                        Return True
                    End Function
        check(dialog.txtWatchFolder, "", "監視フォルダが未設定です")
        check(dialog.txtWatchFolder, SendFolder, "監視フォルダと送信フォルダが同一です。")
        check(dialog.txtTXFolder, "", "送信フォルダが未設定です")
        check(dialog.txtWatchInterval, "", "更新間隔が未設定です")
        check(dialog.txtWatchInterval, "abc", "更新間隔が数字ではありません")
        check(dialog.txtWatchInterval, "0", "更新間隔が不正です")
        ' An empty error count is reported as not a number, while an empty interval is reported as
        ' not set; 0 is refused for the interval and -1 for the count.
        check(dialog.txtErrJdgNum, "", "エラー判定回数が数字ではありません")
        check(dialog.txtErrJdgNum, "-1", "エラー判定回数が不正です")
        ' This folder is never created, so the access check fails, and answering No leaves the
        ' dialog open for another value.
        Dim missing As String = Path.Combine(Work, "missing")
        OnUi(Sub() dialog.txtWatchFolder.Text = missing)
        Assert.StartsWith("「監視フォルダ」へのアクセスが出来ませんでした。", Press(dialog.btn登録, DialogResult.No))
        Assert.True(OnUi(Function() dialog.Visible))
        ' With a reachable folder, 登録 closes the dialog, which lets the settings button's click
        ' return.
        OnUi(Sub()
                 dialog.txtWatchFolder.Text = WatchFolder
                 dialog.btn登録.PerformClick()
             End Sub)
        Finish(clicked)
    End Sub

    <Fact>
    Public Sub FirstActivation_UnwritableWatchFolder_OpensOperationSettings()
        Seed(5)
        ' At first activation the unreachable watch folder shows the access message and then opens
        ' DlgSet.
        WriteConfig("WatchFolder=" & Path.Combine(Work, "missing"))
        Dim started As IAsyncResult = StartMain()
        Assert.StartsWith("「監視フォルダ」へのアクセスが出来ませんでした。", Answer(DialogResult.OK))
        Dim dialog As DlgSet = OpenForm(Of DlgSet)()
        OnUi(Sub()
                 dialog.txtWatchFolder.Text = WatchFolder
                 dialog.btn登録.PerformClick()
             End Sub)
        ' The dialog closes on its own after 登録; only then does Ready wait for the main form to
        ' finish loading.
        WaitUntil(Function() Not dialog.Visible, "the settings to close")
        Ready(started)
        Assert.Equal(WatchFolder, strWatchFolder)
    End Sub

    <Fact>
    Public Sub ConfirmedSendDelete_RemovesConfirmationsAndGreen()
        Seed(12)
        ' The confirmation rows for stations 2 and 11 make station 11's cell green before the
        ' delete.
        Sql("INSERT INTO 汎用マスタ (ID, CodeS, DataI) VALUES ('SHR00', '0002', 1), ('SHR00', '0011', 1)")
        WriteConfig()
        Dim main As シンクロ君サーバ = ShowMain()
        Assert.Equal(Color.Green, Cell(main, 11))
        Dim clicked As IAsyncResult = Begin(Sub() main.btn設定.PerformClick())
        Dim dialog As DlgSet = OpenForm(Of DlgSet)()
        ' 確定削除 deletes every SHR00 row, clears both cells' colour and writes a success line to the
        ' log.
        OnUi(Sub() dialog.btn確定削除.PerformClick())
        Finish(clicked)
        Assert.Equal(0, Query("SELECT * FROM 汎用マスタ WHERE ID = 'SHR00'").Rows.Count)
        Assert.Equal(Color.Empty, Cell(main, 2))
        Assert.Equal(Color.Empty, Cell(main, 11))
        Assert.Contains("確定送信削除に成功しました。", Log())
    End Sub

    <Fact>
    Public Sub CloseButton_ClosesTheProgram()
        Seed(5)
        WriteConfig()
        Dim main As シンクロ君サーバ = ShowMain()
        OnUi(Sub() main.btn終了.PerformClick())
        ' Either a disposed or a hidden main form counts as closed.
        Assert.True(OnUi(Function() main.IsDisposed OrElse Not main.Visible))
    End Sub

End Class
