' Dialog that collects a month and year range, a movement type (expense or income), one item, a
' category and a paid/unpaid switch, then builds a detail table of the matching movements and
' shows it as a report on screen or on the printer. The caller sets the public properties before
' the form loads. Stampa_Load reads them to build and prefill the controls, and ConfiguraOggetti
' then sizes and places them. Changing the type combo switches which item combo is visible,
' relabels two labels and reloads the categories. On OK the movements in the range are loaded,
' filtered, copied into a DataTable and handed to ReportConfig_New, and the form closes after the
' report dialog.
Option Explicit On 

Imports FunzioniComuni
Imports Configurazioni
Imports Reports
Imports DevComponents.DotNetBar.Controls
Public Class Stampa
    Inherits MyForm

    ''' <summary>
    ''' Must be assigned before the form loads, because every label text, description lookup, year
    ''' list and data load in this form goes through it.
    ''' </summary>
    Property ConfigurazioniSoftware As ConfigurazioniSoftware

    Private ReadOnly FunzioniFiles As New GestioneFiles

    ''' <summary>
    ''' These back the public properties that the caller fills before showing the form. They are
    ''' read only while loading and when OK is pressed.
    ''' </summary>
    Private _OutputStampa As String
    Private _MeseDal As Integer
    Private _MeseAl As Integer
    Private _AnnoDal As String
    Private _AnnoAl As String
    Private _Tipo As Integer = 0
    Private _SpesaEntrata As String = String.Empty
    Private _Categoria As String = String.Empty
    Private _SpeseNonPagate As Boolean = False

    ''' <summary>
    ''' These are combos owned by the caller. Only their DataSource, DisplayMember and ValueMember
    ''' are read, at load, to bind the item combos, so both must be set before the form loads.
    ''' </summary>
    Private _cmbSpeseToShow As MyComboBox
    Private _cmbEntrateToShow As MyComboBox

    ''' <summary>
    ''' Holds every filter control. Rows and columns are given through PosizioneRiga and
    ''' PosizioneColonna before the standard configuration runs.
    ''' </summary>
    Private ReadOnly panelLimiti As New MyPanel
    Private ReadOnly panelLimiti_lblMeseDal As New MyLabel(1)
    Private ReadOnly panelLimiti_lblAnnoDal As New MyLabel(1)
    Private ReadOnly panelLimiti_lblMeseAl As New MyLabel(1)
    Private ReadOnly panelLimiti_lblAnnoAl As New MyLabel(1)
    Private ReadOnly panelLimiti_cmbMeseDal As New MyComboBox(1)
    Private ReadOnly panelLimiti_cmbMeseAl As New MyComboBox(1)
    Private ReadOnly panelLimiti_cmbAnnoDal As New MyComboBox(1)
    Private ReadOnly panelLimiti_cmbAnnoAl As New MyComboBox(1)
    Private ReadOnly panelLimiti_lblTipo As New MyLabel(1)
    ''' <summary>
    ''' Declared WithEvents so that changing the type runs panelLimiti_cmbTipo_SelectedValueChanged.
    ''' </summary>
    Private WithEvents panelLimiti_cmbTipo As New MyComboBox(1)
    Private ReadOnly panelLimiti_lblSpesaEntrata As New MyLabel(1)
    Private ReadOnly panelLimiti_cmbSpesa As New MyComboBox(1)
    Private ReadOnly panelLimiti_cmbEntrata As New MyComboBox(1)
    Private ReadOnly panelLimiti_lblCategoria As New MyLabel(1)
    Private ReadOnly panelLimiti_cmbCategoria As New MyComboBox(1)
    Private ReadOnly panelLimiti_lblSpeseNonPagate As New MyLabel(1)
    Private ReadOnly panelLimiti_chkSpeseNonPagate As New MyCheckBox

    Private WithEvents btnOK As New MyButton(1)
    Private WithEvents btnAnnulla As New MyButton(1)

#Region " Form "

    Private Sub Stampa_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Keeps the form hidden while the controls are created and laid out. It is shown again at
        ' the end of this method.
        Visible = False
        ConfigurazioniSoftware.DefinizioneObjStd(Me, "")
        ' The title is the localized description 768, followed in brackets by the localized word
        ' for version and the application version.
        Text = ConfigurazioniSoftware.DescrizioniInLingua(768) & " (" & ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.StandardDescriptions.Versione) & " " & ConfigurazioniSoftware.Constants.Application.Versione & ")"

        'titolo
        panelLimiti.PosizioneRiga = 1
        Controls.Add(panelLimiti)

        'mese dal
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
            With panelLimiti_cmbMeseDal
                .ValueMember = "ID"
                .DisplayMember = "Descrizione"
                .DataSource = ConfigurazioniSoftware.GlobalMesi
                .SelectedIndex = MeseDal
            End With
        End With

        'anno dal
        With panelLimiti_lblAnnoDal
            .PosizioneRiga = panelLimiti_lblMeseDal.PosizioneRiga
            .PosizioneColonna = 3
            .IndiceDescrizione = 741
            panelLimiti.Controls.Add(panelLimiti_lblAnnoDal)
        End With
        ' The same year list fills both year combos.
        Dim lista As List(Of Integer) = ConfigurazioniSoftware.GetAnniDefiniti
        With panelLimiti_cmbAnnoDal
            .PosizioneRiga = panelLimiti_lblAnnoDal.PosizioneRiga
            .PosizioneColonna = 4
            .Definisci_MaxLength(4) 'Anno in formato YYYY
            ' Widths and gaps in this form are multiplied by the screen factors so the layout
            ' scales with the display.
            .Width = 40 * ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo
            Dim AnnoIndex As Integer = -1
            ' The year given in AnnoDal is selected, else the current year if it is listed, otherwise
            ' the last year.
            For Each anno As Integer In lista
                .Items.Add(anno.ToString)
                If anno = Now.Date.Year Then
                    ' Items.Count - 1 is the position of the year just added. For example, with
                    ' years 2021, 2022 and 2023 and the current year 2022, AnnoIndex becomes 1.
                    AnnoIndex = .Items.Count - 1
                End If
            Next
            If AnnoIndex >= 0 Then
                .SelectedIndex = AnnoIndex
            ElseIf .Items.Count > 0 Then
                .SelectedIndex = .Items.Count - 1
            End If
            ' This combo keeps its default editable style, so AnnoDal is written as free text
            ' limited to four characters and may be a year that is not in the list. btnOK parses
            ' whatever text is there.
            If AnnoDal IsNot Nothing Then .Text = AnnoDal
        End With
        panelLimiti.Controls.Add(panelLimiti_cmbAnnoDal)

        'mese al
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
            With panelLimiti_cmbMeseAl
                .ValueMember = "ID"
                .DisplayMember = "Descrizione"
                .DataSource = ConfigurazioniSoftware.GlobalMesi
                .SelectedIndex = MeseAl
            End With
        End With

        'anno al
        With panelLimiti_lblAnnoAl
            .PosizioneRiga = panelLimiti_lblMeseAl.PosizioneRiga
            .PosizioneColonna = 7
            .IndiceDescrizione = 741
            panelLimiti.Controls.Add(panelLimiti_lblAnnoAl)
        End With
        With panelLimiti_cmbAnnoAl
            .PosizioneRiga = panelLimiti_lblAnnoAl.PosizioneRiga
            .PosizioneColonna = 8
            .Definisci_MaxLength(4) 'Anno in formato YYYY
            ' Matches the width of the start-year combo so the two year boxes look the same.
            .Width = panelLimiti_cmbAnnoDal.Width
            Dim AnnoIndex As Integer = -1
            For Each anno As Integer In lista
                .Items.Add(anno.ToString)
                If anno = Now.Date.Year Then
                    AnnoIndex = .Items.Count - 1
                End If
            Next
            If AnnoIndex >= 0 Then
                .SelectedIndex = AnnoIndex
            ElseIf .Items.Count > 0 Then
                .SelectedIndex = .Items.Count - 1
            End If
            If AnnoAl IsNot Nothing Then .Text = AnnoAl
        End With
        panelLimiti.Controls.Add(panelLimiti_cmbAnnoAl)

        'tipo
        With panelLimiti_lblTipo
            .IndiceDescrizione = 783
            .PosizioneRiga = panelLimiti_lblAnnoAl.PosizioneRiga + 1
            .PosizioneColonna = 1
            panelLimiti.Controls.Add(panelLimiti_lblTipo)
        End With
        With panelLimiti_cmbTipo
            .PosizioneRiga = panelLimiti_lblTipo.PosizioneRiga
            .PosizioneColonna = 2
            .DropDownStyle = ComboBoxStyle.DropDownList
            .Definisci_MaxLength(10) 'SPESA O ENTRATA
            panelLimiti.Controls.Add(panelLimiti_cmbTipo)
            ' The type list holds two entries, whose IDs are the TipoMovimentoClass values, so
            ' SelectedValue can be compared directly with Tipo and with TipoMovimentoClass.Spesa.
            Dim listaTipi As New List(Of GenericListClass)
            Dim item As GenericListClass
            item = New GenericListClass : item.ID = TipoMovimentoClass.Spesa : item.Descrizione = ConfigurazioniSoftware.DescrizioniInLingua(784) : listaTipi.Add(item)
            item = New GenericListClass : item.ID = TipoMovimentoClass.Entrata : item.Descrizione = ConfigurazioniSoftware.DescrizioniInLingua(785) : listaTipi.Add(item)
            panelLimiti_cmbTipo.DisplayMember = "Descrizione"
            panelLimiti_cmbTipo.ValueMember = "ID"
            panelLimiti_cmbTipo.DataSource = listaTipi
            ' Tipo is used as a value here, not as a position. The type handler returns early
            ' while SelectedValue is still Nothing during binding.
            panelLimiti_cmbTipo.SelectedValue = Tipo
        End With

        'spesa entrata
        With panelLimiti_lblSpesaEntrata
            .PosizioneRiga = panelLimiti_lblTipo.PosizioneRiga + 1
            .PosizioneColonna = 1
            .IndiceDescrizione = 60
            panelLimiti.Controls.Add(panelLimiti_lblSpesaEntrata)
        End With
        With panelLimiti_cmbSpesa
            .PosizioneRiga = panelLimiti_lblSpesaEntrata.PosizioneRiga
            .DropDownStyle = ComboBoxStyle.DropDownList
            panelLimiti.Controls.Add(panelLimiti_cmbSpesa)
            ' The expense combo copies the binding of the caller's combo, so it shows the same
            ' list without loading it again.
            panelLimiti_cmbSpesa.DisplayMember = cmbSpeseToShow.DisplayMember
            panelLimiti_cmbSpesa.ValueMember = cmbSpeseToShow.ValueMember
            panelLimiti_cmbSpesa.DataSource = cmbSpeseToShow.DataSource
            If Tipo = TipoMovimentoClass.Spesa AndAlso SpesaEntrata.Length > 0 Then
                ' In a DropDownList combo, setting Text selects the item with that text if there
                ' is one. The preset item is applied only when the preset type matches this combo.
                panelLimiti_cmbSpesa.Text = SpesaEntrata
            End If
        End With
        With panelLimiti_cmbEntrata
            .PosizioneRiga = panelLimiti_cmbSpesa.PosizioneRiga
            .DropDownStyle = ComboBoxStyle.DropDownList
            ' Starts hidden. The type handler decides which of the two item combos is shown, and
            ' both sit in the same place.
            .Visible = False
            panelLimiti.Controls.Add(panelLimiti_cmbEntrata)
            panelLimiti_cmbEntrata.DisplayMember = cmbEntrateToShow.DisplayMember
            panelLimiti_cmbEntrata.ValueMember = cmbEntrateToShow.ValueMember
            panelLimiti_cmbEntrata.DataSource = cmbEntrateToShow.DataSource
            If Tipo = TipoMovimentoClass.Entrata AndAlso SpesaEntrata.Length > 0 Then
                panelLimiti_cmbEntrata.Text = SpesaEntrata
            End If
        End With

        'categoria
        With panelLimiti_lblCategoria
            .PosizioneRiga = panelLimiti_lblSpesaEntrata.PosizioneRiga + 1
            .PosizioneColonna = 1
            .IndiceDescrizione = 833
            panelLimiti.Controls.Add(panelLimiti_lblCategoria)
        End With
        With panelLimiti_cmbCategoria
            .PosizioneRiga = panelLimiti_lblCategoria.PosizioneRiga
            .PosizioneColonna = 2
            .DropDownStyle = ComboBoxStyle.DropDownList
            panelLimiti.Controls.Add(panelLimiti_cmbCategoria)
        End With

        'spese non pagate
        With panelLimiti_lblSpeseNonPagate
            .IndiceDescrizione = 764
            .PosizioneRiga = panelLimiti_cmbCategoria.PosizioneRiga + 1
            ' AutoSize is turned off so that ConfiguraOggetti can stretch the label to the panel's
            ' right edge.
            .AutoSize = False
            panelLimiti.Controls.Add(panelLimiti_lblSpeseNonPagate)
        End With
        With panelLimiti_chkSpeseNonPagate
            .PosizioneRiga = panelLimiti_lblSpeseNonPagate.PosizioneRiga
            ' The checkbox takes the column of the start-month combo, and the label is later moved
            ' to the right of it.
            .PosizioneColonna = panelLimiti_cmbMeseDal.PosizioneColonna
            .Checked = SpeseNonPagate
            panelLimiti.Controls.Add(panelLimiti_chkSpeseNonPagate)
        End With

        ' pulsanti
        btnOK.IndiceDescrizione = ConfigurazioniSoftware.Constants.StandardDescriptions.OK
        Controls.Add(btnOK)
        btnAnnulla.IndiceDescrizione = ConfigurazioniSoftware.Constants.StandardDescriptions.Annulla
        Controls.Add(btnAnnulla)

        ConfiguraOggetti()
        ' Runs the type handler directly, after layout, so that the visible item combo, the two
        ' label texts and the category list match the type selected when loading ends.
        panelLimiti_cmbTipo_SelectedValueChanged(Nothing, Nothing)

        ' The form is shown only once all controls are built, configured and placed.
        Visible = True
    End Sub

    ''' <summary>
    ''' Return is turned into a Tab keystroke, so pressing Enter moves focus to the next control
    ''' instead of acting on the current one.
    ''' </summary>
    Private Sub Stampa_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress
        Select Case e.KeyChar
            Case ChrW(Keys.Return)
                System.Windows.Forms.SendKeys.Send(vbTab)
        End Select
    End Sub

    ''' <summary>
    ''' Reads Left and Width values set by the standard configuration, so it has to run after that
    ''' call and after every control has been added to the panel.
    ''' </summary>
    Private Sub ConfiguraOggetti()
        ' configurazione generale
        ConfigurazioniSoftware.ConfigurazioneStandardOggetti(Me, Nothing)

        'sistemazione proprietà di alcuni oggetti

        panelLimiti_lblSpeseNonPagate.Left = panelLimiti_chkSpeseNonPagate.Left + panelLimiti_chkSpeseNonPagate.Width + 10 * ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo

        ' The item combo runs from the month column to the right edge of the end-year combo. For
        ' example, with cmbMeseDal.Left = 100 and cmbAnnoAl spanning 560 to 600, the width is 600
        ' - 100 = 500. The income combo and the category combo reuse this width.
        panelLimiti_cmbSpesa.Left = panelLimiti_cmbMeseDal.Left
        panelLimiti_cmbSpesa.Width = panelLimiti_cmbAnnoAl.Left + panelLimiti_cmbAnnoAl.Width - panelLimiti_cmbSpesa.Left

        panelLimiti_cmbEntrata.Left = panelLimiti_cmbSpesa.Left
        panelLimiti_cmbEntrata.Width = panelLimiti_cmbSpesa.Width

        panelLimiti_cmbCategoria.Width = panelLimiti_cmbSpesa.Width

        ' Stretches the checkbox label from its own left edge to the panel's right edge.
        panelLimiti_lblSpeseNonPagate.Width = panelLimiti.Width - panelLimiti_lblSpeseNonPagate.Left

        ' The buttons sit below the panel, 15 scaled units lower. With panel Top 10, Height 200
        ' and a factor of 1, Top is 225, and Annulla is right-aligned with the panel.
        btnAnnulla.Top = panelLimiti.Top + panelLimiti.Height + 15 * ConfigurazioniSoftware.Constants.Screen.Height_FattoreMoltiplicativo
        btnAnnulla.Left = panelLimiti.Left + panelLimiti.Width - btnAnnulla.Width

        btnOK.Top = btnAnnulla.Top
        ' OK sits to the left of Annulla with a gap of 30 scaled units.
        btnOK.Left = btnAnnulla.Left - btnOK.Width - 30 * ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo

        ' The form size comes from the bottom-right corner of Annulla plus a margin, so any change
        ' to the panel size flows through to the window size.
        Width = btnAnnulla.Left + btnAnnulla.Width + 20 * ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo
        Height = btnAnnulla.Top + btnAnnulla.Height + 45 * ConfigurazioniSoftware.Constants.Screen.Height_FattoreMoltiplicativo

        ' Centering is done last, once the final Width and Height are known.
        CenterToScreen()
    End Sub

    Private Sub btnAnnulla_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnAnnulla.Click
        Close()
    End Sub

    ''' <summary>
    ''' Handles both real selection changes and the direct call at the end of loading, which passes
    ''' Nothing for sender and e.
    ''' </summary>
    Private Sub panelLimiti_cmbTipo_SelectedValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles panelLimiti_cmbTipo.SelectedValueChanged
        ' While the DataSource is being bound, SelectedValue can still be Nothing, and the cast
        ' below would fail on it.
        If panelLimiti_cmbTipo.SelectedValue Is Nothing Then Exit Sub
        If DirectCast(panelLimiti_cmbTipo.SelectedValue, Integer) = TipoMovimentoClass.Spesa Then
            panelLimiti_cmbEntrata.Visible = False
            panelLimiti_cmbSpesa.Visible = True

            panelLimiti_lblSpesaEntrata.Text = ConfigurazioniSoftware.DescrizioniInLingua(60)
            panelLimiti_lblSpeseNonPagate.Text = ConfigurazioniSoftware.DescrizioniInLingua(764)

            ' Both branches bind the category combo by Descrizione for both display and value, so
            ' a category is matched by its text.
            With New CategorieSpeseUtilizzate
                .ConfigurazioniSoftware = ConfigurazioniSoftware

                panelLimiti_cmbCategoria.DisplayMember = "Descrizione"
                panelLimiti_cmbCategoria.ValueMember = "Descrizione"
                panelLimiti_cmbCategoria.DataSource = .Load(True, False)
                ' The preset category is cleared only when it is found in the list just loaded. A
                ' category missing from the expense list therefore stays pending and is tried
                ' again when the type switches to income.
                If Categoria.Length > 0 Then
                    panelLimiti_cmbCategoria.SelectedValue = Categoria
                    If Not panelLimiti_cmbCategoria.SelectedValue Is Nothing Then
                        Categoria = String.Empty
                    End If
                End If
            End With
        Else
            ' For income, the income combo replaces the expense one, and both labels switch to the
            ' income texts 819 and 820.
            panelLimiti_cmbSpesa.Visible = False
            panelLimiti_cmbEntrata.Visible = True

            panelLimiti_lblSpesaEntrata.Text = ConfigurazioniSoftware.DescrizioniInLingua(819)
            panelLimiti_lblSpeseNonPagate.Text = ConfigurazioniSoftware.DescrizioniInLingua(820)

            With New CategorieEntrateUtilizzate
                .ConfigurazioniSoftware = ConfigurazioniSoftware

                panelLimiti_cmbCategoria.DisplayMember = "Descrizione"
                panelLimiti_cmbCategoria.ValueMember = "Descrizione"
                panelLimiti_cmbCategoria.DataSource = .Load(True, False)
                If Categoria.Length > 0 Then
                    panelLimiti_cmbCategoria.SelectedValue = Categoria
                    If Not panelLimiti_cmbCategoria.SelectedValue Is Nothing Then
                        Categoria = String.Empty
                    End If
                End If
            End With
        End If
    End Sub

    ''' <summary>
    ''' Builds a four-column table from the movements in the selected range, shows it through
    ''' ReportConfig_New, then closes this form.
    ''' </summary>
    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnOK.Click
        ' Without a whole year in both boxes no report is made.
        Dim AnnoIniziale, AnnoFinale As Integer
        If Not Integer.TryParse(panelLimiti_cmbAnnoDal.Text, AnnoIniziale) OrElse Not Integer.TryParse(panelLimiti_cmbAnnoAl.Text, AnnoFinale) Then Exit Sub
        ' The wait cursor covers loading and the report dialog, and is reset after the dialog is
        ' disposed.
        Cursor = Cursors.WaitCursor
        ' Each movement becomes one row with its date, description, final amount and paid or
        ' received flag.
        Dim dt As New DataTable
        With dt.Columns
            .Add("Data", GetType(Date))
            .Add("Descrizione", GetType(String))
            .Add("Importo", GetType(Double))
            .Add("PagatoIncassato", GetType(Boolean))
        End With
        ' The table is named before it is passed to the report as dtDetails.
        dt.TableName = "Dettaglio"

        If DirectCast(panelLimiti_cmbTipo.SelectedValue, Integer) = TipoMovimentoClass.Spesa Then
            ' The months come from the combos' SelectedValue, which is the GlobalMesi ID, while
            ' the years come from the parsed text.
            Dim Lista As List(Of SpesaClass) = New Configurazioni.Spese() With {
            .ConfigurazioniSoftware = ConfigurazioniSoftware
            }.Load(DirectCast(panelLimiti_cmbMeseDal.SelectedValue, Integer), AnnoIniziale, DirectCast(panelLimiti_cmbMeseAl.SelectedValue, Integer), AnnoFinale, True, False, True)
            For Each Spesa As SpesaClass In Lista
                ' A movement is kept when its description matches the selected item or its
                ' category matches the selected category, compared in upper case. An item of
                ' "Affitto" therefore matches "AFFITTO". If both combos are empty, no row is
                ' added.
                If (panelLimiti_cmbSpesa.Text.Trim.Length > 0 AndAlso Spesa.Descrizione.ToUpper = panelLimiti_cmbSpesa.Text.ToUpper) OrElse
                    (panelLimiti_cmbCategoria.Text.Trim.Length > 0 AndAlso Spesa.Categoria.ToUpper = panelLimiti_cmbCategoria.Text.ToUpper) Then
                    ' When the box is checked, every matching expense is kept. When it is
                    ' unchecked, only expenses with Pagato set are kept.
                    If panelLimiti_chkSpeseNonPagate.Checked = True OrElse (panelLimiti_chkSpeseNonPagate.Checked = False AndAlso Spesa.Pagato = True) Then
                        With dt.Rows.Add
                            .Item("Data") = Spesa.Data
                            .Item("Descrizione") = Spesa.Descrizione
                            .Item("Importo") = Spesa.Consuntivo
                            .Item("PagatoIncassato") = Spesa.Pagato
                        End With
                    End If
                End If
            Next
        Else
            ' For income, the checkbox is passed to Load and is not tested again in the loop.
            Dim Lista As List(Of EntrataClass) = New Entrate() With {
                .ConfigurazioniSoftware = ConfigurazioniSoftware
                }.Load(DirectCast(panelLimiti_cmbMeseDal.SelectedValue, Integer), AnnoIniziale, DirectCast(panelLimiti_cmbMeseAl.SelectedValue, Integer), AnnoFinale, panelLimiti_chkSpeseNonPagate.Checked, True)
            For Each Entrata As EntrataClass In Lista
                ' Uses the same item-or-category rule as the expense branch, applied to the income
                ' combo.
                If (panelLimiti_cmbEntrata.Text.Trim.Length > 0 AndAlso Entrata.Descrizione.ToUpper = panelLimiti_cmbEntrata.Text.ToUpper) OrElse
                    (panelLimiti_cmbCategoria.Text.Trim.Length > 0 AndAlso Entrata.Categoria.ToUpper = panelLimiti_cmbCategoria.Text.ToUpper) Then
                    With dt.Rows.Add
                        .Item("Data") = Entrata.Data
                        .Item("Descrizione") = Entrata.Descrizione
                        .Item("Importo") = Entrata.Consuntivo
                        ' The PagatoIncassato column takes IsIncassata for income and Pagato for
                        ' expenses.
                        .Item("PagatoIncassato") = Entrata.IsIncassata
                    End With
                End If
            Next
        End If

        ' ReportConfig_New receives the table, a fixed report name, the type as "S" or "E", and
        ' the output target.
        With New ReportConfig_New
            .ConfigurazioniSoftware = ConfigurazioniSoftware
            .ReportName = "STAMPA AVANZATA SPESE/ENTRATE"
            .dtDetails = dt
            ' The type is read again from the combo, so the report flag always agrees with the
            ' branch that filled the table.
            If DirectCast(panelLimiti_cmbTipo.SelectedValue, Integer) = TipoMovimentoClass.Spesa Then
                .EntrataSpesa = "S"
            Else
                .EntrataSpesa = "E"
            End If
            ' Only the exact string "VIDEO" shows the report on screen. Any other value, Nothing
            ' included, sends it to the printer.
            If OutputStampa = "VIDEO" Then
                .TipoDiStampa = ReportConfig_New.valTipoDiStampa.Video
            Else
                .TipoDiStampa = ReportConfig_New.valTipoDiStampa.Stampante
            End If

            ' ShowDialog blocks until the report window closes. The report is then disposed, and
            ' this form closes after it.
            .ShowDialog()

            .Dispose()
        End With

        Cursor = Cursors.Default

        ' The form closes after a report is shown, so each opening produces at most one report.
        Close()
    End Sub

#End Region

#Region " Proprieta' "

    ''' <summary>
    ''' Must be set before the form loads. It selects the initial type and decides which item combo
    ''' receives SpesaEntrata.
    ''' </summary>
    Property Tipo As Integer
        Get
            Return _Tipo
        End Get
        Set(value As Integer)
            If value <> _Tipo Then
                _Tipo = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Supplies the binding for the expense item combo. It is read once, in Stampa_Load.
    ''' </summary>
    Property cmbSpeseToShow As MyComboBox
        Get
            Return _cmbSpeseToShow
        End Get
        Set(value As MyComboBox)
            _cmbSpeseToShow = value
        End Set
    End Property

    Property cmbEntrateToShow As MyComboBox
        Get
            Return _cmbEntrateToShow
        End Get
        Set(value As MyComboBox)
            _cmbEntrateToShow = value
        End Set
    End Property

    ''' <summary>
    ''' Compared with "VIDEO" in btnOK_Click to choose screen or printer output.
    ''' </summary>
    Property OutputStampa As String
        Get
            Return _OutputStampa
        End Get
        Set(value As String)
            If value <> _OutputStampa Then
                _OutputStampa = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Used directly as SelectedIndex of the start-month combo, so it is a zero-based position in
    ''' GlobalMesi, not a month ID.
    ''' </summary>
    Property MeseDal As Integer
        Get
            Return _MeseDal
        End Get
        Set(Valore As Integer)
            If Valore <> _MeseDal Then
                _MeseDal = Valore
            End If
        End Set
    End Property

    ''' <summary>
    ''' Because VB compares Nothing as equal to an empty string, setting "" while the field is still
    ''' Nothing leaves it Nothing, and the load code then keeps the default year.
    ''' </summary>
    Property AnnoDal As String
        Get
            Return _AnnoDal
        End Get
        Set(Valore As String)
            If Valore <> _AnnoDal Then
                _AnnoDal = Valore
            End If
        End Set
    End Property

    Property MeseAl As Integer
        Get
            Return _MeseAl
        End Get
        Set(Valore As Integer)
            If Valore <> _MeseAl Then
                _MeseAl = Valore
            End If
        End Set
    End Property

    Property AnnoAl As String
        Get
            Return _AnnoAl
        End Get
        Set(Valore As String)
            If Valore <> _AnnoAl Then
                _AnnoAl = Valore
            End If
        End Set
    End Property

    ''' <summary>
    ''' Starts as String.Empty. Setting it to Nothing compares equal to the empty string and leaves
    ''' String.Empty in place, so the Length checks in Stampa_Load do not meet Nothing.
    ''' </summary>
    Property SpesaEntrata As String
        Get
            Return _SpesaEntrata
        End Get
        Set(value As String)
            If value <> _SpesaEntrata Then
                _SpesaEntrata = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Category to preselect. The type handler empties it once the category has been found in a
    ''' loaded list.
    ''' </summary>
    Property Categoria As String
        Get
            Return _Categoria
        End Get
        Set(value As String)
            If value <> _Categoria Then
                _Categoria = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Initial state of the checkbox. For expenses it decides whether unpaid ones are included, and
    ''' for income it is passed to the load.
    ''' </summary>
    Property SpeseNonPagate As Boolean
        Get
            Return _SpeseNonPagate
        End Get
        Set(value As Boolean)
            If value <> _SpeseNonPagate Then
                _SpeseNonPagate = value
            End If
        End Set
    End Property

#End Region

End Class
