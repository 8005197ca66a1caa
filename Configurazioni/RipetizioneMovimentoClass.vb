''' <summary>
''' MovimentoConfiguratoClass.RipetiOgniTipo: the step of a recurring movement.
''' </summary>
Public Enum RipetizioneMovimentoClass
    Giorni = 0
    Mesi = 1
    Anni = 2
End Enum

''' <summary>
''' MovimentoConfiguratoClass.DataFineSeleziona: whether DataFine ends the repetition.
''' </summary>
Public Enum DataFineOpzioneClass
    Nessuna = 0
    Data = 1
End Enum
