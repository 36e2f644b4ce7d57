''' <summary>
''' Base of ExceptionDbSelect and ExceptionDbUpdate. Keeps the SQL and the database index that
''' the failure came with; -1 where no index was given.
''' </summary>
Public Class MessageDialogErrorException
    Inherits Exception

    Public ReadOnly Sql As String
    Public ReadOnly DatabaseIndex As Integer = -1

    Public Sub New(ByRef strMessage As String)
        MyBase.New(strMessage)
    End Sub

    Public Sub New(ByRef strMessage As String, ByVal expError As Exception)
        MyBase.New(strMessage, expError)
    End Sub

    Public Sub New(ByRef strMessage As String, ByVal expError As Exception, ByRef strSQL As String)
        MyBase.New(strMessage, expError)
        Sql = strSQL
    End Sub

    Public Sub New(ByRef strMessage As String, ByRef intDatabaseIndex As Integer)
        MyBase.New(strMessage)
        DatabaseIndex = intDatabaseIndex
    End Sub

    Public Sub New(ByRef strMessage As String, ByVal expError As Exception, ByRef intDatabaseIndex As Integer)
        MyBase.New(strMessage, expError)
        DatabaseIndex = intDatabaseIndex
    End Sub

    Public Sub New(ByRef strMessage As String, ByVal expError As Exception, ByRef strSQL As String, ByRef intDatabaseIndex As Integer)
        MyBase.New(strMessage, expError)
        Sql = strSQL
        DatabaseIndex = intDatabaseIndex
    End Sub

End Class
