' Stores expense entries as one XML file per month inside a per-year folder of PercorsoFilesDB,
' and merges them with recurring expenses defined through MovimentiConfigura. LoadTable builds a
' fixed eight-column schema and fills it from a month file. Load walks every month in a range,
' turns the rows into SpesaClass objects, then adds or marks the planned occurrences of recurring
' expenses. Save and SaveOne write SpesaClass objects back, and GetFreeCode gives new rows the
' current highest ID plus one. SpesaClass.DataOld and Elimina tell Save whether an entry is new,
' moved to another month or to be deleted, and ConfigurazioniSoftware must be assigned before use.
Option Explicit On

Imports FunzioniComuni

Public Class Spese

#Region "Variabili e Costanti"
    Private _ConfigurazioniSoftware As ConfigurazioniSoftware
    Public Property ConfigurazioniSoftware As ConfigurazioniSoftware
        Get
            Return Me._ConfigurazioniSoftware
        End Get
        Set(ByVal value As ConfigurazioniSoftware)
            Me._ConfigurazioniSoftware = value
        End Set
    End Property

    Private ReadOnly FunzioniStringhe As New FormattaStringhe
    Private ReadOnly FunzioniFiles As New GestioneFiles
#End Region

    ''' <summary>
    ''' When the file is missing it returns an empty table that already has the schema, so callers
    ''' can always add rows and write the table back. Rows read without an ID get consecutive
    ''' numbers after the highest existing one: IDs 4 and 9 plus two blank rows give 10 and 11.
    ''' </summary>
    Private Shadows Function LoadTable(ByVal NomeFileSpese As String) As DataTable
        Dim dtTabellaMovimenti As New DataTable

        With dtTabellaMovimenti.Columns
            .Add("ID", GetType(Integer))
            .Add("Giorno", GetType(Integer))
            .Add("CodiceSpesa", GetType(Integer))
            .Add("Spesa", GetType(String))
            .Add("Categoria", GetType(String))
            .Add("Consuntivo", GetType(Double))
            .Add("Allegati", GetType(List(Of AllegatoMovimentoClass)))
            .Add("Pagato", GetType(Boolean))
        End With

        If FunzioniFiles.File.TestaEsistenza(NomeFileSpese) Then
            Dim listaTabelle As New List(Of DataTable)
            listaTabelle.Add(dtTabellaMovimenti)
            ' Reads into the pre-built table so the columns keep the types declared above.
            Me.ConfigurazioniSoftware.FastOpenXml(listaTabelle, NomeFileSpese)

            Dim NroLibero As Integer = GetFreeCode(dtTabellaMovimenti)
            For Each CurrentRow As DataRow In dtTabellaMovimenti.Rows
                ' Only missing IDs are filled in; IDs already present are kept as they are.
                If CurrentRow("ID") Is DBNull.Value Then
                    CurrentRow("ID") = NroLibero
                    NroLibero += 1
                End If
            Next

        End If


        Return dtTabellaMovimenti

    End Function

    ''' <summary>
    ''' The month range is inclusive across years: month 11 of one year to month 2 of the next reads
    ''' months 11 and 12, then 1 and 2. VisualizzaNonPagate False keeps only rows whose Pagato is
    ''' True. Entries from the configuration are added only when VisualizzaDaConfigurazione is True.
    ''' Paid entries are removed at the very end when VisualizzaPagate is False, which also drops
    ''' paid configured matches.
    ''' </summary>
    Public Function Load(ByVal MeseDa As Integer, ByVal AnnoDa As Integer, ByVal MeseA As Integer, ByVal AnnoA As Integer, ByVal VisualizzaPagate As Boolean, ByVal VisualizzaDaConfigurazione As Boolean, Optional ByVal VisualizzaNonPagate As Boolean = True) As List(Of SpesaClass)
        Dim ListaMovimenti As New List(Of SpesaClass)

        For FileAnno As Integer = AnnoDa To AnnoA
            Dim PrimoMese As Integer = MeseDa
            Dim UltimoMese As Integer = MeseA

            ' The first year runs from MeseDa to 12, middle years from 1 to 12, and the last year
            ' from 1 to MeseA. A single year uses MeseDa to MeseA.
            If FileAnno <> AnnoA Then
                If FileAnno > AnnoDa Then PrimoMese = 1
                UltimoMese = 12
            Else
                If AnnoDa <> AnnoA Then PrimoMese = 1
            End If

            For FileMese As Integer = PrimoMese To UltimoMese
                Dim percorsoFileSpese As String = Me.ConfigurazioniSoftware.PercorsoFilesDB & FileAnno & "\GestioneSpese " & FunzioniStringhe.Stringa_Destra("0" & FileMese, 2) & ".xml"
                Dim datiFileSpese As DataTable = LoadTable(percorsoFileSpese)
                Dim Filtro As String = String.Empty

                If Not VisualizzaNonPagate Then
                    ' A bare boolean column used as RowFilter keeps only the rows where it is
                    ' True; the empty filter keeps every row. Rows are ordered by Giorno within
                    ' each month.
                    Filtro = "Pagato"
                End If

                Dim dvMovimenti As New DataView(datiFileSpese, Filtro, "Giorno", DataViewRowState.CurrentRows)
                For Each riga As DataRowView In dvMovimenti
                    Dim NewSpesa As New SpesaClass
                    With NewSpesa
                        If riga.DataView.Table.Columns.Contains("ID") Then
                            If riga("ID") IsNot DBNull.Value Then
                                .ID = DirectCast(riga("ID"), Integer)
                            Else
                                .ID = -1
                            End If
                        Else
                            .ID = -1
                        End If
                        Dim giorno As Integer
                        If riga("Giorno") Is DBNull.Value Then
                            ' A missing day falls on the first of the month so that a date can
                            ' still be built.
                            giorno = 1
                        Else
                            giorno = DirectCast(riga("Giorno"), Integer)
                        End If
                        .Data = New Date(FileAnno, FileMese, giorno, New System.Globalization.GregorianCalendar)
                        If Not riga("CodiceSpesa") Is DBNull.Value Then .Codice = DirectCast(riga("CodiceSpesa"), Integer)
                        If Not riga("Spesa") Is DBNull.Value Then .Descrizione = riga("Spesa").ToString
                        If Not riga("Categoria") Is DBNull.Value Then .Categoria = riga("Categoria").ToString
                        If Not riga("Allegati") Is DBNull.Value Then .Allegati = DirectCast(riga("Allegati"), List(Of AllegatoMovimentoClass))
                        If Not riga("Consuntivo") Is DBNull.Value Then .Consuntivo = DirectCast(riga("Consuntivo"), Double)
                        If Not riga("Pagato") Is DBNull.Value Then .Pagato = DirectCast(riga("Pagato"), Boolean)
                    End With
                    ListaMovimenti.Add(NewSpesa)
                Next

                dvMovimenti.Dispose()
            Next
        Next

        If VisualizzaDaConfigurazione Then
            Dim movimentiDaConfigurazione As List(Of MovimentoConfiguratoClass)
            Dim GestioneMovimentiConfigura As New MovimentiConfigura
            GestioneMovimentiConfigura.ConfigurazioniSoftware = Me.ConfigurazioniSoftware
            movimentiDaConfigurazione = GestioneMovimentiConfigura.Load(TipoMovimentoClass.Spesa, String.Empty)

            If movimentiDaConfigurazione.Count > 0 Then
                Dim DataScadenza As Date
                ' The window covers whole months, from the first day of MeseDa to the last day of
                ' MeseA.
                Dim dataDa As New Date(AnnoDa, MeseDa, 1, New System.Globalization.GregorianCalendar)
                Dim dataA As New Date(AnnoA, MeseA, Date.DaysInMonth(AnnoA, MeseA), New System.Globalization.GregorianCalendar)
                Dim GiornoScadenza As Integer
                Dim GiornoOriginale As Integer

                ' Each recurring expense is stepped from DataInizio through every occurrence up to
                ' dataA. Occurrences before dataDa only advance the date and add nothing.
                For Each movconfigura As MovimentoConfiguratoClass In movimentiDaConfigurazione
                    DataScadenza = movconfigura.DataInizio
                    GiornoOriginale = DataScadenza.Day
                    Do Until DataScadenza > dataA
                        If DataScadenza >= dataDa Then
                            GiornoScadenza = DataScadenza.Day

                            If DataScadenza.Year = dataDa.Year AndAlso DataScadenza.Month = dataDa.Month AndAlso DataScadenza.Day > Date.DaysInMonth(dataDa.Year, dataDa.Month) Then
                                GiornoScadenza = Date.DaysInMonth(dataDa.Year, dataDa.Month)
                            ElseIf DataScadenza.Year = dataA.Year AndAlso DataScadenza.Month = dataA.Month AndAlso DataScadenza.Day > Date.DaysInMonth(dataA.Year, dataA.Month) Then
                                GiornoScadenza = Date.DaysInMonth(dataA.Year, dataA.Month)
                            End If
                            Dim trovato As Boolean = False
                            ' A stored entry with the same code on the same date is taken as the
                            ' realised occurrence. It receives the planned amount and is locked
                            ' instead of being duplicated, and only the first match changes.
                            For Each movimentoSpesa As Configurazioni.SpesaClass In ListaMovimenti
                                If movimentoSpesa.Codice = movconfigura.Codice AndAlso
                                        movimentoSpesa.Data = New Date(DataScadenza.Year, DataScadenza.Month, GiornoScadenza, New System.Globalization.GregorianCalendar) Then
                                    ' An empty category on the stored entry is filled from the
                                    ' configuration; a category that is already set is kept.
                                    If movimentoSpesa.Categoria.Length = 0 Then movimentoSpesa.Categoria = movconfigura.Categoria
                                    movimentoSpesa.Preventivo = movconfigura.Importo
                                    movimentoSpesa.Locked = True
                                    trovato = True
                                    Exit For
                                End If
                            Next
                            If Not trovato Then
                                ' A planned occurrence with no stored entry is added with ID -1,
                                ' so Save treats it as new, and with a zero actual amount.
                                Dim NewSpesa As New SpesaClass
                                NewSpesa.Locked = True
                                NewSpesa.ID = -1
                                NewSpesa.Data = New Date(DataScadenza.Year, DataScadenza.Month, GiornoScadenza, New System.Globalization.GregorianCalendar)
                                NewSpesa.Categoria = movconfigura.Categoria
                                NewSpesa.Codice = movconfigura.Codice
                                NewSpesa.Descrizione = movconfigura.Descrizione
                                NewSpesa.Preventivo = movconfigura.Importo
                                NewSpesa.Consuntivo = 0
                                NewSpesa.Pagato = False

                                ListaMovimenti.Add(NewSpesa)
                            End If
                        End If

                        Select Case movconfigura.RipetiOgniTipo
                            Case RipetizioneMovimentoClass.Giorni
                                DataScadenza = DateAdd(DateInterval.Day, movconfigura.RipetiOgni, DataScadenza)
                            Case RipetizioneMovimentoClass.Mesi
                                DataScadenza = DateAdd(DateInterval.Month, movconfigura.RipetiOgni, DataScadenza)
                            Case RipetizioneMovimentoClass.Anni
                                DataScadenza = DateAdd(DateInterval.Year, movconfigura.RipetiOgni, DataScadenza)
                        End Select

                        ' DateAdd clamps the day to short months, so the original day must be
                        ' restored. Without this, a monthly expense starting on day 31 would get
                        ' day 28 in February and then stay on 28 in March instead of 31. Steps
                        ' counted in days need no correction.
                        If movconfigura.RipetiOgniTipo <> RipetizioneMovimentoClass.Giorni Then
                            If GiornoOriginale <> DataScadenza.Day Then
                                If GiornoOriginale <= Date.DaysInMonth(DataScadenza.Year, DataScadenza.Month) Then
                                    DataScadenza = New Date(DataScadenza.Year, DataScadenza.Month, GiornoOriginale, New System.Globalization.GregorianCalendar)
                                Else
                                    DataScadenza = New Date(DataScadenza.Year, DataScadenza.Month, Date.DaysInMonth(DataScadenza.Year, DataScadenza.Month), New System.Globalization.GregorianCalendar)
                                End If
                            End If
                        End If

                        ' Tested after stepping, so the occurrence at DataInizio is always
                        ' considered. Stopping by date applies only when DataFineSeleziona is
                        ' Data.
                        If movconfigura.DataFineSeleziona = DataFineOpzioneClass.Data AndAlso
                                DataScadenza > movconfigura.DataFine Then Exit Do

                    Loop
                Next
            End If
        End If

        If Not VisualizzaPagate Then
            ' Entries are collected first and removed afterwards because the list cannot change
            ' while it is being enumerated.
            Dim MovimentiPagati As New List(Of SpesaClass)
            For Each mov As SpesaClass In ListaMovimenti
                If mov.Pagato Then MovimentiPagati.Add(mov)
            Next
            For Each mov As SpesaClass In MovimentiPagati
                ListaMovimenti.Remove(mov)
            Next
        End If

        Return ListaMovimenti
    End Function

    ''' <summary>
    ''' Groups entries by a "year_month" key and loads each month table once, caching it with its
    ''' DataSet so later entries of that month edit the same table; arrayAnniMesi keeps the keys in
    ''' load order for writing. An entry that is new (ID -1), flagged Elimina or moved to another
    ''' month is removed from its original month by ID and, unless it is being deleted, appended to
    ''' its destination month with a fresh ID. Other entries are updated in place by ID. Every
    ''' loaded month file is rewritten at the end, even if nothing in it changed.
    ''' </summary>
    Public Sub Save(ByVal SpeseLista As List(Of SpesaClass))
        Dim arrayDataSet As New Collections.Generic.Dictionary(Of String, DataSet)
        Dim arrayData As New Collections.Generic.Dictionary(Of String, DataTable)
        Dim arrayAnniMesi As New Collections.Specialized.StringCollection
        Dim NewId As Integer = 1

        Dim nomeFileDestinazione As String = String.Empty
        Dim nomeFileOriginale As String = String.Empty

        For Each mov As SpesaClass In SpeseLista
            nomeFileDestinazione = Me.ConfigurazioniSoftware.PercorsoFilesDB & mov.Data.Year.ToString & "\GestioneSpese " & FunzioniStringhe.Stringa_Destra("0" & mov.Data.Month.ToString, 2) & ".xml"
            nomeFileOriginale = Me.ConfigurazioniSoftware.PercorsoFilesDB & mov.DataOld.Year.ToString & "\GestioneSpese " & FunzioniStringhe.Stringa_Destra("0" & mov.DataOld.Month.ToString, 2) & ".xml"

            Dim chiaveMeseDestinazione As String = mov.Data.Year.ToString & "_" & mov.Data.Month.ToString
            ' A DataOld at MinValue means the entry has no earlier date, so the original month
            ' equals the destination. That key is already cached by then, so the path built from
            ' DataOld is never read.
            Dim chiaveMeseOriginale As String = If(mov.DataOld = Date.MinValue, chiaveMeseDestinazione, mov.DataOld.Year.ToString & "_" & mov.DataOld.Month.ToString)

            Dim ds As New DataSet
            Dim dsOriginale As New DataSet
            Dim dt As New DataTable
            Dim dtOriginale As New DataTable


            ' CARICALO SE NON C'é GIA'
            If Not arrayData.ContainsKey(chiaveMeseDestinazione) Then
                arrayAnniMesi.Add(chiaveMeseDestinazione)

                If FunzioniFiles.File.TestaEsistenza(nomeFileDestinazione) Then
                    dt = LoadTable(nomeFileDestinazione)
                    NewId = GetFreeCode(dt)
                Else
                    dt = LoadTable(nomeFileDestinazione)
                    NewId = 1
                End If


                ds.Tables.Add(dt)

                arrayData.Add(chiaveMeseDestinazione, dt)
                arrayDataSet.Add(chiaveMeseDestinazione, ds)
            Else
                ds = arrayDataSet(chiaveMeseDestinazione)
                dt = arrayData(chiaveMeseDestinazione)
                ' Recomputed for each entry because earlier entries may already have added rows to
                ' this cached table.
                NewId = GetFreeCode(dt)
            End If

            If mov.ID = -1 OrElse mov.Elimina OrElse (mov.DataOld <> Date.MinValue AndAlso chiaveMeseOriginale <> chiaveMeseDestinazione) Then

                If Not arrayData.ContainsKey(chiaveMeseOriginale) Then
                    arrayAnniMesi.Add(chiaveMeseOriginale)

                    If FunzioniFiles.File.TestaEsistenza(nomeFileOriginale) Then
                        dtOriginale = LoadTable(nomeFileOriginale)
                    Else
                        dtOriginale = LoadTable(nomeFileOriginale)
                    End If


                    dsOriginale.Tables.Add(dtOriginale)

                    arrayData.Add(chiaveMeseOriginale, dtOriginale)
                    arrayDataSet.Add(chiaveMeseOriginale, dsOriginale)
                Else
                    dsOriginale = arrayDataSet(chiaveMeseOriginale)
                    dtOriginale = arrayData(chiaveMeseOriginale)
                End If

                ' Cerco e rimuovo l'elemento precedentemente presente
                If dtOriginale.Columns.Contains("ID") Then
                    For i As Integer = dtOriginale.Rows.Count - 1 To 0 Step -1
                        Dim dr As DataRow = dtOriginale.Rows(i)
                        ' Only positive IDs are searched, so new entries with ID -1 remove
                        ' nothing. Example: ID 5 moved from month 3 to month 4 loses its row in
                        ' month 3 and reappears in month 4 with that table's highest ID plus one,
                        ' so its ID changes.
                        If mov.ID > 0 AndAlso mov.ID = CType(dr("ID"), Integer) Then
                            dtOriginale.Rows.Remove(dr)
                            Exit For
                        End If
                    Next
                Else
                    If dtOriginale.Rows.Count > 0 Then
                        For i As Integer = dtOriginale.Rows.Count - 1 To 0 Step -1
                            Dim dr As DataRow = dtOriginale.Rows(i)
                            dtOriginale.Rows.Remove(dr)
                        Next

                        dtOriginale.Columns.Add("ID", GetType(Integer))
                    End If
                End If

                ' Deleted entries stop here after their row has been removed, so they never reach
                ' the destination table.
                If Not mov.Elimina Then
                    With dt.Rows.Add()
                        .Item("ID") = NewId
                        .Item("Giorno") = mov.Data.Day
                        .Item("CodiceSpesa") = mov.Codice
                        .Item("Spesa") = mov.Descrizione
                        .Item("Categoria") = mov.Categoria
                        .Item("Consuntivo") = mov.Consuntivo
                        .Item("Allegati") = mov.Allegati
                        .Item("Pagato") = mov.Pagato

                        NewId += 1
                    End With
                End If
            Else
                Dim dr As DataRow

                ' IDs below 1 other than -1 reach this branch and still get a new row with a fresh
                ' ID.
                If mov.ID < 1 Then
                    dr = dt.Rows.Add()
                Else
                    Dim NonTrovato As Boolean = True
                    If dt.Columns.Contains("ID") Then
                        For Each r As DataRow In dt.Rows
                            If r("ID") IsNot DBNull.Value AndAlso mov.ID = DirectCast(r("ID"), Integer) Then
                                dr = r
                                NonTrovato = False
                                Exit For
                            End If
                        Next
                    End If

                    ' An ID that is not found in the table is appended as a new row that keeps the
                    ' caller's ID.
                    If NonTrovato Then
                        dr = dt.Rows.Add()
                    End If
                End If

                With dr
                    If mov.ID < 1 Then
                        .Item("ID") = NewId
                        NewId += 1
                    Else
                        .Item("ID") = mov.ID
                    End If

                    .Item("Giorno") = mov.Data.Day
                    .Item("CodiceSpesa") = mov.Codice
                    .Item("Spesa") = mov.Descrizione
                    .Item("Categoria") = mov.Categoria
                    .Item("Consuntivo") = mov.Consuntivo
                    .Item("Allegati") = mov.Allegati
                    .Item("Pagato") = mov.Pagato
                End With
            End If
        Next

        ' Splitting each key on the underscore gives the year folder and the month number for the
        ' file name. The year folder is created first so that writing a month of a new year has
        ' somewhere to go, and writing with the schema keeps the column types for the next read.
        For Each strAnnoMese As String In arrayAnniMesi

            Dim dsMese As DataSet = arrayDataSet(strAnnoMese)

            nomeFileDestinazione = Me.ConfigurazioniSoftware.PercorsoFilesDB & strAnnoMese.Split(New Char() {"_"c})(0) & "\GestioneSpese " & FunzioniStringhe.Stringa_Destra("0" & strAnnoMese.Split(New Char() {"_"c})(1), 2) & ".xml"
            FunzioniFiles.Directory.Create(Me.ConfigurazioniSoftware.PercorsoFilesDB & strAnnoMese.Split(New Char() {"_"c})(0))

            dsMese.WriteXml(nomeFileDestinazione, XmlWriteMode.WriteSchema)
        Next
    End Sub

    ''' <summary>
    ''' Appends a single entry as a new row with a fresh ID and code 0, without looking for an
    ''' existing row with the same ID, and writes the month file at once.
    ''' </summary>
    Public Sub SaveOne(ByVal Spesa As SpesaClass)
        Dim NewId As Integer = 0

        Dim nomeFileDestinazione As String = Me.ConfigurazioniSoftware.PercorsoFilesDB & Spesa.Data.Year.ToString & "\GestioneSpese " & FunzioniStringhe.Stringa_Destra("0" & Spesa.Data.Month.ToString, 2) & ".xml"

        Dim dt As DataTable = LoadTable(nomeFileDestinazione)

        NewId = GetFreeCode(dt)

        Dim dr As DataRow = dt.Rows.Add()

        With dr
            .Item("ID") = NewId
            .Item("Giorno") = Spesa.Data.Day
            .Item("CodiceSpesa") = 0
            .Item("Spesa") = Spesa.Descrizione
            .Item("Categoria") = Spesa.Categoria
            .Item("Consuntivo") = Spesa.Consuntivo
            .Item("Allegati") = Spesa.Allegati
            .Item("Pagato") = Spesa.Pagato
        End With

        Dim ds As New DataSet
        ds.Tables.Add(dt)
        FunzioniFiles.Directory.Create(Me.ConfigurazioniSoftware.PercorsoFilesDB & Spesa.Data.Year)
        ds.WriteXml(nomeFileDestinazione, XmlWriteMode.WriteSchema)
        ds.Tables.Clear()
        ds.Dispose()
    End Sub

    ''' <summary>
    ''' Sorting IDs in descending order puts the highest first, and the result is that value plus
    ''' one. An empty table or a missing top ID gives 1. Example: IDs 3, 7 and 5 give 8; gaps are
    ''' never reused.
    ''' </summary>
    Private Function GetFreeCode(ByVal dtArchivio As DataTable) As Integer

        If dtArchivio.Rows.Count > 0 Then
            Dim dv As New DataView(dtArchivio, String.Empty, "ID Desc", DataViewRowState.CurrentRows)
            If dv.Count = 0 OrElse dv.Item(0).Row("ID") Is DBNull.Value Then
                GetFreeCode = 1

            Else
                GetFreeCode = DirectCast(dv.Item(0).Row("ID"), Integer) + 1
            End If
            dv.Dispose()
        Else
            GetFreeCode = 1
        End If
    End Function

End Class

#Region "Classi Allegati"
''' <summary>
''' Holds one expense entry passed between Spese and its callers. Preventivo and Locked are set only
''' from the recurring configuration in Load, and Save does not write them. DataOld, when set, is
''' the date the entry had in its stored month, and Elimina asks Save to delete the entry.
''' </summary>
Public Class SpesaClass
    Private _ID As Integer = 0
    ''' <summary>
    ''' MinValue marks an entry that has no stored month yet; Save then treats the destination month
    ''' as the original one.
    ''' </summary>
    Private _DataOld As Date = Date.MinValue
    Private _Data As Date = Date.MinValue
    Private _Codice As Integer = 0
    Private _Descrizione As String = String.Empty
    Private _Categoria As String = String.Empty
    Private _Preventivo As Double = 0.0
    Private _Consuntivo As Double = 0.0
    Private _Pagato As Boolean = False
    Private _Locked As Boolean = False
    ''' <summary>
    ''' Save stores this list as one object in the Allegati column of the month table.
    ''' </summary>
    Private _Allegati As New List(Of AllegatoMovimentoClass)
    Private _Elimina As Boolean = False

    Public Property ID As Integer
        Get
            Return Me._ID
        End Get
        Set(value As Integer)
            Me._ID = value
        End Set
    End Property
    Public Property DataOld As Date
        Get
            Return Me._DataOld
        End Get
        Set(value As Date)
            Me._DataOld = value
        End Set
    End Property
    Public Property Data As Date
        Get
            Return Me._Data
        End Get
        Set(value As Date)
            Me._Data = value
        End Set
    End Property
    Public Property Codice As Integer
        Get
            Return Me._Codice
        End Get
        Set(value As Integer)
            Me._Codice = value
        End Set
    End Property
    Public Property Descrizione As String
        Get
            Return Me._Descrizione
        End Get
        Set(value As String)
            If value <> Me._Descrizione Then Me._Descrizione = value
        End Set
    End Property
    Public Property Categoria As String
        Get
            Return Me._Categoria
        End Get
        Set(value As String)
            If value <> Me._Categoria Then Me._Categoria = value
        End Set
    End Property
    Public Property Preventivo As Double
        Get
            Return Me._Preventivo
        End Get
        Set(value As Double)
            Me._Preventivo = value
        End Set
    End Property
    Public Property Consuntivo As Double
        Get
            Return Me._Consuntivo
        End Get
        Set(value As Double)
            Me._Consuntivo = value
        End Set
    End Property
    Public Property Pagato As Boolean
        Get
            Return Me._Pagato
        End Get
        Set(value As Boolean)
            Me._Pagato = value
        End Set
    End Property
    Public Property Locked As Boolean
        Get
            Return Me._Locked
        End Get
        Set(value As Boolean)
            Me._Locked = value
        End Set
    End Property
    Public Property Allegati As List(Of AllegatoMovimentoClass)
        Get
            Return Me._Allegati
        End Get
        Set(value As List(Of AllegatoMovimentoClass))
            Me._Allegati = value
        End Set
    End Property
    Public Property Elimina As Boolean
        Get
            Return Me._Elimina
        End Get
        Set(value As Boolean)
            If value <> Me._Elimina Then Me._Elimina = value
        End Set
    End Property

End Class

''' <summary>
''' Describes one attachment of an expense with a description and a file name.
''' </summary>
Public Class AllegatoMovimentoClass
    Private _Descrizione As String = String.Empty
    Private _FileName As String = String.Empty

    Public Property Descrizione As String
        Get
            Return Me._Descrizione
        End Get
        Set(value As String)
            Me._Descrizione = value
        End Set
    End Property
    Public Property FileName As String
        Get
            Return _FileName
        End Get
        Set(value As String)
            _FileName = value
        End Set
    End Property

End Class
#End Region
