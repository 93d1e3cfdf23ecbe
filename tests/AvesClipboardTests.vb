Imports System.Collections.Specialized

Public Class AvesClipboardTests

    ''' <summary>
    ''' xUnit builds a new instance for each test, so this list starts empty in every test.
    ''' </summary>
    Private ReadOnly dropped As New List(Of String)

    Private Sub Collect(ByVal sender As Object, ByVal filename As String, ByVal bytes() As Byte)
        ' Records each event as the file name, "=", then the bytes in decimal joined by commas, so
        ' a file holding bytes 1 and 2 becomes its path followed by "=1,2".
        dropped.Add(filename & "=" & String.Join(",", bytes))
    End Sub

    <Fact>
    Public Sub HandsOnEachFileOfTheDropList()
        Dim first As String = Path.Combine(NewFolder(), "uno.pdf")
        Dim second As String = Path.Combine(NewFolder(), "due.xls")
        File.WriteAllBytes(first, New Byte() {1, 2})
        File.WriteAllBytes(second, New Byte() {3})
        Clipboard.SetFileDropList(New StringCollection() From {first, second})
        Dim manager As New Aves.AvesClipboard.Manager
        AddHandler manager.DroppedByteArrayAvailable, AddressOf Collect

        Assert.Equal(1, manager.GetClipboard())
        ' One call hands on both files, in drop-list order and each with its full contents.
        Assert.Equal({first & "=1,2", second & "=3"}, dropped)
    End Sub

    <Fact>
    Public Sub GivesNothingForTextAlone()
        Clipboard.SetText("solo testo")
        Dim manager As New Aves.AvesClipboard.Manager
        AddHandler manager.DroppedByteArrayAvailable, AddressOf Collect

        ' With only text on the clipboard the drop list is empty, so the call returns 0 without
        ' raising the event.
        Assert.Equal(0, manager.GetClipboard())
        Assert.Empty(dropped)
    End Sub

End Class
