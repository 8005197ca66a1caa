' Stand-in for the DataDynamics ActiveReports library (report base, document, pages, printer):
' a report lays its rows out into A4 pages measured in points, drawn with System.Drawing.
Imports System.Drawing.Printing

Namespace DataDynamics.ActiveReports

    ''' <summary>Base of the reports. Run calls ReportStart, where the report sets Title and the
    ''' columns and prints its rows; rows flow onto new pages, each headed by the title and the
    ''' column captions, and every page gets the date and "n / m" at the foot.</summary>
    Public Class ActiveReport
        Private Const Margine As Single = 36, AltezzaRiga As Single = 14
        Public Property DataSource As Object
        Public ReadOnly Property Document As New Document
        Protected Property Title As String = String.Empty
        Private ReadOnly Colonne As New List(Of KeyValuePair(Of String, Single))
        Private ReadOnly Allineamenti As New List(Of StringAlignment)
        Private Pagina As Page
        Private Y As Single

        Public Sub SetLicense(ByVal key As String)
            ' The stand-in needs no licence key.
        End Sub

        Public Sub Run(Optional ByVal syncDocument As Boolean = False)
            Document.Pages.Clear()
            Colonne.Clear()
            Allineamenti.Clear()
            Pagina = Nothing
            ReportStart()
            If Pagina Is Nothing Then NuovaPagina()
            Document.Printer.DocumentName = Title
            Dim Piede As Single = Page.Height - Margine - AltezzaRiga
            For i As Integer = 0 To Document.Pages.Count - 1
                With Document.Pages(i)
                    .Fill(New RectangleF(Margine, Piede - 2, Page.Width - 2 * Margine, 0.5F), Color.Gray)
                    .Text(Date.Now.ToShortDateString, New RectangleF(Margine, Piede, 200, AltezzaRiga), 8, False, Color.Gray, StringAlignment.Near)
                    .Text((i + 1) & " / " & Document.Pages.Count, New RectangleF(Page.Width - Margine - 200, Piede, 200, AltezzaRiga), 8, False, Color.Gray, StringAlignment.Far)
                End With
            Next
        End Sub

        ''' <summary>Overridden by each report to lay out its content.</summary>
        Protected Overridable Sub ReportStart()
        End Sub

        ''' <summary>The rows of DataSource (a DataView in its order, or a DataTable).</summary>
        Protected Function DataRows() As List(Of DataRow)
            If TypeOf DataSource Is DataView Then Return CType(DataSource, DataView).Cast(Of DataRowView).Select(Function(r) r.Row).ToList
            If TypeOf DataSource Is DataTable Then Return CType(DataSource, DataTable).Rows.Cast(Of DataRow).ToList
            Return New List(Of DataRow)
        End Function

        Protected Sub AddColumn(ByVal caption As String, ByVal width As Single, Optional ByVal alignment As StringAlignment = StringAlignment.Near)
            Colonne.Add(New KeyValuePair(Of String, Single)(caption, width))
            Allineamenti.Add(alignment)
        End Sub

        ''' <summary>Prints one line, value i in column i; a single value (a group heading) spans
        ''' the whole line.</summary>
        Protected Sub PrintRow(ByVal values As String(), Optional ByVal bold As Boolean = False, Optional ByVal foreColor As Color = Nothing, Optional ByVal backColor As Color = Nothing)
            If Pagina Is Nothing OrElse Y + AltezzaRiga > Page.Height - Margine - 2 * AltezzaRiga Then NuovaPagina()
            Riga(values, bold, foreColor, backColor)
        End Sub

        Private Sub Riga(ByVal values As String(), ByVal bold As Boolean, ByVal foreColor As Color, ByVal backColor As Color)
            If Not backColor.IsEmpty Then Pagina.Fill(New RectangleF(Margine, Y, Page.Width - 2 * Margine, AltezzaRiga), backColor)
            Dim X As Single = Margine
            For i As Integer = 0 To Math.Min(values.Length, Colonne.Count) - 1
                Dim Esteso As Boolean = values.Length = 1
                Dim Larghezza As Single = If(Esteso, Page.Width - Margine - X, Colonne(i).Value)
                Pagina.Text(values(i), New RectangleF(X + 2, Y, Larghezza - 4, AltezzaRiga), 9, bold, If(foreColor.IsEmpty, Color.Black, foreColor), If(Esteso, StringAlignment.Near, Allineamenti(i)))
                X += Colonne(i).Value
            Next
            Y += AltezzaRiga
        End Sub

        Private Sub NuovaPagina()
            Pagina = New Page
            Document.Pages.Add(Pagina)
            Pagina.Text(Title, New RectangleF(Margine, Margine, Page.Width - 2 * Margine, 24), 14, True, Color.Black, StringAlignment.Near)
            Y = Margine + 30
            Riga(Colonne.Select(Function(c) c.Key).ToArray, True, Color.Black, Color.Gainsboro)
            Pagina.Fill(New RectangleF(Margine, Y, Page.Width - 2 * Margine, 0.75F), Color.Black)
            Y += 2
        End Sub
    End Class

    Public Class Document
        Public ReadOnly Property Pages As New List(Of Page)
        Public ReadOnly Property Printer As Printer

        Public Sub New()
            Printer = New Printer(Me)
        End Sub

        ''' <summary>Prints every page on Printer (after the print dialog when asked); with no
        ''' printer it shows the error and returns False.</summary>
        Public Function Print(ByVal showPrintDialog As Boolean, ByVal showProgressDialog As Boolean) As Boolean
            Try
                If showPrintDialog Then
                    Using dlg As New PrintDialog With {.Document = Printer, .UseEXDialog = True}
                        If dlg.ShowDialog() <> DialogResult.OK Then Return False
                    End Using
                End If
                Printer.Print()
                Return True
            Catch ex As InvalidPrinterException
                MessageBox.Show(ex.Message, Printer.DocumentName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End Try
        End Function
    End Class

    ''' <summary>The document's PrintDocument: page k of the job prints Pages(k).</summary>
    Public Class Printer
        Inherits PrintDocument
        Private ReadOnly Documento As Document
        Private Indice As Integer

        Friend Sub New(ByVal documento As Document)
            Me.Documento = documento
        End Sub

        Protected Overrides Sub OnBeginPrint(ByVal e As PrintEventArgs)
            Indice = 0
            MyBase.OnBeginPrint(e)
        End Sub

        Protected Overrides Sub OnPrintPage(ByVal e As PrintPageEventArgs)
            ' Drawn as an image: Mono's print surface misplaces text drawn on it directly.
            If Indice < Documento.Pages.Count Then
                Using bmp As Bitmap = Documento.Pages(Indice).Render(200)
                    e.Graphics.PageUnit = GraphicsUnit.Display
                    e.Graphics.DrawImage(bmp, 0, 0, Page.Width * 100 / 72, Page.Height * 100 / 72)
                End Using
            End If
            Indice += 1
            e.HasMorePages = Indice < Documento.Pages.Count
        End Sub
    End Class

    ''' <summary>One A4 page: filled rectangles and texts, in points.</summary>
    Public Class Page
        Public Const Width As Single = 595, Height As Single = 842
        Friend ReadOnly Testi As New List(Of TestoPagina)
        Private ReadOnly Riempimenti As New List(Of KeyValuePair(Of RectangleF, Color))

        Friend Sub Fill(ByVal area As RectangleF, ByVal colore As Color)
            Riempimenti.Add(New KeyValuePair(Of RectangleF, Color)(area, colore))
        End Sub

        Friend Sub Text(ByVal testo As String, ByVal area As RectangleF, ByVal dimensione As Single, ByVal grassetto As Boolean, ByVal colore As Color, ByVal allineamento As StringAlignment)
            Testi.Add(New TestoPagina With {.Testo = If(testo, ""), .Area = area, .Dimensione = dimensione, .Grassetto = grassetto, .Colore = colore, .Allineamento = allineamento})
        End Sub

        ''' <summary>Draws the page; scale turns points into the units of g.</summary>
        Friend Sub Draw(ByVal g As Graphics, ByVal scala As Single)
            g.ScaleTransform(scala, scala)
            g.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias
            For Each r In Riempimenti
                Using b As New SolidBrush(r.Value)
                    g.FillRectangle(b, r.Key)
                End Using
            Next
            For Each t In Testi
                Using f As New Font(FontFamily.GenericSansSerif, t.Dimensione, If(t.Grassetto, FontStyle.Bold, FontStyle.Regular), GraphicsUnit.Pixel),
                      b As New SolidBrush(t.Colore),
                      sf As New StringFormat(StringFormatFlags.NoWrap) With {.Alignment = t.Allineamento, .LineAlignment = StringAlignment.Center, .Trimming = StringTrimming.EllipsisCharacter}
                    g.DrawString(t.Testo, f, b, t.Area, sf)
                End Using
            Next
        End Sub

        ''' <summary>The page drawn on a white bitmap at the given resolution.</summary>
        Friend Function Render(ByVal dpi As Single) As Bitmap
            Dim bmp As New Bitmap(CInt(Width * dpi / 72), CInt(Height * dpi / 72))
            bmp.SetResolution(dpi, dpi)
            Using g As Graphics = Graphics.FromImage(bmp)
                g.Clear(Color.White)
                Draw(g, dpi / 72)
            End Using
            Return bmp
        End Function
    End Class

    Friend Class TestoPagina
        Public Testo As String, Area As RectangleF, Dimensione As Single, Grassetto As Boolean, Colore As Color, Allineamento As StringAlignment
    End Class

End Namespace
