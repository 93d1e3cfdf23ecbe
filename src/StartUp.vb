Module StartUp

    Public Sub Main()
        Dim frmMainModule As New frmMain()
        frmMainModule.Visible = False
        ' Runs the message loop on this form until the program exits.
        Application.Run(frmMainModule)
    End Sub

End Module
