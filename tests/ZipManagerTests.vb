Imports ICSharpCode.SharpZipLib.Zip

Public Class ZipManagerTests

    <Fact>
    Public Sub UnzipSkipsEntriesThatClimbOutAndMakesFolders()
        Dim zip As String = Path.Combine(NewFolder(), "a.zip")
        Using zipStream As New ZipOutputStream(File.Create(zip))
            ' The middle entry's name climbs one folder above the destination.
            For Each entry As String In {"sub/a.txt", "../fuori.txt", "b.txt"}
                zipStream.PutNextEntry(New ZipEntry(entry))
                zipStream.Write(New Byte() {65, 66}, 0, 2)
            Next
        End Using
        Dim parent As String = NewFolder()
        ' The destination ends with a separator, as Unzipped in the test module also passes it.
        Dim dest As String = Path.Combine(parent, "dest") & Path.DirectorySeparatorChar
        Directory.CreateDirectory(dest)

        ' Unzip returns 3, counting the climbing entry too, creates the sub folder and writes
        ' nothing into the parent.
        Assert.Equal(3, ZipManager.Unzip(zip, dest))
        Assert.Equal({65, 66}, File.ReadAllBytes(Path.Combine(dest, "sub", "a.txt")))
        Assert.True(File.Exists(Path.Combine(dest, "b.txt")))
        Assert.False(File.Exists(Path.Combine(parent, "fuori.txt")))
    End Sub

    <Fact>
    Public Sub ZipFileMakesNothingForAMissingInput()
        Dim zip As String = Path.Combine(NewFolder(), "a.zip")

        ' A missing input gives 0 and leaves no zip behind.
        Assert.Equal(0, ZipManager.ZipFile(Path.Combine(NewFolder(), "manca.txt"), zip))
        Assert.False(File.Exists(zip))
    End Sub

End Class
