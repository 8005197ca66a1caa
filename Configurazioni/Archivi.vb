Imports FunzioniComuni

''' <summary>
''' The list of archives (ID, Descrizione) in Archivi.xml under PercorsoFilesXML, read on first use.
''' Archive 0, the main one (text 752), is always in the list.
''' </summary>
Public Class Archivi
    Public Property ConfigurazioniSoftware As ConfigurazioniSoftware
    Private ReadOnly FunzioniFiles As New GestioneFiles
    Private _dtArchivio As DataTable

    Public ReadOnly Property FileArchivio As String
        Get
            Return ConfigurazioniSoftware.PercorsoFilesXML & "Archivi.xml"
        End Get
    End Property

    Public ReadOnly Property dtArchivio As DataTable
        Get
            If _dtArchivio Is Nothing Then
                _dtArchivio = New DataTable
                _dtArchivio.Columns.Add("ID", GetType(Integer))
                _dtArchivio.Columns.Add("Descrizione", GetType(String))
                If FunzioniFiles.File.TestaEsistenza(FileArchivio) Then ConfigurazioniSoftware.FastOpenXml({_dtArchivio}.ToList, FileArchivio)
                If _dtArchivio.Select("ID = 0").Length = 0 Then _dtArchivio.Rows.Add(0, ConfigurazioniSoftware.DescrizioniInLingua(752))
            End If
            Return _dtArchivio
        End Get
    End Property

    Public Sub SaveTable()
        ConfigurazioniSoftware.SalvaXml(dtArchivio, FileArchivio)
    End Sub

    ''' <summary>
    ''' The archives by ID; without IncludiCorrente the current archive is left out, with
    ''' ConRigaVuota an empty item comes first.
    ''' </summary>
    Public Function Load(ByVal IncludiCorrente As Boolean, Optional ByVal ConRigaVuota As Boolean = False) As List(Of GenericListClass)
        Dim Lista As New List(Of GenericListClass)
        If ConRigaVuota Then Lista.Add(New GenericListClass With {.ID = -1, .Descrizione = String.Empty})
        For Each r As DataRow In dtArchivio.Select(String.Empty, "ID")
            If IncludiCorrente OrElse CInt(r("ID")) <> ConfigurazioniSoftware.CurrentArchiveID Then
                Lista.Add(New GenericListClass With {.ID = CInt(r("ID")), .Descrizione = r("Descrizione").ToString})
            End If
        Next
        Return Lista
    End Function

    ''' <summary>
    ''' The archive with that ID, or Nothing.
    ''' </summary>
    Public Function GetByID(ByVal ID As Integer) As GenericListClass
        For Each Archivio As GenericListClass In Load(True)
            If Archivio.ID = ID Then Return Archivio
        Next
        Return Nothing
    End Function
End Class
