' Shared helpers for a mail-sending program: resolving paths relative to the application folder,
' reading INI values through the Windows API, detecting the registered mailto client, remapping
' and validating e-mail addresses, and keeping attachments under a size limit. Attachments that
' reach the limit are zipped by ZipManager.ZipFiles into the folder returned by GetTempPath.
' CambiaDominioEmail depends on Leggi for the domain lookup and on EmailAddressCheck for the final
' validation.
Imports System.Text.RegularExpressions
Imports Sendmail.FunzioniComuni
Imports Microsoft.Win32

Namespace FunzioniComuni
Public Class FunzioniComuni

    ''' <summary>
    ''' Win32 INI reader. The function fills lpReturnedString up to nSize characters and returns the
    ''' number of characters copied, with 0 when nothing is found.
    ''' </summary>
    Private Declare Auto Function GetPrivateProfileString Lib "kernel32.dll" (ByVal lpApplicationName As String, _
                                                 ByVal lpKeyName As String, _
                                                 ByVal lpDefault As String, _
                                                 ByVal lpReturnedString As String, _
                                                 ByVal nSize As Integer, _
                                                 ByVal lpFileName As String) As Integer


    Private Function EmailAddressCheck(ByVal emailAddress As String) As Boolean

        Dim pattern As String = "^([a-z0-9_-])+([.a-z0-9_-])*@([a-z0-9-])+(\.[a-z0-9-]+)*\.([a-z]{2,6})$"
        Dim emailAddressMatch As Match = Regex.Match(emailAddress.ToLower(), pattern)
        If emailAddressMatch.Success Then
            EmailAddressCheck = True
        Else
            EmailAddressCheck = False
        End If

    End Function

    Public Function checkPath(ByVal path As String) As String

        Dim parentdirectoryName As String = String.Empty
        Dim currentApplicationPath As String

        currentApplicationPath = My.Application.Info.DirectoryPath
        ' For "..\x" with an application folder of "C:\App\Bin", every segment except the last is
        ' rejoined as "C:\App\", and the text after "..\" is appended, giving "C:\App\x".
        If path.StartsWith(".." & "\") Then
            Dim subDirectoryNames() As String = currentApplicationPath.Split("\"c)
            Dim i As Integer
            For i = 0 To subDirectoryNames.Length - 1
                If i <> subDirectoryNames.Length - 1 Then
                    parentdirectoryName &= subDirectoryNames(i) & "\"
                End If
            Next
            parentdirectoryName &= path.Substring(3)
        ElseIf path.StartsWith("\\") Then
            parentdirectoryName = path
        ElseIf path.StartsWith("\") Then
            ' A leading "\" means relative to the application folder, so "\cfg" becomes
            ' "C:\App\Bin\cfg". Any other path is returned unchanged.
            parentdirectoryName = currentApplicationPath & path
        Else
            parentdirectoryName = path
        End If

        Return parentdirectoryName

    End Function


    ''' <summary>
    ''' Returns the original list when the total size is below dimensioneMax. At or above the limit,
    ''' it returns a one-item list holding a new zip. It returns an empty list when any file is
    ''' missing or the zip cannot be created.
    ''' </summary>
    Public Function VerificaDimensioneAllegati(ByVal files As List(Of String), ByVal dimensioneMax As Integer) As System.Collections.Generic.List(Of String)

        Dim dimensione As Integer = 0

        For Each file As String In files
            Dim infoFile As New IO.FileInfo(file)
            If Not IO.File.Exists(file) Then
                Return New List(Of String)
            End If
            ' Sizes are in bytes, so dimensioneMax must be in bytes too.
            dimensione = dimensione + infoFile.Length
        Next

        If (dimensione >= dimensioneMax) Then
            Randomize()
            ' Rnd returns a value in [0,1), so the name gets a number up to about ten million.
            ' This lowers the chance of overwriting an earlier archive in the temp folder.
            Dim x As Integer = 10000000 * Rnd()
            Dim filezip As String = "Allegati_" & x.ToString & ".zip"
            filezip = GetTempPath() & filezip
            Dim temp As List(Of String) = New List(Of String)

            If ZipManager.ZipFiles(files, filezip, "") Then
                temp.Add(filezip)
            End If
            Return temp
        End If
        Return files

    End Function


    Public Enum MailClientType
        MsOutlook
        ThunderBird
        Express
        WindowsLiveMail
        SMTP
        WindowsMail
        None = 9
    End Enum

    ''' <summary>
    ''' Reads the default command of the mailto handler from HKEY_CLASSES_ROOT and copies it into
    ''' valore before classifying it.
    ''' </summary>
    Public Function FindMailClient(ByRef valore As String) As MailClientType

        Try


            Dim targetKey As RegistryKey = Registry.ClassesRoot.OpenSubKey("mailto\shell\open\command")
            Dim client As String = targetKey.GetValue("").ToString
            targetKey.Close()
            valore = client
            ' The matches are case-insensitive substring tests, and their order matters.
            ' "OUTLOOK.EXE" is tested before "OUTLOOK EXPRESS", so a command naming both is
            ' reported as MsOutlook.
            If client.ToUpper().Contains("OUTLOOK.EXE") Then
                Return MailClientType.MsOutlook
            ElseIf client.ToUpper().Contains("THUNDERBIRD.EXE") Then
                Return MailClientType.ThunderBird

            ElseIf client.ToUpper().Contains("OUTLOOK EXPRESS") Then
                Return MailClientType.Express
            ElseIf client.ToUpper().Contains("WLMAIL.EXE") Then
                Return MailClientType.WindowsLiveMail
            ElseIf client.ToUpper().Contains("WINMAIL.EXE") Then
                Return MailClientType.WindowsMail
            Else
                Return MailClientType.None
            End If


        Catch ex As Exception
            Return MailClientType.None
        End Try

    End Function


    Public Function Leggi(ByVal Filename As String, ByVal Section As String, ByVal Key As String) As String

        Dim SectionContent As String = String.Empty
        ' The buffer is 255 characters, so longer values come back truncated.
        Dim S As String = New String(" "c, 255)
        Dim CharCount As Integer = 0
        Dim errore As String = String.Empty

        Try


            CharCount = GetPrivateProfileString(Section, Key, "", S, S.Length, Filename)
            ' A zero count covers a missing file, section or key, and also an empty value. Each
            ' case ends in the Catch, so the caller receives an empty string.
            If (CharCount = 0) Then
                If Not IO.File.Exists(Filename) Then errore = "Impossibile trovare il file " & Filename Else errore = "Impossibile eseguire l'operazione: la sezione o la chiave sono errate oppure l'accesso al file non è consentito"
                Throw New Exception(errore)

            End If

            SectionContent = S.Substring(0, CharCount)
            Return SectionContent
        Catch ex As Exception
            Return SectionContent
        End Try
    End Function

    ''' <summary>
    ''' Returns the sibling "temp" folder of the application folder, ending with "\". For example,
    ''' "C:\App\Bin" gives "C:\App\temp\". It returns "" when the only backslash is at position 0 or
    ''' there is none.
    ''' </summary>
    Public Function GetTempPath() As String

        Dim path As String = My.Application.Info.DirectoryPath
        Dim x As Integer = 0
        For i = path.Length - 1 To 0 Step -1
            If path.Substring(i, 1) = "\" Then
                x = i
                Exit For
            End If
        Next

        If x > 0 Then
            Dim pathTemp As String = path.Substring(0, x) & "\temp\"
            Return pathTemp
        End If
        Return ""
    End Function

    Public Function TrovaNome(ByVal nomeFile As String, Optional ByVal DeleteExt As Boolean = False) As String

        Dim info As New IO.FileInfo(nomeFile)
        If DeleteExt Then Return IO.Path.GetFileNameWithoutExtension(info.Name) Else Return info.Name

    End Function

    Public Function CambiaDominioEmail(ByVal mail As String, ByVal fileEmailIni As String) As String

        Dim mailout As String = String.Empty
        If mail.Contains("@") Then
            Dim parti() As String = mail.Split("@")
            Dim nuovodominio As String = ""
            mailout = mail
            If parti.Length > 0 Then


                If IO.File.Exists(fileEmailIni) Then
                    nuovodominio = Leggi(fileEmailIni, "Email", parti(1))
                    If nuovodominio <> "" Then
                        mailout = parti(0) & "@" & nuovodominio
                    End If
                End If
            End If

            ' Both remapped and unmapped addresses must pass validation, otherwise "" is returned,
            ' just as for input without "@".
            If Not EmailAddressCheck(mailout.Trim) Then mailout = ""

        Else
            mailout = ""
        End If
        Return mailout


    End Function


End Class
End Namespace
