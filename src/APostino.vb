''' <summary>
''' Base of every way of sending a message. Form1 fills the fields of the message, then
''' calls InviaMail.
''' </summary>
Public MustInherit Class APostino

    Public mailTo As String = ""
    Public CC As String = ""
    Public oggetto As String = ""
    Public Testo As String = ""
    Public nomeFile As String = ""
    Public fileAllegati As New List(Of String)

    ''' <summary>
    ''' Returns False, with the reason in errMsg, when the message is not sent.
    ''' </summary>
    Public MustOverride Function InviaMail(ByRef errMsg As String) As Boolean

    ''' <summary>
    ''' The addresses of a list separated by ";", trimmed, without the empty entries.
    ''' </summary>
    Protected Function Indirizzi(ByVal elenco As String) As List(Of String)

        Dim risultato As New List(Of String)
        For Each indirizzo As String In elenco.Split(";"c)
            If indirizzo.Trim() <> "" Then risultato.Add(indirizzo.Trim())
        Next
        Return risultato

    End Function

End Class
