Imports Configurazioni

''' <summary>
''' Helpers shared by the report classes.
''' </summary>
Friend Module FunzioniReport
    ''' <summary>
    ''' Text whose last 3 characters are a currency placeholder such as "(€)", with the currency of
    ''' the options in their place.
    ''' </summary>
    Friend Function ConValuta(ByVal ConfigurazioniSoftware As ConfigurazioniSoftware, ByVal Codice As Integer) As String
        Dim Testo As String = ConfigurazioniSoftware.DescrizioniInLingua(Codice)
        Return Testo.Substring(0, Testo.Length - 3) & "(" & ConfigurazioniSoftware.CurrentOptions.Valuta & ")"
    End Function
End Module
