' Builds and runs a settings dialog for the current program options: language, currency and
' decimals, the yellow and red day thresholds, the Excel border colour, default flags and an
' optional password. The Load handler creates every control in code and fills it from
' ConfigurazioniSoftware.CurrentOptions. It then reads the stored password through the security
' helper and calls ConfiguraOggetti to size and align the layout. btnOK_Click validates the
' password boxes, writes every value back to CurrentOptions, re-encrypts the password when one is
' enabled, saves and disposes the form. The ConfigurazioniSoftware property must be set before the
' form loads, because nearly every step uses it.
Option Explicit On
Option Strict On

Imports Configurazioni

Imports FunzioniComuni
Imports FunzioniComuni.GestioneFiles
Imports FunzioniComuni.GestioneSicurezza

Public Class Parametri

    ''' <summary>
    ''' Shared settings object that supplies descriptions, constants, images, the current user and
    ''' the current options. It is read in Load and written in btnOK_Click, so a caller must assign
    ''' it before showing the form.
    ''' </summary>
    Public Property ConfigurazioniSoftware As ConfigurazioniSoftware

    Private Sub Parametri_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        ' These handlers are live from here on. So the later Checked assignments below
        ' already run chkPasswordAbilita_CheckedChanged.
        AddHandler chkPasswordAbilita.CheckedChanged, AddressOf chkPasswordAbilita_CheckedChanged
        AddHandler btnExcel_BordiColore.Click, AddressOf btnExcel_BordiColore_Click
        AddHandler btnOK.Click, AddressOf btnOK_Click
        AddHandler btnAnnulla.Click, AddressOf btnAnnulla_Click

        ' The form stays hidden while controls are created and moved, and is shown again only at
        ' the end of Load. This keeps the half-built layout from being drawn.
        Me.Visible = False

        'impostazione controlli
        With ConfigurazioniSoftware
            .DefinizioneObjStd(Me, "")
            ' The title combines description 17 with the version word and the application version
            ' in brackets.
            Me.Text = .DescrizioniInLingua.Item(17) & " (" & .DescrizioniInLingua.Item(.Constants.StandardDescriptions.Versione) & " " & .Constants.Application.Versione & ")"
        End With

        'Help
        tlbBtnHelp.TooltipText = ConfigurazioniSoftware.DescrizioniInLingua.Item(ConfigurazioniSoftware.Constants.StandardDescriptions.Help) & " (" & ConfigurazioniSoftware.Constants.Key.Help.ToString & ")"
        tlbBtnHelp.Image = ConfigurazioniSoftware.ToolbarImageList("HELP")

        ' The help button is added to the toolbar's menu tab and wired here, so both the button
        ' and the help key reach FunzioniToolbar.
        tlbStandard.MenuBarTab.Buttons.Add(tlbBtnHelp)
        AddHandler tlbBtnHelp.Click, AddressOf tlbBtnHelp_Click

        Me.Controls.Add(tlbStandard)

        With lblLingua
            .IndiceDescrizione = 18
            .PosizioneRiga = 1
            .PosizioneColonna = 1
        End With
        Me.Controls.Add(lblLingua)

        With cmbLingua
            .PosizioneRiga = lblLingua.PosizioneRiga
            .PosizioneColonna = 2
            .Definisci_MaxLength(50)

            ' A drop-down list only allows listed languages to be picked. Assigning cmbLingua.Text
            ' later selects the matching entry instead of typing free text.
            .DropDownStyle = ComboBoxStyle.DropDownList

        End With
        Me.Controls.Add(cmbLingua)

        Dim GestioneLingue As New Lingue
        With GestioneLingue
            .ConfigurazioniSoftware = ConfigurazioniSoftware
            ' Display and value both use the "Descrizione" column and are set before DataSource.
            ' The combo's Text is therefore the language description that btnOK_Click stores in
            ' upper case.
            cmbLingua.DisplayMember = "Descrizione"
            cmbLingua.ValueMember = "Descrizione"
            cmbLingua.DataSource = .Load
        End With
        GestioneLingue = Nothing

        With panelValuta
            .PosizioneRiga = lblLingua.PosizioneRiga + 1
            .BorderStyle = BorderStyle.None
        End With
        Me.Controls.Add(panelValuta)

        With lblValuta
            .IndiceDescrizione = 30
            .PosizioneRiga = 1
            .PosizioneColonna = 1
        End With
        panelValuta.Controls.Add(lblValuta)

        With txtValuta
            .PosizioneRiga = lblValuta.PosizioneRiga
            .PosizioneColonna = lblValuta.PosizioneColonna + 1
            .Definisci_MaxLength(5)
        End With
        panelValuta.Controls.Add(txtValuta)

        With lblDecimali
            .IndiceDescrizione = 31
            .PosizioneRiga = lblValuta.PosizioneRiga
            .PosizioneColonna = txtValuta.PosizioneColonna + 1
        End With
        panelValuta.Controls.Add(lblDecimali)

        With txtDecimali
            .PosizioneRiga = lblDecimali.PosizioneRiga
            .PosizioneColonna = lblDecimali.PosizioneColonna + 1
            .Definisci_Limiti(5, 0, 0)
        End With
        panelValuta.Controls.Add(txtDecimali)

        With panelGiorniGiallo
            .PosizioneRiga = panelValuta.PosizioneRiga + 1
            ' Heights are scaled by the screen factor. With a factor of 1.5 the panel is 60 pixels
            ' high, and ConfiguraOggetti centres each row control inside it.
            .Height = CInt(40 * ConfigurazioniSoftware.Constants.Screen.Height_FattoreMoltiplicativo)
        End With
        Me.Controls.Add(panelGiorniGiallo)

        With lblGiorniGiallo1
            .IndiceDescrizione = 81
            .PosizioneColonna = 1
        End With
        panelGiorniGiallo.Controls.Add(lblGiorniGiallo1)

        With picGiorniGiallo
            .Width = CInt(25 * ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo)
            .Height = CInt(25 * ConfigurazioniSoftware.Constants.Screen.Height_FattoreMoltiplicativo)
            .Image = ConfigurazioniSoftware.imlSemafori.Images.Item("GIALLO")
            .SizeMode = PictureBoxSizeMode.Zoom
        End With
        panelGiorniGiallo.Controls.Add(picGiorniGiallo)

        txtGiorniGiallo.Definisci_Limiti(30, 1, 0)
        panelGiorniGiallo.Controls.Add(txtGiorniGiallo)

        lblGiorniGiallo2.IndiceDescrizione = 82
        panelGiorniGiallo.Controls.Add(lblGiorniGiallo2)

        With panelGiorniRosso
            .PosizioneRiga = panelGiorniGiallo.PosizioneRiga + 1
            ' The red row copies the yellow row's height and picture size so that both threshold
            ' rows line up the same way.
            .Height = panelGiorniGiallo.Height
        End With
        Me.Controls.Add(panelGiorniRosso)

        With lblGiorniRosso1
            .IndiceDescrizione = 81
            .PosizioneColonna = 1
        End With
        panelGiorniRosso.Controls.Add(lblGiorniRosso1)

        With picGiorniRosso
            .Width = picGiorniGiallo.Width
            .Height = picGiorniGiallo.Height
            .Image = ConfigurazioniSoftware.imlSemafori.Images.Item("ROSSO")
            .SizeMode = PictureBoxSizeMode.Zoom
        End With
        panelGiorniRosso.Controls.Add(picGiorniRosso)

        txtGiorniRosso.Definisci_Limiti(30, 0, 0)
        panelGiorniRosso.Controls.Add(txtGiorniRosso)

        lblGiorniRosso2.IndiceDescrizione = 82
        panelGiorniRosso.Controls.Add(lblGiorniRosso2)

        With panelExcel
            .PosizioneRiga = panelGiorniRosso.PosizioneRiga + 1
        End With
        Me.Controls.Add(panelExcel)

        With lblExcel_BordiColore
            .IndiceDescrizione = 881
            .PosizioneRiga = 1
            .PosizioneColonna = 1

            .AutoSize = False
            ' The label width is a fraction of the whole screen rather than of the form. On a
            ' 1920-pixel-wide screen it is 384 pixels wide.
            .Width = CInt(My.Computer.Screen.Bounds.Width * 0.2)
        End With
        panelExcel.Controls.Add(lblExcel_BordiColore)

        With txtExcel_BordiColore
            .PosizioneRiga = lblExcel_BordiColore.PosizioneRiga
            .PosizioneColonna = lblExcel_BordiColore.PosizioneColonna + 1

            .AutoSize = False
            ' This box shows no text. It acts as a colour swatch whose BackgroundStyle.BackColor
            ' holds the chosen Excel border colour.
            .Text = String.Empty
            .Width = CInt(50 * ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo)

            .BackgroundStyle.TextAlignment = DevComponents.DotNetBar.eStyleTextAlignment.Center
            .BackgroundStyle.Border = DevComponents.DotNetBar.eStyleBorderType.Solid

            .BackColor = Color.White

        End With
        panelExcel.Controls.Add(txtExcel_BordiColore)

        With btnExcel_BordiColore
            .IndiceDescrizione = 882
            .PosizioneRiga = txtExcel_BordiColore.PosizioneRiga
            .PosizioneColonna = txtExcel_BordiColore.PosizioneColonna + 1
        End With
        panelExcel.Controls.Add(btnExcel_BordiColore)

        With panelDefaultIncassatePagate
            .PosizioneRiga = panelExcel.PosizioneRiga + 1
        End With
        Me.Controls.Add(panelDefaultIncassatePagate)

        With lblEntrateDefaultIncassate
            .PosizioneRiga = 1
            .PosizioneColonna = 1
            .IndiceDescrizione = 883

            .AutoSize = False
            .Width = CInt(My.Computer.Screen.Bounds.Width * 0.3)
        End With
        panelDefaultIncassatePagate.Controls.Add(lblEntrateDefaultIncassate)

        With chkEntrateDefaultIncassate
            .PosizioneRiga = lblEntrateDefaultIncassate.PosizioneRiga
            .PosizioneColonna = lblEntrateDefaultIncassate.PosizioneColonna + 1
        End With
        panelDefaultIncassatePagate.Controls.Add(chkEntrateDefaultIncassate)

        With lblSpeseDefaultPagate
            .PosizioneRiga = lblEntrateDefaultIncassate.PosizioneRiga
            .PosizioneColonna = chkEntrateDefaultIncassate.PosizioneColonna + 1
            .IndiceDescrizione = 884

            .AutoSize = False
            .Width = CInt(My.Computer.Screen.Bounds.Width * 0.3)

        End With
        panelDefaultIncassatePagate.Controls.Add(lblSpeseDefaultPagate)

        With chkSpeseDefaultPagate
            .PosizioneRiga = lblSpeseDefaultPagate.PosizioneRiga
            .PosizioneColonna = lblSpeseDefaultPagate.PosizioneColonna + 1
        End With
        panelDefaultIncassatePagate.Controls.Add(chkSpeseDefaultPagate)

        With panelCategorie
            .PosizioneRiga = panelDefaultIncassatePagate.PosizioneRiga + 1
        End With
        Me.Controls.Add(panelCategorie)

        With lblCategorieDefault
            .PosizioneRiga = 1
            .PosizioneColonna = 1
            .IndiceDescrizione = 891

            .AutoSize = False
            .Width = CInt(My.Computer.Screen.Bounds.Width * 0.2)
        End With
        panelCategorie.Controls.Add(lblCategorieDefault)

        With chkCategorieDefault
            .PosizioneRiga = lblCategorieDefault.PosizioneRiga
            .PosizioneColonna = lblCategorieDefault.PosizioneColonna + 1
        End With
        panelCategorie.Controls.Add(chkCategorieDefault)

        With lblDescrizioniForCategoria
            .PosizioneRiga = lblCategorieDefault.PosizioneRiga
            .PosizioneColonna = chkCategorieDefault.PosizioneColonna + 1
            .IndiceDescrizione = 892

            .AutoSize = False
            .Width = CInt(My.Computer.Screen.Bounds.Width * 0.25)

        End With
        panelCategorie.Controls.Add(lblDescrizioniForCategoria)

        With chkDescrizioniForCategoria
            .PosizioneRiga = lblDescrizioniForCategoria.PosizioneRiga
            .PosizioneColonna = lblDescrizioniForCategoria.PosizioneColonna + 1
        End With
        panelCategorie.Controls.Add(chkDescrizioniForCategoria)

        With panelPassword
            .PosizioneRiga = panelCategorie.PosizioneRiga + 1
            ' The password panel is shown only when the user's trial check returns OK. The
            ' checkbox inside it still takes part in Load and btnOK_Click while the panel is
            ' hidden.
            If ConfigurazioniSoftware.CurrentUser.Trial.Validita = ControlloTrialResult.OK Then
                .Visible = True
            Else
                .Visible = False
            End If
        End With
        Me.Controls.Add(panelPassword)

        With chkPasswordAbilita
            .PosizioneRiga = 1
            .PosizioneColonna = 1
            ' The CheckedChanged handler is already attached, so any change of state here also
            ' disables and clears both password boxes.
            .Checked = False
        End With
        panelPassword.Controls.Add(chkPasswordAbilita)

        With lblPasswordAbilita
            .IndiceDescrizione = 805
            .PosizioneRiga = chkPasswordAbilita.PosizioneRiga
        End With
        panelPassword.Controls.Add(lblPasswordAbilita)

        With lblPassword
            .IndiceDescrizione = 806
            .PosizioneRiga = chkPasswordAbilita.PosizioneRiga + 1
            .PosizioneColonna = 1
        End With
        panelPassword.Controls.Add(lblPassword)

        With txtPassword
            .PosizioneRiga = lblPassword.PosizioneRiga
            .PasswordChar = "*"c
            .Definisci_MaxLength(20)
            .PosizioneColonna = lblPassword.PosizioneColonna + 1
            .Enabled = False
        End With
        panelPassword.Controls.Add(txtPassword)

        With lblPasswordConferma
            .IndiceDescrizione = 807
            .PosizioneRiga = lblPassword.PosizioneRiga + 1
            .PosizioneColonna = lblPassword.PosizioneColonna
        End With
        panelPassword.Controls.Add(lblPasswordConferma)

        With txtPasswordConferma
            .PosizioneRiga = lblPasswordConferma.PosizioneRiga
            .PasswordChar = txtPassword.PasswordChar
            .Definisci_MaxLength(20)
            .PosizioneColonna = txtPassword.PosizioneColonna
            .Enabled = False
        End With
        panelPassword.Controls.Add(txtPasswordConferma)

        With btnAnnulla
            .IndiceDescrizione = ConfigurazioniSoftware.Constants.StandardDescriptions.Annulla
            ' The buttons go on the row after the password panel, whether or not that panel is
            ' visible.
            .PosizioneRiga = panelPassword.PosizioneRiga + 1
        End With
        Me.Controls.Add(btnAnnulla)

        With btnOK
            .IndiceDescrizione = ConfigurazioniSoftware.Constants.StandardDescriptions.OK
            .PosizioneRiga = btnAnnulla.PosizioneRiga
        End With
        Me.Controls.Add(btnOK)

        'impostazioni default
        With ConfigurazioniSoftware.CurrentOptions
            ' Every control is filled from the saved options only after all controls exist. The
            ' Checked assignments below can then safely fire handlers that touch other controls.
            cmbLingua.Text = .LinguaUtente
            txtValuta.Text = .Valuta
            txtDecimali.Text = .Decimali.ToString
            txtGiorniGiallo.Text = .GiorniGiallo.ToString
            txtGiorniRosso.Text = .GiorniRosso.ToString
            ' The colour is stored as the string form of a signed ARGB integer. It is read back
            ' with CInt and written with ToArgb in btnOK_Click. For example, opaque black is "-16777216".
            txtExcel_BordiColore.BackgroundStyle.BackColor = Color.FromArgb(CInt(.Excel_BordiColore))

            chkEntrateDefaultIncassate.Checked = .EntrateIncassateAsDefault
            chkSpeseDefaultPagate.Checked = .SpesePagateAsDefault
            chkCategorieDefault.Checked = .HasCategorieDefault
            chkDescrizioniForCategoria.Checked = .HasDescrizioniForCategoria

            ' The security file is decrypted on every load, even when no password is enabled, so
            ' dtArchivio is ready for display here and for writing in btnOK_Click.
            FunzioniSicurezza.DecryptFile()
            ' A password is shown only when the options flag it and the security file exists. If
            ' either is missing the checkbox stays off and both boxes stay empty.
            If .HasPassword AndAlso FunzioniFiles.File.TestaEsistenza(FunzioniSicurezza.SecurityFile) Then
                chkPasswordAbilita.Checked = True
                ' This must follow the Checked = True line, because that line's handler clears
                ' both boxes. The stored value is padded to the 20-character limit, so "abc" is
                ' shown as "abc" plus 17 spaces and is trimmed back to "abc" on save.
                txtPassword.Text = FunzioniSicurezza.dtArchivio.Rows(0).Item("Password").ToString.PadRight(20)
                txtPasswordConferma.Text = txtPassword.Text
            End If

        End With

        ' Layout runs last, after the standard configuration has placed every control. That way it
        ' can read the final Left, Width and Height values.
        ConfiguraOggetti()

        Me.Visible = True

    End Sub

    Private Sub Parametri_KeyPress(sender As Object, e As KeyPressEventArgs) Handles Me.KeyPress

        ' Enter is turned into Tab, so pressing Enter moves focus to the next control instead of
        ' confirming the dialog.
        If e.KeyChar = Microsoft.VisualBasic.ChrW(Keys.Enter) Then
            SendKeys.Send(vbTab)
        End If

    End Sub

    Private Sub Parametri_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown

        ' The help key defined in the constants opens the same help as the toolbar button.
        If e.KeyCode = ConfigurazioniSoftware.Constants.Key.Help Then
            FunzioniToolbar("HELP")
        End If

    End Sub

    Private Sub Parametri_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing

        ' Closing through the window frame disposes the form without saving, in the same way as
        ' Annulla.
        Me.Dispose()

    End Sub

#Region "Procedure e funzioni locali"

    ''' <summary>
    ''' Adjusts positions after the standard configuration. It aligns every panel to the language
    ''' label's left edge and centres each row's controls vertically. It then derives the button
    ''' positions and the form size from the widest row.
    ''' </summary>
    Private Sub ConfiguraOggetti()

        ConfigurazioniSoftware.ConfigurazioneStandardOggetti(Me, Nothing)

        With panelGiorniGiallo
            .Left = lblLingua.Left
        End With

        With lblGiorniGiallo1
            ' Vertical centring: with a 40-pixel panel and a 20-pixel label, Top becomes (40 - 20)
            ' / 2 = 10.
            .Top = CInt((panelGiorniGiallo.Height - .Height) / 2)
        End With

        With picGiorniGiallo
            .Top = CInt((panelGiorniGiallo.Height - .Height) / 2)
            ' Each control in the row starts a scaled gap after the right edge of the previous
            ' one: 10 pixels after the label, then 20 pixels after the picture and after the box.
            .Left = CInt(lblGiorniGiallo1.Left + lblGiorniGiallo1.Width + 10 * ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo)
        End With

        With txtGiorniGiallo
            .Top = CInt((panelGiorniGiallo.Height - .Height) / 2)
            .Left = CInt(picGiorniGiallo.Left + picGiorniGiallo.Width + 20 * ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo)
        End With

        With lblGiorniGiallo2
            .Top = CInt((panelGiorniGiallo.Height - .Height) / 2)
            .Left = CInt(txtGiorniGiallo.Left + txtGiorniGiallo.Width + 20 * ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo)
        End With

        ' The width adds twice the first label's left margin to the second label's right edge. For
        ' example, Left 5, second label at 200 and 60 wide gives 5 * 2 + 200 + 60 = 270, which
        ' leaves a 10-pixel margin on the right.
        panelGiorniGiallo.Width = lblGiorniGiallo1.Left * 2 + lblGiorniGiallo2.Left + lblGiorniGiallo2.Width

        With panelGiorniRosso
            .Left = panelGiorniGiallo.Left
        End With

        With lblGiorniRosso1
            .Top = CInt((panelGiorniRosso.Height - .Height) / 2)
        End With

        With picGiorniRosso
            .Top = CInt((panelGiorniRosso.Height - .Height) / 2)
            .Left = CInt(lblGiorniRosso1.Left + lblGiorniRosso1.Width + 10 * ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo)
        End With

        With txtGiorniRosso
            .Top = CInt((panelGiorniRosso.Height - .Height) / 2)
            .Left = CInt(picGiorniRosso.Left + picGiorniRosso.Width + 20 * ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo)
        End With

        With lblGiorniRosso2
            .Top = CInt((panelGiorniRosso.Height - .Height) / 2)
            .Left = CInt(txtGiorniRosso.Left + txtGiorniRosso.Width + 20 * ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo)
        End With

        ' The red row reuses the yellow row's width, so both panels end at the same edge.
        panelGiorniRosso.Width = panelGiorniGiallo.Width

        panelValuta.Left = panelGiorniGiallo.Left
        panelExcel.Left = panelGiorniGiallo.Left
        panelDefaultIncassatePagate.Left = panelGiorniGiallo.Left
        panelCategorie.Left = panelGiorniGiallo.Left
        panelPassword.Left = panelGiorniGiallo.Left

        'password
        With lblPasswordAbilita
            .Left = CInt(chkPasswordAbilita.Left + chkPasswordAbilita.Width + 10 * ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo)
        End With

        ' The password boxes are halved from whatever width the standard configuration gave them,
        ' and the confirmation box copies the result.
        txtPassword.Width = CInt(txtPassword.Width / 2)
        txtPasswordConferma.Width = txtPassword.Width

        Dim MaxWidth As Integer

        ' MaxWidth is the rightmost edge among the language combo and the currency, yellow-day,
        ' default-flag and category panels. The Annulla button's right edge is aligned to it.
        MaxWidth = cmbLingua.Left + cmbLingua.Width
        MaxWidth = Math.Max(MaxWidth, panelValuta.Left + panelValuta.Width)
        MaxWidth = Math.Max(MaxWidth, panelGiorniGiallo.Left + panelGiorniGiallo.Width)
        MaxWidth = Math.Max(MaxWidth, panelDefaultIncassatePagate.Left + panelDefaultIncassatePagate.Width)
        MaxWidth = Math.Max(MaxWidth, panelCategorie.Left + panelCategorie.Width)

        With btnAnnulla
            .Left = MaxWidth - .Width
        End With

        With btnOK
            ' OK sits to the left of Annulla with a scaled 20-pixel gap.
            .Left = CInt(btnAnnulla.Left - btnOK.Width - 20 * ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo)
        End With

        ' The form size follows Annulla. For example, Left 400 and Width 80 with a factor of 1
        ' give a form 500 pixels wide. The height adds a scaled 45 pixels below the button.
        Me.Width = CInt(btnAnnulla.Left + btnAnnulla.Width + 20 * ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo)
        Me.Height = CInt(btnAnnulla.Top + btnAnnulla.Height + 45 * ConfigurazioniSoftware.Constants.Screen.Height_FattoreMoltiplicativo)

        'tool bar
        tlbStandard.lblOrologio.Left = Me.Width - tlbStandard.lblOrologio.Width
        ' The toolbar clock is moved to the right edge of the resized form and stretched to the
        ' toolbar's height.
        tlbStandard.lblOrologio.Height = tlbStandard.Height

        Me.CenterToScreen()

    End Sub

#End Region

    ''' <summary>
    ''' Leaves without saving anything. CurrentOptions and the security file keep the values they
    ''' had when the form opened.
    ''' </summary>
    Private Sub btnAnnulla_Click(sender As Object, e As EventArgs)

        'esce
        Me.Dispose()

    End Sub

    Private Sub tlbBtnHelp_Click(sender As Object, e As EventArgs)

        FunzioniToolbar("HELP")

    End Sub

    ''' <summary>
    ''' Dispatches toolbar actions by code. Only "HELP" is handled, and any other code does nothing.
    ''' </summary>
    Private Sub FunzioniToolbar(ByVal CodiceFunzione As String)

        Select Case CodiceFunzione

            Case "HELP"
                ' The help topic depends on the saved language. Only the exact upper-case
                ' "ITALIANO" opens the Italian topic, matching the upper-case form that
                ' btnOK_Click stores.
                If ConfigurazioniSoftware.CurrentOptions.LinguaUtente = "ITALIANO" Then
                    ConfigurazioniSoftware.Help_Avvia("Configurazioni Software")
                Else
                    ConfigurazioniSoftware.Help_Avvia("Software Configurations")
                End If

        End Select

    End Sub

    Private Sub btnExcel_BordiColore_Click(sender As Object, e As EventArgs)

        ' The dialog opens on the current swatch colour. Cancel leaves the swatch unchanged, and
        ' the dialog is disposed afterwards in either case.
        Dim DialogoColore As New ColorDialog()

        With DialogoColore
            .Color = txtExcel_BordiColore.BackgroundStyle.BackColor
            If .ShowDialog() = Windows.Forms.DialogResult.OK Then
                txtExcel_BordiColore.BackgroundStyle.BackColor = .Color
            End If
        End With
        DialogoColore.Dispose()

    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs)

        ' Validation runs before any write. A failed password check shows a warning, focuses the
        ' faulty box and returns, so none of the options are changed.
        With ConfigurazioniSoftware
            'controlli
            If chkPasswordAbilita.Checked Then
                ' Trailing spaces are ignored for the emptiness test, so a password of only spaces
                ' is rejected with message 180.
                If txtPassword.Text.TrimEnd.Length = 0 Then
                    MessageBox.Show(.DescrizioniInLingua.Item(180), .DescrizioniInLingua.Item(.Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    txtPassword.Focus()
                    Exit Sub
                End If
                ' The comparison uses the untrimmed texts. Both boxes must match exactly, or
                ' message 181 is shown and focus moves to the confirmation box.
                If txtPassword.Text <> txtPasswordConferma.Text Then
                    MessageBox.Show(.DescrizioniInLingua.Item(181), .DescrizioniInLingua.Item(.Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    txtPasswordConferma.Focus()
                    Exit Sub
                End If
            End If

            'salvataggio
            With .CurrentOptions
                ' The language is stored in upper case. IsLinguaModificata is raised only when the
                ' new value differs, so picking the same language leaves the flag as it was.
                If .LinguaUtente <> cmbLingua.Text.ToUpper Then
                    .LinguaUtente = cmbLingua.Text.ToUpper
                    .IsLinguaModificata = True
                End If
                .Valuta = txtValuta.Text.Trim
                ' An empty box counts as 0, as an empty number box does elsewhere.
                .Decimali = CInt(Val(txtDecimali.Text))
                ' Val reads only the leading number and CInt rounds to even. "12abc" becomes 12,
                ' and "2.5" becomes 2.
                .GiorniGiallo = CInt(Val(txtGiorniGiallo.Text))
                .GiorniRosso = CInt(Val(txtGiorniRosso.Text))
                ' The colour is stored as the string of its signed ARGB integer, the same form
                ' that Load parses with CInt.
                .Excel_BordiColore = txtExcel_BordiColore.BackgroundStyle.BackColor.ToArgb.ToString.Trim

                .EntrateIncassateAsDefault = chkEntrateDefaultIncassate.Checked
                .SpesePagateAsDefault = chkSpeseDefaultPagate.Checked
                .HasCategorieDefault = chkCategorieDefault.Checked
                .HasDescrizioniForCategoria = chkDescrizioniForCategoria.Checked

                ' When the password is enabled it is written, without trailing spaces, into the
                ' first row of dtArchivio and the file is re-encrypted. That first row must exist,
                ' or the indexer throws. When disabled, only HasPassword is cleared and the
                ' security file is left as it is.
                If chkPasswordAbilita.Checked Then
                    .HasPassword = True
                    FunzioniSicurezza.dtArchivio.Rows(0).Item("Password") = txtPassword.Text.TrimEnd

                    FunzioniSicurezza.EncryptFile()

                Else
                    .HasPassword = False
                End If

                ' Save runs once, after every option has been assigned, and the form is then
                ' disposed.
                .Save()

            End With

        End With

        'esce
        Me.Dispose()

    End Sub

    Private Sub chkPasswordAbilita_CheckedChanged(sender As Object, e As EventArgs)

        ' Every toggle clears both boxes. Turning the option off and on again therefore forces the
        ' password to be typed and confirmed anew.
        txtPassword.Enabled = chkPasswordAbilita.Checked
        txtPassword.Text = String.Empty
        txtPasswordConferma.Enabled = chkPasswordAbilita.Checked
        txtPasswordConferma.Text = String.Empty

    End Sub

    'gestioni files e sicurezza
    Private ReadOnly FunzioniFiles As New FunzioniComuni.GestioneFiles
    ''' <summary>
    ''' One instance per form. Its dtArchivio is filled by the decryption in Load and written back
    ''' in btnOK_Click, so both methods rely on this same object.
    ''' </summary>
    Private ReadOnly FunzioniSicurezza As New FunzioniComuni.GestioneSicurezza

End Class
