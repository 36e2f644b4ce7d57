' Startup code. Main refuses to run when another process with the same name is already running. It
' then creates the daily log and loads connection and watch settings from the config file beside
' the executable, filling defaults for blank values. When required values are missing it shows
' setting dialogs. ＤＢ情報取得 then connects to SQL Server and fills shared fields: the polling-place
' count, the ZIP password, the voting day, the district-code digit count and the per-place
' monitoring arrays. All state lives in public module fields shared with the rest of the program.
' logput appends to the file that makeLogFile names, so makeLogFile must run before it.
Imports System.Configuration
Imports System.Windows.Forms
Imports Ionic.Zip

Module ModuleMain

    ''' <summary>
    ''' Main looks for this file name in the executable's folder; if the file is absent, the program
    ''' logs and exits.
    ''' </summary>
    Public Const ConfigFile As String = "SynchroServer.exe.config"
    Public logFileName As String = String.Empty
    Public exeFileMap As New ExeConfigurationFileMap
    Public myAppPath As String
    Public myWorkPlace As String
    Public dwnZipPath As String
    Public executDay As Date

    Public ServerName As String = String.Empty
    Public DBName As String = String.Empty
    Public UsePortNo As Short = 0
    Public PortNo As String = String.Empty
    Public LoginMethod As Short = 1
    Public UserID As String = String.Empty
    Public Password As String = String.Empty
    Public strWatchFolder As String = String.Empty
    Public strTXFolder As String = String.Empty
    Public strWatchInterval As String = String.Empty
    ''' <summary>
    ''' Watch interval in milliseconds, derived in Main from the minutes held in strWatchInterval.
    ''' </summary>
    Public intWatchInterval As Integer = 0
    Public strErrJdgNum As String = String.Empty
    Public intErrJdgNum As Integer = 0
    Public wFileName As String
    Public config As Configuration
    Public bRedrawDataGridView As Boolean = False

    Public gDlgSetFocusId As Short

    Public curNetworkName As String = String.Empty
    Public curNetworkAdapter As String = String.Empty

    Public bSystemEndFlg As Boolean  'システム終了制御フラグ

    Public touhyoukuCodeKeta As Integer   '投票区コード桁数

    Public mintSQL処理件数 As Integer

    Public intPollsNum As Integer = 0               '投票所の数を記憶する
    Public strVotingDay As String = String.Empty    '投票日を記憶する

    ''' <summary>
    ''' ＤＢ情報取得 sizes this with one slot per polling place; indices 1 to intPollsNum are used and
    ''' index 0 is left unused.
    ''' </summary>
    Public polls監視回数A() As Integer  '投票所監視回数（一般投個人情報受信完了用）
    ''' <summary>
    ''' Sized to consCommonPollsNum + 1 so that indices 1 and 2 can be used.
    ''' </summary>
    Public polls監視回数B() As Integer  '投票所監視回数（期日前投個人情報受信完了用）
    Public iKakuteiA() As Integer  '確定先

    Public Const consCommonPollsNum As Short = 2

    Public str個人番号() As String
    Public str名簿区分() As String
    Public str執行日() As String
    Public str選挙ID() As String
    Public str処理ID() As String
    Public strCsvItem(,) As String
    Public str送信日時() As String
    Public str変更日時() As String
    Public intUpdateFlg() As Short
    Public dtTxDateTime As Date

    '確定（外）送信
    Public tmpFileName As String
    Public kakuteiOutFileName As String


    Public iRecNTotal As Integer

    Public MySql As String = String.Empty
    Friend mstr処理時間 As String = ""
    Friend mobjDataReader As Common.DbDataReader = Nothing
    Public mobjAdoDB As CDB = Nothing
    Public mobjcmd As Common.DbCommand = Nothing
    Public str実行SQL As String = String.Empty
    Public bl受信監視処理中 As Boolean = False
    Public ZipPassword As String = String.Empty
    ''' <summary>
    ''' Starts as a zero-length array rather than Nothing, so Length and For Each work before
    ''' anything is stored.
    ''' </summary>
    Public str共通投個人番号() As Integer = New Integer(-1) {}
    Public lstCsvFile() As String = Nothing
    Public str発表送信日時 As String = String.Empty
    Public accessFolderCheckReq As Boolean = False

    Public Sub Main()
        Dim PrevInst As System.Diagnostics.Process() '２重起動チェック用
        Dim PrcssName As String '２重起動チェック用
        Dim nowDate As Date
        Dim configFileName As String

        Cursor.Current = Cursors.WaitCursor

        'すでにプロセスが起動していれば終了する（２重起動チェック）
        PrcssName = System.Diagnostics.Process.GetCurrentProcess.ProcessName
        PrevInst = System.Diagnostics.Process.GetProcessesByName(PrcssName)
        ' GetProcessesByName includes the current process, so an upper bound above 0 means at
        ' least one other instance with the same name is running.
        If PrevInst.GetUpperBound(0) > 0 Then
            logput("二重起動を防止しました。")
            End
        End If

        myAppPath = System.Reflection.Assembly.GetExecutingAssembly.Location
        myWorkPlace = My.Application.Info.DirectoryPath

        nowDate = Date.Now
        ' Only the date part is kept; makeLogFile builds the daily log name from it, so this must
        ' be set first.
        executDay = nowDate.Date

        makeLogFile()

        '　configを読み込む
        configFileName = AppDomain.CurrentDomain.GetData("APP_CONFIG_FILE").ToString
        wFileName = My.Application.Info.DirectoryPath & "\" & ConfigFile
        If My.Computer.FileSystem.FileExists(wFileName) = False Then
            configFileName = "[" & ConfigFile & "]ファイルが見つかりませんでした。"
            logput(configFileName)
            End
        End If
        ' Repoints the AppDomain at the config file beside the executable when it was using
        ' another path.
        If (configFileName <> wFileName) Then
            AppDomain.CurrentDomain.SetData("APP_CONFIG_FILE", wFileName)
        End If

        exeFileMap.ExeConfigFilename = wFileName
        ' All settings below are read from this mapped configuration, not from the default
        ' ConfigurationManager.AppSettings.
        config = ConfigurationManager.OpenMappedExeConfiguration(exeFileMap, ConfigurationUserLevel.None)

        ServerName = config.AppSettings.Settings("ServerName").Value
        '接続方法が指定されていない場合はNO（0)とする。
        If config.AppSettings.Settings("UsePortNo").Value.Length = 0 Then
            UsePortNo = 0
        Else
            UsePortNo = CInt(config.AppSettings.Settings("UsePortNo").Value)
        End If
        '接続ポート番号が指定されていない場合はデフォルトの1433とする。
        If config.AppSettings.Settings("PortNo").Value.Length = 0 Then
            PortNo = "1433"
        Else
            PortNo = config.AppSettings.Settings("PortNo").Value
        End If
        DBName = config.AppSettings.Settings("DBName").Value
        'ログイン方法が指定されていない場合はLogInをログイン方法（1）とする。
        If config.AppSettings.Settings("LogIn").Value.Length = 0 Then
            LoginMethod = 1
        Else
            LoginMethod = CInt(config.AppSettings.Settings("LogIn").Value)
        End If
        UserID = config.AppSettings.Settings("UserID").Value
        Password = config.AppSettings.Settings("Password").Value

        strWatchFolder = config.AppSettings.Settings("WatchFolder").Value
        strTXFolder = config.AppSettings.Settings("TXFolder").Value
        If config.AppSettings.Settings("WatchIntervalVal").Value.Length = 0 Then
            strWatchInterval = "5"
        Else
            strWatchInterval = config.AppSettings.Settings("WatchIntervalVal").Value
        End If

        'タイマーに設定する単位はミリセカンドなので実際はmin × 60 × 1000 × 5分・・5*60*1000
        intWatchInterval = Val(strWatchInterval) * 60 * 1000

        If config.AppSettings.Settings("ErrJdgNum").Value.Length = 0 Then
            strErrJdgNum = "3"
        Else
            strErrJdgNum = config.AppSettings.Settings("ErrJdgNum").Value
        End If
        ' Implicit String-to-Integer conversion; text that is not a number throws
        ' InvalidCastException here.
        intErrJdgNum = strErrJdgNum

        ' If any connection value is blank, the database dialog is shown, and any result other
        ' than OK ends the program.
        If ServerName.Length = 0 _
         Or DBName.Length = 0 _
         Or UserID.Length = 0 _
         Or Password.Length = 0 Then
            If Windows.Forms.DialogResult.OK <> DlgDBSet.ShowDialog Then
                End
            End If
        End If

        'config値の妥当性チェック
        'フォルダが等しくならないよう（ウォッチ)
        If strWatchFolder.Length = 0 _
            Or strTXFolder.Length = 0 _
            Or strWatchInterval.Length = 0 _
            Or strWatchFolder = strTXFolder Then

            ' Shown when a folder or the interval is blank, or when the watch and transmit folders
            ' are the same path.
            If Windows.Forms.DialogResult.OK = DlgSet.ShowDialog Then

            End If

        End If


    End Sub


    Private Sub makeLogFile()

        '実行ファイルと同一ディレクトリにログファイルが存在しない場合は新規作成する
        Dim oStream As System.IO.FileStream = Nothing
        ' The short date uses the current culture. Only its "/" are removed, so yyyy/MM/dd becomes
        ' yyyyMMdd and there is one file per day; the folder's separators stay.
        Dim shortDate As String = executDay.ToShortDateString()

        ' Log files sit next to the executable and are named SyncroServerLog plus the date digits
        ' plus .txt.
        logFileName = myWorkPlace & "\" & "SyncroServerLog" & shortDate.Replace("/", "") & ".txt"



        ' Only an empty file is created; the stream is closed and disposed at once so logput can
        ' open the file for appending.
        If System.IO.File.Exists(logFileName) = False Then
            Try
                Try
                    oStream = System.IO.File.Create(logFileName)
                Finally
                    If oStream IsNot Nothing Then
                        oStream.Close()
                    End If
                End Try
            Finally
                If oStream IsNot Nothing Then
                    oStream.Dispose()
                End If
            End Try
        End If
    End Sub

    Public Sub logput(ByVal mes As String)
        ' Each call opens the file in append mode with the system default encoding and closes it.
        ' Every line is therefore on disk before the call returns, and no handle stays open
        ' between calls.
        Dim sw As New System.IO.StreamWriter(logFileName, True, System.Text.Encoding.Default)
        Dim now As Date = Date.Now
        ' ddd gives the abbreviated day name in the current culture.
        Dim nowstr As String = now.ToString("yyyy/MM/dd (ddd) HH:mm:ss")
        sw.Write("[" & nowstr & "] " & mes & vbNewLine)
        sw.Close()
    End Sub

    ''' <summary>
    ''' Returns True only when all four queries succeed. A connection or query failure is logged and
    ''' returns False, while a missing election row or an empty district-code digit setting ends the
    ''' process.
    ''' </summary>
    Public Function ＤＢ情報取得() As Boolean
        Dim conn As SqlClient.SqlConnection = Nothing 'SQLデータベースに接続するオブジェクト	
        Dim reader As SqlClient.SqlDataReader 'クエリの実行結果を取得する
        Dim strCnt As String
        Cursor.Current = Cursors.WaitCursor

        Try
            conn = New SqlClient.SqlConnection()
            ' When UsePortNo is nonzero, the server and port are joined with a comma; for example,
            ' ServerName "srv" and PortNo "1433" give "Data Source = srv,1433".
            If UsePortNo = 0 Then
                conn.ConnectionString = "Data Source = " & ServerName
            Else
                conn.ConnectionString = "Data Source = " & ServerName & "," & PortNo
            End If
            ' The credentials from the config are appended as SQL Server login fields.
            conn.ConnectionString = conn.ConnectionString & ";Initial Catalog = " & _
                    DBName & ";User ID = " & UserID & ";Password = " & Password
            conn.Open()
        Catch ex As Exception
            logput("ＳＱＬサーバー接続に失敗しました。")
            Return False
        End Try

        Try

            'データベース・オブジェクトの生成
            mobjAdoDB = New CDB_SqlServer()

            'サーバースプリクトの生成
            MySql = "SELECT COUNT(*) AS CNT FROM 投票区情報"

            ' The command is created once from the SQL Server database object and reused on later
            ' calls; its Connection is rebound to the new connection each time.
            If mobjcmd Is Nothing Then mobjcmd = mobjAdoDB.MyCommand
            With mobjcmd
                .Connection = conn
                .CommandType = CommandType.Text
                .CommandText = MySql

                'クエリの実行結果をDataReaderにセットする
                reader = .ExecuteReader()
                'レコードの取得

                strCnt = ""
                ' COUNT(*) yields one row, so the loop only builds the single count text.
                While (reader.Read())
                    strCnt = strCnt & reader("CNT").ToString()
                End While
                reader.Close()

                '投票所の新規追加、削除があった場合は全体を更新する。
                If intPollsNum > 0 Then
                    If CInt(strCnt) <> intPollsNum Then
                        bRedrawDataGridView = True
                    Else
                        bRedrawDataGridView = False
                    End If
                End If

                intPollsNum = CInt(strCnt)

            End With
        Catch ex As Exception

            If conn.State <> ConnectionState.Closed Then
                conn.Close()
            End If
            conn.Dispose()
            logput("投票所の数の取得に失敗しました。")
            Return False
        End Try

        Try

            '　ＺＩＰ圧縮・解凍パスワード取得
            MySql = "SELECT * FROM 汎用マスタ WHERE ID = 'WKU00' AND CodeI = 17 AND DataI = 1;"
            With mobjcmd
                .CommandText = MySql

                'クエリの実行結果をDataReaderにセットする
                reader = .ExecuteReader()
                'レコードの取得

                strCnt = ""
                ' Cleared first so a value from an earlier call does not carry over; DataS from
                ' all matching rows is concatenated.
                ZipPassword = String.Empty
                While (reader.Read())
                    ZipPassword = ZipPassword & reader("DataS")
                End While
                reader.Close()

                ' When no row matches or DataS is empty, a fixed default password is used.
                If String.IsNullOrEmpty(ZipPassword) Then
                    ZipPassword = "ZIP_PASSWORD_PLACEHOLDER"
                End If
            End With
        Catch ex As Exception

            If conn.State <> ConnectionState.Closed Then
                conn.Close()
            End If
            conn.Dispose()
            logput("ＺＩＰファイル圧縮/解凍パスワードの数の取得に失敗しました。")
            Return False
        End Try


        Try

            '　執行日取得
            MySql = "SELECT 執行日 FROM 選挙情報;"
            With mobjcmd
                .CommandText = MySql

                'クエリの実行結果をDataReaderにセットする
                reader = .ExecuteReader()
                'レコードの取得

                Dim strDays As String = ""
                Dim iVotingDCnt As Short = 0
                ' Each date is followed by a comma, so three rows give "a,b,c,", and the counter
                ' tracks how many dates were read.
                While (reader.Read())
                    strDays = strDays & reader("執行日")
                    iVotingDCnt += 1
                    strDays = strDays & ","
                End While
                reader.Close()

                ' With no election rows, the process ends outright instead of returning False.
                If iVotingDCnt = 0 Then
                    logput("執行日の取得に失敗しました。")
                    'レコード無し
                    End
                ElseIf iVotingDCnt = 1 Then
                    '複数日を想定していないのは暫定対処
                    strVotingDay = strDays.TrimEnd(","c)
                    ' Exit Try leaves the block with the single date as read, skipping the parsing
                    ' and sorting below.
                    Exit Try
                End If

                Dim strVotingdays() As String = Nothing
                Dim stDate() As DateTime = Nothing
                Dim strDate As String = String.Empty
                Dim wDate As Integer

                ReDim stDate(iVotingDCnt - 1)
                ' Split leaves an empty last element after the trailing comma; the loop stops at
                ' iVotingDCnt - 1, so that element is never parsed.
                strVotingdays = strDays.Split(",")
                For wDate = 0 To (iVotingDCnt - 1)
                    strDate = strVotingdays(wDate)
                    stDate(wDate) = DateTime.Parse(strDate)
                Next

                ' Sorting ascending puts the earliest date first; it becomes the voting day,
                ' converted to text in the current culture's format.
                Array.Sort(stDate)

                strVotingDay = stDate(0)

            End With
        Catch ex As Exception
            If conn.State <> ConnectionState.Closed Then
                conn.Close()
            End If
            conn.Dispose()
            logput("執行日の取得に失敗しました。")
            Return False
        End Try



        Try
            ' 汎用マスタから「総務大臣コード桁数」を取得
            MySql = "SELECT c_ad FROM SENCOM WHERE c_id = '00'AND c_key = '02';"


            With mobjcmd
                .CommandText = MySql

                'クエリの実行結果をDataReaderにセットする
                reader = .ExecuteReader()
                .Dispose()
                strCnt = ""
                While (reader.Read())
                    strCnt = strCnt & reader("c_ad")
                End While
                reader.Close()

                ' The connection is closed right after the last query, before the result is
                ' checked.
                If conn.State <> ConnectionState.Closed Then
                    conn.Close()
                End If
                conn.Dispose()
                If strCnt.Length = 0 Then
                    logput("投票区コード桁数の取得に失敗しました。")
                    End
                Else
                    ' Implicit conversion of the concatenated c_ad text to Integer.
                    touhyoukuCodeKeta = strCnt
                End If
            End With


        Catch ex As Exception
            If conn.State <> ConnectionState.Closed Then
                conn.Close()
            End If
            conn.Dispose()
            logput("投票区コード桁数の取得に失敗しました。")
            Return False
        End Try
        ' ReDim without Preserve discards earlier counts, so each successful call resets the
        ' monitoring and confirmation arrays. A size of intPollsNum gives indices 0 to
        ' intPollsNum; for example, 10 places give 11 elements, with 1 to 10 used.
        ReDim polls監視回数A(intPollsNum)
        ReDim iKakuteiA(intPollsNum)

        Dim i As Integer

        For i = 1 To intPollsNum
            polls監視回数A(i) = 0
            iKakuteiA(i) = 0
        Next

        ' The second counter array is fixed at consCommonPollsNum places, using indices 1 and 2.
        ReDim polls監視回数B(consCommonPollsNum)

        For i = 1 To consCommonPollsNum
            polls監視回数B(i) = 0
        Next

        Return True

    End Function


End Module
