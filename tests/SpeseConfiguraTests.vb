Imports Configurazioni
Imports Xunit

''' <summary>SpeseConfigura.MovimentiRicorrenti (e Ricerca.MovimentoConfigura), aperta come dal lanciatore: spese o entrate.</summary>
Public Class SpeseConfiguraTests

    ''' <summary>
    ''' Configuration and movement type are set in the initializer, before Show, so the form already
    ''' has them when it loads. DoEvents then runs the pending load messages, so the caller gets a
    ''' ready form. Without a type the form opens for expenses, which appear as type 0 in the saved
    ''' rows.
    ''' </summary>
    Private Shared Function Apri(cfg As ConfigurazioniSoftware, Optional Tipo As TipoMovimentoClass = TipoMovimentoClass.Spesa) As SpeseConfigura.MovimentiRicorrenti
        Dim frm As New SpeseConfigura.MovimentiRicorrenti With {.ConfigurazioniSoftware = cfg, .TipoMovimento = Tipo}
        frm.Show()
        Application.DoEvents()
        Return frm
    End Function

    ''' <summary>
    ''' Looks the control up by name through ArchiviTests.Campo. Callers use it for text boxes and
    ''' the category combo alike, reading or setting Text.
    ''' </summary>
    Private Shared Function Testo(frm As Form, Nome As String) As Control
        Return ArchiviTests.Campo(Of Control)(frm, Nome)
    End Function

    ''' <summary>
    ''' Fills one entry the way a user would: command 21, then description, amount and category,
    ''' then command 22, after which the tests find the entry in the form. The category is always
    ''' assigned, so the empty default also writes an empty text into the combo.
    ''' </summary>
    Private Shared Sub Crea(frm As Form, Descrizione As String, Importo As String, Optional Categoria As String = "")
        ArchiviTests.Premi(frm, 21)
        Testo(frm, "txtDescrizione").Text = Descrizione
        Testo(frm, "txtImporto").Text = Importo
        Testo(frm, "cmbCategoria").Text = Categoria
        ArchiviTests.Premi(frm, 22)
    End Sub

    ''' <summary>Le righe di MovimentiConfigura.xml dell'archivio corrente: tipo:codice:descrizione:categoria.</summary>
    Private Shared Function Salvati(cfg As ConfigurazioniSoftware) As String
        ' A separate MovimentiConfigura reads the file from disk, so the result shows only what
        ' the form has already written, never its pending rows. Rows are sorted by Codice, and
        ' each becomes type:code:description:category joined by commas, so an expense with code 2
        ' and no category reads 0:2:Luce:.
        Dim Lettura As New MovimentiConfigura With {.ConfigurazioniSoftware = cfg}
        Lettura.LoadTable()
        Return String.Join(",", Lettura.dtArchivio.Select("", "Codice").Select(Function(r) r("TipoMovimento").ToString & ":" & r("Codice").ToString & ":" & r("Descrizione").ToString & ":" & r("Categoria").ToString))
    End Function

    ''' <summary>
    ''' Codes follow creation order, 1 then 2. The file is still absent after both entries, so they
    ''' stay in memory until command 9, which disposes the form and writes them.
    ''' </summary>
    <Fact>
    Public Sub TwoExpensesAreWrittenOnClose()
        Dim cfg As ConfigurazioniSoftware = ConfigurazioniTests.NuovaConfigurazione()
        Dim frm = Apri(cfg)
        Crea(frm, "Affitto", "500", "Casa")
        Crea(frm, "Luce", "80")
        Assert.False(IO.File.Exists(cfg.PercorsoFilesDB & "MovimentiConfigura.xml"))
        ArchiviTests.Premi(frm, 9)
        Assert.True(frm.IsDisposed)
        Assert.Equal("0:1:Affitto:Casa,0:2:Luce:", Salvati(cfg))
    End Sub

    ''' <summary>
    ''' Entries are created as Telefono, Affitto, Luce (codes 1, 2, 3), yet navigation follows the
    ''' descriptions: first is Affitto, next Luce, last Telefono, and previous Luce again. The
    ''' amount 80 checks that the whole record is reloaded, not just its description.
    ''' </summary>
    <Fact>
    Public Sub MovesFollowDescriptionOrder()
        Dim cfg As ConfigurazioniSoftware = ConfigurazioniTests.NuovaConfigurazione()
        Dim frm = Apri(cfg)
        Crea(frm, "Telefono", "30")
        Crea(frm, "Affitto", "500")
        Crea(frm, "Luce", "80")
        Dim Barra As MyBubbleBar = ArchiviTests.Barra(frm)
        Barra.tlbBtnPrimo.PerformClick()
        Assert.Equal("Affitto", Testo(frm, "txtDescrizione").Text)
        Barra.tlbBtnSuccessivo.PerformClick()
        Assert.Equal("Luce", Testo(frm, "txtDescrizione").Text)
        Barra.tlbBtnUltimo.PerformClick()
        Assert.Equal("Telefono", Testo(frm, "txtDescrizione").Text)
        Barra.tlbBtnPrecedente.PerformClick()
        Assert.Equal("Luce", Testo(frm, "txtDescrizione").Text)
        Assert.Equal("80", Testo(frm, "txtImporto").Text)
        frm.Close()
    End Sub

    ''' <summary>
    ''' The confirmation, answered Yes, quotes the current entry, which is the last one created.
    ''' After the delete the fields are empty, and a plain Close still writes, leaving only code 1.
    ''' </summary>
    <Fact>
    Public Sub DeleteIsWrittenOnClose()
        Dim cfg As ConfigurazioniSoftware = ConfigurazioniTests.NuovaConfigurazione()
        Dim frm = Apri(cfg)
        Crea(frm, "Affitto", "500")
        Crea(frm, "Luce", "80")
        Using d As New ChiudiDialoghi(DialogResult.Yes)
            ArchiviTests.Premi(frm, 24)
            Assert.Equal({cfg.DescrizioniInLingua(130) & " 'Luce'?"}, d.Messaggi)
        End Using
        Assert.Equal("", Testo(frm, "txtDescrizione").Text)
        frm.Close()
        Assert.Equal("0:1:Affitto:", Salvati(cfg))
    End Sub

    ''' <summary>
    ''' Even when the form is opened for incomes, the English help anchor is the expense
    ''' configuration topic.
    ''' </summary>
    <Fact>
    Public Sub HelpOpensTheExpenseTopic()
        Dim cfg As ConfigurazioniSoftware = ConfigurazioniTests.NuovaConfigurazione()
        cfg.CurrentOptions.LinguaUtente = "ENGLISH"
        Dim frm = Apri(cfg, TipoMovimentoClass.Entrata)
        Assert.Equal("#Expense_Configuration", ArchiviTests.Aiuto(frm))
        frm.Close()
    End Sub

    ''' <summary>
    ''' The callback reads the file while the report dialog is open, so the assertion proves the
    ''' pending entry was written before that dialog appeared. The dialog is kept so its type can be
    ''' checked after the Using block.
    ''' </summary>
    <Fact>
    Public Sub VideoWritesPendingEntriesBeforeTheReport()
        Dim cfg As ConfigurazioniSoftware = ConfigurazioniTests.NuovaConfigurazione()
        Dim frm = Apri(cfg)
        Crea(frm, "Affitto", "500")
        Dim Dialogo As Form = Nothing
        Dim Scritti As String = Nothing
        Using d As New ChiudiDialoghi()
            d.AltroDialogo = Sub(f)
                                 Dialogo = f
                                 Scritti = Salvati(cfg)
                                 f.Close()
                             End Sub
            ArchiviTests.Premi(frm, 26)
        End Using
        Assert.IsType(Of Reports.ReportConfig_New)(Dialogo)
        Assert.Equal("0:1:Affitto:", Scritti)
        frm.Close()
    End Sub

    ''' <summary>
    ''' Affitto's amount is changed to 1, and command 23 restores both 500 and Casa. The second half
    ''' repeats the edit through a keystroke, then prints, answering Yes to the abandon question and
    ''' closing the print dialog. The same values come back, and the file still holds the originals.
    ''' </summary>
    <Fact>
    Public Sub AbbandonaAndPrintRestoreTheEntry()
        Dim cfg As ConfigurazioniSoftware = ConfigurazioniTests.NuovaConfigurazione()
        Dim frm = Apri(cfg)
        Crea(frm, "Affitto", "500", "Casa")
        Crea(frm, "Luce", "80")
        ArchiviTests.Barra(frm).tlbBtnPrimo.PerformClick()
        Testo(frm, "txtImporto").Text = "1"
        ArchiviTests.Premi(frm, 23)
        Assert.Equal("500", Testo(frm, "txtImporto").Text)
        Assert.Equal("Casa", Testo(frm, "cmbCategoria").Text)
        ' la stampa, confermato l'abbandono delle modifiche, fa lo stesso
        Testo(frm, "txtImporto").Focus()
        Testo(frm, "txtImporto").Text = "2"
        ' Calls the protected Control.OnKeyPress on the form through reflection, raising its
        ' KeyPress event with the character 2 as a real keystroke would.
        GetType(Control).GetMethod("OnKeyPress", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(frm, {New KeyPressEventArgs("2"c)})
        Using d As New ChiudiDialoghi(DialogResult.Yes)
            d.AltroDialogo = Sub(f) f.Close()
            ArchiviTests.Premi(frm, 26)
        End Using
        Assert.Equal("500", Testo(frm, "txtImporto").Text)
        Assert.Equal("Casa", Testo(frm, "cmbCategoria").Text)
        frm.Close()
        Assert.Equal("0:1:Affitto:Casa,0:2:Luce:", Salvati(cfg))
    End Sub

    ''' <summary>
    ''' Telefono is created before Affitto, but the find grid shows both rows by description, so row
    ''' 1 is Telefono. Accepting it keeps the form open with that entry loaded.
    ''' </summary>
    <Fact>
    Public Sub TrovaLoadsThePickedEntry()
        Dim cfg As ConfigurazioniSoftware = ConfigurazioniTests.NuovaConfigurazione()
        Dim frm = Apri(cfg)
        Crea(frm, "Telefono", "30")
        Crea(frm, "Affitto", "500")
        Dim Righe As Integer = -1
        Using d As New ChiudiDialoghi()
            d.AltroDialogo = Sub(f)
                                 Dim Griglia As MyDataGrid = f.Controls.OfType(Of MyDataGrid)().First()
                                 Righe = Griglia.RowCount
                                 Griglia.Row = 1
                                 f.AcceptButton.PerformClick()
                             End Sub
            ArchiviTests.Barra(frm).tlbBtnTrova.PerformClick()
        End Using
        Assert.Equal(2, Righe)
        Assert.True(frm.Visible)
        Assert.Equal("Telefono", Testo(frm, "txtDescrizione").Text)
        frm.Close()
    End Sub

    ''' <summary>
    ''' Cancelling the find dialog closes the whole form, and the entry created before is still
    ''' written.
    ''' </summary>
    <Fact>
    Public Sub TrovaCancelledClosesTheForm()
        Dim cfg As ConfigurazioniSoftware = ConfigurazioniTests.NuovaConfigurazione()
        Dim frm = Apri(cfg)
        Crea(frm, "Affitto", "500")
        Using d As New ChiudiDialoghi()
            d.AltroDialogo = Sub(f) f.CancelButton.PerformClick()
            ArchiviTests.Barra(frm).tlbBtnTrova.PerformClick()
        End Using
        Assert.True(frm.IsDisposed)
        Assert.Equal("0:1:Affitto:", Salvati(cfg))
    End Sub

    <Fact>
    Public Sub IncomesAndExpensesShareTheFileButNotTheList()
        Dim cfg As ConfigurazioniSoftware = ConfigurazioniTests.NuovaConfigurazione()
        Dim Entrate = Apri(cfg, TipoMovimentoClass.Entrata)
        Crea(Entrate, "Stipendio", "2000")
        Entrate.Close()
        Dim Spese = Apri(cfg)
        Assert.Equal("", Testo(Spese, "txtDescrizione").Text)
        Crea(Spese, "Affitto", "500")
        Spese.Close()
        Assert.Equal("1:1:Stipendio:,0:2:Affitto:", Salvati(cfg))
    End Sub

    ''' <summary>
    ''' The duplicate check ignores case: AFFITTO is refused. The message quotes the stored Affitto
    ''' between texts 124 and 125, and only one row is written.
    ''' </summary>
    <Fact>
    Public Sub DuplicateDescriptionIsRefused()
        Dim cfg As ConfigurazioniSoftware = ConfigurazioniTests.NuovaConfigurazione()
        Dim frm = Apri(cfg)
        Crea(frm, "Affitto", "500")
        Using d As New ChiudiDialoghi()
            Crea(frm, "AFFITTO", "600")
            Assert.Equal({cfg.DescrizioniInLingua(124) & " 'Affitto' " & cfg.DescrizioniInLingua(125)}, d.Messaggi)
        End Using
        frm.Close()
        Assert.Equal("0:1:Affitto:", Salvati(cfg))
    End Sub

    ''' <summary>
    ''' With message 833 set on the category combo, an entry without a category is refused with that
    ''' text. No code is given and nothing is left pending. The next valid entry still gets code 1,
    ''' and the file holds no blank row.
    ''' </summary>
    <Fact>
    Public Sub RefusedSaveLeavesNoBlankRow()
        Dim cfg As ConfigurazioniSoftware = ConfigurazioniTests.NuovaConfigurazione()
        Dim frm = Apri(cfg)
        ' la categoria resa obbligatoria: SalvataggioDati rifiuta il nuovo movimento senza
        CType(Testo(frm, "cmbCategoria"), MyComboBox).IndiceMsg = 833
        Using d As New ChiudiDialoghi()
            Crea(frm, "Luce", "80")
            Assert.Equal({cfg.DescrizioniInLingua(833)}, d.Messaggi)
        End Using
        Assert.Equal("", Testo(frm, "txtCodice").Text)
        ' nulla da scrivere
        Assert.False(ArchiviTests.Campo(Of Boolean)(frm, "bSalvataggioArchivio"))
        Crea(frm, "Affitto", "500", "Casa")
        frm.Close()
        Assert.Equal("0:1:Affitto:Casa", Salvati(cfg))
    End Sub

    ''' <summary>
    ''' Archive 1 is listed and given one entry, Mutuo with code 1, before the form opens on archive
    ''' 0.
    ''' </summary>
    <Fact>
    Public Sub ArchiveSwitchLoadsAndSavesThatArchive()
        Dim cfg As ConfigurazioniSoftware = ConfigurazioniTests.NuovaConfigurazione()
        Dim Elenco As New Configurazioni.Archivi With {.ConfigurazioniSoftware = cfg}
        Elenco.dtArchivio.Rows.Add(1, "Casa al mare")
        Elenco.SaveTable()
        cfg.CurrentArchiveID = 1
        ' The folder of archive 1 is created first, so SaveTable has a place to write its file.
        IO.Directory.CreateDirectory(cfg.PercorsoFilesDB)
        Dim Mare As New MovimentiConfigura With {.ConfigurazioniSoftware = cfg}
        Mare.LoadTable()
        Mare.dtArchivio.Rows.Add(0, 1, "Mutuo", 700, "", Date.Today, 1, 1, 0)
        Mare.SaveTable()
        cfg.CurrentArchiveID = 0

        Dim frm = Apri(cfg)
        Crea(frm, "Affitto", "500")
        ' Choosing archive 1 switches the configuration and loads Mutuo, and Condominio then gets
        ' code 2 there. Affitto, pending before the switch, ends up in archive 0's file.
        CType(Testo(frm, "cmbArchivioCorrente"), MyComboBox).SelectedValue = 1
        Application.DoEvents()
        Assert.Equal(1, cfg.CurrentArchiveID)
        Assert.Equal("Mutuo", Testo(frm, "txtDescrizione").Text)
        Crea(frm, "Condominio", "90")
        frm.Close()
        Assert.Equal("0:1:Mutuo:,0:2:Condominio:", Salvati(cfg))
        cfg.CurrentArchiveID = 0
        Assert.Equal("0:1:Affitto:", Salvati(cfg))
    End Sub

End Class
