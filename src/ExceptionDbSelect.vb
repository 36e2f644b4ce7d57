''' <summary>
''' Gives a distinct exception type deriving from MessageDialogErrorException, so a Catch clause can
''' single it out, and each of its six constructors passes its message plus any inner exception, SQL
''' text and database index straight to the base constructor with the matching signature, adding no
''' state or logic of its own.
''' </summary>
Public Class ExceptionDbSelect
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
