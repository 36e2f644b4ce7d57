Imports System.Text
Imports System.Data
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports Ionic.Zip
Imports System.Threading
Imports Microsoft.VisualBasic

Public Class シンクロ君サーバ

    ''' <summary>
    ''' Grid shape and cell size in pixels. colMax is reset to 10 or 20 whenever the grid is built,
    ''' and rowMax is derived from it. Every poll-number-to-cell mapping in this class divides by
    ''' colMax, so it must match the grid currently on screen.
    ''' </summary>
    Public colMax As Short = 10
    Public rowMax As Short = 10
    Public colSize As Short = 40
    Public rowSize As Short = 40
    ''' <summary>
    ''' Kept so Form1_Load can write a failure message onto the splash screen before showing the DB
    ''' error dialog.
    ''' </summary>
    Public ssform As SplashScreen1

    ''' <summary>
    ''' Parameterless delegates used at the end of Thread受信監視 to run Dsp画面更新終了 and Enb画面更新 on the UI
    ''' thread.
    ''' </summary>
    Public Delegate Sub Dsp画面更新終了Delegate()
    Public Delegate Sub Enb画面更新Delegate()

    ''' <summary>
    ''' Startup order: Main(), then the DB read, then the probe file, grid and layout, then the
    ''' green confirmed cells, then the watch timer. The timer starts last so the first worker cycle
    ''' finds the grid already built.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ssform = My.Application.SplashScreen
        Main()
        ' If the DB read fails, DlgDBSet is shown. Cancel ends the process with End, which stops
        ' it at once and skips normal form closing. Otherwise the process also ends when
        ' bSystemEndFlg has been set.
        If ＤＢ情報取得() = False Then
            Cursor.Current = Cursors.Default
            ssform.SetMessage("ＤＢ読込に失敗しました。")
            System.Threading.Thread.Sleep(2000)
            ' TopMost keeps the warning box above the splash screen that is still showing.
            Me.TopMost = True
            MessageBox.Show(Me, "「データベース」へのアクセスが出来ませんでした。" & vbCrLf _
             & "設定を見直して下さい。", "シンクロ君サーバ", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            If Windows.Forms.DialogResult.Cancel = DlgDBSet.ShowDialog() Then
                MessageBox.Show(Me, "「データベース」へのアクセスが出来ませんでした。" & vbCrLf _
                 & "終了します。", "ＤＢ接続設定", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                End
            End If
            If bSystemEndFlg Then
                End
            End If
        End If

        Dim stFile As String
        Dim fs As System.IO.FileStream = Nothing

        ' Fldtest.txt in myWorkPlace is the probe file that checkRcvFolder and checkTxFolder copy
        ' into the watched folders. It must exist before the first Activated event, or both checks
        ' fail. An existing file is left as it is.
        stFile = myWorkPlace & "\Fldtest.txt"
        If System.IO.File.Exists(stFile) = False Then
            fs = System.IO.File.Create(stFile)
            fs.Close()
        End If
        logput("起動しました。")

        '**************************************************
        '投票数をもとに投票数一覧の幅を決め
        '所属投票所のテーブルを作る
        '**************************************************
        Dim c As Integer
        Dim r As Integer

        ' 列・行数を定義
        If intPollsNum <= 200 Then
            ' Up to 200 polls use 10 columns; more than 200 use 20.
            colMax = 10
        Else
            colMax = 20
        End If

        ' rowMax is the ceiling of intPollsNum / colMax. For example, 123 polls with colMax 10
        ' gives 12 remainder 3, so 13 rows. 250 polls with colMax 20 gives 12 remainder 10, so 13
        ' rows.
        c = intPollsNum \ colMax
        r = intPollsNum Mod colMax

        If r > 0 Then
            c += 1
        End If
        rowMax = c
        ' カラムの追加
        For c = 0 To colMax - 1
            ' Columns are named ID0, ID1 and so on. Their headers are never relied on; only the
            ' column index is used when painting.
            dgv投票所.Columns.Add("ID" & c.ToString, "Name" & c.ToString)
            Dim cla As DataGridViewColumn = dgv投票所.Columns(c)
            cla.Width = colSize
        Next
        ' 行の追加
        For r = 0 To rowMax - 1
            dgv投票所.Rows.Add()
            Dim row As DataGridViewRow = dgv投票所.Rows(r)
            row.Height = rowSize
        Next

        ' The grid is sized to fit its cells exactly. For example, 10 columns at 40 px make it 400
        ' px wide, so no scrolling is needed.
        dgv投票所.Width = colSize * colMax
        dgv投票所.Height = rowSize * rowMax

        ' データ入力
        Dim rIndex As Short = 1

        ' Poll numbers 1..intPollsNum fill the grid left to right, top to bottom, so poll n sits
        ' at row (n-1)\colMax, column (n-1) Mod colMax. Because rowMax is a ceiling, the exit
        ' comes in the last row. With 123 polls that row holds 121-123 and seven blank cells.
        For r = 0 To rowMax - 1
            For c = 0 To colMax - 1
                dgv投票所.Item(c, r).Value = rIndex.ToString
                rIndex = rIndex + 1
                If rIndex > intPollsNum Then
                    Exit For
                End If
            Next c
        Next r
        ' The form is 50 px wider than the grid and the grid is centred in the client area. The
        ' two shared-poll labels sit 20 px under the grid's left and right edges, and the buttons
        ' sit 60 px below the labels.
        Me.Width = dgv投票所.Width + 50
        dgv投票所.Top = 20
        dgv投票所.Left = (Me.ClientSize.Width - dgv投票所.Width) / 2
        lbl共通投票所1.Top = dgv投票所.Bottom + 20
        lbl共通投票所1.Left = dgv投票所.Left
        lbl共通投票所2.Top = dgv投票所.Bottom + 20
        ' The right label and btn終了 are right-aligned to the grid's right edge, matching the
        ' left-aligned label and btn更新.
        lbl共通投票所2.Left = dgv投票所.Right - lbl共通投票所2.Width
        btn更新.Top = lbl共通投票所1.Top + 60
        btn更新.Left = dgv投票所.Left
        btn終了.Top = lbl共通投票所2.Top + 60
        btn終了.Left = dgv投票所.Right - btn終了.Width
        btn設定.Top = btn更新.Top
        ' btn設定 is centred in the gap between btn更新 and btn終了: gap midpoint minus half its own
        ' width.
        btn設定.Left = btn更新.Right + (btn終了.Left - btn更新.Right) \ 2 - btn設定.Width \ 2
        ' The image is loaded from myWorkPlace. Image.FromFile throws if 設定.bmp is missing, and
        ' the Activated rebuild does not reload it.
        btn設定.BackgroundImage = System.Drawing.Image.FromFile(System.IO.Path.Combine(myWorkPlace, "設定.bmp"))

        '全選択の解除
        dgv投票所.CurrentCell = Nothing

        '本日、確定済みだったらセルをGreen
        paint確定投票所()
        ' The form height leaves 140 px below btn終了's top for the row of DB buttons placed 20 px
        ' under btn更新.
        Me.Height = btn終了.Top + 140
        btnDB更新.Top = btn更新.Bottom + 20
        btnDB更新.Left = btn更新.Left
        btnDB読み出し.Top = btnDB更新.Top
        btnDB読み出し.Left = btnDB更新.Right + 20
        btnGetKakutei.Top = btnDB更新.Top
        btnGetKakutei.Left = btnDB読み出し.Right + 20
        ' A fixed border stops the user resizing the form away from the computed layout.
        Me.FormBorderStyle = Windows.Forms.FormBorderStyle.FixedSingle

        '初回フォーカスイン時に処理実施するフラグセット
        accessFolderCheckReq = True
        '受信監視タイマー起動
        tmr受信監視.Interval = intWatchInterval
        ' Each tick counts a missed response for every poll and starts a worker (see
        ' tmr受信監視_Tick), so the interval is also the response-check period.
        tmr受信監視.Enabled = True
    End Sub
    ''' <summary>
    ''' Runs two deferred jobs on activation: a full grid rebuild when bRedrawDataGridView is set,
    ''' and the one-time folder access check requested from Form1_Load.
    ''' </summary>
    Private Sub シンクロ君サーバ_Activated(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Activated
        ' The flag is cleared before rebuilding, so the next activation does not rebuild the grid
        ' again unless something sets it anew.
        If bRedrawDataGridView = True Then
            bRedrawDataGridView = False
            '**************************************************
            '投票数をもとに投票数一覧の幅を決め
            '所属投票所のテーブルを作る
            '**************************************************
            TopMost = True
            ' 列・行数を定義
            If intPollsNum <= 200 Then
                colMax = 10
            Else
                colMax = 20
            End If
            Dim c, r As Integer
            ' Same ceiling calculation as in Form1_Load: a remainder adds one more row.
            c = intPollsNum \ colMax
            r = intPollsNum Mod colMax

            If r > 0 Then
                c += 1
            End If
            rowMax = c
            ' 前回のセルを消してからカラムの追加
            dgv投票所.Columns.Clear()
            ' Clearing the columns of a DataGridView also removes its rows, so the rows are
            ' re-added from index 0. Grid indexes then match the row/column mapping used
            ' everywhere else.
            For c = 0 To colMax - 1
                dgv投票所.Columns.Add("ID" & c.ToString, "Name" & c.ToString)
                Dim cla As DataGridViewColumn = dgv投票所.Columns(c)
                cla.Width = colSize
            Next
            ' 行の追加
            For r = 0 To rowMax - 1
                dgv投票所.Rows.Add()
                Dim row As DataGridViewRow = dgv投票所.Rows(r)
                row.Height = rowSize
            Next

            dgv投票所.Width = colSize * colMax
            dgv投票所.Height = rowSize * rowMax

            ' データ入力
            Dim rIndex As Short = 1

            For r = 0 To rowMax - 1
                For c = 0 To colMax - 1
                    dgv投票所.Item(c, r).Value = rIndex.ToString
                    rIndex = rIndex + 1
                    If rIndex > intPollsNum Then
                        Exit For
                    End If
                Next c
            Next r
            ' Same layout arithmetic as Form1_Load, so the form width and button positions follow
            ' a change in column count from 10 to 20 or back.
            Me.Width = dgv投票所.Width + 50
            dgv投票所.Top = 20
            dgv投票所.Left = (Me.ClientSize.Width - dgv投票所.Width) / 2
            lbl共通投票所1.Top = dgv投票所.Bottom + 20
            lbl共通投票所1.Left = dgv投票所.Left
            lbl共通投票所2.Top = dgv投票所.Bottom + 20
            lbl共通投票所2.Left = dgv投票所.Right - lbl共通投票所2.Width
            btn更新.Top = lbl共通投票所1.Top + 60
            btn更新.Left = dgv投票所.Left
            btn終了.Top = lbl共通投票所2.Top + 60
            btn終了.Left = dgv投票所.Right - btn終了.Width
            btn設定.Top = btn更新.Top
            btn設定.Left = btn更新.Right + (btn終了.Left - btn更新.Right) \ 2 - btn設定.Width \ 2

            '全選択の解除
            dgv投票所.CurrentCell = Nothing

            '本日、確定済みだったらセルをGreen
            paint確定投票所()
            Me.Height = btn終了.Top + 140
            btnDB更新.Top = btn更新.Bottom + 20
            btnDB更新.Left = btn更新.Left
            btnDB読み出し.Top = btnDB更新.Top
            btnDB読み出し.Left = btnDB更新.Right + 20
            btnGetKakutei.Top = btnDB更新.Top
            btnGetKakutei.Left = btnDB読み出し.Right + 20
        End If

        ' The request flag is reset before any dialog opens. Closing a message box or DlgSet
        ' re-activates the form, and without the reset this handler would run the check again in a
        ' loop.
        If accessFolderCheckReq Then
            accessFolderCheckReq = False
            ' If the receive folder cannot be written, DlgSet lets the user fix the path. The
            ' process ends only when bSystemEndFlg comes back set, whatever button closed the
            ' dialog.
            If Me.checkRcvFolder = False Then
                MessageBox.Show(Me, "「監視フォルダ」へのアクセスが出来ませんでした。" & vbCrLf _
                 & "設定を見直して下さい。", "シンクロ君サーバ", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                DlgSet.ShowDialog()
                If bSystemEndFlg Then
                    MessageBox.Show(Me, "システムを終了します。", "シンクロ君サーバ", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    End
                End If
            End If
            ' For the send folder the end flag is checked only when DlgSet returns OK.
            If Me.checkTxFolder() = False Then
                MessageBox.Show(Me, "「送信フォルダ」へのアクセスが出来ませんでした。" & vbCrLf _
                 & "設定を見直して下さい。", "シンクロ君サーバ", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                If Windows.Forms.DialogResult.OK = DlgSet.ShowDialog() Then
                    If bSystemEndFlg Then
                        MessageBox.Show(Me, "システムを終了します。", "シンクロ君サーバ", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        End
                    End If
                End If
            End If
        End If
    End Sub

    '----------------------------------------------
    Public Function checkRcvFolder() As Boolean
        ' Tests write and delete access to strWatchFolder by copying the probe file there
        ' (overwriting) and deleting the copy. Any exception, including a missing probe file or
        ' folder, gives False.
        Dim stOrg, stWork As String

        stOrg = myWorkPlace + "\Fldtest.txt"
        stWork = strWatchFolder + "\Fldtest.txt"
        Try
            ' The copy and the delete must both succeed; the folder is left without the probe copy
            ' on success.
            System.IO.File.Copy(stOrg, stWork, True)
            System.IO.File.Delete(stWork)
            checkRcvFolder = True
        Catch ex As Exception
            checkRcvFolder = False
        End Try
    End Function

    ''' <summary>
    ''' Same probe test as checkRcvFolder, applied to strTXFolder, where the outbound zip files are
    ''' moved.
    ''' </summary>
    Public Function checkTxFolder() As Boolean
        Dim stOrg, stWork As String

        stOrg = myWorkPlace + "\Fldtest.txt"
        stWork = strTXFolder + "\Fldtest.txt"

        Try
            System.IO.File.Copy(stOrg, stWork, True)
            System.IO.File.Delete(stWork)
            checkTxFolder = True
        Catch ex As Exception
            checkTxFolder = False
        End Try
    End Function
    '----------------------------------------------
    ' 受信データ監視処理スレッド起動
    '----------------------------------------------
    Private Sub tmr受信監視_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmr受信監視.Tick
        ' Each counter is reset to 0 when something arrives: polls監視回数A when a zip for that poll
        ' is processed, polls監視回数B when send data for that shared poll is found. A counter that
        ' keeps rising marks a poll that has not reported.
        Dim shIndex As Short
        '投票所応答監視回数カウント
        For shIndex = 1 To intPollsNum
            ' Counters rise on every tick, even when the worker started below exits because one is
            ' already running.
            polls監視回数A(shIndex) += 1
        Next
        '共通投票所応答監視回数カウント
        For shIndex = 1 To consCommonPollsNum
            polls監視回数B(shIndex) += 1
        Next
        ' A new thread is started on every tick. Overlap is handled inside Thread受信監視 by the busy
        ' flag, so a second thread quits immediately.
        Dim thr受信監視 As New Thread(AddressOf Thread受信監視)
        thr受信監視.Start()
    End Sub '----------------------------------------------
    ' 受信データ監視処理スレッド
    '----------------------------------------------
    Private Sub Thread受信監視()

        ' One monitoring cycle: take the busy flag, list zips in the watch folder, and for each
        ' zip extract its CSV, read it, check it against 投票情報 and write it. The zip is then moved
        ' to backup and the poll code and status are parsed from its name. Then confirmations are
        ' written and outbound data built. Finally the grid is repainted on the UI thread and the
        ' flag released.
        Dim stWatchFile, stCsvFile, stAppPath, stBackupFolder, stWork, stMessage As String
        Dim stCsvItem() As Object
        Dim iReadNo, iRecNum, iRecN, iMaxRecNum As Integer
        Dim dtNokori As Date
        Dim blEigyo, bl更新あり As Boolean
        Dim iNextDayRun, iDot, shHpoNo As Integer
        Dim shIndex As Integer
        Dim shTouhyoBasho As Integer
        Dim shClumnNo, shRowNo As Short

        ' Zip解凍 extracts into the application directory, so the CSV is looked for there, not
        ' beside the zip.
        stAppPath = My.Application.Info.DirectoryPath
        dtNokori = Nothing
        iRecN = 0
        blEigyo = False
        ' The test-and-set of the busy flag is under SyncLock, so two threads started by close
        ' ticks cannot both pass. The flag is cleared near the end of the method.
        SyncLock Me
            If bl受信監視処理中 Then
                Exit Sub
            End If

            '２重起動禁止フラグON
            bl受信監視処理中 = True
        End SyncLock

        ' Invoke blocks until the UI thread has set the status text; UI controls may only be
        ' touched from that thread.
        Me.Invoke(New MethodInvoker(Sub() ToolStripStatusLabel.Text = "画面更新中です。"))

        logput("Thread受信監視：開始")

        ' Starting from an empty array makes UBound -1 when GetFiles throws. The cycle then logs a
        ' count of 0, skips the zip loop and still builds send data.
        Dim stArryWatchFile As String() = New String() {}
        Try
            stArryWatchFile = System.IO.Directory.GetFiles(strWatchFolder, "*.zip", System.IO.SearchOption.TopDirectoryOnly)
        Catch ex As Exception
            '監視フォルダにアクセスできない時は受信なしとし、次回の監視で取り込む
            logput("Thread受信監視 : 監視フォルダにアクセスできません。" & ex.Message)
        End Try
        ' UBound + 1 is the number of zip files found.
        stMessage = "Thread受信監視 : 監視フォルダの.zipファイル数 = " & (UBound(stArryWatchFile) + 1).ToString
        logput(stMessage)

        'ファイルが存在する場合
        If UBound(stArryWatchFile) >= 0 Then
            ' Only the hour is used. blEigyo is true from 20:00 through 04:59: hour 21 gives true,
            ' hour 5 gives false. Confirmation status and the temporary resend list are recorded
            ' only then.
            dtNokori = Date.Now
            iNextDayRun = dtNokori.Hour
            blEigyo = False
            '暫定ファイル名（db確定書込みは時間外にも削除する）
            tmpFileName = myWorkPlace & "\tmpkakutei.csv"
            ' tmpFileName is set on every cycle with zips, because db確定書込み moves or deletes it
            ' afterwards whether or not the window is open.
            If (iNextDayRun >= 20 And iNextDayRun <= 23) = True Or (iNextDayRun >= 0 And iNextDayRun <= 4) = True Then
                blEigyo = True
                '暫定ファイルオープン
                iReadNo = FreeFile()
                If iReadNo > 0 Then
                    FileOpen(iReadNo, tmpFileName, OpenMode.Output)
                Else
                    logput("確定再送信暫定ファイル作成に失敗しました。" & tmpFileName)
                    Exit Sub
                End If
                ' The header names four columns, matching the four fields each appended row
                ' carries.
                stWork = "投票区, 選挙, 件数,   ファイル名" & vbCrLf
                Print(iReadNo, stWork)
                FileClose(iReadNo)
            End If
            ' iRecNTotal counts the rows appended to the temporary file this cycle. db確定書込み keeps
            ' the file only when this is above 0.
            iRecNTotal = 0
            '投票所ごと
            For iRecNum = 0 To UBound(stArryWatchFile)
                '対象ファイル編集
                stWatchFile = stArryWatchFile(iRecNum)
                'zipの解凍（解凍できないzipは監視フォルダに残し、次回の監視で取り込む）
                If Zip解凍(stWatchFile) = False Then
                    Continue For
                End If
                stMessage = "Thread受信監視: Zip解凍ファイル = " & stWatchFile
                logput(stMessage)
                ' The CSV is expected to have the zip's base name. If the archive holds a CSV
                ' under another name, the read below fails and the zip stays in the folder.
                stCsvFile = System.IO.Path.ChangeExtension(stWatchFile, "csv")
                '対象ファイル編集
                stWork = System.IO.Path.GetFileName(stCsvFile)
                stCsvFile = stAppPath & "\" & stWork

                'csvファイル読込
                iMaxRecNum = csv投票情報読込(stCsvFile)
                If iMaxRecNum < 0 Then
                    '読めないcsvのzipは監視フォルダに残し、次回の監視で取り込む
                    Continue For
                End If
                stCsvItem = New Object(iMaxRecNum) {}
                ' A CSV with no rows skips the DB steps, but the zip is still backed up and its
                ' name still parsed.
                If iMaxRecNum <= 0 Then
                Else
                    'データベース照合
                    bl更新あり = db投票情報検索()
                    If bl更新あり = False Then
                        logput("ＤＢ投票情報検索に失敗しました。" & stWork)
                        GoTo SekkeiFin
                    End If

                    '投票所データ登録
                    bl更新あり = db投票情報更新()
                    ' Rows written before a failure inside db投票情報更新 stay in the table, because no
                    ' transaction is used.
                    If bl更新あり = False Then
                        logput("ＤＢ投票情報更に失敗しました。" & stWork)
                        GoTo SekkeiFin
                    End If
                End If
                'zipのバックアップフォルダ対応 :フォルダ名寄せ
                stBackupFolder = strWatchFolder & "\backup\"
                If System.IO.Directory.Exists(stBackupFolder) = True Then
                Else
                    System.IO.Directory.CreateDirectory(stBackupFolder)
                End If

                '既存バックアップファイル削除
                stWatchFile = System.IO.Path.GetFileName(stArryWatchFile(iRecNum))
                ' File.Move throws if the target exists, so an older backup with the same name is
                ' deleted first; File.Delete does nothing when the file is absent.
                System.IO.File.Delete(stBackupFolder & stWatchFile)
                'zipファイルバックアップ
                System.IO.File.Move(stArryWatchFile(iRecNum), stBackupFolder & stWatchFile)
                ' The zip name is read as a poll code of touhyoukuCodeKeta digits, then anything,
                ' then a status digit just before .zip. For example, with a key length of 3,
                ' "005…1.zip" gives poll 5, status 1.
                Try
                    '応答コード設定
                    shTouhyoBasho = stWatchFile.Substring(0, touhyoukuCodeKeta)
                    ' The response counter for the poll is reset as soon as the code parses,
                    ' before the status digit is read.
                    polls監視回数A(shTouhyoBasho) = 0

                    '確定状態 確定=1, 確定以外=2
                    stWork = stWatchFile.ToLower '大文字が混入した場合に対応する為
                    ' The lower-cased copy makes ".ZIP" match too.
                    iDot = stWork.IndexOf(".zip")
                    ' The character right before the extension is converted implicitly to a
                    ' number. A non-digit throws and lands in the Catch.
                    shHpoNo = stWork.Substring(iDot - 1, 1)
                Catch ex As Exception
                    'ファイル名が投票所コードと確定状態で作られていない時は、応答・確定を設定しない
                    logput("Thread受信監視: ファイル名から投票所を取得できません。" & stWatchFile)
                    ' On a bad name the zip has already been moved to backup, so it is not
                    ' retried, and neither iKakuteiA nor the temporary file is touched.
                    Continue For
                End Try
                ' Status digit 1 stores 1 (confirmed) and any other digit stores 2. db確定書込み
                ' inserts a confirmation only for 1.
                If blEigyo = True Then
                    If shHpoNo = 1 Then
                        iKakuteiA(shTouhyoBasho) = 1
                    Else
                        iKakuteiA(shTouhyoBasho) = 2
                    End If
                    ' Appends one row per election ID found in this zip's CSV to the temporary
                    ' file, using the arrays just filled by csv投票情報読込.
                    iRecN = 確定再送信暫定CSVファイル作成2(iReadNo, shTouhyoBasho, touhyoukuCodeKeta, stWatchFile)
                    iRecNTotal = iRecNTotal + iRecN
                End If

                Application.DoEvents()

            Next
            'データベース更新
            bl更新あり = db確定書込み()
            ' db確定書込み runs only when at least one zip was found. Its failure skips building the
            ' send data.
            If bl更新あり = False Then
                GoTo SekkeiFin
            End If

        End If

        '送信データ作成
        bl更新あり = 送信投票情報作成()

' Both the normal path and every GoTo end here. After a DB failure, 送信投票情報作成 above is skipped for
' this cycle; otherwise it runs on every cycle, even with no zips.
SekkeiFin:
        '画面の更新はＵＩスレッドで行う
        Me.Invoke(New MethodInvoker(Sub()
            '全選択の解除
            dgv投票所.CurrentCell = Nothing

            '本日、確定済みだったらセルをGreen
            paint確定投票所()

            ' Converts poll n to its cell. Row = n\colMax, one less when n is a multiple of
            ' colMax; column = n − row×colMax − 1. With colMax 10: n=23 gives row 2, column 2;
            ' n=30 gives 30\10=3, remainder 0, so row 2, column 9.
            For shIndex = 1 To intPollsNum
                ' 列・行数を定義
                shRowNo = shIndex \ colMax
                shClumnNo = shIndex Mod colMax
                If shClumnNo = 0 Then
                    shRowNo = shRowNo - 1
                End If

                iReadNo = shIndex - (shRowNo * colMax) - 1

                ' A counter at or above intErrJdgNum turns the cell red unless it is green
                ' (confirmed). It is stepped back by one so the next tick brings it to the
                ' threshold again, keeping it red without growing. A counter of 0 clears red.
                ' Values in between leave the colour unchanged.
                If polls監視回数A(shIndex) >= intErrJdgNum Then
                    polls監視回数A(shIndex) -= 1
                    If dgv投票所.Item(iReadNo, shRowNo).Style.BackColor <> Color.Green Then
                        dgv投票所.Item(iReadNo, shRowNo).Style.BackColor = Color.Red
                    End If
                ElseIf polls監視回数A(shIndex) = 0 Then
                    If dgv投票所.Item(iReadNo, shRowNo).Style.BackColor <> Color.Green Then
                        dgv投票所.Item(iReadNo, shRowNo).Style.BackColor = Color.Empty
                    End If
                End If
                Application.DoEvents()
            Next shIndex
            ' Clears any selection so the status colours are not covered by the highlight.
            dgv投票所.ClearSelection()
            dgv投票所.Invalidate()

            '共通投票所監視
            If polls監視回数B(1) >= intErrJdgNum Then
                ' Only shared polls 1 and 2 have labels, and they follow the same threshold and
                ' step-back rule as the grid cells.
                polls監視回数B(1) -= 1
                lbl共通投票所1.BackColor = Color.Red
            ElseIf polls監視回数B(1) = 0 Then
                lbl共通投票所1.BackColor = Color.Empty
            End If
            If polls監視回数B(2) >= intErrJdgNum Then
                polls監視回数B(2) -= 1
                lbl共通投票所2.BackColor = Color.Red
            ElseIf polls監視回数B(2) = 0 Then
                lbl共通投票所2.BackColor = Color.Empty
            End If
        End Sub))

        ' Cleared after the synchronous Invoke has returned, so the repaint has finished before a
        ' new cycle can start.
        bl受信監視処理中 = False

        ' The status text and btn更新 are updated through their own Invoke calls because this method
        ' normally runs on a worker thread. btn更新_Click disables the button, and it is re-enabled
        ' here.
        Dim dEndDisplayDelegate As New Dsp画面更新終了Delegate(AddressOf Dsp画面更新終了)
        Dim dEndEnableDelegate As New Enb画面更新Delegate(AddressOf Enb画面更新)

        ' ToolStripStatusLabel is not a Control, so its owning strip provides Invoke.
        ToolStripStatusLabel.Owner.Invoke(dEndDisplayDelegate)
        btn更新.Invoke(dEndEnableDelegate)

    End Sub

    '----------------------------------------------
    ' 画面更新終了時間表示処理
    '----------------------------------------------
    Private Sub Dsp画面更新終了()
        ' Clearing first and then setting the text forces a change even when the label already
        ' shows the same message.
        ToolStripStatusLabel.Text = String.Empty
        ToolStripStatusLabel.Text = "画面更新終了"
    End Sub
    '----------------------------------------------
    ' 画面更新ボタン使用可能処理
    '----------------------------------------------
    Private Sub Enb画面更新()
        btn更新.Enabled = True
    End Sub

    '**************************************************
    '当選挙確定済だったら、所属投票所をグリーンにする
    '**************************************************
    Private Function paint確定投票所() As Boolean
        Dim Connection As SqlConnection = Nothing
        Try
            Connection = New SqlConnection

            ' With UsePortNo 0 the data source is ServerName alone; otherwise ServerName,PortNo,
            ' the host,port form that SqlClient accepts. Every DB method in this class builds its
            ' connection the same way.
            If UsePortNo = 0 Then
                Connection.ConnectionString = "Data Source = " & ServerName
            Else
                Connection.ConnectionString = "Data Source = " & ServerName & "," & PortNo
            End If

            Connection.ConnectionString = Connection.ConnectionString _
                                    & ";Initial Catalog = " & DBName _
                                    & ";User ID = " & UserID _
                                    & ";Password = " & Password
            Connection.Open()
        Catch ex As Exception
            logput("汎用マスター読込み：接続に失敗しました。")
            Exit Function
        End Try

        ' ----- 全項目を選択する場合 --------
        Try
            '鍵テーブル検索
            MySql = "SELECT CodeS FROM [汎用マスタ] WHERE ID = 'SHR00' AND DataI = 1;"


            ' コマンド オブジェクトの生成
            Dim Command As SqlCommand = Connection.CreateCommand()
            ' 実行する SQL を設定
            Command.CommandText = MySql

            ' コマンドを実行して、データ リーダーを取得
            Dim DataReader As SqlDataReader = Command.ExecuteReader

            Command.Dispose()

            Dim stWork As String

            ' Each CodeS is followed by CRLF. Split therefore yields one trailing empty element,
            ' which is why the loop stops at UBound − 1. For example, "3\r\n12\r\n" splits to
            ' {"3","12",""} and cells 3 and 12 are painted.
            stWork = String.Empty
            '確定更新
            While DataReader.Read()
                stWork += DataReader(0).ToString()
                stWork += vbCrLf
            End While

            ' リソースを開放

            DataReader.Close()

            ' 情報が取得できたか？

            If Connection.State <> ConnectionState.Closed Then
                Connection.Close()
            End If

            Connection.Dispose()
            Dim stArrySection As String()
            Dim shTouhyoBasho As Short
            Dim shRowNo As Short
            Dim iCnt As Integer
            Dim shClumnNo, shIndex As Short

            If stWork.Length > 0 Then
                stArrySection = Split(stWork, vbCrLf)
                For iCnt = 0 To UBound(stArrySection) - 1
                    ' CodeS is converted implicitly to a number. A non-numeric code, or one that
                    ' maps outside the grid, throws into the Catch, and the remaining codes are
                    ' left unpainted.
                    shTouhyoBasho = stArrySection(iCnt)
                    ' 列・行数を定義
                    shRowNo = shTouhyoBasho \ colMax
                    shClumnNo = shTouhyoBasho Mod colMax
                    If shClumnNo = 0 Then
                        shRowNo = shRowNo - 1
                    End If
                    shIndex = shTouhyoBasho - (shRowNo * colMax) - 1
                    ' Uses the same poll-to-cell mapping as the repaint in Thread受信監視, so both
                    ' agree on which cell belongs to which poll.
                    dgv投票所.Item(shIndex, shRowNo).Style.BackColor = Color.Green
                Next
            End If

        Catch ex As Exception
            If Connection.State <> ConnectionState.Closed Then
                Connection.Close()
            End If
            Connection.Dispose()
            logput("汎用マスター読込みに失敗しました。")
            Exit Function
        End Try
    End Function

    ''' <summary>
    ''' Extracts only the .csv entries of the zip, with folders flattened, into the application
    ''' directory, overwriting files silently and using ZipPassword. It returns True only when
    ''' reading and every extraction succeed; any exception is logged with the zip path and gives
    ''' False.
    ''' </summary>
    Private Function Zip解凍(ByVal pZipFilename As String) As Boolean
        Dim stZipfileNamePath As String = String.Empty
        Zip解凍 = False
        Try
            ' Entry names are read with code page 932, the same family as the shift-jis encoding
            ' used when Zip圧縮 writes outbound zips.
            stZipfileNamePath = pZipFilename
            Dim stDirctryPath As String = My.Application.Info.DirectoryPath

            ' ReadOptions オプションを生成する
            Dim options As New ReadOptions()
            ' エンコーディングの指定
            options.Encoding = System.Text.Encoding.GetEncoding(932) '932
            ' コンソールにメッセージを書き込む
            options.StatusMessageWriter = System.Console.Out

            'Zip解凍 エラー避けの為 PathFilename をフルパスに変更
            Using zipData As ZipFile = ZipFile.Read(stZipfileNamePath, options)
                ' Overwriting lets a resent zip replace a CSV left from an earlier attempt without
                ' failing.
                zipData.ExtractExistingFile = ExtractExistingFileAction.OverwriteSilently
                zipData.Password = ZipPassword
                ' Flattening puts every CSV straight into the application directory, where
                ' Thread受信監視 looks for it by name.
                zipData.FlattenFoldersOnExtract = True
                'Zipファイル内のＣＳＶファイルだけをカレントフォルダに解凍する（プログラムのファイルを上書きしない）
                For Each ent As ZipEntry In zipData
                    ' The case-insensitive check skips non-CSV entries, so nothing else in the
                    ' application directory is overwritten.
                    If ent.FileName.ToLower.EndsWith(".csv") Then
                        ent.Extract(stDirctryPath, zipData.ExtractExistingFile)
                    End If
                Next
            End Using
            ' The Using block has closed the archive by this point, so the caller can move the zip
            ' to backup.
            Zip解凍 = True
        Catch ex As Exception
            Dim stAddMsg As String = "ＺＩＰファイル解凍に失敗しました。" & ex.Message
            logput(stAddMsg)
            logput("ZIPファイル解凍に失敗しました。" & stZipfileNamePath)
        End Try
        Return Zip解凍
    End Function

    '**************************************************
    '指定ファイルをテーブルに読み込む
    '**************************************************
    Private Function csv投票情報読込(ByRef pCsvFilename As String) As Integer

        ' Reads the CSV with the system default encoding, splitting each line on commas with no
        ' quote handling. Every line, including the first, is a data row. Rows go to index 1
        ' upward of the shared arrays, so index 0 is unused. The row count is returned, or -1 on
        ' any error. A line with fewer than 58 fields throws and fails the whole file.
        Dim iRowCount As Integer = 0
        Dim strs As String()
        Dim strTemp As String

        Dim sr As System.IO.StreamReader = Nothing
        Try
            sr = New System.IO.StreamReader(pCsvFilename, System.Text.Encoding.Default)

            'メモリの割り当て
            ReDim str個人番号(iRowCount)
            ReDim str名簿区分(iRowCount)
            ReDim str執行日(iRowCount)
            ReDim str選挙ID(iRowCount)
            ReDim str処理ID(iRowCount)
            ReDim strCsvItem(59, iRowCount)
            ReDim str送信日時(iRowCount)
            ReDim str変更日時(iRowCount)

            Do
                '1行読み込み
                strTemp = sr.ReadLine()
                '読み込み終了時処理
                If strTemp Is Nothing Then
                    Exit Do
                End If

                'CSVブレーク
                strs = strTemp.Split(","c)
                ' The count is raised before storing, so the first line lands at index 1.
                iRowCount = iRowCount + 1

                'メモリの再割り当て
                ReDim Preserve str個人番号(iRowCount)
                ReDim Preserve str名簿区分(iRowCount)
                ReDim Preserve str執行日(iRowCount)
                ReDim Preserve str選挙ID(iRowCount)
                ReDim Preserve str処理ID(iRowCount)
                ReDim Preserve strCsvItem(59, iRowCount)
                ReDim Preserve str送信日時(iRowCount)
                ReDim Preserve str変更日時(iRowCount)

                ' Fields 0-4 are the five key columns used in every WHERE clause of db投票情報検索 and
                ' db投票情報更新.
                str個人番号(iRowCount) = strs(0)
                str名簿区分(iRowCount) = strs(1)
                str執行日(iRowCount) = strs(2)
                str選挙ID(iRowCount) = strs(3)
                str処理ID(iRowCount) = strs(4)
                '詰め込み延長対応　DBと同じ項目数にしないと、改行番号あるときレコードが数えられない
                For iBufIndex As Integer = 5 To 57
                    ' Fields 5..57 go to strCsvItem 6..58, shifted by one, so strCsvItem(k) is the
                    ' value bound as @pk in db投票情報更新. For example, field 7 becomes strCsvItem(8),
                    ' the 投票状態 value checked in db投票情報検索.
                    strCsvItem(iBufIndex + 1, iRowCount) = strs(iBufIndex)
                Next
                ' Fields 53 and 54 are also kept separately; db投票情報更新 skips an update when the
                ' first of them is empty.
                str送信日時(iRowCount) = strs(53)
                str変更日時(iRowCount) = strs(54)
            Loop While strTemp IsNot Nothing
            'ファイルクローズ
            sr.Close()

            '更新フラグメモリ取得
            ReDim intUpdateFlg(iRowCount)
            For shIndex As Integer = 1 To UBound(intUpdateFlg)
                intUpdateFlg(shIndex) = -1
            Next
            'ファイル削除
            System.IO.File.Delete(pCsvFilename)

            csv投票情報読込 = iRowCount

        Catch ex As Exception
            If sr IsNot Nothing Then
                sr.Close()
            End If
            ' A partly read CSV still counts as failed: the arrays hold the rows read so far, but
            ' -1 stops the caller from using them.
            logput("ＣＳＶファイル読込に失敗しました。" & pCsvFilename & " " & ex.Message)
            csv投票情報読込 = -1
        End Try
    End Function

    '**************************************************
    'データを検索する
    '**************************************************
    Private Function db投票情報検索() As Boolean
        ' For each CSV row, looks up 投票状態 by the five key columns. No row marks it 0 (insert). A
        ' found row is checked against the CSV status strCsvItem(8): combinations that Continue
        ' stay -1 (skipped, some logged), and the rest fall through to 1 (update). True means the
        ' loop finished; an exception, such as a non-numeric 投票状態, logs and returns False.
        Dim Connection As SqlConnection = Nothing
        Dim shIndex As Integer
        Dim shDBsyoriFlg As Integer
        Try
            Connection = New SqlConnection

            If UsePortNo = 0 Then
                Connection.ConnectionString = "Data Source = " & ServerName
            Else
                Connection.ConnectionString = "Data Source = " & ServerName & "," & PortNo
            End If

            Connection.ConnectionString = Connection.ConnectionString _
                                    & ";Initial Catalog = " & DBName _
                                    & ";User ID = " & UserID _
                                    & ";Password = " & Password
            Connection.Open()
        Catch ex As Exception
            logput("db投票情報検索：ＳＱＬサーバー接続に失敗しました。")
            db投票情報検索 = False
            Exit Function
        End Try

        Try
            ' Rows run from 1 because index 0 of the arrays is unused.
            For shIndex = 1 To UBound(str個人番号)
                '対象データ編集
                MySql = "SELECT 投票状態 FROM 投票情報 WHERE 個人番号 = @Kojin"
                MySql = MySql & " AND 名簿区分 = @Kubun"
                MySql = MySql & " AND 執行日 = @Shikkoubi"
                MySql = MySql & " AND 選挙ID = @SenkyoID"
                MySql = MySql & " AND 処理ID = @ShoriID"

                '検索処理
                '-------------------------------------
                ' コマンド オブジェクトの生成
                Dim Command As SqlCommand = Connection.CreateCommand()
                ' 実行する SQL を設定
                Command.CommandText = MySql
                ' If(x, String.Empty) sends an empty string instead of Nothing, which AddWithValue
                ' would bind as a parameter with no value.
                Command.Parameters.AddWithValue("@Kojin", If(str個人番号(shIndex), String.Empty))
                Command.Parameters.AddWithValue("@Kubun", If(str名簿区分(shIndex), String.Empty))
                Command.Parameters.AddWithValue("@Shikkoubi", If(str執行日(shIndex), String.Empty))
                Command.Parameters.AddWithValue("@SenkyoID", If(str選挙ID(shIndex), String.Empty))
                Command.Parameters.AddWithValue("@ShoriID", If(str処理ID(shIndex), String.Empty))

                ' コマンドを実行して、データ リーダーを取得
                Dim DataReader As SqlDataReader = Command.ExecuteReader

                Command.Dispose()

                Dim stWork As String

                stWork = String.Empty
                '確定更新
                While DataReader.Read()
                    stWork += DataReader(0).ToString()
                End While

                ' リソースを開放

                DataReader.Close()

                ' An empty result means no row matched the key, so the row is marked for
                ' insertion.
                If stWork = String.Empty Then
                    '挿入データ 見つからず
                    intUpdateFlg(shIndex) = 0
                Else
                    ' CSVとDBでDBを正とする(イケてなかったところを覚更新しにくいため)
                    shDBsyoriFlg = CInt(stWork)
                    ' CSV情報と照らし合わせて、後は項目チェック
                    Select Case CInt(strCsvItem(8, shIndex))
                        ' Traced outcomes: CSV 1 with DB 1 updates, and CSV 1 with DB 0 is logged
                        ' and skipped. CSV 2 with DB 2 updates. CSV 3 with DB 3 updates, but with
                        ' DB 2 it is logged. CSV 6 updates only over DB 6. DB 4 or 5 is skipped
                        ' silently in every case.
                        Case 1, 8     '投票
                            Select Case shDBsyoriFlg
                                Case 0, 2, 3, 6, 7   'NG(取消、拒否、請求済、返送済以外)
                                    logput("ＤＢ検索・不整合 [個人番号] " & str個人番号(shIndex).ToString)
                                    Continue For
                                Case 1 'OK
                                Case 4, 5 '問題外 '不在請求中、返送中は既に発表データにならない
                                    Continue For
                                Case Else 'IR
                                    Continue For
                            End Select

                        Case 2, 9     '代理
                            Select Case shDBsyoriFlg
                                Case 0, 3, 6, 7   'NG(取消、拒否、請求済、返送済以外)
                                    logput("ＤＢ検索・不整合 [個人番号] " & str個人番号(shIndex).ToString)
                                    Continue For
                                Case 1, 2 'OK
                                Case 4, 5 '問題外 '不在請求中、返送中は既に発表データにならない
                                    Continue For
                                Case Else 'IR
                                    Continue For
                            End Select

                        Case 3   '取消
                            Select Case shDBsyoriFlg
                                Case 0, 2, 6    'NG(投票、代理)
                                    logput("ＤＢ検索・不整合 [個人番号] " & str個人番号(shIndex).ToString)
                                    Continue For
                                Case 1, 3, 7   'OK(取消、拒否、請求済、返送済)
                                Case 4, 5 '問題外 '不在請求中、返送中は既に発表データにならない
                                    Continue For
                                Case Else 'IR
                                    Continue For
                            End Select

                        Case 6   '拒否
                            Select Case shDBsyoriFlg
                                Case 0, 1, 2, 3, 7    'NG(投票、代理、取消、返送済)
                                    logput("ＤＢ検索・不整合 [個人番号] " & str個人番号(shIndex).ToString)
                                    Continue For
                                Case 6  'OK(拒否)
                                Case 4, 5 '問題外 '不在請求中、返送中は既に発表データにならない
                                    Continue For
                                Case Else 'IR
                                    Continue For
                            End Select
                        ' For CSV status 7, DB values 0, 1, 3 and 7 fall through to an update,
                        ' while 2 and 6 are logged and skipped.
                        Case 7 '返送済

                            Select Case shDBsyoriFlg
                                Case 0, 1, 3, 7    'NG(未、投票、取消、返送済)
                                Case 2, 6
                                    logput("ＤＢ検索・不整合 [個人番号] " & str個人番号(shIndex).ToString)
                                    Continue For
                                Case 4, 5 '問題外 '不在請求中、返送中は既に発表データにならない
                                    Continue For
                                Case Else 'IR
                                    Continue For
                            End Select
                        ' A CSV status outside 1, 2, 3, 6, 7, 8 and 9 is not checked and always
                        ' falls through to an update.
                        Case Else
                    End Select

                    ' Reached only by rows not skipped above.
                    intUpdateFlg(shIndex) = 1

                End If

                Application.DoEvents()
            Next
            '-------------------------------------

            If Connection.State <> ConnectionState.Closed Then
                Connection.Close()
            End If
            Connection.Dispose()

            ' True is set only after every row has been checked and the connection closed.
            db投票情報検索 = True

        Catch ex As Exception
            If Connection.State <> ConnectionState.Closed Then
                Connection.Close()
            End If
            Connection.Dispose()
            ' The function value is never assigned on this path, so it returns False and the
            ' caller jumps to SekkeiFin.
            logput("投票情報検索に失敗しました。")
            Exit Function
        End Try

    End Function

    '**************************************************
    'データの時間を比較する
    '**************************************************
    Private Function compareDateTime(ByVal pst送信日時 As String, ByVal pst変更日時 As String) As Integer

        ' The first argument is compared second: the result is positive when 変更日時 is later than
        ' 送信日時, 0 when equal and negative when earlier. DateTime.Parse throws on text it cannot
        ' read.
        Dim dt1 As DateTime = DateTime.Parse(pst変更日時)
        Dim dt2 As DateTime = DateTime.Parse(pst送信日時)
        Dim ret As Integer = DateTime.Compare(dt1, dt2)
        Return ret
    End Function

    '**************************************************
    'データを更新する
    '**************************************************
    Private Function db投票情報更新() As Boolean
        ' Applies the flags from db投票情報検索. Flag 0 inserts the row with 58 columns, binding empty
        ' CSV values as NULL. Flag 1 updates the existing row only when the CSV carries a 送信日時.
        ' Flag -1 does nothing. One command object is reused for every row. True means every row
        ' ran; the affected-row count is read but not checked.
        Dim Connection As SqlConnection = Nothing

        Try
            Connection = New SqlConnection

            If UsePortNo = 0 Then
                Connection.ConnectionString = "Data Source = " & ServerName
            Else
                Connection.ConnectionString = "Data Source = " & ServerName & "," & PortNo
            End If

            Connection.ConnectionString = Connection.ConnectionString _
                                    & ";Initial Catalog = " & DBName _
                                    & ";User ID = " & UserID _
                                    & ";Password = " & Password
            Connection.Open()
        Catch ex As Exception
            logput("db投票情報更新：ＳＱＬサーバー接続に失敗しました。")
            db投票情報更新 = False
            Exit Function
        End Try
        Try
            ' コマンド オブジェクトの生成
            Dim Command As SqlCommand = Connection.CreateCommand()
            Dim shItem As Integer
            Dim shIndex As Integer

            ' intUpdateFlg was sized by csv投票情報読込, so this walks the same 1-based rows as the
            ' other arrays.
            For shIndex = 1 To UBound(intUpdateFlg)
                ' The command is reused, so parameters from the previous row must be removed
                ' before this row's are added.
                Command.Parameters.Clear()
                Select Case intUpdateFlg(shIndex)
                    ' 追加作成
                    Case Is = 0
                        ' Column order in this list is the CSV field order: the five keys, then
                        ' strCsvItem 6..58.
                        MySql = "INSERT INTO [投票情報]([個人番号],[名簿区分],[執行日],[選挙ID],[処理ID],"
                        MySql = MySql & "[取消日時],[受付区分],[投票状態],[投票事由],[名簿対照処理日時],"
                        MySql = MySql & "[名簿対照処理端末],[投票日],[投票方法],[投票結果],[投票場所],"
                        MySql = MySql & "[投票処理日時],[投票処理端末],[不在請求日],[不在請求方法],[不在請求者区分],"
                        MySql = MySql & "[不在交付日],[不在交付方法],[不在交付場所],[不在交付処理日時],[不在交付処理端末],"
                        MySql = MySql & "[不在受理日],[不在受理方法],[不在受理結果],[不在受理場所],[不在受理処理日時],"
                        MySql = MySql & "[不在受理処理端末],[不在証明書発行],[投票立会人１],[投票立会人２],[代理事由],"
                        MySql = MySql & "[代理補助者氏名１],[代理補助者氏名２],[返票事由],[返票受付日],[返票受付場所],"
                        MySql = MySql & "[返票受付処理日時],[返票受付処理端末],[拒否理由],[不在施設番号],[不在交付一括処理ID],"
                        MySql = MySql & "[不在受理一括処理ID],[不在返票一括処理ID],[カウンタ],[滞在地転送先郵便番号],[滞在地転送先住所１],"
                        MySql = MySql & "[滞在地転送先住所２],[UpdateTime],[UpdateUser],[送信日時],[変更日時],"
                        MySql = MySql & "[発表日時],[発表送信日時],[バーコード]) VALUES("
                        MySql = MySql & "@Kojin,"
                        MySql = MySql & "@Kubun,"
                        MySql = MySql & "@Shikkoubi,"
                        MySql = MySql & "@SenkyoID,"
                        MySql = MySql & "@ShoriID"
                        Command.Parameters.AddWithValue("@Kojin", If(str個人番号(shIndex), String.Empty))
                        Command.Parameters.AddWithValue("@Kubun", If(str名簿区分(shIndex), String.Empty))
                        Command.Parameters.AddWithValue("@Shikkoubi", If(str執行日(shIndex), String.Empty))
                        Command.Parameters.AddWithValue("@SenkyoID", If(str選挙ID(shIndex), String.Empty))
                        Command.Parameters.AddWithValue("@ShoriID", If(str処理ID(shIndex), String.Empty))

                        ' Adds 53 value slots after the five keys. For example, an empty
                        ' strCsvItem(6) appends ",NULL" right after @ShoriID, and a filled one
                        ' appends ",@p6" with its parameter.
                        For shItem = 6 To 58
                            If strCsvItem(shItem, shIndex) <> String.Empty Then
                                MySql = MySql & ",@p" & shItem
                                Command.Parameters.AddWithValue("@p" & shItem, strCsvItem(shItem, shIndex))
                            Else
                                MySql = MySql & ",NULL"
                            End If
                        Next
                        MySql = MySql & ");"

                        ' 既存データに情報があるか？
                    Case Is = 1
                        ' str送信日時 comes from CSV field 53. A row without it is skipped even though
                        ' it was found in the DB.
                        If str送信日時(shIndex).Length = 0 Then
                            '更新トランザクションに送信日時があった時だけ継続するように変更
                            ' 繰り返し要素の先頭に戻します
                            Continue For

                        Else
                            MySql = "UPDATE [投票情報] SET "
                        End If

                        Command.Parameters.AddWithValue("@Kojin", If(str個人番号(shIndex), String.Empty))
                        Command.Parameters.AddWithValue("@Kubun", If(str名簿区分(shIndex), String.Empty))
                        Command.Parameters.AddWithValue("@Shikkoubi", If(str執行日(shIndex), String.Empty))
                        Command.Parameters.AddWithValue("@SenkyoID", If(str選挙ID(shIndex), String.Empty))
                        Command.Parameters.AddWithValue("@ShoriID", If(str処理ID(shIndex), String.Empty))
                        ' Parameters 6..55 are always added. Where the SQL text writes a NULL
                        ' literal instead, the parameter is simply unused. Items 56-58 are not
                        ' part of the UPDATE, so the last three columns of the INSERT list keep
                        ' their stored values.
                        For shItem = 6 To 55
                            Command.Parameters.AddWithValue("@p" & shItem, If(strCsvItem(shItem, shIndex), String.Empty))
                        Next

                        ' Each optional column writes NULL when its CSV field is empty, so a value
                        ' cleared at the poll is also cleared in the DB.
                        If strCsvItem(6, shIndex) = String.Empty Then
                            MySql = MySql & "[取消日時] = NULL,"
                        Else
                            MySql = MySql & "[取消日時] = @p6,"
                        End If
                        MySql = MySql & "[受付区分] = @p7,"
                        MySql = MySql & "[投票状態] = @p8,"

                        If strCsvItem(9, shIndex) = String.Empty Then
                            MySql = MySql & "[投票事由] = NULL,"
                        Else
                            MySql = MySql & "[投票事由] = @p9,"
                        End If

                        If strCsvItem(10, shIndex) = String.Empty Then
                            MySql = MySql & "[名簿対照処理日時] = NULL,"
                        Else
                            MySql = MySql & "[名簿対照処理日時] = @p10,"
                        End If

                        MySql = MySql & "[名簿対照処理端末] = @p11,"

                        If strCsvItem(12, shIndex) = String.Empty Then
                            MySql = MySql & "[投票日] = NULL,"
                        Else
                            MySql = MySql & "[投票日] = @p12,"
                        End If

                        If strCsvItem(13, shIndex) = String.Empty Then
                            MySql = MySql & "[投票方法] = NULL,"
                        Else
                            MySql = MySql & "[投票方法] = @p13,"
                        End If

                        If strCsvItem(14, shIndex) = String.Empty Then
                            MySql = MySql & "[投票結果] = NULL,"
                        Else
                            MySql = MySql & "[投票結果] = @p14,"
                        End If

                        If strCsvItem(15, shIndex) = String.Empty Then
                            MySql = MySql & "[投票場所] = NULL,"
                        Else
                            MySql = MySql & "[投票場所] = @p15,"
                        End If

                        If strCsvItem(16, shIndex) = String.Empty Then
                            MySql = MySql & "[投票処理日時] = NULL,"
                        Else
                            MySql = MySql & "[投票処理日時] = @p16,"
                        End If

                        If strCsvItem(17, shIndex) = String.Empty Then
                            MySql = MySql & "[投票処理端末] = NULL,"
                        Else
                            MySql = MySql & "[投票処理端末] = @p17,"
                        End If

                        If strCsvItem(18, shIndex) = String.Empty Then
                            MySql = MySql & "[不在請求日] = NULL,"
                        Else
                            MySql = MySql & "[不在請求日] = @p18,"
                        End If

                        If strCsvItem(19, shIndex) = String.Empty Then
                            MySql = MySql & "[不在請求方法] = NULL,"
                        Else
                            MySql = MySql & "[不在請求方法] = @p19,"
                        End If

                        If strCsvItem(20, shIndex) = String.Empty Then
                            MySql = MySql & "[不在請求者区分] = NULL,"
                        Else
                            MySql = MySql & "[不在請求者区分] = @p20,"
                        End If

                        If strCsvItem(21, shIndex) = String.Empty Then
                            MySql = MySql & "[不在交付日] = NULL,"
                        Else
                            MySql = MySql & "[不在交付日] = @p21,"
                        End If

                        If strCsvItem(22, shIndex) = String.Empty Then
                            MySql = MySql & "[不在交付方法] = NULL,"
                        Else
                            MySql = MySql & "[不在交付方法] = @p22,"
                        End If

                        If strCsvItem(23, shIndex) = String.Empty Then
                            MySql = MySql & "[不在交付場所] = NULL,"
                        Else
                            MySql = MySql & "[不在交付場所] = @p23,"
                        End If

                        If strCsvItem(24, shIndex) = String.Empty Then
                            MySql = MySql & "[不在交付処理日時] = NULL,"
                        Else
                            MySql = MySql & "[不在交付処理日時] = @p24,"
                        End If

                        If strCsvItem(25, shIndex) = String.Empty Then
                            MySql = MySql & "[不在交付処理端末] = NULL,"
                        Else
                            MySql = MySql & "[不在交付処理端末] = @p25,"
                        End If

                        If strCsvItem(26, shIndex) = String.Empty Then
                            MySql = MySql & "[不在受理日] = NULL,"
                        Else
                            MySql = MySql & "[不在受理日] = @p26,"
                        End If

                        If strCsvItem(27, shIndex) = String.Empty Then
                            MySql = MySql & "[不在受理方法] = NULL,"
                        Else
                            MySql = MySql & "[不在受理方法] = @p27,"
                        End If

                        If strCsvItem(28, shIndex) = String.Empty Then
                            MySql = MySql & "[不在受理結果] = NULL,"
                        Else
                            MySql = MySql & "[不在受理結果] = @p28,"
                        End If

                        If strCsvItem(29, shIndex) = String.Empty Then
                            MySql = MySql & "[不在受理場所] = NULL,"
                        Else
                            MySql = MySql & "[不在受理場所] = @p29,"
                        End If

                        If strCsvItem(30, shIndex) = String.Empty Then
                            MySql = MySql & "[不在受理処理日時] = NULL,"
                        Else
                            MySql = MySql & "[不在受理処理日時] = @p30,"
                        End If

                        If strCsvItem(31, shIndex) = String.Empty Then
                            MySql = MySql & "[不在受理処理端末] = NULL,"
                        Else
                            MySql = MySql & "[不在受理処理端末] = @p31,"
                        End If

                        If strCsvItem(32, shIndex) = String.Empty Then
                            MySql = MySql & "[不在証明書発行] = NULL,"
                        Else
                            MySql = MySql & "[不在証明書発行] = @p32,"
                        End If

                        If strCsvItem(33, shIndex) = String.Empty Then
                            MySql = MySql & "[投票立会人１] = NULL,"
                        Else
                            MySql = MySql & "[投票立会人１] = @p33,"
                        End If

                        If strCsvItem(34, shIndex) = String.Empty Then
                            MySql = MySql & "[投票立会人２] = NULL,"
                        Else
                            MySql = MySql & "[投票立会人２] = @p34,"
                        End If

                        If strCsvItem(35, shIndex) = String.Empty Then
                            MySql = MySql & "[代理事由] = NULL,"
                        Else
                            MySql = MySql & "[代理事由] = @p35,"
                        End If

                        If strCsvItem(36, shIndex) = String.Empty Then
                            MySql = MySql & "[代理補助者氏名１] = NULL,"
                        Else
                            MySql = MySql & "[代理補助者氏名１] = @p36,"
                        End If

                        If strCsvItem(37, shIndex) = String.Empty Then
                            MySql = MySql & "[代理補助者氏名２] = NULL,"
                        Else
                            MySql = MySql & "[代理補助者氏名２] = @p37,"
                        End If

                        If strCsvItem(38, shIndex) = String.Empty Then
                            MySql = MySql & "[返票事由] = NULL,"
                        Else
                            MySql = MySql & "[返票事由] = @p38,"
                        End If

                        If strCsvItem(39, shIndex) = String.Empty Then
                            MySql = MySql & "[返票受付日] = NULL,"
                        Else
                            MySql = MySql & "[返票受付日] = @p39,"
                        End If

                        If strCsvItem(40, shIndex) = String.Empty Then
                            MySql = MySql & "[返票受付場所] = NULL,"
                        Else
                            MySql = MySql & "[返票受付場所] = @p40,"
                        End If

                        If strCsvItem(41, shIndex) = String.Empty Then
                            MySql = MySql & "[返票受付処理日時] = NULL,"
                        Else
                            MySql = MySql & "[返票受付処理日時] = @p41,"
                        End If

                        If strCsvItem(42, shIndex) = String.Empty Then
                            MySql = MySql & "[返票受付処理端末] = NULL,"
                        Else
                            MySql = MySql & "[返票受付処理端末] = @p42,"
                        End If

                        If strCsvItem(43, shIndex) = String.Empty Then
                            MySql = MySql & "[拒否理由] = NULL,"
                        Else
                            MySql = MySql & "[拒否理由] = @p43,"
                        End If

                        If strCsvItem(44, shIndex) = String.Empty Then
                            MySql = MySql & "[不在施設番号] = NULL,"
                        Else
                            MySql = MySql & "[不在施設番号] = @p44,"
                        End If

                        If strCsvItem(45, shIndex) = String.Empty Then
                            MySql = MySql & "[不在交付一括処理ID] = NULL,"
                        Else
                            MySql = MySql & "[不在交付一括処理ID] = @p45,"
                        End If

                        If strCsvItem(46, shIndex) = String.Empty Then
                            MySql = MySql & "[不在受理一括処理ID] = NULL,"
                        Else
                            MySql = MySql & "[不在受理一括処理ID] = @p46,"
                        End If

                        If strCsvItem(47, shIndex) = String.Empty Then
                            MySql = MySql & "[不在返票一括処理ID] = NULL,"
                        Else
                            MySql = MySql & "[不在返票一括処理ID] = @p47,"
                        End If

                        If strCsvItem(48, shIndex) = String.Empty Then
                            MySql = MySql & "[カウンタ] = NULL,"
                        Else
                            MySql = MySql & "[カウンタ] = @p48,"
                        End If

                        If strCsvItem(49, shIndex) = String.Empty Then
                            MySql = MySql & "[滞在地転送先郵便番号] = NULL,"
                        Else
                            MySql = MySql & "[滞在地転送先郵便番号] = @p49,"
                        End If

                        If strCsvItem(50, shIndex) = String.Empty Then
                            MySql = MySql & "[滞在地転送先住所１] = NULL,"
                        Else
                            MySql = MySql & "[滞在地転送先住所１] = @p50,"
                        End If

                        If strCsvItem(51, shIndex) = String.Empty Then
                            MySql = MySql & "[滞在地転送先住所２] = NULL,"
                        Else
                            MySql = MySql & "[滞在地転送先住所２] = @p51,"
                        End If

                        If strCsvItem(52, shIndex) = String.Empty Then
                            MySql = MySql & "[UpdateTime] = NULL,"
                        Else
                            MySql = MySql & "[UpdateTime] = @p52,"
                        End If

                        ' UpdateUser, 送信日時, 受付区分, 投票状態 and 名簿対照処理端末 are always bound from the CSV,
                        ' even when empty.
                        MySql = MySql & "[UpdateUser] = @p53,"
                        MySql = MySql & "[送信日時] = @p54,"
                        If strCsvItem(55, shIndex) = String.Empty Then
                            MySql = MySql & "[変更日時] = NULL"
                        Else
                            MySql = MySql & "[変更日時] = @p55"
                        End If
                        ' The WHERE clause uses the same five keys that db投票情報検索 matched, so the
                        ' update hits the row that was checked.
                        MySql = MySql & " WHERE [個人番号] = @Kojin AND [名簿区分] = @Kubun"
                        MySql = MySql & " AND [執行日] = @Shikkoubi AND [選挙ID] = @SenkyoID"
                        MySql = MySql & " AND [処理ID] = @ShoriID;"

                    ' Flag -1 leaves MySql empty, which the length check below treats as nothing
                    ' to run.
                    Case Else
                        MySql = String.Empty
                End Select
                If MySql.Length > 0 Then

                    ' 実行する SQL を設定
                    Command.CommandText = MySql

                    'DB更新実行
                    Dim iRecNum As Integer = Command.ExecuteNonQuery()

                    ' A count other than 1 is not acted on.
                    If iRecNum <> 1 Then
                        '挿入異常
                    End If
                End If
                Application.DoEvents()
            Next

            If Connection.State <> ConnectionState.Closed Then
                Connection.Close()
            End If
            Connection.Dispose()
            ' リソースを開放
            Command.Dispose()

            db投票情報更新 = True

        Catch ex As Exception
            If Connection.State <> ConnectionState.Closed Then
                Connection.Close()
            End If
            Connection.Dispose()
            logput("db投票情報更新:[投票情報]更新に失敗しました。")
            db投票情報更新 = False
            Exit Function
        End Try
    End Function
    ''' <summary>
    ''' Collects outbound rows in three queries, each limited to rows not cancelled or cancelled
    ''' today. The first takes 投票場所 A% rows unsent or changed since sending; the second takes M%/S%
    ''' rows with the same filter; the third takes announced rows not yet sent. The text is then
    ''' turned into CSV files, zipped and stamped, each step only if the previous succeeded. With no
    ''' rows it returns True and writes nothing.
    ''' </summary>
    Private Function 送信投票情報作成() As Boolean
        Dim stStr As String = String.Empty
        Dim stCode As String = String.Empty
        Dim stAllStr As String = String.Empty
        Dim shSousaNum As Integer
        Dim shIndex As Integer
        Dim stToday As String
        Dim stwork As String

        shSousaNum = 0
        Cursor.Current = Cursors.WaitCursor
        ' Today's date uses the current culture's short date format and is embedded in the SQL
        ' text, so SQL Server must be able to convert that format.
        stToday = Date.Now.ToString("d")
        Dim Connection As SqlConnection = Nothing

        Try
            Connection = New SqlConnection

            If UsePortNo = 0 Then
                Connection.ConnectionString = "Data Source = " & ServerName
            Else
                Connection.ConnectionString = "Data Source = " & ServerName & "," & PortNo
            End If

            Connection.ConnectionString = Connection.ConnectionString _
                                    & ";Initial Catalog = " & DBName _
                                    & ";User ID = " & UserID _
                                    & ";Password = " & Password
            Connection.Open()
        Catch ex As Exception
            logput("送信投票情報作成：ＳＱＬサーバー接続に失敗しました。")
            Cursor.Current = Cursors.Default
            送信投票情報作成 = False
            Exit Function
        End Try

        ' 選択項目を出力する場合

        Try
            '指定投票区のデータ取掃き出し
            MySql = "SELECT * FROM 投票情報 WHERE (取消日時 IS NULL OR (取消日時 IS NOT NULL AND CONVERT(date, 取消日時) = '" & stToday & "'))"
            MySql = MySql & " AND 投票場所 LIKE 'A%' AND "
            ' "Unsent" means 送信日時 is NULL; "changed" means both times exist and 変更日時 is later.
            ' db発表送信日時書込 repeats this filter when stamping, so exactly these rows are marked sent.
            MySql = MySql & "(送信日時 IS NULL OR ((送信日時 IS NOT NULL AND 変更日時 IS NOT NULL) AND (変更日時 > 送信日時)))"
            ' Ordering by バーコード keeps rows of one poll together and makes the output order
            ' repeatable.
            MySql = MySql & " ORDER BY バーコード, 個人番号, 名簿区分, 執行日, 選挙ID, 処理ID;"

            ' コマンド オブジェクトの生成
            Dim Command As SqlCommand = Connection.CreateCommand()

            ' 実行する SQL を設定
            Command.CommandText = MySql

            ' コマンドを実行して、データ リーダーを取得
            Dim DataReader As SqlDataReader = Command.ExecuteReader

            Command.Dispose()

            Dim shColmNum As Integer
            Dim stwork1 As String

            stwork = String.Empty
            '送信トランザクションが存在する場合
            While DataReader.Read()
                '共通投票所の応答監視フラグ
                ReDim Preserve str共通投個人番号(shSousaNum)
                ' Keys of A/M/S rows are remembered so db発表送信日時書込 stamps 送信日時 for them and 発表送信日時
                ' for the rest.
                str共通投個人番号(shSousaNum) = DataReader(0).ToString
                shSousaNum = shSousaNum + 1

                '項目全てを送信データに書き込む
                For shIndex = 0 To 57
                    stwork += DataReader(shIndex).ToString()
                    'シンクロ君は末尾カンマ必須
                    stwork += ","
                Next
                stwork += vbCrLf

                '指定投票所名取得
                shColmNum = DataReader(14).ToString.Length
                ' The last character of field 14 chooses the shared poll: "1" resets counter B(1),
                ' and anything else resets B(2). The LIKE 'A%' filter guarantees the value is not
                ' empty.
                stwork1 = DataReader(14).ToString.Substring(shColmNum - 1, 1)

                ' Resetting to 0 makes the next repaint clear that label's red colour.
                If stwork1 = "1" Then
                    polls監視回数B(1) = 0 '監視中止
                Else
                    polls監視回数B(2) = 0 '監視中止
                End If

                Application.DoEvents()
            End While

            ' リソースを開放
            DataReader.Close()

            '指定投票区のデータ取掃き出し
            MySql = "SELECT * FROM 投票情報 WHERE (取消日時 IS NULL OR (取消日時 IS NOT NULL AND CONVERT(date, 取消日時) = '" & stToday & "'))"
            ' M/S rows go to a separate buffer and do not reset the shared-poll counters.
            MySql = MySql & " AND (投票場所 LIKE 'M%' OR 投票場所 LIKE 'S%') AND "
            MySql = MySql & "(送信日時 IS NULL OR ((送信日時 IS NOT NULL AND 変更日時 IS NOT NULL) AND (変更日時 > 送信日時)))"
            MySql = MySql & " ORDER BY バーコード, 個人番号, 名簿区分, 執行日, 選挙ID, 処理ID;"

            ' 実行する SQL を設定
            Command.CommandText = MySql

            ' コマンドを実行して、データ リーダーを取得
            DataReader = Command.ExecuteReader

            Command.Dispose()

            Dim stMihonsoubuf As String = String.Empty

            While DataReader.Read()
                ReDim Preserve str共通投個人番号(shSousaNum)
                str共通投個人番号(shSousaNum) = DataReader(0).ToString
                shSousaNum = shSousaNum + 1

                '項目全てを送信データに書き込む
                For shIndex = 0 To 57
                    stMihonsoubuf += DataReader(shIndex).ToString()
                    'シンクロ君は末尾カンマ必須
                    stMihonsoubuf += ","
                Next
                stMihonsoubuf += vbCrLf

                Application.DoEvents()
            End While
            ' リソースを開放
            DataReader.Close()

            '指定投票区のデータ取掃き出し
            MySql = "SELECT * FROM 投票情報 WHERE (取消日時 IS NULL OR (取消日時 IS NOT NULL AND CONVERT(date, 取消日時) = '" & stToday & "'))"
            ' Announced rows are chosen only by 発表日時 being set and 発表送信日時 being empty, without the
            ' send-time filter.
            MySql = MySql & " AND 発表日時 IS NOT NULL AND 発表送信日時 IS NULL"
            MySql = MySql & " ORDER BY バーコード, 個人番号, 名簿区分, 執行日, 選挙ID, 処理ID;"

            ' 実行する SQL を設定
            Command.CommandText = MySql

            ' コマンドを実行して、データ リーダーを取得
            DataReader = Command.ExecuteReader

            Command.Dispose()

            ' The output order is A rows, then M/S rows, then announced rows.
            stAllStr += stwork

            stAllStr += stMihonsoubuf
            '項目全てを送信データに書き込む
            While DataReader.Read()
                For shIndex = 0 To 57
                    stAllStr += DataReader(shIndex).ToString()
                    ' "*" is written right after field 56, before its comma. 送信CSVファイル作成 checks
                    ' for it to tell announced rows apart and to decide which field gets the send
                    ' time.
                    If shIndex = 56 Then
                        stAllStr += "*"
                    End If
                    'シンクロ君は末尾カンマ必須
                    stAllStr += ","
                Next
                stAllStr += vbCrLf
                Application.DoEvents()
            End While
            ' リソースを開放
            DataReader.Close()

            ' DB切断
            If Connection.State <> ConnectionState.Closed Then
                Connection.Close()
            End If
            Connection.Dispose()

        Catch ex As Exception
            If Connection.State <> ConnectionState.Closed Then
                Connection.Close()
            End If
            Connection.Dispose()
            logput("投票情報作成に失敗しました。")
            Cursor.Current = Cursors.Default
            送信投票情報作成 = False
            Exit Function
        End Try

        ' CSV, zip and DB stamp run in that order. A failed step returns False and skips the rest,
        ' so rows are stamped only after their zip has reached the send folder.
        If stAllStr.Length > 0 Then
            '送信ファイル作成
            送信投票情報作成 = 送信CSVファイル作成(stAllStr)
            If 送信投票情報作成 Then
                'Zip圧縮
                送信投票情報作成 = 送信ZIPファイル作成()
                If 送信投票情報作成 Then
                    '発表送信日時書込み
                    送信投票情報作成 = db発表送信日時書込()
                End If
                Cursor.Current = Cursors.Default
                Exit Function
            Else
                Cursor.Current = Cursors.Default
                Exit Function
            End If
        End If
        Cursor.Current = Cursors.Default
        送信投票情報作成 = True

    End Function

    ''' <summary>
    ''' Splits the combined text into rows of 58 fields and groups them by the poll code in the
    ''' first touhyoukuCodeKeta characters of field 57. It writes one CSV per poll into myWorkPlace
    ''' and lists the paths in lstCsvFile for 送信ZIPファイル作成. It also refills str個人番号 and related
    ''' arrays from index 0 with these rows, which db発表送信日時書込 then walks.
    ''' </summary>
    Private Function 送信CSVファイル作成(ByRef aStPrompt As String) As Boolean
        Dim shIrec As Integer = -1
        Dim shFnum As Integer
        Dim stFileCon As String = String.Empty
        Dim fs As System.IO.FileStream = Nothing
        Dim stFieldCode(,) As String = Nothing
        Dim stFieldSofuTime() As String = Nothing
        Dim shChk As Integer
        Dim stWork As String
        Dim shIndex As Integer
        Dim stArrySection As String()
        Dim tilldiv As Integer
        Dim i As Integer
        Dim stWork4 As String
        Dim stTXDate() As String
        Dim stArrayWork As String()
        Dim stChkTX As String
        Dim stFileName As String
        Dim shIrecA As Integer = -1
        ' lstCsvFile starts empty, so files from an earlier cycle are never zipped again.
        ReDim lstCsvFile(shIrecA)

        Try

            ' Every line ends with CRLF, so the last split element is empty and the loop stops at
            ' UBound − 1.
            stArrySection = Split(aStPrompt, vbCrLf)

            ReDim stFieldCode(57, shIrec)
            ReDim stFieldSofuTime(shIrec)

            For shIndex = 0 To UBound(stArrySection) - 1
                '★★改行と連結の為 削除
                stArrayWork = stArrySection(shIndex).Split(","c)
                ' shIrec counts rows from 0, so it equals shIndex here.
                shIrec = shIrec + 1
                ReDim Preserve stFieldCode(57, shIrec)
                For i = 0 To 57
                    ' The trailing comma produces a 59th empty element, which is ignored; only
                    ' fields 0..57 are kept.
                    stFieldCode(i, shIndex) = stArrayWork(i)
                Next i

                stWork = stArrayWork(57)

                ReDim Preserve stFieldSofuTime(shIrec)
                ' The poll code is later used as an array index through implicit conversion, e.g.
                ' "005" becomes 5. A code above intPollsNum or a non-numeric one throws, and the
                ' whole step returns False.
                stFieldSofuTime(shIrec) = stWork.Substring(0, touhyoukuCodeKeta)
                ReDim Preserve str個人番号(shIrec)
                ' These overwrite the rows read from the last received CSV; from here on the
                ' shared arrays describe the outbound rows.
                str個人番号(shIndex) = stArrayWork(0)
                ReDim Preserve str名簿区分(shIrec)
                str名簿区分(shIrec) = stArrayWork(1)
                ReDim Preserve str執行日(shIrec)
                str執行日(shIrec) = stArrayWork(2)
                ReDim Preserve str選挙ID(shIrec)
                str選挙ID(shIrec) = stArrayWork(3)
                Application.DoEvents()
            Next
            ' One timestamp is taken for the whole batch, so file names, CSV contents and the DB
            ' stamp carry the same value.
            dtTxDateTime = Date.Now
            str発表送信日時 = dtTxDateTime.ToString
            ReDim stTXDate(intPollsNum)
            For shIndex = 1 To intPollsNum
                stTXDate(shIndex) = String.Empty
            Next
            ' A non-empty stTXDate(n) marks poll n as having rows to send. Each entry is the code
            ' text itself, which becomes the file name prefix.
            For shIndex = 0 To UBound(stFieldSofuTime)
                stTXDate(stFieldSofuTime(shIndex)) = stFieldSofuTime(shIndex)
            Next
            For shIndex = 0 To UBound(stFieldSofuTime)
                stTXDate(stFieldSofuTime(shIndex)) = stFieldSofuTime(shIndex)
            Next
            stChkTX = String.Empty

            For shIndex = 1 To intPollsNum
                ' Polls with no rows get no file.
                If stTXDate(shIndex).Length = 0 Then
                Else
                    stChkTX = stTXDate(shIndex)
                    ' File name = poll code & strVotingDay & the 14-digit timestamp, with "/",
                    ' spaces and ":" stripped, plus .csv.
                    stFileName = stChkTX & strVotingDay & dtTxDateTime.ToString("yyyyMMddHHmmss")
                    'ファイル名に/ :がついていたら削除
                    stFileName = stFileName.Replace("/", "").Replace(" ", "").Replace(":", "")
                    stFileName = stFileName & ".csv"
                    stFileCon = myWorkPlace & "\" & stFileName
                    ' Creating the file first is harmless here, because FileOpen in Output mode
                    ' creates or truncates it anyway.
                    If System.IO.File.Exists(stFileCon) = False Then
                        fs = System.IO.File.Create(stFileCon)
                        fs.Close()
                    End If
                    shFnum = FreeFile()
                    If shFnum > 0 Then
                        FileOpen(shFnum, stFileCon, OpenMode.Output)
                    Else
                        logput("送信データファイル作成に失敗しました。" & stFileCon)
                        Exit Function
                    End If

                    For i = 0 To UBound(stFieldSofuTime)
                        If stChkTX = stFieldSofuTime(i) Then
                            ' Rows whose field 56 starts with "*" (announced rows) get the send
                            ' time in field 56. All others get it in field 53, overwriting the
                            ' value read from the DB.
                            If stFieldCode(56, i).Length > 0 Then
                                stWork = stFieldCode(56, i).Substring(0, 1)
                                If stWork <> "*" Then
                                    tilldiv = 53
                                Else
                                    tilldiv = 56
                                End If
                            Else
                                tilldiv = 53
                            End If
                            stWork4 = String.Empty

                            For shChk = 0 To 57
                                Select Case shChk
                                    ' 半角記事載せない所
                                    Case 2, 11, 17, 20, 25, 38
                                        ' For fields 2, 11, 17, 20, 25 and 38 only the text before
                                        ' the first space is kept, so "abc def" becomes "abc".
                                        ' shIrec is reused here just to hold the space position.
                                        shIrec = stFieldCode(shChk, i).IndexOf(" ")
                                        If shIrec >= 0 Then
                                            stWork4 += stFieldCode(shChk, i).Substring(0, shIrec)
                                        Else
                                            stWork4 += stFieldCode(shChk, i)
                                        End If

                                    ' tilldiv is 53 or 56, neither of which is in the list above,
                                    ' so the send time always reaches its field.
                                    Case Is = tilldiv
                                        stWork4 += str発表送信日時
                                    Case Else
                                        stWork4 += stFieldCode(shChk, i)
                                End Select
                                stWork4 += ","
                                Application.DoEvents()
                            Next shChk
                            'ASCIIコード制御コード削除
                            stWork4 = stWork4.Replace(vbCr, "").Replace(vbLf, "")
                            ' The loop always ends with a comma, which is replaced by CRLF:
                            ' Len(vbTab) is 1, so exactly one character is removed. "a,b," becomes
                            ' "a,b" plus a line break.
                            If Right2(stWork4, 1) = "," Then
                                stWork4 = Left2(stWork4, Len(stWork4) - Len(vbTab)) & vbCrLf
                            End If

                            'ファイルに書き込む
                            Print(shFnum, stWork4)
                            Application.DoEvents()
                        End If
                    Next i
                    FileClose(shFnum)

                    ' Only files that were written completely are added to the list.
                    shIrecA = shIrecA + 1
                    ReDim Preserve lstCsvFile(shIrecA)
                    lstCsvFile(shIrecA) = stFileCon
                End If
            Next
            送信CSVファイル作成 = True
        Catch ex As Exception
            ' Closes the open file number so a failed cycle does not leave it locked.
            FileClose(shFnum)
            logput("送信CSVファイル作成に失敗しました。" & stFileCon)
            送信CSVファイル作成 = False
            Exit Function
        End Try
    End Function

    Private Function 送信ZIPファイル作成() As Boolean
        Dim stCsvFilePass As String = String.Empty
        Dim shIndex As Integer
        Dim stZipfilenamePath As String = String.Empty
        Dim stFilenamePath As String = String.Empty
        Dim stCsvFilenamePath As String = String.Empty
        Try

            ' Each listed CSV is zipped into myWorkPlace under the same base name, the zip is
            ' moved to strTXFolder and the CSV is deleted. The first failure stops the loop and
            ' leaves the remaining CSVs in place. An empty list returns True.
            For shIndex = 0 To UBound(lstCsvFile)
                stCsvFilePass = System.IO.Path.GetFileNameWithoutExtension(lstCsvFile(shIndex))
                ' The zip name is the CSV name with .zip in place of .csv, so each file keeps its
                ' poll code and timestamp.
                stZipfilenamePath = stCsvFilePass & ".zip"
                stCsvFilenamePath = lstCsvFile(shIndex)
                stFilenamePath = myWorkPlace & "\" & stZipfilenamePath

                'Zip圧縮実行
                送信ZIPファイル作成 = Zip圧縮(stCsvFilenamePath, stFilenamePath, ZipPassword)
                ' A compression failure leaves this CSV and the later ones in myWorkPlace.
                If 送信ZIPファイル作成 = False Then
                    logput("Zip圧縮に失敗しました。" & stZipfilenamePath)
                    Exit Function
                Else
                    '圧縮ファイル移動
                    System.IO.File.Move(stFilenamePath, strTXFolder & "\" & stZipfilenamePath)
                    '元ＣＳＶファイル削除
                    System.IO.File.Delete(stCsvFilenamePath)
                End If
                Application.DoEvents()
            Next
            送信ZIPファイル作成 = True
        Catch ex As Exception
            logput("送信ZIPファイル作成に失敗しました。" & stZipfilenamePath)
            送信ZIPファイル作成 = False
            Exit Function
        End Try

    End Function

    ''' <summary>
    ''' Stamps the rows just sent, using the same str発表送信日時 written into the files. Keys found among
    ''' the A/M/S rows get 送信日時; all others get 発表送信日時. Each UPDATE repeats the selection filter of
    ''' 送信投票情報作成, so rows already stamped or changed meanwhile are not touched again.
    ''' </summary>
    Private Function db発表送信日時書込() As Boolean
        Dim Connection As SqlConnection = Nothing
        Dim i, j, RecCount As Integer
        Dim stToday As String
        Dim dtNokori As Date = Date.Now
        ' Same culture-dependent short date as in 送信投票情報作成, so the cancellation filter matches the
        ' one used when selecting.
        stToday = dtNokori.ToString("d")

        Try
            Connection = New SqlConnection

            If UsePortNo = 0 Then
                Connection.ConnectionString = "Data Source = " & ServerName
            Else
                Connection.ConnectionString = "Data Source = " & ServerName & "," & PortNo
            End If

            Connection.ConnectionString = Connection.ConnectionString _
                                    & ";Initial Catalog = " & DBName _
                                    & ";User ID = " & UserID _
                                    & ";Password = " & Password
            Connection.Open()
        Catch ex As Exception
            logput("db発表送信日時書込：ＳＱＬサーバー接続に失敗しました。")
            db発表送信日時書込 = False
            Exit Function
        End Try

        Try

            ' These arrays were refilled from index 0 by 送信CSVファイル作成, so each entry is one
            ' outbound row.
            For i = 0 To UBound(str個人番号)
                RecCount = 0
                ' A linear search by 個人番号 only decides which column to stamp. The UPDATE itself
                ' matches on four key columns.
                For j = 0 To UBound(str共通投個人番号)
                    If str個人番号(i) = str共通投個人番号(j) Then
                        RecCount = 1
                        Exit For
                    End If
                Next
                If RecCount = 1 Then
                    ' The stamp is embedded as text in the current culture's DateTime format, so
                    ' SQL Server must be able to convert it.
                    MySql = "UPDATE [投票情報] SET [送信日時] = '" & str発表送信日時 & "' "
                    MySql = MySql & " WHERE [個人番号] = @Kojin AND [名簿区分] = @Kubun"
                    MySql = MySql & " AND [執行日] = @Shikkoubi AND [選挙ID] = @SenkyoID"
                    MySql = MySql & " AND (取消日時 IS NULL OR (取消日時 IS NOT NULL AND CONVERT(date, 取消日時) = '" & stToday & "'))"
                    MySql = MySql & " AND (送信日時 IS NULL OR ((送信日時 IS NOT NULL AND 変更日時 IS NOT NULL) AND (変更日時 > 送信日時)));"
                Else
                    ' Announced rows are stamped only while 発表送信日時 is still empty, so a second run
                    ' leaves the first stamp in place.
                    MySql = "UPDATE [投票情報] SET [発表送信日時] = '" & str発表送信日時 & "' "
                    MySql = MySql & " WHERE [個人番号] = @Kojin AND [名簿区分] = @Kubun"
                    MySql = MySql & " AND [執行日] = @Shikkoubi AND [選挙ID] = @SenkyoID"
                    MySql = MySql & " AND (取消日時 IS NULL OR (取消日時 IS NOT NULL AND CONVERT(date, 取消日時) = '" & stToday & "'))"
                    MySql = MySql & " AND 発表日時 IS NOT NULL AND 発表送信日時 IS NULL;"
                End If

                '-------------------------------------
                ' コマンド オブジェクトの生成
                Dim Command As SqlCommand = Connection.CreateCommand()
                ' 実行する SQL を設定
                Command.CommandText = MySql
                ' Only four keys are bound here; 処理ID is not part of this WHERE clause.
                Command.Parameters.AddWithValue("@Kojin", If(str個人番号(i), String.Empty))
                Command.Parameters.AddWithValue("@Kubun", If(str名簿区分(i), String.Empty))
                Command.Parameters.AddWithValue("@Shikkoubi", If(str執行日(i), String.Empty))
                Command.Parameters.AddWithValue("@SenkyoID", If(str選挙ID(i), String.Empty))

                'DB更新実行
                Dim iRecNum As Integer = Command.ExecuteNonQuery()

                If iRecNum <> 1 Then
                    'データがありません
                    '以前に処理され送信日がある
                End If
                ' リソースを開放
                Command.Dispose()

                Application.DoEvents()
            Next

            If Connection.State <> ConnectionState.Closed Then
                Connection.Close()
            End If
            Connection.Dispose()
            db発表送信日時書込 = True

        Catch ex As Exception
            If Connection.State <> ConnectionState.Closed Then
                Connection.Close()
            End If
            Connection.Dispose()
            logput("db発表送信日時書込みに失敗しました。")
            db発表送信日時書込 = False
            Exit Function
        End Try
    End Function

    Private Function Zip圧縮(ByVal pPathFile As String, ByVal pPathZip As String, ByVal pPass As String) As Boolean
        Dim shPos As Integer = 0
        Dim shStReadNum As Integer = 0
        Dim stFilePath As String = String.Empty
        Dim stFilename As String = String.Empty
        Zip圧縮 = False

        Dim shFilesize As Integer
        Dim byteImportData As Byte()

        Try

            'ディレクトリPASSとファイル名分割
            shPos = pPathFile.LastIndexOf("\")
            ' The path is split at the last backslash, and the file name alone becomes the entry
            ' name, so the zip holds no folders. A path without a backslash makes Substring throw
            ' and the result False.
            stFilePath = pPathFile.Substring(0, shPos)
            stFilename = pPathFile.Substring(shPos + 1)

            'ZIPファイル作成
            Using zipFile As ZipFile = New ZipFile(System.Text.Encoding.GetEncoding("shift-jis"))

                ' Entry names are written in shift-jis, with another encoding used only where a
                ' name needs it.
                zipFile.AlternateEncodingUsage = ZipOption.AsNecessary
                '圧縮レベル指定
                zipFile.CompressionLevel = Ionic.Zlib.CompressionLevel.BestCompression
                'Zip64の対応
                zipFile.UseZip64WhenSaving = Zip64Option.AsNecessary
                'エラー処理
                zipFile.ZipErrorAction = ZipErrorAction.Skip
                'パスワード
                zipFile.Password = pPass
                'SVとの相性で使用とのの事
                zipFile.ParallelDeflateThreshold = -1
                ' The whole CSV is read into memory and added as a byte entry. A zero-length file
                ' gives an empty array.
                Dim fsImport As New System.IO.FileStream(pPathFile, System.IO.FileMode.Open, System.IO.FileAccess.Read)
                shFilesize = CInt(fsImport.Length)
                ReDim byteImportData(shFilesize - 1)

                shStReadNum = fsImport.Read(byteImportData, 0, shFilesize)
                fsImport.Close()

                'zipファイル作成
                zipFile.AddEntry(stFilename, byteImportData)

                ' Save writes the archive to pPathZip; the caller then moves it to the send
                ' folder.
                zipFile.Save(pPathZip)
            End Using
            Zip圧縮 = True
        Catch ex As Exception
            Dim stAddMsg As String = "ＺＩＰファイル作成に失敗しました。" & vbCrLf & ex.Message
            logput(stAddMsg)
            Zip圧縮 = False
        End Try
    End Function
    ''' <summary>
    ''' For each poll marked in iKakuteiA, checks 汎用マスタ for an existing confirmation (ID 'SHR00',
    ''' CodeS = zero-padded poll code). Already confirmed counts in iDayRun. A new status-1 poll
    ''' gets its row deleted and reinserted with DataI = 1. Every processed mark is reset to 0.
    ''' Finally it keeps and offers the temporary resend list, or deletes it.
    ''' </summary>
    Private Function db確定書込み() As Boolean
        Dim stKakutei As String = String.Empty
        Dim shIndex As Integer
        Dim iDayRun As Integer = 0
        Dim Connection As SqlConnection = Nothing
        Dim shRes As Integer
        Dim stKakuteiID As String
        Try
            Connection = New SqlConnection

            If UsePortNo = 0 Then
                Connection.ConnectionString = "Data Source = " & ServerName
            Else
                Connection.ConnectionString = "Data Source = " & ServerName & "," & PortNo
            End If

            Connection.ConnectionString = Connection.ConnectionString _
                                    & ";Initial Catalog = " & DBName _
                                    & ";User ID = " & UserID _
                                    & ";Password = " & Password
            Connection.Open()
        Catch ex As Exception
            logput("汎用マスタ確定書込み：接続に失敗しました。")
            db確定書込み = False
            Exit Function
        End Try

        ' stKakutei is a custom format of touhyoukuCodeKeta zeros. With a key length of 3, poll 5
        ' formats as "005", the same form as the zip name prefix.
        For shIndex = 1 To touhyoukuCodeKeta
            stKakutei += "0"
        Next

        Try
            ' コマンド オブジェクトの生成
            Dim Command As SqlCommand = Connection.CreateCommand()

            ' iKakuteiA is set in this class only inside the 20:00-04:59 window, so outside it the
            ' loop finds nothing to confirm.
            For shIndex = 1 To UBound(iKakuteiA)
                If iKakuteiA(shIndex) > 0 Then
                    '確定データ
                    stKakuteiID = shIndex.ToString(stKakutei)
                    ' The code is built only from a formatted integer, so the literal holds digits
                    ' only.
                    MySql = "SELECT DataI FROM [汎用マスタ] WHERE ID = 'SHR00' AND CodeS = '" & stKakuteiID & "';"

                    ' 実行する SQL を設定
                    Command.CommandText = MySql

                    ' コマンドを実行して、データ リーダーを取得
                    Dim DataReader As SqlDataReader = Command.ExecuteReader
                    Dim stWork As String
                    stWork = String.Empty
                    '確定更新
                    While DataReader.Read()
                        stWork += DataReader(0).ToString()
                        stWork += Environment.NewLine
                    End While

                    ' リソースを開放

                    DataReader.Close()

                    ' Any returned DataI containing the character 1 counts as already confirmed.
                    If stWork.IndexOf("1") >= 0 Then
                        '既に確定済み
                        iDayRun += 1
                    Else
                        '今回追加された確定
                        If iKakuteiA(shIndex) = 1 Then

                            '確定情報挿入
                            MySql = "DELETE FROM [汎用マスタ] WHERE ID = 'SHR00' AND CodeS = '" & stKakuteiID & "';"
                            ' 実行する SQL を設定
                            Command.CommandText = MySql
                            'DB更新実行
                            shRes = Command.ExecuteNonQuery()

                            ' Delete then insert leaves exactly one confirmation row per code,
                            ' with UpdateTime and DataD set from the server clock.
                            MySql = "INSERT INTO [汎用マスタ]([ID],[設定端末],[CodeI],[CodeS],[DataI],"
                            MySql = MySql & "[DataS],[DataD],[UpdateTime],[UpdateUser]) VALUES("
                            MySql = MySql & "'SHR00',NULL,NULL,'" & stKakuteiID & "',1,NULL,"
                            MySql = MySql & "GETDATE(), GETDATE()" & ",'634');"

                            ' 実行する SQL を設定
                            Command.CommandText = MySql

                            'DB更新実行
                            shRes = Command.ExecuteNonQuery()
                        End If
                    End If
                    ' Marks are cleared whether or not anything was written, so the next cycle
                    ' reports only newly received statuses.
                    iKakuteiA(shIndex) = 0
                End If

                Application.DoEvents()
            Next

            If Connection.State <> ConnectionState.Closed Then
                Connection.Close()
            End If
            Connection.Dispose()
            ' リソースを開放
            Command.Dispose()

            '全部、確定済み
            If iDayRun > 0 Then
                '確定再送信CSVファイル作成

                If iRecNTotal > 0 Then
                    ' iRecNTotal > 0 implies the temporary file was created in this cycle's
                    ' window, so the Move has a source. The new name is 確定再送信_ plus a 14-digit
                    ' timestamp.
                    Dim dtNokori As Date = Date.Now
                    Dim stDayRun As String = dtNokori.ToString("yyyy/MM/dd HH:mm:ss")
                    Dim stFileName As String = "確定再送信_" & stDayRun
                    stFileName = stFileName.Replace("/", "").Replace(" ", "").Replace(":", "")
                    stFileName = myWorkPlace & "\" & stFileName & ".csv"
                    System.IO.File.Move(tmpFileName, stFileName)
                    ' This runs on the worker thread, so the question box is shown through Invoke
                    ' on the form and its result is returned through the Func.
                    If Windows.Forms.DialogResult.Yes = Me.Invoke(New Func(Of DialogResult)(Function() MessageBox.Show(Me, "確定後に投票情報を送信した投票所があります。" & vbCrLf & "内容を確認しますか？", "シンクロ君サーバ", MessageBoxButtons.YesNo, MessageBoxIcon.Question))) Then
                        System.Diagnostics.Process.Start("Notepad", """" & stFileName & """")
                    End If
                Else
                    ' When no already-confirmed poll sent data, or no rows were listed, the
                    ' temporary file is discarded. File.Delete does nothing if the file was never
                    ' created.
                    System.IO.File.Delete(tmpFileName)
                End If
            Else
                System.IO.File.Delete(tmpFileName)
            End If

            db確定書込み = True

        Catch ex As Exception
            If Connection.State <> ConnectionState.Closed Then
                Connection.Close()
            End If
            Connection.Dispose()
            logput("汎用マスタ確定書込みに失敗しました。")
            db確定書込み = False
            Exit Function
        End Try
    End Function
    ''' <summary>
    ''' Writes a per-poll resend list named 確定再送信_&lt;code&gt;_&lt;timestamp&gt;.csv in myWorkPlace.
    ''' It has one line per election ID with at least one row: code, ID, count, zip name. Election
    ''' IDs must be 0..10, or the index throws.
    ''' </summary>
    Private Sub 確定再送信CSVファイル作成(ByVal pTouhyoku As Integer, ByVal ptouhyoukuCodeKeta As Integer, ByRef pZipFilename As String)
        Dim iRecN As Integer = 0

        Dim fs As System.IO.FileStream = Nothing
        Dim stWork As String = String.Empty
        Dim shFileNum As Integer
        Dim iIndex As Integer
        Dim shhpolle(10) As Integer
        Dim dtNokori As Date = Date.Now
        Dim stNow As String = dtNokori.ToString("yyyy/MM/dd HH:mm:ss")
        Dim stTouhyoubasyo As String = String.Empty
        Dim stSyo As String = String.Empty

        'ヘッダーは無し
        For iIndex = 1 To ptouhyoukuCodeKeta
            ' Each pass adds one zero to the format, so after the loop the code has exactly
            ' ptouhyoukuCodeKeta digits. A length of 0 leaves the code empty.
            stSyo = stSyo & "0"
            stTouhyoubasyo = pTouhyoku.ToString(stSyo)
        Next
        ' The name is kept in kakuteiOutFileName after the call, with "/", spaces and ":" removed
        ' so it is a valid file name.
        kakuteiOutFileName = "確定再送信_" & stTouhyoubasyo & "_" & stNow
        'ファイル名に/ :がついていたら削除
        kakuteiOutFileName = kakuteiOutFileName.Replace("/", "").Replace(" ", "").Replace(":", "")
        kakuteiOutFileName = myWorkPlace & "\" & kakuteiOutFileName & ".csv"
        If System.IO.File.Exists(kakuteiOutFileName) = False Then
            fs = System.IO.File.Create(kakuteiOutFileName)
            fs.Close()
        End If
        shFileNum = FreeFile()
        If shFileNum > 0 Then
            FileOpen(shFileNum, kakuteiOutFileName, OpenMode.Output)

            'レコードクリア
            For iIndex = 1 To 10
                shhpolle(iIndex) = 0
            Next iIndex
            '選挙ID毎に件数カウント
            For iIndex = 0 To UBound(str選挙ID)
                ' Counts rows per election ID by using the ID text as an index. Slot 0 exists but
                ' is never written out.
                shhpolle(str選挙ID(iIndex)) = shhpolle(str選挙ID(iIndex)) + 1
            Next iIndex

            'ファイルに書き込む
            For iIndex = 1 To 10
                If shhpolle(iIndex) > 0 Then
                    ' A line looks like "005,2,17,<zip name>" for 17 rows of election 2 at poll 5,
                    ' with a key length of 3.
                    stWork = stTouhyoubasyo & "," & iIndex.ToString & "," & shhpolle(iIndex).ToString & "," & pZipFilename
                    stWork += vbCrLf
                    Print(shFileNum, stWork)
                End If
            Next iIndex
            FileClose(shFileNum)
        End If
    End Sub
    ''' <summary>
    ''' Appends to the temporary resend file opened in Thread受信監視, one line per election ID present
    ''' in the current CSV, and returns the number of lines written. Election IDs must be within
    ''' 0..40. Slot 0 exists, but the output loop starts at 1.
    ''' </summary>
    Private Function 確定再送信暫定CSVファイル作成2(ByVal pFileNumber As Integer, ByVal pTouhyoku As Integer, ByVal ptouhyoukuCodeKeta As Integer, ByRef pZipFilename As String) As Integer
        Dim stWork As String = String.Empty
        Dim shIndex As Integer
        Dim sengyo As Integer = 40
        Dim shhpolle(sengyo) As Integer
        Dim iCntRows As Integer = 0

        'ＣＳＶファイル作成
        'ヘッダー部分
        For shIndex = 1 To sengyo
            ' The counts are reset so each zip is tallied on its own.
            shhpolle(shIndex) = 0
        Next
        For shIndex = 0 To UBound(str選挙ID)
            shhpolle(str選挙ID(shIndex)) = shhpolle(str選挙ID(shIndex)) + 1
        Next

        Dim stSyo As String = String.Empty
        For shIndex = 1 To ptouhyoukuCodeKeta
            stSyo = stSyo & "0"
        Next
        ' The poll code is zero-padded to touhyoukuCodeKeta digits and then right-aligned in 6
        ' characters. With a key length of 3, poll 5 becomes "   005"; longer text is not cut.
        Dim stTouhyoubasyo As String = String.Format("{0,6}", pTouhyoku.ToString(stSyo)) '最大６桁補正

        ' pFileNumber is the number FreeFile gave when the header was written. That file was
        ' closed, so the number is free to reopen here in Append mode.
        FileOpen(pFileNumber, tmpFileName, OpenMode.Append)

        For shIndex = 1 To sengyo
            If shhpolle(shIndex) > 0 Then
                ' The ID and the count are each right-aligned in 5 characters and the zip name in
                ' 32. For example, 17 rows of ID 2 give "    2,   17,".
                Dim hanTilltFilename As String = String.Format("{0, 5}", shIndex.ToString) '最大５桁補正
                Dim hanTillCount As String = String.Format("{0, 5}", shhpolle(shIndex).ToString) '最大５桁補正
                ' 補正追加
                stWork = stTouhyoubasyo & "," & hanTilltFilename & "," & hanTillCount & "," & String.Format("{0, 32}", pZipFilename) '最大32桁補正
                stWork += vbCrLf
                Print(pFileNumber, stWork)
                iCntRows = iCntRows + 1
            End If
        Next shIndex
        ' Closing after every zip lets the next call reopen the same file number.
        FileClose(pFileNumber)

        確定再送信暫定CSVファイル作成2 = iCntRows

    End Function
    ''' <summary>
    ''' Returns the last iLength characters, or the whole string when it is shorter. Right2("a,b,",
    ''' 1) gives ",".
    ''' </summary>
    Public Shared Function Right2(ByVal stTarget As String, ByVal iLength As Integer) As String
        If iLength <= stTarget.Length Then
            Return stTarget.Substring(stTarget.Length - iLength)
        Else
            Return stTarget
        End If
    End Function

    ''' <summary>
    ''' Returns the first iLength characters, or the whole string when it is shorter. Left2("a,b,",
    ''' 3) gives "a,b".
    ''' </summary>
    Public Shared Function Left2(ByVal stTarget As String, ByVal iLength As Integer) As String
        If iLength <= stTarget.Length Then
            Return stTarget.Substring(0, iLength)
        Else
            Return stTarget
        End If
    End Function

    ''' <summary>
    ''' Settings are refused while a cycle runs. The timer is stopped while DlgSet is open so no
    ''' cycle starts with half-changed settings.
    ''' </summary>
    Private Sub btn設定_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn設定.Click

        Dim intWatch As Integer = intWatchInterval
        If bl受信監視処理中 Then
            Exit Sub
        End If

        ' The timer is re-enabled on every path that does not end the process.
        tmr受信監視.Enabled = False

        If Windows.Forms.DialogResult.OK = DlgSet.ShowDialog() Then
            If bSystemEndFlg Then
                MessageBox.Show(Me, "システムを終了します。", "シンクロ君サーバ", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                End
            Else
                '変更を設定し直さないと――――
                tmr受信監視.Enabled = False
                ' The interval is reapplied because DlgSet may have changed intWatchInterval;
                ' toggling Enabled also restarts the countdown.
                tmr受信監視.Interval = intWatchInterval
                tmr受信監視.Enabled = True
            End If
        Else
            ' Cancel resumes the timer with its old interval.
            tmr受信監視.Enabled = True
        End If

    End Sub

    ''' <summary>
    ''' Starts a cycle at once when idle. The button stays disabled until Enb画面更新 runs at the end of
    ''' the cycle.
    ''' </summary>
    Private Sub btn更新_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn更新.Click
        If bl受信監視処理中 = False Then
            btn更新.Enabled = False
            tmr受信監視.Enabled = False
            ' Restarting the timer pushes the next automatic tick a full interval away from this
            ' manual run.
            tmr受信監視.Interval = intWatchInterval
            tmr受信監視.Enabled = True

            Dim thr受信監視 As New Thread(AddressOf Thread受信監視)
            thr受信監視.Start()
        Else
            MessageBox.Show(Me, "処理中です", "画面更新", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub

    ''' <summary>
    ''' Close raises the normal closing events, unlike the End used on failure paths.
    ''' </summary>
    Private Sub btn終了_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn終了.Click
        Close()
    End Sub

    Private Sub dgv投票所_CellClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles dgv投票所.CellClick
        ' Removing the current cell stops the clicked cell's selection colour from hiding its
        ' status colour.
        dgv投票所.CurrentCell = Nothing
    End Sub

    ''' <summary>
    ''' Clears the first-cell selection the grid applies when the form is first shown.
    ''' </summary>
    Private Sub シンクロ君サーバ_Shown(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Shown
        '全選択の解除
        dgv投票所.CurrentCell = Nothing
    End Sub
    ''' <summary>
    ''' Turns every green (confirmed) cell back to the default colour, using the same poll-to-cell
    ''' mapping as the other painting code. Red cells are left as they are.
    ''' </summary>
    Public Sub paint確定解除()


        Dim shClumnNo, shRowNo, iReadNo As Short

        For shIndex As Integer = 1 To intPollsNum
            ' 列・行数を定義
            shRowNo = shIndex \ colMax
            shClumnNo = shIndex Mod colMax
            If shClumnNo = 0 Then
                shRowNo = shRowNo - 1
            End If

            iReadNo = shIndex - (shRowNo * colMax) - 1

            '確定状態なら
            If dgv投票所.Item(iReadNo, shRowNo).Style.BackColor = Color.Green Then
                dgv投票所.Item(iReadNo, shRowNo).Style.BackColor = Color.Empty
            End If

        Next shIndex
        ' Invalidate makes the grid repaint with the cleared colours.
        dgv投票所.Invalidate()

    End Sub
    ''' <summary>
    ''' Runs the read, check and write steps on a fixed CSV path on the UI thread, with no zip
    ''' handling. A successful read deletes that CSV, as csv投票情報読込 always does.
    ''' </summary>
    Private Sub btnDB更新_Click(sender As Object, e As EventArgs) Handles btnDB更新.Click
        Dim bl更新あり As Boolean
        Dim iMaxRecNum As Integer


        'csvファイル読込
        Dim stWork As String = "C:\期日前当日_監視\0320160710201702071010410.csv"
        iMaxRecNum = csv投票情報読込(stWork)
        Dim stCsvItem As Object()

        ' A file that cannot be read gives -1, and the DB steps are skipped just as for an empty
        ' file.
        stCsvItem = New Object(iMaxRecNum) {}
        If iMaxRecNum <= 0 Then
        Else
            'データベース照合
            bl更新あり = db投票情報検索()
            If bl更新あり = False Then
                logput("ＤＢ投票情報検索に失敗しました。")
                Exit Sub
            End If

            '投票所データ登録
            bl更新あり = db投票情報更新()
            If bl更新あり = False Then
                logput("ＤＢ投票情報更に失敗しました。")
                Exit Sub
            End If
        End If


    End Sub

    Private Sub btnDB読み出し_Click(sender As Object, e As EventArgs) Handles btnDB読み出し.Click
        ' Runs a full cycle on the UI thread itself, so the grid and messages block the form until
        ' it ends. Invoke from the owning thread runs its delegate directly.
        Thread受信監視()
    End Sub

    ''' <summary>
    ''' Only adds green for confirmations recorded in 汎用マスタ; it does not clear red or stale green.
    ''' </summary>
    Private Sub btnGetKakutei_Click(sender As Object, e As EventArgs) Handles btnGetKakutei.Click
        '全選択の解除
        dgv投票所.CurrentCell = Nothing

        '本日、確定済みだったらセルをGreen
        paint確定投票所()

    End Sub
End Class
