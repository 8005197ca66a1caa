' Builds the whole management form in code when it loads, covering income and expense entries by
' month. Form_Load first hooks the grid, combo and button events, then creates the toolbar, the
' archive and month/year filters, the two entry tables, and the totals panels. Controls are placed
' on a row/column grid through PosizioneRiga and PosizioneColonna. Three calls are made in a fixed
' order: DefinizioneGrid once the income and expense panels exist, ConfiguraOggetti once every
' control is added, and finally btnVisualizza_Click to fill the grids and totals. The form stays
' hidden until all of this finishes.
#Region " Imports "

Imports DevComponents.DotNetBar

#End Region

Partial Public Class Gestione
	Inherits Configurazioni.MyForm


#Region " Form "

	''' <summary>
	''' Order matters here. Handlers are attached before any combo is filled, so their change events
	''' already fire during load. The shared configuration is handed to the helpers before
	''' GestioneArchivi.Load is called. lblEntrate gets its font before the other captions copy it.
	''' The grids are defined before panels read their rows. The form is shown only after the first
	''' load of data.
	''' </summary>
	Private Sub Form_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

		' Every grid and filter handler is attached with AddHandler at the start of the method.
		' Setting DataSource, SelectedValue or SelectedIndex on the combos further down therefore
		' already runs their change handlers during load.
		AddHandler gridGestione.BeforeColUpdate, AddressOf gridGestione_BeforeColUpdate
		AddHandler gridGestione.AfterColUpdate, AddressOf gridGestione_AfterColUpdate
		AddHandler gridGestione.ButtonClick, AddressOf gridGestione_ButtonClick
		AddHandler gridGestione.KeyPress, AddressOf gridGestione_KeyPress
		AddHandler gridGestione.KeyDown, AddressOf gridGestione_KeyDown
		AddHandler gridGestione.FetchCellTips, AddressOf gridGestione_FetchCellTips

		AddHandler gridEntrate.BeforeColUpdate, AddressOf gridEntrate_BeforeColUpdate
		AddHandler gridEntrate.AfterColUpdate, AddressOf gridEntrate_AfterColUpdate
		AddHandler gridEntrate.ButtonClick, AddressOf gridEntrate_ButtonClick
		AddHandler gridEntrate.KeyPress, AddressOf gridEntrate_KeyPress
		AddHandler gridEntrate.KeyDown, AddressOf gridEntrate_KeyDown
		AddHandler gridEntrate.FetchCellTips, AddressOf gridEntrate_FetchCellTips

		AddHandler cmbArchivioCorrente.SelectedValueChanged, AddressOf cmbArchivioCorrente_SelectedValueChanged
		AddHandler cmbAnno.SelectedIndexChanged, AddressOf cmbAnno_SelectedIndexChanged
		AddHandler cmbMese.SelectedIndexChanged, AddressOf cmbMese_SelectedIndexChanged
		AddHandler btnPreviousMonth.Click, AddressOf btnPreviousMonth_Click
		AddHandler btnNextMonth.Click, AddressOf btnNextMonth_Click
		AddHandler btnVisualizza.Click, AddressOf btnVisualizza_Click
		AddHandler btnAltriSaldi.Click, AddressOf btnAltriSaldi_Click
		AddHandler btnAnnulla.Click, AddressOf btnAnnulla_Click

		' Keeps the form hidden while controls are built and placed. It becomes visible again only
		' after btnVisualizza_Click has loaded the first month.
		Me.Visible = False

		ConfigurazioniSoftware.DefinizioneObjStd(Me)

		' The title is description 56 followed by the version caption and the application version
		' in parentheses.
		Me.Text = ConfigurazioniSoftware.DescrizioniInLingua(56) & " (" & ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.StandardDescriptions.Versione) & " " & ConfigurazioniSoftware.Constants.Application.Versione & ")"

		' Every helper shares the form's own ConfigurazioniSoftware instance. This must happen
		' before GestioneArchivi.Load fills the archive combo further down.
		GestioneSpeseUtilizzate.ConfigurazioniSoftware = ConfigurazioniSoftware
		GestioneEntrateUtilizzate.ConfigurazioniSoftware = ConfigurazioniSoftware
		GestioneCategorieSpeseUtilizzate.ConfigurazioniSoftware = ConfigurazioniSoftware
		GestioneCategorieEntrateUtilizzate.ConfigurazioniSoftware = ConfigurazioniSoftware
		GestioneArchivi.ConfigurazioniSoftware = ConfigurazioniSoftware

		Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Sizable

		' Width is 95 percent of the screen width. The Double result is converted implicitly to
		' the Integer width, so a 1920-pixel screen gives 1824.
		Me.Width = My.Computer.Screen.Bounds.Width * 0.95

		' costanti

		vItemNoImg.Value = VariantType.Null.ToString
		' Each vItem pairs the string form of a cell value with the image shown for it. A Nothing
		' DisplayValue leaves that state blank. vItemTrue and vItemLock both use the text "True"
		' but carry different images, so each pair set belongs to a different column.
		vItemNoImg.DisplayValue = Nothing
		vItemTrue.Value = True.ToString
		vItemTrue.DisplayValue = ConfigurazioniSoftware.imlCheck.Images("ON")
		vItemFalse.Value = False.ToString
		vItemFalse.DisplayValue = ConfigurazioniSoftware.imlCheck.Images("OFF")
		vItemLock.Value = True.ToString
		vItemLock.DisplayValue = ConfigurazioniSoftware.imlStandard.Images("LOCK")
		vItemNoLock.Value = False.ToString
		vItemNoLock.DisplayValue = Nothing
		vItemImposta.Value = True.ToString
		vItemImposta.DisplayValue = ConfigurazioniSoftware.imlStandard.Images("IMPOSTA")
		vItemNoImposta.Value = False.ToString
		vItemNoImposta.DisplayValue = Nothing
		vItemHasAllegati.Value = True.ToString
		vItemHasAllegati.DisplayValue = ConfigurazioniSoftware.imlStandard.Images("ATTACHWD")
		vItemNoAllegati.Value = False.ToString
		' The no-attachments state still shows the ATTACH image, so that column always displays an
		' icon; HasAllegati switches it to ATTACHWD.
		vItemNoAllegati.DisplayValue = ConfigurazioniSoftware.imlStandard.Images("ATTACH")

		' toolbar

		tlbBtnHelp.TooltipText = ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.StandardDescriptions.Help) & " (" & ConfigurazioniSoftware.Constants.Key.Help.ToString & ")"
		' Help, Salva and Abbandona tooltips append the name of their shortcut key in parentheses;
		' the later buttons show only the caption. All buttons are added to the same MenuBarTab,
		' one after another.
		tlbBtnHelp.Image = ConfigurazioniSoftware.ToolbarImageList("HELP")
		tlbStandard.MenuBarTab.Buttons.Add(tlbBtnHelp)
		AddHandler tlbBtnHelp.Click, AddressOf tlbBtnHelp_Click

		tlbBtnSalva.TooltipText = ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.StandardDescriptions.Salva) & " (" & ConfigurazioniSoftware.Constants.Key.Salva.ToString & ")"
		tlbBtnSalva.Image = ConfigurazioniSoftware.ToolbarImageList("SALVA")
		tlbStandard.MenuBarTab.Buttons.Add(tlbBtnSalva)
		AddHandler tlbBtnSalva.Click, AddressOf tlbBtnSalva_Click

		tlbBtnAbbandona.TooltipText = ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.StandardDescriptions.Abbandona) & " (" & ConfigurazioniSoftware.Constants.Key.Abbandona.ToString & ")"
		tlbBtnAbbandona.Image = ConfigurazioniSoftware.ToolbarImageList("ABBANDONA")
		tlbStandard.MenuBarTab.Buttons.Add(tlbBtnAbbandona)
		AddHandler tlbBtnAbbandona.Click, AddressOf tlbBtnAbbandona_Click

		tlbBtnVideo.TooltipText = ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.StandardDescriptions.Video)
		tlbBtnVideo.Image = ConfigurazioniSoftware.ToolbarImageList("VIDEO")
		tlbStandard.MenuBarTab.Buttons.Add(tlbBtnVideo)
		AddHandler tlbBtnVideo.Click, AddressOf tlbBtnVideo_Click

		tlbBtnStampa.TooltipText = ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.StandardDescriptions.Stampa)
		tlbBtnStampa.Image = ConfigurazioniSoftware.ToolbarImageList("STAMPA")
		tlbStandard.MenuBarTab.Buttons.Add(tlbBtnStampa)
		AddHandler tlbBtnStampa.Click, AddressOf tlbBtnStampa_Click

		tlbBtnExcel.TooltipText = ConfigurazioniSoftware.DescrizioniInLingua(97)
		tlbBtnExcel.Image = ConfigurazioniSoftware.ToolbarImageList("EXCEL")
		tlbStandard.MenuBarTab.Buttons.Add(tlbBtnExcel)
		AddHandler tlbBtnExcel.Click, AddressOf tlbBtnExcel_Click

		tlbBtnOpzioni.TooltipText = ConfigurazioniSoftware.DescrizioniInLingua(16)
		tlbBtnOpzioni.Image = ConfigurazioniSoftware.ToolbarImageList("OPZIONI")
		tlbStandard.MenuBarTab.Buttons.Add(tlbBtnOpzioni)
		AddHandler tlbBtnOpzioni.Click, AddressOf tlbBtnOpzioni_Click

		tlbBtnHome.TooltipText = ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.StandardDescriptions.Annulla)
		tlbBtnHome.Image = ConfigurazioniSoftware.ToolbarImageList("HOME")
		tlbStandard.MenuBarTab.Buttons.Add(tlbBtnHome)
		' The home button reuses btnAnnulla_Click, so it does exactly what the Annulla button
		' does, and its tooltip uses the Annulla caption.
		AddHandler tlbBtnHome.Click, AddressOf btnAnnulla_Click

		Me.Controls.Add(tlbStandard)

		' archivio 

		panelArchivio.PosizioneRiga = 1
		Me.Controls.Add(panelArchivio)

		lblArchivioCorrente.IndiceDescrizione = 753
		lblArchivioCorrente.PosizioneRiga = 1
		lblArchivioCorrente.PosizioneColonna = 1
		panelArchivio.Controls.Add(lblArchivioCorrente)

		' Only the layout and DropDownList style are set before the combo joins the panel; the
		' binding follows once it is added.
		With cmbArchivioCorrente
			.PosizioneRiga = lblArchivioCorrente.PosizioneRiga
			.PosizioneColonna = lblArchivioCorrente.PosizioneColonna + 1
			.DropDownStyle = ComboBoxStyle.DropDownList
		End With
		panelArchivio.Controls.Add(cmbArchivioCorrente)
		With cmbArchivioCorrente
			' ValueMember and DisplayMember are set before DataSource so the list binds with ID
			' and Descrizione right away. SelectedValue comes last because it needs the bound
			' list. With the handler already attached, this selection can raise
			' cmbArchivioCorrente_SelectedValueChanged during load.
			.ValueMember = "ID"
			.DisplayMember = "Descrizione"
			.DataSource = GestioneArchivi.Load(True, False)
			.SelectedValue = ConfigurazioniSoftware.CurrentArchiveID
		End With

		' filtri 

		panelFiltri.PosizioneRiga = panelArchivio.PosizioneRiga
		Me.Controls.Add(panelFiltri)

		lblMese.IndiceDescrizione = 51
		lblMese.PosizioneRiga = 1
		lblMese.PosizioneColonna = 1
		panelFiltri.Controls.Add(lblMese)

		With btnPreviousMonth
			.PosizioneRiga = lblMese.PosizioneRiga
			.PosizioneColonna = lblMese.PosizioneColonna + 1
			' Both arrow buttons are square, with side equal to the month label's height, and the
			' next-month button copies the previous-month button's size.
			.Height = lblMese.Height
			.Width = lblMese.Height
			.Image = ConfigurazioniSoftware.imlStandard.Images("PRIMO")
		End With
		panelFiltri.Controls.Add(btnPreviousMonth)

		With cmbMese
			.PosizioneRiga = lblMese.PosizioneRiga
			.PosizioneColonna = btnPreviousMonth.PosizioneColonna + 1
			.DropDownStyle = ComboBoxStyle.DropDownList
		End With
		panelFiltri.Controls.Add(cmbMese)
		With cmbMese
			.ValueMember = "ID"
			.DisplayMember = "Descrizione"
			.DataSource = ConfigurazioniSoftware.GlobalMesi
			' Selects the entry whose ID equals today's month number, which raises
			' cmbMese_SelectedIndexChanged through the handler attached above.
			.SelectedValue = Now.Date.Month
		End With

		With btnNextMonth
			.PosizioneRiga = lblMese.PosizioneRiga
			.PosizioneColonna = cmbMese.PosizioneColonna + 1
			.Height = btnPreviousMonth.Height
			.Width = btnPreviousMonth.Height
			.Image = ConfigurazioniSoftware.imlStandard.Images("ULTIMO")
		End With
		panelFiltri.Controls.Add(btnNextMonth)

		lblAnno.IndiceDescrizione = 52
		lblAnno.PosizioneRiga = lblMese.PosizioneRiga
		lblAnno.PosizioneColonna = btnNextMonth.PosizioneColonna + 1
		panelFiltri.Controls.Add(lblAnno)

		With cmbAnno
			.PosizioneRiga = lblAnno.PosizioneRiga
			.PosizioneColonna = lblAnno.PosizioneColonna + 1
			' The year box accepts at most four characters and is 5 percent of the screen width
			' wide.
			.Definisci_MaxLength(4)
			.Width = My.Computer.Screen.Bounds.Width * 0.05

			' Riga holds the list index of the current year once it has been added, and stays -1
			' until then.
			Dim Riga As Integer = -1
			For Each Anno As Integer In ConfigurazioniSoftware.GetAnniDefiniti
				' The current year is inserted just before the first defined year that is later,
				' but only once. With current year Y and defined years Y-2, Y-1, Y+2, the list
				' becomes Y-2, Y-1, Y, Y+2 and Riga is 2. The result is in ascending order only
				' when GetAnniDefiniti yields years in ascending order.
				If Anno = Now.Date.Year Then
					.Items.Add(Now.Date.Year.ToString)
					Riga = .Items.Count - 1
				ElseIf Anno > Now.Date.Year AndAlso Riga = -1 Then
					.Items.Add(Now.Date.Year.ToString)
					Riga = .Items.Count - 1
					.Items.Add(Anno.ToString)
				Else
					.Items.Add(Anno.ToString)
				End If
			Next

			' If no defined year is equal to or later than the current year, the current year is
			' appended as the last item and selected. For defined years Y-3 and Y-1 this gives
			' Y-3, Y-1, Y.
			If Riga >= 0 Then
				.SelectedIndex = Riga
			Else
				.Items.Add(Now.Date.Year.ToString)
				.SelectedIndex = .Items.Count - 1
			End If

			' At least the current year is in the list by now, so the last item always exists and
			' parses. If that last item is earlier than next year, next year is appended. In the
			' Y-3, Y-1, Y case this adds Y+1, while a list ending at Y+2 is left as it is.
			If Integer.Parse(.Items.Item(.Items.Count - 1).ToString) < Now.Date.Year + 1 Then
				.Items.Add((Now.Date.Year + 1).ToString)
			End If

		End With
		panelFiltri.Controls.Add(cmbAnno)

		With btnVisualizza
			.IndiceDescrizione = 57
			.PosizioneRiga = panelFiltri.PosizioneRiga
		End With
		Me.Controls.Add(btnVisualizza)

		' dt

		With dtGestione.Columns

			' Both tables get fifteen columns in the same order, and differ only in the code, name
			' and paid/collected column names. Allegati is typed Object, while HasAllegati holds
			' the flag behind the attachment icon.
			.Add("ID", GetType(Integer))
			.Add("Lock", GetType(Boolean))
			.Add("Imposta", GetType(Boolean))
			.Add("GiornoOld", GetType(Integer))
			.Add("Giorno", GetType(Integer))
			.Add("CodiceSpesa", GetType(Integer))
			.Add("Spesa", GetType(String))
			.Add("Categoria", GetType(String))
			.Add("Preventivo", GetType(Double))
			.Add("Consuntivo", GetType(Double))
			.Add("Pagato", GetType(Boolean))
			.Add("Allegati", GetType(Object))
			.Add("HasAllegati", GetType(Boolean))
			.Add("Elimina", GetType(Boolean))
			.Add("LastRow", GetType(Boolean))

		End With

		With dtEntrate.Columns

			.Add("ID", GetType(Integer))
			.Add("Lock", GetType(Boolean))
			.Add("Imposta", GetType(Boolean))
			.Add("GiornoOld", GetType(Integer))
			.Add("Giorno", GetType(Integer))
			.Add("CodiceEntrata", GetType(Integer))
			.Add("Entrata", GetType(String))
			.Add("Categoria", GetType(String))
			.Add("Preventivo", GetType(Double))
			.Add("Consuntivo", GetType(Double))
			.Add("IsIncassata", GetType(Boolean))
			.Add("Allegati", GetType(Object))
			.Add("HasAllegati", GetType(Boolean))
			.Add("Elimina", GetType(Boolean))
			.Add("LastRow", GetType(Boolean))

		End With

		With lblEntrate
			.AutoSize = True
			.IsMultiLine = False
			' Font size and label height scale by Height_FattoreMoltiplicativo; with a factor of
			' 1.25 the 12-point font becomes 15 points. Every later caption and total copies
			' lblEntrate.Font, so this label has to be configured first.
			.Font = New Font("Trebuchet MS", 12 * ConfigurazioniSoftware.Constants.Screen.Height_FattoreMoltiplicativo, FontStyle.Regular, GraphicsUnit.Point)
			.BackgroundStyle.TextColor = Color.Green
			.IndiceDescrizione = 760
			.Height *= ConfigurazioniSoftware.Constants.Screen.Height_FattoreMoltiplicativo
			.BackgroundStyle.TextAlignment = eStyleTextAlignment.Center
		End With
		Me.Controls.Add(lblEntrate)

		With lblSpese
			.AutoSize = True
			.IsMultiLine = False
			.Font = lblEntrate.Font
			.BackgroundStyle.TextColor = Color.Red
			.IndiceDescrizione = 761
			.Height *= ConfigurazioniSoftware.Constants.Screen.Height_FattoreMoltiplicativo
			.BackgroundStyle.TextAlignment = eStyleTextAlignment.Center
		End With
		Me.Controls.Add(lblSpese)

		With panelEntrate
			' The income panel sits on the row after btnVisualizza, the expense panel on the row
			' after that, and the yearly summary panel follows the expense panel.
			.PosizioneRiga = btnVisualizza.PosizioneRiga + 1
		End With
		Me.Controls.Add(panelEntrate)

		With panelSpese
			.PosizioneRiga = panelEntrate.PosizioneRiga + 1
		End With
		Me.Controls.Add(panelSpese)

		' DefinizioneGrid runs after both section panels are added and before the totals panels.
		' Those panels take their row from gridEntrate and gridGestione as PosizioneRiga plus one.
		DefinizioneGrid()

		'definizione panel entrate mensili
		panelEntrateMensili.PosizioneRiga = gridEntrate.PosizioneRiga + 1
		panelEntrate.Controls.Add(panelEntrateMensili)

		With lblTotaleEntrate
			.PosizioneRiga = 1
			.PosizioneColonna = 1
			' Monthly captions end with only the currency from CurrentOptions.Valuta in
			' parentheses. The yearly captions also carry a date range.
			.Text = ConfigurazioniSoftware.DescrizioniInLingua(718) & " (" & ConfigurazioniSoftware.CurrentOptions.Valuta & ")"
			.Font = lblEntrate.Font
			.AutoSize = True
			.IsMultiLine = False
		End With
		panelEntrateMensili.Controls.Add(lblTotaleEntrate)

		With txtTotaleEntrate
			.PosizioneRiga = lblTotaleEntrate.PosizioneRiga
			.PosizioneColonna = lblTotaleEntrate.PosizioneColonna + 1
			.AutoSize = False
			.Text = txtTotaleEntrateAnnuali.Text
			.Font = lblEntrate.Font
			' Total income boxes use green text and expense boxes red, matching the lblEntrate and
			' lblSpese headings. Paid and collected boxes keep the default color, and every value
			' is right-aligned with eStyleTextAlignment.Far.
			.BackgroundStyle.TextColor = Color.Green
			.BackgroundStyle.TextAlignment = eStyleTextAlignment.Far
		End With
		panelEntrateMensili.Controls.Add(txtTotaleEntrate)

		With lblTotaleIncassato
			.PosizioneRiga = lblTotaleEntrate.PosizioneRiga + 1
			.PosizioneColonna = lblTotaleIncassato.PosizioneColonna + 1
			.Text = ConfigurazioniSoftware.DescrizioniInLingua(815) & " (" & ConfigurazioniSoftware.CurrentOptions.Valuta & ")"
			.Font = lblEntrate.Font
			.AutoSize = True
			.IsMultiLine = False
		End With
		panelEntrateMensili.Controls.Add(lblTotaleIncassato)

		With txtTotaleIncassato
			.PosizioneRiga = lblTotaleIncassato.PosizioneRiga
			.PosizioneColonna = lblTotaleIncassato.PosizioneColonna + 1
			.AutoSize = False
			.Font = lblEntrate.Font
			.Text = txtTotaleEntrateAnnuali.Text
			.BackgroundStyle.TextAlignment = eStyleTextAlignment.Far
		End With
		panelEntrateMensili.Controls.Add(txtTotaleIncassato)


		'definizione panel entrate totali
		panelEntrateTotali.PosizioneRiga = gridEntrate.PosizioneRiga + 1
		panelEntrate.Controls.Add(panelEntrateTotali)

		With lblTotaleEntrateAnnuali
			.PosizioneRiga = 1
			.PosizioneColonna = 1
			.Font = lblEntrate.Font
			.AutoSize = True
			.IsMultiLine = False
			' Today's date fills both date slots until VisualizzaSituazioneAnnoInCorso writes the
			' period of the month shown into this and the other yearly captions.
			.Text = ConfigurazioniSoftware.DescrizioniInLingua(777) & " " & ConfigurazioniSoftware.DescrizioniInLingua(775) & " " & Now.Date.ToShortDateString & " " &
			   ConfigurazioniSoftware.DescrizioniInLingua(776) & " " & Now.Date.ToShortDateString & " (" & ConfigurazioniSoftware.CurrentOptions.Valuta & ")"
			.BackgroundStyle.TextAlignment = eStyleTextAlignment.Center
		End With
		panelEntrateTotali.Controls.Add(lblTotaleEntrateAnnuali)

		With txtTotaleEntrateAnnuali
			.PosizioneRiga = lblTotaleEntrateAnnuali.PosizioneRiga
			.PosizioneColonna = lblTotaleEntrateAnnuali.PosizioneColonna + 1
			.AutoSize = False
			.Font = lblEntrate.Font
			.BackgroundStyle.TextColor = Color.Green
			.BackgroundStyle.TextAlignment = eStyleTextAlignment.Far
		End With
		panelEntrateTotali.Controls.Add(txtTotaleEntrateAnnuali)

		With lblTotaleIncassatoAnnuale
			.PosizioneRiga = lblTotaleEntrateAnnuali.PosizioneRiga + 1
			.PosizioneColonna = lblTotaleEntrateAnnuali.PosizioneColonna
			.Font = lblEntrate.Font
			.Text = ConfigurazioniSoftware.DescrizioniInLingua(814) & " " & ConfigurazioniSoftware.DescrizioniInLingua(775) & " " & Now.Date.ToShortDateString & " " &
				ConfigurazioniSoftware.DescrizioniInLingua(776) & " " & Now.Date.ToShortDateString & " (" & ConfigurazioniSoftware.CurrentOptions.Valuta & ")"
			.AutoSize = True
			.IsMultiLine = False
		End With
		panelEntrateTotali.Controls.Add(lblTotaleIncassatoAnnuale)

		With txtTotaleIncassatoAnnuale
			.PosizioneRiga = lblTotaleIncassatoAnnuale.PosizioneRiga
			.PosizioneColonna = lblTotaleIncassatoAnnuale.PosizioneColonna + 1
			.Text = txtTotaleEntrateAnnuali.Text
			.AutoSize = False
			.Font = lblEntrate.Font
			.BackgroundStyle.TextAlignment = eStyleTextAlignment.Far
		End With
		panelEntrateTotali.Controls.Add(txtTotaleIncassatoAnnuale)

		'definizione panel spese mensili
		panelSpeseMensili.PosizioneRiga = gridGestione.PosizioneRiga + 1
		panelSpese.Controls.Add(panelSpeseMensili)

		With lblTotaleMensile
			.PosizioneRiga = 1
			.PosizioneColonna = 1
			.Text = ConfigurazioniSoftware.DescrizioniInLingua(79) & " (" & ConfigurazioniSoftware.CurrentOptions.Valuta & ")"
			.Font = lblEntrate.Font
			.AutoSize = True
			.IsMultiLine = False
		End With
		panelSpeseMensili.Controls.Add(lblTotaleMensile)

		With txtTotaleMensile
			.PosizioneRiga = lblTotaleMensile.PosizioneRiga
			.PosizioneColonna = lblTotaleMensile.PosizioneColonna + 1
			.AutoSize = False
			.Font = lblEntrate.Font
			.BackgroundStyle.TextColor = Color.Red
			.BackgroundStyle.TextAlignment = eStyleTextAlignment.Far
			.Text = txtTotaleEntrateAnnuali.Text
		End With
		panelSpeseMensili.Controls.Add(txtTotaleMensile)

		With lblTotalePagato
			.PosizioneRiga = lblTotaleMensile.PosizioneRiga + 1
			.PosizioneColonna = 1
			.Text = ConfigurazioniSoftware.DescrizioniInLingua(80) & " (" & ConfigurazioniSoftware.CurrentOptions.Valuta & ")"
			.Font = lblEntrate.Font
			.AutoSize = True
			.IsMultiLine = False
		End With
		panelSpeseMensili.Controls.Add(lblTotalePagato)

		With txtTotalePagato
			.PosizioneRiga = lblTotalePagato.PosizioneRiga
			.PosizioneColonna = lblTotalePagato.PosizioneColonna + 1
			.AutoSize = False
			.Font = lblEntrate.Font
			.BackgroundStyle.TextAlignment = eStyleTextAlignment.Far
			.Text = txtTotaleEntrateAnnuali.Text
		End With
		panelSpeseMensili.Controls.Add(txtTotalePagato)


		'definizione panel spese totali
		panelSpeseTotali.PosizioneRiga = gridGestione.PosizioneRiga + 1
		panelSpese.Controls.Add(panelSpeseTotali)

		With lblTotaleSpeseAnnuali
			.PosizioneRiga = 1
			.PosizioneColonna = 1
			.Font = lblEntrate.Font
			.Text = ConfigurazioniSoftware.DescrizioniInLingua(778) & " " & ConfigurazioniSoftware.DescrizioniInLingua(775) & " " & Now.Date.ToShortDateString & " " &
				ConfigurazioniSoftware.DescrizioniInLingua(776) & " " & Now.Date.ToShortDateString & " (" & ConfigurazioniSoftware.CurrentOptions.Valuta & ")"
			.AutoSize = True
			.IsMultiLine = False
		End With
		panelSpeseTotali.Controls.Add(lblTotaleSpeseAnnuali)

		With txtTotaleSpeseAnnuali
			.PosizioneRiga = lblTotaleSpeseAnnuali.PosizioneRiga
			.PosizioneColonna = lblTotaleSpeseAnnuali.PosizioneColonna + 1
			.AutoSize = False
			.Font = lblEntrate.Font
			.Text = txtTotaleEntrateAnnuali.Text
			.BackgroundStyle.TextColor = Color.Red
			.BackgroundStyle.TextAlignment = eStyleTextAlignment.Far
		End With
		panelSpeseTotali.Controls.Add(txtTotaleSpeseAnnuali)

		With lblTotalePagatoAnnuale
			.PosizioneRiga = lblTotaleSpeseAnnuali.PosizioneRiga + 1
			.PosizioneColonna = lblTotaleSpeseAnnuali.PosizioneColonna
			.Font = lblEntrate.Font
			.AutoSize = True
			.IsMultiLine = False
			.Text = ConfigurazioniSoftware.DescrizioniInLingua(779) & " " & ConfigurazioniSoftware.DescrizioniInLingua(775) & " " & Now.Date.ToShortDateString & " " &
				ConfigurazioniSoftware.DescrizioniInLingua(776) & " " & Now.Date.ToShortDateString & " (" & ConfigurazioniSoftware.CurrentOptions.Valuta & ")"
		End With
		panelSpeseTotali.Controls.Add(lblTotalePagatoAnnuale)

		With txtTotalePagatoAnnuale
			.PosizioneRiga = lblTotalePagatoAnnuale.PosizioneRiga
			.PosizioneColonna = lblTotalePagatoAnnuale.PosizioneColonna + 1
			.AutoSize = False
			.Font = lblEntrate.Font
			.Text = txtTotaleEntrateAnnuali.Text
			.BackgroundStyle.TextAlignment = eStyleTextAlignment.Far
		End With
		panelSpeseTotali.Controls.Add(txtTotalePagatoAnnuale)

		' definizione panel situazione annuale 
		panelSituazioneAnnuale.PosizioneRiga = panelSpese.PosizioneRiga + 1
		Me.Controls.Add(panelSituazioneAnnuale)

		With lblSituazioneAnnuale
			.PosizioneRiga = 1
			.PosizioneColonna = 1
			.Text = ConfigurazioniSoftware.DescrizioniInLingua(780) & " " & ConfigurazioniSoftware.DescrizioniInLingua(775) & " " & Now.Date.ToShortDateString & " " &
				ConfigurazioniSoftware.DescrizioniInLingua(776) & " " & Now.Date.ToShortDateString & " (" & ConfigurazioniSoftware.CurrentOptions.Valuta & ")"
			.Font = lblEntrate.Font
			.AutoSize = True
			.IsMultiLine = False
		End With
		panelSituazioneAnnuale.Controls.Add(lblSituazioneAnnuale)

		With txtSituazioneAnnuale
			.PosizioneRiga = lblSituazioneAnnuale.PosizioneRiga
			.PosizioneColonna = lblSituazioneAnnuale.PosizioneColonna + 1
			.AutoSize = True
			.Font = lblEntrate.Font
			.BackgroundStyle.TextAlignment = eStyleTextAlignment.Far
			.Text = txtTotaleEntrateAnnuali.Text
		End With
		panelSituazioneAnnuale.Controls.Add(txtSituazioneAnnuale)

		With lblSituazioneAnnualeReale
			.PosizioneRiga = lblSituazioneAnnuale.PosizioneRiga + 1
			.PosizioneColonna = lblSituazioneAnnuale.PosizioneColonna
			.Text = ConfigurazioniSoftware.DescrizioniInLingua(816) & " " & ConfigurazioniSoftware.DescrizioniInLingua(775) & " " & Now.Date.ToShortDateString & " " &
				ConfigurazioniSoftware.DescrizioniInLingua(776) & " " & Now.Date.ToShortDateString & " (" & ConfigurazioniSoftware.CurrentOptions.Valuta & ")"
			.Font = lblEntrate.Font
			.AutoSize = True
			.IsMultiLine = False
		End With
		panelSituazioneAnnuale.Controls.Add(lblSituazioneAnnualeReale)

		With txtSituazioneAnnualeReale
			.PosizioneRiga = lblSituazioneAnnualeReale.PosizioneRiga
			.PosizioneColonna = lblSituazioneAnnualeReale.PosizioneColonna + 1
			.AutoSize = True
			.Font = lblEntrate.Font
			.BackgroundStyle.TextAlignment = eStyleTextAlignment.Far
			.Text = txtTotaleEntrateAnnuali.Text
		End With
		panelSituazioneAnnuale.Controls.Add(txtSituazioneAnnualeReale)

		With lblSituazioneAttualeReale
			.PosizioneRiga = lblSituazioneAnnualeReale.PosizioneRiga + 1
			.PosizioneColonna = lblSituazioneAnnuale.PosizioneColonna
			.Text = ConfigurazioniSoftware.DescrizioniInLingua(816) & " " & ConfigurazioniSoftware.DescrizioniInLingua(775) & " " & Now.Date.ToShortDateString & " " &
				ConfigurazioniSoftware.DescrizioniInLingua(776) & " " & Now.Date.ToShortDateString & " (" & ConfigurazioniSoftware.CurrentOptions.Valuta & ")"
			.Font = lblEntrate.Font
			.AutoSize = True
			.IsMultiLine = False
		End With
		panelSituazioneAnnuale.Controls.Add(lblSituazioneAttualeReale)

		With txtSituazioneAttualeReale
			.PosizioneRiga = lblSituazioneAttualeReale.PosizioneRiga
			.PosizioneColonna = lblSituazioneAttualeReale.PosizioneColonna + 1
			.AutoSize = True
			.Font = lblEntrate.Font
			.BackgroundStyle.TextAlignment = eStyleTextAlignment.Far
			.Text = txtTotaleEntrateAnnuali.Text
		End With
		panelSituazioneAnnuale.Controls.Add(txtSituazioneAttualeReale)

		Me.Controls.Add(panelSituazioneMensile)

		With lblSituazioneMensile
			.PosizioneRiga = 1
			.PosizioneColonna = 1
			' The monthly summary captions carry only the currency, with no date range, unlike the
			' yearly summary captions above.
			.Text = ConfigurazioniSoftware.DescrizioniInLingua(721) & " (" & ConfigurazioniSoftware.CurrentOptions.Valuta & ")"
			.Font = lblEntrate.Font
			.AutoSize = True
			.IsMultiLine = False
		End With
		panelSituazioneMensile.Controls.Add(lblSituazioneMensile)

		With txtSituazioneMensile
			.PosizioneRiga = lblSituazioneMensile.PosizioneRiga
			.PosizioneColonna = lblSituazioneMensile.PosizioneColonna + 1
			.AutoSize = True
			.Font = lblEntrate.Font
			.BackgroundStyle.TextAlignment = eStyleTextAlignment.Far
			.Text = txtTotaleEntrateAnnuali.Text
		End With
		panelSituazioneMensile.Controls.Add(txtSituazioneMensile)

		With lblSituazioneMensileReale
			.PosizioneRiga = lblSituazioneMensile.PosizioneRiga + 1
			.PosizioneColonna = lblSituazioneMensile.PosizioneColonna
			.Text = ConfigurazioniSoftware.DescrizioniInLingua(817) & " (" & ConfigurazioniSoftware.CurrentOptions.Valuta & ")"
			.Font = lblEntrate.Font
			.AutoSize = True
			.IsMultiLine = False
		End With
		panelSituazioneMensile.Controls.Add(lblSituazioneMensileReale)

		With txtSituazioneMensileReale
			.PosizioneRiga = lblSituazioneMensileReale.PosizioneRiga
			.PosizioneColonna = lblSituazioneMensileReale.PosizioneColonna + 1
			.AutoSize = True
			.Font = lblEntrate.Font
			.BackgroundStyle.TextAlignment = eStyleTextAlignment.Far
			.Text = txtTotaleEntrateAnnuali.Text
		End With
		panelSituazioneMensile.Controls.Add(txtSituazioneMensileReale)

		With btnAltriSaldi
			.IndiceDescrizione = 861
			' The other-balances button starts hidden even though its Click handler is already
			' attached at the top.
			.Visible = False
		End With
		Me.Controls.Add(btnAltriSaldi)

		With btnAnnulla
			.IndiceDescrizione = ConfigurazioniSoftware.Constants.StandardDescriptions.Annulla
		End With
		Me.Controls.Add(btnAnnulla)

		' ConfiguraOggetti runs once every control has been added to the form and its panels, and
		' before any data is loaded.
		ConfiguraOggetti()

		' The first month's data is loaded by calling the Visualizza click handler directly, with
		' Nothing for both sender and e.
		btnVisualizza_Click(Nothing, Nothing)

		Me.Visible = True

	End Sub

#End Region

End Class
