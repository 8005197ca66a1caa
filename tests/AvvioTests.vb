Imports Configurazioni
Imports Xunit

''' <summary>
''' Tests of start-up through Avvio.Programma.Avvia. Each test first calls
''' ConfigurazioniTests.NuovaConfigurazione, so it starts from a first installation whatever earlier
''' tests wrote.
''' </summary>
Public Class AvvioTests

    ''' <summary>
    ''' Starts the program while ChiudiDialoghi answers No to the first two message boxes that
    ''' appear and OK to any later one. The helper's timer is stopped only when the Using block
    ''' ends, which is after Avvia has returned its form.
    ''' </summary>
    Private Shared Function Avvia() As Avvio.Avvio
        Using New ChiudiDialoghi(DialogResult.No, DialogResult.No)
            Return Avvio.Programma.Avvia()
        End Using
    End Function

    <Fact>
    Public Sub FirstStartBeginsTheTrial()
        ' The returned configuration is not needed here; the call is made for the deletions it
        ' performs before the program starts.
        ConfigurazioniTests.NuovaConfigurazione()
        Using frm As Avvio.Avvio = Avvia()
            ' The checks read the configuration held by the form that Avvia returns.
            Dim cfg As ConfigurazioniSoftware = frm.ConfigurazioniSoftware
            Assert.True(IO.File.Exists(cfg.FileTrial))
            Assert.True(IO.Directory.Exists(cfg.PercorsoFilesDB))
            ' A first start leaves the user in trial mode with all 30 days left.
            Assert.Equal(ControlloTrialResult.TrialMode, cfg.CurrentUser.Trial.Validita)
            Assert.Equal(30, cfg.CurrentUser.Trial.GiorniUtilizzoResiduo)
        End Using
    End Sub

    <Fact>
    Public Sub ExpiredTrialLeavesOnlyReadOnlyJobs()
        Dim cfg As ConfigurazioniSoftware = ConfigurazioniTests.NuovaConfigurazione()
        ' The check runs once so that a trial exists before its dates are overwritten below.
        ' ChiudiDialoghi answers OK to any message it shows.
        Dim Controllo As New Licenza With {.ConfigurazioniSoftware = cfg}
        Using New ChiudiDialoghi()
            Controllo.ControllaLicenza()
        End Using
        With cfg.CurrentUser.Trial
            ' Installation 40 days back is past the 30 days of the trial. The last access lies in
            ' the past, unlike the clock test in ConfigurazioniTests, where it lies in the future.
            .DataInstallazione = Controllo.DataToControlString(Now.AddDays(-40), Licenza.TipoCampoControl.DataAttivazione)
            .DataUltimoAccesso = Controllo.DataToControlString(Now.AddDays(-1), Licenza.TipoCampoControl.DataCorrente)
            .Write()
        End With

        Using frm As Avvio.Avvio = Avvia()
            Assert.Equal(ControlloTrialResult.Disabled, frm.ConfigurazioniSoftware.CurrentUser.Trial.Validita)
            ' Showing the form and processing pending messages puts the toolbar buttons in the
            ' state the shown form gives them before they are inspected.
            frm.Show()
            Application.DoEvents()
            Dim Barra As MyBubbleBar = frm.Controls.OfType(Of MyBubbleBar)().First()
            ' Tooltip texts of the enabled buttons, in toolbar order.
            Dim Attivi = Barra.MenuBarTab.Buttons.Cast(Of MyBubbleBarButton)().Where(Function(b) b.Enabled).Select(Function(b) b.TooltipText).ToList()
            Dim cfgAvvio As ConfigurazioniSoftware = frm.ConfigurazioniSoftware
            ' With an expired trial exactly four buttons stay enabled, in this order: texts 763
            ' and 63, then the standard Help and Annulla descriptions. All four are compared in
            ' the current language.
            Assert.Equal({763, 63, cfgAvvio.Constants.StandardDescriptions.Help, cfgAvvio.Constants.StandardDescriptions.Annulla}.Select(Function(c) cfgAvvio.DescrizioniInLingua(c)).ToList(), Attivi)
            frm.Close()
        End Using
    End Sub

    <Fact>
    Public Sub WrongPasswordEndsTheStart()
        Dim cfg As ConfigurazioniSoftware = ConfigurazioniTests.NuovaConfigurazione()
        ' The password option is saved, then the first row of the security file gets "giusta" as
        ' its password. The file must be decrypted before the table is edited and encrypted again
        ' afterwards.
        cfg.CurrentOptions.HasPassword = True
        cfg.CurrentOptions.Save()
        Dim Sicurezza As New FunzioniComuni.GestioneSicurezza
        Sicurezza.DecryptFile()
        Sicurezza.dtArchivio.Rows(0).Item("Password") = "giusta"
        Sicurezza.EncryptFile()

        ' The two No answers serve the start-up message boxes. The password form is not a
        ' MessageBox, so it goes to AltroDialogo, which types the wrong password and clicks the
        ' form's accept button.
        Using d As New ChiudiDialoghi(DialogResult.No, DialogResult.No)
            d.AltroDialogo = Sub(f)
                                 f.Controls.OfType(Of MyTextBox)().First().Text = "sbagliata"
                                 f.AcceptButton.PerformClick()
                             End Sub
            ' A wrong password makes Avvia return Nothing instead of a launcher form.
            Assert.Null(Avvio.Programma.Avvia())
        End Using
    End Sub

    <Fact>
    Public Sub EachJobButtonOpensItsForm()
        ConfigurazioniTests.NuovaConfigurazione()
        ' Each opened form is recorded once, even if the timer meets it on more than one tick
        ' before it has closed.
        Dim Aperti As New List(Of Form)
        Using frm As Avvio.Avvio = Avvia()
            frm.Show()
            Application.DoEvents()
            Using d As New ChiudiDialoghi()
                d.AltroDialogo = Sub(f)
                                     If Not Aperti.Contains(f) Then Aperti.Add(f)
                                     f.Close()
                                 End Sub
                ' The timer records and closes every modal form a button opens, which lets each
                ' PerformClick return before the next button is clicked.
                For Each Pulsante As MyBubbleBarButton In frm.Controls.OfType(Of MyBubbleBar)().First().MenuBarTab.Buttons.Cast(Of MyBubbleBarButton)().Take(9)
                    Pulsante.PerformClick()
                Next
            End Using
            frm.Close()
        End Using
        ' The nine buttons open these form types in this order; the fourth and fifth buttons both
        ' open MovimentiRicorrenti.
        Assert.Equal({"SpeseGestione.Gestione", "SpeseGestione.InserimentoRapido", "SpeseControlla.Controlla", "SpeseConfigura.MovimentiRicorrenti", "SpeseConfigura.MovimentiRicorrenti",
                      "VisualizzazioneAvanzata.Spese", "Archivi.Gestione", "Opzioni.Parametri", "Registrazione.Registrazione"}, Aperti.Select(Function(f) f.GetType().FullName))
        ' Those two MovimentiRicorrenti forms differ by TipoMovimento: the first is for expenses,
        ' the second for income.
        Assert.Equal({CInt(TipoMovimentoClass.Spesa), CInt(TipoMovimentoClass.Entrata)}, Aperti.OfType(Of SpeseConfigura.MovimentiRicorrenti)().Select(Function(f) CInt(f.TipoMovimento)))
    End Sub

    <Fact>
    Public Sub LauncherComesBackAfterADialogThatDisposesItself()
        ConfigurazioniTests.NuovaConfigurazione()
        Using frm As Avvio.Avvio = Avvia()
            frm.Show()
            Application.DoEvents()
            Dim Pulsanti As List(Of MyBubbleBarButton) = frm.Controls.OfType(Of MyBubbleBar)().First().MenuBarTab.Buttons.Cast(Of MyBubbleBarButton)().ToList()
            Using d As New ChiudiDialoghi()
                ' ArchiviTests.Campo fetches the dialog's btnAnnulla, and clicking it closes the
                ' dialog that the ninth button (index 8) opened, as a user's cancel would.
                d.AltroDialogo = Sub(f) ArchiviTests.Campo(Of MyButton)(f, "btnAnnulla").PerformClick()
                Pulsanti(8).PerformClick()
            End Using
            ' Once that dialog is gone the launcher must be enabled again.
            Assert.True(frm.Enabled)
            ' The last toolbar button closes the launcher, and DoEvents lets the close complete,
            ' so the form ends up disposed.
            Pulsanti.Last().PerformClick()
            Application.DoEvents()
            Assert.True(frm.IsDisposed)
        End Using
    End Sub

End Class
