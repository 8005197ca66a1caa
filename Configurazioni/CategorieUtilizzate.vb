Imports FunzioniComuni

''' <summary>
''' The categories already used in the current archive, with how many movements use each, kept in
''' PercorsoFilesDB like SpeseUtilizzate and EntrateUtilizzate. Changes stay in memory until
''' SaveTable.
''' </summary>
Public MustInherit Class CategorieUtilizzate(Of TCategoria As {CategoriaUtilizzataClass, New})
    Public Property ConfigurazioniSoftware As ConfigurazioniSoftware
    Private ReadOnly FunzioniFiles As New GestioneFiles
    Protected MustOverride ReadOnly Property NomeXml As String
    Public Property dtArchivio As New DataTable

    Public ReadOnly Property FileArchivio As String
        Get
            Return ConfigurazioniSoftware.PercorsoFilesDB & NomeXml
        End Get
    End Property

    Public Sub LoadTable()
        dtArchivio = New DataTable
        dtArchivio.Columns.Add("Categoria", GetType(String))
        dtArchivio.Columns.Add("Ricorrenze", GetType(Integer))
        If FunzioniFiles.File.TestaEsistenza(FileArchivio) Then ConfigurazioniSoftware.FastOpenXml({dtArchivio}.ToList, FileArchivio)
    End Sub

    ''' <summary>
    ''' Sorted by category; ShowAlsoBlank puts an empty item first, Ricarica reads the file again
    ''' (after a change of archive). The file is also read while the table is empty.
    ''' </summary>
    Public Function Load(ByVal ShowAlsoBlank As Boolean, ByVal Ricarica As Boolean) As List(Of TCategoria)
        If Ricarica OrElse dtArchivio.Rows.Count = 0 Then LoadTable()

        Dim Lista As New List(Of TCategoria)
        If ShowAlsoBlank Then Lista.Add(New TCategoria)
        For Each r As DataRow In dtArchivio.Select(String.Empty, "Categoria")
            Dim Dato As New TCategoria With {.Descrizione = r("Categoria").ToString}
            If r("Ricorrenze") IsNot DBNull.Value Then Dato.Ricorrenze = CInt(r("Ricorrenze"))
            Lista.Add(Dato)
        Next
        Return Lista
    End Function

    Public Sub SaveTable()
        ConfigurazioniSoftware.SalvaXml(dtArchivio, FileArchivio)
    End Sub

    ''' <summary>
    ''' Counts one more use of a non-blank category (trailing spaces trimmed).
    ''' </summary>
    Protected Sub AddCategoria(ByVal Categoria As String)
        If dtArchivio.Columns.Count = 0 Then LoadTable()
        Dim Nome As String = Categoria.TrimEnd
        If Nome.Length = 0 Then Exit Sub

        Dim Trovate As DataRow() = dtArchivio.Select("Categoria = '" & Nome.Replace("'", "''") & "'")
        If Trovate.Length = 0 Then
            dtArchivio.Rows.Add(Nome, 1)
        Else
            Trovate(0)("Ricorrenze") = If(Trovate(0)("Ricorrenze") Is DBNull.Value, 0, CInt(Trovate(0)("Ricorrenze"))) + 1
        End If
    End Sub
End Class

Public Class CategorieSpeseUtilizzate
    Inherits CategorieUtilizzate(Of CategoriaSpesaUtilizzataClass)

    Protected Overrides ReadOnly Property NomeXml As String = "CategorieSpeseUtilizzate.xml"

    Public Sub AddRicorrenza(ByVal ListaSpese As List(Of SpesaClass))
        For Each Spesa As SpesaClass In ListaSpese
            If Not Spesa.Elimina Then AddCategoria(Spesa.Categoria)
        Next
    End Sub
End Class

Public Class CategorieEntrateUtilizzate
    Inherits CategorieUtilizzate(Of CategoriaEntrataUtilizzataClass)

    Protected Overrides ReadOnly Property NomeXml As String = "CategorieEntrateUtilizzate.xml"

    Public Sub AddRicorrenza(ByVal ListaEntrate As List(Of EntrataClass))
        For Each Entrata As EntrataClass In ListaEntrate
            If Not Entrata.Elimina Then AddCategoria(Entrata.Categoria)
        Next
    End Sub
End Class

''' <summary>
''' One used category; Descrizione is the category name.
''' </summary>
Public Class CategoriaUtilizzataClass
    Public Property Descrizione As String = String.Empty
    Public Property Ricorrenze As Integer = 0
End Class

Public Class CategoriaSpesaUtilizzataClass
    Inherits CategoriaUtilizzataClass
End Class

Public Class CategoriaEntrataUtilizzataClass
    Inherits CategoriaUtilizzataClass
End Class
