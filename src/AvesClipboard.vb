Imports System.Collections.Specialized
Imports System.IO

Namespace Global.BraraNex.Aves.AvesClipboard

    ''' <summary>
    ''' Hands on each file of the clipboard's file-drop list as its name and bytes.
    ''' </summary>
    Public Class Manager

        Public Event DroppedByteArrayAvailable(ByVal sender As Object, ByVal filename As String, ByVal bytes() As Byte)

        ''' <summary>
        ''' Raises DroppedByteArrayAvailable once a file and returns 1; returns 0 when the clipboard
        ''' holds no file.
        ''' </summary>
        Public Function GetClipboard() As Integer
            Dim files As StringCollection = Clipboard.GetFileDropList()

            If files Is Nothing OrElse files.Count = 0 Then
                Return 0
            End If

            For Each filename As String In files
                RaiseEvent DroppedByteArrayAvailable(Me, filename, File.ReadAllBytes(filename))
            Next

            Return 1
        End Function

    End Class

End Namespace
