Imports System.IO
Imports ClosedXML.Excel
Imports Configurazioni
Imports Xunit

Public Class ExcelTests

    ''' <summary>
    ''' Every control nested under c at any depth, each one before its own children, with c itself
    ''' left out; the recursion is lazy, so First stops walking as soon as it has a match.
    ''' </summary>
    Private Shared Function Discendenti(c As Control) As IEnumerable(Of Control)
        Return c.Controls.Cast(Of Control)().SelectMany(Function(x) {x}.Concat(Discendenti(x)))
    End Function

    ''' <summary>Gives the file dialog f the file name and returns its button with that text (without "&").</summary>
    Friend Shared Function DialogoFile(f As Form, NomeFile As String, Pulsante As String) As Button
        ' The file name box is the first editable ComboBox (DropDown style) among the dialog's
        ' controls; First throws if there is none.
        Discendenti(f).OfType(Of ComboBox)().First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = NomeFile
        ' Mnemonic markers are removed before comparing, so a button shown as "&Save" matches
        ' "Save".
        Return Discendenti(f).OfType(Of Button)().First(Function(b) b.Text.Replace("&", "") = Pulsante)
    End Function

    ''' <summary>
    ''' Shows the form, clicks its Excel button, then Esporta in the ExportGrid it opens, and gives
    ''' the file dialog a new file name, which is returned once the form is disposed.
    ''' </summary>
    Private Shared Function Esporta(frm As Form, cfg As ConfigurazioniSoftware) As String
        ' A GUID name keeps runs apart; the export creates this file and the calling test deletes
        ' it.
        Dim NomeFile As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString & ".xlsx")
        ' Dialogs already confirmed, so a form passed to the callback again is not clicked twice.
        Dim Fatti As New List(Of Form)
        Using frm
            frm.Show()
            Application.DoEvents()
            ' Chosen by tooltip: the same localized text (97) also labels the confirm button of
            ' ExportGrid.
            Dim Pulsante As MyBubbleBarButton = ArchiviTests.Barra(frm).MenuBarTab.Buttons.Cast(Of MyBubbleBarButton)().First(Function(b) b.TooltipText = cfg.DescrizioniInLingua(97))
            Using d As New ChiudiDialoghi()
                d.AltroDialogo = Sub(f)
                                     If Fatti.Contains(f) Then Return
                                     Fatti.Add(f)
                                     Dim Conferma As Button
                                     ' ExportGrid is confirmed with its own button; any other
                                     ' dialog is treated as the save dialog and given NomeFile.
                                     If TypeOf f Is Excel.ExportGrid Then
                                         Conferma = f.Controls.OfType(Of MyButton)().First(Function(b) b.Text = cfg.DescrizioniInLingua(97))
                                     Else
                                         Conferma = DialogoFile(f, NomeFile, "Save")
                                     End If
                                     ' Posted with BeginInvoke, the click runs from the dialog's
                                     ' own message loop after this callback has returned, not
                                     ' inside it.
                                     f.BeginInvoke(New Action(AddressOf Conferma.PerformClick))
                                 End Sub
                ' The click runs the whole modal chain, so when it returns the file is written and
                ' d.Messaggi must hold exactly text 887.
                Pulsante.PerformClick()
                Assert.Equal({cfg.DescrizioniInLingua(887)}, d.Messaggi)
            End Using
        End Using
        Return NomeFile
    End Function

    <Fact>
    Public Sub ControllaExportsItsVisibleColumnsWithTypedValuesAndBorders()
        Dim cfg As ConfigurazioniSoftware = ConfigurazioniTests.NuovaConfigurazione()
        ' The colour is kept as the ARGB integer in text form; it is read back below from the
        ' bottom border of a data cell.
        cfg.CurrentOptions.Excel_BordiColore = Color.Red.ToArgb.ToString
        ' One expense, dated today for 450.5, is saved before the form opens, so the export has
        ' exactly one data row.
        Call New Spese With {.ConfigurazioniSoftware = cfg}.SaveOne(New SpesaClass With {.Data = Today, .DataOld = Today, .Codice = 7, .Descrizione = "Affitto",
                                                                                            .Consuntivo = 450.5, .Categoria = "", .Allegati = New List(Of AllegatoMovimentoClass)})
        Dim NomeFile As String = Esporta(New SpeseControlla.Controlla With {.ConfigurazioniSoftware = cfg}, cfg)

        Using Cartella As New XLWorkbook(NomeFile)
            Dim Foglio As IXLWorksheet = Cartella.Worksheet(1)
            Dim Importo As String = cfg.DescrizioniInLingua(766)
            Dim Titoli As String() = Foglio.Row(1).CellsUsed().Select(Function(c) c.GetString()).ToArray()
            Assert.Equal({cfg.DescrizioniInLingua(58), cfg.DescrizioniInLingua(51), cfg.DescrizioniInLingua(60)}, Titoli.Take(3))
            ' Text 766 loses its last three characters before StartsWith, so whatever the export
            ' appends to the amount header still matches.
            Assert.StartsWith(Importo.Substring(0, Importo.Length - 3), Titoli(3))
            Assert.Equal(cfg.DescrizioniInLingua(59), Titoli(4))
            Assert.Equal(5, Titoli.Length)
            Assert.Equal(2, Foglio.LastRowUsed().RowNumber())
            ' Each value keeps its type: the day as a number, the month as its name, the amount as
            ' a double and the last column as boolean false.
            Assert.Equal(Today.Day, Foglio.Cell(2, 1).GetDouble())
            Assert.Equal(cfg.FindMonthName(Today.Month), Foglio.Cell(2, 2).GetString())
            Assert.Equal("Affitto", Foglio.Cell(2, 3).GetString())
            Assert.Equal(450.5, Foglio.Cell(2, 4).GetDouble())
            Assert.False(Foglio.Cell(2, 5).GetBoolean())
            Assert.Equal(Color.Red.ToArgb, Foglio.Cell(2, 4).Style.Border.BottomBorderColor.Color.ToArgb)
            Assert.Equal(XLBorderStyleValues.Thin, Foglio.Cell(1, 1).Style.Border.TopBorder)
        End Using
        File.Delete(NomeFile)
    End Sub

    <Fact>
    Public Sub SaldiExportsEverySplitAndLeavesOutTheRealColumnsItHides()
        Dim cfg As ConfigurazioniSoftware = ConfigurazioniTests.NuovaConfigurazione()
        Dim NomeFile As String = Esporta(New SpeseGestione.Saldi With {.ConfigurazioniSoftware = cfg, .MeseVisualizzato = 1, .AnnoVisualizzato = 2026,
                                                   .EntrateMensileTotale = 1000, .SpeseMensileTotale = 400, .EntrateMensileReale = 1000, .SpeseMensileReale = 400}, cfg)

        Using Cartella As New XLWorkbook(NomeFile)
            Dim Foglio As IXLWorksheet = Cartella.Worksheet(1)
            ' An empty corner cell and four headers; cell (1,6) being empty shows that no further
            ' column is written.
            Assert.Equal({"", cfg.DescrizioniInLingua(862), cfg.DescrizioniInLingua(865), cfg.DescrizioniInLingua(866), cfg.DescrizioniInLingua(863)},
                         Enumerable.Range(1, 5).Select(Function(c) Foglio.Cell(1, c).GetString()))
            Assert.True(Foglio.Cell(1, 6).IsEmpty())
            Assert.Equal("2026-01 / 2026-01", Foglio.Cell(2, 1).GetString())
            ' Columns 3 to 5 of the data row hold 1000 in, 400 out and their difference, 600 =
            ' 1000 - 400.
            Assert.Equal({1000.0, 400.0, 600.0}, Enumerable.Range(3, 3).Select(Function(c) Foglio.Cell(2, c).GetDouble()))
            Assert.True(Foglio.Cell(3, 1).IsEmpty())
        End Using
        File.Delete(NomeFile)
    End Sub

End Class
