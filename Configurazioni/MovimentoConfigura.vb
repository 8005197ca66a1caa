' Keeps three kinds of data as XML files: configured movements, a tally of spesa descriptions
' already used with their category, and the user's details. MovimentiConfigura and SpeseUtilizzate
' each hold one DataTable in memory and fill it from a file under
' ConfigurazioniSoftware.PercorsoFilesDB on first use. They build lists of item objects from
' DataView filters and write the table back, with its schema, only when SaveTable is called. User
' reads and writes a single-row table at ConfigurazioniSoftware.FileUtente. ConfigurazioniSoftware
' must be assigned before any method that touches a file, because every path is taken from it.
#Region " Imports "

Imports System
Imports System.Data
Imports FunzioniComuni


#End Region

''' <summary>
''' Holds the configured movements in one DataTable, read lazily from MovimentiConfigura.xml and
''' written back only by SaveTable.
''' </summary>
Public Class MovimentiConfigura

#Region " Membri "
    Private _ConfigurazioniSoftware As ConfigurazioniSoftware
    Private ReadOnly FunzioniStringhe As New FunzioniComuni.FormattaStringhe
    Private ReadOnly FunzioniFiles As New FunzioniComuni.GestioneFiles
    ''' <summary>
    ''' Appended straight to PercorsoFilesDB with no separator, so that path is expected to end with
    ''' one.
    ''' </summary>
    Private ReadOnly NomeXml As String = "MovimentiConfigura.xml"
    ''' <summary>
    ''' Starts as a table with no columns; Load and GetConfigurazioneRow take a zero column count to
    ''' mean LoadTable has not run yet.
    ''' </summary>
    Private _dtArchivio As New DataTable
#End Region

#Region " Properties "
    Public Property ConfigurazioniSoftware As ConfigurazioniSoftware
        Get
            Return _ConfigurazioniSoftware
        End Get
        Set(ByVal Value As ConfigurazioniSoftware)
            _ConfigurazioniSoftware = Value
        End Set
    End Property
    Public ReadOnly Property FileArchivio() As String
        Get
            Return ConfigurazioniSoftware.PercorsoFilesDB & NomeXml
        End Get
    End Property
    Public Property dtArchivio() As DataTable
        Get
            Return _dtArchivio
        End Get
        Set(ByVal value As DataTable)
            _dtArchivio = value
        End Set
    End Property
#End Region


    ''' <summary>
    ''' Defines the ten columns if they are missing, then fills the table from FileArchivio when
    ''' that file exists; with no file the table stays empty but typed, so later filters and sorts
    ''' still work.
    ''' </summary>
    Public Sub LoadTable()
        With dtArchivio.Columns
            ' Guarding on the column count keeps a second call from adding duplicate columns,
            ' which would throw.
            If .Count = 0 Then
                .Add("TipoMovimento", GetType(Integer))
                .Add("Codice", GetType(Integer))
                .Add("Descrizione", GetType(String))
                .Add("Importo", GetType(Double))
                .Add("Categoria", GetType(String))
                .Add("DataInizio", GetType(Date))
                .Add("RipetiOgniTipo", GetType(Integer))
                .Add("RipetiOgni", GetType(Integer))
                .Add("DataFineSeleziona", GetType(Integer))
                .Add("DataFine", GetType(Date))
            End If
        End With

        If FunzioniFiles.File.TestaEsistenza(FileArchivio) = True Then
            ConfigurazioniSoftware.FastOpenXml({dtArchivio}.ToList, FileArchivio)
            ' Any row left without a TipoMovimento after loading is treated as Spesa, so the type
            ' filter in Load still finds it.
            For Each row As DataRow In dtArchivio.Rows
                If row("TipoMovimento") Is DBNull.Value = True Then
                    row("TipoMovimento") = Configurazioni.TipoMovimentoClass.Spesa
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Returns the movements of one TipoMovimento as new objects, sorted by OrderBy, which is a
    ''' DataView sort expression such as "Descrizione DESC". The objects are copies, so changing
    ''' them does not touch dtArchivio.
    ''' </summary>
    Public Overloads Function Load(ByVal TipoMovimento As Configurazioni.TipoMovimentoClass, Optional ByVal OrderBy As String = "") As List(Of Configurazioni.MovimentoConfiguratoClass)
        ' The file is read only while the table has no columns yet.
        If dtArchivio Is Nothing OrElse dtArchivio.Columns.Count = 0 Then LoadTable()

        Dim Lista As New List(Of Configurazioni.MovimentoConfiguratoClass)

        If dtArchivio.Rows.Count > 0 Then
            ' With no sort given, rows come back in Codice order, for example codes 5, 2 and 9
            ' come back as 2, 5, 9.
            If OrderBy.Length = 0 Then OrderBy = "Codice"

            ' The row filter compares the TipoMovimento column with the numeric value of the type,
            ' and CurrentRows leaves out rows that have been deleted but not yet saved.
            Dim dv As New DataView(dtArchivio, String.Concat("TipoMovimento = ", Int32.Parse(TipoMovimento).ToString), OrderBy, DataViewRowState.CurrentRows)
            For Each r As DataRowView In dv
                Dim Dato As New Configurazioni.MovimentoConfiguratoClass
                With Dato
                    ' Codice, Importo, DataInizio and the three integer columns are expected to
                    ' hold values; an empty one makes its conversion throw.
                    .Codice = Int32.Parse(r("Codice").ToString)
                    .Descrizione = r("Descrizione").ToString
                    .Importo = CDbl(r("Importo"))
                    ' Categoria and DataFine may be empty; the object then keeps its defaults, an
                    ' empty string and Date.MinValue.
                    If r("Categoria") Is DBNull.Value = False Then .Categoria = r("Categoria").ToString
                    .DataInizio = CDate(r("DataInizio"))
                    .RipetiOgniTipo = Int32.Parse(r("RipetiOgniTipo").ToString)
                    .RipetiOgni = Int32.Parse(r("RipetiOgni").ToString)
                    .DataFineSeleziona = Int32.Parse(r("DataFineSeleziona").ToString)
                    If r("DataFine") Is DBNull.Value = False Then .DataFine = CDate(r("DataFine"))

                End With
                Lista.Add(Dato)
            Next
            dv.Dispose()
        End If

        Return Lista
    End Function
    ''' <summary>
    ''' Returns the live DataRow whose Codice matches, so edits to it change dtArchivio directly and
    ''' are written by the next SaveTable; returns Nothing when no row matches, and the first match
    ''' if several share the code.
    ''' </summary>
    Public Function GetConfigurazioneRow(ByVal IDConfigurazione As Integer) As DataRow
        If dtArchivio Is Nothing OrElse dtArchivio.Columns.Count = 0 Then LoadTable()

        Dim dv As New DataView(dtArchivio, "Codice = " & IDConfigurazione, String.Empty, DataViewRowState.CurrentRows)
        If dv.Count > 0 Then
            Return dv(0).Row
        Else
            dv.Dispose()
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Returns one more than the highest Codice in memory, or 1 when the table is empty; gaps are
    ''' not reused. It does not load the file itself, so LoadTable or Load must have run first.
    ''' </summary>
    Public Function GetFreeNumber() As Integer
        If dtArchivio.Rows.Count > 0 Then
            Dim dv As New DataView(dtArchivio, String.Empty, "Codice DESC", DataViewRowState.CurrentRows)
            ' Example: with codes 3, 7 and 5, the descending view puts 7 first and the result is
            ' 8.
            Return CInt(dv(0).Row("Codice")) + 1
        Else
            Return 1
        End If
    End Function

    ''' <summary>
    ''' Overwrites FileArchivio with the whole table, including the schema, so column types survive
    ''' the next read.
    ''' </summary>
    Public Overloads Sub SaveTable()
        Dim dsTemp As New DataSet
        dsTemp.Tables.Add(dtArchivio)
        dsTemp.WriteXml(FileArchivio, XmlWriteMode.WriteSchema)
        ' A DataTable can belong to only one DataSet, so it is detached here so that it can be
        ' added to a DataSet again on the next save.
        dsTemp.Tables.Clear()
        dsTemp.Dispose()

    End Sub
End Class

''' <summary>
''' Plain data holder for one configured movement; each property mirrors a column of the
''' MovimentiConfigura table.
''' </summary>
Public Class MovimentoConfiguratoClass
#Region " Membri "
    Private _TipoMovimento As Integer = 0
    Private _Codice As Integer = 0
    Private _Descrizione As String = String.Empty
    Private _Importo As Double = 0
    Private _Categoria As String = String.Empty
    ''' <summary>
    ''' Nothing for a Date is Date.MinValue, which stands for "no date" when the DataFine column is
    ''' empty.
    ''' </summary>
    Private _DataInizio As Date = Nothing
    Private _DataFine As Date = Nothing
    Private _DataFineSeleziona As Integer = 0
    Private _RipetiOgni As Integer = 0
    Private _RipetiOgniTipo As Integer = 0

#End Region

    Public Overloads Property TipoMovimento() As Integer
        Get
            Return _TipoMovimento
        End Get
        Set(ByVal Value As Integer)
            _TipoMovimento = Value
        End Set
    End Property
    Public Overloads Property Codice() As Integer
        Get
            Return _Codice
        End Get
        Set(ByVal Value As Integer)
            _Codice = Value
        End Set
    End Property
    Public Overloads Property Descrizione() As String
        Get
            Return _Descrizione
        End Get
        Set(ByVal Value As String)
            ' Skips assigning an equal value; the result is the same either way.
            If Value <> _Descrizione Then
                _Descrizione = Value
            End If
        End Set
    End Property
    Public Overloads Property Importo() As Double
        Get
            Return _Importo
        End Get
        Set(ByVal Value As Double)
            _Importo = Value
        End Set
    End Property
    Public Overloads Property Categoria() As String
        Get
            Return _Categoria
        End Get
        Set(ByVal Value As String)
            If Value <> _Categoria Then
                _Categoria = Value
            End If
        End Set
    End Property
    Public Overloads Property DataInizio() As Date
        Get
            Return _DataInizio
        End Get
        Set(ByVal Value As Date)
            _DataInizio = Value
        End Set
    End Property
    Public Overloads Property DataFine() As Date
        Get
            Return _DataFine
        End Get
        Set(ByVal Value As Date)
            _DataFine = Value
        End Set
    End Property
    Public Overloads Property DataFineSeleziona() As Integer
        Get
            Return _DataFineSeleziona
        End Get
        Set(ByVal Value As Integer)
            _DataFineSeleziona = Value
        End Set
    End Property
    Public Overloads Property RipetiOgni() As Integer
        Get
            Return _RipetiOgni
        End Get
        Set(ByVal Value As Integer)
            _RipetiOgni = Value
        End Set
    End Property
    Public Overloads Property RipetiOgniTipo() As Integer
        Get
            Return _RipetiOgniTipo
        End Get
        Set(ByVal Value As Integer)
            _RipetiOgniTipo = Value
        End Set
    End Property

End Class

''' <summary>
''' Keeps every spesa description used so far with its last category and a Ricorrenze count of how
''' many spese use it. AddRicorrenza and RemoveRicorrenza adjust the counts in memory, and
''' RicorrenzeRecalculateAll rebuilds them from the monthly files.
''' </summary>
Public Class SpeseUtilizzate

#Region " Membri "
    Private _ConfigurazioniSoftware As ConfigurazioniSoftware
    Private ReadOnly FunzioniFiles As New FunzioniComuni.GestioneFiles
    Private ReadOnly NomeXml As String = "SpeseUtilizzate.xml"
    ''' <summary>
    ''' Replaced by a new table on every LoadTable call, so callers should not hold on to an old
    ''' reference.
    ''' </summary>
    Private _dtArchivio As New DataTable
#End Region

#Region " Properties "
    Public Property ConfigurazioniSoftware As ConfigurazioniSoftware
        Get
            Return _ConfigurazioniSoftware
        End Get
        Set(ByVal Value As ConfigurazioniSoftware)
            _ConfigurazioniSoftware = Value
        End Set
    End Property
    Public ReadOnly Property FileArchivio() As String
        Get
            Return ConfigurazioniSoftware.PercorsoFilesDB & NomeXml
        End Get
    End Property
    Public Property dtArchivio() As DataTable
        Get
            Return _dtArchivio
        End Get
        Set(ByVal value As DataTable)
            _dtArchivio = value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Replaces dtArchivio with a fresh table, read from FileArchivio when it exists, and makes
    ''' sure the Spesa, Categoria and Ricorrenze columns exist either way.
    ''' </summary>
    Public Sub LoadTable()
        dtArchivio = New DataTable
        If FunzioniFiles.File.TestaEsistenza(FileArchivio) Then
            Dim dsTemp As New DataSet
            With dsTemp
                .ReadXml(FileArchivio)
                ' The first table of the file becomes dtArchivio; clearing the DataSet afterwards
                ' detaches it so that SaveTable can add it to another DataSet.
                Me.dtArchivio = .Tables(0)
            End With
            dsTemp.Tables.Clear()
            dsTemp.Dispose()

            ' The Categoria column comes first, because the rebuild below writes it.
            If dtArchivio.Columns.Contains("Categoria") = False Then
                dtArchivio.Columns.Add("Categoria", GetType(String))
            End If
            ' A file with no Ricorrenze column gets its counts rebuilt from all the monthly files;
            ' that rebuild also saves, so this only happens once.
            If dtArchivio.Columns.Contains("Ricorrenze") = False Then
                dtArchivio.Columns.Add("Ricorrenze", GetType(Integer))
                RicorrenzeRecalculateAll()
            End If
        Else
            ' With no file, an empty table with the three columns is built; it is not saved until
            ' SaveTable is called.
            If dtArchivio.Columns.Contains("Spesa") = False Then
                dtArchivio.Columns.Add("Spesa", GetType(String))
            End If
            If dtArchivio.Columns.Contains("Categoria") = False Then
                dtArchivio.Columns.Add("Categoria", GetType(String))
            End If
            If dtArchivio.Columns.Contains("Ricorrenze") = False Then
                dtArchivio.Columns.Add("Ricorrenze", GetType(Integer))
            End If
        End If
    End Sub
    ''' <summary>
    ''' Lists the known descriptions sorted by Spesa; ShowAlsoBlank adds an empty item first. A
    ''' table with no rows is reread from disk on every call.
    ''' </summary>
    Public Overloads Function Load(Optional ByVal ShowAlsoBlank As Boolean = False) As List(Of Configurazioni.SpesaUtilizzataClass)
        If dtArchivio Is Nothing OrElse dtArchivio.Rows.Count = 0 Then LoadTable()

        Dim Lista As New List(Of Configurazioni.SpesaUtilizzataClass)

        If ShowAlsoBlank = True Then
            Dim Item As New Configurazioni.SpesaUtilizzataClass
            With Item
                .Categoria = String.Empty
                .Descrizione = String.Empty
            End With
            Lista.Add(Item)
        End If

        Dim dv As New DataView(dtArchivio, String.Empty, "Spesa", DataViewRowState.CurrentRows)
        For Each r As DataRowView In dv
            Dim Dato As New Configurazioni.SpesaUtilizzataClass
            With Dato
                .Descrizione = r("Spesa").ToString
                If r("Categoria") Is DBNull.Value = False Then .Categoria = r("Categoria").ToString
                ' An empty Ricorrenze leaves the count at 0.
                If r("Ricorrenze") Is DBNull.Value = False Then .Ricorrenze = CInt(r("Ricorrenze"))
            End With
            Lista.Add(Dato)
        Next
        dv.Dispose()

        Return Lista
    End Function


    Public Overloads Sub SaveTable()
        Dim dsTemp As New DataSet
        dsTemp.Tables.Add(dtArchivio)
        dsTemp.WriteXml(FileArchivio, XmlWriteMode.WriteSchema)
        dsTemp.Tables.Clear()
        dsTemp.Dispose()

    End Sub

    ''' <summary>
    ''' Undoes one use of each spesa whose Codice is 0: the count drops by one, and the row is
    ''' removed when it was 1 or empty. Example: 3 becomes 2, and 1 removes the row. Changes stay in
    ''' memory until SaveTable.
    ''' </summary>
    Public Overloads Sub RemoveRicorrenza(ByVal ListaSpese As List(Of SpesaClass))
        For Each Spesa As SpesaClass In ListaSpese
            If Spesa.Codice = 0 Then
                ' Descriptions are matched with trailing blanks trimmed, and single quotes are
                ' doubled so that the filter expression stays valid, for example O'Neil becomes
                ' 'O''Neil'.
                Dim dv As New DataView(dtArchivio, "Spesa = '" & Spesa.Descrizione.TrimEnd.Replace("'", "''") & "'", String.Empty, DataViewRowState.CurrentRows)
                If dv.Count > 0 Then
                    Dim r As DataRow = dv(0).Row
                    If r("Ricorrenze") Is DBNull.Value = True OrElse CInt(r("Ricorrenze")) = 1 Then
                        dtArchivio.Rows.Remove(r)
                    Else
                        r("Ricorrenze") = CInt(r("Ricorrenze")) - 1
                    End If
                End If
            End If
        Next

    End Sub


    ''' <summary>
    ''' Records one use of each spesa whose Codice is 0 and that is not marked Elimina. An unknown
    ''' description gets a new row, and a known one has its count raised. Changes stay in memory
    ''' until SaveTable.
    ''' </summary>
    Public Overloads Sub AddRicorrenza(ByVal ListaSpese As List(Of SpesaClass))
        For Each Spesa As SpesaClass In ListaSpese
            If Spesa.Codice = 0 AndAlso Spesa.Elimina = False Then
                Dim dv As New DataView(dtArchivio, "Spesa = '" & Spesa.Descrizione.TrimEnd.Replace("'", "''") & "'", String.Empty, DataViewRowState.CurrentRows)
                Dim r As DataRow
                If dv.Count = 0 Then
                    r = dtArchivio.Rows.Add()
                    r("Spesa") = Spesa.Descrizione.TrimEnd
                    ' A new row starts at 0 so that the shared increment below brings it to 1.
                    r("Ricorrenze") = 0
                Else
                    r = dv(0).Row
                End If
                r("Ricorrenze") = CInt(r("Ricorrenze")) + 1
                ' A blank category never overwrites one already stored, so the last non-blank
                ' category is kept.
                If Spesa.Categoria.TrimEnd.Length > 0 Then r("Categoria") = Spesa.Categoria.TrimEnd
            End If
        Next
    End Sub

    ''' <summary>
    ''' Clears the table and rebuilds it by loading every monthly spese file under each numeric year
    ''' folder, counting each spesa whose Codice is 0 per description, then saves the result.
    ''' </summary>
    Public Overloads Sub RicorrenzeRecalculateAll()
        Dim GestioneSpese As New Configurazioni.Spese
        GestioneSpese.ConfigurazioniSoftware = ConfigurazioniSoftware

        dtArchivio.Rows.Clear()
        Dim Elenco As New Dictionary(Of String, Configurazioni.SpesaUtilizzataClass)

        For Each CartellaAnno As String In IO.Directory.GetDirectories(ConfigurazioniSoftware.PercorsoFilesDB)
            ' A folder counts as a year only if its own name is numeric (the path may end in
            ' "\2024" or "/2024").
            If IsNumeric(IO.Path.GetFileName(CartellaAnno)) = True Then
                Dim IDAnno As Integer = Int32.Parse(IO.Path.GetFileName(CartellaAnno))
                For Each FileMese As String In IO.Directory.GetFiles(CartellaAnno)
                    ' A month file is any file whose name has at least 16 characters and starts
                    ' with GESTIONESPESE in any case.
                    If IO.Path.GetFileName(FileMese).Length >= 16 AndAlso IO.Path.GetFileName(FileMese).Substring(0, 13).ToUpper = "GESTIONESPESE" Then
                        ' The month is read from the two characters after the 13-letter prefix and
                        ' its separator; for example "GestioneSpese_03.xml" gives "03", which
                        ' converts to 3.
                        Dim IDMese As Integer = IO.Path.GetFileName(FileMese).Substring(14, 2)

                        ' Start and end are the same month and year, so each call loads exactly
                        ' one file's month.
                        Dim ListaSpese As List(Of SpesaClass) = GestioneSpese.Load(IDMese, IDAnno, IDMese, IDAnno, True, False, True)
                        For Each Spesa As SpesaClass In ListaSpese
                            If Spesa.Codice = 0 Then
                                ' Descriptions are grouped trimmed and in lower case, so "Pane "
                                ' and "pane" count together; the first spelling seen is the one
                                ' stored.
                                If Elenco.ContainsKey(Spesa.Descrizione.Trim.ToLower) Then
                                    Dim Dato As Configurazioni.SpesaUtilizzataClass = Elenco(Spesa.Descrizione.Trim.ToLower)
                                    ' The category of the last spesa processed for a description
                                    ' wins.
                                    Dato.Categoria = Spesa.Categoria
                                    Dato.Ricorrenze += 1
                                Else
                                    Dim Dato As New Configurazioni.SpesaUtilizzataClass
                                    Dato.Descrizione = Spesa.Descrizione
                                    Dato.Categoria = Spesa.Categoria
                                    Dato.Ricorrenze = 1
                                    Elenco.Add(Spesa.Descrizione.Trim.ToLower, Dato)
                                End If
                            End If
                        Next
                    End If
                Next
            End If
        Next

        For Each Dato As Configurazioni.SpesaUtilizzataClass In Elenco.Values
            Dim r As DataRow = dtArchivio.Rows.Add()
            r("Spesa") = Dato.Descrizione
            r("Categoria") = Dato.Categoria
            r("Ricorrenze") = Dato.Ricorrenze
        Next

        ' Saving here means a rebuild triggered from LoadTable does not repeat on the next start.
        SaveTable()
    End Sub

    ''' <summary>
    ''' Returns the category stored for a description, or an empty string when the description is
    ''' unknown or its category is empty, since DBNull converts to an empty string.
    ''' </summary>
    Public Overloads Function GetLastCategoria(ByVal SpesaDescrizione As String) As String
        If dtArchivio Is Nothing OrElse dtArchivio.Rows.Count = 0 Then LoadTable()

        Dim dv As New DataView(dtArchivio, "Spesa = '" & SpesaDescrizione.TrimEnd.Replace("'", "''") & "'", String.Empty, DataViewRowState.CurrentRows)
        If dv.Count > 0 Then
            Return dv(0).Row("Categoria").ToString
        Else
            Return String.Empty
        End If
    End Function

    ''' <summary>
    ''' Returns the descriptions whose stored category matches, in table order and with trailing
    ''' blanks trimmed; the list is empty when none match.
    ''' </summary>
    Public Overloads Function GetDescrizioniForCategoria(ByVal Categoria As String) As List(Of String)
        If dtArchivio Is Nothing OrElse dtArchivio.Rows.Count = 0 Then LoadTable()

        Dim Lista As New List(Of String)

        Dim dv As New DataView(dtArchivio, "Categoria = '" & Categoria.TrimEnd.Replace("'", "''") & "'", String.Empty, DataViewRowState.CurrentRows)
        For Each r As DataRowView In dv
            Lista.Add(r("Spesa").ToString.TrimEnd)
        Next

        Return Lista
    End Function
End Class

''' <summary>
''' Plain data holder for one used description, its category and its use count.
''' </summary>
Public Class SpesaUtilizzataClass
#Region " Membri "
    Private _Descrizione As String = String.Empty
    Private _Categoria As String = String.Empty
    Private _Ricorrenze As Integer = 0

#End Region

    Public Overloads Property Descrizione() As String
        Get
            Return _Descrizione
        End Get
        Set(ByVal Value As String)
            If Value <> _Descrizione Then
                _Descrizione = Value
            End If
        End Set
    End Property
    Public Overloads Property Categoria() As String
        Get
            Return _Categoria
        End Get
        Set(ByVal Value As String)
            If Value <> _Categoria Then
                _Categoria = Value
            End If
        End Set
    End Property
    Public Overloads Property Ricorrenze() As Integer
        Get
            Return _Ricorrenze
        End Get
        Set(ByVal Value As Integer)
            If Value <> _Ricorrenze Then
                _Ricorrenze = Value
            End If
        End Set
    End Property
End Class

''' <summary>
''' Holds the user's details and the License and Trial objects; Read loads the details from
''' ConfigurazioniSoftware.FileUtente and Write saves them back as a one-row table.
''' </summary>
Public Class User

#Region " Membri "
    Private _ConfigurazioniSoftware As ConfigurazioniSoftware
    Private ReadOnly FunzioniFiles As New FunzioniComuni.GestioneFiles

    ''' <summary>
    ''' True once Read has found the user file or Write has saved it; false after Read finds no
    ''' file.
    ''' </summary>
    Private _HasData As Boolean = False
    Private _License As New LicenseClass
    Private _Trial As New TrialClass
    Private _Mail As String = String.Empty
    Private _Cognome As String = String.Empty
    Private _Nome As String = String.Empty
    Private _CodiceFiscale As String = String.Empty
    Private _RagioneSociale As String = String.Empty
    Private _PartitaIva As String = String.Empty
    Private _CodiceFiscaleAzienda As String = String.Empty
    Private _CodiceDestinatario As String = String.Empty
    Private _Indirizzo As String = String.Empty
    Private _CAP As String = String.Empty
    Private _Citta As String = String.Empty
    Private _Provincia As String = String.Empty
    Private _Nazione As String = String.Empty
    Private _Richieste As String = String.Empty
    Private _RegistrationKey As String = String.Empty

#End Region

#Region " Properties "
    Public Property ConfigurazioniSoftware As ConfigurazioniSoftware
        Get
            Return _ConfigurazioniSoftware
        End Get
        Set(ByVal Value As ConfigurazioniSoftware)
            _ConfigurazioniSoftware = Value
        End Set
    End Property

#End Region


    ''' <summary>
    ''' Points Trial and License at their files, then copies the first row of the user file into the
    ''' properties, turning empty columns into empty strings. The file is expected to hold at least
    ''' one row.
    ''' </summary>
    Public Sub Read()
        Trial.FileName = ConfigurazioniSoftware.FileTrial
        License.FileName = ConfigurazioniSoftware.FileLicenza

        If FunzioniFiles.File.TestaEsistenza(ConfigurazioniSoftware.FileUtente) Then
            Dim dtTemp As New DataTable
            ' These columns must match the ones Write creates, or a value saved by Write would not
            ' be read back.
            With dtTemp.Columns
                .Add("Mail", GetType(String))
                .Add("Cognome", GetType(String))
                .Add("Nome", GetType(String))
                .Add("CodiceFiscale", GetType(String))
                .Add("RagioneSociale", GetType(String))
                .Add("PartitaIva", GetType(String))
                .Add("CodiceFiscaleAzienda", GetType(String))
                .Add("CodiceDestinatario", GetType(String))
                .Add("Indirizzo", GetType(String))
                .Add("CAP", GetType(String))
                .Add("Citta", GetType(String))
                .Add("Provincia", GetType(String))
                .Add("Nazione", GetType(String))
                .Add("Richieste", GetType(String))
            End With

            ConfigurazioniSoftware.FastOpenXml({dtTemp}.ToList, ConfigurazioniSoftware.FileUtente)
            With dtTemp.Rows(0)
                If .Item("Mail") Is DBNull.Value = False Then
                    Mail = .Item("Mail").ToString
                Else
                    Mail = String.Empty
                End If

                If .Item("Cognome") Is DBNull.Value = False Then
                    Cognome = .Item("Cognome").ToString
                Else
                    Cognome = String.Empty
                End If

                If .Item("Nome") Is DBNull.Value = False Then
                    Nome = .Item("Nome").ToString
                Else
                    Nome = String.Empty
                End If

                If .Item("CodiceFiscale") Is DBNull.Value = False Then
                    CodiceFiscale = .Item("CodiceFiscale").ToString
                Else
                    CodiceFiscale = String.Empty
                End If

                If .Item("RagioneSociale") Is DBNull.Value = False Then
                    RagioneSociale = .Item("RagioneSociale").ToString
                Else
                    RagioneSociale = String.Empty
                End If

                If .Item("PartitaIva") Is DBNull.Value = False Then
                    PartitaIva = .Item("PartitaIva").ToString
                Else
                    PartitaIva = String.Empty
                End If

                If .Item("CodiceFiscaleAzienda") Is DBNull.Value = False Then
                    CodiceFiscaleAzienda = .Item("CodiceFiscaleAzienda").ToString
                Else
                    CodiceFiscaleAzienda = String.Empty
                End If

                If .Item("CodiceDestinatario") Is DBNull.Value = False Then
                    CodiceDestinatario = .Item("CodiceDestinatario").ToString
                Else
                    CodiceDestinatario = String.Empty
                End If

                If .Item("Indirizzo") Is DBNull.Value = False Then
                    Indirizzo = .Item("Indirizzo").ToString
                Else
                    Indirizzo = String.Empty
                End If

                If .Item("CAP") Is DBNull.Value = False Then
                    CAP = .Item("CAP").ToString
                Else
                    CAP = String.Empty
                End If

                If .Item("Citta") Is DBNull.Value = False Then
                    Citta = .Item("Citta").ToString
                Else
                    Citta = String.Empty
                End If

                If .Item("Provincia") Is DBNull.Value = False Then
                    Provincia = .Item("Provincia").ToString
                Else
                    Provincia = String.Empty
                End If

                If .Item("Nazione") Is DBNull.Value = False Then
                    Nazione = .Item("Nazione").ToString
                Else
                    Nazione = String.Empty
                End If

                If .Item("Richieste") Is DBNull.Value = False Then
                    Richieste = .Item("Richieste").ToString
                Else
                    Richieste = String.Empty
                End If

            End With
            dtTemp.Dispose()
            ' Set only after every field has been copied, so HasData also means the properties
            ' reflect the file.
            HasData = True
        Else
            HasData = False
        End If
    End Sub
    ''' <summary>
    ''' Writes the current properties as a single row, with schema, replacing any previous user
    ''' file, then marks HasData.
    ''' </summary>
    Public Sub Write()
        Dim dsTemp As New DataSet
        Dim dtTemp As New DataTable
        With dtTemp.Columns
            .Add("Mail", GetType(String))
            .Add("Cognome", GetType(String))
            .Add("Nome", GetType(String))
            .Add("CodiceFiscale", GetType(String))
            .Add("RagioneSociale", GetType(String))
            .Add("PartitaIva", GetType(String))
            .Add("CodiceFiscaleAzienda", GetType(String))
            .Add("CodiceDestinatario", GetType(String))
            .Add("Indirizzo", GetType(String))
            .Add("CAP", GetType(String))
            .Add("Citta", GetType(String))
            .Add("Provincia", GetType(String))
            .Add("Nazione", GetType(String))
            .Add("Richieste", GetType(String))
        End With

        ' Every column is filled, so Read finds no empty values in a file written here, only empty
        ' strings.
        With dtTemp.Rows.Add()
            .Item("Mail") = Mail
            .Item("Cognome") = Cognome
            .Item("Nome") = Nome
            .Item("CodiceFiscale") = CodiceFiscale
            .Item("RagioneSociale") = RagioneSociale
            .Item("PartitaIva") = PartitaIva
            .Item("CodiceFiscaleAzienda") = CodiceFiscaleAzienda
            .Item("CodiceDestinatario") = CodiceDestinatario
            .Item("Indirizzo") = Indirizzo
            .Item("CAP") = CAP
            .Item("Citta") = Citta
            .Item("Provincia") = Provincia
            .Item("Nazione") = Nazione
            .Item("Richieste") = Richieste
        End With

        dsTemp.Tables.Add(dtTemp)
        dsTemp.WriteXml(ConfigurazioniSoftware.FileUtente, XmlWriteMode.WriteSchema)
        dtTemp.Dispose()
        dsTemp.Dispose()

        HasData = True
    End Sub

    Public Overloads Property HasData() As Boolean
        Get
            Return _HasData
        End Get
        Set(ByVal Value As Boolean)
            If Value <> _HasData Then
                _HasData = Value
            End If
        End Set
    End Property
    ''' <summary>
    ''' Created together with the User and never replaced; Read sets only its file name.
    ''' </summary>
    Public ReadOnly Property License() As LicenseClass
        Get
            Return _License
        End Get
    End Property
    Public ReadOnly Property Trial() As TrialClass
        Get
            Return _Trial
        End Get
    End Property
    Public Overloads Property Mail() As String
        Get
            Return _Mail
        End Get
        Set(ByVal Value As String)
            If Value <> _Mail Then
                _Mail = Value
            End If
        End Set
    End Property
    Public Overloads Property Cognome() As String
        Get
            Return _Cognome
        End Get
        Set(ByVal Value As String)
            If Value <> _Cognome Then
                _Cognome = Value
            End If
        End Set
    End Property
    Public Overloads Property Nome() As String
        Get
            Return _Nome
        End Get
        Set(ByVal Value As String)
            If Value <> _Nome Then
                _Nome = Value
            End If
        End Set
    End Property
    Public Overloads Property CodiceFiscale() As String
        Get
            Return _CodiceFiscale
        End Get
        Set(ByVal Value As String)
            If Value <> _CodiceFiscale Then
                _CodiceFiscale = Value
            End If
        End Set
    End Property
    Public Overloads Property RagioneSociale() As String
        Get
            Return _RagioneSociale
        End Get
        Set(ByVal Value As String)
            If Value <> _RagioneSociale Then
                _RagioneSociale = Value
            End If
        End Set
    End Property
    Public Overloads Property PartitaIva() As String
        Get
            Return _PartitaIva
        End Get
        Set(ByVal Value As String)
            If Value <> _PartitaIva Then
                _PartitaIva = Value
            End If
        End Set
    End Property
    Public Overloads Property CodiceFiscaleAzienda() As String
        Get
            Return _CodiceFiscaleAzienda
        End Get
        Set(ByVal Value As String)
            If Value <> _CodiceFiscaleAzienda Then
                _CodiceFiscaleAzienda = Value
            End If
        End Set
    End Property
    Public Overloads Property CodiceDestinatario() As String
        Get
            Return _CodiceDestinatario
        End Get
        Set(ByVal Value As String)
            _CodiceDestinatario = Value
        End Set
    End Property
    Public Overloads Property Indirizzo() As String
        Get
            Return _Indirizzo
        End Get
        Set(ByVal Value As String)
            If Value <> _Indirizzo Then
                _Indirizzo = Value
            End If
        End Set
    End Property
    Public Overloads Property CAP() As String
        Get
            Return _CAP
        End Get
        Set(ByVal Value As String)
            If Value <> _CAP Then
                _CAP = Value
            End If
        End Set
    End Property
    Public Overloads Property Citta() As String
        Get
            Return _Citta
        End Get
        Set(ByVal Value As String)
            If Value <> _Citta Then
                _Citta = Value
            End If
        End Set
    End Property
    Public Overloads Property Provincia() As String
        Get
            Return _Provincia
        End Get
        Set(ByVal Value As String)
            If Value <> _Provincia Then
                _Provincia = Value
            End If
        End Set
    End Property
    Public Overloads Property Nazione() As String
        Get
            Return _Nazione
        End Get
        Set(ByVal Value As String)
            If Value <> _Nazione Then
                _Nazione = Value
            End If
        End Set
    End Property
    Public Overloads Property Richieste() As String
        Get
            Return _Richieste
        End Get
        Set(ByVal Value As String)
            If Value <> _Richieste Then
                _Richieste = Value
            End If
        End Set
    End Property
    Public Overloads Property RegistrationKey() As String
        Get
            Return _RegistrationKey
        End Get
        Set(ByVal Value As String)
            If Value <> _RegistrationKey Then
                _RegistrationKey = Value
            End If
        End Set
    End Property


End Class
