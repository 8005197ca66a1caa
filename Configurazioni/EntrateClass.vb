' Keeps income entries in one XML file per month, stored under a folder named after the year
' inside PercorsoFilesDB, and maps the rows of each file to and from EntrataClass objects. Load
' reads a span of months in order and can add occurrences of configured recurring incomes for that
' span. Save applies a batch of edits, moves and deletions in memory, with each month table cached
' so it is read and written once, and then writes every month it touched. SaveOne appends a single
' row to one month. EntrateUtilizzate keeps a separate archive of distinct descriptions with their
' last category and a use count, and can rebuild that archive by running Entrate.Load over every
' month file. ConfigurazioniSoftware must be set before any call, because every file path is built
' from it.
Imports FunzioniComuni
Public Class Entrate
    ''' <summary>
    ''' Must be assigned before any method runs: every month file path and the FastOpenXml reader
    ''' come from this object.
    ''' </summary>
    Public Property ConfigurazioniSoftware As ConfigurazioniSoftware
    Private ReadOnly FunzioniStringhe As New FunzioniComuni.FormattaStringhe
    Private ReadOnly FunzioniFiles As New GestioneFiles

    ''' <summary>
    ''' Builds the fixed month schema first, so callers get the same columns whether or not the file
    ''' exists; when the file is missing, the result is an empty table with those columns.
    ''' </summary>
    Private Function LoadTable(ByVal NomeFileEntrate As String) As DataTable
        Dim dtEntrate As New DataTable
        Dim Colonne As DataColumnCollection = dtEntrate.Columns
        Colonne.Add("ID", GetType(Integer))
        Colonne.Add("Giorno", GetType(Integer))
        Colonne.Add("CodiceEntrata", GetType(Integer))
        Colonne.Add("Entrata", GetType(String))
        Colonne.Add("Categoria", GetType(String))
        Colonne.Add("Consuntivo", GetType(Double))
        ' Each row holds a whole list object in this column rather than a scalar value.
        Colonne.Add("Allegati", GetType(List(Of AllegatoMovimentoClass)))
        Colonne.Add("IsIncassata", GetType(Boolean))

        If FunzioniFiles.File.TestaEsistenza(NomeFileEntrate) Then
            Dim listaEntrate As New List(Of DataTable)
            listaEntrate.Add(dtEntrate)

            ' The table is passed inside a list, and only the rows this call leaves in dtEntrate
            ' are read afterwards.
            Me.ConfigurazioniSoftware.FastOpenXml(listaEntrate, NomeFileEntrate)

            'Aggiorna la colonna ID con un codice libero
            Dim FreeCode As Integer = GetFreeCode(dtEntrate)
            ' Rows read without an ID get consecutive numbers after the highest existing one. For
            ' example, IDs 3, 7, null, null become 3, 7, 8, 9. These numbers live only in memory
            ' until Save or SaveOne writes the table.
            For Each r As DataRow In dtEntrate.Rows
                If r("ID") Is DBNull.Value Then
                    r("ID") = FreeCode
                    FreeCode += 1
                End If
            Next
        End If

        Return dtEntrate
    End Function

    ''' <summary>
    ''' Returns the entries from MeseDa/AnnoDa through MeseA/AnnoA inclusive. The list is built
    ''' month by month in date order and is sorted by Giorno within each month. Setting
    ''' VisualizzaNonIncassate to False keeps only collected rows. VisualizzaDaConfigurazione
    ''' appends planned occurrences, which are not sorted into place.
    ''' </summary>
    Public Function Load(ByVal MeseDa As Integer, ByVal AnnoDa As Integer, ByVal MeseA As Integer, ByVal AnnoA As Integer, Optional ByVal VisualizzaNonIncassate As Boolean = True, Optional ByVal VisualizzaDaConfigurazione As Boolean = False) As List(Of EntrataClass)
        Dim SelectedEntrate As New List(Of EntrataClass)

        'Carica le Entrate mensili
        For Anno As Integer = AnnoDa To AnnoA
            Dim MeseStart As Integer = MeseDa
            Dim MeseStop As Integer = MeseA
            ' Month range per year, for example 11/2022 to 2/2024: 2022 covers 11 to 12, 2023
            ' covers 1 to 12, and 2024 covers 1 to 2 through the ElseIf. When both years are
            ' equal, only MeseDa to MeseA is read. If AnnoDa is greater than AnnoA, nothing is
            ' loaded.
            If Anno <> AnnoA Then
                If Anno > AnnoDa Then MeseStart = 1
                MeseStop = 12
            ElseIf AnnoDa <> AnnoA Then
                MeseStart = 1
            End If

            For Mese As Integer = MeseStart To MeseStop
                Dim Filename As String = Me.ConfigurazioniSoftware.PercorsoFilesDB & Anno & "\GestioneEntrate " & FunzioniStringhe.Stringa_Destra("0" & Mese, 2) & ".xml"

                Dim dtEntrate As DataTable = LoadTable(Filename)
                Dim Filter As String = String.Empty
                ' The bare column name works as a boolean filter expression and keeps rows where
                ' IsIncassata is True; the empty string applies no filter.
                If Not VisualizzaNonIncassate Then Filter = "IsIncassata"
                Dim dv As New DataView(dtEntrate, Filter, "Giorno", DataViewRowState.CurrentRows)

                For Each r As DataRowView In dv
                    Dim Entrata As New EntrataClass
                    With Entrata
                        'ID
                        If r.DataView.Table.Columns.Contains("ID") Then
                            ' -1 marks an entry with no stored ID, and Save treats such an entry
                            ' as new.
                            If r("ID") IsNot DBNull.Value Then
                                .ID = DirectCast(r("ID"), Integer)
                            Else
                                .ID = -1
                            End If
                        Else
                            .ID = -1
                        End If
                        'Data
                        Dim Giorno As Integer
                        ' A missing day defaults to the 1st. A stored day larger than the month
                        ' length makes the DateTime constructor below throw.
                        If r("Giorno") Is DBNull.Value Then
                            Giorno = 1
                        Else
                            Giorno = DirectCast(r("Giorno"), Integer)
                        End If
                        ' The date has no time part, which later lets planned occurrences match
                        ' real entries by exact date.
                        .Data = New DateTime(Anno, Mese, Giorno, New Globalization.GregorianCalendar)
                        'Codice
                        If r("CodiceEntrata") IsNot DBNull.Value Then .Codice = DirectCast(r("CodiceEntrata"), Integer)
                        'Descrizione
                        If r("Entrata") IsNot DBNull.Value Then .Descrizione = r("Entrata").ToString
                        'Categoria
                        If r("Categoria") IsNot DBNull.Value Then .Categoria = r("Categoria").ToString
                        'Consuntivo
                        If r("Consuntivo") IsNot DBNull.Value Then .Consuntivo = DirectCast(r("Consuntivo"), Double)
                        'Entrata Incassata
                        If r("IsIncassata") IsNot DBNull.Value Then .IsIncassata = DirectCast(r("IsIncassata"), Boolean)
                        'Allegati
                        If r("Allegati") IsNot DBNull.Value Then .Allegati = r("Allegati")
                    End With
                    SelectedEntrate.Add(Entrata)
                Next

                dv.Dispose()
            Next
        Next

        'Vervifica se è stato richiesto di visualizzare anche quelle pianificate nel periodo
        If VisualizzaDaConfigurazione Then
            ' Planned incomes are read through MovimentiConfigura using the same configuration
            ' object.
            Dim GestioneMovimentiConfigura As MovimentiConfigura = New MovimentiConfigura With {.ConfigurazioniSoftware = Me.ConfigurazioniSoftware}
            Dim ListaConfigure As List(Of MovimentoConfiguratoClass) = GestioneMovimentiConfigura.Load(TipoMovimentoClass.Entrata, "")

            If ListaConfigure.Count > 0 Then
                Dim DataDaEval As DateTime
                ' The window runs from the first day of the start month to the last day of the end
                ' month. For example, 3/2024 to 5/2024 gives 1 March to 31 May.
                Dim DataMinimaValida As DateTime = New DateTime(AnnoDa, MeseDa, 1, New Globalization.GregorianCalendar)
                Dim DataMassimaValida As DateTime = New DateTime(AnnoA, MeseA, DateTime.DaysInMonth(AnnoA, MeseA), New Globalization.GregorianCalendar)

                For Each Configura As MovimentoConfiguratoClass In ListaConfigure
                    ' Each configured movement walks forward from DataInizio one step at a time.
                    ' Steps before the window are passed over without output, and the walk ends
                    ' once it passes the window end.
                    DataDaEval = Configura.DataInizio
                    ' Remembers the starting day so that monthly or yearly steps shortened by a
                    ' short month can return to it. For example, starting on 31 January 2024,
                    ' monthly: February 29, then March 31.
                    Dim GiornoFiltro As Integer = DataDaEval.Day
                    Do Until DataDaEval > DataMassimaValida 'Fine visualizzazione
                        If DataDaEval >= DataMinimaValida Then 'Visualizza solo se è >= della prima data del mese
                            Dim GiornoVisualizzato As Integer = DataDaEval.Day
                            If DataDaEval.Year = DataMinimaValida.Year AndAlso DataDaEval.Month = DataMinimaValida.Month AndAlso DataDaEval.Day > DateTime.DaysInMonth(DataMinimaValida.Year, DataMinimaValida.Month) Then
                                GiornoVisualizzato = DateTime.DaysInMonth(DataMinimaValida.Year, DataMinimaValida.Month)
                            ElseIf DataDaEval.Year = DataMassimaValida.Year AndAlso DataDaEval.Month = DataMassimaValida.Month AndAlso DataDaEval.Day > DateTime.DaysInMonth(DataMassimaValida.Year, DataMassimaValida.Month) Then
                                GiornoVisualizzato = DateTime.DaysInMonth(DataMassimaValida.Year, DataMassimaValida.Month)
                            End If

                            'Cerca se questa voce esiste già per il mese e giorno corrente
                            Dim ConfiguraExist As Boolean = False
                            For Each Entrata As EntrataClass In SelectedEntrate
                                ' Real entries have midnight dates, and this comparison date is
                                ' rebuilt from year, month and day, so a time of day in DataInizio
                                ' does not prevent a match. Only the first entry with the same
                                ' Codice and date is updated.
                                If Entrata.Codice = Configura.Codice AndAlso Entrata.Data = New DateTime(DataDaEval.Year, DataDaEval.Month, GiornoVisualizzato, New Globalization.GregorianCalendar) Then
                                    ' Keeps a category already on the real entry and fills it from
                                    ' the configuration only when it is empty. The configured
                                    ' amount always becomes the entry's Preventivo.
                                    If Entrata.Categoria.Length = 0 Then Entrata.Categoria = Configura.Categoria
                                    Entrata.Preventivo = Configura.Importo
                                    Entrata.Locked = True
                                    ConfiguraExist = True
                                    Exit For
                                End If
                            Next

                            ' With no matching real entry, a locked placeholder with ID -1, no
                            ' Consuntivo and IsIncassata False is added at the end of the list.
                            If Not ConfiguraExist Then 'Crea una nuova voce
                                Dim Entrata As New EntrataClass
                                Entrata.Locked = True
                                Entrata.ID = -1
                                Entrata.Data = New DateTime(DataDaEval.Year, DataDaEval.Month, GiornoVisualizzato, New Globalization.GregorianCalendar)
                                Entrata.Categoria = Configura.Categoria
                                Entrata.Codice = Configura.Codice
                                Entrata.Descrizione = Configura.Descrizione
                                Entrata.Preventivo = Configura.Importo
                                Entrata.Consuntivo = 0
                                Entrata.IsIncassata = False
                                SelectedEntrate.Add(Entrata)
                            End If
                        End If

                        ' Advances by RipetiOgni days, months or years according to the repeat
                        ' type.
                        Select Case Configura.RipetiOgniTipo
                            Case RipetizioneMovimentoClass.Giorni
                                DataDaEval = DateAdd(DateInterval.Day, Configura.RipetiOgni, DataDaEval)
                            Case RipetizioneMovimentoClass.Mesi
                                DataDaEval = DateAdd(DateInterval.Month, Configura.RipetiOgni, DataDaEval)
                            Case RipetizioneMovimentoClass.Anni
                                DataDaEval = DateAdd(DateInterval.Year, Configura.RipetiOgni, DataDaEval)
                        End Select
                        ' Month and year steps can shorten the day, for example 31 January plus
                        ' one month gives 29 February. This step restores GiornoFiltro when the
                        ' new month has that day, and otherwise uses the month's last day.
                        If Configura.RipetiOgniTipo <> RipetizioneMovimentoClass.Giorni AndAlso GiornoFiltro <> DataDaEval.Day Then
                            If GiornoFiltro <= DateTime.DaysInMonth(DataDaEval.Year, DataDaEval.Month) Then
                                DataDaEval = New DateTime(DataDaEval.Year, DataDaEval.Month, GiornoFiltro, New Globalization.GregorianCalendar)
                            Else
                                DataDaEval = New DateTime(DataDaEval.Year, DataDaEval.Month, DateTime.DaysInMonth(DataDaEval.Year, DataDaEval.Month), New Globalization.GregorianCalendar)
                            End If
                        End If

                        ' Checked after stepping, so an occurrence that falls exactly on DataFine
                        ' is still produced and the next one stops the series.
                        If Configura.DataFineSeleziona = DataFineOpzioneClass.Data AndAlso DataDaEval > Configura.DataFine Then Exit Do
                    Loop
                Next
            End If
        End If

        Return SelectedEntrate
    End Function

    ''' <summary>
    ''' Each entry is placed by its Data month, with DataOld giving the month it came from. Month
    ''' tables are cached by keys like "2024_3" so each file is read once, and every touched month
    ''' is written once, at the end, in the order it was first met.
    ''' </summary>
    Public Sub Save(ByVal EntrateLista As List(Of EntrataClass))
        ' Records the order in which months are first touched; the final loop writes the files in
        ' this order.
        Dim listaMesi As New Specialized.StringCollection 'Lista dei mesi su cui è stata effettuata un'operazione
        Dim dsMesi As New Dictionary(Of String, DataSet) 'Dizionario che contiene tutti i dataset usati
        Dim dtMesi As New Dictionary(Of String, DataTable)  'Dizionario che contiene tutte le tabelle con le inclusioni usate

        Dim Mese As String, MesePrima As String
        Dim FileMese As String = String.Empty
        Dim FileMesePrima As String = String.Empty
        Dim RecordAdded As Boolean = True

        Dim IDFree As Integer = 1

        For Each e As EntrataClass In EntrateLista
            'ricava la stringa con il percorso e il PrefessoBase per salvare sul mese di assegnazione
            FileMese = Me.ConfigurazioniSoftware.PercorsoFilesDB & CType(Year(e.Data), String) & "\GestioneEntrate " & FunzioniStringhe.Stringa_Destra("0" & CType(Month(e.Data), String), 2) & ".xml"
            'ricava la stringa con il percorso e il PrefessoBase per salvare sul mese di assegnazione
            FileMesePrima = Me.ConfigurazioniSoftware.PercorsoFilesDB & CType(Year(e.DataOld), String) & "\GestioneEntrate " & FunzioniStringhe.Stringa_Destra("0" & CType(Month(e.DataOld), String), 2) & ".xml"

            'ricava il nome del mese corrente
            Mese = CType(Year(e.Data), String) & "_" & CType(Month(e.Data), String)
            ' DataOld left at its default means the entry has no earlier date, so the previous
            ' month is taken to be the current one. Example: Data 15/03/2024 with DataOld
            ' 28/02/2024 gives Mese "2024_3" and MesePrima "2024_2", so the entry is moved.
            MesePrima = If(e.DataOld = Nothing, Mese, CType(Year(e.DataOld), String) & "_" & CType(Month(e.DataOld), String))

            'Verifica se piazzarla dove corrisponde o spostarla
            Dim Ds As New DataSet
            Dim DsPrima As New DataSet
            Dim dtMese As New DataTable
            Dim dtMesePrima As New DataTable

            If Not dtMesi.ContainsKey(Mese) Then
                'Inserisce la chiave nella collection
                listaMesi.Add(Mese)
                'Cerco di aprire il dataset
                If FunzioniFiles.File.TestaEsistenza(FileMese) Then
                    ' Both branches load through LoadTable, which returns an empty table for a
                    ' missing file. For a new file the counter starts at 1, which is the same
                    ' value GetFreeCode gives for an empty table.
                    dtMese = LoadTable(FileMese)
                    'Recupera l'ID libero
                    IDFree = GetFreeCode(dtMese)
                Else
                    dtMese = LoadTable(FileMese)
                    IDFree = 1
                End If
                'Aggiunge la tabella al dataset
                Ds.Tables.Add(dtMese)
                'Inserisce la chiave nelle collection
                dtMesi.Add(Mese, dtMese)
                dsMesi.Add(Mese, Ds)
            Else
                Ds = dsMesi(Mese)
                dtMese = dtMesi(Mese)
                ' Recomputed from this month's table: another month may have been handled since.
                IDFree = GetFreeCode(dtMese)
            End If

            ' New entries (ID -1), deletions and entries whose month changed are removed from the
            ' old month and, unless deleted, added again as new rows. All other entries are
            ' updated in place in their current month.
            If e.ID = -1 OrElse e.Elimina OrElse (e.DataOld <> Nothing AndAlso MesePrima <> Mese) Then 'Sposta il valore o l'elimina
                'Aggiorna la tabella di destinazione per spostamento
                If Not dtMesi.ContainsKey(MesePrima) Then
                    'Inserisce la chiave nella collection
                    listaMesi.Add(MesePrima)
                    'Cerco di aprire il dataset
                    If FunzioniFiles.File.TestaEsistenza(FileMesePrima) Then
                        dtMesePrima = LoadTable(FileMesePrima)
                    Else
                        dtMesePrima = LoadTable(FileMesePrima)
                    End If
                    'Aggiunge la tabella al dataset
                    DsPrima.Tables.Add(dtMesePrima)
                    'Inserisce la chiave nelle collection
                    dtMesi.Add(MesePrima, dtMesePrima)
                    dsMesi.Add(MesePrima, DsPrima)
                Else
                    DsPrima = dsMesi(MesePrima)
                    dtMesePrima = dtMesi(MesePrima)
                End If

                'Cerca la precendente riga se c'è ed elimina la riga dalla tabella
                If dtMesePrima.Columns.Contains("ID") Then
                    For i As Integer = dtMesePrima.Rows.Count - 1 To 0 Step -1
                        Dim r As DataRow = dtMesePrima.Rows(i)
                        If e.ID > 0 Then
                            If e.ID = CType(r("ID"), Integer) Then
                                dtMesePrima.Rows.Remove(r)
                                Exit For
                            End If
                        End If
                    Next
                ElseIf dtMesePrima.Rows.Count > 0 Then
                    For i As Integer = dtMesePrima.Rows.Count - 1 To 0 Step -1
                        Dim r As DataRow = dtMesePrima.Rows(i)
                        dtMesePrima.Rows.Remove(r)
                    Next
                    dtMesePrima.Columns.Add("ID", GetType(Integer))
                End If

                ' The entry is added under the next free ID of the destination month and keeps
                ' none of its old ID. For example, ID 4 moved from February into a March whose
                ' highest ID is 10 is removed from February and stored as 11. The EntrataClass
                ' object itself keeps its old ID.
                If Not e.Elimina Then
                    'Se era un record temporaneo lo indica la porta
                    Dim row As DataRow = dtMese.Rows.Add()
                    'ID
                    row("ID") = IDFree
                    'Data
                    row("Giorno") = e.Data.Day
                    'Codice movimento
                    row("CodiceEntrata") = e.Codice
                    'Descrizione
                    row("Entrata") = e.Descrizione
                    'Categoria
                    row("Categoria") = e.Categoria
                    'Spesa
                    row("Consuntivo") = e.Consuntivo
                    'Entrata Incassata
                    row("IsIncassata") = e.IsIncassata
                    'Allegati
                    row("Allegati") = e.Allegati
                    'Incrementa il  codice ID per il movimento successivo
                    IDFree += 1
                End If
            Else
                ' Updates in place. An ID below 1, such as the EntrataClass default of 0, always
                ' appends a new row. A positive ID reuses the row with that ID, or appends a row
                ' when none matches.
                Dim rowEntrate As DataRow
                If e.ID < 1 Then
                    rowEntrate = dtMese.Rows.Add()
                Else
                    RecordAdded = True
                    If dtMese.Columns.Contains("ID") Then
                        For Each r As DataRow In dtMese.Rows
                            If r("ID") IsNot DBNull.Value AndAlso e.ID = DirectCast(r("ID"), Integer) Then
                                rowEntrate = r
                                RecordAdded = False
                                Exit For
                            End If
                        Next
                    End If
                    If RecordAdded Then
                        rowEntrate = dtMese.Rows.Add()
                    End If
                End If
                'Scrive i campi del record
                With rowEntrate
                    'ID
                    If e.ID < 1 Then 'Record aggiunto
                        .Item("ID") = IDFree
                        IDFree += 1
                    Else 'Record modificato
                        ' An appended row that carries a positive ID that was not found keeps that
                        ' ID unchanged, without checking the free counter.
                        .Item("ID") = e.ID
                    End If
                    'Data
                    .Item("Giorno") = e.Data.Day
                    'Codice movimento
                    .Item("CodiceEntrata") = e.Codice
                    'Descrizione
                    .Item("Entrata") = e.Descrizione
                    'Categoria
                    .Item("Categoria") = e.Categoria
                    'Spesa
                    .Item("Consuntivo") = e.Consuntivo
                    'Entrata Incassata
                    .Item("IsIncassata") = e.IsIncassata
                    'Allegati
                    .Item("Allegati") = e.Allegati
                End With
            End If
        Next

        'Salva tutti i dataset presenti nella collection.
        For Each m As String In listaMesi
            'DataSet
            Dim dsMese As DataSet = dsMesi(m)
            'Percorso
            FileMese = Me.ConfigurazioniSoftware.PercorsoFilesDB & m.Split("_"c)(0) & "\GestioneEntrate " & FunzioniStringhe.Stringa_Destra("0" & m.Split("_"c)(1), 2) & ".xml"
            'Scrive i files XML fisicamente nel PC
            FunzioniFiles.Directory.Create(Me.ConfigurazioniSoftware.PercorsoFilesDB & m.Split("_"c)(0))
            ' Each touched month is rewritten whole, with its schema, after the year folder is
            ' created; the path is rebuilt by splitting the "year_month" key.
            dsMese.WriteXml(FileMese, XmlWriteMode.WriteSchema)
        Next
    End Sub

    ''' <summary>
    ''' Always appends a new row with the next free ID to the month of Entrata.Data and writes that
    ''' file at once. It ignores Entrata.ID, Codice, DataOld and Elimina, and stores CodiceEntrata
    ''' as 0.
    ''' </summary>
    Public Sub SaveOne(ByVal Entrata As EntrataClass)
        'ricava la stringa con il percorso e il PrefessoBase per salvare sul mese di assegnazione
        Dim FileMese As String = Me.ConfigurazioniSoftware.PercorsoFilesDB & CType(Year(Entrata.Data), String) & "\GestioneEntrate " & FunzioniStringhe.Stringa_Destra("0" & CType(Month(Entrata.Data), String), 2) & ".xml"

        Dim dtMese As DataTable = LoadTable(FileMese)
        Dim IDFree As Integer = GetFreeCode(dtMese)
        Dim row As DataRow = dtMese.Rows.Add()
        'ID
        row("ID") = IDFree
        'Data
        row("Giorno") = Entrata.Data.Day
        'Codice movimento
        row("CodiceEntrata") = 0
        'Descrizione
        row("Entrata") = Entrata.Descrizione
        'Consuntivo
        row("Consuntivo") = Entrata.Consuntivo
        'Categoria
        row("Categoria") = Entrata.Categoria
        'Allegati
        row("Allegati") = Entrata.Allegati
        'Entrata Incassata
        row("IsIncassata") = Entrata.IsIncassata

        Dim ds As New DataSet
        ds.Tables.Add(dtMese)

        'Scrive i files XML fisicamente nel PC
        FunzioniFiles.Directory.Create(Me.ConfigurazioniSoftware.PercorsoFilesDB & Entrata.Data.Year)
        ds.WriteXml(FileMese, XmlWriteMode.WriteSchema)

        ' Detaches the table before the DataSet is disposed.
        ds.Tables.Clear()
        ds.Dispose()
    End Sub

    ''' <summary>
    ''' Returns the highest ID plus one by reading the first row of a view sorted by ID descending.
    ''' For example, IDs 2, 5 and 9 give 10. An empty table, or a null ID in the first sorted row,
    ''' gives 1.
    ''' </summary>
    Private Function GetFreeCode(ByVal dtArchivio As DataTable) As Integer
        If dtArchivio.Rows.Count > 0 Then
            'Cerca il codice più alto
            Dim dvArchivio As DataView = New DataView(dtArchivio, String.Empty, "ID Desc", DataViewRowState.CurrentRows)
            If dvArchivio.Count = 0 OrElse dvArchivio.Item(0).Row("ID") Is DBNull.Value Then
                GetFreeCode = 1
            Else
                GetFreeCode = DirectCast(dvArchivio.Item(0).Row("ID"), Integer) + 1 'Incrementa per creare il nuovo codice
            End If
            dvArchivio.Dispose()
        Else
            GetFreeCode = 1
        End If
    End Function


End Class
''' <summary>
''' DataOld lets Save detect a month change, ID -1 marks a new entry, Elimina requests a deletion,
''' and Locked is set on entries that carry a planned amount.
''' </summary>
Public Class EntrataClass
    Public Property ID As Integer = 0
    Public Property DataOld As DateTime = Nothing
    Public Property Data As DateTime = Nothing
    Public Property Codice As Integer = 0
    '--------------------------------------------------------------------------------------------------
    Private _Descrizione As String = String.Empty
    Public Property Descrizione As String
        Get
            Return _Descrizione
        End Get
        Set(value As String)
            If value <> _Descrizione Then
                _Descrizione = value
            End If
        End Set
    End Property
    '--------------------------------------------------------------------------------------------------
    Private _Categoria As String = String.Empty
    Public Property Categoria As String
        Get
            Return _Categoria
        End Get
        Set(value As String)
            If value <> _Categoria Then
                _Categoria = value
            End If
        End Set
    End Property
    '--------------------------------------------------------------------------------------------------
    Public Property Preventivo As Double = 0
    Public Property Consuntivo As Double = 0
    ''' <summary>
    ''' Defaults to True, so a new entry counts as collected unless it is changed; planned
    ''' placeholders from Load set it to False.
    ''' </summary>
    Public Property IsIncassata As Boolean = True
    Public Property Locked As Boolean = False
    Public Property Allegati As New List(Of AllegatoMovimentoClass)
    '--------------------------------------------------------------------------------------------------
    Private _Elimina As Boolean = False
    Public Property Elimina As Boolean
        Get
            Return _Elimina
        End Get
        Set(value As Boolean)
            If value <> _Elimina Then
                _Elimina = value
            End If
        End Set
    End Property

End Class
''' <summary>
''' Keeps a single archive file at the root of PercorsoFilesDB. Each row holds a description, the
''' last category used for it and how many entries use it.
''' </summary>
Public Class EntrateUtilizzate
    Public Property ConfigurazioniSoftware As ConfigurazioniSoftware
    Private ReadOnly FunzioniFiles As New GestioneFiles
    Private ReadOnly NomeXml As String = "EntrateUtilizzate.xml"
    Public ReadOnly Property FileArchivio As String
        Get
            Return Me.ConfigurazioniSoftware.PercorsoFilesDB & NomeXml
        End Get
    End Property

    ''' <summary>
    ''' LoadTable replaces this table instead of refilling it, so a reference taken before a reload
    ''' points to the old table.
    ''' </summary>
    Public Property dtArchivio As DataTable = New DataTable()
    ''' <summary>
    ''' Reads the first table of the archive and adds any missing columns. A missing Ricorrenze
    ''' column causes a full recount, which also saves the file. With no file, an empty three-column
    ''' table is built and nothing is written.
    ''' </summary>
    Public Sub LoadTable()
        dtArchivio = New DataTable()
        If FunzioniFiles.File.TestaEsistenza(Me.FileArchivio) Then
            Dim Ds As New DataSet
            With Ds
                'Legge il database e carica ogni tabella al suo interno
                .ReadXml(Me.FileArchivio)
                'Recupera la tabella di Configurazione, la prima
                dtArchivio = .Tables(0)
            End With
            ' A DataTable can belong to only one DataSet, so detaching it here is what allows
            ' SaveTable to add it to a new DataSet later.
            Ds.Tables.Clear()
            Ds.Dispose()

            ' The Categoria column comes first, because the recount below writes it.
            If Not dtArchivio.Columns.Contains("Categoria") Then
                dtArchivio.Columns.Add("Categoria", GetType(String))
            End If

            If Not dtArchivio.Columns.Contains("Ricorrenze") Then
                dtArchivio.Columns.Add("Ricorrenze", GetType(Integer))
                RicorrenzeRecalculateAll()
            End If
        Else
            If Not dtArchivio.Columns.Contains("Entrata") Then dtArchivio.Columns.Add("Entrata", GetType(String))
            If Not dtArchivio.Columns.Contains("Categoria") Then dtArchivio.Columns.Add("Categoria", GetType(String))
            If Not dtArchivio.Columns.Contains("Ricorrenze") Then dtArchivio.Columns.Add("Ricorrenze", GetType(Integer))
        End If
    End Sub

    Public Function Load(Optional ByVal ShowAlsoBlank As Boolean = False) As List(Of EntrataUtilizzataClass)
        ' The lazy load is triggered by an empty table as well as a missing one, so an archive
        ' with no rows is read from disk again on each call.
        If dtArchivio Is Nothing OrElse dtArchivio.Rows.Count = 0 Then LoadTable()

        Dim Risultato As New List(Of EntrataUtilizzataClass)

        ' Puts an empty entry at index 0, ahead of the entries sorted by description.
        If ShowAlsoBlank Then
            Dim Entrata As New EntrataUtilizzataClass With {
                .Categoria = String.Empty,
                .Descrizione = String.Empty
            }
            Risultato.Add(Entrata)
        End If

        Dim dv As New DataView(dtArchivio, String.Empty, "Entrata", DataViewRowState.CurrentRows)
        For Each r As DataRowView In dv
            Dim Entrata As New EntrataUtilizzataClass
            With Entrata
                'Descrizione movimento
                .Descrizione = r("Entrata").ToString
                'Categoria
                If r("Categoria") IsNot DBNull.Value Then .Categoria = r("Categoria").ToString
                'Ricorrenze
                If r("Ricorrenze") IsNot DBNull.Value Then .Ricorrenze = CType(r("Ricorrenze"), Integer)
            End With
            Risultato.Add(Entrata)
        Next
        dv.Dispose()

        Return Risultato
    End Function

    Public Sub SaveTable()
        Dim Ds As New DataSet
        ' The same table is added to a new DataSet and detached again after writing, so SaveTable
        ' can be called repeatedly.
        Ds.Tables.Add(dtArchivio)
        'Scrive le tabelle sul DB
        Ds.WriteXml(Me.FileArchivio, XmlWriteMode.WriteSchema)
        Ds.Tables.Clear()
        Ds.Dispose()
    End Sub

    ''' <summary>
    ''' For each entry, finds the row whose Entrata equals the trimmed description, with single
    ''' quotes doubled for the filter expression. A count of 3 becomes 2, and a count of 1 or null
    ''' removes the row. Changes stay in memory until SaveTable.
    ''' </summary>
    Public Sub RemoveRicorrenza(ByVal ListaEntrate As List(Of EntrataClass))
        For Each Entrata As EntrataClass In ListaEntrate
            Dim dv As New DataView(dtArchivio, "Entrata = '" & Entrata.Descrizione.TrimEnd.Replace("'", "''") & "'", String.Empty, DataViewRowState.CurrentRows)
            If dv.Count > 0 Then
                Dim r As DataRow = dv(0).Row
                If r("Ricorrenze") Is DBNull.Value OrElse CType(r("Ricorrenze"), Integer) = 1 Then
                    dtArchivio.Rows.Remove(r)
                Else
                    r("Ricorrenze") = CType(r("Ricorrenze"), Integer) - 1
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Entries marked for deletion are skipped. An unknown description gets a new row with count 1.
    ''' The category is replaced only when the entry has a non-blank one. Changes stay in memory
    ''' until SaveTable.
    ''' </summary>
    Public Sub AddRicorrenza(ByVal ListaEntrate As List(Of EntrataClass))
        For Each Entrata As EntrataClass In ListaEntrate
            If Not Entrata.Elimina Then
                Dim dv As New DataView(dtArchivio, "Entrata = '" & Entrata.Descrizione.TrimEnd.Replace("'", "''") & "'", String.Empty, DataViewRowState.CurrentRows)
                Dim r As DataRow
                If dv.Count = 0 Then
                    r = dtArchivio.Rows.Add()
                    r("Entrata") = Entrata.Descrizione.TrimEnd
                    ' Starts at zero so the shared increment below finds an integer rather than a
                    ' null value.
                    r("Ricorrenze") = 0
                Else
                    r = dv(0).Row
                End If
                r("Ricorrenze") = CType(r("Ricorrenze"), Integer) + 1

                'Aggiorna Categoria
                If Entrata.Categoria.TrimEnd.Length > 0 Then r("Categoria") = Entrata.Categoria.TrimEnd
            End If
        Next
    End Sub

    ''' <summary>
    ''' Clears the archive and rebuilds it from every month file. It scans folders with numeric
    ''' names, and within them files whose names start with GESTIONEENTRATE in any case. Entries are
    ''' grouped by trimmed, lower-cased description, so " Rent" and "rent" count together, and the
    ''' last entry processed sets the category. The result is written at once.
    ''' </summary>
    Public Sub RicorrenzeRecalculateAll()
        Dim GestioneEntrate As New Entrate With {.ConfigurazioniSoftware = Me.ConfigurazioniSoftware}
        dtArchivio.Rows.Clear()

        Dim Elenco As New Dictionary(Of String, EntrataUtilizzataClass)

        Dim Directories As String() = IO.Directory.GetDirectories(Me.ConfigurazioniSoftware.PercorsoFilesDB)
        For Each AnnoProcesso As String In Directories
            If IsNumeric(IO.Path.GetFileName(AnnoProcesso)) Then
                Dim Anno As Integer = CInt(IO.Path.GetFileName(AnnoProcesso))

                Dim Files As String() = IO.Directory.GetFiles(AnnoProcesso)
                For Each FileStorico As String In Files
                    If IO.Path.GetFileName(FileStorico).ToUpper.StartsWith("GESTIONEENTRATE", StringComparison.Ordinal) Then
                        ' "GestioneEntrate " is 16 characters long, so the next two characters are
                        ' the month. For example, "GestioneEntrate 03.xml" gives 3. Two characters
                        ' that are not a number make CInt throw.
                        Dim MeseStorico As Integer = CInt(IO.Path.GetFileName(FileStorico).Substring(16, 2))

                        ' Planned occurrences are included, so configured recurring incomes add to
                        ' the counts as well.
                        Dim ListaEntrate As List(Of EntrataClass) = GestioneEntrate.Load(MeseStorico, Anno, MeseStorico, Anno, True, True)
                        For Each Entrata As EntrataClass In ListaEntrate
                            If Elenco.ContainsKey(Entrata.Descrizione.Trim.ToLower) Then
                                Dim ModificaEntrata As EntrataUtilizzataClass = Elenco(Entrata.Descrizione.Trim.ToLower)
                                ModificaEntrata.Categoria = Entrata.Categoria
                                ModificaEntrata.Ricorrenze += 1
                            Else
                                Dim ModificaEntrata As New EntrataUtilizzataClass
                                ModificaEntrata.Descrizione = Entrata.Descrizione
                                ModificaEntrata.Categoria = Entrata.Categoria
                                ModificaEntrata.Ricorrenze = 1
                                Elenco.Add(Entrata.Descrizione.Trim.ToLower, ModificaEntrata)
                            End If
                        Next
                    End If
                Next
            End If
        Next

        ' The stored description is the spelling of the first entry seen for each key, not the
        ' trimmed, lower-cased key.
        For Each NuovaEntrata As EntrataUtilizzataClass In Elenco.Values
            Dim newRow As DataRow = dtArchivio.Rows.Add()
            newRow("Entrata") = NuovaEntrata.Descrizione
            newRow("Categoria") = NuovaEntrata.Categoria
            newRow("Ricorrenze") = NuovaEntrata.Ricorrenze
        Next
        SaveTable()
    End Sub

    ''' <summary>
    ''' Returns the category stored for the exact trimmed description, or an empty string when there
    ''' is no such row or its category is null.
    ''' </summary>
    Public Function GetLastCategoria(ByVal EntrataDescrizione As String) As String
        If dtArchivio Is Nothing OrElse dtArchivio.Rows.Count = 0 Then LoadTable()

        Dim dv As New DataView(Me.dtArchivio, "Entrata = '" & EntrataDescrizione.TrimEnd.Replace("'", "''") & "'", String.Empty, DataViewRowState.CurrentRows)
        If dv.Count > 0 Then
            GetLastCategoria = dv(0).Row("Categoria").ToString
        Else
            GetLastCategoria = String.Empty
        End If
    End Function

    ''' <summary>
    ''' Returns the trimmed descriptions whose category matches, in table order, since the view has
    ''' no sort.
    ''' </summary>
    Public Function GetDescrizioniForCategoria(ByVal Categoria As String) As List(Of String)
        If dtArchivio Is Nothing OrElse dtArchivio.Rows.Count = 0 Then LoadTable()

        Dim lista As New List(Of String)
        Dim dv As New DataView(dtArchivio, "Categoria = '" & Categoria.TrimEnd.Replace("'", "''") & "'", String.Empty, DataViewRowState.CurrentRows)
        For Each rDv As DataRowView In dv
            lista.Add(rDv("Entrata").ToString.TrimEnd)
        Next
        Return lista
    End Function

End Class
