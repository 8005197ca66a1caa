Imports C1.Win.C1TrueDBGrid

''' <summary>
''' Grid placed by the layout like the other controls; MaxRow is the number of rows it shows.
''' Numeric columns keep their values within the limits of Definisci_Limiti.
''' </summary>
Public Class MyDataGrid
    Inherits C1TrueDBGrid

    Public Property PosizioneRiga As Integer
    Public Property PosizioneColonna As Integer
    Public Property MaxRow As Integer = 10

    Private Sub MyDataGrid_BeforeColUpdate(sender As Object, e As BeforeColUpdateEventArgs) Handles Me.BeforeColUpdate
        Dim Colonna As MyDataGridNumericColumn = TryCast(e.Column.DataColumn, MyDataGridNumericColumn)
        If Colonna Is Nothing OrElse Not Colonna.HasLimiti OrElse Colonna.Value Is DBNull.Value OrElse Not IsNumeric(Colonna.Value) Then Exit Sub
        Dim Valore As Double = Math.Round(Math.Min(Colonna.Massimo, Math.Max(Colonna.Minimo, CDbl(Colonna.Value))), Colonna.Decimali)
        If Valore <> CDbl(Colonna.Value) Then Colonna.Value = Valore
    End Sub
End Class

''' <summary>
''' What the columns share: the caption from IndiceDescrizione and how the layout shows them
''' (Visibile, Width in pixels, Locked, ButtonStyle, Allineamento, Split), applied to the grid's
''' display columns by ConfigurazioneStandardOggetti.
''' </summary>
Public MustInherit Class MyDataGridColumn
    Inherits C1DataColumn

    Public Property IndiceDescrizione As Integer
    Public Property Visibile As Boolean = True
    Public Property Width As Integer
    Public Property Locked As Boolean
    Public Property ButtonStyle As Boolean
    Public Property Allineamento As MyDataGridTextColumn.valAllineamento
    Public Property Split As Integer

    ''' <summary>
    ''' Most characters typed in a cell (0: no limit).
    ''' </summary>
    Public Property MaxLength As Integer
        Get
            Return DataWidth
        End Get
        Set(value As Integer)
            DataWidth = value
        End Set
    End Property

    ''' <summary>
    ''' Characters the values need, for the width the layout gives a column with no Width.
    ''' </summary>
    Friend Overridable ReadOnly Property CaratteriDati As Integer
        Get
            Return Math.Min(MaxLength, 25)
        End Get
    End Property
End Class

Public Class MyDataGridTextColumn
    Inherits MyDataGridColumn

    Public Enum valAllineamento
        Centro = 1
        Centrato = Centro
        Destra = 2
    End Enum
End Class

Public Class MyDataGridNumericColumn
    Inherits MyDataGridColumn

    Friend HasLimiti As Boolean
    Friend Massimo, Minimo As Double
    Friend Decimali As Integer

    Public Sub Definisci_Limiti(ByVal Max As Integer, ByVal Min As Integer, ByVal Decimali As Integer)
        Massimo = Max
        Minimo = Min
        Me.Decimali = Decimali
        HasLimiti = True
    End Sub

    Friend Overrides ReadOnly Property CaratteriDati As Integer
        Get
            If Not HasLimiti Then Return 8
            ' Digits, thousands separators and decimals of the largest value.
            Dim Cifre As Integer = CLng(Math.Max(Math.Abs(Massimo), Math.Abs(Minimo))).ToString.Length
            Return Math.Min(Cifre + Cifre \ 3 + If(Decimali > 0, Decimali + 1, 0), 14)
        End Get
    End Property
End Class

''' <summary>
''' Boolean column showing the images of its ValueItems (imlCheck ON/OFF); the grid flips the value
''' on a click and raises ButtonClick.
''' </summary>
Public Class MyDataGridCheckBoxColumn
    Inherits MyDataGridColumn

    Public Sub New()
        ValueItems.Translate = True
    End Sub

    Friend Overrides ReadOnly Property CaratteriDati As Integer
        Get
            Return 3
        End Get
    End Property
End Class

''' <summary>
''' A button in every row raising the grid's ButtonClick; the caller gives it its image.
''' </summary>
Public Class MyDataGridDeleteRowColumn
    Inherits MyDataGridColumn

    Public Sub New()
        ButtonStyle = True
        Locked = True
    End Sub

    Friend Overrides ReadOnly Property CaratteriDati As Integer
        Get
            Return 3
        End Get
    End Property
End Class
