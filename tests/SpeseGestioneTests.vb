Imports C1.Win.C1TrueDBGrid
Imports Configurazioni
Imports Xunit

''' <summary>SpeseGestione: Gestione, InserimentoRapido, Saldi e Allegati, aperti come dal lanciatore.</summary>
Public Class SpeseGestioneTests

    Private Shared Function Campo(Of T)(Oggetto As Object, Nome As String) As T
        Return ArchiviTests.Campo(Of T)(Oggetto, Nome)
    End Function

    ''' <summary>Gestione come la apre il lanciatore, portata sul mese dato.</summary>
    Private Shared Function Apri(cfg As ConfigurazioniSoftware, Mese As Integer, Anno As Integer) As SpeseGestione.Gestione
        ' Year, then month, are set, and btnVisualizza loads that month. DoEvents after Show and
        ' after the click flushes pending messages before the test reads the form.
        Dim frm As New SpeseGestione.Gestione With {.ConfigurazioniSoftware = cfg}
        frm.Show()
        Application.DoEvents()
        Campo(Of MyComboBox)(frm, "cmbAnno").Text = Anno.ToString
        Campo(Of MyComboBox)(frm, "cmbMese").SelectedValue = Mese
        Campo(Of MyButton)(frm, "btnVisualizza").PerformClick()
        Application.DoEvents()
        Return frm
    End Function

    ''' <summary>Una nuova installazione con un secondo archivio, 1 "Lavoro".</summary>
    Private Shared Function ConArchivioLavoro() As ConfigurazioniSoftware
        ' Archive 1 must be in the saved list for cmbArchivioCorrente to offer it.
        Dim cfg As ConfigurazioniSoftware = ConfigurazioniTests.NuovaConfigurazione()
        Dim Archivi As New Configurazioni.Archivi With {.ConfigurazioniSoftware = cfg}
        Archivi.dtArchivio.Rows.Add(1, "Lavoro")
        Archivi.SaveTable()
        Return cfg
    End Function

    Private Shared Function Griglia(frm As Form, Nome As String) As MyDataGrid
        Return Campo(Of MyDataGrid)(frm, Nome)
    End Function

    ''' <summary>Scrive un testo nella cella come l'utente: entra, digita, esce.</summary>
    Private Shared Sub Digita(frm As Form, Nome As String, Riga As Integer, Colonna As String, Testo As String)
        ' The column is found through the form field named grid_colName. BeginEdit(True) opens the
        ' editor with its text selected, the new text replaces it, and EndEdit commits it, so the
        ' grid's edit handlers run as when the user leaves the cell.
        Dim g As MyDataGrid = Griglia(frm, Nome)
        g.CurrentCell = g.Rows(Riga).Cells(g.Columns.IndexOf(Campo(Of C1DataColumn)(frm, Nome & "_col" & Colonna)))
        g.BeginEdit(True)
        g.EditingControl.Text = Testo
        g.EndEdit()
        Application.DoEvents()
    End Sub

    Private Shared Sub Clic(frm As Form, Nome As String, Riga As Integer, Colonna As String)
        ' Uses the same column lookup as Digita, then the shared cell click from
        ' SpeseControllaTests.
        SpeseControllaTests.Clic(Griglia(frm, Nome), Campo(Of C1DataColumn)(frm, Nome & "_col" & Colonna), Riga)
        Application.DoEvents()
    End Sub

    Private Shared Function Righe(frm As Form, Tabella As String) As List(Of DataRow)
        ' Skips the row flagged LastRow. Typing into it adds a new one (two rows after the first
        ' typed day), so the table always ends with a blank row.
        Return Campo(Of DataTable)(frm, Tabella).Rows.Cast(Of DataRow).Where(Function(r) Not CBool(r("LastRow"))).ToList
    End Function

    Private Shared Function Testo(frm As Form, Nome As String) As String
        Return Campo(Of Control)(frm, Nome).Text
    End Function

    Private Shared Function Importo(cfg As ConfigurazioniSoftware, Valore As Double) As String
        ' Uses the configuration's number format, so the expected strings match the form's labels.
        Return Valore.ToString(cfg.GetFormatoNumeri())
    End Function

    Private Shared Sub Spesa(cfg As ConfigurazioniSoftware, Data As Date, Descrizione As String, Valore As Double, Pagato As Boolean)
        ' Stores one expense directly through Spese.SaveOne, without the form.
        Call New Spese With {.ConfigurazioniSoftware = cfg}.SaveOne(New SpesaClass With {.Data = Data, .Descrizione = Descrizione, .Consuntivo = Valore, .Pagato = Pagato})
    End Sub

    Private Shared Function SpeseSalvate(cfg As ConfigurazioniSoftware, Mese As Integer, Anno As Integer) As List(Of SpesaClass)
        Return New Spese With {.ConfigurazioniSoftware = cfg}.Load(Mese, Anno, Mese, Anno, True, False, True)
    End Function

    ''' <summary>
    ''' A monthly plan from 5 January 2025 gives March one locked row: estimate 500, day 5 and no
    ''' actual amount. The estimate-to-actual click copies 500 into the paid total. Saving writes
    ''' 2025\GestioneSpese 03.xml with the plan's code 1, and the row then has a positive ID and
    ''' stays paid and locked.
    ''' </summary>
    <Fact>
    Public Sub RecurringExpenseIsSetFromPlanSavedAndReloadedPaid()
        Dim cfg As ConfigurazioniSoftware = ConfigurazioniTests.NuovaConfigurazione()
        Dim Configura As New MovimentiConfigura With {.ConfigurazioniSoftware = cfg}
        Configura.LoadTable()
        Configura.dtArchivio.Rows.Add(TipoMovimentoClass.Spesa, 1, "Affitto", 500.0, "Casa", New Date(2025, 1, 5), RipetizioneMovimentoClass.Mesi, 1, DataFineOpzioneClass.Nessuna, Nothing)
        Configura.SaveTable()

        Dim frm = Apri(cfg, 3, 2025)
        Dim Riga As DataRow = Righe(frm, "dtGestione").Single
        Assert.Equal({"Affitto", "500", "True", "5"}, {Riga("Spesa"), Riga("Preventivo"), Riga("Lock"), Riga("Giorno")}.Select(Function(v) v.ToString))
        Assert.True(Riga("Consuntivo") Is DBNull.Value)

        Clic(frm, "gridGestione", 0, "PreventivoToConsuntivo")
        Assert.Equal(Importo(cfg, 500), Testo(frm, "txtTotalePagato"))
        ArchiviTests.Premi(frm, 22)

        Assert.True(IO.File.Exists(cfg.PercorsoFilesDB & "2025\GestioneSpese 03.xml"))
        Dim Salvata As SpesaClass = SpeseSalvate(cfg, 3, 2025).Single
        Assert.Equal({"Affitto", "500", "True", "1"}, {Salvata.Descrizione, Salvata.Consuntivo.ToString, Salvata.Pagato.ToString, Salvata.Codice.ToString})
        Riga = Righe(frm, "dtGestione").Single
        Assert.True(CInt(Riga("ID")) > 0 AndAlso CBool(Riga("Pagato")) AndAlso CBool(Riga("Lock")))
        frm.Close()
    End Sub

    ''' <summary>
    ''' Typing a day into the blank row turns it into a real row and adds a new blank one. The
    ''' stored expense has day 10, Pane, 12 and is unpaid. On reload the monthly total is 12 and the
    ''' paid total is 0.
    ''' </summary>
    <Fact>
    Public Sub TypedExpenseIsStoredUnpaidAndShownSoOnNextLoad()
        Dim cfg As ConfigurazioniSoftware = ConfigurazioniTests.NuovaConfigurazione()
        Dim frm = Apri(cfg, 4, 2025)
        Digita(frm, "gridGestione", 0, "Giorno", "10")
        Assert.Equal(2, Campo(Of DataTable)(frm, "dtGestione").Rows.Count)
        Digita(frm, "gridGestione", 0, "Spesa", "Pane")
        Digita(frm, "gridGestione", 0, "Consuntivo", "12")
        Clic(frm, "gridGestione", 0, "Pagato")
        ArchiviTests.Premi(frm, 22)
        frm.Close()

        Dim Salvata As SpesaClass = SpeseSalvate(cfg, 4, 2025).Single
        Assert.Equal({"10", "Pane", "12", "False"}, {Salvata.Data.Day.ToString, Salvata.Descrizione, Salvata.Consuntivo.ToString, Salvata.Pagato.ToString})
        frm = Apri(cfg, 4, 2025)
        Assert.False(CBool(Righe(frm, "dtGestione").Single()("Pagato")))
        Assert.Equal({Importo(cfg, 12), Importo(cfg, 0)}, {Testo(frm, "txtTotaleMensile"), Testo(frm, "txtTotalePagato")})
        frm.Close()
    End Sub

    ''' <summary>
    ''' Rows follow the date, so row 0 is Luce (day 2). The delete, confirmed Yes, brings the total
    ''' down to Gas's 40, and saving leaves only Gas.
    ''' </summary>
    <Fact>
    Public Sub DeletedRowIsRemovedOnSave()
        Dim cfg As ConfigurazioniSoftware = ConfigurazioniTests.NuovaConfigurazione()
        Spesa(cfg, New Date(2025, 5, 2), "Luce", 80, True)
        Spesa(cfg, New Date(2025, 5, 9), "Gas", 40, True)
        Dim frm = Apri(cfg, 5, 2025)
        Using d As New ChiudiDialoghi(DialogResult.Yes)
            Clic(frm, "gridGestione", 0, "DeleteRow")
        End Using
        Assert.Equal(Importo(cfg, 40), Testo(frm, "txtTotaleMensile"))
        ArchiviTests.Premi(frm, 22)
        frm.Close()
        Assert.Equal("Gas", SpeseSalvate(cfg, 5, 2025).Single.Descrizione)
    End Sub

    ''' <summary>
    ''' March is shown, and the yearly boxes count January and February only. Incomes are 1000 + 200
    ''' = 1200, with 1000 collected, and expenses are 80 + 40 = 120, with 80 paid, so the balances
    ''' are 1080 and 920. March has Acqua 30 and no income, giving -30, so the current real balance
    ''' is 920 - 30 = 890. April's Telefono is left out.
    ''' </summary>
    <Fact>
    Public Sub MonthlyAndYearlyTotalsAddUp()
        Dim cfg As ConfigurazioniSoftware = ConfigurazioniTests.NuovaConfigurazione()
        Dim GestioneEntrate As New Entrate With {.ConfigurazioniSoftware = cfg}
        GestioneEntrate.SaveOne(New EntrataClass With {.Data = New Date(2025, 1, 27), .Descrizione = "Stipendio", .Consuntivo = 1000, .IsIncassata = True})
        GestioneEntrate.SaveOne(New EntrataClass With {.Data = New Date(2025, 2, 27), .Descrizione = "Rimborso", .Consuntivo = 200, .IsIncassata = False})
        Spesa(cfg, New Date(2025, 1, 3), "Luce", 80, True)
        Spesa(cfg, New Date(2025, 2, 3), "Gas", 40, False)
        Spesa(cfg, New Date(2025, 3, 3), "Acqua", 30, True)
        Spesa(cfg, New Date(2025, 4, 3), "Telefono", 25, True)

        Dim frm = Apri(cfg, 3, 2025)
        Assert.Equal({Importo(cfg, 1200), Importo(cfg, 1000), Importo(cfg, 120), Importo(cfg, 80), Importo(cfg, 1080), Importo(cfg, 920)},
                     {"txtTotaleEntrateAnnuali", "txtTotaleIncassatoAnnuale", "txtTotaleSpeseAnnuali", "txtTotalePagatoAnnuale", "txtSituazioneAnnuale", "txtSituazioneAnnualeReale"}.Select(Function(n) Testo(frm, n)))
        Assert.Equal({Importo(cfg, 30), Importo(cfg, -30), Importo(cfg, 890)}, {"txtTotaleMensile", "txtSituazioneMensile", "txtSituazioneAttualeReale"}.Select(Function(n) Testo(frm, n)))
        Assert.True(Campo(Of MyButton)(frm, "btnAltriSaldi").Visible)
        frm.Close()
    End Sub

    ''' <summary>
    ''' Each box holds 12345.67 or 3600: February for the yearly boxes, March for the monthly ones.
    ''' The measured text width must fit the label's client width, so no amount is cut off.
    ''' </summary>
    <Fact>
    Public Sub TotalBoxesShowTheWholeAmounts()
        Dim cfg As ConfigurazioniSoftware = ConfigurazioniTests.NuovaConfigurazione()
        Dim GestioneEntrate As New Entrate With {.ConfigurazioniSoftware = cfg}
        For Mese As Integer = 2 To 3
            GestioneEntrate.SaveOne(New EntrataClass With {.Data = New Date(2025, Mese, 27), .Descrizione = "Stipendio", .Consuntivo = 12345.67, .IsIncassata = True})
            Spesa(cfg, New Date(2025, Mese, 3), "Affitto", 3600, True)
        Next
        Dim frm = Apri(cfg, 3, 2025)
        For Each Nome As String In {"txtTotaleEntrateAnnuali", "txtTotaleIncassatoAnnuale", "txtTotaleSpeseAnnuali", "txtTotalePagatoAnnuale", "txtTotaleEntrate", "txtTotaleIncassato", "txtTotaleMensile", "txtTotalePagato"}
            Dim Casella As MyLabel = Campo(Of MyLabel)(frm, Nome)
            Assert.Contains(Casella.Text, {Importo(cfg, 12345.67), Importo(cfg, 3600)})
            Assert.InRange(TextRenderer.MeasureText(Casella.Text, Casella.Font).Width, 1, Casella.ClientSize.Width)
        Next
        frm.Close()
    End Sub

    ''' <summary>
    ''' A fresh ConfigurazioniSoftware reads back archive 1 and its Dati1 folder, so the choice
    ''' survives closing.
    ''' </summary>
    <Fact>
    Public Sub ArchiveChosenIsOpenedAtTheNextStart()
        Dim cfg As ConfigurazioniSoftware = ConArchivioLavoro()
        Dim frm = Apri(cfg, 3, 2025)
        Campo(Of MyComboBox)(frm, "cmbArchivioCorrente").SelectedValue = 1
        frm.Close()
        Dim NuovoAvvio As New ConfigurazioniSoftware
        Assert.Equal(1, NuovoAvvio.CurrentArchiveID)
        Assert.EndsWith("\Dati1\", NuovoAvvio.PercorsoFilesDB)
    End Sub

    ''' <summary>
    ''' Next month from December 2025 gives month 1 and year 2026, and the January expense saved
    ''' there is shown.
    ''' </summary>
    <Fact>
    Public Sub NextMonthWrapsDecemberIntoJanuaryOfNextYear()
        Dim cfg As ConfigurazioniSoftware = ConfigurazioniTests.NuovaConfigurazione()
        Spesa(cfg, New Date(2026, 1, 15), "Assicurazione", 300, False)
        Dim frm = Apri(cfg, 12, 2025)
        Campo(Of MyButton)(frm, "btnNextMonth").PerformClick()
        Application.DoEvents()
        Assert.Equal({"1", "2026"}, {Campo(Of Integer)(frm, "MeseConsiderato").ToString, Campo(Of String)(frm, "AnnoConsiderato")})
        Assert.Equal("Assicurazione", Righe(frm, "dtGestione").Single()("Spesa"))
        frm.Close()
    End Sub

    ''' <summary>
    ''' Movement types 0 and 1 are entered with the same date and amount. The results show that type
    ''' 1 writes both archives: Giroconto is an expense in archive 0 and an income in archive 1. The
    ''' double income Rimborso is an income in archive 0 and an expense in archive 1, both with
    ''' r.pdf.
    ''' </summary>
    <Fact>
    Public Sub QuickEntryStoresSingleAndDoubleMovement()
        Dim cfg As ConfigurazioniSoftware = ConArchivioLavoro()

        Dim frm As New SpeseGestione.InserimentoRapido With {.ConfigurazioniSoftware = cfg}
        frm.Show()
        Application.DoEvents()
        For Each Movimento In {(Tipo:=0, Descrizione:="Pizza"), (Tipo:=1, Descrizione:="Giroconto")}
            Campo(Of MyComboBox)(frm, "cmbMovimentoTipo").SelectedValue = Movimento.Tipo
            Campo(Of MyDateBox)(frm, "txtData").Value = New Date(2025, 6, 10)
            Campo(Of MyComboBox)(frm, "cmbDescrizione").Text = Movimento.Descrizione
            Campo(Of MyNumericBox)(frm, "txtImporto").Text = "25"
            ArchiviTests.Premi(frm, 22)
        Next
        ' un'entrata in doppio movimento con un allegato scelto nella sua finestra
        Campo(Of MyComboBox)(frm, "cmbTipo").SelectedValue = 1
        Campo(Of MyComboBox)(frm, "cmbMovimentoTipo").SelectedValue = 1
        Campo(Of MyDateBox)(frm, "txtData").Value = New Date(2025, 6, 10)
        Campo(Of MyComboBox)(frm, "cmbDescrizione").Text = "Rimborso"
        Campo(Of MyNumericBox)(frm, "txtImporto").Text = "30"
        Using d As New ChiudiDialoghi()
            d.AltroDialogo = Sub(f)
                                 Campo(Of DataTable)(f, "dtAllegati").Rows.Add("Ricevuta", "r.pdf")
                                 Campo(Of MyButton)(f, "btnOK").PerformClick()
                             End Sub
            ' The attachment window opened by command 838 gets one row and is confirmed with OK
            ' before command 22 saves the entry.
            ArchiviTests.Premi(frm, 838)
        End Using
        ArchiviTests.Premi(frm, 22)
        frm.Close()

        Assert.Equal({"Pizza", "Giroconto"}, SpeseSalvate(cfg, 6, 2025).Select(Function(s) s.Descrizione))
        Assert.Equal("r.pdf", New Entrate With {.ConfigurazioniSoftware = cfg}.Load(6, 2025, 6, 2025).Single.Allegati.Single.FileName)
        ' Switching CurrentArchiveID changes which archive the following loads read.
        cfg.CurrentArchiveID = 1
        Assert.Equal("Giroconto", New Entrate With {.ConfigurazioniSoftware = cfg}.Load(6, 2025, 6, 2025).Single.Descrizione)
        Assert.Equal("Rimborso r.pdf", SpeseSalvate(cfg, 6, 2025).Select(Function(s) s.Descrizione & " " & s.Allegati.Single.FileName).Single)
        cfg.CurrentArchiveID = 0
    End Sub

    ''' <summary>
    ''' Opening April 2025 gives one row per month from January, plus a January–March row and a
    ''' January–April row: 0, 40, 0, then 0 + 40 + 0 = 40, then 60 and 40 + 60 = 100. The year abc
    ''' adds nothing, and April 2024 alone then appends Acqua's 25.
    ''' </summary>
    <Fact>
    Public Sub BalancesListEachMonthAndTheFirstQuarterAndTheMonthAskedFor()
        Dim cfg As ConfigurazioniSoftware = ConfigurazioniTests.NuovaConfigurazione()
        Spesa(cfg, New Date(2025, 2, 3), "Gas", 40, True)
        Spesa(cfg, New Date(2025, 4, 3), "Luce", 60, True)
        Spesa(cfg, New Date(2024, 4, 3), "Acqua", 25, True)
        Dim frm = Apri(cfg, 4, 2025)
        Dim Periodi As List(Of String) = Nothing
        Using d As New ChiudiDialoghi()
            d.AltroDialogo = Sub(f)
                                 Try
                                     ' un anno non numerico non aggiunge righe; poi lo stesso mese dell'anno prima
                                     Campo(Of MyComboBox)(f, "cmbAnnoDal").Text = "abc"
                                     Campo(Of MyButton)(f, "btnVisualizzaNew").PerformClick()
                                     Campo(Of MyComboBox)(f, "cmbMeseDal").SelectedValue = 4
                                     Campo(Of MyComboBox)(f, "cmbAnnoDal").Text = "2024"
                                     Campo(Of MyComboBox)(f, "cmbAnnoAl").Text = "2024"
                                     Campo(Of MyButton)(f, "btnVisualizzaNew").PerformClick()
                                     Periodi = Campo(Of DataTable)(f, "dtVisualizza").Rows.Cast(Of DataRow).Select(Function(r) r("PeriodoID").ToString & "=" & r("SpeseTotale").ToString).ToList
                                 Catch ex As Exception
                                     ' Any exception becomes a one-item list with its type name,
                                     ' so the assertion reports it rather than the exception
                                     ' surfacing inside the dialog callback.
                                     Periodi = New List(Of String) From {ex.GetType().Name}
                                 End Try
                                 f.Close()
                             End Sub
            Campo(Of MyButton)(frm, "btnAltriSaldi").PerformClick()
        End Using
        Assert.Equal({"2025-01 / 2025-01=0", "2025-02 / 2025-02=40", "2025-03 / 2025-03=0", "2025-01 / 2025-03=40", "2025-04 / 2025-04=60", "2025-01 / 2025-04=100", "2024-04 / 2024-04=25"}, Periodi)
        frm.Close()
    End Sub

    ''' <summary>
    ''' Passo walks the dialogs in order: the attachments window, then the file dialog, then the
    ''' attachments window again for OK.
    ''' </summary>
    <Fact>
    Public Sub AttachmentIsCopiedAndListedOnNextLoad()
        Dim cfg As ConfigurazioniSoftware = ConfigurazioniTests.NuovaConfigurazione()
        Spesa(cfg, New Date(2025, 7, 1), "Dentista", 90, True)
        Dim Origine As String = IO.Path.Combine(IO.Path.GetTempPath(), "ricevuta.txt")
        IO.File.WriteAllText(Origine, "ricevuta")
        Dim frm = Apri(cfg, 7, 2025)

        Dim Passo As Integer = 0
        Using d As New ChiudiDialoghi()
            d.AltroDialogo = Sub(f)
                                 If TypeOf f Is SpeseGestione.Allegati Then
                                     If Passo = 0 Then
                                         Passo = 1
                                         ' The click is queued with BeginInvoke, so the file
                                         ' dialog it opens appears after this callback has
                                         ' returned.
                                         f.BeginInvoke(Sub() Campo(Of MyButton)(f, "btnAggiungi").PerformClick())
                                     ElseIf Passo = 2 Then
                                         Passo = 3
                                         Campo(Of MyButton)(f, "btnOK").PerformClick()
                                     End If
                                 ElseIf Passo = 1 Then
                                     Passo = 2
                                     ' Picks the temporary file in the Open dialog.
                                     ExcelTests.DialogoFile(f, Origine, "Open").PerformClick()
                                 End If
                             End Sub
            Clic(frm, "gridGestione", 0, "AllegatiBtn")
        End Using
        ArchiviTests.Premi(frm, 22)
        frm.Close()

        ' Saving copies the file into the attachments folder. On reload the row lists it, with the
        ' file name minus its extension as the description.
        Assert.True(IO.File.Exists(cfg.PercorsoFilesAllegati & "ricevuta.txt"))
        frm = Apri(cfg, 7, 2025)
        Dim Riga As DataRow = Righe(frm, "dtGestione").Single
        Assert.True(CBool(Riga("HasAllegati")))
        Assert.Equal("ricevuta:ricevuta.txt", CType(Riga("Allegati"), List(Of AllegatoMovimentoClass)).Select(Function(a) a.Descrizione & ":" & a.FileName).Single)
        frm.Close()
    End Sub

    ''' <summary>
    ''' Each question is answered No, one for the month and one for the archive. Month 8 stays,
    ''' archive 0 stays in both the combo and the configuration, and the typed 15 remains and is
    ''' saved.
    ''' </summary>
    <Fact>
    Public Sub MonthOrArchiveChangeAnsweredNoKeepsTheEdits()
        Dim cfg As ConfigurazioniSoftware = ConArchivioLavoro()
        Dim frm = Apri(cfg, 8, 2025)
        Digita(frm, "gridGestione", 0, "Giorno", "4")
        Digita(frm, "gridGestione", 0, "Consuntivo", "15")
        Using d As New ChiudiDialoghi(DialogResult.No, DialogResult.No)
            Campo(Of MyComboBox)(frm, "cmbMese").SelectedValue = 9
            Application.DoEvents()
            Assert.Single(d.Messaggi)
            Campo(Of MyComboBox)(frm, "cmbArchivioCorrente").SelectedValue = 1
            Application.DoEvents()
            Assert.Equal(2, d.Messaggi.Count)
        End Using
        Assert.Equal(8, Campo(Of MyComboBox)(frm, "cmbMese").SelectedValue)
        Assert.Equal({0, 0}, {Campo(Of MyComboBox)(frm, "cmbArchivioCorrente").SelectedValue, cfg.CurrentArchiveID})
        Assert.Equal("15", Righe(frm, "dtGestione").Single()("Consuntivo").ToString)
        ArchiviTests.Premi(frm, 22)
        frm.Close()
        Assert.Equal(15.0, SpeseSalvate(cfg, 8, 2025).Single.Consuntivo)
    End Sub

    ''' <summary>
    ''' Clearing the actual amounts in both grids brings all four monthly totals to zero; command 23
    ''' then drops the edits.
    ''' </summary>
    <Fact>
    Public Sub ClearedAmountsLeaveTheTotals()
        Dim cfg As ConfigurazioniSoftware = ConfigurazioniTests.NuovaConfigurazione()
        Spesa(cfg, New Date(2025, 6, 2), "Luce", 80, True)
        Call New Entrate With {.ConfigurazioniSoftware = cfg}.SaveOne(New EntrataClass With {.Data = New Date(2025, 6, 27), .Descrizione = "Stipendio", .Consuntivo = 1000, .IsIncassata = True})
        Dim frm = Apri(cfg, 6, 2025)
        Digita(frm, "gridGestione", 0, "Consuntivo", "")
        Digita(frm, "gridEntrate", 0, "Consuntivo", "")
        Assert.Equal(Enumerable.Repeat(Importo(cfg, 0), 4), {"txtTotaleMensile", "txtTotalePagato", "txtTotaleEntrate", "txtTotaleIncassato"}.Select(Function(n) Testo(frm, n)))
        ArchiviTests.Premi(frm, 23)
        frm.Close()
    End Sub

    ''' <summary>
    ''' Command 23 removes the typed row, resets the total and writes no August file.
    ''' </summary>
    <Fact>
    Public Sub AbandonDropsTheEditsAndSavesNothing()
        Dim cfg As ConfigurazioniSoftware = ConfigurazioniTests.NuovaConfigurazione()
        Dim frm = Apri(cfg, 8, 2025)
        Digita(frm, "gridGestione", 0, "Giorno", "4")
        Digita(frm, "gridGestione", 0, "Consuntivo", "15")
        ArchiviTests.Premi(frm, 23)
        Assert.Empty(Righe(frm, "dtGestione"))
        Assert.Equal(Importo(cfg, 0), Testo(frm, "txtTotaleMensile"))
        frm.Close()
        Assert.False(IO.File.Exists(cfg.PercorsoFilesDB & "2025\GestioneSpese 08.xml"))
    End Sub

    ''' <summary>
    ''' Command 26 opens the print options on the month shown, 9/2025, with output Video.
    ''' </summary>
    <Fact>
    Public Sub PrintOptionsOpenOnTheMonthShown()
        Dim cfg As ConfigurazioniSoftware = ConfigurazioniTests.NuovaConfigurazione()
        Dim frm = Apri(cfg, 9, 2025)
        Dim Aperta As String = Nothing
        Using d As New ChiudiDialoghi()
            d.AltroDialogo = Sub(f)
                                 Dim p = CType(f, SpeseGestione.ParametriStampa)
                                 Aperta = Campo(Of MyComboBox)(p, "cmbMese").SelectedValue.ToString & "/" & Campo(Of MyNumericBox)(p, "txtAnno").Text & " " & p.OutputStampa.ToString
                                 f.Close()
                             End Sub
            ArchiviTests.Premi(frm, 26)
        End Using
        Assert.Equal("9/2025 Video", Aperta)
        frm.Close()
    End Sub

    ''' <summary>
    ''' The file is deleted first, so the workbook read back is the new one. Command 97 writes two
    ''' worksheets, and the second holds Luce.
    ''' </summary>
    <Fact>
    Public Sub ExcelWritesBothGridsToAWorkbook()
        Dim cfg As ConfigurazioniSoftware = ConfigurazioniTests.NuovaConfigurazione()
        Spesa(cfg, New Date(2025, 10, 2), "Luce", 80, True)
        Dim File As String = IO.Path.Combine(IO.Path.GetTempPath(), "mese.xlsx")
        IO.File.Delete(File)
        Dim frm = Apri(cfg, 10, 2025)
        Using d As New ChiudiDialoghi()
            d.AltroDialogo = Sub(f)
                                 ExcelTests.DialogoFile(f, File, "Save").PerformClick()
                             End Sub
            ArchiviTests.Premi(frm, 97)
        End Using
        frm.Close()
        Using Cartella As New ClosedXML.Excel.XLWorkbook(File)
            Assert.Equal(2, Cartella.Worksheets.Count)
            Assert.Contains(Cartella.Worksheet(2).CellsUsed(), Function(c) c.GetString() = "Luce")
        End Using
    End Sub

    ''' <summary>
    ''' The currency is changed while the window from command 16 is open. Once it closes, the column
    ''' caption and both total labels end with (USD).
    ''' </summary>
    <Fact>
    Public Sub OptionsChangeTheCurrencyShown()
        Dim cfg As ConfigurazioniSoftware = ConfigurazioniTests.NuovaConfigurazione()
        Dim frm = Apri(cfg, 11, 2025)
        Using d As New ChiudiDialoghi()
            d.AltroDialogo = Sub(f)
                                 cfg.CurrentOptions.Valuta = "USD"
                                 f.Close()
                             End Sub
            ArchiviTests.Premi(frm, 16)
        End Using
        Assert.EndsWith("(USD)", Campo(Of C1DataColumn)(frm, "gridGestione_colConsuntivo").Caption)
        Assert.EndsWith("(USD)", Testo(frm, "lblTotaleMensile"))
        Assert.EndsWith("(USD)", Testo(frm, "lblTotaleSpeseAnnuali"))
        frm.Close()
    End Sub

    <Fact>
    Public Sub ReadOnlyAttachmentsCanOnlyBeOpened()
        Dim cfg As ConfigurazioniSoftware = ConfigurazioniTests.NuovaConfigurazione()
        Dim frm As New SpeseGestione.Allegati With {.ConfigurazioniSoftware = cfg, .CanEdit = False,
            .AllegatiList = New List(Of AllegatoMovimentoClass) From {New AllegatoMovimentoClass With {.Descrizione = "Ricevuta", .FileName = "r.txt"}}}
        frm.Show()
        Application.DoEvents()
        ' With CanEdit False, only Apri and Annulla are enabled.
        Assert.Equal({"btnApri", "btnAnnulla"}, {"btnAggiungi", "btnApri", "btnElimina", "btnOK", "btnAnnulla"}.Where(Function(n) Campo(Of MyButton)(frm, n).Enabled))
        IO.File.WriteAllText(cfg.PercorsoFilesAllegati & "r.txt", "r")
        ' The SitoFinto stubs directory is put first on PATH, only if it is not already there. The
        ' browser log is cleared, so the last page read back comes from this open.
        If Not Environment.GetEnvironmentVariable("PATH").StartsWith(SitoFinto.Radice & "/stubs/bin:") Then
            Environment.SetEnvironmentVariable("PATH", SitoFinto.Radice & "/stubs/bin:" & Environment.GetEnvironmentVariable("PATH"))
        End If
        IO.File.Delete(SitoFinto.LogBrowser)
        Campo(Of MyButton)(frm, "btnApri").PerformClick()
        Assert.EndsWith("/Allegati/r.txt", SitoFinto.PagineAperte().Last)
        Campo(Of MyButton)(frm, "btnAnnulla").PerformClick()
        Assert.False(frm.bSeleziona)
    End Sub

    ''' <summary>
    ''' The expected anchor depends on the configured language: Italian gets #Gestione_Spese, and
    ''' any other language gets #Expense_Management.
    ''' </summary>
    <Fact>
    Public Sub HelpOpensTheExpenseManagementTopic()
        Dim cfg As ConfigurazioniSoftware = ConfigurazioniTests.NuovaConfigurazione()
        Dim frm = Apri(cfg, 2, 2025)
        Assert.Equal(If(cfg.CurrentOptions.LinguaUtente = "ITALIANO", "#Gestione_Spese", "#Expense_Management"), ArchiviTests.Aiuto(frm))
        frm.Close()
    End Sub

End Class
