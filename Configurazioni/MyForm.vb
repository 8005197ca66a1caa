Imports System.Windows.Forms

''' <summary>
''' Base of every form. KeyPreview is on because each form handles its function keys and Enter in
''' its own KeyDown and KeyPress while a field has the focus.
''' </summary>
Public Class MyForm
    Inherits Form

    ''' <summary>True from the start of a close that is not cancelled.</summary>
    Private Chiusura As Boolean

    Public Sub New()
        KeyPreview = True
    End Sub

    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        Chiusura = True
        MyBase.OnFormClosing(e)
        Chiusura = Not e.Cancel
    End Sub

    ''' <summary>
    ''' Mono enables the forms behind a modal form again only when it is closed, so a modal form
    ''' disposed without a close is closed first; its FormClosing handlers that dispose it do not
    ''' close it again.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing AndAlso Modal AndAlso Not Chiusura Then Close()
        MyBase.Dispose(disposing)
    End Sub

    ''' <summary>
    ''' After Load the form is widened where its toolbar buttons would not fit beside the clock and
    ''' the navigation buttons.
    ''' </summary>
    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        For Each Barra As MyBubbleBar In Controls.OfType(Of MyBubbleBar)()
            Dim Larghezza As Integer = Barra.Controls.Cast(Of Control)().Sum(Function(c) c.Width) + Barra.MenuBarTab.Buttons.Count * (Barra.ImageSizeLarge.Width + 4)
            If ClientSize.Width < Larghezza Then
                ' What stands in the right half (the clock) keeps its place at the right edge.
                Dim Aggiunta As Integer = Larghezza - ClientSize.Width
                For Each c As Control In Barra.Controls
                    If c.Left + c.Width \ 2 >= Barra.Width \ 2 Then c.Left += Aggiunta
                Next
                ClientSize = New Drawing.Size(Larghezza, ClientSize.Height)
                CenterToScreen()
            End If
        Next
    End Sub
End Class
