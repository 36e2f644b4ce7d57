Imports System.Globalization
Imports SynchroServer

''' <summary>AppGlobal.DB, the program's one Database, with this AppDomain's config (src/App.config).</summary>
<Collection("program")>
Public Class DatabaseTests
    Implements IDisposable

    ''' <summary>
    ''' Every test instance takes the same program-wide Database, so each test starts from the
    ''' connection and kind that the previous Dispose left behind, which is why Dispose resets them.
    ''' </summary>
    Private ReadOnly db As Database = AppGlobal.DB
    ''' <summary>
    ''' The 678 milliseconds show which literal forms keep fractions of a second: the SQL Server
    ''' datetime literal keeps them, while the Jet literal and the time literal drop them.
    ''' </summary>
    Private ReadOnly moment As New Date(2000, 1, 2, 3, 4, 5, 678)

    Public Sub New()
        ' xUnit builds a new instance for each test, so this puts three station rows (codes 1 to
        ' 3) and one SENCOM row in place before every test.
        Seed(3)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Dispose sets Kind back to None and drops the connection. The restore puts back the
        ' config that the settings tests save into, so the next test reads the seeded settings
        ' again.
        db.Dispose()
        RestoreAppDomainConfig()
    End Sub

    <Fact>
    Public Sub Connection_FromConfig_OpensClosesAndDestroys()
        ' Without arguments the kind and connection string come from the config. The connection is
        ' only created, so IsOpened stays False until OpenConnection.
        db.CreatConnection()
        Assert.Equal(DatabaseKind.SqlServer, db.Kind)
        Assert.True(db.IsCreated())
        Assert.False(db.IsOpened())
        db.OpenConnection()
        Assert.True(db.IsOpened())
        Assert.Equal(ConnectionState.Open, db.GetConnection().State)
        db.CloseConnection()
        Assert.False(db.IsOpened())
        db.DestroyConnection()
        Assert.False(db.IsCreated())

        Dim server As String = "127.0.0.1"
        db.CreatConnectionSpecifiedSettings(DatabaseKind.SqlServer, server, 1433, "SynchroServer", False, "sa", "standin")
        Assert.Equal("127.0.0.1,1433", server)
        db.OpenConnection()
        Assert.True(db.IsOpened())
        ' Dispose leaves the object reusable: Kind becomes None and no connection exists, so the
        ' next create starts from nothing.
        db.Dispose()
        Assert.Equal(DatabaseKind.None, db.Kind)
        Assert.False(db.IsCreated())

        ' A wrong password only shows at OpenConnection, where the failure comes out as
        ' ExceptionDbSelect rather than the driver's own exception, and the state stays closed.
        db.CreatConnectionSpecifiedSettings(DatabaseKind.SqlServer, server, -1, "SynchroServer", False, "sa", "wrong")
        Assert.Throws(Of ExceptionDbSelect)(Sub() db.OpenConnection())
        Assert.False(db.IsOpened())
    End Sub

    <Fact>
    Public Sub Queries_TableCommandAdapterTransaction()
        db.CreatConnection()
        ' GetDataTable works on a connection that is created but not opened; Seed(3) gave three
        ' rows.
        Assert.Equal(3, db.GetDataTable("SELECT * FROM 投票区情報").Rows.Count)
        ' GetDataCommand returns a collection whose first item is a command whose type follows the
        ' kind, so for SqlServer it can be cast to SqlCommand to add a parameter.
        Dim command As Common.DbCommand = db.GetDataCommand()(0)
        command.CommandText = "SELECT COUNT(*) AS CNT FROM 投票区情報 WHERE 投票区コード > @n"
        CType(command, SqlClient.SqlCommand).Parameters.AddWithValue("@n", 1)
        ' Codes 1, 2 and 3 with @n = 1 leave 2 and 3, so the count is 2, which the table hands
        ' back as a Long.
        Assert.Equal(2L, db.GetDataTable(command).Rows(0)("CNT"))
        Dim filled As New DataTable()
        ' The adapter comes back unfilled; filling it reads the seeded SENCOM row ('00', '02',
        ' '4'), whose c_ad is "4".
        db.GetDataAdapter("SELECT * FROM SENCOM")(0).Fill(filled)
        Assert.Equal("4", filled.Rows(0)("c_ad"))
        ' A transaction needs an open connection, so this opens it first; the transaction is
        ' rolled back at once because nothing is written in it.
        db.OpenConnection()
        Dim transaction As Common.DbTransaction = db.GetDataTransaction(IsolationLevel.ReadCommitted)(0)
        Assert.Equal(IsolationLevel.ReadCommitted, transaction.IsolationLevel)
        transaction.Rollback()
        Assert.True(db.IsTable("投票区情報"))
        Assert.False(db.IsTable("存在しない表"))
    End Sub

    <Fact>
    Public Sub Queries_FailingSqlAndWrongCommandTypeRaiseExceptionDbSelect()
        db.CreatConnection()
        ' Failed SQL surfaces as ExceptionDbSelect, whose message ends with the kind in
        ' parentheses.
        Dim failed As ExceptionDbSelect = Assert.Throws(Of ExceptionDbSelect)(Function() db.GetDataTable("SELECT * FROM 存在しない表"))
        Assert.EndsWith("(SqlServer)", failed.Message)
        ' A command of another provider's type is refused before it runs, with a fixed message
        ' plus the kind; GetDataAdapter applies the same check.
        Dim wrong As ExceptionDbSelect = Assert.Throws(Of ExceptionDbSelect)(Function() db.GetDataTable(New Odbc.OdbcCommand("SELECT 1")))
        Assert.Equal("指定された種別とコマンドの型が一致しません。(SqlServer)", wrong.Message)
        Assert.Throws(Of ExceptionDbSelect)(Function() db.GetDataAdapter(New Odbc.OdbcCommand("SELECT 1")))
    End Sub

    <Fact>
    Public Sub Schema_TablesColumnsAndSchemaName()
        db.CreatConnection()
        Assert.True(db.HasTable("SENCOM"))
        Assert.False(db.HasTable("存在しない表"))
        ' The array overload gives one Boolean per name, in the order given; only the first two
        ' are compared.
        Assert.Equal({True, False}, db.HasTable({"投票情報", "存在しない表"}).Take(2))
        ' GetSchemaName returns a non-empty name for an existing table and an empty string, not an
        ' exception, for an unknown one.
        Assert.NotEqual(String.Empty, db.GetSchemaName("投票情報"))
        Assert.Equal(String.Empty, db.GetSchemaName("存在しない表"))
        Assert.True(db.HasColumn("汎用マスタ", "DataS"))
        Assert.False(db.HasColumn("汎用マスタ", "Nothing"))
        ' An empty table name gives False, yet a non-empty unknown table makes HasColumn throw,
        ' unlike HasTable.
        Assert.False(db.HasColumn("", "DataS"))
        ' The lookups above leave the connection closed afterwards.
        Assert.False(db.IsOpened())
        Assert.Throws(Of ExceptionDbSelect)(Function() db.HasColumn("存在しない表", "DataS"))
    End Sub

    <Fact>
    Public Sub Literals_ForSqlServerWhateverTheCulture()
        db.CreatConnection()
        Dim culture As CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        ' de-DE writes dates with dots, so the expected slashes show that the literals do not
        ' follow the thread culture; the Finally puts the culture back for later tests on this
        ' thread.
        Threading.Thread.CurrentThread.CurrentCulture = New CultureInfo("de-DE")
        Try
            Assert.Equal("'2000/01/02 03:04:05.678'", db.GetSqlDateTimeValue(moment))
            Assert.Equal("'2000/01/02'", db.GetSqlDayValue(moment))
            Assert.Equal("'2000/01/02 03:04:05'", db.GetSqlTimeValue(moment))
            ' With True the time literal carries only the time of day; without it, the literal
            ' carries the date and time without milliseconds.
            Assert.Equal("'03:04:05'", db.GetSqlTimeValue(moment, True))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
        ' Date.MinValue becomes the SQL NULL keyword; passing False to GetSqlDayValue turns that
        ' off and writes the literal.
        Assert.Equal("NULL", db.GetSqlDateTimeValue(Date.MinValue))
        Assert.Equal("NULL", db.GetSqlTimeValue(Date.MinValue))
        Assert.Equal("NULL", db.GetSqlDayValue(Date.MinValue))
        Assert.Equal("'0001/01/01'", db.GetSqlDayValue(Date.MinValue, False))
        ' Style 111 formats as yyyy/mm/dd, so converting GETDATE through it and back drops the
        ' time; the query below checks that the server returns today at midnight.
        Assert.Equal("(CONVERT(datetime,CONVERT(nvarchar,GETDATE(),111),111))", db.GetServerDateSql())
        Assert.Equal(Date.Today, db.GetDataTable("SELECT " & db.GetServerDateSql()).Rows(0)(0))
        Assert.Equal("(GETDATE())", db.GetServerNowSql())
        Assert.Equal("(Upper(氏名))", db.GetUpperSql("氏名"))
        ' For SQL Server the table is prefixed by a bracketed ODBC connect string built from the
        ' configured server, database and login.
        Assert.Equal("[ODBC;DRIVER=SQL Server;SERVER=127.0.0.1;DATABASE=SynchroServer;UID=sa;PWD=standin;].投票情報", db.ConcatDatabaseName("投票情報"))
        ' A known view name maps to a subquery over 汎用マスタ with alias a, and a plain table name
        ' maps to an empty string.
        Assert.Equal("(SELECT * FROM 汎用マスタ WHERE ([ID]='TIM20')) As a", db.FromViewToSQL("速報集計時刻当日マスタ"))
        Assert.Equal(String.Empty, db.FromViewToSQL("投票情報"))
        ' Under SQL Server, asking for DB_SUB yields DB_MAIN.
        Assert.Equal(Database.DB_MAIN, db.GetAliveIndex(Database.DB_SUB))
    End Sub

    <Fact>
    Public Sub Literals_ForJetKindsAndNone()
        ' Jet kinds with blank settings record the kind but create no connection, yet the literal
        ' methods already follow the kind.
        db.CreatConnectionSpecifiedSettings(DatabaseKind.MdbJetDouble, "", -1, "", False, "", "")
        Assert.Equal(DatabaseKind.MdbJetDouble, db.Kind)
        Assert.False(db.IsCreated())
        ' Jet literals are delimited by # and drop the milliseconds of moment.
        Assert.Equal("#2000/01/02 03:04:05#", db.GetSqlDateTimeValue(moment))
        Assert.Equal("#2000/01/02#", db.GetSqlDayValue(moment))
        ' For Jet the server date and time are written as # literals of the current clock, so only
        ' their shape is checked.
        Assert.Matches("^\(#\d{4}/\d{2}/\d{2}#\)$", db.GetServerDateSql())
        Assert.Matches("^\(#\d{4}/\d{2}/\d{2} \d{2}:\d{2}:\d{2}#\)$", db.GetServerNowSql())
        ' StrConv with 1 is the Access upper-case conversion.
        Assert.Equal("(StrConv(氏名,1))", db.GetUpperSql("氏名"))
        Assert.Equal("投票情報", db.ConcatDatabaseName("投票情報"))
        ' In the AliveSub state DB_MAIN maps to DB_SUB; in Normal the index given, 7 here, comes
        ' back unchanged.
        db.OperateState = DatabaseOperateState.AliveSub
        Assert.Equal(Database.DB_SUB, db.GetAliveIndex(Database.DB_MAIN))
        db.OperateState = DatabaseOperateState.Normal
        Assert.Equal(7, db.GetAliveIndex(7))
        ' After Dispose the kind is None. The datetime literal falls back to the quoted SQL Server
        ' form with milliseconds, while the upper-case and now expressions become empty.
        db.Dispose()
        Assert.Equal("'2000/01/02 03:04:05.678'", db.GetSqlDateTimeValue(moment))
        Assert.Equal(String.Empty, db.GetUpperSql("氏名"))
        Assert.Equal(String.Empty, db.GetServerNowSql())
    End Sub

    ''' <summary>A value of the exe config as the file holds it.</summary>
    Private Shared Function Saved(xpath As String) As String
        ' The file is read as XML rather than through ConfigurationManager, which can return
        ' values it read before.
        Dim config As New Xml.XmlDocument()
        config.Load(Configuration.ConfigurationManager.OpenExeConfiguration(Configuration.ConfigurationUserLevel.None).FilePath)
        ' A missing node gives Nothing rather than an exception.
        Return config.SelectSingleNode(xpath)?.Value
    End Function

    <Fact>
    Public Sub Settings_SavedIntoExeConfigAndReadFromIt()
        Assert.Equal(DatabaseKind.SqlServer, db.GetSettingDatabaseKind())
        Assert.True(db.IsSetting())
        Assert.Equal("SynchroServer", db.GetConnectionStringSql().InitialCatalog)
        Assert.Equal("127.0.0.1", db.GetSettingServerName())
        Dim read As String = Nothing
        Assert.True(db.GetAppSettings("ServerName", read))
        Assert.Equal("127.0.0.1", read)
        Assert.False(db.GetSettingUseSubServer())
        Assert.Equal(String.Empty, db.GetSettingSwitchingSubPWD())

        ' MdbJetDouble is written as "MDB_DOUBLE" under DbKind.
        db.SaveSettingDatabaseKind(DatabaseKind.MdbJetDouble)
        Assert.Equal("MDB_DOUBLE", Saved("//appSettings/add[@key='DbKind']/@value"))
        ' The last argument selects the sub connection, which is saved under the name
        ' ConnectSqlSub.
        db.SaveConnectionStringSql("\\host\INSTANCE", "Other", False, "user", "secret", Database.DB_SUB)
        Assert.Contains("Initial Catalog=Other", Saved("//connectionStrings/add[@name='ConnectSqlSub']/@connectionString"))
        db.SaveAppSettings("Extra", "value")
        Assert.Equal("value", Saved("//appSettings/add[@key='Extra']/@value"))
        db.SaveSettingUseSubServer(True)
        Assert.Equal("USE", Saved("//appSettings/add[@key='UseSubServer']/@value"))
        db.SaveSettingSwitchingSubPWD("switch")
        db.SaveSettingSubConnectingShowing("shown")
        db.SaveSettingMainMdbSavePath("/tmp/main.mdb")
        db.SaveSettingSubServerDbKind(DatabaseKind.MdbJet)
        ' Each saved value is read back from the file in the order of the keys; MdbJet is written
        ' as "MDB".
        Assert.Equal({"switch", "shown", "/tmp/main.mdb", "MDB"}, {"SwitchingSubPWD", "SubConnectingShowing", "MainMdbSavePath", "SubServerDbKind"}.Select(Function(k) Saved("//appSettings/add[@key='" & k & "']/@value")))
        ' Saving None leaves DbKind as it was, so the earlier MDB_DOUBLE remains.
        db.SaveSettingDatabaseKind(DatabaseKind.None)
        Assert.Equal("MDB_DOUBLE", Saved("//appSettings/add[@key='DbKind']/@value"))
    End Sub

    ''' <summary>
    ''' Reads the settings in a new AppDomain whose config file holds the given appSettings, since
    ''' Mono's ConfigurationManager keeps what it read first.
    ''' </summary>
    Private Shared Function ReadInDomain(ParamArray settings As String()) As String
        ' Each setting is split at its first "=", so a value may itself contain "="; the sub
        ' connection string is written too.
        Dim file As String = Path.Combine(Work, "domain.config")
        IO.File.WriteAllText(file, "<configuration><appSettings>" & String.Concat(settings.Select(Function(s) "<add key=""" & s.Split("="c)(0) & """ value=""" & s.Substring(s.IndexOf("="c) + 1) & """ />")) &
            "</appSettings><connectionStrings><add name=""ConnectSqlSub"" connectionString=""" & ConnectionString & """ /></connectionStrings></configuration>")
        ' A fresh AppDomain based in the program folder reads this file as its config, so
        ' ConfigurationManager starts without values cached from earlier reads.
        Dim domain As AppDomain = AppDomain.CreateDomain("settings", Nothing, New AppDomainSetup With {.ApplicationBase = Folder, .ConfigurationFile = file})
        Try
            ' ReadSettings runs inside the new domain and hands its result back as one string
            ' through the domain's data slot; the domain is unloaded even if the call throws.
            domain.DoCallBack(AddressOf ReadSettings)
            Return CStr(domain.GetData("read"))
        Finally
            AppDomain.Unload(domain)
        End Try
    End Function

    Private Shared Sub ReadSettings()
        Dim db As Database = AppGlobal.DB
        db.CreatConnection(DatabaseKind.SqlServer, 1)
        ' The five values are the kind, whether a kind is set, sub server use, the sub kind and
        ' whether the SqlServer connection was created, joined with commas.
        AppDomain.CurrentDomain.SetData("read", String.Join(",", db.GetSettingDatabaseKind(), db.IsSetting(), db.GetSettingUseSubServer(), db.GetSettingSubServerDbKind(), db.IsCreated(DatabaseKind.SqlServer)))
    End Sub

    <Fact>
    Public Sub Settings_KindsIgnoreCaseAndUnknownIsNone()
        ' Values are matched ignoring case: "mdb_double", "use" and "mdb" give MdbJetDouble, True
        ' and MdbJet, and no SqlServer connection is created for a Jet kind.
        Assert.Equal("MdbJetDouble,True,True,MdbJet,False", ReadInDomain("DbKind=mdb_double", "UseSubServer=use", "SubServerDbKind=mdb"))
        Assert.Equal("SqlServer,True,False,SqlServer,True", ReadInDomain("DbKind=Sql", "SubServerDbKind=SQL"))
        ' An unknown kind gives None yet IsSetting stays True, and "MDB_DOUBLE", valid for DbKind,
        ' gives None as the sub kind.
        Assert.Equal("None,True,False,None,True", ReadInDomain("DbKind=Oracle", "SubServerDbKind=MDB_DOUBLE"))
        ' An empty DbKind is what makes IsSetting False.
        Assert.Equal("None,False,False,None,True", ReadInDomain("DbKind="))
    End Sub

    <Fact>
    Public Sub Ping_ThisMachine()
        Dim failure As Exception = Nothing
        ' Ping reports its failure through the by-reference argument, which stays Nothing on
        ' success.
        Assert.True(db.Ping("127.0.0.1", failure))
        Assert.Null(failure)
    End Sub

End Class
