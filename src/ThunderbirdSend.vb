''' <summary>
''' Opens Thunderbird's compose window on the message.
''' </summary>
Public Class ThunderbirdSend
    Inherits APostino

    ''' <summary>
    ''' The constructor only sets errore when the file is missing, so the caller must start errore
    ''' empty and test it afterwards.
    ''' </summary>
    Private pathThunderbird As String

    ''' <summary>
    ''' errore says that the program is not found when pathThunderbird does not exist.
    ''' </summary>
    Public Sub New(ByVal pathThunderbird As String, ByRef errore As String)
        Me.pathThunderbird = pathThunderbird
        If Not IO.File.Exists(pathThunderbird) Then
            errore = "Impossibile trovare il programma " & pathThunderbird
        End If
    End Sub

    Public Overrides Function InviaMail(ByRef errMsg As String) As Boolean

        Try
            Dim allegati As New List(Of String)
            For Each allegato As String In fileAllegati
                allegati.Add(New Uri(IO.Path.GetFullPath(allegato)).AbsoluteUri)
            Next
            Dim argomenti As String = "-compose ""to='" & String.Join(",", Indirizzi(mailTo)) & _
                                      "',cc='" & String.Join(",", Indirizzi(CC)) & _
                                      "',subject='" & oggetto & "',body='" & Testo & _
                                      "',attachment='" & String.Join(",", allegati) & "'"""
            ' Returns once the process is launched, so True means the compose window was started,
            ' not that anything was sent.
            Process.Start(pathThunderbird, argomenti)
            Return True
        Catch ex As Exception
            errMsg = ex.Message
            Return False
        End Try

    End Function

End Class
