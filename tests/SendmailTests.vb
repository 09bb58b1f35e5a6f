<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each job runs Sendmail.exe as a process, as a user starts it: under Mono, with the stand-ins
''' of stubs/bin and Debian's aiosmtpd on 127.0.0.1:25, in a folder of its own that receives the
''' command file, the error log, the filtered attachments and the messages delivered.
''' </summary>
Public Class SendmailTests
    Implements IDisposable

    ''' <summary>
    ''' Sendmail.exe sits in this folder and reads email.ini, sendmail.ini and Outlook.dll from
    ''' here. That is why Dispose deletes them after every test.
    ''' </summary>
    Private ReadOnly cartellaProgramma As String = AppDomain.CurrentDomain.BaseDirectory
    Private ReadOnly programma As String = Path.Combine(cartellaProgramma, "Sendmail.exe")
    Private ReadOnly stubs As String = Path.GetFullPath(Path.Combine(cartellaProgramma, "..", "..", "..", "..", "stubs", "bin"))
    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own random folder and its
    ''' own server mailbox.
    ''' </summary>
    Private ReadOnly cartella As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly allegato As String = Path.Combine(cartella, "allegato.txt")
    ''' <summary>
    ''' Month and day are not zero-padded, so a single-digit month or day adds just one digit. The
    ''' name must match the one the program writes in its working folder.
    ''' </summary>
    Private ReadOnly log As String = Now.Year.ToString() & Now.Month.ToString() & Now.Day.ToString() & "_ErroriSendmail.log"
    ' Two messages for a mail client; the second, after @SHOW=SI, is to be shown instead of sent.
    Private ReadOnly dueMessaggi As String() = {"@A___=primo@example.com;secondo@example.com", "@CC__=copia@example.com",
        "@OGGE=Uno", "@CORP=Testo uno", "@FILE=" & allegato, "@EOM_",
        "@SHOW=SI", "@A___=terzo@example.com", "@OGGE=Due", "@CORP=Testo due", "@EOM_"}
    ''' <summary>
    ''' aiosmtpd with the Mailbox handler stores each received message as a file in the Maildir
    ''' cartella/posta, and Messaggio reads from there.
    ''' </summary>
    Private ReadOnly server As Process

    Public Sub New()
        Directory.CreateDirectory(cartella)
        File.WriteAllText(allegato, "contenuto allegato")
        server = Process.Start("/usr/bin/python3", "-m aiosmtpd -n -l 127.0.0.1:25 -c aiosmtpd.handlers.Mailbox " & Path.Combine(cartella, "posta"))
        ' Polls the port up to 100 times at 100 ms, about ten seconds. If the server never
        ' answers, the test goes on anyway and fails on the missing mail.
        For tentativo As Integer = 1 To 100
            Try
                Using New Net.Sockets.TcpClient("127.0.0.1", 25)
                End Using
                Exit For
            Catch ex As Net.Sockets.SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' The server is stopped first so that it no longer writes into the folder being deleted.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        server.Kill()
        server.WaitForExit()
        Directory.Delete(cartella, True)
        ' File.Delete does not throw for a missing file, so tests that created none of these files
        ' need no check.
        For Each nome As String In {"email.ini", "sendmail.ini", "Outlook.dll"}
            File.Delete(Path.Combine(cartellaProgramma, nome))
        Next
    End Sub

    ''' <summary>
    ''' Runs the program on the command file made of righe, with the mailto command of the
    ''' registry set to registro. When attesa is given, the process is killed once its output
    ''' holds that text, as it then waits in a message box.
    ''' </summary>
    Private Function Esegui(ByVal righe As String(), Optional ByVal argomenti As String = " -s",
                            Optional ByVal registro As String = Nothing, Optional ByVal traccia As String = "",
                            Optional ByVal attesa As String = Nothing) As String

        Dim fileComandi As String = Path.Combine(cartella, "comandi.txt")
        ' Lines are joined with CRLF and the last line is terminated too.
        File.WriteAllText(fileComandi, String.Join(vbCrLf, righe) & vbCrLf)
        ' Under MONO_REGISTRY_PATH, Mono keeps the registry as folders; this is the mailto open
        ' command of ClassesRoot. With registro Nothing the key has no default value, which the
        ' test expects to report no default mail client.
        Dim chiave As String = Path.Combine(cartella, "reg", "ClassesRoot", "mailto", "shell", "open", "command")
        Directory.CreateDirectory(chiave)
        If registro IsNot Nothing Then
            File.WriteAllText(Path.Combine(chiave, "values.xml"), "<values><value name="""" type=""string"">" &
                              Security.SecurityElement.Escape(registro) & "</value></values>")
        End If

        ' traccia goes before the program path so that Mono reads it as its own --trace option.
        ' Tests that wait for a dialog or message box pass "" instead of the default " -s".
        Dim avvio As New ProcessStartInfo("mono", traccia & " """ & programma & """ " & fileComandi & argomenti)
        avvio.UseShellExecute = False
        avvio.WorkingDirectory = cartella
        avvio.RedirectStandardOutput = True
        avvio.RedirectStandardError = True
        ' MONO_IOMAP=all lets Mono accept Windows-style paths. The two library variables make
        ' native calls resolve first to the libraries in stubs/bin.
        avvio.EnvironmentVariables("MONO_IOMAP") = "all"
        avvio.EnvironmentVariables("LD_PRELOAD") = Path.Combine(stubs, "libkernel32.so")
        avvio.EnvironmentVariables("LD_LIBRARY_PATH") = stubs
        avvio.EnvironmentVariables("MONO_REGISTRY_PATH") = Path.Combine(cartella, "reg")

        Dim uscita As New Text.StringBuilder()
        Dim processo As Process = Process.Start(avvio)
        ' Both output streams raise events on other threads, so appends and the check in the loop
        ' share one lock.
        Dim aggiungi As DataReceivedEventHandler = Sub(s, e)
                                                       SyncLock uscita
                                                           uscita.AppendLine(e.Data)
                                                       End SyncLock
                                                   End Sub
        AddHandler processo.OutputDataReceived, aggiungi
        AddHandler processo.ErrorDataReceived, aggiungi
        processo.BeginOutputReadLine()
        processo.BeginErrorReadLine()
        Dim limite As Date = Now.AddSeconds(60)
        ' Waits in 200 ms steps. It stops when the process exits, when 60 seconds pass, or as soon
        ' as attesa shows up in the output.
        Do Until processo.WaitForExit(200) OrElse Now > limite
            SyncLock uscita
                If attesa IsNot Nothing AndAlso uscita.ToString().Contains(attesa) Then Exit Do
            End SyncLock
        Loop
        If Not processo.HasExited Then processo.Kill()
        ' The parameterless WaitForExit after Kill also waits for the redirected output to be
        ' drained, so uscita is complete when returned.
        processo.WaitForExit()
        Return uscita.ToString()

    End Function

    ''' <summary>
    ''' The message that the SMTP server received with this subject, as it arrived.
    ''' </summary>
    Private Function Messaggio(ByVal oggetto As String) As String
        ' Single fails when no message or more than one has this subject. The trailing vbLf stops
        ' "Uno" from matching a longer subject.
        Return Directory.GetFiles(Path.Combine(cartella, "posta", "new")).Select(AddressOf File.ReadAllText).
            Single(Function(testo) testo.Contains("Subject: " & oggetto & vbLf))
    End Function

    ''' <summary>
    ''' "contenuto allegato" is 18 bytes, which gives 24 Base64 characters on one line, so a plain
    ''' Contains can find the attachment body.
    ''' </summary>
    Private Function Base64(ByVal testo As String) As String
        Return Convert.ToBase64String(Text.Encoding.ASCII.GetBytes(testo))
    End Function

    <Fact>
    Public Sub InviaPerSmtpDueMessaggi()
        ' Two messages in one file. The second sets a new @FROM and no @CC__, and the test expects
        ' no Cc header, so CC does not carry over after @EOM_.
        Esegui({"@SMTX=127.0.0.1", "@FROM=mittente@example.com", "@A___=primo@example.com;secondo@example.com",
                "@CC__=copia@example.com", "@OGGE=Primo messaggio", "@CORP=Prima riga", "@CORP=Seconda riga",
                "@FILE=" & allegato, "@EOM_",
                "@FROM=altro@example.com", "@A___=terzo@example.com", "@OGGE=Secondo messaggio", "@CORP=Altro testo", "@EOM_"})

        Dim primo As String = Messaggio("Primo messaggio")
        Assert.Contains("From: mittente@example.com", primo)
        Assert.Contains("To: primo@example.com, secondo@example.com", primo)
        Assert.Contains("Cc: copia@example.com", primo)
        Assert.Contains("Prima riga" & vbLf & "Seconda riga", primo.Replace(vbCr, ""))
        Assert.Contains("filename=allegato.txt", primo)
        Assert.Contains(Base64("contenuto allegato"), primo)
        Dim secondo As String = Messaggio("Secondo messaggio")
        Assert.Contains("From: altro@example.com", secondo)
        Assert.Contains("To: terzo@example.com", secondo)
        Assert.Contains("Altro testo", secondo)
        Assert.DoesNotContain("Cc:", secondo)
    End Sub

    <Fact>
    Public Sub MessaggioNonInviatoScriveIlLogEApreDialog()
        ' The empty @FROM makes the send fail. The trace prints the exit of Dialog's Errore
        ' setter, and the process is killed there because the dialog would otherwise wait.
        Dim uscita As String = Esegui({"@SMTX=127.0.0.1", "@FROM=", "@A___=primo@example.com", "@OGGE=Senza mittente", "@EOM_"},
                                      "", traccia:="--trace=M:Sendmail.Dialog:set_Errore", attesa:="LEAVE: Sendmail.Dialog:set_Errore")

        Assert.Contains("Consultare il file " & log, uscita)
        Dim contenuto As String = File.ReadAllText(Path.Combine(cartella, log))
        Assert.Contains("Errore: ", contenuto)
        Assert.Contains("A: primo@example.com", contenuto)
        Assert.Contains("Oggetto: Senza mittente", contenuto)
    End Sub

    <Fact>
    Public Sub SmtpDaEmailIniCambiaDominioEScartaIndirizziNonValidi()
        File.WriteAllText(Path.Combine(cartellaProgramma, "email.ini"), "[smtp]" & vbCrLf & "smtp = 127.0.0.1" & vbCrLf &
                          "from=ini@example.com" & vbCrLf & "cc=copia@example.com" & vbCrLf & "[Email]" & vbCrLf & "vecchio.it=nuovo.it" & vbCrLf)
        Esegui({"@SMTP", "@A___=mario@vecchio.it;non-valido;anna@altro.it", "@OGGE=Dominio", "@CORP=Testo", "@EOM_"})

        Dim ricevuto As String = Messaggio("Dominio")
        Assert.Contains("From: ini@example.com", ricevuto)
        Assert.Contains("To: mario@nuovo.it, anna@altro.it" & vbLf, ricevuto)
        Assert.Contains("Cc: copia@example.com", ricevuto)
    End Sub

    <Fact>
    Public Sub ConMenoSIlLogVieneSpeditoASendLogTo()
        File.WriteAllText(Path.Combine(cartellaProgramma, "email.ini"), "[smtp]" & vbCrLf & "smtp=127.0.0.1" & vbCrLf &
                          "from=ini@example.com" & vbCrLf & "sendLogTo=log@example.com" & vbCrLf)
        ' The single invalid address makes the send fail. With -s the log is mailed to sendLogTo
        ' under a fixed subject, with the log file attached.
        Esegui({"@SMTP", "@A___=non-valido", "@OGGE=Fallito", "@EOM_"})

        Dim ricevuto As String = Messaggio("Errore nell'invio mail da sendmail")
        Assert.Contains("To: log@example.com", ricevuto)
        Assert.Contains("filename=" & log, ricevuto)
    End Sub

    <Fact>
    Public Sub CorpoDaiModelliDiSendmailIni()
        ' <<NOME>>, <<LOGI>> and <<PASSWORD>> are filled from @NOME, @LOGI and @PASS. The second
        ' message has no @PSW_ yet still expects the password text. @TIPO ARCHIVIADOC switches
        ' section, and its @CC2_ line adds a Cc.
        File.WriteAllLines(Path.Combine(cartellaProgramma, "sendmail.ini"), {"[invio password]", "Gentile <<NOME>>,", "",
                           "utente <<LOGIN>> password <<PASSWORD>>", "[/invio password]", "[invio archiviadoc]",
                           "@CC2_=archivio@example.com", "Documenti archiviati", "[/invio archiviadoc]"})
        Esegui({"@SMTX=127.0.0.1", "@FROM=mittente@example.com",
                "@A___=mario@example.com", "@OGGE=Uno", "@LOGI=mario1", "@PASS=segreta1", "@NOME=Mario", "@PSW_", "@CORP=", "@EOM_",
                "@A___=luigi@example.com", "@OGGE=Due", "@LOGI=luigi2", "@PASS=segreta2", "@NOME=Luigi", "@CORP=", "@EOM_",
                "@TIPO ARCHIVIADOC", "@A___=anna@example.com", "@OGGE=Tre", "@CORP=", "@EOM_"})

        Assert.Contains("Gentile Mario," & vbLf & vbLf & "utente mario1 password segreta1", Messaggio("Uno").Replace(vbCr, ""))
        Assert.Contains("Gentile Luigi," & vbLf & vbLf & "utente luigi2 password segreta2", Messaggio("Due").Replace(vbCr, ""))
        Dim terzo As String = Messaggio("Tre")
        Assert.Contains("Documenti archiviati", terzo)
        Assert.Contains("Cc: archivio@example.com", terzo)
        Assert.DoesNotContain("Gentile", terzo)
    End Sub

    <Fact>
    Public Sub AllegatoFiltratoTraFiltEFinf()
        ' The lines between @FILT=report.txt and @FINF become an attachment named report.txt. Each
        ' line is LF-terminated in the attached file, as the Base64 check shows.
        Esegui({"@SMTX=127.0.0.1", "@FROM=mittente@example.com", "@A___=primo@example.com", "@OGGE=Filtro",
                "@FILT=report.txt", "prima riga filtrata", "ok", "seconda riga filtrata", "@FINF", "@CORP=Corpo", "@EOM_"})

        Dim ricevuto As String = Messaggio("Filtro")
        Assert.Contains("filename=report.txt" & vbLf, ricevuto.Replace(vbCr, ""))
        Assert.Contains(Base64("prima riga filtrata" & vbLf & "ok" & vbLf & "seconda riga filtrata" & vbLf), ricevuto)
    End Sub

    <Fact>
    Public Sub OutlookInviaEMostra()
        ' Outlook.dll is copied beside Sendmail.exe so that CreateObject finds its Application
        ' class, and Outlook is named as the mailto command. The addresses come back joined by ";
        ' " with a trailing separator, and the body ends with a line break.
        File.Copy(Path.Combine(stubs, "Outlook.dll"), Path.Combine(cartellaProgramma, "Outlook.dll"))
        Dim uscita As String = Esegui(dueMessaggi, registro:="""C:\Program Files\Microsoft Office\OUTLOOK.EXE"" /m ""%1""")

        Assert.Contains("Outlook Send" & vbLf & "To: primo@example.com; secondo@example.com; " & vbLf & "CC: copia@example.com" & vbLf &
                        "Subject: Uno" & vbLf & "Body: Testo uno" & vbLf & vbLf & "Attachment: " & allegato, uscita.Replace(vbCr, ""))
        Assert.Contains("Outlook Display" & vbLf & "To: terzo@example.com; ", uscita.Replace(vbCr, ""))
    End Sub

    <Fact>
    Public Sub ThunderbirdApreLaComposizione()
        ' The registry command names thunderbird.exe in stubs/bin, which prints each argument it
        ' receives on its own line. Only the start of body='Testo uno is matched, since the body
        ' text continues past it.
        Dim uscita As String = Esegui(dueMessaggi, registro:="""" & Path.Combine(stubs, "thunderbird.exe") & """ -osint -compose ""%1""")

        Assert.Contains("thunderbird to='primo@example.com,secondo@example.com',cc='copia@example.com',subject='Uno',body='Testo uno",
                        uscita)
        Assert.Contains("',attachment='file://" & allegato & "'", uscita)
        Assert.Contains("thunderbird to='terzo@example.com',cc='',subject='Due'", uscita)
    End Sub

    <Theory>
    <InlineData("""C:\Program Files\Outlook Express\msimn.exe"" /mailurl:%1")>
    <InlineData("""C:\Program Files\Windows Mail\WinMail.exe"" /mailurl:%1")>
    <InlineData("""C:\Program Files\Windows Live\Mail\wlmail.exe"" /mailurl:%1")>
    Public Sub SimpleMapiPerExpressWindowsMailEWindowsLiveMail(ByVal registro As String)
        ' All three mailto commands must lead to the Simple MAPI path. The mapi32 in stubs/bin
        ' prints each recipient, the subject, the body, the attachment and the flags.
        Dim uscita As String = Esegui(dueMessaggi, registro:=registro)

        Assert.Contains("MAPI MAPI_TO: primo@example.com <SMTP:primo@example.com>" & vbLf &
                        "MAPI MAPI_TO: secondo@example.com <SMTP:secondo@example.com>" & vbLf &
                        "MAPI MAPI_CC: copia@example.com <SMTP:copia@example.com>" & vbLf & "MAPI subject: Uno" & vbLf &
                        "MAPI body: Testo uno" & vbLf & vbLf & "MAPI attachment: " & allegato & vbLf & "MAPI flags: 0" & vbLf,
                        uscita.Replace(vbCr, ""))
        Assert.Contains("MAPI subject: Due", uscita)
        Assert.Contains("MAPI flags: 8 MAPI_DIALOG", uscita)
    End Sub

    <Theory>
    <InlineData(Nothing, "Non è stato individuato il client di posta predefinito.")>
    <InlineData("""C:\Program Files\Mozilla\SeaMonkey.exe""", "Non è stato individuato il client di posta predefinito.")>
    <InlineData("""C:\Program Files\Microsoft Office\OUTLOOK.EXE"" /m ""%1""", "Outlook non trovato o non disponibile!")>
    <InlineData("""/nessuna/cartella/thunderbird.exe"" -compose ""%1""", "Impossibile trovare il programma /nessuna/cartella/thunderbird.exe")>
    Public Sub MessaggiQuandoIlClientDiPostaManca(ByVal registro As String, ByVal messaggio As String)
        ' Each case ends in a message box. The trace of MessageBox.Show prints its text, and the
        ' process is killed once the expected text is seen.
        Dim uscita As String = Esegui({"@A___=primo@example.com", "@OGGE=Uno", "@EOM_"}, registro:=registro,
                                      traccia:="--trace=M:System.Windows.Forms.MessageBox:Show", attesa:=messaggio)

        Assert.Contains(messaggio, uscita)
    End Sub

    <Fact>
    Public Sub FileLocaleCopiatoNegliAppunti()
        Dim note As String = Path.Combine(cartella, "note.txt")
        File.WriteAllLines(note, {"prima nota", "seconda nota"})
        ' A first line starting with LOCALE makes the program put the file on the clipboard
        ' instead of sending. The trace prints the text as "[STRING:". @AVES and @VERSIONE follow
        ' the first line, the empty line is dropped, and @FILE becomes @FILT, the note lines and
        ' @FINF.
        Dim uscita As String = Esegui({"LOCALE 01", "@ABCD=valore", "", "ok", "@FILE=" & note, "@WXYZ"}, "",
                                      traccia:="--trace=M:System.Windows.Forms.Clipboard:SetText")

        Assert.Contains("[STRING:", uscita)
        Dim testo As String = uscita.Substring(uscita.IndexOf("[STRING:")).Replace(vbCr, "")
        Assert.Matches("^\[STRING:[^:]*:LOCALE 01\n@AVES=SENDMA\n@VERSIONE=\d+\.\d+\.\d+\n@ABCD=valore\nok\n@FILT=" &
                       Text.RegularExpressions.Regex.Escape(note) & "\nprima nota\nseconda nota\n@FINF\n@WXYZ\n\]\)", testo)
    End Sub

    <Fact>
    Public Sub AllegatiOltreLaDimensioneInUnoZip()
        ' The two files hold 18 and 15 bytes, 33 in all. Under a limit of 1000 the same list comes
        ' back; with a missing file the result is empty; with a limit of 10 one zip is returned.
        Dim funzioni As New FunzioniComuni.FunzioniComuni()
        Dim secondo As String = Path.Combine(cartella, "secondo.txt")
        File.WriteAllText(secondo, "altro contenuto")
        Dim allegati As New List(Of String) From {allegato, secondo}

        Assert.Same(allegati, funzioni.VerificaDimensioneAllegati(allegati, 1000))
        Assert.Empty(funzioni.VerificaDimensioneAllegati(New List(Of String) From {allegato, Path.Combine(cartella, "manca.txt")}, 1000))
        Dim zip As String = funzioni.VerificaDimensioneAllegati(allegati, 10).Single()
        Try
            Dim destinazione As String = Path.Combine(cartella, "estratti")
            Directory.CreateDirectory(destinazione)
            Assert.Equal(2, ZipManager.Unzip(zip, destinazione & "\"))
            Assert.Equal("contenuto allegato", File.ReadAllText(Path.Combine(destinazione, "allegato.txt")))
            Assert.Equal("altro contenuto", File.ReadAllText(Path.Combine(destinazione, "secondo.txt")))
            Dim cifrato As String = Path.Combine(cartella, "cifrato.zip")
            Assert.True(ZipManager.ZipFiles(allegati, cifrato, "segreta"))
            Using archivio As New ICSharpCode.SharpZipLib.Zip.ZipFile(cifrato)
                Assert.True(archivio(0).IsCrypted)
            End Using
        Finally
            ' The zip is removed even when an assertion above fails.
            File.Delete(zip)
        End Try
    End Sub

    <Fact>
    Public Sub UnzipConPasswordSaltaLeVociCheRisalgono()
        Dim zip As String = Path.Combine(cartella, "archivio.zip")
        Using archivio As New ICSharpCode.SharpZipLib.Zip.ZipOutputStream(File.Create(zip))
            archivio.Password = "segreta"
            ' One entry stays under the destination and one climbs out with "../". The test
            ' expects a count of 2, yet fuori.txt must not appear in cartella.
            For Each nome As String In {"sotto/dentro.txt", "../fuori.txt"}
                archivio.PutNextEntry(New ICSharpCode.SharpZipLib.Zip.ZipEntry(nome))
                ' Each entry holds its own name. The names are ASCII, so nome.Length equals the
                ' number of bytes written.
                archivio.Write(Text.Encoding.ASCII.GetBytes(nome), 0, nome.Length)
            Next
        End Using
        Dim destinazione As String = Path.Combine(cartella, "estratti")
        Directory.CreateDirectory(destinazione)

        Assert.Equal(2, ZipManager.Unzip(zip, destinazione & "\", "segreta"))
        Assert.Equal("sotto/dentro.txt", File.ReadAllText(Path.Combine(destinazione, "sotto", "dentro.txt")))
        Assert.False(File.Exists(Path.Combine(cartella, "fuori.txt")))
    End Sub
End Class
