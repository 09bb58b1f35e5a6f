''' <summary>
''' Hands the message to the default mail client through Simple MAPI (Outlook Express, Windows
''' Mail, Windows Live Mail).
''' </summary>
Public Class Express
    Inherits APostino

    Private Const MAPI_TO As Integer = 1
    Private Const MAPI_CC As Integer = 2
    Private Const MAPI_DIALOG As Integer = 8

    ''' <summary>
    ''' A Class rather than a Structure, so passing it ByVal to the Declare marshals a pointer to
    ''' the laid-out fields, as Simple MAPI expects. Field order must stay as it is because the
    ''' layout is Sequential. recips and files point to blocks built by Copia.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Ansi)> _
    Private Class MapiMessage
        Public reserved As Integer
        Public subject As String
        Public noteText As String
        Public messageType As String
        Public dateReceived As String
        Public conversationID As String
        Public flags As Integer
        Public originator As IntPtr
        Public recipCount As Integer
        Public recips As IntPtr
        Public fileCount As Integer
        Public files As IntPtr
    End Class

    ''' <summary>
    ''' Kept as a Structure so Copia can lay the entries end to end. StructureToPtr allocates the
    ''' ANSI copies of name and address, and Libera releases them.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Ansi)> _
    Private Structure MapiRecipDesc
        Public reserved As Integer
        Public recipClass As Integer
        Public name As String
        Public address As String
        Public eIDSize As Integer
        Public entryID As IntPtr
    End Structure

    ''' <summary>
    ''' fileName and fileType are left empty, so only pathName tells the client which file to
    ''' attach.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Ansi)> _
    Private Structure MapiFileDesc
        Public reserved As Integer
        Public flags As Integer
        Public position As Integer
        Public pathName As String
        Public fileName As String
        Public fileType As IntPtr
    End Structure

    ''' <summary>
    ''' Both the session and the window handle are passed as IntPtr.Zero, so no session is opened
    ''' beforehand and no parent window is given.
    ''' </summary>
    Private Declare Ansi Function MAPISendMail Lib "mapi32.dll" (ByVal session As IntPtr, _
                                                 ByVal hwnd As IntPtr, _
                                                 ByVal message As MapiMessage, _
                                                 ByVal flags As Integer, _
                                                 ByVal reserved As Integer) As Integer

    Private mostra As Boolean

    ''' <summary>
    ''' esito is always True: creating Express checks nothing, so any failure appears only as the
    ''' result of InviaMail.
    ''' </summary>
    Public Sub New(ByVal msgMostra As Boolean, ByRef esito As Boolean)
        mostra = msgMostra
        esito = True
    End Sub

    ''' <summary>
    ''' Every address in mailTo becomes a MAPI_TO entry, and after those every address in CC becomes
    ''' a MAPI_CC entry. That is the order the theory test reads back.
    ''' </summary>
    Public Overrides Function InviaMail(ByRef errMsg As String) As Boolean

        Dim destinatari As New List(Of MapiRecipDesc)
        For Each indirizzo As String In Indirizzi(mailTo)
            destinatari.Add(Destinatario(indirizzo, MAPI_TO))
        Next
        For Each indirizzo As String In Indirizzi(CC)
            destinatari.Add(Destinatario(indirizzo, MAPI_CC))
        Next
        Dim allegati As New List(Of MapiFileDesc)
        For Each allegato As String In fileAllegati
            Dim descrizione As New MapiFileDesc
            ' In Simple MAPI, -1 asks the client not to place the attachment at a position inside
            ' the note text.
            descrizione.position = -1
            descrizione.pathName = allegato
            allegati.Add(descrizione)
        Next

        Dim messaggio As New MapiMessage
        messaggio.subject = oggetto
        messaggio.noteText = Testo
        messaggio.recipCount = destinatari.Count
        ' Copia allocates a block even for an empty list, so recips and files are never zero and
        ' the Finally can free them unconditionally.
        messaggio.recips = Copia(destinatari)
        messaggio.fileCount = allegati.Count
        messaggio.files = Copia(allegati)

        Try
            ' Zero is the Simple MAPI success code. Any other value is returned as text in errMsg.
            Dim codice As Integer = MAPISendMail(IntPtr.Zero, IntPtr.Zero, messaggio, If(mostra, MAPI_DIALOG, 0), 0)
            If codice <> 0 Then
                errMsg = "MAPISendMail ha restituito l'errore " & codice
                Return False
            End If
            Return True
        Catch ex As Exception
            errMsg = ex.Message
            Return False
        Finally
            ' The Finally also runs after each Return. The counts passed must be the ones Copia
            ' copied, or strings are leaked or freed twice.
            Libera(Of MapiRecipDesc)(messaggio.recips, destinatari.Count)
            Libera(Of MapiFileDesc)(messaggio.files, allegati.Count)
        End Try

    End Function

    Private Function Destinatario(ByVal indirizzo As String, ByVal classe As Integer) As MapiRecipDesc
        Dim descrizione As New MapiRecipDesc
        descrizione.recipClass = classe
        descrizione.name = indirizzo
        descrizione.address = "SMTP:" & indirizzo
        Return descrizione
    End Function

    ''' <summary>
    ''' Copies the structures into one block of unmanaged memory, as MAPI reads its arrays.
    ''' </summary>
    Private Function Copia(Of T)(ByVal elementi As List(Of T)) As IntPtr
        ' Element i goes at blocco + i × dimensione. Math.Max allocates room for one element when
        ' the list is empty, so the returned pointer is a real block.
        Dim dimensione As Integer = Marshal.SizeOf(GetType(T))
        Dim blocco As IntPtr = Marshal.AllocHGlobal(dimensione * Math.Max(elementi.Count, 1))
        For i As Integer = 0 To elementi.Count - 1
            ' fDeleteOld is False because the fresh block holds nothing to free.
            Marshal.StructureToPtr(elementi(i), blocco + i * dimensione, False)
        Next
        Return blocco
    End Function

    ''' <summary>
    ''' Must get the same T and count that Copia used. DestroyStructure frees the marshaled strings
    ''' of each element before the whole block is released.
    ''' </summary>
    Private Sub Libera(Of T)(ByVal blocco As IntPtr, ByVal quanti As Integer)
        Dim dimensione As Integer = Marshal.SizeOf(GetType(T))
        For i As Integer = 0 To quanti - 1
            Marshal.DestroyStructure(blocco + i * dimensione, GetType(T))
        Next
        Marshal.FreeHGlobal(blocco)
    End Sub

End Class
