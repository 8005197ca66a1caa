''' <summary>
''' A form that shows income, expense and balance totals per period for one archive, in a read-only
''' grid. The caller sets ConfigurazioniSoftware, MeseVisualizzato, AnnoVisualizzato and the eight
''' monthly and annual amount properties before the form loads, because Form_Load reads them all.
''' Form_Load builds the toolbar, the grid and its backing DataTable, then fills the table with
''' month rows, quarter rows and a year-to-date row. Later the panel button adds rows for ranges the
''' user picks. Every row passes through PeriodiVisualizzatiList, which refuses a period already
''' shown.
''' </summary>
Public Class Saldi
    '*** ConfigurazioniSoftware ***
    Private _ConfigurazioniSoftware As Configurazioni.ConfigurazioniSoftware
    ''' <summary>
    ''' Must be assigned before the form loads. Form_Load reads it on almost every line and hands it
    ''' to GestioneEntrate, GestioneSpese, the archive lookup and the Excel export form.
    ''' </summary>
    Property ConfigurazioniSoftware() As Configurazioni.ConfigurazioniSoftware
        Get
            ConfigurazioniSoftware = _ConfigurazioniSoftware
        End Get
        Set(ByVal Value As Configurazioni.ConfigurazioniSoftware)
            _ConfigurazioniSoftware = Value
        End Set
    End Property

    '*** GRID VISUALIZZA ***
    Private ReadOnly gridVisualizza As New Configurazioni.MyDataGrid
    ''' <summary>
    ''' Each column is bound by DataField to the dtVisualizza column of the same name. Its Split
    ''' value puts it in one of three grid splits: 0 for identification, 1 for the Totale amounts
    ''' and 2 for the Reale amounts.
    ''' </summary>
    Private ReadOnly gridVisualizza_colArchivio As New Configurazioni.MyDataGridTextColumn
    Private ReadOnly gridVisualizza_colPeriodoID As New Configurazioni.MyDataGridTextColumn
    Private ReadOnly gridVisualizza_colData As New Configurazioni.MyDataGridTextColumn
    Private ReadOnly gridVisualizza_colEntrateTotale As New Configurazioni.MyDataGridNumericColumn
    Private ReadOnly gridVisualizza_colSpeseTotale As New Configurazioni.MyDataGridNumericColumn
    Private ReadOnly gridVisualizza_colImportoTotale As New Configurazioni.MyDataGridNumericColumn
    Private ReadOnly gridVisualizza_colEntrateReale As New Configurazioni.MyDataGridNumericColumn
    Private ReadOnly gridVisualizza_colSpeseReale As New Configurazioni.MyDataGridNumericColumn
    Private ReadOnly gridVisualizza_colImportoReale As New Configurazioni.MyDataGridNumericColumn

    '*** Pannello NUOVA VISUALIZZA ***
    Private ReadOnly panelVisualizzaNew As New Configurazioni.MyPanel
    Private ReadOnly lblMeseDal As New Configurazioni.MyLabel(1)
    Private ReadOnly lblAnnoDal As New Configurazioni.MyLabel(1)
    Private ReadOnly lblMeseAl As New Configurazioni.MyLabel(1)
    Private ReadOnly lblAnnoAl As New Configurazioni.MyLabel(1)
    Private ReadOnly cmbMeseDal As New Configurazioni.MyComboBox(1)
    Private ReadOnly cmbMeseAl As New Configurazioni.MyComboBox(1)
    Private ReadOnly cmbAnnoDal As New Configurazioni.MyComboBox(1)
    Private ReadOnly cmbAnnoAl As New Configurazioni.MyComboBox(1)
    Private ReadOnly btnVisualizzaNew As New Configurazioni.MyButton(1)

    ''' <summary>
    ''' Holds the PeriodoID of every row added to dtVisualizza, in the form "YYYY-MM / YYYY-MM".
    ''' GenerateRow checks it to refuse a period that is already on screen.
    ''' </summary>
    Private PeriodiVisualizzatiList As New List(Of String)
    ''' <summary>
    ''' Backing table for the grid. Its columns are created in Form_Load. Rows added to it at any
    ''' later time appear in the grid through the DataView bound at the end of Form_Load.
    ''' </summary>
    Private dtVisualizza As New DataTable

    '*** TOOLBAR STANDARD ***
    Private ReadOnly tlbStandard As New Configurazioni.MyBubbleBar
    Private ReadOnly tlbBtnHelp As New Configurazioni.MyBubbleBarButton
    Private ReadOnly tlbBtnHome As New Configurazioni.MyBubbleBarButton
    Private ReadOnly tlbBtnExcel As New Configurazioni.MyBubbleBarButton


    ''' <summary>
    ''' The last month that Form_Load lists, and the one month that GenerateRow never queries. Its
    ''' amounts come from the four monthly properties. The panel button also refuses end months
    ''' after it in AnnoVisualizzato.
    ''' </summary>
    Private _MeseVisualizzato As Integer
    Property MeseVisualizzato() As Integer
        Get
            MeseVisualizzato = _MeseVisualizzato
        End Get
        Set(ByVal Value As Integer)
            _MeseVisualizzato = Value
        End Set
    End Property

    Private _AnnoVisualizzato As Integer
    Property AnnoVisualizzato() As Integer
        Get
            AnnoVisualizzato = _AnnoVisualizzato
        End Get
        Set(ByVal Value As Integer)
            _AnnoVisualizzato = Value
        End Set
    End Property

    ''' <summary>
    ''' The four monthly amounts belong to MeseVisualizzato of AnnoVisualizzato. They fill that
    ''' month's own row, seed any range that ends on that month, and are added to the annual amounts
    ''' in the year-to-date row.
    ''' </summary>
    Private _EntrateMensileTotale As Double
    Property EntrateMensileTotale() As Double
        Get
            EntrateMensileTotale = _EntrateMensileTotale
        End Get
        Set(ByVal Value As Double)
            _EntrateMensileTotale = Value
        End Set
    End Property

    Private _SpeseMensileTotale As Double
    Property SpeseMensileTotale() As Double
        Get
            SpeseMensileTotale = _SpeseMensileTotale
        End Get
        Set(ByVal Value As Double)
            _SpeseMensileTotale = Value
        End Set
    End Property

    Private _EntrateMensileReale As Double
    Property EntrateMensileReale() As Double
        Get
            EntrateMensileReale = _EntrateMensileReale
        End Get
        Set(ByVal Value As Double)
            _EntrateMensileReale = Value
        End Set
    End Property

    Private _SpeseMensileReale As Double
    Property SpeseMensileReale() As Double
        Get
            SpeseMensileReale = _SpeseMensileReale
        End Get
        Set(ByVal Value As Double)
            _SpeseMensileReale = Value
        End Set
    End Property

    ''' <summary>
    ''' The four annual amounts are read only for the year-to-date row, where each is added to its
    ''' monthly counterpart. For example, EntrateAnnualeTotale 1000 plus EntrateMensileTotale 200
    ''' gives EntrateTotale 1200.
    ''' </summary>
    Private _EntrateAnnualeTotale As Double
    Property EntrateAnnualeTotale() As Double
        Get
            EntrateAnnualeTotale = _EntrateAnnualeTotale
        End Get
        Set(ByVal Value As Double)
            _EntrateAnnualeTotale = Value
        End Set
    End Property

    Private _SpeseAnnualeTotale As Double
    Property SpeseAnnualeTotale() As Double
        Get
            SpeseAnnualeTotale = _SpeseAnnualeTotale
        End Get
        Set(ByVal Value As Double)
            _SpeseAnnualeTotale = Value
        End Set
    End Property

    Private _EntrateAnnualeReale As Double
    Property EntrateAnnualeReale() As Double
        Get
            EntrateAnnualeReale = _EntrateAnnualeReale
        End Get
        Set(ByVal Value As Double)
            _EntrateAnnualeReale = Value
        End Set
    End Property

    Private _SpeseAnnualeReale As Double
    Property SpeseAnnualeReale() As Double
        Get
            SpeseAnnualeReale = _SpeseAnnualeReale
        End Get
        Set(ByVal Value As Double)
            _SpeseAnnualeReale = Value
        End Set
    End Property

    ''' <summary>
    ''' Loaders queried by GenerateRow for every period except the one month supplied through
    ''' properties. Form_Load gives them ConfigurazioniSoftware before the first GenerateRow call.
    ''' </summary>
    Private ReadOnly GestioneEntrate As New Configurazioni.Entrate
    Private ReadOnly GestioneSpese As New Configurazioni.Spese

    Private Sub Form_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        AddHandler gridVisualizza.FetchCellStyle, AddressOf gridVisualizza_FetchCellStyle
        AddHandler btnVisualizzaNew.Click, AddressOf btnVisualizzaNew_Click

        ' Hidden while controls are built and rows are computed, and shown again as the last step
        ' of Form_Load.
        Visible = False

        'Definizione oggetti standard form
        ConfigurazioniSoftware.DefinizioneObjStd(Me, "")

        Text = ConfigurazioniSoftware.DescrizioniInLingua(873) & " (" & ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.StandardDescriptions.Versione) & " " & ConfigurazioniSoftware.Constants.Application.Versione & ")"

        ' These assignments must come before the row loop below, because GenerateRow calls Load on
        ' both objects.
        GestioneEntrate.ConfigurazioniSoftware = ConfigurazioniSoftware
        GestioneSpese.ConfigurazioniSoftware = ConfigurazioniSoftware

        '*** TOOLBAR STANDARD ***
        tlbBtnHelp.TooltipText = ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.StandardDescriptions.Help)
        tlbBtnHelp.Image = ConfigurazioniSoftware.ToolbarImageList("HELP")
        tlbStandard.MenuBarTab.Buttons.Add(tlbBtnHelp)
        AddHandler tlbBtnHelp.Click, AddressOf tlbBtnHelp_Click

        tlbBtnExcel.TooltipText = ConfigurazioniSoftware.DescrizioniInLingua(97)
        tlbBtnExcel.Image = ConfigurazioniSoftware.ToolbarImageList("EXCEL")
        tlbStandard.MenuBarTab.Buttons.Add(tlbBtnExcel)
        AddHandler tlbBtnExcel.Click, AddressOf tlbBtnExcel_Click

        tlbBtnHome.TooltipText = ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.StandardDescriptions.Annulla)
        tlbBtnHome.Image = ConfigurazioniSoftware.ToolbarImageList("HOME")
        tlbStandard.MenuBarTab.Buttons.Add(tlbBtnHome)
        AddHandler tlbBtnHome.Click, AddressOf btnAnnulla_Click

        Controls.Add(tlbStandard)

        '*** GRID VISUALIZZA ***
        With gridVisualizza_colArchivio
            ' Archivio is bound but hidden. Only the year-to-date row sets it (to an empty
            ' string), and GenerateRow leaves it DBNull.
            .DataField = "Archivio"
            .Visibile = False
        End With

        With gridVisualizza_colPeriodoID
            .DataField = "PeriodoID"
            .Locked = True
            ' Column widths are fractions of the screen width. On a screen 1920 pixels wide, this
            ' column gets 192 pixels.
            .Width = CInt(My.Computer.Screen.Bounds.Width * 0.1)
            .Allineamento = Configurazioni.MyDataGridTextColumn.valAllineamento.Centrato
            .Split = 0
        End With

        With gridVisualizza_colData
            .IndiceDescrizione = 862
            .DataField = "Data"
            .Locked = True
            .Width = CInt(My.Computer.Screen.Bounds.Width * 0.25)
            .Split = 0
        End With

        ' Creates split 1. The Totale columns below join it through Split = 1, and split 2 is
        ' inserted the same way for the Reale columns.
        gridVisualizza.InsertHorizontalSplit(1)

        With gridVisualizza_colEntrateTotale
            .IndiceDescrizione = 865
            .DataField = "EntrateTotale"
            .NumberFormat = ConfigurazioniSoftware.GetFormatoNumeri
            .Allineamento = Configurazioni.MyDataGridTextColumn.valAllineamento.Destra
            .Width = CInt(My.Computer.Screen.Bounds.Width * 0.12)
            .Split = 1
        End With

        With gridVisualizza_colSpeseTotale
            .IndiceDescrizione = 866
            .DataField = "SpeseTotale"
            .NumberFormat = ConfigurazioniSoftware.GetFormatoNumeri
            .Allineamento = Configurazioni.MyDataGridTextColumn.valAllineamento.Destra
            .Width = CInt(My.Computer.Screen.Bounds.Width * 0.12)
            .Split = 1
        End With

        With gridVisualizza_colImportoTotale
            .IndiceDescrizione = 863
            .DataField = "ImportoTotale"
            .NumberFormat = ConfigurazioniSoftware.GetFormatoNumeri
            .Allineamento = Configurazioni.MyDataGridTextColumn.valAllineamento.Destra
            .Width = CInt(My.Computer.Screen.Bounds.Width * 0.12)
            .Split = 1
        End With

        gridVisualizza.InsertHorizontalSplit(2)

        With gridVisualizza_colEntrateReale
            .IndiceDescrizione = 867
            .DataField = "EntrateReale"
            .NumberFormat = ConfigurazioniSoftware.GetFormatoNumeri
            .Allineamento = Configurazioni.MyDataGridTextColumn.valAllineamento.Destra
            .Width = CInt(My.Computer.Screen.Bounds.Width * 0.08)
            .Split = 2
        End With

        With gridVisualizza_colSpeseReale
            .IndiceDescrizione = 868
            .DataField = "SpeseReale"
            .NumberFormat = ConfigurazioniSoftware.GetFormatoNumeri
            .Allineamento = Configurazioni.MyDataGridTextColumn.valAllineamento.Destra
            .Width = CInt(My.Computer.Screen.Bounds.Width * 0.08)
            .Split = 2
        End With

        With gridVisualizza_colImportoReale
            .IndiceDescrizione = 864
            .DataField = "ImportoReale"
            .NumberFormat = ConfigurazioniSoftware.GetFormatoNumeri
            .Allineamento = Configurazioni.MyDataGridTextColumn.valAllineamento.Destra
            .Width = CInt(My.Computer.Screen.Bounds.Width * 0.08)
            .Split = 2
        End With

        With gridVisualizza
            ' The grid is display only: no adding, deleting or editing. All rows come from
            ' dtVisualizza.
            .PosizioneRiga = 1
            .PosizioneColonna = 1
            .AllowAddNew = False
            .AllowDelete = False
            .AllowUpdate = False
            .MaxRow = 25
            .Columns.Add(gridVisualizza_colArchivio)
            .Columns.Add(gridVisualizza_colPeriodoID)
            .Columns.Add(gridVisualizza_colData)
            .Columns.Add(gridVisualizza_colEntrateTotale)
            .Columns.Add(gridVisualizza_colSpeseTotale)
            .Columns.Add(gridVisualizza_colImportoTotale)
            .Columns.Add(gridVisualizza_colEntrateReale)
            .Columns.Add(gridVisualizza_colSpeseReale)
            .Columns.Add(gridVisualizza_colImportoReale)
            ' FetchStyle is turned on only for the two Importo columns. So
            ' gridVisualizza_FetchCellStyle runs, and colours negatives, only for balances.
            .Splits(gridVisualizza_colImportoTotale.Split).DisplayColumns(gridVisualizza_colImportoTotale).FetchStyle = True
            .Splits(gridVisualizza_colImportoReale.Split).DisplayColumns(gridVisualizza_colImportoReale).FetchStyle = True
        End With
        Controls.Add(gridVisualizza)

        Dim ArchiviObj As New Configurazioni.Archivi
        ArchiviObj.ConfigurazioniSoftware = ConfigurazioniSoftware
        ' The grid caption is the description of the archive currently selected in
        ' ConfigurazioniSoftware.
        gridVisualizza.Caption = ArchiviObj.GetByID(ConfigurazioniSoftware.CurrentArchiveID).Descrizione

        '*** POPOLAMENTO TABELLA VISUALIZZA ***
        With dtVisualizza.Columns
            .Add("Archivio", GetType(String))
            .Add("PeriodoID", GetType(String))
            .Add("Data", GetType(String))
            .Add("EntrateTotale", GetType(Double))
            .Add("SpeseTotale", GetType(Double))
            .Add("ImportoTotale", GetType(Double))
            .Add("EntrateReale", GetType(Double))
            .Add("SpeseReale", GetType(Double))
            .Add("ImportoReale", GetType(Double))
        End With

        ' Each month from 1 to MeseVisualizzato gets a row, and months 3, 6, 9 and 12 also get a
        ' quarter row. For example, MeseVisualizzato 7 gives Jan, Feb, Mar, Jan–Mar, Apr, May,
        ' Jun, Apr–Jun and Jul, followed by the year-to-date row. If MeseVisualizzato is 0, no
        ' rows are made.
        For nMese As Integer = 1 To MeseVisualizzato
            GenerateRow(nMese, AnnoVisualizzato, nMese, AnnoVisualizzato, ConfigurazioniSoftware.DescrizioniInLingua(871) & " " & ConfigurazioniSoftware.FindMonthName(nMese) & " " & AnnoVisualizzato.ToString)
            Select Case nMese
                Case 3, 6, 9, 12
                    ' The quarter spans nMese-2 to nMese. If nMese is MeseVisualizzato,
                    ' GenerateRow seeds it with the monthly properties and queries only the first
                    ' two months.
                    GenerateRow(nMese - 2, AnnoVisualizzato, nMese, AnnoVisualizzato, ConfigurazioniSoftware.DescrizioniInLingua(869) & " " & ConfigurazioniSoftware.FindMonthName(nMese - 2) & " " & ConfigurazioniSoftware.DescrizioniInLingua(870) & " " & ConfigurazioniSoftware.FindMonthName(nMese) & " " & AnnoVisualizzato.ToString)
            End Select
        Next

        ' The year-to-date row is added only from month 2 on, because at month 1 it would cover
        ' the same period as the month row, and not at month 3, where the quarter row covers it.
        ' It is built here from the annual and monthly properties, not through GenerateRow, so
        ' nothing is queried for it.
        If MeseVisualizzato > 1 AndAlso MeseVisualizzato <> 3 Then
            Dim RigaAnno As DataRow = dtVisualizza.Rows.Add()
            RigaAnno("Archivio") = ""
            ' With AnnoVisualizzato Y and MeseVisualizzato 7, the ID is "Y-01 / Y-07". Registering
            ' it makes a later request for January to July of Y a duplicate.
            RigaAnno("PeriodoID") = AnnoVisualizzato.ToString & "-01 / " & AnnoVisualizzato.ToString & "-" & MeseVisualizzato.ToString.PadLeft(2, "0"c)
            RigaAnno("Data") = ConfigurazioniSoftware.DescrizioniInLingua(869) & " " & ConfigurazioniSoftware.FindMonthName(1) & " " & ConfigurazioniSoftware.DescrizioniInLingua(870) & " " & ConfigurazioniSoftware.FindMonthName(Me.MeseVisualizzato) & " " & AnnoVisualizzato.ToString
            RigaAnno("EntrateTotale") = EntrateAnnualeTotale + EntrateMensileTotale
            RigaAnno("SpeseTotale") = SpeseAnnualeTotale + SpeseMensileTotale
            ' The balance is derived from the two values just stored, so it always equals income
            ' minus expenses for this row.
            RigaAnno("ImportoTotale") = DirectCast(RigaAnno("EntrateTotale"), Double) - DirectCast(RigaAnno("SpeseTotale"), Double)
            RigaAnno("EntrateReale") = EntrateAnnualeReale + EntrateMensileReale
            RigaAnno("SpeseReale") = SpeseAnnualeReale + SpeseMensileReale
            RigaAnno("ImportoReale") = DirectCast(RigaAnno("EntrateReale"), Double) - DirectCast(RigaAnno("SpeseReale"), Double)
            PeriodiVisualizzatiList.Add(RigaAnno("PeriodoID").ToString)
        End If

        ' Becomes True if any row's Totale and Reale amounts differ in any of the three pairs. It
        ' is checked once here, so rows added later from the panel do not change which columns are
        ' visible.
        Dim bContieneReale As Boolean = False
        For Each Riga As DataRow In dtVisualizza.Rows
            If CType(Riga("EntrateTotale"), Double) <> CType(Riga("EntrateReale"), Double) Then
                bContieneReale = True
            ElseIf CType(Riga("SpeseTotale"), Double) <> CType(Riga("SpeseReale"), Double) Then
                bContieneReale = True
            ElseIf CType(Riga("ImportoTotale"), Double) <> CType(Riga("ImportoReale"), Double) Then
                bContieneReale = True
            End If
        Next

        ' When every row has matching Totale and Reale figures, the three Reale columns would only
        ' repeat split 1, so they are hidden.
        If Not bContieneReale Then
            gridVisualizza_colEntrateReale.Visibile = False
            gridVisualizza_colSpeseReale.Visibile = False
            gridVisualizza_colImportoReale.Visibile = False
        End If

        ' A DataView with no filter and no sort, over the current rows. New rows added to
        ' dtVisualizza by GenerateRow show up without rebinding.
        gridVisualizza.SetDataBinding(New DataView(dtVisualizza, String.Empty, String.Empty, DataViewRowState.CurrentRows), String.Empty, True)

        '*** PANNELLO VISUALIZZA ***
        panelVisualizzaNew.PosizioneRiga = gridVisualizza.PosizioneRiga + 1
        Controls.Add(panelVisualizzaNew)

        With lblMeseDal
            .PosizioneRiga = 1
            .PosizioneColonna = 1
            .IndiceDescrizione = 739
            panelVisualizzaNew.Controls.Add(lblMeseDal)
        End With

        With cmbMeseDal
            .PosizioneRiga = lblMeseDal.PosizioneRiga
            .PosizioneColonna = 2
            .DropDownStyle = ComboBoxStyle.DropDownList
            panelVisualizzaNew.Controls.Add(cmbMeseDal)

            .ValueMember = "ID"
            .DisplayMember = "Descrizione"
            .DataSource = ConfigurazioniSoftware.GlobalMesi
            ' The start month defaults to January. SelectedValue matches the ID member of the
            ' GlobalMesi items.
            .SelectedValue = 1
        End With

        With lblAnnoDal
            .PosizioneRiga = lblMeseDal.PosizioneRiga
            .PosizioneColonna = 3
            .IndiceDescrizione = 741
            panelVisualizzaNew.Controls.Add(lblAnnoDal)
        End With

        With cmbAnnoDal
            .PosizioneRiga = lblAnnoDal.PosizioneRiga
            .PosizioneColonna = 4
            .Definisci_MaxLength(4)
            .Width = CInt(My.Computer.Screen.Bounds.Width * 0.05)
            ' The years come from GetAnniDefiniti. AnnoVisualizzato is selected if it is in the
            ' list, otherwise the last year listed. With an empty list nothing is selected, and
            ' the button handler then exits at its TryParse check.
            Dim iSelectedIndex As Integer = -1
            For Each Anno As Integer In ConfigurazioniSoftware.GetAnniDefiniti()
                .Items.Add(Anno)
                If Anno = AnnoVisualizzato Then iSelectedIndex = .Items.Count - 1
            Next
            If iSelectedIndex > -1 Then
                .SelectedIndex = iSelectedIndex
            ElseIf .Items.Count > 0 Then
                .SelectedIndex = .Items.Count - 1
            End If
        End With
        panelVisualizzaNew.Controls.Add(cmbAnnoDal)

        With lblMeseAl
            .PosizioneRiga = lblMeseDal.PosizioneRiga + 1
            .PosizioneColonna = lblMeseDal.PosizioneColonna
            .IndiceDescrizione = 740
            panelVisualizzaNew.Controls.Add(lblMeseAl)
        End With

        With cmbMeseAl
            .PosizioneRiga = lblMeseAl.PosizioneRiga
            .PosizioneColonna = lblMeseAl.PosizioneColonna + 1
            .DropDownStyle = ComboBoxStyle.DropDownList
            panelVisualizzaNew.Controls.Add(cmbMeseAl)

            .ValueMember = "ID"
            .DisplayMember = "Descrizione"
            .DataSource = ConfigurazioniSoftware.GlobalMesi
            ' The end month defaults to MeseVisualizzato. With both years on AnnoVisualizzato, the
            ' default range equals a row Form_Load already made (the month, quarter or
            ' year-to-date row), so a click without changes shows the duplicate warning.
            .SelectedValue = MeseVisualizzato
        End With

        With lblAnnoAl
            .PosizioneRiga = lblMeseAl.PosizioneRiga
            .PosizioneColonna = cmbMeseAl.PosizioneColonna + 1
            .IndiceDescrizione = 741
            panelVisualizzaNew.Controls.Add(lblAnnoAl)
        End With

        With cmbAnnoAl
            .PosizioneRiga = lblAnnoAl.PosizioneRiga
            .PosizioneColonna = lblAnnoAl.PosizioneColonna + 1
            .Definisci_MaxLength(4)
            .Width = CInt(My.Computer.Screen.Bounds.Width * 0.05)
            Dim iSelectedIndex As Integer = -1
            For Each Anno As Integer In ConfigurazioniSoftware.GetAnniDefiniti()
                .Items.Add(Anno)
                If Anno = AnnoVisualizzato Then iSelectedIndex = .Items.Count - 1
            Next
            If iSelectedIndex > -1 Then
                .SelectedIndex = iSelectedIndex
            ElseIf .Items.Count > 0 Then
                .SelectedIndex = .Items.Count - 1
            End If
        End With
        panelVisualizzaNew.Controls.Add(cmbAnnoAl)

        With btnVisualizzaNew
            .PosizioneRiga = cmbAnnoAl.PosizioneRiga
            .PosizioneColonna = cmbAnnoAl.PosizioneColonna + 1
            .Width *= 3
            .AutoSizeMode = AutoSizeMode.GrowAndShrink
            .AutoSize = True
            .IndiceDescrizione = 872
            panelVisualizzaNew.Controls.Add(btnVisualizzaNew)
        End With

        '*** FORMATTAZIONE OGGETTI ***
        ConfiguraOggetti()

        Visible = True
    End Sub

    Private Sub Form_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles MyBase.KeyPress
        If e.KeyChar = ChrW(Keys.Enter) Then
            ' Turns Enter into Tab, so Enter moves focus to the next control.
            SendKeys.Send(vbTab)
        End If
    End Sub

    Private Sub Form_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        ' The help key opens the topic "Saldi" when the user language is ITALIANO and "Balances"
        ' otherwise, the same as the toolbar help button.
        If e.KeyCode = ConfigurazioniSoftware.Constants.Key.Help Then
            If ConfigurazioniSoftware.CurrentOptions.LinguaUtente = "ITALIANO" Then
                ConfigurazioniSoftware.Help_Avvia("Saldi")
            Else
                ConfigurazioniSoftware.Help_Avvia("Balances")
            End If
        End If
    End Sub

    Private Sub Form_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        ' Closing the form disposes it, so an instance cannot be shown again after it closes.
        Dispose()
    End Sub

    Private Sub ConfiguraOggetti()
        ConfigurazioniSoftware.ConfigurazioneStandardOggetti(Me, Nothing)

        ' The key name is appended after ConfigurazioneStandardOggetti, so the tooltip shows it in
        ' brackets after the standard text.
        tlbBtnHelp.TooltipText &= " (" & ConfigurazioniSoftware.Constants.Key.Help.ToString & ")"

        ' Centres the panel under the grid. With grid Left 10 and Width 800, a panel 600 wide gets
        ' Left 110. A panel 1000 wide would get -90, so it falls back to 10.
        panelVisualizzaNew.Left = gridVisualizza.Left + CInt((gridVisualizza.Width - panelVisualizzaNew.Width) / 2)
        If panelVisualizzaNew.Left < 0 Then panelVisualizzaNew.Left = gridVisualizza.Left

        ' The form width is the rightmost edge of the grid or the panel, whichever is further
        ' right, plus a 20-unit margin scaled by the screen factor. The height is the panel's
        ' bottom plus a scaled 45.
        Dim Width_Max As Integer = gridVisualizza.Left + gridVisualizza.Width
        If panelVisualizzaNew.Left + panelVisualizzaNew.Width > Width_Max Then Width_Max = panelVisualizzaNew.Left + panelVisualizzaNew.Width
        Width = CInt(Width_Max + 20 * ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo)

        Height = CInt(panelVisualizzaNew.Top + panelVisualizzaNew.Height + 45 * ConfigurazioniSoftware.Constants.Screen.Height_FattoreMoltiplicativo)

        ' Once the final width is known, the grid and the panel are re-centred in it, and the
        ' clock label is pinned to the right end of the toolbar.
        gridVisualizza.Left = CInt((Width - gridVisualizza.Width) / 2)
        panelVisualizzaNew.Left = CInt((Width - panelVisualizzaNew.Width) / 2)
        tlbStandard.lblOrologio.Left = Width - tlbStandard.lblOrologio.Width
        tlbStandard.lblOrologio.Height = tlbStandard.Height

        CenterToScreen()
    End Sub

    '*** GridVisualizza_FetchCellStyle ***
    Private Sub gridVisualizza_FetchCellStyle(ByVal sender As Object, ByVal e As C1.Win.C1TrueDBGrid.FetchCellStyleEventArgs)
        ' Only the Importo columns raise this event. A negative balance is shown in red, for
        ' example income 100 against expenses 150 gives -50. DBNull cells keep the default style.
        With e.CellStyle
            If gridVisualizza(e.Row, e.Col) Is DBNull.Value Then Exit Sub
            If CType(gridVisualizza(e.Row, e.Col), Double) < 0 Then .ForeColor = Color.Red
        End With
    End Sub

    Private Sub tlbBtnHelp_Click(ByVal sender As Object, ByVal e As EventArgs)
        If ConfigurazioniSoftware.CurrentOptions.LinguaUtente = "ITALIANO" Then
            ConfigurazioniSoftware.Help_Avvia("Saldi")
        Else
            ConfigurazioniSoftware.Help_Avvia("Balances")
        End If
    End Sub

    Private Sub tlbBtnExcel_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim FormExcel As New Excel.ExportGrid

        ' The form is hidden while the export dialog is open, and the live grid is passed so the
        ' export uses the rows currently shown.
        Visible = False
        FormExcel.ConfigurazioniSoftware = ConfigurazioniSoftware
        FormExcel.GridToExport = gridVisualizza
        FormExcel.ShowDialog()
        FormExcel.Dispose()
        Visible = True
    End Sub

    Private Sub btnVisualizzaNew_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' SelectedValue holds the ID member of the chosen GlobalMesi item, read directly as an
        ' Integer month number.
        Dim MeseDal As Integer = DirectCast(cmbMeseDal.SelectedValue, Integer)
        Dim AnnoDal As Integer
        Dim MeseAl As Integer = DirectCast(cmbMeseAl.SelectedValue, Integer)
        Dim AnnoAl As Integer
        ' Without a whole year in both boxes no row is added.
        If Not Integer.TryParse(cmbAnnoDal.Text, AnnoDal) OrElse Not Integer.TryParse(cmbAnnoAl.Text, AnnoAl) Then Exit Sub

        With ConfigurazioniSoftware
            ' Refuses an end month after MeseVisualizzato in AnnoVisualizzato, naming that month
            ' in message 188. It then refuses a start later than the end: a start month after the
            ' end month in the same year, or a start year after the end year. November of one year
            ' to February of the next passes.
            If AnnoAl = AnnoVisualizzato AndAlso MeseAl > MeseVisualizzato Then
                MessageBox.Show(.DescrizioniInLingua(188) & " " & .FindMonthName(MeseVisualizzato) & "!", .DescrizioniInLingua(.Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Exit Sub
            ElseIf (MeseDal > MeseAl AndAlso AnnoDal = AnnoAl) OrElse AnnoDal > AnnoAl Then
                MessageBox.Show(.DescrizioniInLingua(189), .DescrizioniInLingua(.Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Exit Sub
            End If
        End With

        ' The text takes the form description 869, start month, description 870, end month, end
        ' year. The start year is inserted only when the range crosses years.
        Dim DescrizionePeriodo As String = ConfigurazioniSoftware.DescrizioniInLingua(869) & " " & ConfigurazioniSoftware.FindMonthName(MeseDal)
        If AnnoDal <> AnnoAl Then DescrizionePeriodo &= " " & AnnoDal.ToString
        DescrizionePeriodo &= " " & ConfigurazioniSoftware.DescrizioniInLingua(870) & " " & ConfigurazioniSoftware.FindMonthName(MeseAl) & " " & AnnoAl.ToString
        GenerateRow(MeseDal, AnnoDal, MeseAl, AnnoAl, DescrizionePeriodo)
    End Sub

    ''' <summary>
    ''' Appends one row for the period from MeseIniziale/AnnoIniziale to MeseFinale/AnnoFinale, or
    ''' shows message 190 if that PeriodoID is already listed. The single month MeseVisualizzato
    ''' uses the properties alone. A range ending on it mixes the properties with a query of the
    ''' earlier months, and any other range is queried whole.
    ''' </summary>
    Private Sub GenerateRow(ByVal MeseIniziale As Integer, ByVal AnnoIniziale As Integer, ByVal MeseFinale As Integer, ByVal AnnoFinale As Integer, ByVal DescrizionePeriodo As String)
        Dim EntrateTotaleOld As Double = 0
        Dim EntrateRealeOld As Double = 0
        Dim SpeseTotaleOld As Double = 0
        Dim SpeseRealeOld As Double = 0

        ' The single month MeseVisualizzato of AnnoVisualizzato is never queried. Its row comes from
        ' the four monthly properties, and its text is built from MeseVisualizzato and
        ' AnnoVisualizzato, so DescrizionePeriodo is not used in this branch.
        If AnnoIniziale = AnnoFinale AndAlso MeseIniziale = MeseFinale AndAlso MeseFinale = MeseVisualizzato AndAlso AnnoFinale = AnnoVisualizzato Then
            ' Months are zero-padded to two digits, so month 7 becomes "07" and the ID sorts and
            ' compares consistently with the others.
            Dim PeriodoID As String = AnnoIniziale.ToString & "-" & MeseIniziale.ToString.PadLeft(2, "0"c) & " / " & AnnoFinale.ToString & "-" & MeseFinale.ToString.PadLeft(2, "0"c)

            If PeriodiVisualizzatiList.Contains(PeriodoID) Then
                With ConfigurazioniSoftware
                    MessageBox.Show(.DescrizioniInLingua(190), .DescrizioniInLingua(.Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Warning)
                End With
                Exit Sub
            End If

            ' Archivio is not set here, so it stays DBNull.
            Dim RigaMese As DataRow = dtVisualizza.Rows.Add()
            RigaMese("PeriodoID") = PeriodoID

            RigaMese("Data") = ConfigurazioniSoftware.DescrizioniInLingua(871) & " " & ConfigurazioniSoftware.FindMonthName(MeseVisualizzato) & " " & AnnoVisualizzato.ToString
            RigaMese("EntrateTotale") = EntrateMensileTotale
            RigaMese("SpeseTotale") = SpeseMensileTotale
            RigaMese("ImportoTotale") = DirectCast(RigaMese("EntrateTotale"), Double) - DirectCast(RigaMese("SpeseTotale"), Double)
            RigaMese("EntrateReale") = EntrateMensileReale
            RigaMese("SpeseReale") = SpeseMensileReale
            RigaMese("ImportoReale") = DirectCast(RigaMese("EntrateReale"), Double) - DirectCast(RigaMese("SpeseReale"), Double)
            PeriodiVisualizzatiList.Add(PeriodoID)
            Exit Sub
        End If

        Dim MeseIniziale4Query As Integer = MeseIniziale
        Dim AnnoIniziale4Query As Integer = AnnoIniziale
        Dim MeseFinale4Query As Integer = MeseFinale
        Dim AnnoFinale4Query As Integer = AnnoFinale
        ' The ID is built from the requested range before the query end is shifted below, so
        ' duplicates are judged on what the user asked for.
        Dim PeriodoID2 As String = AnnoIniziale4Query.ToString & "-" & MeseIniziale4Query.ToString.PadLeft(2, "0"c) & " / " & AnnoFinale4Query.ToString & "-" & MeseFinale4Query.ToString.PadLeft(2, "0"c)

        If PeriodiVisualizzatiList.Contains(PeriodoID2) Then
            With ConfigurazioniSoftware
                MessageBox.Show(.DescrizioniInLingua(190), .DescrizioniInLingua(.Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End With
            Exit Sub
        End If

        ' For a range ending on MeseVisualizzato, the totals start from the monthly properties and
        ' the query stops one month earlier, so that month is not counted twice. With
        ' MeseVisualizzato 6, April–June queries April–May. With MeseVisualizzato 1,
        ' November–January queries up to month 12 of the previous year. A single month is handled
        ' above, so here the start precedes the end and the shifted end never falls before it.
        If AnnoFinale4Query = AnnoVisualizzato AndAlso MeseFinale4Query = MeseVisualizzato Then
            'Leggo le Entrate e le Spese del mese
            EntrateTotaleOld = EntrateMensileTotale
            EntrateRealeOld = EntrateMensileReale
            SpeseTotaleOld = SpeseMensileTotale
            SpeseRealeOld = SpeseMensileReale
            MeseFinale4Query -= 1
            If MeseFinale4Query = 0 Then
                MeseFinale4Query = 12
                AnnoFinale4Query -= 1
            End If
        End If

        ' The row is added first and filled once both sums are complete.
        Dim RigaPeriodo As DataRow = dtVisualizza.Rows.Add()

        ' Every income adds its Consuntivo to the Totale sum, and only those with IsIncassata set
        ' also add to the Reale sum.
        For Each itm As Configurazioni.EntrataClass In GestioneEntrate.Load(MeseIniziale4Query, AnnoIniziale4Query, MeseFinale4Query, AnnoFinale4Query, True, True)
            EntrateTotaleOld += itm.Consuntivo
            If itm.IsIncassata Then EntrateRealeOld += itm.Consuntivo
        Next

        ' Expenses follow the same pattern: every Consuntivo counts in the Totale sum, and only
        ' those with Pagato set count in the Reale sum.
        For Each itm As Configurazioni.SpesaClass In GestioneSpese.Load(MeseIniziale4Query, AnnoIniziale4Query, MeseFinale4Query, AnnoFinale4Query, True, True, True)
            SpeseTotaleOld += itm.Consuntivo
            If itm.Pagato Then SpeseRealeOld += itm.Consuntivo
        Next

        RigaPeriodo("PeriodoID") = PeriodoID2
        RigaPeriodo("Data") = DescrizionePeriodo
        RigaPeriodo("EntrateTotale") = EntrateTotaleOld
        RigaPeriodo("SpeseTotale") = SpeseTotaleOld
        ' Balances are income minus expenses, so 1200 in and 900 out gives 300, and a negative
        ' result is shown in red by gridVisualizza_FetchCellStyle.
        RigaPeriodo("ImportoTotale") = EntrateTotaleOld - SpeseTotaleOld
        RigaPeriodo("EntrateReale") = EntrateRealeOld
        RigaPeriodo("SpeseReale") = SpeseRealeOld
        RigaPeriodo("ImportoReale") = EntrateRealeOld - SpeseRealeOld
        PeriodiVisualizzatiList.Add(PeriodoID2)
    End Sub

    Private Sub btnAnnulla_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Used by the toolbar Home button. Closing raises FormClosing, which disposes the form.
        Close()
    End Sub

End Class
