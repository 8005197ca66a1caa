Imports ClosedXML.Excel
Imports Configurazioni

''' <summary>
''' Scrive le colonne visibili (titoli in testa) e le righe di una o più griglie in una cartella
''' .xlsx, un foglio per griglia, con i valori del loro tipo e i bordi nel colore delle opzioni.
''' </summary>
Public Class FunzioniExcel

    Public Property ConfigurazioniSoftware As ConfigurazioniSoftware

    ''' <summary>
    ''' Chiede dove salvare, scrive le griglie e avvisa. True quando il file è stato scritto.
    ''' </summary>
    Public Function Esporta(Griglie() As MyDataGrid, Optional NomiFogli() As String = Nothing) As Boolean
        Using Dialogo As New SaveFileDialog With {.Filter = "Excel (*.xlsx)|*.xlsx", .DefaultExt = "xlsx", .AddExtension = True}
            If Dialogo.ShowDialog() <> DialogResult.OK Then Return False
            Scrivi(Dialogo.FileName, Griglie, NomiFogli)
        End Using
        With ConfigurazioniSoftware
            MessageBox.Show(.DescrizioniInLingua(887), .DescrizioniInLingua(.Constants.StandardDescriptions.ExportExcelForm), MessageBoxButtons.OK, MessageBoxIcon.Information)
        End With
        Return True
    End Function

    Public Sub Scrivi(NomeFile As String, Griglie() As MyDataGrid, Optional NomiFogli() As String = Nothing)
        Dim ColoreBordi As XLColor = XLColor.FromColor(Color.FromArgb(CInt(ConfigurazioniSoftware.CurrentOptions.Excel_BordiColore)))
        Using Cartella As New XLWorkbook
            For g As Integer = 0 To Griglie.Length - 1
                Dim Griglia As MyDataGrid = Griglie(g)
                Dim Foglio As IXLWorksheet = Cartella.Worksheets.Add(NomeFoglio(Cartella, If(NomiFogli IsNot Nothing AndAlso g < NomiFogli.Length, NomiFogli(g), ""), g + 1))
                ' Le colonne senza DataField (gruppi, pulsanti) non hanno valori da esportare.
                Dim Colonne As List(Of Integer) = Enumerable.Range(0, Griglia.Columns.Count).Where(Function(i) Griglia.Columns(i).DataField.Length > 0 AndAlso
                                                                                                      Griglia.Splits.Any(Function(s) s.DisplayColumns(i).Visible)).ToList
                For c As Integer = 0 To Colonne.Count - 1
                    Dim Colonna As C1.Win.C1TrueDBGrid.C1DataColumn = Griglia.Columns(Colonne(c))
                    Foglio.Cell(1, c + 1).Value = Colonna.Caption
                    For r As Integer = 0 To Griglia.RowCount - 1
                        Dim Valore As Object = Griglia(r, Colonne(c))
                        With Foglio.Cell(r + 2, c + 1)
                            .Value = XLCellValue.FromObject(If(IsDBNull(Valore), Nothing, Valore))
                            If .DataType = XLDataType.Number AndAlso Colonna.NumberFormat.IndexOfAny("0#".ToCharArray) >= 0 Then .Style.NumberFormat.Format = Colonna.NumberFormat
                        End With
                    Next
                Next
                If Colonne.Count > 0 Then
                    With Foglio.Range(1, 1, Griglia.RowCount + 1, Colonne.Count).Style.Border
                        .OutsideBorder = XLBorderStyleValues.Thin
                        .InsideBorder = XLBorderStyleValues.Thin
                        .OutsideBorderColor = ColoreBordi
                        .InsideBorderColor = ColoreBordi
                    End With
                    Foglio.Row(1).Style.Font.Bold = True
                    Foglio.Columns().AdjustToContents()
                End If
            Next
            Cartella.SaveAs(NomeFile)
        End Using
    End Sub

    ''' <summary>
    ''' Un nome di foglio valido per Excel (al massimo 31 caratteri, nessuno di []:*?/\, unico).
    ''' </summary>
    Private Shared Function NomeFoglio(Cartella As XLWorkbook, Nome As String, Numero As Integer) As String
        Nome = New String(Nome.Where(Function(ch) "[]:*?/\".IndexOf(ch) < 0).ToArray).Trim
        If Nome.Length > 31 Then Nome = Nome.Substring(0, 31)
        If Nome.Length = 0 OrElse Cartella.Worksheets.Contains(Nome) Then Nome = "Foglio" & Numero
        Return Nome
    End Function

End Class
