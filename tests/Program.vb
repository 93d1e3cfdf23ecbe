Imports System.Diagnostics
Imports System.Threading

' The clipboard is one for the whole display, so no two tests run at once.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs ArchiviaDoc as Aves does: its own process, in a working folder of its own, the request
''' named in upper case; and plays Aves' side of the clipboard with xsel.
''' </summary>
Module Program

    ' What passwordKEY makes of NAME, worked out by hand.
    Public Const NAME As String = "DOCUMENTO000001"
    Public Const PASSWORD As String = "f^?Q\gpPq?,??RS"

    Function NewFolder() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    Function Start(ByVal folder As String, ByVal arguments As String, ByVal ParamArray request() As String) As Process
        File.WriteAllLines(Path.Combine(folder, arguments.Split(" "c)(0)), request)
        Dim info As New ProcessStartInfo("mono", """" & GetType(ZipManager).Assembly.Location & """ " & arguments)
        info.WorkingDirectory = folder
        info.UseShellExecute = False
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        Return Process.Start(info)
    End Function

    ' True when the program ends by itself within 30 seconds; else it is ended here.
    Function Ended(ByVal program As Process) As Boolean
        If program.WaitForExit(30000) Then Return True
        program.Kill()
        Return False
    End Function

    ' The one file in the zip, once the zip can be read; then ends the program, which may be
    ' showing its message.
    Function Unzipped(ByVal zip As String, ByVal program As Process, Optional ByVal zipPassword As String = PASSWORD) As Byte()
        Dim dest As String = NewFolder() & Path.DirectorySeparatorChar
        Try
            For i As Integer = 1 To 300
                Try
                    If File.Exists(zip) AndAlso ZipManager.Unzip(zip, dest, zipPassword) = 1 Then
                        Return File.ReadAllBytes(Directory.GetFiles(dest)(0))
                    End If
                Catch ex As Exception
                End Try
                Thread.Sleep(100)
            Next
            Throw New TimeoutException("No zip at " & zip)
        Finally
            If Not program.HasExited Then program.Kill()
            program.WaitForExit()
        End Try
    End Function

    ' xsel -b with these arguments; -i takes the input and keeps serving it in the background.
    Function Xsel(ByVal arguments As String, Optional ByVal input As String = Nothing) As String
        Dim info As New ProcessStartInfo("xsel", "-b " & arguments)
        info.UseShellExecute = False
        info.RedirectStandardInput = input IsNot Nothing
        info.RedirectStandardOutput = input Is Nothing
        Using xselProcess As Process = Process.Start(info)
            If input IsNot Nothing Then
                xselProcess.StandardInput.Write(input)
                xselProcess.StandardInput.Close()
                xselProcess.WaitForExit()
                Return ""
            End If
            Return xselProcess.StandardOutput.ReadToEnd()
        End Using
    End Function

End Module
