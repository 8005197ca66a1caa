Imports Configurazioni

Partial Public Class Gestione
    Inherits MyForm

#Region "Caricamento mese"

    ''' <summary>
    ''' Totals of the year from January to the month before the one shown. Month 1 has no earlier
    ''' months, so the yearly figures are hidden and stay at 0.
    ''' </summary>
    Private Sub VisualizzaSituazioneAnnoInCorso()
        Dim Anno As Integer = CInt(AnnoConsiderato)
        Dim Formato As String = ConfigurazioniSoftware.GetFormatoNumeri()
        Dim TotEntrate, TotIncassato, TotSpese, TotPagato As Double

        If MeseConsiderato > 1 Then
            Dim GestioneEntrate As New Entrate With {.ConfigurazioniSoftware = ConfigurazioniSoftware}
            For Each Entrata As EntrataClass In GestioneEntrate.Load(1, Anno, MeseConsiderato - 1, Anno, True, True)
                TotEntrate += Entrata.Consuntivo
                If Entrata.IsIncassata Then TotIncassato += Entrata.Consuntivo
            Next
            Dim GestioneSpese As New Spese With {.ConfigurazioniSoftware = ConfigurazioniSoftware}
            For Each Spesa As SpesaClass In GestioneSpese.Load(1, Anno, MeseConsiderato - 1, Anno, True, True, True)
                TotSpese += Spesa.Consuntivo
                If Spesa.Pagato Then TotPagato += Spesa.Consuntivo
            Next
        End If

        txtTotaleEntrateAnnuali.Text = TotEntrate.ToString(Formato)
        txtTotaleIncassatoAnnuale.Text = TotIncassato.ToString(Formato)
        txtTotaleSpeseAnnuali.Text = TotSpese.ToString(Formato)
        txtTotalePagatoAnnuale.Text = TotPagato.ToString(Formato)
        txtSituazioneAnnuale.Text = (TotEntrate - TotSpese).ToString(Formato)
        txtSituazioneAnnualeReale.Text = (TotIncassato - TotPagato).ToString(Formato)

        ' The yearly captions run from 1 January to the end of the month before; the current real
        ' balance (yearly plus monthly) runs to the end of the month shown.
        Dim Dal As String = New Date(Anno, 1, 1).ToShortDateString
        Dim Al As String = New Date(Anno, MeseConsiderato, 1).AddDays(-1).ToShortDateString
        Dim FineMese As String = New Date(Anno, MeseConsiderato, Date.DaysInMonth(Anno, MeseConsiderato)).ToShortDateString
        With ConfigurazioniSoftware
            For Each Voce As (Etichetta As MyLabel, Codice As Integer) In {(lblTotaleEntrateAnnuali, 777), (lblTotaleIncassatoAnnuale, 814), (lblTotaleSpeseAnnuali, 778),
                                                                              (lblTotalePagatoAnnuale, 779), (lblSituazioneAnnuale, 780), (lblSituazioneAnnualeReale, 816), (lblSituazioneAttualeReale, 816)}
                Voce.Etichetta.Text = .DescrizioniInLingua(Voce.Codice) & " " & .DescrizioniInLingua(775) & " " & Dal & " " & .DescrizioniInLingua(776) & " " &
                    If(Voce.Etichetta Is lblSituazioneAttualeReale, FineMese, Al) & " (" & .CurrentOptions.Valuta & ")"
            Next
        End With

        For Each Controllo As Control In New Control() {panelEntrateTotali, panelSpeseTotali, lblSituazioneAnnuale, txtSituazioneAnnuale, lblSituazioneAnnualeReale, txtSituazioneAnnualeReale}
            Controllo.Visible = MeseConsiderato > 1
        Next
        btnAltriSaldi.Visible = True
    End Sub

    ''' <summary>
    ''' Loads the month's stored movements and the recurring ones planned in it into the two grids,
    ''' ordered by day, with the empty row for new entries last. Rows flagged Elimina are hidden by
    ''' the views until the next save.
    ''' </summary>
    Private Sub VisualizzaMese()
        Dim Anno As Integer = CInt(AnnoConsiderato)
        Dim Formato As String = ConfigurazioniSoftware.GetFormatoNumeri()

        DayLast = Date.DaysInMonth(Anno, MeseConsiderato)
        gridGestione_colGiorno.Definisci_Limiti(DayLast, 1, 0)
        gridEntrate_colGiorno.Definisci_Limiti(DayLast, 1, 0)

        ' The suggestion lists are read again, so they follow an archive switch and the last save.
        GestioneSpeseUtilizzate.LoadTable()
        GestioneEntrateUtilizzate.LoadTable()
        GestioneCategorieSpeseUtilizzate.LoadTable()
        GestioneCategorieEntrateUtilizzate.LoadTable()
        RiproponiSpese()
        RiproponiEntrate()

        Dim TotSpese, TotPagato, TotEntrate, TotIncassato As Double

        dtGestione.Rows.Clear()
        Dim GestioneSpese As New Spese With {.ConfigurazioniSoftware = ConfigurazioniSoftware}
        For Each Spesa As SpesaClass In GestioneSpese.Load(MeseConsiderato, Anno, MeseConsiderato, Anno, True, True, True).OrderBy(Function(s) s.Data)
            AggiungiMovimento(dtGestione, Spesa.ID, Spesa.Locked, Spesa.Data, Spesa.Codice, Spesa.Descrizione, Spesa.Categoria, Spesa.Preventivo, Spesa.Consuntivo, Spesa.Pagato, Spesa.Allegati)
            TotSpese += Spesa.Consuntivo
            If Spesa.Pagato Then TotPagato += Spesa.Consuntivo
        Next
        dtGestione.Rows.Add(Nothing, False, False, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, ConfigurazioniSoftware.CurrentOptions.SpesePagateAsDefault, Nothing, False, False, True)

        dtEntrate.Rows.Clear()
        Dim GestioneEntrate As New Entrate With {.ConfigurazioniSoftware = ConfigurazioniSoftware}
        For Each Entrata As EntrataClass In GestioneEntrate.Load(MeseConsiderato, Anno, MeseConsiderato, Anno, True, True).OrderBy(Function(s) s.Data)
            AggiungiMovimento(dtEntrate, Entrata.ID, Entrata.Locked, Entrata.Data, Entrata.Codice, Entrata.Descrizione, Entrata.Categoria, Entrata.Preventivo, Entrata.Consuntivo, Entrata.IsIncassata, Entrata.Allegati)
            TotEntrate += Entrata.Consuntivo
            If Entrata.IsIncassata Then TotIncassato += Entrata.Consuntivo
        Next
        dtEntrate.Rows.Add(Nothing, False, False, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, ConfigurazioniSoftware.CurrentOptions.EntrateIncassateAsDefault, Nothing, False, False, True)

        dvGestione = New DataView(dtGestione, "Elimina = False", String.Empty, DataViewRowState.CurrentRows)
        gridGestione.SetDataBinding(dvGestione, String.Empty, True)
        dvEntrate = New DataView(dtEntrate, "Elimina = False", String.Empty, DataViewRowState.CurrentRows)
        gridEntrate.SetDataBinding(dvEntrate, String.Empty, True)

        txtTotaleMensile.Text = TotSpese.ToString(Formato)
        txtTotalePagato.Text = TotPagato.ToString(Formato)
        txtTotaleEntrate.Text = TotEntrate.ToString(Formato)
        txtTotaleIncassato.Text = TotIncassato.ToString(Formato)
        AggiornaSituazione()

        MeseOld = MeseConsiderato
        bModifica = False
        For Each Controllo As Control In New Control() {gridGestione, gridEntrate, panelSituazioneAnnuale, panelSituazioneMensile}
            Controllo.Visible = True
        Next
        ' The totals panels are sized on their labels, which now hold the new figures.
        Form_Resize(Nothing, Nothing)
        AdattaCaratteriTotali()
    End Sub

    ''' <summary>
    ''' The total boxes keep the width Form_Resize gives them, which grows with the screen width
    ''' while the totals' font grows with its height, and a wider face is drawn where Trebuchet MS
    ''' is missing: in these boxes the font is made as much smaller as an amount up to 99,999.99
    ''' needs to be shown whole.
    ''' </summary>
    Private Sub AdattaCaratteriTotali()
        Dim Campione As String = (99999.99).ToString(ConfigurazioniSoftware.GetFormatoNumeri())
        Dim Caratteri As Font = lblEntrate.Font
        While Caratteri.Size > 1 AndAlso TextRenderer.MeasureText(Campione, Caratteri).Width > txtTotaleEntrate.ClientSize.Width
            Caratteri = New Font(Caratteri.FontFamily, Caratteri.Size - 0.5F, Caratteri.Style, Caratteri.Unit)
        End While
        For Each Casella As MyLabel In {txtTotaleEntrate, txtTotaleIncassato, txtTotaleMensile, txtTotalePagato, txtTotaleEntrateAnnuali, txtTotaleIncassatoAnnuale, txtTotaleSpeseAnnuali, txtTotalePagatoAnnuale}
            Casella.Font = Caratteri
        Next
    End Sub

    ''' <summary>
    ''' Adds a loaded movement to dtGestione or dtEntrate, whose columns share the order set in
    ''' Form_Load. Recurring rows (Locked) show their planned amount and the Imposta button; those
    ''' not yet stored (ID -1) show no actual amount.
    ''' </summary>
    Private Shared Sub AggiungiMovimento(ByVal dt As DataTable, ByVal ID As Integer, ByVal Locked As Boolean, ByVal Data As Date, ByVal Codice As Integer, ByVal Descrizione As String, ByVal Categoria As String,
                                         ByVal Preventivo As Double, ByVal Consuntivo As Double, ByVal Pagato As Boolean, ByVal Allegati As List(Of AllegatoMovimentoClass))
        dt.Rows.Add(ID, Locked, Locked, Data.Day, Data.Day, Codice, Descrizione, Categoria, If(Locked, CObj(Preventivo), Nothing), If(ID = -1, Nothing, CObj(Consuntivo)), Pagato,
                    Allegati, Allegati IsNot Nothing AndAlso Allegati.Count > 0, False, False)
    End Sub

    ''' <summary>
    ''' The rows of a grid table that Save must receive: not the empty last row, not rows without a
    ''' day, and no unsaved row that is deleted or is a recurring movement still without an amount.
    ''' </summary>
    Private Shared Function RigheDaSalvare(ByVal dt As DataTable) As List(Of DataRow)
        Return dt.Rows.Cast(Of DataRow).Where(Function(r) Not CBool(r("LastRow")) AndAlso r("Giorno") IsNot DBNull.Value AndAlso
            Not (CInt(NonNullo(r("ID"), -1)) = -1 AndAlso (CBool(r("Elimina")) OrElse (CBool(r("Lock")) AndAlso r("Consuntivo") Is DBNull.Value)))).ToList
    End Function

    Private Shared Function NonNullo(ByVal Valore As Object, ByVal Predefinito As Object) As Object
        Return If(Valore Is DBNull.Value, Predefinito, Valore)
    End Function

#End Region

#Region "Toolbar"

    Private Sub tlbBtnHelp_Click(ByVal sender As Object, ByVal e As EventArgs)
        If ConfigurazioniSoftware.CurrentOptions.LinguaUtente = "ITALIANO" Then
            ConfigurazioniSoftware.Help_Avvia("Gestione Spese")
        Else
            ConfigurazioniSoftware.Help_Avvia("Expense Management")
        End If
    End Sub

    Private Sub tlbBtnSalva_Click(ByVal sender As Object, ByVal e As EventArgs)
        FunzioniToolbar("SALVA")
    End Sub

    Private Sub tlbBtnAbbandona_Click(ByVal sender As Object, ByVal e As EventArgs)
        FunzioniToolbar("ABBANDONA")
    End Sub

    Private Sub tlbBtnVideo_Click(ByVal sender As Object, ByVal e As EventArgs)
        ApriParametriStampa(Reports.ReportConfig_New.valTipoDiStampa.Video)
    End Sub

    Private Sub tlbBtnStampa_Click(ByVal sender As Object, ByVal e As EventArgs)
        ApriParametriStampa(Reports.ReportConfig_New.valTipoDiStampa.Stampante)
    End Sub

    ''' <summary>
    ''' The report reads the month files, so edits not yet saved are not printed.
    ''' </summary>
    Private Sub ApriParametriStampa(ByVal Uscita As Reports.ReportConfig_New.valTipoDiStampa)
        Dim frmParametri As New ParametriStampa With {.ConfigurazioniSoftware = ConfigurazioniSoftware, .OutputStampa = Uscita,
            .MeseVisualizzato = MeseConsiderato, .AnnoVisualizzato = CInt(AnnoConsiderato)}
        frmParametri.ShowDialog()
    End Sub

    Private Sub tlbBtnExcel_Click(ByVal sender As Object, ByVal e As EventArgs)
        gridEntrate.UpdateData()
        gridGestione.UpdateData()
        ExcelFunctions.ConfigurazioniSoftware = ConfigurazioniSoftware
        ExcelFunctions.Esporta(New MyDataGrid() {gridEntrate, gridGestione}, New String() {lblEntrate.Text, lblSpese.Text})
    End Sub

    ''' <summary>
    ''' Currency and decimals are written into captions and number formats at load, so they are
    ''' applied again after the options are changed; the month is then reloaded with them.
    ''' </summary>
    Private Sub tlbBtnOpzioni_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim frmOpzioni As New Global.Opzioni.Parametri With {.ConfigurazioniSoftware = ConfigurazioniSoftware}
        frmOpzioni.ShowDialog()

        With ConfigurazioniSoftware
            For Each Colonna As MyDataGridNumericColumn In {gridGestione_colPreventivo, gridGestione_colConsuntivo, gridEntrate_colPreventivo, gridEntrate_colConsuntivo}
                Colonna.Caption = Colonna.Caption.Substring(0, Colonna.Caption.LastIndexOf("(")) & "(" & .CurrentOptions.Valuta & ")"
                Colonna.NumberFormat = .GetFormatoNumeri()
            Next
            gridGestione_colConsuntivo.Definisci_Limiti(999999999, -999999999, .CurrentOptions.Decimali)
            gridEntrate_colConsuntivo.Definisci_Limiti(999999999, -999999999, .CurrentOptions.Decimali)
            For Each Etichetta As MyLabel In {lblTotaleEntrate, lblTotaleIncassato, lblTotaleMensile, lblTotalePagato, lblSituazioneMensile, lblSituazioneMensileReale}
                Etichetta.Text = Etichetta.Text.Substring(0, Etichetta.Text.LastIndexOf("(")) & "(" & .CurrentOptions.Valuta & ")"
            Next
        End With

        btnVisualizza_Click(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Saldi takes the month shown and the year up to the month before from the totals on screen.
    ''' </summary>
    Private Sub btnAltriSaldi_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim frmSaldi As New Saldi With {.ConfigurazioniSoftware = ConfigurazioniSoftware,
            .MeseVisualizzato = MeseConsiderato, .AnnoVisualizzato = CInt(AnnoConsiderato),
            .EntrateMensileTotale = Double.Parse(txtTotaleEntrate.Text), .SpeseMensileTotale = Double.Parse(txtTotaleMensile.Text),
            .EntrateMensileReale = Double.Parse(txtTotaleIncassato.Text), .SpeseMensileReale = Double.Parse(txtTotalePagato.Text),
            .EntrateAnnualeTotale = Double.Parse(txtTotaleEntrateAnnuali.Text), .SpeseAnnualeTotale = Double.Parse(txtTotaleSpeseAnnuali.Text),
            .EntrateAnnualeReale = Double.Parse(txtTotaleIncassatoAnnuale.Text), .SpeseAnnualeReale = Double.Parse(txtTotalePagatoAnnuale.Text)}
        frmSaldi.ShowDialog()
    End Sub

    Private Sub FunzioniToolbar(ByVal CodiceFunzione As String)
        Select Case CodiceFunzione
            Case "SALVA"
                Cursor = Cursors.WaitCursor
                gridGestione.UpdateData()
                gridEntrate.UpdateData()
                Dim Anno As Integer = CInt(AnnoConsiderato)

                ' A row keeps its stored ID and its old day (DataOld), so Save updates it in place;
                ' rows without an ID are stored as new.
                Dim ListaSpese As New List(Of SpesaClass)
                For Each r As DataRow In RigheDaSalvare(dtGestione)
                    ListaSpese.Add(New SpesaClass With {.ID = CInt(NonNullo(r("ID"), -1)), .Data = New Date(Anno, MeseConsiderato, CInt(r("Giorno"))),
                        .DataOld = New Date(Anno, MeseConsiderato, CInt(NonNullo(r("GiornoOld"), r("Giorno")))), .Codice = CInt(NonNullo(r("CodiceSpesa"), 0)),
                        .Descrizione = r("Spesa").ToString.TrimEnd, .Categoria = r("Categoria").ToString.TrimEnd, .Consuntivo = CDbl(NonNullo(r("Consuntivo"), 0)),
                        .Pagato = CBool(NonNullo(r("Pagato"), False)), .Allegati = NonNullo(r("Allegati"), New List(Of AllegatoMovimentoClass)), .Elimina = CBool(r("Elimina"))})
                Next
                Dim ListaEntrate As New List(Of EntrataClass)
                For Each r As DataRow In RigheDaSalvare(dtEntrate)
                    ListaEntrate.Add(New EntrataClass With {.ID = CInt(NonNullo(r("ID"), -1)), .Data = New Date(Anno, MeseConsiderato, CInt(r("Giorno"))),
                        .DataOld = New Date(Anno, MeseConsiderato, CInt(NonNullo(r("GiornoOld"), r("Giorno")))), .Codice = CInt(NonNullo(r("CodiceEntrata"), 0)),
                        .Descrizione = r("Entrata").ToString.TrimEnd, .Categoria = r("Categoria").ToString.TrimEnd, .Consuntivo = CDbl(NonNullo(r("Consuntivo"), 0)),
                        .IsIncassata = CBool(NonNullo(r("IsIncassata"), False)), .Allegati = NonNullo(r("Allegati"), New List(Of AllegatoMovimentoClass)), .Elimina = CBool(r("Elimina"))})
                Next

                ' The used descriptions lose the month's stored movements as they were and gain them
                ' as they are now; a category is counted again only for new or recategorised rows.
                Dim GestioneSpese As New Configurazioni.Spese With {.ConfigurazioniSoftware = ConfigurazioniSoftware}
                Dim SpesePrima As List(Of SpesaClass) = GestioneSpese.Load(MeseConsiderato, Anno, MeseConsiderato, Anno, True, False, True)
                GestioneSpese.Save(ListaSpese)
                Dim SpeseDopo As List(Of SpesaClass) = GestioneSpese.Load(MeseConsiderato, Anno, MeseConsiderato, Anno, True, False, True)
                GestioneSpeseUtilizzate.LoadTable()
                GestioneSpeseUtilizzate.RemoveRicorrenza(SpesePrima)
                GestioneSpeseUtilizzate.AddRicorrenza(SpeseDopo)
                GestioneSpeseUtilizzate.SaveTable()
                GestioneCategorieSpeseUtilizzate.LoadTable()
                GestioneCategorieSpeseUtilizzate.AddRicorrenza(SpeseDopo.Where(Function(m) Not SpesePrima.Any(Function(p) p.ID = m.ID AndAlso p.Categoria = m.Categoria)).ToList)
                GestioneCategorieSpeseUtilizzate.SaveTable()

                Dim GestioneEntrate As New Configurazioni.Entrate With {.ConfigurazioniSoftware = ConfigurazioniSoftware}
                Dim EntratePrima As List(Of EntrataClass) = GestioneEntrate.Load(MeseConsiderato, Anno, MeseConsiderato, Anno, True, False)
                GestioneEntrate.Save(ListaEntrate)
                Dim EntrateDopo As List(Of EntrataClass) = GestioneEntrate.Load(MeseConsiderato, Anno, MeseConsiderato, Anno, True, False)
                GestioneEntrateUtilizzate.LoadTable()
                GestioneEntrateUtilizzate.RemoveRicorrenza(EntratePrima)
                GestioneEntrateUtilizzate.AddRicorrenza(EntrateDopo)
                GestioneEntrateUtilizzate.SaveTable()
                GestioneCategorieEntrateUtilizzate.LoadTable()
                GestioneCategorieEntrateUtilizzate.AddRicorrenza(EntrateDopo.Where(Function(m) Not EntratePrima.Any(Function(p) p.ID = m.ID AndAlso p.Categoria = m.Categoria)).ToList)
                GestioneCategorieEntrateUtilizzate.SaveTable()

                ' New rows get their IDs only in the files, so the month is read again.
                bModifica = False
                btnVisualizza_Click(Nothing, Nothing)
                Cursor = Cursors.Default

            Case "ABBANDONA"
                bModifica = False
                btnVisualizza_Click(Nothing, Nothing)
        End Select
    End Sub

#End Region

End Class
