' Stand-in for the DataDynamics ActiveReports library (viewer and its toolbar): shows the pages of
' a document with print, page and zoom tools, followed by the tools the caller adds.
Imports DataDynamics.ActiveReports.Toolbar

Namespace DataDynamics.ActiveReports.Toolbar

    Public Enum ButtonStyle
        PushButton
    End Enum

    Public Class Tool
        Public Property Id As Integer
        Public Property Caption As String = String.Empty
    End Class

    Public Class Button
        Inherits Tool
        Public Property ButtonStyle As ButtonStyle
        Public Property ImageIndex As Integer = -1
    End Class

    Public Class Separator
        Inherits Tool
    End Class

    Public Class ToolClickEventArgs
        Inherits EventArgs
        Public ReadOnly Property Tool As Tool
        Public Sub New(ByVal tool As Tool)
            Me.Tool = tool
        End Sub
    End Class

    Public Class ToolsCollection
        Inherits ObjectModel.Collection(Of Tool)
        Friend Aggiunto As Action(Of Tool)
        Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As Tool)
            MyBase.InsertItem(index, item)
            Aggiunto?.Invoke(item)
        End Sub
    End Class

    Public Class ViewerToolbar
        Public ReadOnly Property Images As New ImageList
        Public ReadOnly Property Tools As New ToolsCollection
    End Class

End Namespace

Namespace DataDynamics.ActiveReports.Viewer

    Public Class Viewer
        Inherits UserControl
        Public Event ToolClick(ByVal sender As Object, ByVal e As ToolClickEventArgs)
        Public ReadOnly Property Toolbar As New ViewerToolbar
        Private ReadOnly Barra As New ToolStrip
        Private ReadOnly Pannello As New Panel With {.Dock = DockStyle.Fill, .AutoScroll = True, .BackColor = Color.DarkGray}
        Private ReadOnly Immagine As New PictureBox With {.SizeMode = PictureBoxSizeMode.AutoSize, .Location = New Point(8, 8)}
        Private ReadOnly lblPagina As New ToolStripLabel, lblZoom As New ToolStripLabel
        Private _Document As Document
        Private Indice As Integer
        Private Zoom As Single = 1

        Public Sub New()
            Pannello.Controls.Add(Immagine)
            Controls.Add(Pannello)
            Controls.Add(Barra)
            Barra.Items.Add("Print", Nothing, Sub() _Document?.Print(True, False))
            Barra.Items.Add(New ToolStripSeparator)
            Barra.Items.Add("<", Nothing, Sub() Mostra(Indice - 1, Zoom))
            Barra.Items.Add(lblPagina)
            Barra.Items.Add(">", Nothing, Sub() Mostra(Indice + 1, Zoom))
            Barra.Items.Add(New ToolStripSeparator)
            Barra.Items.Add("-", Nothing, Sub() Mostra(Indice, Zoom / 1.25F))
            Barra.Items.Add(lblZoom)
            Barra.Items.Add("+", Nothing, Sub() Mostra(Indice, Zoom * 1.25F))
            ' Only tools added to Toolbar.Tools become buttons here, and removing a tool leaves
            ' its button in place. The built-in print, page and zoom buttons are not items of
            ' Tools, unlike ActiveReports, whose Tools collection holds the default tools so
            ' callers can remove or reorder them.
            Toolbar.Tools.Aggiunto = AddressOf AggiungiTool
        End Sub

        Public Property Document As Document
            Get
                Return _Document
            End Get
            Set(ByVal value As Document)
                _Document = value
                Mostra(0, Zoom)
            End Set
        End Property

        Private Sub AggiungiTool(ByVal tool As Tool)
            If TypeOf tool Is Separator Then
                Barra.Items.Add(New ToolStripSeparator)
                Return
            End If
            Dim Pulsante As New ToolStripButton(tool.Caption) With {.DisplayStyle = ToolStripItemDisplayStyle.ImageAndText}
            Dim Indice As Integer = CType(tool, Button).ImageIndex
            If Indice >= 0 AndAlso Indice < Toolbar.Images.Images.Count Then Pulsante.Image = Toolbar.Images.Images(Indice)
            AddHandler Pulsante.Click, Sub() RaiseEvent ToolClick(Me, New ToolClickEventArgs(tool))
            Barra.Items.Add(Pulsante)
        End Sub

        ''' <summary>Shows page n (clamped) at the given zoom.</summary>
        Private Sub Mostra(ByVal n As Integer, ByVal z As Single)
            Dim Totale As Integer = If(_Document Is Nothing, 0, _Document.Pages.Count)
            Indice = Math.Max(0, Math.Min(n, Totale - 1))
            Zoom = Math.Max(0.25F, Math.Min(z, 4))
            lblPagina.Text = Math.Min(Indice + 1, Totale) & " / " & Totale
            lblZoom.Text = CInt(Zoom * 100) & "%"
            Dim Vecchia As Image = Immagine.Image
            Immagine.Image = If(Totale = 0, Nothing, _Document.Pages(Indice).Render(96 * Zoom))
            Vecchia?.Dispose()
        End Sub
    End Class

End Namespace
