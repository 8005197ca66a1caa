' Quick-entry form for recording one expense or one income in the current archive, and optionally
' the opposite movement in a second archive. The Load handler wires the events, builds the toolbar
' and the rows of controls, and binds the combos. ConfiguraOggetti then fixes the layout, and
' Form_Resize keeps it proportional afterwards. The type combo decides which "used" tables feed
' the description and category lists, and picking a description fills in its last category. Saving
' goes through Spese/Entrate.SaveOne and updates the usage tables. For the mirror movement it
' switches the shared ConfigurazioniSoftware.CurrentArchiveID for a moment and then restores it.
' After saving, the form is reset for the next entry.
Imports Configurazioni
Imports FunzioniComuni

Public Class InserimentoRapido
    Inherits MyForm

    ''' <summary>
    ''' Must be assigned before the form loads, because the Load handler reads it on its first lines
    ''' and hands it to every Gestione* helper below.
    ''' </summary>
    Public Property ConfigurazioniSoftware As ConfigurazioniSoftware

    ''' <summary>
    ''' Used only to create the database and attachment directories when the user switches the
    ''' current archive.
    ''' </summary>
    Private ReadOnly FunzioniFiles As New GestioneFiles

    ''' <summary>
    ''' Attachments collected for the movement being entered. The same list object is assigned to
    ''' every movement saved in one operation, and the list is emptied once saving is done.
    ''' </summary>
    Private AllegatiList As New List(Of AllegatoMovimentoClass)

    ''' <summary>
    ''' Supplies both archive lists: with Load(True, False) for the current-archive combo and with
    ''' Load(False, False) for the second-archive combo.
    ''' </summary>
    Private ReadOnly GestioneArchivi As New Configurazioni.Archivi

    ''' <summary>
    ''' The spese/entrate helpers hold the tables of previously used descriptions that feed
    ''' cmbDescrizione and the description-to-category lookups.
    ''' </summary>
    Private ReadOnly GestioneSpeseUtilizzate As New Configurazioni.SpeseUtilizzate
    Private ReadOnly GestioneEntrateUtilizzate As New Configurazioni.EntrateUtilizzate

    ''' <summary>
    ''' The category helpers feed cmbCategoria. After each save they are updated together with the
    ''' description tables.
    ''' </summary>
    Private ReadOnly GestioneCategorieSpeseUtilizzate As New Configurazioni.CategorieSpeseUtilizzate
    Private ReadOnly GestioneCategorieEntrateUtilizzate As New Configurazioni.CategorieEntrateUtilizzate

    ''' <summary>
    ''' Unsaved-changes flag. Keystrokes that alter a control's text and confirmed attachments set
    ''' it; a successful save clears it. FormClosing reads it to decide whether to ask before
    ''' closing.
    ''' </summary>
    Private bModifica As Boolean

    ''' <summary>
    ''' Builds the whole form while it is hidden. Handlers are attached first, so the combo bindings
    ''' made further down already run them. The exception is the archive handler, which is guarded
    ''' by Visible.
    ''' </summary>
    Private Sub InserimentoRapido_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        AddHandler cmbArchivioCorrente.SelectedValueChanged, AddressOf cmbArchivioCorrente_SelectedValueChanged
        AddHandler cmbTipo.SelectedValueChanged, AddressOf cmbTipo_SelectedValueChanged
        AddHandler cmbMovimentoTipo.SelectedValueChanged, AddressOf cmbMovimentoTipo_SelectedValueChanged
        AddHandler cmbDescrizione.SelectedValueChanged, AddressOf cmbDescrizione_SelectedValueChanged
        ' The category-to-descriptions lookup is wired only when that option is on. Otherwise
        ' choosing a category never changes the description list.
        If ConfigurazioniSoftware.CurrentOptions.HasDescrizioniForCategoria Then
            AddHandler cmbCategoria.SelectedValueChanged, AddressOf cmbCategoria_SelectedValueChanged
        End If
        AddHandler btnAnnulla.Click, AddressOf btnAnnulla_Click

        ' Keeps the form hidden during construction. cmbArchivioCorrente_SelectedValueChanged
        ' tests Visible, so binding and preselecting the archive list below does not switch
        ' archives or reload data.
        Visible = False

        With ConfigurazioniSoftware
            .DefinizioneObjStd(Me, "")

            ' Title is the localized form name followed by the version label and number in
            ' parentheses.
            Text = .DescrizioniInLingua(782) & " (" & .DescrizioniInLingua(.Constants.StandardDescriptions.Versione) & " " & .Constants.Application.Versione & ")"
        End With

        GestioneArchivi.ConfigurazioniSoftware = ConfigurazioniSoftware

        GestioneSpeseUtilizzate.ConfigurazioniSoftware = ConfigurazioniSoftware
        GestioneEntrateUtilizzate.ConfigurazioniSoftware = ConfigurazioniSoftware

        GestioneCategorieSpeseUtilizzate.ConfigurazioniSoftware = ConfigurazioniSoftware
        GestioneCategorieEntrateUtilizzate.ConfigurazioniSoftware = ConfigurazioniSoftware

        FormBorderStyle = Windows.Forms.FormBorderStyle.Sizable

        ' Starts at 60% of the screen width; for example, 1920 px gives 1152. Resize events raised
        ' here do nothing yet, because OriginalWidth is still 0.
        Width = My.Computer.Screen.Bounds.Width * 0.6


        With ConfigurazioniSoftware
            ' Each toolbar button gets a localized tooltip, with the shortcut key name where one
            ' exists, plus an image. It is then added to the toolbar's tab.
            tlbBtnHelp.TooltipText = .DescrizioniInLingua(.Constants.StandardDescriptions.Help) & " (" & .Constants.Key.Help.ToString & ")"
            tlbBtnHelp.Image = .ToolbarImageList("HELP")
            tlbStandard.MenuBarTab.Buttons.Add(tlbBtnHelp)
        End With
        AddHandler tlbBtnHelp.Click, AddressOf tlbBtnHelp_Click

        With ConfigurazioniSoftware
            tlbBtnSalva.TooltipText = .DescrizioniInLingua(.Constants.StandardDescriptions.Salva) & " (" & .Constants.Key.Salva.ToString & ")"
            tlbBtnSalva.Image = .ToolbarImageList("SALVA")
            tlbStandard.MenuBarTab.Buttons.Add(tlbBtnSalva)
        End With
        AddHandler tlbBtnSalva.Click, AddressOf tlbBtnSalva_Click

        With ConfigurazioniSoftware
            tlbBtnAllegati.TooltipText = .DescrizioniInLingua(838)
            tlbBtnAllegati.Image = .imlStandard.Images("ATTACH")
            tlbStandard.MenuBarTab.Buttons.Add(tlbBtnAllegati)
        End With
        AddHandler tlbBtnAllegati.Click, AddressOf tlbBtnAllegati_Click

        With ConfigurazioniSoftware
            tlbBtnHome.TooltipText = .DescrizioniInLingua(.Constants.StandardDescriptions.Annulla)
            tlbBtnHome.Image = .ToolbarImageList("HOME")
            tlbStandard.MenuBarTab.Buttons.Add(tlbBtnHome)
        End With
        ' The Home button reuses the cancel handler, so it closes the form and goes through the
        ' unsaved-changes prompt in FormClosing.
        AddHandler tlbBtnHome.Click, AddressOf btnAnnulla_Click

        Controls.Add(tlbStandard)

        'Inizio a posizionare i controlli
        '################################

        panelMovimentoTipo.PosizioneRiga = 1

        ' Layout is given as row/column positions here. ConfigurazioneStandardOggetti in
        ' ConfiguraOggetti turns them into coordinates.
        Controls.Add(panelMovimentoTipo)

        With lblMovimentoTipo
            .IndiceDescrizione = 796

            .PosizioneRiga = 1
            .PosizioneColonna = 1
            Me.panelMovimentoTipo.Controls.Add(lblMovimentoTipo)

            With cmbMovimentoTipo
                .PosizioneRiga = lblMovimentoTipo.PosizioneRiga
                .PosizioneColonna = 2
                .DropDownStyle = ComboBoxStyle.DropDownList
                .Definisci_MaxLength(20)
                Me.panelMovimentoTipo.Controls.Add(cmbMovimentoTipo)

                ' Two fixed entries: ID 0 records only the main movement, and ID 1 also records
                ' the opposite movement in a second archive. cmbMovimentoTipo_SelectedValueChanged
                ' and the save code test for ID 1.
                Dim ListaMovimenti As New List(Of GenericListClass)
                Dim Voce As GenericListClass

                Voce = New GenericListClass
                Voce.ID = 0
                Voce.Descrizione = ConfigurazioniSoftware.DescrizioniInLingua(797)
                ListaMovimenti.Add(Voce)

                Voce = New GenericListClass
                Voce.ID = 1
                Voce.Descrizione = ConfigurazioniSoftware.DescrizioniInLingua(798)
                ListaMovimenti.Add(Voce)

                .DisplayMember = "Descrizione"
                .ValueMember = "ID"
                .DataSource = ListaMovimenti
                ' Selecting ID 0 through the bound list raises the already wired handler, which
                ' hides the second-archive row.
                .SelectedValue = 0
            End With
        End With

        ' panelArchivio shares the first row with panelMovimentoTipo. Its horizontal position is
        ' set later, from the movement-type combo's right edge.
        panelArchivio.PosizioneRiga = panelMovimentoTipo.PosizioneRiga
        Controls.Add(panelArchivio)

        With lblArchivioCorrente
            .IndiceDescrizione = 753

            .PosizioneRiga = 1
            .PosizioneColonna = 1
            Me.panelArchivio.Controls.Add(lblArchivioCorrente)

            With cmbArchivioCorrente
                .PosizioneRiga = lblArchivioCorrente.PosizioneRiga
                .PosizioneColonna = lblArchivioCorrente.PosizioneColonna + 1
                .DropDownStyle = ComboBoxStyle.DropDownList
                Me.panelArchivio.Controls.Add(cmbArchivioCorrente)

                .ValueMember = "ID"
                .DisplayMember = "Descrizione"
                ' The archive list is bound, and the current archive is preselected by ID, while
                ' the form is still hidden.
                .DataSource = GestioneArchivi.Load(True, False)
                .SelectedValue = ConfigurazioniSoftware.CurrentArchiveID
            End With
        End With

        ' panelGestione sits one row below the first two panels and holds every field of the
        ' movement.
        panelGestione.PosizioneRiga = panelMovimentoTipo.PosizioneRiga + 1
        Controls.Add(panelGestione)

        With lblTipo
            .IndiceDescrizione = 783

            .PosizioneRiga = 1
            .PosizioneColonna = 1
            Me.panelGestione.Controls.Add(lblTipo)

            With cmbTipo
                .PosizioneRiga = lblTipo.PosizioneRiga
                .PosizioneColonna = 2
                .DropDownStyle = ComboBoxStyle.DropDownList
                .Definisci_MaxLength(10)
                Me.panelGestione.Controls.Add(cmbTipo)

                ' The IDs come from TipoMovimentoClass, so the save code can compare SelectedValue
                ' directly with TipoMovimentoClass.Spesa. Item 0 is the expense entry and item 1
                ' the income entry, and the code elsewhere reads them by those indexes.
                Dim ListaMovimenti As New List(Of GenericListClass)
                Dim Voce As GenericListClass

                Voce = New GenericListClass
                Voce.ID = TipoMovimentoClass.Spesa
                Voce.Descrizione = ConfigurazioniSoftware.DescrizioniInLingua(784)
                ListaMovimenti.Add(Voce)

                Voce = New GenericListClass
                Voce.ID = TipoMovimentoClass.Entrata
                Voce.Descrizione = ConfigurazioniSoftware.DescrizioniInLingua(785)
                ListaMovimenti.Add(Voce)

                .DisplayMember = "Descrizione"
                .ValueMember = "ID"
                .DataSource = ListaMovimenti
                ' SelectedValue = 0 selects whichever entry has ID 0, if one exists. Binding here
                ' already raises cmbTipo_SelectedValueChanged; GetDataFromArchivio runs it again
                ' once the usage tables are loaded.
                .SelectedValue = 0
            End With
        End With

        With lblData
            .IndiceDescrizione = 786
            ' The date sits on the same row as the type. Its horizontal position is set in
            ' ConfiguraOggetti, to the right of cmbTipo.
            .PosizioneRiga = lblTipo.PosizioneRiga
            Me.panelGestione.Controls.Add(lblData)

            With txtData
                .PosizioneRiga = lblData.PosizioneRiga
                Me.panelGestione.Controls.Add(txtData)
            End With
        End With

        ' Row order depends on HasCategorieDefault. The date is on row 1, so with the option on,
        ' category, description and amount take rows 2, 3 and 4. With it off, description,
        ' category and amount take rows 2, 3 and 4.
        Dim RigaDescrizione, RigaCategoria, RigaImporto As Integer
        If ConfigurazioniSoftware.CurrentOptions.HasCategorieDefault Then
            RigaCategoria = lblData.PosizioneRiga + 1
            RigaDescrizione = RigaCategoria + 1
            RigaImporto = RigaDescrizione + 1
        Else
            RigaDescrizione = lblData.PosizioneRiga + 1
            RigaCategoria = RigaDescrizione + 1
            RigaImporto = RigaCategoria + 1
        End If

        With lblDescrizione
            .IndiceDescrizione = 787
            .PosizioneRiga = RigaDescrizione
            .PosizioneColonna = lblTipo.PosizioneColonna
            Me.panelGestione.Controls.Add(lblDescrizione)

            With cmbDescrizione
                .PosizioneRiga = lblDescrizione.PosizioneRiga
                .PosizioneColonna = lblDescrizione.PosizioneColonna + 1
                .Definisci_MaxLength(200)
                Me.panelGestione.Controls.Add(cmbDescrizione)
            End With
        End With

        With lblCategoria
            .IndiceDescrizione = 833
            .PosizioneRiga = RigaCategoria
            .PosizioneColonna = lblTipo.PosizioneColonna
            Me.panelGestione.Controls.Add(lblCategoria)

            With cmbCategoria
                .PosizioneRiga = lblCategoria.PosizioneRiga
                .PosizioneColonna = lblCategoria.PosizioneColonna + 1
                .Definisci_MaxLength(200)
                Me.panelGestione.Controls.Add(cmbCategoria)
            End With
        End With

        With lblImporto
            ' Unlike the other labels, this caption is built directly, so it can append the
            ' configured currency in parentheses.
            .Text = ConfigurazioniSoftware.DescrizioniInLingua(788) & " (" & ConfigurazioniSoftware.CurrentOptions.Valuta & ")"
            .PosizioneRiga = RigaImporto
            .PosizioneColonna = lblDescrizione.PosizioneColonna
            Me.panelGestione.Controls.Add(lblImporto)

            With txtImporto
                .PosizioneRiga = lblImporto.PosizioneRiga
                .PosizioneColonna = cmbDescrizione.PosizioneColonna
                .Definisci_Limiti(999999999, 0, ConfigurazioniSoftware.CurrentOptions.Decimali)
                Me.panelGestione.Controls.Add(txtImporto)
            End With
        End With

        ' The "paid/collected" checkbox shares the amount row. Its caption and default are swapped
        ' by cmbTipo_SelectedValueChanged to match the chosen type.
        With lblPagateIncassate
            .PosizioneRiga = txtImporto.PosizioneRiga
            .IndiceDescrizione = 885
            Me.panelGestione.Controls.Add(lblPagateIncassate)

            With chkPagateIncassate
                .PosizioneRiga = lblPagateIncassate.PosizioneRiga
                .Checked = ConfigurazioniSoftware.CurrentOptions.SpesePagateAsDefault
                Me.panelGestione.Controls.Add(chkPagateIncassate)
            End With
        End With

        With lblTipo2
            .IndiceDescrizione = 799

            ' The second-archive row sits directly below the amount. cmbMovimentoTipo shows or
            ' hides it.
            .PosizioneRiga = lblImporto.PosizioneRiga + 1
            .PosizioneColonna = lblDescrizione.PosizioneColonna
            Me.panelGestione.Controls.Add(lblTipo2)

            With txtTipo2
                .PosizioneRiga = lblTipo2.PosizioneRiga
                .AutoSize = False
                .BackgroundStyle.Border = DevComponents.DotNetBar.eStyleBorderType.Solid
                ' The mirror type box starts with the text of cmbTipo's second entry, the income
                ' one. cmbTipo_SelectedValueChanged always keeps it showing the type opposite the
                ' one selected.
                .Text = CType(cmbTipo.Items(1), GenericListClass).Descrizione
                Me.panelGestione.Controls.Add(txtTipo2)
            End With
        End With

        With lblArchivio2
            .IndiceDescrizione = 800

            .PosizioneRiga = lblTipo2.PosizioneRiga
            Me.panelGestione.Controls.Add(lblArchivio2)

            With cmbArchivio2
                .PosizioneRiga = lblArchivio2.PosizioneRiga
                .DropDownStyle = ComboBoxStyle.DropDownList
                .Width = My.Computer.Screen.Bounds.Width * 0.15
                .DropDownWidth = My.Computer.Screen.Bounds.Width * 0.3
                Me.panelGestione.Controls.Add(cmbArchivio2)
            End With
        End With
        ' Must run after cmbArchivio2 and the type controls exist. It binds the second-archive
        ' list, loads the usage tables and refreshes the description and category lists.
        GetDataFromArchivio()

        With lblPagateIncassate2
            .PosizioneRiga = cmbArchivio2.PosizioneRiga
            .IndiceDescrizione = 886
            Me.panelGestione.Controls.Add(lblPagateIncassate2)

            With chkPagateIncassate2
                .PosizioneRiga = lblPagateIncassate2.PosizioneRiga
                .Checked = ConfigurazioniSoftware.CurrentOptions.EntrateIncassateAsDefault
                Me.panelGestione.Controls.Add(chkPagateIncassate2)
            End With
        End With

        With btnAnnulla
            .IndiceDescrizione = ConfigurazioniSoftware.Constants.StandardDescriptions.Annulla
            .PosizioneRiga = panelGestione.PosizioneRiga + 1
            Me.Controls.Add(btnAnnulla)
        End With

        ' Runs only after every control has been added, because it measures their final positions
        ' and sizes.
        ConfiguraOggetti()

        Visible = True

        ' Leaves description and category blank when the form first appears. Clearing the
        ' description also raises its handler, which finds no category for an empty text and
        ' changes nothing.
        cmbDescrizione.SelectedIndex = -1
        cmbCategoria.SelectedIndex = -1
    End Sub
    ''' <summary>
    ''' Enter is turned into Tab so that it moves to the next field. Any other key marks the form
    ''' modified once the active control's trimmed, case-insensitive text differs from the old value
    ''' recorded for it.
    ''' </summary>
    Private Sub InserimentoRapido_KeyPress(sender As System.Object, e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress
        If e.KeyChar = Chr(Keys.Enter) Then
            SendKeys.Send(vbTab)
        Else
            If Not bModifica Then
                If MyObjDefinition.objActiveControl.Oggetto.Text.Trim.ToUpper <> MyObjDefinition.objActiveControl.OldValue.Trim.ToUpper Then
                    bModifica = True
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Shortcut keys mirror the toolbar. The help key opens the topic matching the user's language,
    ''' and the save key runs the same path as the Save button.
    ''' </summary>
    Private Sub InserimentoRapido_KeyDown(sender As System.Object, e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = ConfigurazioniSoftware.Constants.Key.Help Then
            If ConfigurazioniSoftware.CurrentOptions.LinguaUtente = "ITALIANO" Then
                ConfigurazioniSoftware.Help_Avvia("Inserimento Rapido")
            Else
                ConfigurazioniSoftware.Help_Avvia("Quick Entry")
            End If
        ElseIf e.KeyCode = ConfigurazioniSoftware.Constants.Key.Salva Then
            FunzioniToolbar("SALVA")
        End If
    End Sub
    ''' <summary>
    ''' With unsaved changes, the user is asked to confirm, with No as the default button. Answering
    ''' No cancels the close; otherwise, or when nothing changed, the form is disposed.
    ''' </summary>
    Private Sub InserimentoRapido_FormClosing(sender As System.Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        If bModifica Then
            If MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(169) & Environment.NewLine & ConfigurazioniSoftware.DescrizioniInLingua(122), ConfigurazioniSoftware.DescrizioniInLingua(123), MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = Windows.Forms.DialogResult.No Then
                e.Cancel = True
            Else
                Dispose()
            End If
        Else
            Dispose()
        End If
    End Sub
    Private Sub btnAnnulla_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Close()
    End Sub
    ''' <summary>
    ''' Applies the standard placement, then places the controls sharing a row side by side. Each
    ''' gap is scaled by the screen width factor, e.g. 20 units times Width_FattoreMoltiplicativo.
    ''' </summary>
    Private Sub ConfiguraOggetti()
        ConfigurazioniSoftware.ConfigurazioneStandardOggetti(Me, Nothing)

        panelArchivio.Left = cmbMovimentoTipo.Left + cmbMovimentoTipo.Width + 10 * ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo

        lblData.Left = cmbTipo.Left + cmbTipo.Width + 20 * ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo
        txtData.Left = lblData.Left + lblData.Width + 20 * ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo

        lblPagateIncassate.Left = txtImporto.Left + txtImporto.Width + 20 * ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo
        chkPagateIncassate.Left = lblPagateIncassate.Left + lblPagateIncassate.Width + 15 * ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo

        txtTipo2.Left = cmbTipo.Left
        txtTipo2.Width = My.Computer.Screen.Bounds.Width * 0.07
        lblArchivio2.Left = txtTipo2.Left + txtTipo2.Width + 10 * ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo
        cmbArchivio2.Left = lblArchivio2.Left + lblArchivio2.Width + 10 * ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo

        lblPagateIncassate2.Left = cmbArchivio2.Left + cmbArchivio2.Width + 20 * ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo
        chkPagateIncassate2.Left = lblPagateIncassate2.Left + lblPagateIncassate2.Width + 15 * ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo

        ' When the second-archive list is empty, there is nowhere to record a mirror movement, so
        ' the choice between single and mirrored entry is hidden.
        If cmbArchivio2.Items.Count = 0 Then
            lblMovimentoTipo.Visible = False
            cmbMovimentoTipo.Visible = False
        End If

        ' The form height ends 45 scaled units below the cancel button, which is the last row.
        Height = btnAnnulla.Top + btnAnnulla.Height + 45 * ConfigurazioniSoftware.Constants.Screen.Height_FattoreMoltiplicativo

        ' Keeps the toolbar clock aligned to the right edge and as tall as the toolbar.
        tlbStandard.lblOrologio.Left = Width - tlbStandard.lblOrologio.Width
        tlbStandard.lblOrologio.Height = tlbStandard.Height

        ' Recording the size turns Form_Resize on, since it does nothing while OriginalWidth is 0.
        ' That is why the explicit call comes after these assignments.
        OriginalWidth = Width
        OriginalHeight = Height
        Form_Resize(Nothing, Nothing)

        CenterToScreen()
    End Sub
    ''' <summary>
    ''' Ignored while the form is hidden, so the initial binding in Load does not count as a switch.
    ''' After that, it makes the chosen archive current, ensures its directories exist and reloads
    ''' everything tied to it.
    ''' </summary>
    Private Sub cmbArchivioCorrente_SelectedValueChanged(sender As Object, e As EventArgs)
        If Visible AndAlso cmbArchivioCorrente.SelectedValue IsNot Nothing Then
            ConfigurazioniSoftware.CurrentArchiveID = DirectCast(cmbArchivioCorrente.SelectedValue, Integer)

            FunzioniFiles.Directory.Create(ConfigurazioniSoftware.PercorsoFilesDB)
            FunzioniFiles.Directory.Create(ConfigurazioniSoftware.PercorsoFilesAllegati)

            GetDataFromArchivio()
        End If
    End Sub
    ''' <summary>
    ''' Reloads everything that depends on the current archive. The handler is called last so that
    ''' the description and category lists are rebuilt from the freshly loaded tables.
    ''' </summary>
    Private Sub GetDataFromArchivio()
        With cmbArchivio2
            .ValueMember = "ID"
            .DisplayMember = "Descrizione"
            .DataSource = GestioneArchivi.Load(False, False)
        End With

        GestioneEntrateUtilizzate.LoadTable()
        GestioneSpeseUtilizzate.LoadTable()

        GestioneCategorieEntrateUtilizzate.LoadTable()
        GestioneCategorieSpeseUtilizzate.LoadTable()

        cmbTipo_SelectedValueChanged(Nothing, Nothing)
    End Sub
    ''' <summary>
    ''' Rebinds both combos for the selected type and swaps the mirror-row texts and checkbox
    ''' defaults. Each combo is hidden while it is rebound.
    ''' </summary>
    Private Sub cmbTipo_SelectedValueChanged(sender As Object, e As EventArgs)
        If cmbTipo.SelectedValue IsNot Nothing Then
            lblPagateIncassate.Visible = False

            With cmbDescrizione
                .Visible = False
                ' The DataSource is cleared before Items.Clear, because a WinForms combo does not
                ' allow its item collection to be changed while it is bound.
                .DataSource = Nothing
                .Items.Clear()

                ' For an expense, the "paid" texts and defaults go on the main row and the
                ' "collected" ones on the mirror row. For an income, they are swapped. The mirror
                ' type box always names the opposite type.
                If DirectCast(cmbTipo.SelectedValue, Integer) = TipoMovimentoClass.Spesa Then
                    .ValueMember = "Descrizione"
                    .DisplayMember = "Descrizione"
                    .DataSource = GestioneSpeseUtilizzate.Load(False)
                    txtTipo2.Text = CType(cmbTipo.Items(1), GenericListClass).Descrizione
                    lblPagateIncassate.Text = ConfigurazioniSoftware.DescrizioniInLingua(885)
                    lblPagateIncassate2.Text = ConfigurazioniSoftware.DescrizioniInLingua(886)
                    chkPagateIncassate.Checked = ConfigurazioniSoftware.CurrentOptions.SpesePagateAsDefault
                    chkPagateIncassate2.Checked = ConfigurazioniSoftware.CurrentOptions.EntrateIncassateAsDefault
                Else
                    .ValueMember = "Descrizione"
                    .DisplayMember = "Descrizione"
                    .DataSource = GestioneEntrateUtilizzate.Load(False)
                    txtTipo2.Text = CType(cmbTipo.Items(0), GenericListClass).Descrizione
                    lblPagateIncassate.Text = ConfigurazioniSoftware.DescrizioniInLingua(886)
                    lblPagateIncassate2.Text = ConfigurazioniSoftware.DescrizioniInLingua(885)
                    chkPagateIncassate.Checked = ConfigurazioniSoftware.CurrentOptions.EntrateIncassateAsDefault
                    chkPagateIncassate2.Checked = ConfigurazioniSoftware.CurrentOptions.SpesePagateAsDefault
                End If

                .AutoCompleteMode = AutoCompleteMode.SuggestAppend
                .AutoCompleteSource = AutoCompleteSource.ListItems
                ' Autocomplete suggests from the bound items, and no item is preselected, so the
                ' user starts with an empty field.
                .SelectedIndex = -1

                .Visible = True
            End With

            With cmbCategoria
                .Visible = False
                .DataSource = Nothing

                If DirectCast(cmbTipo.SelectedValue, Integer) = TipoMovimentoClass.Spesa Then
                    .ValueMember = "Descrizione"
                    .DisplayMember = "Descrizione"
                    .DataSource = GestioneCategorieSpeseUtilizzate.Load(False, False)
                Else
                    .ValueMember = "Descrizione"
                    .DisplayMember = "Descrizione"
                    .DataSource = GestioneCategorieEntrateUtilizzate.Load(False, False)
                End If

                .AutoCompleteMode = AutoCompleteMode.SuggestAppend
                .AutoCompleteSource = AutoCompleteSource.ListItems
                .SelectedIndex = -1

                .Visible = True
            End With

            lblPagateIncassate.Visible = True
        End If
    End Sub
    ''' <summary>
    ''' ID 1 shows the mirror row, and any other value hides it. The visibility of that row is the
    ''' only effect of this choice on screen.
    ''' </summary>
    Private Sub cmbMovimentoTipo_SelectedValueChanged(sender As Object, e As EventArgs)
        If cmbMovimentoTipo.SelectedValue IsNot Nothing Then
            If DirectCast(cmbMovimentoTipo.SelectedValue, Integer) = 1 Then
                lblTipo2.Visible = True
                txtTipo2.Visible = True
                lblArchivio2.Visible = True
                cmbArchivio2.Visible = True
                lblPagateIncassate2.Visible = True
                chkPagateIncassate2.Visible = True
            Else
                lblTipo2.Visible = False
                txtTipo2.Visible = False
                lblArchivio2.Visible = False
                cmbArchivio2.Visible = False
                lblPagateIncassate2.Visible = False
                chkPagateIncassate2.Visible = False
            End If
        End If
    End Sub
    ''' <summary>
    ''' Fills in the category last used with the typed or chosen description. An empty result leaves
    ''' any category already entered unchanged.
    ''' </summary>
    Private Sub cmbDescrizione_SelectedValueChanged(sender As Object, e As EventArgs)
        If cmbTipo.SelectedValue IsNot Nothing Then
            If DirectCast(cmbTipo.SelectedValue, Integer) = TipoMovimentoClass.Spesa Then
                Dim Categoria As String = GestioneSpeseUtilizzate.GetLastCategoria(cmbDescrizione.Text.TrimEnd)
                If Categoria.Length > 0 Then
                    cmbCategoria.Text = Categoria
                End If
            Else
                Dim Categoria As String = GestioneEntrateUtilizzate.GetLastCategoria(cmbDescrizione.Text.TrimEnd)
                If Categoria.Length > 0 Then
                    cmbCategoria.Text = Categoria
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Only when no description has been entered yet and a real category is selected, the
    ''' description list is replaced by the descriptions used with that category. Those items are
    ''' added directly, without a data source, until the next type change rebinds the list.
    ''' </summary>
    Private Sub cmbCategoria_SelectedValueChanged(sender As Object, e As EventArgs)
        If cmbTipo.SelectedValue IsNot Nothing Then
            If cmbDescrizione.Text.Length <= 0 AndAlso cmbCategoria.SelectedIndex <> -1 Then
                cmbDescrizione.DataSource = Nothing
                cmbDescrizione.Items.Clear()

                If DirectCast(cmbTipo.SelectedValue, Integer) = TipoMovimentoClass.Spesa Then
                    For Each Descrizione As String In GestioneSpeseUtilizzate.GetDescrizioniForCategoria(cmbCategoria.Text.TrimEnd)
                        cmbDescrizione.Items.Add(Descrizione)
                    Next
                Else
                    For Each Descrizione As String In GestioneEntrateUtilizzate.GetDescrizioniForCategoria(cmbCategoria.Text.TrimEnd)
                        cmbDescrizione.Items.Add(Descrizione)
                    Next
                End If
            End If
        End If
    End Sub
#Region "Toolbar"
    Private Sub tlbBtnHelp_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        If ConfigurazioniSoftware.CurrentOptions.LinguaUtente = "ITALIANO" Then
            ConfigurazioniSoftware.Help_Avvia("Inserimento Rapido")
        Else
            ConfigurazioniSoftware.Help_Avvia("Quick Entry")
        End If

    End Sub
    Private Sub tlbBtnSalva_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        FunzioniToolbar("SALVA")
    End Sub
    Private Sub tlbBtnAllegati_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        FunzioniToolbar("ALLEGATI")
    End Sub
    ''' <summary>
    ''' Single entry point for toolbar functions, shared by the buttons and the save shortcut key.
    ''' </summary>
    Private Sub FunzioniToolbar(ByVal CodiceFunzione As String)
        Select Case CodiceFunzione
            Case "SALVA"
                ' The description is the only field checked before saving. An empty one shows a
                ' warning and nothing is written.
                If cmbDescrizione.Text.Trim.Length = 0 Then
                    MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(127), ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Else
                    Cursor = Cursors.WaitCursor

                    ' The selected type decides which movement is primary. The primary one gets
                    ' the category and the main checkbox, and it updates the usage tables.
                    If DirectCast(cmbTipo.SelectedValue, Integer) = TipoMovimentoClass.Spesa Then
                        Dim Spesa As New SpesaClass

                        With Spesa
                            .Data = txtData.Value
                            .Descrizione = cmbDescrizione.Text.TrimEnd
                            .Categoria = cmbCategoria.Text.TrimEnd
                            .Consuntivo = Double.Parse(txtImporto.Text)
                            .Pagato = chkPagateIncassate.Checked

                            .Allegati = AllegatiList
                        End With

                        Dim Spese As New Spese
                        Spese.ConfigurazioniSoftware = ConfigurazioniSoftware
                        Spese.SaveOne(Spesa)

                        Dim SpeseRic As New List(Of SpesaClass)
                        SpeseRic.Add(Spesa)

                        ' The usage table is reloaded before the new movement is added and the
                        ' table is saved again, so the file is rewritten from its current
                        ' contents.
                        GestioneSpeseUtilizzate.LoadTable()
                        GestioneSpeseUtilizzate.AddRicorrenza(SpeseRic)
                        GestioneSpeseUtilizzate.SaveTable()
                        GestioneCategorieSpeseUtilizzate.AddRicorrenza(SpeseRic)
                        GestioneCategorieSpeseUtilizzate.SaveTable()

                        ' For a mirrored entry, CurrentArchiveID is switched to the second archive
                        ' so that SaveOne writes there, and it is restored right after. The mirror
                        ' movement has no category and does not update the usage tables.
                        If DirectCast(cmbMovimentoTipo.SelectedValue, Integer) = 1 Then
                            Dim old_archive_id As Integer = ConfigurazioniSoftware.CurrentArchiveID

                            ConfigurazioniSoftware.CurrentArchiveID = DirectCast(cmbArchivio2.SelectedValue, Integer)

                            Dim Entrata As New EntrataClass

                            With Entrata
                                .Data = txtData.Value
                                .Descrizione = cmbDescrizione.Text.Trim
                                .Consuntivo = Double.Parse(txtImporto.Text)
                                .IsIncassata = chkPagateIncassate2.Checked

                                .Allegati = AllegatiList
                            End With

                            Dim Entrate As New Entrate
                            Entrate.ConfigurazioniSoftware = ConfigurazioniSoftware
                            Entrate.SaveOne(Entrata)

                            ConfigurazioniSoftware.CurrentArchiveID = old_archive_id
                        End If

                    Else
                        ' Income branch: the same steps as the expense branch, with the roles of
                        ' the two movement classes reversed.
                        Dim Entrata As New EntrataClass

                        With Entrata
                            .Data = txtData.Value
                            .Descrizione = cmbDescrizione.Text.Trim
                            .Categoria = cmbCategoria.Text.TrimEnd
                            .Consuntivo = Double.Parse(txtImporto.Text)
                            .IsIncassata = chkPagateIncassate.Checked

                            .Allegati = AllegatiList
                        End With

                        Dim Entrate As New Entrate
                        Entrate.ConfigurazioniSoftware = ConfigurazioniSoftware
                        Entrate.SaveOne(Entrata)

                        Dim EntrateRic As New List(Of EntrataClass)
                        EntrateRic.Add(Entrata)

                        GestioneEntrateUtilizzate.LoadTable()
                        GestioneEntrateUtilizzate.AddRicorrenza(EntrateRic)
                        GestioneEntrateUtilizzate.SaveTable()
                        GestioneCategorieEntrateUtilizzate.AddRicorrenza(EntrateRic)
                        GestioneCategorieEntrateUtilizzate.SaveTable()

                        If DirectCast(cmbMovimentoTipo.SelectedValue, Integer) = 1 Then
                            Dim old_archive_id As Integer = ConfigurazioniSoftware.CurrentArchiveID

                            ConfigurazioniSoftware.CurrentArchiveID = DirectCast(cmbArchivio2.SelectedValue, Integer)

                            Dim Spesa As New SpesaClass

                            With Spesa
                                .Data = txtData.Value
                                .Descrizione = cmbDescrizione.Text.Trim
                                .Consuntivo = Double.Parse(txtImporto.Text)
                                .Pagato = chkPagateIncassate2.Checked

                                .Allegati = AllegatiList
                            End With

                            Dim Spese As New Spese
                            Spese.ConfigurazioniSoftware = ConfigurazioniSoftware
                            Spese.SaveOne(Spesa)

                            ConfigurazioniSoftware.CurrentArchiveID = old_archive_id
                        End If
                    End If


                    ' The archive index is saved before the form is reset and restored afterwards.
                    ' Restoring it raises cmbArchivioCorrente_SelectedValueChanged, which reloads
                    ' the archive data.
                    Dim IndiceArchivio As Integer = cmbArchivioCorrente.SelectedIndex

                    ConfigurazioniSoftware.AzzeraForm(Me)
                    ' Setting -1 and then 0 makes the change handlers fire even when index 0 was
                    ' already selected. This hides the mirror row again and rebuilds the
                    ' description lists, now including the description just saved.
                    cmbMovimentoTipo.SelectedIndex = -1
                    cmbMovimentoTipo.SelectedIndex = 0
                    cmbTipo.SelectedIndex = -1
                    cmbTipo.SelectedIndex = 0
                    AllegatiList.Clear()
                    cmbArchivioCorrente.SelectedIndex = IndiceArchivio

                    bModifica = False

                    Cursor = Cursors.Default
                End If

            ' The dialog receives the current attachment list. Its list replaces the form's only
            ' when the dialog reports a confirmed selection, and that also marks the form
            ' modified.
            Case "ALLEGATI"
                Dim MovimentiAllegati As New Allegati

                With MovimentiAllegati
                    .ConfigurazioniSoftware = ConfigurazioniSoftware

                    .txtMovimento.Text = cmbDescrizione.Text
                    .AllegatiList = AllegatiList

                    .ShowDialog()
                    If .bSeleziona Then
                        AllegatiList = .AllegatiList
                        bModifica = True
                    End If

                    .Dispose()
                End With
        End Select

    End Sub

    ''' <summary>
    ''' The size fixed by ConfiguraOggetti. It stays 0 until then, which keeps Form_Resize inactive
    ''' during construction.
    ''' </summary>
    Private OriginalWidth, OriginalHeight As Integer
    ''' <summary>
    ''' Only the width can really change, because the height is forced back each time. Controls are
    ''' rescaled by the percentage of shrink: from 1000 px to 800 px, perc_resize is (200 / 1000) ×
    ''' 100 = 20, and widening to 1200 px gives -20.
    ''' </summary>
    Private Sub Form_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        If OriginalWidth <> 0 Then
            Height = OriginalHeight

            Dim perc_resize As Integer = ((OriginalWidth - Width) / OriginalWidth) * 100

            ConfigurazioniSoftware.ConfigurazioneStandardSingleObj(Me, tlbStandard, Nothing, perc_resize)
            ConfigurazioniSoftware.ConfigurazioneStandardOggettiChild(Me, panelMovimentoTipo, Nothing, perc_resize)
            With cmbMovimentoTipo
                ' Combo widths follow the form width. At 1000 px, the movement-type combo is 200
                ' px wide and its drop-down 250 px, and the panel stretches to the combo's right
                ' edge plus the label's left margin.
                .DropDownWidth = Width * 0.25
                .Width = Width * 0.2
                panelMovimentoTipo.Width = .Left + .Width + lblMovimentoTipo.Left
            End With
            panelArchivio.Left = panelMovimentoTipo.Left + panelMovimentoTipo.Width + CInt(Width * 0.01)
            ConfigurazioniSoftware.ConfigurazioneStandardOggettiChild(Me, panelArchivio, Nothing, perc_resize)
            With cmbArchivioCorrente
                .Left = lblArchivioCorrente.Left + lblArchivioCorrente.Width + CInt(Width * 0.01)
                .DropDownWidth = Width * 0.4
                .Width = Width * 0.35
                panelArchivio.Width = .Left + .Width + lblArchivioCorrente.Left
            End With
            ' The second-archive combo copies the current-archive combo's sizes, and the
            ' paid/collected pair after it moves to follow its new right edge.
            With cmbArchivio2
                .Left = lblArchivio2.Left + lblArchivio2.Width + CInt(Width * 0.01)
                .DropDownWidth = cmbArchivioCorrente.DropDownWidth
                .Width = cmbArchivioCorrente.Width
            End With
            lblPagateIncassate2.Left = cmbArchivio2.Left + cmbArchivio2.Width + CInt(Width * 0.01)
            chkPagateIncassate2.Left = lblPagateIncassate2.Left + lblPagateIncassate2.Width + CInt(Width * 0.01)
            ConfigurazioniSoftware.ConfigurazioneStandardOggettiChild(Me, panelGestione, Nothing, perc_resize)
            ' panelGestione fills the form up to 8% of the width from the right edge. The category
            ' combo stops 4% of the width short of the panel's edge, and the description combo
            ' matches it.
            panelGestione.Width = Width - panelGestione.Left - CInt(Width * 0.08)
            cmbCategoria.Width = panelGestione.Width - cmbCategoria.Left - CInt(Width * 0.04)
            cmbDescrizione.Width = cmbCategoria.Width

            tlbStandard.lblOrologio.Left = Width - tlbStandard.lblOrologio.Width

            ' The cancel button stays aligned with the right edge of panelGestione.
            btnAnnulla.Left = panelGestione.Left + panelGestione.Width - btnAnnulla.Width
        End If
    End Sub
#End Region

End Class
