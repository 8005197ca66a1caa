Imports FunzioniComuni
Imports Xunit

Public Class FunzioniComuniTests

    <Fact>
    Public Sub PasswordRoundTrip()
        Dim Scrittura As New GestioneSicurezza
        ' DecryptFile fills dtArchivio, which must already hold a row 0 to receive the password.
        Scrittura.DecryptFile()
        ' Non-ASCII and punctuation characters, so the round trip through EncryptFile and a second
        ' instance is tested on more than plain letters.
        Scrittura.dtArchivio.Rows(0).Item("Password") = "Segretà!1"
        Scrittura.EncryptFile()

        Dim Lettura As New GestioneSicurezza
        Lettura.DecryptFile()
        Assert.Equal("Segretà!1", Lettura.dtArchivio.Rows(0).Item("Password"))
    End Sub

    <Fact>
    Public Sub ChangeFileDatesKeepsCreationDate()
        Dim Percorso As String = IO.Path.GetTempFileName()
        Dim Creazione As New DateTime(2020, 1, 2, 3, 4, 5)
        IO.File.SetCreationTime(Percorso, Creazione)
        IO.File.WriteAllText(Percorso, "riscritto")
        Call New GestioneFiles().File.ChangeFileDates(Percorso)
        ' ChangeFileDates must set the last write time back to the creation time, which the
        ' rewrite left unchanged.
        Assert.Equal(IO.File.GetCreationTime(Percorso), IO.File.GetLastWriteTime(Percorso))
        IO.File.Delete(Percorso)
    End Sub

    <Fact>
    Public Sub DeleteOfMissingFolderIsSilent()
        Dim Percorso As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString())
        Dim Files As New GestioneFiles
        ' Delete of a folder that does not exist must not throw; the second Delete must remove a
        ' folder that holds nested subfolders.
        Files.Directory.Delete(Percorso)
        Files.Directory.Create(IO.Path.Combine(Percorso, "a", "b"))
        Files.Directory.Delete(Percorso)
        Assert.False(IO.Directory.Exists(Percorso))
    End Sub

End Class

