' Declares the form class that Gestione builds: its constructor, disposal, an empty designer
' setup, and the full set of fields it works with. Every panel, label, combo box, button, grid
' column, toolbar button, table and helper is created by a field initializer. In VB these run
' after the base constructor and before the rest of New, so they exist before InitializeComponent.
' The same instance fields hold the shared state: filter values, flags, two DataTable/DataView
' pairs and the grid ValueItems. The only public member is the ConfigurazioniSoftware property, a
' plain pass-through to its backing field.
Imports FunzioniComuni.FormattaStringhe
Imports FunzioniComuni.GestioneFiles

Imports System.Resources

Imports C1.Win.C1TrueDBGrid

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class Gestione
    Inherits Configurazioni.MyForm

    ''' <summary>
    ''' By the time this body runs, every ReadOnly control and helper below has already been built
    ''' by its field initializer, so InitializeComponent only needs to create the components
    ''' container and set basic form properties.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    'Form esegue l'override del metodo Dispose per pulire l'elenco dei componenti.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' components is assigned only inside InitializeComponent, so it can still be Nothing if
        ' construction failed early; the check avoids a NullReferenceException there, and skipping
        ' it when disposing is False keeps finalizer-time cleanup away from managed objects.
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        ' Called in every case, so the base MyForm still releases its own resources even when
        ' there is no container to dispose.
        MyBase.Dispose(disposing)
    End Sub

    'Richiesto da Progettazione Windows Form
    Private components As System.ComponentModel.IContainer

    'NOTA: la procedura che segue è richiesta da Progettazione Windows Form
    'Può non essere modificata in Progettazione Windows Form.  
    'Non modificarla mediante l'editor del codice.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Text = "Gestione"
    End Sub

#Region "Proprietà"
    ''' <summary>
    ''' Backing field for the ConfigurazioniSoftware property; it stays Nothing until a caller
    ''' assigns the property.
    ''' </summary>
    Private _ConfigurazioniSoftware As Configurazioni.ConfigurazioniSoftware

    ''' <summary>
    ''' Helper instances are created once per form; ReadOnly only fixes the reference, so the
    ''' objects themselves can still change state.
    ''' </summary>
    Private ReadOnly FunzioniStringhe As FunzioniComuni.FormattaStringhe = New FunzioniComuni.FormattaStringhe
    Private ReadOnly FunzioniFiles As FunzioniComuni.GestioneFiles = New FunzioniComuni.GestioneFiles

#Region "Proprietà grafiche"
#Region "Pannello archivio"
    ''' <summary>
    ''' Controls of the archive panel; created together with the form instance rather than in
    ''' InitializeComponent.
    ''' </summary>
    Private ReadOnly panelArchivio As Configurazioni.MyPanel = New Configurazioni.MyPanel
    ''' <summary>
    ''' Every MyLabel, MyComboBox and MyButton in this class is constructed with the same argument
    ''' 1.0, while MyPanel takes none.
    ''' </summary>
    Private ReadOnly lblArchivioCorrente As Configurazioni.MyLabel = New Configurazioni.MyLabel(1.0)
    Private ReadOnly cmbArchivioCorrente As Configurazioni.MyComboBox = New Configurazioni.MyComboBox(1.0)
#End Region

#Region "Pannello filtri"
    Private ReadOnly panelFiltri As Configurazioni.MyPanel = New Configurazioni.MyPanel
    Private ReadOnly lblAnno As Configurazioni.MyLabel = New Configurazioni.MyLabel(1.0)
    Private ReadOnly lblMese As Configurazioni.MyLabel = New Configurazioni.MyLabel(1.0)
    ''' <summary>
    ''' Month filter: cmbMese works together with the previous/next buttons declared next to it, and
    ''' cmbAnno holds the year.
    ''' </summary>
    Private ReadOnly cmbMese As Configurazioni.MyComboBox = New Configurazioni.MyComboBox(1.0)
    Private ReadOnly btnPreviousMonth As Configurazioni.MyButton = New Configurazioni.MyButton(1.0)
    Private ReadOnly btnNextMonth As Configurazioni.MyButton = New Configurazioni.MyButton(1.0)
    Private ReadOnly cmbAnno As Configurazioni.MyComboBox = New Configurazioni.MyComboBox(1.0)
#End Region

#Region "Pannello situazione annuale e situazione mensile"
    ''' <summary>
    ''' Four panels whose names split the figures into monthly and total groups, for income and for
    ''' expenses.
    ''' </summary>
    Private ReadOnly panelEntrateMensili As Configurazioni.MyPanel = New Configurazioni.MyPanel
    Private ReadOnly panelSpeseMensili As Configurazioni.MyPanel = New Configurazioni.MyPanel
    Private ReadOnly panelEntrateTotali As Configurazioni.MyPanel = New Configurazioni.MyPanel
    Private ReadOnly panelSpeseTotali As Configurazioni.MyPanel = New Configurazioni.MyPanel

    Private ReadOnly panelSituazioneAnnuale As Configurazioni.MyPanel = New Configurazioni.MyPanel
    Private ReadOnly panelSituazioneMensile As Configurazioni.MyPanel = New Configurazioni.MyPanel
    ''' <summary>
    ''' Controls come in lbl/txt pairs, a caption and the label that carries its value; the txt
    ''' members are MyLabel instances too, not input boxes.
    ''' </summary>
    Private ReadOnly lblTotaleEntrateAnnuali As Configurazioni.MyLabel = New Configurazioni.MyLabel(1.0)
    Private ReadOnly txtTotaleEntrateAnnuali As Configurazioni.MyLabel = New Configurazioni.MyLabel(1.0)
    Private ReadOnly lblTotaleIncassatoAnnuale As Configurazioni.MyLabel = New Configurazioni.MyLabel(1.0)
    Private ReadOnly txtTotaleIncassatoAnnuale As Configurazioni.MyLabel = New Configurazioni.MyLabel(1.0)
    Private ReadOnly lblTotaleSpeseAnnuali As Configurazioni.MyLabel = New Configurazioni.MyLabel(1.0)
    Private ReadOnly txtTotaleSpeseAnnuali As Configurazioni.MyLabel = New Configurazioni.MyLabel(1.0)
    Private ReadOnly lblTotalePagatoAnnuale As Configurazioni.MyLabel = New Configurazioni.MyLabel(1.0)
    Private ReadOnly txtTotalePagatoAnnuale As Configurazioni.MyLabel = New Configurazioni.MyLabel(1.0)
    Private ReadOnly lblSituazioneAnnuale As Configurazioni.MyLabel = New Configurazioni.MyLabel(1.0)
    Private ReadOnly txtSituazioneAnnuale As Configurazioni.MyLabel = New Configurazioni.MyLabel(1.0)
    Private ReadOnly lblSituazioneAnnualeReale As Configurazioni.MyLabel = New Configurazioni.MyLabel(1.0)
    Private ReadOnly txtSituazioneAnnualeReale As Configurazioni.MyLabel = New Configurazioni.MyLabel(1.0)
    Private ReadOnly lblSituazioneAttualeReale As Configurazioni.MyLabel = New Configurazioni.MyLabel(1.0)
    Private ReadOnly txtSituazioneAttualeReale As Configurazioni.MyLabel = New Configurazioni.MyLabel(1.0)

    ''' <summary>
    ''' Same lbl/txt pairing for the monthly figures, mirroring the annual block above.
    ''' </summary>
    Private ReadOnly lblTotaleEntrate As Configurazioni.MyLabel = New Configurazioni.MyLabel(1.0)
    Private ReadOnly txtTotaleEntrate As Configurazioni.MyLabel = New Configurazioni.MyLabel(1.0)
    Private ReadOnly lblTotaleIncassato As Configurazioni.MyLabel = New Configurazioni.MyLabel(1.0)
    Private ReadOnly txtTotaleIncassato As Configurazioni.MyLabel = New Configurazioni.MyLabel(1.0)
    Private ReadOnly lblTotaleMensile As Configurazioni.MyLabel = New Configurazioni.MyLabel(1.0)
    Private ReadOnly txtTotaleMensile As Configurazioni.MyLabel = New Configurazioni.MyLabel(1.0)
    Private ReadOnly lblTotalePagato As Configurazioni.MyLabel = New Configurazioni.MyLabel(1.0)
    Private ReadOnly txtTotalePagato As Configurazioni.MyLabel = New Configurazioni.MyLabel(1.0)
    Private ReadOnly lblSituazioneMensile As Configurazioni.MyLabel = New Configurazioni.MyLabel(1.0)
    Private ReadOnly txtSituazioneMensile As Configurazioni.MyLabel = New Configurazioni.MyLabel(1.0)
    Private ReadOnly lblSituazioneMensileReale As Configurazioni.MyLabel = New Configurazioni.MyLabel(1.0)
    Private ReadOnly txtSituazioneMensileReale As Configurazioni.MyLabel = New Configurazioni.MyLabel(1.0)
#End Region

    ''' <summary>
    ''' Stand-alone buttons outside the panels.
    ''' </summary>
    Private ReadOnly btnVisualizza As Configurazioni.MyButton = New Configurazioni.MyButton(1.0)
    Private ReadOnly btnAnnulla As Configurazioni.MyButton = New Configurazioni.MyButton(1.0)
    Private ReadOnly btnAltriSaldi As Configurazioni.MyButton = New Configurazioni.MyButton(1.0)

#Region "Griglia spese"
    Private ReadOnly panelSpese As Configurazioni.MyPanel = New Configurazioni.MyPanel
    Private ReadOnly lblSpese As Configurazioni.MyLabel = New Configurazioni.MyLabel(1.0)
    ''' <summary>
    ''' The grid named for expenses has 14 column fields: text, numeric, checkbox and one delete-row
    ''' column, each a separate instance owned by this grid.
    ''' </summary>
    Private ReadOnly gridGestione As Configurazioni.MyDataGrid = New Configurazioni.MyDataGrid
    Private ReadOnly gridGestione_colLock As Configurazioni.MyDataGridTextColumn = New Configurazioni.MyDataGridTextColumn
    Private ReadOnly gridGestione_colGiorno As Configurazioni.MyDataGridNumericColumn = New Configurazioni.MyDataGridNumericColumn
    Private ReadOnly gridGestione_colCodice As Configurazioni.MyDataGridNumericColumn = New Configurazioni.MyDataGridNumericColumn
    Private ReadOnly gridGestione_colSpesa As Configurazioni.MyDataGridTextColumn = New Configurazioni.MyDataGridTextColumn
    Private ReadOnly gridGestione_colCategoria As Configurazioni.MyDataGridTextColumn = New Configurazioni.MyDataGridTextColumn
    Private ReadOnly gridGestione_colPreventivo As Configurazioni.MyDataGridNumericColumn = New Configurazioni.MyDataGridNumericColumn
    Private ReadOnly gridGestione_colConsuntivo As Configurazioni.MyDataGridNumericColumn = New Configurazioni.MyDataGridNumericColumn
    Private ReadOnly gridGestione_colPreventivoToConsuntivo As Configurazioni.MyDataGridTextColumn = New Configurazioni.MyDataGridTextColumn
    Private ReadOnly gridGestione_colPagato As Configurazioni.MyDataGridCheckBoxColumn = New Configurazioni.MyDataGridCheckBoxColumn
    Private ReadOnly gridGestione_colAllegati As Configurazioni.MyDataGridTextColumn = New Configurazioni.MyDataGridTextColumn
    Private ReadOnly gridGestione_colAllegatiBtn As Configurazioni.MyDataGridTextColumn = New Configurazioni.MyDataGridTextColumn
    Private ReadOnly gridGestione_colDeleteRow As Configurazioni.MyDataGridDeleteRowColumn = New Configurazioni.MyDataGridDeleteRowColumn
    ''' <summary>
    ''' Two checkbox columns sit after the delete-row column here, while in the income grid the
    ''' delete-row column is declared last; declaration order says nothing about display order.
    ''' </summary>
    Private ReadOnly gridGestione_colElimina As Configurazioni.MyDataGridCheckBoxColumn = New Configurazioni.MyDataGridCheckBoxColumn
    Private ReadOnly gridGestione_colLastRow As Configurazioni.MyDataGridCheckBoxColumn = New Configurazioni.MyDataGridCheckBoxColumn
#End Region

#Region "Griglia entrate"
    Private ReadOnly panelEntrate As Configurazioni.MyPanel = New Configurazioni.MyPanel
    Private ReadOnly lblEntrate As Configurazioni.MyLabel = New Configurazioni.MyLabel(1.0)
    ''' <summary>
    ''' The income grid mirrors the one above with 13 columns: it has no colCodice, uses colEntrata
    ''' in place of colSpesa and colIsIncassata in place of colPagato.
    ''' </summary>
    Private ReadOnly gridEntrate As Configurazioni.MyDataGrid = New Configurazioni.MyDataGrid
    Private ReadOnly gridEntrate_colLock As Configurazioni.MyDataGridTextColumn = New Configurazioni.MyDataGridTextColumn
    Private ReadOnly gridEntrate_colGiorno As Configurazioni.MyDataGridNumericColumn = New Configurazioni.MyDataGridNumericColumn
    Private ReadOnly gridEntrate_colEntrata As Configurazioni.MyDataGridTextColumn = New Configurazioni.MyDataGridTextColumn
    Private ReadOnly gridEntrate_colCategoria As Configurazioni.MyDataGridTextColumn = New Configurazioni.MyDataGridTextColumn
    Private ReadOnly gridEntrate_colPreventivo As Configurazioni.MyDataGridNumericColumn = New Configurazioni.MyDataGridNumericColumn
    Private ReadOnly gridEntrate_colConsuntivo As Configurazioni.MyDataGridNumericColumn = New Configurazioni.MyDataGridNumericColumn
    Private ReadOnly gridEntrate_colPreventivoToConsuntivo As Configurazioni.MyDataGridTextColumn = New Configurazioni.MyDataGridTextColumn
    Private ReadOnly gridEntrate_colIsIncassata As Configurazioni.MyDataGridCheckBoxColumn = New Configurazioni.MyDataGridCheckBoxColumn
    Private ReadOnly gridEntrate_colAllegati As Configurazioni.MyDataGridTextColumn = New Configurazioni.MyDataGridTextColumn
    Private ReadOnly gridEntrate_colAllegatiBtn As Configurazioni.MyDataGridTextColumn = New Configurazioni.MyDataGridTextColumn
    Private ReadOnly gridEntrate_colElimina As Configurazioni.MyDataGridCheckBoxColumn = New Configurazioni.MyDataGridCheckBoxColumn
    Private ReadOnly gridEntrate_colLastRow As Configurazioni.MyDataGridCheckBoxColumn = New Configurazioni.MyDataGridCheckBoxColumn
    Private ReadOnly gridEntrate_colDeleteRow As Configurazioni.MyDataGridDeleteRowColumn = New Configurazioni.MyDataGridDeleteRowColumn
#End Region

#Region "ToolBar"
    ''' <summary>
    ''' Toolbar with eight buttons, each a separate MyBubbleBarButton instance.
    ''' </summary>
    Private ReadOnly tlbStandard As Configurazioni.MyBubbleBar = New Configurazioni.MyBubbleBar
    Private ReadOnly tlbBtnSalva As Configurazioni.MyBubbleBarButton = New Configurazioni.MyBubbleBarButton
    Private ReadOnly tlbBtnAbbandona As Configurazioni.MyBubbleBarButton = New Configurazioni.MyBubbleBarButton
    Private ReadOnly tlbBtnVideo As Configurazioni.MyBubbleBarButton = New Configurazioni.MyBubbleBarButton
    Private ReadOnly tlbBtnStampa As Configurazioni.MyBubbleBarButton = New Configurazioni.MyBubbleBarButton
    Private ReadOnly tlbBtnOpzioni As Configurazioni.MyBubbleBarButton = New Configurazioni.MyBubbleBarButton
    Private ReadOnly tlbBtnExcel As Configurazioni.MyBubbleBarButton = New Configurazioni.MyBubbleBarButton
    Private ReadOnly tlbBtnHelp As Configurazioni.MyBubbleBarButton = New Configurazioni.MyBubbleBarButton
    Private ReadOnly tlbBtnHome As Configurazioni.MyBubbleBarButton = New Configurazioni.MyBubbleBarButton
#End Region

#End Region

#Region "Proprietà dataset"
    ''' <summary>
    ''' The tables are ReadOnly but the views are not, so a view can be swapped for a new DataView
    ''' over the same table object; a DataView built with the empty constructor has no Table until
    ''' one is assigned.
    ''' </summary>
    Private ReadOnly dtGestione As DataTable = New DataTable
    Private dvGestione As DataView = New DataView

    Private ReadOnly dtEntrate As DataTable = New DataTable
    Private dvEntrate As DataView = New DataView
#End Region

#Region "Proprietà Filtri"
    ''' <summary>
    ''' Year is held as a string and month as an integer; 0 is outside the 1 to 12 month range, so
    ''' the starting value cannot be mistaken for a real month. DayLast has no initializer and so
    ''' starts at 0 as well.
    ''' </summary>
    Private AnnoConsiderato As String = String.Empty
    ''' <summary>
    ''' MeseOld keeps a second month value next to MeseConsiderato, both starting at 0.
    ''' </summary>
    Private MeseOld As Integer = 0
    Private MeseConsiderato As Integer = 0
    Private DayLast As Integer
#End Region

#Region "Proprietà valori griglie"
    ''' <summary>
    ''' Flag that starts as True.
    ''' </summary>
    Private bAccettaInput As Boolean = True

    ''' <summary>
    ''' Four helper objects from Configurazioni, one each for expenses, income and their two
    ''' category sets, each created once with the form.
    ''' </summary>
    Private ReadOnly GestioneSpeseUtilizzate As Configurazioni.SpeseUtilizzate = New Configurazioni.SpeseUtilizzate
    Private ReadOnly GestioneEntrateUtilizzate As Configurazioni.EntrateUtilizzate = New Configurazioni.EntrateUtilizzate
    Private ReadOnly GestioneCategorieSpeseUtilizzate As Configurazioni.CategorieSpeseUtilizzate = New Configurazioni.CategorieSpeseUtilizzate
    Private ReadOnly GestioneCategorieEntrateUtilizzate As Configurazioni.CategorieEntrateUtilizzate = New Configurazioni.CategorieEntrateUtilizzate
#End Region

#Region "Proprietà varie"
    ''' <summary>
    ''' Flag that starts as False when the form is built.
    ''' </summary>
    Private bModifica As Boolean = False
#End Region

#Region "dichiarazione Value items"
    ''' <summary>
    ''' C1TrueDBGrid ValueItem objects, which pair a stored cell value with what the grid displays;
    ''' most are declared in opposite pairs (True/False, Lock/NoLock, Imposta/NoImposta,
    ''' HasAllegati/NoAllegati), plus vItemNoImg on its own.
    ''' </summary>
    Private ReadOnly vItemNoImg As ValueItem = New ValueItem
    Private ReadOnly vItemTrue As ValueItem = New ValueItem
    Private ReadOnly vItemFalse As ValueItem = New ValueItem
    Private ReadOnly vItemNoLock As ValueItem = New ValueItem
    Private ReadOnly vItemLock As ValueItem = New ValueItem
    Private ReadOnly vItemImposta As ValueItem = New ValueItem
    Private ReadOnly vItemNoImposta As ValueItem = New ValueItem
    Private ReadOnly vItemHasAllegati As ValueItem = New ValueItem
    Private ReadOnly vItemNoAllegati As ValueItem = New ValueItem
#End Region

    ''' <summary>
    ''' Helpers for Excel functions and for archive handling, each created once per form.
    ''' </summary>
    Private ReadOnly ExcelFunctions As Excel.FunzioniExcel = New Excel.FunzioniExcel
    Private ReadOnly GestioneArchivi As Configurazioni.Archivi = New Configurazioni.Archivi
    ''' <summary>
    ''' Both values default to 0 until they are assigned.
    ''' </summary>
    Private OriginalWidth, OriginalHeight As Integer

#End Region

    ''' <summary>
    ''' Plain pass-through with no validation: whatever is assigned, Nothing included, is stored and
    ''' returned unchanged.
    ''' </summary>
    Public Property ConfigurazioniSoftware() As Configurazioni.ConfigurazioniSoftware
        Get
            Return _ConfigurazioniSoftware
        End Get
        Set(ByVal Value As Configurazioni.ConfigurazioniSoftware)
            _ConfigurazioniSoftware = Value
        End Set
    End Property

End Class
