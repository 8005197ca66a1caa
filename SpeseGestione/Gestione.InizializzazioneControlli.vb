' Code-behind for a form with two editable grids, one for expenses and one for income, plus the
' controls that pick the archive and the month. ConfiguraOggetti lays out the panels and scales
' them with the screen factors. DefinizioneGrid builds the columns of both grids, attaches each
' grid to its panel and fills it. The bModifica flag marks unsaved edits. Closing the form,
' switching archive or stepping back a month all check it and ask for confirmation before changes
' are dropped. After confirmation, each path clears the flag and hands reloading to the month/view
' handlers.
Imports Configurazioni
Imports C1.Win.C1TrueDBGrid
Imports FunzioniComuni

Partial Public Class Gestione
    Inherits MyForm

    Private Sub Form_KeyPress(ByVal sender As Object, ByVal e As KeyPressEventArgs) Handles Me.KeyPress
        ' Turns Enter into a Tab keystroke, so Enter moves focus to the next control the same way
        ' Tab does.
        If e.KeyChar = System.Convert.ToChar(Keys.Enter) Then
            SendKeys.Send(Chr(Keys.Tab))
        End If
    End Sub

    Private Sub Form_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        ' Each handled key ends with Exit Sub, so a single keystroke triggers at most one action.
        ' The help topic name is chosen by the user's language setting.
        If e.KeyCode = ConfigurazioniSoftware.Constants.Key.Help Then
            If ConfigurazioniSoftware.CurrentOptions.LinguaUtente = "ITALIANO" Then
                ConfigurazioniSoftware.Help_Avvia("Gestione Spese")
            Else
                ConfigurazioniSoftware.Help_Avvia("Expense Management")
            End If
            Exit Sub
        End If
        If e.KeyCode = ConfigurazioniSoftware.Constants.Key.Salva Then
            FunzioniToolbar("SALVA")
            Exit Sub
        End If
        If e.KeyCode = ConfigurazioniSoftware.Constants.Key.Abbandona Then
            FunzioniToolbar("ABBANDONA")
            Exit Sub
        End If
    End Sub

    Private Sub Form_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        ' Unsaved edits need confirmation before the form closes. The default button is Button2
        ' (No), so pressing Enter on the prompt keeps the form open.
        If bModifica Then
            If MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(121) & Environment.NewLine & ConfigurazioniSoftware.DescrizioniInLingua(122), ConfigurazioniSoftware.DescrizioniInLingua(123), MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = System.Windows.Forms.DialogResult.No Then
                ' Setting Cancel aborts the close and leaves the form and its edits in place.
                e.Cancel = True
                Exit Sub
            End If
        End If
        Me.Dispose()
    End Sub

#Region "Inizializzazione Controlli"
    Private Sub ConfiguraOggetti()
        'Inizializzazione controlli
        ConfigurazioniSoftware.ConfigurazioneStandardOggetti(Me, Nothing)

        ' Panels are placed at multiples of the screen scaling factors rather than fixed pixels,
        ' so the layout follows the current screen size.
        panelArchivio.Left = 10 * ConfigurazioniSoftware.Constants.Screen.Height_FattoreMoltiplicativo

        ' Drops the last three characters of the designer caption and appends the currency in
        ' brackets. For example, "Budget (€)" (10 chars) becomes "Budget " + "(USD)". This assumes
        ' the caption ends in a three-character suffix, and it must run only once per caption, or
        ' the new suffix gets cut.
        gridEntrate_colPreventivo.Caption = gridEntrate_colPreventivo.Caption.Substring(0, gridEntrate_colPreventivo.Caption.Length - 3) & "(" & ConfigurazioniSoftware.CurrentOptions.Valuta & ")"
        gridEntrate_colConsuntivo.Caption = gridEntrate_colConsuntivo.Caption.Substring(0, gridEntrate_colConsuntivo.Caption.Length - 3) & "(" & ConfigurazioniSoftware.CurrentOptions.Valuta & ")"

        gridGestione_colPreventivo.Caption = gridGestione_colPreventivo.Caption.Substring(0, gridGestione_colPreventivo.Caption.Length - 3) & "(" & ConfigurazioniSoftware.CurrentOptions.Valuta & ")"
        gridGestione_colConsuntivo.Caption = gridGestione_colConsuntivo.Caption.Substring(0, gridGestione_colConsuntivo.Caption.Length - 3) & "(" & ConfigurazioniSoftware.CurrentOptions.Valuta & ")"

        panelEntrate.Left = 10 * ConfigurazioniSoftware.Constants.Screen.Height_FattoreMoltiplicativo
        ' Centres the label vertically on the panel's top edge, half above and half below, so it
        ' sits on the panel border.
        lblEntrate.Top = panelEntrate.Top - (lblEntrate.Height / 2)
        lblEntrate.Left = panelEntrate.Left + (20 * ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo)
        lblSpese.Top = panelSpese.Top - (lblSpese.Height / 2)
        lblSpese.Left = panelEntrate.Left + (20 * ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo)

        panelSpese.Left = 10 * ConfigurazioniSoftware.Constants.Screen.Height_FattoreMoltiplicativo

        panelSituazioneAnnuale.Left = panelSpese.Left
        panelSituazioneMensile.Top = panelSituazioneAnnuale.Top

        ' The buttons go below the monthly panel, and the form height is then derived from the
        ' button position. These lines depend on the panel positions set above.
        btnAnnulla.Top = panelSituazioneMensile.Top + panelSituazioneMensile.Height + (15 * ConfigurazioniSoftware.Constants.Screen.Height_FattoreMoltiplicativo)
        btnAltriSaldi.Top = btnAnnulla.Top

        Me.Height = btnAnnulla.Top + btnAnnulla.Height + (45 * ConfigurazioniSoftware.Constants.Screen.Height_FattoreMoltiplicativo)
        tlbStandard.lblOrologio.Height = tlbStandard.Height

        ' Stores the laid-out size as the baseline for Form_Resize. It must be taken after the
        ' height is computed and before Form_Resize is called.
        OriginalWidth = Me.Width
        OriginalHeight = Me.Height

        ' Runs the resize logic once with the baseline just stored, so the first display is scaled
        ' before the form is centred.
        Form_Resize(Nothing, Nothing)

        Me.CenterToScreen()
    End Sub

    Private Sub btnAnnulla_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Me.Close()
    End Sub

#Region "Gestione Spese"

    Private Sub DefinizioneGrid()
        'COLONNE 
        '------------------
        With gridGestione_colLock
            ' Translate makes the grid show the matching value item, for example an image, instead
            ' of the raw Lock value. Locked stops the user from editing it directly.
            .DataField = "Lock"
            .ValueItems.Values.Add(vItemNoLock)
            .ValueItems.Values.Add(vItemLock)
            .ValueItems.Translate = True
            .Locked = True
            .Allineamento = Configurazioni.MyDataGridTextColumn.valAllineamento.Centro
        End With
        With gridGestione_colGiorno
            .IndiceDescrizione = 58
            .DataField = "Giorno"
        End With
        With gridGestione_colCodice
            .DataField = "CodiceSpesa"
            .Locked = True
            .Visibile = False
        End With
        With gridGestione_colPreventivo
            .IndiceDescrizione = 61
            .DataField = "Preventivo"
            ' Budget values are limited to 0..999999999, while actual values (below) may also be
            ' negative down to -999999999. Both use the configured number of decimals.
            .Definisci_Limiti(999999999, 0, ConfigurazioniSoftware.CurrentOptions.Decimali)
            .NumberFormat = ConfigurazioniSoftware.GetFormatoNumeri()
            .Locked = True
        End With
        With gridGestione_colPreventivoToConsuntivo
            .DataField = "Imposta"
            ' Shown as a button and locked, so the column is only reachable through a button
            ' click, not by typing.
            .ButtonStyle = True
            .Locked = True
            .ValueItems.Values.Add(vItemImposta)
            .ValueItems.Values.Add(vItemNoImposta)
            .ValueItems.Translate = True
            .Allineamento = Configurazioni.MyDataGridTextColumn.valAllineamento.Centro
        End With
        With gridGestione_colConsuntivo
            .IndiceDescrizione = 62
            .DataField = "Consuntivo"
            .Definisci_Limiti(999999999, -999999999, ConfigurazioniSoftware.CurrentOptions.Decimali)
            .NumberFormat = ConfigurazioniSoftware.GetFormatoNumeri()
        End With
        With gridGestione_colPagato
            .IndiceDescrizione = 59
            .DataField = "Pagato"
            ' Three value items cover the states of Pagato: no image, true and false.
            .ValueItems.Values.Add(vItemNoImg)
            .ValueItems.Values.Add(vItemTrue)
            .ValueItems.Values.Add(vItemFalse)
        End With
        With gridGestione_colAllegati
            .DataField = "Allegati"
            .Visibile = False
        End With
        With gridGestione_colAllegatiBtn
            .Allineamento = Configurazioni.MyDataGridTextColumn.valAllineamento.Centro
            .ButtonStyle = True
            .Locked = True
            .DataField = "HasAllegati"
            .ValueItems.Values.Add(vItemHasAllegati)
            .ValueItems.Values.Add(vItemNoAllegati)
            .ValueItems.Translate = True
        End With
        ' Only the alignment is set here. The button look and the delete image are given on the
        ' grid's display column further down.
        gridGestione_colDeleteRow.Allineamento = Configurazioni.MyDataGridTextColumn.valAllineamento.Centro
        With gridGestione_colElimina
            ' Hidden bound columns such as Codice, Allegati, Elimina and LastRow carry row data
            ' that the grid must hold but not show.
            .DataField = "Elimina"
            .Visibile = False
        End With
        With gridGestione_colLastRow
            .DataField = "LastRow"
            .Visibile = False
        End With

        With gridGestione
            ' New and deleted rows are not handled by the grid itself (AllowAddNew/AllowDelete
            ' False). The row count is capped by the configured option.
            .PosizioneRiga = 1
            .PosizioneColonna = 1

            .AllowAddNew = False
            .AllowDelete = False
            .MaxRow = ConfigurazioniSoftware.CurrentOptions.NumeroRigheGridSpese
            .CellTips = C1.Win.C1TrueDBGrid.CellTipEnum.Floating

            ' Columns appear in the order they are added. With default categories on, Categoria
            ' comes before Spesa; otherwise it comes after.
            .Columns.Add(gridGestione_colLock)
            .Columns.Add(gridGestione_colGiorno)
            .Columns.Add(gridGestione_colCodice)
            If ConfigurazioniSoftware.CurrentOptions.HasCategorieDefault Then
                .Columns.Add(gridGestione_colCategoria)
                .Columns.Add(gridGestione_colSpesa)
            Else
                .Columns.Add(gridGestione_colSpesa)
                .Columns.Add(gridGestione_colCategoria)
            End If
            .Columns.Add(gridGestione_colPreventivo)
            .Columns.Add(gridGestione_colPreventivoToConsuntivo)
            .Columns.Add(gridGestione_colConsuntivo)
            .Columns.Add(gridGestione_colPagato)
            .Columns.Add(gridGestione_colAllegati)
            .Columns.Add(gridGestione_colAllegatiBtn)
            .Columns.Add(gridGestione_colDeleteRow)
            .Columns.Add(gridGestione_colLastRow)
            .Columns.Add(gridGestione_colElimina)

            ' Display-column settings are applied after the columns are added, because
            ' Splits(0).DisplayColumns is looked up by the added column. ButtonAlways keeps the
            ' buttons visible on every row, not just the current cell.
            .Splits(0).DisplayColumns(gridGestione_colAllegatiBtn).ButtonAlways = True
            .Splits(0).DisplayColumns(gridGestione_colDeleteRow).ButtonAlways = True
            .Splits(0).DisplayColumns(gridGestione_colDeleteRow).Style.ForegroundImage = ConfigurazioniSoftware.imlStandard.Images.Item("ELIMINA")
        End With
        panelSpese.Controls.Add(gridGestione)

        ' The expense grid is filled only after its columns and panel are in place.
        RiproponiSpese()


        'Entrate
        With gridEntrate_colLock
            .DataField = "Lock"
            .ValueItems.Values.Add(vItemNoLock)
            .ValueItems.Values.Add(vItemLock)
            .ValueItems.Translate = True
            .Locked = True
            .Allineamento = Configurazioni.MyDataGridTextColumn.valAllineamento.Centro
        End With
        With gridEntrate_colGiorno
            .IndiceDescrizione = 58
            .DataField = "Giorno"
        End With
        With gridEntrate_colPreventivo
            .IndiceDescrizione = 61
            .DataField = "Preventivo"
            .Definisci_Limiti(999999999, 0, ConfigurazioniSoftware.CurrentOptions.Decimali)
            .NumberFormat = ConfigurazioniSoftware.GetFormatoNumeri()
            .Locked = True
        End With
        With gridEntrate_colPreventivoToConsuntivo
            .DataField = "Imposta"
            .ButtonStyle = True
            .Locked = True
            .ValueItems.Values.Add(vItemImposta)
            .ValueItems.Values.Add(vItemNoImposta)
            .ValueItems.Translate = True
            .Allineamento = Configurazioni.MyDataGridTextColumn.valAllineamento.Centro
        End With
        With gridEntrate_colConsuntivo
            .IndiceDescrizione = 62
            .DataField = "Consuntivo"
            .Definisci_Limiti(999999999, -999999999, ConfigurazioniSoftware.CurrentOptions.Decimali)
            .NumberFormat = ConfigurazioniSoftware.GetFormatoNumeri()
        End With
        With gridEntrate_colIsIncassata
            .IndiceDescrizione = 813
            .DataField = "IsIncassata"
            .ValueItems.Values.Add(vItemNoImg)
            .ValueItems.Values.Add(vItemTrue)
            .ValueItems.Values.Add(vItemFalse)
        End With
        With gridEntrate_colAllegati
            .DataField = "Allegati"
            .Visibile = False
        End With
        With gridEntrate_colAllegatiBtn
            .Allineamento = Configurazioni.MyDataGridTextColumn.valAllineamento.Centro
            .ButtonStyle = True
            .Locked = True
            .DataField = "HasAllegati"
            .ValueItems.Values.Add(vItemHasAllegati)
            .ValueItems.Values.Add(vItemNoAllegati)
            .ValueItems.Translate = True
        End With
        gridEntrate_colDeleteRow.Allineamento = Configurazioni.MyDataGridTextColumn.valAllineamento.Centro
        With gridEntrate_colElimina
            .DataField = "Elimina"
            .Visibile = False
        End With
        With gridEntrate_colLastRow
            .DataField = "LastRow"
            .Visibile = False
        End With
        With gridEntrate
            .PosizioneRiga = 1
            .PosizioneColonna = 1

            .AllowAddNew = False
            .AllowDelete = False
            ' The income grid's row cap comes from its own option, separate from the expense
            ' grid's.
            .MaxRow = ConfigurazioniSoftware.CurrentOptions.NumeroRigheGridEntrate
            .CellTips = C1.Win.C1TrueDBGrid.CellTipEnum.Floating

            .Columns.Add(gridEntrate_colLock)
            .Columns.Add(gridEntrate_colGiorno)
            If ConfigurazioniSoftware.CurrentOptions.HasCategorieDefault Then
                .Columns.Add(gridEntrate_colCategoria)
                .Columns.Add(gridEntrate_colEntrata)
            Else
                .Columns.Add(gridEntrate_colEntrata)
                .Columns.Add(gridEntrate_colCategoria)
            End If
            .Columns.Add(gridEntrate_colPreventivo)
            .Columns.Add(gridEntrate_colPreventivoToConsuntivo)
            .Columns.Add(gridEntrate_colConsuntivo)
            .Columns.Add(gridEntrate_colIsIncassata)
            .Columns.Add(gridEntrate_colAllegati)
            .Columns.Add(gridEntrate_colAllegatiBtn)
            .Columns.Add(gridEntrate_colDeleteRow)
            .Columns.Add(gridEntrate_colLastRow)
            .Columns.Add(gridEntrate_colElimina)

            .Splits(0).DisplayColumns(gridEntrate_colAllegatiBtn).ButtonAlways = True
            .Splits(0).DisplayColumns(gridEntrate_colDeleteRow).ButtonAlways = True
            .Splits(0).DisplayColumns(gridEntrate_colDeleteRow).Style.ForegroundImage = ConfigurazioniSoftware.imlStandard.Images.Item("ELIMINA")
        End With
        panelEntrate.Controls.Add(gridEntrate)

        ' As with expenses, the income grid is filled once it is fully configured and placed on
        ' its panel.
        RiproponiEntrate()

        'autocompletamento
        With gridGestione_colSpesa
            .IndiceDescrizione = 60
            .DataField = "Spesa"
            .ValueItems.Presentation = C1.Win.C1TrueDBGrid.PresentationEnum.SortedComboBox
            .MaxLength = 200
        End With
        gridGestione.Splits(0).DisplayColumns(gridGestione_colSpesa).AutoDropDown = True
        With gridGestione_colCategoria
            .IndiceDescrizione = 833
            .DataField = "Categoria"
            .ValueItems.Presentation = C1.Win.C1TrueDBGrid.PresentationEnum.SortedComboBox
            .MaxLength = 200
        End With
        gridGestione.Splits(0).DisplayColumns(gridGestione_colCategoria).AutoDropDown = True

        With gridEntrate_colEntrata
            .IndiceDescrizione = 719
            .DataField = "Entrata"
            .ValueItems.Presentation = C1.Win.C1TrueDBGrid.PresentationEnum.SortedComboBox
            .MaxLength = 200
        End With
        gridEntrate.Splits(0).DisplayColumns(gridEntrate_colEntrata).AutoDropDown = True
        With gridEntrate_colCategoria
            .IndiceDescrizione = 833
            .DataField = "Categoria"
            .ValueItems.Presentation = C1.Win.C1TrueDBGrid.PresentationEnum.SortedComboBox
            .MaxLength = 200
        End With
        gridEntrate.Splits(0).DisplayColumns(gridEntrate_colCategoria).AutoDropDown = True
    End Sub
    Private Sub cmbArchivioCorrente_SelectedValueChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Changes raised while the form is not visible are ignored, as are empty selections.
        If Me.Visible Then
            If Not cmbArchivioCorrente.SelectedValue Is Nothing Then
                ' Unsaved edits are confirmed before the archive changes. On No the archive shown
                ' is put back without coming back here, and nothing is reloaded.
                If bModifica Then
                    If MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(121) & Environment.NewLine & ConfigurazioniSoftware.DescrizioniInLingua(122), ConfigurazioniSoftware.DescrizioniInLingua(123), MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = System.Windows.Forms.DialogResult.No Then
                        RemoveHandler cmbArchivioCorrente.SelectedValueChanged, AddressOf cmbArchivioCorrente_SelectedValueChanged
                        cmbArchivioCorrente.SelectedValue = ConfigurazioniSoftware.CurrentArchiveID
                        AddHandler cmbArchivioCorrente.SelectedValueChanged, AddressOf cmbArchivioCorrente_SelectedValueChanged
                        Return
                    End If
                    ' Once confirmed, the flag is cleared so the reload below does not ask a
                    ' second time.
                    bModifica = False
                End If
                ' The new archive ID is stored first. The folders are then created and the current
                ' month is reloaded through cmbMese_SelectedIndexChanged under the new archive.
                ConfigurazioniSoftware.CurrentArchiveID = DirectCast(cmbArchivioCorrente.SelectedValue, Integer)
                FunzioniFiles.Directory.Create(ConfigurazioniSoftware.PercorsoFilesDB)
                FunzioniFiles.Directory.Create(ConfigurazioniSoftware.PercorsoFilesAllegati)
                cmbMese_SelectedIndexChanged(Nothing, Nothing)
            End If
        End If
    End Sub

    Private Sub btnPreviousMonth_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Answering No leaves everything unchanged. Only a confirmed or unmodified state moves on
        ' to the previous month.
        If bModifica Then
            If MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(121) & Environment.NewLine & ConfigurazioniSoftware.DescrizioniInLingua(122), ConfigurazioniSoftware.DescrizioniInLingua(123), MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = System.Windows.Forms.DialogResult.No Then
                Exit Sub
            End If
        End If

        bModifica = False 'per non farmi chiedere se salvare

        ' Restores the month last shown (MeseOld) before stepping back, so the step is taken from
        ' the displayed month and not from an unconfirmed combo choice.
        cmbMese.SelectedValue = MeseOld
        ' At the first month the selection wraps to the last list item and the year goes down by
        ' one (year Y becomes Y-1). The year box must hold an integer, or Int32.Parse throws.
        If cmbMese.SelectedIndex = 0 Then
            cmbMese.SelectedIndex = cmbMese.Items.Count - 1
            cmbAnno.Text = (Int32.Parse(cmbAnno.Text) - 1).ToString
        Else
            cmbMese.SelectedIndex -= 1
        End If

        ' Reloads the grids for the newly selected month and year through the view button's
        ' handler.
        btnVisualizza_Click(Nothing, Nothing)
    End Sub
#End Region
#End Region

End Class
