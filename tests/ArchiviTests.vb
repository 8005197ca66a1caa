Imports System.Reflection
Imports Configurazioni
Imports Xunit

''' <summary>Archivi.Gestione (gestione archivi), aperta come dal lanciatore (GestioneArchivi dato, non ancora letto).</summary>
Public Class ArchiviTests

    ''' <summary>
    ''' Reads a private instance field by name through reflection, so tests can reach controls and
    ''' timers the form keeps private; a wrong name makes GetField return Nothing and the call
    ''' throw.
    ''' </summary>
    Friend Shared Function Campo(Of T)(frm As Object, Nome As String) As T
        Return CType(frm.GetType().GetField(Nome, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(frm), T)
    End Function

    ''' <summary>
    ''' Only the form's direct child controls are searched, and First throws when no MyBubbleBar is
    ''' among them.
    ''' </summary>
    Friend Shared Function Barra(frm As Form) As MyBubbleBar
        Return frm.Controls.OfType(Of MyBubbleBar)().First()
    End Function

    ''' <summary>Clic sul pulsante di barra il cui tooltip comincia con il testo del codice dato.</summary>
    Friend Shared Sub Premi(frm As Form, Codice As Integer)
        ' Late binding through CObj lets this accept a plain Form; the button is identified by the
        ' description of Codice in the configuration's language.
        Dim Testo As String = CObj(frm).ConfigurazioniSoftware.DescrizioniInLingua(Codice)
        ' StartsWith lets a tooltip carry extra text after the description; when no button
        ' matches, First throws and the test fails at the press.
        Barra(frm).MenuBarTab.Buttons.First(Function(b) b.TooltipText.StartsWith(Testo)).PerformClick()
        ' Pumps pending window messages so the work started by the click finishes before the test
        ' inspects the form.
        Application.DoEvents()
    End Sub

    ''' <summary>Help della barra del form: il frammento della pagina aperta nel browser finto (stubs/bin/xdg-open).</summary>
    Friend Shared Function Aiuto(frm As Form) As String
        ' Puts stubs/bin first so the xdg-open found on PATH is the fake browser; the check keeps
        ' repeated calls from stacking the folder again.
        If Not Environment.GetEnvironmentVariable("PATH").StartsWith(SitoFinto.Radice & "/stubs/bin:") Then
            Environment.SetEnvironmentVariable("PATH", SitoFinto.Radice & "/stubs/bin:" & Environment.GetEnvironmentVariable("PATH"))
        End If
        ' Emptying the browser log first means the last page read back was opened by this press.
        IO.File.Delete(SitoFinto.LogBrowser)
        Premi(frm, 3)
        ' Only the fragment is returned, for example "#Gestione_Archivi"; if no page was logged,
        ' Last throws.
        Return New Uri(SitoFinto.PagineAperte().Last).Fragment
    End Function

    ''' <summary>
    ''' Show followed by DoEvents lets the form's load handling run, so the first record is already
    ''' on screen when the test starts acting, as MovesBrowseByIdAndRenameKeepsId checks.
    ''' </summary>
    Private Shared Function Apri(cfg As ConfigurazioniSoftware) As Global.Archivi.Gestione
        Dim frm As New Global.Archivi.Gestione With {.ConfigurazioniSoftware = cfg, .GestioneArchivi = New Configurazioni.Archivi With {.ConfigurazioniSoftware = cfg}}
        frm.Show()
        Application.DoEvents()
        Return frm
    End Function

    Private Shared Function Descrizione(frm As Form) As MyTextBox
        Return Campo(Of MyTextBox)(frm, "txtDescrizione")
    End Function

    ''' <summary>
    ''' Presses code 21, types the description, then presses code 22; the tests also use code 22
    ''' alone to store an edit to the current record.
    ''' </summary>
    Private Shared Sub Crea(frm As Form, Testo As String)
        Premi(frm, 21)
        Descrizione(frm).Text = Testo
        Premi(frm, 22)
    End Sub

    Private Shared Function Salvati(cfg As ConfigurazioniSoftware) As String
        ' A separate Archivi on the same configuration, so the result reflects what was stored
        ' rather than the open form's table.
        Dim Lettura As New Configurazioni.Archivi With {.ConfigurazioniSoftware = cfg}
        ' Rows sorted by ID and joined as id=description, for example "0=<text of code
        ' 752>,1=Casa,2=Lavoro".
        Return String.Join(",", Lettura.dtArchivio.Select("", "ID").Select(Function(r) r("ID").ToString & "=" & r("Descrizione").ToString))
    End Function

    <Fact>
    Public Sub NewArchivesTakeNextIdAndAreWrittenOnClose()
        Dim cfg As ConfigurazioniSoftware = ConfigurazioniTests.NuovaConfigurazione()
        Using d As New ChiudiDialoghi()
            Dim frm = Apri(cfg)
            ' Taken before closing so its state can still be checked once the form is disposed.
            Dim Orologio As Timer = Campo(Of Timer)(Barra(frm), "tmrOrologio")
            Crea(frm, "Casa")
            Crea(frm, "Lavoro")
            ' Two creations have not yet written Archivi.xml; the file appears only after code 9
            ' closes the form.
            Assert.False(IO.File.Exists(cfg.PercorsoFilesXML & "Archivi.xml"))
            Premi(frm, 9)
            Assert.True(frm.IsDisposed)
            Assert.False(Orologio.Enabled)
            ' ChiudiDialoghi records each message box text: one code 887 message per creation.
            Assert.Equal({cfg.DescrizioniInLingua(887), cfg.DescrizioniInLingua(887)}, d.Messaggi)
        End Using
        Assert.Equal("0=" & cfg.DescrizioniInLingua(752) & ",1=Casa,2=Lavoro", Salvati(cfg))
    End Sub

    <Fact>
    Public Sub MovesBrowseByIdAndRenameKeepsId()
        Dim cfg As ConfigurazioniSoftware = ConfigurazioniTests.NuovaConfigurazione()
        Using New ChiudiDialoghi()
            Dim frm = Apri(cfg)
            ' Right after opening, the only record is ID 0, shown with the text of code 752.
            Assert.Equal(cfg.DescrizioniInLingua(752), Descrizione(frm).Text)
            Crea(frm, "Casa")
            Crea(frm, "Lavoro")
            Barra(frm).tlbBtnPrimo.PerformClick()
            ' Navigation follows ID order: Primo lands on ID 0, Successivo on ID 1 (Casa), Ultimo
            ' on ID 2 and Precedente back on ID 1.
            Barra(frm).tlbBtnSuccessivo.PerformClick()
            Assert.Equal("Casa", Descrizione(frm).Text)
            Barra(frm).tlbBtnUltimo.PerformClick()
            Assert.Equal("Lavoro", Descrizione(frm).Text)
            Barra(frm).tlbBtnPrecedente.PerformClick()
            Descrizione(frm).Text = "Casa al mare"
            Premi(frm, 22)
            frm.Close()
        End Using
        ' The rename kept ID 1 and changed only its description.
        Assert.Equal("0=" & cfg.DescrizioniInLingua(752) & ",1=Casa al mare,2=Lavoro", Salvati(cfg))
    End Sub

    <Fact>
    Public Sub HelpOpensTheTopicOfTheUserLanguage()
        Dim cfg As ConfigurazioniSoftware = ConfigurazioniTests.NuovaConfigurazione()
        ' Set before Apri so the form is built with this language.
        cfg.CurrentOptions.LinguaUtente = "ITALIANO"
        Dim frm = Apri(cfg)
        Assert.Equal("#Gestione_Archivi", Aiuto(frm))
        frm.Close()
    End Sub

    <Fact>
    Public Sub AbbandonaRestoresTheStoredDescription()
        Dim cfg As ConfigurazioniSoftware = ConfigurazioniTests.NuovaConfigurazione()
        Using New ChiudiDialoghi()
            Dim frm = Apri(cfg)
            Crea(frm, "Casa")
            Descrizione(frm).Text = "Altro"
            ' Code 23 drops the unsaved "Altro" and shows the stored description again.
            Premi(frm, 23)
            Assert.Equal("Casa", Descrizione(frm).Text)
            frm.Close()
        End Using
    End Sub

    <Fact>
    Public Sub DeleteRemovesArchiveAndItsFolderAndIdIsNotReused()
        Dim cfg As ConfigurazioniSoftware = ConfigurazioniTests.NuovaConfigurazione()
        ' A non-empty folder for ID 1, showing that deletion removes the folder together with its
        ' contents.
        Dim Cartella As String = cfg.MainDirectory & "\Dati1"
        IO.Directory.CreateDirectory(Cartella & "\2024")
        ' Answers are given in order to the three boxes: the two creation messages, then Yes to
        ' the delete confirmation recorded as d.Messaggi(2).
        Using d As New ChiudiDialoghi(DialogResult.OK, DialogResult.OK, DialogResult.Yes)
            Dim frm = Apri(cfg)
            Crea(frm, "Casa")
            Crea(frm, "Lavoro")
            ' From ID 2, Precedente selects ID 1 (Casa), the record that gets deleted.
            Barra(frm).tlbBtnPrecedente.PerformClick()
            Premi(frm, 24)
            Assert.StartsWith(cfg.DescrizioniInLingua(159) & " 'Casa'?", d.Messaggi(2))
            Assert.False(IO.Directory.Exists(Cartella))
            Crea(frm, "Viaggi")
            frm.Close()
        End Using
        ' ID 2 remains and the new archive gets 3, so the freed ID 1 is not handed out again.
        Assert.Equal("0=" & cfg.DescrizioniInLingua(752) & ",2=Lavoro,3=Viaggi", Salvati(cfg))
    End Sub

    <Fact>
    Public Sub MainArchiveCannotBeDeleted()
        Dim cfg As ConfigurazioniSoftware = ConfigurazioniTests.NuovaConfigurazione()
        Using d As New ChiudiDialoghi(DialogResult.Yes)
            Dim frm = Apri(cfg)
            Premi(frm, 24)
            ' Only the code 161 message appears, so no confirmation is asked and the offered Yes
            ' goes unused.
            Assert.Equal({cfg.DescrizioniInLingua(161)}, d.Messaggi)
            Assert.True(IO.Directory.Exists(cfg.MainDirectory & "\Dati0"))
            frm.Close()
        End Using
        ' A refused delete leaves nothing to write.
        Assert.False(IO.File.Exists(cfg.PercorsoFilesXML & "Archivi.xml"))
    End Sub

    <Fact>
    Public Sub EmptyOrDuplicateDescriptionIsRefused()
        Dim cfg As ConfigurazioniSoftware = ConfigurazioniTests.NuovaConfigurazione()
        Using d As New ChiudiDialoghi()
            Dim frm = Apri(cfg)
            ' A whitespace-only description counts as empty and gives code 156.
            Crea(frm, "  ")
            Assert.Equal(cfg.DescrizioniInLingua(156), d.Messaggi.Last)
            ' An upper-cased copy of the main archive's name is refused, so the duplicate check
            ' ignores case; the message quotes the stored spelling.
            Crea(frm, cfg.DescrizioniInLingua(752).ToUpper)
            Assert.Equal(cfg.DescrizioniInLingua(157) & " '" & cfg.DescrizioniInLingua(752) & "' " & cfg.DescrizioniInLingua(158), d.Messaggi.Last)
            ' After each refusal the box is cleared and the table still holds only row 0.
            Assert.Equal("", Descrizione(frm).Text)
            Assert.Equal(1, frm.GestioneArchivi.dtArchivio.Rows.Count)
            frm.Close()
        End Using
        Assert.False(IO.File.Exists(cfg.PercorsoFilesXML & "Archivi.xml"))
    End Sub

End Class
