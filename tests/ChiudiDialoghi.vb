Imports System.Reflection

''' <summary>
''' Test helper: while in use, a timer closes every MessageBox (and any other modal form that is not
''' excluded) that the code under test opens, answering with the next of Risposte (default OK),
''' and records the message texts in Messaggi.
''' </summary>
Public Class ChiudiDialoghi
    Implements IDisposable

    Public ReadOnly Messaggi As New List(Of String)
    Public ReadOnly Risposte As New Queue(Of DialogResult)
    Public ReadOnly Esclusi As New List(Of Form)
    ''' <summary>Called with each modal form other than a MessageBox before it is closed; it may act on it.</summary>
    Public AltroDialogo As Action(Of Form)
    Private WithEvents Orologio As New Timer With {.Interval = 150}

    Public Sub New(ParamArray RisposteInOrdine As DialogResult())
        For Each r As DialogResult In RisposteInOrdine
            Risposte.Enqueue(r)
        Next
        Orologio.Start()
    End Sub

    Private Sub Orologio_Tick(sender As Object, e As EventArgs) Handles Orologio.Tick
        For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
            If Not f.Modal OrElse Esclusi.Contains(f) Then Continue For
            If f.GetType().Name = "MessageBoxForm" Then
                Dim campo As FieldInfo = f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                Messaggi.Add(If(campo Is Nothing, f.Text, CStr(campo.GetValue(f))))
                f.DialogResult = If(Risposte.Count > 0, Risposte.Dequeue(), DialogResult.OK)
                f.Close()
            ElseIf AltroDialogo IsNot Nothing Then
                AltroDialogo(f)
            End If
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Orologio.Stop()
        Orologio.Dispose()
    End Sub

End Class
