Imports Configurazioni
Imports Xunit

''' <summary>VisualizzazioneAvanzata.Spese, aperta come dal lanciatore, e la sua Stampa.</summary>
Public Class VisualizzazioneAvanzataTests

    ''' <summary>Movimenti del 2023 registrati come li registra la gestione, con gli archivi delle descrizioni e delle categorie.</summary>
    Private Shared Function Configurazione() As ConfigurazioniSoftware
        ' The fixture builds a fresh configuration and stores both movements and archives, so each
        ' test starts from the same data.
        Dim cfg As ConfigurazioniSoftware = ConfigurazioniTests.NuovaConfigurazione()
        ' There are six expenses. For Luce in March–May 2023 only 10, 20 and 30 fall inside the
        ' range, because Gas has another description and June and 2024 are outside it.
        Dim Spese = {SpeseControllaTests.Spesa(New Date(2023, 3, 10), "Luce", 10, "Casa", True), SpeseControllaTests.Spesa(New Date(2023, 4, 10), "Luce", 20, "Casa", True),
                     SpeseControllaTests.Spesa(New Date(2023, 4, 15), "Gas", 40, "Casa", True), SpeseControllaTests.Spesa(New Date(2023, 5, 10), "Luce", 30, "Casa", True),
                     SpeseControllaTests.Spesa(New Date(2023, 6, 10), "Luce", 50, "Casa", True), SpeseControllaTests.Spesa(New Date(2024, 1, 10), "Luce", 60, "Casa", True)}.ToList
        ' The attachment goes on the April Luce expense, the second entry of the Luce list that
        ' the grid shows for March–May.
        Spese(1).Allegati.Add(New AllegatoMovimentoClass With {.Descrizione = "Bolletta", .FileName = "aprile.pdf"})
        Call New Configurazioni.Spese With {.ConfigurazioniSoftware = cfg}.Save(Spese)
        ' The descriptions archive is loaded, then given the saved expenses' descriptions, then
        ' saved. This gives the item combo entries matching the movements.
        Dim Utilizzate As New SpeseUtilizzate With {.ConfigurazioniSoftware = cfg}
        Utilizzate.LoadTable()
        Utilizzate.AddRicorrenza(Spese)
        Utilizzate.SaveTable()
        ' The incomes split across categories: Stipendio and Premio are Lavoro, and Affitto box is
        ' Casa. This lets a Lavoro filter over March–April keep exactly two rows.
        Dim Entrate = {Entrata(New Date(2023, 3, 27), "Stipendio", 1500, "Lavoro"), Entrata(New Date(2023, 4, 5), "Affitto box", 80, "Casa"),
                       Entrata(New Date(2023, 4, 27), "Premio", 300, "Lavoro")}.ToList
        Call New Configurazioni.Entrate With {.ConfigurazioniSoftware = cfg}.Save(Entrate)
        Dim Categorie As New CategorieEntrateUtilizzate With {.ConfigurazioniSoftware = cfg}
        Categorie.AddRicorrenza(Entrate)
        Categorie.SaveTable()
        Dim CategorieSpese As New CategorieSpeseUtilizzate With {.ConfigurazioniSoftware = cfg}
        CategorieSpese.AddRicorrenza(Spese)
        CategorieSpese.SaveTable()
        Return cfg
    End Function

    Private Shared Function Entrata(Data As Date, Descrizione As String, Importo As Double, Categoria As String) As EntrataClass
        ' The income has the same date in Data and DataOld, ID -1 and the amount as Consuntivo.
        Return New EntrataClass With {.ID = -1, .Data = Data, .DataOld = Data, .Descrizione = Descrizione, .Consuntivo = Importo, .Categoria = Categoria}
    End Function

    ''' <summary>
    ''' The form is shown and opened on year 2023 in both limits, and the months come from the
    ''' arguments.
    ''' </summary>
    Private Shared Function Apri(cfg As ConfigurazioniSoftware, MeseDal As Integer, MeseAl As Integer) As VisualizzazioneAvanzata.Spese
        Dim frm As New VisualizzazioneAvanzata.Spese With {.ConfigurazioniSoftware = cfg}
        frm.Show()
        ' Pending messages from showing the form are processed before the limits are written.
        Application.DoEvents()
        ' Months are chosen through SelectedValue and years through Text.
        ArchiviTests.Campo(Of MyComboBox)(frm, "panelLimiti_cmbMeseDal").SelectedValue = MeseDal
        ArchiviTests.Campo(Of MyComboBox)(frm, "panelLimiti_cmbAnnoDal").Text = "2023"
        ArchiviTests.Campo(Of MyComboBox)(frm, "panelLimiti_cmbMeseAl").SelectedValue = MeseAl
        ArchiviTests.Campo(Of MyComboBox)(frm, "panelLimiti_cmbAnnoAl").Text = "2023"
        Return frm
    End Function

    <Fact>
    Public Sub ListsOneItemOverThreeMonthsWithItsRunningTotal()
        Using frm = Apri(Configurazione(), 3, 5)
            ArchiviTests.Campo(Of MyComboBox)(frm, "panelLimiti_cmbSpesa").SelectedValue = "Luce"
            ArchiviTests.Campo(Of MyButton)(frm, "btnVisualizza").PerformClick()

            Dim Griglia = ArchiviTests.Campo(Of MyDataGrid)(frm, "gridVisualizza")
            Dim Vista As DataView = Griglia.DataSource
            Assert.True(Griglia.Visible)
            Assert.Equal("Luce", Griglia.Caption)
            ' The running total adds each month's amount to the previous ones: 10, then 10+20=30,
            ' then 30+30=60.
            Assert.Equal({10.0, 30.0, 60.0}, Vista.Cast(Of DataRowView).Select(Function(r) CDbl(r("Progressivo"))))
        End Using
    End Sub

    <Fact>
    Public Sub AttachmentCellOpensAllegatiReadOnly()
        Dim Aperto As SpeseGestione.Allegati = Nothing
        ' ChiudiDialoghi is disposed with the form and closes or records any dialog opened during
        ' the block.
        Using frm = Apri(Configurazione(), 3, 5), d As New ChiudiDialoghi()
            ArchiviTests.Campo(Of MyComboBox)(frm, "panelLimiti_cmbSpesa").SelectedValue = "Luce"
            ArchiviTests.Campo(Of MyButton)(frm, "btnVisualizza").PerformClick()
            ' The handler must be in place before the click, because the click opens the
            ' attachments dialog.
            d.AltroDialogo = Sub(f)
                                 Aperto = f
                                 f.Close()
                             End Sub
            ' Clicking row 1 of the attachments button column opens the April expense's
            ' attachments.
            SpeseControllaTests.Clic(ArchiviTests.Campo(Of MyDataGrid)(frm, "gridVisualizza"), ArchiviTests.Campo(Of MyDataGridTextColumn)(frm, "gridVisualizza_colAllegatiBtn"), 1)
        End Using

        ' From this view the attachments can only be read, and the single file is the one saved
        ' with the April expense.
        Assert.False(Aperto.CanEdit)
        Assert.Equal("aprile.pdf", Assert.Single(Aperto.AllegatiList).FileName)
    End Sub

    <Fact>
    Public Sub RefusesItemAndCategoryBothFilled()
        Dim cfg = Configurazione()
        Using frm = Apri(cfg, 3, 5), d As New ChiudiDialoghi()
            ArchiviTests.Campo(Of MyComboBox)(frm, "panelLimiti_cmbSpesa").SelectedValue = "Luce"
            ArchiviTests.Campo(Of MyComboBox)(frm, "panelLimiti_cmbCategoria").SelectedValue = "Casa"
            ArchiviTests.Campo(Of MyButton)(frm, "btnVisualizza").PerformClick()

            ' Choosing both an item and a category must produce exactly one message, the language
            ' description 186, and no grid.
            Assert.Equal({cfg.DescrizioniInLingua(186)}, d.Messaggi)
            Assert.False(ArchiviTests.Campo(Of MyDataGrid)(frm, "gridVisualizza").Visible)
        End Using
    End Sub

    <Fact>
    Public Sub EmptyYearShowsAndPrintsNothing()
        Dim Errore As Exception = Nothing
        Dim Cursore As Cursor = Nothing
        Using frm = Apri(Configurazione(), 3, 5), d As New ChiudiDialoghi()
            ArchiviTests.Campo(Of MyComboBox)(frm, "panelLimiti_cmbSpesa").SelectedValue = "Luce"
            ' Clearing the starting year makes the limits incomplete.
            ArchiviTests.Campo(Of MyComboBox)(frm, "panelLimiti_cmbAnnoDal").Text = ""
            ArchiviTests.Campo(Of MyButton)(frm, "btnVisualizza").PerformClick()
            Assert.False(ArchiviTests.Campo(Of MyDataGrid)(frm, "gridVisualizza").Visible)
            ' After refusing, the form's cursor must be back to the default.
            Assert.Equal(Cursors.Default, frm.Cursor)
            ' The print dialog also gets an empty starting year before OK is pressed. Any
            ' exception is stored so that the asserts after the block report it, instead of it
            ' being lost inside the handler.
            d.AltroDialogo = Sub(f)
                                 ArchiviTests.Campo(Of MyComboBox)(f, "panelLimiti_cmbAnnoDal").Text = ""
                                 Try
                                     ArchiviTests.Campo(Of MyButton)(f, "_btnOK").PerformClick()
                                 Catch ex As Exception
                                     Errore = ex
                                 End Try
                                 Cursore = f.Cursor
                                 f.Close()
                             End Sub
            ' Action 26 opens the dialog that the handler above deals with.
            ArchiviTests.Premi(frm, 26)
        End Using

        Assert.Null(Errore)
        Assert.Equal(Cursors.Default, Cursore)
    End Sub

    <Fact>
    Public Sub StampaGetsTheChosenYearsAndPrintsIncomesByCategory()
        Dim Anni As String = Nothing
        Dim Dati As DataTable = Nothing
        Using frm = Apri(Configurazione(), 3, 4), d As New ChiudiDialoghi()
            ' Type 1 with category Lavoro turns the view to incomes of that category.
            ArchiviTests.Campo(Of MyComboBox)(frm, "_panelLimiti_cmbTipo").SelectedValue = 1
            ArchiviTests.Campo(Of MyComboBox)(frm, "panelLimiti_cmbCategoria").SelectedValue = "Lavoro"
            d.AltroDialogo = Sub(f)
                                 ' Only the first print dialog records the years. This guard stops
                                 ' the handler from acting again on the same dialog type.
                                 If TypeOf f Is VisualizzazioneAvanzata.Stampa AndAlso Anni Is Nothing Then
                                     Anni = ArchiviTests.Campo(Of MyComboBox)(f, "panelLimiti_cmbAnnoDal").Text & "-" & ArchiviTests.Campo(Of MyComboBox)(f, "panelLimiti_cmbAnnoAl").Text
                                     ' The OK click is posted with BeginInvoke, so it runs after
                                     ' the dialog is displayed and the handler has returned. The
                                     ' report window it opens is then caught by the next branch.
                                     f.BeginInvoke(New MethodInvoker(AddressOf ArchiviTests.Campo(Of MyButton)(f, "_btnOK").PerformClick))
                                 ElseIf TypeOf f Is Reports.ReportConfig_New Then
                                     ' The report's detail table is kept for the asserts and its
                                     ' window is closed.
                                     Dati = CType(f, Reports.ReportConfig_New).dtDetails
                                     f.Close()
                                 End If
                             End Sub
            ArchiviTests.Premi(frm, 26)
        End Using

        ' The print dialog starts with the years chosen on the main form, 2023 to 2023.
        Assert.Equal("2023-2023", Anni)
        ' Affitto box is excluded because its category is Casa, so only the two Lavoro incomes
        ' remain, in date order.
        Assert.Equal({"Stipendio", "Premio"}, Dati.Rows.Cast(Of DataRow).Select(Function(r) r("Descrizione").ToString))
    End Sub

End Class
