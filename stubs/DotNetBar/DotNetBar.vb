' Stand-in for the DevComponents DotNetBar library: the bubble bar, its tabs and buttons, the styled
' label, text box and combo box, with only the members this program calls.
Imports System.Collections.ObjectModel
Imports System.Drawing.Drawing2D

Namespace DevComponents.DotNetBar

    Public Enum eStyleTextAlignment
        Near
        Center
        Far
    End Enum

    Public Enum eCornerType
        [Default]
        Square
        Rounded
    End Enum

    Public Enum eStyleBorderType
        None
        Solid
    End Enum

    Public Enum eDotNetBarStyle
        StyleManagerControlled
    End Enum

    ''' <summary>A list that calls Changed after each addition, removal or replacement.</summary>
    Public Class NotifyingCollection(Of T)
        Inherits Collection(Of T)
        Friend Changed As Action(Of T)
        Protected Overrides Sub InsertItem(index As Integer, item As T)
            MyBase.InsertItem(index, item) : Changed?.Invoke(item)
        End Sub
        Protected Overrides Sub SetItem(index As Integer, item As T)
            MyBase.SetItem(index, item) : Changed?.Invoke(item)
        End Sub
        Protected Overrides Sub RemoveItem(index As Integer)
            MyBase.RemoveItem(index) : Changed?.Invoke(Nothing)
        End Sub
        Protected Overrides Sub ClearItems()
            MyBase.ClearItems() : Changed?.Invoke(Nothing)
        End Sub
    End Class

    ''' <summary>The look of a ReflectionLabel; every change repaints the label.</summary>
    Public Class ElementStyle
        Friend Owner As Control
        Private _TextAlignment As eStyleTextAlignment, _TextColor, _BackColor As Color, _Border As eStyleBorderType
        Private _CornerType As eCornerType, _Angle, _PaddingTop, _PaddingLeft As Integer

        Private Sub Imposta(Of T)(ByRef campo As T, valore As T)
            campo = valore : Owner?.Invalidate()
        End Sub
        Public Property TextAlignment As eStyleTextAlignment
            Get
                Return _TextAlignment
            End Get
            Set(v As eStyleTextAlignment)
                Imposta(_TextAlignment, v)
            End Set
        End Property
        Public Property TextColor As Color
            Get
                Return _TextColor
            End Get
            Set(v As Color)
                Imposta(_TextColor, v)
            End Set
        End Property
        Public Property BackColor As Color
            Get
                Return _BackColor
            End Get
            Set(v As Color)
                Imposta(_BackColor, v)
            End Set
        End Property
        Public Property Border As eStyleBorderType
            Get
                Return _Border
            End Get
            Set(v As eStyleBorderType)
                Imposta(_Border, v)
            End Set
        End Property
        Public Property CornerType As eCornerType
            Get
                Return _CornerType
            End Get
            Set(v As eCornerType)
                Imposta(_CornerType, v)
            End Set
        End Property
        ''' <summary>Stored only: the background is painted plain.</summary>
        Public Property BackColorGradientAngle As Integer
            Get
                Return _Angle
            End Get
            Set(v As Integer)
                Imposta(_Angle, v)
            End Set
        End Property
        Public Property PaddingTop As Integer
            Get
                Return _PaddingTop
            End Get
            Set(v As Integer)
                Imposta(_PaddingTop, v)
            End Set
        End Property
        Public Property PaddingLeft As Integer
            Get
                Return _PaddingLeft
            End Get
            Set(v As Integer)
                Imposta(_PaddingLeft, v)
            End Set
        End Property
    End Class

    Public Class BubbleButton
        Inherits System.ComponentModel.Component
        Friend Tab As BubbleBarTab
        Private _Image As Image, _Enabled As Boolean = True
        Public Property TooltipText As String
        Public Event Click(sender As Object, e As EventArgs)

        Public Property Image As Image
            Get
                Return _Image
            End Get
            Set(v As Image)
                _Image = v
                Tab?.Bar?.Invalidate()
            End Set
        End Property
        Public Property Enabled As Boolean
            Get
                Return _Enabled
            End Get
            Set(v As Boolean)
                _Enabled = v
                Tab?.Bar?.Invalidate()
            End Set
        End Property
        ''' <summary>Raises Click, as a mouse click on the button in the bar does.</summary>
        Public Sub PerformClick()
            If _Enabled Then RaiseEvent Click(Me, EventArgs.Empty)
        End Sub
    End Class

    Public Class BubbleBarTab
        Friend Bar As BubbleBar
        Public ReadOnly Property Buttons As New NotifyingCollection(Of BubbleButton)
        Public Sub New()
            Buttons.Changed = Sub(b)
                                  If b IsNot Nothing Then b.Tab = Me
                                  Bar?.Invalidate()
                              End Sub
        End Sub
    End Class

    ''' <summary>
    ''' A bar docked at the top that draws the buttons of its tabs centred in the room its child
    ''' controls leave free; the button under the mouse is drawn large and shows its tooltip.
    ''' </summary>
    Public Class BubbleBar
        Inherits Control
        Private ReadOnly tip As New ToolTip
        Private sopra As BubbleButton
        Public Property LicenseKey As String
        Public Property TooltipFont As Font
        Public Property ImageSizeNormal As New Size(24, 24)
        Public Property ImageSizeLarge As New Size(48, 48)
        Public ReadOnly Property Tabs As New NotifyingCollection(Of BubbleBarTab)

        Public Property TooltipOutlineColor As Color
            Get
                Return tip.BackColor
            End Get
            Set(v As Color)
                tip.BackColor = v
            End Set
        End Property
        Public Property TooltipTextColor As Color
            Get
                Return tip.ForeColor
            End Get
            Set(v As Color)
                tip.ForeColor = v
            End Set
        End Property

        Public Sub New()
            SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw Or ControlStyles.AllPaintingInWmPaint, True)
            Dock = DockStyle.Top
            Tabs.Changed = Sub(t)
                               If t IsNot Nothing Then t.Bar = Me
                               Invalidate()
                           End Sub
            tip.OwnerDraw = True
            AddHandler tip.Popup, Sub(s, e) e.ToolTipSize = TextRenderer.MeasureText(If(sopra?.TooltipText, " "), If(TooltipFont, Font)) + New Size(10, 6)
            AddHandler tip.Draw, Sub(s, e)
                                     e.DrawBackground()
                                     e.DrawBorder()
                                     TextRenderer.DrawText(e.Graphics, e.ToolTipText, If(TooltipFont, Font), e.Bounds, tip.ForeColor, TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter)
                                 End Sub
        End Sub

        ''' <summary>Each visible button with the rectangle it takes in the bar.</summary>
        Private Function Posizioni() As List(Of KeyValuePair(Of BubbleButton, Rectangle))
            Dim Elenco As New List(Of KeyValuePair(Of BubbleButton, Rectangle))
            ' The buttons of every tab are laid out in one row and no tab strip is drawn, so
            ' switching tabs changes nothing on screen. The library's BubbleBar shows only the
            ' buttons of the selected tab.
            Dim Pulsanti = Tabs.SelectMany(Function(t) t.Buttons).ToList
            Dim Sinistra As Integer = 0, Destra As Integer = Width
            For Each c As Control In Controls
                If Not c.Visible Then Continue For
                If c.Left + c.Width \ 2 < Width \ 2 Then Sinistra = Math.Max(Sinistra, c.Right) Else Destra = Math.Min(Destra, c.Left)
            Next
            Dim Passo As Integer = Math.Min(ImageSizeLarge.Width + 4, (Destra - Sinistra) \ Math.Max(1, Pulsanti.Count))
            Dim x As Integer = Sinistra + Math.Max(0, (Destra - Sinistra - Passo * Pulsanti.Count) \ 2)
            For Each b In Pulsanti
                Elenco.Add(New KeyValuePair(Of BubbleButton, Rectangle)(b, New Rectangle(x, 0, Passo, Height)))
                x += Passo
            Next
            Return Elenco
        End Function

        Private Function PulsanteIn(p As Point) As BubbleButton
            Return Posizioni().FirstOrDefault(Function(kv) kv.Value.Contains(p)).Key
        End Function

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            e.Graphics.InterpolationMode = InterpolationMode.HighQualityBicubic
            For Each kv In Posizioni()
                Dim s As Size = If(kv.Key Is sopra AndAlso kv.Key.Enabled, ImageSizeLarge, ImageSizeNormal)
                s = New Size(Math.Min(s.Width, kv.Value.Width), Math.Min(s.Height, Height))
                Dim r As New Rectangle(kv.Value.X + (kv.Value.Width - s.Width) \ 2, (Height - s.Height) \ 2, s.Width, s.Height)
                If kv.Key.Image Is Nothing Then
                    e.Graphics.DrawRectangle(Pens.Gray, r)
                ElseIf kv.Key.Enabled Then
                    e.Graphics.DrawImage(kv.Key.Image, r)
                Else
                    ControlPaint.DrawImageDisabled(e.Graphics, New Bitmap(kv.Key.Image, r.Size), r.X, r.Y, BackColor)
                End If
            Next
        End Sub

        Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
            MyBase.OnMouseMove(e)
            Dim b As BubbleButton = PulsanteIn(e.Location)
            If b Is sopra Then Return
            sopra = b
            Invalidate()
            If b Is Nothing OrElse String.IsNullOrEmpty(b.TooltipText) Then
                tip.Hide(Me)
            Else
                tip.Show(b.TooltipText, Me, e.X, Height)
            End If
        End Sub

        ''' <summary>Child controls moved or resized change the room left for the buttons.</summary>
        Protected Overrides Sub OnLayout(e As LayoutEventArgs)
            MyBase.OnLayout(e)
            Invalidate()
        End Sub

        Protected Overrides Sub OnMouseLeave(e As EventArgs)
            MyBase.OnMouseLeave(e)
            sopra = Nothing
            tip.Hide(Me)
            Invalidate()
        End Sub

        Protected Overrides Sub OnMouseClick(e As MouseEventArgs)
            MyBase.OnMouseClick(e)
            If e.Button = MouseButtons.Left Then PulsanteIn(e.Location)?.PerformClick()
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then tip.Dispose()
            MyBase.Dispose(disposing)
        End Sub
    End Class

End Namespace

Namespace DevComponents.DotNetBar.Controls

    ''' <summary>A label painted with its BackgroundStyle: rounded background, border, coloured aligned text.</summary>
    Public Class ReflectionLabel
        Inherits Label
        Public ReadOnly Property BackgroundStyle As New ElementStyle
        ''' <summary>
        ''' ReflectionEnabled is only stored, and OnPaint never draws a reflection. The library's
        ''' ReflectionLabel draws a mirrored reflection under its text when this is on.
        ''' </summary>
        Public Property ReflectionEnabled As Boolean

        Public Sub New()
            BackgroundStyle.Owner = Me
            SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw, True)
        End Sub

        ''' <summary>Width last set on its own: an auto-sized label keeps it as its least width.</summary>
        Private LarghezzaMinima As Integer
        ''' <summary>Room left and right of the text.</summary>
        Private Const Margine As Integer = 2

        Protected Overrides Sub SetBoundsCore(x As Integer, y As Integer, width As Integer, height As Integer, specified As BoundsSpecified)
            If AutoSize AndAlso specified = BoundsSpecified.Width Then LarghezzaMinima = width
            MyBase.SetBoundsCore(x, y, width, height, specified)
        End Sub

        ''' <summary>An auto-sized label is as wide as its text is drawn, with the padding and margins.</summary>
        Public Overrides Function GetPreferredSize(proposedSize As Size) As Size
            Dim Misura As Size = MyBase.GetPreferredSize(proposedSize)
            If AutoSize Then
                Using Immagine As New Bitmap(1, 1), g As Graphics = Graphics.FromImage(Immagine), f As StringFormat = Formato()
                    Misura.Width = Math.Max(LarghezzaMinima, CInt(Math.Ceiling(g.MeasureString(Text, Font, PointF.Empty, f).Width)) + BackgroundStyle.PaddingLeft + 2 * Margine)
                End Using
            End If
            Return Misura
        End Function

        Private Function Formato() As StringFormat
            Dim f As New StringFormat With {.LineAlignment = StringAlignment.Center, .HotkeyPrefix = Drawing.Text.HotkeyPrefix.None}
            f.Alignment = If(BackgroundStyle.TextAlignment = eStyleTextAlignment.Center, StringAlignment.Center, If(BackgroundStyle.TextAlignment = eStyleTextAlignment.Far, StringAlignment.Far, StringAlignment.Near))
            If AutoSize Then f.FormatFlags = StringFormatFlags.NoWrap
            Return f
        End Function

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            Dim s As ElementStyle = BackgroundStyle
            Dim r As New Rectangle(0, 0, Width - 1, Height - 1)
            e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
            Using Percorso As New GraphicsPath
                Dim d As Integer = If(s.CornerType = eCornerType.Rounded, Math.Min(8, Math.Min(r.Width, r.Height)), 0)
                If d > 1 Then
                    Percorso.AddArc(r.X, r.Y, d, d, 180, 90) : Percorso.AddArc(r.Right - d, r.Y, d, d, 270, 90)
                    Percorso.AddArc(r.Right - d, r.Bottom - d, d, d, 0, 90) : Percorso.AddArc(r.X, r.Bottom - d, d, d, 90, 90)
                    Percorso.CloseFigure()
                Else
                    Percorso.AddRectangle(r)
                End If
                If Not s.BackColor.IsEmpty Then
                    Using b As New SolidBrush(s.BackColor) : e.Graphics.FillPath(b, Percorso) : End Using
                End If
                If s.Border = eStyleBorderType.Solid Then e.Graphics.DrawPath(Pens.DimGray, Percorso)
            End Using
            Dim Testo As New Rectangle(s.PaddingLeft + Margine, s.PaddingTop, Width - s.PaddingLeft - 2 * Margine, Height - s.PaddingTop)
            Using Pennello As New SolidBrush(If(s.TextColor.IsEmpty, ForeColor, s.TextColor)), f As StringFormat = Formato()
                e.Graphics.DrawString(Text, Font, Pennello, Testo, f)
            End Using
        End Sub
    End Class

    ''' <summary>
    ''' Adds nothing to the plain TextBox. The library's TextBoxX adds its own styling, such as
    ''' watermark text shown while the box is empty.
    ''' </summary>
    Public Class TextBoxX
        Inherits TextBox
    End Class

    ''' <summary>A combo box; its owner-draw mode is only stored, so the items are drawn as usual.</summary>
    Public Class ComboBoxEx
        Inherits ComboBox
        Private _DrawMode As DrawMode
        Public Property Style As eDotNetBarStyle

        Public Shadows Property DrawMode As DrawMode
            Get
                Return _DrawMode
            End Get
            Set(v As DrawMode)
                _DrawMode = v
            End Set
        End Property
    End Class

End Namespace
