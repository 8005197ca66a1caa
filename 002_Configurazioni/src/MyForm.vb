Imports System.Windows.Forms

''' <summary>
''' Base of every form. KeyPreview is on because each form handles its function keys and Enter in
''' its own KeyDown and KeyPress while a field has the focus.
''' </summary>
Public Class MyForm
    Inherits Form

    Public Sub New()
        KeyPreview = True
    End Sub
End Class
