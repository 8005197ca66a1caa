' Runs a single-record editor for the archive table held by GestioneArchivi: each row is an ID
' plus a description of at most 50 characters, shown one at a time. Toolbar clicks and the
' configured hotkeys all go through FunzioniToolbar, which creates, saves, reverts, deletes or
' moves between records. A hidden, list-only combo bound to a view sorted by ID serves as the
' navigation cursor. RowArchivio holds the row on screen and bModifica marks unsaved edits, which
' prompt for confirmation before they are discarded. Saves and deletes only change the in-memory
' table and set bSalvataggioArchivio, and the table is written out once, when the form is
' disposed.
Imports DevComponents.DotNetBar
Imports System.IO
Imports Configurazioni
Imports FunzioniComuni
Imports System.Windows.Forms

Public Class Gestione
    Inherits Configurazioni.MyForm

    ''' <summary>
    ''' Must be assigned before the form loads, because Load reads labels, images, keys and layout
    ''' factors from it.
    ''' </summary>
    Public Property ConfigurazioniSoftware As Configurazioni.ConfigurazioniSoftware

    ''' <summary>
    ''' Supplies dtArchivio, the table every operation reads and changes, and SaveTable, which is
    ''' called on dispose; it must also be set before Load.
    ''' </summary>
    Public GestioneArchivi As Configurazioni.Archivi

    Dim ReadOnly FunzioniFiles As New GestioneFiles
    ' OGGETTI STANDARD
    Dim ReadOnly lblDescrizione As New MyLabel(1)
    Dim ReadOnly txtID As New MyNumericBox()
    Dim ReadOnly txtDescrizione As New MyTextBox(1)

    Dim ReadOnly tlbStandard As New MyBubbleBar
    Dim ReadOnly tlbBtnNuovo As New MyBubbleBarButton
    Dim ReadOnly tlbBtnSalva As New MyBubbleBarButton
    Dim ReadOnly tlbBtnAbbandona As New MyBubbleBarButton
    Dim ReadOnly tlbBtnElimina As New MyBubbleBarButton
    Dim ReadOnly tlbBtnHelp As New MyBubbleBarButton
    Dim ReadOnly tlbBtnHome As New MyBubbleBarButton

    Dim ReadOnly btnAnnulla As New MyButton(1)
    ''' <summary>
    ''' Row currently shown on the form; Abbandona refills the form from it, and the save and delete
    ''' paths for existing records act on it.
    ''' </summary>
    Dim RowArchivio As DataRow
    ''' <summary>
    ''' ID-sorted view that drives navigation; the Salva path replaces it with a fresh view after
    ''' each insert.
    ''' </summary>
    Dim dvArchiviMuovi As New DataView
    ''' <summary>
    ''' Kept off-screen and invisible, so its SelectedIndex is only a position in the view, never a
    ''' user choice.
    ''' </summary>
    Dim ReadOnly cmbArchiviMuovi As New ComboBox

    ''' <summary>
    ''' Set by any successful save or delete, so that Disposed writes the table once instead of
    ''' after every change.
    ''' </summary>
    Dim bSalvataggioArchivio As Boolean = False
    ''' <summary>
    ''' True when the user has typed a change that is not saved yet; every action that would replace
    ''' the form's contents asks for confirmation first.
    ''' </summary>
    Dim bModifica As Boolean

#Region "FORM"
    Private Sub Gestione_Load(sender As Object, e As EventArgs) Handles Me.Load

        AddHandler btnAnnulla.Click, AddressOf btnAnnulla_Click
        ' Keeps the form hidden while controls are built and positioned, until the first record is
        ' loaded.
        Me.Visible = False

        ' CONFIGURO GLI OGGETTI
        ConfigurazioniSoftware.DefinizioneObjStd(Me, "")

        ' Title is a localized caption followed by a localized version word and the application
        ' version in parentheses.
        Me.Text = ConfigurazioniSoftware.DescrizioniInLingua(758) & " (" & ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.StandardDescriptions.Versione) & " " & ConfigurazioniSoftware.Constants.Application.Versione & ")"
        ' definizione dei bottoni di toolbar
        tlbBtnHelp.TooltipText = ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.StandardDescriptions.Help) & " (" & ConfigurazioniSoftware.Constants.Key.Help.ToString & ")"
        ' Each toolbar button follows the same pattern: a localized tooltip with its hotkey in
        ' parentheses, an image, its place in the bar and a click handler that forwards to
        ' FunzioniToolbar.
        tlbBtnHelp.Image = ConfigurazioniSoftware.ToolbarImageList("HELP")
        tlbStandard.MenuBarTab.Buttons.Add(tlbBtnHelp)
        AddHandler tlbBtnHelp.Click, AddressOf tlbBtnHelp_Click

        tlbBtnNuovo.TooltipText = ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.StandardDescriptions.Nuovo) & " (" & ConfigurazioniSoftware.Constants.Key.Nuovo.ToString & ")"
        tlbBtnNuovo.Image = ConfigurazioniSoftware.ToolbarImageList("NUOVO")
        tlbStandard.MenuBarTab.Buttons.Add(tlbBtnNuovo)
        AddHandler tlbBtnNuovo.Click, AddressOf tlbBtnNuovo_Click

        tlbBtnSalva.TooltipText = ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.StandardDescriptions.Salva) & " (" & ConfigurazioniSoftware.Constants.Key.Salva.ToString & ")"
        tlbBtnSalva.Image = ConfigurazioniSoftware.ToolbarImageList("SALVA")
        tlbStandard.MenuBarTab.Buttons.Add(tlbBtnSalva)
        AddHandler tlbBtnSalva.Click, AddressOf tlbBtnSalva_Click

        tlbBtnAbbandona.TooltipText = ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.StandardDescriptions.Abbandona) & " (" & ConfigurazioniSoftware.Constants.Key.Abbandona.ToString & ")"
        tlbBtnAbbandona.Image = ConfigurazioniSoftware.ToolbarImageList("ABBANDONA")
        tlbStandard.MenuBarTab.Buttons.Add(tlbBtnAbbandona)
        AddHandler tlbBtnAbbandona.Click, AddressOf tlbBtnAbbandona_Click

        tlbBtnElimina.TooltipText = ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.StandardDescriptions.Elimina) & " (" & ConfigurazioniSoftware.Constants.Key.Elimina.ToString & ")"
        tlbBtnElimina.Image = ConfigurazioniSoftware.ToolbarImageList("ELIMINA")
        tlbStandard.MenuBarTab.Buttons.Add(tlbBtnElimina)
        AddHandler tlbBtnElimina.Click, AddressOf tlbBtnElimina_Click

        tlbBtnHome.TooltipText = ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.StandardDescriptions.Annulla)
        tlbBtnHome.Image = ConfigurazioniSoftware.ToolbarImageList("HOME")
        tlbStandard.MenuBarTab.Buttons.Add(tlbBtnHome)
        ' The Home button has no toolbar function of its own and simply closes the form, like
        ' btnAnnulla.
        AddHandler tlbBtnHome.Click, AddressOf btnAnnulla_Click

        tlbStandard.CreateMovingButtons(ConfigurazioniSoftware)

        ' The navigation buttons exist only after CreateMovingButtons, so these handlers have to
        ' be attached after that call.
        AddHandler tlbStandard.tlbBtnPrimo.Click, AddressOf tlbBtnPrimo_Click
        AddHandler tlbStandard.tlbBtnPrecedente.Click, AddressOf tlbBtnPrecedente_Click
        AddHandler tlbStandard.tlbBtnSuccessivo.Click, AddressOf tlbBtnSuccessivo_Click
        AddHandler tlbStandard.tlbBtnUltimo.Click, AddressOf tlbBtnUltimo_Click
        AddHandler tlbStandard.tlbBtnTrova.Click, AddressOf tlbBtnTrova_Click
        Controls.Add(tlbStandard)

        ' CONFIGURAZIONE DEGLI OGGETTI
        With txtID
            ' Hidden and disabled, so the ID can only be set by code; an empty ID means the form
            ' holds a new, unsaved record.
            .DataField = "ID"
            .Enabled = False
            .Visible = False
        End With
        Controls.Add(txtID)

        With lblDescrizione
            .IndiceDescrizione = 759
            .PosizioneRiga = 1
            .PosizioneColonna = 1
        End With
        Controls.Add(lblDescrizione)

        With txtDescrizione
            ' Placed on the same row as its label, in the next column.
            .PosizioneRiga = lblDescrizione.PosizioneRiga
            .PosizioneColonna = 2
            .DataField = "Descrizione"
            .Definisci_MaxLength(50)
        End With
        Controls.Add(txtDescrizione)

        With cmbArchiviMuovi
            .Top = -1000
            .Left = -1000
            .Visible = False
            ' a list-only combo keeps Text in step with SelectedIndex (the moves test Text)
            .DropDownStyle = ComboBoxStyle.DropDownList
        End With
        Controls.Add(cmbArchiviMuovi)

        btnAnnulla.IndiceDescrizione = ConfigurazioniSoftware.Constants.StandardDescriptions.Annulla
        Controls.Add(btnAnnulla)

        ' Must run after all controls are added, since the button and form sizes are computed from
        ' txtDescrizione's final position.
        ConfiguraOggetti()

        ' riempimento cmbArchivi
        dvArchiviMuovi = New DataView(GestioneArchivi.dtArchivio, String.Empty, "ID", DataViewRowState.CurrentRows)
        cmbArchiviMuovi.DisplayMember = "ID"
        ' With the view sorted by ID, combo index n and view row n refer to the same record, which
        ' the navigation cases rely on.
        cmbArchiviMuovi.DataSource = dvArchiviMuovi

        ' carico il primo record
        FunzioniToolbar(Configurazioni.ToolbarFunctionClass.Primo)
        ' On an empty table Primo exits at once, so the form opens blank and ready for a first
        ' insert.
        Me.Visible = True
    End Sub

    Private Sub Gestione_KeyPress(sender As Object, e As KeyPressEventArgs) Handles Me.KeyPress
        ' Enter is turned into Tab so it moves to the next field; any other key may mark the
        ' record as modified.
        If Not e.KeyChar = ControlChars.Cr Then
            ' verifico se è stata effettuata una modifica
            If Not bModifica Then
                ' The comparison ignores case and surrounding spaces, so changing only letter case
                ' or padding does not count as a change.
                If Not MyObjDefinition.objActiveControl.Oggetto.Text.Trim.ToUpper = MyObjDefinition.objActiveControl.OldValue.Trim.ToUpper Then bModifica = True
            End If
        Else
            SendKeys.Send(vbTab)
        End If
    End Sub

    ''' <summary>
    ''' Gives each function hotkey the same effect as its toolbar button; other keys are ignored.
    ''' </summary>
    Private Sub Gestione_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        ' HELP
        If e.KeyCode = ConfigurazioniSoftware.Constants.Key.Help Then
            FunzioniToolbar(Configurazioni.ToolbarFunctionClass.Help)
            Exit Sub
        ElseIf e.KeyCode = ConfigurazioniSoftware.Constants.Key.Nuovo Then
            FunzioniToolbar(Configurazioni.ToolbarFunctionClass.Nuovo)
            Exit Sub
        ElseIf e.KeyCode = ConfigurazioniSoftware.Constants.Key.Salva Then
            FunzioniToolbar(Configurazioni.ToolbarFunctionClass.Salva)
            Exit Sub
        ElseIf e.KeyCode = ConfigurazioniSoftware.Constants.Key.Abbandona Then
            FunzioniToolbar(Configurazioni.ToolbarFunctionClass.Abbandona)
            Exit Sub
        ElseIf e.KeyCode = ConfigurazioniSoftware.Constants.Key.Elimina Then
            FunzioniToolbar(Configurazioni.ToolbarFunctionClass.Elimina)
            Exit Sub
        End If
    End Sub

    Private Sub Gestione_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing

        ' se è aperta una schermata è richiesta la conferma dell'abbandono
        If (bModifica) Then If MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(121) & Environment.NewLine & ConfigurazioniSoftware.DescrizioniInLingua(122), ConfigurazioniSoftware.DescrizioniInLingua(123), MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = DialogResult.No Then e.Cancel = True : Exit Sub

        ' Disposing here also triggers Gestione_Disposed, where any pending changes to the table
        ' are saved.
        Me.Dispose()
    End Sub

    Private Sub Gestione_Disposed(sender As Object, e As EventArgs) Handles Me.Disposed
        ' The table is written only if at least one save or delete succeeded during the session.
        If bSalvataggioArchivio Then GestioneArchivi.SaveTable()
        dvArchiviMuovi.Dispose()
    End Sub

    Private Sub btnAnnulla_Click(sender As Object, e As EventArgs)
        Me.Close()
    End Sub

    ''' <summary>
    ''' Sizes the form to fit its contents, with every spacing scaled by the screen factors.
    ''' </summary>
    Private Sub ConfiguraOggetti()
        ' ACQUISISCO LE CONFIGURAZIONI DI BASE DI PAGINA
        ConfigurazioniSoftware.ConfigurazioneStandardOggetti(Me, Nothing)

        ' Example: with txtDescrizione at Top 50 and Height 20 and a height factor of 1, the
        ' button goes to Top 90, right-aligned with the text box.
        btnAnnulla.Top = txtDescrizione.Top + txtDescrizione.Height + (20 * ConfigurazioniSoftware.Constants.Screen.Height_FattoreMoltiplicativo)
        btnAnnulla.Left = txtDescrizione.Left + txtDescrizione.Width - btnAnnulla.Width

        ' The form is as wide as the button's right edge plus a scaled margin of 20, and as tall
        ' as the button's bottom plus a scaled margin of 45.
        Me.Width = btnAnnulla.Left + btnAnnulla.Width + (20 * ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo)
        Me.Height = btnAnnulla.Top + btnAnnulla.Height + (45 * ConfigurazioniSoftware.Constants.Screen.Height_FattoreMoltiplicativo)

        ' Keeps the toolbar clock flush with the right edge of the form.
        tlbStandard.lblOrologio.Left = Me.Width - tlbStandard.lblOrologio.Width
        tlbStandard.lblOrologio.Height = tlbStandard.Height

        Me.CenterToScreen()
    End Sub
#End Region

#Region "TOOLBAR"

    Private Sub tlbBtnHelp_Click(sender As Object, e As EventArgs)
        FunzioniToolbar(Configurazioni.ToolbarFunctionClass.Help)
    End Sub

    Private Sub tlbBtnNuovo_Click(sender As Object, e As EventArgs)
        FunzioniToolbar(Configurazioni.ToolbarFunctionClass.Nuovo)
    End Sub

    Private Sub tlbBtnSalva_Click(sender As Object, e As EventArgs)
        FunzioniToolbar(Configurazioni.ToolbarFunctionClass.Salva)
    End Sub

    Private Sub tlbBtnAbbandona_Click(sender As Object, e As EventArgs)
        FunzioniToolbar(Configurazioni.ToolbarFunctionClass.Abbandona)
    End Sub

    Private Sub tlbBtnElimina_Click(sender As Object, e As EventArgs)
        FunzioniToolbar(Configurazioni.ToolbarFunctionClass.Elimina)
    End Sub

    Private Sub tlbBtnPrimo_Click(sender As Object, e As EventArgs)
        FunzioniToolbar(Configurazioni.ToolbarFunctionClass.Primo)
    End Sub

    Private Sub tlbBtnPrecedente_Click(sender As Object, e As EventArgs)
        FunzioniToolbar(Configurazioni.ToolbarFunctionClass.Precedente)
    End Sub

    Private Sub tlbBtnSuccessivo_Click(sender As Object, e As EventArgs)
        FunzioniToolbar(Configurazioni.ToolbarFunctionClass.Successivo)
    End Sub

    Private Sub tlbBtnUltimo_Click(sender As Object, e As EventArgs)
        FunzioniToolbar(Configurazioni.ToolbarFunctionClass.Ultimo)
    End Sub

    Private Sub tlbBtnTrova_Click(sender As Object, e As EventArgs)
        FunzioniToolbar(Configurazioni.ToolbarFunctionClass.Trova)
    End Sub

    ''' <summary>
    ''' Single dispatcher for every toolbar action and hotkey, so confirmation prompts and state
    ''' resets stay consistent.
    ''' </summary>
    Private Sub FunzioniToolbar(CodiceFunzione As Configurazioni.ToolbarFunctionClass)

        Select Case CodiceFunzione

            Case Configurazioni.ToolbarFunctionClass.Help
                ' Only the Italian interface gets the Italian help topic; every other language
                ' uses the English one.
                If ConfigurazioniSoftware.CurrentOptions.LinguaUtente = "ITALIANO" Then ConfigurazioniSoftware.Help_Avvia("Gestione Archivi") Else ConfigurazioniSoftware.Help_Avvia("Archive Management")

            Case Configurazioni.ToolbarFunctionClass.Nuovo
                ' chiedo conferma della perdita dei dati
                If bModifica Then If MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(121) & Environment.NewLine & ConfigurazioniSoftware.DescrizioniInLingua(122), ConfigurazioniSoftware.DescrizioniInLingua(123), MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = DialogResult.No Then Exit Sub
                ' creazione di un nuovo record carica tutto a vuoto
                Me.Cursor = Cursors.WaitCursor

                ' azzero i campi
                ConfigurazioniSoftware.AzzeraForm(Me)
                ' Clearing txtID puts the form into new-record state, which Salva and Abbandona
                ' test for.
                txtID.Text = String.Empty
                txtDescrizione.Text = String.Empty

                ' setto il focus sul primo oggetto
                txtDescrizione.Focus()
                bModifica = False
                Me.Cursor = Cursors.Default

            ' Save has two paths: an insert when txtID is empty and an update of RowArchivio
            ' otherwise.
            Case Configurazioni.ToolbarFunctionClass.Salva
                ' verifico se tutti i campi obbligatori sono stati compilati
                If txtDescrizione.Text.Trim.Length = 0 Then MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(156), ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Warning) : Exit Sub

                ' se il nuovo record non ha codice alcuno è stata selezionato il tasto salva senza selezionare il nuovo, trovo il primo codice libero
                If txtID.Text.Trim.Length = 0 AndAlso txtDescrizione.Text.Trim.Length > 0 Then
                    ' se ci sono già dati verifico l'esistenza di duplicazioni
                    If GestioneArchivi.dtArchivio.Rows.Count > 0 Then
                        ' Single quotes are doubled for the RowFilter literal, so a description
                        ' such as O'Neil becomes 'O''Neil'; the match is exact on the trimmed
                        ' text.
                        Dim dvVerifica As New DataView(GestioneArchivi.dtArchivio, "Descrizione = '" & txtDescrizione.Text.Trim.Replace("'", "''") & "'", String.Empty, DataViewRowState.CurrentRows)
                        If dvVerifica.Count > 0 Then
                            MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(157) & " '" & dvVerifica(0).Row("Descrizione").ToString & "' " & ConfigurazioniSoftware.DescrizioniInLingua(158), ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Warning)
                            dvVerifica.Dispose()
                            ' evidenzio il campo da correggere
                            txtDescrizione.Text = String.Empty
                            txtDescrizione.Focus()
                            Exit Sub
                        Else
                            dvVerifica.Dispose()
                        End If
                    End If
                End If

                Me.Cursor = Cursors.WaitCursor

                If txtID.Text.Trim.Length = 0 Then
                    ' The new code goes into txtID before the form is handed to SalvataggioDati
                    ' together with the blank row appended below.
                    txtID.Text = TrovaCodiceLibero.ToString
                    Dim rwAppoggio As DataRow = GestioneArchivi.dtArchivio.Rows.Add()

                    ' If this call returns False, the blank row is removed again and txtID is
                    ' cleared, so the form returns to new-record state.
                    If ConfigurazioniSoftware.SalvataggioDati(Me, rwAppoggio) Then

                        ' salvataggio riuscito
                        RowArchivio = rwAppoggio
                        bModifica = False

                        ' lancio il ricaricamento dell'elenco degli archivi; la vista sostituita
                        ' si chiude, se non è quella della lista
                        If dvArchiviMuovi IsNot cmbArchiviMuovi.DataSource Then dvArchiviMuovi.Dispose()
                        ' A fresh view is created after the insert; the combo stays bound to the
                        ' view it already has, and both views list the same rows in ID order.
                        dvArchiviMuovi = New DataView(GestioneArchivi.dtArchivio, String.Empty, "ID", DataViewRowState.CurrentRows)

                        If cmbArchiviMuovi.DataSource Is Nothing Then
                            cmbArchiviMuovi.DisplayMember = "ID"
                            cmbArchiviMuovi.DataSource = dvArchiviMuovi
                        End If

                        ' Selects the new record in the navigation list by its ID (the combo's own
                        ' item texts may lag behind the re-sorted view).
                        cmbArchiviMuovi.SelectedIndex = dvArchiviMuovi.Find(CInt(txtID.Text))
                    Else
                        ' salvataggio rifiutato: tolgo la riga aggiunta, il record resta nuovo
                        GestioneArchivi.dtArchivio.Rows.Remove(rwAppoggio)
                        txtID.Text = String.Empty
                        Me.Cursor = Cursors.Default
                        Exit Sub
                    End If
                Else
                    ' Updating an existing record writes the form back into RowArchivio; if that
                    ' fails, the form keeps its edits and its modified state.
                    If ConfigurazioniSoftware.SalvataggioDati(Me, RowArchivio) Then bModifica = False Else Me.Cursor = Cursors.Default : Exit Sub
                End If

                ' Salvataggio Files Archivi
                bSalvataggioArchivio = True

                ' Reached only after a successful insert or update.
                MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(887), ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Information)

                Me.Cursor = Cursors.Default

            Case Configurazioni.ToolbarFunctionClass.Abbandona
                Me.Cursor = Cursors.WaitCursor

                ' verifico se si sta eseguendo un inserimento o una modifica
                If txtID.Text.Length > 0 Then
                    ' tasto abbandona per MODIFICA
                    ConfigurazioniSoftware.AzzeraForm(Me)
                    ConfigurazioniSoftware.RiempiForm(Me, RowArchivio)
                Else
                    ' tasto annulla per NUOVO 
                    ConfigurazioniSoftware.AzzeraForm(Me)
                    txtID.Text = String.Empty
                    txtDescrizione.Text = String.Empty
                End If

                bModifica = False
                Me.Cursor = Cursors.Default

            Case Configurazioni.ToolbarFunctionClass.Elimina
                ' verifico se è stato selezionato un record
                If txtID.Text.Trim.Length = 0 Then Exit Sub

                ' ID 0 is the placeholder row that TrovaCodiceLibero creates, and it cannot be
                ' deleted.
                Select Case Integer.Parse(txtID.Text)
                    Case 0
                        MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(161), ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        Exit Sub
                End Select

                ' The default button is No, so pressing Enter does not delete the record.
                If MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(159) & " '" & txtDescrizione.Text.Trim & "'?" & Environment.NewLine & ConfigurazioniSoftware.DescrizioniInLingua(160), ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.Messages.Attenzione), MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = DialogResult.No Then
                    Exit Sub
                End If

                Me.Cursor = Cursors.WaitCursor

                ' elimino l'eventuale directory dati dell'archivio
                FunzioniFiles.Directory.Delete(ConfigurazioniSoftware.MainDirectory & "\Dati" & txtID.Text)
                ' The row is removed from the table, and the pending-save flag below makes the
                ' removal permanent when the form is disposed.
                GestioneArchivi.dtArchivio.Rows.Remove(RowArchivio)

                ConfigurazioniSoftware.AzzeraForm(Me)
                txtID.Text = String.Empty
                bModifica = False
                bSalvataggioArchivio = True
                Me.Cursor = Cursors.Default

            Case Configurazioni.ToolbarFunctionClass.Primo
                ' eseguo il controllo se è stata eseguita una modifica, nel qual caso chiedo l'abbandono della modifica
                If (dvArchiviMuovi.Count = 0) OrElse (bModifica AndAlso MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(121) & Environment.NewLine & ConfigurazioniSoftware.DescrizioniInLingua(122), ConfigurazioniSoftware.DescrizioniInLingua(123), MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = DialogResult.No) Then Exit Sub

                Me.Cursor = Cursors.WaitCursor

                ' seleziono il primo archivio
                ConfigurazioniSoftware.AzzeraForm(Me)

                ' Carico il record richiesto sul pannello
                cmbArchiviMuovi.SelectedIndex = 0
                RowArchivio = dvArchiviMuovi(0).Row
                ConfigurazioniSoftware.RiempiForm(Me, RowArchivio)

                bModifica = False
                Me.Cursor = Cursors.Default

            Case Configurazioni.ToolbarFunctionClass.Precedente
                ' eseguo il controllo se è stata eseguita una modifica, nel qual caso chiedo l'abbandono della modifica
                If (dvArchiviMuovi.Count = 0) OrElse (cmbArchiviMuovi.SelectedIndex = 0) OrElse (cmbArchiviMuovi.Text.Trim.Length = 0) OrElse (bModifica AndAlso MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(121) & Environment.NewLine & ConfigurazioniSoftware.DescrizioniInLingua(122), ConfigurazioniSoftware.DescrizioniInLingua(123), MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = DialogResult.No) Then Exit Sub

                Me.Cursor = Cursors.WaitCursor

                ' seleziono l'archivio precedente
                Dim IndexAppoggio As Integer = cmbArchiviMuovi.SelectedIndex
                ConfigurazioniSoftware.AzzeraForm(Me)
                cmbArchiviMuovi.SelectedIndex = 0
                cmbArchiviMuovi.SelectedIndex = IndexAppoggio - 1

                ' Carico il record richiesto sul pannello
                RowArchivio = dvArchiviMuovi(cmbArchiviMuovi.SelectedIndex).Row
                ConfigurazioniSoftware.RiempiForm(Me, RowArchivio)

                bModifica = False
                Me.Cursor = Cursors.Default

            Case Configurazioni.ToolbarFunctionClass.Successivo
                ' eseguo il controllo se è stata eseguita una modifica, nel qual caso chiedo l'abbandono della modifica
                If (dvArchiviMuovi.Count = 0) OrElse (cmbArchiviMuovi.SelectedIndex = cmbArchiviMuovi.Items.Count - 1) OrElse (cmbArchiviMuovi.Text.Trim.Length = 0) OrElse (bModifica AndAlso MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(121) & Environment.NewLine & ConfigurazioniSoftware.DescrizioniInLingua(122), ConfigurazioniSoftware.DescrizioniInLingua(123), MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = DialogResult.No) Then Exit Sub

                Me.Cursor = Cursors.WaitCursor

                ' seleziono l'archivio successivo
                Dim IndexAppoggio As Integer = cmbArchiviMuovi.SelectedIndex
                ConfigurazioniSoftware.AzzeraForm(Me)
                cmbArchiviMuovi.SelectedIndex = 0
                ' From index 2 this moves to index 3, and the record at that view position is
                ' loaded below.
                cmbArchiviMuovi.SelectedIndex = IndexAppoggio + 1

                ' Carico il record richiesto sul pannello
                RowArchivio = dvArchiviMuovi(cmbArchiviMuovi.SelectedIndex).Row
                ConfigurazioniSoftware.RiempiForm(Me, RowArchivio)

                bModifica = False
                Me.Cursor = Cursors.Default

            Case Configurazioni.ToolbarFunctionClass.Ultimo
                ' eseguo il controllo se è stata eseguita una modifica, nel qual caso chiedo l'abbandono della modifica
                If (dvArchiviMuovi.Count <> 0) AndAlso (Not bModifica OrElse MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(121) & Environment.NewLine & ConfigurazioniSoftware.DescrizioniInLingua(122), ConfigurazioniSoftware.DescrizioniInLingua(123), MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) <> DialogResult.No) Then

                    Me.Cursor = Cursors.WaitCursor

                    ' Carico il record richiesto sul pannello
                    ConfigurazioniSoftware.AzzeraForm(Me)

                    ' Combo and view are both moved to the last position, which holds the highest
                    ' ID.
                    cmbArchiviMuovi.SelectedIndex = dvArchiviMuovi.Count - 1
                    RowArchivio = dvArchiviMuovi(dvArchiviMuovi.Count - 1).Row
                    ConfigurazioniSoftware.RiempiForm(Me, RowArchivio)

                    bModifica = False
                    Me.Cursor = Cursors.Default
                End If
        End Select
    End Sub
#End Region

#Region "ENGINE"
    ''' <summary>
    ''' Returns the next ID to use: one more than the highest current ID. Gaps left by deleted rows
    ''' are not reused, so IDs 0, 1 and 4 give 5.
    ''' </summary>
    Private Function TrovaCodiceLibero() As Integer
        Dim dvVerifica As New DataView(GestioneArchivi.dtArchivio, String.Empty, "ID DESC", DataViewRowState.CurrentRows)

        ' On an empty table this first adds the placeholder row with ID 0 and a localized
        ' description, so the first real record gets ID 1.
        If dvVerifica.Count = 0 Then
            ' aggiungo il record NULL
            Dim rwNull As DataRow = GestioneArchivi.dtArchivio.Rows.Add()
            rwNull("ID") = 0
            rwNull("Descrizione") = ConfigurazioniSoftware.DescrizioniInLingua(752)

            TrovaCodiceLibero = 1
        Else
            TrovaCodiceLibero = CInt(dvVerifica(0).Row("ID")) + 1
        End If
    End Function
#End Region

End Class
