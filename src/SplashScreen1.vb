''' <summary>
''' Splash form whose red status label can be updated safely from any thread.
''' </summary>
Public NotInheritable Class SplashScreen1

#Region "Form Event Handlers"

    Private Sub SplashScreen1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Skipped when the form is disposed or has no handle, because Invoke needs one; otherwise the
    ''' update runs synchronously on the UI thread.
    ''' </summary>
    Friend Sub SetMessage(ByVal msg As String)
        If Not Me.IsDisposed AndAlso Me.IsHandleCreated Then
            If Me.InvokeRequired Then
                Me.Invoke(New EventHandler(AddressOf SetMessagePrivate), msg, Nothing)
            Else
                SetMessagePrivate(msg, Nothing)
            End If
        End If
    End Sub

    ''' <summary>
    ''' The message arrives through sender so the method fits the EventHandler signature.
    ''' </summary>
    Private Sub SetMessagePrivate(ByVal sender As Object, ByVal e As System.EventArgs)
        lblStatus.ForeColor = Color.Red
        lblStatus.Text = CType(sender, String)
    End Sub

#End Region

End Class
