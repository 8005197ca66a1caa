Imports Configurazioni

''' <summary>
''' Il lanciatore: un pulsante per ogni lavoro del programma.
''' </summary>
Public Class Avvio
    Inherits MyForm

    Public Property ConfigurazioniSoftware As ConfigurazioniSoftware
    Private ReadOnly tlbStandard As New MyBubbleBar
    ''' <summary>Pulsanti che restano attivi quando la prova è scaduta.</summary>
    Private ReadOnly PulsantiSolaLettura As New List(Of MyBubbleBarButton)
    ''' <summary>
    ''' Description code of each launcher button. It drives the window width, the trial lock-out and
    ''' the tooltip refresh after a language change.
    ''' </summary>
    Private ReadOnly CodiciPulsanti As New Dictionary(Of MyBubbleBarButton, Integer)

    Private Sub Avvio_Load(sender As Object, e As EventArgs) Handles Me.Load
        CaricaPulsanti()
        Controls.Add(tlbStandard)
        ' Width must be computed after CaricaPulsanti has filled CodiciPulsanti: 60 pixels per
        ' button plus the clock. With the eleven buttons added below and a 100-pixel clock, the
        ' client area is 11 * 60 + 100 = 760 wide.
        ClientSize = New Size(CodiciPulsanti.Count * 60 + tlbStandard.lblOrologio.Width, tlbStandard.Height)
        CenterToScreen()
    End Sub

    Private Sub CaricaPulsanti()
        Dim cfg As ConfigurazioniSoftware = ConfigurazioniSoftware
        ImpostaTitolo()
        ' Each lambda builds a new form only when its button is clicked, so every click opens a
        ' fresh instance that shares the captured cfg.
        Aggiungi(56, "GESTIONE", False, Function() New SpeseGestione.Gestione With {.ConfigurazioniSoftware = cfg})
        Aggiungi(782, "INSERIMENTO", False, Function() New SpeseGestione.InserimentoRapido With {.ConfigurazioniSoftware = cfg})
        Aggiungi(83, "CONTROLLO", False, Function() New SpeseControlla.Controlla With {.ConfigurazioniSoftware = cfg})
        Aggiungi(20, "SPESE", False, Function() New SpeseConfigura.MovimentiRicorrenti With {.ConfigurazioniSoftware = cfg, .TipoMovimento = TipoMovimentoClass.Spesa})
        Aggiungi(98, "ENTRATE", False, Function() New SpeseConfigura.MovimentiRicorrenti With {.ConfigurazioniSoftware = cfg, .TipoMovimento = TipoMovimentoClass.Entrata})
        Aggiungi(763, "VISUALIZZA", True, Function() New VisualizzazioneAvanzata.Spese With {.ConfigurazioniSoftware = cfg})
        Aggiungi(758, "ARCHIVI", False, Function() New Global.Archivi.Gestione With {.ConfigurazioniSoftware = cfg, .GestioneArchivi = New Configurazioni.Archivi With {.ConfigurazioniSoftware = cfg}})
        Aggiungi(17, "OPZIONI", False, Function() New Global.Opzioni.Parametri With {.ConfigurazioniSoftware = cfg})
        Aggiungi(63, "REGISTRA", True, Function() New Registrazione.Registrazione With {.ConfigurazioniSoftware = cfg, .GestioneLicenza = New Licenza With {.ConfigurazioniSoftware = cfg}})
        AggiungiPulsante(cfg.Constants.StandardDescriptions.Help, "HELP", True, AddressOf tlbBtnHelp_Click)
        AggiungiPulsante(cfg.Constants.StandardDescriptions.Annulla, "HOME", True, Sub() Close())

        ' With a disabled trial, only the buttons added with SolaLettura = True stay enabled:
        ' VISUALIZZA, REGISTRA, HELP and HOME.
        If cfg.CurrentUser.Trial.Validita = ControlloTrialResult.Disabled Then
            For Each Pulsante As MyBubbleBarButton In CodiciPulsanti.Keys
                Pulsante.Enabled = PulsantiSolaLettura.Contains(Pulsante)
            Next
        End If
    End Sub

    Private Sub ImpostaTitolo()
        Text = ConfigurazioniSoftware.Constants.Application.NomeSoftware & " (" & ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.StandardDescriptions.Versione) & " " & ConfigurazioniSoftware.Constants.Application.Versione & ")"
    End Sub

    Private Sub Aggiungi(Codice As Integer, Chiave As String, SolaLettura As Boolean, NuovoForm As Func(Of Form))
        ' The factory is called inside the click action, so the form is created at click time and
        ' handed straight to Apri.
        AggiungiPulsante(Codice, Chiave, SolaLettura, Sub() Apri(NuovoForm()))
    End Sub

    Private Sub AggiungiPulsante(Codice As Integer, Chiave As String, SolaLettura As Boolean, Azione As Action)
        ' The tooltip is looked up from Codice here, and Apri looks it up again from the same
        ' stored code when the language changes.
        Dim Pulsante As New MyBubbleBarButton With {.TooltipText = ConfigurazioniSoftware.DescrizioniInLingua(Codice), .Image = ConfigurazioniSoftware.ToolbarImageList(Chiave)}
        AddHandler Pulsante.Click, Sub() Azione()
        tlbStandard.MenuBarTab.Buttons.Add(Pulsante)
        CodiciPulsanti.Add(Pulsante, Codice)
        If SolaLettura Then PulsantiSolaLettura.Add(Pulsante)
    End Sub

    Private Sub Apri(frm As Form)
        ' Using disposes the dialog as soon as ShowDialog returns, so each form lives for one
        ' opening only.
        Using frm
            frm.ShowDialog(Me)
        End Using
        ' Stops here if the launcher was disposed while the dialog was open, so no disposed
        ' control is touched.
        If IsDisposed Then Return
        If ConfigurazioniSoftware.CurrentOptions.IsLinguaModificata Then
            ' The flag is cleared before the refresh, so a single language change renames the
            ' title and tooltips only once.
            ConfigurazioniSoftware.CurrentOptions.IsLinguaModificata = False
            ImpostaTitolo()
            For Each Pulsante As KeyValuePair(Of MyBubbleBarButton, Integer) In CodiciPulsanti
                Pulsante.Key.TooltipText = ConfigurazioniSoftware.DescrizioniInLingua(Pulsante.Value)
            Next
        End If
    End Sub

    Private Sub tlbBtnHelp_Click()
        ' An empty topic is passed because the launcher has no topic of its own.
        ConfigurazioniSoftware.Help_Avvia(String.Empty)
    End Sub

    Private Sub Avvio_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = ConfigurazioniSoftware.Constants.Key.Help Then tlbBtnHelp_Click()
    End Sub

End Class
