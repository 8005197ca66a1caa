Imports Configurazioni

''' <summary>
''' Ricerca dei movimenti ricorrenti di un TipoMovimento: la riga scelta (doppio clic o OK) torna in
''' RowSpesa con bSeleziona = True; Annulla, Home o la chiusura lasciano bSeleziona False.
''' </summary>
Public Class MovimentoConfigura
    Inherits MyForm

    ''' <summary>
    ''' Must be set before the form is shown, because Load and ConfiguraOggetti read texts, images,
    ''' options and screen factors from it.
    ''' </summary>
    Public Property ConfigurazioniSoftware As ConfigurazioniSoftware
    ''' <summary>
    ''' Only a filtered, sorted DataView is built over this table, so the row handed back in
    ''' RowSpesa is a row of this same table.
    ''' </summary>
    Public Property dtMovimenti As DataTable
    Public Property TipoMovimento As TipoMovimentoClass
    ''' <summary>
    ''' Only btnOK_Click sets this, and only when the view has rows, so the caller should check it
    ''' after ShowDialog returns.
    ''' </summary>
    Public Property bSeleziona As Boolean
    Public Property RowSpesa As DataRow

    Private WithEvents gridMovimenti As New MyDataGrid
    Private ReadOnly gridMovimenti_colDescrizione As New MyDataGridTextColumn
    Private ReadOnly gridMovimenti_colCategoria As New MyDataGridTextColumn
    Private ReadOnly gridMovimenti_colImporto As New MyDataGridNumericColumn
    Private ReadOnly gridMovimenti_colDataInizio As New MyDataGridTextColumn

    Private ReadOnly tlbStandard As New MyBubbleBar
    Private ReadOnly tlbBtnHelp As New MyBubbleBarButton
    Private ReadOnly tlbBtnHome As New MyBubbleBarButton

    Private ReadOnly btnOK As New MyButton(1)
    Private ReadOnly btnAnnulla As New MyButton(1)

    ''' <summary>
    ''' Created in Load and disposed in Disposed. The grid's row index is a position in this view,
    ''' not in dtMovimenti.
    ''' </summary>
    Private dvMovimenti As DataView

    Private Sub MovimentoConfigura_Load(sender As Object, e As EventArgs) Handles Me.Load
        AddHandler btnOK.Click, AddressOf btnOK_Click
        AddHandler btnAnnulla.Click, AddressOf btnAnnulla_Click
        ' The form stays hidden while it is built and laid out, and is shown only after the
        ' binding at the end of Load.
        Visible = False

        With ConfigurazioniSoftware
            .DefinizioneObjStd(Me, "")
            ' The title uses text 20 for Spesa and text 98 for any other TipoMovimento. The
            ' description column below switches between texts 28 and 819 the same way.
            Text = .DescrizioniInLingua(.Constants.StandardDescriptions.Trova) & " - " & .DescrizioniInLingua(If(TipoMovimento = TipoMovimentoClass.Spesa, 20, 98))

            tlbBtnHelp.TooltipText = .DescrizioniInLingua(.Constants.StandardDescriptions.Help) & " (" & .Constants.Key.Help.ToString & ")"
            tlbBtnHelp.Image = .ToolbarImageList("HELP")
            tlbStandard.MenuBarTab.Buttons.Add(tlbBtnHelp)
            AddHandler tlbBtnHelp.Click, AddressOf tlbBtnHelp_Click

            tlbBtnHome.TooltipText = .DescrizioniInLingua(.Constants.StandardDescriptions.Annulla)
            tlbBtnHome.Image = .ToolbarImageList("HOME")
            tlbStandard.MenuBarTab.Buttons.Add(tlbBtnHome)
            AddHandler tlbBtnHome.Click, AddressOf btnAnnulla_Click
            Controls.Add(tlbStandard)

            With gridMovimenti_colDescrizione
                .IndiceDescrizione = If(TipoMovimento = TipoMovimentoClass.Spesa, 28, 819)
                .DataField = "Descrizione"
                .MaxLength = 200
                .Locked = True
            End With
            With gridMovimenti_colCategoria
                .IndiceDescrizione = 833
                .DataField = "Categoria"
                .MaxLength = 200
                .Locked = True
            End With
            With gridMovimenti_colImporto
                .IndiceDescrizione = 766
                .DataField = "Importo"
                .Definisci_Limiti(999999999, 0, ConfigurazioniSoftware.CurrentOptions.Decimali)
                .NumberFormat = ConfigurazioniSoftware.GetFormatoNumeri
                .Locked = True
            End With
            With gridMovimenti_colDataInizio
                .IndiceDescrizione = 32
                .DataField = "DataInizio"
                .NumberFormat = "Short Date"
                .MaxLength = 10
                .Locked = True
            End With
        End With

        With gridMovimenti
            .AllowAddNew = False
            .AllowDelete = False
            .AllowUpdate = False
            .MarqueeStyle = C1.Win.C1TrueDBGrid.MarqueeEnum.HighlightRow
            .MaxRow = 15
            .PosizioneRiga = 1
            .PosizioneColonna = 1
            .Columns.Add(gridMovimenti_colDescrizione)
            .Columns.Add(gridMovimenti_colCategoria)
            .Columns.Add(gridMovimenti_colImporto)
            .Columns.Add(gridMovimenti_colDataInizio)
        End With
        Controls.Add(gridMovimenti)

        btnOK.IndiceDescrizione = ConfigurazioniSoftware.Constants.StandardDescriptions.OK
        Controls.Add(btnOK)
        btnAnnulla.IndiceDescrizione = ConfigurazioniSoftware.Constants.StandardDescriptions.Annulla
        Controls.Add(btnAnnulla)
        ' With these set, Enter runs the OK path and Escape runs the Annulla path, the same
        ' handlers the buttons use.
        AcceptButton = btnOK
        CancelButton = btnAnnulla

        ' Runs after every control is added, because it places the buttons and sizes the form from
        ' the grid's position.
        ConfiguraOggetti()

        ' solo i movimenti del tipo richiesto, in ordine di descrizione
        dvMovimenti = New DataView(dtMovimenti, "TipoMovimento = " & CInt(TipoMovimento), "Descrizione", DataViewRowState.CurrentRows)
        ' The view filters on the numeric value of TipoMovimento, so only rows of the requested
        ' kind are listed, sorted by Descrizione.
        gridMovimenti.SetDataBinding(dvMovimenti, String.Empty, True)

        Visible = True
    End Sub

    Private Sub ConfiguraOggetti()
        With ConfigurazioniSoftware
            .ConfigurazioneStandardOggetti(Me, Nothing)

            ' The last three characters of the caption are replaced by the currency in brackets.
            ' For example, with Valuta "EUR" the caption ends in "(EUR)". The caption needs at
            ' least three characters.
            gridMovimenti_colImporto.Caption = gridMovimenti_colImporto.Caption.Substring(0, gridMovimenti_colImporto.Caption.Length - 3) & "(" & .CurrentOptions.Valuta & ")"

            ' Annulla sits below the grid, right-aligned to it, and OK sits to its left. With a
            ' factor of 1.5, that gives a 30 px gap below the grid and 15 px between the buttons.
            btnAnnulla.Top = gridMovimenti.Top + gridMovimenti.Height + (20 * .Constants.Screen.Height_FattoreMoltiplicativo)
            btnAnnulla.Left = gridMovimenti.Left + gridMovimenti.Width - btnAnnulla.Width
            btnOK.Top = btnAnnulla.Top
            btnOK.Left = btnAnnulla.Left - btnOK.Width - (10 * .Constants.Screen.Width_FattoreMoltiplicativo)

            ' The width is the larger of the buttons' right edge and twice the clock label's
            ' width, plus a 20 px margin scaled by the factor.
            Width = Math.Max(btnAnnulla.Left + btnAnnulla.Width, tlbStandard.lblOrologio.Width * 2) + (20 * .Constants.Screen.Width_FattoreMoltiplicativo)
            Height = btnAnnulla.Top + btnAnnulla.Height + (45 * .Constants.Screen.Height_FattoreMoltiplicativo)
        End With

        ' The clock is placed only after the final width is known, so it sits at the right edge.
        tlbStandard.lblOrologio.Left = Width - tlbStandard.lblOrologio.Width
        tlbStandard.lblOrologio.Height = tlbStandard.Height

        CenterToScreen()
    End Sub

    Private Sub MovimentoConfigura_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = ConfigurazioniSoftware.Constants.Key.Help Then tlbBtnHelp_Click(Me, EventArgs.Empty)
    End Sub

    Private Sub tlbBtnHelp_Click(sender As Object, e As EventArgs)
        If ConfigurazioniSoftware.CurrentOptions.LinguaUtente = "ITALIANO" Then ConfigurazioniSoftware.Help_Avvia("Configurazione Spese") Else ConfigurazioniSoftware.Help_Avvia("Expense Configuration")
    End Sub

    Private Sub gridMovimenti_DoubleClick(sender As Object, e As EventArgs) Handles gridMovimenti.DoubleClick
        ' A double-click on the grid follows the same path as OK.
        btnOK_Click(sender, e)
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs)
        ' senza righe non c'è nulla da scegliere
        If dvMovimenti.Count = 0 Then Exit Sub
        ' The current grid row indexes the sorted view, and .Row gives the matching DataRow of
        ' dtMovimenti.
        RowSpesa = dvMovimenti(gridMovimenti.Row).Row
        bSeleziona = True
        Close()
    End Sub

    Private Sub btnAnnulla_Click(sender As Object, e As EventArgs)
        ' Leaves bSeleziona False and RowSpesa untouched.
        Close()
    End Sub

    Private Sub MovimentoConfigura_Disposed(sender As Object, e As EventArgs) Handles Me.Disposed
        ' Only the view is released here. dtMovimenti belongs to the caller and stays usable, so
        ' the returned RowSpesa stays valid.
        If dvMovimenti IsNot Nothing Then dvMovimenti.Dispose()
    End Sub

End Class
