Imports Configurazioni

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class InserimentoRapido
    Inherits Configurazioni.MyForm

    'Form esegue l'override del metodo Dispose per pulire l'elenco dei componenti.
    <System.Diagnostics.DebuggerNonUserCode()> _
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
    'Non modificarla nell'editor del codice.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Text = "InserimentoRapido"
    End Sub

    Private ReadOnly lblMovimentoTipo As New Configurazioni.MyLabel(1)
    Private ReadOnly cmbMovimentoTipo As New Configurazioni.MyComboBox(1)

    Private ReadOnly panelArchivio As New Configurazioni.MyPanel
    Private ReadOnly lblArchivioCorrente As New Configurazioni.MyLabel(1)
    Private ReadOnly cmbArchivioCorrente As New Configurazioni.MyComboBox(1)

    Private ReadOnly panelMovimentoTipo As New Configurazioni.MyPanel
    Private ReadOnly panelGestione As New Configurazioni.MyPanel
    Private ReadOnly lblTipo As New Configurazioni.MyLabel(1)
    Private ReadOnly lblData As New Configurazioni.MyLabel(1)
    Private ReadOnly cmbTipo As New Configurazioni.MyComboBox(1)
    Private ReadOnly txtData As New Configurazioni.MyDateBox
    Private ReadOnly lblDescrizione As New Configurazioni.MyLabel(1)
    Private ReadOnly lblImporto As New Configurazioni.MyLabel(1)
    Private ReadOnly cmbDescrizione As New Configurazioni.MyComboBox(1)
    Private ReadOnly lblCategoria As New Configurazioni.MyLabel(1)
    Private ReadOnly cmbCategoria As New Configurazioni.MyComboBox(1)
    Private ReadOnly txtImporto As New Configurazioni.MyNumericBox
    Private ReadOnly lblPagateIncassate As New Configurazioni.MyLabel(1)
    Private ReadOnly lblPagateIncassate2 As New Configurazioni.MyLabel(1)
    Private ReadOnly chkPagateIncassate As New Configurazioni.MyCheckBox
    Private ReadOnly chkPagateIncassate2 As New Configurazioni.MyCheckBox

    Private ReadOnly lblTipo2 As New Configurazioni.MyLabel(1)
    Private ReadOnly txtTipo2 As New Configurazioni.MyLabel(1)
    Private ReadOnly lblArchivio2 As New Configurazioni.MyLabel(1)
    Private ReadOnly cmbArchivio2 As New Configurazioni.MyComboBox(1)

    Private ReadOnly tlbStandard As New Configurazioni.MyBubbleBar
    Private ReadOnly tlbBtnHelp As New Configurazioni.MyBubbleBarButton
    Private ReadOnly tlbBtnHome As New Configurazioni.MyBubbleBarButton
    Private ReadOnly tlbBtnSalva As New Configurazioni.MyBubbleBarButton
    Private ReadOnly tlbBtnAllegati As New Configurazioni.MyBubbleBarButton
    Private ReadOnly btnAnnulla As New Configurazioni.MyButton(1)
End Class
