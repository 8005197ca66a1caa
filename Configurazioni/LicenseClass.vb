Imports System.Data.SqlClient
Imports System.Xml
Imports FunzioniComuni

''' <summary>
''' Permette la modifica dei files di licenza che vengono scritti in xml
''' I files di configurazione non possono essere modificati tramite il metodo standard:
''' VB.NET: CLIENTE.Xxa = "CODICE CLIENTE"
''' poichè agendo in tale modo verrebbe generata la data di ultima modifica del file
''' Mentre utilizzando la Class: LicenseClass la Sintassi è la seguente potendo così modificare i files e mantenendo la stressa data di inizio validità del test
''' LICENZA.Cxa = "CODICE CLIENTE"
''' </summary>
''' <remarks></remarks>
Public Class LicenseClass

    Private FunzioniFiles As New FunzioniComuni.GestioneFiles

    'Output della Classe
    Private _RegistrationKey As String = String.Empty
    Private _HasData As Boolean = False
    Private _DataUltimoTest As String = String.Empty
    Private _DataUltimoTestAssistenza As String = String.Empty
    Private _FileName As String = String.Empty

    ''' <summary>
    ''' Loads the first row of the first table in FileName, so the file must hold at least one table
    ''' with one row. A missing column or a null cell leaves the property empty. HasData tells
    ''' whether the file existed.
    ''' </summary>
    Public Sub [Read]()
        If Me.FunzioniFiles.File.TestaEsistenza(Me.FileName) Then


            Dim DsTemp As New DataSet
            Dim TlTemp As New DataTable


            DsTemp.ReadXml(Me.FileName)
            TlTemp = DsTemp.Tables(0)

            With TlTemp
                ' Files written before D4A existed get the column added and are saved back, so
                ' later reads find the same three-column layout.
                If .Columns.Contains("D4A") = False Then
                    'Necessaria aggiunta campo: D4A = Data Ultimo Test Assistenza
                    .Columns.Add("D4A", GetType(String))
                    DsTemp.WriteXml(Me.FileName, XmlWriteMode.WriteSchema)
                End If
            End With


            With TlTemp.Rows(0)
                'Aggiorno l'Output della Classe
                If TlTemp.Columns.Contains("Cxa") AndAlso .Item("Cxa") IsNot DBNull.Value Then
                    Me.RegistrationKey = .Item("Cxa").ToString
                Else
                    Me.RegistrationKey = String.Empty
                End If

                If TlTemp.Columns.Contains("Dxa") AndAlso .Item("Dxa") IsNot DBNull.Value Then
                    Me.DataUltimoTest = .Item("Dxa").ToString
                Else
                    Me.DataUltimoTest = String.Empty
                End If

                If TlTemp.Columns.Contains("D4A") AndAlso .Item("D4A") IsNot DBNull.Value Then
                    Me.DataUltimoTestAssistenza = .Item("D4A").ToString
                Else
                    Me.DataUltimoTestAssistenza = String.Empty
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
    ''' Rebuilds the whole file from the three properties as a single row, so any other column in
    ''' the file is dropped.
    ''' </summary>
    Public Sub [Write]()

        Dim DsTemp As New DataSet
        Dim TlTemp As New DataTable

        With TlTemp.Columns
            .Add("Cxa", GetType(String))
            .Add("Dxa", GetType(String))
            .Add("D4A", GetType(String))

        End With

        With TlTemp.Rows.Add
            .Item("Cxa") = Me.RegistrationKey
            .Item("Dxa") = Me.DataUltimoTest
            .Item("D4A") = Me.DataUltimoTestAssistenza
        End With


        'Additional Step for Database SIO: for allowing Conversion to Remoting MSSQL trough Class DataSet (Remoting doesn't allow DataTable passing)
        DsTemp.Tables.Add(TlTemp)

        ' WriteSchema stores the column types with the data for the next ReadXml. ChangeFileDates
        ' must follow this write, because the write itself changes the file dates.
        DsTemp.WriteXml(Me.FileName, XmlWriteMode.WriteSchema)
        TlTemp.Dispose()
        DsTemp.Dispose()

        'Per mantenere inalterata la Data di Creazione agisco in tale modo: (in pratica assegno la Data di Creazione precedente alla Nuova Che è così modificata)
        Me.FunzioniFiles.File.ChangeFileDates(Me.FileName)
        Me.HasData = True


    End Sub

    Public Property RegistrationKey() As String
        Get
            Return _RegistrationKey
        End Get
        Set(ByVal Value As String)

            If Value <> _RegistrationKey Then
                _RegistrationKey = Value
            End If

        End Set
    End Property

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

    Public Property DataUltimoTest() As String
        Get
            Return _DataUltimoTest
        End Get
        Set(ByVal Value As String)
            If Value <> _DataUltimoTest Then
                _DataUltimoTest = Value
            End If
        End Set
    End Property

    Public Property DataUltimoTestAssistenza() As String
        Get
            Return _DataUltimoTestAssistenza
        End Get
        Set(ByVal Value As String)
            _DataUltimoTestAssistenza = Value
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

End Class
