Imports System.Threading

''' <summary>Each job of ArchiviaDoc, run as a process.</summary>
Public Class JobTests
    Implements IDisposable

    Private ReadOnly folder As String = NewFolder()

    ''' <summary>
    ''' The clipboard is emptied before and after every test, so one test's leftover selection is
    ''' never read by the next run.
    ''' </summary>
    Public Sub New()
        Xsel("-c")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Xsel("-c")
    End Sub

    Private Function Document() As String
        Dim doc As String = Path.Combine(NewFolder(), "doc.bin")
        ' A zero byte, a byte above 127 and a CR LF pair make the byte-for-byte comparisons fail
        ' if any text conversion happens on the way into the zip.
        File.WriteAllBytes(doc, New Byte() {0, 1, 2, 250, 13, 10, 65})
        Return doc
    End Function

    ' The text as the program wrote it, UTF-8 with its byte order mark.
    Private Function Decoded(ByVal bytes() As Byte) As String
        ' StreamReader drops the byte order mark, so the comparisons see only the text.
        Return New StreamReader(New MemoryStream(bytes)).ReadToEnd()
    End Function

    <Fact>
    Public Sub ArchivesTheFileNamedInTheRequest()
        Dim doc As String = Document()
        ' The zip is expected under the @PERC folder, then the @DATA value, and named after @NOME.
        Dim program = Start(folder, "REQ.AVE X", "@PERC=ARCH", "@NOME=" & NAME, "@DATA=2026", "@AUTO=" & doc)

        Assert.True(Ended(program))
        Assert.Equal(File.ReadAllBytes(doc), Unzipped(Path.Combine(folder, "ARCH", "2026", NAME & ".zip"), program))
    End Sub

    <Fact>
    Public Sub ArchivesWithTheCommandLinePasswordAsGiven()
        Dim doc As String = Document()
        Dim program = Start(folder, "REQ.AVE Segreto", "@PERC=ARCH", "@AUTO=" & doc)

        Assert.True(Ended(program))
        ' With no @NOME the zip takes the request's base name and opens with the command-line
        ' password instead of PASSWORD.
        Assert.Equal(File.ReadAllBytes(doc), Unzipped(Path.Combine(folder, "ARCH", "REQ.zip"), program, "Segreto"))
    End Sub

    <Fact>
    Public Sub EndsWhenTheCommandLineNamesNoRequest()
        Assert.True(Ended(Start(folder, "NOTA.TXT X")))
    End Sub

    <Fact>
    Public Sub ArchivesATmpRequestLikeAnAveOne()
        Dim doc As String = Document()
        Dim program = Start(folder, "REQ.TMP X", "@PERC=ARCH", "@NOME=" & NAME, "@AUTO=" & doc)

        Assert.True(Ended(program))
        Assert.Equal(File.ReadAllBytes(doc), Unzipped(Path.Combine(folder, "ARCH", NAME & ".zip"), program))
    End Sub

    <Fact>
    Public Sub ArchivesTheTextWrittenInTheRequest()
        Dim program = Start(folder, "REQ.AVE X", "@PERC=ARCH", "@NOME=" & NAME, "@TESTO", "prima riga", "seconda riga")

        ' The lines after @TESTO come back each ended by a line feed, not CR LF.
        Assert.Equal("prima riga" & vbLf & "seconda riga" & vbLf, Decoded(Unzipped(Path.Combine(folder, "ARCH", NAME & ".zip"), program)))
    End Sub

    <Fact>
    Public Sub ArchivesTheTextOnTheClipboard()
        Xsel("-i", "testo dagli appunti")
        Dim program = Start(folder, "REQ.AVE X", "@PERC=ARCH", "@NOME=" & NAME)

        Assert.Equal("testo dagli appunti", Decoded(Unzipped(Path.Combine(folder, "ARCH", NAME & ".zip"), program)))
    End Sub

    <Fact>
    Public Sub ArchivesInLocaleModeAndEnds()
        Dim doc As String = Document()
        Dim program = Start(folder, "REQ.AVE @LOCALE", "@PERC=ARCH", "@NOME=" & NAME, "@AUTO=" & doc)

        Assert.True(Ended(program))
        Assert.Equal(File.ReadAllBytes(doc), Unzipped(Path.Combine(folder, "ARCH", NAME & ".zip"), program))
    End Sub

    <Fact>
    Public Sub HandsTheRequestToAvesAndEndsWhenArchived()
        Dim program = Start(folder, "IMP.AVE X", "PRIMA RIGA", "@AVES=LOCALE", "@NOME=IMPORTO00000001", "@AVES=?")
        Dim handed As String = ""
        ' Polls the clipboard every 100 ms, for up to 30 seconds, until the program has put the
        ' request there.
        For i As Integer = 1 To 300
            handed = Xsel("-o")
            If handed.StartsWith("PRIMA RIGA") Then Exit For
            Thread.Sleep(100)
        Next

        ' The first 36 characters cover the first line, the @AVES=ARCHIV line and the "@VERSIONE="
        ' prefix; the rest of that line is not checked.
        Assert.Equal("PRIMA RIGA" & vbCrLf & "@AVES=ARCHIV" & vbCrLf & "@VERSIONE=", handed.Substring(0, 36))
        Assert.EndsWith(vbCrLf & "@AVES=LOCALE" & vbCrLf & "@NOMD=IMPORTO00000001" & vbCrLf & "@AVES=LOCALENC", handed)
        ' Answering ARCHIVIA on the clipboard lets the program finish, with exit code 0 and the
        ' request file removed.
        Xsel("-i", "@AVES=ARCHIVIA")
        Assert.True(Ended(program))
        Assert.Equal(0, program.ExitCode)
        Assert.False(File.Exists(Path.Combine(folder, "IMP.AVE")))
    End Sub

    <Fact>
    Public Sub HasExcelSaveTheArchivedFileAsText()
        Dim csv As String = Path.Combine(NewFolder(), "DATI.CSV")
        File.WriteAllText(csv, "nome,eta" & vbLf & """Rossi, Mario"",42" & vbLf)
        Dim program = Start(folder, "REQ.AVE X", "@PERC=ARCH", "@NOME=" & NAME, "@AUTO=" & csv, "@IMPOR")

        Assert.True(Ended(program))
        Assert.Equal(File.ReadAllBytes(csv), Unzipped(Path.Combine(folder, "ARCH", NAME & ".zip"), program))
        ' The quoted field keeps its comma, so the text copy is parsed as CSV; it lands in the
        ' working folder with the CSV's base name and a .TXT extension.
        Assert.Equal({"nome" & vbTab & "eta", "Rossi, Mario" & vbTab & "42"}, File.ReadAllLines(Path.Combine(folder, "DATI.TXT")))
    End Sub

End Class
