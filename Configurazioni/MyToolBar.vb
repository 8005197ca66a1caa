' A WinForms ToolBar with a light background that carries a live clock label. The constructor
' sizes the label by measuring sample text in a temporary form, then clears it. A timer then
' rebuilds the date and time about every 100 ms, keeping any prefix before the separator. The
' timer is disposed together with the toolbar.
Imports System.Drawing
Imports System.Windows.Forms

Public Class MyToolBar
    Inherits ToolBar

    Public ReadOnly lblOrologio As New MyLabel(1)
    Private ReadOnly tmrOrologio As New System.Windows.Forms.Timer


    Public Sub New()

        Font = MyObjDefinition.FontStd.Menu
        Cursor = Cursors.Hand
        BackColor = Color.GhostWhite
        AddHandler tmrOrologio.Tick, AddressOf tmrOrologio_Tick
        ' The Tick handler finds the label through the timer's Tag.
        tmrOrologio.Tag = lblOrologio
        tmrOrologio.Start()

        With lblOrologio
            .Font = New Font("Trebuchet MS", 12, FontStyle.Bold, GraphicsUnit.Point)
            .Text = String.Format("1234567890{0}-{1}{2}{3}{4:HH:mm:ss}", Space(3), Space(3), DateTime.Now.ToShortDateString(), Space(3), DateTime.Now)
            .BackgroundStyle.TextAlignment = DevComponents.DotNetBar.eStyleTextAlignment.Center
        End With
        ' Measures the sample text with an AutoSize Label and fixes the clock width at that
        ' measure plus 20 scaled units; the temporary form is then disposed.
        With New MyForm
            Dim Label As New Label
            .Controls.Add(Label)
            Label.AutoSize = True
            Label.Font = lblOrologio.Font
            Label.Text = lblOrologio.Text
            lblOrologio.AutoSize = False
            lblOrologio.Width = Label.Width + (20 * MyObjDefinition.Constants.Screen.Width_FattoreMoltiplicativo)
            .Controls.Remove(Label)
            .Dispose()
        End With
        ' Cleared, so the clock shows only the date and time until a caller adds a prefix ending
        ' in "   -".
        lblOrologio.Text = String.Empty
        Controls.Add(lblOrologio)
    End Sub

    ''' <summary>The clock's timer ends with the toolbar.</summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then tmrOrologio.Dispose()
        MyBase.Dispose(disposing)
    End Sub


    ''' <summary>
    ''' Keeps the text before the three-spaces-plus-dash separator, if that prefix is at least one
    ''' character long, and appends the current date and time while the label has a parent. Any
    ''' failure stops and disposes the timer, which freezes the clock.
    ''' </summary>
    Private Sub tmrOrologio_Tick(sender As Object, e As EventArgs)
        Try
            With CType(CType(sender, Timer).Tag, MyLabel)
                Dim Idx As Integer = .Text.IndexOf(String.Format("{0}-", Space(3)))
                If Idx > 0 Then
                    .Text = String.Format("{0}{1}-{2}", .Text.Substring(0, Idx), Space(3), Space(3))
                Else
                    .Text = String.Empty
                End If
                If Not .Parent Is Nothing Then
                    .Text &= String.Format("{0}{1}{2:HH:mm:ss}", DateTime.Now.ToShortDateString(), Space(3), DateTime.Now)
                End If
            End With
        Catch ex As Exception
            tmrOrologio.Stop()
            tmrOrologio.Dispose()
        End Try
    End Sub
End Class
