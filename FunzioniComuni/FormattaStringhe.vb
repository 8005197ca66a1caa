''' <summary>
''' String helpers that take the rightmost Lunghezza characters or repeat a string, where a negative
''' count gives an empty result.
''' </summary>
Public Class FormattaStringhe

    Public Function Stringa_Destra(Stringa As String, Lunghezza As Integer) As String
        Return Strings.Right(Stringa, Lunghezza)
    End Function

    Public Function String_Repeat(Stringa As String, Volte As Integer) As String
        Return String.Concat(Enumerable.Repeat(Stringa, Math.Max(Volte, 0)))
    End Function

End Class
