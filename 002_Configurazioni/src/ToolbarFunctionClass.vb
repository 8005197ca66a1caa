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
End Enum
