' Builds the top-docked bubble menu bar, with a clock label at its side and an optional inner
' bubble bar of record-navigation buttons. The constructor sizes the clock label by measuring
' sample text in a throwaway form, then clears that text. After that, a WinForms timer rewrites
' the label on each tick. CreateMovingButtons must run after construction: it sizes its panel from
' the Height and ImageSizeLarge that the constructor sets, and copies the bar's font, cursor and
' tooltip settings into the inner bar.
Imports System.Drawing
Imports System.Windows.Forms
Imports DevComponents.DotNetBar

Public Class MyBubbleBar
    Inherits BubbleBar

    ''' <summary>
    ''' The single tab that holds the main menu buttons; callers add their buttons to it.
    ''' </summary>
    Public ReadOnly MenuBarTab As New BubbleBarTab
    Private ReadOnly panelMuovi As New MyPanel
    Private ReadOnly MenuBarMuovi As New BubbleBar
    Private ReadOnly MenuBarMuoviTab As New BubbleBarTab
    Public ReadOnly tlbBtnPrimo As New MyBubbleBarButton
    Public ReadOnly tlbBtnPrecedente As New MyBubbleBarButton
    Public ReadOnly tlbBtnSuccessivo As New MyBubbleBarButton
    Public ReadOnly tlbBtnUltimo As New MyBubbleBarButton
    Public ReadOnly tlbBtnTrova As New MyBubbleBarButton
    ''' <summary>
    ''' Resizing factor 1, so the label starts with the standard label font size before the
    ''' constructor replaces its font.
    ''' </summary>
    Public ReadOnly lblOrologio As New MyLabel(1)
    ''' <summary>
    ''' A WinForms timer raises Tick through the UI message loop, so the handler may touch the label
    ''' directly. The first tick cannot run before this constructor returns.
    ''' </summary>
    Private ReadOnly tmrOrologio As New System.Windows.Forms.Timer
    Public OriginalWidth As Integer
    Public OriginalHeight As Integer


    Public Sub New()
        LicenseKey = "YOUR-DOTNETBAR-LICENSE-KEY"
        Font = MyObjDefinition.FontStd.Menu
        Cursor = Cursors.Hand
        Me.Tabs.Add(MenuBarTab)
        TooltipFont = MyObjDefinition.FontStd.Form
        ' The normal size is the resting icon size; the large size is what bubbling magnifies to
        ' and also sets the navigation panel width in CreateMovingButtons.
        ImageSizeNormal = New Drawing.Size(36, 36)
        ImageSizeLarge = New Drawing.Size(48, 48)
        Height = 48
        Dock = DockStyle.Top
        TooltipOutlineColor = Color.Gray
        TooltipTextColor = Color.White
        AddHandler tmrOrologio.Tick, AddressOf tmrOrologio_Tick
        ' The handler reaches the label through the sender's Tag, not through the field.
        tmrOrologio.Tag = lblOrologio
        ' Interval is never set, so the WinForms default of 100 ms applies and the clock text is
        ' rebuilt about ten times a second.
        tmrOrologio.Start()

        With lblOrologio
            .Font = New Font("Trebuchet MS", 12, FontStyle.Bold, GraphicsUnit.Point)
            ' The sample text has the same shape the tick handler produces, prefix, separator,
            ' date and time, so the measured width fits the running clock.
            .Text = String.Format("1234567890{0}-{1}{2}{3}{4:HH:mm:ss}", Space(3), Space(3), DateTime.Now.ToShortDateString(), Space(3), DateTime.Now)
            .BackgroundStyle.TextAlignment = DevComponents.DotNetBar.eStyleTextAlignment.Center
            .BackgroundStyle.PaddingTop = 16
        End With
        ' An AutoSize Label inside a temporary form reports the pixel width of the sample text in
        ' the clock font; the form is disposed right after.
        With New MyForm
            Dim Label As New Label
            .Controls.Add(Label)
            Label.AutoSize = True
            Label.Font = lblOrologio.Font
            Label.Text = lblOrologio.Text
            lblOrologio.AutoSize = False
            ' The measured width plus 20 units scaled by the screen width factor. With a factor of
            ' 1 and a measured 300 px, the label becomes 320 px wide and stays fixed because
            ' AutoSize is off.
            lblOrologio.Width = Label.Width + (20 * MyObjDefinition.Constants.Screen.Width_FattoreMoltiplicativo)
            .Controls.Remove(Label)
            .Dispose()
        End With
        ' The sample text is cleared, so the first tick finds no separator and writes only the
        ' date and time.
        lblOrologio.Text = String.Empty
        Controls.Add(lblOrologio)
        ' Records the measured size so callers can restore it after changing the label.
        OriginalWidth = lblOrologio.Width
        OriginalHeight = lblOrologio.Height
    End Sub


    ''' <summary>
    ''' Keeps any text before the first three-spaces-plus-dash separator and replaces everything
    ''' after it with the current date and time. For "Cassa   -   &lt;old date/time&gt;", Idx is 5,
    ''' so "Cassa   -   " is kept. With no separator, Idx is -1, and with the separator at the very
    ''' start, Idx is 0; both clear the text completely.
    ''' </summary>
    Private Sub tmrOrologio_Tick(sender As Object, e As EventArgs)
        Try
            With CType(CType(sender, Timer).Tag, MyLabel)
                Dim Idx As Integer = .Text.IndexOf(Space(3) & "-")
                If Idx > 0 Then
                    .Text = String.Format("{0}{1}-{2}", .Text.Substring(0, Idx), Space(3), Space(3))
                Else
                    .Text = String.Empty
                End If
                ' A label without a parent gets no date and time, so it stays empty or keeps only
                ' its prefix.
                If Not .Parent Is Nothing Then
                    .Text &= String.Format("{0}{1}{2:HH:mm:ss}", DateTime.Now.ToShortDateString(), Space(3), DateTime.Now)

                End If
            End With
        Catch ex As Exception
            ' Any exception, such as a Tag that is not a MyLabel, stops the clock for good.
            tmrOrologio.Stop()
            tmrOrologio.Dispose()
        End Try
    End Sub

    ''' <summary>The clock's timer ends with the bar.</summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then tmrOrologio.Dispose()
        MyBase.Dispose(disposing)
    End Sub

    ''' <summary>
    ''' Adds a panel at the bar's top-left corner. The panel holds a second bubble bar with the
    ''' first, previous, next, last and find buttons, in that order. Their tooltips and images come
    ''' from ConfigurazioniSoftware, and images are looked up by fixed upper-case keys.
    ''' </summary>
    Public Sub CreateMovingButtons(ConfigurazioniSoftware As ConfigurazioniSoftware)
        With panelMuovi
            .Left = 0
            .Top = 0
            ' The panel's height is 98% of the bar height; with the default 48 this is 47.04,
            ' stored as 47.
            .Height = Height * 0.98
            ' Room for five buttons at large image size, 5 × 48 = 240 px.
            .Width = (ImageSizeLarge.Width * 5)
        End With
        Controls.Add(panelMuovi)
        With MenuBarMuovi
            .LicenseKey = "YOUR-DOTNETBAR-LICENSE-KEY"
            .Font = Font
            .Cursor = Cursor
            .Tabs.Add(MenuBarMuoviTab)
            .TooltipFont = TooltipFont
            .ImageSizeNormal = ImageSizeNormal
            .ImageSizeLarge = ImageSizeLarge
            ' The inner bar's height is 90% of the panel height: 47 × 0.9 = 42.3, stored as 42.
            .Height = panelMuovi.Height * 0.9
            .Dock = DockStyle.Top
            .TooltipOutlineColor = TooltipOutlineColor
            .TooltipTextColor = TooltipTextColor
            panelMuovi.Controls.Add(MenuBarMuovi)
        End With
        With tlbBtnPrimo
            .TooltipText = ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.StandardDescriptions.Primo)
            .Image = ConfigurazioniSoftware.ToolbarImageList("PRIMO")
        End With
        MenuBarMuoviTab.Buttons.Add(tlbBtnPrimo)

        With tlbBtnPrecedente
            .TooltipText = ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.StandardDescriptions.Precedente)
            .Image = ConfigurazioniSoftware.ToolbarImageList("PRECEDENTE")
        End With
        MenuBarMuoviTab.Buttons.Add(tlbBtnPrecedente)

        With tlbBtnSuccessivo
            .TooltipText = ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.StandardDescriptions.Successivo)
            .Image = ConfigurazioniSoftware.ToolbarImageList("SUCCESSIVO")
        End With
        MenuBarMuoviTab.Buttons.Add(tlbBtnSuccessivo)

        With tlbBtnUltimo
            .TooltipText = ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.StandardDescriptions.Ultimo)
            .Image = ConfigurazioniSoftware.ToolbarImageList("ULTIMO")
        End With
        MenuBarMuoviTab.Buttons.Add(tlbBtnUltimo)

        With tlbBtnTrova
            ' The find tooltip adds the search key's enum name in parentheses after the translated
            ' description.
            .TooltipText = ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.StandardDescriptions.Trova) & " (" & ConfigurazioniSoftware.Constants.Key.Ricerca.ToString & ")"
            .Image = ConfigurazioniSoftware.ToolbarImageList("TROVA")
        End With
        MenuBarMuoviTab.Buttons.Add(tlbBtnTrova)
    End Sub


End Class
