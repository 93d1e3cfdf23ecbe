''' <summary>
''' Creates the main form and runs the application's message loop until that form closes.
''' </summary>
Module StartUp

    Public Sub Main()
        Dim formMain As New frmMain()
        formMain.Visible = False
        Application.Run(formMain)
    End Sub

End Module
