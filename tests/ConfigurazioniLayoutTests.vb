Imports System.IO
Imports Configurazioni
Imports Xunit

''' <summary>
''' The layout, filling and saving of a form built from the Configurazioni controls, as every form does it.
''' </summary>
Public Class ConfigurazioniLayoutTests

    ''' <summary>
    ''' Test form with a toolbar, a first row made of a label and a text box, and a panel as second
    ''' row. The panel holds its own row of label, number box and date box, plus the combo.
    ''' PosizioneRiga and PosizioneColonna give each control's row and column inside its container.
    ''' </summary>
    Private Class Scheda
        Inherits MyForm
        Public ReadOnly Barra As New MyBubbleBar
        Public ReadOnly lblDescrizione As New MyLabel(1) With {.IndiceDescrizione = 28, .PosizioneRiga = 1, .PosizioneColonna = 1}
        Public ReadOnly txtDescrizione As New MyTextBox(1) With {.DataField = "Descrizione", .IndiceMsg = 127, .PosizioneRiga = 1, .PosizioneColonna = 2}
        Public ReadOnly Pannello As New MyPanel With {.PosizioneRiga = 2}
        Public ReadOnly lblImporto As New MyLabel(1) With {.IndiceDescrizione = 29, .PosizioneRiga = 1, .PosizioneColonna = 1}
        Public ReadOnly txtImporto As New MyNumericBox With {.DataField = "Importo", .PosizioneRiga = 1, .PosizioneColonna = 2}
        Public ReadOnly txtData As New MyDateBox With {.DataField = "DataInizio", .PosizioneRiga = 1, .PosizioneColonna = 3}
        Public ReadOnly cmbRipeti As New MyComboBox(1) With {.DataField = "RipetiOgniTipo", .DropDownStyle = ComboBoxStyle.DropDownList}

        Public Sub New(cfg As ConfigurazioniSoftware)
            ' DefinizioneObjStd runs before any control is added. ConfigurazioneStandardOggetti
            ' runs only after every control is in place and the combo is bound.
            cfg.DefinizioneObjStd(Me)
            Controls.Add(Barra)
            Controls.Add(lblDescrizione)
            Controls.Add(txtDescrizione)
            Controls.Add(Pannello)
            Pannello.Controls.AddRange({lblImporto, txtImporto, txtData, cmbRipeti})
            cmbRipeti.ValueMember = "ID"
            cmbRipeti.DisplayMember = "Descrizione"
            ' The combo lists IDs 0, 1 and 2 with the texts of codes 34 to 36, which
            ' ConfigurazioniTests shows as Days, Months and Years in English. ValueMember and
            ' DisplayMember are set before DataSource.
            cmbRipeti.DataSource = {0, 1, 2}.Select(Function(i) New GenericListClass With {.ID = i, .Descrizione = cfg.DescrizioniInLingua(34 + i)}).ToList
            cfg.ConfigurazioneStandardOggetti(Me, Nothing)
        End Sub
    End Class

    ''' <summary>
    ''' One column for each DataField of the form, each typed as its control stores the value: text
    ''' as String, number as Double, date as Date, combo value as Integer.
    ''' </summary>
    Private Shared Function Tabella() As DataTable
        Tabella = New DataTable
        Tabella.Columns.Add("Descrizione", GetType(String))
        Tabella.Columns.Add("Importo", GetType(Double))
        Tabella.Columns.Add("DataInizio", GetType(Date))
        Tabella.Columns.Add("RipetiOgniTipo", GetType(Integer))
    End Function

    <Fact>
    Public Sub LayoutPlacesRowsBelowTheToolbarWithTheirTexts()
        Dim cfg As ConfigurazioniSoftware = ConfigurazioniTests.NuovaConfigurazione()
        Using frm As New Scheda(cfg)
            frm.Show()
            Application.DoEvents()
            ' Label texts come from IndiceDescrizione. The label inside the panel must be filled
            ' as well.
            Assert.Equal(cfg.DescrizioniInLingua(28), frm.lblDescrizione.Text)
            Assert.NotEqual(String.Empty, frm.lblImporto.Text)
            ' Rows sit below the toolbar, and each column lies right of the one before it. The
            ' panel lies below the first row and is large enough to hold its own controls.
            Assert.True(frm.lblDescrizione.Top >= frm.Barra.Bottom)
            Assert.True(frm.txtDescrizione.Left >= frm.lblDescrizione.Right)
            Assert.True(frm.Pannello.Top >= frm.txtDescrizione.Bottom)
            Assert.True(frm.txtImporto.Left >= frm.lblImporto.Right AndAlso frm.txtData.Left >= frm.txtImporto.Right)
            Assert.True(frm.Pannello.Width >= frm.txtData.Right AndAlso frm.Pannello.Height >= frm.txtData.Bottom)
        End Using
    End Sub

    <Fact>
    Public Sub FillSaveAndClearRoundTripATypedRow()
        Dim cfg As ConfigurazioniSoftware = ConfigurazioniTests.NuovaConfigurazione()
        Dim dt As DataTable = Tabella()
        ' RipetiOgniTipo 2 is the ID of the third combo entry, whose text is code 36.
        Dim Origine As DataRow = dt.Rows.Add("Affitto", 450.5, New Date(2024, 5, 3), 2)
        Using frm As New Scheda(cfg)
            frm.Show()
            ' RiempiForm selects the combo entry by value, so ID 2 shows the text of code 36.
            cfg.RiempiForm(frm, Origine)
            Assert.Equal(cfg.DescrizioniInLingua(36), frm.cmbRipeti.Text)
            Dim Copia As DataRow = dt.Rows.Add()
            ' Saving into an empty row of the same table must reproduce the source field for
            ' field: the String, the Double 450.5, the Date and the Integer 2.
            Assert.True(cfg.SalvataggioDati(frm, Copia))
            Assert.Equal(Origine.ItemArray, Copia.ItemArray)

            ' AzzeraForm empties the text and number boxes, leaves the combo with no selection
            ' (-1) and sets the date box to today.
            cfg.AzzeraForm(frm)
            Assert.Equal({"", "", "-1"}, {frm.txtDescrizione.Text, frm.txtImporto.Text, frm.cmbRipeti.SelectedIndex.ToString})
            Assert.Equal(Date.Today, frm.txtData.Value.Date)
        End Using
    End Sub

    <Fact>
    Public Sub SaveRefusesAnEmptyMandatoryField()
        Dim cfg As ConfigurazioniSoftware = ConfigurazioniTests.NuovaConfigurazione()
        ' A new row starts with every field DBNull.
        Dim Riga As DataRow = Tabella().Rows.Add()
        Using frm As New Scheda(cfg), d As New ChiudiDialoghi()
            frm.Show()
            ' Only the amount is filled. txtDescrizione stays empty and carries IndiceMsg 127, so
            ' saving fails with exactly that message. Importo still being DBNull shows that
            ' nothing was written to the row.
            frm.txtImporto.Text = "12"
            Assert.False(cfg.SalvataggioDati(frm, Riga))
            Assert.Equal({cfg.DescrizioniInLingua(127)}, d.Messaggi)
            Assert.Same(DBNull.Value, Riga("Importo"))
        End Using
    End Sub

    <Fact>
    Public Sub HelpOpensTheTopicOfTheShippedPage()
        Dim cfg As ConfigurazioniSoftware = ConfigurazioniTests.NuovaConfigurazione()
        ' The stubs/bin folder under SitoFinto.Radice is put first on PATH, only once, so that a
        ' program found there comes before any other. The separators used are "/" and ":".
        Dim Radice As String = SitoFinto.Radice
        If Not Environment.GetEnvironmentVariable("PATH").StartsWith(Radice & "/stubs/bin:") Then
            Environment.SetEnvironmentVariable("PATH", Radice & "/stubs/bin:" & Environment.GetEnvironmentVariable("PATH"))
        End If
        Dim Log As String = SitoFinto.LogBrowser
        ' Deleting the log first makes its appearance the sign that the launch happened. The wait
        ' polls every 100 ms, at most 50 times, which is about five seconds.
        File.Delete(Log)
        cfg.Help_Avvia("Controllo Pagamenti")
        For i As Integer = 1 To 50
            If File.Exists(Log) Then Exit For
            Threading.Thread.Sleep(100)
        Next
        ' The last logged line is the opened URL. The topic "Controllo Pagamenti" becomes the
        ' fragment, with the space turned into an underscore, and the local page must contain an
        ' element with that id.
        Dim Pagina As New Uri(File.ReadAllLines(Log).Last)
        Assert.Equal("#Controllo_Pagamenti", Pagina.Fragment)
        Assert.Contains("id=""Controllo_Pagamenti""", File.ReadAllText(Pagina.LocalPath))
    End Sub

End Class
