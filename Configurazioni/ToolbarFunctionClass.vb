''' <summary>
''' Brackets let the Visual Basic keywords New and Next serve as member names.
''' </summary>
Public Enum ToolbarFunctionClass
    Help
    [New]
    Copy
    [Save]
    Cancel
    Delete
    First
    Previous
    [Next]
    Last
    Find
    Print
    Preview
    Pdf
    [Excel]
    ' Italian and older names used by the forms, as aliases so that no value shifts.
    Nuovo = [New]
    ItemNew = [New]
    Salva = Save
    ItemSave = Save
    Abbandona = Cancel
    ItemAbort = Cancel
    Elimina = Delete
    ItemDelete = Delete
    Primo = First
    Move_First = First
    Precedente = Previous
    Move_Previous = Previous
    Successivo = [Next]
    Move_Next = [Next]
    Ultimo = Last
    Move_Last = Last
    Trova = Find
    Search = Find
    Stampa = Print
    Video = Preview
    PrintPreview = Preview
End Enum
