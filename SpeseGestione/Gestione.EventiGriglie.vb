' Handles month and year navigation and editing in the form's two grids: expenses (gridGestione,
' backed by dtGestione and dvGestione) and incomes (gridEntrate, backed by dtEntrate and
' dvEntrate). Any edit sets bModifica, and the month and year handlers check it before throwing
' away the edits. When an amount changes, the totals in the text boxes are updated by taking out
' the old value and adding the new one, and then AggiornaSituazione is called. A row flagged
' LastRow is an empty placeholder: typing a day into it makes it a real row and adds a new
' placeholder. KeyDown sets bAccettaInput and KeyPress reads it, so locked rows reject typing in
' the day and description columns.
Imports Configurazioni
Imports C1.Win.C1TrueDBGrid
Partial Public Class Gestione
    Inherits MyForm

#Region "Controlli"

#End Region

#Region "Data"

#End Region


    ''' <summary>
    ''' Moves to the next month and rolls over to the next year after the last item. For example, if
    ''' the combo has 12 items and index 11 is selected, the index becomes 0 and a year text of N
    ''' becomes N+1.
    ''' </summary>
    Private Sub btnNextMonth_Click(ByVal sender As Object, ByVal e As EventArgs)

        ' The prompt appears only when there are unsaved edits. Any answer except No continues,
        ' and No is the default button.
        If Not bModifica OrElse MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(121) + Environment.NewLine + ConfigurazioniSoftware.DescrizioniInLingua(122), ConfigurazioniSoftware.DescrizioniInLingua(123), MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) <> DialogResult.No Then

            ' bModifica is cleared before the month index changes. So if
            ' cmbMese_SelectedIndexChanged is wired at that moment, it finds no edits and does not
            ' ask again.
            bModifica = False

            If cmbMese.SelectedIndex = cmbMese.Items.Count - 1 Then
                cmbMese.SelectedIndex = 0
                ' Integer.Parse throws if the year combo holds text that is not a number.
                cmbAnno.Text = (Integer.Parse(cmbAnno.Text) + 1).ToString
            Else
                cmbMese.SelectedIndex += 1
            End If

            ' Reloads the data for the new month and year. btnVisualizza_Click is called with
            ' Nothing for both arguments.
            btnVisualizza_Click(Nothing, Nothing)
        End If

    End Sub

    ''' <summary>
    ''' Rebuilds the choice lists of the expense and category columns from the stored used values.
    ''' Each list is cleared first, so the lists are replaced, never merged. Value and DisplayValue
    ''' are the same string, so turning on translation shows the stored text unchanged.
    ''' </summary>
    Private Sub RiproponiSpese()

        gridGestione_colSpesa.ValueItems.Values.Clear()

        For Each SpesaUtilizzata As SpesaUtilizzataClass In GestioneSpeseUtilizzate.Load(False)
            Dim V As New ValueItem
            V.Value = SpesaUtilizzata.Descrizione
            V.DisplayValue = SpesaUtilizzata.Descrizione
            gridGestione_colSpesa.ValueItems.Values.Add(V)
        Next

        gridGestione_colSpesa.ValueItems.Translate = True

        gridGestione_colCategoria.ValueItems.Values.Clear()

        For Each CategoriaUtilizzata As CategoriaSpesaUtilizzataClass In GestioneCategorieSpeseUtilizzate.Load(False, False)
            Dim V As New ValueItem
            V.Value = CategoriaUtilizzata.Descrizione
            V.DisplayValue = CategoriaUtilizzata.Descrizione
            gridGestione_colCategoria.ValueItems.Values.Add(V)
        Next

        gridGestione_colCategoria.ValueItems.Translate = True

    End Sub

    ''' <summary>
    ''' Does the same as RiproponiSpese for the income grid. It rebuilds the lists of the
    ''' description and category columns from the stored used income values.
    ''' </summary>
    Private Sub RiproponiEntrate()

        gridEntrate_colEntrata.ValueItems.Values.Clear()

        For Each EntrataUtilizzata As EntrataUtilizzataClass In GestioneEntrateUtilizzate.Load(False)
            Dim V As New ValueItem
            V.Value = EntrataUtilizzata.Descrizione
            V.DisplayValue = EntrataUtilizzata.Descrizione
            gridEntrate_colEntrata.ValueItems.Values.Add(V)
        Next

        gridEntrate_colEntrata.ValueItems.Translate = True

        gridEntrate_colCategoria.ValueItems.Values.Clear()

        For Each CategoriaUtilizzata As CategoriaEntrataUtilizzataClass In GestioneCategorieEntrateUtilizzate.Load(False, False)
            Dim V As New ValueItem
            V.Value = CategoriaUtilizzata.Descrizione
            V.DisplayValue = CategoriaUtilizzata.Descrizione
            gridEntrate_colCategoria.ValueItems.Values.Add(V)
        Next

        gridEntrate_colCategoria.ValueItems.Translate = True

    End Sub

    ''' <summary>
    ''' cmbMese.SelectedValue must hold a boxed Integer, because the check below uses DirectCast.
    ''' MeseOld is the month to go back to if the user cancels.
    ''' </summary>
    Private Sub cmbMese_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)

        ' On No, the previous month is restored without coming back here, and the data is not
        ' reloaded. On Yes, or when there are no changes, the grids and totals are hidden before
        ' btnVisualizza_Click reloads them.
        If bModifica AndAlso DirectCast(cmbMese.SelectedValue, Integer) <> MeseOld Then
            If MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(121) + Environment.NewLine + ConfigurazioniSoftware.DescrizioniInLingua(122), ConfigurazioniSoftware.DescrizioniInLingua(123), MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = DialogResult.No Then
                RemoveHandler cmbMese.SelectedIndexChanged, AddressOf cmbMese_SelectedIndexChanged
                cmbMese.SelectedValue = MeseOld
                AddHandler cmbMese.SelectedIndexChanged, AddressOf cmbMese_SelectedIndexChanged
                Return
            End If
            gridGestione.Visible = False
            gridEntrate.Visible = False
            panelSpeseTotali.Visible = False
            panelEntrateTotali.Visible = False
            panelSituazioneAnnuale.Visible = False
            panelSituazioneMensile.Visible = False
            bModifica = False
        ElseIf Not bModifica Then

            gridGestione.Visible = False
            gridEntrate.Visible = False
            panelSpeseTotali.Visible = False
            panelEntrateTotali.Visible = False
            panelSituazioneAnnuale.Visible = False
            panelSituazioneMensile.Visible = False

        End If
        btnVisualizza_Click(Nothing, Nothing)

    End Sub

    ''' <summary>
    ''' Works like the month handler but compares the year as a string with AnnoConsiderato. When
    ''' the user answers No, setting Text back raises this handler again. The year then equals
    ''' AnnoConsiderato and bModifica is still True, so neither branch runs. Unlike the month
    ''' handler, this one never calls btnVisualizza_Click, so the grids stay hidden until a reload
    ''' is started elsewhere.
    ''' </summary>
    Private Sub cmbAnno_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)

        If bModifica AndAlso AnnoConsiderato <> cmbAnno.Text Then
            If MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(121) + Environment.NewLine + ConfigurazioniSoftware.DescrizioniInLingua(122), ConfigurazioniSoftware.DescrizioniInLingua(123), MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = DialogResult.No Then
                cmbAnno.Text = AnnoConsiderato
                Return
            End If
            gridGestione.Visible = False
            gridEntrate.Visible = False
            panelSpeseTotali.Visible = False
            panelEntrateTotali.Visible = False
            panelSituazioneAnnuale.Visible = False
            panelSituazioneMensile.Visible = False
            bModifica = False
        ElseIf Not bModifica Then
            gridGestione.Visible = False
            gridEntrate.Visible = False
            panelSpeseTotali.Visible = False
            panelEntrateTotali.Visible = False
            panelSituazioneAnnuale.Visible = False
            panelSituazioneMensile.Visible = False
        End If

    End Sub

    ''' <summary>
    ''' Decides whether the next KeyPress is accepted. An unlocked row, where Lock is DBNull or
    ''' False, always accepts. A locked row rejects keys only in the day and description columns. In
    ''' its other columns the flag keeps its value, which is True because KeyPress sets it back
    ''' after every key.
    ''' </summary>
    Private Sub gridEntrate_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)

        If gridEntrate_colLock.Value Is DBNull.Value OrElse Not DirectCast(gridEntrate_colLock.Value, Boolean) Then
            bAccettaInput = True
        ElseIf CType(sender, MyDataGrid).Columns(CType(sender, MyDataGrid).Col) Is gridEntrate_colGiorno OrElse CType(sender, MyDataGrid).Columns(CType(sender, MyDataGrid).Col) Is gridEntrate_colEntrata Then
            bAccettaInput = False
        End If

    End Sub

    ''' <summary>
    ''' Does the same as gridEntrate_KeyDown for the expense grid. Here the day and expense columns
    ''' are the ones closed to typing on locked rows.
    ''' </summary>
    Private Sub gridGestione_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)

        If gridGestione_colLock.Value Is DBNull.Value OrElse Not DirectCast(gridGestione_colLock.Value, Boolean) Then
            bAccettaInput = True
        ElseIf CType(sender, MyDataGrid).Columns(CType(sender, MyDataGrid).Col) Is gridGestione_colGiorno OrElse CType(sender, MyDataGrid).Columns(CType(sender, MyDataGrid).Col) Is gridGestione_colSpesa Then
            bAccettaInput = False
        End If

    End Sub

    ''' <summary>
    ''' Marks the current expense row for deletion. It requires that LastRow and Lock both hold
    ''' Booleans, because DirectCast fails on DBNull. Placeholder rows and locked rows are never
    ''' deleted. The row stays in dtGestione with Elimina set to True rather than being removed.
    ''' </summary>
    Private Sub DeleteRowSpese()

        If Not DirectCast(gridGestione_colLastRow.Value, Boolean) AndAlso Not DirectCast(gridGestione_colLock.Value, Boolean) AndAlso gridGestione.RowCount > 0 Then
            Dim MarqueeStyleOld As MarqueeEnum = gridGestione.MarqueeStyle
            ' The whole row is highlighted during the prompt so the user can see which row is
            ' affected. The old marquee style is put back afterwards, whatever the answer.
            gridGestione.MarqueeStyle = MarqueeEnum.HighlightRow
            If MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.Messages.EliminaRigaGrid), String.Empty, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = DialogResult.Yes Then

                ' The totals are read back from their text boxes with the current culture. This
                ' works only if GetFormatoNumeri produces text that Double.Parse can read again.
                Dim dTotaleMensile As Double = Double.Parse(txtTotaleMensile.Text)

                Dim dTotalePagato As Double = Double.Parse(txtTotalePagato.Text)

                ' An empty amount leaves both totals as they are. Otherwise the amount comes off
                ' the monthly total, and also off the paid total when the row is marked paid. For
                ' example, totals of 100 and 60 with a paid row of 25 become 75 and 35.
                If gridGestione_colConsuntivo.Value IsNot DBNull.Value AndAlso gridGestione_colConsuntivo.Value.ToString.Trim.Length > 0 Then
                    dTotaleMensile -= CDbl(gridGestione_colConsuntivo.Value)
                    If CBool(gridGestione_colPagato.Value) Then
                        dTotalePagato -= CDbl(gridGestione_colConsuntivo.Value)
                    End If
                End If

                txtTotaleMensile.Text = dTotaleMensile.ToString(ConfigurazioniSoftware.GetFormatoNumeri())
                txtTotalePagato.Text = dTotalePagato.ToString(ConfigurazioniSoftware.GetFormatoNumeri())

                AggiornaSituazione()

                gridGestione_colElimina.Value = True
                bModifica = True

            End If
            gridGestione.MarqueeStyle = MarqueeStyleOld
            ' Commits the Elimina value set above to the data source. It runs in every case once
            ' the row passed the check.
            gridGestione.UpdateData()
        End If

    End Sub

    ''' <summary>
    ''' Throws away the typed character when the KeyDown handler has blocked input. It then sets the
    ''' flag back to True, so each block applies to a single key press.
    ''' </summary>
    Private Sub gridEntrate_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)

        If Not bAccettaInput Then
            e.KeyChar = CChar(String.Empty)
        End If
        bAccettaInput = True

    End Sub

    ''' <summary>
    ''' Does the same as gridEntrate_KeyPress for the expense grid, using the same shared
    ''' bAccettaInput flag.
    ''' </summary>
    Private Sub gridGestione_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)

        If Not bAccettaInput Then
            e.KeyChar = CChar(String.Empty)
        End If
        bAccettaInput = True

    End Sub

    ''' <summary>
    ''' Only the lock column and the attachment button column get tooltips, with text taken from the
    ''' language table by index. The row is read from dvEntrate at index e.Row, so the grid rows
    ''' must follow the DataView order. HasAllegati must not be DBNull for the DirectCast to work;
    ''' new rows set it to False.
    ''' </summary>
    Private Sub gridEntrate_FetchCellTips(ByVal sender As Object, ByVal e As FetchCellTipsEventArgs)

        If e.Column IsNot Nothing Then
            If e.Column.DataColumn Is gridEntrate_colLock Then
                If dvEntrate.Item(e.Row)("Lock") IsNot DBNull.Value AndAlso DirectCast(dvEntrate.Item(e.Row)("Lock"), Boolean) Then
                    e.CellTip = ConfigurazioniSoftware.DescrizioniInLingua(849)
                Else
                    e.CellTip = String.Empty
                End If
            ElseIf e.Column.DataColumn Is gridEntrate_colAllegatiBtn Then
                If DirectCast(dvEntrate.Item(e.Row)("HasAllegati"), Boolean) Then
                    e.CellTip = ConfigurazioniSoftware.DescrizioniInLingua(850)
                Else
                    e.CellTip = ConfigurazioniSoftware.DescrizioniInLingua(851)
                End If
            Else
                e.CellTip = String.Empty
            End If
        End If

    End Sub

    ''' <summary>
    ''' Does the same as gridEntrate_FetchCellTips for the expense grid, reading from dvGestione.
    ''' </summary>
    Private Sub gridGestione_FetchCellTips(ByVal sender As Object, ByVal e As FetchCellTipsEventArgs)

        If e.Column IsNot Nothing Then
            If e.Column.DataColumn Is gridGestione_colLock Then
                If dvGestione.Item(e.Row)("Lock") IsNot DBNull.Value AndAlso DirectCast(dvGestione.Item(e.Row)("Lock"), Boolean) Then
                    e.CellTip = ConfigurazioniSoftware.DescrizioniInLingua(849)
                Else
                    e.CellTip = String.Empty
                End If
            ElseIf e.Column.DataColumn Is gridGestione_colAllegatiBtn Then
                If DirectCast(dvGestione.Item(e.Row)("HasAllegati"), Boolean) Then
                    e.CellTip = ConfigurazioniSoftware.DescrizioniInLingua(850)
                Else
                    e.CellTip = ConfigurazioniSoftware.DescrizioniInLingua(851)
                End If
            Else
                e.CellTip = String.Empty
            End If
        End If

    End Sub

    ''' <summary>
    ''' Reacts to each edited income column before the value is committed, and sets bModifica in
    ''' every handled branch. When a day is entered and the amount is still empty, the collected
    ''' flag gets its default from the options. So a new row starts with the configured collected
    ''' state.
    ''' </summary>
    Private Sub gridEntrate_BeforeColUpdate(ByVal sender As Object, ByVal e As BeforeColUpdateEventArgs)

        If e.Column.DataColumn Is gridEntrate_colGiorno Then
            If gridEntrate_colConsuntivo.Value Is DBNull.Value Then
                gridEntrate_colIsIncassata.Value = ConfigurazioniSoftware.CurrentOptions.EntrateIncassateAsDefault
            End If
            bModifica = True
        ElseIf e.Column.DataColumn Is gridEntrate_colCategoria Then
            ' When descriptions are grouped by category, the description choices are replaced by
            ' those of the chosen category. The drop-down height is set to fit that number of
            ' items. Clearing the category does not bring back the full list; RiproponiEntrate
            ' rebuilds it.
            If ConfigurazioniSoftware.CurrentOptions.HasDescrizioniForCategoria AndAlso gridEntrate_colCategoria.Text.Length > 0 Then
                gridEntrate_colEntrata.ValueItems.Values.Clear()
                Dim Entrate As List(Of String) = GestioneEntrateUtilizzate.GetDescrizioniForCategoria(gridEntrate_colCategoria.Text.TrimEnd)
                For Each Descrizione As String In Entrate
                    Dim V As New ValueItem
                    V.Value = Descrizione
                    V.DisplayValue = Descrizione
                    gridEntrate_colEntrata.ValueItems.Values.Add(V)
                Next
                gridEntrate_colEntrata.ValueItems.MaxComboItems = Entrate.Count
            End If
            bModifica = True
        ElseIf e.Column.DataColumn Is gridEntrate_colEntrata Then
            ' A category is filled in automatically only when the row has none. It uses the last
            ' category recorded for the description, if one exists. Clearing the description also
            ' clears the empty category.
            If gridEntrate_colCategoria.Value Is DBNull.Value OrElse gridEntrate_colCategoria.Value.ToString.Length = 0 Then
                If gridEntrate_colEntrata.Value IsNot DBNull.Value AndAlso gridEntrate_colEntrata.Value.ToString.Length > 0 Then
                    Dim Categoria As String = GestioneEntrateUtilizzate.GetLastCategoria(gridEntrate_colEntrata.Value.ToString)
                    If Categoria.Length > 0 Then
                        gridEntrate_colCategoria.Value = Categoria
                    End If
                Else
                    gridEntrate_colCategoria.Value = String.Empty
                End If
            End If
            bModifica = True
        ElseIf e.Column.DataColumn Is gridEntrate_colConsuntivo Then
            ' The total is updated in place: total minus old amount plus new amount. For example,
            ' a total of 500 with an old value of 120 and a new value of 150 becomes 530. The
            ' collected total changes the same way, but only when the row is marked as collected.
            Dim dTotaleMensile As Double = Double.Parse(txtTotaleEntrate.Text)
            If e.OldValue IsNot DBNull.Value AndAlso e.OldValue.ToString.Trim.Length > 0 Then
                dTotaleMensile -= CDbl(e.OldValue)
            End If
            If gridEntrate_colConsuntivo.Value IsNot DBNull.Value Then dTotaleMensile += CDbl(gridEntrate_colConsuntivo.Value)
            txtTotaleEntrate.Text = dTotaleMensile.ToString(ConfigurazioniSoftware.GetFormatoNumeri())
            If gridEntrate_colIsIncassata.Value IsNot DBNull.Value AndAlso DirectCast(gridEntrate_colIsIncassata.Value, Boolean) Then
                Dim dTotalePagato As Double = Double.Parse(txtTotaleIncassato.Text)
                If e.OldValue IsNot DBNull.Value AndAlso e.OldValue.ToString.Length > 0 Then
                    dTotalePagato -= CDbl(e.OldValue)
                End If
                If gridEntrate_colConsuntivo.Value IsNot DBNull.Value Then dTotalePagato += CDbl(gridEntrate_colConsuntivo.Value)
                txtTotaleIncassato.Text = dTotalePagato.ToString(ConfigurazioniSoftware.GetFormatoNumeri())
            End If
            AggiornaSituazione()
            bModifica = True
        End If

    End Sub

    ''' <summary>
    ''' Does the same as gridEntrate_BeforeColUpdate for expenses. The paid flag, the expense
    ''' description and the monthly and paid totals take the place of their income equivalents.
    ''' </summary>
    Private Sub gridGestione_BeforeColUpdate(ByVal sender As Object, ByVal e As BeforeColUpdateEventArgs)

        If e.Column.DataColumn Is gridGestione_colGiorno Then
            If gridGestione_colConsuntivo.Value Is DBNull.Value Then
                gridGestione_colPagato.Value = ConfigurazioniSoftware.CurrentOptions.SpesePagateAsDefault
            End If
            bModifica = True
        ElseIf e.Column.DataColumn Is gridGestione_colCategoria Then
            If ConfigurazioniSoftware.CurrentOptions.HasDescrizioniForCategoria AndAlso gridGestione_colCategoria.Text.Length > 0 Then
                gridGestione_colSpesa.ValueItems.Values.Clear()
                Dim Spese As List(Of String) = GestioneSpeseUtilizzate.GetDescrizioniForCategoria(gridGestione_colCategoria.Text.TrimEnd)
                For Each Descrizione As String In Spese
                    Dim V As New ValueItem
                    V.Value = Descrizione
                    V.DisplayValue = Descrizione
                    gridGestione_colSpesa.ValueItems.Values.Add(V)
                Next
                gridGestione_colSpesa.ValueItems.MaxComboItems = Spese.Count
            End If
            bModifica = True
        ElseIf e.Column.DataColumn Is gridGestione_colSpesa Then
            If gridGestione_colCategoria.Value Is DBNull.Value OrElse gridGestione_colCategoria.Value.ToString.Length = 0 Then
                If gridGestione_colSpesa.Value IsNot DBNull.Value AndAlso gridGestione_colSpesa.Value.ToString.Length > 0 Then
                    Dim Categoria As String = GestioneSpeseUtilizzate.GetLastCategoria(gridGestione_colSpesa.Value.ToString)
                    If Categoria.Length > 0 Then
                        gridGestione_colCategoria.Value = Categoria
                    End If
                Else
                    gridGestione_colCategoria.Value = String.Empty
                End If
            End If
            bModifica = True
        ElseIf e.Column.DataColumn Is gridGestione_colConsuntivo Then
            ' The same incremental update as for incomes applies here. For example, a monthly
            ' total of 300 with an old value of 40 and a new value of 55 becomes 315. The paid
            ' total changes only if Pagato is True.
            Dim dTotaleMensile As Double = Double.Parse(txtTotaleMensile.Text)
            If e.OldValue IsNot DBNull.Value AndAlso e.OldValue.ToString.Trim.Length <> 0 Then
                dTotaleMensile -= CDbl(e.OldValue)
            End If
            If gridGestione_colConsuntivo.Value IsNot DBNull.Value Then dTotaleMensile += CDbl(gridGestione_colConsuntivo.Value)
            txtTotaleMensile.Text = dTotaleMensile.ToString(ConfigurazioniSoftware.GetFormatoNumeri())
            If gridGestione_colPagato.Value IsNot DBNull.Value AndAlso DirectCast(gridGestione_colPagato.Value, Boolean) Then
                Dim dTotalePagato As Double = Double.Parse(txtTotalePagato.Text)
                If e.OldValue IsNot DBNull.Value AndAlso e.OldValue.ToString.Length > 0 Then
                    dTotalePagato -= CDbl(e.OldValue)
                End If
                If gridGestione_colConsuntivo.Value IsNot DBNull.Value Then dTotalePagato += CDbl(gridGestione_colConsuntivo.Value)
                txtTotalePagato.Text = dTotalePagato.ToString(ConfigurazioniSoftware.GetFormatoNumeri())
            End If
            AggiornaSituazione()
            bModifica = True
        End If

    End Sub

    ''' <summary>
    ''' Entering a day on the placeholder row makes it a real row. LastRow is cleared and the edit
    ''' is committed. AcceptChanges sets every row of dtEntrate to Unchanged, so RowState can no
    ''' longer show earlier edits.
    ''' </summary>
    Private Sub gridEntrate_AfterColUpdate(ByVal sender As Object, ByVal e As ColEventArgs)

        If DirectCast(gridEntrate_colLastRow.Value, Boolean) AndAlso e.Column.DataColumn Is gridEntrate_colGiorno Then

            gridEntrate_colLastRow.Value = False
            gridEntrate.UpdateData()
            dtEntrate.AcceptChanges()

            ' Adds the next placeholder and fills its Boolean columns straight away, so the
            ' DirectCast checks in the other handlers never meet DBNull. The grid then moves to
            ' this new row.
            Dim NuovaRiga As DataRow = dtEntrate.Rows.Add()
            NuovaRiga.Item("Lock") = False
            NuovaRiga.Item("Imposta") = False
            NuovaRiga.Item("IsIncassata") = ConfigurazioniSoftware.CurrentOptions.EntrateIncassateAsDefault
            NuovaRiga.Item("LastRow") = True
            NuovaRiga.Item("Elimina") = False
            NuovaRiga.Item("HasAllegati") = False
            gridEntrate.MoveLast()
        End If

        bModifica = True

    End Sub

    ''' <summary>
    ''' Does the same as gridEntrate_AfterColUpdate for the expense grid. The new placeholder takes
    ''' its Pagato value from SpesePagateAsDefault.
    ''' </summary>
    Private Sub gridGestione_AfterColUpdate(ByVal sender As Object, ByVal e As ColEventArgs)

        If DirectCast(gridGestione_colLastRow.Value, Boolean) AndAlso e.Column.DataColumn Is gridGestione_colGiorno Then

            gridGestione_colLastRow.Value = False
            gridGestione.UpdateData()
            dtGestione.AcceptChanges()

            Dim NuovaRiga As DataRow = dtGestione.Rows.Add()
            NuovaRiga.Item("LastRow") = True
            NuovaRiga.Item("Lock") = False
            NuovaRiga.Item("Imposta") = False
            NuovaRiga.Item("Pagato") = ConfigurazioniSoftware.CurrentOptions.SpesePagateAsDefault
            NuovaRiga.Item("Elimina") = False
            NuovaRiga.Item("HasAllegati") = False
            gridGestione.MoveLast()
        End If

        bModifica = True

    End Sub

End Class
