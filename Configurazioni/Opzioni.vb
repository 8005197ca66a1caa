' Holds the program's user settings in memory and keeps them as code/value text pairs in
' Parametri.xml, inside the folder given by ConfigurazioniSoftware.PercorsoFilesXML. Load fills a
' two-column table through FastOpenXml and copies each recognised code onto its property; codes it
' does not know are ignored, and codes the file lacks leave the field defaults in place. Save
' rebuilds the whole table from the properties and writes it back over the same file, so a
' Load/Save pair round-trips the settings. ConfigurazioniSoftware must be assigned before either
' call, because both dereference it to build the path. HasData reports whether the settings came
' from, or have been written to, the file.
Imports FunzioniComuni
Imports System.Globalization


Public Class Opzioni
  ''' <summary>
  ''' Supplies the XML folder and the FastOpenXml reader; this class never creates it, so the caller
  ''' assigns it through the property.
  ''' </summary>
  Private _ConfigurazioniSoftware As ConfigurazioniSoftware

  Private ReadOnly FunzioniStringhe As New FormattaStringhe
  Private ReadOnly FunzioniFiles As New GestioneFiles

  Private _HasData As Boolean = False
  Private _IsLinguaModificata As Boolean = False

  ''' <summary>
  ''' Set 31 days before the object is built, so when the file has no value the stored check date is
  ''' already over a month old.
  ''' </summary>
  Private _DataTestAggiornamenti As Date = DateAdd(DateInterval.Day, -31, Now)
  Private _DataTestPromozioni As Date = DateAdd(DateInterval.Day, -31, Now)
  Private _LinguaUtente As String = String.Empty
  Private _Valuta As String = "€"
  Private _Decimali As Integer = 2
  Private _GiorniGiallo As Integer = 5
  Private _GiorniRosso As Integer = 1
  Private _GiorniControllo As Integer = 0
  ''' <summary>
  ''' Colours are kept as the decimal text of a signed ARGB integer: Color.Green is FF008000, which
  ''' gives "-16744448", and Color.White gives "-1".
  ''' </summary>
  Private _EntrateColoreTesto As String = Color.Green.ToArgb.ToString
  Private _EntrateColoreSfondo As String = Color.White.ToArgb.ToString
  Private _EntrateOrdinamento As Integer = 0
  Private _SpeseColoreTesto As String = Color.Red.ToArgb.ToString
  Private _SpeseColoreSfondo As String = Color.White.ToArgb.ToString
  Private _SpeseOrdinamento As Integer = 0
  Private _Excel_BordiColore As String = Color.Black.ToArgb.ToString
  Private _CanSendMail As Boolean = True
  Private _PercorsoBackup As String = String.Empty
  ''' <summary>
  ''' Includes the current time of day, whereas a date read back by Load carries only the day, month
  ''' and year.
  ''' </summary>
  Private _DataUltimoBackup As Date = Date.Now
  Private _HasPassword As Boolean = False
  Private _EntrateIncassateAsDefault As Boolean = True
  Private _StampaSoloEntrateIncassate As Boolean = True
  Private _SpesePagateAsDefault As Boolean = True
  Private _StampaSoloSpesePagate As Boolean = True
  Private _HasCategorieDefault As Boolean = False
  Private _HasDescrizioniForCategoria As Boolean = False
  Private _ArchivioLast As Integer = 0
  Private _ScreenSize As String = String.Empty
  Private _NumeroRigheGridEntrate As Integer = 3
  Private _NumeroRigheGridSpese As Integer = 6

  Public Property ConfigurazioniSoftware() As ConfigurazioniSoftware
    Set(ByVal value As ConfigurazioniSoftware)
      _ConfigurazioniSoftware = value
    End Set
    Get
      Return _ConfigurazioniSoftware
    End Get
  End Property

  Public Sub Load()

    ' The folder and file name are joined by plain concatenation, so PercorsoFilesXML needs its
    ' trailing separator.
    Dim PathFile As String = Me.ConfigurazioniSoftware.PercorsoFilesXML & "Parametri.xml"

    If FunzioniFiles.File.TestaEsistenza(PathFile) Then

      ' The loop reads the columns Codice and Valore from this same table, so FastOpenXml has to
      ' fill this instance with those names.
      Dim objDataTable As New DataTable
      With objDataTable.Columns
        If .Count = 0 Then
          .Add("Codice", GetType(String))
          .Add("Valore", GetType(String))
        End If
      End With

      Dim objLista As New List(Of System.Data.DataTable)
      objLista.Add(objDataTable)
      Me.ConfigurazioniSoftware.FastOpenXml(objLista, PathFile)

      For Each dataRow As DataRow In objDataTable.Rows

        ' Matching is exact and case-sensitive. If a code appears twice, the later row wins, since
        ' each match simply overwrites the property.
        Select Case dataRow("Codice").ToString

          ' Upper-casing makes a stored "italiano" match the ITALIANO and ENGLISH values the rest
          ' of this class produces.
          Case "LINGUA" : LinguaUtente = dataRow("Valore").ToString.ToUpper
          Case "VALUTA" : Valuta = dataRow("Valore").ToString
          ' A value that is not a whole number makes Integer.Parse throw, and that ends Load
          ' before HasData is set.
          Case "DECIMALI" : Decimali = Integer.Parse(dataRow("Valore"))
          Case "GIORNI GIALLO" : GiorniGiallo = Integer.Parse(dataRow("Valore"))
          Case "GIORNI ROSSO" : GiorniRosso = Integer.Parse(dataRow("Valore"))
          Case "GIORNI CONTROLLO" : GiorniControllo = Integer.Parse(dataRow("Valore"))
          Case "EXCEL BORDI COLORE" : Excel_BordiColore = dataRow("Valore").ToString
          Case "NUMERO RIGHE GRID ENTRATE" : NumeroRigheGridEntrate = Integer.Parse(dataRow("Valore"))
          Case "NUMERO RIGHE GRID SPESE" : NumeroRigheGridSpese = Integer.Parse(dataRow("Valore"))

          Case "PERCORSO BACKUP" : PercorsoBackup = dataRow("Valore").ToString

          ' The text follows the dd-MM-yyyy layout that Save writes: the day is Substring(0, 2),
          ' the month Substring(3, 2), and the year runs from index 6 to the end.
          Case "LAST BACKUP"
            Try
              Dim valText = dataRow("Valore").ToString

              Dim calen As Calendar = New GregorianCalendar()
              DataUltimoBackup = New Date(Integer.Parse(valText.Substring(6)), Integer.Parse(valText.Substring(3, 2)), Integer.Parse(valText.Substring(0, 2)), calen)
            Catch ex As Exception
              ' If the text is too short, not numeric or not a real date, the previous value is
              ' kept and the next row is processed.
              Exit Select
            End Try

          ' Save stores booleans as the text "True" or "False", and CType turns that text back
          ' into a Boolean.
          Case "HAS PASSWORD" : HasPassword = CType(dataRow("Valore"), Boolean)
          Case "ENTRATE COLORE TESTO" : EntrateColoreTesto = dataRow("Valore").ToString
          Case "ENTRATE COLORE SFONDO" : EntrateColoreSfondo = dataRow("Valore").ToString
          ' CType follows Visual Basic conversion rules here, unlike the Integer.Parse used for
          ' SPESE ORDINAMENTO.
          Case "ENTRATE ORDINAMENTO" : EntrateOrdinamento = CType(dataRow("Valore"), Integer)
          Case "SPESE COLORE TESTO" : SpeseColoreTesto = dataRow("Valore").ToString
          Case "SPESE COLORE SFONDO" : SpeseColoreSfondo = dataRow("Valore").ToString
          Case "SPESE ORDINAMENTO" : SpeseOrdinamento = Integer.Parse(dataRow("Valore"))

          Case "ENTRATE INCASSATE DEFAULT" : EntrateIncassateAsDefault = CType(dataRow("Valore"), Boolean)
          Case "STAMPA SOLO ENTRATE INCASSATE" : StampaSoloEntrateIncassate = CType(dataRow("Valore"), Boolean)
          Case "SPESE PAGATE DEFAULT" : SpesePagateAsDefault = CType(dataRow("Valore"), Boolean)
          Case "STAMPA SOLO SPESE PAGATE" : StampaSoloSpesePagate = CType(dataRow("Valore"), Boolean)
          Case "CATEGORIA DEFAULT" : HasCategorieDefault = CType(dataRow("Valore"), Boolean)
          Case "DESCRIZIONI PER CATEGORIA" : HasDescrizioniForCategoria = CType(dataRow("Valore"), Boolean)
          Case "ARCHIVIO LAST" : ArchivioLast = Integer.Parse(dataRow("Valore"))
          Case "SCREEN SIZE" : ScreenSize = dataRow("Valore").ToString

          Case "DATA TEST AGGIORNAMENTI"
            Try
              Dim valText = dataRow("Valore").ToString

              Dim calen As Calendar = New GregorianCalendar()
              DataTestAggiornamenti = New Date(Integer.Parse(valText.Substring(6)), Integer.Parse(valText.Substring(3, 2)), Integer.Parse(valText.Substring(0, 2)), calen)
            Catch ex As Exception
              Exit Select
            End Try

          Case "DATA TEST PROMOZIONI"
            Try
              Dim valText = dataRow("Valore").ToString

              Dim calen As Calendar = New GregorianCalendar()
              DataTestPromozioni = New Date(Integer.Parse(valText.Substring(6)), Integer.Parse(valText.Substring(3, 2)), Integer.Parse(valText.Substring(0, 2)), calen)
            Catch ex As Exception
              Exit Select
            End Try

          Case "PUO INVIARE MAIL VIA SOFTWARE" : CanSendMail = CType(dataRow("Valore"), Boolean)

        End Select

      Next dataRow

      objDataTable.Dispose()

      ' Reached only when the file existed and every row was processed without an uncaught
      ' exception.
      HasData = True

    Else

      ' With no settings file, the language comes from the current culture. A native name that
      ' starts with "Italiano", such as "Italiano (Italia)", gives ITALIANO and every other
      ' culture, however short its name, gives ENGLISH.
      LinguaUtente = CultureInfo.CurrentCulture.NativeName

      If LinguaUtente.ToUpper.StartsWith("ITALIANO") Then LinguaUtente = "ITALIANO" Else LinguaUtente = "ENGLISH"

      HasData = False

    End If
  End Sub

  ''' <summary>
  ''' Writes one row for each of the 29 codes Load recognises, so each property Load can restore is
  ''' persisted; IsLinguaModificata is not among them.
  ''' </summary>
  Public Sub Save()

    Dim objDs As New DataSet
    Dim objDataTable As New DataTable
    With objDataTable
      .Columns.Add("Codice", GetType(String))
      .Columns.Add("Valore", GetType(String))

      ' The LinguaUtente getter falls back to ITALIANO or ENGLISH when the field is empty, so the
      ' saved language is never blank.
      .Rows.Add(New Object() {"LINGUA", LinguaUtente})
      .Rows.Add(New Object() {"VALUTA", Valuta})
      .Rows.Add(New Object() {"DECIMALI", Decimali})
      .Rows.Add(New Object() {"GIORNI GIALLO", GiorniGiallo})
      .Rows.Add(New Object() {"GIORNI ROSSO", GiorniRosso})
      .Rows.Add(New Object() {"GIORNI CONTROLLO", GiorniControllo})

      ' Load parses this text by fixed positions (day at 0–1, month at 3–4, year from 6), so day
      ' and month must each take exactly two characters, separated by single dashes.
      .Rows.Add(New Object() {"DATA TEST AGGIORNAMENTI",
                              FunzioniStringhe.Stringa_Destra("0" & DataTestAggiornamenti.Day, 2) & "-" & FunzioniStringhe.Stringa_Destra("0" & DataTestAggiornamenti.Month, 2) & "-" & DataTestAggiornamenti.Year})

      .Rows.Add(New Object() {"DATA TEST PROMOZIONI",
                              FunzioniStringhe.Stringa_Destra("0" & DataTestPromozioni.Day, 2) & "-" & FunzioniStringhe.Stringa_Destra("0" & DataTestPromozioni.Month, 2) & "-" & DataTestPromozioni.Year})

      ' Numbers and booleans placed in the String column are stored as their text, which Load
      ' converts back.
      .Rows.Add(New Object() {"PUO INVIARE MAIL VIA SOFTWARE", CanSendMail})

      .Rows.Add(New Object() {"PERCORSO BACKUP", PercorsoBackup})

      .Rows.Add(New Object() {"ENTRATE COLORE TESTO", EntrateColoreTesto})
      .Rows.Add(New Object() {"ENTRATE COLORE SFONDO", EntrateColoreSfondo})
      .Rows.Add(New Object() {"ENTRATE ORDINAMENTO", EntrateOrdinamento})
      .Rows.Add(New Object() {"SPESE COLORE TESTO", SpeseColoreTesto})
      .Rows.Add(New Object() {"SPESE COLORE SFONDO", SpeseColoreSfondo})
      .Rows.Add(New Object() {"SPESE ORDINAMENTO", SpeseOrdinamento})
      .Rows.Add(New Object() {"EXCEL BORDI COLORE", Excel_BordiColore})

      .Rows.Add(New Object() {"ENTRATE INCASSATE DEFAULT", EntrateIncassateAsDefault})
      .Rows.Add(New Object() {"STAMPA SOLO ENTRATE INCASSATE", StampaSoloEntrateIncassate})
      .Rows.Add(New Object() {"SPESE PAGATE DEFAULT", SpesePagateAsDefault})
      .Rows.Add(New Object() {"STAMPA SOLO SPESE PAGATE", StampaSoloSpesePagate})
      .Rows.Add(New Object() {"CATEGORIA DEFAULT", HasCategorieDefault})
      .Rows.Add(New Object() {"DESCRIZIONI PER CATEGORIA", HasDescrizioniForCategoria})
      .Rows.Add(New Object() {"NUMERO RIGHE GRID ENTRATE", NumeroRigheGridEntrate})
      .Rows.Add(New Object() {"NUMERO RIGHE GRID SPESE", NumeroRigheGridSpese})
      .Rows.Add(New Object() {"ARCHIVIO LAST", ArchivioLast})

      .Rows.Add(New Object() {"LAST BACKUP",
                              FunzioniStringhe.Stringa_Destra("0" & DataUltimoBackup.Day, 2) & "-" & FunzioniStringhe.Stringa_Destra("0" & DataUltimoBackup.Month, 2) & "-" & DataUltimoBackup.Year})

      .Rows.Add(New Object() {"HAS PASSWORD", HasPassword})
      .Rows.Add(New Object() {"SCREEN SIZE", ScreenSize})
    End With


    ' WriteXml belongs to the DataSet, so the table is added to one before writing.
    objDs.Tables.Add(objDataTable)

    ' The schema is written too, so the column definitions travel with the data. Any existing
    ' Parametri.xml at this path is replaced.
    objDs.WriteXml(Me.ConfigurazioniSoftware.PercorsoFilesXML & "Parametri.xml", XmlWriteMode.WriteSchema)
    objDataTable.Dispose()
    objDs.Dispose()
    ' After a successful write, the file and the in-memory values agree.
    HasData = True

  End Sub

  ''' <summary>
  ''' Set true by Load when the file exists and by Save after writing, and false by Load when the
  ''' file is missing.
  ''' </summary>
  Public Property HasData() As Boolean
    Get
      Return _HasData
    End Get
    Set(ByVal value As Boolean)
      If (value <> _HasData) Then
        _HasData = value
      End If
    End Set
  End Property

  ''' <summary>
  ''' Neither Load nor Save touches this flag, so it lasts only as long as this instance.
  ''' </summary>
  Public Property IsLinguaModificata() As Boolean
    Get
      Return _IsLinguaModificata
    End Get
    Set(ByVal value As Boolean)
      If (value <> _IsLinguaModificata) Then
        _IsLinguaModificata = value
      End If
    End Set
  End Property

  Public Property DataTestAggiornamenti() As Date
    Get
      Return _DataTestAggiornamenti
    End Get
    Set(ByVal value As Date)
      If (Date.Compare(value, _DataTestAggiornamenti) <> 0) Then
        _DataTestAggiornamenti = value
      End If
    End Set
  End Property

  Public Property DataTestPromozioni() As Date
    Get
      Return _DataTestPromozioni
    End Get
    Set(ByVal value As Date)
      _DataTestPromozioni = value
    End Set
  End Property

  ''' <summary>
  ''' When the field is empty, the answer depends on the culture name rather than the native name
  ''' Load uses. "it-IT" gives ITALIANO, while the neutral name "it" has no dash and gives ENGLISH.
  ''' </summary>
  Public Property LinguaUtente() As String
    Get
      If _LinguaUtente.Length = 0 Then
        If CultureInfo.CurrentCulture.Name.ToLower.StartsWith("it-") = True Then
          Return "ITALIANO"
        Else
          Return "ENGLISH"
        End If
      Else
        Return _LinguaUtente
      End If
    End Get
    Set(ByVal Value As String)
      _LinguaUtente = Value
    End Set
  End Property

  Public Property Valuta() As String
    Get
      Return _Valuta
    End Get
    Set(ByVal Value As String)
      ' Visual Basic string comparison treats Nothing as equal to an empty string, so assigning
      ' Nothing while the field is empty leaves the empty string in place.
      If (Value <> _Valuta) Then
        _Valuta = Value
      End If
    End Set
  End Property

  Public Property Decimali() As Integer
    Get
      Return _Decimali
    End Get
    Set(ByVal value As Integer)
      If (value <> _Decimali) Then
        _Decimali = value
      End If
    End Set
  End Property

  ''' <summary>
  ''' Load and Save only move these day counts between the file and memory. Neither method checks
  ''' the range or that GiorniRosso is below GiorniGiallo.
  ''' </summary>
  Public Property GiorniGiallo() As Integer
    Get
      Return _GiorniGiallo
    End Get
    Set(ByVal value As Integer)
      If (value <> _GiorniGiallo) Then
        _GiorniGiallo = value
      End If
    End Set
  End Property

  Public Property GiorniRosso() As Integer
    Get
      Return _GiorniRosso
    End Get
    Set(ByVal value As Integer)
      If (value <> _GiorniRosso) Then
        _GiorniRosso = value
      End If
    End Set
  End Property

  Public Property GiorniControllo() As Integer
    Get
      Return _GiorniControllo
    End Get
    Set(ByVal value As Integer)
      If (value <> _GiorniControllo) Then
        _GiorniControllo = value
      End If
    End Set
  End Property

  Public Property EntrateColoreTesto() As String
    Get
      Return _EntrateColoreTesto
    End Get
    Set(ByVal value As String)
      If (value <> _EntrateColoreTesto) Then
        _EntrateColoreTesto = value
      End If
    End Set
  End Property

  Public Property EntrateColoreSfondo() As String
    Get
      Return _EntrateColoreSfondo
    End Get
    Set(ByVal value As String)
      If (value <> _EntrateColoreSfondo) Then
        _EntrateColoreSfondo = value
      End If
    End Set
  End Property

  Public Property EntrateOrdinamento() As Integer
    Get
      Return _EntrateOrdinamento
    End Get
    Set(ByVal Value As Integer)
      If (Value <> _EntrateOrdinamento) Then
        _EntrateOrdinamento = Value
      End If
    End Set
  End Property

  Public Property SpeseColoreTesto() As String
    Get
      Return _SpeseColoreTesto
    End Get
    Set(ByVal value As String)
      If (value <> _SpeseColoreTesto) Then
        _SpeseColoreTesto = value
      End If
    End Set
  End Property

  Public Property SpeseColoreSfondo() As String
    Get
      Return _SpeseColoreSfondo
    End Get
    Set(ByVal value As String)
      If (value <> _SpeseColoreSfondo) Then
        _SpeseColoreSfondo = value
      End If
    End Set
  End Property

  Public Property SpeseOrdinamento() As Integer
    Get
      Return _SpeseOrdinamento
    End Get
    Set(ByVal Value As Integer)
      _SpeseOrdinamento = Value
    End Set
  End Property

  Public Property Excel_BordiColore() As String
    Get
      Return _Excel_BordiColore
    End Get
    Set(ByVal value As String)
      If (value <> _Excel_BordiColore) Then
        _Excel_BordiColore = value
      End If
    End Set
  End Property

  Public Property CanSendMail() As Boolean
    Get
      Return _CanSendMail
    End Get
    Set(ByVal value As Boolean)
      If (value <> _CanSendMail) Then
        _CanSendMail = value
      End If
    End Set
  End Property

  Public Property PercorsoBackup() As String
    Get
      Return _PercorsoBackup
    End Get
    Set(ByVal value As String)
      ' Because Nothing compares equal to an empty string, assigning Nothing to the default empty
      ' path keeps it empty, and Save then writes an empty value.
      If (value <> _PercorsoBackup) Then
        _PercorsoBackup = value
      End If
    End Set
  End Property

  ''' <summary>
  ''' No comparison in the setter: every assignment, including the one made by Load, replaces the
  ''' value.
  ''' </summary>
  Public Property DataUltimoBackup() As Date
    Get
      Return _DataUltimoBackup
    End Get
    Set(ByVal value As Date)
      _DataUltimoBackup = value
    End Set
  End Property

  Public Property HasPassword() As Boolean
    Get
      Return _HasPassword
    End Get
    Set(ByVal value As Boolean)
      If (value <> _HasPassword) Then
        _HasPassword = value
      End If
    End Set
  End Property

  Public Property EntrateIncassateAsDefault() As Boolean
    Get
      Return _EntrateIncassateAsDefault
    End Get
    Set(ByVal value As Boolean)
      _EntrateIncassateAsDefault = value
    End Set
  End Property

  Public Property StampaSoloEntrateIncassate() As Boolean
    Get
      Return _StampaSoloEntrateIncassate
    End Get
    Set(ByVal value As Boolean)
      _StampaSoloEntrateIncassate = value
    End Set
  End Property

  Public Property SpesePagateAsDefault() As Boolean
    Get
      Return _SpesePagateAsDefault
    End Get
    Set(ByVal value As Boolean)
      _SpesePagateAsDefault = value
    End Set
  End Property

  Public Property StampaSoloSpesePagate() As Boolean
    Get
      Return _StampaSoloSpesePagate
    End Get
    Set(ByVal value As Boolean)
      _StampaSoloSpesePagate = value
    End Set
  End Property

  Public Property HasCategorieDefault() As Boolean
    Get
      Return _HasCategorieDefault
    End Get
    Set(ByVal value As Boolean)
      _HasCategorieDefault = value
    End Set
  End Property

  Public Property HasDescrizioniForCategoria() As Boolean
    Get
      Return _HasDescrizioniForCategoria
    End Get
    Set(ByVal value As Boolean)
      _HasDescrizioniForCategoria = value
    End Set
  End Property

  ''' <summary>
  ''' Stored and reloaded with Integer.Parse, so only whole-number text survives a round trip
  ''' through the file.
  ''' </summary>
  Public Property ArchivioLast() As Integer
    Get
      Return _ArchivioLast
    End Get
    Set(ByVal value As Integer)
      _ArchivioLast = value
    End Set
  End Property

  Public Property ScreenSize() As String
    Get
      Return _ScreenSize
    End Get
    Set(ByVal value As String)
      If (value <> _ScreenSize) Then
        _ScreenSize = value
      End If
    End Set
  End Property

  ''' <summary>
  ''' No bounds are enforced. Zero or a negative count is saved and reloaded unchanged, so any
  ''' checking is left to the code that uses the value.
  ''' </summary>
  Public Property NumeroRigheGridEntrate() As Integer
    Get
      Return _NumeroRigheGridEntrate
    End Get
    Set(ByVal Value As Integer)
      _NumeroRigheGridEntrate = Value
    End Set
  End Property

  Public Property NumeroRigheGridSpese() As Integer
    Get
      Return _NumeroRigheGridSpese
    End Get
    Set(ByVal Value As Integer)
      _NumeroRigheGridSpese = Value
    End Set
  End Property

End Class
