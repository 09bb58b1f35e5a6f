''' <summary>
''' Tells the user that a message was not sent and where the error log is.
''' </summary>
Public Class Dialog

    Public Property Errore() As String
        Get
            Return lblErrore.Text
        End Get
        Set(ByVal value As String)
            lblErrore.Text = value
        End Set
    End Property

End Class
