''' <summary>
''' Explicit values fix the integer behind each kind, independent of member order.
''' </summary>
Public Enum TipoCampoReport As Integer
    Standard = 0
    RptTitle = 1
    Image = 2
End Enum
''' <summary>
''' Classe che definisce la struttura con 
''' nome campo, valori e suo tipo in report
'''</summary>
Public Class CampoReport
    Public Nome As String
    Public Valore As String
    Public Tipo As TipoCampoReport
    ''' <summary>
    ''' Stores the arguments unchanged; null or empty values are accepted.
    ''' </summary>
    Public Sub New(ByVal nome As String, ByVal valore As String, ByVal tipo As TipoCampoReport)
        Me.Nome = nome
        Me.Valore = valore
        Me.Tipo = tipo
    End Sub

End Class
