Imports Ionic.Zip
Imports SynchroServer

''' <summary>
''' The test classes in the "program" collection run one at a time, which these tests need because
''' they share the watch, send and work folders, the queried tables and shared flags such as
''' bl受信監視処理中.
''' </summary>
<Collection("program")>
Public Class CycleTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit disposes the class after every test, whether it passed or failed, so ResetClock runs
    ''' before the next test starts.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ResetClock()
    End Sub

    ''' <summary>A 投票情報 line of 58 fields as a station sends it.</summary>
    Private Shared Function CsvLine(personal As Integer, state As Integer, place As String, station As String, Optional sent As String = "", Optional reception As String = "1") As String
        ' Every field starts empty so that the join writes all 58 of them, e.g. 57 commas for a
        ' line with no values; the Send test checks outgoing lines for the same count.
        Dim fields(57) As String
        For i As Integer = 0 To 57
            fields(i) = ""
        Next
        fields(0) = personal.ToString()
        fields(1) = "1"
        fields(2) = "2026/12/20"
        fields(3) = "1"
        fields(4) = "1"
        fields(6) = reception
        fields(7) = state.ToString()
        fields(11) = "2026/12/16"
        fields(14) = place
        fields(15) = "2026/12/16 10:00:00"
        fields(52) = "user1"
        fields(53) = sent
        ' For example, station "0007" and personal 101 give "0007000101", so the rows that a zip
        ' brings can be counted by the station prefix of バーコード.
        fields(57) = station & "000" & personal
        Return String.Join(",", fields)
    End Function

    ''' <summary>Puts a zip with the ZIP password into the watch folder, holding name.csv with the lines.</summary>
    Private Shared Sub Drop(name As String, ParamArray lines As String())
        Using zip As New ZipFile()
            zip.Password = "zip-pw"
            ' The lines are joined and ended by CRLF and encoded with Encoding.Default, which the
            ' Send test also uses to read the program's own zips.
            zip.AddEntry(name & ".csv", Text.Encoding.Default.GetBytes(String.Join(vbCrLf, lines) & vbCrLf))
            zip.Save(Path.Combine(WatchFolder, name & ".zip"))
        End Using
    End Sub

    ''' <summary>Runs one cycle as the given control starts it and waits until the screen says it ended.</summary>
    Private Shared Sub Cycle(main As シンクロ君サーバ, start As Action)
        ' The label is cleared first so that the status text left by the cycle before cannot
        ' satisfy the wait.
        OnUi(Sub() main.ToolStripStatusLabel.Text = "")
        OnUi(start)
        WaitUntil(Function() main.ToolStripStatusLabel.Text = "画面更新終了" AndAlso main.btn更新.Enabled AndAlso Not bl受信監視処理中, "the end of the cycle")
    End Sub

    Private Shared Sub Refresh(main As シンクロ君サーバ)
        Cycle(main, Sub() main.btn更新.PerformClick())
    End Sub

    ''' <summary>One tick of the watch timer, as its Tick event reaches the program.</summary>
    Private Shared Sub Tick(main As シンクロ君サーバ)
        ' OnTick is not public, so it is invoked through reflection; this raises Tick at once
        ' rather than after the timer's interval.
        Cycle(main, Sub() GetType(Timer).GetMethod("OnTick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(main.tmr受信監視, {EventArgs.Empty}))
    End Sub

    Private Shared Function Value(sql As String) As String
        Dim table As DataTable = Query(sql)
        ' The result is Nothing when the query gives no row; only the first column of the first
        ' row is read.
        Return If(table.Rows.Count = 0, Nothing, table.Rows(0)(0).ToString())
    End Function

    <Fact>
    Public Sub Receive_ZipIntoTableAndBackup()
        SetHour(12)
        Seed(12)
        WriteConfig()
        Dim main As シンクロ君サーバ = ShowMain()
        Drop("0007_2", CsvLine(101, 1, "B01", "0007"), CsvLine(102, 2, "B01", "0007"))
        Refresh(main)
        Assert.Equal("2", Value("SELECT COUNT(*) FROM 投票情報 WHERE バーコード LIKE '0007%'"))
        Assert.Equal("2", Value("SELECT 投票状態 FROM 投票情報 WHERE 個人番号 = 102"))
        Assert.False(File.Exists(Path.Combine(WatchFolder, "0007_2.zip")))
        Assert.True(File.Exists(Path.Combine(WatchFolder, "backup", "0007_2.zip")))
        ' Index 7 is the station whose zip was just read.
        Assert.Equal(0, polls監視回数A(7))
        ' No SHR00 row is written at hour 12; the test at hour 21 shows a _1 zip writing one.
        Assert.Equal(0, Query("SELECT * FROM 汎用マスタ WHERE ID = 'SHR00'").Rows.Count)

        ' A zip that cannot be unzipped or whose CSV cannot be read stays for the next cycle; a name
        ' that is no station code, or a watch folder that cannot be reached, does not end the program.
        File.WriteAllText(Path.Combine(WatchFolder, "0008_2.zip"), "not a zip")
        Drop("0009_2", "103,1,2026/12/20")
        Drop("abcd_2", CsvLine(104, 1, "B01", "0006"))
        Refresh(main)
        Assert.True(File.Exists(Path.Combine(WatchFolder, "0008_2.zip")))
        Assert.True(File.Exists(Path.Combine(WatchFolder, "0009_2.zip")))
        Assert.True(File.Exists(Path.Combine(WatchFolder, "backup", "abcd_2.zip")))
        ' The station's corrected zip replaces the CSV that the failed read left.
        Drop("0009_2", CsvLine(103, 1, "B01", "0009"))
        Refresh(main)
        Assert.True(File.Exists(Path.Combine(WatchFolder, "backup", "0009_2.zip")))
        Assert.Equal("1", Value("SELECT COUNT(*) FROM 投票情報 WHERE 個人番号 = 103"))
        ' With the watch folder gone, the next cycle still ends, and only the log shows the
        ' failure.
        Directory.Delete(WatchFolder, True)
        Refresh(main)
        Assert.Contains("監視フォルダにアクセスできません。", Log())
    End Sub

    <Fact>
    Public Sub Send_UnsentRowsZippedPerStationAndMarkedSent()
        SetHour(12)
        Seed(12)
        WriteConfig()
        Sql("INSERT INTO 投票情報 (個人番号, 名簿区分, 執行日, 選挙ID, 処理ID, 投票状態, 投票日, 投票場所, 送信日時, 変更日時, 発表日時, バーコード) VALUES" &
            " (201, '1', '2026/12/20', 1, 1, 1, '2026/12/16', 'A01', NULL, NULL, NULL, '00030001')," &
            " (202, '1', '2026/12/20', 1, 1, 1, '2026/12/16', 'A01', NULL, NULL, NULL, '00030002')," &
            " (203, '1', '2026/12/20', 1, 1, 1, '2026/12/16', 'M02', NULL, NULL, NULL, '00050003')," &
            " (204, '1', '2026/12/20', 1, 1, 1, '2026/12/16', 'A01', '2026/12/16 09:00', '2026/12/16 08:00', NULL, '00050004')," &
            " (205, '1', '2026/12/20', 1, 1, 1, '2026/12/16', 'B01', '2026/12/16 09:00', NULL, '2026/12/16 10:00', '00050005')")
        Dim main As シンクロ君サーバ = ShowMain()
        ' A send folder that cannot be reached leaves the rows unsent, to go with the next cycle.
        Directory.Delete(SendFolder)
        Refresh(main)
        ' Rows 201, 202 and 203 stay unsent; rows 204 and 205 already had a 送信日時.
        Assert.Equal("3", Value("SELECT COUNT(*) FROM 投票情報 WHERE 送信日時 IS NULL"))
        ' Any file in Folder with a station-and-執行日 name is removed, so the later check that
        ' Folder holds no CSV concerns only the second cycle.
        For Each left As String In Directory.GetFiles(Folder, "000?20261220*")
            File.Delete(left)
        Next
        Directory.CreateDirectory(SendFolder)
        Refresh(main)
        Dim zips As String() = Directory.GetFiles(SendFolder, "*.zip").Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f).ToArray()
        ' There is one zip per station: 0003 with rows 201 and 202, and 0005 with row 203 alone,
        ' since 204 and 205 were sent before; row 203, at M02, still goes under 0005, the prefix
        ' of its バーコード.
        Assert.Equal(2, zips.Length)
        ' The name is the station code, then the eight-digit 執行日, then fourteen digits.
        Assert.Matches("^000320261220\d{14}\.zip$", zips(0))
        Assert.Matches("^000520261220\d{14}\.zip$", zips(1))
        Using zip As ZipFile = ZipFile.Read(Path.Combine(SendFolder, zips(0)))
            Dim content As New MemoryStream()
            zip(0).ExtractWithPassword(content, "zip-pw")
            Dim lines As String() = Text.Encoding.Default.GetString(content.ToArray()).Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
            Assert.Equal({"201", "202"}, lines.Select(Function(l) l.Split(","c)(0)))
            Assert.Equal(58, lines(0).Split(","c).Length)
            Assert.Equal("2026/12/20", lines(0).Split(","c)(2))
            Assert.Equal(str発表送信日時, lines(0).Split(","c)(53))
        End Using
        Assert.Empty(Directory.GetFiles(Folder, "*.csv"))
        Assert.Equal("0", Value("SELECT COUNT(*) FROM 投票情報 WHERE 送信日時 IS NULL"))
        ' Row 203 takes str発表送信日時 as its 送信日時, row 204 keeps its earlier one, and row 205, which
        ' has a 発表日時, keeps its 送信日時 but gains a 発表送信日時.
        Assert.Equal(Date.Parse(str発表送信日時), CDate(Query("SELECT 送信日時 FROM 投票情報 WHERE 個人番号 = 203").Rows(0)(0)))
        Assert.Equal(New Date(2026, 12, 16, 9, 0, 0), CDate(Query("SELECT 送信日時 FROM 投票情報 WHERE 個人番号 = 204").Rows(0)(0)))
        Dim announced As DataRow = Query("SELECT 送信日時, 発表送信日時 FROM 投票情報 WHERE 個人番号 = 205").Rows(0)
        Assert.Equal(New Date(2026, 12, 16, 9, 0, 0), CDate(announced(0)))
        Assert.Equal(Date.Parse(str発表送信日時), CDate(announced(1)))
    End Sub

    <Fact>
    Public Sub Confirmation_AtNight_ConfirmsStationAndReportsResend()
        SetHour(21)
        Seed(12)
        WriteConfig()
        Dim main As シンクロ君サーバ = ShowMain()
        Drop("0002_1", CsvLine(301, 1, "B01", "0002"))
        Refresh(main)
        ' At hour 21, a _1 zip gives the station's SHR00 row DataI 1 and turns its cell green.
        Assert.Equal("1", Value("SELECT DataI FROM 汎用マスタ WHERE ID = 'SHR00' AND CodeS = '0002'"))
        Assert.Equal(Color.Green, Cell(main, 2))
        Assert.False(File.Exists(Path.Combine(Folder, "tmpkakutei.csv")))

        ' This is a second _1 zip from a station that is already confirmed.
        Drop("0002_1", CsvLine(302, 1, "B01", "0002"))
        OnUi(Sub() main.Refresh())
        ' The cycle is started without Cycle because it stops at a question that must be answered
        ' Yes before it can end.
        OnUi(Sub() main.btn更新.PerformClick())
        Assert.StartsWith("確定後に投票情報を送信した投票所があります。", Answer(DialogResult.Yes))
        WaitUntil(Function() main.btn更新.Enabled AndAlso Not bl受信監視処理中, "the end of the cycle")
        Dim report As String = Directory.GetFiles(Folder, "確定再送信_*.csv").Single()
        Dim lines As String() = File.ReadAllLines(report, Text.Encoding.Default)
        Assert.Equal("投票区, 選挙, 件数,   ファイル名", lines(0))
        ' The columns are station, election, row count and zip name, each right-aligned in its
        ' column.
        Assert.Equal("  0002,    1,    1,                      0002_1.zip", lines(1))
        Assert.DoesNotContain("汎用マスタ確定書込みに失敗しました。", Log())
        File.Delete(report)
    End Sub

    <Fact>
    Public Sub Receive_StateRulesDecideWhichRowsChange()
        SetHour(12)
        Seed(12)
        WriteConfig()
        Sql("INSERT INTO 投票情報 (個人番号, 名簿区分, 執行日, 選挙ID, 処理ID, 受付区分, 投票状態, 投票場所, バーコード) VALUES" &
            " (401, '1', '2026/12/20', 1, 1, 'old', 0, 'B01', '00040401'), (402, '1', '2026/12/20', 1, 1, 'old', 1, 'B01', '00040402')," &
            " (403, '1', '2026/12/20', 1, 1, 'old', 4, 'B01', '00040403'), (404, '1', '2026/12/20', 1, 1, 'old', 2, 'B01', '00040404')," &
            " (405, '1', '2026/12/20', 1, 1, 'old', 1, 'B01', '00040405')")
        Dim main As シンクロ君サーバ = ShowMain()
        Dim sent As String = "2026/12/16 11:00:00"
        Drop("0004_2", CsvLine(401, 1, "B01", "0004", sent, "new"), CsvLine(402, 1, "B01", "0004", sent, "new"),
             CsvLine(403, 3, "B01", "0004", sent, "new"), CsvLine(404, 7, "B01", "0004", sent, "new"),
             CsvLine(405, 1, "B01", "0004", "", "new"), CsvLine(406, 1, "B01", "0004", sent, "new"))
        Refresh(main)
        Dim reception = Function(personal As Integer) Value("SELECT 受付区分 FROM 投票情報 WHERE 個人番号 = " & personal)
        ' Row 401 (stored 0, sent 1) and row 404 (stored 2, sent 7) are refused and logged, row
        ' 403 (stored 4, sent 3) is refused without a log line, row 405 has no sent time and is
        ' left alone, row 402 replaces its row, and row 406 is new.
        Assert.Equal("old", reception(401))
        Assert.Equal("new", reception(402))
        Assert.Equal("old", reception(403))
        Assert.Equal("old", reception(404))
        Assert.Equal("old", reception(405))
        Assert.Equal("new", reception(406))
        Dim written As String = Log()
        Assert.Contains("ＤＢ検索・不整合 [個人番号] 401", written)
        Assert.Contains("ＤＢ検索・不整合 [個人番号] 404", written)
        Assert.DoesNotContain("[個人番号] 403", written)
    End Sub

    <Fact>
    Public Sub Display_SilentStationsTurnRedAfterErrorCountAndClearWhenHeard()
        SetHour(12)
        Seed(12)
        ' Station 0004 has a SHR00 row from the start, which keeps its cell green through the
        ' silent ticks below.
        Sql("INSERT INTO 汎用マスタ (ID, CodeS, DataI) VALUES ('SHR00', '0004', 1)")
        WriteConfig("ErrJdgNum=2")
        Dim main As シンクロ君サーバ = ShowMain()
        ' The flag is set when either handler runs while InvokeRequired is true, that is, when the
        ' program changes these controls from another thread.
        Dim offUiThread As Boolean = False
        OnUi(Sub()
                 AddHandler main.ToolStripStatusLabel.TextChanged, Sub() offUiThread = offUiThread OrElse main.InvokeRequired
                 AddHandler main.lbl共通投票所1.BackColorChanged, Sub() offUiThread = offUiThread OrElse main.InvokeRequired
             End Sub)
        ' With ErrJdgNum=2, one silent tick leaves cell 1 uncoloured, and the second turns it red.
        Tick(main)
        Assert.Equal(Color.Empty, Cell(main, 1))
        Tick(main)
        Assert.Equal(Color.Red, Cell(main, 1))
        Assert.Equal(Color.Red, Cell(main, 12))
        Assert.Equal(Color.Green, Cell(main, 4))
        Assert.Equal(Color.Red, OnUi(Function() main.lbl共通投票所1.BackColor))
        Assert.Equal(Color.Red, OnUi(Function() main.lbl共通投票所2.BackColor))
        ' Only station 0001 is heard, so its cell and lbl共通投票所1 lose their red, while station 2
        ' and lbl共通投票所2 keep it.
        Drop("0001_2", CsvLine(501, 1, "A01", "0001"))
        Tick(main)
        Assert.Equal(Color.Empty, Cell(main, 1))
        Assert.Equal(Color.Red, Cell(main, 2))
        Assert.Equal(Color.Green, Cell(main, 4))
        Assert.NotEqual(Color.Red, OnUi(Function() main.lbl共通投票所1.BackColor))
        Assert.Equal(Color.Red, OnUi(Function() main.lbl共通投票所2.BackColor))
        Assert.False(offUiThread)
    End Sub

End Class
