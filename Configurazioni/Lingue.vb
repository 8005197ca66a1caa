''' <summary>
''' The languages of the texts file; Descrizione is the value kept in LinguaUtente.
''' </summary>
Public Class Lingue
    Public Property ConfigurazioniSoftware As ConfigurazioniSoftware

    Public Function Load() As List(Of GenericListClass)
        Dim Lista As New List(Of GenericListClass)
        For Each Lingua As String In ConfigurazioniSoftware.Testi.Keys
            Lista.Add(New GenericListClass With {.ID = Lista.Count, .Descrizione = Lingua})
        Next
        Return Lista
    End Function
End Class
