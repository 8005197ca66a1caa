Imports Configurazioni

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ParametriStampa
  Inherits Configurazioni.MyForm

  Private components As System.ComponentModel.IContainer

  Private ReadOnly panelFiltri As New MyPanel
  Private ReadOnly lblAnno As New MyLabel(1)
  Private ReadOnly lblMese As New MyLabel(1)
  Private ReadOnly cmbMese As New MyComboBox(1)
  Private ReadOnly txtAnno As New MyNumericBox
  Private ReadOnly panelParametri As New MyPanel
  Private ReadOnly lblColoreEntrateSaldo As New MyLabel(1)
  Private ReadOnly txtColoreEntrateSaldo As New MyLabel(1)
  Private ReadOnly btnColoreSfondoEntrateSaldo As New MyButton(1)
  Private ReadOnly btnColoreTestoEntrateSaldo As New MyButton(1)
  Private ReadOnly lblEntrateOrdinamento As New MyLabel(1)
  Private ReadOnly cmbEntrateOrdinamento As New MyComboBox(1)
  Private ReadOnly lblColoreSpeseSaldo As New MyLabel(1)
  Private ReadOnly txtColoreSpeseSaldo As New MyLabel(1)
  Private ReadOnly btnColoreSfondoSpeseSaldo As New MyButton(1)
  Private ReadOnly btnColoreTestoSpeseSaldo As New MyButton(1)
  Private ReadOnly lblSpeseOrdinamento As New MyLabel(1)
  Private ReadOnly cmbSpeseOrdinamento As New MyComboBox(1)
  Private ReadOnly btnOK As New MyButton(1)
  Private ReadOnly btnAnnulla As New MyButton(1)
  Private ReadOnly tlbStandard As New MyBubbleBar
  Private ReadOnly tlbBtnHelp As New MyBubbleBarButton

#Region " Codice generato da Progettazione Windows Form "

  <System.Diagnostics.DebuggerNonUserCode()> _
  Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
    Try
      If disposing Then
        If Not (components Is Nothing) Then components.Dispose()
      End If
    Finally
      MyBase.Dispose(disposing)
    End Try
  End Sub

  'Richiesto da Progettazione Windows Form
  'Può essere modificato in Progettazione Windows Form.
  'Non modificarlo nell'editor del codice sorgente.
  <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
    Me.components = New System.ComponentModel.Container
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.Text = "ParametriStampa"
  End Sub

#End Region

End Class
