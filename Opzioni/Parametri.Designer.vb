<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Parametri
    Inherits Configurazioni.MyForm

#Region "Componenti automatici"

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.SuspendLayout()
        '
        'Parametri
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(292, 266)
        Me.Name = "Parametri"
        Me.Text = "Parametri"
        Me.ResumeLayout(False)

    End Sub

#End Region

#Region "Oggetti"

    'area generale
    Private ReadOnly lblLingua As New Configurazioni.MyLabel(1)
    Private ReadOnly cmbLingua As New Configurazioni.MyComboBox(1)
    Private ReadOnly panelValuta As New Configurazioni.MyPanel
    Private ReadOnly lblValuta As New Configurazioni.MyLabel(1)
    Private ReadOnly lblDecimali As New Configurazioni.MyLabel(1)
    Private ReadOnly txtValuta As New Configurazioni.MyTextBox(1)
    Private ReadOnly txtDecimali As New Configurazioni.MyNumericBox
    Private ReadOnly panelGiorniGiallo As New Configurazioni.MyPanel
    Private ReadOnly panelGiorniRosso As New Configurazioni.MyPanel
    Private ReadOnly lblGiorniGiallo1 As New Configurazioni.MyLabel(1)
    Private ReadOnly lblGiorniGiallo2 As New Configurazioni.MyLabel(1)
    Private ReadOnly lblGiorniRosso1 As New Configurazioni.MyLabel(1)
    Private ReadOnly lblGiorniRosso2 As New Configurazioni.MyLabel(1)
    Private ReadOnly picGiorniGiallo As New PictureBox
    Private ReadOnly picGiorniRosso As New PictureBox
    Private ReadOnly txtGiorniGiallo As New Configurazioni.MyNumericBox
    Private ReadOnly txtGiorniRosso As New Configurazioni.MyNumericBox

    'area Excel
    Private ReadOnly panelExcel As New Configurazioni.MyPanel
    Private ReadOnly lblExcel_BordiColore As New Configurazioni.MyLabel(1)
    Private ReadOnly txtExcel_BordiColore As New Configurazioni.MyLabel(1)
    Private ReadOnly btnExcel_BordiColore As New Configurazioni.MyButton(1)

    'area categorie
    Private ReadOnly panelCategorie As New Configurazioni.MyPanel
    Private ReadOnly lblCategorieDefault As New Configurazioni.MyLabel(1)
    Private ReadOnly lblDescrizioniForCategoria As New Configurazioni.MyLabel(1)
    Private ReadOnly chkCategorieDefault As New Configurazioni.MyCheckBox
    Private ReadOnly chkDescrizioniForCategoria As New Configurazioni.MyCheckBox

    'area password
    Private ReadOnly panelPassword As New Configurazioni.MyPanel
    Private ReadOnly chkPasswordAbilita As New Configurazioni.MyCheckBox
    Private ReadOnly lblPasswordAbilita As New Configurazioni.MyLabel(1)
    Private ReadOnly lblPassword As New Configurazioni.MyLabel(1)
    Private ReadOnly lblPasswordConferma As New Configurazioni.MyLabel(1)
    Private ReadOnly txtPassword As New Configurazioni.MyTextBox(1)
    Private ReadOnly txtPasswordConferma As New Configurazioni.MyTextBox(1)

    'area entrate e spese di default incassate o pagate
    Private ReadOnly panelDefaultIncassatePagate As New Configurazioni.MyPanel
    Private ReadOnly lblEntrateDefaultIncassate As New Configurazioni.MyLabel(1)
    Private ReadOnly lblSpeseDefaultPagate As New Configurazioni.MyLabel(1)
    Private ReadOnly chkEntrateDefaultIncassate As New Configurazioni.MyCheckBox
    Private ReadOnly chkSpeseDefaultPagate As New Configurazioni.MyCheckBox

    'bottoni
    Private ReadOnly btnOK As New Configurazioni.MyButton(1)
    Private ReadOnly btnAnnulla As New Configurazioni.MyButton(1)

    'tool bar
    Private ReadOnly tlbStandard As New Configurazioni.MyBubbleBar
    Private ReadOnly tlbBtnHelp As New Configurazioni.MyBubbleBarButton

#End Region

End Class
