''' <summary>
''' Hands the message to Outlook through its automation object, late bound.
''' </summary>
Public Class OutlookSend
    Inherits APostino

    Private outlook As Object
    Private mostra As Boolean

    ''' <summary>
    ''' esito is False when Outlook cannot be created.
    ''' </summary>
    Public Sub New(ByVal msgMostra As Boolean, ByRef esito As Boolean)
        mostra = msgMostra
        Try
            outlook = CreateObject("Outlook.Application")
            esito = True
        Catch ex As Exception
            esito = False
        End Try
    End Sub

    ''' <summary>
    ''' With msgMostra the message is displayed for the user to send, otherwise it is sent.
    ''' </summary>
    Public Overrides Function InviaMail(ByRef errMsg As String) As Boolean

        Try
            Dim messaggio As Object = outlook.CreateItem(0)
            messaggio.To = mailTo
            messaggio.CC = CC
            messaggio.Subject = oggetto
            messaggio.Body = Testo
            For Each allegato As String In fileAllegati
                messaggio.Attachments.Add(allegato)
            Next
            If mostra Then
                messaggio.Display()
            Else
                messaggio.Send()
            End If
            Return True
        Catch ex As Exception
            errMsg = ex.Message
            Return False
        End Try

    End Function

End Class
