''' <summary>
''' Database object of ModuleMain. MyCommand is the command that ＤＢ情報取得 binds to its own
''' connection.
''' </summary>
Public MustInherit Class CDB
    Public MyCommand As Common.DbCommand
End Class

Public Class CDB_SqlServer
    Inherits CDB

    Public Sub New()
        MyCommand = New SqlClient.SqlCommand()
    End Sub
End Class
