' Declares what a database backend implements: opening and closing connections, building commands,
' adapters and data tables, starting transactions at an isolation level, and creating or
' destroying the connection from a connection-string builder.
Imports System.Data
Imports System.Data.Common

Public Interface IDatabaseOperate

    Sub OpenConnection(Optional ByVal isMdb As Boolean = False)

    Sub CloseConnection(Optional ByVal isMdb As Boolean = False)

    Function ConcatDatabaseName(ByRef strTableName As String) As String


    Function GetDataCommand(ByRef strSql As String) As DbCommand
    Function GetDataAdapter(ByVal cmdCommand As DbCommand) As DbDataAdapter
    Function GetDataTable(ByVal cmdCommand As DbCommand) As DataTable


    Function GetDataTransaction(ByVal enmLevel As IsolationLevel) As DbTransaction


    Sub CreatConnection(ByVal bldBuilder As DbConnectionStringBuilder)
    Sub DestroyConnection()


    Sub Dispose()

End Interface
