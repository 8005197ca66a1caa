Imports Configurazioni

''' <summary>
''' Esportazione in Excel della griglia GridToExport: Esporta chiede dove salvare, scrive la
''' cartella con FunzioniExcel e avvisa; Annulla chiude. Il chiamante imposta
''' ConfigurazioniSoftware e GridToExport prima di ShowDialog.
''' </summary>
Public Class ExportGrid
    Inherits MyForm

    ''' <summary>
    ''' The caller must set this before the form loads, since ExportGrid_Load reads it throughout.
    ''' </summary>
    Public Property ConfigurazioniSoftware As ConfigurazioniSoftware
    Public Property GridToExport As MyDataGrid

    Private WithEvents btnEsporta As New MyButton(1)
    Private WithEvents btnAnnulla As New MyButton(1)

    Private Sub ExportGrid_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        With ConfigurazioniSoftware
            .DefinizioneObjStd(Me, "")
            Text = .DescrizioniInLingua(.Constants.StandardDescriptions.ExportExcelForm) & " (" & .DescrizioniInLingua(.Constants.StandardDescriptions.Versione) & " " & .Constants.Application.Versione & ")"
            btnEsporta.IndiceDescrizione = 97
            btnEsporta.Image = .ToolbarImageList("EXCEL")
            btnAnnulla.IndiceDescrizione = .Constants.StandardDescriptions.Annulla
            btnAnnulla.Image = .imlMenu.Images("ESCI")
            For Each Pulsante As MyButton In {btnEsporta, btnAnnulla}
                Pulsante.ImageAlign = ContentAlignment.TopCenter
                Pulsante.TextAlign = ContentAlignment.BottomCenter
                Controls.Add(Pulsante)
            Next
            .ConfigurazioneStandardOggetti(Me, Nothing)
        End With
        ' Both buttons take the taller of the two heights once ConfigurazioneStandardOggetti has
        ' run; for example, heights 40 and 46 leave both at 46.
        btnAnnulla.Height = Math.Max(btnEsporta.Height, btnAnnulla.Height)
        btnEsporta.Height = btnAnnulla.Height
        btnEsporta.Location = New Point(20, 20)
        ' Annulla sits 10 pixels right of Esporta, on the same top line.
        btnAnnulla.Location = New Point(btnEsporta.Right + 10, 20)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MinimizeBox = False
        ' The client area leaves a 20-pixel margin right of and below Annulla, matching the
        ' 20-pixel offset of Esporta from the top and left.
        ClientSize = New Size(btnAnnulla.Right + 20, btnAnnulla.Bottom + 20)
        CenterToScreen()
    End Sub

    Private Sub btnEsporta_Click(sender As Object, e As EventArgs) Handles btnEsporta.Click
        ' Esporta returns False when the save dialog is cancelled, which keeps this form open for
        ' another try, and True after the file is written and the notice shown, which closes it.
        ' With one grid and no sheet names, the workbook gets a single sheet named Foglio1.
        If (New FunzioniExcel With {.ConfigurazioniSoftware = ConfigurazioniSoftware}).Esporta({GridToExport}) Then Close()
    End Sub

    Private Sub btnAnnulla_Click(sender As Object, e As EventArgs) Handles btnAnnulla.Click
        Close()
    End Sub

End Class
