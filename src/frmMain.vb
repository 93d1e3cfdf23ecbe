Option Explicit On

Imports System
Imports System.IO
Imports System.Math
Imports System.Threading
Imports System.Windows.Forms
Imports Microsoft.VisualBasic
Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports System.Reflection
Imports System.collections.ObjectModel
Imports System.Xml.XPath

Imports System.Xml.Serialization
Imports System.Drawing


Public Class frmMain

    ''' <summary>
    ''' Caption for every message box, built in the Load handler from the executing assembly's name
    ''' followed by its version in parentheses.
    ''' </summary>
    Private m_titoloFinestre As String

    ' ************************************************************************************************
    ' *                                                   VARIABILI STATICHE
    ' ************************************************************************************************
    Private nomeFile As String = ""
    Private password As String = ""
    Private flagLocale As Boolean = False

    ''' <summary>
    ''' Path of the file that gets zipped. While it is empty nothing is archived, and the byte-array
    ''' handler clears it on a write failure.
    ''' </summary>
    Private destFile As String = ""
    ''' <summary>
    ''' Name of the first dropped file reported by clipManager. Once it is set, later drop events
    ''' are ignored, and it is shown in the final message.
    ''' </summary>
    Private originalFileName As String = ""

    Private soloCopia As String = ""
    ' ************************************************************************************************
    ' *                                                   FUNZIONI
    ' ************************************************************************************************

    Private WithEvents clipManager As New Aves.AvesClipboard.Manager


    Private Sub frmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim nc As New System.Reflection.AssemblyName(System.Reflection.Assembly.GetExecutingAssembly().GetName().FullName)
        Dim testoInRichiesta As Boolean
        Dim immagine As Integer
        Dim fileAutomatico As Boolean = False
        Dim testo As Integer
        Dim importaDati As Boolean = False
        Dim i As Integer
        Dim cmdLine As String
        Dim conta As Integer
        Dim posizione As Integer
        Dim f As Integer
        Dim xx As Integer
        Dim percorso As String = ""

        m_titoloFinestre = nc.Name & " (" & nc.Version.ToString & ")"

        cmdLine = ""

        Dim cmdLine1() As String


        Dim temp As String
        Dim stamoImportando As Boolean
        Dim ss As String
        Dim formMessage As frmMessage
        Dim fileCopiato As Integer
        Dim testoRichiesta As String = ""
        Dim saveat As String
        Dim readLine As String = ""
        Dim imageToSave As System.Drawing.Image
        Dim messaggio As String


        Try
            ' The raw command string is split on spaces. A single token means no extra arguments,
            ' so it is treated as a copy configuration for CopiaFile and the process ends. An
            ' empty command line yields one empty token and also ends at once.
            cmdLine1 = Split(Microsoft.VisualBasic.Command(), " ")

            ' Controllo se anche arrivato un nome file
            If UBound(cmdLine1) = 0 Then
                If cmdLine1(0) <> "" Then
                    CopiaFile(cmdLine1(0))
                End If
                End
            End If
            ' The line is rebuilt from the parsed arguments joined by single spaces, which drops
            ' any quotes around paths.
            For i = 1 To Environment.GetCommandLineArgs.Length - 1
                cmdLine = cmdLine & Environment.GetCommandLineArgs(i) & " "
            Next
            cmdLine = cmdLine.Trim
            Dim cmdLineOriginale As String = cmdLine
            ' Markers are searched in an upper-cased copy, while cmdLineOriginale keeps the
            ' password's case.
            cmdLine = cmdLine.ToUpper
            ' IndexOf is 0-based and gives -1 when absent, so ".TMP" is used only when ".AVE" is
            ' missing. The later "> 0" test also needs at least one character before the
            ' extension.
            If InStr(cmdLine, ".AVE") <> 0 Then
                posizione = cmdLine.IndexOf(".AVE")
            Else
                posizione = cmdLine.IndexOf(".TMP")
            End If

            ' The control file name is the text before " @LOCALE". InStr is 1-based, so
            ' subtracting 2 also drops the separating space: "C:\A.AVE @LOCALE" gives InStr 10 and
            ' Mid(1, 8) = "C:\A.AVE".
            If cmdLine.IndexOf("@LOCALE") > 0 Then
                flagLocale = False
                nomeFile = Mid(cmdLine, 1, InStr(cmdLine, "@LOCALE") - 2)

                ' The file is searched for "@TESTO" (any case) or a line starting with "@AUTO". If
                ' neither is found, the user is asked to copy the file by hand; either way
                ' flagLocale ends up true.
                Using s1 As IO.StreamReader = My.Computer.FileSystem.OpenTextFileReader(nomeFile)
                    Do While s1.EndOfStream = False
                        readLine = s1.ReadLine()
                        If (readLine.ToUpper = "@TESTO") Or (readLine.StartsWith("@AUTO")) Then
                            flagLocale = True
                            Exit Do
                        End If
                    Loop
                End Using
                If flagLocale = False Then
                    readLine = ""
                    MessageBox.Show("Copia il file che vuoi archiviare", m_titoloFinestre, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                End If

                flagLocale = True
                ' Clearing here means the polling loop only sees content placed on the clipboard
                ' after start-up.
                Clipboard.Clear()

            ElseIf posizione > 0 Then

                ' posizione is 0-based, so the extension's dot is at Mid position posizione+1.
                ' Adding 6 skips the four extension characters and one space. For "X.AVE pw",
                ' posizione is 1, the password is Mid(..., 7) = "pw", and the name is Mid(1, 5) =
                ' "X.AVE" in upper case.
                password = Mid(cmdLineOriginale, posizione + 6)
                nomeFile = Mid(cmdLine, 1, posizione + 4)

            Else
                flagLocale = True
            End If
            '
            ' Controllo se il file specificato sia una locale
            '
            If nomeFile <> "" Then
                ' A control file containing exactly "@AVES=LOCALE" or "@AVES=LOCALENC" is handed
                ' to frmMessage, and the process ends when that dialog closes.
                Using s2 As IO.StreamReader = My.Computer.FileSystem.OpenTextFileReader(nomeFile)
                    Do While s2.EndOfStream = False
                        readLine = s2.ReadLine()
                        If (readLine = "@AVES=LOCALE") Or (readLine = "@AVES=LOCALENC") Then
                            stamoImportando = True
                            Exit Do
                        End If
                    Loop
                End Using
            End If

            If stamoImportando = True Then
                formMessage = New frmMessage
                formMessage.NomeFile = nomeFile
                formMessage.ShowDialog()
                End
            End If


            ' ----------------------------------
            readLine = ""
            ' Without a control file nothing else runs and the form just closes.
            If nomeFile = "" Then
            Else
                Using s3 As IO.StreamReader = My.Computer.FileSystem.OpenTextFileReader(nomeFile)
                    Do While s3.EndOfStream = False
                        readLine = s3.ReadLine()
                        ' The first six characters select the directive. "@TESTO" and "@IMPOR" are
                        ' six-character prefixes, so any line beginning with them matches.
                        ss = Mid(readLine, 1, 6)

                        Select Case ss
                            Case "@PERC="
                                ' "@PERC=" resets the base folder and ensures it ends with a
                                ' separator. A "@DATA=" line only appends to the current value, so
                                ' it must come after "@PERC=" or it is overwritten.
                                percorso = readLine.Substring(6)
                                If percorso.EndsWith(Path.DirectorySeparatorChar) = False Then
                                    percorso = percorso & Path.DirectorySeparatorChar
                                End If

                                If Directory.Exists(percorso) = False Then
                                    Directory.CreateDirectory(percorso)
                                End If
                            Case "@NOMD=", "@NOME="
                                ' The name from the file replaces the command-line name; it
                                ' becomes the stem of the temp files and the zip, and the source
                                ' of the password.
                                nomeFile = readLine.Substring(6)
                                password = passwordKEY(nomeFile)
                            Case "@AUTO="
                                ' "@AUTO=" supplies a ready file. Clipboard polling, the result
                                ' message box and deletion of destFile are all skipped in this
                                ' mode.
                                destFile = readLine.Substring(6)
                                Clipboard.Clear()
                                fileAutomatico = True
                            Case "@TESTO"
                                ' From here on, every line that matches no directive is collected
                                ' as request text, each line ending with LF.
                                testoInRichiesta = True

                            Case "@DATA="
                                percorso = percorso & readLine.Substring(6) & Path.DirectorySeparatorChar
                                If Directory.Exists(percorso) = False Then
                                    Directory.CreateDirectory(percorso)
                                End If

                            Case "@IMPOR"
                                importaDati = True

                            Case Else
                                If testoInRichiesta = True Then
                                    testoRichiesta = testoRichiesta & readLine & vbLf
                                End If
                        End Select

                    Loop
                End Using
                ' The collected text becomes "<name>.TXT" in the temp folder. Unless "@AUTO=" was
                ' given, the polling below can still replace destFile.
                If testoInRichiesta Then
                    destFile = DG_GetTempPath() & nomeFile & ".TXT"

                    Using writeFile As System.IO.StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(destFile, False)
                        writeFile.Write(testoRichiesta)
                    End Using
                End If


                ' Both a target folder and a name are required; otherwise the process ends without
                ' archiving.
                If (percorso = "") Or (nomeFile = "") Then
                    End
                End If

                readLine = ""


                '
                ' Controllo se il file è LOCALE allora il contatore è a 1 altrimenti i file sono aperti a tempo
                '
                If flagLocale Then
                    ' 60000 passes with a 50 ms pause each make a wait of at least 3,000,000 ms
                    ' (about 50 minutes) for clipboard content. A count of 1 gives a single check.
                    conta = 60000
                Else
                    conta = 1
                End If

                If (fileAutomatico = False) Then
                    For xx = 1 To conta
                        Try
                            ' A result of 1 is counted as a copied file and ends polling. The
                            ' short sleep and DoEvents let pending messages run before leaving the
                            ' loop.
                            f = clipManager.GetClipboard()

                            If f = 1 Then
                                'copia distrugun file
                                fileCopiato = 1
                                Thread.Sleep(200)
                                Application.DoEvents()
                                Exit For
                            End If
                        Catch
                            ' A failure in the clipboard manager is treated as "no file", so the
                            ' text and image checks below still run.
                            f = 0
                            fileCopiato = 0
                        End Try


                        If f = 0 Then
                            ' Text takes precedence over an image. Any earlier temp file with the
                            ' same name is deleted first so it is replaced.
                            If Clipboard.ContainsText() Then
                                temp = Clipboard.GetText()
                                If File.Exists(DG_GetTempPath() & nomeFile & ".TXT") Then
                                    File.Delete(DG_GetTempPath() & nomeFile & ".TXT")
                                End If

                                Using sw3 As System.IO.StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(DG_GetTempPath() & nomeFile & ".TXT", False)
                                    sw3.Write(temp)
                                End Using
                                testo = 1
                                destFile = DG_GetTempPath() & nomeFile & ".TXT"
                                Exit For

                            ElseIf Clipboard.ContainsImage() Then
                                imageToSave = Clipboard.GetImage()
                                If File.Exists(DG_GetTempPath() & nomeFile & ".BMP") Then
                                    File.Delete(DG_GetTempPath() & nomeFile & ".BMP")
                                End If

                                imageToSave.Save(DG_GetTempPath() & nomeFile & ".BMP")
                                immagine = 1
                                destFile = DG_GetTempPath() & nomeFile & ".BMP"
                                Exit For
                            End If
                        End If
                        ' The pause plus DoEvents keeps the form responsive between polls.
                        Thread.Sleep(50)
                        Application.DoEvents()
                    Next
                End If

                If (destFile <> "") Then
                    ' The zip is named after nomeFile without its extension and placed in
                    ' percorso. An existing zip is deleted so it is fully replaced.
                    saveat = percorso & Path.GetFileNameWithoutExtension(nomeFile) & ".zip"

                    If (File.Exists(saveat) = True) Then
                        File.Delete(saveat)
                    End If
                    ZipManager.ZipFile(destFile, saveat, password.Trim)

                    messaggio = "Documento archiviato:" & vbCrLf

                    ' The message names only the kind of content that was captured.
                    If fileCopiato > 0 Then
                        messaggio = messaggio & "FILE: " & originalFileName
                    End If

                    If immagine > 0 Then
                        messaggio = messaggio & "IMMAGINE"
                    End If

                    If testo > 0 Then
                        messaggio = messaggio & "TESTO"
                    End If

                    If Not fileAutomatico Then
                        MsgBox(messaggio, MsgBoxStyle.Information)
                    End If
                    Clipboard.Clear()

                    If flagLocale Then
                        ' In local mode, this text is left on the clipboard after archiving.
                        Clipboard.SetText("@AVES=ARCHIVIA")
                    End If

                    If importaDati Then
                        importaXLS(destFile)
                    End If

                    ' Only captured temp files are deleted; an "@AUTO=" file is left in place.
                    If (fileAutomatico = False) Then
                        If File.Exists(destFile) Then
                            File.Delete(destFile)
                        End If
                    End If
                End If
            End If

            ' Close is reached only without an exception; on error the message below is shown and
            ' the form stays open.
            Me.Close()
        Catch e1 As Exception
            MessageBox.Show("Errore non specificato durante l'operazione di copia" & vbCrLf & e1.Message, Me.m_titoloFinestre, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub CopiaFile(ByVal NameFileToRead As String)
        Dim s2 As IO.StreamReader
        Dim riga As String = ""
        Dim int As Integer
        Dim f As Integer


        '
        ' Leggi configurazione file
        '
        s2 = New System.IO.StreamReader(NameFileToRead)

        Do While s2.EndOfStream = False
            riga = s2.ReadLine()

            Select Case Mid(riga, 1, 5)
                Case "@COPI"
                    soloCopia = Trim(Mid(riga, 7))
            End Select
        Loop
        s2.Close()

        ' With no target the user is told, but execution continues, so a dropped file goes to the
        ' temp folder instead.
        If soloCopia = "" Then
            MessageBox.Show("Nessun file da copiare.", m_titoloFinestre)
        End If

        Try
            ' Any exception from the clipboard manager here is reported and ends the process.
            f = clipManager.GetClipboard()

            If f = 1 Then
                'copia distrugun file
                int = 1
                Thread.Sleep(200)
                Application.DoEvents()
            End If
        Catch ex As Exception
            MessageBox.Show("Si è verificato un errore durante la copia del file '" & soloCopia & "'." & Environment.NewLine & ex.Message, m_titoloFinestre, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End
        End Try

    End Sub


    Private Sub clipManager_DroppedByteArrayAvailable(ByVal sender As Object, ByVal filename As String, ByVal bytes() As Byte) Handles clipManager.DroppedByteArrayAvailable
        Try
            If (originalFileName = "") Then
                originalFileName = filename
                nomeFile = System.IO.Path.GetFileNameWithoutExtension(nomeFile)

                If (soloCopia <> "") Then
                    ' Copia da destinazione
                    destFile = soloCopia
                Else
                    destFile = DG_GetTempPath()
                    destFile = destFile & IO.Path.GetFileName(originalFileName)
                End If

                If File.Exists(destFile) Then
                    IO.File.Delete(destFile)
                End If
                My.Computer.FileSystem.WriteAllBytes(destFile, bytes, False)
            End If
        Catch ex As Exception
            ' Clearing destFile makes the Load handler skip the zip step.
            destFile = ""
            MessageBox.Show("Errore durante il salvataggio del file temporaneo." & Environment.NewLine + "Impossibile proseguire con l'operazione di copia", m_titoloFinestre, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End Try
    End Sub
    ' Routine che recupera il nome File togliendo il path
    Private Function TrovaNome(ByVal Nome As String) As String
        Dim ss As String
        Dim i As Integer
        Dim lettera As String

        ss = ""
        ' Scans backwards from the last character until a slash or backslash. Setting i to 0 ends
        ' the loop, so "C:\dir\a.xls" gives "a.xls", and a string with no separator is returned
        ' whole.
        For i = Len(Nome) To 1 Step -1
            lettera = Mid(Nome, i, 1)
            If lettera = "/" Or lettera = "\" Then
                i = 0
            Else
                ss = lettera & ss
            End If
        Next i
        TrovaNome = ss
    End Function

    Private Sub importaXLS(ByVal FileXLS As String)
        Dim app As Object = Nothing
        Dim result As String
        Try

            ' Late-bound Excel automation opens the captured file and saves a copy in the temp
            ' folder. The name's last four characters are replaced by ".TXT", which assumes a
            ' three-letter extension.
            app = CreateObject("Excel.Application")
            app.Workbooks.Open(FileXLS)
            result = TrovaNome(FileXLS)
            result = Mid(result, 1, Len(result) - 4) & ".TXT"
            app.ActiveWorkbook.SaveAs(DG_GetTempPath() & result, 20)

        Catch ex As Exception
            MessageBox.Show("Errore " & ex.ToString & vbCrLf & "Impossibile importare i dati.", m_titoloFinestre, MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally

            ' The workbook is closed without saving and Excel is quit even after a failure, so no
            ' Excel process is left running.
            If Not (app Is Nothing) Then
                If Not (app.ActiveWorkbook Is Nothing) Then app.ActiveWorkbook.Close(False)
                app.Quit()
            End If
            app = Nothing

        End Try
    End Sub

    ''' <summary>
    ''' Builds a key from positions 1 to 15 of the name. Each non-space character is upper-cased and
    ''' its code shifted by an offset chosen by position, and spaces are skipped. For example, "AB"
    ''' at positions 1 and 2 gives 65+34=99 "c" and 66+15=81 "Q".
    ''' </summary>
    Private Function passwordKEY(ByVal file As String) As String
        ' **********************************************************************************
        ' *                                                   VARIABILI LOCALI
        ' **********************************************************************************

        Dim indice As Integer
        Dim spostamento As Integer
        Dim chiave As String

        chiave = ""

        For indice = 1 To 15

            spostamento = 5
            Select Case indice
                Case 3, 4, 8, 11
                    spostamento = -4
                Case 2, 5, 10, 12, 13
                    spostamento = 15
                Case 1, 6, 7, 9, 14, 15
                    spostamento = 34
            End Select

            If (Mid(file, indice, 1) <> " ") Then
                chiave = chiave & Chr(Asc(UCase(Mid(file, indice, 1))) + spostamento)
            End If
        Next indice

        Return chiave

    End Function

    ''' <summary>
    ''' Returns the parent of the current directory plus "temp\", so "C:\app\bin" gives
    ''' "C:\app\temp\". Setting i to 1 stops the backwards scan at the last backslash. The folder is
    ''' not created here, and a path with no backslash gives "".
    ''' </summary>
    Private Function DG_GetTempPath() As String
        ' ----------------------------------------------------------
        ' Descrizione:      Funzione che restituisce il path per i file temp
        ' Parametri:        Nessuno
        ' Ritorno:          Stringa con il path per i file temp
        ' ----------------------------------------------------------

        Dim rtn As String
        Dim i As Integer
        Dim temp As String
        Dim posizione As Integer

        temp = Environment.CurrentDirectory
        posizione = 0
        For i = Len(temp) To 1 Step -1
            If (Mid(temp, i, 1) = "\") Then
                posizione = i
                i = 1
            End If
        Next

        rtn = ""

        If (posizione > 0) Then
            Return (temp.Substring(0, posizione) & "temp\")
        Else
            Return ""
        End If


    End Function

End Class
