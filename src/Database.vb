' Wraps database access behind one class that picks a backend from the DbKind app setting and
' forwards all SQL Server work to one shared DatabaseOperateSql instance. For the Jet (MDB) kinds
' it only builds SQL text and stores connection strings. Get* methods read appSettings and
' connectionStrings through ConfigurationManager, and Save* methods rewrite the exe configuration
' and refresh the section so the next read sees the new value. A caller normally constructs the
' object, calls CreatConnection, then OpenConnection, runs queries through GetDataTable,
' GetDataAdapter or GetDataCommand, and ends with CloseConnection, DestroyConnection or Dispose.
' Most overloads without a kind argument dispatch on mKind, but HasTable, HasColumn, GetSchemaName
' and IsCreated() read the configured kind afresh on each call.
Imports System.Configuration

Public Class Database

    ''' <summary>
    ''' Index values passed as intMainSub or intIndex. DB_SUB makes connection-string lookups and
    ''' saves use the key with the "Sub" suffix, and DB_MAIN selects the plain key.
    ''' </summary>
    Public Const DB_MAIN As Integer = 0
    Public Const DB_SUB As Integer = 1

    ''' <summary>
    ''' MDBの親データベースの設定
    ''' </summary>
    ''' <remarks></remarks>
    Public Const DB_MDB_SUBSERVER As Integer = 2

    Public Const SQL_ISOLATIONLEVEL As IsolationLevel = IsolationLevel.Serializable
	Public Const JET_ISOLATIONLEVEL As IsolationLevel = IsolationLevel.ReadCommitted
	Public Const UPDATE_RETRY_COUNT As Integer = 3
	Public Const UPDATE_RETRY_SLEEP As Integer = 500

    ''' <summary>
    ''' appSettings key for the main backend kind. GetSettingDatabaseKind matches its value against
    ''' the VALUE_KIND_* constants and SaveSettingDatabaseKind writes it.
    ''' </summary>
    Private Const KEY_DB_KIND As String = "DbKind"
    ''' <summary>
    ''' 接続する2次HDDを使用するか否か
    ''' </summary>
    ''' <remarks>"USE"の場合"使用する"</remarks>
    Private Const KEY_USE_SUBSERVER As String = "UseSubServer"
    ''' <summary>
    ''' 2次キャッシュ接続切替のパスワード保持している項目名
    ''' </summary>
    ''' <remarks></remarks>
    Private Const KEY_SWITCHING_SUB_PWD As String = "SwitchingSubPWD"
    ''' <summary>
    ''' appSettings key stored and returned verbatim as a string; a missing key reads back as an
    ''' empty string.
    ''' </summary>
    Private Const KEY_SUB_CONNECTING_SHOWING As String = "SubConnectingShowing"
    ''' <summary>
    ''' グラフ用MDBの接続先
    ''' </summary>
    ''' <remarks></remarks>
    Private Const KEY_MAIN_MDB_SAVE_PATH As String = "MainMdbSavePath"

    ''' <summary>
    ''' 2次HDDのDB種類
    ''' </summary>
    ''' <remarks></remarks>
    Private Const KEY_SUBSERVER_DB_KIND As String = "SubServerDbKind"
    ''' <summary>
    ''' Setting values are compared after ToUpper, so "sql" or "mdb_double" in the config file also
    ''' match. These constants must stay upper case for that comparison to succeed.
    ''' </summary>
    Private Const VALUE_KIND_SQL As String = "SQL"
    Private Const VALUE_KIND_JET As String = "MDB"
    Private Const VALUE_KIND_JET_DOUBLE As String = "MDB_DOUBLE"

    ''' <summary>
    ''' USIng
    ''' </summary>
    ''' <remarks></remarks>
    Private Const VALUE_USE_SUBSERVER As String = "USE"

    ''' <summary>
    ''' SQLの接続文字列を指定キー
    ''' </summary>
    ''' <remarks></remarks>
    Private Const KEY_CONNECT_SQL As String = "ConnectSql"

    ''' <summary>
    ''' JETの接続文字列を指定キー
    ''' </summary>
    ''' <remarks></remarks>
    Private Const KEY_CONNECT_JET As String = "ConnectMdb"

    ''' <summary>
    ''' Suffix appended to a connection-string key for the sub database, e.g. "ConnectSql" becomes
    ''' "ConnectSqlSub" and "ConnectMdb" becomes "ConnectMdbSub".
    ''' </summary>
    Private Const KEY_CONNECT_ADD_SUB As String = "Sub"


    ''' <summary>
    ''' 2次キャッシュ用JETの接続文字列を指定キー
    ''' </summary>
    ''' <remarks></remarks>
    Private Const KEY_CONNECT_SUBSERVER_JET As String = "ConnectSubserverMdb"
    ''' <summary>
    ''' SQL Server expression for the current server time; GetServerNowSql wraps it in parentheses.
    ''' </summary>
    Private Const SQL_SERVER_NOW As String = "GETDATE()"
	''' <summary>
	''' Formats GETDATE() as text with style 111 (yyyy/mm/dd) and converts it back to datetime. This
	''' drops the time part, so the result is midnight of the server's current day.
	''' </summary>
	Private Const SQL_SERVER_DATE As String = "CONVERT(datetime,CONVERT(nvarchar,GETDATE(),111),111)"

    ''' <summary>
    ''' Backend set by the last CreatConnection or CreatConnectionSpecifiedSettings call; it is None
    ''' until then and again after Dispose. Kind-less overloads called before a connection is
    ''' created take their non-SQL-Server branch.
    ''' </summary>
    Private mKind As DatabaseKind = DatabaseKind.None
    ''' <summary>
    ''' The single SQL Server wrapper, created once in the constructor and shared by every SQL
    ''' Server path in this class.
    ''' </summary>
    Private mSql As DatabaseOperateSql = Nothing
    ''' <summary>
    ''' Only stored and returned by MainMdbPathSetting; nothing in this class reads it to build a
    ''' connection.
    ''' </summary>
    Private mMainMdbPathSetting As String = ""
	''' <summary>
	''' Consulted only by GetAliveIndex, and only when the kind is MdbJetDouble.
	''' </summary>
	Private mOperateState As DatabaseOperateState = DatabaseOperateState.Normal
	''' <summary>
	''' Points the AppDomain's configuration file at the first of two candidate .config files that
	''' exists in the executable's folder, leaving the default in place if neither exists. This must
	''' run before the first ConfigurationManager read for the redirection to apply to the setting
	''' lookups below.
	''' </summary>
	Public Sub New()
		Dim appConfigFile As String = String.Empty
		appConfigFile = My.Application.Info.DirectoryPath & "\Terabbit.exe.config"
		If Not System.IO.File.Exists(appConfigFile) Then
			appConfigFile = My.Application.Info.DirectoryPath & "\TerabbitT.exe.config"
			If Not System.IO.File.Exists(appConfigFile) Then
				appConfigFile = String.Empty
			End If
		End If
		If appConfigFile.Length > 0 Then
			System.AppDomain.CurrentDomain.SetData("APP_CONFIG_FILE", appConfigFile)
		End If
		' The kind starts as None; a connection exists only after CreatConnection is called.
		mKind = DatabaseKind.None
		mSql = New DatabaseOperateSql
	End Sub

	Public ReadOnly Property Kind() As DatabaseKind
		Get
			Return mKind
		End Get
	End Property

    Public Property MainMdbPathSetting() As String
        Get
            Return mMainMdbPathSetting
        End Get
        Set(ByVal value As String)
            mMainMdbPathSetting = value
        End Set
    End Property
	''' <summary>
	''' データベースへの操作状態
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Property OperateState() As DatabaseOperateState
		Get
			Return mOperateState
		End Get
		Set(ByVal value As DatabaseOperateState)
			mOperateState = value
		End Set
	End Property

	''' <summary>
	''' The branch is chosen by kind alone; for every kind other than SqlServer nothing happens.
	''' </summary>
	Public Sub CloseConnection(Optional ByVal isMdb As Boolean = False)
		CloseConnection(mKind, isMdb)
	End Sub

	''' <summary>
	''' Only MessageDialogErrorException reaches the caller. Any other exception from closing is
	''' caught and discarded, so such a failed close returns normally.
	''' </summary>
	Public Sub CloseConnection(ByRef enmKind As DatabaseKind, Optional ByVal isMdb As Boolean = False)
		Dim ex As MessageDialogErrorException = Nothing
		Try
			Select Case enmKind
				Case DatabaseKind.SqlServer
					mSql.CloseConnection(False)
			End Select
		Catch exErr As MessageDialogErrorException
			ex = exErr
		Catch exErr As Exception
		End Try
		If Not ex Is Nothing Then
			Throw ex
		End If
	End Sub

	''' <summary>
	''' For SqlServer the name goes through DatabaseOperateSql.ConcatDatabaseName; for Jet kinds and
	''' None it comes back unchanged.
	''' </summary>
	Public Function ConcatDatabaseName(ByRef strTableName As String) As String
		Select Case mKind
			Case DatabaseKind.SqlServer
				Return mSql.ConcatDatabaseName(strTableName)
			Case Else
				Return strTableName
		End Select
	End Function

    ''' <summary>
    ''' Reads the configured kind on each call. If DbKind is missing or unrecognised, it returns
    ''' without touching mKind or any existing connection; otherwise it records the kind in mKind
    ''' before connecting, so later kind-less calls follow it.
    ''' </summary>
    Public Sub CreatConnection(Optional intMainSub As Integer = -1)
        Dim enmKind As DatabaseKind = GetSettingDatabaseKind()
        If enmKind = DatabaseKind.None Then
            Return
        End If
        mKind = enmKind
        CreatConnection(mKind, intMainSub)
    End Sub
    ''' <summary>
    ''' Tears down the current connection first, even when it then returns without creating one.
    ''' Example: with DbKind SQL, intMainSub = DB_SUB and SubServerDbKind MDB, bolOnlySub becomes
    ''' True and the method returns right after DestroyConnection. With SubServerDbKind SQL it
    ''' connects with the "ConnectSqlSub" string instead.
    ''' </summary>
    Public Sub CreatConnection(ByRef enmKind As DatabaseKind, Optional intMainSub As Integer = -1)
        DestroyConnection(enmKind)
        Dim bolOnlySub As Boolean

        Select Case enmKind
            Case DatabaseKind.SqlServer
                bolOnlySub = False
                If intMainSub = DB_SUB Then
                    bolOnlySub = (GetSettingSubServerDbKind() = DatabaseKind.MdbJet)
                End If
                If bolOnlySub Then
                    Return
                End If
                ' A missing connectionStrings entry yields an empty builder, which is passed to
                ' mSql as it is.
                mSql.CreatConnection(GetConnectionStringSql(intMainSub))
        End Select
    End Sub
	''' <summary>
	''' 接続確立
	''' </summary>
	''' <param name="enmKind"></param>
	''' <remarks></remarks>
	Public Sub CreatConnectionSpecifiedSettings( _
			ByVal enmKind As DatabaseKind, _
			ByRef strServer As String, ByVal intPort As Integer, _
			ByRef strDataBase As String, _
			ByRef bolLoginWindows As Boolean, ByRef strUser As String, ByRef strPassword As String)
		' mKind is set before anything else, so it changes even for kinds this method does not
		' connect.
		mKind = enmKind
		DestroyConnection(enmKind)
		Select Case enmKind
			Case DatabaseKind.SqlServer
				' A port of 0 or more is appended in SQL Server's "server,port" form, e.g. "srv"
				' and 1433 become "srv,1433"; a negative port leaves the server text as given.
				' strServer is ByRef, so the caller's variable also ends up with the suffix.
				If intPort >= 0 Then
					strServer = strServer & "," & intPort.ToString
				End If
                ' The built string is not written to the config file; only SaveConnectionStringSql
                ' persists SQL settings.
                mSql.CreatConnection( _
                    createSqlConnectionStringBuilder(strServer, strDataBase, bolLoginWindows, strUser, strPassword))
        End Select
	End Sub

	Public Sub DestroyConnection()
		DestroyConnection(mKind)
	End Sub

	''' <summary>
	''' Only SqlServer has anything to destroy; for other kinds this does nothing.
	''' </summary>
	Public Sub DestroyConnection(ByRef enmKind As DatabaseKind)
		Select Case enmKind
			Case DatabaseKind.SqlServer
				mSql.DestroyConnection()
		End Select
	End Sub

	''' <summary>
	''' Disposes the shared wrapper and resets the kind to None; mSql keeps referring to the
	''' disposed instance.
	''' </summary>
	Public Sub Dispose()
		mSql.Dispose()
		mKind = DatabaseKind.None
	End Sub

	''' <summary>
	''' Maps a requested main/sub index to the one currently usable. Every kind except MdbJetDouble
	''' gives DB_MAIN. For MdbJetDouble, AliveMain gives DB_MAIN, AliveSub gives DB_SUB, and any
	''' other state, e.g. Normal, returns intIndex unchanged.
	''' </summary>
	Public Function GetAliveIndex(ByRef intIndex As Integer) As Integer
		Select Case mKind
			Case DatabaseKind.SqlServer
				Return Database.DB_MAIN
			Case DatabaseKind.MdbJet
                Return Database.DB_MAIN
            Case DatabaseKind.MdbJetDouble
                Select Case mOperateState
                    Case DatabaseOperateState.AliveMain
                        Return Database.DB_MAIN
                    Case DatabaseOperateState.AliveSub
                        Return Database.DB_SUB
                    Case Else
                        Return intIndex
                End Select
            Case Else
                Return DB_MAIN
        End Select
    End Function

    ''' <summary>
    ''' Both shorter overloads resolve the kind through mKind, and this one also fixes the index to
    ''' DB_MAIN.
    ''' </summary>
    Public Function GetConnection() As Data.Common.DbConnection
        Return GetConnection(mKind, DB_MAIN)
    End Function

    Public Function GetConnection(ByRef intIndex As Integer) As Data.Common.DbConnection
        Return GetConnection(mKind, intIndex)
    End Function

    ''' <summary>
    ''' For SqlServer the one shared connection is returned whatever intIndex holds; every other
    ''' kind gets Nothing.
    ''' </summary>
    Public Function GetConnection(ByRef enmKind As DatabaseKind, ByRef intIndex As Integer) As Data.Common.DbConnection
        Select Case enmKind
            Case DatabaseKind.SqlServer
                Return mSql.Connetion
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Looks up "ConnectMdb", or "ConnectMdbSub" for DB_SUB; any other index, including
    ''' DB_MDB_SUBSERVER, reads the main key. A missing entry gives an empty builder rather than
    ''' Nothing.
    ''' </summary>
    Public Function GetConnectionStringMdb(ByRef intIndex As Integer, Optional pSetting As Boolean = False) As Data.OleDb.OleDbConnectionStringBuilder
        Dim settings As System.Configuration.ConnectionStringSettings = Nothing
        Dim keyName As String = KEY_CONNECT_JET
        If intIndex = DB_SUB Then
            keyName = keyName & KEY_CONNECT_ADD_SUB '2次
        End If
        settings = System.Configuration.ConfigurationManager.ConnectionStrings(keyName)
        If Not settings Is Nothing Then
            Return New Data.OleDb.OleDbConnectionStringBuilder(settings.ConnectionString)
        Else
            Return New Data.OleDb.OleDbConnectionStringBuilder()
        End If
    End Function
    ''' <summary>
    ''' sql用接続文字列の取得
    ''' </summary>
    ''' <param name="intMainSub">サブDBのとき１</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetConnectionStringSql(Optional intMainSub As Integer = -1) As Data.SqlClient.SqlConnectionStringBuilder
        Dim settings As System.Configuration.ConnectionStringSettings = Nothing
        Dim keyName As String = KEY_CONNECT_SQL
        ' Only DB_SUB selects the "Sub" key. The default -1 and DB_MAIN both read the main key.
        If intMainSub = DB_SUB Then
            keyName = keyName & KEY_CONNECT_ADD_SUB '2次
        End If
        ' The Save* methods call RefreshSection after writing, which is what lets a string saved
        ' earlier in the same run be read here.
        settings = System.Configuration.ConfigurationManager.ConnectionStrings(keyName)
        ' A missing entry gives an empty builder rather than Nothing, so DataSource reads as an
        ' empty string; GetSettingServerName depends on that.
        If Not settings Is Nothing Then
            Return New Data.SqlClient.SqlConnectionStringBuilder(settings.ConnectionString)
        Else
            Return New Data.SqlClient.SqlConnectionStringBuilder()
        End If
    End Function

    Public Function GetDataAdapter(ByRef strSql As String) As Data.Common.DbDataAdapter()
        Return GetDataAdapter(mKind, strSql)
    End Function

    ''' <summary>
    ''' Callers get a one-element array for SqlServer and Nothing for every other kind, so the
    ''' result must be checked before indexing.
    ''' </summary>
    Public Function GetDataAdapter(ByRef enmKind As DatabaseKind, ByRef strSql As String) As Data.Common.DbDataAdapter()
        Dim adps As Data.Common.DbDataAdapter() = Nothing
        Select Case enmKind
            Case DatabaseKind.SqlServer
                ReDim adps(0)
                adps(0) = mSql.GetDataAdapter(strSql)
        End Select
        Return adps
    End Function

    Public Function GetDataAdapter(ByRef cmdCommand As Data.Common.DbCommand) As Data.Common.DbDataAdapter()
        Return GetDataAdapter(mKind, cmdCommand)
    End Function

    ''' <summary>
    ''' With kind SqlServer, the command's runtime type must be exactly SqlCommand; any other
    ''' DbCommand raises ExceptionDbSelect before an adapter is built. Other kinds skip the check
    ''' and get Nothing.
    ''' </summary>
    Public Function GetDataAdapter(ByRef enmKind As DatabaseKind, ByRef cmdCommand As Data.Common.DbCommand) As Data.Common.DbDataAdapter()
        Select Case enmKind
            Case DatabaseKind.SqlServer
                If Not cmdCommand.GetType() Is GetType(SqlClient.SqlCommand) Then
                    Throw New ExceptionDbSelect( _
                        String.Concat( _
                            "指定された種別とコマンドの型が一致しません。", _
                            "(SqlServer)" _
                        ) _
                    )
                End If
        End Select
        Dim adps As Data.Common.DbDataAdapter() = Nothing
        Select Case enmKind
            Case DatabaseKind.SqlServer
                ReDim adps(0)
                adps(0) = mSql.GetDataAdapter(CType(cmdCommand, SqlClient.SqlCommand))
        End Select
        Return adps
    End Function

    Public Function GetDataCommand() As Data.Common.DbCommand()
        Return GetDataCommand(mKind)
    End Function

    ''' <summary>
    ''' The command is created on the shared connection, so CreatConnection must have run first. The
    ''' array holds one element for SqlServer and is Nothing otherwise.
    ''' </summary>
    Public Function GetDataCommand(ByRef enmKind As DatabaseKind) As Data.Common.DbCommand()
        Dim cmds As Data.Common.DbCommand() = Nothing
        Select Case enmKind
            Case DatabaseKind.SqlServer
                ReDim cmds(0)
                cmds(0) = mSql.Connetion.CreateCommand
        End Select
        Return cmds
    End Function

    Public Function GetDataTable(ByRef strSql As String) As DataTable
        Return GetDataTable(mKind, strSql)
    End Function

    ''' <summary>
    ''' Returns Nothing instead of throwing for any kind other than SqlServer.
    ''' </summary>
    Public Function GetDataTable(ByRef enmKind As DatabaseKind, ByRef strSql As String) As DataTable
        Select Case enmKind
            Case DatabaseKind.SqlServer
                Return mSql.GetDataTable(strSql)
        End Select
        Return Nothing
    End Function
    Public Function GetDataTable(ByRef cmdCommand As Data.Common.DbCommand) As DataTable
        Return GetDataTable(mKind, cmdCommand)
    End Function
    ''' <summary>
    ''' Applies the same exact-type rule as GetDataAdapter: a non-SqlCommand with kind SqlServer
    ''' throws ExceptionDbSelect, and other kinds fall through to Nothing.
    ''' </summary>
    Public Function GetDataTable(ByRef enmKind As DatabaseKind, ByRef cmdCommand As Data.Common.DbCommand) As DataTable
        Select Case enmKind
            Case DatabaseKind.SqlServer
                If Not cmdCommand.GetType() Is GetType(SqlClient.SqlCommand) Then
                    Throw New ExceptionDbSelect( _
                        String.Concat( _
                            "指定された種別とコマンドの型が一致しません。", _
                            "(SqlServer)" _
                        ) _
                    )
                End If
        End Select
        Select Case enmKind
            Case DatabaseKind.SqlServer
                Return mSql.GetDataTable(CType(cmdCommand, SqlClient.SqlCommand))
        End Select
        Return Nothing
    End Function

    Public Function GetDataTransaction(ByRef enmLevel As IsolationLevel) As Data.Common.DbTransaction()
        Return GetDataTransaction(mKind, enmLevel)
    End Function

    ''' <summary>
    ''' The transaction comes from mSql at the caller's isolation level. As with commands, the array
    ''' has one element for SqlServer and is Nothing for other kinds.
    ''' </summary>
    Public Function GetDataTransaction(ByRef enmKind As DatabaseKind, ByRef enmLevel As IsolationLevel) As Data.Common.DbTransaction()
        Dim trns As Data.Common.DbTransaction() = Nothing
        Select Case enmKind
            Case DatabaseKind.SqlServer
                ReDim trns(0)
                trns(0) = mSql.GetDataTransaction(enmLevel)
        End Select
        Return trns
    End Function

    ''' <summary>
    ''' Uses the configured kind, not mKind. An empty string means the table was not found or its
    ''' schema was DBNull; lookup errors are thrown, not returned.
    ''' </summary>
    Public Function GetSchemaName(ByRef strTableName As String) As String
        Dim enmKind As DatabaseKind = GetSettingDatabaseKind()
        Dim strSchemaNames As String() = GetSchemaName(enmKind, New String() {strTableName})
        If strSchemaNames Is Nothing Then
            Return String.Empty
        Else
            Return strSchemaNames(0)
        End If
    End Function

    Public Function GetSchemaName(ByRef strTableNames As String()) As String()
        Dim enmKind As DatabaseKind = GetSettingDatabaseKind()
        Return GetSchemaName(enmKind, strTableNames)
    End Function

    ''' <summary>
    ''' Turns the exception that getDatabaseTableSchema returns into a throw. On success the result
    ''' has one entry per table name, in the same order.
    ''' </summary>
    Public Function GetSchemaName( _
            ByRef enmKind As DatabaseKind, _
            ByRef strTableNames As String()) As String()
        Dim exErr As MessageDialogErrorException
        Dim strSchemaNames As String() = Nothing

        exErr = getDatabaseTableSchema(enmKind, strTableNames, strSchemaNames, Nothing)

        If Not exErr Is Nothing Then
            Throw exErr
        End If
        Return strSchemaNames
    End Function

    Public Function GetServerDateSql() As String
        Return GetServerDateSql(mKind)
    End Function

    ''' <summary>
    ''' SqlServer gets an expression evaluated on the server. Jet kinds get a #yyyy/MM/dd# literal
    ''' built from the client's Date.Now at call time, and None yields an empty string.
    ''' </summary>
    Public Function GetServerDateSql(ByRef enmKind As DatabaseKind) As String
        Select Case enmKind
            Case DatabaseKind.SqlServer
                Return String.Concat("(", SQL_SERVER_DATE, ")")
            Case DatabaseKind.MdbJet, _
                DatabaseKind.MdbJetDouble
                Return "(#" & AppGlobal.Format.ToGG(Date.Now, "yyyy/MM/dd") & "#)"
            Case Else
                Return String.Empty
        End Select
    End Function

    Public Function GetServerNowSql() As String
        Return GetServerNowSql(mKind)
    End Function
    ''' <summary>
    ''' Splits the same way as GetServerDateSql but keeps the time of day: GETDATE() on SqlServer,
    ''' and a yyyy/MM/dd HH:mm:ss literal of the client clock for Jet kinds.
    ''' </summary>
    Public Function GetServerNowSql(ByRef enmKind As DatabaseKind) As String
        Select Case enmKind
            Case DatabaseKind.SqlServer
                Return String.Concat("(", SQL_SERVER_NOW, ")")
            Case DatabaseKind.MdbJet, _
                DatabaseKind.MdbJetDouble
                Return "(#" & AppGlobal.Format.ToGG(Date.Now, "yyyy/MM/dd HH:mm:ss") & "#)"
            Case Else
                Return String.Empty
        End Select
    End Function

    ''' <summary>
    ''' Reads DbKind on every call with no caching in this class. A missing, empty or unknown value
    ''' gives None.
    ''' </summary>
    Public Function GetSettingDatabaseKind(Optional pSetting As Boolean = False) As DatabaseKind
        Dim strValue As String = System.Configuration.ConfigurationManager.AppSettings(KEY_DB_KIND)
        If strValue Is Nothing = False Then
            Select Case strValue.ToUpper()
                Case VALUE_KIND_SQL
                    Return DatabaseKind.SqlServer
                Case VALUE_KIND_JET
                    Return DatabaseKind.MdbJet
                Case VALUE_KIND_JET_DOUBLE
                    Return DatabaseKind.MdbJetDouble
            End Select
        End If
        Return DatabaseKind.None
    End Function

    ''' <summary>
    ''' DateTime.MinValue marks "no value" and becomes the bare keyword NULL, unquoted. Jet kinds
    ''' get a #...# literal to the second; every other kind, including None, gets a quoted string
    ''' with milliseconds such as '...12:30:45.123'. Dispatch is on Kind (mKind), not the configured
    ''' kind.
    ''' </summary>
    Public Function GetSqlDateTimeValue(ByRef datDate As DateTime) As String
        If datDate = DateTime.MinValue Then
            Return "NULL"
        End If
        Select Case Kind
            Case DatabaseKind.MdbJet, DatabaseKind.MdbJetDouble
                Return "#" & AppGlobal.Format.ToGG(datDate, "yyyy/MM/dd HH:mm:ss") & "#"
            Case Else
                Return "'" & AppGlobal.Format.ToGG(datDate, "yyyy/MM/dd HH:mm:ss.fff") & "'"
        End Select
    End Function
	''' <summary>
	''' Sql用時刻書式文字列の取得
	''' </summary>
	''' <param name="datDate"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function GetSqlTimeValue(ByRef datDate As DateTime) As String
        Return GetSqlTimeValue(datDate, False)
    End Function

    ''' <summary>
    ''' Unlike GetSqlDateTimeValue, this never includes milliseconds. isOnlyTime drops the date,
    ''' giving e.g. '12:30:45' for SQL Server or #12:30:45# for Jet.
    ''' </summary>
    Public Function GetSqlTimeValue(ByRef datDate As DateTime, ByRef isOnlyTime As Boolean) As String
        If datDate = DateTime.MinValue Then
            Return "NULL"
        End If
        Dim strTime As String
        If isOnlyTime Then
            strTime = AppGlobal.Format.ToGG(datDate, "HH:mm:ss")
        Else
            strTime = AppGlobal.Format.ToGG(datDate, "yyyy/MM/dd HH:mm:ss")
        End If

        Select Case Kind
            Case DatabaseKind.MdbJet, DatabaseKind.MdbJetDouble
                Return "#" & strTime & "#"
            Case Else
                Return "'" & strTime & "'"
        End Select
    End Function

    Public Function GetSqlDayValue(ByRef datDate As DateTime) As String
        Return GetSqlDayValue(datDate, True)
    End Function

    ''' <summary>
    ''' MinValue becomes NULL only when bolMinValueNull is True; with False it is formatted like any
    ''' other date. The single-argument overload passes True.
    ''' </summary>
    Public Function GetSqlDayValue(ByRef datDate As DateTime, ByRef bolMinValueNull As Boolean) As String
        If datDate = DateTime.MinValue And bolMinValueNull Then
            Return "NULL"
        End If
        Dim strTime As String = AppGlobal.Format.ToGG(datDate, "yyyy/MM/dd")
        Select Case Kind
            Case DatabaseKind.MdbJet, DatabaseKind.MdbJetDouble
                Return "#" & strTime & "#"
            Case Else
                Return "'" & strTime & "'"
        End Select
    End Function

    Public Function GetUpperSql(ByRef strItem As String) As String
        Return GetUpperSql(strItem, mKind)
    End Function

    ''' <summary>
    ''' Wraps strItem, inserted as written, in an upper-case conversion: Upper() for SqlServer, and
    ''' StrConv(x,1) for Jet kinds, where 1 is the upper-case mode. None returns an empty string.
    ''' </summary>
    Public Function GetUpperSql(ByRef strItem As String, ByRef enmKind As DatabaseKind) As String
        Select Case enmKind
            Case DatabaseKind.SqlServer
                Return "(Upper(" & strItem & "))"
            Case DatabaseKind.MdbJet, _
                DatabaseKind.MdbJetDouble
                Return "(StrConv(" & strItem & ",1))"
            Case Else
                Return String.Empty
        End Select
    End Function

    ''' <summary>
    ''' Uses the configured kind and returns False when the array overload gives Nothing, as it does
    ''' for an empty table name.
    ''' </summary>
    Public Function HasColumn(ByRef strTableName As String, ByRef strColName As String) As Boolean
        Dim enmKind As DatabaseKind = GetSettingDatabaseKind()
        Dim bolHasColumns As Boolean() = HasColumn( _
            enmKind, _
            strTableName, _
            New String() {strColName} _
        )
        If bolHasColumns Is Nothing Then
            Return False
        Else
            Return bolHasColumns(0)
        End If
	End Function
	Public Function HasColumn(ByRef strTableName As String, ByRef strColNames As String()) As Boolean()
        Dim enmKind As DatabaseKind = GetSettingDatabaseKind()
        Return HasColumn(enmKind, strTableName, strColNames)
	End Function
	''' <summary>
	''' Returns Nothing before any query runs when the column list is Nothing or empty or the table
	''' name is empty. Otherwise it returns one flag per column name, in the same order.
	''' </summary>
	Public Function HasColumn(ByRef enmKind As DatabaseKind, ByRef strTableName As String, ByRef strColNames As String()) As Boolean()
        If strColNames Is Nothing Then
            Return Nothing
        End If
        If strColNames.Length < 1 Then
            Return Nothing
        End If
        If String.IsNullOrEmpty(strTableName) Then
            Return Nothing
        End If
        Dim bolHasColumns As Boolean() = New Boolean(strColNames.Length - 1) {}
        Dim index As Integer
        Dim ex As MessageDialogErrorException = Nothing
        Dim strSql As String = Nothing
        Dim tblHasColumn As DataTable = Nothing
        Try
            Try
                ' TOP 1 keeps the query small, and the DataTable still carries the full column
                ' list when the table has no rows, which is all this check needs. The table name
                ' is inserted as written, so names needing brackets must arrive bracketed.
                strSql = "SELECT TOP 1 * FROM " & strTableName & ";"
                ' The query goes through AppGlobal.DB, not Me, so it uses that object's kind and
                ' connection.
                tblHasColumn = AppGlobal.DB.GetDataTable(strSql)
                For index = 0 To strColNames.Length - 1
                    ' A column counts as present when the DataColumnCollection lookup by its name
                    ' returns a column.
                    bolHasColumns(index) = tblHasColumn.Columns(strColNames(index)) Is Nothing = False
                Next
            Catch exErr As MessageDialogErrorException
                ex = exErr
            Catch exErr As Exception
                ' Any exception other than MessageDialogErrorException is wrapped in
                ' ExceptionDbSelect with the SQL text, so callers see a single exception family.
                Dim strErr As String = "列の確認中にエラーが発生しました。"
                ex = New ExceptionDbSelect(strErr, exErr, strSql)
            End Try
        Finally
            ' The table is disposed here in Finally, before the stored error is rethrown below.
            If tblHasColumn Is Nothing = False Then
                tblHasColumn.Dispose()
                tblHasColumn = Nothing
            End If
        End Try

        ' The error is thrown only after cleanup, and any partly filled flags are discarded.
        If ex Is Nothing = False Then
            bolHasColumns = Nothing
            Throw ex
        End If
        Return bolHasColumns
    End Function

    ''' <summary>
    ''' Uses the configured kind and wraps the name in a one-element array for the array overload.
    ''' </summary>
    Public Function HasTable(ByRef strTableName As String) As Boolean
        Dim enmKind As DatabaseKind = GetSettingDatabaseKind()
        Dim bolHasTables As Boolean() = HasTable( _
            enmKind, _
            New String() {strTableName} _
        )
        If bolHasTables Is Nothing Then
            Return False
        Else
            Return bolHasTables(0)
        End If
    End Function

    Public Function HasTable(ByRef strTableNames As String()) As Boolean()
        Dim enmKind As DatabaseKind = GetSettingDatabaseKind()
        Return HasTable(enmKind, strTableNames)
    End Function

    ''' <summary>
    ''' Fills bolHasTables from the schema lookup and throws any returned error. Each flag lines up
    ''' with the input name at the same position.
    ''' </summary>
    Public Function HasTable(ByRef enmKind As DatabaseKind, ByRef strTableNames As String()) As Boolean()
        Dim exErr As MessageDialogErrorException
        Dim bolHasTables As Boolean() = Nothing

        exErr = getDatabaseTableSchema(enmKind, strTableNames, Nothing, bolHasTables)

        If Not exErr Is Nothing Then
            Throw exErr
        End If
        Return bolHasTables
    End Function

    ''' <summary>
    ''' Checks against the configured kind, not mKind. Only SqlServer can report True, meaning a
    ''' connection object exists whether it is open or not.
    ''' </summary>
    Public Function IsCreated() As Boolean
        Dim enmKind As DatabaseKind = GetSettingDatabaseKind()
        Return IsCreated(enmKind)
    End Function

    Public Function IsCreated(ByRef enmKind As DatabaseKind) As Boolean
        Select Case enmKind
            Case DatabaseKind.SqlServer
                Return mSql.Connetion Is Nothing = False
            Case Else
                Return False
        End Select
    End Function

    Public Function IsOpened() As Boolean
        Return IsOpened(mKind)
    End Function

    ''' <summary>
    ''' Compares against ConnectionState.Closed (0), so any other state flag, such as Connecting or
    ''' Broken, also counts as opened.
    ''' </summary>
    Public Function IsOpened(ByRef enmKind As DatabaseKind) As Boolean
        Select Case enmKind
            Case DatabaseKind.SqlServer
                Return (mSql.Connetion Is Nothing = False) AndAlso (mSql.Connetion.State > ConnectionState.Closed)
            Case Else
                Return False
        End Select
    End Function
    ''' <summary>
    ''' データベースが設定されているか調べる
    ''' </summary>
    ''' <returns>True: 設定されている, False: 設定されていない. </returns>
    ''' <remarks>
    '''   設定されているか確認
    '''   設定されている場合Okボタン
    ''' </remarks>
    Public Function IsSetting() As Boolean
        ' True whenever DbKind is present and non-empty, even if GetSettingDatabaseKind cannot
        ' recognise the value; e.g. "ABC" gives True here but None there.
        Dim strValue As String = System.Configuration.ConfigurationManager.AppSettings(KEY_DB_KIND)
        Return (strValue Is Nothing = False) AndAlso (strValue.Length > 0)
    End Function
	''' <summary>
	''' A table counts as existing when SELECT COUNT(*) runs without throwing. Any exception,
	''' whatever its cause, gives False, and the name is inserted as written.
	''' </summary>
	Public Function IsTable(ByVal strTable As String) As Boolean
		Dim strSql As String = "SELECT COUNT(*) FROM " & strTable
		Dim bolIs As Boolean = False
		Try
			GetDataTable(strSql)
			bolIs = True
		Catch
		End Try
		Return bolIs
    End Function

    ''' <summary>
    ''' Only the name 速報集計時刻当日マスタ is mapped, to a subquery over 汎用マスタ filtered to a single ID and
    ''' aliased a. Every other name returns an empty string, which callers must treat as "no
    ''' mapping".
    ''' </summary>
    Public Function FromViewToSQL(ByVal strTable As String) As String
        Dim strSel As String = ""
        If strTable.Equals("速報集計時刻当日マスタ") Then
            strSel = "(SELECT * FROM 汎用マスタ WHERE ([ID]='TIM20')) As a"
        End If
        Return strSel

    End Function

	Public Sub OpenConnection(Optional ByVal isMdb As Boolean = False)
		OpenConnection(mKind, isMdb)
	End Sub

	''' <summary>
	''' Uses the same error policy as CloseConnection: MessageDialogErrorException is rethrown and
	''' anything else is swallowed. Non-SqlServer kinds do nothing.
	''' </summary>
	Public Sub OpenConnection(ByRef enmKind As DatabaseKind, Optional ByVal isMdb As Boolean = False)
		Dim ex As MessageDialogErrorException = Nothing
		Try
			Select Case enmKind
				Case DatabaseKind.SqlServer
					mSql.OpenConnection(False)
			End Select
		Catch exErr As MessageDialogErrorException
			ex = exErr
		Catch exErr As Exception
		End Try
		If Not ex Is Nothing Then
			Throw ex
		End If
	End Sub

	''' <summary>
	''' Builds a Jet connection string and writes it into the exe's connectionStrings section,
	''' replacing any entry under the same key.
	''' </summary>
	Public Sub SaveConnectionStringMdb(ByRef intIndex As Integer, ByRef strDataSourcePath As String, ByRef strDbPassword As String)
		Dim bldConnecionString As System.Data.OleDb.OleDbConnectionStringBuilder = createMdbConnectionStringBuilder(strDataSourcePath, strDbPassword)

		Dim conf As Configuration = Nothing
		Try
			conf = ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None)
		Catch ex As System.Exception
			' If the exe config cannot be opened, nothing is saved and the error goes to the caller.
			Throw
		End Try
		' DB_SUB selects "ConnectMdbSub", DB_MDB_SUBSERVER overrides that to
		' "ConnectSubserverMdb", and any other index writes "ConnectMdb". GetConnectionStringMdb
		' does not read the subserver key.
		Dim keyName As String = KEY_CONNECT_JET
		If intIndex = DB_SUB Then
			keyName = keyName & KEY_CONNECT_ADD_SUB '2次
		End If
        If intIndex = DB_MDB_SUBSERVER Then
            keyName = KEY_CONNECT_SUBSERVER_JET
        End If
        ' Removing before adding lets a repeated save replace the entry rather than collide with
        ' it.
        conf.ConnectionStrings.ConnectionStrings.Remove(keyName)
        Dim settings As New System.Configuration.ConnectionStringSettings()
        settings.Name = keyName
        settings.ProviderName = "System.Data.OleDbClient"
        settings.ConnectionString = bldConnecionString.ConnectionString
        conf.ConnectionStrings.ConnectionStrings.Add(settings)
        ' Save writes only modified sections, and RefreshSection drops the cached copy so the next
        ' ConnectionStrings read in this run sees the new value.
        conf.Save(System.Configuration.ConfigurationSaveMode.Modified)
        ConfigurationManager.RefreshSection("connectionStrings")

    End Sub
	''' <summary>
	''' 接続文字列の設定をする
	''' </summary>
	''' <param name="strServer"></param>
	''' <param name="strDataBase"></param>
	''' <param name="bolLoginWindows">*正しい資格情報を使用する</param>
	''' <param name="strUser"></param>
	''' <param name="strPassword"></param>
    ''' <param name="intMainSub">0でメイン</param>
	''' <remarks></remarks>
	Public Sub SaveConnectionStringSql(ByRef strServer As String, ByRef strDataBase As String, ByRef bolLoginWindows As Boolean, ByRef strUser As String, ByRef strPassword As String, Optional intMainSub As Integer = DB_MAIN)
        ' DB_SUB writes "ConnectSqlSub"; anything else, including the default DB_MAIN, writes
        ' "ConnectSql". No port is appended here, unlike CreatConnectionSpecifiedSettings, so
        ' strServer is stored as given.
        Dim keyName As String = KEY_CONNECT_SQL
        If intMainSub = DB_SUB Then
            keyName = keyName & KEY_CONNECT_ADD_SUB '2次
        End If
        Dim bldConnecionString As Data.SqlClient.SqlConnectionStringBuilder = _
			createSqlConnectionStringBuilder(strServer, strDataBase, bolLoginWindows, strUser, strPassword)
        Dim conf As Configuration = Nothing
        Try
            conf = ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None)
        Catch ex As Exception
            Throw
        End Try
        conf.ConnectionStrings.ConnectionStrings.Remove(keyName)
        Dim settings As New System.Configuration.ConnectionStringSettings()
        settings.Name = keyName
        settings.ProviderName = "System.Data.SqlClient"
        settings.ConnectionString = bldConnecionString.ConnectionString
        conf.ConnectionStrings.ConnectionStrings.Add(settings)
        conf.Save(System.Configuration.ConfigurationSaveMode.Modified)
        ConfigurationManager.RefreshSection("connectionStrings")
    End Sub
    ''' <summary>
    ''' A kind with no text form (None) returns before the config file is opened, leaving the stored
    ''' value unchanged.
    ''' </summary>
    Public Sub SaveSettingDatabaseKind(ByRef enmKind As DatabaseKind)
        Dim strValue As String = Nothing
        Select Case enmKind
            Case DatabaseKind.SqlServer
                strValue = VALUE_KIND_SQL
            Case DatabaseKind.MdbJet
                strValue = VALUE_KIND_JET
            Case DatabaseKind.MdbJetDouble
                strValue = VALUE_KIND_JET_DOUBLE
        End Select
        If strValue Is Nothing Then
            Return
        End If
        Dim conf As Configuration = Nothing
        Try
            conf = ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None)
        Catch ex As Exception
            Throw
        End Try
        conf.AppSettings.Settings.Remove(KEY_DB_KIND)
        conf.AppSettings.Settings.Add(KEY_DB_KIND, strValue)
        conf.Save(System.Configuration.ConfigurationSaveMode.Modified)
        ConfigurationManager.RefreshSection("appSettings")
    End Sub
    ''' <summary>
    ''' 2次HDDを使うかを保存
    ''' </summary>
    ''' <param name="pUse"></param>
    ''' <remarks></remarks>
    Public Sub SaveSettingUseSubServer(pUse As Boolean)
        ' Stores "USE" for True and an empty string for False; GetSettingUseSubServer treats
        ' anything but USE, in any case, as False.
        SaveAppSettings(KEY_USE_SUBSERVER, IIf(pUse, VALUE_USE_SUBSERVER, "").ToString)
    End Sub

    Public Sub SaveSettingSubConnectingShowing(pShowing As String)
        SaveAppSettings(KEY_SUB_CONNECTING_SHOWING, pShowing)
    End Sub

    Public Sub SaveSettingSwitchingSubPWD(pPWD As String)
        SaveAppSettings(KEY_SWITCHING_SUB_PWD, pPWD)
    End Sub

    Public Sub SaveSettingMainMdbSavePath(pPath As String)
        SaveAppSettings(KEY_MAIN_MDB_SAVE_PATH, pPath)
    End Sub

    ''' <summary>
    ''' Only SqlServer and MdbJet have a text form here; MdbJetDouble and None pass Nothing as the
    ''' value. GetSettingSubServerDbKind likewise recognises only SQL and MDB.
    ''' </summary>
    Public Sub SaveSettingSubServerDbKind(pSubServerDbKind As DatabaseKind)
        Dim strValue As String = Nothing
        Select Case pSubServerDbKind
            Case DatabaseKind.SqlServer
                strValue = VALUE_KIND_SQL
            Case DatabaseKind.MdbJet
                strValue = VALUE_KIND_JET
        End Select
        SaveAppSettings(KEY_SUBSERVER_DB_KIND, strValue)
    End Sub

    ''' <summary>
    ''' A missing key reads as empty and gives False; "use" in any letter case gives True.
    ''' </summary>
    Public Function GetSettingUseSubServer() As Boolean
        Dim strValue As String = System.Configuration.ConfigurationManager.AppSettings(KEY_USE_SUBSERVER)
        Return IIf(IsNothing(strValue), "", strValue).ToString.ToUpper() = VALUE_USE_SUBSERVER
    End Function

    Public Function GetSettingSubConnectingShowing() As String
        Dim strValue As String = System.Configuration.ConfigurationManager.AppSettings(KEY_SUB_CONNECTING_SHOWING)
        Return IIf(IsNothing(strValue), "", strValue).ToString
    End Function

    ''' <summary>
    ''' 2次キャッシュ接続切替のパスワードを取得
    ''' </summary>
    ''' <returns>切替のパスワード</returns>
    ''' <remarks></remarks>
    Public Function GetSettingSwitchingSubPWD() As String
        Dim strValue As String = System.Configuration.ConfigurationManager.AppSettings(KEY_SWITCHING_SUB_PWD)
        Return IIf(IsNothing(strValue), "", strValue).ToString
    End Function

    ''' <summary>
    ''' サーバー名を取得
    ''' </summary>
    ''' <returns>サーバー名</returns>
    ''' <remarks></remarks>
    Public Function GetSettingServerName() As String
        ' Takes the host part of the main SQL Server data source by trimming leading backslashes
        ' and keeping the text before the next backslash. E.g. "\\srv\INST" and "srv\INST" both
        ' give "srv", while "srv,1433" has no backslash and stays as it is. With no ConnectSql
        ' entry the data source and the result are empty.
        Dim intBackslashPos As Integer
        Dim retStr As String = ""
        Dim s As String = GetConnectionStringSql(DB_MAIN).DataSource
        s = s.TrimStart("\"c)
        intBackslashPos = s.IndexOf("\")
        If intBackslashPos < 0 Then
            retStr = s
        Else
            retStr = s.Substring(0, intBackslashPos)
        End If
        Return retStr
    End Function

    ''' <summary>
    ''' グラフ用MDBの接続先を取得
    ''' </summary>
    ''' <returns>グラフ用MDBの接続先</returns>
    ''' <remarks></remarks>
    Public Function GetSettingMainMdbSavePath() As String
        Dim strValue As String = System.Configuration.ConfigurationManager.AppSettings(KEY_MAIN_MDB_SAVE_PATH)
        Return IIf(IsNothing(strValue), "", strValue).ToString
    End Function

    ''' <summary>
    ''' 2次HDDのDB種類を取得
    ''' </summary>
    ''' <returns>DB種類</returns>
    ''' <remarks></remarks>
    Public Function GetSettingSubServerDbKind() As DatabaseKind
        ' A missing, empty or unrecognised value gives None; MDB_DOUBLE is not accepted for the
        ' sub-server.
        Dim retDbKind As DatabaseKind
        Dim strValue As String = System.Configuration.ConfigurationManager.AppSettings(KEY_SUBSERVER_DB_KIND)
        retDbKind = DatabaseKind.None
        If strValue Is Nothing = False Then
            Select Case strValue.ToUpper()
                Case VALUE_KIND_SQL
                    retDbKind = DatabaseKind.SqlServer
                Case VALUE_KIND_JET
                    retDbKind = DatabaseKind.MdbJet
            End Select
        End If
        Return retDbKind
    End Function

    ''' <summary>
    ''' Sends one ICMP echo with a 3000 ms timeout, and the result depends only on the reply status.
    ''' An exception from Send is handed back through pEx and gives False; on success pEx is left as
    ''' the caller passed it.
    ''' </summary>
    Public Function Ping(pHost As String, ByRef pEx As Exception) As Boolean
        Dim bolSuccess As Boolean = False
        Dim PingX As System.Net.NetworkInformation.Ping
        PingX = New System.Net.NetworkInformation.Ping
        Dim Reply As System.Net.NetworkInformation.PingReply = Nothing

        Try
            Reply = PingX.Send(pHost, 3000)
            If Reply.Status = System.Net.NetworkInformation.IPStatus.Success Then
                bolSuccess = True
            End If
        Catch ex As Exception
            pEx = ex
        End Try

        If IsNothing(Reply) = False Then
            If Reply.Status = System.Net.NetworkInformation.IPStatus.Success Then
                bolSuccess = True
            End If
        End If
        ' Exceptions are caught above, so the Ping object is disposed on every path.
        PingX.Dispose()
        Return bolSuccess
    End Function

    ''' <summary>
    ''' Shared writer for the appSettings-based Save* methods. It removes then adds the key, saves
    ''' modified sections and refreshes appSettings so ConfigurationManager.AppSettings returns the
    ''' new value at once.
    ''' </summary>
    Public Sub SaveAppSettings(ByVal pKey As String, ByVal pValue As String)
        Dim conf As Configuration = Nothing
        Try
            conf = ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None)
        Catch ex As Exception
            Throw
        End Try
        conf.AppSettings.Settings.Remove(pKey)
        conf.AppSettings.Settings.Add(pKey, pValue)
        conf.Save(System.Configuration.ConfigurationSaveMode.Modified)
        ConfigurationManager.RefreshSection("appSettings")
    End Sub

    ''' <summary>
    ''' Returns True even when the key is absent, in which case pValue is Nothing. Only an exception
    ''' from the lookup gives False, with pValue set to an empty string.
    ''' </summary>
    Public Function GetAppSettings(ByVal pKey As String, ByRef pValue As String) As Boolean
        Try
            pValue = System.Configuration.ConfigurationManager.AppSettings(pKey)
        Catch ex As Exception
            pValue = ""
            Return False
        End Try
        Return True

    End Function

    ''' <summary>
    ''' Builds, without saving, the SQL Server connection string used both for direct connects and
    ''' for persisting. PersistSecurityInfo False keeps the password out of the connection string
    ''' that an open connection exposes, and pooling lets connections with the same string share a
    ''' pool.
    ''' </summary>
    Private Function createSqlConnectionStringBuilder( _
            ByRef strServer As String, ByRef strDataBase As String, ByRef bolLoginWindows As Boolean, ByRef strUser As String, ByRef strPassword As String) As Data.SqlClient.SqlConnectionStringBuilder
		Dim bldConnecionString As New Data.SqlClient.SqlConnectionStringBuilder
		bldConnecionString.DataSource = strServer
		bldConnecionString.InitialCatalog = strDataBase
		bldConnecionString.IntegratedSecurity = bolLoginWindows
		bldConnecionString.UserID = strUser
		bldConnecionString.Password = strPassword
		bldConnecionString.PersistSecurityInfo = False
		bldConnecionString.Pooling = True
		Return bldConnecionString
    End Function

    ''' <summary>
    ''' Adds the database password entry only when one is given, so an empty password leaves no
    ''' password key in the string. The provider is fixed to Jet 4.0 OLE DB.
    ''' </summary>
    Private Function createMdbConnectionStringBuilder( _
            ByRef strDataSourcePath As String, ByRef strDbPassword As String) _
            As System.Data.OleDb.OleDbConnectionStringBuilder
        Dim bldConnecionString As New System.Data.OleDb.OleDbConnectionStringBuilder
        bldConnecionString.DataSource = strDataSourcePath
        If String.IsNullOrEmpty(strDbPassword) = False Then
            bldConnecionString.Add("Jet OLEDB:Database Password", strDbPassword)
        End If

        bldConnecionString.Provider = "Microsoft.Jet.OLEDB.4.0"
        bldConnecionString.PersistSecurityInfo = False

        Return bldConnecionString
    End Function

	''' <summary>
	''' Returns its error instead of throwing so that each public caller decides. Both output arrays
	''' are reallocated to the length of strTableNames, so that array must not be Nothing. Entries
	''' start as empty strings and False, which is what callers see for any name that is not found.
	''' </summary>
	Private Function getDatabaseTableSchema( _
			ByRef enmKind As DatabaseKind, _
			ByRef strTableNames As String(), _
			ByRef strSchemaNames As String(), _
			ByRef bolHasTables As Boolean()) As MessageDialogErrorException

        IsCreated(enmKind)
        Dim connSchema As System.Data.Common.DbConnection = Nothing
        Select Case enmKind
            Case DatabaseKind.SqlServer
                connSchema = mSql.Connetion
        End Select

        ReDim strSchemaNames(strTableNames.Length - 1)
        ReDim bolHasTables(strTableNames.Length - 1)
        For index As Integer = 0 To strTableNames.Length - 1
            strSchemaNames(index) = String.Empty
            bolHasTables(index) = False
        Next

        Dim ex As MessageDialogErrorException = Nothing
        Dim opened As Boolean = False
        ' Opens the connection only if it is not already open and records that in opened, so a
        ' connection the caller had open stays open afterwards.
        If connSchema.State <> ConnectionState.Open Then
            Try
                OpenConnection(enmKind)
                opened = True
            Catch exErr As MessageDialogErrorException
                ex = exErr
            End Try
        End If

        If ex Is Nothing Then
            Dim dtbSchema As DataTable = Nothing
            Try
                ' GetSchema("Tables") returns one row per table with TABLE_NAME and TABLE_SCHEMA
                ' columns; it is fetched once and then filtered for each name.
                dtbSchema = connSchema.GetSchema("Tables")
                For index As Integer = 0 To strTableNames.Length - 1
                    ' Single quotes are doubled for DataTable filter syntax, e.g. O'Neil becomes
                    ' [TABLE_NAME]='O''Neil'. When one name exists in several schemas, the first
                    ' matching row supplies the schema.
                    Dim strFilter As String = _
                        "[TABLE_NAME]='" & strTableNames(index).Replace("'", "''") & "'"
                    Dim rows As DataRow() = dtbSchema.Select(strFilter)
                    bolHasTables(index) = (rows.Length > 0)
                    If bolHasTables(index) Then
                        Dim objSchema As Object = rows(0)("TABLE_SCHEMA")
                        ' A DBNull schema leaves the entry as an empty string while the table
                        ' still counts as found.
                        If Not IsDBNull(objSchema) Then
                            strSchemaNames(index) = CStr(objSchema)
                        End If
                    End If
                Next
            Catch exErr As Exception
                ' Any failure is wrapped in ExceptionDbSelect with the kind tag and the original
                ' message on a new line.
                Dim strErr As String = _
                    "データベースの情報を取得中にエラーが発生しました。"
                Select Case enmKind
                    Case DatabaseKind.SqlServer
                        strErr = strErr & "(SqlServer)"
                End Select
                strErr = strErr & vbNewLine & exErr.Message
                ex = New ExceptionDbSelect(strErr, exErr)
            Finally
                If dtbSchema Is Nothing = False Then
                    dtbSchema.Dispose()
                End If
                dtbSchema = Nothing
            End Try
        End If

        ' Closes only what this method opened. A close error is kept only when no earlier error
        ' exists, so the first failure is the one reported.
        If opened Then
            Try
                CloseConnection(enmKind, False)
            Catch exErr As MessageDialogErrorException
                If ex Is Nothing Then
                    ex = exErr
                End If
            End Try
        End If

		Return ex
	End Function

End Class
