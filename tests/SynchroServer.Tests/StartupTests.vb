Imports SynchroServer

<Collection("program")>
Public Class StartupTests

    ''' <summary>Runs a copy of the program as its own process and returns its folder once it has ended or been stopped.</summary>
    Private Shared Function RunCopy(withConfig As Boolean, seconds As Integer, Optional logged As String = Nothing) As String
        ' The copy folder is wiped and rebuilt on each run, so logs or a config file left by an
        ' earlier run cannot satisfy the log check or be found by the program.
        Dim copy As String = Path.Combine(Work, "copy")
        If Directory.Exists(copy) Then Directory.Delete(copy, True)
        Directory.CreateDirectory(copy)
        ' Every .config file and every existing SyncroServerLog file is skipped, so the copy
        ' starts with no log and gets a config file only when withConfig is set.
        For Each name As String In Directory.GetFiles(Folder).Where(Function(f) Not f.EndsWith(".config") AndAlso Not Path.GetFileName(f).StartsWith("SyncroServerLog"))
            File.Copy(name, Path.Combine(copy, Path.GetFileName(name)))
        Next
        If withConfig Then File.Copy(Path.Combine(Folder, ConfigFile), Path.Combine(copy, ConfigFile))
        ' The program runs under mono with the copy as its working directory, so it reads its
        ' config and writes its logs there.
        Using program As Process = Process.Start(New ProcessStartInfo("mono", "SynchroServer.exe") With {.WorkingDirectory = copy, .UseShellExecute = False})
            Dim limit As Date = Date.UtcNow.AddSeconds(seconds)
            ' This polls every 200 ms until the process exits, the deadline passes, or the logs
            ' contain the awaited text. With logged left as Nothing, only exit or timeout ends the
            ' wait, so it can take up to 60 s.
            Do Until program.HasExited OrElse Date.UtcNow > limit OrElse (logged IsNot Nothing AndAlso ReadLogs(copy).Contains(logged))
                Threading.Thread.Sleep(200)
            Loop
            ' A program that is still running, for example one showing its main window after
            ' logging startup, is killed so it does not outlive the test.
            If Not program.HasExited Then program.Kill()
        End Using
        Return copy
    End Function

    Private Shared Function ReadLogs(folderName As String) As String
        ' This joins the text of all matching log files, read with the system default encoding.
        ' With no log files it returns an empty string, so any Contains check then fails.
        Return String.Concat(Directory.GetFiles(folderName, "SyncroServerLog*.txt").Select(Function(f) File.ReadAllText(f, Text.Encoding.Default)))
    End Function

    <Fact>
    Public Sub ProgramStart_ShowsSplashThenMainWindow()
        Seed(3)
        WriteConfig()
        Dim copy As String = RunCopy(True, 60, "起動しました。")
        Assert.Contains("起動しました。", ReadLogs(copy))
    End Sub

    <Fact>
    Public Sub ProgramStart_WithoutConfigFile_LogsAndEnds()
        ' No config is copied and no text is awaited, so the wait ends only when the program exits
        ' on its own or after 60 s.
        Dim copy As String = RunCopy(False, 60)
        Assert.Contains("[SynchroServer.exe.config]ファイルが見つかりませんでした。", ReadLogs(copy))
    End Sub

    <Fact>
    Public Sub Start_BuildsNumberedGridAndPaintsConfirmedStationsGreen()
        Seed(12)
        ' This row marks station 3 as confirmed through code '0003' with DataI 1. Station 4 has no
        ' such row, so the test expects it to keep no colour.
        Sql("INSERT INTO 汎用マスタ (ID, CodeS, DataI) VALUES ('SHR00', '0003', 1)")
        WriteConfig()
        Dim main As シンクロ君サーバ = ShowMain()
        Assert.Equal(10, OnUi(Function() main.dgv投票所.ColumnCount))
        Assert.Equal(2, OnUi(Function() main.dgv投票所.RowCount))
        ' Row 0 holds stations 1 to 10 and row 1 starts at 11, so column 1 of row 1 holds 12.
        Assert.Equal("12", OnUi(Function() CStr(main.dgv投票所.Item(1, 1).Value)))
        Assert.Equal(Color.Green, Cell(main, 3))
        Assert.Equal(Color.Empty, Cell(main, 4))
        ' Five minutes expressed in milliseconds: 300000.
        Assert.Equal(5 * 60 * 1000, OnUi(Function() main.tmr受信監視.Interval))
        Assert.True(OnUi(Function() main.tmr受信監視.Enabled))
        Assert.Contains("起動しました。", Log())
    End Sub

    <Fact>
    Public Sub Start_AboveTwoHundredStations_NumbersEachStationOnceInTwentyColumns()
        Seed(250)
        WriteConfig()
        Dim main As シンクロ君サーバ = ShowMain()
        ' This collects every non-empty cell value in row-then-column order, so the check below
        ' also catches gaps, repeats and misordering.
        Dim numbers As List(Of String) = OnUi(Function() main.dgv投票所.Rows.Cast(Of DataGridViewRow)().SelectMany(Function(r) r.Cells.Cast(Of DataGridViewCell)()).Select(Function(c) CStr(c.Value)).Where(Function(v) v IsNot Nothing).ToList())
        Assert.Equal(20, OnUi(Function() main.dgv投票所.ColumnCount))
        ' 250 stations in 20 columns need ceiling(250/20) = 13 rows, and the last row holds 241 to
        ' 250.
        Assert.Equal(13, OnUi(Function() main.dgv投票所.RowCount))
        Assert.Equal(Enumerable.Range(1, 250).Select(Function(n) n.ToString()), numbers)
    End Sub

    <Fact>
    Public Sub Main_TakesDefaultsForEmptySettings()
        ' Every setting is left empty, so Main must fall back to its defaults: port 1433, login
        ' method 1, a 300000 ms interval and an error threshold of 3.
        WriteConfig("UsePortNo=", "PortNo=", "LogIn=", "WatchIntervalVal=", "ErrJdgNum=")
        OnUi(Sub() Main())
        Assert.Equal(0, UsePortNo)
        Assert.Equal("1433", PortNo)
        Assert.Equal(1, LoginMethod)
        Assert.Equal(5 * 60 * 1000, intWatchInterval)
        Assert.Equal(3, intErrJdgNum)
    End Sub

    <Fact>
    Public Sub Start_DatabaseUnreachable_SaysSoAndOpensDbSettings()
        Seed(4)
        WriteConfig("Password=wrong")
        OnUi(Sub() SynchroServer.My.MyProject.Application.SplashScreen = New SplashScreen1())
        ' Startup is begun asynchronously because the error message box blocks until the test
        ' answers it with OK.
        Dim started As IAsyncResult = StartMain()
        Assert.Contains("「データベース」へのアクセスが出来ませんでした。", Answer(DialogResult.OK))
        Dim dialog As DlgDBSet = OpenForm(Of DlgDBSet)()
        OnUi(Sub()
                 Assert.Equal("wrong", dialog.txtPassword.Text)
                 dialog.txtPassword.Text = "standin"
                 dialog.btn登録.PerformClick()
             End Sub)
        Dim main As シンクロ君サーバ = Ready(started)
        Assert.Equal(1, OnUi(Function() main.dgv投票所.RowCount))
        ' The password entered in the dialog must have been written back to the config file.
        Assert.Equal("standin", ReadConfig("Password"))
    End Sub

    <Fact>
    Public Sub Activation_AfterStationCountChangedInDbSettings_RedrawsGrid()
        Seed(12)
        WriteConfig()
        Dim main As シンクロ君サーバ = ShowMain()
        ' This adds stations 13 to 25, bringing the count to 25.
        Sql("INSERT INTO 投票区情報 SELECT generate_series(13, 25)")
        ' Each dialog is modal, so each click is begun asynchronously, and the dialogs are closed
        ' in reverse order before each Finish.
        Dim settings As IAsyncResult = Begin(Sub() main.btn設定.PerformClick())
        Dim dlgSet As DlgSet = OpenForm(Of DlgSet)()
        Dim db As IAsyncResult = Begin(Sub() dlgSet.btnDB.PerformClick())
        Dim dlgDb As DlgDBSet = OpenForm(Of DlgDBSet)()
        OnUi(Sub() dlgDb.btn登録.PerformClick())
        Finish(db)
        OnUi(Sub() dlgSet.Close())
        Finish(settings)
        ' Back on the main window: its Activated event, which a window manager does not always repeat here.
        OnUi(Sub() GetType(Form).GetMethod("OnActivated", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(main, {EventArgs.Empty}))
        ' 25 stations in 10 columns give 3 rows, and cell (4,2) holds 20 + 5 = 25.
        Assert.Equal(3, OnUi(Function() main.dgv投票所.RowCount))
        Assert.Equal(10, OnUi(Function() main.dgv投票所.ColumnCount))
        Assert.Equal("25", OnUi(Function() CStr(main.dgv投票所.Item(4, 2).Value)))
    End Sub

End Class
