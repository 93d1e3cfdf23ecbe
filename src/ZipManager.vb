' Wraps SharpZipLib to extract an archive into a folder and to pack one file into a new archive,
' each with an optional password where an empty string means none. Unzip walks the entries and
' skips names with a dot-only segment. It builds target paths by string concatenation onto
' destPath and copies each entry stream to disk through saveFile. ZipFile loads the input fully
' into memory and hands it to the library via MemoryDataSource inside a BeginUpdate/CommitUpdate
' pair.
Imports System.IO
Imports ICSharpCode.SharpZipLib
Imports ICSharpCode.SharpZipLib.Core
Imports ICSharpCode.SharpZipLib.Zip

Public Class ZipManager
    ''' <summary>
    ''' Each GetSource call returns a fresh MemoryStream over the same array, so the library can
    ''' read the data from the start.
    ''' </summary>
    Public Class MemoryDataSource
        Implements Zip.IStaticDataSource

        Public StreamData() As Byte

        Public Sub New(ByVal Strdata() As Byte)
            StreamData = Strdata
        End Sub

        Public Function GetSource() As System.IO.Stream Implements ICSharpCode.SharpZipLib.Zip.IStaticDataSource.GetSource
            Return New MemoryStream(StreamData)
        End Function

    End Class

    ''' <summary>
    ''' Copies in 1024-byte chunks until Read returns 0, then disposes both streams in Finally, so
    ''' the caller's entry stream is closed even if writing fails.
    ''' </summary>
    Private Shared Function saveFile(ByVal inStream As Stream, ByVal destPath As String) As Integer

        Dim outputFileStream As FileStream = Nothing

        Try
            outputFileStream = New FileStream(destPath, FileMode.Create)

            Dim tampon(1024) As Byte
            Dim taille As Integer = 0

            taille = inStream.Read(tampon, 0, 1024)
            Do While taille > 0
                outputFileStream.Write(tampon, 0, taille)
                taille = inStream.Read(tampon, 0, 1024)
            Loop
        Finally
            If (inStream IsNot Nothing) Then
                inStream.Dispose()
            End If

            If (outputFileStream IsNot Nothing) Then
                outputFileStream.Dispose()
            End If
        End Try

    End Function

    ''' <summary>
    ''' True when a trimmed segment has two or more characters that are all dots or spaces: "a/../b"
    ''' gives "..", which is true, while a lone "." is false.
    ''' </summary>
    Private Shared Function risaleCartella(ByVal entryName As String) As Boolean
        For Each segmento As String In entryName.Split("/"c, "\"c)
            Dim s As String = segmento.Trim(" "c)
            If s.Length > 1 AndAlso s.Trim("."c, " "c) = "" Then Return True
        Next
        Return False
    End Function

    Public Shared Function Unzip(ByVal pathZipFile As String, ByVal destPath As String, ByVal password As String) As Integer
        If pathZipFile <> "" Then
            Dim _ZipFile As New Zip.ZipFile(pathZipFile)
            If Not password = "" Then _ZipFile.Password = password

            Dim nbElem As Integer = CInt(_ZipFile.Count)
            Try
                For Each zEntry As Zip.ZipEntry In _ZipFile
                    If risaleCartella(zEntry.Name) Then Continue For
                    Dim filename As String = Path.GetFileName(zEntry.Name)
                    Dim pathFile As String = Path.GetDirectoryName(zEntry.Name)

                    ' Directory entries have an empty file name and are skipped; their folders are
                    ' created only when a file inside them is extracted.
                    If filename <> "" Then
                        If pathFile <> "" Then
                            ' With destPath "C:\out\" and entry "docs/a.txt", the file goes to
                            ' "C:\out\docs\a.txt".
                            If Not Directory.Exists(destPath & pathFile) Then Directory.CreateDirectory(destPath & pathFile)
                            pathFile = pathFile & "\"
                        Else
                            pathFile = pathFile & "\"
                        End If
                        saveFile(_ZipFile.GetInputStream(zEntry), destPath & pathFile & filename)
                    End If

                Next

            Finally
                _ZipFile.Close()
            End Try

            ' This is the archive's entry count, including skipped and directory entries.
            Return nbElem
        End If

        ' An empty path opens nothing and returns 0.
        Return 0
    End Function

    Public Shared Function Unzip(ByVal pathZipFile As String, ByVal destPath As String) As Integer
        Unzip = ZipManager.Unzip(pathZipFile, destPath, "")
    End Function

    Public Shared Function ZipFile(ByVal pathInputFile As String, ByVal pathZipFile As String, ByVal password As String) As Integer

        ' A missing input returns 0, and success returns 1.
        If Not (File.Exists(pathInputFile)) Then
            Return 0
        End If

        Dim data() As Byte = My.Computer.FileSystem.ReadAllBytes(pathInputFile)

        Dim MySource As New MemoryDataSource(data)

        Dim _ZipFile As Zip.ZipFile = Zip.ZipFile.Create(pathZipFile)

        If Not password = "" Then _ZipFile.Password = password

        ' Add only stages the entry, named by the bare file name; CommitUpdate writes the archive.
        _ZipFile.BeginUpdate()
        _ZipFile.Add(MySource, Path.GetFileName(pathInputFile))
        _ZipFile.CommitUpdate()
        _ZipFile.Close()

        Return 1
    End Function

    Public Shared Function ZipFile(ByVal pathInputFile As String, ByVal pathZipFile As String) As Integer
        ZipFile = ZipManager.ZipFile(pathInputFile, pathZipFile, "")
    End Function

End Class
