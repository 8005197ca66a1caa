Imports Configurazioni
Imports Xunit

''' <summary>Opzioni.Parametri, aperta come dal lanciatore dopo il controllo della licenza (nuova installazione: prova).</summary>
Public Class OpzioniTests

    Private Shared Function Apri() As Global.Opzioni.Parametri
        Dim cfg As ConfigurazioniSoftware = ConfigurazioniTests.NuovaConfigurazione()
        ' The licence check runs first, as the launcher does, with its dialogs closed by
        ' ChiudiDialoghi.
        Using New ChiudiDialoghi()
            Call New Licenza With {.ConfigurazioniSoftware = cfg}.ControllaLicenza()
        End Using
        Dim frm As New Global.Opzioni.Parametri With {.ConfigurazioniSoftware = cfg}
        ' Shown modeless, then DoEvents lets the form finish loading before the test edits its
        ' fields.
        frm.Show()
        Application.DoEvents()
        Return frm
    End Function

    <Fact>
    Public Sub OkWritesCurrencyAndLanguageToParametriXml()
        Dim frm = Apri()
        Dim cfg = frm.ConfigurazioniSoftware
        ' Whichever language is not the current one, so the change is visible after saving.
        Dim Altra As String = If(cfg.CurrentOptions.LinguaUtente = "ITALIANO", "ENGLISH", "ITALIANO")
        ArchiviTests.Campo(Of MyComboBox)(frm, "cmbLingua").SelectedValue = Altra
        ArchiviTests.Campo(Of MyTextBox)(frm, "txtValuta").Text = "USD"
        ' An empty decimals box must be read back as 0.
        ArchiviTests.Campo(Of MyTextBox)(frm, "txtDecimali").Text = ""
        ArchiviTests.Campo(Of MyButton)(frm, "btnOK").PerformClick()

        Assert.True(frm.IsDisposed)
        Assert.True(cfg.CurrentOptions.IsLinguaModificata)
        ' A new Opzioni loaded from disk proves the values were written, not only kept in
        ' CurrentOptions.
        Dim Riletti As New Configurazioni.Opzioni With {.ConfigurazioniSoftware = cfg}
        Riletti.Load()
        Assert.Equal(Altra, Riletti.LinguaUtente)
        Assert.Equal("USD", Riletti.Valuta)
        Assert.Equal(0, Riletti.Decimali)
    End Sub

    <Fact>
    Public Sub PasswordIsForLicensedUsersAndTwoDifferentOnesAreRefused()
        Dim frm = Apri()
        Dim cfg = frm.ConfigurazioniSoftware
        ' Hidden on the trial installation that Apri opens.
        Assert.False(ArchiviTests.Campo(Of MyPanel)(frm, "panelPassword").Visible)

        ' The rule of OK is reached here through the checkbox itself: a trial user never sees it.
        ArchiviTests.Campo(Of MyCheckBox)(frm, "chkPasswordAbilita").Checked = True
        ArchiviTests.Campo(Of MyTextBox)(frm, "txtPassword").Text = "prima"
        ArchiviTests.Campo(Of MyTextBox)(frm, "txtPasswordConferma").Text = "seconda"
        Using d As New ChiudiDialoghi()
            ArchiviTests.Campo(Of MyButton)(frm, "btnOK").PerformClick()
            ' Mismatched passwords give one message, text 181; the form then stays open, and
            ' neither the option nor the security file is written.
            Assert.Equal({cfg.DescrizioniInLingua(181)}, d.Messaggi)
        End Using
        Assert.False(frm.IsDisposed)
        Assert.False(cfg.CurrentOptions.HasPassword)
        Assert.False(IO.File.Exists(New FunzioniComuni.GestioneSicurezza().SecurityFile))
        ' OK was refused, so the form has to be closed here.
        frm.Close()
    End Sub

    <Fact>
    Public Sub AnnullaKeepsTheOptions()
        Dim frm = Apri()
        Dim cfg = frm.ConfigurazioniSoftware
        Dim Valuta As String = cfg.CurrentOptions.Valuta
        ArchiviTests.Campo(Of MyTextBox)(frm, "txtValuta").Text = "USD"
        ' Annulla disposes the form and leaves CurrentOptions.Valuta as it was before the edit.
        ArchiviTests.Campo(Of MyButton)(frm, "btnAnnulla").PerformClick()
        Assert.True(frm.IsDisposed)
        Assert.Equal(Valuta, cfg.CurrentOptions.Valuta)
    End Sub

End Class
