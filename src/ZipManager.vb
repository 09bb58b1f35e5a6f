' Zips and unzips files with SharpZipLib. ZipFiles writes a flat archive in which each entry is
' named only by its file name. Unzip recreates each entry's folder under destPath and hands every
' entry stream to saveFile. Unzip skips entries with a parent-directory segment, detected by
' HasParentSegment. MemoryDataSource exposes a byte array as an IStaticDataSource, the SharpZipLib
' interface for in-memory entry data.
Imports System.IO
Imports ICSharpCode.SharpZipLib.Zip
Imports System.Collections.Generic


Public Class ZipManager

    Public Class MemoryDataSource
        Implements IStaticDataSource
        Public StreamData() As Byte

        Public Sub New(ByVal Strdata() As Byte)
            StreamData = Strdata
        End Sub

        ''' <summary>
        ''' Each call returns a fresh stream over the same array, so the data can be read more than
        ''' once.
        ''' </summary>
        Public Function GetSource() As Stream Implements IStaticDataSource.GetSource
            Return New MemoryStream(StreamData)
        End Function
    End Class

    ''' <summary>
    ''' Copies inStream to destPath in chunks of up to 1024 bytes, overwriting any existing file. It
    ''' disposes both streams, including the caller's input stream, even when the copy fails.
    ''' </summary>
    Private Shared Sub saveFile(ByVal inStream As Stream, ByVal destPath As String)
        Dim outStream As FileStream = Nothing

        Try
            outStream = New FileStream(destPath, FileMode.Create)

            Dim buffer() As Byte = New Byte(1024) {}

            Dim size As Integer = inStream.Read(buffer, 0, 1024)
            While size > 0
                outStream.Write(buffer, 0, size)
                size = inStream.Read(buffer, 0, 1024)
            End While

        Finally
            If inStream IsNot Nothing Then
                inStream.Dispose()
            End If
            If outStream IsNot Nothing Then
                outStream.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Splits on both separators and flags any segment made only of dots and spaces that holds
    ''' "..". For example, "a/../b" and "..." are flagged, while "a..b" is not.
    ''' </summary>
    Private Shared Function HasParentSegment(ByVal entryName As String) As Boolean
        For Each part As String In entryName.Split(New Char() {"\"c, "/"c})
            If part.Contains("..") AndAlso part.Trim("."c, " "c) = "" Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Returns infile.Count, which includes directory entries and skipped entries. It returns 0 for
    ''' an empty path. destPath is joined by plain concatenation, so it needs a trailing separator.
    ''' </summary>
    Public Shared Function Unzip(ByVal pathZipFile As String, ByVal destPath As String, ByVal password As String) As Integer

        Dim infile As ZipFile
        Dim count As Integer
        Dim namefile As String

        Dim subcart As String
        If pathZipFile <> "" Then
            infile = New ZipFile(pathZipFile)
            If password <> "" Then
                infile.Password = password
            End If
            count = infile.Count

            For Each file As ZipEntry In infile
                namefile = Path.GetFileName(file.Name)
                subcart = Path.GetDirectoryName(file.Name)
                ' Entries with no file name, such as folder entries, produce no output file.
                If namefile <> "" AndAlso Not HasParentSegment(file.Name) Then

                    If subcart <> "" Then
                        If Not Directory.Exists(destPath & subcart) Then
                            Directory.CreateDirectory(destPath & subcart)
                        End If
                        subcart = subcart & "\"
                    Else
                        subcart = subcart & "\"
                    End If
                    saveFile(infile.GetInputStream(file), destPath + subcart + namefile)
                End If
            Next

            infile.Close()
            Return count
        Else
            Return 0
        End If

    End Function

    Public Shared Function Unzip(ByVal pathZipFile As String, ByVal destPath As String) As Integer
        Return Unzip(pathZipFile, destPath, "")
    End Function

    ''' <summary>
    ''' Returns True only after every file has been added and the archive finished. Any exception,
    ''' such as a missing input file, returns False.
    ''' </summary>
    Public Shared Function ZipFiles(ByVal pathInputFile As List(Of String), ByVal pathZipFile As String, ByVal password As String) As Boolean

        Try
            Dim myzip As ZipOutputStream = New ZipOutputStream(File.Create(pathZipFile))
            If password <> "" Then
                myzip.Password = password
            End If

            myzip.SetLevel(5)
            Dim buffer() As Byte = New Byte(4096) {}
            Dim myfile As FileStream
            Dim size As Integer
            For Each inputfile As String In pathInputFile

                ' Only the file name is kept, so input files with the same name in different
                ' folders become duplicate entries.
                Dim zipentry As ZipEntry = New ZipEntry(Path.GetFileName(inputfile))
                zipentry.DateTime = DateTime.Now
                myzip.PutNextEntry(zipentry)
                myfile = File.OpenRead(inputfile)
                Do
                    size = myfile.Read(buffer, 0, buffer.Length)
                    ' The final read returns 0, so the last Write is empty and the loop then ends.
                    myzip.Write(buffer, 0, size)
                Loop While (size > 0)
                myfile.Close()
            Next

            myzip.Finish()
            myzip.Close()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function


End Class
