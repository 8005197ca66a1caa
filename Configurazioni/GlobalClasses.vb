' Defines small data holders for the program. ImageClass loads or wraps an image and works out a
' scaled size whose longer side equals a target length. EntrataUtilizzataClass and
' GenericListClass are plain records. GlobalCollections builds a list of twelve month items from
' text entries in its ConfigurazioniSoftware, so that property must be set before LoadMesi is
' called or it throws.
Imports System.Drawing.Image
Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices.Marshal

Public Class ImageClass
    Private dimWidth As Integer
    Private dimHeight As Integer
    Private _Image As Image


    ''' <summary>
    ''' Width and Height report the scaled size computed in New, not the size of the unresized image
    ''' that the Image property returns.
    ''' </summary>
    Public ReadOnly Property Width As Integer
        Get
            Width = dimWidth
        End Get
    End Property

    Public ReadOnly Property Height As Integer
        Get
            Height = dimHeight
        End Get
    End Property

    Public ReadOnly Property Image As Image
        Get
            Image = _Image
        End Get
    End Property

    Sub New(Optional FileName As String = "",
            Optional ImageToResize As Image = Nothing,
            Optional DimensioneImmagine As Integer = 0)

        ' Passing Nothing as FileName throws here. With no file name and no image, reading
        ' Width throws.
        If FileName.Length > 0 Then
            _Image = Image.FromFile(FileName)
        Else
            _Image = ImageToResize
        End If

        ' The image stays open: it is the caller's, or the one that Image exposes.
        dimWidth = _Image.Width
        dimHeight = _Image.Height

        ' The longer side becomes DimensioneImmagine and the other side keeps the aspect ratio; a
        ' square image takes the Else branch and both sides become the target. Example: 800x600
        ' with target 200 gives a ratio of 0.25 and a size of 200x150. The default target of 0
        ' gives 0x0.
        If dimWidth > dimHeight Then
            ' In VB, "/" on two Integers returns a Double, so the ratio keeps its fraction, and
            ' CInt then rounds the scaled side to the nearest whole number.
            Dim ratio As Double = DimensioneImmagine / dimWidth
            dimWidth = DimensioneImmagine
            dimHeight = CInt(dimHeight * ratio)
        Else
            Dim ratio As Double = DimensioneImmagine / dimHeight
            dimWidth = CInt(dimWidth * ratio)
            dimHeight = DimensioneImmagine
        End If
    End Sub

End Class

Public Class EntrataUtilizzataClass

    Private _Descrizione As String
    Private _Categoria As String
    Private _Ricorrenze As Integer

    Sub New()
        _Descrizione = String.Empty
        _Categoria = String.Empty
        _Ricorrenze = 0
    End Sub

    Public Property Descrizione As String
        Get
            Return _Descrizione
        End Get
        Set(ByVal value As String)
            ' VB string "<>" treats Nothing and "" as equal, so assigning Nothing while the value
            ' is "" leaves "" stored.
            If value <> _Descrizione Then
                _Descrizione = value
            End If
        End Set
    End Property
    Public Property Categoria As String
        Get
            Return _Categoria
        End Get
        Set(ByVal value As String)
            If value <> _Categoria Then
                _Categoria = value
            End If
        End Set
    End Property
    Public Property Ricorrenze As Integer
        Get
            Return _Ricorrenze
        End Get
        Set(ByVal value As Integer)
            If value <> _Ricorrenze Then
                _Ricorrenze = value
            End If
        End Set
    End Property
End Class


Public Class GlobalCollections

    Private _ConfigurazioniSoftware As ConfigurazioniSoftware
    ''' <summary>
    ''' The setter accepts any value, including Nothing, with no check; the check only comes when
    ''' LoadMesi uses the property.
    ''' </summary>
    Property ConfigurazioniSoftware As ConfigurazioniSoftware
        Get
            Return _ConfigurazioniSoftware
        End Get
        Set(ByVal value As ConfigurazioniSoftware)
            _ConfigurazioniSoftware = value
        End Set
    End Property

    ''' <summary>
    ''' Returns a new list on each call. Item ID n takes its text from DescrizioniInLingua(n + 37),
    ''' so ID 1 reads entry 38 and ID 12 reads entry 49. The items appear in ID order and Key is
    ''' left unset.
    ''' </summary>
    Function LoadMesi() As List(Of GenericListClass)

        LoadMesi = New List(Of GenericListClass)

        Dim mese As New GenericListClass With {.ID = 1, .Descrizione = ConfigurazioniSoftware.DescrizioniInLingua(38)} : LoadMesi.Add(mese)
        mese = New GenericListClass With {.ID = 2, .Descrizione = ConfigurazioniSoftware.DescrizioniInLingua(39)} : LoadMesi.Add(mese)
        mese = New GenericListClass With {.ID = 3, .Descrizione = ConfigurazioniSoftware.DescrizioniInLingua(40)} : LoadMesi.Add(mese)
        mese = New GenericListClass With {.ID = 4, .Descrizione = ConfigurazioniSoftware.DescrizioniInLingua(41)} : LoadMesi.Add(mese)
        mese = New GenericListClass With {.ID = 5, .Descrizione = ConfigurazioniSoftware.DescrizioniInLingua(42)} : LoadMesi.Add(mese)
        mese = New GenericListClass With {.ID = 6, .Descrizione = ConfigurazioniSoftware.DescrizioniInLingua(43)} : LoadMesi.Add(mese)
        mese = New GenericListClass With {.ID = 7, .Descrizione = ConfigurazioniSoftware.DescrizioniInLingua(44)} : LoadMesi.Add(mese)
        mese = New GenericListClass With {.ID = 8, .Descrizione = ConfigurazioniSoftware.DescrizioniInLingua(45)} : LoadMesi.Add(mese)
        mese = New GenericListClass With {.ID = 9, .Descrizione = ConfigurazioniSoftware.DescrizioniInLingua(46)} : LoadMesi.Add(mese)
        mese = New GenericListClass With {.ID = 10, .Descrizione = ConfigurazioniSoftware.DescrizioniInLingua(47)} : LoadMesi.Add(mese)
        mese = New GenericListClass With {.ID = 11, .Descrizione = ConfigurazioniSoftware.DescrizioniInLingua(48)} : LoadMesi.Add(mese)
        mese = New GenericListClass With {.ID = 12, .Descrizione = ConfigurazioniSoftware.DescrizioniInLingua(49)} : LoadMesi.Add(mese)
    End Function

End Class

Public Class GenericListClass
    Private _ID As Integer
    Private _Key As String
    Private _Descrizione As String

    ''' <summary>
    ''' Setters assign only when the value differs from the current one.
    ''' </summary>
    Property ID As Integer
        Get
            Return _ID
        End Get
        Set(ByVal value As Integer)
            If value <> _ID Then
                _ID = value
            End If
        End Set
    End Property
    ''' <summary>
    ''' _Key starts as Nothing; because Nothing equals "" in this comparison, setting Key to ""
    ''' keeps Nothing.
    ''' </summary>
    Property Key As String
        Get
            Return _Key
        End Get
        Set(ByVal value As String)
            If value <> _Key Then
                _Key = value
            End If
        End Set
    End Property
    Property Descrizione As String
        Get
            Return _Descrizione
        End Get
        Set(ByVal value As String)
            If value <> _Descrizione Then
                _Descrizione = value
            End If
        End Set
    End Property
End Class
