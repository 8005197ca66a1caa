''' <summary>
''' Labels a movement as Spesa, value 0, or Entrata, value 1.
''' </summary>
Public Enum TipoMovimentoClass

    Spesa
    Entrata

End Enum
