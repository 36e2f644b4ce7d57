''' <summary>
''' Base of ExceptionDbSelect and ExceptionDbUpdate. The SQL and the database index that a failure
''' came with are kept in Data("SQL") and Data("DatabaseIndex").
''' </summary>
Public Class MessageDialogErrorException
    Inherits Exception

    Public Sub New(ByRef strMessage As String)
        MyBase.New(strMessage)
    End Sub

    Public Sub New(ByRef strMessage As String, ByVal expError As Exception)
        MyBase.New(strMessage, expError)
    End Sub

    Public Sub New(ByRef strMessage As String, ByVal expError As Exception, ByRef strSQL As String)
        MyBase.New(strMessage, expError)
        Data("SQL") = strSQL
    End Sub

    Public Sub New(ByRef strMessage As String, ByRef intDatabaseIndex As Integer)
        MyBase.New(strMessage)
        Data("DatabaseIndex") = intDatabaseIndex
    End Sub

    Public Sub New(ByRef strMessage As String, ByVal expError As Exception, ByRef intDatabaseIndex As Integer)
        MyBase.New(strMessage, expError)
        Data("DatabaseIndex") = intDatabaseIndex
    End Sub

    Public Sub New(ByRef strMessage As String, ByVal expError As Exception, ByRef strSQL As String, ByRef intDatabaseIndex As Integer)
        MyBase.New(strMessage, expError)
        Data("SQL") = strSQL
        Data("DatabaseIndex") = intDatabaseIndex
    End Sub

End Class
