Imports Configurazioni

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class Spese
    Inherits MyForm

    'Form esegue l'override del metodo Dispose per pulire l'elenco dei componenti.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Richiesto da Progettazione Windows Form
    Private components As System.ComponentModel.IContainer

    'NOTA: la procedura che segue è richiesta da Progettazione Windows Form
    'Può essere modificata in Progettazione Windows Form.  
    'Non modificarla mediante l'editor del codice.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Text = "Spese"
    End Sub

    Private ReadOnly panelLimiti As MyPanel
    Private ReadOnly panelLimiti_lblMeseDal As MyLabel
    Private ReadOnly panelLimiti_lblAnnoDal As MyLabel
    Private ReadOnly panelLimiti_lblMeseAl As MyLabel
    Private ReadOnly panelLimiti_lblAnnoAl As MyLabel
    Private ReadOnly panelLimiti_cmbMeseDal As MyComboBox
    Private ReadOnly panelLimiti_cmbMeseAl As MyComboBox
    Private ReadOnly panelLimiti_cmbAnnoDal As MyComboBox
    Private ReadOnly panelLimiti_cmbAnnoAl As MyComboBox
    Private ReadOnly panelLimiti_lblTipo As MyLabel
    Private WithEvents panelLimiti_cmbTipo As MyComboBox
    Private ReadOnly panelLimiti_lblSpesaEntrata As MyLabel
    Private ReadOnly panelLimiti_cmbSpesa As MyComboBox
    Private ReadOnly panelLimiti_cmbEntrata As MyComboBox
    Private ReadOnly panelLimiti_lblCategoria As MyLabel
    Private ReadOnly panelLimiti_cmbCategoria As MyComboBox
    Private ReadOnly panelLimiti_lblSpeseNonPagate As MyLabel
    Private ReadOnly panelLimiti_chkSpeseNonPagate As MyCheckBox
    Private ReadOnly btnVisualizza As MyButton
    Private ReadOnly btnAnnulla As MyButton
    Private ReadOnly gridVisualizza As MyDataGrid
    Private ReadOnly gridVisualizza_colData As MyDataGridNumericColumn
    Private ReadOnly gridVisualizza_colMovimentoDescrizione As MyDataGridTextColumn
    Private ReadOnly gridVisualizza_colConsuntivo As MyDataGridNumericColumn
    Private ReadOnly gridVisualizza_colProgressivo As MyDataGridNumericColumn
    Private ReadOnly gridVisualizza_colPagatoIncassato As MyDataGridCheckBoxColumn
    Private ReadOnly gridVisualizza_colAllegati As MyDataGridTextColumn
    Private ReadOnly gridVisualizza_colAllegatiBtn As MyDataGridTextColumn
    Private ReadOnly vItemHasAllegati As C1.Win.C1TrueDBGrid.ValueItem
    Private ReadOnly vItemNoAllegati As C1.Win.C1TrueDBGrid.ValueItem

    Private ReadOnly tlbStandard As MyBubbleBar
    Private ReadOnly tlbBtnVideo As MyBubbleBarButton
    Private ReadOnly tlbBtnStampa As MyBubbleBarButton
    Private ReadOnly tlbBtnExcel As MyBubbleBarButton
    Private ReadOnly tlbBtnHelp As MyBubbleBarButton
    Private ReadOnly tlbBtnHome As MyBubbleBarButton

End Class
