' Reads a command file named on the command line, line by line, and turns its tagged lines into
' one or more e-mail messages, each sent through a client object that getObjMail chooses for that
' message. Before parsing, TerminalWork checks the file's first line: when it contains "LOCALE",
' the file is rewritten with attachment contents inlined, copied to the clipboard, and the process
' ends without sending. Otherwise Form1_Load gathers recipients, subject, body and attachments
' until an @EOM_ line, then sends them. A failed send is logged by ScriviLogDegliErrori to a
' per-day file in the temp folder, and the per-message state is reset. The load handler ends the
' process when it finishes.
#Region "Import"

Imports System.Threading
Imports System.IO
Imports System.Text
Imports Sendmail.FunzioniComuni

#End Region

Partial Public Class Form1

#Region "Dichiarazioni"

    Private mail As Sendmail.APostino
    ''' <summary>
    ''' Set to True when the command line ends with "-d".
    ''' </summary>
    Private flagDebug As Boolean = False
    ''' <summary>
    ''' Path of the command file, taken from the command line; getObjMail also hands it to the
    ''' Express sender.
    ''' </summary>
    Private nomeFile As String = String.Empty
    Private FileSendmailIni As String = String.Empty
    ''' <summary>
    ''' Passed to CambiaDominioEmail for every recipient address, and read through Leggi for the
    ''' [smtp] keys and sendLogTo.
    ''' </summary>
    Private FileEmailIni As String = String.Empty
    ''' <summary>
    ''' Folder for filtered attachments and the error log; file names are appended to it directly,
    ''' with no separator added.
    ''' </summary>
    Private tempPath As String = String.Empty
    Private commonFunc As New FunzioniComuni.FunzioniComuni()

#End Region

#Region "Metodi Privati"
    'Inizializza il path dei file ini
    Public Sub New()
        ' Only builds the two ini paths from the application folder; whether the files exist is
        ' checked later, by the @PSW_ and @TIPO tags.
        MyBase.New()

        'Chiamata richiesta da Progettazione Windows Form.
        InitializeComponent()

        'Recupera il path dei file temporanei
        tempPath = commonFunc.GetTempPath()
        'Se sendmail.ini esiste nella cartella dell'applicazione allora viene inizializzato 
        FileSendmailIni = My.Application.Info.DirectoryPath & "\sendmail.ini"
        'Se email.ini esiste nella cartella dell'applicazione allora viene inizializzato 
        FileEmailIni = My.Application.Info.DirectoryPath & "\email.ini"

    End Sub


    Private Sub Form1_Load(ByVal sender As Object, _
                           ByVal e As System.EventArgs) _
                           Handles MyBase.Load

        'StreamWriter dell'allegato da filtrare
        Dim FlStreamOut As StreamWriter = Nothing
        'Stato della variabile di errore dopo l'invio delle mail
        Dim errori As Boolean = False
        'Legge i parametri passati all'avvio dell'applicazione
        Dim comm As String = Command()
        ' When True, a send failure is reported by mailing the log file rather than by showing a
        ' dialog.
        Dim modalitaStudio As Boolean = False


        ' With a suffix, the file name is the first space-separated token: "C:\cmd.txt -s" gives
        ' "C:\cmd.txt". With no suffix, the whole argument string is the file name.
        If comm.EndsWith("-s") Then
            nomeFile = comm.Split(" ")(0)
            modalitaStudio = True
        ElseIf comm.EndsWith("-d") Then
            nomeFile = comm.Split(" ")(0)
            flagDebug = True
        Else
            nomeFile = Command()
        End If

        ' Decides whether @CORP lines are used as literal body text (False) or replaced by a
        ' sendmail.ini template (True); only @PSW_ and @TIPO set it.
        Dim varSendmailIniPres As Boolean = False

        ' Passed to FindMailClient and then to getObjMail, whose Thunderbird branch cuts the
        ' executable path out of it.
        Dim regKey As String = ""
        ' True once a template has been applied to the current message, so later @CORP lines are
        ' skipped until @EOM_ resets it.
        Dim inizioTesto As Boolean = False
        ' Chooses which sendmail.ini section is used: "invio_password" by default,
        ' "invio_allegati" after @TIPO=ARCHIVIADOC.
        Dim flagInvioPassword As String = "invio_password"
        Dim passwordSmtp As String = ""
        Dim statoEmail As Boolean = False
        ' Ends the process itself for LOCALE files; otherwise it returns and the file is read
        ' again below.
        TerminalWork(nomeFile)

        'Variabili delle mail

        Dim MailTo As String = ""
        Dim Mailcc As String = ""
        Dim Mailoggetto As String = ""
        Dim MailTesto As String = ""
        'Mostra la mail prima dell'invio
        Dim mostraMail As Boolean = False

        ' True between @FILT and @FINF; while it is set, untagged lines are written into the
        ' filter attachment.
        Dim AllegaAggiungi As Boolean = False

        ' Login, password and customer name fill the <<LOGIN>>, <<PASSWORD>> and <<NOME>>
        ' placeholders, but only for values seen before the @CORP line that applies the template.
        Dim LoginEsterno As String = ""
        Dim PasswordEsterno As String = ""
        Dim NomeCliente As String = ""
        ' SMTP settings come from @SMTP, @SMTX, @USRX, @PSWX or @FROM, or from template lines, and
        ' are not cleared between messages.
        Dim smtp As String = ""
        Dim from As String = ""
        Dim cc_smtp As String = ""
        Dim send As String = ""
        Dim utenteSmtp As String = ""

        ' Set only by @SMTX; it gates @USRX, @PSWX and @FROM, so those tags must come after @SMTX.
        Dim invioSMTP As Boolean = False
        Dim allegati As New List(Of String)

        'Lista di stringhe che conterrà i parametri per Invio SMTP
        Dim MailParam As New List(Of String)
        'Tipo Client di posta
        Dim MailClientTipo As FunzioniComuni.FunzioniComuni.MailClientType = FunzioniComuni.FunzioniComuni.MailClientType.None

        'Formato: anno, mese e giorno senza separatori
        Dim prefissoFile As String = Now.Year.ToString() & Now.Month.ToString() & Now.Day.ToString()

        ' The file is read whole and closed before parsing starts.
        Dim fileStreamIn = New StreamReader(nomeFile)

        Dim contenutoFile As String = fileStreamIn.ReadToEnd()

        fileStreamIn.Close()

        ' Splitting on CR alone leaves the LF of each CRLF at the start of the next piece, and the
        ' Trim below removes it. A file with LF-only line endings gives a single piece.
        Dim comandi() As String = contenutoFile.Split(ControlChars.Cr)

        For Each comando As String In comandi

            comando = comando.Trim()

            'eseguo l'analisi solo se il comando non è vuoto
            If Not String.IsNullOrEmpty(comando.Trim()) Then

                ' The tag is the first five characters, upper-cased, so tags are
                ' case-insensitive. A shorter line is padded, so it matches no tag. Most tags
                ' read their value from index 6, skipping one separator character:
                ' "@OGGE=Hello" gives "Hello".
                Dim tagComando As String = comando.PadRight(5).Substring(0, 5).ToUpper()

                Select Case tagComando
                    ' Only checks whether sendmail.ini exists; a later @CORP then uses the
                    ' template if it does.
                    Case "@PSW_"
                        varSendmailIniPres = File.Exists(FileSendmailIni)
                    Case "@LOGI"
                        LoginEsterno = comando.Substring(6)
                    Case "@PASS"
                        PasswordEsterno = comando.Substring(6)
                    ' Accepted but does nothing.
                    Case "@BOM_"
                        Exit Select
                    Case "@A___"
                        ' "@A___=a@x; b@y" gives two addresses; each non-blank one is passed
                        ' through CambiaDominioEmail and appended with "; ". Repeated @A___ lines
                        ' accumulate, and MailTo keeps its trailing "; ".
                        Dim elencoMailTo() As String = comando.Substring(6).Trim().Split(";")

                        For Each indirizzo As String In elencoMailTo
                            If indirizzo.Trim() <> "" Then
                                'Sostituisce il Dominio alla mail
                                MailTo += commonFunc.CambiaDominioEmail(indirizzo, FileEmailIni) + "; "
                            End If
                        Next

                    Case "@CC__"
                        ' Same accumulation as @A___; the trailing separator of Mailcc is trimmed
                        ' at @EOM_.
                        Dim elencoMailCC() As String = comando.Substring(6).Trim().Split(";")

                        For Each indirizzo As String In elencoMailCC
                            If indirizzo.Trim() <> "" Then
                                'Sostituisce il Dominio alla mail
                                Mailcc += commonFunc.CambiaDominioEmail(indirizzo, FileEmailIni) + "; "
                            End If
                        Next

                    Case "@OGGE"
                        Mailoggetto = comando.Substring(6).Trim()
                    Case "@CORP"

                        ' Once a template has been loaded, every later @CORP line of this
                        ' message is ignored. @EOM_ resets inizioTesto.
                        If Not inizioTesto Then

                            ' Without a template, each @CORP line adds its trimmed text plus CRLF
                            ' to the body.
                            If Not varSendmailIniPres Then
                                'Il corpo del messaggio è passato sulla riga di comando prima del tipo email
                                MailTesto += comando.Substring(6).Trim() + vbCrLf
                            Else
                                'Il tipo di email è passato sulla riga di comando
                                Dim streamSendmailIni As New StreamReader(FileSendmailIni)

                                Dim righeSendIni As New List(Of String)

                                While Not streamSendmailIni.EndOfStream
                                    righeSendIni.Add(streamSendmailIni.ReadLine())
                                End While

                                streamSendmailIni.Close()

                                Dim inizio As Integer = -1
                                Dim fine As Integer = -1

                                Dim invioAllegati As Boolean = False

                                ' If neither section header is present, in all-lowercase or
                                ' all-uppercase form, the section is forced back to the default
                                ' "invio_password".
                                If righeSendIni.IndexOf("[invio password]") < 0 And righeSendIni.IndexOf("[INVIO PASSWORD]") < 0 Then
                                    If righeSendIni.IndexOf("[invio archiviadoc]") < 0 And righeSendIni.IndexOf("[INVIO ARCHIVIADOC]") < 0 Then
                                        'Lavoro con il file invio_allegati
                                        invioAllegati = True
                                        flagInvioPassword = "invio_password"
                                    End If
                                End If

                                Select Case flagInvioPassword
                                    Case "invio_password"

                                        'Controllo sia maiuscolo che minusolo
                                        inizio = righeSendIni.IndexOf("[invio password]")
                                        If inizio = -1 Then
                                            inizio = righeSendIni.IndexOf("[INVIO PASSWORD]")
                                        End If

                                        fine = righeSendIni.IndexOf("[/invio password]")
                                        If fine = -1 Then
                                            fine = righeSendIni.IndexOf("[/INVIO PASSWORD]")
                                        End If


                                        If (inizio <> -1) And (fine <> -1) Then

                                            inizio += 1
                                            fine -= 1

                                            'Scrive il testo della [invio password]. L'ultima riga è un a capo
                                            For indexRiga As Integer = inizio To fine
                                                Dim contenutoRiga As String = righeSendIni(indexRiga)
                                                ' Placeholders take the @LOGI, @PASS and @NOME
                                                ' values read so far in the command file.
                                                If contenutoRiga.Contains("<<LOGIN>>") Then
                                                    contenutoRiga = contenutoRiga.Replace("<<LOGIN>>", LoginEsterno)
                                                End If
                                                If contenutoRiga.Contains("<<PASSWORD>>") Then
                                                    contenutoRiga = contenutoRiga.Replace("<<PASSWORD>>", PasswordEsterno)
                                                End If
                                                If contenutoRiga.Contains("<<NOME>>") Then
                                                    contenutoRiga = contenutoRiga.Replace("<<NOME>>", NomeCliente)
                                                End If
                                                ' A template line containing @SMTP, @FROM, @CC2_ or
                                                ' @SEND sets that setting from index 6 onward, so
                                                ' the tag is expected at the start of the line. The
                                                ' line is still appended to the body below.
                                                If contenutoRiga.Contains("@SMTP") Then
                                                    smtp = contenutoRiga.Substring(6).Trim()
                                                End If
                                                If contenutoRiga.Contains("@FROM") Then
                                                    from = contenutoRiga.Substring(6).Trim()
                                                End If
                                                If contenutoRiga.Contains("@CC2_") Then
                                                    cc_smtp = contenutoRiga.Substring(6).Trim()
                                                End If
                                                If contenutoRiga.Contains("@SEND") Then
                                                    send = contenutoRiga.Substring(6).Trim()
                                                End If
                                                ' Blank template lines are dropped until the body
                                                ' holds some non-blank text; after that, blank lines
                                                ' are kept so the template's spacing survives.
                                                If MailTesto.Trim() <> "" Then
                                                    MailTesto += contenutoRiga + vbCrLf
                                                Else
                                                    If contenutoRiga.Trim() <> "" Then
                                                        MailTesto += contenutoRiga + vbCrLf
                                                    End If
                                                End If

                                            Next

                                        End If

                                    Case "invio_allegati"

                                        'Controllo sia maiuscolo che minusolo
                                        inizio = righeSendIni.IndexOf("[invio archiviadoc]")
                                        If inizio = -1 Then
                                            inizio = righeSendIni.IndexOf("[INVIO ARCHIVIADOC]")
                                        End If


                                        fine = righeSendIni.IndexOf("[/invio archiviadoc]")
                                        If fine = -1 Then
                                            fine = righeSendIni.IndexOf("[/INVIO ARCHIVIADOC]")
                                        End If


                                        If (inizio <> -1) And (fine <> -1) Then

                                            inizio += 1
                                            fine -= 1

                                            'Scrive il testo della [invio archiviadoc]. L'ultima riga è un a capo
                                            For indexRiga As Integer = inizio To fine
                                                ' Same section walk as the password template, but
                                                ' with no placeholder substitution.
                                                Dim contenutoRiga As String = righeSendIni(indexRiga)
                                                If contenutoRiga.Contains("@SMTP") Then
                                                    smtp = contenutoRiga.Substring(6).Trim()
                                                End If
                                                If contenutoRiga.Contains("@FROM") Then
                                                    from = contenutoRiga.Substring(6).Trim()
                                                End If
                                                If contenutoRiga.Contains("@CC2_") Then
                                                    cc_smtp = contenutoRiga.Substring(6).Trim()
                                                End If
                                                If contenutoRiga.Contains("@SEND") Then
                                                    send = contenutoRiga.Substring(6).Trim()
                                                End If
                                                If MailTesto.Trim() <> "" Then
                                                    MailTesto += contenutoRiga + vbCrLf
                                                Else
                                                    If contenutoRiga.Trim() <> "" Then
                                                        MailTesto += contenutoRiga + vbCrLf
                                                    End If
                                                End If
                                            Next

                                        End If

                                End Select

                                ' Stops further @CORP lines of this message from appending the
                                ' template again.
                                inizioTesto = True

                            End If
                        End If

                    Case "@NOME"
                        ' Used for <<NOME>>, so it must come before @CORP to appear in a template.
                        NomeCliente = comando.Substring(6).Trim()
                    Case "@FILE"
                        ' Blank @FILE values add no attachment; others are normalised by checkPath
                        ' first.
                        If Not String.IsNullOrEmpty(comando.Substring(6).Trim()) Then
                            'aggiunta gestione percorsi uguale a quella del progetto comunicazioni
                            allegati.Add(commonFunc.checkPath(comando.Substring(6).Trim()))
                        End If
                    Case "@FILT"
                        ' "@FILT=C:\x\note.txt" creates an attachment in tempPath named by
                        ' TrovaNome and adds it to the list right away. The untagged lines that
                        ' follow become its content until @FINF.
                        Dim nomeFileFiltro As String = tempPath & commonFunc.TrovaNome(comando.Substring(6).Trim(), False)
                        allegati.Add(nomeFileFiltro)
                        AllegaAggiungi = True
                        FlStreamOut = New StreamWriter(nomeFileFiltro)
                    Case "@SHOW"
                        ' Only "SI", in any case, turns preview on; SMTP sends turn it off again
                        ' at @EOM_.
                        If comando.Substring(6).Trim().ToUpper = "SI" Then
                            mostraMail = True
                        End If
                    ' Reads the smtp, from and cc keys of the [smtp] section. invioSMTP stays
                    ' False, so later @USRX and @PSWX clear the credentials and @FROM is ignored.
                    Case "@SMTP"
                        'Legge l'smtp da file
                        send = "si"
                        smtp = commonFunc.Leggi(FileEmailIni, "smtp", "smtp")
                        from = commonFunc.Leggi(FileEmailIni, "smtp", "from")
                        cc_smtp = commonFunc.Leggi(FileEmailIni, "smtp", "cc")
                    Case "@FINF"
                        'Chiude lo StreamWriter dell'allegato
                        If Not FlStreamOut Is Nothing Then
                            ' Closing here flushes the filter file so it is complete before @EOM_
                            ' attaches it.
                            FlStreamOut.Close()
                        End If

                        AllegaAggiungi = False
                    Case "@SMTX"
                        'smtp sulla riga di comando
                        send = "si"
                        ' Enables @USRX, @PSWX and @FROM for the rest of the file.
                        invioSMTP = True
                        smtp = comando.Substring(6).Trim()
                    Case "@USRX"
                        ' A user given before @SMTX is replaced by an empty string.
                        If invioSMTP Then
                            utenteSmtp = comando.Substring(6).Trim()
                        Else
                            utenteSmtp = ""
                        End If
                    Case "@PSWX"
                        If invioSMTP Then
                            passwordSmtp = comando.Substring(6).Trim()
                        Else
                            passwordSmtp = ""
                        End If
                    Case "@FROM"
                        If invioSMTP Then
                            from = comando.Substring(6).Trim()
                        End If
                    Case "@EOM_"

                        ' "a@x; b@y; " is trimmed to "a@x; b@y;", then loses the final ";" to give
                        ' "a@x; b@y".
                        If Mailcc.Trim().EndsWith(";") Then Mailcc = Mailcc.Trim().Substring(0, Mailcc.Trim().Length - 1)

                        ' send becomes "si" through @SMTP, @SMTX, or a template @SEND line whose
                        ' value is exactly "si".
                        If send = "si" Then 'Invio SMTP

                            'Imposta il tipo di client di posta
                            MailClientTipo = FunzioniComuni.FunzioniComuni.MailClientType.SMTP

                            If Not String.IsNullOrEmpty(cc_smtp) Then

                                ' The configured CC goes first: cc_smtp "boss@x;" and Mailcc "a@y"
                                ' give "boss@x; a@y".
                                If cc_smtp.Trim().EndsWith(";") Then cc_smtp = cc_smtp.Substring(0, cc_smtp.Length - 1)

                                Mailcc = cc_smtp + "; " + Mailcc
                            End If
                            ' The order from, server, user, password must match param(0) to
                            ' param(3) in getObjMail's SMTP branch.
                            MailParam.Clear()
                            MailParam.Add(from)
                            MailParam.Add(smtp)
                            MailParam.Add(utenteSmtp)
                            MailParam.Add(passwordSmtp)
                            'see sendmail SMTP non deve gestire parole chiave
                            mostraMail = False
                        Else
                            'Passaggio d'ufficio
                            MailClientTipo = commonFunc.FindMailClient(regKey)
                        End If
                        'Crea il mail client
                        mail = getObjMail(MailClientTipo, mostraMail, MailParam, regKey)
                        ' Each message gets the current attachment list.
                        mail.mailTo = MailTo
                        mail.CC = Mailcc
                        mail.oggetto = Mailoggetto
                        mail.Testo = MailTesto
                        mail.fileAllegati = allegati

                        'Creo le informazioni sull'invio mail da passare al Log
                        Dim infoInvio() As String
                        ' Ten fixed slots: slot 0 is blank, and slots 1 to 4 and 7 are filled only
                        ' for SMTP. Unfilled slots stay Nothing, and ScriviLogDegliErrori skips
                        ' them. The password is masked.
                        ReDim infoInvio(9)
                        infoInvio(0) = ""
                        If MailClientTipo = FunzioniComuni.FunzioniComuni.MailClientType.SMTP Then
                            infoInvio(1) = "From: " & from
                            infoInvio(2) = "Server Smtp: " & smtp
                            infoInvio(3) = "User: " & utenteSmtp
                            infoInvio(4) = "Password: ********"
                        End If

                        infoInvio(5) = "A: " & MailTo
                        infoInvio(6) = "CC: " & Mailcc

                        If MailClientTipo = FunzioniComuni.FunzioniComuni.MailClientType.SMTP Then
                            'Mail cc dell'smtp 
                            infoInvio(7) = "CC_smtp: " & cc_smtp
                        End If

                        infoInvio(8) = "Oggetto: " & Mailoggetto
                        infoInvio(9) = "Corpo: " & MailTesto

                        'Aggiungo a infoInvio() gli eventuali allegati
                        If allegati.Count > 0 Then
                            ' Attachments go after the fixed slots: two attachments land at
                            ' indices 10 and 11, making the array 12 long.
                            ReDim Preserve infoInvio(infoInvio.Length - 1 + allegati.Count)
                            'Accorpo le informazioni con i percorsi degli allegati
                            For indexAllegati As Integer = 0 To allegati.Count - 1
                                infoInvio(10 + indexAllegati) = allegati(indexAllegati)
                            Next
                        End If


                        'Invio della mail
                        Dim errMsg As String = ""
                        'propone la mail a outlook e cancella i dati senza toccare niente.
                        If mail.InviaMail(errMsg) = False Then
                            'logga gli errori
                            ScriviLogDegliErrori(infoInvio, errMsg)
                            'La mail non è stata inviata 
                            errori = True
                        End If

                        'Ripulisce i dati della mail
                        MailTo = ""
                        ' Only recipients, subject, body, template and attachments are reset
                        ' per message. send, smtp, from, cc_smtp, utenteSmtp and passwordSmtp
                        ' carry over to the next @EOM_.
                        Mailcc = ""
                        Mailoggetto = ""
                        MailTesto = ""
                        inizioTesto = False

                        allegati.Clear()

                    Case "@TIPO"

                        ' Any other @TIPO value leaves the current section choice as it is, and
                        ' the choice carries over to later messages.
                        If comando.Substring(6).Trim().ToUpper() = "ARCHIVIADOC" Then

                            flagInvioPassword = "invio_allegati"
                        End If

                        ' @TIPO, like @PSW_, turns on template use when sendmail.ini exists.
                        varSendmailIniPres = File.Exists(FileSendmailIni)

                    Case Else
                        ' Lines reach this branch already trimmed, so leading spaces are lost, and
                        ' a line whose first five characters match a tag is handled as that tag
                        ' rather than as content.
                        If AllegaAggiungi = True Then

                            FlStreamOut.WriteLine(comando)
                        End If

                        If statoEmail = True Then

                            'Creo il corpo del messaggio
                            MailTesto += comando
                        End If
                End Select
            End If
        Next

        ' Runs once, after every message has been handled.
        If errori Then
            If modalitaStudio Then
                ' Reuses the client type and SMTP parameters of the last message, sends to the
                ' sendLogTo address from email.ini, and attaches today's log file.
                mail = getObjMail(MailClientTipo, mostraMail, MailParam, regKey)
                mail.mailTo = commonFunc.Leggi(FileEmailIni, "smtp", "sendLogTo")
                mail.CC = Mailcc
                mail.oggetto = "Errore nell'invio mail da sendmail"
                mail.Testo = "Errore nell'invio mail da sendmail.exe. Verificare il file di log in allegato."
                allegati.Clear()
                allegati.Add(tempPath & prefissoFile & "_ErroriSendmail.log")
                mail.fileAllegati = allegati
                mail.InviaMail("")

            Else
                ' Points the user to the day's log file in the temp folder.
                Dim Errore As New Dialog
                Errore.Errore = "Invio non riuscito." & vbCrLf & "Consultare il file " & _
                                  tempPath & prefissoFile & _
                                  "_ErroriSendmail.log per vedere i dettagli dell'errore"
                Errore.ShowDialog(Me)
            End If
        End If

        End
    End Sub

    ''' <summary>
    ''' Scrive nel log degli errori del programma sendmail.exe.
    ''' Gli errori si riferiscono a eventuali mail non inviate
    ''' </summary>
    ''' <param name="comandi">Elenco dei comandi passati a sendmail.exe</param>
    ''' <param name="errore">Messaggio di errore arrivato da OutlookSend o altra classe</param>
    ''' <remarks></remarks>
    Private Sub ScriviLogDegliErrori(ByVal comandi As String(), ByVal errore As String)

        'Prefisso che mette in relazione la data per identificare il file di log
        Dim prefissoFile As String = Now.Year.ToString() & Now.Month.ToString() & Now.Day.ToString()

        'Path completo del file di log
        Dim pathFileLog As String = tempPath & prefissoFile & "_ErroriSendmail.log"

        'Apre lo StreamWriter sul file
        Dim swerr As New StreamWriter(pathFileLog, True)

        ' The log is opened in append mode, so every failure of the same day goes into one file,
        ' each entry starting with a timestamp.
        swerr.WriteLine(Now())

        swerr.WriteLine("Errore: " & errore)

        swerr.WriteLine("Comandi passati al programma:")

        ' Null or empty slots, such as the SMTP-only slots for other clients, are left out.
        For Each comando As String In comandi
            'Scrive solo le righe non nulle
            If Not String.IsNullOrEmpty(comando) Then
                swerr.WriteLine(comando)
            End If
        Next

        ' Closing separator between entries.
        swerr.WriteLine("*********************************")
        swerr.WriteLine()
        swerr.Flush()
        swerr.Close()

    End Sub

    ''' <summary>
    ''' Imposta l'oggetto Mail in base al client di posta trovato o impostato come predefinito
    ''' </summary>
    ''' <param name="tipo"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function getObjMail(ByVal tipo As FunzioniComuni.FunzioniComuni.MailClientType,
                                ByVal msgMostra As Boolean,
                                ByVal param As List(Of String),
                                Optional ByVal regKey As String = "") As Sendmail.APostino

        ' Sets the field mail as well as returning it. In the MsOutlook and None
        ' cases the process ends instead.
        Select Case tipo

            ' esito is read after construction as the success flag; if it is False, the process
            ' ends.
            Case FunzioniComuni.FunzioniComuni.MailClientType.MsOutlook

                Dim esito As Boolean

                mail = New Sendmail.OutlookSend(msgMostra, esito)

                'Gestione errori: Outlook non disponibile
                If Not esito Then
                    MessageBox.Show("Outlook non trovato o non disponibile!")
                    End
                End If


            Case FunzioniComuni.FunzioniComuni.MailClientType.Thunderbird

                'Path del client thunderbird
                Dim pathThunderbird As String = ""
                ' For a key such as "\"C:\Apps\thunderbird.exe\" -osint", the cut ends right after
                ' "thunderbird.exe" (matched in any case), dropping the arguments; the quotes are
                ' removed before construction.
                Dim posizione As Integer = regKey.ToUpper().LastIndexOf("THUNDERBIRD.EXE")
                posizione += "THUNDERBIRD.EXE".Length
                'Rimuove path ad thunderbird.exe
                'e recupera il path giusto del client
                pathThunderbird = regKey.Substring(0, posizione)
                Dim errore As String = String.Empty

                mail = New Sendmail.ThunderbirdSend(pathThunderbird.Replace("""", ""), errore)

                ' The error and the key are shown, but the object is still returned and used for
                ' sending.
                If errore <> "" Then
                    MessageBox.Show(errore & vbCrLf & regKey)

                End If

            Case FunzioniComuni.FunzioniComuni.MailClientType.Express, FunzioniComuni.FunzioniComuni.MailClientType.WindowsMail, FunzioniComuni.FunzioniComuni.MailClientType.WindowsLiveMail

                Dim esito As Boolean

                ' esito is not checked in this branch; the command file path is handed to the
                ' sender.
                mail = New Sendmail.Express(msgMostra, esito)
                mail.nomeFile = nomeFile
            Case FunzioniComuni.FunzioniComuni.MailClientType.SMTP

                ' Arguments in the order Form1_Load put them into MailParam.
                mail = New Sendmail.InvioSMTP(param(0), param(1), param(2), param(3))

            ' With no client found, the supported clients are listed and the process ends.
            Case FunzioniComuni.FunzioniComuni.MailClientType.None
                MessageBox.Show("Non è stato individuato il client di posta predefinito." & vbCrLf & vbCrLf & _
                                "Client di posta supportati:" & vbCrLf & "Microsoft Outlook" & vbCrLf & _
                                "Thundebird" & vbCrLf & "Outlook Express" & vbCrLf & "Windows Live Mail")
                End

        End Select

        ' Also left in the mail field, which Form1_Load then fills.
        Return mail
    End Function

#End Region

#Region "Terminal work"

    ''' <summary>
    ''' Acts only when the file's first line contains "LOCALE" (case-sensitive); otherwise it
    ''' returns with no effect and Form1_Load parses the file.
    ''' </summary>
    Private Sub TerminalWork(ByVal nomeFile As String)

        Dim fileStreamIn = New StreamReader(nomeFile)
        Dim sb As New StringBuilder()
        Dim st As String = fileStreamIn.ReadLine()
        If st.Contains("LOCALE") Then
            ' The output starts with the first line, a fixed marker line, and the running version
            ' as Major.Minor.Revision.
            sb.AppendLine(st.Trim())
            sb.AppendLine("@AVES=SENDMA")
            sb.AppendLine("@VERSIONE=" & My.Application.Info.Version.Major.ToString() & "." & _
                          My.Application.Info.Version.Minor.ToString() & "." & _
                          My.Application.Info.Version.Revision.ToString())
            Do While Not fileStreamIn.EndOfStream
                ' Blank lines are dropped and the rest are trimmed.
                st = fileStreamIn.ReadLine().Trim()
                If st <> "" Then
                    ' Each @FILE line becomes an @FILT line, the referenced file's lines, and
                    ' @FINF: the same block shape Form1_Load parses into a filtered attachment.
                    If st.PadRight(5).Substring(0, 5) = "@FILE" Then
                        ' The path is taken from index 6 without trimming.
                        Dim fileNotePoste As New StreamReader(st.Substring(6))
                        sb.AppendLine("@FILT=" & st.Substring(6))
                        While Not fileNotePoste.EndOfStream
                            sb.AppendLine(fileNotePoste.ReadLine())
                        End While
                        fileNotePoste.Dispose()
                        sb.AppendLine("@FINF")
                    Else
                        sb.AppendLine(st)
                    End If
                End If
            Loop
        Else
            fileStreamIn.Dispose()
            Exit Sub
        End If
        fileStreamIn.Dispose()

        'NECESSARIO PER CLIPBOARD!!! 
        System.Windows.Forms.Application.DoEvents()

        ' At most ten tries. Each one pauses 400 ms inside SetClipboard, so this can wait about
        ' four seconds before showing the message.
        Dim flag As Boolean = False
        Dim i As Integer = 0
        While Not flag
            i += 1
            flag = SetClipboard(sb.ToString())
            If i = 10 Then
                System.Windows.Forms.MessageBox.Show("Non è stato possibile accedere alla clipboard.")
                Exit While
            End If
        End While
        ' Lets pending messages run before the process ends.
        System.Windows.Forms.Application.DoEvents()

        End
    End Sub

    ''' <summary>
    ''' In caso che la clipboard sia occupata, il risultato della Set è diverso da 0.
    ''' Ritenta la Set
    ''' </summary>
    ''' <param name="text"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function SetClipboard(ByVal text As String) As Boolean

        ' Any exception during clear or set counts as a failure, so TerminalWork tries again; the
        ' pause gives another holder of the clipboard time to release it.
        Try
            Clipboard.Clear()
            Thread.Sleep(400)
            Clipboard.SetText(text)
        Catch ex As Exception

            Return False
        End Try
        Return True

    End Function

#End Region
End Class
