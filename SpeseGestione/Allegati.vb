Imports Configurazioni

''' <summary>
''' Attachments of one movement: a description and a file copied into PercorsoFilesAllegati. The
''' form edits its own copy of AllegatiList; the caller takes it back only when bSeleziona is True.
''' With CanEdit False the files can only be opened.
''' </summary>
Public Class Allegati
    Inherits MyForm

    ''' <summary>
    ''' Must be assigned before the form loads, because Load and every button use it for texts,
    ''' layout and the attachment folder.
    ''' </summary>
    Public Property ConfigurazioniSoftware As ConfigurazioniSoftware
    ''' <summary>
    ''' Read only in Load, where it locks the description column and disables every button except
    ''' Apri and Annulla, so changing it after the form is shown has no effect.
    ''' </summary>
    Public Property CanEdit As Boolean = True
    ''' <summary>
    ''' Only btnOK_Click sets this to True, so it stays False when the form is closed with Annulla
    ''' or the window's close box.
    ''' </summary>
    Public Property bSeleziona As Boolean = False

    Private _AllegatiList As New List(Of AllegatoMovimentoClass)
    Public Property AllegatiList As List(Of AllegatoMovimentoClass)
        Get
            Return _AllegatiList
        End Get
        Set(ByVal value As List(Of AllegatoMovimentoClass))
            ' The incoming list is copied into a new list, so the form never adds to or removes
            ' from the caller's list; assign it before showing the form, since Load reads it once.
            _AllegatiList = New List(Of AllegatoMovimentoClass)(value)
        End Set
    End Property

    Public ReadOnly txtMovimento As New MyLabel(1)
    Private ReadOnly gridAllegati As New MyDataGrid
    Private ReadOnly gridAllegati_colDescrizione As New MyDataGridTextColumn
    Private ReadOnly gridAllegati_colFileName As New MyDataGridTextColumn
    Private ReadOnly panelPulsanti As New MyPanel
    Private ReadOnly btnAggiungi As New MyButton(1)
    Private ReadOnly btnApri As New MyButton(1)
    Private ReadOnly btnElimina As New MyButton(1)
    Private ReadOnly btnOK As New MyButton(1)
    Private ReadOnly btnAnnulla As New MyButton(1)

    ''' <summary>
    ''' Working copy of the attachments that the grid is bound to; every add, delete and description
    ''' edit happens here, and only btnOK_Click turns it back into _AllegatiList.
    ''' </summary>
    Private ReadOnly dtAllegati As New DataTable
    Private ReadOnly FunzioniFiles As New FunzioniComuni.GestioneFiles

    Private Sub Allegati_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        AddHandler btnAggiungi.Click, AddressOf btnAggiungi_Click
        AddHandler btnApri.Click, AddressOf btnApri_Click
        AddHandler btnElimina.Click, AddressOf btnElimina_Click
        AddHandler btnOK.Click, AddressOf btnOK_Click
        AddHandler btnAnnulla.Click, AddressOf btnAnnulla_Click

        With ConfigurazioniSoftware
            .DefinizioneObjStd(Me, "")
            Text = .DescrizioniInLingua(838) & " (" & .DescrizioniInLingua(.Constants.StandardDescriptions.Versione) & " " & .Constants.Application.Versione & ")"
        End With

        With txtMovimento
            .PosizioneRiga = 1
            .PosizioneColonna = 1
            .AutoSize = False
            .BackgroundStyle.Border = DevComponents.DotNetBar.eStyleBorderType.Solid
        End With
        Controls.Add(txtMovimento)

        dtAllegati.Columns.Add("Descrizione", GetType(String))
        dtAllegati.Columns.Add("FileName", GetType(String))
        For Each Allegato As AllegatoMovimentoClass In _AllegatiList
            dtAllegati.Rows.Add(Allegato.Descrizione, Allegato.FileName)
        Next

        With gridAllegati_colDescrizione
            .IndiceDescrizione = 28
            .DataField = "Descrizione"
            .MaxLength = 200
            ' Each column takes a fifth of the screen width, for example 384 pixels on a
            ' 1920-pixel-wide screen.
            .Width = CInt(My.Computer.Screen.Bounds.Width * 0.2)
            .Locked = Not CanEdit
        End With
        With gridAllegati_colFileName
            .IndiceDescrizione = 838
            .DataField = "FileName"
            .Width = CInt(My.Computer.Screen.Bounds.Width * 0.2)
            ' The file name is never editable, because it must keep matching the file copied into
            ' PercorsoFilesAllegati, which btnApri and btnElimina look up by that name.
            .Locked = True
        End With
        With gridAllegati
            .PosizioneRiga = 2
            .PosizioneColonna = 1
            .AllowAddNew = False
            .AllowDelete = False
            .MaxRow = 8
            .Columns.Add(gridAllegati_colDescrizione)
            .Columns.Add(gridAllegati_colFileName)
        End With
        Controls.Add(gridAllegati)
        gridAllegati.SetDataBinding(New DataView(dtAllegati), String.Empty, True)

        ' One row of buttons in their own panel; only Apri and Annulla stay enabled when the list is
        ' read-only.
        panelPulsanti.PosizioneRiga = 3
        Controls.Add(panelPulsanti)
        Dim Colonna As Integer = 1
        ' The buttons are placed left to right in this array's order, with Colonna going from 1 to
        ' 5.
        For Each Voce As (Pulsante As MyButton, Codice As Integer) In {(btnAggiungi, ConfigurazioniSoftware.Constants.Messages.AllegatiSearch), (btnApri, ConfigurazioniSoftware.Constants.Messages.AllegatiOpen),
                                                                         (btnElimina, ConfigurazioniSoftware.Constants.StandardDescriptions.Elimina), (btnOK, ConfigurazioniSoftware.Constants.StandardDescriptions.OK),
                                                                         (btnAnnulla, ConfigurazioniSoftware.Constants.StandardDescriptions.Annulla)}
            Voce.Pulsante.IndiceDescrizione = Voce.Codice
            Voce.Pulsante.PosizioneRiga = 1
            Voce.Pulsante.PosizioneColonna = Colonna
            ' With CanEdit True all five are enabled; with CanEdit False only btnApri and
            ' btnAnnulla stay enabled.
            Voce.Pulsante.Enabled = CanEdit OrElse Voce.Pulsante Is btnApri OrElse Voce.Pulsante Is btnAnnulla
            panelPulsanti.Controls.Add(Voce.Pulsante)
            Colonna += 1
        Next

        ConfigurazioniSoftware.ConfigurazioneStandardOggetti(Me, Nothing)

        ' These size adjustments read the bounds of the grid and panel, so they run after the
        ' standard configuration call above.
        panelPulsanti.Left = gridAllegati.Left
        txtMovimento.Width = gridAllegati.Width
        ' The form is as wide as the wider of grid and panel plus a margin, for example 800 plus
        ' 20 = 820 when the grid ends at 800, the panel at 600 and the factor is 1.
        Width = CInt(Math.Max(gridAllegati.Right, panelPulsanti.Right) + 20 * ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo)
        Height = CInt(panelPulsanti.Bottom + 45 * ConfigurazioniSoftware.Constants.Screen.Height_FattoreMoltiplicativo)
        CenterToScreen()
    End Sub

    ''' <summary>
    ''' The chosen file is copied into the archive's attachment folder; a name already there gets a
    ''' time stamp in front, so no attachment is overwritten.
    ''' </summary>
    Private Sub btnAggiungi_Click(ByVal sender As Object, ByVal e As EventArgs)
        Using Dialogo As New OpenFileDialog
            Dialogo.Title = ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.Messages.AllegatiSearch)
            If Dialogo.ShowDialog() = DialogResult.OK Then
                FunzioniFiles.Directory.Create(ConfigurazioniSoftware.PercorsoFilesAllegati)
                Dim NomeFile As String = IO.Path.GetFileName(Dialogo.FileName)
                ' Only the exact name is checked; a clash gives a 17-digit stamp plus an
                ' underscore in front, as in "yyyyMMddHHmmssfff_scontrino.pdf". The folder path is
                ' joined by plain concatenation, so it has to end with a separator.
                If IO.File.Exists(ConfigurazioniSoftware.PercorsoFilesAllegati & NomeFile) Then NomeFile = Now.ToString("yyyyMMddHHmmssfff") & "_" & NomeFile
                IO.File.Copy(Dialogo.FileName, ConfigurazioniSoftware.PercorsoFilesAllegati & NomeFile)
                ' The description starts as the original file name without extension, while
                ' FileName holds the name actually written, which may carry the stamp.
                dtAllegati.Rows.Add(IO.Path.GetFileNameWithoutExtension(Dialogo.FileName), NomeFile)
            End If
        End Using
    End Sub

    Private Sub btnApri_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Value is the file name of the grid's current row; nothing happens on an empty grid or a
        ' null cell.
        If gridAllegati.RowCount > 0 AndAlso gridAllegati_colFileName.Value IsNot DBNull.Value Then
            ' Backslashes in the stored path are turned into the platform's separator before the
            ' file is opened.
            Call New FunzioniComuni.GestioneWeb().ApriIndirizzo((ConfigurazioniSoftware.PercorsoFilesAllegati & gridAllegati_colFileName.Value.ToString).Replace("\"c, IO.Path.DirectorySeparatorChar))
        End If
    End Sub

    ''' <summary>
    ''' Only the list entry goes: the copied file stays, since the caller may still discard the edit.
    ''' </summary>
    Private Sub btnElimina_Click(ByVal sender As Object, ByVal e As EventArgs)
        If gridAllegati.RowCount > 0 Then
            ' The row is found by matching FileName against the current grid row, and the first
            ' match is removed.
            dtAllegati.Rows.Remove(dtAllegati.Rows.Cast(Of DataRow).First(Function(r) r("FileName").ToString = gridAllegati_colFileName.Value.ToString))
        End If
    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Commits any cell still being edited, so a description typed just before pressing OK
        ' reaches dtAllegati.
        gridAllegati.UpdateData()
        ' Builds new attachment objects from the table rows in grid order; an empty table gives an
        ' empty list, not Nothing.
        _AllegatiList = dtAllegati.Rows.Cast(Of DataRow).Select(Function(r) New AllegatoMovimentoClass With {.Descrizione = r("Descrizione").ToString, .FileName = r("FileName").ToString}).ToList
        bSeleziona = True
        Close()
    End Sub

    Private Sub btnAnnulla_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Closes with bSeleziona still False, so the caller keeps its own list, while files
        ' already copied by btnAggiungi_Click stay in the folder.
        Close()
    End Sub

End Class
