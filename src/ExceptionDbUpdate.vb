''' <summary>
''' Mirrors ExceptionDbSelect constructor for constructor, forwarding message, inner exception, SQL
''' text and database index unchanged to MessageDialogErrorException. Being a separate type, a Catch
''' on ExceptionDbUpdate leaves ExceptionDbSelect uncaught, while a Catch on
''' MessageDialogErrorException receives both.
''' </summary>
Public Class ExceptionDbUpdate
    Inherits MessageDialogErrorException

    Public Sub New(ByRef strMessage As String)
        MyBase.New(strMessage)
    End Sub

    Public Sub New(ByRef strMessage As String, ByVal expError As Exception)
        MyBase.New(strMessage, expError)
    End Sub

    Public Sub New(ByRef strMessage As String, ByVal expError As Exception, ByRef strSQL As String)
        MyBase.New(strMessage, expError, strSQL)
    End Sub

    Public Sub New(ByRef strMessage As String, ByRef intDatabaseIndex As Integer)
        MyBase.New(strMessage, intDatabaseIndex)
    End Sub

    Public Sub New(ByRef strMessage As String, ByVal expError As Exception, ByRef intDatabaseIndex As Integer)
        MyBase.New(strMessage, expError, intDatabaseIndex)
    End Sub

    Public Sub New(ByRef strMessage As String, ByVal expError As Exception, ByRef strSQL As String, ByRef intDatabaseIndex As Integer)
        MyBase.New(strMessage, expError, strSQL, intDatabaseIndex)
    End Sub

End Class
