''' <summary>
''' Describes how one report field is shown: the data column it binds to, an integer label index,
''' its TipoCampoReport kind, and whether it is hidden when it has no value. The class only stores
''' these settings; by default the column is empty, the index is 0, the kind is Standard and nothing
''' is hidden.
''' </summary>
Public Class clsCampoReport
    Private _DataField As String = String.Empty
    Private _LabelIndex As Integer = 0
    Private _Tipo As TipoCampoReport = TipoCampoReport.Standard
    Private _SuppressIfNoValue As Boolean = False

    Public Property DataField() As String
        Get
            Return _DataField
        End Get
        Set(ByVal Value As String)
            _DataField = Value
        End Set
    End Property

    Public Property LabelIndex() As Integer
        Get
            Return _LabelIndex
        End Get
        Set(ByVal Value As Integer)
            _LabelIndex = Value
        End Set
    End Property

    Public Property Tipo() As TipoCampoReport
        Get
            Return _Tipo
        End Get
        Set(ByVal Value As TipoCampoReport)
            _Tipo = Value
        End Set
    End Property

    Public Property SuppressIfNoValue() As Boolean
        Get
            Return _SuppressIfNoValue
        End Get
        Set(ByVal Value As Boolean)
            _SuppressIfNoValue = Value
        End Set
    End Property
End Class
