' Edits the recurring movements (expenses or incomes, chosen by TipoMovimento) that belong to the
' current archive. Load builds every control in code, places it on a row and column grid, and
' fills a hidden combo, cmbMove, whose list is the order that First, Previous, Next and Last step
' through. Toolbar clicks and function keys all go through FunzioniToolbar. It reads and writes
' rows of GestioneSpeseConfigura.dtArchivio, keeping the shown row in RowArchivio. bModifica
' tracks edits not yet saved and triggers the discard prompt. bSalvataggioArchivio tracks table
' changes that are written on archive switch, before printing, or when the form is disposed.
Imports DevComponents.DotNetBar

Imports FunzioniComuni.GestioneFiles

Imports Configurazioni

''' <summary>
''' The form is only usable once ConfigurazioniSoftware and, if needed, TipoMovimento have been set
''' by the caller, because Load reads both from its first lines.
''' </summary>
Public Class MovimentiRicorrenti
    Inherits Configurazioni.MyForm

#Region " Const & Var Public "

    ''' <summary>
    ''' Load dereferences this at once and hands the same instance to the four helper objects, so it
    ''' has to be assigned before the form is shown.
    ''' </summary>
    Public Property ConfigurazioniSoftware() As ConfigurazioniSoftware
#End Region

#Region " Const & Var Private "
    ''' <summary>
    ''' Used here only to test whether the archive file exists before printing and to create the
    ''' archive's folders when the archive changes.
    ''' </summary>
    Private ReadOnly FunzioniFiles As New FunzioniComuni.GestioneFiles

    'Pannello principale
    Private ReadOnly panelArchivio As New MyPanel
    Private ReadOnly lblArchivioCorrente As New MyLabel(1)
    Private ReadOnly cmbArchivioCorrente As New MyComboBox(1)
    Private ReadOnly lblDescrizione As New MyLabel(1)
    Private ReadOnly txtDescrizione As New MyTextBox(1)
    Private ReadOnly panelDettagliRow1 As New MyPanel
    Private ReadOnly panelDettagliRow2 As New MyPanel
    Private ReadOnly panelDettagliRow3 As New MyPanel
    Private ReadOnly lblImporto As New MyLabel(1)
    Private ReadOnly lblCategoria As New MyLabel(1)
    Private ReadOnly lblRipetiOgni As New MyLabel(1)
    ''' <summary>
    ''' Hidden and disabled, yet central: empty text marks a new entry that Save will number and
    ''' append; non-empty text means RowArchivio is the row on screen, which Abbandona restores and
    ''' Elimina removes.
    ''' </summary>
    Private ReadOnly txtCodice As New MyNumericBox
    Private ReadOnly txtImporto As New MyNumericBox
    Private ReadOnly txtRipetiOgni As New MyNumericBox
    Private ReadOnly cmbCategoria As New MyComboBox(1)
    Private ReadOnly lblDataInizio As New MyLabel(1)
    Private ReadOnly lblDataFine As New MyLabel(1)
    Private ReadOnly txtDataInizio As New MyDateBox
    Private ReadOnly txtDataFine As New MyDateBox
    ''' <summary>
    ''' Index 0 means no end date and keeps txtDataFine hidden; any other choice shows it (see
    ''' cmbDataFine_SelectedIndexChanged).
    ''' </summary>
    Private ReadOnly cmbDataFine As New MyComboBox(1)
    ''' <summary>
    ''' Unit for the count in txtRipetiOgni; its list holds days, months and years in that order, so
    ''' index 1 is months.
    ''' </summary>
    Private ReadOnly cmbRipetiOgni As New MyComboBox(1)

    ''' <summary>
    ''' Toolbar; its navigation buttons (first, previous, next, last, find) do not exist until
    ''' CreateMovingButtons is called in Load.
    ''' </summary>
    Private ReadOnly tlbStandard As New MyBubbleBar
    Private ReadOnly tlbBtnNuovo As New MyBubbleBarButton
    Private ReadOnly tlbBtnSalva As New MyBubbleBarButton
    Private ReadOnly tlbBtnAbbandona As New MyBubbleBarButton
    Private ReadOnly tlbBtnElimina As New MyBubbleBarButton
    Private ReadOnly tlbBtnHelp As New MyBubbleBarButton
    Private ReadOnly tlbBtnVideo As New MyBubbleBarButton
    Private ReadOnly tlbBtnStampa As New MyBubbleBarButton
    Private ReadOnly tlbBtnHome As New MyBubbleBarButton

    ''' <summary>
    ''' Closes the form, which goes through FormClosing and its unsaved-changes prompt; the toolbar
    ''' Home button is wired to the same handler.
    ''' </summary>
    Private ReadOnly btnAnnulla As New MyButton(1)


    ''' <summary>
    ''' Owns dtArchivio, the in-memory table every save, delete and navigation works on; changes
    ''' reach disk only through SaveTable.
    ''' </summary>
    Private ReadOnly GestioneSpeseConfigura As New MovimentiConfigura
    ''' <summary>
    ''' Supplies the archive list for cmbArchivioCorrente.
    ''' </summary>
    Private ReadOnly GestioneArchivi As New Archivi
    ''' <summary>
    ''' Supplies the expense category list for cmbCategoria; the next field supplies the income
    ''' list, and TipoMovimento chooses between them.
    ''' </summary>
    Private ReadOnly GestioneCategorieSpeseUtilizzate As New CategorieSpeseUtilizzate
    Private ReadOnly GestioneCategorieEntrateUtilizzate As New CategorieEntrateUtilizzate

    'Usata come combo di appoggio
    Private ReadOnly cmbMove As New ComboBox

    ''' <summary>
    ''' The movement row currently displayed; Nothing until the first record is loaded, then set by
    ''' navigation, search and save.
    ''' </summary>
    Private RowArchivio As DataRow
    ''' <summary>
    ''' True once a save or delete has changed dtArchivio since it was last written; checked on
    ''' archive switch, before printing and in the Disposed handler.
    ''' </summary>
    Private bSalvataggioArchivio As Boolean = False

    ''' <summary>
    ''' Set by key presses that change a field and by the two repeat/end-date combos; cleared after
    ''' every load, reset or save. While True, navigation, New, Search, print and close ask before
    ''' discarding.
    ''' </summary>
    Private bModifica As Boolean = False
    ''' <summary>The archive whose movements dtArchivio holds.</summary>
    Private ArchivioMovimenti As Integer
    ''' <summary>
    ''' Defaults to expenses when the caller does not set TipoMovimento.
    ''' </summary>
    Private _TipoMovimento As TipoMovimentoClass = TipoMovimentoClass.Spesa
#End Region


    ''' <summary>
    ''' Must be set before Load: it picks the title, the description label, the category source, the
    ''' movements loaded into cmbMove and the type stamped on saved rows.
    ''' </summary>
    Public Property TipoMovimento() As TipoMovimentoClass
        Get
            TipoMovimento = _TipoMovimento
        End Get
        Set(ByVal Value As TipoMovimentoClass)
            _TipoMovimento = Value
        End Set
    End Property

    ''' <summary>
    ''' Build order matters: handlers first, the form hidden, helpers configured, the toolbar, then
    ''' the controls with their grid positions, then ConfiguraOggetti to size the form, and only
    ''' then the navigation list and the first record.
    ''' </summary>
    Private Sub Spese_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Attached before the combos get their data sources, so binding them below already raises
        ' these events; the checks on Me.Visible and the reset of bModifica at the end of Load
        ' deal with that.
        AddHandler cmbArchivioCorrente.SelectedValueChanged, AddressOf cmbArchivioCorrente_SelectedValueChanged
        AddHandler cmbDataFine.SelectedIndexChanged, AddressOf cmbDataFine_SelectedIndexChanged
        AddHandler cmbRipetiOgni.SelectedIndexChanged, AddressOf cmbRipetiOgni_SelectedIndexChanged
        AddHandler btnAnnulla.Click, AddressOf btnAnnulla_Click

        ' While hidden, cmbArchivioCorrente_SelectedValueChanged ignores selection changes, so
        ' binding the archive combo during construction does not start an archive reload.
        Me.Visible = False

        With ConfigurazioniSoftware
            ' Definisco le risorse gestite a run-time
            .DefinizioneObjStd(Me, "")

            ' Any type other than Spesa gets the income title; the version text is appended in
            ' both cases.
            If TipoMovimento = TipoMovimentoClass.Spesa Then
                Me.Text = .DescrizioniInLingua(20) & " (" & .DescrizioniInLingua(.Constants.StandardDescriptions.Versione) & " " & .Constants.Application.Versione & ")"
            Else
                Me.Text = .DescrizioniInLingua(98) & " (" & .DescrizioniInLingua(.Constants.StandardDescriptions.Versione) & " " & .Constants.Application.Versione & ")"
            End If
        End With

        ' Each helper needs the configuration before its Load is called further down (archives,
        ' categories and movements).
        GestioneSpeseConfigura.ConfigurazioniSoftware = ConfigurazioniSoftware
        GestioneArchivi.ConfigurazioniSoftware = ConfigurazioniSoftware
        GestioneCategorieSpeseUtilizzate.ConfigurazioniSoftware = ConfigurazioniSoftware
        GestioneCategorieEntrateUtilizzate.ConfigurazioniSoftware = ConfigurazioniSoftware

        'Creazione Toolbar standard
        tlbBtnHelp.TooltipText = ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.StandardDescriptions.Help) & " (" & ConfigurazioniSoftware.Constants.Key.Help.ToString & ")"
        ' Images are looked up by key; the button order in the toolbar follows the order of the
        ' Buttons.Add calls.
        tlbBtnHelp.Image = ConfigurazioniSoftware.ToolbarImageList("HELP")
        tlbStandard.MenuBarTab.Buttons.Add(tlbBtnHelp)
        AddHandler tlbBtnHelp.Click, AddressOf tlbBtnHelp_Click

        tlbBtnNuovo.TooltipText = ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.StandardDescriptions.Nuovo) & " (" & ConfigurazioniSoftware.Constants.Key.Nuovo.ToString & ")"
        tlbBtnNuovo.Image = ConfigurazioniSoftware.ToolbarImageList("NUOVO")
        tlbStandard.MenuBarTab.Buttons.Add(tlbBtnNuovo)
        AddHandler tlbBtnNuovo.Click, AddressOf tlbBtnNuovo_Click

        tlbBtnSalva.TooltipText = ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.StandardDescriptions.Salva) & " (" & ConfigurazioniSoftware.Constants.Key.Salva.ToString & ")"
        tlbBtnSalva.Image = ConfigurazioniSoftware.ToolbarImageList("SALVA")
        tlbStandard.MenuBarTab.Buttons.Add(tlbBtnSalva)
        AddHandler tlbBtnSalva.Click, AddressOf tlbBtnSalva_Click

        tlbBtnAbbandona.TooltipText = ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.StandardDescriptions.Abbandona) & " (" & ConfigurazioniSoftware.Constants.Key.Abbandona.ToString & ")"
        tlbBtnAbbandona.Image = ConfigurazioniSoftware.ToolbarImageList("ABBANDONA")
        tlbStandard.MenuBarTab.Buttons.Add(tlbBtnAbbandona)
        AddHandler tlbBtnAbbandona.Click, AddressOf tlbBtnAbbandona_Click

        tlbBtnElimina.TooltipText = ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.StandardDescriptions.Elimina) & " (" & ConfigurazioniSoftware.Constants.Key.Elimina.ToString & ")"
        tlbBtnElimina.Image = ConfigurazioniSoftware.ToolbarImageList("ELIMINA")
        tlbStandard.MenuBarTab.Buttons.Add(tlbBtnElimina)
        AddHandler tlbBtnElimina.Click, AddressOf tlbBtnElimina_Click

        tlbBtnVideo.TooltipText = ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.StandardDescriptions.Video)
        tlbBtnVideo.Image = ConfigurazioniSoftware.ToolbarImageList("VIDEO")
        tlbStandard.MenuBarTab.Buttons.Add(tlbBtnVideo)
        AddHandler tlbBtnVideo.Click, AddressOf tlbBtnVideo_Click

        tlbBtnStampa.TooltipText = ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.StandardDescriptions.Stampa)
        tlbBtnStampa.Image = ConfigurazioniSoftware.ToolbarImageList("STAMPA")
        tlbStandard.MenuBarTab.Buttons.Add(tlbBtnStampa)
        AddHandler tlbBtnStampa.Click, AddressOf tlbBtnStampa_Click

        tlbBtnHome.TooltipText = ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.StandardDescriptions.Annulla)
        tlbBtnHome.Image = ConfigurazioniSoftware.ToolbarImageList("HOME")
        tlbStandard.MenuBarTab.Buttons.Add(tlbBtnHome)
        ' Home reuses btnAnnulla_Click, so it closes the form through the same prompt path.
        AddHandler tlbBtnHome.Click, AddressOf btnAnnulla_Click

        ' Creates tlbBtnPrimo, tlbBtnPrecedente, tlbBtnSuccessivo, tlbBtnUltimo and tlbBtnTrova,
        ' which is why their handlers can only be attached after this call.
        tlbStandard.CreateMovingButtons(ConfigurazioniSoftware)

        AddHandler tlbStandard.tlbBtnPrimo.Click, AddressOf tlbBtnPrimo_Click
        AddHandler tlbStandard.tlbBtnPrecedente.Click, AddressOf tlbBtnPrecedente_Click
        AddHandler tlbStandard.tlbBtnSuccessivo.Click, AddressOf tlbBtnSuccessivo_Click
        AddHandler tlbStandard.tlbBtnUltimo.Click, AddressOf tlbBtnUltimo_Click
        AddHandler tlbStandard.tlbBtnTrova.Click, AddressOf tlbBtnTrova_Click

        Me.Controls.Add(tlbStandard)

        'Panel Archivio
        panelArchivio.PosizioneRiga = 1
        Me.Controls.Add(panelArchivio)

        'Label Archivio
        With lblArchivioCorrente
            .IndiceDescrizione = 753
            .PosizioneRiga = 1
            .PosizioneColonna = 1
        End With
        panelArchivio.Controls.Add(lblArchivioCorrente)

        'Combo Archivio
        With cmbArchivioCorrente
            .PosizioneRiga = lblArchivioCorrente.PosizioneRiga
            .PosizioneColonna = lblArchivioCorrente.PosizioneColonna + 1
            .DropDownStyle = ComboBoxStyle.DropDownList
            ' Sized from the screen, for example 1920 pixels wide gives 384 pixels for the combo.
            .Width = My.Computer.Screen.Bounds.Width * 0.2
        End With
        panelArchivio.Controls.Add(cmbArchivioCorrente)

        With cmbArchivioCorrente
            .ValueMember = "ID"
            .DisplayMember = "Descrizione"
            .DataSource = GestioneArchivi.Load(True)
            ' Shows the archive that is current in the configuration; ArchivioMovimenti records it
            ' as the one whose movements dtArchivio holds, so a later reload happens only when the
            ' choice really differs.
            .SelectedValue = ConfigurazioniSoftware.CurrentArchiveID
            ArchivioMovimenti = ConfigurazioniSoftware.CurrentArchiveID
        End With

        'TxtCodice
        With txtCodice
            ' DataField names the column of the movement row this control pairs with; this hidden
            ' field carries the key Codice.
            .DataField = "Codice"
            .Enabled = False
            .Visible = False
        End With
        Me.Controls.Add(txtCodice)


        'Descrizione
        With lblDescrizione
            ' There is no Case Else, so a type other than these two leaves the label without a
            ' description index.
            Select Case TipoMovimento
                Case TipoMovimentoClass.Spesa : .IndiceDescrizione = 28 'Descrizione
                Case TipoMovimentoClass.Entrata : .IndiceDescrizione = 819 'Entrata
            End Select
            ' Row positions are relative: one below the archive panel, and each later panel one
            ' below the previous, so inserting a row means shifting only the next reference.
            .PosizioneRiga = panelArchivio.PosizioneRiga + 1
            .PosizioneColonna = 1
        End With
        Me.Controls.Add(lblDescrizione)

        'TxtDescrizione
        With txtDescrizione
            .PosizioneRiga = lblDescrizione.PosizioneRiga
            .PosizioneColonna = 2
            .DataField = "Descrizione"
            .Definisci_MaxLength(200)
            ' 30% of the screen width, for example 576 pixels on a 1920-pixel screen.
            .Width = My.Computer.Screen.Bounds.Width * 0.3
            .IndiceMsg = 127
        End With
        Me.Controls.Add(txtDescrizione)

        'PanelDettagliRow1
        panelDettagliRow1.PosizioneRiga = lblDescrizione.PosizioneRiga + 1
        Me.Controls.Add(panelDettagliRow1)

        'lblImporto
        With lblImporto
            ' Set as text instead of an index so the currency of the current options can be
            ' appended in brackets.
            .Text = ConfigurazioniSoftware.DescrizioniInLingua(29) & " (" & ConfigurazioniSoftware.CurrentOptions.Valuta & ")"
            .PosizioneRiga = 1
            .PosizioneColonna = 1
        End With
        panelDettagliRow1.Controls.Add(lblImporto)

        'txtImporto
        With txtImporto
            .PosizioneRiga = lblImporto.PosizioneRiga
            .PosizioneColonna = lblImporto.PosizioneColonna + 1
            .DataField = "Importo"
            ' The decimals come from the current options, so the amount field follows the
            ' configured precision.
            .Definisci_Limiti(999999999, 0, ConfigurazioniSoftware.CurrentOptions.Decimali)
        End With
        panelDettagliRow1.Controls.Add(txtImporto)

        'lblCategoria
        With lblCategoria
            .IndiceDescrizione = 833
            .PosizioneRiga = lblImporto.PosizioneRiga
            .PosizioneColonna = txtImporto.PosizioneColonna + 1
        End With
        panelDettagliRow1.Controls.Add(lblCategoria)

        'cmbCategoria
        With cmbCategoria
            .PosizioneRiga = lblCategoria.PosizioneRiga
            .PosizioneColonna = lblCategoria.PosizioneColonna + 1
            ' Left editable (not DropDownList), so a category that is not in the list can be
            ' typed; Save stores the Text, not the selected value.
            .Definisci_MaxLength(200)
            .Width = My.Computer.Screen.Bounds.Width * 0.25
        End With
        panelDettagliRow1.Controls.Add(cmbCategoria)

        With cmbCategoria
            .ValueMember = "Descrizione"
            .DisplayMember = "Descrizione"
            If TipoMovimento = TipoMovimentoClass.Spesa Then
                .DataSource = GestioneCategorieSpeseUtilizzate.Load(False, False)
            Else
                .DataSource = GestioneCategorieEntrateUtilizzate.Load(False, False)
            End If
            .AutoCompleteMode = AutoCompleteMode.SuggestAppend
            .AutoCompleteSource = AutoCompleteSource.ListItems
            ' Starts with no category selected instead of the first list item.
            .SelectedIndex = -1
        End With

        'panelDettagliRow2
        panelDettagliRow2.PosizioneRiga = panelDettagliRow1.PosizioneRiga + 1
        Me.Controls.Add(panelDettagliRow2)

        'lblDataInizio
        With lblDataInizio
            .IndiceDescrizione = 32
            .PosizioneRiga = 1
            .PosizioneColonna = 1
        End With
        panelDettagliRow2.Controls.Add(lblDataInizio)

        'txtdatainizio
        With txtDataInizio
            .PosizioneRiga = lblDataInizio.PosizioneRiga
            .PosizioneColonna = lblDataInizio.PosizioneColonna + 1
            .DataField = "DataInizio"
        End With
        panelDettagliRow2.Controls.Add(txtDataInizio)

        'CmbDataFine
        Dim dtComboDataFine As New List(Of GenericListClass)
        Dim valDataFine As New GenericListClass

        valDataFine.ID = DataFineOpzioneClass.Nessuna
        valDataFine.Descrizione = ConfigurazioniSoftware.DescrizioniInLingua(54) 'nessuna
        dtComboDataFine.Add(valDataFine)

        valDataFine = New GenericListClass
        valDataFine.ID = DataFineOpzioneClass.Data
        valDataFine.Descrizione = ConfigurazioniSoftware.DescrizioniInLingua(55) 'Alla Data di Fine
        dtComboDataFine.Add(valDataFine)

        With lblDataFine
            .IndiceDescrizione = 53 'Data Fine
            .PosizioneRiga = lblDataInizio.PosizioneRiga
            .PosizioneColonna = txtDataInizio.PosizioneColonna + 1
        End With
        panelDettagliRow2.Controls.Add(lblDataFine)

        'cmbDataFine
        With cmbDataFine
            .PosizioneRiga = lblDataFine.PosizioneRiga
            .PosizioneColonna = lblDataFine.PosizioneColonna + 1
            ' Bound to its own column, so the end-date choice is stored with the row and comes
            ' back when the row is shown.
            .DataField = "DataFineSeleziona"
            .DropDownStyle = ComboBoxStyle.DropDownList
            .Definisci_MaxLength(20)
        End With
        panelDettagliRow2.Controls.Add(cmbDataFine)

        With cmbDataFine
            .DisplayMember = "Descrizione"
            .ValueMember = "ID"
            .DataSource = dtComboDataFine
            .SelectedValue = 0 'NON è previsto un valore per nessuna data di fine
        End With

        'txtDataFine
        With txtDataFine
            .PosizioneRiga = lblDataFine.PosizioneRiga
            .PosizioneColonna = cmbDataFine.PosizioneColonna + 1
            .DataField = "DataFine"
            ' Hidden until cmbDataFine selects a date.
            .Visible = False
        End With
        panelDettagliRow2.Controls.Add(txtDataFine)

        'PanelDettagliRow3
        panelDettagliRow3.PosizioneRiga = panelDettagliRow2.PosizioneRiga + 1
        Me.Controls.Add(panelDettagliRow3)

        'lblRipetiOgni
        With lblRipetiOgni
            .IndiceDescrizione = 33 'Ripeti Ogni
            .PosizioneRiga = 1
            .PosizioneColonna = 1
        End With
        panelDettagliRow3.Controls.Add(lblRipetiOgni)

        'txtRipetiOgni
        With txtRipetiOgni
            .PosizioneRiga = lblRipetiOgni.PosizioneRiga
            .PosizioneColonna = lblRipetiOgni.PosizioneColonna + 1
            .DataField = "RipetiOgni"
            ' Save replaces an empty or zero count with 1, so a stored repeat is never zero.
            .Definisci_Limiti(99, 1, 0)
            .IndiceMsg = 126
        End With
        panelDettagliRow3.Controls.Add(txtRipetiOgni)

        'CmbRipetiOgni
        Dim dtComboRipetiOgni As New List(Of GenericListClass)
        Dim valRipetiOgni As New GenericListClass

        valRipetiOgni = New GenericListClass
        valRipetiOgni.ID = RipetizioneMovimentoClass.Giorni
        valRipetiOgni.Descrizione = ConfigurazioniSoftware.DescrizioniInLingua(34) 'Giorni
        dtComboRipetiOgni.Add(valRipetiOgni)

        valRipetiOgni = New GenericListClass
        valRipetiOgni.ID = RipetizioneMovimentoClass.Mesi
        valRipetiOgni.Descrizione = ConfigurazioniSoftware.DescrizioniInLingua(35) 'Mesi
        dtComboRipetiOgni.Add(valRipetiOgni)

        valRipetiOgni = New GenericListClass
        valRipetiOgni.ID = RipetizioneMovimentoClass.Anni
        valRipetiOgni.Descrizione = ConfigurazioniSoftware.DescrizioniInLingua(36) 'Anni
        dtComboRipetiOgni.Add(valRipetiOgni)

        With cmbRipetiOgni
            .PosizioneRiga = lblRipetiOgni.PosizioneRiga
            .PosizioneColonna = txtRipetiOgni.PosizioneColonna + 1
            .DataField = "RipetiOgniTipo"
            .DropDownStyle = ComboBoxStyle.DropDownList
            .Definisci_MaxLength(10)
        End With
        panelDettagliRow3.Controls.Add(cmbRipetiOgni)

        With cmbRipetiOgni
            .DisplayMember = "Descrizione"
            .ValueMember = "ID"
            .DataSource = dtComboRipetiOgni
            .SelectedValue = 1 'Mesi
        End With

        'cmbMove
        cmbMove.Visible = False
        ' a list-only combo keeps Text in step with SelectedIndex (the moves test Text)
        cmbMove.DropDownStyle = ComboBoxStyle.DropDownList
        ' Never shown; its bound list is the navigation sequence and its SelectedValue is the
        ' Codice of the current movement.
        Me.Controls.Add(cmbMove)

        'BtnAnnulla
        With btnAnnulla
            .IndiceDescrizione = ConfigurazioniSoftware.Constants.StandardDescriptions.Annulla
            ' Placed one row below the last detail panel; ConfiguraOggetti then aligns it to the
            ' right edge of the content.
            .PosizioneRiga = panelDettagliRow3.PosizioneRiga + 1
        End With
        Me.Controls.Add(btnAnnulla)

        ' Runs after all controls are added because it measures their final positions and sizes.
        ConfiguraOggetti()

        'Riempimento Combo
        With cmbMove
            .DisplayMember = "Descrizione"
            .ValueMember = "Codice"
            ' Filled only after layout; an empty list leaves the form on a blank new entry.
            .DataSource = GestioneSpeseConfigura.Load(TipoMovimento, "Descrizione")
        End With

        ' Binding cmbDataFine and cmbRipetiOgni above raised their change handlers, which set
        ' bModifica, so it is cleared before anything asks about unsaved changes.
        bModifica = False

        ' Shows the first movement, or does nothing when the list is empty.
        FunzioniToolbar(ToolbarFunctionClass.Move_First)

        ' From here on, changes of the archive combo are acted on.
        Me.Visible = True

    End Sub


#Region " Form "

    ''' <summary>
    ''' Enter is turned into Tab to move to the next field. For other keys, a field counts as
    ''' changed when its trimmed, upper-cased text differs from its OldValue, so "Affitto" against
    ''' "AFFITTO " is not a change. A form sees keys before the focused control handles them, so the
    ''' text compared is the one before this keystroke.
    ''' </summary>
    Private Sub Spese_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles MyBase.KeyPress
        If e.KeyChar = Chr(Keys.Return) Then
            SendKeys.Send(Chr(Keys.Tab))
        Else
            If bModifica = False Then
                If MyObjDefinition.objActiveControl.Oggetto.Text.Trim.ToUpper <> MyObjDefinition.objActiveControl.OldValue.Trim.ToUpper Then
                    bModifica = True
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Function keys reach the same FunzioniToolbar codes as the toolbar buttons; print and print
    ''' preview have no key here.
    ''' </summary>
    Private Sub Spese_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        If e.KeyCode = ConfigurazioniSoftware.Constants.Key.Help Then
            FunzioniToolbar(ToolbarFunctionClass.Help)
        ElseIf e.KeyCode = ConfigurazioniSoftware.Constants.Key.Nuovo Then
            FunzioniToolbar(ToolbarFunctionClass.ItemNew)
        ElseIf e.KeyCode = ConfigurazioniSoftware.Constants.Key.Salva Then
            FunzioniToolbar(ToolbarFunctionClass.ItemSave)
        ElseIf e.KeyCode = ConfigurazioniSoftware.Constants.Key.Abbandona Then
            FunzioniToolbar(ToolbarFunctionClass.ItemAbort)
        ElseIf e.KeyCode = ConfigurazioniSoftware.Constants.Key.Elimina Then
            FunzioniToolbar(ToolbarFunctionClass.ItemDelete)
        ElseIf e.KeyCode = ConfigurazioniSoftware.Constants.Key.Ricerca Then
            FunzioniToolbar(ToolbarFunctionClass.Search)
        End If
    End Sub

    ''' <summary>
    ''' With unsaved edits, No cancels the close. Otherwise the form is disposed, and the Disposed
    ''' handler writes dtArchivio if a save or delete is pending. Field edits that were never saved
    ''' are not written.
    ''' </summary>
    Private Sub Spese_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        If bModifica Then
            If MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(121) & Environment.NewLine & ConfigurazioniSoftware.DescrizioniInLingua(122), ConfigurazioniSoftware.DescrizioniInLingua(123), MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = DialogResult.No Then
                e.Cancel = True
                Exit Sub
            End If
        End If
        Me.Dispose()
    End Sub

    ''' <summary>
    ''' Writes the table only if it changed since the last write, then disposes dtArchivio, so
    ''' GestioneSpeseConfigura must not be used after this.
    ''' </summary>
    Private Sub Spese_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
        If bSalvataggioArchivio = True Then
            GestioneSpeseConfigura.SaveTable()
        End If

        GestioneSpeseConfigura.dtArchivio.Dispose()
    End Sub

#End Region

#Region " Buttons Form "

    Private Sub btnAnnulla_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Me.Close()
    End Sub

#End Region

#Region " ObjectsConfigurator "

    ''' <summary>
    ''' After the standard layout, the panels are aligned with the description label, and the button
    ''' is right-aligned to the widest content. For example, txtDescrizione ending at 700 and panels
    ''' ending at 650, 680 and 600 give 700; a 90-pixel button then sits at 610 and the form is 700
    ''' plus 20 times the width factor wide.
    ''' </summary>
    Private Sub ConfiguraOggetti()
        ConfigurazioniSoftware.ConfigurazioneStandardOggetti(Me, Nothing)

        panelArchivio.Left = lblDescrizione.Left
        panelDettagliRow1.Left = lblDescrizione.Left
        panelDettagliRow2.Left = panelDettagliRow1.Left
        panelDettagliRow3.Left = panelDettagliRow1.Left

        Dim totalOccupate As Integer = txtDescrizione.Left + txtDescrizione.Width
        totalOccupate = Math.Max(totalOccupate, panelDettagliRow1.Left + panelDettagliRow1.Width)
        totalOccupate = Math.Max(totalOccupate, panelDettagliRow2.Left + panelDettagliRow2.Width)
        totalOccupate = Math.Max(totalOccupate, panelDettagliRow3.Left + panelDettagliRow3.Width)

        btnAnnulla.Left = totalOccupate - btnAnnulla.Width

        Me.Width = btnAnnulla.Left + btnAnnulla.Width + (20 * ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo)
        Me.Height = btnAnnulla.Top + btnAnnulla.Height + (45 * ConfigurazioniSoftware.Constants.Screen.Height_FattoreMoltiplicativo)

        ' Keeps the toolbar clock at the right edge of the resized form.
        tlbStandard.lblOrologio.Left = Me.Width - tlbStandard.lblOrologio.Width
        tlbStandard.lblOrologio.Height = tlbStandard.Height

        Me.CenterToScreen()
    End Sub

#End Region

#Region " Toolbar "

    ''' <summary>
    ''' These toolbar handlers only forward a code, so button and key paths share FunzioniToolbar.
    ''' </summary>
    Private Sub tlbBtnHelp_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        FunzioniToolbar(ToolbarFunctionClass.Help)
    End Sub

    Private Sub tlbBtnNuovo_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        FunzioniToolbar(ToolbarFunctionClass.ItemNew)
    End Sub

    Private Sub tlbBtnSalva_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        FunzioniToolbar(ToolbarFunctionClass.ItemSave)
    End Sub

    Private Sub tlbBtnAbbandona_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        FunzioniToolbar(ToolbarFunctionClass.ItemAbort)
    End Sub

    Private Sub tlbBtnVideo_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        FunzioniToolbar(ToolbarFunctionClass.PrintPreview)
    End Sub

    Private Sub tlbBtnStampa_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        FunzioniToolbar(ToolbarFunctionClass.Print)
    End Sub

    Private Sub tlbBtnElimina_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        FunzioniToolbar(ToolbarFunctionClass.ItemDelete)
    End Sub

    Private Sub tlbBtnPrimo_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        FunzioniToolbar(ToolbarFunctionClass.Move_First)
    End Sub

    Private Sub tlbBtnPrecedente_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        FunzioniToolbar(ToolbarFunctionClass.Move_Previous)
    End Sub

    Private Sub tlbBtnSuccessivo_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        FunzioniToolbar(ToolbarFunctionClass.Move_Next)
    End Sub

    Private Sub tlbBtnUltimo_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        FunzioniToolbar(ToolbarFunctionClass.Move_Last)
    End Sub

    Private Sub tlbBtnTrova_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        FunzioniToolbar(ToolbarFunctionClass.Search)
    End Sub

    'Modulo funzionale che gestisce l'utilizzo della toolbar
    Private Sub FunzioniToolbar(ByVal FunctionCode As ToolbarFunctionClass)
        ' Most branches follow one pattern. They ask before discarding edits. They remember the
        ' archive selection, call AzzeraForm and put the selection back, so the archive shown
        ' after the reset is the one chosen before it. They fill the form from a row, copy
        ' Categoria by hand and clear bModifica.
        Select Case FunctionCode
            Case ToolbarFunctionClass.Help
                'Help
                If ConfigurazioniSoftware.CurrentOptions.LinguaUtente = "ITALIANO" Then
                    ConfigurazioniSoftware.Help_Avvia("Configurazione Spese")
                Else
                    ConfigurazioniSoftware.Help_Avvia("Expense Configuration")
                End If

            Case ToolbarFunctionClass.ItemNew
                'Nuovo
                If bModifica = True Then
                    ' The default button is No, so pressing Enter at this prompt keeps the current
                    ' edits.
                    If MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(121) & Environment.NewLine & ConfigurazioniSoftware.DescrizioniInLingua(122), ConfigurazioniSoftware.DescrizioniInLingua(123), MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = DialogResult.No Then
                        Exit Sub
                    End If
                End If

                Me.Cursor = Cursors.WaitCursor

                Dim CodiceArchivioCorrente As Integer = cmbArchivioCorrente.SelectedValue

                ConfigurazioniSoftware.AzzeraForm(Me)

                cmbArchivioCorrente.SelectedValue = CodiceArchivioCorrente

                ' An empty code is what makes the next Save create a new row.
                txtCodice.Text = String.Empty
                ' Blank-entry defaults, the same as those set in Load: no end date, repeat every 1
                ' of item 1. List positions equal IDs, so index 1 is the Mesi item.
                cmbDataFine.SelectedIndex = 0
                txtRipetiOgni.Text = 1
                cmbRipetiOgni.SelectedIndex = 1

                txtDescrizione.Focus()

                bModifica = False

                Me.Cursor = Cursors.Default

            Case ToolbarFunctionClass.ItemSave
                'Salva
                If txtDescrizione.Text.Trim.Length = 0 Then
                    MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(127), ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Exit Sub
                End If

                ' Only new entries are checked, against every row of dtArchivio of either movement
                ' type. DataView filters compare text case-insensitively by default, so "affitto"
                ' matches an existing "Affitto". Quotes are doubled, so "Dell'auto" becomes
                ' 'Dell''auto' in the filter.
                If txtCodice.Text.Trim.Length = 0 AndAlso GestioneSpeseConfigura.dtArchivio.Rows.Count > 0 AndAlso txtDescrizione.Text.Trim.Length > 0 Then
                    Dim dvTest As New DataView(GestioneSpeseConfigura.dtArchivio, "Descrizione = '" & txtDescrizione.Text.Trim.Replace("'", "''") & "'", String.Empty, DataViewRowState.CurrentRows)

                    If dvTest.Count > 0 Then

                        MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(124) & " '" & dvTest(0).Row.Item("Descrizione").ToString & "' " & ConfigurazioniSoftware.DescrizioniInLingua(125), ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        dvTest.Dispose()

                        ' On a duplicate the description is cleared and focused, and nothing is
                        ' saved.
                        txtDescrizione.Text = String.Empty
                        txtDescrizione.Focus()
                        Exit Sub
                    Else
                        dvTest.Dispose()
                    End If
                End If

                Me.Cursor = Cursors.WaitCursor

                ' For example, "0" or an empty field is saved as 1.
                If txtRipetiOgni.Text.Trim.Length = 0 OrElse Double.Parse(txtRipetiOgni.Text) = 0 Then txtRipetiOgni.Text = 1

                Dim rowArchivioCorrente As DataRow

                ' A new entry takes a free number and a row appended to dtArchivio before the
                ' fields are written into it; an existing entry writes into RowArchivio.
                If txtCodice.Text.Trim.Length = 0 Then
                    txtCodice.Text = GestioneSpeseConfigura.GetFreeNumber().ToString
                    rowArchivioCorrente = GestioneSpeseConfigura.dtArchivio.Rows.Add
                Else
                    rowArchivioCorrente = RowArchivio
                End If

                ' TipoMovimento and Categoria are written after SalvataggioDati because neither
                ' has a bound control; RowArchivio then points at the saved row, new or old.
                If ConfigurazioniSoftware.SalvataggioDati(Me, rowArchivioCorrente) Then
                    rowArchivioCorrente.Item("TipoMovimento") = TipoMovimento
                    rowArchivioCorrente.Item("Categoria") = cmbCategoria.Text.Trim
                    RowArchivio = rowArchivioCorrente

                    With cmbMove
                        If .DataSource Is Nothing Then
                            .DisplayMember = "Descrizione"
                            .ValueMember = "Codice"
                        End If

                        ' Reloaded so a new or renamed description takes its place in the
                        ' sequence; selecting the saved code puts navigation on that record. The
                        ' member names are set again only if the source had been cleared.
                        .DataSource = GestioneSpeseConfigura.Load(TipoMovimento, "Descrizione")
                        .SelectedValue = Integer.Parse(txtCodice.Text)
                    End With

                    bModifica = False
                    ' The table now differs from disk; it is written on archive switch, before
                    ' printing or on dispose.
                    bSalvataggioArchivio = True
                ElseIf rowArchivioCorrente IsNot RowArchivio Then
                    ' nuovo movimento rifiutato: tolgo la riga aggiunta
                    GestioneSpeseConfigura.dtArchivio.Rows.Remove(rowArchivioCorrente)
                    ' Back to new-entry state, so the next Save asks for a free number again.
                    txtCodice.Text = String.Empty
                End If

                Me.Cursor = Cursors.Default

            Case ToolbarFunctionClass.ItemAbort
                'Abbandona
                Me.Cursor = Cursors.WaitCursor

                ' An existing record is refilled from RowArchivio, discarding edits; a new entry
                ' returns to the same defaults as New.
                Dim CodiceArchivioCorrente As Integer = cmbArchivioCorrente.SelectedValue

                If txtCodice.Text.Length > 0 Then
                    ConfigurazioniSoftware.AzzeraForm(Me)
                    ConfigurazioniSoftware.RiempiForm(Me, RowArchivio)
                Else
                    ConfigurazioniSoftware.AzzeraForm(Me)
                    txtCodice.Text = String.Empty
                    cmbDataFine.SelectedIndex = 0
                    txtRipetiOgni.Text = 1
                    cmbRipetiOgni.SelectedIndex = 1
                End If

                cmbArchivioCorrente.SelectedValue = CodiceArchivioCorrente
                ' Categoria has no DataField and the archive restore empties it: copied by hand.
                If txtCodice.Text.Length > 0 AndAlso RowArchivio.Item("Categoria") IsNot System.DBNull.Value Then
                    cmbCategoria.Text = RowArchivio.Item("Categoria").ToString
                End If

                bModifica = False
                Me.Cursor = Cursors.Default

            Case ToolbarFunctionClass.ItemDelete
                'Elimina
                'Controllo presenza record
                If txtCodice.Text.Trim.Length = 0 OrElse _
                   MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(130) & " '" & txtDescrizione.Text.Trim & "'?", ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.Messages.Attenzione), MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = DialogResult.No Then Exit Sub
                ' Reached only with a loaded record and a Yes to the confirmation.
                Me.Cursor = Cursors.WaitCursor

                ' The row is removed outright from dtArchivio and reaches disk only through a
                ' later SaveTable, which bSalvataggioArchivio schedules.
                GestioneSpeseConfigura.dtArchivio.Rows.Remove(RowArchivio)

                With cmbMove
                    If .DataSource Is Nothing Then
                        .DisplayMember = "Descrizione"
                        .ValueMember = "Codice"
                    End If
                    ' Reloaded so the deleted movement leaves the navigation sequence before the
                    ' form is cleared.
                    .DataSource = GestioneSpeseConfigura.Load(TipoMovimento, "Descrizione")
                End With

                Dim CodiceArchivioCorrente As Integer = cmbArchivioCorrente.SelectedValue

                ConfigurazioniSoftware.AzzeraForm(Me)

                cmbArchivioCorrente.SelectedValue = CodiceArchivioCorrente

                txtCodice.Text = String.Empty
                cmbDataFine.SelectedIndex = 0
                txtRipetiOgni.Text = 1
                cmbRipetiOgni.SelectedIndex = 1

                ' The form ends in the same new-entry state as New.
                bModifica = False

                bSalvataggioArchivio = True
                Me.Cursor = Cursors.Default

            Case ToolbarFunctionClass.Move_First
                'Primo
                If cmbMove.Items.Count <> 0 Then
                    If bModifica = True AndAlso MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(121) & Environment.NewLine & ConfigurazioniSoftware.DescrizioniInLingua(122), ConfigurazioniSoftware.DescrizioniInLingua(123), MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = DialogResult.No Then
                        Exit Sub
                    End If
                    Me.Cursor = Cursors.WaitCursor
                    Dim CodiceArchivioCorrente As Integer = cmbArchivioCorrente.SelectedValue

                    ConfigurazioniSoftware.AzzeraForm(Me)

                    ' The row is fetched by code from the selected item, not by list position, so
                    ' the list order and the table order can differ.
                    cmbMove.SelectedIndex = 0

                    cmbArchivioCorrente.SelectedValue = CodiceArchivioCorrente

                    RowArchivio = GestioneSpeseConfigura.GetConfigurazioneRow(cmbMove.SelectedValue)
                    ConfigurazioniSoftware.RiempiForm(Me, RowArchivio)
                    If RowArchivio.Item("Categoria") IsNot System.DBNull.Value Then
                        cmbCategoria.Text = RowArchivio.Item("Categoria").ToString
                    End If
                    bModifica = False
                    Me.Cursor = Cursors.Default
                Else
                    Exit Sub
                End If

            Case ToolbarFunctionClass.Move_Previous
                'Precedente
                If cmbMove.Items.Count <> 0 AndAlso cmbMove.SelectedIndex <> 0 AndAlso cmbMove.Text.Trim.Length <> 0 Then
                    If bModifica = True AndAlso MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(121) & Environment.NewLine & ConfigurazioniSoftware.DescrizioniInLingua(122), ConfigurazioniSoftware.DescrizioniInLingua(123), MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = DialogResult.No Then
                        Exit Sub
                    End If
                    Me.Cursor = Cursors.WaitCursor

                    Dim CodiceArchivioCorrente As Integer = cmbArchivioCorrente.SelectedValue
                    Dim SelezioneCodice As Integer
                    ' The position is taken before AzzeraForm, so the step is counted from the
                    ' record that was shown.
                    SelezioneCodice = cmbMove.SelectedIndex

                    ConfigurazioniSoftware.AzzeraForm(Me)
                    cmbMove.SelectedIndex = 0
                    ' For example, with the third item shown (index 2) the form moves to index 1.
                    cmbMove.SelectedIndex = SelezioneCodice - 1

                    cmbArchivioCorrente.SelectedValue = CodiceArchivioCorrente

                    RowArchivio = GestioneSpeseConfigura.GetConfigurazioneRow(cmbMove.SelectedValue)
                    ConfigurazioniSoftware.RiempiForm(Me, RowArchivio)
                    If RowArchivio.Item("Categoria") IsNot System.DBNull.Value Then
                        cmbCategoria.Text = RowArchivio.Item("Categoria").ToString
                    End If
                    bModifica = False
                    Me.Cursor = Cursors.Default

                Else
                    Exit Sub
                End If

            Case ToolbarFunctionClass.Move_Next
                'Successivo
                If cmbMove.Items.Count <> 0 AndAlso cmbMove.SelectedIndex <> cmbMove.Items.Count - 1 AndAlso cmbMove.Text.Trim.Length <> 0 Then
                    If bModifica = True AndAlso MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(121) & Environment.NewLine & ConfigurazioniSoftware.DescrizioniInLingua(122), ConfigurazioniSoftware.DescrizioniInLingua(123), MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = DialogResult.No Then
                        Exit Sub
                    End If
                    Me.Cursor = Cursors.WaitCursor

                    Dim CodiceArchivioCorrente As Integer = cmbArchivioCorrente.SelectedValue

                    Dim SelezioneCodice As Integer
                    SelezioneCodice = cmbMove.SelectedIndex

                    ConfigurazioniSoftware.AzzeraForm(Me)
                    cmbMove.SelectedIndex = 0
                    ' For example, index 2 of 5 goes to index 3.
                    cmbMove.SelectedIndex = SelezioneCodice + 1

                    cmbArchivioCorrente.SelectedValue = CodiceArchivioCorrente

                    RowArchivio = GestioneSpeseConfigura.GetConfigurazioneRow(cmbMove.SelectedValue)
                    ConfigurazioniSoftware.RiempiForm(Me, RowArchivio)
                    If RowArchivio.Item("Categoria") IsNot System.DBNull.Value Then
                        cmbCategoria.Text = RowArchivio.Item("Categoria").ToString
                    End If
                    bModifica = False
                    Me.Cursor = Cursors.Default

                Else
                    Exit Sub
                End If

            Case ToolbarFunctionClass.Move_Last
                'Ultimo
                If cmbMove.Items.Count <> 0 Then
                    If bModifica = True AndAlso MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(121) & Environment.NewLine & ConfigurazioniSoftware.DescrizioniInLingua(122), ConfigurazioniSoftware.DescrizioniInLingua(123), MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = DialogResult.No Then
                        Exit Sub
                    End If
                Else
                    Exit Sub
                End If
                Me.Cursor = Cursors.WaitCursor

                Dim CodiceArchivioCorrente As Integer = cmbArchivioCorrente.SelectedValue

                ConfigurazioniSoftware.AzzeraForm(Me)
                ' With 5 movements this selects index 4.
                cmbMove.SelectedIndex = cmbMove.Items.Count - 1

                cmbArchivioCorrente.SelectedValue = CodiceArchivioCorrente

                RowArchivio = GestioneSpeseConfigura.GetConfigurazioneRow(cmbMove.SelectedValue)
                ConfigurazioniSoftware.RiempiForm(Me, RowArchivio)
                If RowArchivio.Item("Categoria") IsNot System.DBNull.Value Then
                    cmbCategoria.Text = RowArchivio.Item("Categoria").ToString
                End If
                bModifica = False
                Me.Cursor = Cursors.Default

            Case ToolbarFunctionClass.Search
                'Ricerca
                If bModifica = True AndAlso MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(121) & Environment.NewLine & ConfigurazioniSoftware.DescrizioniInLingua(122), ConfigurazioniSoftware.DescrizioniInLingua(123), MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = DialogResult.No Then
                    Exit Sub
                End If
                RicercaMovimento()
                bModifica = False

            Case ToolbarFunctionClass.PrintPreview, ToolbarFunctionClass.Print
                ' When the archive file is not on disk yet, printing stops if the table has
                ' nothing to write; otherwise the table is written first.
                If FunzioniFiles.File.TestaEsistenza(GestioneSpeseConfigura.FileArchivio) = False Then
                    If bSalvataggioArchivio = False Then
                        Exit Sub
                    Else
                        GestioneSpeseConfigura.SaveTable()
                    End If
                End If
                Me.Cursor = Cursors.WaitCursor

                ' With unsaved edits, No cancels the print. Yes discards the edits by refilling
                ' from RowArchivio, or resetting a new entry, before the report opens.
                If bModifica = True Then
                    With ConfigurazioniSoftware
                        If MessageBox.Show(.DescrizioniInLingua(121) & Environment.NewLine & .DescrizioniInLingua(122), .DescrizioniInLingua(123), MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = DialogResult.No Then
                            Me.Cursor = Cursors.Default
                            Exit Sub
                        Else
                            Dim CodiceArchivioCorrente As Integer = cmbArchivioCorrente.SelectedValue

                            If txtCodice.Text.Length > 0 Then
                                .AzzeraForm(Me)
                                .RiempiForm(Me, RowArchivio)
                            Else
                                .AzzeraForm(Me)
                                txtCodice.Text = String.Empty
                                cmbDataFine.SelectedIndex = 0
                                txtRipetiOgni.Text = 1
                                cmbRipetiOgni.SelectedIndex = 1
                                txtDescrizione.Focus()
                            End If

                            cmbArchivioCorrente.SelectedValue = CodiceArchivioCorrente
                            ' Categoria is copied by hand, as in Abbandona.
                            If txtCodice.Text.Length > 0 AndAlso RowArchivio.Item("Categoria") IsNot System.DBNull.Value Then
                                cmbCategoria.Text = RowArchivio.Item("Categoria").ToString
                            End If

                            bModifica = False
                        End If
                    End With
                End If

                'Richiamo pagina di report
                Dim DialogoReports As New Reports.ReportConfig_New

                ' The report dialog receives the same GestioneSpeseConfigura instance, so it works
                ' on the same in-memory table as this form.
                With DialogoReports
                    .ConfigurazioniSoftware = ConfigurazioniSoftware
                    .ReportName = "SPESE CONFIGURAZIONE"
                    .GestioneSpeseConfigura = GestioneSpeseConfigura
                    ' Preview and direct printing differ only in TipoDiStampa.
                    If FunctionCode = ToolbarFunctionClass.PrintPreview Then
                        .TipoDiStampa = Reports.ReportConfig_New.valTipoDiStampa.AnteprimaDiStampa
                    Else
                        .TipoDiStampa = Reports.ReportConfig_New.valTipoDiStampa.StampaDiretta
                    End If

                    ' Modal; the dialog is disposed as soon as it closes.
                    .ShowDialog()
                    .Dispose()
                End With
                DialogoReports = Nothing

                Me.Cursor = Cursors.Default
        End Select
    End Sub

#End Region

#Region " ChangeCmb "

    Private Sub cmbArchivioCorrente_SelectedValueChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Acts only when the form is visible and an archive is selected, so construction and the
        ' hidden search phase do not trigger a reload.
        If Me.Visible AndAlso cmbArchivioCorrente.SelectedValue IsNot Nothing Then
            ' The configuration's current archive changes at once; the folder paths read next come
            ' from the configuration after this change.
            ConfigurazioniSoftware.CurrentArchiveID = cmbArchivioCorrente.SelectedValue

            FunzioniFiles.Directory.Create(ConfigurazioniSoftware.PercorsoFilesDB)
            FunzioniFiles.Directory.Create(ConfigurazioniSoftware.PercorsoFilesAllegati)

            With cmbCategoria
                ' Cleared first so the members can be set again before the new list is bound.
                .DataSource = Nothing
                .ValueMember = "Descrizione"
                .DisplayMember = "Descrizione"

                If TipoMovimento = TipoMovimentoClass.Spesa Then
                    .DataSource = GestioneCategorieSpeseUtilizzate.Load(False, True)
                Else
                    .DataSource = GestioneCategorieEntrateUtilizzate.Load(False, True)
                End If
                ' The category text of the previous archive is dropped.
                .Text = String.Empty
            End With

            ' AzzeraForm passes through other archives and back: the movements follow the archive once the change is over
            BeginInvoke(New MethodInvoker(AddressOf CaricaMovimentiArchivio))
        End If
    End Sub

    ''' <summary>
    ''' The recurring movements belong to an archive: when another one is chosen, those of the archive
    ''' left are written (if changed) and those of the chosen one are loaded.
    ''' </summary>
    Private Sub CaricaMovimentiArchivio()
        ' Reads the archive when the posted call runs, not when the event fired. If AzzeraForm has
        ' moved the selection from 2 to another archive and back, both posted calls find 2 equal
        ' to ArchivioMovimenti and do nothing.
        Dim ArchivioScelto As Integer = ConfigurazioniSoftware.CurrentArchiveID
        If IsDisposed OrElse ArchivioScelto = ArchivioMovimenti Then Exit Sub
        ' Pending changes belong to the archive being left, so SaveTable runs with
        ' CurrentArchiveID pointing back at it. The chosen ID is restored before anything is
        ' loaded.
        If bSalvataggioArchivio Then
            ConfigurazioniSoftware.CurrentArchiveID = ArchivioMovimenti
            GestioneSpeseConfigura.SaveTable()
            ConfigurazioniSoftware.CurrentArchiveID = ArchivioScelto
            bSalvataggioArchivio = False
        End If
        ' Updated before reloading, so later posted calls for the same archive exit at the check
        ' above.
        ArchivioMovimenti = ArchivioScelto
        ' The table is emptied before LoadTable, so rows of the two archives do not mix.
        GestioneSpeseConfigura.dtArchivio.Clear()
        GestioneSpeseConfigura.LoadTable()
        cmbMove.DataSource = GestioneSpeseConfigura.Load(TipoMovimento, "Descrizione")
        ' Cleared so New does not prompt. New then sets the blank defaults, and First shows the
        ' first movement of the new archive if it has any.
        bModifica = False
        FunzioniToolbar(ToolbarFunctionClass.ItemNew)
        FunzioniToolbar(ToolbarFunctionClass.Move_First)
    End Sub

#End Region

#Region " Ricerca "

    Private Sub RicercaMovimento()
        ' With no movements the search is not opened.
        If cmbMove.Items.Count = 0 Then
            Exit Sub
        End If

        Dim MyRisultatoRicerca As New Ricerca.MovimentoConfigura
        ' Hidden while the search dialog is open. This also keeps the archive combo handler
        ' inactive during the reset below.
        Me.Visible = False

        With MyRisultatoRicerca
            .ConfigurazioniSoftware = ConfigurazioniSoftware
            .dtMovimenti = GestioneSpeseConfigura.dtArchivio
            .TipoMovimento = TipoMovimento

            .ShowDialog()

            ' A selection refills the form; cancelling the search closes this whole form, with
            ' bModifica cleared first so no prompt appears.
            If .bSeleziona Then
                RowArchivio = .RowSpesa

                Dim CodiceArchivioCorrente As Integer = cmbArchivioCorrente.SelectedValue

                ConfigurazioniSoftware.AzzeraForm(Me)

                cmbArchivioCorrente.SelectedValue = CodiceArchivioCorrente

                txtCodice.Text = String.Empty
                cmbDataFine.SelectedIndex = 0
                txtRipetiOgni.Text = 1
                cmbRipetiOgni.SelectedIndex = 1

                ' If the dialog returns no row, the form stays on the blank new-entry defaults set
                ' just above.
                If RowArchivio IsNot Nothing Then
                    ConfigurazioniSoftware.RiempiForm(Me, RowArchivio)
                    If RowArchivio.Item("Categoria") IsNot System.DBNull.Value Then
                        cmbCategoria.Text = RowArchivio.Item("Categoria").ToString
                    End If
                End If

                bModifica = False
                Me.Visible = True
            Else
                bModifica = False
                ' Closing runs FormClosing and then Disposed, which still writes the table if a
                ' save or delete is pending.
                Me.Close()
            End If

            .Dispose()
        End With
        MyRisultatoRicerca = Nothing
    End Sub

#End Region


    ''' <summary>
    ''' Index 0 hides the end date. Any other choice shows it, seeded with the start date, so the
    ''' range starts out one day long. The handler also runs when AzzeraForm or RiempiForm change
    ''' the combo, which is why the callers clear bModifica afterwards.
    ''' </summary>
    Private Sub cmbDataFine_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        If cmbDataFine.SelectedIndex = 0 Then
            txtDataFine.Visible = False
        Else
            txtDataFine.Visible = True
            txtDataFine.Value = txtDataInizio.Value
        End If

        bModifica = True
    End Sub

    ''' <summary>
    ''' Any change of the repeat unit counts as an edit, including those made by the code, which the
    ''' callers clear afterwards.
    ''' </summary>
    Private Sub cmbRipetiOgni_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        bModifica = True
    End Sub

End Class
