Public Class GestioneFiles

    Public ReadOnly Property File As New FileClass
    Public ReadOnly Property Directory As New DirectoryClass

    Public Class FileClass
        Public Function TestaEsistenza(Percorso As String) As Boolean
            Return IO.File.Exists(Percorso)
        End Function

        Public Sub Delete(Percorso As String)
            If TestaEsistenza(Percorso) Then IO.File.Delete(Percorso)
        End Sub

        ''' <summary>
        ''' Dopo una riscrittura il file conserva la data di creazione e ne riprende le date di modifica e di accesso.
        ''' </summary>
        Public Sub ChangeFileDates(Percorso As String)
            Dim DataCreazione As DateTime = IO.File.GetCreationTime(Percorso)
            IO.File.SetLastWriteTime(Percorso, DataCreazione)
            IO.File.SetLastAccessTime(Percorso, DataCreazione)
        End Sub
    End Class

    Public Class DirectoryClass
        Public Sub Create(Percorso As String)
            IO.Directory.CreateDirectory(Percorso)
        End Sub

        Public Sub Delete(Percorso As String)
            If IO.Directory.Exists(Percorso) Then IO.Directory.Delete(Percorso, True)
        End Sub
    End Class

End Class
