Imports FunzioniComuni

''' <summary>
''' The one configuration object handed to every form and service. New builds the constants, loads
''' the options and the user (which sets the trial and licence file names), reads the texts and
''' creates the folders of the archive used last.
''' </summary>
Partial Public Class ConfigurazioniSoftware

    Private ReadOnly FunzioniFiles As New GestioneFiles
    Private _CurrentArchiveID As Integer = 0

    Public Sub New()
        CaricaDescrizioni()
        DescrizioniInLingua = New DescrizioniInLinguaClass(Me)
        FunzioniFiles.Directory.Create(MainDirectory)

        CurrentOptions = New Opzioni With {.ConfigurazioniSoftware = Me}
        CurrentOptions.Load()
        CurrentUser = New User With {.ConfigurazioniSoftware = Me}
        CurrentUser.Read()

        ' An archive deleted since the last run falls back to the main one.
        If New Archivi With {.ConfigurazioniSoftware = Me}.GetByID(CurrentOptions.ArchivioLast) Is Nothing Then CurrentOptions.ArchivioLast = 0
        CurrentArchiveID = CurrentOptions.ArchivioLast
        FunzioniFiles.Directory.Create(PercorsoFilesDB)
        FunzioniFiles.Directory.Create(PercorsoFilesAllegati)
    End Sub

#Region "Proprietà"
    Public ReadOnly Property Constants As New ConstantsClass
    Public Property CurrentOptions As Opzioni
    Public Property CurrentUser As User
    Public Property frmAvvio As Form

    ''' <summary>
    ''' The archive in use; it is also kept as ArchivioLast, and the options are saved when that
    ''' changes, so the next start opens it.
    ''' </summary>
    Public Property CurrentArchiveID As Integer
        Get
            Return _CurrentArchiveID
        End Get
        Set(value As Integer)
            _CurrentArchiveID = value
            If CurrentOptions.ArchivioLast = value Then Return
            CurrentOptions.ArchivioLast = value
            CurrentOptions.Save()
        End Set
    End Property

    ''' <summary>
    ''' Texts of CurrentOptions.LinguaUtente, read at each call, so a change of language applies to
    ''' the next text asked for. An unknown code gives an empty string.
    ''' </summary>
    Public ReadOnly Property DescrizioniInLingua As DescrizioniInLinguaClass

    ''' <summary>
    ''' Language (column name of Testi.xml) → code → text.
    ''' </summary>
    Friend Property Testi As Dictionary(Of String, Dictionary(Of Integer, String))

    Public ReadOnly Property MainDirectory As String
        Get
            Return Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) & "\" & Constants.Site.ArchiviPath
        End Get
    End Property
    Public ReadOnly Property PercorsoFilesXML As String
        Get
            Return MainDirectory & "\"
        End Get
    End Property
    ''' <summary>
    ''' Recomputed from CurrentArchiveID on every read.
    ''' </summary>
    Public ReadOnly Property PercorsoFilesDB As String
        Get
            Return MainDirectory & "\Dati" & CurrentArchiveID & "\"
        End Get
    End Property
    Public ReadOnly Property PercorsoFilesAllegati As String
        Get
            Return PercorsoFilesDB & "Allegati\"
        End Get
    End Property
    Public ReadOnly Property FileUtente As String
        Get
            Return PercorsoFilesXML & "Utente.xml"
        End Get
    End Property
    Public ReadOnly Property FileTrial As String
        Get
            Return PercorsoFilesXML & "Prova.xml"
        End Get
    End Property
    Public ReadOnly Property FileTrial_Old As String
        Get
            Return PercorsoFilesXML & "ProvaOld.xml"
        End Get
    End Property
    Public ReadOnly Property FileLicenza As String
        Get
            Return PercorsoFilesXML & "Licenza.xml"
        End Get
    End Property

    ''' <summary>
    ''' A new list at each read, so two combos bound to it keep their own position.
    ''' </summary>
    Public ReadOnly Property GlobalMesi As List(Of GenericListClass)
        Get
            Return New GlobalCollections With {.ConfigurazioniSoftware = Me}.LoadMesi
        End Get
    End Property
#End Region

#Region "Metodi"
    ''' <summary>
    ''' Reads Testi.xml, shipped beside this assembly: one Testo element per code, with the
    ''' Codice attribute and one attribute per language.
    ''' </summary>
    Private Sub CaricaDescrizioni()
        Testi = New Dictionary(Of String, Dictionary(Of Integer, String))
        Dim Documento As New Xml.XmlDocument
        Documento.Load(IO.Path.Combine(IO.Path.GetDirectoryName(GetType(ConfigurazioniSoftware).Assembly.Location), "Testi.xml"))
        For Each Testo As Xml.XmlElement In Documento.DocumentElement.SelectNodes("Testo")
            For Each Lingua As Xml.XmlAttribute In Testo.Attributes
                If Lingua.Name <> "Codice" Then
                    If Not Testi.ContainsKey(Lingua.Name) Then Testi.Add(Lingua.Name, New Dictionary(Of Integer, String))
                    Testi(Lingua.Name)(Integer.Parse(Testo.GetAttribute("Codice"))) = Lingua.Value
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Fills the callers' own tables, in order, from a file written by DataSet.WriteXml with its
    ''' schema. Columns are matched by name and the tables stay outside any DataSet.
    ''' </summary>
    Public Sub FastOpenXml(ByVal Tabelle As List(Of DataTable), ByVal NomeFile As String)
        Using dsFile As New DataSet
            dsFile.ReadXml(NomeFile)
            For i As Integer = 0 To Math.Min(Tabelle.Count, dsFile.Tables.Count) - 1
                For Each RigaFile As DataRow In dsFile.Tables(i).Rows
                    Dim Riga As DataRow = Tabelle(i).NewRow
                    For Each Colonna As DataColumn In dsFile.Tables(i).Columns
                        If Tabelle(i).Columns.Contains(Colonna.ColumnName) Then Riga(Colonna.ColumnName) = RigaFile(Colonna)
                    Next
                    Tabelle(i).Rows.Add(Riga)
                    Riga.AcceptChanges()
                Next
            Next
        End Using
    End Sub

    ''' <summary>Writes one table with its schema, as FastOpenXml reads it back.</summary>
    Public Sub SalvaXml(ByVal Tabella As DataTable, ByVal NomeFile As String)
        Dim dsTemp As New DataSet
        dsTemp.Tables.Add(Tabella)
        dsTemp.WriteXml(NomeFile, XmlWriteMode.WriteSchema)
        dsTemp.Tables.Clear()
        dsTemp.Dispose()
    End Sub

    ''' <summary>
    ''' Thousands separator and CurrentOptions.Decimali decimals, e.g. "#,##0.00": the text parses
    ''' back with Double.Parse in the current culture.
    ''' </summary>
    Public Function GetFormatoNumeri() As String
        If CurrentOptions.Decimali > 0 Then Return "#,##0." & New String("0"c, CurrentOptions.Decimali)
        Return "#,##0"
    End Function

    Public Function FindMonthName(ByVal Mese As Integer) As String
        Return DescrizioniInLingua(37 + Mese)
    End Function

    ''' <summary>
    ''' The years that have a folder in the current archive, ascending.
    ''' </summary>
    Public Function GetAnniDefiniti() As List(Of Integer)
        Dim Anni As New List(Of Integer)
        If IO.Directory.Exists(PercorsoFilesDB) Then
            For Each Cartella As String In IO.Directory.GetDirectories(PercorsoFilesDB)
                Dim Anno As Integer
                If Integer.TryParse(IO.Path.GetFileName(Cartella), Anno) Then Anni.Add(Anno)
            Next
        End If
        Anni.Sort()
        Return Anni
    End Function

    ''' <summary>
    ''' The vendor page for the request, carrying the user's mail.
    ''' </summary>
    Public Function GetSoftwareRequestsPage(ByVal GestioneLicenza As Licenza, ByVal Tipo As RequestTypeEnum) As String
        Return "http://" & Constants.Site.WebUrl & "/richiesta.php?software=" & Constants.Application.NomeSoftware &
            "&rel=" & Constants.Application.Release & "&tipo=" & Tipo.ToString & "&email=" & Uri.EscapeDataString(CurrentUser.Mail)
    End Function
#End Region

End Class

''' <summary>
''' DescrizioniInLingua(n) and DescrizioniInLingua.Item(n).
''' </summary>
Public Class DescrizioniInLinguaClass
    Private ReadOnly Configurazione As ConfigurazioniSoftware

    Friend Sub New(ByVal Configurazione As ConfigurazioniSoftware)
        Me.Configurazione = Configurazione
    End Sub

    Default Public ReadOnly Property Item(ByVal Codice As Integer) As String
        Get
            Dim TestiLingua As Dictionary(Of Integer, String) = Nothing
            If Configurazione.Testi.TryGetValue(Configurazione.CurrentOptions.LinguaUtente, TestiLingua) AndAlso TestiLingua.ContainsKey(Codice) Then Return TestiLingua(Codice)
            Return String.Empty
        End Get
    End Property
End Class
