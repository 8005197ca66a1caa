Imports Configurazioni
Imports Xunit

Public Class AvvioTests

    Private Shared Function NuovaInstallazione() As ConfigurazioniSoftware
        Dim Files As New FunzioniComuni.GestioneFiles
        Files.Directory.Delete(New ConfigurazioniSoftware().MainDirectory)
        Files.File.Delete(New FunzioniComuni.GestioneSicurezza().SecurityFile)
        Return New ConfigurazioniSoftware
    End Function

    Private Shared Function Avvia() As Avvio.Avvio
        Using New ChiudiDialoghi(DialogResult.No, DialogResult.No)
            Return Avvio.Programma.Avvia()
        End Using
    End Function

    <Fact>
    Public Sub FirstStartBeginsTheTrial()
        NuovaInstallazione()
        Using frm As Avvio.Avvio = Avvia()
            Dim cfg As ConfigurazioniSoftware = frm.ConfigurazioniSoftware
            Assert.True(IO.File.Exists(cfg.FileTrial))
            Assert.True(IO.Directory.Exists(cfg.PercorsoFilesDB))
            Assert.Equal(ControlloTrialResult.TrialMode, cfg.CurrentUser.Trial.Validita)
            Assert.Equal(30, cfg.CurrentUser.Trial.GiorniUtilizzoResiduo)
        End Using
    End Sub

    <Fact>
    Public Sub ExpiredTrialLeavesOnlyReadOnlyJobs()
        Dim cfg As ConfigurazioniSoftware = NuovaInstallazione()
        Dim Controllo As New Licenza With {.ConfigurazioniSoftware = cfg}
        Using New ChiudiDialoghi()
            Controllo.ControllaLicenza()
        End Using
        With cfg.CurrentUser.Trial
            .DataInstallazione = Controllo.DataToControlString(Now.AddDays(-40), Licenza.TipoCampoControl.DataAttivazione)
            .DataUltimoAccesso = Controllo.DataToControlString(Now.AddDays(-1), Licenza.TipoCampoControl.DataCorrente)
            .Write()
        End With

        Using frm As Avvio.Avvio = Avvia()
            Assert.Equal(ControlloTrialResult.Disabled, frm.ConfigurazioniSoftware.CurrentUser.Trial.Validita)
            frm.Show()
            Application.DoEvents()
            Dim Barra As MyBubbleBar = frm.Controls.OfType(Of MyBubbleBar)().First()
            Dim Attivi = Barra.MenuBarTab.Buttons.Cast(Of MyBubbleBarButton)().Where(Function(b) b.Enabled).Select(Function(b) b.TooltipText).ToList()
            Dim cfgAvvio As ConfigurazioniSoftware = frm.ConfigurazioniSoftware
            Assert.Equal({763, 63, cfgAvvio.Constants.StandardDescriptions.Help, cfgAvvio.Constants.StandardDescriptions.Annulla}.Select(Function(c) cfgAvvio.DescrizioniInLingua(c)).ToList(), Attivi)
            frm.Close()
        End Using
    End Sub

    <Fact>
    Public Sub WrongPasswordEndsTheStart()
        Dim cfg As ConfigurazioniSoftware = NuovaInstallazione()
        cfg.CurrentOptions.HasPassword = True
        cfg.CurrentOptions.Save()
        Dim Sicurezza As New FunzioniComuni.GestioneSicurezza
        Sicurezza.DecryptFile()
        Sicurezza.dtArchivio.Rows(0).Item("Password") = "giusta"
        Sicurezza.EncryptFile()

        Using d As New ChiudiDialoghi(DialogResult.No, DialogResult.No)
            d.AltroDialogo = Sub(f)
                                 f.Controls.OfType(Of MyTextBox)().First().Text = "sbagliata"
                                 f.AcceptButton.PerformClick()
                             End Sub
            Assert.Null(Avvio.Programma.Avvia())
        End Using
    End Sub

End Class
