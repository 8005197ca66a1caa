' Re-lays out the form's controls on every resize. The height is pinned to OriginalHeight. The
' width change is turned into a percentage that is passed to the ConfigurazioniSoftware scaling
' helpers, and each control is then placed and sized as a fraction of the current width. Layout
' runs left to right: each panel's width comes from the controls just placed inside it, and the
' next panel's position comes from that width, so the order of the steps matters.
Partial Public Class Gestione
    Inherits Configurazioni.MyForm

#Region "Form resize"

    Private Sub Form_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        ' Nothing happens while OriginalWidth is zero, which also keeps the division below from
        ' dividing by zero.
        If OriginalWidth = 0 Then Exit Sub

        Dim PercResize As Integer
        ' Resetting Height means only horizontal resizing changes the layout.
        Me.Height = OriginalHeight

        ' This is the shrink percentage. With OriginalWidth 1000 and Width 800 it gives
        ' 200/1000*100 = 20; widening to 1200 gives -20. CInt rounds to the nearest integer.
        PercResize = CInt((OriginalWidth - Me.Width) / OriginalWidth * 100)

        ConfigurazioniSoftware.ConfigurazioneStandardSingleObj(Me, Me.tlbStandard, Nothing, PercResize)
        ConfigurazioniSoftware.ConfigurazioneStandardOggettiChild(Me, Me.panelArchivio, Nothing, PercResize)
        ' The combo starts after its label with a gap of 1% of the form width, and its dropdown is
        ' twice the box width. At 1000 px the gap is 10, the box is 200 and the dropdown is 400.
        With Me.cmbArchivioCorrente
            .Left = Me.lblArchivioCorrente.Left + Me.lblArchivioCorrente.Width + CInt(Me.Width * 0.01)
            .DropDownWidth = CInt(Me.Width * 0.4)
            .Width = CInt(Me.Width * 0.2)
        End With
        ' The panel ends at the combo's right edge plus a margin equal to the label's left inset,
        ' so the padding is the same on both sides.
        Me.panelArchivio.Width = Me.cmbArchivioCorrente.Left + Me.cmbArchivioCorrente.Width + Me.lblArchivioCorrente.Left
        ' This placement depends on the panelArchivio width set on the line above.
        Me.panelFiltri.Left = Me.panelArchivio.Left + Me.panelArchivio.Width + CInt(Me.Width * 0.01)
        ConfigurazioniSoftware.ConfigurazioneStandardOggettiChild(Me, Me.panelFiltri, Nothing, PercResize)
        ' The filter controls are chained, each starting after the previous one's right edge with
        ' a 1.5% gap (15 px at 1000 px). These Left values are assigned after the helper call
        ' above.
        Me.btnPreviousMonth.Left = Me.lblMese.Left + Me.lblMese.Width + CInt(Me.Width * 0.015)
        Me.cmbMese.Left = Me.btnPreviousMonth.Left + Me.btnPreviousMonth.Width + CInt(Me.Width * 0.015)
        Me.btnNextMonth.Left = Me.cmbMese.Left + Me.cmbMese.Width + CInt(Me.Width * 0.015)
        Me.lblAnno.Left = Me.btnNextMonth.Left + Me.btnNextMonth.Width + CInt(Me.Width * 0.015)
        Me.cmbAnno.Left = Me.lblAnno.Left + Me.lblAnno.Width + CInt(Me.Width * 0.015)
        Me.panelFiltri.Width = Me.cmbAnno.Left + Me.cmbAnno.Width + Me.lblMese.Left

        Me.btnVisualizza.Left = Me.panelFiltri.Left + Me.panelFiltri.Width + CInt(Me.Width * 0.015)
        Me.btnVisualizza.Width = CInt(Me.Width * 0.15)


        ' The ten column fractions add up to 0.875, so the columns take 87.5% of the form width.
        ' The gridGestione columns below add up to the same total.
        Me.gridEntrate_colLock.Width = CInt(Me.Width * 0.02)
        Me.gridEntrate_colGiorno.Width = CInt(Me.Width * 0.07)
        Me.gridEntrate_colEntrata.Width = CInt(Me.Width * 0.2)
        Me.gridEntrate_colCategoria.Width = CInt(Me.Width * 0.2)
        Me.gridEntrate_colPreventivo.Width = CInt(Me.Width * 0.1)
        Me.gridEntrate_colPreventivoToConsuntivo.Width = CInt(Me.Width * 0.025)
        Me.gridEntrate_colConsuntivo.Width = CInt(Me.Width * 0.1)
        Me.gridEntrate_colIsIncassata.Width = CInt(Me.Width * 0.1)
        Me.gridEntrate_colAllegatiBtn.Width = CInt(Me.Width * 0.03)
        Me.gridEntrate_colDeleteRow.Width = CInt(Me.Width * 0.03)
        ConfigurazioniSoftware.ConfigurazioneStandardSingleObj(Me, Me.gridEntrate, Nothing, PercResize)
        ' The panel wraps the grid with the grid's left offset as a margin on both sides, using
        ' the grid width as it stands after the helper call.
        Me.panelEntrate.Width = Me.gridEntrate.Width + (Me.gridEntrate.Left * 2)

        ' These two columns copy the gridEntrate widths so the two grids line up.
        Me.gridGestione_colLock.Width = Me.gridEntrate_colLock.Width
        Me.gridGestione_colGiorno.Width = Me.gridEntrate_colGiorno.Width
        Me.gridGestione_colPreventivo.Width = CInt(Me.Width * 0.1)
        Me.gridGestione_colPreventivoToConsuntivo.Width = CInt(Me.Width * 0.025)
        Me.gridGestione_colConsuntivo.Width = CInt(Me.Width * 0.1)
        Me.gridGestione_colPagato.Width = CInt(Me.Width * 0.1)
        Me.gridGestione_colAllegatiBtn.Width = CInt(Me.Width * 0.03)
        Me.gridGestione_colDeleteRow.Width = CInt(Me.Width * 0.03)
        Me.gridGestione_colSpesa.Width = CInt(Me.Width * 0.2)
        Me.gridGestione_colCategoria.Width = CInt(Me.Width * 0.2)
        ConfigurazioniSoftware.ConfigurazioneStandardSingleObj(Me, Me.gridGestione, Nothing, PercResize)
        Me.panelSpese.Width = Me.gridGestione.Width + (Me.gridGestione.Left * 2)

        ConfigurazioniSoftware.ConfigurazioneStandardOggettiChild(Me, Me.panelEntrateTotali, Nothing, PercResize)
        ConfigurazioniSoftware.ConfigurazioneStandardOggettiChild(Me, Me.panelSpeseTotali, Nothing, PercResize)
        ConfigurazioniSoftware.ConfigurazioneStandardOggettiChild(Me, Me.panelSituazioneAnnuale, Nothing, PercResize)
        ConfigurazioniSoftware.ConfigurazioneStandardOggettiChild(Me, Me.panelSituazioneMensile, Nothing, PercResize)
        ' Every total text box gets 7.5% of the form width, which is 75 px at 1000 px.
        Dim myWidth As Integer = CInt(Me.Width * 0.075)
        Me.txtTotaleEntrate.Width = myWidth
        Me.txtTotaleEntrateAnnuali.Width = myWidth
        Me.txtSituazioneMensile.Width = myWidth
        Me.txtSituazioneMensileReale.Width = myWidth
        Me.txtTotaleIncassatoAnnuale.Width = myWidth
        Me.txtTotaleIncassato.Width = myWidth
        Me.txtTotaleSpeseAnnuali.Width = myWidth
        Me.txtTotalePagatoAnnuale.Width = myWidth
        Me.txtSituazioneAnnuale.Width = myWidth
        Me.txtSituazioneAnnualeReale.Width = myWidth
        Me.txtSituazioneAttualeReale.Width = myWidth
        Me.txtTotaleMensile.Width = myWidth
        Me.txtTotalePagato.Width = myWidth
        ' Panel widths are computed only after the text box widths above have been set.
        Me.panelSituazioneMensile.Width = Me.txtSituazioneMensile.Left + Me.txtSituazioneMensile.Width + Me.lblSituazioneMensile.Left
        Me.panelSituazioneAnnuale.Width = Me.txtSituazioneAnnualeReale.Left + Me.txtSituazioneAnnualeReale.Width + Me.lblSituazioneAnnualeReale.Left
        Me.panelSituazioneMensile.Left = Me.panelSpese.Left + Me.panelSpese.Width - Me.panelSituazioneMensile.Width
        Me.panelEntrateTotali.Width = Me.txtTotaleEntrateAnnuali.Left + Me.txtTotaleEntrateAnnuali.Width + Me.lblTotaleEntrateAnnuali.Left
        Me.panelSpeseTotali.Width = Me.txtTotaleSpeseAnnuali.Left + Me.txtTotaleSpeseAnnuali.Width + Me.lblTotaleSpeseAnnuali.Left
        Me.panelEntrateMensili.Width = Me.txtTotaleEntrate.Left + Me.txtTotaleEntrate.Width + Me.lblTotaleEntrate.Left

        ' The monthly panel is right-aligned to the grid and the totals panel is left-aligned to
        ' it.
        Me.panelEntrateMensili.Left = Me.gridEntrate.Left + Me.gridEntrate.Width - Me.panelEntrateMensili.Width
        Me.panelEntrateTotali.Left = Me.gridEntrate.Left

        Me.panelSpeseMensili.Width = Me.txtTotaleMensile.Left + Me.txtTotaleMensile.Width + Me.lblTotaleMensile.Left
        Me.panelSpeseMensili.Left = Me.gridGestione.Left + Me.gridGestione.Width - Me.panelSpeseMensili.Width
        Me.panelSpeseTotali.Left = Me.gridGestione.Left
        Me.tlbStandard.lblOrologio.Left = Me.Width - Me.tlbStandard.lblOrologio.Width
        ' btnAnnulla is right-aligned with panelSpese, and btnAltriSaldi is placed to its left
        ' with a 1% gap, so btnAnnulla must be positioned first.
        Me.btnAnnulla.Left = Me.panelSpese.Left + Me.panelSpese.Width - Me.btnAnnulla.Width
        Me.btnAltriSaldi.Left = Me.btnAnnulla.Left - Me.btnAltriSaldi.Width - CInt(Me.Width * 0.01)
    End Sub

#End Region

End Class
