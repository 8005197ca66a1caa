' Builds a read-only advanced view of expenses or income over a month and year range, filtered
' either by one expense or income description or by one category. Load lays out the filter panel,
' the grid and a toolbar, then ConfiguraOggetti sizes and centres everything. The
' ConfigurazioniSoftware property must be set before the form loads, because almost every step
' reads it. btnVisualizza_Click checks the filters, loads movements through the Spese or Entrate
' helper, and binds a DataTable with a running total to the grid. The type combo switches which
' description combo and category list are shown, and the toolbar passes the filters or the grid to
' the print, preview and Excel dialogs.
Imports Configurazioni
Imports FunzioniComuni

Partial Public Class Spese
    Inherits MyForm

    ''' <summary>
    ''' Shared settings, texts, images and help access. It has no default and is dereferenced
    ''' throughout Load, so the caller must assign it before showing the form.
    ''' </summary>
    Public Property ConfigurazioniSoftware As ConfigurazioniSoftware

    Private ReadOnly FunzioniStringhe As FunzioniComuni.FormattaStringhe

    ''' <summary>
    ''' Loaders for the two kinds of movement. They get their ConfigurazioniSoftware in Load, so
    ''' they cannot be used from the constructor.
    ''' </summary>
    Private ReadOnly GestioneSpese As Configurazioni.Spese
    Private ReadOnly GestioneEntrate As Configurazioni.Entrate

    ''' <summary>
    ''' Format pattern for the amount and running-total columns. It is built in Load from the
    ''' configured number of decimals and must be set before DefinizioneGrid assigns it to those
    ''' columns.
    ''' </summary>
    Private NumberFormat As String

    ''' <summary>
    ''' Creates every control object before InitializeComponent runs. Their layout, texts and data
    ''' are filled in later by Load, because they need ConfigurazioniSoftware, which is not yet
    ''' available here.
    ''' </summary>
    Public Sub New()

        FunzioniStringhe = New FormattaStringhe

        panelLimiti = New MyPanel
        panelLimiti_lblMeseDal = New MyLabel(1)
        panelLimiti_lblAnnoDal = New MyLabel(1)
        panelLimiti_lblMeseAl = New MyLabel(1)
        panelLimiti_lblAnnoAl = New MyLabel(1)
        panelLimiti_cmbMeseDal = New MyComboBox(1)
        panelLimiti_cmbMeseAl = New MyComboBox(1)
        panelLimiti_cmbAnnoDal = New MyComboBox(1)
        panelLimiti_cmbAnnoAl = New MyComboBox(1)
        panelLimiti_lblTipo = New MyLabel(1)
        panelLimiti_cmbTipo = New MyComboBox(1)
        panelLimiti_lblSpesaEntrata = New MyLabel(1)
        panelLimiti_cmbSpesa = New MyComboBox(1)
        panelLimiti_cmbEntrata = New MyComboBox(1)
        panelLimiti_lblCategoria = New MyLabel(1)
        panelLimiti_cmbCategoria = New MyComboBox(1)
        panelLimiti_lblSpeseNonPagate = New MyLabel(1)
        panelLimiti_chkSpeseNonPagate = New MyCheckBox

        btnVisualizza = New MyButton(1)
        btnAnnulla = New MyButton(1)

        gridVisualizza = New MyDataGrid
        gridVisualizza_colData = New MyDataGridNumericColumn
        gridVisualizza_colMovimentoDescrizione = New MyDataGridTextColumn
        gridVisualizza_colConsuntivo = New MyDataGridNumericColumn
        gridVisualizza_colProgressivo = New MyDataGridNumericColumn
        gridVisualizza_colPagatoIncassato = New MyDataGridCheckBoxColumn
        gridVisualizza_colAllegati = New Configurazioni.MyDataGridTextColumn
        gridVisualizza_colAllegatiBtn = New Configurazioni.MyDataGridTextColumn
        ' Value items that turn the boolean HasAllegati cell into an attachment icon or into
        ' nothing. They are fields because Load sets their display values before DefinizioneGrid
        ' attaches them to the button column.
        vItemHasAllegati = New C1.Win.C1TrueDBGrid.ValueItem
        vItemNoAllegati = New C1.Win.C1TrueDBGrid.ValueItem

        tlbStandard = New MyBubbleBar
        tlbBtnVideo = New Configurazioni.MyBubbleBarButton
        tlbBtnStampa = New Configurazioni.MyBubbleBarButton
        tlbBtnExcel = New Configurazioni.MyBubbleBarButton
        tlbBtnHelp = New Configurazioni.MyBubbleBarButton
        tlbBtnHome = New Configurazioni.MyBubbleBarButton

        GestioneSpese = New Configurazioni.Spese
        GestioneEntrate = New Configurazioni.Entrate

        ' La chiamata è richiesta da Progettazione Windows Form.
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' Builds the whole form in order: toolbar, filter panel rows, search button, grid, close
    ''' button, then layout, then a first run of the search. Later steps read positions and widths
    ''' set by earlier ones, so the order matters.
    ''' </summary>
    Private Sub Spese_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        AddHandler gridVisualizza.ButtonClick, AddressOf gridVisualizza_ButtonClick
        AddHandler btnVisualizza.Click, AddressOf btnVisualizza_Click
        AddHandler btnAnnulla.Click, AddressOf btnAnnulla_Click

        ' The form stays hidden while controls are added and resized, and is shown only at the end
        ' of Load.
        Me.Visible = False

        ConfigurazioniSoftware.DefinizioneObjStd(Me, "")
        Me.Text = ConfigurazioniSoftware.DescrizioniInLingua.Item(763) & " (" & ConfigurazioniSoftware.DescrizioniInLingua.Item(ConfigurazioniSoftware.Constants.StandardDescriptions.Versione) & " " & ConfigurazioniSoftware.Constants.Application.Versione & ")"

        ' The loaders must receive the settings before btnVisualizza_Click is called at the end of
        ' Load.
        GestioneSpese.ConfigurazioniSoftware = ConfigurazioniSoftware
        GestioneEntrate.ConfigurazioniSoftware = ConfigurazioniSoftware

        ' The values are the text form of the booleans, matching how the HasAllegati cell is
        ' compared when Translate is on. A row without attachments shows no image at all.
        vItemHasAllegati.Value = True.ToString
        vItemHasAllegati.DisplayValue = ConfigurazioniSoftware.imlStandard.Images.Item("ATTACHWD")
        vItemNoAllegati.Value = False.ToString
        vItemNoAllegati.DisplayValue = Nothing

        '-----------------------------------------------------------------------------------------------
        ' creo la toolbar e la aggiungo alla form attivandone la procedura di gestione direttamente
        '-----------------------------------------------------------------------------------------------
        tlbBtnHelp.TooltipText = ConfigurazioniSoftware.DescrizioniInLingua.Item(ConfigurazioniSoftware.Constants.StandardDescriptions.Help) & " (" & ConfigurazioniSoftware.Constants.Key.Help.ToString & ")"
        tlbBtnHelp.Image = ConfigurazioniSoftware.ToolbarImageList.Item("HELP")
        tlbStandard.MenuBarTab.Buttons.Add(tlbBtnHelp)
        AddHandler tlbBtnHelp.Click, AddressOf tlbBtnHelp_Click

        tlbBtnVideo.TooltipText = ConfigurazioniSoftware.DescrizioniInLingua.Item(ConfigurazioniSoftware.Constants.StandardDescriptions.Video)
        tlbBtnVideo.Image = ConfigurazioniSoftware.ToolbarImageList.Item("VIDEO")
        tlbStandard.MenuBarTab.Buttons.Add(tlbBtnVideo)
        AddHandler tlbBtnVideo.Click, AddressOf tlbBtnVideo_Click

        tlbBtnStampa.TooltipText = ConfigurazioniSoftware.DescrizioniInLingua.Item(ConfigurazioniSoftware.Constants.StandardDescriptions.Stampa)
        tlbBtnStampa.Image = ConfigurazioniSoftware.ToolbarImageList.Item("STAMPA")
        tlbStandard.MenuBarTab.Buttons.Add(tlbBtnStampa)
        AddHandler tlbBtnStampa.Click, AddressOf tlbBtnStampa_Click

        tlbBtnExcel.TooltipText = ConfigurazioniSoftware.DescrizioniInLingua.Item(97)
        tlbBtnExcel.Image = ConfigurazioniSoftware.ToolbarImageList.Item("EXCEL")
        tlbStandard.MenuBarTab.Buttons.Add(tlbBtnExcel)
        AddHandler tlbBtnExcel.Click, AddressOf tlbBtnExcel_Click

        tlbBtnHome.TooltipText = ConfigurazioniSoftware.DescrizioniInLingua.Item(ConfigurazioniSoftware.Constants.StandardDescriptions.Annulla)
        tlbBtnHome.Image = ConfigurazioniSoftware.ToolbarImageList.Item("HOME")
        tlbStandard.MenuBarTab.Buttons.Add(tlbBtnHome)
        ' The home button reuses the close handler, so it simply closes this form.
        AddHandler tlbBtnHome.Click, AddressOf btnAnnulla_Click

        Me.Controls.Add(tlbStandard)

        ' For example, with two decimals the pattern is "0." followed by two zeros, giving 0.00.
        ' With zero or fewer decimals, amounts are shown as whole numbers.
        If ConfigurazioniSoftware.CurrentOptions.Decimali > 0 Then
            NumberFormat = "0." & FunzioniStringhe.String_Repeat("0", ConfigurazioniSoftware.CurrentOptions.Decimali)
        Else
            NumberFormat = "0"
        End If

        '-----------------------------------------------------------------------------------------------------
        ' DEFINIZIONE DEI LIMITI DI VERIFICA
        '-----------------------------------------------------------------------------------------------------
        With panelLimiti
            .PosizioneRiga = 1
            ' This horizontal position is provisional. ConfiguraOggetti centres the panel again
            ' once the form width is known.
            .Left = 20 * ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo
            Me.Controls.Add(panelLimiti)
        End With

        '--- mese dal
        With panelLimiti_lblMeseDal
            .PosizioneRiga = 1
            .PosizioneColonna = 1
            .IndiceDescrizione = 739
            panelLimiti.Controls.Add(panelLimiti_lblMeseDal)
        End With

        With panelLimiti_cmbMeseDal
            .PosizioneRiga = panelLimiti_lblMeseDal.PosizioneRiga
            .PosizioneColonna = 2
            .DropDownStyle = ComboBoxStyle.DropDownList
            panelLimiti.Controls.Add(panelLimiti_cmbMeseDal)
        End With

        ' Month combos are bound to the shared month list by ID. That ID, not the list index, is
        ' what gets passed to the loaders, and the start month defaults to ID 1.
        With panelLimiti_cmbMeseDal
            .ValueMember = "ID"
            .DisplayMember = "Descrizione"
            .DataSource = ConfigurazioniSoftware.GlobalMesi
            .SelectedValue = 1
        End With

        '--- anno dal
        With panelLimiti_lblAnnoDal
            .PosizioneRiga = panelLimiti_lblMeseDal.PosizioneRiga
            .PosizioneColonna = 3
            .IndiceDescrizione = 741
            panelLimiti.Controls.Add(panelLimiti_lblAnnoDal)
        End With

        ' The same list of defined years fills both year combos, so both offer the same choices.
        Dim vColAnni As List(Of Integer) = ConfigurazioniSoftware.GetAnniDefiniti

        With panelLimiti_cmbAnnoDal
            .PosizioneRiga = panelLimiti_lblAnnoDal.PosizioneRiga
            .PosizioneColonna = 4
            .Definisci_MaxLength(4)
            .Width = 40 * ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo
            ' Selects the current year when it is among the defined years, and otherwise the last
            ' year in the list. If no years are defined, the current year is added as the only
            ' entry. The combo is not a drop-down list, so the user can also type a year, which
            ' the search later parses.
            Dim Idx As Integer = -1
            For Each Anno As Integer In vColAnni
                .Items.Add(Anno.ToString)
                If Anno = Now.Date.Year Then Idx = .Items.Count - 1
            Next
            If .Items.Count = 0 Then
                .Items.Add(Now.Date.Year.ToString)
                .SelectedIndex = 0
            Else
                If Idx >= 0 Then
                    .SelectedIndex = Idx
                Else
                    .SelectedIndex = .Items.Count - 1
                End If
            End If
        End With
        panelLimiti.Controls.Add(panelLimiti_cmbAnnoDal)

        '--- Mese al
        With panelLimiti_lblMeseAl
            .PosizioneRiga = panelLimiti_lblMeseDal.PosizioneRiga
            .PosizioneColonna = 5
            .IndiceDescrizione = 740
            panelLimiti.Controls.Add(panelLimiti_lblMeseAl)
        End With

        With panelLimiti_cmbMeseAl
            .PosizioneRiga = panelLimiti_lblMeseAl.PosizioneRiga
            .PosizioneColonna = 6
            .DropDownStyle = ComboBoxStyle.DropDownList
            panelLimiti.Controls.Add(panelLimiti_cmbMeseAl)
        End With
        ' The end month defaults to the current month. With the start month at ID 1 and both years
        ' on the current year, the first search covers the year so far.
        With panelLimiti_cmbMeseAl
            .ValueMember = "ID"
            .DisplayMember = "Descrizione"
            .DataSource = ConfigurazioniSoftware.GlobalMesi
            .SelectedValue = Date.Now.Month
        End With

        '--- Anno al
        With panelLimiti_lblAnnoAl
            .PosizioneRiga = panelLimiti_lblMeseAl.PosizioneRiga
            .PosizioneColonna = 7
            .IndiceDescrizione = 741
            panelLimiti.Controls.Add(panelLimiti_lblAnnoAl)
        End With

        With panelLimiti_cmbAnnoAl
            .PosizioneRiga = panelLimiti_lblAnnoAl.PosizioneRiga
            .PosizioneColonna = 8
            .Definisci_MaxLength(4)
            ' The end-year combo copies the width of the start-year combo, so it must be
            ' configured after that combo.
            .Width = panelLimiti_cmbAnnoDal.Width
            Dim Idx As Integer = -1
            For Each Anno As Integer In vColAnni
                .Items.Add(Anno.ToString)
                If Anno = Now.Date.Year Then Idx = .Items.Count - 1
            Next
            If .Items.Count = 0 Then
                .Items.Add(Now.Date.Year.ToString)
                .SelectedIndex = 0
            Else
                If Idx >= 0 Then
                    .SelectedIndex = Idx
                Else
                    .SelectedIndex = .Items.Count - 1
                End If
            End If
        End With
        panelLimiti.Controls.Add(panelLimiti_cmbAnnoAl)

        '--- Tipo
        With panelLimiti_lblTipo
            .IndiceDescrizione = 783
            ' Panel rows build on each other: months and years on row 1, type on 2, description on
            ' 3, category on 4, the unpaid checkbox on 5. Moving one row shifts the rows that
            ' follow it.
            .PosizioneRiga = panelLimiti_lblAnnoAl.PosizioneRiga + 1
            .PosizioneColonna = 1
            panelLimiti.Controls.Add(panelLimiti_lblTipo)
        End With

        With panelLimiti_cmbTipo
            .PosizioneRiga = panelLimiti_lblTipo.PosizioneRiga
            .PosizioneColonna = 2
            .DropDownStyle = ComboBoxStyle.DropDownList
            .Definisci_MaxLength(10)
            panelLimiti.Controls.Add(panelLimiti_cmbTipo)

            ' The type list has two entries whose IDs are the movement-type constants. Binding it
            ' raises SelectedValueChanged, which fills the category combo and sets the texts that
            ' depend on the type.
            Dim vTipo As New List(Of Configurazioni.GenericListClass)
            Dim Tipo As New Configurazioni.GenericListClass
            Tipo.ID = TipoMovimentoClass.Spesa
            Tipo.Descrizione = ConfigurazioniSoftware.DescrizioniInLingua.Item(784)
            vTipo.Add(Tipo)
            Tipo = New Configurazioni.GenericListClass
            Tipo.ID = TipoMovimentoClass.Entrata
            Tipo.Descrizione = ConfigurazioniSoftware.DescrizioniInLingua.Item(785)
            vTipo.Add(Tipo)
            panelLimiti_cmbTipo.DisplayMember = "Descrizione"
            panelLimiti_cmbTipo.ValueMember = "ID"
            panelLimiti_cmbTipo.DataSource = vTipo
            panelLimiti_cmbTipo.SelectedValue = 0
        End With

        '--- Spesa/Entrata
        With panelLimiti_lblSpesaEntrata
            .PosizioneRiga = panelLimiti_lblTipo.PosizioneRiga + 1
            .PosizioneColonna = 1
            .IndiceDescrizione = 60
            panelLimiti.Controls.Add(panelLimiti_lblSpesaEntrata)
        End With

        '--- spesa preistituita
        With panelLimiti_cmbSpesa
            ' This combo has no column position. ConfiguraOggetti later stretches it from the
            ' start-month combo to the right edge of the end-year combo.
            .PosizioneRiga = panelLimiti_lblSpesaEntrata.PosizioneRiga
            .DropDownStyle = ComboBoxStyle.DropDownList
            panelLimiti.Controls.Add(panelLimiti_cmbSpesa)

            Dim vDt As New DataTable
            vDt.Columns.Add("Descrizione")

            ' Merges descriptions of expenses already used with the configured expense
            ' descriptions. The StringCollection skips exact repeats, and its comparison is
            ' case-sensitive. The result is shown alphabetically through a DataView sorted on
            ' Descrizione.
            Dim vStringKey As New Specialized.StringCollection
            '---spese utilizzate
            Dim vSpesaUtilizzata As New Configurazioni.SpeseUtilizzate
            vSpesaUtilizzata.ConfigurazioniSoftware = ConfigurazioniSoftware
            For Each Movimento As Configurazioni.SpesaUtilizzataClass In vSpesaUtilizzata.Load(True)
                If Not vStringKey.Contains(Movimento.Descrizione) Then
                    vDt.Rows.Add(Movimento.Descrizione)
                    vStringKey.Add(Movimento.Descrizione)
                End If
            Next
            vSpesaUtilizzata = Nothing

            Dim vMovimenti As New Configurazioni.MovimentiConfigura
            vMovimenti.ConfigurazioniSoftware = ConfigurazioniSoftware
            For Each Movimento As Configurazioni.MovimentoConfiguratoClass In vMovimenti.Load(Configurazioni.TipoMovimentoClass.Spesa, "")
                If Not vStringKey.Contains(Movimento.Descrizione) Then
                    vDt.Rows.Add(Movimento.Descrizione)
                    vStringKey.Add(Movimento.Descrizione)
                End If
            Next
            vMovimenti = Nothing

            Dim view As New DataView(vDt, String.Empty, "Descrizione", DataViewRowState.CurrentRows)

            panelLimiti_cmbSpesa.DisplayMember = "Descrizione"
            ' Value and display are the same text, because the search matches movements by
            ' description text, not by ID.
            panelLimiti_cmbSpesa.ValueMember = "Descrizione"
            panelLimiti_cmbSpesa.DataSource = view
        End With

        ' The income combo sits in the same place as the expense combo and starts hidden. The type
        ' handler swaps their visibility. Its list comes straight from the loader, with no merging
        ' or de-duplication.
        With panelLimiti_cmbEntrata
            .PosizioneRiga = panelLimiti_cmbSpesa.PosizioneRiga
            .DropDownStyle = ComboBoxStyle.DropDownList
            .Visible = False
            panelLimiti.Controls.Add(panelLimiti_cmbEntrata)

            Dim vEntrata As New Configurazioni.EntrateUtilizzate
            vEntrata.ConfigurazioniSoftware = ConfigurazioniSoftware

            panelLimiti_cmbEntrata.DisplayMember = "Descrizione"
            panelLimiti_cmbEntrata.ValueMember = "Descrizione"
            panelLimiti_cmbEntrata.DataSource = vEntrata.Load(True)
        End With


        '--- Categoria
        With panelLimiti_lblCategoria
            .PosizioneRiga = panelLimiti_lblSpesaEntrata.PosizioneRiga + 1
            .PosizioneColonna = 1
            .IndiceDescrizione = 833
            panelLimiti.Controls.Add(panelLimiti_lblCategoria)
        End With

        ' The category combo has no items until the type handler runs, because the category list
        ' depends on the selected type.
        With panelLimiti_cmbCategoria
            .PosizioneRiga = panelLimiti_lblCategoria.PosizioneRiga
            .PosizioneColonna = 2
            .DropDownStyle = ComboBoxStyle.DropDownList
            panelLimiti.Controls.Add(panelLimiti_cmbCategoria)
        End With

        '--- visualizza spese
        With panelLimiti_chkSpeseNonPagate
            .PosizioneRiga = panelLimiti_lblCategoria.PosizioneRiga + 1
            ' The checkbox takes the start-month column. Its label has no column, and
            ' ConfiguraOggetti places it just right of the checkbox and stretches it to the panel
            ' edge.
            .PosizioneColonna = panelLimiti_cmbMeseDal.PosizioneColonna
            panelLimiti.Controls.Add(panelLimiti_chkSpeseNonPagate)
        End With

        With panelLimiti_lblSpeseNonPagate
            .IndiceDescrizione = 764
            .PosizioneRiga = panelLimiti_chkSpeseNonPagate.PosizioneRiga
            .AutoSize = False
            panelLimiti.Controls.Add(panelLimiti_lblSpeseNonPagate)
        End With


        '--- pulsante visualizza
        With btnVisualizza
            .IndiceDescrizione = 57
            ' The button, the grid and the close button each sit one row below the previous
            ' control, so DefinizioneGrid must run after the button row is set and before the
            ' close button reads the grid row.
            .PosizioneRiga = panelLimiti.PosizioneRiga + 1
            Me.Controls.Add(btnVisualizza)
        End With

        DefinizioneGrid()

        '--- pulsante annulla
        With btnAnnulla
            .IndiceDescrizione = ConfigurazioniSoftware.Constants.StandardDescriptions.Annulla
            .PosizioneRiga = gridVisualizza.PosizioneRiga + 1
            Me.Controls.Add(btnAnnulla)
        End With

        ConfiguraOggetti()

        ' Runs one search at start-up with the default filters. This checks the validation and
        ' builds the table, but the grid is hidden again right after, so results appear only when
        ' the user presses the button.
        btnVisualizza_Click(btnVisualizza, e)

        gridVisualizza.Visible = False
        Me.Visible = True

    End Sub

    ''' <summary>
    ''' Turns Enter into Tab, so pressing Enter moves focus to the next field instead of triggering
    ''' anything.
    ''' </summary>
    Private Sub Spese_KeyPress(sender As Object, e As KeyPressEventArgs) Handles Me.KeyPress

        If e.KeyChar = ChrW(Keys.Return) Then
            ' Converte il carattere digitato in Return al carattere di tabulazione
            SendKeys.Send(vbTab)
        End If

    End Sub

    ''' <summary>
    ''' The help key opens the help topic in Italian when the user language is exactly "ITALIANO",
    ''' and in English for every other language. The toolbar help button does the same.
    ''' </summary>
    Private Sub Spese_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown

        If e.KeyCode = ConfigurazioniSoftware.Constants.Key.Help Then
            If ConfigurazioniSoftware.CurrentOptions.LinguaUtente = "ITALIANO" Then
                ConfigurazioniSoftware.Help_Avvia("Visualizzazione Avanzata Spese")
            Else
                ConfigurazioniSoftware.Help_Avvia("Expenses Advanced View")
            End If
        End If

    End Sub

    ''' <summary>
    ''' Adjusts the layout after the standard placement. Each step reads Left and Width values that
    ''' the standard layout call has already computed, so it must follow that call.
    ''' </summary>
    Private Sub ConfiguraOggetti()

        ConfigurazioniSoftware.ConfigurazioneStandardOggetti(Me, Nothing)

        panelLimiti_lblSpeseNonPagate.Left = panelLimiti_chkSpeseNonPagate.Left + panelLimiti_chkSpeseNonPagate.Width + 10 * ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo

        panelLimiti_cmbSpesa.Left = panelLimiti_cmbMeseDal.Left
        ' The width runs to the right edge of the end-year combo. For example, a start-month combo
        ' at Left 100 and an end-year combo at Left 400 with Width 60 give a width of 360.
        panelLimiti_cmbSpesa.Width = panelLimiti_cmbAnnoAl.Left + panelLimiti_cmbAnnoAl.Width - panelLimiti_cmbSpesa.Left
        panelLimiti_cmbEntrata.Left = panelLimiti_cmbSpesa.Left
        panelLimiti_cmbEntrata.Width = panelLimiti_cmbSpesa.Width
        panelLimiti_cmbCategoria.Width = panelLimiti_cmbSpesa.Width
        panelLimiti_lblSpeseNonPagate.Width = panelLimiti.Width - panelLimiti_lblSpeseNonPagate.Left

        With btnVisualizza
            .Width = btnVisualizza.Width * 3
        End With

        With gridVisualizza_colConsuntivo
            ' Replaces the last three characters of the caption with the currency in brackets. For
            ' example, "Amount (E)" with currency "USD" becomes "Amount (USD)". Each caption needs
            ' at least three characters, or Substring throws.
            .Caption = .Caption.Substring(0, .Caption.Length - 3) & "(" & ConfigurazioniSoftware.CurrentOptions.Valuta & ")"
        End With
        With gridVisualizza_colProgressivo
            .Caption = .Caption.Substring(0, .Caption.Length - 3) & "(" & ConfigurazioniSoftware.CurrentOptions.Valuta & ")"
        End With

        ' The form width follows the wider of the grid and the panel. For example, grid 800, panel
        ' 700, button 100 and factor 1 give a close button at 720 and a form width of 840. The
        ' panel is then centred at (840 - 700) / 2 = 70.
        Dim Width As Integer = gridVisualizza.Width
        If panelLimiti.Width > Width Then
            Width = panelLimiti.Width
        End If
        btnAnnulla.Left = Width - btnAnnulla.Width + 20 * ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo

        Me.Width = btnAnnulla.Left + btnAnnulla.Width + 20 * ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo
        Me.Height = btnAnnulla.Top + btnAnnulla.Height + 45 * ConfigurazioniSoftware.Constants.Screen.Height_FattoreMoltiplicativo

        panelLimiti.Left = (Me.Width - panelLimiti.Width) / 2
        btnVisualizza.Left = (Me.Width - btnVisualizza.Width) / 2
        gridVisualizza.Left = (Me.Width - gridVisualizza.Width) / 2


        ' Keeps the toolbar clock flush with the right edge of the final form width, and as tall
        ' as the toolbar.
        tlbStandard.lblOrologio.Left = Me.Width - tlbStandard.lblOrologio.Width
        tlbStandard.lblOrologio.Height = tlbStandard.Height

        Me.CenterToScreen()

    End Sub

    Private Sub btnAnnulla_Click(ByVal sender As Object, ByVal e As EventArgs)
        Me.Close()
    End Sub

    ''' <summary>
    ''' Switches the form between expenses and income: which description combo is visible, the label
    ''' texts, the caption of the paid/received column and the category source. The guard skips the
    ''' event while the combo is still being bound and has no value yet.
    ''' </summary>
    Private Sub panelLimiti_cmbTipo_SelectedValueChanged(sender As Object, e As EventArgs) Handles panelLimiti_cmbTipo.SelectedValueChanged

        If panelLimiti_cmbTipo.SelectedValue Is Nothing Then Exit Sub

        If CInt(panelLimiti_cmbTipo.SelectedValue) = TipoMovimentoClass.Spesa Then
            panelLimiti_cmbEntrata.Visible = False
            panelLimiti_cmbSpesa.Visible = True
            panelLimiti_lblSpesaEntrata.Text = ConfigurazioniSoftware.DescrizioniInLingua.Item(60)
            panelLimiti_lblSpeseNonPagate.Text = ConfigurazioniSoftware.DescrizioniInLingua.Item(764)
            gridVisualizza_colPagatoIncassato.Caption = ConfigurazioniSoftware.DescrizioniInLingua.Item(59)

            Dim xCat As New Configurazioni.CategorieSpeseUtilizzate
            xCat.ConfigurazioniSoftware = ConfigurazioniSoftware
            panelLimiti_cmbCategoria.DisplayMember = "Descrizione"
            panelLimiti_cmbCategoria.ValueMember = "Descrizione"
            panelLimiti_cmbCategoria.DataSource = xCat.Load(True, False)

        Else
            panelLimiti_cmbSpesa.Visible = False
            panelLimiti_cmbEntrata.Visible = True

            panelLimiti_lblSpesaEntrata.Text = ConfigurazioniSoftware.DescrizioniInLingua.Item(819)
            panelLimiti_lblSpeseNonPagate.Text = ConfigurazioniSoftware.DescrizioniInLingua.Item(820)
            gridVisualizza_colPagatoIncassato.Caption = ConfigurazioniSoftware.DescrizioniInLingua.Item(821)

            Dim xCat As New Configurazioni.CategorieEntrateUtilizzate
            xCat.ConfigurazioniSoftware = ConfigurazioniSoftware
            panelLimiti_cmbCategoria.DisplayMember = "Descrizione"
            panelLimiti_cmbCategoria.ValueMember = "Descrizione"
            panelLimiti_cmbCategoria.DataSource = xCat.Load(True, False)

        End If

        ' The grid is hidden so results for the other type are not left on screen under the new
        ' filters.
        gridVisualizza.Visible = False

    End Sub

    ''' <summary>
    ''' Defines the grid columns. Each DataField must match a column name of the table built in
    ''' btnVisualizza_Click. All visible columns are locked, and the grid allows no adding or
    ''' deleting, so the view is read-only.
    ''' </summary>
    Private Sub DefinizioneGrid()
        Dim vItemCheck As New C1.Win.C1TrueDBGrid.ValueItem
        Dim vItemNoCheck As New C1.Win.C1TrueDBGrid.ValueItem
        vItemCheck.Value = True.ToString
        vItemCheck.DisplayValue = ConfigurazioniSoftware.imlCheck.Images.Item("ON")
        vItemNoCheck.Value = False.ToString
        vItemNoCheck.DisplayValue = ConfigurazioniSoftware.imlCheck.Images.Item("OFF")

        With gridVisualizza_colData
            .IndiceDescrizione = 765
            .DataField = "Data"
            .NumberFormat = "Short Date"
            .Allineamento = MyDataGridTextColumn.valAllineamento.Centro
            ' Column widths are fractions of the screen width, not of the form. For example, on a
            ' 1920-pixel screen the date column is about 134 pixels wide.
            .Width = My.Computer.Screen.Bounds.Width * 0.07
            .Locked = True
        End With
        With gridVisualizza_colMovimentoDescrizione
            .DataField = "MovimentoDescrizione"
            .Width = My.Computer.Screen.Bounds.Width * 0.15
            .Locked = True
        End With
        With gridVisualizza_colConsuntivo
            .IndiceDescrizione = 766
            .DataField = "Importo"
            .NumberFormat = NumberFormat
            .Width = My.Computer.Screen.Bounds.Width * 0.08
            .Locked = True
        End With
        With gridVisualizza_colPagatoIncassato
            .IndiceDescrizione = 59
            .DataField = "PagatoIncassato"
            .ValueItems.Values.Add(vItemCheck)
            .ValueItems.Values.Add(vItemNoCheck)
            .Width = My.Computer.Screen.Bounds.Width * 0.06
            .Locked = True
        End With
        With gridVisualizza_colProgressivo
            .IndiceDescrizione = 767
            .DataField = "Progressivo"
            .NumberFormat = NumberFormat
            .Width = My.Computer.Screen.Bounds.Width * 0.1
            .Locked = True
        End With
        ' This hidden column carries the attachment list object of each row. The button click
        ' handler reads it to open the attachments dialog.
        With gridVisualizza_colAllegati
            .DataField = "Allegati"
            .Visibile = False
        End With
        With gridVisualizza_colAllegatiBtn
            .Allineamento = MyDataGridTextColumn.valAllineamento.Centro
            .ButtonStyle = True
            .Locked = True
            .Width = My.Computer.Screen.Bounds.Width * 0.03
            .DataField = "HasAllegati"
            .ValueItems.Values.Add(vItemHasAllegati)
            .ValueItems.Values.Add(vItemNoAllegati)
            .ValueItems.Translate = True
        End With
        With gridVisualizza
            .AllowAddNew = False
            .AllowDelete = False
            .MaxRow = 20
            .PosizioneRiga = btnVisualizza.PosizioneRiga + 1
            .PosizioneColonna = 1
            .Columns.Add(gridVisualizza_colData)
            .Columns.Add(gridVisualizza_colMovimentoDescrizione)
            .Columns.Add(gridVisualizza_colConsuntivo)
            .Columns.Add(gridVisualizza_colPagatoIncassato)
            .Columns.Add(gridVisualizza_colProgressivo)
            .Columns.Add(gridVisualizza_colAllegati)
            .Columns.Add(gridVisualizza_colAllegatiBtn)
            Me.Controls.Add(gridVisualizza)
        End With

        ' Draws the attachment button in every row, not only in the current cell.
        gridVisualizza.Splits(0).DisplayColumns(gridVisualizza_colAllegatiBtn).ButtonAlways = True

    End Sub

    ''' <summary>
    ''' Reacts only to the attachment button column. It opens the attachments dialog with editing
    ''' turned off, and only when the current row's list holds at least one item. The dialog title
    ''' is the movement description followed by the date in brackets.
    ''' </summary>
    Private Sub gridVisualizza_ButtonClick(ByVal sender As System.Object, ByVal e As C1.Win.C1TrueDBGrid.ColEventArgs)

        If e.Column.DataColumn Is gridVisualizza_colAllegatiBtn Then
            If CType(gridVisualizza_colAllegati.Value, List(Of AllegatoMovimentoClass)).Count > 0 Then
                Dim frm As New SpeseGestione.Allegati
                frm.ConfigurazioniSoftware = ConfigurazioniSoftware
                frm.txtMovimento.Text = gridVisualizza_colMovimentoDescrizione.Text & " (" & gridVisualizza_colData.Text & ")"
                If gridVisualizza_colAllegati.Value IsNot DBNull.Value Then
                    frm.AllegatiList = gridVisualizza_colAllegati.Value
                End If
                frm.CanEdit = False
                frm.ShowDialog()
                frm.Dispose()
                frm = Nothing
            End If
        End If

    End Sub

    ''' <summary>
    ''' Rebuilds the result table from the filters. Exactly one of the visible description combo and
    ''' the category combo must hold text: when both are filled or both are empty, a warning is
    ''' shown and nothing changes. The category combo is always visible, so the test depends on the
    ''' texts.
    ''' </summary>
    Private Sub btnVisualizza_Click(ByVal sender As Object, ByVal e As EventArgs)

        If panelLimiti_cmbSpesa.Visible AndAlso panelLimiti_cmbSpesa.Text.Trim.Length > 0 AndAlso panelLimiti_cmbCategoria.Visible AndAlso panelLimiti_cmbCategoria.Text.Trim.Length > 0 Then
            MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(186), ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        ElseIf panelLimiti_cmbSpesa.Visible AndAlso panelLimiti_cmbSpesa.Text.Trim.Length = 0 AndAlso panelLimiti_cmbCategoria.Visible AndAlso panelLimiti_cmbCategoria.Text.Trim.Length = 0 Then
            MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(187), ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        ElseIf panelLimiti_cmbEntrata.Visible AndAlso panelLimiti_cmbEntrata.Text.Trim.Length > 0 AndAlso panelLimiti_cmbCategoria.Visible AndAlso panelLimiti_cmbCategoria.Text.Trim.Length > 0 Then
            MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(186), ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        ElseIf panelLimiti_cmbEntrata.Visible AndAlso panelLimiti_cmbEntrata.Text.Trim.Length = 0 AndAlso panelLimiti_cmbCategoria.Visible AndAlso panelLimiti_cmbCategoria.Text.Trim.Length = 0 Then
            MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(187), ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        ' Without a whole year in both boxes nothing is shown.
        Dim AnnoDal, AnnoAl As Integer
        If Not Integer.TryParse(panelLimiti_cmbAnnoDal.Text, AnnoDal) OrElse Not Integer.TryParse(panelLimiti_cmbAnnoAl.Text, AnnoAl) Then Exit Sub

        Me.Cursor = Cursors.WaitCursor
        gridVisualizza.Visible = False
        ' The old binding is cleared before the new table is built, so a failed load does not
        ' leave stale rows bound.
        gridVisualizza.DataSource = Nothing

        'creazione della struttura necessaria alla memorizzazione dei valori che devo visualizzare
        Dim dtMovimenti As New DataTable

        ' Column names here are the DataField values set in DefinizioneGrid. Renaming one on only
        ' one side leaves that grid column empty.
        With dtMovimenti.Columns
            .Add("Data", GetType(Date))
            .Add("MovimentoDescrizione", GetType(String))
            .Add("Importo", GetType(Double))
            .Add("PagatoIncassato", GetType(Boolean))
            .Add("Progressivo", GetType(Double))
            .Add("Allegati", GetType(Object))
            .Add("HasAllegati", GetType(Boolean))
        End With

        If CInt(panelLimiti_cmbTipo.SelectedValue) = TipoMovimentoClass.Spesa Then '===================================== SPESA =========================================================
            ' Months go in as the selected IDs.
            Dim vColSpese As List(Of Configurazioni.SpesaClass) = GestioneSpese.Load(panelLimiti_cmbMeseDal.SelectedValue, AnnoDal, panelLimiti_cmbMeseAl.SelectedValue, AnnoAl, True, False, True)

            ' Running total in the order Load returns items. For example, amounts 10, 5 and 20
            ' give totals of 10, 15 and 35. A movement is kept when its description or its
            ' category matches the filter, ignoring case.
            Dim Progressivo As Double = 0
            For Each Value As Configurazioni.SpesaClass In vColSpese
                If (panelLimiti_cmbSpesa.Text.Trim.Length > 0 AndAlso Value.Descrizione.ToUpper = panelLimiti_cmbSpesa.Text.ToUpper) OrElse (panelLimiti_cmbCategoria.Text.Trim.Length > 0 AndAlso Value.Categoria.ToUpper = panelLimiti_cmbCategoria.Text.ToUpper) Then
                    ' For expenses, unpaid rows are filtered here: with the box unchecked, only
                    ' rows with Pagato set are kept. This is the same as Checked OrElse Pagato.
                    If panelLimiti_chkSpeseNonPagate.Checked OrElse (Not panelLimiti_chkSpeseNonPagate.Checked AndAlso Value.Pagato) Then
                        Progressivo = Progressivo + Value.Consuntivo
                        With dtMovimenti.Rows.Add
                            .Item("Data") = Value.Data
                            .Item("MovimentoDescrizione") = Value.Descrizione
                            .Item("Importo") = Value.Consuntivo
                            .Item("PagatoIncassato") = Value.Pagato
                            .Item("Progressivo") = Progressivo
                            .Item("Allegati") = Value.Allegati
                            ' HasAllegati drives the attachment icon through the value items. It
                            ' assumes that Allegati is never Nothing.
                            If Value.Allegati.Count > 0 Then
                                .Item("HasAllegati") = True
                            Else
                                .Item("HasAllegati") = False
                            End If
                        End With
                    End If
                End If
            Next

            ' Filtering by category can return several descriptions, so the description column is
            ' shown and the title is the category. For a single description, that text becomes the
            ' title and the column is hidden. Both the column flag and the split display column
            ' are set.
            If panelLimiti_cmbCategoria.Text.Trim.Length > 0 Then
                gridVisualizza.Caption = panelLimiti_cmbCategoria.Text
                gridVisualizza_colMovimentoDescrizione.Caption = panelLimiti_lblSpesaEntrata.Text
                gridVisualizza_colMovimentoDescrizione.Visibile = True
                gridVisualizza.Splits(gridVisualizza_colMovimentoDescrizione.Split).DisplayColumns(gridVisualizza_colMovimentoDescrizione).Visible = True
            Else
                gridVisualizza.Caption = panelLimiti_cmbSpesa.Text
                gridVisualizza_colMovimentoDescrizione.Visibile = False
                gridVisualizza.Splits(gridVisualizza_colMovimentoDescrizione.Split).DisplayColumns(gridVisualizza_colMovimentoDescrizione).Visible = False
            End If

        Else '================================================= ENTRATA ========================================================================================================
            ' For income, the checkbox value is passed to the loader, and no local paid/received
            ' test is applied in the loop below.
            Dim vColEntrate As List(Of Configurazioni.EntrataClass) = GestioneEntrate.Load(panelLimiti_cmbMeseDal.SelectedValue, AnnoDal, panelLimiti_cmbMeseAl.SelectedValue, AnnoAl, panelLimiti_chkSpeseNonPagate.Checked, True)

            Dim Progressivo As Double = 0
            For Each Value As Configurazioni.EntrataClass In vColEntrate
                If (panelLimiti_cmbEntrata.Text.Trim.Length > 0 AndAlso Value.Descrizione.ToUpper = panelLimiti_cmbEntrata.Text.ToUpper) OrElse (panelLimiti_cmbCategoria.Text.Trim.Length > 0 AndAlso Value.Categoria.ToUpper = panelLimiti_cmbCategoria.Text.ToUpper) Then
                    Progressivo = Progressivo + Value.Consuntivo
                    With dtMovimenti.Rows.Add
                        .Item("Data") = Value.Data
                        .Item("Importo") = Value.Consuntivo
                        .Item("MovimentoDescrizione") = Value.Descrizione
                        .Item("PagatoIncassato") = Value.IsIncassata
                        .Item("Progressivo") = Progressivo
                        .Item("Allegati") = Value.Allegati
                        If Value.Allegati.Count > 0 Then
                            .Item("HasAllegati") = True
                        Else
                            .Item("HasAllegati") = False
                        End If
                    End With
                End If
            Next
            If panelLimiti_cmbCategoria.Text.Trim.Length > 0 Then
                gridVisualizza.Caption = panelLimiti_cmbCategoria.Text
                gridVisualizza_colMovimentoDescrizione.Caption = panelLimiti_lblSpesaEntrata.Text
                gridVisualizza_colMovimentoDescrizione.Visibile = True
                gridVisualizza.Splits(gridVisualizza_colMovimentoDescrizione.Split).DisplayColumns(gridVisualizza_colMovimentoDescrizione).Visible = True
            Else
                gridVisualizza.Caption = panelLimiti_cmbEntrata.Text
                gridVisualizza_colMovimentoDescrizione.Visibile = False
                gridVisualizza.Splits(gridVisualizza_colMovimentoDescrizione.Split).DisplayColumns(gridVisualizza_colMovimentoDescrizione).Visible = False
            End If
        End If

        ' Rows are shown by date, whatever order Load returned.
        ' The last argument keeps the columns built in DefinizioneGrid instead of regenerating
        ' them from the table. Without it the value items, widths and hidden Allegati column would
        ' be lost.
        gridVisualizza.SetDataBinding(New DataView(dtMovimenti, String.Empty, "Data", DataViewRowState.CurrentRows), String.Empty, True)

        ' The grid is shown again, even when no row matched.
        gridVisualizza.Visible = True

        Me.Cursor = Cursors.Default

    End Sub

#Region "TOOLBAR STANDARD"
    Private Sub tlbBtnHelp_Click(ByVal sender As Object, ByVal e As EventArgs)
        FunzioniToolbar(ToolbarFunctionClass.Help)
    End Sub

    Private Sub tlbBtnVideo_Click(ByVal sender As Object, ByVal e As EventArgs)
        FunzioniToolbar(ToolbarFunctionClass.Video)
    End Sub

    Private Sub tlbBtnStampa_Click(ByVal sender As Object, ByVal e As EventArgs)
        FunzioniToolbar(ToolbarFunctionClass.Stampa)
    End Sub

    Private Sub tlbBtnExcel_Click(ByVal sender As Object, ByVal e As EventArgs)
        FunzioniToolbar(ToolbarFunctionClass.Excel)
    End Sub

    ''' <summary>
    ''' Shared dispatcher for the toolbar buttons. Help opens the language-dependent topic. Print
    ''' and preview open the report form with a copy of the current filter values, plus both
    ''' description combos so it can tell which list was in use. Excel hides this form while the
    ''' export dialog works on the grid itself.
    ''' </summary>
    Private Sub FunzioniToolbar(ByVal CodiceFunzione As Configurazioni.ToolbarFunctionClass)

        Select Case CodiceFunzione
            Case Configurazioni.ToolbarFunctionClass.Help
                If ConfigurazioniSoftware.CurrentOptions.LinguaUtente = "ITALIANO" Then
                    ConfigurazioniSoftware.Help_Avvia("Visualizzazione Avanzata Spese")
                Else
                    ConfigurazioniSoftware.Help_Avvia("Expenses Advanced View")
                End If
            Case Configurazioni.ToolbarFunctionClass.Stampa, Configurazioni.ToolbarFunctionClass.Video
                Me.Cursor = Cursors.WaitCursor
                Dim frm As New Stampa
                frm.ConfigurazioniSoftware = ConfigurazioniSoftware
                If CodiceFunzione = Configurazioni.ToolbarFunctionClass.Video Then
                    frm.OutputStampa = "VIDEO"
                Else
                    frm.OutputStampa = "STAMPA"
                End If

                ' The report form receives the list indexes of the month combos and the raw texts
                ' of the year combos, not the selected IDs or parsed years used by the search.
                frm.MeseDal = panelLimiti_cmbMeseDal.SelectedIndex
                frm.AnnoDal = panelLimiti_cmbAnnoDal.Text
                frm.MeseAl = panelLimiti_cmbMeseAl.SelectedIndex
                frm.AnnoAl = panelLimiti_cmbAnnoAl.Text
                frm.Tipo = CInt(panelLimiti_cmbTipo.SelectedValue)
                If panelLimiti_cmbSpesa.Visible Then
                    frm.SpesaEntrata = panelLimiti_cmbSpesa.SelectedValue.ToString
                Else
                    frm.SpesaEntrata = panelLimiti_cmbEntrata.SelectedValue.ToString
                End If
                frm.Categoria = panelLimiti_cmbCategoria.SelectedValue.ToString
                frm.SpeseNonPagate = panelLimiti_chkSpeseNonPagate.Checked
                frm.cmbSpeseToShow = panelLimiti_cmbSpesa
                frm.cmbEntrateToShow = panelLimiti_cmbEntrata
                frm.ShowDialog()
                frm.Dispose()
                frm = Nothing
                Me.Cursor = Cursors.Default
            Case Configurazioni.ToolbarFunctionClass.Excel
                Dim frm As New Excel.ExportGrid
                ' This form is hidden while the export dialog is open and shown again after the
                ' dialog is disposed.
                Me.Visible = False
                frm.ConfigurazioniSoftware = ConfigurazioniSoftware
                frm.GridToExport = gridVisualizza
                frm.ShowDialog()
                frm.Dispose()
                Me.Visible = True
        End Select

    End Sub
#End Region

End Class
