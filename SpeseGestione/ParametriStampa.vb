' Dialog that collects a month and year, the colours of the Entrate and Spese balance samples and
' a sort order for each group, then prints a monthly report. The caller must set
' ConfigurazioniSoftware before the form loads, and may also set MeseVisualizzato,
' AnnoVisualizzato and OutputStampa, because Load reads them while it builds the controls. Load
' places every control on a row and column grid, and ConfiguraOggetti then sets the final pixel
' sizes and positions. The colour buttons only recolour the two samples. btnOK saves those colours
' to the current options, merges Entrate rows with negated Spese rows into one sorted DataView,
' and passes it to ReportConfig_New.
Imports System.Windows.Forms
Imports System.Drawing

Imports Configurazioni
Imports FunzioniComuni
Imports Reports


Public Class ParametriStampa

  ''' <summary>
  ''' Shared configuration object that Load and every handler dereference, so it must be assigned
  ''' before the form is shown.
  ''' </summary>
  Private _ConfigurazioniSoftware As ConfigurazioniSoftware

  ''' <summary>
  ''' Print target, passed unchanged to the report form as TipoDiStampa.
  ''' </summary>
  Private _OutputStampa As ReportConfig_New.valTipoDiStampa
  ''' <summary>
  ''' Preselected month and year, read only once in Load, so setting them after the form has loaded
  ''' doesn't update the filter controls.
  ''' </summary>
  Private _MeseVisualizzato As Integer = 0
  Private _AnnoVisualizzato As Integer = 0

  Public Sub New()
    MyBase.New()
    InitializeComponent()
  End Sub

#Region " Properties "
  Public Property ConfigurazioniSoftware As ConfigurazioniSoftware
    Get
      Return _ConfigurazioniSoftware
    End Get
    Set(ByVal value As ConfigurazioniSoftware)
      _ConfigurazioniSoftware = value
    End Set
  End Property
  Public Property OutputStampa As ReportConfig_New.valTipoDiStampa
    Get
      Return _OutputStampa
    End Get
    Set(ByVal value As ReportConfig_New.valTipoDiStampa)
      _OutputStampa = value
    End Set
  End Property
  Public Property MeseVisualizzato As Integer
    Get
      Return _MeseVisualizzato
    End Get
    Set(ByVal value As Integer)
      If value <> _MeseVisualizzato Then
        _MeseVisualizzato = value
      End If
    End Set
  End Property
  Public Property AnnoVisualizzato As Integer
    Get
      Return _AnnoVisualizzato
    End Get
    Set(ByVal value As Integer)
      If value <> _AnnoVisualizzato Then
        _AnnoVisualizzato = value
      End If
    End Set
  End Property
#End Region

  Private Sub ParametriStampa_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
    ' All four colour buttons share btnColore_Click, which tells them apart by sender.
    AddHandler btnOK.Click, AddressOf Me.btnOK_Click
    AddHandler btnAnnulla.Click, AddressOf Me.btnAnnulla_Click
    AddHandler btnColoreSfondoEntrateSaldo.Click, AddressOf Me.btnColore_Click
    AddHandler btnColoreTestoEntrateSaldo.Click, AddressOf Me.btnColore_Click
    AddHandler btnColoreSfondoSpeseSaldo.Click, AddressOf Me.btnColore_Click
    AddHandler btnColoreTestoSpeseSaldo.Click, AddressOf Me.btnColore_Click

    ' The form stays hidden while controls are added and measured, and is shown only after
    ' ConfiguraOggetti has set its final size and position.
    Me.Visible = False

    ConfigurazioniSoftware.DefinizioneObjStd(Me, "")
    Me.Text = ConfigurazioniSoftware.DescrizioniInLingua(791) & " (" & ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.StandardDescriptions.Versione) & " " & ConfigurazioniSoftware.Constants.Application.Versione & ")"

    tlbBtnHelp.TooltipText = ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.StandardDescriptions.Help) & " (" & ConfigurazioniSoftware.Constants.Key.Help.ToString & ")"
    tlbBtnHelp.Image = ConfigurazioniSoftware.ToolbarImageList("HELP")
    tlbStandard.MenuBarTab.Buttons.Add(tlbBtnHelp)
    AddHandler tlbBtnHelp.Click, AddressOf Me.tlbBtnHelp_Click
    Me.Controls.Add(tlbStandard)

    panelFiltri.PosizioneRiga = 1
    Me.Controls.Add(panelFiltri)

    With lblMese
      .IndiceDescrizione = 792
      .PosizioneRiga = 1
      .PosizioneColonna = 1
      panelFiltri.Controls.Add(lblMese)
      With cmbMese
        .PosizioneRiga = lblMese.PosizioneRiga
        .PosizioneColonna = 2
        .DropDownStyle = ComboBoxStyle.DropDownList
        panelFiltri.Controls.Add(cmbMese)
      End With

      With cmbMese
        .ValueMember = "ID"
        .DisplayMember = "Descrizione"
        ' The combo binds to GlobalMesi by its ID column, so MeseVisualizzato is matched against
        ' those IDs when the month is preselected.
        .DataSource = ConfigurazioniSoftware.GlobalMesi
        .SelectedValue = MeseVisualizzato
      End With

    End With
    With lblAnno
      .IndiceDescrizione = 793
      .PosizioneRiga = lblMese.PosizioneRiga
      .PosizioneColonna = cmbMese.PosizioneColonna + 1
      panelFiltri.Controls.Add(lblAnno)
      With txtAnno
        .PosizioneRiga = lblAnno.PosizioneRiga
        .PosizioneColonna = lblAnno.PosizioneColonna + 1
        .Definisci_Limiti(9999, 2000, 0)
        ' With the default AnnoVisualizzato of 0, the year box shows "0" unless the caller set a
        ' year.
        .Text = AnnoVisualizzato.ToString
        panelFiltri.Controls.Add(txtAnno)
      End With
    End With

    panelParametri.PosizioneRiga = panelFiltri.PosizioneRiga + 1
    Me.Controls.Add(panelParametri)

    With lblColoreEntrateSaldo
      .IndiceDescrizione = 852
      .PosizioneRiga = 1
      .PosizioneColonna = 1
      panelParametri.Controls.Add(lblColoreEntrateSaldo)
      With txtColoreEntrateSaldo
        .PosizioneRiga = lblColoreEntrateSaldo.PosizioneRiga
        .PosizioneColonna = lblColoreEntrateSaldo.PosizioneColonna + 1
        .AutoSize = False
        ' The sample shows a fixed amount formatted with GetFormatoNumeri. Its width is 100 times
        ' the screen width factor, and the Spese sample copies that width.
        .Text = (9999.999).ToString(ConfigurazioniSoftware.GetFormatoNumeri)
        .Width = 100 * ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo
        .BackgroundStyle.TextAlignment = DevComponents.DotNetBar.eStyleTextAlignment.Center
        .BackgroundStyle.Border = DevComponents.DotNetBar.eStyleBorderType.Solid
        ' Colours are stored as ARGB integers written as strings. For example, CInt turns "-65536"
        ' back into the integer that Color.FromArgb reads as opaque red, which is the same form
        ' btnOK writes with ToArgb.
        .BackgroundStyle.TextColor = Color.FromArgb(CInt(ConfigurazioniSoftware.CurrentOptions.EntrateColoreTesto))
        .BackgroundStyle.BackColor = Color.FromArgb(CInt(ConfigurazioniSoftware.CurrentOptions.EntrateColoreSfondo))
        panelParametri.Controls.Add(txtColoreEntrateSaldo)
      End With
      With btnColoreSfondoEntrateSaldo
        .Text = "AAA"
        .PosizioneRiga = lblColoreEntrateSaldo.PosizioneRiga
        .PosizioneColonna = txtColoreEntrateSaldo.PosizioneColonna + 1
        panelParametri.Controls.Add(btnColoreSfondoEntrateSaldo)
      End With
      With btnColoreTestoEntrateSaldo
        .Text = "AAA"
        .PosizioneRiga = lblColoreEntrateSaldo.PosizioneRiga
        .PosizioneColonna = btnColoreSfondoEntrateSaldo.PosizioneColonna + 1
        panelParametri.Controls.Add(btnColoreTestoEntrateSaldo)
      End With
    End With
    With lblEntrateOrdinamento
      .IndiceDescrizione = 855
      .PosizioneRiga = txtColoreEntrateSaldo.PosizioneRiga + 1
      .PosizioneColonna = 1
      panelParametri.Controls.Add(lblEntrateOrdinamento)
      With cmbEntrateOrdinamento
        .PosizioneRiga = lblEntrateOrdinamento.PosizioneRiga
        .DropDownStyle = ComboBoxStyle.DropDownList
        panelParametri.Controls.Add(cmbEntrateOrdinamento)
      End With
      ' Sort choices use ID 0 for sort by amount, 1 for sort by description and 2 for no sort key
      ' (see btnOK_Click). ID 2 is preselected.
      Dim objListEntrate As New List(Of GenericListClass)
      Dim objRow As GenericListClass
      objRow = New GenericListClass
      objRow.ID = 0
      objRow.Descrizione = ConfigurazioniSoftware.DescrizioniInLingua(856)
      objListEntrate.Add(objRow)
      objRow = New GenericListClass
      objRow.ID = 1
      objRow.Descrizione = ConfigurazioniSoftware.DescrizioniInLingua(857)
      objListEntrate.Add(objRow)
      objRow = New GenericListClass
      objRow.ID = 2
      objRow.Descrizione = ConfigurazioniSoftware.DescrizioniInLingua(860)
      objListEntrate.Add(objRow)
      With cmbEntrateOrdinamento
        .ValueMember = "ID"
        .DisplayMember = "Descrizione"
        .DataSource = objListEntrate
        .SelectedValue = 2
      End With
    End With
    With lblColoreSpeseSaldo
      .IndiceDescrizione = 858
      .PosizioneRiga = cmbEntrateOrdinamento.PosizioneRiga + 1
      .PosizioneColonna = lblColoreEntrateSaldo.PosizioneColonna
      panelParametri.Controls.Add(lblColoreSpeseSaldo)
      With txtColoreSpeseSaldo
        .PosizioneRiga = lblColoreSpeseSaldo.PosizioneRiga
        .PosizioneColonna = lblColoreSpeseSaldo.PosizioneColonna + 1
        .AutoSize = False
        .Text = (9999.999).ToString(ConfigurazioniSoftware.GetFormatoNumeri)
        .Width = txtColoreEntrateSaldo.Width
        .BackgroundStyle.TextAlignment = DevComponents.DotNetBar.eStyleTextAlignment.Center
        .BackgroundStyle.Border = DevComponents.DotNetBar.eStyleBorderType.Solid
        .BackgroundStyle.TextColor = Color.FromArgb(CInt(ConfigurazioniSoftware.CurrentOptions.SpeseColoreTesto))
        .BackgroundStyle.BackColor = Color.FromArgb(CInt(ConfigurazioniSoftware.CurrentOptions.SpeseColoreSfondo))
        panelParametri.Controls.Add(txtColoreSpeseSaldo)
      End With
      With btnColoreSfondoSpeseSaldo
        .Text = "AAA"
        .PosizioneRiga = lblColoreSpeseSaldo.PosizioneRiga
        .PosizioneColonna = txtColoreSpeseSaldo.PosizioneColonna + 1
        panelParametri.Controls.Add(btnColoreSfondoSpeseSaldo)
      End With
      With btnColoreTestoSpeseSaldo
        .Text = "AAA"
        .PosizioneRiga = lblColoreSpeseSaldo.PosizioneRiga
        .PosizioneColonna = btnColoreSfondoSpeseSaldo.PosizioneColonna + 1
        panelParametri.Controls.Add(btnColoreTestoSpeseSaldo)
      End With
    End With
    With lblSpeseOrdinamento
      .IndiceDescrizione = 859
      .PosizioneRiga = txtColoreSpeseSaldo.PosizioneRiga + 1
      .PosizioneColonna = 1
      panelParametri.Controls.Add(lblSpeseOrdinamento)
      With cmbSpeseOrdinamento
        .PosizioneRiga = lblSpeseOrdinamento.PosizioneRiga
        .DropDownStyle = ComboBoxStyle.DropDownList
        panelParametri.Controls.Add(cmbSpeseOrdinamento)
      End With
      ' The Spese combo gets its own list instance. If both combos were bound to one list they
      ' would share a currency manager in the form's binding context, and a selection in one combo
      ' would change the other.
      Dim objListSpese As New List(Of GenericListClass)
      Dim objRow As GenericListClass
      objRow = New GenericListClass
      objRow.ID = 0
      objRow.Descrizione = ConfigurazioniSoftware.DescrizioniInLingua(856)
      objListSpese.Add(objRow)
      objRow = New GenericListClass
      objRow.ID = 1
      objRow.Descrizione = ConfigurazioniSoftware.DescrizioniInLingua(857)
      objListSpese.Add(objRow)
      objRow = New GenericListClass
      objRow.ID = 2
      objRow.Descrizione = ConfigurazioniSoftware.DescrizioniInLingua(860)
      objListSpese.Add(objRow)
      With cmbSpeseOrdinamento
        .ValueMember = "ID"
        .DisplayMember = "Descrizione"
        .DataSource = objListSpese
        .SelectedValue = 2
      End With
    End With

    With btnOK
      .IndiceDescrizione = ConfigurazioniSoftware.Constants.StandardDescriptions.OK
      ' The OK and Annulla buttons sit on the row below panelParametri. Their horizontal positions
      ' are set later, in ConfiguraOggetti.
      .PosizioneRiga = panelParametri.PosizioneRiga + 1
      Me.Controls.Add(btnOK)
    End With
    With btnAnnulla
      .IndiceDescrizione = ConfigurazioniSoftware.Constants.StandardDescriptions.Annulla
      .PosizioneRiga = btnOK.PosizioneRiga
      Me.Controls.Add(btnAnnulla)
    End With

    ConfiguraOggetti()
    Me.Visible = True

  End Sub
  ''' <summary>
  ''' Enter is turned into a Tab keystroke, which moves focus to the next control instead of
  ''' confirming the dialog.
  ''' </summary>
  Private Sub ParametriStampa_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles MyBase.KeyPress
    If e.KeyChar = ChrW(Keys.Enter) Then
      SendKeys.Send(vbTab)
    End If
  End Sub
  Private Sub ParametriStampa_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
    If e.KeyCode = ConfigurazioniSoftware.Constants.Key.Help Then
      If ConfigurazioniSoftware.CurrentOptions.LinguaUtente = "ITALIANO" Then
        ConfigurazioniSoftware.Help_Avvia("")
      Else
        ConfigurazioniSoftware.Help_Avvia("")
      End If
    End If
  End Sub
  Private Sub ParametriStampa_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
    ' The form disposes itself when it closes, so an instance can't be shown again after closing.
    Me.Dispose()
  End Sub
  Private Sub ConfiguraOggetti()
    ConfigurazioniSoftware.ConfigurazioneStandardOggetti(Me, Nothing)

    ' The placeholder "AAA" captions are replaced only after ConfigurazioneStandardOggetti has
    ' run.
    btnColoreSfondoEntrateSaldo.Text = ConfigurazioniSoftware.DescrizioniInLingua(853)
    btnColoreTestoEntrateSaldo.Text = ConfigurazioniSoftware.DescrizioniInLingua(854)
    btnColoreSfondoSpeseSaldo.Text = ConfigurazioniSoftware.DescrizioniInLingua(853)
    btnColoreTestoSpeseSaldo.Text = ConfigurazioniSoftware.DescrizioniInLingua(854)

    ' The sort combos have no column of their own. Each starts at the sample's Left and stretches
    ' to the right edge of the background button: a sample at 150 and a button at 260 with width
    ' 80 give a width of 190. The Spese combo copies both values.
    cmbEntrateOrdinamento.Left = txtColoreEntrateSaldo.Left
    cmbEntrateOrdinamento.Width = btnColoreSfondoEntrateSaldo.Left + btnColoreSfondoEntrateSaldo.Width - cmbEntrateOrdinamento.Left
    cmbSpeseOrdinamento.Left = cmbEntrateOrdinamento.Left
    cmbSpeseOrdinamento.Width = cmbEntrateOrdinamento.Width

    panelParametri.Left = 20 * ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo
    ' panelFiltri is centred over panelParametri. For example, widths of 500 and 300 shift it 100
    ' pixels right of panelParametri's Left.
    panelFiltri.Left = panelParametri.Left + CInt((panelParametri.Width - panelFiltri.Width) / 2)

    ' Annulla is right-aligned with panelParametri, and OK sits 30 scaled pixels to its left. The
    ' form's size adds margins of 20 and 45 scaled pixels beyond Annulla's right and bottom edges.
    btnAnnulla.Left = panelParametri.Left + panelParametri.Width - btnAnnulla.Width
    btnOK.Left = btnAnnulla.Left - btnOK.Width - 30 * ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo
    Me.Width = btnAnnulla.Left + btnAnnulla.Width + 20 * ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo
    Me.Height = btnAnnulla.Top + btnAnnulla.Height + 45 * ConfigurazioniSoftware.Constants.Screen.Height_FattoreMoltiplicativo
    ' The toolbar clock is pinned to the form's new right edge and matches the toolbar's height.
    tlbStandard.lblOrologio.Left = Me.Width - tlbStandard.lblOrologio.Width
    tlbStandard.lblOrologio.Height = tlbStandard.Height
    Me.CenterToScreen()
  End Sub
  Private Sub btnAnnulla_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
    Me.Close()
  End Sub
  ''' <summary>
  ''' Each colour button sets the background (853) or the text colour (854) of the sample on its row,
  ''' which btnOK saves into the options.
  ''' </summary>
  Private Sub btnColore_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
    ' Any sender not on the Entrate row selects the Spese sample, and Sfondo is False for both
    ' text buttons. The dialog opens on the sample's current colour, so cancelling it leaves the
    ' sample unchanged.
    Dim Campione As MyLabel = If(sender Is btnColoreSfondoEntrateSaldo OrElse sender Is btnColoreTestoEntrateSaldo, txtColoreEntrateSaldo, txtColoreSpeseSaldo)
    Dim Sfondo As Boolean = sender Is btnColoreSfondoEntrateSaldo OrElse sender Is btnColoreSfondoSpeseSaldo
    Using Dialogo As New ColorDialog
      Dialogo.Color = If(Sfondo, Campione.BackgroundStyle.BackColor, Campione.BackgroundStyle.TextColor)
      If Dialogo.ShowDialog() = DialogResult.OK Then
        If Sfondo Then Campione.BackgroundStyle.BackColor = Dialogo.Color Else Campione.BackgroundStyle.TextColor = Dialogo.Color
      End If
    End Using
  End Sub
  Private Sub tlbBtnHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
    If ConfigurazioniSoftware.CurrentOptions.LinguaUtente = "ITALIANO" Then
      ConfigurazioniSoftware.Help_Avvia("")
    Else
      ConfigurazioniSoftware.Help_Avvia("")
    End If
  End Sub
  Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
    Me.Cursor = Cursors.WaitCursor
    ' Colours are saved before the report is built. Annulla only closes the form, so it discards
    ' colour changes that were shown only on the samples.
    With ConfigurazioniSoftware.CurrentOptions
      .EntrateColoreTesto = txtColoreEntrateSaldo.BackgroundStyle.TextColor.ToArgb.ToString.Trim
      .EntrateColoreSfondo = txtColoreEntrateSaldo.BackgroundStyle.BackColor.ToArgb.ToString.Trim
      .SpeseColoreTesto = txtColoreSpeseSaldo.BackgroundStyle.TextColor.ToArgb.ToString.Trim
      .SpeseColoreSfondo = txtColoreSpeseSaldo.BackgroundStyle.BackColor.ToArgb.ToString.Trim
      .Save()
    End With

    ' Integer.Parse throws on empty or non-numeric year text. DirectCast requires SelectedValue to
    ' be the boxed Integer taken from the GlobalMesi ID column.
    Dim intAnno As Integer = Integer.Parse(txtAnno.Text)
    Dim intMese As Integer = DirectCast(cmbMese.SelectedValue, Integer)
    Dim dtbDati As New DataTable
    ' IDTipo separates the two groups, and Ordine holds a text sort key that depends on each
    ' group's chosen sort order.
    With dtbDati.Columns
      .Add("IDTipo", GetType(String))
      .Add("Ordine", GetType(String))
      .Add("Tipo", GetType(String))
      .Add("Giorno", GetType(Integer))
      .Add("Descrizione", GetType(String))
      .Add("Consuntivo", GetType(Double))
    End With
    Dim objEntrate As New Entrate
    Dim objSpese As New Spese
    objEntrate.ConfigurazioniSoftware = ConfigurazioniSoftware
    objSpese.ConfigurazioniSoftware = ConfigurazioniSoftware
    ' The selected month and year are passed twice to Load, and each loaded row becomes one table
    ' row tagged "E".
    For Each objRowEntrata As EntrataClass In objEntrate.Load(intMese, intAnno, intMese, intAnno, True, False)
      Dim objRow As DataRow = dtbDati.Rows.Add
      objRow("IDTipo") = "E"
      ' Case 0 builds a descending-amount key. Subtracting from 999999999999999 reverses the
      ' order: amounts 100 and 50 give 999999999999899 and 999999999999949, so the larger amount
      ' sorts first as text, and zero-padding to 20 characters lines up shorter formatted keys
      ' with longer ones. Case 1 sorts by description. Any other value, such as 2, leaves Ordine
      ' as DBNull, so no key orders the rows within the group.
      Select Case DirectCast(cmbEntrateOrdinamento.SelectedValue, Integer)
        Case 0
          objRow("Ordine") = (999999999999999.0 - objRowEntrata.Consuntivo).ToString(ConfigurazioniSoftware.GetFormatoNumeri).PadLeft(20, "0"c)
        Case 1
          objRow("Ordine") = objRowEntrata.Descrizione
      End Select
      objRow("Tipo") = ConfigurazioniSoftware.DescrizioniInLingua(723)
      objRow("Giorno") = objRowEntrata.Data.Day
      objRow("Descrizione") = objRowEntrata.Descrizione
      objRow("Consuntivo") = objRowEntrata.Consuntivo
    Next
    For Each objRowSpesa As SpesaClass In objSpese.Load(intMese, intAnno, intMese, intAnno, True, False, True)
      Dim objRow As DataRow = dtbDati.Rows.Add
      objRow("IDTipo") = "S"
      ' The Spese key follows the same rules as the Entrate key, using the Spese combo's own
      ' choice.
      Select Case DirectCast(cmbSpeseOrdinamento.SelectedValue, Integer)
        Case 0
          objRow("Ordine") = (999999999999999.0 - objRowSpesa.Consuntivo).ToString(ConfigurazioniSoftware.GetFormatoNumeri).PadLeft(20, "0"c)
        Case 1
          objRow("Ordine") = objRowSpesa.Descrizione
      End Select
      objRow("Tipo") = ConfigurazioniSoftware.DescrizioniInLingua(722)
      objRow("Giorno") = objRowSpesa.Data.Day
      objRow("Descrizione") = objRowSpesa.Descrizione
      ' Spese amounts are stored negated, so a sum of Consuntivo over the view gives Entrate minus
      ' Spese.
      objRow("Consuntivo") = -objRowSpesa.Consuntivo
    Next
    ' Sorting on IDTipo and then Ordine puts every "E" row before every "S" row, because "E" sorts
    ' before "S", and orders each group by its own key.
    Dim dvDati As New DataView(dtbDati, String.Empty, "IDTipo, Ordine", DataViewRowState.CurrentRows)

    Dim frmRpt As New ReportConfig_New
    frmRpt.ConfigurazioniSoftware = ConfigurazioniSoftware
    frmRpt.ReportName = "STAMPA MENSILE"
    frmRpt.dvDetails = dvDati
    frmRpt.MeseConsiderato = intMese
    frmRpt.AnnoConsiderato = intAnno
    frmRpt.TipoDiStampa = OutputStampa
    ' ShowDialog blocks until the report form closes. Only then is the report form disposed, the
    ' cursor reset and this dialog closed.
    frmRpt.ShowDialog()
    frmRpt.Dispose()

    Me.Cursor = Cursors.Default
    Me.Close()

  End Sub

End Class
