Imports System.Reflection
Imports Configurazioni
Imports Xunit

''' <summary>SpeseControlla.Controlla, aperta come dal lanciatore.</summary>
Public Class SpeseControllaTests

    ''' <summary>
    ''' Builds an expense from the given values, with ID -1 and DataOld equal to Data.
    ''' </summary>
    Friend Shared Function Spesa(Data As Date, Descrizione As String, Importo As Double, Categoria As String, Optional Pagato As Boolean = False) As SpesaClass
        Return New SpesaClass With {.ID = -1, .Data = Data, .DataOld = Data, .Descrizione = Descrizione, .Consuntivo = Importo, .Categoria = Categoria, .Pagato = Pagato}
    End Function

    ''' <summary>Clic del mouse sulla cella (riga della vista, colonna data) della griglia.</summary>
    Friend Shared Sub Clic(Griglia As MyDataGrid, Colonna As C1.Win.C1TrueDBGrid.C1DataColumn, Riga As Integer)
        ' Raises CellClick through the protected DataGridView.OnCellClick, as a mouse click would.
        ' The column index comes from Columns.IndexOf, and the row is a row of the bound view.
        ' SpeseGestioneTests reuses this helper.
        GetType(DataGridView).GetMethod("OnCellClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Griglia, {New DataGridViewCellEventArgs(Griglia.Columns.IndexOf(Colonna), Riga)})
    End Sub

    ''' <summary>
    ''' With a 10-day window, Luce (due in 2 days) and the monthly Affitto plan (next on day 5) are
    ''' listed in that order. Gas, due in 20 days, is left out.
    ''' </summary>
    <Fact>
    Public Sub ListsWhatIsDueWithinTheDaysAndSavesTheTickedOneAsPaid()
        Dim cfg As ConfigurazioniSoftware = ConfigurazioniTests.NuovaConfigurazione()
        Dim Luce = Spesa(Today.AddDays(2), "Luce", 40, "Casa")
        Luce.Allegati.Add(New AllegatoMovimentoClass With {.Descrizione = "Bolletta", .FileName = "luce.pdf"})
        ' Both one-off expenses are saved together, and only Luce carries an attachment.
        Call New Configurazioni.Spese With {.ConfigurazioniSoftware = cfg}.Save({Luce, Spesa(Today.AddDays(20), "Gas", 30, "Casa")}.ToList)
        Dim Movimenti As New MovimentiConfigura With {.ConfigurazioniSoftware = cfg}
        Movimenti.LoadTable()
        Movimenti.dtArchivio.Rows.Add(CInt(TipoMovimentoClass.Spesa), 1, "Affitto", 500.0, "Casa", Today.AddDays(5), CInt(RipetizioneMovimentoClass.Mesi), 1, CInt(DataFineOpzioneClass.Nessuna), DBNull.Value)
        Movimenti.SaveTable()

        Using frm As New SpeseControlla.Controlla With {.ConfigurazioniSoftware = cfg}
            frm.Show()
            Application.DoEvents()
            ArchiviTests.Campo(Of MyNumericBox)(frm, "txtGiorni").Text = "10"
            ArchiviTests.Campo(Of MyButton)(frm, "btnVisualizza").PerformClick()
            Dim Griglia = ArchiviTests.Campo(Of MyDataGrid)(frm, "_gridControlla")
            Dim Vista As DataView = Griglia.DataSource
            Assert.Equal({"Luce", "Affitto"}, Vista.Cast(Of DataRowView).Select(Function(r) r("Spesa").ToString))
            Assert.Equal({40.0, 500.0}, Vista.Cast(Of DataRowView).Select(Function(r) CDbl(r("Importo"))))

            ' Row 0 is Luce. Ticking it and saving with command 22 must keep its category and
            ' attachment.
            Clic(Griglia, ArchiviTests.Campo(Of MyDataGridCheckBoxColumn)(frm, "gridControlla_colPagato"), 0)
            ArchiviTests.Premi(frm, 22)
        End Using

        ' The number of days typed in the form is also stored in the options.
        Dim Riletti As New Configurazioni.Opzioni With {.ConfigurazioniSoftware = cfg}
        Riletti.Load()
        Assert.Equal(10, Riletti.GiorniControllo)
        Dim Salvata = New Configurazioni.Spese With {.ConfigurazioniSoftware = cfg}.Load(Luce.Data.Month, Luce.Data.Year, Luce.Data.Month, Luce.Data.Year, True, False).Single(Function(s) s.Descrizione = "Luce")
        Assert.True(Salvata.Pagato)
        Assert.Equal("Casa", Salvata.Categoria)
        Assert.Equal("luce.pdf", Assert.Single(Salvata.Allegati).FileName)
    End Sub

End Class
