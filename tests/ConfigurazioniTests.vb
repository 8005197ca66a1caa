Imports System.Globalization
Imports System.Text.RegularExpressions
Imports Configurazioni
Imports Xunit

''' <summary>
''' Tests of the stores and settings behind ConfigurazioniSoftware. Each test builds its
''' configuration with NuovaConfigurazione, so it starts without the files of earlier tests.
''' </summary>
Public Class ConfigurazioniTests

    ''' <summary>
    ''' The configuration of a new installation: the program folder and the password file are
    ''' deleted first.
    ''' </summary>
    Friend Shared Function NuovaConfigurazione() As ConfigurazioniSoftware
        ' The archive folder lies under My Documents, named by ConstantsClass.Site.ArchiviPath.
        ' The configuration is created only after both deletions, so it finds neither.
        Dim Files As New FunzioniComuni.GestioneFiles
        Files.Directory.Delete(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) & "\" & New ConstantsClass().Site.ArchiviPath)
        Files.File.Delete(New FunzioniComuni.GestioneSicurezza().SecurityFile)
        Return New ConfigurazioniSoftware
    End Function

    ''' <summary>
    ''' New rows carry ID -1; a first save in a month gives IDs 1, 2 and so on. DataOld equal to
    ''' Data tells Save the row has not moved to another month.
    ''' </summary>
    Private Shared Function Spesa(Data As Date, Descrizione As String, Optional Importo As Double = 10, Optional Codice As Integer = 0, Optional Categoria As String = "") As SpesaClass
        Return New SpesaClass With {.ID = -1, .Data = Data, .DataOld = Data, .Descrizione = Descrizione, .Consuntivo = Importo, .Codice = Codice, .Categoria = Categoria}
    End Function

    ''' <summary>
    ''' Appends one recurring movement to the MovimentiConfigura table and saves it. The columns
    ''' are, in order: type, code, description "Ricorrente &lt;code&gt;", amount 100, category
    ''' "Casa", start, repeat unit, step, end option and end date. Without Fine (Date's default) the
    ''' end option is Nessuna and the date DBNull; with it the option is Data.
    ''' </summary>
    Private Shared Sub Ricorrente(Configurazione As ConfigurazioniSoftware, Tipo As TipoMovimentoClass, Codice As Integer, Inizio As Date, Ogni As Integer, OgniTipo As RipetizioneMovimentoClass, Optional Fine As Date = Nothing)
        Dim Movimenti As New MovimentiConfigura With {.ConfigurazioniSoftware = Configurazione}
        Movimenti.LoadTable()
        Movimenti.dtArchivio.Rows.Add(CInt(Tipo), Codice, "Ricorrente " & Codice, 100.0, "Casa", Inizio, CInt(OgniTipo), Ogni,
                                      CInt(If(Fine = Nothing, DataFineOpzioneClass.Nessuna, DataFineOpzioneClass.Data)), If(Fine = Nothing, CObj(DBNull.Value), Fine))
        Movimenti.SaveTable()
    End Sub

    <Fact>
    Public Sub SpeseSaveAndLoadKeepAttachments()
        Dim Configurazione = NuovaConfigurazione()
        Dim Gestore As New Spese With {.ConfigurazioniSoftware = Configurazione}
        Dim Luce = Spesa(New Date(2024, 3, 15), "Luce", 80.5)
        Luce.Pagato = True
        Luce.Allegati.Add(New AllegatoMovimentoClass With {.Descrizione = "Bolletta", .FileName = "bolletta.pdf"})
        ' A paid expense with one attachment is saved. Load takes start month and year, then end
        ' month and year, then two flags.
        Gestore.Save({Luce}.ToList)

        ' As the first row saved in March it gets ID 1, and the attachment comes back with it.
        Dim Letta = Assert.Single(Gestore.Load(3, 2024, 3, 2024, True, False))
        Assert.Equal({1, 15}, {Letta.ID, Letta.Data.Day})
        Assert.Equal(80.5, Letta.Consuntivo)
        Assert.True(Letta.Pagato)
        Assert.Equal("bolletta.pdf", Assert.Single(Letta.Allegati).FileName)
        ' The same range with the first flag False returns nothing for this paid expense.
        Assert.Empty(Gestore.Load(3, 2024, 3, 2024, False, False))
    End Sub

    <Fact>
    Public Sub RecurringExpenseExpandsIntoLockedPlannedRows()
        Dim Configurazione = NuovaConfigurazione()
        ' Monthly from 31 January 2024, the planned dates are moved back to each month's last day:
        ' 29 February (a leap year), 31 March, 30 April.
        Ricorrente(Configurazione, TipoMovimentoClass.Spesa, 7, New Date(2024, 1, 31), 1, RipetizioneMovimentoClass.Mesi)
        Dim Gestore As New Spese With {.ConfigurazioniSoftware = Configurazione}
        ' A saved expense with code 7 on 29 February takes the place of that month's planned row.
        ' So the list holds one row per date: February has ID 1 and Consuntivo 95, the other
        ' months ID -1 and Consuntivo 0. Every row is Locked with Preventivo 100, the recurring
        ' amount.
        Gestore.Save({Spesa(New Date(2024, 2, 29), "Affitto pagato", 95, 7)}.ToList)

        Dim Lista = Gestore.Load(1, 2024, 4, 2024, True, True).OrderBy(Function(s) s.Data).ToList
        Assert.Equal({New Date(2024, 1, 31), New Date(2024, 2, 29), New Date(2024, 3, 31), New Date(2024, 4, 30)}, Lista.Select(Function(s) s.Data))
        Assert.Equal({-1, 1, -1, -1}, Lista.Select(Function(s) s.ID))
        Assert.All(Lista, Sub(s) Assert.True(s.Locked AndAlso s.Preventivo = 100))
        Assert.Equal({0, 95, 0, 0}, Lista.Select(Function(s) s.Consuntivo))
    End Sub

    <Fact>
    Public Sub YearAndDayStepsStopAtEndDate()
        Dim Configurazione = NuovaConfigurazione()
        ' Yearly from 29 February 2024 until 1 March 2025, the second date is 28 February 2025
        ' because 2025 has no 29th. The 2026 date falls after the end date.
        Ricorrente(Configurazione, TipoMovimentoClass.Spesa, 1, New Date(2024, 2, 29), 1, RipetizioneMovimentoClass.Anni, New Date(2025, 3, 1))
        ' Every 10 days from 25 December 2025, with no end date, inside a range ending February
        ' 2026: 25 December, then 4, 14 and 24 January, then 3, 13 and 23 February. 5 March is
        ' outside the range.
        Ricorrente(Configurazione, TipoMovimentoClass.Spesa, 2, New Date(2025, 12, 25), 10, RipetizioneMovimentoClass.Giorni)

        Dim Lista = New Spese With {.ConfigurazioniSoftware = Configurazione}.Load(1, 2024, 2, 2026, True, True)
        Assert.Equal({New Date(2024, 2, 29), New Date(2025, 2, 28)}, Lista.Where(Function(s) s.Codice = 1).Select(Function(s) s.Data).OrderBy(Function(d) d))
        Assert.Equal({25, 4, 14, 24, 3, 13, 23}, Lista.Where(Function(s) s.Codice = 2).OrderBy(Function(s) s.Data).Select(Function(s) s.Data.Day))
    End Sub

    <Fact>
    Public Sub SaveMovesAnExpenseToAnotherMonthAndDeletesIt()
        Dim Configurazione = NuovaConfigurazione()
        Dim Gestore As New Spese With {.ConfigurazioniSoftware = Configurazione}
        Gestore.Save({Spesa(New Date(2024, 3, 10), "Pane")}.ToList)

        Dim Spostata = Assert.Single(Gestore.Load(3, 2024, 3, 2024, True, False))
        ' DataOld keeps the month the row is stored in and Data holds the new date, so Save
        ' removes the row from March and writes it into April.
        Spostata.DataOld = Spostata.Data
        Spostata.Data = New Date(2024, 4, 5)
        Gestore.Save({Spostata}.ToList)
        Assert.Empty(Gestore.Load(3, 2024, 3, 2024, True, False))

        Dim Eliminata = Assert.Single(Gestore.Load(4, 2024, 4, 2024, True, False))
        Assert.Equal(New Date(2024, 4, 5), Eliminata.Data)
        Eliminata.DataOld = Eliminata.Data
        ' Elimina, with DataOld naming the stored month, deletes the row, so March to April is
        ' empty.
        Eliminata.Elimina = True
        Gestore.Save({Eliminata}.ToList)
        Assert.Empty(Gestore.Load(3, 2024, 4, 2024, True, False))
    End Sub

    <Fact>
    Public Sub EntrateSaveKeepsIdsUniqueInEachMonth()
        Dim Gestore As New Entrate With {.ConfigurazioniSoftware = NuovaConfigurazione()}
        ' IDs are numbered per month after those already there. June gets 1 and 2 from the first
        ' save and 3 and 4 from the second. D goes to July and takes no number in June's sequence.
        Dim Nuova = Function(Mese As Integer, Descrizione As String) New EntrataClass With {.ID = -1, .Data = New Date(2024, Mese, 5), .DataOld = New Date(2024, Mese, 5), .Descrizione = Descrizione}
        Gestore.Save({Nuova(6, "A"), Nuova(6, "B")}.ToList)
        Gestore.Save({Nuova(6, "C"), Nuova(7, "D"), Nuova(6, "E")}.ToList)
        Assert.Equal({1, 2, 3, 4}, Gestore.Load(6, 2024, 6, 2024).Select(Function(e) e.ID).OrderBy(Function(i) i))
    End Sub

    ''' <summary>Writes a file of an older release: one table with only the given columns and rows.</summary>
    Private Shared Sub FileVecchio(Percorso As String, Colonne As String(), ParamArray Righe As Object()())
        ' Every column is String except "Giorno", which is Integer. Writing with the schema keeps
        ' those types when the file is read back.
        Dim Tabella As New DataTable("Vecchia")
        For Each Colonna As String In Colonne
            Tabella.Columns.Add(Colonna, If(Colonna = "Giorno", GetType(Integer), GetType(String)))
        Next
        For Each Riga As Object() In Righe
            Tabella.Rows.Add(Riga)
        Next
        Dim Dati As New DataSet
        Dati.Tables.Add(Tabella)
        Dati.WriteXml(Percorso, XmlWriteMode.WriteSchema)
    End Sub

    <Fact>
    Public Sub MonthFilesWithoutIdsGetThemOnLoad()
        Dim Configurazione = NuovaConfigurazione()
        IO.Directory.CreateDirectory(Configurazione.PercorsoFilesDB & "2024")
        ' Month files are named "GestioneSpese MM.xml" and "GestioneEntrate MM.xml" inside the
        ' year folder and have no ID column here. Loading numbers their rows 1 and 2.
        FileVecchio(Configurazione.PercorsoFilesDB & "2024\GestioneSpese 03.xml", {"Giorno", "Spesa"}, {1, "Pane"}, {2, "Latte"})
        FileVecchio(Configurazione.PercorsoFilesDB & "2024\GestioneEntrate 03.xml", {"Giorno", "Entrata"}, {1, "Stipendio"}, {2, "Bonus"})
        Assert.Equal({1, 2}, New Spese With {.ConfigurazioniSoftware = Configurazione}.Load(3, 2024, 3, 2024, True, False).Select(Function(s) s.ID).OrderBy(Function(i) i))
        Assert.Equal({1, 2}, New Entrate With {.ConfigurazioniSoftware = Configurazione}.Load(3, 2024, 3, 2024).Select(Function(e) e.ID).OrderBy(Function(i) i))
    End Sub

    <Fact>
    Public Sub OldUsedListsAreRebuiltFromTheMonths()
        Dim Configurazione = NuovaConfigurazione()
        ' Call is needed because in VB a statement cannot start with a New expression. The two
        ' "Pane" expenses fall in different months.
        Call New Spese With {.ConfigurazioniSoftware = Configurazione}.Save({Spesa(New Date(2024, 3, 1), "Pane", Categoria:="Cibo"), Spesa(New Date(2024, 4, 1), "Pane", Categoria:="Cibo")}.ToList)
        Call New Entrate With {.ConfigurazioniSoftware = Configurazione}.Save({New EntrataClass With {.ID = -1, .Data = New Date(2024, 3, 5), .DataOld = New Date(2024, 3, 5), .Descrizione = "Stipendio", .Categoria = "Lavoro"}}.ToList)
        ' Used lists in the old shape hold one "Vecchia" row with only a description column.
        ' Loading rebuilds them from the month files instead: Pane with Cibo counted twice,
        ' Stipendio with Lavoro once, and no Vecchia.
        FileVecchio(Configurazione.PercorsoFilesDB & "SpeseUtilizzate.xml", {"Spesa"}, {"Vecchia"})
        FileVecchio(Configurazione.PercorsoFilesDB & "EntrateUtilizzate.xml", {"Entrata"}, {"Vecchia"})

        Dim Pane = Assert.Single(New SpeseUtilizzate With {.ConfigurazioniSoftware = Configurazione}.Load())
        Assert.Equal({"Pane", "Cibo", "2"}, {Pane.Descrizione, Pane.Categoria, Pane.Ricorrenze.ToString})
        Dim Stipendio = Assert.Single(New EntrateUtilizzate With {.ConfigurazioniSoftware = Configurazione}.Load())
        Assert.Equal({"Stipendio", "Lavoro", "1"}, {Stipendio.Descrizione, Stipendio.Categoria, Stipendio.Ricorrenze.ToString})
    End Sub

    <Fact>
    Public Sub EntrateFilterKeepsCashedAndPlannedIncome()
        Dim Configurazione = NuovaConfigurazione()
        Dim Gestore As New Entrate With {.ConfigurazioniSoftware = Configurazione}
        Dim Stipendio As New EntrataClass With {.ID = -1, .Data = New Date(2024, 6, 5), .DataOld = New Date(2024, 6, 5), .Descrizione = "Stipendio", .Consuntivo = 1500}
        ' Rimborso is saved as not cashed, while Stipendio's IsIncassata is left as constructed.
        Dim Rimborso As New EntrataClass With {.ID = -1, .Data = New Date(2024, 6, 8), .DataOld = New Date(2024, 6, 8), .Descrizione = "Rimborso", .Consuntivo = 40, .IsIncassata = False}
        Gestore.Save({Stipendio, Rimborso}.ToList)
        Ricorrente(Configurazione, TipoMovimentoClass.Entrata, 3, New Date(2024, 6, 20), 1, RipetizioneMovimentoClass.Mesi)

        ' With the first flag False and the second True, the result holds Stipendio, cashed, then
        ' the planned recurring income of 20 June, Locked and not cashed. Rimborso is left out.
        Dim Lista = Gestore.Load(6, 2024, 6, 2024, False, True)
        Assert.Equal({"Stipendio", "Ricorrente 3"}, Lista.Select(Function(e) e.Descrizione))
        Assert.True(Lista(0).IsIncassata)
        Assert.True(Lista(1).Locked AndAlso Not Lista(1).IsIncassata)
    End Sub

    <Fact>
    Public Sub SpeseUtilizzateCountsOnlyNonRecurring()
        Dim Configurazione = NuovaConfigurazione()
        Dim Usate As New SpeseUtilizzate With {.ConfigurazioniSoftware = Configurazione}
        Usate.LoadTable()
        ' "Pane " with a trailing space counts as the same description as "Pane", and the row
        ' keeps the category Cibo. Affitto has Codice 3 and is not counted.
        Usate.AddRicorrenza({Spesa(Now, "Pane", Categoria:="Cibo"), Spesa(Now, "Pane "), Spesa(Now, "Affitto", Codice:=3)}.ToList)
        Usate.SaveTable()

        Dim Riletta As New SpeseUtilizzate With {.ConfigurazioniSoftware = Configurazione}
        Dim Pane = Assert.Single(Riletta.Load())
        Assert.Equal({"Pane", "Cibo", "2"}, {Pane.Descrizione, Pane.Categoria, Pane.Ricorrenze.ToString})
        ' Removing one Pane lowers its count from 2 to 1. Load(True) adds a first entry, which is
        ' skipped.
        Riletta.RemoveRicorrenza({Spesa(Now, "Pane")}.ToList)
        Assert.Equal(1, Assert.Single(Riletta.Load(True).Skip(1)).Ricorrenze)
    End Sub

    <Fact>
    Public Sub EntrateUtilizzateCountsRecurringToo()
        Dim Configurazione = NuovaConfigurazione()
        Dim Usate As New EntrateUtilizzate With {.ConfigurazioniSoftware = Configurazione}
        Usate.LoadTable()
        ' Income with a Codice counts too, so Stipendio reaches 2. Two identical " Bonus" entries
        ' add only one row, for two rows in all.
        Usate.AddRicorrenza({New EntrataClass With {.Descrizione = "Stipendio", .Codice = 3}, New EntrataClass With {.Descrizione = "Stipendio"}}.ToList)
        Assert.Equal(2, Assert.Single(Usate.Load()).Ricorrenze)
        Usate.AddRicorrenza({New EntrataClass With {.Descrizione = " Bonus"}, New EntrataClass With {.Descrizione = " Bonus"}}.ToList)
        Assert.Equal(2, Usate.Load().Count)
    End Sub

    <Fact>
    Public Sub OptionsSaveThenLoadRoundTrip()
        Dim Configurazione = NuovaConfigurazione()
        ' Save writes these options to Parametri.xml under PercorsoFilesXML, with the date written
        ' as "05-03-2021". A new ConfigurazioniSoftware reads them back. SpeseColoreTesto holds
        ' the ARGB integer as text.
        With Configurazione.CurrentOptions
            .LinguaUtente = "ITALIANO"
            .Valuta = "$"
            .Decimali = 3
            .DataTestAggiornamenti = New Date(2021, 3, 5)
            .SpeseColoreTesto = Color.Blue.ToArgb.ToString
            .HasCategorieDefault = True
            .Save()
        End With
        Assert.Contains("05-03-2021", IO.File.ReadAllText(Configurazione.PercorsoFilesXML & "Parametri.xml"))

        With New ConfigurazioniSoftware().CurrentOptions
            Assert.Equal({"ITALIANO", "$", "3"}, {.LinguaUtente, .Valuta, .Decimali.ToString})
            Assert.Equal(New Date(2021, 3, 5), .DataTestAggiornamenti)
            Assert.Equal(Color.Blue.ToArgb, Color.FromArgb(Integer.Parse(.SpeseColoreTesto)).ToArgb)
            Assert.True(.HasCategorieDefault)
        End With
    End Sub

    <Fact>
    Public Sub NewInstallationStartsThirtyDayTrial()
        Dim Configurazione = NuovaConfigurazione()
        Using Dialoghi As New ChiudiDialoghi
            ' On a first installation the license check shows no message, starts trial mode with
            ' 30 days and writes FileTrial.
            Call New Licenza With {.ConfigurazioniSoftware = Configurazione}.ControllaLicenza()
            Assert.Empty(Dialoghi.Messaggi)
        End Using
        Assert.Equal(ControlloTrialResult.TrialMode, Configurazione.CurrentUser.Trial.Validita)
        Assert.Equal(30, Configurazione.CurrentUser.Trial.GiorniUtilizzoResiduo)
        Assert.True(IO.File.Exists(Configurazione.FileTrial))
    End Sub

    ''' <summary>
    ''' Writes a trial installed and last used on the given dates, then starts again with the check.
    ''' </summary>
    Private Shared Function AvvioConProva(Installazione As Date, UltimoAccesso As Date) As ConfigurazioniSoftware
        ' Both dates are encoded with DataToControlString, each with its field kind.
        ' ControlloTrial is written as 2 as it stands. A new ConfigurazioniSoftware then reads the
        ' written trial, and the check runs on it.
        Dim Configurazione = NuovaConfigurazione()
        Dim Controllo As New Licenza With {.ConfigurazioniSoftware = Configurazione}
        With Configurazione.CurrentUser.Trial
            .DataInstallazione = Controllo.DataToControlString(Installazione, Licenza.TipoCampoControl.DataAttivazione)
            .DataUltimoAccesso = Controllo.DataToControlString(UltimoAccesso, Licenza.TipoCampoControl.DataCorrente)
            .ControlloTrial = 2
            .Write()
        End With
        Dim Riavvio As New ConfigurazioniSoftware
        Call New Licenza With {.ConfigurazioniSoftware = Riavvio}.ControllaLicenza()
        Return Riavvio
    End Function

    <Fact>
    Public Sub TrialPastThirtyDaysIsDisabled()
        Using Dialoghi As New ChiudiDialoghi
            ' Forty days after installation the trial is Disabled, and exactly one message
            ' appears, starting with text 111.
            Dim Configurazione = AvvioConProva(Now.AddDays(-40), Now.AddDays(-1))
            Assert.Equal(ControlloTrialResult.Disabled, Configurazione.CurrentUser.Trial.Validita)
            Assert.StartsWith(Configurazione.DescrizioniInLingua(111), Assert.Single(Dialoghi.Messaggi))
        End Using
    End Sub

    <Fact>
    Public Sub ClockSetBackBlocksTrialAlsoOnNextStart()
        Using Dialoghi As New ChiudiDialoghi
            ' A last access one day after now means the clock was set back. Both that start and
            ' the next one are Disabled, each showing a message that starts with text 108, so two
            ' messages in all.
            Dim Configurazione = AvvioConProva(Now.AddDays(-5), Now.AddDays(1))
            Dim Riavvio As New ConfigurazioniSoftware
            Call New Licenza With {.ConfigurazioniSoftware = Riavvio}.ControllaLicenza()
            Assert.Equal(ControlloTrialResult.Disabled, Riavvio.CurrentUser.Trial.Validita)
            Assert.Equal(2, Dialoghi.Messaggi.Count)
            Assert.All(Dialoghi.Messaggi, Sub(m) Assert.StartsWith(Configurazione.DescrizioniInLingua(108), m))
        End Using
    End Sub

    <Fact>
    Public Sub ArchiveListAlwaysHasMainArchiveAndIsReopened()
        Dim Configurazione = NuovaConfigurazione()
        Dim Elenco As New Configurazioni.Archivi With {.ConfigurazioniSoftware = Configurazione}
        ' The archive table gets a row with ID 1. Load(True, True) lists -1, 0 and 1, and ID 0 is
        ' described by text 752.
        Elenco.dtArchivio.Rows.Add(1, "Casa al mare")
        Elenco.SaveTable()

        Dim Riletto As New Configurazioni.Archivi With {.ConfigurazioniSoftware = Configurazione}
        Assert.Equal({-1, 0, 1}, Riletto.Load(True, True).Select(Function(a) a.ID))
        Assert.Equal(Configurazione.DescrizioniInLingua(752), Riletto.GetByID(0).Descrizione)
        ' Load(False) leaves out the current archive: 0 at first, 1 once it is current.
        Assert.Equal({1}, Riletto.Load(False).Select(Function(a) a.ID))

        Configurazione.CurrentArchiveID = 1
        ' Archive 1 keeps its data in a "Dati1" folder. CurrentArchiveID is stored by the options
        ' Save, so a new configuration reopens archive 1.
        Assert.EndsWith("\Dati1\", Configurazione.PercorsoFilesDB)
        Assert.Equal({0}, Riletto.Load(False).Select(Function(a) a.ID))
        Configurazione.CurrentOptions.Save()
        Assert.Equal(1, New ConfigurazioniSoftware().CurrentArchiveID)

        ' Once archive 1 is removed from the list, a new configuration falls back to archive 0.
        Riletto.dtArchivio.Rows.Remove(Riletto.dtArchivio.Select("ID = 1")(0))
        Riletto.SaveTable()
        Assert.Equal(0, New ConfigurazioniSoftware().CurrentArchiveID)
    End Sub

    <Fact>
    Public Sub UsedCategoriesAreCountedPerArchive()
        Dim Configurazione = NuovaConfigurazione()
        Dim Categorie As New CategorieSpeseUtilizzate With {.ConfigurazioniSoftware = Configurazione}
        Dim Eliminata = Spesa(Now, "Cinema", Categoria:="Svago")
        Eliminata.Elimina = True
        ' The deleted Cinema row is not counted, so Svago is absent. "Casa " joins Casa for a
        ' count of 2.
        Categorie.AddRicorrenza({Spesa(Now, "Luce", Categoria:="Casa"), Spesa(Now, "Benzina", Categoria:="Auto"), Spesa(Now, "Gas", Categoria:="Casa "), Eliminata, Spesa(Now, "Varie")}.ToList)
        Categorie.SaveTable()

        ' Load(True, False) puts the empty category first with count 0. Varie, with no category,
        ' does not raise that count.
        Dim Lette = New CategorieSpeseUtilizzate With {.ConfigurazioniSoftware = Configurazione}.Load(True, False)
        Assert.Equal({"", "Auto", "Casa"}, Lette.Select(Function(c) c.Descrizione))
        Assert.Equal({0, 1, 2}, Lette.Select(Function(c) c.Ricorrenze))

        ' The existing Categorie object follows the configuration's current archive, and archive 1
        ' has no counts.
        Configurazione.CurrentArchiveID = 1
        Assert.Empty(Categorie.Load(False, True))
    End Sub

    <Fact>
    Public Sub TextsFollowTheUserLanguage()
        Dim Configurazione = NuovaConfigurazione()
        ' Texts follow LinguaUtente on the same configuration at once. FindMonthName takes month
        ' 3, GlobalMesi is indexed from 0 (2 is March), code -1 gives an empty string, and Lingue
        ' lists both languages.
        Configurazione.CurrentOptions.LinguaUtente = "ITALIANO"
        Assert.Equal("Marzo", Configurazione.FindMonthName(3))
        Assert.Equal({"Giorni", "Mesi", "Anni"}, {34, 35, 36}.Select(Function(n) Configurazione.DescrizioniInLingua(n)))
        Configurazione.CurrentOptions.LinguaUtente = "ENGLISH"
        Assert.Equal("March", Configurazione.GlobalMesi(2).Descrizione)
        Assert.Equal({"Days", "Months", "Years"}, {34, 35, 36}.Select(Function(n) Configurazione.DescrizioniInLingua.Item(n)))
        Assert.Equal(String.Empty, Configurazione.DescrizioniInLingua(-1))
        Assert.Equal({"ITALIANO", "ENGLISH"}, New Lingue With {.ConfigurazioniSoftware = Configurazione}.Load.Select(Function(l) l.Descrizione))
    End Sub

    ''' <summary>
    ''' Every code named in the sources, directly or through ConstantsClass, has a text in each
    ''' language; the captions whose last three characters the callers replace end with "(€)".
    ''' </summary>
    <Fact>
    Public Sub EveryCodeUsedHasTextsInBothLanguages()
        Dim Configurazione = NuovaConfigurazione()
        ' Walks up from the test binaries to the folder holding Spese.sln, then scans every .vb
        ' file below it.
        Dim Radice As New IO.DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        Do Until IO.File.Exists(IO.Path.Combine(Radice.FullName, "Spese.sln"))
            Radice = Radice.Parent
        Loop
        Dim Codici As New HashSet(Of Integer)
        For Each Sorgente As String In IO.Directory.GetFiles(Radice.FullName, "*.vb", IO.SearchOption.AllDirectories)
            ' Only one of the two groups matches each time, so joining them yields the number. For
            ' example "IndiceMsg = 127" gives "" & "127".
            For Each Trovato As Match In Regex.Matches(IO.File.ReadAllText(Sorgente), "DescrizioniInLingua(?:\.Item)?\((\d+)\)|(?:IndiceDescrizione|IndiceMsg) = (\d+)")
                Codici.Add(Integer.Parse(Trovato.Groups(1).Value & Trovato.Groups(2).Value))
            Next
        Next
        ' Every property value of Constants.Messages and Constants.StandardDescriptions is a code
        ' too.
        For Each Gruppo As Object In {Configurazione.Constants.Messages, Configurazione.Constants.StandardDescriptions}
            For Each Proprieta In Gruppo.GetType.GetProperties
                Codici.Add(CInt(Proprieta.GetValue(Gruppo)))
            Next
        Next
        ' A lower bound of 230 makes sure the scan really found the sources, so the emptiness
        ' check below cannot pass on a near-empty set.
        Assert.True(Codici.Count >= 230)

        For Each Lingua As String In {"ITALIANO", "ENGLISH"}
            Configurazione.CurrentOptions.LinguaUtente = Lingua
            Assert.Empty(Codici.Where(Function(n) Configurazione.DescrizioniInLingua(n).Length = 0))
            ' The "(€)" ending is checked in both languages.
            Assert.All({61, 62, 766, 767}, Sub(n) Assert.EndsWith("(€)", Configurazione.DescrizioniInLingua(n)))
        Next
    End Sub

    <Fact>
    Public Sub NewInstallationTakesTheLanguageOfTheCulture()
        Dim Cultura As CultureInfo = CultureInfo.CurrentCulture
        Try
            ' "de" has no text language of its own and gets ENGLISH, while it-IT gets ITALIANO.
            ' The Finally restores the culture so later code keeps it.
            Threading.Thread.CurrentThread.CurrentCulture = New CultureInfo("de")
            Assert.Equal("ENGLISH", NuovaConfigurazione().CurrentOptions.LinguaUtente)
            Threading.Thread.CurrentThread.CurrentCulture = New CultureInfo("it-IT")
            Assert.Equal("ITALIANO", NuovaConfigurazione().CurrentOptions.LinguaUtente)
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = Cultura
        End Try
    End Sub

    <Fact>
    Public Sub NumberFormatParsesBackInTheCurrentCulture()
        Dim Configurazione = NuovaConfigurazione()
        Dim Cultura As CultureInfo = CultureInfo.CurrentCulture
        Try
            Threading.Thread.CurrentThread.CurrentCulture = New CultureInfo("it-IT")
            ' With the new installation's decimals, 1234567.891 is formatted to 1234567.89 and
            ' parses back in it-IT. With 0 decimals it rounds to 1234568.
            Assert.Equal(1234567.89, Double.Parse((1234567.891).ToString(Configurazione.GetFormatoNumeri)))
            Configurazione.CurrentOptions.Decimali = 0
            Assert.Equal(1234568, Double.Parse((1234567.891).ToString(Configurazione.GetFormatoNumeri())))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = Cultura
        End Try
    End Sub

    <Fact>
    Public Sub DefinedYearsAreTheYearFoldersAscending()
        Dim Configurazione = NuovaConfigurazione()
        ' "Allegati" is not a year and is skipped, and the years come back ascending although 2025
        ' was created first.
        For Each Cartella As String In {"2025", "2023", "Allegati"}
            IO.Directory.CreateDirectory(Configurazione.PercorsoFilesDB & Cartella)
        Next
        Assert.Equal({2023, 2025}, Configurazione.GetAnniDefiniti)
    End Sub

End Class
