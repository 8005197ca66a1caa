Imports System.Drawing.Printing
Imports System.Text.RegularExpressions
Imports Configurazioni
Imports DataDynamics.ActiveReports
Imports Xunit

''' <summary>Reports.ReportConfig_New e i suoi report, aperti dai loro chiamanti: SpeseGestione.ParametriStampa, VisualizzazioneAvanzata.Stampa, SpeseConfigura.MovimentiRicorrenti.</summary>
Public Class ReportsTests

    ''' <summary>
    ''' The single Viewer placed directly on the report form; Single throws if there is none or more
    ''' than one.
    ''' </summary>
    Private Shared Function Visore(f As Form) As Viewer.Viewer
        Return f.Controls.OfType(Of Viewer.Viewer)().Single()
    End Function

    ''' <summary>I testi di ogni pagina del PDF scritto da PdfExport (il suo strato di testo), uniti da "|".</summary>
    Private Shared Function Pagine(File As String) As List(Of String)
        ' Read with code page 28591 so that the ASCII operators of the PDF can be matched as text.
        Dim Pdf As String = Text.Encoding.GetEncoding(28591).GetString(IO.File.ReadAllBytes(File))
        ' Each page's text layer follows its "/Im1 Do Q" marker, so the part before the first
        ' marker is skipped. Up to the next "ET", every "(…) Tj" string is taken, with escaped
        ' characters allowed inside, and the backslash escapes are then undone: "(Affitto \(1\))
        ' Tj" gives "Affitto (1)".
        Return Pdf.Split({"/Im1 Do Q"}, StringSplitOptions.None).Skip(1).Select(
            Function(p) String.Join("|", Regex.Matches(p.Substring(0, p.IndexOf("ET")), "\(((?:\\.|[^\\)])*)\) Tj").Cast(Of Match).Select(Function(m) Regex.Replace(m.Groups(1).Value, "\\(.)", "$1")))).ToList
    End Function

    ''' <summary>Il documento mostrato dall'anteprima che si apre mentre Azione gira, come pagine di testo.</summary>
    Private Shared Function Anteprima(Azione As Action) As List(Of String)
        ' An empty temp file: if no preview opens, Pagine finds no marker and returns an empty
        ' list, so Assert.Single fails.
        Dim File As String = IO.Path.GetTempFileName()
        Using d As New ChiudiDialoghi()
            d.AltroDialogo = Sub(f)
                                 If TypeOf f Is Reports.ReportConfig_New Then
                                     ' The previewed document is exported and the preview closed,
                                     ' so Azione can return.
                                     Call New Export.Pdf.PdfExport().Export(Visore(f).Document, File)
                                     f.Close()
                                 End If
                             End Sub
            Azione()
        End Using
        Return Pagine(File)
    End Function

    ''' <summary>
    ''' Quanti expenses "Affitto i" at 500 + i from 5 January 2023, repeating every 1 Mesi with no
    ''' end, plus one income every 2 Anni ending 31 December 2030 with ID Quanti + 1. Quanti = 1
    ''' gives Affitto 1 at 501 and Stipendio with ID 2.
    ''' </summary>
    Private Shared Function Ricorrenti(cfg As ConfigurazioniSoftware, Quanti As Integer) As MovimentiConfigura
        Dim Movimenti As New MovimentiConfigura With {.ConfigurazioniSoftware = cfg}
        Movimenti.LoadTable()
        For i As Integer = 1 To Quanti
            ' The values follow the column order of the table that LoadTable builds.
            Movimenti.dtArchivio.Rows.Add(CInt(TipoMovimentoClass.Spesa), i, "Affitto " & i, 500.0 + i, "Casa", New Date(2023, 1, 5), CInt(RipetizioneMovimentoClass.Mesi), 1, CInt(DataFineOpzioneClass.Nessuna), DBNull.Value)
        Next
        Movimenti.dtArchivio.Rows.Add(CInt(TipoMovimentoClass.Entrata), Quanti + 1, "Stipendio", 1500.0, "Lavoro", New Date(2023, 1, 27), CInt(RipetizioneMovimentoClass.Anni), 2, CInt(DataFineOpzioneClass.Data), New Date(2030, 12, 31))
        Movimenti.SaveTable()
        Return Movimenti
    End Function

    Private Shared Function Configura(cfg As ConfigurazioniSoftware) As SpeseConfigura.MovimentiRicorrenti
        ' Opened on the expense type, shown modeless and left to load before Premi acts on it.
        Dim frm As New SpeseConfigura.MovimentiRicorrenti With {.ConfigurazioniSoftware = cfg, .TipoMovimento = TipoMovimentoClass.Spesa}
        frm.Show()
        Application.DoEvents()
        Return frm
    End Function

    <Fact>
    Public Sub MonthlyReportFromParametriStampaGroupsIncomesAndExpensesWithTotals()
        Dim cfg = ConfigurazioniTests.NuovaConfigurazione()
        ' March 2023 holds expenses of 600 and 80.5 and an income of 1500.
        Call New Configurazioni.Spese With {.ConfigurazioniSoftware = cfg}.Save({SpeseControllaTests.Spesa(New Date(2023, 3, 1), "Affitto", 600, "Casa", True),
                                                                                   SpeseControllaTests.Spesa(New Date(2023, 3, 10), "Luce", 80.5, "Casa", True)}.ToList)
        Call New Configurazioni.Entrate With {.ConfigurazioniSoftware = cfg}.Save({New EntrataClass With {.ID = -1, .Data = New Date(2023, 3, 27), .DataOld = New Date(2023, 3, 27), .Descrizione = "Stipendio", .Consuntivo = 1500}}.ToList)
        ' Video output for March 2023; btnOK then opens the preview that Anteprima exports.
        Dim frm As New SpeseGestione.ParametriStampa With {.ConfigurazioniSoftware = cfg, .OutputStampa = Reports.ReportConfig_New.valTipoDiStampa.Video, .MeseVisualizzato = 3, .AnnoVisualizzato = 2023}
        frm.Show()
        Application.DoEvents()

        Dim Testo = Assert.Single(Anteprima(Sub() ArchiviTests.Campo(Of MyButton)(frm, "btnOK").PerformClick()))
        ' Numbers are formatted with cfg.GetFormatoNumeri, the format the expected report text
        ' must use, so the checks do not depend on culture.
        Dim N As Func(Of Double, String) = Function(v) v.ToString(cfg.GetFormatoNumeri)
        Assert.StartsWith(cfg.DescrizioniInLingua(794) & " - " & cfg.DescrizioniInLingua(40) & " 2023|", Testo)
        Assert.Contains($"|{cfg.DescrizioniInLingua(723)}|27|Stipendio|{N(1500)}|{cfg.DescrizioniInLingua(777)}|{N(1500)}|{cfg.DescrizioniInLingua(722)}|", Testo)
        Assert.Contains($"|1|Affitto|{N(-600)}|", Testo)
        Assert.Contains($"|10|Luce|{N(-80.5)}|", Testo)
        ' Expenses print negative: the total is -680.5 = -(600 + 80.5) and the balance 819.5 =
        ' 1500 - 680.5.
        Assert.Contains($"|{cfg.DescrizioniInLingua(778)}|{N(-680.5)}|{cfg.DescrizioniInLingua(721)}|{N(819.5)}|", Testo)
    End Sub

    <Fact>
    Public Sub AdvancedReportFromStampaListsTheItemByDateWithItsTotal()
        Dim cfg = ConfigurazioniTests.NuovaConfigurazione()
        ' Luce in March (False) and in April (True), plus Gas, which the filter must drop.
        Dim Spese = {SpeseControllaTests.Spesa(New Date(2023, 4, 10), "Luce", 20, "Casa", True), SpeseControllaTests.Spesa(New Date(2023, 3, 10), "Luce", 10.25, "Casa", False),
                     SpeseControllaTests.Spesa(New Date(2023, 3, 12), "Gas", 40, "Casa", True)}.ToList
        Call New Configurazioni.Spese With {.ConfigurazioniSoftware = cfg}.Save(Spese)
        Dim Utilizzate As New SpeseUtilizzate With {.ConfigurazioniSoftware = cfg}
        Utilizzate.LoadTable()
        Utilizzate.AddRicorrenza(Spese)
        Utilizzate.SaveTable()
        Dim frm As New VisualizzazioneAvanzata.Spese With {.ConfigurazioniSoftware = cfg}
        frm.Show()
        Application.DoEvents()
        ' Range March to April 2023, Luce only, with panelLimiti_chkSpeseNonPagate ticked.
        ArchiviTests.Campo(Of MyComboBox)(frm, "panelLimiti_cmbMeseDal").SelectedValue = 3
        ArchiviTests.Campo(Of MyComboBox)(frm, "panelLimiti_cmbAnnoDal").Text = "2023"
        ArchiviTests.Campo(Of MyComboBox)(frm, "panelLimiti_cmbMeseAl").SelectedValue = 4
        ArchiviTests.Campo(Of MyComboBox)(frm, "panelLimiti_cmbAnnoAl").Text = "2023"
        ArchiviTests.Campo(Of MyComboBox)(frm, "panelLimiti_cmbSpesa").SelectedValue = "Luce"
        ArchiviTests.Campo(Of MyCheckBox)(frm, "panelLimiti_chkSpeseNonPagate").Checked = True

        Dim File As String = IO.Path.GetTempFileName()
        Using d As New ChiudiDialoghi()
            d.AltroDialogo = Sub(f)
                                 ' Tag marks the Stampa dialog as handled, so its OK is posted
                                 ' only once even if the callback sees it again.
                                 If TypeOf f Is VisualizzazioneAvanzata.Stampa AndAlso f.Tag Is Nothing Then
                                     f.Tag = "OK"
                                     f.BeginInvoke(New MethodInvoker(AddressOf ArchiviTests.Campo(Of MyButton)(f, "_btnOK").PerformClick))
                                 ElseIf TypeOf f Is Reports.ReportConfig_New Then
                                     Call New Export.Pdf.PdfExport().Export(Visore(f).Document, File)
                                     f.Close()
                                 End If
                             End Sub
            ArchiviTests.Premi(frm, 26)
        End Using
        frm.Close()

        Dim N As Func(Of Double, String) = Function(v) v.ToString(cfg.GetFormatoNumeri)
        Dim Testo = Assert.Single(Pagine(File))
        Assert.StartsWith(cfg.DescrizioniInLingua(768) & "|", Testo)
        ' Rows by date with a running total: 10.25 in March, then 20 in April giving 30.25 = 10.25
        ' + 20; the X appears only on the April row, the one saved with True.
        Assert.Contains($"|{New Date(2023, 3, 10).ToShortDateString}|Luce|{N(10.25)}|{N(10.25)}|{New Date(2023, 4, 10).ToShortDateString}|Luce|{N(20)}|X|{N(30.25)}|{cfg.DescrizioniInLingua(778)}|{N(30.25)}|", Testo)
        Assert.DoesNotContain("Gas", Testo)
    End Sub

    <Fact>
    Public Sub RecurringReportFromMovimentiRicorrentiListsBothKinds()
        Dim cfg = ConfigurazioniTests.NuovaConfigurazione()
        Ricorrenti(cfg, 1)
        Dim frm = Configura(cfg)

        Dim Testo = Assert.Single(Anteprima(Sub() ArchiviTests.Premi(frm, 26)))
        frm.Close()
        Dim N As Func(Of Double, String) = Function(v) v.ToString(cfg.GetFormatoNumeri)
        Assert.StartsWith(cfg.DescrizioniInLingua(701) & "|", Testo)
        ' The expense row shows "1" with text 35 and text 54 where the income row shows its end
        ' date; the income row shows "2" with text 36.
        Assert.Contains($"|{cfg.DescrizioniInLingua(866)}|Affitto 1|Casa|{N(501)}|{New Date(2023, 1, 5).ToShortDateString}|1 {cfg.DescrizioniInLingua(35)}|{cfg.DescrizioniInLingua(54)}|", Testo)
        Assert.Contains($"|{cfg.DescrizioniInLingua(865)}|Stipendio|Lavoro|{N(1500)}|{New Date(2023, 1, 27).ToShortDateString}|2 {cfg.DescrizioniInLingua(36)}|{New Date(2030, 12, 31).ToShortDateString}|", Testo)
    End Sub

    <Fact>
    Public Sub PdfButtonOfThePreviewWritesOnePagePerReportPage()
        Dim cfg = ConfigurazioniTests.NuovaConfigurazione()
        ' 100 expenses plus the income, which the test expects to fill three report pages.
        Ricorrenti(cfg, 100)
        Dim frm = Configura(cfg)
        Dim File As String = IO.Path.Combine(IO.Path.GetTempPath(), "Ricorrenti " & Guid.NewGuid.ToString & ".pdf")
        Dim PagineReport As Integer

        Using d As New ChiudiDialoghi()
            d.AltroDialogo = Sub(f)
                                 ' Handled once: the page count is taken before the PDF is
                                 ' written, then the last toolbar button of the viewer is clicked
                                 ' and the form closed, both from the form's own message loop.
                                 If TypeOf f Is Reports.ReportConfig_New AndAlso f.Tag Is Nothing Then
                                     f.Tag = "PDF"
                                     PagineReport = Visore(f).Document.Pages.Count
                                     Dim Pulsante = Visore(f).Controls.OfType(Of ToolStrip).Single.Items.OfType(Of ToolStripButton).Last
                                     f.BeginInvoke(New MethodInvoker(Sub()
                                                                         Pulsante.PerformClick()
                                                                         f.Close()
                                                                     End Sub))
                                 ElseIf f.Text = cfg.DescrizioniInLingua(789) Then
                                     ExcelTests.DialogoFile(f, File, "Save").PerformClick()
                                 End If
                             End Sub
            ArchiviTests.Premi(frm, 26)
            ' After saving there must be exactly one message, text 170.
            Assert.Equal({cfg.DescrizioniInLingua(170)}, d.Messaggi)
        End Using
        frm.Close()

        Dim Testi = Pagine(File)
        Assert.Equal(3, PagineReport)
        Assert.Equal(PagineReport, Testi.Count)
        ' The count of "/Type /Page " objects must agree too; the trailing space leaves out "/Type
        ' /Pages".
        Assert.Equal(PagineReport, Regex.Matches(IO.File.ReadAllText(File, Text.Encoding.GetEncoding(28591)), "/Type /Page ").Count)
        ' The last page holds Affitto 99 and the income, and every page repeats header text 701.
        Assert.Contains("|Affitto 99|", Testi(2))
        Assert.Contains("|Stipendio|", Testi(2))
        Assert.All(Testi, Sub(t) Assert.StartsWith(cfg.DescrizioniInLingua(701) & "|", t))
    End Sub

    <Fact>
    Public Sub PdfModeWritesTheReportToFileName()
        Dim cfg = ConfigurazioniTests.NuovaConfigurazione()
        Dim File As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid.ToString & ".pdf")
        ' No ChiudiDialoghi is active here, so in Pdf mode ShowDialog has to end on its own after
        ' writing File.
        Using frm As New Reports.ReportConfig_New With {.ConfigurazioniSoftware = cfg, .ReportName = "Spese configurazione", .GestioneSpeseConfigura = Ricorrenti(cfg, 1),
                                                        .TipoDiStampa = Reports.ReportConfig_New.valTipoDiStampa.Pdf, .FileName = File}
            frm.ShowDialog()
        End Using
        Assert.Contains("|Affitto 1|", Assert.Single(Pagine(File)))
    End Sub

    <Fact>
    Public Sub DirectPrintWithoutPrinterEndsWithTheMessage()
        Dim cfg = ConfigurazioniTests.NuovaConfigurazione()
        Dim frm As New SpeseGestione.ParametriStampa With {.ConfigurazioniSoftware = cfg, .OutputStampa = Reports.ReportConfig_New.valTipoDiStampa.Stampante, .MeseVisualizzato = 3, .AnnoVisualizzato = 2023}
        frm.Show()
        Application.DoEvents()
        Dim Attese As Integer
        Using d As New ChiudiDialoghi()
            ' A report form still open after 6 s hangs: it is ended so the test fails instead of hanging.
            d.AltroDialogo = Sub(f)
                                 ' Counts the callback calls, so that Assert.True(Attese < 40)
                                 ' turns a forced Abort into a failure.
                                 Attese += 1
                                 If Attese = 40 Then f.DialogResult = DialogResult.Abort
                             End Sub
            ArchiviTests.Campo(Of MyButton)(frm, "btnOK").PerformClick()
            Assert.True(Attese < 40)
            ' The message is required only on a machine with no printer installed.
            If PrinterSettings.InstalledPrinters.Count = 0 Then Assert.Single(d.Messaggi)
        End Using
        ' OK must have closed and disposed the form, whatever the printer outcome.
        Assert.True(frm.IsDisposed)
    End Sub

End Class
