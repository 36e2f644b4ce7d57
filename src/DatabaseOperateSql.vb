' Wraps one SqlConnection and hands it out through IDatabaseOperate, whose private _I members only
' forward to the Friend members of the same name. CreatConnection must run first: it discards any
' earlier connection and stores the new connection with its builder. Until then, every factory
' method (command, adapter, table, transaction) returns Nothing. OpenConnection and
' CloseConnection change the connection state, and DestroyConnection or Dispose releases it.
' Errors from opening, filling a table or starting a transaction are rethrown as project
' exceptions whose message ends in ERROR_FOOTER and which carry mIndex.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Data.SqlClient

'''<summary>
'''    数据库操作类-Sql Server数据库
'''</summary>
'''<remarks></remarks>
Friend Class DatabaseOperateSql
    Implements IDatabaseOperate
    ''' <summary>
    ''' Appended to wrapped exception messages, so a message "Timeout expired" becomes "Timeout
    ''' expired(SqlServer)".
    ''' </summary>
    Friend Const ERROR_FOOTER As String = "(SqlServer)"
    '''<summary>数据库连接类</summary>
    Friend Connetion As SqlConnection = Nothing
    ''' <summary>
    ''' Set only by CreatConnection and read by ConnectionString and ConcatDatabaseName;
    ''' DestroyConnection leaves it in place.
    ''' </summary>
    Private mConnectionString As SqlConnectionStringBuilder = Nothing
    ''' <summary>
    ''' Within this class it is only passed to the ExceptionDbSelect and ExceptionDbUpdate
    ''' constructors.
    ''' </summary>
    Private mIndex As Int32 = 0

    Friend Sub New()
        '设置默认值
        Me.Connetion = Nothing
    End Sub

    '''<summary>连接字符串</summary>
    Friend ReadOnly Property ConnectionString As Data.Common.DbConnectionStringBuilder
        Get
            Return Me.mConnectionString
        End Get
    End Property

    '''<summary>下一个要读的参数位置，用于Read函数</summary>
    Friend Property Index As Int32
        Get
            Return Me.mIndex
        End Get
        Set(value As Int32)
            Me.mIndex = value
        End Set
    End Property

    '''<summary>关闭数据库连接</summary>
    Friend Sub CloseConnection(Optional isMdb As Boolean = False)
        '安全检查
        If Me.Connetion Is Nothing Then Return

        ' Closing an already closed connection is skipped, and any failure raised by Close is
        ' ignored, so callers never see an exception from this method.
        If Me.Connetion.State = ConnectionState.Closed Then Return

        Try
            '关闭连接
            Me.Connetion.Close()

        Catch e As Exception

        End Try
    End Sub
    Private Sub CloseConnection_I(Optional isMdb As Boolean = False) Implements IDatabaseOperate.CloseConnection
        Me.CloseConnection(isMdb)
    End Sub

    '''<summary>替换表名(取带有数据库信息的完整表名)</summary>
    '''<param name="strTableName">表名</param>
    '''<returns>完整表名</returns> 
    Friend Function ConcatDatabaseName(ByRef strTableName As String) As String
        ' The ByRef argument is never assigned, so the caller's variable is left unchanged.
        Dim strReturns As String = strTableName

        '取数据库相关信息
        If Me.mConnectionString IsNot Nothing AndAlso Not String.IsNullOrEmpty(Me.mConnectionString.DataSource) Then
            Dim strServer As String = Me.mConnectionString.DataSource
            Dim strSource As String = Me.mConnectionString.InitialCatalog
            Dim strUserID As String = Me.mConnectionString.UserID
            Dim strPassword As String = Me.mConnectionString.Password
            '连接字符串
            Dim strConnect As String = "ODBC;DRIVER=SQL Server;"

            '服务器名称
            If Not String.IsNullOrEmpty(strServer) Then
                strConnect &= "SERVER=" & strServer & ";"
            End If
            '数据库名
            If Not String.IsNullOrEmpty(strSource) Then
                strConnect &= "DATABASE=" & strSource & ";"
            End If
            ' Integrated security replaces UID/PWD entirely, so a user name or password in the
            ' builder is then not emitted.
            If Me.mConnectionString.IntegratedSecurity Then
                strConnect &= "Trusted_Connection=Yes;"
            Else
                '用户名
                If Not String.IsNullOrEmpty(strUserID) Then
                    strConnect &= "UID=" & strUserID & ";"
                End If
                '密码
                If Not String.IsNullOrEmpty(strPassword) Then
                    strConnect &= "PWD=" & strPassword & ";"
                End If
            End If


            ' Example: DataSource "srv", InitialCatalog "db", integrated security and table "T1"
            ' give "[ODBC;DRIVER=SQL Server;SERVER=srv;DATABASE=db;Trusted_Connection=Yes;].T1".
            strReturns = "[" & strConnect & "]." + strReturns
        End If

        Return strReturns
    End Function
    Private Function ConcatDatabaseName_I(ByRef strTableName As String) As String Implements IDatabaseOperate.ConcatDatabaseName
        Return Me.ConcatDatabaseName(strTableName)
    End Function

    '''<summary>创建数据库连接</summary>
    Friend Sub CreatConnection(bldBuilder As Data.Common.DbConnectionStringBuilder)
        '先清除可能存在的连接
        Me.DestroyConnection()

        '创建新连接
        Connetion = New SqlConnection(bldBuilder.ConnectionString)
        ' bldBuilder must be a SqlConnectionStringBuilder; any other builder type makes this cast
        ' throw after Connetion has already been replaced.
        Me.mConnectionString = CType(bldBuilder, SqlConnectionStringBuilder)
    End Sub
    Private Sub CreatConnection_I(bldBuilder As Data.Common.DbConnectionStringBuilder) Implements IDatabaseOperate.CreatConnection
        Me.CreatConnection(bldBuilder)
    End Sub

    '''<summary>除去数据库连接</summary>
    Friend Sub DestroyConnection()
        If Me.Connetion IsNot Nothing Then
            Try
                ' Close runs only when the state is not Closed, and the Finally block still clears
                ' the pool and disposes the connection if Close throws.
                If Me.Connetion.State <> ConnectionState.Closed Then Me.Connetion.Close()

            Finally
                '清除对象池连接
                SqlClient.SqlConnection.ClearPool(Me.Connetion)
                Me.Connetion.Dispose()
            End Try
            Me.Connetion = Nothing
        End If
    End Sub
    Private Sub DestroyConnection_I() Implements IDatabaseOperate.DestroyConnection
        Me.DestroyConnection()
    End Sub

    Friend Sub Dispose()
        Me.DestroyConnection()
    End Sub
    Private Sub Dispose_I() Implements IDatabaseOperate.Dispose
        Me.Dispose()
    End Sub

    '''<summary>创建数据适配器</summary>
    Friend Function GetDataAdapter(ByRef strSql As String) As Data.Common.DbDataAdapter
        ' The command comes from GetDataCommand, so it is bound to Connetion and carries strSql as
        ' its text.
        Dim cmdCommand As SqlCommand = CType(Me.GetDataCommand(strSql), SqlCommand)
        Dim aptAdapter As SqlDataAdapter = CType(Me.GetDataAdapter(cmdCommand), SqlDataAdapter)
        cmdCommand.Dispose()
        cmdCommand = Nothing
        Return aptAdapter
    End Function

    '''<summary>创建数据适配器</summary>
    Friend Function GetDataAdapter(cmdCommand As Data.Common.DbCommand) As Data.Common.DbDataAdapter
        '安全检查
        If Me.Connetion Is Nothing Then Return Nothing

        Dim aptAdapter As SqlDataAdapter = Nothing

        Try
            '创建数据适配器
            aptAdapter = New SqlDataAdapter(CType(cmdCommand, SqlCommand))
        Catch ex As Exception
            If aptAdapter IsNot Nothing Then
                aptAdapter.Dispose()
                aptAdapter = Nothing
            End If
        End Try

        Return aptAdapter
    End Function
    Private Function GetDataAdapter_I(cmdCommand As Data.Common.DbCommand) As Data.Common.DbDataAdapter Implements IDatabaseOperate.GetDataAdapter
        Return Me.GetDataAdapter(cmdCommand)
    End Function

    '''<summary>创建数据命令</summary>
    Friend Function GetDataCommand(ByRef strSql As String) As Data.Common.DbCommand
        '安全检查
        If Me.Connetion Is Nothing Then Return Nothing

        ' CreateCommand binds the command to this connection; the caller owns it and must dispose
        ' it.
        Dim cmdCommand As SqlCommand = Me.Connetion.CreateCommand()
        cmdCommand.CommandText = strSql
        Return cmdCommand
    End Function
    Private Function GetDataCommand_I(ByRef strSql As String) As Data.Common.DbCommand Implements IDatabaseOperate.GetDataCommand
        Return Me.GetDataCommand(strSql)
    End Function

    '''<summary>创建数据表</summary>
    Friend Function GetDataTable(ByRef strSql As String) As DataTable
        Dim cmdComand As SqlCommand = CType(Me.GetDataCommand(strSql), SqlCommand)
        Dim dcDataCollection As DataTable = Me.GetDataTable(cmdComand)
        cmdComand.Dispose()
        cmdComand = Nothing
        Return dcDataCollection
    End Function

    '''<summary>创建数据表</summary>
    Friend Function GetDataTable(cmdCommand As Data.Common.DbCommand) As DataTable
        '安全检查
        If Me.Connetion Is Nothing Then Return Nothing

        Dim dcDataCollection As DataTable = Nothing
        Dim aptAdapter As SqlDataAdapter = Nothing
        ' The exception is held until after the Finally block, so the adapter is disposed before
        ' the wrapped error reaches the caller.
        Dim eeException As ExceptionDbSelect = Nothing

        Try
            '创建数据适配器
            aptAdapter = New SqlDataAdapter(CType(cmdCommand, SqlCommand))

            '创建数据表
            dcDataCollection = New DataTable()

            '填充数据表
            aptAdapter.Fill(dcDataCollection)

        Catch ex As Exception
            eeException = New ExceptionDbSelect(ex.Message & ERROR_FOOTER, ex, Me.mIndex) '记录异常
            ' A partly filled table is disposed on failure, so the caller receives either a
            ' complete table or an exception, never partial rows.
            If dcDataCollection IsNot Nothing Then
                dcDataCollection.Dispose()
                dcDataCollection = Nothing
            End If

        Finally
            '回收资源
            If aptAdapter IsNot Nothing Then
                aptAdapter.Dispose()
                aptAdapter = Nothing
            End If

        End Try

        If eeException IsNot Nothing Then
            Throw eeException
        End If
        Return dcDataCollection
    End Function
    Private Function GetDataTable_I(cmdCommand As Data.Common.DbCommand) As DataTable Implements IDatabaseOperate.GetDataTable
        Return Me.GetDataTable(cmdCommand)
    End Function

    '''<summary>创建一个事务</summary>
    Friend Function GetDataTransaction(enmLevel As System.Data.IsolationLevel) As Data.Common.DbTransaction
        '安全检查
        If Me.Connetion Is Nothing Then Return Nothing

        Dim scTransaction As SqlTransaction = Nothing
        Dim euException As ExceptionDbUpdate = Nothing

        Try
            '开始一个事务
            scTransaction = Me.Connetion.BeginTransaction(enmLevel)

        Catch ex As Exception
            euException = New ExceptionDbUpdate(ex.Message & ERROR_FOOTER, ex, Me.mIndex) '记录异常
            If scTransaction IsNot Nothing Then
                scTransaction.Dispose()
                scTransaction = Nothing
            End If

        End Try

        If euException IsNot Nothing Then
            Throw euException
        End If
        Return scTransaction
    End Function
    Private Function GetDataTransaction_I(enmLevel As System.Data.IsolationLevel) As Data.Common.DbTransaction Implements IDatabaseOperate.GetDataTransaction
        Return Me.GetDataTransaction(enmLevel)
    End Function

    '''<summary>打开数据库连接</summary>
    Friend Sub OpenConnection(Optional isMdb As Boolean = False)
        '安全检查
        If Me.Connetion Is Nothing Then Return

        ' An open connection is left as it is, so repeated calls do not reopen it.
        If Me.Connetion.State = ConnectionState.Open Then Return

        Try
            ' Open only works from the Closed state, so a connection in any other state, such as
            ' Broken, is closed first.
            If Me.Connetion.State <> ConnectionState.Closed Then Me.Connetion.Close()
            Me.Connetion.Open()
        Catch e As Exception
            ' Any failure from Close or Open is rethrown as ExceptionDbSelect, keeping the
            ' original as the inner exception.
            Throw New ExceptionDbSelect(e.Message & ERROR_FOOTER, e, Me.mIndex) '记录异常
        End Try
    End Sub
    Private Sub OpenConnection_I(Optional isMdb As Boolean = False) Implements IDatabaseOperate.OpenConnection
        Me.OpenConnection(isMdb)
    End Sub

End Class
