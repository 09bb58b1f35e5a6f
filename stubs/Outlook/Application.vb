' Stand-in for Outlook's automation object, which cannot be had here. CreateObject("Outlook.Application")
' finds this class by its ProgId when Outlook.dll lies beside Sendmail.exe. It holds only the members
' that OutlookSend calls, and prints to standard output what it was asked.

<ProgId("Outlook.Application")> _
Public Class Application

    Public Function CreateItem(ByVal tipo As Integer) As MailItem
        Return New MailItem()
    End Function

End Class

Public Class MailItem

    Public [To] As String
    Public CC As String
    Public Subject As String
    Public Body As String
    Public Attachments As New List(Of String)

    Public Sub Send()
        Stampa("Send")
    End Sub

    Public Sub Display()
        Stampa("Display")
    End Sub

    Private Sub Stampa(ByVal azione As String)
        Console.WriteLine("Outlook " & azione)
        Console.WriteLine("To: " & [To])
        Console.WriteLine("CC: " & CC)
        Console.WriteLine("Subject: " & Subject)
        Console.WriteLine("Body: " & Body)
        For Each allegato As String In Attachments
            Console.WriteLine("Attachment: " & allegato)
        Next
    End Sub

End Class
