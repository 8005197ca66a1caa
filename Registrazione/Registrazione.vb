' Collects a person's or company's details, sends a license request and accepts a registration
' key, with every control created and laid out in code. The Load handler builds the controls from
' the ConfigurazioniSoftware property and fills them from CurrentUser, then calls ConfiguraOggetti
' to apply standard styling and compute pixel positions and the form size. btnInvia_Click
' validates the input and writes it back to CurrentUser. It then generates a test key through
' GestioneLicenza and opens the request page, or saves an HTML redirect file through
' GenerateFileRequest when the site cannot be reached. btnRegistra_Click passes the typed key to
' the same GestioneLicenza instance and stores it only if TestaLicenza accepts it.
' ConfigurazioniSoftware must be assigned before the form is shown, because Load and every handler
' dereference it.
Imports DevComponents.DotNetBar

Imports Configurazioni
Imports FunzioniComuni
Imports FunzioniComuni.GestioneWeb

Public Class Registrazione

#Region " Dichiarazioni Variabili "

#Region " Oggetti DBService "

    ''' <summary>
    ''' Supplies the language texts, the current user and options, the screen scale factors and the
    ''' image lists; it is set only through the ConfigurazioniSoftware property.
    ''' </summary>
    Private _ConfigurazioniSoftware As ConfigurazioniSoftware
    ''' <summary>
    ''' Created with the form and replaceable through GestioneLicenza; the same instance generates
    ''' the test key in btnInvia_Click and checks the key in btnRegistra_Click.
    ''' </summary>
    Private _GestioneLicenza As New Licenza


#End Region

#Region " Variabili private "

    Private ReadOnly FunzioniStringhe As New FormattaStringhe

#End Region

#Region " Pannelli "

    ''' <summary>
    ''' The personal fields (surname, name, tax code) and the company fields live in these panels,
    ''' not in the form's own Controls, so the required-field check in btnInvia_Click must scan each
    ''' panel separately.
    ''' </summary>
    Private ReadOnly panelPersonaFisica As New MyPanel
    Private ReadOnly panelPersonaGiuridica As New MyPanel

#End Region

#Region "Controlli variabili "

    'Labels
    Private ReadOnly lblCognome As New MyLabel(1)
    Private ReadOnly lblNome As New MyLabel(1)
    Private ReadOnly lblCodiceFiscale As New MyLabel(1)
    Private ReadOnly lblRagioneSociale As New MyLabel(1)
    Private ReadOnly lblPartitaIva As New MyLabel(1)
    Private ReadOnly lblCodiceFiscaleAzienda As New MyLabel(1)
    Private ReadOnly lblIndirizzo As New MyLabel(1)
    Private ReadOnly lblCap As New MyLabel(1)
    Private ReadOnly lblCitta As New MyLabel(1)
    Private ReadOnly lblProvincia As New MyLabel(1)
    Private ReadOnly lblNazione As New MyLabel(1)
    Private ReadOnly lblTerritorio As New MyLabel(1)

    'Numerici
    Private ReadOnly txtCodice As New MyNumericBox

    'Testi     
    Private ReadOnly txtCognome As New MyTextBox(1)
    Private ReadOnly txtNome As New MyTextBox(1)
    Private ReadOnly txtCodiceFiscale As New MyTextBox(1)
    Private ReadOnly txtRagioneSociale As New MyTextBox(1)
    Private ReadOnly txtPartitaIva As New MyTextBox(1)
    Private ReadOnly txtCodiceFiscaleAzienda As New MyTextBox(1)
    Private ReadOnly txtIndirizzo As New MyTextBox(1)
    Private ReadOnly txtCap As New MyTextBox(1)
    Private ReadOnly txtCitta As New MyTextBox(1)
    Private ReadOnly txtProvincia As New MyTextBox(1)
    Private ReadOnly txtNazione As New MyTextBox(1)


    ''' <summary>
    ''' The recipient code pair sits on the company panel in the same row as the VAT number; its
    ''' horizontal position and width are computed in ConfiguraOggetti.
    ''' </summary>
    Private ReadOnly lblCodiceDestinatario As New MyLabel(1)
    Private ReadOnly txtCodiceDestinatario As New MyTextBox(1)

    Private ReadOnly lblMail As New MyLabel(1)
    Private ReadOnly lblRegistrazione As New MyLabel(1)
    Private ReadOnly txtMail As New MyTextBox(1)
    ''' <summary>
    ''' Registration key box, forced to upper case and limited to 10 characters in Load.
    ''' </summary>
    Private ReadOnly txtRegistrazione As New MyTextBox(1)

    Private ReadOnly lblSito As New MyLabel(1)
    ''' <summary>
    ''' Two link labels: the web site and a support request page whose address is built in Load.
    ''' </summary>
    Private ReadOnly txtSito As New MyLinkLabel
    Private ReadOnly txtSupport As New MyLinkLabel

    ''' <summary>
    ''' Created as plain fields, so their Click handlers are attached by AddHandler in Load rather
    ''' than by Handles clauses.
    ''' </summary>
    Private ReadOnly btnInvia As New MyButton(1)
    Private ReadOnly btnRegistra As New MyButton(1)
    Private ReadOnly btnAnnulla As New MyButton(1)

    ''' <summary>
    ''' Toolbar with a single help button, which opens the same help topic as the help key in
    ''' Registrazione_KeyDown.
    ''' </summary>
    Private ReadOnly tlbStandard As New MyBubbleBar
    Private ReadOnly tlbBtnHelp As New MyBubbleBarButton

#End Region

#End Region

#Region " Proprietà "

#Region "Oggetto ToTrackOrders"




    ''' <summary>
    ''' Must be assigned before the form loads; Registrazione_Load reads it with no null check.
    ''' </summary>
    Public Property ConfigurazioniSoftware() As ConfigurazioniSoftware
        Get
            Return _ConfigurazioniSoftware
        End Get
        Set(ByVal value As ConfigurazioniSoftware)
            _ConfigurazioniSoftware = value
        End Set
    End Property


    ''' <summary>
    ''' Replacing this instance changes the object used both for generating the test key and for
    ''' testing the typed key.
    ''' </summary>
    Public Property GestioneLicenza() As Licenza
        Get
            Return _GestioneLicenza
        End Get
        Set(ByVal value As Licenza)
            _GestioneLicenza = value
        End Set
    End Property

#End Region

#End Region

#Region " Metodi Pubblici "

    ''' <summary>
    ''' Builds the whole dialog: each label gets a text index, and each control gets a row and, for
    ''' most of them, a column. Controls given only a row have their Left computed later in
    ''' ConfiguraOggetti.
    ''' </summary>
    Private Sub Registrazione_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        AddHandler Me.btnInvia.Click, AddressOf btnInvia_Click
        AddHandler Me.btnRegistra.Click, AddressOf btnRegistra_Click
        AddHandler Me.btnAnnulla.Click, AddressOf btnAnnulla_Click

        ' The form stays hidden while controls are added and moved, and is shown again only after
        ' ConfiguraOggetti has finished.
        Me.Visible = False

        With Me.ConfigurazioniSoftware
            .DefinizioneObjStd(Me, "")

            ' The title joins description 63, the localized version word and the application
            ' version, in the form "text (Version x)".
            Me.Text = .DescrizioniInLingua(63) & " (" & .DescrizioniInLingua(.Constants.StandardDescriptions.Versione) & " " & .Constants.Application.Versione & ")"

            'Aggiunge la toolbar standard
            Me.tlbBtnHelp.TooltipText = .DescrizioniInLingua(.Constants.StandardDescriptions.Help) & " (" & Me.ConfigurazioniSoftware.Constants.Key.Help.ToString & ")"
            Me.tlbBtnHelp.Image = .ToolbarImageList("HELP")
            Me.tlbStandard.MenuBarTab.Buttons.Add(Me.tlbBtnHelp)
            AddHandler Me.tlbBtnHelp.Click, AddressOf tlbBtnHelp_Click
            Me.Controls.Add(Me.tlbStandard)


            ' The personal panel takes form row 1 and the company panel row 2. Rows of controls
            ' inside a panel are counted from 1 within that panel.
            Me.panelPersonaFisica.PosizioneRiga = 1
            Me.Controls.Add(Me.panelPersonaFisica)


            '
            'lblCognome
            '   
            With Me.lblCognome
                .IndiceDescrizione = 64
                .PosizioneRiga = 1
                .PosizioneColonna = 1
                Me.panelPersonaFisica.Controls.Add(Me.lblCognome)
            End With

            '
            'txtCognome
            '
            With Me.txtCognome
                ' Each text box takes its label's row and the next column. Later boxes reuse
                ' txtCognome's column, so the personal boxes line up in one column.
                .PosizioneRiga = Me.lblCognome.PosizioneRiga
                .PosizioneColonna = Me.lblCognome.PosizioneColonna + 1
                ' Every box is prefilled from the stored CurrentUser values, and btnInvia_Click
                ' writes the edited values back into the same properties.
                .Text = Me.ConfigurazioniSoftware.CurrentUser.Cognome
                .Definisci_MaxLength(100)
                Me.panelPersonaFisica.Controls.Add(Me.txtCognome)
            End With


            '
            'lblNome
            '   
            With Me.lblNome
                .IndiceDescrizione = 65
                .PosizioneRiga = lblCognome.PosizioneRiga + 1
                .PosizioneColonna = lblCognome.PosizioneColonna
                Me.panelPersonaFisica.Controls.Add(Me.lblNome)
            End With

            '
            'txtNome
            '
            With Me.txtNome
                .PosizioneRiga = Me.lblNome.PosizioneRiga
                .PosizioneColonna = Me.txtCognome.PosizioneColonna
                .Text = Me.ConfigurazioniSoftware.CurrentUser.Nome
                .Definisci_MaxLength(100)
                Me.panelPersonaFisica.Controls.Add(Me.txtNome)
            End With

            '
            'lblCodiceFiscale
            '   
            With Me.lblCodiceFiscale
                .IndiceDescrizione = 66
                .PosizioneRiga = lblNome.PosizioneRiga + 1
                .PosizioneColonna = lblCognome.PosizioneColonna
                Me.panelPersonaFisica.Controls.Add(Me.lblCodiceFiscale)
            End With

            '
            'txtCodiceFiscale
            '
            With Me.txtCodiceFiscale
                .PosizioneRiga = Me.lblCodiceFiscale.PosizioneRiga
                .PosizioneColonna = txtCognome.PosizioneColonna
                .Text = Me.ConfigurazioniSoftware.CurrentUser.CodiceFiscale
                .Definisci_MaxLength(50)
                Me.panelPersonaFisica.Controls.Add(Me.txtCodiceFiscale)
            End With

            'PANNELLO PERSONA GIURIDICA
            Me.panelPersonaGiuridica.PosizioneRiga = Me.panelPersonaFisica.PosizioneRiga + 1
            Me.Controls.Add(Me.panelPersonaGiuridica)

            '
            'lblRagioneSociale
            '   
            With Me.lblRagioneSociale
                ' Row numbering restarts at 1 inside the company panel.
                .IndiceDescrizione = 67
                .PosizioneRiga = 1
                .PosizioneColonna = 1
                Me.panelPersonaGiuridica.Controls.Add(Me.lblRagioneSociale)
            End With

            '
            'txtRagioneSociale
            '
            With Me.txtRagioneSociale
                .PosizioneRiga = Me.lblRagioneSociale.PosizioneRiga
                .PosizioneColonna = Me.lblRagioneSociale.PosizioneColonna + 1
                .Text = Me.ConfigurazioniSoftware.CurrentUser.RagioneSociale
                .Definisci_MaxLength(100)
                Me.panelPersonaGiuridica.Controls.Add(Me.txtRagioneSociale)
            End With

            '
            'lblPartitaIva
            '   
            With Me.lblPartitaIva
                .IndiceDescrizione = 68
                .PosizioneRiga = lblRagioneSociale.PosizioneRiga + 1
                .PosizioneColonna = lblRagioneSociale.PosizioneColonna
                Me.panelPersonaGiuridica.Controls.Add(Me.lblPartitaIva)
            End With

            '
            'txtPartitaIva
            '
            With Me.txtPartitaIva
                .PosizioneRiga = Me.lblPartitaIva.PosizioneRiga
                .PosizioneColonna = txtRagioneSociale.PosizioneColonna
                .Text = Me.ConfigurazioniSoftware.CurrentUser.PartitaIva
                .Definisci_MaxLength(30)
                Me.panelPersonaGiuridica.Controls.Add(Me.txtPartitaIva)
            End With


            '
            'lblCodiceFiscale
            '   
            With Me.lblCodiceFiscaleAzienda
                ' Uses the same description index as the personal tax code label, and has no
                ' column. ConfiguraOggetti puts it to the right of txtPartitaIva.
                .IndiceDescrizione = 66
                .PosizioneRiga = lblPartitaIva.PosizioneRiga
                Me.panelPersonaGiuridica.Controls.Add(Me.lblCodiceFiscaleAzienda)
            End With

            '
            'txtCodiceFiscale
            '
            With Me.txtCodiceFiscaleAzienda
                ' Shares the VAT row; its Left is chained after lblCodiceFiscaleAzienda in
                ' ConfiguraOggetti.
                .PosizioneRiga = Me.lblPartitaIva.PosizioneRiga
                .Text = Me.ConfigurazioniSoftware.CurrentUser.CodiceFiscaleAzienda
                .Definisci_MaxLength(30)
                Me.panelPersonaGiuridica.Controls.Add(Me.txtCodiceFiscaleAzienda)
            End With


            '
            'lblCodiceDestinatario 
            '
            With Me.lblCodiceDestinatario
                .IndiceDescrizione = 899
                .PosizioneRiga = lblPartitaIva.PosizioneRiga
                Me.panelPersonaGiuridica.Controls.Add(Me.lblCodiceDestinatario)
            End With

            '
            'txtCodiceDestinatario
            '

            With Me.txtCodiceDestinatario
                ' Its width is stretched in ConfiguraOggetti so its right edge meets the right
                ' edge of txtRagioneSociale.
                .PosizioneRiga = Me.lblPartitaIva.PosizioneRiga
                .Text = Me.ConfigurazioniSoftware.CurrentUser.CodiceDestinatario
                .Definisci_MaxLength(20)
                Me.panelPersonaGiuridica.Controls.Add(Me.txtCodiceDestinatario)
            End With

            'THESE ARE CONTROLS ON CURRENT FORM
            '
            'lblIndirizzo
            '   
            With Me.lblIndirizzo
                .IndiceDescrizione = 69
                ' Form rows continue from the company panel's rows. lblPartitaIva is row 2 inside
                ' the panel and the panel is form row 2, so the address row is 3 and falls
                ' directly below the panel.
                .PosizioneRiga = lblPartitaIva.PosizioneRiga + 1
                .PosizioneColonna = 1
                Me.Controls.Add(Me.lblIndirizzo)
            End With

            '
            'txtIndirizzo 
            '
            With Me.txtIndirizzo
                .PosizioneRiga = Me.lblIndirizzo.PosizioneRiga
                ' Column 2 is fixed here, and the CAP, country and mail boxes copy it so that all
                ' of them align.
                .PosizioneColonna = 2
                .Text = Me.ConfigurazioniSoftware.CurrentUser.Indirizzo
                .Definisci_MaxLength(100)
                ' A non-zero IndiceMsg makes the box mandatory: btnInvia_Click stops on an empty
                ' one and shows the message with that index. Address, CAP, city, country and mail
                ' are set this way; province is not.
                .IndiceMsg = 164
                Me.Controls.Add(Me.txtIndirizzo)
            End With

            '
            'lblCap 
            '   
            With Me.lblCap
                .IndiceDescrizione = 70
                .PosizioneRiga = Me.lblIndirizzo.PosizioneRiga + 1
                .PosizioneColonna = Me.lblIndirizzo.PosizioneColonna
                Me.Controls.Add(Me.lblCap)
            End With

            '
            'txtCap 
            '
            With Me.txtCap
                .PosizioneRiga = Me.lblCap.PosizioneRiga
                .PosizioneColonna = Me.txtIndirizzo.PosizioneColonna
                .Text = Me.ConfigurazioniSoftware.CurrentUser.CAP
                .Definisci_MaxLength(8)
                .IndiceMsg = 165
                Me.Controls.Add(Me.txtCap)
            End With


            '
            'lblCitta  
            '   
            With Me.lblCitta
                ' City and province share the CAP row with no column; their Left values are
                ' chained after txtCap in ConfiguraOggetti.
                .IndiceDescrizione = 71
                .PosizioneRiga = lblCap.PosizioneRiga
                Me.Controls.Add(Me.lblCitta)
            End With

            '
            'txtCitta  
            '
            With Me.txtCitta
                .PosizioneRiga = Me.lblCitta.PosizioneRiga
                .Text = Me.ConfigurazioniSoftware.CurrentUser.Citta
                .Definisci_MaxLength(65)
                .IndiceMsg = 166
                Me.Controls.Add(Me.txtCitta)
            End With


            '
            'lblProvincia   
            '   
            With Me.lblProvincia
                .IndiceDescrizione = 72
                .PosizioneRiga = lblCap.PosizioneRiga
                Me.Controls.Add(Me.lblProvincia)
            End With

            '
            'txtProvincia   
            '
            With Me.txtProvincia
                .PosizioneRiga = Me.lblProvincia.PosizioneRiga
                .Text = Me.ConfigurazioniSoftware.CurrentUser.Provincia
                ' Has no IndiceMsg, so an empty province passes the required-field check.
                .Definisci_MaxLength(5)
                Me.Controls.Add(Me.txtProvincia)
            End With

            '
            'lblNazione
            '   
            With Me.lblNazione
                .IndiceDescrizione = 73
                .PosizioneRiga = Me.lblCap.PosizioneRiga + 1
                .PosizioneColonna = Me.lblIndirizzo.PosizioneColonna
                Me.Controls.Add(Me.lblNazione)
            End With

            '
            'txtNazione
            '
            With Me.txtNazione
                .PosizioneRiga = Me.lblNazione.PosizioneRiga
                .PosizioneColonna = Me.txtIndirizzo.PosizioneColonna
                ' Required field; for a user with no stored data and Italian as the language,
                ' ConfiguraOggetti fills it with a default.
                .IndiceMsg = 105
                .Text = Me.ConfigurazioniSoftware.CurrentUser.Nazione
                .Definisci_MaxLength(50)
                Me.Controls.Add(Me.txtNazione)
            End With

            '
            'lblMail
            '
            With Me.lblMail
                .IndiceDescrizione = 74
                .PosizioneRiga = Me.lblNazione.PosizioneRiga + 1
                .PosizioneColonna = Me.lblIndirizzo.PosizioneColonna
                Me.Controls.Add(Me.lblMail)
            End With

            '
            'txtMail
            '
            With Me.txtMail
                .PosizioneRiga = Me.lblMail.PosizioneRiga
                .PosizioneColonna = Me.txtIndirizzo.PosizioneColonna
                ' Index 104 is used both as the empty-field message and as the message for a bad
                ' mail format in btnInvia_Click.
                .IndiceMsg = 104
                .Text = Me.ConfigurazioniSoftware.CurrentUser.Mail
                .Definisci_MaxLength(50)
                Me.Controls.Add(Me.txtMail)
            End With

            '
            'lblRegistrazione
            '
            With Me.lblRegistrazione
                .IndiceDescrizione = 76
                .PosizioneRiga = Me.lblMail.PosizioneRiga + 1
                .PosizioneColonna = Me.lblMail.PosizioneColonna
                Me.Controls.Add(Me.lblRegistrazione)
            End With

            '
            'txtRegistrazione
            '
            With Me.txtRegistrazione
                .PosizioneRiga = Me.lblRegistrazione.PosizioneRiga
                .PosizioneColonna = Me.txtMail.PosizioneColonna
                ' Upper-case casing makes both the prefilled key and any typed key reach
                ' TestaLicenza in capitals.
                .CharacterCasing = CharacterCasing.Upper
                .Text = Me.ConfigurazioniSoftware.CurrentUser.License.RegistrationKey
                .Definisci_MaxLength(10)
                Me.Controls.Add(Me.txtRegistrazione)
            End With

            '
            'lblSito
            '
            With Me.lblSito
                ' Font size scales with the height factor; for example, a factor of 1.25 turns 14
                ' points into 17.5.
                .Font = New Font("Trebuchet MS", 14 * Me.ConfigurazioniSoftware.Constants.Screen.Height_FattoreMoltiplicativo, FontStyle.Regular, GraphicsUnit.Point)
                .IndiceDescrizione = 95
                Me.Controls.Add(Me.lblSito)
            End With

            '
            'txtSito
            '
            With Me.txtSito
                .Font = New Font("Trebuchet MS", 14 * Me.ConfigurazioniSoftware.Constants.Screen.Height_FattoreMoltiplicativo, FontStyle.Regular, GraphicsUnit.Point)
                .ForeColor = Color.Blue
                .Text = "www.quasavan.example"
                .Cursor = Cursors.Hand
                .MsgConnessione = Me.ConfigurazioniSoftware.DescrizioniInLingua(Me.ConfigurazioniSoftware.Constants.Messages.Connessione)
                ' The localized path is appended only when LinguaUtente equals the upper-case
                ' Italian value exactly; any other value uses the base site address.
                If Me.ConfigurazioniSoftware.CurrentOptions.LinguaUtente = "ITALIANO" Then
                    .Links(0).LinkData = Me.ConfigurazioniSoftware.Constants.Site.WebUrl & "/it/"
                Else
                    .Links(0).LinkData = Me.ConfigurazioniSoftware.Constants.Site.WebUrl
                End If
            End With
            Me.Controls.Add(Me.txtSito)


            '
            'txtSupport
            '
            With Me.txtSupport
                .Font = New Font("Trebuchet MS", 14 * Me.ConfigurazioniSoftware.Constants.Screen.Height_FattoreMoltiplicativo, FontStyle.Regular, GraphicsUnit.Point)
                .ForeColor = Color.Blue
                .Cursor = Cursors.Hand
                .MsgConnessione = Me.ConfigurazioniSoftware.DescrizioniInLingua(Me.ConfigurazioniSoftware.Constants.Messages.Connessione)
                .Text = Me.ConfigurazioniSoftware.DescrizioniInLingua(96)
                ' Built from the mail stored when the form loads, not from txtMail, so a mail
                ' typed in this dialog does not reach the link until the form is opened again. The
                ' email parameter is appended only when the stored mail is non-empty.
                Dim WebHelpRequestUrl As String = "http://shop.quasavan.example/help-request.php?software=" & Me.ConfigurazioniSoftware.Constants.Application.NomeSoftware
                If Me.ConfigurazioniSoftware.CurrentUser.Mail.Length > 0 Then
                    WebHelpRequestUrl = WebHelpRequestUrl & "&email=" & Me.ConfigurazioniSoftware.CurrentUser.Mail
                End If
                .Links(0).LinkData = WebHelpRequestUrl
                Me.Controls.Add(Me.txtSupport)
            End With

            '
            'btnAnnullaRegistrazione
            '
            With Me.btnAnnulla
                ' Uses the standard cancel description instead of a numbered index.
                .IndiceDescrizione = ConfigurazioniSoftware.Constants.StandardDescriptions.Annulla
                .Image = Me.ConfigurazioniSoftware.imlMenu.Images("ESCI")
                .ImageAlign = ContentAlignment.TopCenter
                .TextAlign = ContentAlignment.BottomCenter
                Me.Controls.Add(Me.btnAnnulla)
            End With


            '
            'btnInvio
            '
            With Me.btnInvia
                .IndiceDescrizione = 77
                .Image = Me.ConfigurazioniSoftware.imlMenu.Images("MAIL")
                .ImageAlign = ContentAlignment.TopCenter
                .TextAlign = ContentAlignment.BottomCenter
                Me.Controls.Add(Me.btnInvia)
            End With

            '
            'btnRegistra
            '
            With Me.btnRegistra
                .IndiceDescrizione = 78
                .Image = Me.ConfigurazioniSoftware.imlMenu.Images("REGISTRA")
                .ImageAlign = ContentAlignment.TopCenter
                .TextAlign = ContentAlignment.BottomCenter
                Me.Controls.Add(Me.btnRegistra)
            End With
        End With

        ' Must run after every control has been added, because it reads the sizes and positions
        ' that the standard configuration produces.
        Me.ConfiguraOggetti()

        Me.Visible = True
    End Sub

    ''' <summary>
    ''' Enter is turned into a Tab keystroke, so pressing it moves focus to the next field.
    ''' </summary>
    Private Sub Registrazione_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress
        If e.KeyChar = Microsoft.VisualBasic.ChrW(Keys.Return) Then
            'Indico un tasto generico per evitare di avere 2 true sulla stessa form
            Windows.Forms.SendKeys.Send(Microsoft.VisualBasic.vbTab)
        End If
    End Sub

    ''' <summary>
    ''' Opens the help topic in Italian or English; the topic is chosen by the same exact language
    ''' comparison used elsewhere in the form.
    ''' </summary>
    Private Sub Registrazione_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Me.ConfigurazioniSoftware.Constants.Key.Help Then
            If Me.ConfigurazioniSoftware.CurrentOptions.LinguaUtente = "ITALIANO" Then
                Me.ConfigurazioniSoftware.Help_Avvia("Registrazione")
            Else
                Me.ConfigurazioniSoftware.Help_Avvia("Registration")
            End If
        End If
    End Sub

    ''' <summary>
    ''' The form is disposed when it closes, so an instance cannot be shown again after being
    ''' closed.
    ''' </summary>
    Private Sub Registrazione_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Me.Dispose()
    End Sub

    ''' <summary>
    ''' Closes the form without writing anything; CurrentUser changes only in btnInvia_Click, so
    ''' edits made in the boxes are discarded.
    ''' </summary>
    Private Sub btnAnnulla_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Me.Dispose()
    End Sub

#End Region


#Region " Metodi Privati "

    ''' <summary>
    ''' Applies the standard configuration and then positions, from left to right, the controls that
    ''' have no column. It then places the buttons and links, sizes the form and centres it on
    ''' screen. Each gap is multiplied by the screen width or height factor.
    ''' </summary>
    Private Sub ConfiguraOggetti()
        Dim altezzaMassima As Integer

        ' Both branches apply the standard configuration. For a user without stored data, the
        ' Italian default country is assigned afterwards, so it is the value that remains in the
        ' box; this comparison ignores case.
        If Me.ConfigurazioniSoftware.CurrentUser.HasData Then
            'Riporto gli oggetti ai valori originali
            Me.ConfigurazioniSoftware.ConfigurazioneStandardOggetti(Me, Nothing)
        Else
            Me.ConfigurazioniSoftware.ConfigurazioneStandardOggetti(Me, Nothing)
            If Me.ConfigurazioniSoftware.CurrentOptions.LinguaUtente.ToUpper = "ITALIANO" Then
                Me.txtNazione.Text = "Italia"
            End If

        End If

        ' The panels start at the address label's Left, so the labels inside them line up with the
        ' labels placed directly on the form.
        Me.panelPersonaFisica.Left = Me.lblIndirizzo.Left
        Me.panelPersonaGiuridica.Left = Me.panelPersonaFisica.Left

        ' Each Left is the previous control's Left plus its Width plus a scaled gap. For example,
        ' with txtPartitaIva at Left 200 and Width 150 and a factor of 1, the label lands at 370.
        Me.lblCodiceFiscaleAzienda.Left = Me.txtPartitaIva.Left + Me.txtPartitaIva.Width + 20 * Me.ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo
        Me.txtCodiceFiscaleAzienda.Left = Me.lblCodiceFiscaleAzienda.Left + Me.lblCodiceFiscaleAzienda.Width + 20 * Me.ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo

        Me.lblCodiceDestinatario.Left = Me.txtCodiceFiscaleAzienda.Left + Me.txtCodiceFiscaleAzienda.Width + 10 * Me.ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo
        Me.txtCodiceDestinatario.Left = Me.lblCodiceDestinatario.Left + Me.lblCodiceDestinatario.Width + 10 * Me.ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo
        ' The width makes the right edge equal to the right edge of txtRagioneSociale. For
        ' example, with the company box at Left 150 and Width 500 (right edge 650) and this box at
        ' Left 560, the width becomes 90.
        Me.txtCodiceDestinatario.Width = Me.txtRagioneSociale.Left + Me.txtRagioneSociale.Width - Me.txtCodiceDestinatario.Left

        ' Same chaining on the CAP row, with 15-pixel scaled gaps: CAP, then city label and box,
        ' then province label and box.
        Me.lblCitta.Left = Me.txtCap.Left + Me.txtCap.Width + 15 * Me.ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo
        Me.txtCitta.Left = Me.lblCitta.Left + Me.lblCitta.Width + 15 * Me.ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo
        Me.lblProvincia.Left = Me.txtCitta.Left + Me.txtCitta.Width + 15 * Me.ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo
        Me.txtProvincia.Left = Me.lblProvincia.Left + Me.lblProvincia.Width + 15 * Me.ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo

        ' The buttons go 20 scaled pixels below the registration box and share one Top.
        Me.btnAnnulla.Top = Me.txtRegistrazione.Top + Me.txtRegistrazione.Height + 20 * Me.ConfigurazioniSoftware.Constants.Screen.Height_FattoreMoltiplicativo
        Me.btnInvia.Top = Me.btnAnnulla.Top
        Me.btnRegistra.Top = Me.btnAnnulla.Top

        ' Annulla's right edge matches txtProvincia's right edge, the rightmost point of the
        ' address rows. Invia and Registra are placed to its left, so from left to right the order
        ' is Registra, Invia, Annulla.
        Me.btnAnnulla.Left = Me.txtProvincia.Left + Me.txtProvincia.Width - Me.btnAnnulla.Width
        Me.btnInvia.Left = Me.btnAnnulla.Left - Me.btnInvia.Width - 10 * Me.ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo
        Me.btnRegistra.Left = Me.btnInvia.Left - Me.btnRegistra.Width - 10 * Me.ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo
        Me.txtRegistrazione.Width = 100 * Me.ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo

        ' All three buttons get the tallest button's height plus 40 scaled pixels. For example,
        ' heights of 30, 34 and 32 with a factor of 1 give 74 for each.
        altezzaMassima = Me.btnInvia.Height
        altezzaMassima = Math.Max(altezzaMassima, Me.btnRegistra.Height)
        altezzaMassima = Math.Max(altezzaMassima, Me.btnAnnulla.Height)
        altezzaMassima = altezzaMassima + CInt(40 * Me.ConfigurazioniSoftware.Constants.Screen.Height_FattoreMoltiplicativo)

        Me.btnRegistra.Height = altezzaMassima
        Me.btnInvia.Height = altezzaMassima
        Me.btnAnnulla.Height = altezzaMassima

        Me.lblSito.Left = Me.lblMail.Left
        ' The site link's bottom is aligned with the buttons' bottom, so it must be computed after
        ' the heights are set just above.
        Me.lblSito.Top = Me.btnRegistra.Top + Me.btnRegistra.Height - Me.txtSito.Height
        Me.txtSito.Top = Me.lblSito.Top
        Me.txtSito.Left = Me.lblSito.Left + Me.lblSito.Width + 10 * Me.ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo

        ' The support link sits 10 scaled pixels above the site link, starting at the same Left.
        Me.txtSupport.Top = Me.lblSito.Top - Me.txtSupport.Height - 10 * Me.ConfigurazioniSoftware.Constants.Screen.Height_FattoreMoltiplicativo
        Me.txtSupport.Left = Me.lblSito.Left

        ' Annulla is the rightmost and lowest control, so the form size is its right and bottom
        ' edges plus fixed scaled margins.
        Me.Width = (Me.btnAnnulla.Left + Me.btnAnnulla.Width) + 20 * Me.ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo
        Me.Height = Me.btnAnnulla.Top + Me.btnAnnulla.Height + 40 * Me.ConfigurazioniSoftware.Constants.Screen.Height_FattoreMoltiplicativo

        'Controllo che la Form Frm_Registrazione the tool bar standard non vada in conflitto
        'con nessun altro pannello che sia stato creato su differenti risoluzioni
        Me.tlbStandard.lblOrologio.Left = Me.Width - Me.tlbStandard.lblOrologio.Width
        Me.tlbStandard.lblOrologio.Height = Me.tlbStandard.Height

        'Forzo in centro della form qualsiasi sia la risoluzione
        Me.CenterToScreen()
    End Sub

    ''' <summary>
    ''' Same topic choice as the help key in Registrazione_KeyDown.
    ''' </summary>
    Private Sub tlbBtnHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If Me.ConfigurazioniSoftware.CurrentOptions.LinguaUtente = "ITALIANO" Then
            Me.ConfigurazioniSoftware.Help_Avvia("Registrazione")
        Else
            Me.ConfigurazioniSoftware.Help_Avvia("Registration")
        End If
    End Sub

    ''' <summary>
    ''' Invia una mail all'azienda produttrice per la richiesta di una licenza specifica del programma
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnInvia_Click(ByVal sender As Object, ByVal e As System.EventArgs)

        ' The checks run in a fixed order: a surname or company name, then the tax code or VAT
        ' number (Italian language only), then the mail format, then the required boxes. The data
        ' is saved, a test key is generated and the request is sent only after all of them pass;
        ' each failure shows a message and returns.
        Dim messaggio As String

        ' At least one of surname or company name is needed. If both are filled, the ElseIf chain
        ' takes only the surname branch, so the tax code is checked and the VAT number is not.
        If Me.txtCognome.Text.Trim.Length = 0 AndAlso Me.txtRagioneSociale.Text.Trim.Length = 0 Then
            messaggio = Me.ConfigurazioniSoftware.DescrizioniInLingua(106) & Environment.NewLine & Me.ConfigurazioniSoftware.DescrizioniInLingua(107)
            MessageBox.Show(messaggio, Me.ConfigurazioniSoftware.DescrizioniInLingua(Me.ConfigurazioniSoftware.Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        ElseIf Me.txtCognome.Text.Trim.Length > 0 Then
            ' The tax code is required only when the language is exactly the Italian value; other
            ' languages pass with it empty.
            If Me.txtCodiceFiscale.Text.Trim.Length = 0 AndAlso Me.ConfigurazioniSoftware.CurrentOptions.LinguaUtente = "ITALIANO" Then
                Me.txtCodiceFiscale.Focus()
                messaggio = Me.ConfigurazioniSoftware.DescrizioniInLingua(167)
                MessageBox.Show(messaggio, Me.ConfigurazioniSoftware.DescrizioniInLingua(Me.ConfigurazioniSoftware.Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Exit Sub
            End If
        ElseIf Me.txtRagioneSociale.Text.Trim.Length > 0 Then
            If Me.txtPartitaIva.Text.Trim.Length = 0 AndAlso Me.ConfigurazioniSoftware.CurrentOptions.LinguaUtente = "ITALIANO" Then
                Me.txtPartitaIva.Focus()
                messaggio = Me.ConfigurazioniSoftware.DescrizioniInLingua(168)
                MessageBox.Show(messaggio, Me.ConfigurazioniSoftware.DescrizioniInLingua(Me.ConfigurazioniSoftware.Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Exit Sub
            End If
        End If

        If Not System.Text.RegularExpressions.Regex.IsMatch(Me.txtMail.Text.Trim, "^([\w-\.]+)@((\[[0-9]{1,3}\.[0-9]{1,3}\.[0-9]{1,3}\.)|(([\w-]+\.)+))([a-zA-Z]{2,4}|[0-9]{1,3})(\]?)$") Then
            MessageBox.Show(Me.ConfigurazioniSoftware.DescrizioniInLingua(Me.txtMail.IndiceMsg), Me.ConfigurazioniSoftware.DescrizioniInLingua(Me.ConfigurazioniSoftware.Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Me.txtMail.Focus()
            Exit Sub
        End If
        ' From this point every early exit resets the cursor first; the earlier exits happen
        ' before the wait cursor is set.
        Me.Cursor = Cursors.WaitCursor

        ' Me.Controls holds only the form's direct children, so this loop sees the address, mail
        ' and key boxes but not the panel boxes. The first empty mandatory box, in the order it
        ' was added, gets the message and the focus.
        For Each myControl As Control In Me.Controls
            If TypeOf myControl Is MyTextBox Then
                Dim txtControl As MyTextBox = DirectCast(myControl, MyTextBox)
                With txtControl
                    If .IndiceMsg <> 0 AndAlso .Text.Trim.Length = 0 Then
                        Me.Cursor = Cursors.Default
                        MessageBox.Show(Me.ConfigurazioniSoftware.DescrizioniInLingua(.IndiceMsg), Me.ConfigurazioniSoftware.DescrizioniInLingua(Me.ConfigurazioniSoftware.Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        txtControl.Focus()
                        Exit Sub
                    End If
                End With
            End If
        Next

        ' Same mandatory check for the boxes inside the personal panel, and below for the company
        ' panel.
        For Each myControl As Control In Me.panelPersonaFisica.Controls
            If TypeOf myControl Is MyTextBox Then
                Dim txtControl As MyTextBox = DirectCast(myControl, MyTextBox)
                With txtControl
                    If .IndiceMsg <> 0 AndAlso .Text.Trim.Length = 0 Then
                        Me.Cursor = Cursors.Default
                        MessageBox.Show(Me.ConfigurazioniSoftware.DescrizioniInLingua(.IndiceMsg), Me.ConfigurazioniSoftware.DescrizioniInLingua(Me.ConfigurazioniSoftware.Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        txtControl.Focus()
                        Exit Sub
                    End If
                End With
            End If
        Next

        For Each myControl As Control In Me.panelPersonaGiuridica.Controls
            If TypeOf myControl Is MyTextBox Then
                Dim txtControl As MyTextBox = DirectCast(myControl, MyTextBox)
                With txtControl
                    If .IndiceMsg <> 0 AndAlso .Text.Trim.Length = 0 Then
                        Me.Cursor = Cursors.Default
                        MessageBox.Show(Me.ConfigurazioniSoftware.DescrizioniInLingua(.IndiceMsg), Me.ConfigurazioniSoftware.DescrizioniInLingua(Me.ConfigurazioniSoftware.Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        txtControl.Focus()
                        Exit Sub
                    End If
                End With
            End If
        Next

        ' Every field is trimmed and saved and Richieste is cleared before any network step, so
        ' the data stays written even if the request is never sent.
        With Me.ConfigurazioniSoftware.CurrentUser
            .Cognome = Me.txtCognome.Text.Trim
            .Nome = Me.txtNome.Text.Trim
            .CodiceFiscale = Me.txtCodiceFiscale.Text.Trim
            .RagioneSociale = Me.txtRagioneSociale.Text.Trim
            .PartitaIva = Me.txtPartitaIva.Text.Trim
            .CodiceFiscaleAzienda = Me.txtCodiceFiscaleAzienda.Text.Trim
            .CodiceDestinatario = Me.txtCodiceDestinatario.Text.Trim
            .Indirizzo = Me.txtIndirizzo.Text.Trim
            .CAP = Me.txtCap.Text.Trim
            .Citta = Me.txtCitta.Text.Trim
            .Provincia = Me.txtProvincia.Text.Trim
            .Nazione = Me.txtNazione.Text.Trim
            .Mail = Me.txtMail.Text.Trim
            .Richieste = String.Empty
            .Write()
        End With

        ' The key must be generated before GetSoftwareRequestsPage receives GestioneLicenza, both
        ' online and in GenerateFileRequest.
        Me.GestioneLicenza.GeneraChiaveLicenzaTest()
        ' The request date it sets is kept in the trial file.
        Me.ConfigurazioniSoftware.CurrentUser.Trial.Write()

        ' Falls back to the offline file both when the site is reported unavailable and when
        ' opening the page throws; the cursor is restored in either case.
        Dim webConnection As New FunzioniComuni.GestioneWeb

        Try
            If Not webConnection.WebSiteIsAvailable() Then
                GenerateFileRequest()
            Else
                webConnection.ApriIndirizzo(Me.ConfigurazioniSoftware.GetSoftwareRequestsPage(Me.GestioneLicenza, RequestTypeEnum.Software))
            End If
        Catch ex As Exception
            GenerateFileRequest()
        End Try

        Me.Cursor = Cursors.Default

    End Sub

    ''' <summary>
    ''' Offers, with No as the default answer, to save an HTML page whose script redirects to the
    ''' request page, so that it can be opened later on a connected machine. The folder dialog
    ''' starts at the root of the drive that holds PercorsoFilesDB, and WriteAllText replaces any
    ''' existing file with that name.
    ''' </summary>
    Private Sub GenerateFileRequest()
        If MessageBox.Show(Me.ConfigurazioniSoftware.DescrizioniInLingua(162) & Environment.NewLine & Me.ConfigurazioniSoftware.DescrizioniInLingua(163), Me.ConfigurazioniSoftware.DescrizioniInLingua(Me.ConfigurazioniSoftware.Constants.Messages.Attenzione), MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = Windows.Forms.DialogResult.Yes Then
            Dim FolderBrowserForm As New FolderBrowserDialog
            FolderBrowserForm.SelectedPath = System.IO.Directory.GetDirectoryRoot(Me.ConfigurazioniSoftware.PercorsoFilesDB)
            FolderBrowserForm.ShowNewFolderButton = True
            If FolderBrowserForm.ShowDialog() = DialogResult.OK Then
                ' The URL is built again here with the same arguments as the online path, so both
                ' paths lead to the same request.
                Dim Pagina As String = "<html><head><script>location.href='" & Me.ConfigurazioniSoftware.GetSoftwareRequestsPage(Me.GestioneLicenza, RequestTypeEnum.Software) & "';</script></head><body></body></html>"
                IO.File.WriteAllText(FolderBrowserForm.SelectedPath & "\quasavanRequest.html", Pagina)
            End If
            FolderBrowserForm = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Does nothing, and shows no message, unless CurrentUser.HasData is true, for example after
    ''' btnInvia_Click has saved the user.
    ''' </summary>
    Private Sub btnRegistra_Click(ByVal sender As Object, ByVal e As System.EventArgs)

        If Me.ConfigurazioniSoftware.CurrentUser.HasData Then
            With Me.ConfigurazioniSoftware
                ' On success the key is saved and written, and frmAvvio is disposed. On failure
                ' the key is cleared in memory only, without Write, and the box is emptied for a
                ' new attempt.
                ' The typed key is set first: when the online check passes, TestaLicenza replaces it
                ' with the computed key, which is then kept.
                .CurrentUser.License.RegistrationKey = Me.txtRegistrazione.Text
                If Me.GestioneLicenza.TestaLicenza(Me.txtRegistrazione.Text) Then
                    .CurrentUser.License.Write()
                    ' Success text: descriptions 115 and 116 separated by a blank line.
                    MessageBox.Show(.DescrizioniInLingua(115) & Environment.NewLine & Environment.NewLine & .DescrizioniInLingua(116), .DescrizioniInLingua(.Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Information)
                    .frmAvvio.Dispose()
                Else
                    .CurrentUser.License.RegistrationKey = String.Empty
                    MessageBox.Show(.DescrizioniInLingua(117), .DescrizioniInLingua(.Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Me.txtRegistrazione.Text = String.Empty
                    Me.txtRegistrazione.Focus()
                End If
            End With
        End If

    End Sub


#End Region

End Class
