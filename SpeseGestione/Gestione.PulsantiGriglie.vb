' Handles the button clicks in the income grid and the expense grid, and keeps the total textboxes
' up to date by changing them step by step instead of summing the grid again. Each handler parses
' the current totals from their text, takes away the row's old consuntivo, applies the change,
' writes the formatted totals back, and then calls AggiornaSituazione. AggiornaSituazione combines
' the income totals and the expense totals into the balance boxes and sets their colours. Every
' edit sets bModifica, and btnVisualizza_Click checks it before loading another month.
Imports System.Windows.Forms.ComboBox
Imports Configurazioni
Imports DevComponents.DotNetBar
Imports DevComponents.DotNetBar.Controls


Partial Public Class Gestione
    Inherits MyForm


#Region "Dichiarazione Variabili"

#End Region

    ''' <summary>
    ''' Picks the branch from the column whose button was clicked. Each branch ends with Exit Sub,
    ''' so one click runs one branch only.
    ''' </summary>
    Private Sub gridEntrate_ButtonClick(ByVal sender As Object, ByVal e As C1.Win.C1TrueDBGrid.ColEventArgs)

        If e.Column.DataColumn Is gridEntrate_colDeleteRow Then
            DeleteRowEntrate()
            Exit Sub
        End If
        If e.Column.DataColumn Is gridEntrate_colEntrata Then
            ' An unlocked row gets a MaxComboItems equal to the number of value items, so the
            ' dropdown lists every entry. A locked row gets zero, which leaves the dropdown with
            ' no items.
            If Not DirectCast(gridEntrate_colLock.Value, Boolean) Then
                gridEntrate_colEntrata.ValueItems.MaxComboItems = gridEntrate_colEntrata.ValueItems.Values.Count
            Else
                gridEntrate_colEntrata.ValueItems.MaxComboItems = 0
            End If
            Exit Sub
        End If

        ' Only a checked box copies preventivo into consuntivo. Unchecking it leaves consuntivo as
        ' it is, but the row is still flagged as modified.
        If e.Column.DataColumn Is gridEntrate_colPreventivoToConsuntivo Then
            If DirectCast(gridEntrate_colPreventivoToConsuntivo.Value, Boolean) Then

                Dim dTotalePagato As Double = Double.Parse(txtTotaleIncassato.Text)
                Dim dTotaleMensile As Double = Double.Parse(txtTotaleEntrate.Text)
                ' The old consuntivo is taken out of both totals before the new one is added, so
                ' the row is never counted twice. Example: entrate 1000, incassato 600, the row
                ' has consuntivo 200 and is incassata, preventivo is 250. Entrate becomes
                ' 1000-200+250=1050 and incassato becomes 600-200+250=650.
                If gridEntrate_colConsuntivo.Value IsNot DBNull.Value Then
                    dTotaleMensile -= CType(gridEntrate_colConsuntivo.Value, Double)
                    If DirectCast(gridEntrate_colIsIncassata.Value, Boolean) Then
                        dTotalePagato -= CType(gridEntrate_colConsuntivo.Value, Double)
                    End If
                End If

                gridEntrate_colConsuntivo.Value = gridEntrate_colPreventivo.Value
                ' The row is forced to incassata, so the check below always adds the new
                ' consuntivo to the collected total.
                gridEntrate_colIsIncassata.Value = True

                dTotaleMensile += CType(gridEntrate_colConsuntivo.Value, Double)
                txtTotaleEntrate.Text = dTotaleMensile.ToString(ConfigurazioniSoftware.GetFormatoNumeri())
                If DirectCast(gridEntrate_colIsIncassata.Value, Boolean) Then
                    dTotalePagato += CType(gridEntrate_colConsuntivo.Value, Double)
                End If

                txtTotaleIncassato.Text = dTotalePagato.ToString(ConfigurazioniSoftware.GetFormatoNumeri())
                AggiornaSituazione()

            End If
            bModifica = True
            Exit Sub
        End If
        ' The checkbox value is taken as the state after the click: checked adds the row's
        ' consuntivo to incassato, unchecked takes it away. A null consuntivo was never counted,
        ' so only bModifica changes.
        If e.Column.DataColumn Is gridEntrate_colIsIncassata Then
            If gridEntrate_colConsuntivo.Value IsNot DBNull.Value Then
                Dim dTotalePagato As Double = Double.Parse(txtTotaleIncassato.Text)
                If DirectCast(gridEntrate_colIsIncassata.Value, Boolean) Then
                    dTotalePagato += CType(gridEntrate_colConsuntivo.Value, Double)
                Else
                    dTotalePagato -= CType(gridEntrate_colConsuntivo.Value, Double)
                End If

                txtTotaleIncassato.Text = dTotalePagato.ToString(ConfigurazioniSoftware.GetFormatoNumeri())
                AggiornaSituazione()

            End If
            bModifica = True
            Exit Sub
        End If

        ' The attachments dialog gets the row's list only when the flag column says it has
        ' attachments. Results are written back only if the dialog ends with bSeleziona. The flag
        ' is then worked out again from the list count.
        If e.Column.DataColumn Is gridEntrate_colAllegatiBtn Then
            Dim frmAllegati As New Allegati
            frmAllegati.ConfigurazioniSoftware = ConfigurazioniSoftware
            frmAllegati.txtMovimento.Text = gridEntrate_colEntrata.Value.ToString
            If DirectCast(gridEntrate_colAllegatiBtn.Value, Boolean) Then
                frmAllegati.AllegatiList = DirectCast(gridEntrate_colAllegati.Value, List(Of AllegatoMovimentoClass))
            End If
            frmAllegati.ShowDialog()
            If frmAllegati.bSeleziona Then
                gridEntrate_colAllegati.Value = frmAllegati.AllegatiList
                gridEntrate_colAllegatiBtn.Value = frmAllegati.AllegatiList.Count > 0
                bModifica = True
            End If
            ' Forms shown with ShowDialog are not disposed when they close, so the dialog is
            ' disposed here by hand.
            frmAllegati.Dispose()
            frmAllegati = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Same as the income handler, but for expenses. It uses txtTotaleMensile and txtTotalePagato,
    ''' with colPagato in place of the incassata column.
    ''' </summary>
    Private Sub gridGestione_ButtonClick(ByVal sender As Object, ByVal e As C1.Win.C1TrueDBGrid.ColEventArgs)

        If e.Column.DataColumn Is gridGestione_colDeleteRow Then
            DeleteRowSpese()
            Exit Sub
        End If
        If e.Column.DataColumn Is gridGestione_colSpesa Then
            If Not DirectCast(gridGestione_colLock.Value, Boolean) Then
                gridGestione_colSpesa.ValueItems.MaxComboItems = gridGestione_colSpesa.ValueItems.Values.Count
            Else
                gridGestione_colSpesa.ValueItems.MaxComboItems = 0
            End If
            Exit Sub
        End If

        If e.Column.DataColumn Is gridGestione_colPreventivoToConsuntivo Then
            If CBool(gridGestione_colPreventivoToConsuntivo.Value) Then

                Dim dTotalePagato As Double = Double.Parse(txtTotalePagato.Text)
                Dim dTotaleMensile As Double = Double.Parse(txtTotaleMensile.Text)
                If gridGestione_colConsuntivo.Value IsNot DBNull.Value Then
                    dTotaleMensile -= CType(gridGestione_colConsuntivo.Value, Double)
                    If DirectCast(gridGestione_colPagato.Value, Boolean) Then
                        dTotalePagato -= CType(gridGestione_colConsuntivo.Value, Double)
                    End If
                End If

                gridGestione_colConsuntivo.Value = gridGestione_colPreventivo.Value
                gridGestione_colPagato.Value = True

                dTotaleMensile += CType(gridGestione_colConsuntivo.Value, Double)
                txtTotaleMensile.Text = dTotaleMensile.ToString(ConfigurazioniSoftware.GetFormatoNumeri())
                If DirectCast(gridGestione_colPagato.Value, Boolean) Then
                    dTotalePagato += CType(gridGestione_colConsuntivo.Value, Double)
                End If

                txtTotalePagato.Text = dTotalePagato.ToString(ConfigurazioniSoftware.GetFormatoNumeri())
                AggiornaSituazione()

            End If
            bModifica = True
            Exit Sub
        End If
        If e.Column.DataColumn Is gridGestione_colPagato Then
            If gridGestione_colConsuntivo.Value IsNot DBNull.Value Then
                Dim dTotalePagato As Double = Double.Parse(txtTotalePagato.Text)
                If DirectCast(gridGestione_colPagato.Value, Boolean) Then
                    dTotalePagato += CType(gridGestione_colConsuntivo.Value, Double)
                Else
                    dTotalePagato -= CType(gridGestione_colConsuntivo.Value, Double)
                End If

                txtTotalePagato.Text = dTotalePagato.ToString(ConfigurazioniSoftware.GetFormatoNumeri())
                AggiornaSituazione()

            End If
            bModifica = True
            Exit Sub
        End If

        If e.Column.DataColumn Is gridGestione_colAllegatiBtn Then
            Dim frmAllegati As New Allegati
            frmAllegati.ConfigurazioniSoftware = ConfigurazioniSoftware
            frmAllegati.txtMovimento.Text = gridGestione_colSpesa.Value.ToString
            If DirectCast(gridGestione_colAllegatiBtn.Value, Boolean) Then
                frmAllegati.AllegatiList = DirectCast(gridGestione_colAllegati.Value, List(Of AllegatoMovimentoClass))
            End If
            frmAllegati.ShowDialog()
            If frmAllegati.bSeleziona Then
                gridGestione_colAllegati.Value = frmAllegati.AllegatiList
                gridGestione_colAllegatiBtn.Value = frmAllegati.AllegatiList.Count > 0
                bModifica = True
            End If
            frmAllegati.Dispose()
            frmAllegati = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Marks the current income row for deletion instead of removing it, and takes its consuntivo
    ''' out of the totals. It does nothing on the row flagged by gridEntrate_colLastRow or when the
    ''' grid has no rows.
    ''' </summary>
    Private Sub DeleteRowEntrate()

        If CBool(gridEntrate_colLastRow.Value) Then Exit Sub

        If gridEntrate.RowCount <= 0 Then Exit Sub

        ' The whole row is highlighted while the confirmation is shown. The old marquee style is
        ' put back afterwards, whatever the answer.
        Dim MarqueeStyleOld As C1.Win.C1TrueDBGrid.MarqueeEnum = gridEntrate.MarqueeStyle
        gridEntrate.MarqueeStyle = C1.Win.C1TrueDBGrid.MarqueeEnum.HighlightRow

        ' The default button is No, so pressing Enter does not delete.
        If MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua.Item(ConfigurazioniSoftware.Constants.Messages.EliminaRigaGrid), String.Empty, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = Windows.Forms.DialogResult.Yes Then

            Dim dTotaleMensile As Double = Double.Parse(txtTotaleEntrate.Text)
            Dim dTotalePagato As Double = Double.Parse(txtTotaleIncassato.Text)

            If gridEntrate_colConsuntivo.Value IsNot DBNull.Value Then
                ' A blank consuntivo is skipped because converting an empty string to Double would
                ' throw.
                If gridEntrate_colConsuntivo.Value.ToString.Trim.Length > 0 Then

                    dTotaleMensile -= CType(gridEntrate_colConsuntivo.Value, Double)

                    If CType(gridEntrate_colIsIncassata.Value, Boolean) Then
                        dTotalePagato -= CType(gridEntrate_colConsuntivo.Value, Double)
                    End If

                End If
            End If

            txtTotaleEntrate.Text = dTotaleMensile.ToString(ConfigurazioniSoftware.GetFormatoNumeri())
            txtTotaleIncassato.Text = dTotalePagato.ToString(ConfigurazioniSoftware.GetFormatoNumeri())

            AggiornaSituazione()

            ' Only the colElimina flag is set here, so the row stays in the grid. Its amount has
            ' already been taken out of the totals above.
            gridEntrate_colElimina.Value = True
            bModifica = True
        End If

        gridEntrate.MarqueeStyle = MarqueeStyleOld
        ' Commits the pending cell changes, including the deletion flag, to the grid's data
        ' source.
        gridEntrate.UpdateData()

    End Sub
    ''' <summary>
    ''' Works out three balances from the total textboxes. The monthly balance is entrate minus
    ''' spese, the real balance is incassato minus pagato, and the current real balance is the real
    ''' balance plus the year's real balance. A value of zero or more copies the colours of
    ''' txtTotaleEntrate, and a negative value copies those of txtTotaleMensile. Example: entrate
    ''' 1500 and spese 1700 give -200, which takes the expense colours.
    ''' </summary>
    Private Sub AggiornaSituazione()

        ' The textboxes are the only place these figures are kept, so any text written to them
        ' with GetFormatoNumeri must be readable again by Double.Parse.
        txtSituazioneMensile.Text = (Double.Parse(txtTotaleEntrate.Text) - Double.Parse(txtTotaleMensile.Text)).ToString(ConfigurazioniSoftware.GetFormatoNumeri())
        If Double.Parse(txtSituazioneMensile.Text) >= 0 Then
            txtSituazioneMensile.BackgroundStyle.BackColor = txtTotaleEntrate.BackgroundStyle.BackColor
            txtSituazioneMensile.BackgroundStyle.TextColor = txtTotaleEntrate.BackgroundStyle.TextColor
        Else
            txtSituazioneMensile.BackgroundStyle.BackColor = txtTotaleMensile.BackgroundStyle.BackColor
            txtSituazioneMensile.BackgroundStyle.TextColor = txtTotaleMensile.BackgroundStyle.TextColor
        End If

        txtSituazioneMensileReale.Text = (Double.Parse(txtTotaleIncassato.Text) - Double.Parse(txtTotalePagato.Text)).ToString(ConfigurazioniSoftware.GetFormatoNumeri())
        If Double.Parse(txtSituazioneMensileReale.Text) >= 0 Then
            txtSituazioneMensileReale.BackgroundStyle.BackColor = txtTotaleEntrate.BackgroundStyle.BackColor
            txtSituazioneMensileReale.BackgroundStyle.TextColor = txtTotaleEntrate.BackgroundStyle.TextColor
        Else
            txtSituazioneMensileReale.BackgroundStyle.BackColor = txtTotaleMensile.BackgroundStyle.BackColor
            txtSituazioneMensileReale.BackgroundStyle.TextColor = txtTotaleMensile.BackgroundStyle.TextColor
        End If

        ' Month 1 has no earlier months to carry forward, so the current real balance is just the
        ' monthly real balance. Other months add txtSituazioneAnnualeReale.
        If MeseConsiderato = 1 Then
            txtSituazioneAttualeReale.Text = txtSituazioneMensileReale.Text
        Else
            txtSituazioneAttualeReale.Text = (Double.Parse(txtSituazioneAnnualeReale.Text) + Double.Parse(txtSituazioneMensileReale.Text)).ToString(ConfigurazioniSoftware.GetFormatoNumeri())
        End If

        If Double.Parse(txtSituazioneAttualeReale.Text) >= 0 Then
            txtSituazioneAttualeReale.BackgroundStyle.BackColor = txtTotaleEntrate.BackgroundStyle.BackColor
            txtSituazioneAttualeReale.BackgroundStyle.TextColor = txtTotaleEntrate.BackgroundStyle.TextColor
        Else
            txtSituazioneAttualeReale.BackgroundStyle.BackColor = txtTotaleMensile.BackgroundStyle.BackColor
            txtSituazioneAttualeReale.BackgroundStyle.TextColor = txtTotaleMensile.BackgroundStyle.TextColor
        End If

    End Sub

    ''' <summary>
    ''' Loads the chosen month and year. It does nothing when no year is entered. When there are
    ''' unsaved edits, answering No keeps the data now shown and does not reload.
    ''' </summary>
    Private Sub btnVisualizza_Click(sender As Object, e As EventArgs)

        If cmbAnno.Text.Trim.Length = 0 Then Exit Sub

        If bModifica Then
            If MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(121) & System.Environment.NewLine & ConfigurazioniSoftware.DescrizioniInLingua(122),
                              ConfigurazioniSoftware.DescrizioniInLingua(123), System.Windows.Forms.MessageBoxButtons.YesNo, System.Windows.Forms.MessageBoxIcon.Question,
                              System.Windows.Forms.MessageBoxDefaultButton.Button2) = Windows.Forms.DialogResult.No Then Exit Sub
        End If

        ' DirectCast needs SelectedValue to hold a boxed Integer. Any other type throws here.
        MeseConsiderato = DirectCast(cmbMese.SelectedValue, Integer)
        AnnoConsiderato = cmbAnno.Text

        Me.Cursor = Cursors.WaitCursor
        ' The year figures are loaded before the month, because AggiornaSituazione adds
        ' txtSituazioneAnnualeReale to the month's real balance.
        VisualizzaSituazioneAnnoInCorso()
        VisualizzaMese()
        Me.Cursor = Cursors.Default

    End Sub

End Class
