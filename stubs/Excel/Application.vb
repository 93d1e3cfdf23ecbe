' Stand-in for Excel, a host program these machines lack. CreateObject("Excel.Application") finds
' this class by its full name when Excel.dll lies beside the exe. It holds only the members that
' importaXLS calls, and keeps a workbook as CSV.
Imports System.IO
Imports Microsoft.VisualBasic.FileIO

Public Class Application

    Public ReadOnly Property Workbooks As New Workbooks(Me)

    Public Property ActiveWorkbook As Workbook

    ' Ends the application; a workbook still open is closed unsaved.
    Public Sub Quit()
        ActiveWorkbook = Nothing
    End Sub

End Class

Public Class Workbooks

    Private ReadOnly _application As Application

    Public Sub New(ByVal application As Application)
        _application = application
    End Sub

    ' Makes the file the active workbook.
    Public Function Open(ByVal filename As String) As Workbook
        If Not File.Exists(filename) Then Throw New FileNotFoundException("Impossibile trovare il file.", filename)
        _application.ActiveWorkbook = New Workbook(_application, filename)
        Return _application.ActiveWorkbook
    End Function

End Class

Public Class Workbook

    ' The format number importaXLS passes for tab-delimited text.
    Private Const tabDelimitedText As Integer = 20

    Private ReadOnly _application As Application
    Private ReadOnly _filename As String

    Public Sub New(ByVal application As Application, ByVal filename As String)
        _application = application
        _filename = filename
    End Sub

    ' Writes the rows of the CSV workbook with tab-separated fields; the only format kept is text.
    Public Sub SaveAs(ByVal filename As String, ByVal fileFormat As Integer)
        If fileFormat <> tabDelimitedText Then Throw New NotSupportedException("Formato non gestito: " & fileFormat)
        Using parser As New TextFieldParser(_filename), writer As New StreamWriter(filename, False)
            parser.SetDelimiters(",")
            Do While Not parser.EndOfData
                writer.WriteLine(String.Join(vbTab, parser.ReadFields()))
            Loop
        End Using
    End Sub

    Public Sub Close(ByVal saveChanges As Boolean)
        _application.ActiveWorkbook = Nothing
    End Sub

End Class
