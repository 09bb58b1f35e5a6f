''' <summary>
''' Sends the message through the SMTP server named in the command file or in email.ini.
''' </summary>
Public Class InvioSMTP
    Inherits APostino

    ''' <summary>
    ''' These are set once in the constructor and read on each call, so one instance can send
    ''' several messages after the caller resets the inherited fields.
    ''' </summary>
    Private from As String
    Private server As String
    Private user As String
    Private password As String

    Public Sub New(ByVal from As String, ByVal server As String, ByVal user As String, ByVal password As String)
        Me.from = from
        Me.server = server
        Me.user = user
        Me.password = password
    End Sub

    Public Overrides Function InviaMail(ByRef errMsg As String) As Boolean

        Try
            ' Using disposes the message, which also releases the files opened by each Attachment.
            Using messaggio As New MailMessage()
                ' An empty or malformed sender makes MailAddress throw. The Catch turns this into
                ' errMsg, which the test with "@FROM=" relies on.
                messaggio.From = New MailAddress(from)
                For Each indirizzo As String In Indirizzi(mailTo)
                    messaggio.To.Add(indirizzo)
                Next
                For Each indirizzo As String In Indirizzi(CC)
                    messaggio.CC.Add(indirizzo)
                Next
                messaggio.Subject = oggetto
                messaggio.Body = Testo
                For Each allegato As String In fileAllegati
                    messaggio.Attachments.Add(New Attachment(allegato))
                Next

                ' The port is fixed at 25. Credentials are attached only when user is not empty;
                ' otherwise no authentication is sent.
                Dim client As New SmtpClient(server, 25)
                If user <> "" Then client.Credentials = New Net.NetworkCredential(user, password)
                client.Send(messaggio)
            End Using
            Return True
        Catch ex As Exception
            errMsg = ex.Message
            Return False
        End Try

    End Function

End Class
