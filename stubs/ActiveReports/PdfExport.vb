' Stand-in for the DataDynamics ActiveReports library (PDF export): a small PDF writer that puts
' each page as a JPEG image, with its texts laid over it invisibly so they can be searched.
Imports System.IO

Namespace DataDynamics.ActiveReports.Export.Pdf

    Public Class PdfExport
        Private Const Dpi As Single = 150

        ''' <summary>Writes every page of the document to filePath (overwritten).</summary>
        Public Sub Export(ByVal document As Document, ByVal filePath As String)
            Dim Pagine As List(Of Page) = document.Pages
            Dim Posizioni(3 + 3 * Pagine.Count) As Long
            Using fs As New FileStream(filePath, FileMode.Create)
                Dim Scrivi As Action(Of String) = Sub(s) fs.Write(s.Select(Function(c) CByte(AscW(c) And 255)).ToArray, 0, s.Length)
                Dim Oggetto As Action(Of Integer, String) = Sub(n, s)
                                                                Posizioni(n) = fs.Position
                                                                Scrivi(n & " 0 obj" & vbLf & s & vbLf & "endobj" & vbLf)
                                                            End Sub
                Scrivi("%PDF-1.4" & vbLf)
                Oggetto(1, "<< /Type /Catalog /Pages 2 0 R >>")
                Oggetto(2, "<< /Type /Pages /Count " & Pagine.Count & " /Kids [" & String.Join(" ", Enumerable.Range(0, Pagine.Count).Select(Function(i) (4 + 3 * i) & " 0 R")) & "] >>")
                Oggetto(3, "<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica /Encoding /WinAnsiEncoding >>")
                For i As Integer = 0 To Pagine.Count - 1
                    Dim n As Integer = 4 + 3 * i
                    Oggetto(n, "<< /Type /Page /Parent 2 0 R /MediaBox [0 0 " & Page.Width & " " & Page.Height & "] /Resources << /Font << /F1 3 0 R >> /XObject << /Im1 " & (n + 2) & " 0 R >> >> /Contents " & (n + 1) & " 0 R >>")
                    Dim Contenuto As New Text.StringBuilder("q " & Page.Width & " 0 0 " & Page.Height & " 0 0 cm /Im1 Do Q" & vbLf & "BT 3 Tr" & vbLf)
                    For Each t As TestoPagina In Pagine(i).Testi.Where(Function(x) x.Testo.Length > 0)
                        Contenuto.AppendFormat(Globalization.CultureInfo.InvariantCulture, "/F1 {0:0.#} Tf 1 0 0 1 {1:0.##} {2:0.##} Tm ({3}) Tj" & vbLf, t.Dimensione, t.Area.X, Page.Height - t.Area.Bottom + t.Area.Height * 0.3, Letterale(t.Testo))
                    Next
                    Contenuto.Append("ET")
                    Oggetto(n + 1, "<< /Length " & Contenuto.Length & " >>" & vbLf & "stream" & vbLf & Contenuto.ToString & vbLf & "endstream")
                    Dim Jpeg() As Byte
                    Dim Larghezza, Altezza As Integer
                    ' The stub renders each page as a JPEG at 150 dpi and lays its texts over the
                    ' image in invisible render mode 3, so the PDF is a raster picture with
                    ' searchable text; the ActiveReports PDF export instead writes text and
                    ' drawings as vector content.
                    Using bmp As Bitmap = Pagine(i).Render(Dpi), ms As New MemoryStream
                        bmp.Save(ms, Imaging.ImageFormat.Jpeg)
                        Jpeg = ms.ToArray
                        Larghezza = bmp.Width
                        Altezza = bmp.Height
                    End Using
                    Posizioni(n + 2) = fs.Position
                    Scrivi((n + 2) & " 0 obj" & vbLf & "<< /Type /XObject /Subtype /Image /Width " & Larghezza & " /Height " & Altezza & " /ColorSpace /DeviceRGB /BitsPerComponent 8 /Filter /DCTDecode /Length " & Jpeg.Length & " >>" & vbLf & "stream" & vbLf)
                    fs.Write(Jpeg, 0, Jpeg.Length)
                    Scrivi(vbLf & "endstream" & vbLf & "endobj" & vbLf)
                Next
                Dim Xref As Long = fs.Position
                Scrivi("xref" & vbLf & "0 " & Posizioni.Length & vbLf & "0000000000 65535 f " & vbLf)
                For n As Integer = 1 To Posizioni.Length - 1
                    Scrivi(Posizioni(n).ToString("0000000000") & " 00000 n " & vbLf)
                Next
                Scrivi("trailer" & vbLf & "<< /Size " & Posizioni.Length & " /Root 1 0 R >>" & vbLf & "startxref" & vbLf & Xref & vbLf & "%%EOF" & vbLf)
            End Using
        End Sub

        ''' <summary>A PDF string literal in WinAnsi: € is 0x80, other characters past Latin-1 become "?".</summary>
        Private Shared Function Letterale(ByVal s As String) As String
            Dim sb As New Text.StringBuilder
            For Each c As Char In s
                If c = "("c OrElse c = ")"c OrElse c = "\"c Then sb.Append("\"c)
                sb.Append(If(c = "€"c, ChrW(&H80), If(AscW(c) > 255, "?"c, c)))
            Next
            Return sb.ToString
        End Function
    End Class

End Namespace
