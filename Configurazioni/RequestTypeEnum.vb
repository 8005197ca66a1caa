''' <summary>
''' Members are numbered 0 to 3 in order; inserting one shifts later values.
''' </summary>
Public Enum RequestTypeEnum
    VerificaAssistenza
    AcquistoLicenza
    RinnovoAssistenza
    Software
End Enum
