Imports System.Xml
Imports FunzioniComuni
''' <summary>
''' Permette la modifica dei files di configurazione del Trial xml
''' I files di configurazione non possono essere modificati tramite il metodo standard:
''' VB.NET: Cliente.X3A = "Esempio"
''' poichè agendo in tale modo verrebbe generata la data di ultima modifica del file
''' Mentre utilizzando la Class: TrialClass la Sintassi è la seguente potendo così modificare i files e mantenendo la stressa data di inizio validità del test
''' Trial.By1b = "Esempio"
''' </summary>
''' <remarks></remarks>
Public Class TrialClass

    Private FunzioniFiles As New FunzioniComuni.GestioneFiles

    'Output della Classe
    Private _HasData As Boolean = False
    Private _DataInstallazione As String = String.Empty
    Private _DataUltimoAccesso As String = String.Empty
    Private _DataInvioRichiestaAttivazione As String = String.Empty
    Private _ControlloTrial As Int32 = 0
    Private _GiorniUtilizzoResiduo As Int32
    Private _FileName As String = String.Empty
    Private _Validita As ControlloTrialResult


    ''' <summary>
    ''' Reads the first row of the first table. A missing column or a null cell gives an empty
    ''' string, or 0 for ControlloTrial. Unlike LicenseClass.Read, a missing column is not added to
    ''' the file.
    ''' </summary>
    Public Sub [Read]()

        If Me.FunzioniFiles.File.TestaEsistenza(Me.FileName) Then

            Dim DsTemp As New DataSet
            Dim TlTemp As New DataTable

            DsTemp.ReadXml(Me.FileName)
            TlTemp = DsTemp.Tables(0)

            With TlTemp.Rows(0)
                'Aggiorno l'Output della Classe
                If TlTemp.Columns.Contains("By1d") AndAlso .Item("By1d") IsNot DBNull.Value Then
                    Me.DataInstallazione = .Item("By1d").ToString
                Else
                    Me.DataInstallazione = String.Empty
                End If

                If TlTemp.Columns.Contains("By2d") AndAlso .Item("By2d") IsNot DBNull.Value Then
                    Me.DataUltimoAccesso = .Item("By2d").ToString
                Else
                    Me.DataUltimoAccesso = String.Empty
                End If

                If TlTemp.Columns.Contains("By1f") AndAlso .Item("By1f") IsNot DBNull.Value Then
                    ' Write saves By1f as Int32 with its schema. A non-numeric text here would
                    ' make CInt raise an exception.
                    Me.ControlloTrial = CInt(.Item("By1f"))
                Else
                    Me.ControlloTrial = 0
                End If


                If TlTemp.Columns.Contains("By2f") AndAlso .Item("By2f") IsNot DBNull.Value Then
                    Me.DataInvioRichiestaAttivazione = .Item("By2f").ToString
                Else
                    Me.DataInvioRichiestaAttivazione = String.Empty
                End If

            End With

            TlTemp.Dispose()
            DsTemp.Dispose()

            Me.HasData = True
        Else
            Me.HasData = False
        End If


    End Sub


    ''' <summary>
    ''' Writes four columns as one row and replaces the file. GiorniUtilizzoResiduo and Validita are
    ''' not saved and live only in memory.
    ''' </summary>
    Public Sub [Write]()


        Dim DsTemp As New DataSet
        Dim TlTemp As New DataTable

        With TlTemp.Columns
            .Add("By1d", GetType(String))
            .Add("By2d", GetType(String))
            ' By1f is the only non-string column, matching the CInt in Read.
            .Add("By1f", GetType(Int32))
            .Add("By2f", GetType(String))

        End With

        With TlTemp.Rows.Add
            .Item("By1d") = Me.DataInstallazione
            .Item("By2d") = Me.DataUltimoAccesso
            .Item("By1f") = Me.ControlloTrial
            .Item("By2f") = Me.DataInvioRichiestaAttivazione
        End With


        'Additional Step for Database SIO: for allowing Conversion to Remoting MSSQL trough Class DataSet (Remoting doesn't allow DataTable passing)
        DsTemp.Tables.Add(TlTemp)

        ' WriteSchema keeps By1f typed as Int32 on reload. ChangeFileDates must follow this write,
        ' because the write changes the file dates.
        DsTemp.WriteXml(Me.FileName, XmlWriteMode.WriteSchema)
        TlTemp.Dispose()
        DsTemp.Dispose()

        'Per mantenere inalterata la Data di Creazione agisco in tale modo: (in pratica assegno la Data di Creazione precedente alla Nuova Che è così modificata)
        Me.FunzioniFiles.File.ChangeFileDates(Me.FileName)
        Me.HasData = True

    End Sub

    Public Property HasData() As Boolean
        Get
            Return _HasData
        End Get
        Set(ByVal Value As Boolean)
            If Value <> _HasData Then
                _HasData = Value
            End If
        End Set
    End Property

    Public Property DataInstallazione() As String
        Get
            Return _DataInstallazione
        End Get
        Set(ByVal Value As String)
            If Value <> _DataInstallazione Then
                _DataInstallazione = Value
            End If
        End Set
    End Property

    Public Property DataUltimoAccesso() As String
        Get
            Return _DataUltimoAccesso
        End Get
        Set(ByVal Value As String)
            If Value <> _DataUltimoAccesso Then
                _DataUltimoAccesso = Value
            End If
        End Set
    End Property

    Public Property DataInvioRichiestaAttivazione() As String
        Get
            Return _DataInvioRichiestaAttivazione
        End Get
        Set(ByVal Value As String)
            If Value <> _DataInvioRichiestaAttivazione Then
                _DataInvioRichiestaAttivazione = Value
            End If
        End Set
    End Property

    Public Property ControlloTrial() As Int32
        Get
            Return _ControlloTrial
        End Get
        Set(ByVal Value As Int32)
            If Value <> _ControlloTrial Then
                _ControlloTrial = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Not read from or written to the file. It keeps whatever a caller set, 0 by default.
    ''' </summary>
    Public Property GiorniUtilizzoResiduo() As Int32
        Get
            Return _GiorniUtilizzoResiduo
        End Get
        Set(ByVal Value As Int32)
            If Value <> _GiorniUtilizzoResiduo Then
                _GiorniUtilizzoResiduo = Value
            End If
        End Set
    End Property

    Public Property FileName() As String
        Get
            Return _FileName
        End Get
        Set(ByVal Value As String)
            If Value <> _FileName Then
                _FileName = Value
            End If
        End Set
    End Property
    ''' <summary>
    ''' Validità del Trial: Può variare in base alla durata prevista da Costante Solrilio)
    ''' </summary>
    Public Property Validita() As ControlloTrialResult
        Get
            Return _Validita

        End Get
        Set(ByVal Value As ControlloTrialResult)
            _Validita = Value
        End Set
    End Property

End Class

''' <summary>
''' Members are 0, 1 and 2 in declaration order, so Validita starts as Disabled until a caller sets
''' it.
''' </summary>
Public Enum ControlloTrialResult
    ''' <summary>
    ''' ControlloTrialResult = Disabled: periodo di prova scaduto o bloccato, applicazione in sola lettura
    ''' </summary>        
    Disabled
    ''' <summary>
    ''' ControlloTrialResult = TrialMode: Applicazione in versione di prova a tempo limitato
    ''' </summary>        
    TrialMode
    ''' <summary>
    ''' ControlloTrialResult = Licensed (alias OK): licenza valida, applicazione attiva
    ''' </summary>        
    Licensed
    OK = Licensed

End Enum
