''' <summary>
''' Shows the expenses that fall between today and a chosen number of days ahead, lets the user tick
''' their paid flag, and writes the rows back. Load builds the toolbar, the filter panel and the
''' grid through DefinizioneGrid, then lays them out in ConfiguraOggetti, and finally runs
''' btnVisualizza_Click for the first query. Each query rebuilds dtControlla and rebinds
''' dvControlla, which is also the source the save walks. bModifica is set only by a click in the
''' Pagato column, is checked before a reload and before closing, and is cleared after a reload, a
''' save or an abandon.
''' </summary>
Public Class Controlla
	Inherits Configurazioni.MyForm

	Public Property ConfigurazioniSoftware As Configurazioni.ConfigurazioniSoftware

	Private ReadOnly FunzioniStringhe As New FunzioniComuni.FormattaStringhe

	Private ReadOnly panelFiltri As New Configurazioni.MyPanel
	Private ReadOnly lblVisualizza As New Configurazioni.MyLabel(1)
	Private ReadOnly lblGiorni As New Configurazioni.MyLabel(1)
	Private ReadOnly txtGiorni As New Configurazioni.MyNumericBox
	Private ReadOnly lblSpesePagate As New Configurazioni.MyLabel(1)
	Private ReadOnly chkSpesePagate As New Configurazioni.MyCheckBox
	Private ReadOnly btnVisualizza As New Configurazioni.MyButton(1)

	Private WithEvents gridControlla As New Configurazioni.MyDataGrid
	Private ReadOnly gridControlla_colGiorno As New Configurazioni.MyDataGridNumericColumn
	Private ReadOnly gridControlla_colCodice As New Configurazioni.MyDataGridNumericColumn
	Private ReadOnly gridControlla_colMese As New Configurazioni.MyDataGridTextColumn
	Private ReadOnly gridControlla_colSpesa As New Configurazioni.MyDataGridTextColumn
	Private ReadOnly gridControlla_colConsuntivo As New Configurazioni.MyDataGridNumericColumn
	Private ReadOnly gridControlla_colImporto As New Configurazioni.MyDataGridNumericColumn
	Private ReadOnly gridControlla_colPagato As New Configurazioni.MyDataGridCheckBoxColumn
	Private ReadOnly gridControlla_colGroupBy As New Configurazioni.MyDataGridTextColumn

	Private ReadOnly tlbStandard As New Configurazioni.MyBubbleBar
	Private ReadOnly tlbBtnSalva As New Configurazioni.MyBubbleBarButton
	Private ReadOnly tlbBtnAbbandona As New Configurazioni.MyBubbleBarButton
	Private ReadOnly tlbBtnExcel As New Configurazioni.MyBubbleBarButton
	Private ReadOnly tlbBtnHelp As New Configurazioni.MyBubbleBarButton
	Private ReadOnly tlbBtnHome As New Configurazioni.MyBubbleBarButton

	''' <summary>
	''' Recreated on every query, so a reference kept from an earlier query points to a disposed
	''' table.
	''' </summary>
	Private dtControlla As New DataTable
	''' <summary>
	''' Sorted view over dtControlla; the grid binds to it and the save in FunzioniToolbar iterates
	''' it.
	''' </summary>
	Private dvControlla As New DataView

	''' <summary>
	''' Pending-change flag for the Pagato column, used to ask before unsaved ticks are thrown away.
	''' </summary>
	Private bModifica As Boolean = False

	''' <summary>
	''' Grid definition must come before ConfiguraOggetti, because the layout reads the grid's width
	''' and column captions. The first query runs last, on a fully configured grid.
	''' </summary>
	Private Sub Controlla_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load

		' btnVisualizza is not declared WithEvents, so its handler is attached by hand.
		AddHandler btnVisualizza.Click, AddressOf btnVisualizza_Click

		Visible = False
		ConfigurazioniSoftware.DefinizioneObjStd(Me, "")
		Text = ConfigurazioniSoftware.DescrizioniInLingua(83) & " (" & ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.StandardDescriptions.Versione) & " " & ConfigurazioniSoftware.Constants.Application.Versione & ")"

		With tlbBtnHelp
			.TooltipText = ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.StandardDescriptions.Help) & " (" & ConfigurazioniSoftware.Constants.Key.Help.ToString & ")"
			.Image = ConfigurazioniSoftware.ToolbarImageList("HELP")
		End With
		tlbStandard.MenuBarTab.Buttons.Add(tlbBtnHelp)
		AddHandler tlbBtnHelp.Click, AddressOf tlbBtnHelp_Click

		With tlbBtnSalva
			.TooltipText = ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.StandardDescriptions.Salva) & " (" & ConfigurazioniSoftware.Constants.Key.Salva.ToString & ")"
			.Image = ConfigurazioniSoftware.ToolbarImageList("SALVA")
		End With
		tlbStandard.MenuBarTab.Buttons.Add(tlbBtnSalva)
		AddHandler tlbBtnSalva.Click, AddressOf tlbBtnSalva_Click

		With tlbBtnAbbandona
			.TooltipText = ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.StandardDescriptions.Abbandona) & " (" & ConfigurazioniSoftware.Constants.Key.Abbandona.ToString & ")"
			.Image = ConfigurazioniSoftware.ToolbarImageList("ABBANDONA")
		End With
		tlbStandard.MenuBarTab.Buttons.Add(tlbBtnAbbandona)
		AddHandler tlbBtnAbbandona.Click, AddressOf tlbBtnAbbandona_Click

		With tlbBtnExcel
			.TooltipText = ConfigurazioniSoftware.DescrizioniInLingua(97)
			.Image = ConfigurazioniSoftware.ToolbarImageList("EXCEL")
		End With
		tlbStandard.MenuBarTab.Buttons.Add(tlbBtnExcel)
		AddHandler tlbBtnExcel.Click, AddressOf tlbBtnExcel_Click

		With tlbBtnHome
			.TooltipText = ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.StandardDescriptions.Annulla)
			.Image = ConfigurazioniSoftware.ToolbarImageList("HOME")
		End With
		tlbStandard.MenuBarTab.Buttons.Add(tlbBtnHome)
		' The home button reuses btnAnnulla_Click, which calls Close, so the FormClosing prompt
		' about unsaved changes still applies.
		AddHandler tlbBtnHome.Click, AddressOf btnAnnulla_Click

		Controls.Add(tlbStandard)

		'Crea i Label e i TextBox
		With panelFiltri
			.PosizioneRiga = 1
			Controls.Add(panelFiltri)

			With lblVisualizza
				.IndiceDescrizione = 84
				.PosizioneRiga = 1
				.PosizioneColonna = 1
				panelFiltri.Controls.Add(lblVisualizza)
			End With

			With txtGiorni
				.PosizioneRiga = lblVisualizza.PosizioneRiga
				.PosizioneColonna = lblVisualizza.PosizioneColonna + 1
				.Definisci_Limiti(120, 1, 0)

				' A stored GiorniControllo of 0 means no period was chosen yet, so GiorniGiallo is
				' the starting value. For example, 0 and 7 shows 7, while 15 and 7 shows 15.
				If ConfigurazioniSoftware.CurrentOptions.GiorniControllo = 0 Then
					.Text = ConfigurazioniSoftware.CurrentOptions.GiorniGiallo.ToString
				Else
					.Text = ConfigurazioniSoftware.CurrentOptions.GiorniControllo.ToString
				End If

				panelFiltri.Controls.Add(txtGiorni)
			End With

			With lblGiorni
				.IndiceDescrizione = 85
				.PosizioneRiga = lblVisualizza.PosizioneRiga
				panelFiltri.Controls.Add(lblGiorni)
			End With

			With chkSpesePagate
				' The checkbox sits one row below the day filter, in the label's column.
				.PosizioneRiga = lblVisualizza.PosizioneRiga + 1
				.PosizioneColonna = lblVisualizza.PosizioneColonna
				panelFiltri.Controls.Add(chkSpesePagate)
			End With

			With lblSpesePagate
				.IndiceDescrizione = 86
				.PosizioneRiga = chkSpesePagate.PosizioneRiga
				.AutoSize = False
				panelFiltri.Controls.Add(lblSpesePagate)
			End With

		End With

		With btnVisualizza
			.IndiceDescrizione = 57
			Controls.Add(btnVisualizza)
		End With

		DefinizioneGrid()

		ConfiguraOggetti()

		' The first query sees bModifica still False, so it never prompts.
		btnVisualizza_Click(btnVisualizza, e)

		Visible = True

	End Sub

	Private Sub Controlla_KeyPress(sender As Object, e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress

		' Enter is turned into Tab so that it moves the focus to the next control.
		If e.KeyChar = Chr(Keys.Enter) Then
			SendKeys.Send(vbTab)
		End If

	End Sub

	Private Sub Controlla_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown

		If e.KeyCode = ConfigurazioniSoftware.Constants.Key.Help Then
			If ConfigurazioniSoftware.CurrentOptions.LinguaUtente = "ITALIANO" Then
				ConfigurazioniSoftware.Help_Avvia("Controllo Pagamenti")
			Else
				ConfigurazioniSoftware.Help_Avvia("Payment Check")
			End If
		ElseIf e.KeyCode = ConfigurazioniSoftware.Constants.Key.Salva Then
			FunzioniToolbar("SALVA")
		ElseIf e.KeyCode = ConfigurazioniSoftware.Constants.Key.Abbandona Then
			FunzioniToolbar("ABBANDONA")
		End If

	End Sub

	''' <summary>
	''' Answering No, which is the default button, cancels the close and keeps the unsaved ticks.
	''' Any other path disposes the form.
	''' </summary>
	Private Sub Controlla_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing

		If bModifica Then
			If MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(121) & Environment.NewLine &
												ConfigurazioniSoftware.DescrizioniInLingua(122), ConfigurazioniSoftware.DescrizioniInLingua(123),
												MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = DialogResult.No Then
				e.Cancel = True
				Return
			End If

		End If
		Me.Dispose()

	End Sub

	''' <summary>
	''' Runs after ConfigurazioneStandardOggetti has sized the controls, then positions them. Every
	''' gap is scaled by the screen factor, so a factor of 1.5 turns the 10-pixel gap into 15.
	''' </summary>
	Private Sub ConfiguraOggetti()

		ConfigurazioniSoftware.ConfigurazioneStandardOggetti(Me, Nothing)

		lblGiorni.Left = CInt(txtGiorni.Left + txtGiorni.Width + (10 * ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo))
		' The panel only grows, never shrinks, so that lblGiorni plus its margin fits inside it.
		If panelFiltri.Width < lblGiorni.Left + lblGiorni.Width + (10 * ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo) Then
			panelFiltri.Width = CInt(lblGiorni.Left + lblGiorni.Width + (10 * ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo))
		End If

		lblSpesePagate.Left = CInt(chkSpesePagate.Left + chkSpesePagate.Width + (10 * ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo))
		' AutoSize was turned off at load, so this width stretches the label to the panel's right
		' edge.
		lblSpesePagate.Width = panelFiltri.Width - lblSpesePagate.Left

		btnVisualizza.Top = CInt(panelFiltri.Top + panelFiltri.Height + (20 * ConfigurazioniSoftware.Constants.Screen.Height_FattoreMoltiplicativo))
		With btnVisualizza
			.Width = .Width * 3
		End With
		gridControlla.Top = CInt(btnVisualizza.Top + btnVisualizza.Height + (20 * ConfigurazioniSoftware.Constants.Screen.Height_FattoreMoltiplicativo))

		' Drops the caption's last three characters and appends the currency in brackets. "Importo
		' (X)" becomes "Importo " and then "Importo (EUR)" when Valuta is "EUR". A caption shorter
		' than three characters would make Substring throw.
		gridControlla_colConsuntivo.Caption = gridControlla_colConsuntivo.Caption.Substring(0, gridControlla_colConsuntivo.Caption.Length - 3) & "(" & ConfigurazioniSoftware.CurrentOptions.Valuta & ")"
		gridControlla_colImporto.Caption = gridControlla_colImporto.Caption.Substring(0, gridControlla_colImporto.Caption.Length - 3) & "(" & ConfigurazioniSoftware.CurrentOptions.Valuta & ")"

		' The form takes the wider of the grid and the filter panel plus a margin, and the three
		' blocks are then centred in it.
		Dim nWidth As Integer = gridControlla.Width
		If panelFiltri.Width > nWidth Then
			nWidth = panelFiltri.Width
		End If

		Width = CInt(nWidth + (20 * ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo))
		Height = CInt(gridControlla.Top + gridControlla.Height + (45 * ConfigurazioniSoftware.Constants.Screen.Height_FattoreMoltiplicativo))

		' Example: a form width of 800 and a panel width of 500 give Left = 150.
		panelFiltri.Left = CInt((Width - panelFiltri.Width) / 2)
		btnVisualizza.Left = CInt((Width - btnVisualizza.Width) / 2)
		gridControlla.Left = CInt((Width - gridControlla.Width) / 2)

		tlbStandard.lblOrologio.Left = Width - tlbStandard.lblOrologio.Width
		tlbStandard.lblOrologio.Height = tlbStandard.Height

		CenterToScreen()

	End Sub

	Private Sub btnAnnulla_Click(sender As System.Object, e As System.EventArgs)

		Me.Close()

	End Sub

	''' <summary>
	''' Pagato is the only column left unlocked, so it is the only thing the user can change. Its
	''' value items map the strings "True" and "False" to the ON and OFF check images.
	''' </summary>
	Private Sub DefinizioneGrid()

		Dim TrueValueItem As C1.Win.C1TrueDBGrid.ValueItem = New C1.Win.C1TrueDBGrid.ValueItem
		Dim FalseValueItem As C1.Win.C1TrueDBGrid.ValueItem = New C1.Win.C1TrueDBGrid.ValueItem

		TrueValueItem.Value = True.ToString
		TrueValueItem.DisplayValue = ConfigurazioniSoftware.imlCheck.Images("ON")
		FalseValueItem.Value = False.ToString
		FalseValueItem.DisplayValue = ConfigurazioniSoftware.imlCheck.Images("OFF")

		With gridControlla_colGiorno
			.IndiceDescrizione = 58
			.DataField = "Giorno"
			.Locked = True
		End With
		With gridControlla_colMese
			.IndiceDescrizione = 51
			.DataField = "Mese"
			.MaxLength = 20
			.Locked = True
		End With
		With gridControlla_colCodice
			.DataField = "CodiceSpesa"
			.Locked = True
			.Visibile = False
		End With
		With gridControlla_colSpesa
			.IndiceDescrizione = 60
			.DataField = "Spesa"
			.MaxLength = 40
			.Locked = True
		End With
		With gridControlla_colConsuntivo
			.IndiceDescrizione = 62
			.DataField = "Consuntivo"
			.Definisci_Limiti(999999999, 0, ConfigurazioniSoftware.CurrentOptions.Decimali)
			.NumberFormat = ConfigurazioniSoftware.GetFormatoNumeri
			.Locked = True
			.Visibile = False
		End With
		With gridControlla_colImporto
			.IndiceDescrizione = 766
			.DataField = "Importo"
			.Definisci_Limiti(999999999, 0, ConfigurazioniSoftware.CurrentOptions.Decimali)
			.NumberFormat = ConfigurazioniSoftware.GetFormatoNumeri
			.Locked = True
		End With
		With gridControlla_colPagato
			.IndiceDescrizione = 59
			.DataField = "Pagato"
			.ValueItems.Values.Add(TrueValueItem)
			.ValueItems.Values.Add(FalseValueItem)
		End With
		' The group column has no DataField. Its group rows show a header and a footer with the
		' same text, and the footer carries the Sum of Importo set below.
		With gridControlla_colGroupBy
			.IndiceDescrizione = 818
		End With

		With gridControlla
			.AllowAddNew = False
			.AllowDelete = False
			.MaxRow = 22
			.Columns.Add(gridControlla_colGiorno)
			.Columns.Add(gridControlla_colMese)
			.Columns.Add(gridControlla_colCodice)
			.Columns.Add(gridControlla_colSpesa)
			.Columns.Add(gridControlla_colConsuntivo)
			.Columns.Add(gridControlla_colImporto)
			.Columns.Add(gridControlla_colPagato)
			.Columns.Add(gridControlla_colGroupBy)
			Controls.Add(gridControlla)

			' Group-by view with the drag area hidden, so the user cannot change the grouping.
			.DataView = C1.Win.C1TrueDBGrid.DataViewEnum.GroupBy
			.GroupByAreaVisible = False

			.GroupedColumns.Add(gridControlla_colGroupBy)
			gridControlla_colImporto.Aggregate = C1.Win.C1TrueDBGrid.AggregateEnum.Sum
			gridControlla_colGroupBy.GroupInfo.Position = C1.Win.C1TrueDBGrid.GroupPositionEnum.HeaderAndFooter
			gridControlla_colGroupBy.GroupInfo.FooterText = gridControlla_colGroupBy.GroupInfo.HeaderText

		End With

	End Sub

	''' <summary>
	''' Only button clicks in the Pagato column count as a pending change.
	''' </summary>
	Private Sub gridControlla_ButtonClick(sender As Object, e As C1.Win.C1TrueDBGrid.ColEventArgs) Handles gridControlla.ButtonClick

		If e.Column.DataColumn Is gridControlla_colPagato Then
			bModifica = True
		End If

	End Sub

	''' <summary>
	''' An empty day box does nothing. With unsaved ticks, No keeps the current data, while Yes
	''' discards the ticks and reloads. A changed day count is stored in the options before
	''' querying.
	''' </summary>
	Private Sub btnVisualizza_Click(sender As System.Object, e As System.EventArgs)

		If txtGiorni.Text.Trim.Length = 0 Then Return
		If bModifica = True Then
			If Windows.Forms.MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(121) & System.Environment.NewLine &
												ConfigurazioniSoftware.DescrizioniInLingua(122), ConfigurazioniSoftware.DescrizioniInLingua(123), Windows.Forms.MessageBoxButtons.YesNo, Windows.Forms.MessageBoxIcon.Question,
												Windows.Forms.MessageBoxDefaultButton.Button2) = Windows.Forms.DialogResult.No Then
				Return
			End If
		End If

		Me.Cursor = System.Windows.Forms.Cursors.WaitCursor

		gridControlla.Visible = False

		If Integer.Parse(txtGiorni.Text) <> ConfigurazioniSoftware.CurrentOptions.GiorniControllo Then
			ConfigurazioniSoftware.CurrentOptions.GiorniControllo = Integer.Parse(txtGiorni.Text)
			ConfigurazioniSoftware.CurrentOptions.Save()
		End If

		' Rebuilding the date from year, month and day drops the time, so the window starts at
		' midnight today.
		Dim DataInizio As New Date(Now.Year, Now.Month, Now.Day, New Globalization.GregorianCalendar)
		' Example: today 10 March and 30 days give DataFine 9 April, so months 3 to 4 are loaded.
		' Convert.ToInt16 would fail above 32767.
		Dim DataFine As Date = DateAdd(DateInterval.Day, CDbl(Convert.ToInt16(txtGiorni.Text)), DataInizio)

		' The old view and table are released, and a new table is built with a fresh schema for
		' the rebinding.
		dtControlla.Rows.Clear()
		dtControlla.Columns.Clear()

		dvControlla.Dispose()
		dtControlla.Dispose()
		dtControlla = New DataTable()

		' Besides the grid's DataField columns, ID, Data, Categoria and Allegati are kept in the
		' table so that the save can send them back.
		Dim dtCol As DataColumnCollection = dtControlla.Columns
		dtCol.Add("ID", GetType(Integer))
		dtCol.Add("Data", GetType(DateTime))
		dtCol.Add("Mese", GetType(String))
		dtCol.Add("Giorno", GetType(Short))
		dtCol.Add("CodiceSpesa", GetType(String))
		dtCol.Add("Spesa", GetType(String))
		dtCol.Add("Consuntivo", GetType(Double))
		dtCol.Add("Importo", GetType(Double))
		dtCol.Add("Pagato", GetType(Boolean))
		dtCol.Add("Categoria", GetType(String))
		dtCol.Add("Allegati", GetType(Object))

		'carica tutte le spese comprese nel periodo
		For Each spesa As Configurazioni.SpesaClass In (New Configurazioni.Spese With {.ConfigurazioniSoftware = ConfigurazioniSoftware}).Load(DataInizio.Month, DataInizio.Year, DataFine.Month, DataFine.Year, chkSpesePagate.Checked, True, True)
			If spesa.Data >= DataInizio AndAlso spesa.Data <= DataFine Then
				With dtControlla.Rows.Add()
					.Item("ID") = spesa.ID
					.Item("Data") = spesa.Data
					.Item("Mese") = ConfigurazioniSoftware.FindMonthName(spesa.Data.Month)
					.Item("Giorno") = spesa.Data.Day
					.Item("CodiceSpesa") = spesa.Codice
					.Item("Spesa") = spesa.Descrizione
					.Item("Consuntivo") = spesa.Consuntivo
					' Importo shows the final amount when it is positive, otherwise the planned
					' one. Consuntivo 0 and Preventivo 50 give 50, while Consuntivo 48 gives 48.
					If spesa.Consuntivo > 0 Then
						.Item("Importo") = spesa.Consuntivo
					Else
						.Item("Importo") = spesa.Preventivo
					End If
					.Item("Pagato") = spesa.Pagato
					.Item("Categoria") = spesa.Categoria
					.Item("Allegati") = spesa.Allegati

				End With
			End If
		Next

		' Rows are ordered by Data ascending within the grid.
		dvControlla = New DataView(dtControlla, String.Empty, "Data", DataViewRowState.CurrentRows)
		gridControlla.SetDataBinding(dvControlla, String.Empty, True)
		' Expands the first group row after binding.
		gridControlla.ExpandGroupRow(0)

		gridControlla.Visible = True
		' A fresh load has nothing pending, so the flag is reset here.
		bModifica = False
		Me.Cursor = System.Windows.Forms.Cursors.Default

	End Sub

	Private Sub tlbBtnHelp_Click(sender As Object, e As EventArgs)
		If ConfigurazioniSoftware.CurrentOptions.LinguaUtente = "ITALIANO" Then
			ConfigurazioniSoftware.Help_Avvia("Controllo Pagamenti")
		Else
			ConfigurazioniSoftware.Help_Avvia("Payment Check")
		End If
	End Sub

	Private Sub tlbBtnSalva_Click(sender As Object, e As EventArgs)
		FunzioniToolbar("SALVA")
	End Sub

	Private Sub tlbBtnAbbandona_Click(sender As Object, e As EventArgs)
		FunzioniToolbar("ABBANDONA")
	End Sub

	''' <summary>
	''' The form is hidden while the modal export runs. The live grid is handed over, so the export
	''' follows its current grouping and binding.
	''' </summary>
	Private Sub tlbBtnExcel_Click(sender As Object, e As EventArgs)

		Dim FormExcel As New Excel.ExportGrid
		Visible = False
		FormExcel.ConfigurazioniSoftware = ConfigurazioniSoftware
		FormExcel.GridToExport = gridControlla
		FormExcel.ShowDialog()
		Visible = True

	End Sub

	''' <summary>
	''' SALVA turns every row of dvControlla, changed or not, into a SpesaClass and passes the whole
	''' list to Spese.Save. ABBANDONA reloads and discards the edits.
	''' </summary>
	Private Sub FunzioniToolbar(ByVal CodiceFunzione As String)

		Select Case CodiceFunzione
			Case "SALVA"       'Salva le modifiche

				Me.Cursor = System.Windows.Forms.Cursors.WaitCursor

				Dim DatiSpesa As New Configurazioni.Spese
				DatiSpesa.ConfigurazioniSoftware = ConfigurazioniSoftware

				Dim ElencoSpese As New List(Of Configurazioni.SpesaClass)
				For Each rowGrid As DataRowView In dvControlla
					Dim spesa As New Configurazioni.SpesaClass
					With spesa
						If rowGrid.Item("ID") IsNot DBNull.Value Then
							.ID = rowGrid.Item("ID")
						End If
						' The time part is dropped. DataOld equals Data because this form never
						' changes a date.
						.Data = New Date(CDate(rowGrid.Item("Data")).Year, CDate(rowGrid.Item("Data")).Month, CDate(rowGrid.Item("Data")).Day, New Globalization.GregorianCalendar)
						.DataOld = .Data

						If rowGrid.Item("CodiceSpesa") IsNot DBNull.Value Then
							.Codice = rowGrid.Item("CodiceSpesa")
						End If
						If rowGrid.Item("Spesa") IsNot DBNull.Value Then
							.Descrizione = rowGrid.Item("Spesa").ToString
						End If
						If rowGrid.Item("Consuntivo") IsNot DBNull.Value Then
							.Consuntivo = CDbl(rowGrid.Item("Consuntivo"))
						End If
						If rowGrid.Item("Pagato") IsNot DBNull.Value Then
							.Pagato = CBool(rowGrid.Item("Pagato"))
						End If
						.Categoria = rowGrid.Item("Categoria").ToString
						' Allegati is passed through as the same object that was loaded, only when
						' it is present.
						If rowGrid.Item("Allegati") IsNot DBNull.Value Then .Allegati = rowGrid.Item("Allegati")

					End With

					ElencoSpese.Add(spesa)

				Next
				DatiSpesa.Save(ElencoSpese)

				DatiSpesa = Nothing

				' After the save, the grid matches the stored data, so closing or reloading no
				' longer prompts.
				bModifica = False
				Me.Cursor = System.Windows.Forms.Cursors.Default

			Case "ABBANDONA"    'Non salva le modifiche

				Me.Cursor = System.Windows.Forms.Cursors.WaitCursor
				' Cleared before the reload so that btnVisualizza_Click does not ask again. It
				' ignores its EventArgs, so passing Nothing is harmless.
				bModifica = False
				btnVisualizza_Click(btnVisualizza, Nothing)
				Me.Cursor = System.Windows.Forms.Cursors.Default
		End Select

	End Sub
End Class
