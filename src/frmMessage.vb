Option Explicit On
Imports System.IO


Public Class frmMessage

    Private _routineCorrente As String
    Private _nomeFile As String      ' nome del file temporaneo da aprire 
    Private _rigaLetta As String
    Private _testoClipboard As String


    Public Property NomeFile() As String
        Get
            Return _nomeFile
        End Get
        Set(ByVal value As String)
            _nomeFile = value
        End Set
    End Property

    ' ------------------------------------------------- 
    ' All'avvio legge il file temporaneo e prepara il testo
    ' da passare tramite Clipboard, aggiungendo le righe
    ' @AVES=ARCHIV e @VERSIONE dopo la prima riga
    Private Sub frmMessage_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim stRead As StreamReader
        Dim utlVersione As String
        Dim indiceRiga As Integer
        _routineCorrente = Me.Name & " - Form_load"
        indiceRiga = 0
        utlVersione = _
             "@VERSIONE=" & My.Application.Info.Version.Major & _
             "." & My.Application.Info.Version.Minor & _
             "." & My.Application.Info.Version.Revision

        ' legge lo score board del file archivia 
        stRead = My.Computer.FileSystem.OpenTextFileReader(NomeFile)
        Using stRead
            Do While Not stRead.EndOfStream
                _rigaLetta = stRead.ReadLine()
                indiceRiga += 1
                ' The tags are added when the second line is read, so they land after the first
                ' line; a one-line file gets no tags.
                If indiceRiga = 2 Then         ' inserisce due linee dopo la prima
                    _testoClipboard &= "@AVES=ARCHIV" & vbCrLf
                    _testoClipboard &= utlVersione & vbCrLf
                    _testoClipboard &= RTrim(_rigaLetta) & vbCrLf
                Else
                    ' Trailing spaces are cut before comparing, so "@AVES=? " also matches. The
                    ' second line is never rewritten.
                    If (RTrim(_rigaLetta) = "@AVES=?") Then
                        _rigaLetta = "@AVES=LOCALENC"
                    End If
                    _testoClipboard &= RTrim(_rigaLetta) & vbCrLf
                End If
            Loop
        End Using
        
        ' elimina l'ultimo vbcrlf e sostituisce @NOME che non è un parametro ammesso in report
        _testoClipboard = Replace(_testoClipboard, "@NOME", "@NOMD")
        ' An empty file leaves the text empty, so the length here is -2 and Mid throws.
        _testoClipboard = Mid(_testoClipboard, 1, Len(_testoClipboard) - 2)    
        Timer1.Enabled = True
    End Sub

    ' ------------------------------------------------- 
    ' Alla chiusura del form termina l'applicazione

    Private Sub frmMessage_FormClosed(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        _routineCorrente = Me.Name & " - Form_Unload"
        ' Closing the form ends the whole program.
        Application.Exit()
    End Sub

    ' ------------------------------------------------- 
    ' Controlla se in Clipboard  è presente la @AVES=
    ' Terminato chiude il programma

    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        Dim nTentativi As Integer
        Dim clipboardVal As String

        ' The timer is stopped first so the tick runs once; the DoEvents calls below would
        ' otherwise let further ticks start nested waits.
        Timer1.Enabled = False
        Application.DoEvents()
        ' inizializza la clipBoard
        Clipboard.SetText(_testoClipboard)
        On Error GoTo ErroreTrappato

        nTentativi = 0
InizioCiclo:
        Do
            Application.DoEvents()
            ' 600 tries with a 500 ms pause each give up after about five minutes, leaving the
            ' request file in place.
            If nTentativi >= 600 Then
                Application.Exit()
                Exit Sub
            End If
            clipboardVal = Clipboard.GetText()
            ' An empty clipboard goes to the handler, which waits and counts a try like a normal
            ' pass.
            If clipboardVal = "" Then Err.Raise(521)
            ' Both expected replies are exactly 14 characters long; any other text keeps the wait
            ' going.
            If Len(clipboardVal) >= 14 AndAlso clipboardVal.Substring(0, 6) = "@AVES=" Then
                Select Case clipboardVal.Substring(0, 14)
                    Case "@AVES=ARCHIVIA"  'Completata Archiviazione
                        'verifica l'esistenza del file temporaneo
                        If Dir(NomeFile) <> "" Then Kill(NomeFile)
                        Application.Exit()
                        Exit Sub
                    Case "@AVES=ANNULLAT"  'annullato
                        Application.Exit()
                        Exit Sub
                End Select
            End If
            Application.DoEvents()
            System.Threading.Thread.Sleep(500)
            nTentativi += 1
        Loop

ErroreTrappato:
        If Err.Number = 521 OrElse TypeOf Err.GetException() Is System.Runtime.InteropServices.ExternalException Then
            ' Errore legato al BlockingError della ClipBoard
            Application.DoEvents()
            System.Threading.Thread.Sleep(500)
            nTentativi += 1
            Resume InizioCiclo
        End If
        ' Any other error shows a message and leaves the form open with the wait stopped.
        MsgBox("Routine " & _routineCorrente & Chr(13) & _
            " Errore N." & Err.Number & " " & Err.Description)

    End Sub

End Class
